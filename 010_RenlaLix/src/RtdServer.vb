Imports System.Reflection

Imports Excel = Microsoft.Office.Interop.Excel

Public Class RtdServer
    Implements Excel.IRtdServer
    Implements IDisposable
    Private Shared CriticalLock As Object = New Object
    Private Shared TimerLock As Object = New Object
    Private Shared NotifyLock As Object = New Object
    Private ExcelRTDUpdate As Excel.IRTDUpdateEvent
    Private NeedUpdate As Boolean
    Private Topics As New Dictionary(Of Integer, IRtdTopic)
    Private ServerConfigurationInitialized As Boolean
    Private Manager As RtdManager
    Private RefreshTimer As Timers.Timer
    Private IsTimerProcessed As Boolean
    Private IsUpdating As Boolean

    ''' <summary>
    ''' Only records that a notification is due; the next timer tick sends it. Without a
    ''' callback from Excel the flag is never set.
    ''' </summary>
    Friend Sub Update()
        If ExcelRTDUpdate IsNot Nothing Then
            NeedUpdate = True
        End If
    End Sub
#Region "Public constructor"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="RtdServer" /> class.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region
#Region "Public functions"
    ''' <summary>
    ''' Get last trade day relative to the passed time
    ''' </summary>
    ''' <param name="d">Date</param>
    ''' <returns>Date time of last trade day</returns>
    Friend Shared Function GetLastTradeDate(ByVal d As DateTime) As DateTime
        ' Only weekends are skipped. Monday goes back 3 days to Friday, Sunday goes back 2 to
        ' Friday, and Saturday goes back 1 to Friday. Any other day gives the previous day.
        ' The time of day is kept; callers take .Date.
        Dim TempDate As DateTime
        Select Case d.DayOfWeek
            Case DayOfWeek.Monday
                TempDate = d.AddDays(-3)
            Case DayOfWeek.Sunday
                TempDate = d.AddDays(-2)
            Case Else
                TempDate = d.AddDays(-1)
        End Select
        Return TempDate
    End Function
#End Region
#Region "Private functions"
    ''' <summary>
    ''' Gets the server data.
    ''' </summary>
    ''' <param name="Strings">The strings.</param>
    ''' <param name="GetNewValues">if set to <c>true</c> [get new values].</param>
    ''' <param name="processed">if set to <c>true</c> [processed].</param>
    ''' <returns></returns>
    Private Function GetServerData(ByRef Strings As Array, ByRef GetNewValues As Boolean, ByRef processed As Boolean) As Object
        ' Defaults to handled, so every early return below answers the cell directly. Only the
        ' fall-through at the end hands the request to the topic path.
        processed = True
        GetNewValues = False

        If Strings Is Nothing Then
            Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
        End If
        'Invalid parameters count
        If Strings.Length = 0 Then
            Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
        End If

        ' One or two strings are a server-information query, and only the first is read. Three
        ' or more strings become a market topic.
        If Strings.Length < 3 Then
            GetNewValues = True
            ' Names are matched case-insensitively.
            Select Case UCase$(CType(CType(Strings, Object())(0), String))
                Case "RTD_SERVER_VERSION"
                    Dim myVer As Version = Assembly.GetExecutingAssembly().GetName().Version
                    Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", myVer.Major, myVer.Minor)
                Case "RTD_SERVER_REGISTRATION"
                    Dim daysLeft As Integer = DbRegFunctions.GetDaysLeft()
                    If Not DbRegRegistry.IsCodeOK() Then
                        If (Assembly.GetExecutingAssembly().GetName().Version.Major < 4) Then
                            Return "Unregistered"
                        Else
                            If daysLeft > 0 Then
                                Return String.Format(Globalization.CultureInfo.InvariantCulture, "Trial: {0} days left", daysLeft)
                            ElseIf daysLeft = 0 Then
                                Return "Trial period has exprired. Visit www.vendor.example."
                            End If
                        End If
                    End If
                    ' Any product number not listed below reports "Unregistered".
                    Dim pc As New PCode(DbRegRegistry.ProductCode)
                    Select Case pc.Product
                        Case 145
                            Return "RealTimeToExcel Express"
                        Case 146
                            Return "RealTimeToExcel Personal"
                        Case 147
                            Return "RealTimeToExcel Standard"
                        Case 149
                            Return "RealTimeToExcel Enterprise"
                        Case Else
                            Return "Unregistered"

                    End Select
                Case "RTD_SERVER_REFRESHTIMERINTERVAL"
                    Return RtdConfiguration.RefreshTimerInterval
                Case "RTD_SERVER_DATACACHEDIRECTORY"
                    Return RtdConfiguration.DataCacheDirectory
                Case "RTD_SERVER_DATAPROVIDERDIRECTORY"
                    Return RtdConfiguration.DataProviderDirectory
                Case "RTD_SERVER_DATETIME"
                    Return TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone)
                Case "RTD_SERVER_DATE"
                    Return TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone).Date
                Case "RTD_SERVER_TIME"
                    ' The time of day is added to the date literal's default date, so the cell
                    ' receives a time value with no calendar date of its own.
                    Return #12:00:00 AM#.Add(TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone).TimeOfDay)
                Case "RTD_SERVER_TIMEZONE"
                    ' Always the standard-time name, even while daylight saving time is in
                    ' effect.
                    Return RtdConfiguration.TimeZone.StandardName
                Case "RTD_SERVER_TRACEDOWNLOAD"
                    Return RtdConfiguration.TraceDownload
                Case "RTD_SERVER_LOGFILENAME"
                    Return RtdConfiguration.LogFileName
                Case "RTD_SERVER_YAHOOCONSUMERKEY"
                    Return RtdConfiguration.YahooConsumerKey
                Case "RTD_SERVER_LASTCLOSEDTRADEDATE"
                    Return GetLastTradeDate(TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone)).Date
                Case "RTD_SERVER_PREVCLOSEDTRADEDATE"
                    ' Starts from the trade day the case above returns. For example, on a Wednesday
                    ' this gives Monday while LASTCLOSEDTRADEDATE gives Tuesday.
                    Return GetLastTradeDate(GetLastTradeDate(TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, RtdConfiguration.TimeZone))).Date
                Case Else
                    'Invalid property name
                    GetNewValues = False
                    Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
            End Select
        End If
        processed = False
        Return Nothing
    End Function

