Imports Microsoft.Office.Interop.Excel
Imports System.Reflection

''' <summary>
''' Класс для работы с RTD-серверами
''' </summary>
''' <remarks></remarks>
<System.Diagnostics.DebuggerDisplay("ProgID: {ProgID} IsOperational: {IsOperational}")>
Friend Class rdServer
    Implements IRTDUpdateEvent, IDisposable, IRDServer

    ''' <summary>Имя сервера</summary>
    Private _ProgID As String
    ''' <summary>
    ''' Nothing when creation failed or after ServerTerminate.
    ''' </summary>
    Private RTD As IRtdServer
    ''' <summary>
    ''' Сервер работает на динамических вызовах? Если False - работает на интерфейсных вызовах, если True - работает на динамических вызовах, т.к. нет Embedded Interop Types в .NET4-5
    ''' </summary>
    ''' <remarks></remarks>
    Private IsDynamicCalls As Boolean
    ''' <summary>
    ''' Класс для управления контролируемыми значениями
    ''' </summary>
    ''' <remarks></remarks>
    Private _TopicManager As rdTopicManager
    ''' <summary>
    ''' Состояние RTD-сервера.    &lt;=0 - Остановлен.   &gt;0 - Нормально работает
    ''' </summary>
    ''' <remarks></remarks>
    Private Status As Integer
    ''' <summary>Есть ли изменения за последнее время обновления сервера</summary>
    Friend Property HasChanges As Boolean Implements IRDServer.HasChanges
    ''' <summary>Функция, вызываемая при завершении выполнения рабочего потока по обновлении сервера</summary>
    Private ParentWorkCompleted As Action(Of Object)
    ''' <summary>Последняя ошибка сервера</summary>
    Private _ErrorMessage As String

    ''' <summary>Время первого наступившего события IRTDUpdateEvent с последнего события RefreshData</summary>
    Private FirstNotifyTime As Date
    ''' <summary>Время последнего наступившего события IRTDUpdateEvent</summary>
    Friend Property NotifyTime As Date Implements IRDServer.NotifyTime
    ''' <summary>Время начала очередного обновления вообще, без расчета времени, прошедшего с последнего обновления</summary>
    Friend Property StartRefreshTime As Date Implements IRDServer.StartRefreshTime

    ''' <summary>
    ''' Объект для блокирования синхронизации
    ''' </summary>
    ''' <remarks></remarks>
    Private CriticalLock As New Object

    ''' <summary>
    ''' Интервал между проверками, жив элемент или мертв (в миллисекундах).
    ''' </summary>
    ''' <remarks></remarks>
    Private _HeartbeatInterval As Integer = -1

    ''' <summary>
    ''' Фоновый поток
    ''' </summary>
    ''' <remarks></remarks>
    Private Worker As rdBackground

