' Keeps live values from DDE servers flowing into IRDTopic cells by holding one NDde DdeClient per
' topic and one advise link per topic and item. ConnectData opens the client and link for the
' first cell of a topic and item, requests its starting value and starts the advise; later cells
' for the same pair share that link and copy the first cell's value. Advise callbacks write new
' text into the first cell, copy it to the others and raise HasChanges; RefreshAsync then hands
' the server to the callback given at construction. DisconnectData and ServerTerminate undo the
' links, stopping an advise when its last cell goes and disconnecting a client when its last item
' goes. Every change to Clients and Topics happens under CriticalLock.
Imports System.Threading

Imports NDde
Imports NDde.Client

<System.Diagnostics.DebuggerDisplay("ProgID: {Service} IsOperational: {IsOperational} clients: {DdeClientCount}")> _
Partial Friend Class ddeServer
    Implements IRDServer
    Implements IDisposable

    ''' <summary>
    ''' Guards Clients and Topics, which the DDE event handlers and the connect, disconnect and
    ''' terminate paths all touch, possibly from different threads.
    ''' </summary>
    Private CriticalLock As New Object

    ''' <summary>
    ''' Invoked by RefreshAsync with this server as its argument.
    ''' </summary>
    Private ParentWorkCompleted As Action(Of Object)
    Private _Service As String
    ''' <summary>
    ''' -1 means no row limit is configured; when it is not -1, RefreshAsync calls back on every
    ''' cycle even without changes.
    ''' </summary>
    Friend Property MaxUpdateRows As Integer = -1 Implements IRDServer.MaxUpdateRows
    Friend Property MinUpdateTime As Integer = -1
    Friend Property MaxUpdateTime As Integer = -1 Implements IRDServer.MaxUpdateTime

    ''' <summary>
    ''' Passed as the timeout to every Request, StartAdvise and StopAdvise call on a client.
    ''' </summary>
    Friend TimeOut As Integer = 1000

    ''' <summary>
    ''' One DDE client per topic, keyed by the same topic string as Topics.
    ''' </summary>
    Private Clients As New Dictionary(Of String, DdeClient)(5)
    ''' <summary>
    ''' Topic, then item (matched case-insensitively), then every cell linked to that pair; the
    ''' first cell in each list receives the DDE values and the others copy from it.
    ''' </summary>
    Private Topics As New Dictionary(Of String, Dictionary(Of String, List(Of IRDTopic)))(5)

    Friend Function DdeClientCount() As Integer
        Return Clients.Count
    End Function

    Friend Function TopicCount() As Integer
        Return Topics.Count
    End Function

    ''' <summary>
    ''' Returns 0 for an unknown topic instead of failing; CellCount does the same for an unknown
    ''' topic or item.
    ''' </summary>
    Friend Function ItemCount(topic As String) As Integer
        Dim dictItem As Dictionary(Of String, List(Of IRDTopic)) = Nothing
        If Not Topics.TryGetValue(topic, dictItem) Then Return 0
        Return dictItem.Count
    End Function

    Friend Function CellCount(topic As String, item As String) As Integer
        Dim dictItem As Dictionary(Of String, List(Of IRDTopic)) = Nothing
        If Not Topics.TryGetValue(topic, dictItem) Then Return 0
        Dim cells As List(Of IRDTopic) = Nothing
        If Not dictItem.TryGetValue(item, cells) Then Return 0
        Return cells.Count
    End Function

    Private _IsOperational As Boolean = True
    Public ReadOnly Property IsDDE As Boolean Implements IRDServer.IsDDE
        Get
            Return True
        End Get
    End Property
    Private ReadOnly Property ProgID As String Implements IRDServer.ProgID
        Get
            Return _Service
        End Get
    End Property
    Friend ReadOnly Property IsOperational() As Boolean Implements IRDServer.IsOperational
        Get
            Return _IsOperational
        End Get
    End Property
    Public Property ErrorMessage As String Implements IRDServer.ErrorMessage

    Public Sub New(service As String, workCompletedAction As Action(Of Object))
        MyBase.New()
        _Service = service
        ParentWorkCompleted = workCompletedAction

        ' MaxUpdateRows keeps its configured value; only the two time settings are rescaled.
        MaxUpdateRows = ConfigurationHelper.GetAppSettingsInteger(service & "MaxUpdateRows", -1)
        ' Integer division, after the check below, turns milliseconds into seconds, so 2500
        ' becomes 2. A missing time setting stays -1, so it triggers the reset below.
        MinUpdateTime = ConfigurationHelper.GetAppSettingsInteger(service & "MinUpdateTime", -1)
        MaxUpdateTime = ConfigurationHelper.GetAppSettingsInteger(service & "MaxUpdateTime", -1)
        ' A negative MaxUpdateRows alone also resets both times, so the three settings only take
        ' effect as a set.
        If MaxUpdateRows < 0 OrElse MinUpdateTime < 0 OrElse MaxUpdateTime < 0 Then
            MaxUpdateRows = -1
            MinUpdateTime = -1
            MaxUpdateTime = -1
        Else
            MinUpdateTime = MinUpdateTime \ 1000
            MaxUpdateTime = MaxUpdateTime \ 1000
        End If
    End Sub

    Private BadTopics As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Clears BadTopics and returns 1 with no other setup; clients are created lazily by
    ''' ConnectData.
    ''' </summary>
    Public Function ServerStart() As Integer Implements IRDServer.ServerStart
        BadTopics.Clear()
        Return 1
    End Function

    Public Sub ServerTerminate() Implements IRDServer.ServerTerminate
        SyncLock CriticalLock
            ' Iterates over a copy of the keys because each pass removes its entry from Clients.
            For Each item In Clients.Keys.ToArray
                Dim client As DdeClient = Clients.Item(item)
                If client IsNot Nothing Then
                    ' Detaching Advise first keeps late DDE updates from reaching cells while the
                    ' links are torn down.
                    RemoveHandler client.Advise, AddressOf Advise

                    Try
                        ' Stops one advise per item, using the item's first cell; a client with no
                        ' topic map raises KeyNotFoundException, which the Catch below traces and
                        ' skips.
                        Dim dictItem = Topics.Item(item)
                        For Each Item1 In dictItem
                            If Item1.Value.Count > 0 Then
                                StopAdvise(client, Item1.Value(0))
                            End If
                        Next
                    Catch ex As Exception
                        rdTrace.WriteLine(ex.Message)
                    End Try

                    ' Disconnected is detached before Disconnect so that handler does not also
                    ' remove and dispose this client.
                    RemoveHandler client.Disconnected, AddressOf Disconnected

                    Try
                        If client.IsConnected Then
                            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeDisconnectClient(item)
                            client.Disconnect()
                        End If
                    Catch ex As NDde.DdeException
                        ' success or error, disconnect when connected
                        ' will take at least DDE timeout seconds

                    End Try
                    If client IsNot Nothing Then client.Dispose()
                End If

                Clients.Remove(item)
                Topics.Remove(item)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRemoveTopic(item, TopicCount)
            Next
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("ddeServer.ServerTerminate", Me, "Topic count: {0}", Topics.Count)
        End SyncLock
    End Sub

    Public Sub RefreshAsync(force As Boolean) Implements IRDServer.RefreshAsync
        If Not IsOperational Then Return

        ' Skipped only when nothing arrived since the last refresh, no force was asked and
        ' MaxUpdateRows is unset; with MaxUpdateRows configured the callback runs on every call.
        If Not HasChanges AndAlso Not force AndAlso MaxUpdateRows = -1 Then
            ' no DDE events occured
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("ddeServer.RefreshAsync", Me, "No changes")
            Return
        End If

        StartRefreshTime = DateTime.Now
        HasChanges = False
        ' NotifyTime takes the time of the first advise since the previous refresh, so advises at
        ' t1 and then t2 give NotifyTime t1; resetting FirstNotifyTime lets the next advise open a
        ' new window.
        If FirstNotifyTime > DateTime.MinValue Then
            NotifyTime = FirstNotifyTime
            FirstNotifyTime = DateTime.MinValue
        End If

        ' Runs on the caller's thread; HasChanges is cleared before it so advises arriving during
        ' the callback are kept for the next cycle.
        ParentWorkCompleted.Invoke(Me)
    End Sub

    Public Property HasChanges As Boolean Implements IRDServer.HasChanges
    Public Property LastTopicCount As Integer Implements IRDServer.LastTopicCount
    Friend Property NoDataCycleCount As Integer Implements IRDServer.NoDataCycleCount
    Public Property NotifyTime As Date Implements IRDServer.NotifyTime
    ''' <summary>
    ''' Date.MinValue means no advise since the last refresh; Advise sets it and RefreshAsync moves
    ''' it into NotifyTime.
    ''' </summary>
    Private FirstNotifyTime As Date
    Public Property StartRefreshTime As Date Implements IRDServer.StartRefreshTime

    ''' <summary>
    ''' Fetches the item's current value once so the cell has a starting value before advises
    ''' arrive. The listed codes retry, up to five attempts 50 ms apart; any other DdeException ends
    ''' the loop and returns False. NUL characters are stripped from the text, while a null or empty
    ''' value is passed on as is.
    ''' </summary>
    Private Function ConnectItem(client As DdeClient, cell As IRDTopic) As Boolean
        For attempt As Integer = 1 To 5 ' two attempts always failed in error 16385 (no connect)
            Try
                Dim value As String = client.Request(cell.Item, TimeOut)
                If Not String.IsNullOrEmpty(value) Then
                    value = value.Replace(Chr(0), String.Empty)
                End If
                cell.SetInitialDdeValue(value)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRequest(cell.Topic, cell.Item, value)
                Return True
            Catch ex As DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRequestException(cell.Topic, cell.Item, ex.Code, ex.Message, attempt)
                Select Case ex.Code
                    Case 16384, 16385, 16386, 16389, _
                         16394, 16395, 16396, 16397, _
                         16400 ' transient problems, try again
                        ' Exit Try falls through to the pause and the next attempt.
                        Exit Try

                    Case Else ' other errors, give up
                        Exit For

                End Select
            End Try
            If attempt < 5 Then Thread.Sleep(50)
        Next

        Return False

    End Function

    ''' <summary>
    ''' Opens the hot link for the item in up to three attempts, retrying on the same codes as
    ''' ConnectItem and returning False on any other DdeException or after the third failure.
    ''' </summary>
    Private Function StartAdvise(client As DdeClient, cell As IRDTopic) As Boolean

        For attempt As Integer = 1 To 3
            Try
                ' iHotlink datatype = 1
                ' Must be set to hot for change detection
                ' must be set to False for value retrieval
                ' Setting to False causes a full request - the frontpage will reload
                ' event when the value stays the same
                client.StartAdvise(cell.Item, 1, True, TimeOut)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeStartAdvise(cell.Topic, cell.Item)
                Return True
            Catch ex As DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeStartAdviseException(cell.Topic, cell.Item, ex.Code, ex.Message, attempt)

                Select Case ex.Code
                    Case 16384, 16385, 16386, 16389, _
                         16394, 16395, 16396, 16397, _
                         16400 ' transient problems, try again
                        Exit Try

                    Case Else ' other errors, give up
                        Exit For

                End Select

            End Try
            If attempt < 3 Then Thread.Sleep(50)
        Next

        Return False
    End Function

    ''' <summary>
    ''' Ends the item's advise link in up to three attempts; an InvalidOperationException is
    ''' swallowed and, like the listed codes, leads to another attempt after the pause.
    ''' </summary>
    Private Function StopAdvise(client As DdeClient, cell As IRDTopic) As Boolean

        For attempt As Integer = 1 To 3
            Try
                client.StopAdvise(cell.Item, TimeOut)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeStopAdvise(cell.Topic, cell.Item)
                Return True
            Catch ex As DdeException
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeStopAdviseException(cell.Topic, cell.Item, ex.Code, ex.Message, attempt)

                Select Case ex.Code
                    Case 16384, 16385, 16386, 16389, _
                         16394, 16395, 16396, 16397, _
                         16400 ' transient problems, try again
                        Exit Try

                    Case Else ' other errors, give up
                        Exit For

                End Select

            Catch ex As InvalidOperationException

            End Try
            If attempt < 3 Then Thread.Sleep(50)
        Next

        Return False

    End Function

    ''' <summary>
    ''' strings(0) is the topic and strings(1) the item. Returns False without registering the cell
    ''' when the client cannot be created, the initial request fails or the advise cannot start.
    ''' Example: for two cells on the same topic and item, the first creates the client, requests
    ''' the value and starts the advise, while the second only joins the list and copies the first
    ''' cell's value.
    ''' </summary>
    Friend Function ConnectData(cell As IRDTopic, ByRef strings() As Object) As Boolean Implements IRDServer.ConnectData
        If Not IsOperational Then Return False

        Dim client As DdeClient = Nothing
        SyncLock CriticalLock
            cell.Topic = CType(strings(0), String)
            cell.Item = CType(strings(1), String)
            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeConnectData(cell.Topic, cell.Item)

            If Not Clients.TryGetValue(cell.Topic, client) Then
                client = CreateClient(cell.Topic)
                If client Is Nothing Then
                    Return False
                End If
                Clients.Item(cell.Topic) = client
                ' Removing before adding keeps each handler attached only once to this client.
                RemoveHandler client.Advise, AddressOf Advise
                AddHandler client.Advise, AddressOf Advise
                RemoveHandler client.Disconnected, AddressOf Disconnected
                AddHandler client.Disconnected, AddressOf Disconnected
            End If

            Dim dictItem As Dictionary(Of String, List(Of IRDTopic)) = Nothing
            If Not Topics.TryGetValue(cell.Topic, dictItem) Then
                dictItem = New Dictionary(Of String, List(Of IRDTopic))(StringComparer.OrdinalIgnoreCase)
                Topics.Item(cell.Topic) = dictItem
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeAddTopic(cell.Topic, Topics.Count)
            End If

            Dim cells As List(Of IRDTopic) = Nothing
            ' Only the first cell for an item talks to the DDE server; if its advise fails, the
            ' item entry is dropped again while the topic map and client stay registered.
            If Not dictItem.TryGetValue(cell.Item, cells) Then
                If Not ConnectItem(client, cell) Then Return False
                cells = New List(Of IRDTopic)
                dictItem.Item(cell.Item) = cells
                cells.Add(cell)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeAddItem(cell.Topic, cell.Item, cells.Count)
                If Not StartAdvise(client, cell) Then
                    dictItem.Remove(cell.Item)
                    Return False
                End If

                cell.Connected = True
            Else
                cells.Add(cell)
                cell.Connected = True
                ' Later cells copy the value the first cell already holds instead of asking the
                ' server again.
                cell.SetInitialValue(cells(0).Value)
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeAddItem(cell.Topic, cell.Item, cells.Count)
                Return True
            End If

        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Reverses ConnectData: the cell leaves its list; when the list empties, the advise stops and
    ''' the item is dropped; when the topic has no items left, its client is unregistered,
    ''' disconnected and disposed. A cell with no topic is left untouched, and one not found in the
    ''' maps is only marked disconnected.
    ''' </summary>
    Public Sub DisconnectData(cell As IRDTopic) Implements IRDServer.DisconnectData
        SyncLock CriticalLock
            If cell Is Nothing OrElse cell.Topic Is Nothing Then Return

            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeDisconnectData(cell.Topic, cell.Item)
            cell.Connected = False

            Dim dictItem As Dictionary(Of String, List(Of IRDTopic)) = Nothing
            If Not Topics.TryGetValue(cell.Topic, dictItem) Then Return
            Dim cells As List(Of IRDTopic) = Nothing
            If Not dictItem.TryGetValue(cell.Item, cells) Then Return
            cells.Remove(cell)
            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRemoveItem(cell.Topic, cell.Item, cells.Count)
            If cells.Count > 0 Then Return

            Dim client As DdeClient = Nothing
            Clients.TryGetValue(cell.Topic, client)
            If client IsNot Nothing Then
                ' The leaving cell serves for StopAdvise because the link belongs to the item, not
                ' to a cell.
                StopAdvise(client, cell)
            End If

            Topics(cell.Topic).Remove(cell.Item)
            If Topics(cell.Topic).Count > 0 Then
                Return
            End If
            Topics.Remove(cell.Topic)
            Clients.Remove(cell.Topic)
            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRemoveTopic(cell.Topic, Topics.Count)

            If client IsNot Nothing Then
                ' Handlers come off before Disconnect so the Disconnected handler does not run for
                ' a client already removed here.
                RemoveHandler client.Advise, AddressOf Advise
                RemoveHandler client.Disconnected, AddressOf Disconnected

                Try
                    If client.IsConnected Then
                        If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeDisconnectClient(cell.Topic)
                        client.Disconnect()
                    End If
                Catch ex As NDde.DdeException
                    ' success or error, disconnect when connected
                    ' will take at least DDE timeout seconds
                End Try
                If client IsNot Nothing Then client.Dispose()
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Raised by a client for each update of an advised item; items no longer in Topics are
    ''' ignored.
    ''' </summary>
    Private Sub Advise(ByVal sender As Object, ByVal e As DdeAdviseEventArgs)
        Dim client As DdeClient = CType(sender, DdeClient)
        If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeAdvise(client.Topic, e.Item, e.Text)

        ' Microsoft Office application sends nothing on OnDirty, including sheet name
        ' The maps are read under CriticalLock, as ConnectData and DisconnectData change them.
        SyncLock CriticalLock
            Dim dictItem As Dictionary(Of String, List(Of IRDTopic)) = Nothing
            If Topics.TryGetValue(client.Topic, dictItem) Then
                Dim cells As List(Of IRDTopic) = Nothing
                If dictItem.TryGetValue(e.Item, cells) Then
                    ' DisconnectData removes an item with its last cell under the same lock, so
                    ' an empty list is not expected here.
                    If cells.Count = 0 Then Return
                    Dim value As String = e.Text
                    If Not String.IsNullOrEmpty(value) Then
                        value = value.Replace(Chr(0), String.Empty)
                    End If

                    ' The first cell converts the raw DDE text, and its resulting Value, read back
                    ' as a string, is what the other cells receive, so every cell on one item gets
                    ' the same converted text.
                    cells(0).SetDdeValue(value)
                    value = CType(cells.Item(0).Value, String)
                    For index As Integer = 1 To cells.Count - 1
                        Try
                            cells(index).Value = value
                        Catch ex As Exception
                            ' ignore not convertable values

                        End Try
                    Next

                    HasChanges = True
                    ' Only the first advise after a refresh records its time.
                    If FirstNotifyTime = Date.MinValue Then FirstNotifyTime = DateTime.Now
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Raised when the DDE server drops a topic's conversation; the topic with all its items and
    ''' cells is dropped from Topics and its client is disposed.
    ''' </summary>
    Private Sub Disconnected(ByVal sender As Object, ByVal e As DdeDisconnectedEventArgs)
        Dim client As DdeClient = CType(sender, DdeClient)
        If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeDisconnected(client.Topic)

        SyncLock CriticalLock
            Topics.Remove(client.Topic)
            If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeRemoveTopic(client.Topic, TopicCount)

            Clients.Remove(client.Topic)
            ' Cannot reconnect to multiple NDde.DdeClient instances during one application's lifetime.
            client.Dispose()
            ' With no topics left the server reports not operational, after which ConnectData and
            ' RefreshAsync return at once.
            If Topics.Count = 0 Then
                _IsOperational = False
            End If
        End SyncLock

        ' Set so the next RefreshAsync still calls the parent, which can then notice the lost
        ' topic.
        HasChanges = True
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Releases nothing itself; clients are disposed by ServerTerminate, DisconnectData and
        ' Disconnected.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