#End Region
#Region "Public function (RTD server interface)"

    ''' <summary>
    ''' Called by Excel when a new cell is associated with this RTD server.
    ''' </summary>
    ''' <param name="TopicID">The ID of the RTD topic.</param>
    ''' <param name="Strings">The tag with which the RTD cell is associated.</param>
    ''' <param name="GetNewValues">if set to <c>true</c>, new values are available for Excel.</param>
    ''' <returns>
    ''' The cell value to be displayed by Excel.
    ''' </returns>
    Public Function ConnectData(ByVal TopicID As Integer, ByRef Strings As Array, ByRef GetNewValues As Boolean) As System.Object Implements [Excel].IRtdServer.ConnectData
        Dim processed As Boolean = False
        Dim data As Object = GetServerData(Strings, GetNewValues, processed)
        ' Server-information values are never stored as topics. RefreshData never returns
        ' them, so the cell keeps the value it got at connect time.
        If processed Then
            If RtdConfiguration.TraceServer Then
                RtdTrace.TraceConnectData(TopicID, Strings, GetNewValues, data)
            End If
            Return data
        End If
        Dim Topic As IRtdTopic = Nothing
        'Update Collection
        SyncLock CriticalLock
            ' The topic is looked up and created under the lock, so two connects for the same
            ' id cannot both add one.
            If (Not Topics.TryGetValue(TopicID, Topic)) Then
                'Create new Topic
                Topic = Manager.CreateTopic(Strings)
                If (Topic Is Nothing) Then
                    If RtdConfiguration.TraceServer Then
                        RtdTrace.TraceConnectData(TopicID, Strings, GetNewValues, data)
                    End If
                    ' The manager rejected the strings, so nothing is stored and no timer is
                    ' started.
                    Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
                End If
                Topics.Add(TopicID, Topic)
            End If
        End SyncLock
        'Start timer if necessary
        If Not RefreshTimer.Enabled Then
            RefreshTimer.Start()
        End If
        ' Marks the current value as new so Excel shows it at once.
        GetNewValues = True
        'Return the current Value
        data = Topic.GetData()
        If RtdConfiguration.TraceServer Then
            RtdTrace.TraceConnectData(TopicID, Topic, Strings, GetNewValues, data)
        End If
        Return data
    End Function

    ''' <summary>
    ''' Is called when the cell is no longer used.
    ''' </summary>
    ''' <param name="TopicID">The ID of the RTD topic.</param>
    Public Sub DisconnectData(ByVal TopicID As Integer) Implements [Excel].IRtdServer.DisconnectData
        Dim Topic As IRtdTopic = Nothing
        'Update Collection
        SyncLock CriticalLock
            If (Topics.TryGetValue(TopicID, Topic)) Then
                If RtdConfiguration.TraceServer Then
                    RtdTrace.TraceDisconnectData(TopicID, Topic)
                End If
                Manager.RemoveTopic(Topic)
                Topics.Remove(TopicID)
                ' The timer stops only when no topics remain. Server-information cells never
                ' start or keep it.
                If Topics.Count = 0 Then
                    RefreshTimer.Stop()
                End If
            Else
                If RtdConfiguration.TraceServer Then
                    RtdTrace.TraceDisconnectData(TopicID)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called when Excel is ready to receive new values.
    ''' </summary>
    ''' <returns>This function should return 1 to indicate success.</returns>
    Public Function Heartbeat() As Integer Implements [Excel].IRtdServer.Heartbeat
        Return 1
    End Function

    ''' <summary>
    ''' Returns an array of the values for the topic ids that have been updated.
    ''' The first row is the topic id, the second row is the value.
    ''' </summary>
    ''' <param name="TopicCount">This is passed in as 0, and needs to be set to the number of topics being returned.</param>
    ''' <returns>
    ''' A two dimensional array with updated topic values.
    ''' </returns>
    Public Function RefreshData(ByRef TopicCount As Integer) As Array Implements [Excel].IRtdServer.RefreshData
        Dim Ids() As Integer
        Dim Result(,) As Object
        SyncLock CriticalLock
            ' Keys are copied under the lock so the loop below never enumerates the dictionary
            ' while ConnectData or DisconnectData changes it.
            Ids = Topics.Keys.ToArray()
        End SyncLock
        Dim lastUpdateTime As DateTime
        Dim calcTime As DateTime
        Dim items As Integer
        ' Sized for every topic, but only the first TopicCount columns are filled. Row 0 holds
        ' the topic id and row 1 the value.
        Result = New Object(1, Ids.Length - 1) {}
        TopicCount = 0
        Dim Topic As IRtdTopic = Nothing
        Dim Value As Object = Nothing
        Dim tracestr As New Text.StringBuilder
        If RtdConfiguration.TraceServer Then
            RtdTrace.TraceRefreshData(tracestr, Ids)
        End If
        For Each Id In Ids
            'Update Collection
            If (Not Topics.TryGetValue(Id, Topic)) Then
                If RtdConfiguration.TraceServer Then
                    RtdTrace.TraceRefreshData(tracestr, Id)
                End If
                Continue For
            End If
            If (Topic.HasNewData(Value, lastUpdateTime, calcTime, items)) Then
                Result(0, TopicCount) = Id
                Result(1, TopicCount) = Value
                TopicCount += 1
                If RtdConfiguration.TraceServer Then
                    RtdTrace.TraceRefreshData(tracestr, Id, Topic, Value, False, lastUpdateTime, calcTime, items)
                End If
            Else
                If RtdConfiguration.TraceServer Then
                    RtdTrace.TraceRefreshData(tracestr, Id, Topic, Value, True, lastUpdateTime, calcTime, items)
                End If
            End If
        Next
        If RtdConfiguration.TraceLicensing Then
            RtdTrace.TraceRefreshData(TopicCount)
        End If
        If RtdConfiguration.TraceServer Then
            RtdTrace.TraceRefreshData(tracestr)
        End If
        ' With nothing changed, a 2x1 array of empty slots is returned and TopicCount stays 0.
        If TopicCount = 0 Then
            Result = New Object(1, 0) {}
            Return TryCast(Result, Array)
        End If
        Return Result
    End Function

#End Region
#Region "Public methods (RTD Server Interface)"

    ''' <summary>
    ''' Initialize the server configuration (load the RTD configuration)
    ''' </summary>
    Private Sub InitializeServerConfiguration()
        ' Runs once per server instance. Later ServerStart calls keep the configuration loaded
        ' the first time.
        If ServerConfigurationInitialized Then
            Exit Sub
        End If
        ServerConfigurationInitialized = True
        Dim myMajorVersion As Int32 = Assembly.GetExecutingAssembly().GetName().Version.Major
        ' The product key is chosen before the configuration is loaded and the checks below
        ' run.
        If myMajorVersion < 4 Then
            DbRegRegistry.ProductAndVersion = "RealTimeToExcel\2.0"
        Else
            DbRegRegistry.ProductAndVersion = "RealTimeToExcel\4.0"
            DbRegRegistry.CopyRegInfo("RealTimeToExcel\2.0")
        End If
        RtdConfiguration.LoadConfiguration()
        If myMajorVersion >= 4 Then
            DbRegFunctions.CheckRegIniFile()
            DbRegFunctions.CheckActivationCode()
        End If
    End Sub
    ''' <summary>
    ''' Called by Excel when the RTD server is started
    ''' </summary>
    Public Function ServerStart(ByVal CallbackObject As Excel.IRTDUpdateEvent) As Integer Implements [Excel].IRtdServer.ServerStart
        ' Must run before the timer is built, because the timer interval comes from the loaded
        ' configuration.
        InitializeServerConfiguration()
        Manager = New RtdManager()
        ' A Nothing callback fails this test, which leaves ExcelRTDUpdate empty, so Update
        ' never requests a notification.
        If TypeOf CallbackObject Is Excel.IRTDUpdateEvent Then
            ExcelRTDUpdate = CallbackObject
        End If
        ' The interval is in milliseconds. AutoReset makes the timer fire repeatedly until it
        ' is stopped.
        RefreshTimer = New Timers.Timer(RtdConfiguration.RefreshTimerInterval)
        RefreshTimer.AutoReset = True
        RemoveHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
        AddHandler RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
        ' The manager calls Update to request a notification for Excel.
        Manager.ServerStart(AddressOf Update)
        If RtdConfiguration.TraceServer Then
            RtdTrace.TraceServerStart()
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Called when Excel no longer wants any more updates.
    ''' </summary>
    Public Sub ServerTerminate() Implements [Excel].IRtdServer.ServerTerminate
        ' Cleared first, so calls to Update during shutdown no longer request notifications.
        ExcelRTDUpdate = Nothing
        If RefreshTimer IsNot Nothing Then
            If RefreshTimer.Enabled Then
                Call RefreshTimer.Stop()
            End If
            RefreshTimer.Dispose()
            RefreshTimer = Nothing
        End If

        Dim Count As Integer
        SyncLock TimerLock
            Manager.ServerTerminate()
        End SyncLock
        SyncLock (CriticalLock)
            Count = Topics.Count
            Topics.Clear()
        End SyncLock
        If Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 Then
            DbRegFunctions.SaveRegIniFile()
        End If
        If RtdConfiguration.TraceServer Then
            RtdTrace.TraceServerTerminate(Count)
        End If
        ' The trace is closed whether or not server tracing is enabled.
        RtdTrace.Close()
    End Sub