#Region "Public"

    ''' <summary>Имя сервера</summary>
    Public ReadOnly Property ProgID As String Implements IRDServer.ProgID
        Get
            Return _ProgID
        End Get
    End Property

    ''' <summary>
    ''' This class always serves RTD, never DDE.
    ''' </summary>
    Public ReadOnly Property IsDDE As Boolean Implements IRDServer.IsDDE
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Класс для управления контролируемыми значениями
    ''' </summary>
    ''' <value>Класс для управления контролируемыми значениями</value>
    ''' <returns>Класс для управления контролируемыми значениями</returns>
    Friend Property TopicManager As rdTopicManager
        Get
            Return _TopicManager
        End Get
        Set(value As rdTopicManager)
            _TopicManager = value
        End Set
    End Property

#End Region

#Region "Friend"

    ''' <summary>
    ''' Инициализирует экземпляр класса rdServer
    ''' </summary>
    ''' <param name="progID">Имя RTD-сервера</param>
    ''' <remarks></remarks>
    Friend Sub New(progID As String, workCompletedAction As Action(Of Object))
        _ProgID = progID
        Try
            ' A failed creation or cast leaves RTD as Nothing and Status as 0, so the server
            ' stays non-operational.
            RTD = CType(CreateObject(progID), IRtdServer)
        Catch ex As Exception
            AppMessage.Add("New RTD Server", "Casting {0} to IRtdServer Exception: {1}", progID, ex.Message)
            RTD = Nothing
        End Try
        Status = If(RTD Is Nothing, 0, 1)
        _TopicManager = New rdTopicManager
        ParentWorkCompleted = workCompletedAction

        MaxUpdateRows = ConfigurationHelper.GetAppSettingsInteger(progID & "MaxUpdateRows", -1)
        ' The settings are in milliseconds and the integer division truncates to whole
        ' seconds, so 2500 gives 2 and anything under 1000 gives 0.
        MinUpdateTime = ConfigurationHelper.GetAppSettingsInteger(progID & "MinUpdateTime", -1)
        MaxUpdateTime = ConfigurationHelper.GetAppSettingsInteger(progID & "MaxUpdateTime", -1)
        ' Keys are the ProgID plus a suffix, for example "galtario.rtd" gives
        ' "galtario.rtdIsDynamicCalls".
        IsDynamicCalls = ConfigurationHelper.GetAppSettingsBoolean(progID & "IsDynamicCalls", False)
        ' The three limits apply only as a set. If any one of them is negative, all are reset
        ' to -1. With MaxUpdateRows at -1, RefreshAsync skips cycles that have no
        ' notification.
        If MaxUpdateRows < 0 OrElse MinUpdateTime < 0 OrElse MaxUpdateTime < 0 Then
            MaxUpdateRows = -1
            MinUpdateTime = -1
            MaxUpdateTime = -1
        Else
            MinUpdateTime \= 1000
            MaxUpdateTime \= 1000
        End If

        Worker = New rdBackground(AddressOf DoWork, AddressOf WorkCompleted)
    End Sub

    ''' <summary>
    ''' Используется вместо CType(Activator.CreateInstance(Type.GetTypeFromProgID(progID)), IRtdServer) в связи с багом Maxima 23.10 с 64-битной OS
    ''' Maxim 23.10 в 64-битной OS работает только после регистрации в команде строки как Admin:   regsvr32 ..\RealTimeToExcel.dll
    ''' бесконечно долго выполняется  CType(Activator.CreateInstance(Type.GetTypeFromProgID(progID)), Excel.IRtdServer)
    ''' </summary>
    Friend Shared Function CreateObject(progID As String) As Object
        Try
            ' Failure is logged only, and control falls through to the fallback below.
            Dim res As Object = Interaction.CreateObject(progID)
            AppMessage.Add("CreateObject", "Object {0} has been created", progID)
            Return res
        Catch ex As Exception
            AppMessage.Add("CreateObject", "CreateObject {0} Exception: {1}", progID, ex.Message)
        End Try
        ' Фактически, метод "IRTDServer RTD = new RtdServerName( )" так не работает, в себя не встраивает. Достаточно для проверки
        If String.Equals(progID, "galtario.rtd", StringComparison.OrdinalIgnoreCase) Then
            Dim fn As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            fn = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fn), "RealTimeToExcel.dll")
            If System.IO.File.Exists(fn) Then
                Try
                    Dim typelist() As Type = Assembly.LoadFrom(fn).GetExportedTypes()
                    For Each type In typelist
                        If type.GetInterface("IRtdServer") IsNot Nothing Then
                            Return CType(Activator.CreateInstance(type), IRtdServer)
                        End If
                    Next
                Catch ex As Exception
                    AppMessage.Add("CreateObject", "CreateObject {0} Exception: {1}", fn, ex.Message)
                End Try
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' RTD Server работает в нормальном режиме?
    ''' </summary>
    ''' <value>RTD Server готов к работе? true - готов, false - нет.</value>
    ''' <returns>RTD Server работает в нормальном режиме? true - да, false - нет.</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property IsOperational As Boolean Implements IRDServer.IsOperational
        Get
            ' Both checks are needed: RTD is Nothing after ServerTerminate, and Status is not
            ' positive after a failed start.
            Return RTD IsNot Nothing AndAlso Status > 0
        End Get
    End Property

    Public Property ErrorMessage As String Implements IRDServer.ErrorMessage
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Максимальное количество строк за один раз
    ''' </summary>
    ''' <value>Максимальное количество строк за один раз</value>
    ''' <returns>Максимальное количество строк за один раз</returns>
    ''' <remarks></remarks>
    Friend Property MaxUpdateRows As Integer = -1 Implements IRDServer.MaxUpdateRows

    ''' <summary>Минимальное время обновления, если изменен один щчет или ячейка</summary>
    ''' <value>Минимальное время обновления, если изменен один счет или ячейка (секунды)</value>
    ''' <returns>Минимальное время обновления, если изменен один счет или ячейка (секунды)</returns>
    ''' <remarks></remarks>
    Friend Property MinUpdateTime As Integer = -1

    ''' <summary>Максимальное время обновления, если изменен не более MaxUpdateRows счетов или ячеек</summary>
    ''' <value>Максимальное время обновления, если изменен не более MaxUpdateRows счетов или ячеек (секунды)</value>
    ''' <returns>Максимальное время обновления, если изменен не более MaxUpdateRows счетов или ячеек (секунды)</returns>
    ''' <remarks></remarks>
    Friend Property MaxUpdateTime As Integer = -1 Implements IRDServer.MaxUpdateTime

    ''' <summary>Перезапустить RTD-сервер</summary>
    ''' <remarks></remarks>
    Friend Function ServerRestart() As Integer Implements IRDServer.ServerRestart
        ' The old server is terminated first, so its topics are disconnected and cleared
        ' before a new object is created and started.
        ServerTerminate()
        RTD = TryCast(CreateObject(ProgID), IRtdServer)
        Status = If(RTD Is Nothing, 0, 1)
        Return ServerStart()
    End Function