#End Region
#Region "Private methods"

    ''' <summary>
    ''' Refresh all topics, notify excel about topic updates
    ''' </summary>
    Private Sub RefreshTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        ' A pending notification goes out before this tick's refresh. Changes reported during
        ' the refresh wait for the next tick, so Excel hears about them up to one timer
        ' interval later.
        If NeedUpdate Then
            UpdateNotify()
        End If

        ' Timers.Timer raises Elapsed on pool threads and does not wait for a running handler.
        ' A tick that overlaps a refresh still in progress skips Manager.Refresh, but it has
        ' already sent any pending notification above.
        SyncLock TimerLock
            If IsTimerProcessed Then
                Return
            End If
            IsTimerProcessed = True
        End SyncLock
        ' Any exception from the refresh is discarded. The Finally always clears the flag so
        ' later ticks can refresh again.
        Try
            Manager.Refresh()
        Catch ex As Exception
        Finally
            SyncLock TimerLock
                IsTimerProcessed = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Notify excel about topic updates
    ''' </summary>
    Private Sub UpdateNotify()
        ' Only one notification to Excel runs at a time. An overlapping call returns at once
        ' without clearing NeedUpdate.
        SyncLock NotifyLock
            If IsUpdating Then
                Return
            End If
            IsUpdating = True
        End SyncLock
        Try
            ' Cleared before calling Excel, so an Update that arrives during the call sets the
            ' flag again and is sent on the next tick.
            NeedUpdate = False
            ' Tell the Excel that we have new data to give it
            ExcelRTDUpdate.UpdateNotify()
            If RtdConfiguration.TraceServer Then
                RtdTrace.TraceUpdateNotify()
            End If
        Catch ex As Exception
            NeedUpdate = True
        Finally
            SyncLock NotifyLock
                IsUpdating = False
            End SyncLock
        End Try
    End Sub

#End Region
#Region "Dispose pattern"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the callback and the timer are released here. Topics and the manager are
        ' cleared by ServerTerminate.
        If Not Me.disposedValue Then
            If disposing Then
                ExcelRTDUpdate = Nothing
                If RefreshTimer IsNot Nothing Then
                    If RefreshTimer.Enabled Then
                        Call RefreshTimer.Stop()
                    End If
                    RefreshTimer.Dispose()
                    RefreshTimer = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic added this code to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