#End Region

#Region "Public IRTDUpdateEvent"

    Public Function ServerStart() As Integer Implements IRDServer.ServerStart
        ' The counters restart so that no-data cycles are counted from this start.
        LastTopicCount = 0
        NoDataCycleCount = 0
        If RTD Is Nothing Then Return -1
        Try
            ' The server's own return value becomes Status, and any value of 0 or below counts
            ' as stopped. The -1 and -2 returns mean no object and an exception.
            Status = RTD.ServerStart(Me)
        Catch ex As Exception
            AppMessage.Add("ServerStart", "ServerStart {0}: {1}", ProgID, ex.Message)
            Status = -2
        End Try
        Return Status
    End Function

    Public Sub ServerTerminate() Implements IRDServer.ServerTerminate
        ' This lock is shared with ConnectData, DisconnectData and Disconnect, so the topic
        ' list cannot change while it is being disconnected.
        SyncLock CriticalLock
            ' Status goes to 0 first, so ConnectData and DisconnectData waiting on the lock
            ' return early once it is released.
            Status = 0
            Try
                If RTD IsNot Nothing Then
                    For Each topic As IRDTopic In TopicManager.GetTopics
                        ' A TopicID of 0 marks a topic never connected or already
                        ' disconnected.
                        If topic.TopicID > 0 Then
                            Try
                                If IsDynamicCalls Then
                                    CObj(RTD).DisconnectData(topic.TopicID)
                                Else
                                    RTD.DisconnectData(topic.TopicID)
                                End If
                            Catch ex As Exception
                                ErrorMessage = ex.Message
                            End Try
                        End If
                    Next
                    ' This call is always late-bound, whatever IsDynamicCalls says.
                    CObj(RTD).ServerTerminate()
                End If
            Catch ex As Exception
                AppMessage.Add("ServerTerminate", "ServerTerminate {0}: {1}", ProgID, ex.Message)
                rdTrace.WriteLine("ServerTerminate", "ServerTerminate {0}: {1}", New String() {ProgID, ex.Message})
            End Try
            ' Topics are cleared and RTD dropped even when terminating threw. Callers must
            ' connect topics again after a restart.
            TopicManager.ClearTopics()
            RTD = Nothing

            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("rdServer.ServerTerminate", Me)

        End SyncLock
    End Sub

    ''' <summary>
    ''' Запуск сервера на обновление значения для счета, cel-раздела, ячейки в программе Excel.
    ''' </summary>
    ''' <param name="topic">Счет, cel-раздел, ячейка</param>
    ''' <param name="strings">Параметры для 1-го контролируемого значения CustomTopic – указан CustomTopic.GetTopics(count As Integer). Для его использования, чтобы отобразить счет, cel-раздел, ячейку в программе Excel, потребуется IRTDUpdateEvent.UpdateNotify и IRTDUpdateEvent.HeartbeatInterval</param>
    ''' <returns>Соединение для обновления установлено true. Ошибка: false</returns>
    ''' <remarks></remarks>
    Public Function ConnectData(topic As RealTimeToDB.IRDTopic, ByRef strings As Object()) As Boolean Implements IRDServer.ConnectData

        SyncLock CriticalLock

            ' While the server is stopped, nothing is added and the topic stays unconnected.
            If Status <= 0 Then Return False

            ' The topic is added before the server call and removed below if the call fails,
            ' so the manager never keeps a failed topic.
            TopicManager.AddTopic(topic)
            Dim newValues As Boolean = True
            Dim response As Object = Nothing
            Try

                If IsDynamicCalls Then response = CObj(RTD).ConnectData(topic.TopicID, strings, newValues) Else response = RTD.ConnectData(topic.TopicID, strings, newValues)

                topic.Connected = True
                topic.SetInitialValue(response)

            Catch ex As Exception
                ErrorMessage = "ConnectData: " & ex.Message
                newValues = False
            End Try
            ' The rollback also covers a server that clears newValues. TopicID 0 makes later
            ' DisconnectData and ServerTerminate skip this topic.
            If Not newValues Then
                TopicManager.RemoveTopic(topic.TopicID)
                topic.TopicID = 0
                topic.Connected = False
            End If
            Return newValues
        End SyncLock

    End Function

    Public Sub DisconnectData(topic As IRDTopic) Implements IRDServer.DisconnectData

        If topic Is Nothing Then Return

        SyncLock CriticalLock

            If Status <= 0 Then Return

            If topic.TopicID > 0 Then
                Try

                    If IsDynamicCalls Then CObj(RTD).DisconnectData(topic.TopicID) Else RTD.DisconnectData(topic.TopicID)

                Catch ex As Exception
                    ErrorMessage = ex.Message
                End Try
                ' The topic is removed locally even if the server call threw.
                TopicManager.RemoveTopic(topic.TopicID)
                topic.TopicID = 0
            End If
        End SyncLock
    End Sub

#End Region

#Region "Internal"

    ''' <summary>
    ''' Обновление данных
    ''' </summary>
    ''' <param name="TopicCount">Количество изменений</param>
    ''' <returns>Массив обновлений</returns>
    ''' <remarks></remarks>
    Friend Function RefreshData(ByRef TopicCount As Integer) As Array
        ' The flag is cleared before fetching, so an UpdateNotify arriving during the call
        ' sets it again for the next cycle.
        HasChanges = False
        If Status <= 0 Then
            TopicCount = 0
            Return Nothing
        End If
        Try
            If IsDynamicCalls Then
                Dim obj = CObj(RTD).RefreshData(TopicCount)
                ' The late-bound result comes back as Object and is cast to Array.
                Return CType(obj, Array)
            Else
                Return RTD.RefreshData(TopicCount)
            End If
        Catch ex As Exception
            ErrorMessage = "RefreshData: " & ex.Message
        End Try
        ' An error is reported as zero changes, which DoRefreshData counts as a no-data cycle.
        TopicCount = 0
        Return Nothing
    End Function

    ''' <summary>
    ''' Проверка, что RTD-сервер еще работает
    ''' </summary>
    ''' <returns>RTD-сервер остановлен: 0. RTD-сервер работает: 1</returns>
    ''' <remarks></remarks>
    Public Function Heartbeat() As Integer Implements IRDServer.Heartbeat
        ' Returns -1 without a server, -2 on an exception, and otherwise the server's own
        ' value.
        If RTD Is Nothing Then Return -1
        Dim ret As Integer = -2
        Try
            ret = RTD.Heartbeat
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
        Return ret
    End Function

    ''' <summary>Фиксируем наступление события</summary>
    Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        ' The server may call this at any time. It only sets flags, and the values are fetched
        ' later by RefreshData. FirstNotifyTime keeps the earliest notification, and
        ' Date.MinValue means none is pending.
        HasChanges = True
        If FirstNotifyTime = Date.MinValue Then FirstNotifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Интервал между проверками, жив элемент или мертв (в миллисекундах).
    ''' </summary>
    ''' <value>Интервал между проверками, жив элемент или мертв (в миллисекундах).</value>
    ''' <returns>Интервал между проверками, жив элемент или мертв (в миллисекундах).</returns>
    ''' <remarks></remarks>
    Public Property HeartbeatInterval As Integer Implements IRTDUpdateEvent.HeartbeatInterval
        Get
            Return _HeartbeatInterval
        End Get
        Set(value As Integer)
            _HeartbeatInterval = value
        End Set
    End Property

#End Region

    Public Sub Disconnect() Implements IRTDUpdateEvent.Disconnect
        SyncLock CriticalLock
            If RTD Is Nothing Then Return
            Try
                ' Only a running server is told to terminate. Topics are left as they are,
                ' and RTD is dropped.
                If Status > 0 Then RTD.ServerTerminate()

            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
            Status = 0
            RTD = Nothing
        End SyncLock
    End Sub

#Region "Background"

    ''' <summary>
    ''' Находится ли рабочий поток в данный момент в работе? true - занят, false - свободен
    ''' </summary>
    ''' <value>Находится ли текущий RTD в данный момент в работе? true - занят, false - свободен</value>
    ''' <returns>Находится ли текущий RTD в данный момент в работе? true - занят, false - свободен</returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property IsBusy As Boolean
        Get
            Return Worker.IsBusy
        End Get
    End Property

    ''' <summary>
    ''' Запуск обновления в отдельном потоке
    ''' </summary>
    ''' <param name="force"> Обновить даже, если нет изменений</param>
    ''' <remarks></remarks>
    Friend Sub RefreshAsync(force As Boolean) Implements IRDServer.RefreshAsync
        If Not IsOperational Then Return
        ' The refresh is skipped only when no notification came, it is not forced and
        ' MaxUpdateRows is -1. With configured limits it always goes ahead.
        If Not HasChanges AndAlso Not force AndAlso MaxUpdateRows = -1 Then
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("rdServer.RefreshAsync", Me, "No changes")
            Return
        End If

        ' Only one refresh runs at a time. A request made while the worker is busy is dropped,
        ' not queued.
        If Worker.IsBusy Then
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("rdServer.RefreshAsync", Me, "Worker.IsBusy")
            Return
        End If

        ' The time is taken before the worker starts, so it includes any queueing delay.
        StartRefreshTime = Date.Now
        If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("rdServer.RefreshAsync", Me, "Worker.Start")
        Worker.Start(Me)
    End Sub

    ''' <summary>
    ''' Работа в фоновом потоке
    ''' </summary>
    ''' <param name="value">Текущий объект</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DoWork(value As Object) As Object
        DoRefreshData()
        Return value
    End Function

    ''' <summary>
    ''' Выполнение работы в фоновом потоке завершилось
    ''' </summary>
    ''' <param name="result">результат. Обычно вызывается worker.ReportProgress(percent, result) и заполняется здесь. В данном случае, value</param>
    ''' <remarks></remarks>
    Public Sub WorkCompleted(result As Object)
        ' The earliest notification time is handed over to NotifyTime and reset, so the next
        ' UpdateNotify opens a new window.
        If FirstNotifyTime > Date.MinValue Then
            NotifyTime = FirstNotifyTime
            FirstNotifyTime = Date.MinValue
        End If
        ' The result is this rdServer, because RefreshAsync passes Me and DoWork returns it
        ' unchanged.
        ParentWorkCompleted.Invoke(result)
    End Sub

    ''' <summary>
    ''' Результат последнего обновления: Сколько записей получено. Если 0 - ошибка, новых данных нет.
    ''' </summary>
    ''' <value>Сколько записей получено в последнем обновлении. Если 0 - ошибка</value>
    ''' <returns>Сколько записей получено в последнем обновлении. Если 0 - ошибка</returns>
    ''' <remarks></remarks>
    Friend Property LastTopicCount As Integer Implements IRDServer.LastTopicCount

    ''' <summary>
    ''' Сколько раз подряд результат обновления 0
    ''' </summary>
    ''' <value>Сколько раз подряд результат обновления 0</value>
    ''' <returns>Сколько раз подряд результат обновления 0</returns>
    ''' <remarks></remarks>
    Friend Property NoDataCycleCount As Integer Implements IRDServer.NoDataCycleCount

    ''' <summary>
    ''' Обновляет данные
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DoRefreshData()

        If Not IsOperational Then Return

        ' Refresh changes
        Dim TopicCount As Integer
        Dim results As Array = RefreshData(TopicCount)
        LastTopicCount = TopicCount
        ' NoDataCycleCount counts consecutive empty refreshes. It is reset by any refresh with
        ' data and by ServerStart.
        If TopicCount = 0 Then ' No changes
            NoDataCycleCount += 1
            Return
        Else
            NoDataCycleCount = 0
        End If

        ' Load Results
        Dim topic As IRDTopic = Nothing
        For n As Integer = 0 To TopicCount - 1
            ' The results array is two rows by TopicCount columns: row 0 holds topic IDs and
            ' row 1 their values. With TopicCount 3, results(0, 2) is the third ID and
            ' results(1, 2) its value. IDs the manager does not know are skipped.
            If TopicManager.TryGetTopic(CType(results.GetValue(0, n), System.Int32), topic) Then
                topic.Value = results.GetValue(1, n)
            Else
                ' Stops early once the manager is empty, for example after ServerTerminate
                ' cleared the topics.
                If TopicManager.TopicCount = 0 Then Exit For 'No topics
            End If
        Next
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Worker IsNot Nothing Then
                    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("rdServer.Dispose", Me, "Worker.Dispose")
                    Worker.Dispose()
                End If
            End If
        End If
        ' The flag is set on every call, so a second call does nothing. Only the worker is
        ' disposed here; the RTD server is not terminated.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Не изменяйте этот код. Поместите код очистки выше в Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
