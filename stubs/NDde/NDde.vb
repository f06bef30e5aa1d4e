' Stand-in for NDde (the .NET DDE library, NDde.dll), which talks to Windows' DDEML and cannot be
' had here. It holds only the members that RealTimeToDB's ddeServer or the tests call: DdeClient
' (New, Topic, IsConnected, Connect, Request, StartAdvise, StopAdvise, Disconnect, Dispose, the
' Advise and Disconnected events), DdeException.Code, the event argument classes and
' DdeMemoryService.SetValue. Instead of DDE conversations with other programs, the clients talk to
' DdeMemoryService, an in-memory DDE service whose values a test sets (SetValue) or a try writes
' into dde-values.txt beside NDde.dll.

Namespace NDde

    ''' <summary>
    ''' A failed DDE call. Code is the DDEML error number, e.g. 16394 (DMLERR_NO_CONV_ESTABLISHED).
    ''' </summary>
    <Serializable()>
    Public Class DdeException
        Inherits Exception

        Friend Const DMLERR_NOTPROCESSED As Integer = &H4009
        Friend Const DMLERR_NO_CONV_ESTABLISHED As Integer = &H400A

        Private ReadOnly _Code As Integer

        Friend Sub New(message As String, code As Integer)
            MyBase.New(message)
            _Code = code
        End Sub

        Public ReadOnly Property Code As Integer
            Get
                Return _Code
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The in-memory DDE service that stands in for other programs' DDE servers. A service and
    ''' topic exist once a value has been set under them; SetValue also sends the new text to every
    ''' client advising on that item.
    ''' </summary>
    Public NotInheritable Class DdeMemoryService

        Private Sub New()
        End Sub

        Private Shared ReadOnly Lock As New Object
        ' service|topic -> item -> text
        Private Shared ReadOnly Values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly Clients As New List(Of Client.DdeClient)

        ' A program outside this process feeds values through dde-values.txt beside NDde.dll: lines
        ' "service|topic!item=text", as in the formula =service|topic!item. The file is read on first
        ' use and again whenever its time changes.
        Private Shared ReadOnly FeedFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DdeMemoryService).Assembly.Location), "dde-values.txt")
        Private Shared FeedTime As Date
        Private Shared FeedTimer As Threading.Timer

        Shared Sub New()
            ReadFeed(Nothing)
            FeedTimer = New Threading.Timer(AddressOf ReadFeed, Nothing, 500, 500)
        End Sub

        Private Shared Sub ReadFeed(state As Object)
            Try
                If Not IO.File.Exists(FeedFile) OrElse IO.File.GetLastWriteTime(FeedFile) = FeedTime Then Return
                FeedTime = IO.File.GetLastWriteTime(FeedFile)
                For Each line In IO.File.ReadAllLines(FeedFile)
                    Dim bar = line.IndexOf("|"c), excl = line.IndexOf("!"c), eq = line.IndexOf("="c)
                    If bar > 0 AndAlso excl > bar AndAlso eq > excl Then
                        SetValue(line.Substring(0, bar).Trim(), line.Substring(bar + 1, excl - bar - 1).Trim(), line.Substring(excl + 1, eq - excl - 1).Trim(), line.Substring(eq + 1))
                    End If
                Next
            Catch ex As IO.IOException
            End Try
        End Sub

        Private Shared Function Key(service As String, topic As String) As String
            Return service & "|" & topic
        End Function

        ''' <summary>Sets an item's text and advises the clients that watch it.</summary>
        Public Shared Sub SetValue(service As String, topic As String, item As String, text As String)
            Dim advised As New List(Of Client.DdeClient)
            SyncLock Lock
                Dim items As Dictionary(Of String, String) = Nothing
                If Not Values.TryGetValue(Key(service, topic), items) Then
                    items = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Values.Add(Key(service, topic), items)
                End If
                items(item) = text
                For Each c In Clients
                    If c.IsConnected AndAlso String.Equals(c.Service, service, StringComparison.OrdinalIgnoreCase) AndAlso
                        String.Equals(c.Topic, topic, StringComparison.OrdinalIgnoreCase) AndAlso c.IsAdvising(item) Then
                        advised.Add(c)
                    End If
                Next
            End SyncLock
            For Each c In advised
                c.OnAdvise(item, text)
            Next
        End Sub

        Friend Shared Function Connect(c As Client.DdeClient) As Boolean
            SyncLock Lock
                If Not Values.ContainsKey(Key(c.Service, c.Topic)) Then Return False
                If Not Clients.Contains(c) Then Clients.Add(c)
                Return True
            End SyncLock
        End Function

        Friend Shared Sub Disconnect(c As Client.DdeClient)
            SyncLock Lock
                Clients.Remove(c)
            End SyncLock
        End Sub

        Friend Shared Function TryGetValue(service As String, topic As String, item As String, ByRef text As String) As Boolean
            SyncLock Lock
                Dim items As Dictionary(Of String, String) = Nothing
                If Not Values.TryGetValue(Key(service, topic), items) Then Return False
                Return items.TryGetValue(item, text)
            End SyncLock
        End Function

    End Class

End Namespace

Namespace NDde.Client

    Public Class DdeAdviseEventArgs
        Inherits EventArgs

        Private ReadOnly _Item As String
        Private ReadOnly _Text As String

        Friend Sub New(item As String, text As String)
            _Item = item
            _Text = text
        End Sub

        Public ReadOnly Property Item As String
            Get
                Return _Item
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property
    End Class

    Public Class DdeDisconnectedEventArgs
        Inherits EventArgs

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' One conversation with a service on a topic, served by DdeMemoryService.
    ''' </summary>
    Public Class DdeClient
        Implements IDisposable

        Private ReadOnly _Service As String
        Private ReadOnly _Topic As String
        Private _IsConnected As Boolean
        Private _IsDisposed As Boolean
        Private ReadOnly Advised As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Event Advise As EventHandler(Of DdeAdviseEventArgs)
        Public Event Disconnected As EventHandler(Of DdeDisconnectedEventArgs)

        Public Sub New(service As String, topic As String)
            _Service = service
            _Topic = topic
        End Sub

        Friend ReadOnly Property Service As String
            Get
                Return _Service
            End Get
        End Property

        Public ReadOnly Property Topic As String
            Get
                Return _Topic
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _IsConnected
            End Get
        End Property

        Public Sub Connect()
            If _IsDisposed Then Throw New ObjectDisposedException(Me.GetType().ToString())
            If _IsConnected Then Throw New InvalidOperationException("The client is already connected.")
            If Not DdeMemoryService.Connect(Me) Then
                Throw New DdeException("The client failed to initiate a conversation.", DdeException.DMLERR_NO_CONV_ESTABLISHED)
            End If
            _IsConnected = True
        End Sub

        Public Sub Disconnect()
            If Not _IsConnected Then Throw New InvalidOperationException("The client is not connected.")
            DdeMemoryService.Disconnect(Me)
            _IsConnected = False
            SyncLock Advised
                Advised.Clear()
            End SyncLock
            RaiseEvent Disconnected(Me, New DdeDisconnectedEventArgs())
        End Sub

        Public Function Request(item As String, timeout As Integer) As String
            CheckConnected()
            Dim text As String = Nothing
            If Not DdeMemoryService.TryGetValue(_Service, _Topic, item, text) Then
                Throw New DdeException("The client failed to request """ & item & """.", DdeException.DMLERR_NOTPROCESSED)
            End If
            Return text
        End Function

        Public Sub StartAdvise(item As String, format As Integer, hot As Boolean, timeout As Integer)
            CheckConnected()
            Dim text As String = Nothing
            If Not DdeMemoryService.TryGetValue(_Service, _Topic, item, text) Then
                Throw New DdeException("The client failed to initiate an advise loop for """ & item & """.", DdeException.DMLERR_NOTPROCESSED)
            End If
            SyncLock Advised
                If Not Advised.Add(item) Then Throw New InvalidOperationException("An advise loop for """ & item & """ already exists.")
            End SyncLock
        End Sub

        Public Sub StopAdvise(item As String, timeout As Integer)
            CheckConnected()
            SyncLock Advised
                If Not Advised.Remove(item) Then Throw New InvalidOperationException("No advise loop for """ & item & """ exists.")
            End SyncLock
        End Sub

        Friend Function IsAdvising(item As String) As Boolean
            SyncLock Advised
                Return Advised.Contains(item)
            End SyncLock
        End Function

        Friend Sub OnAdvise(item As String, text As String)
            RaiseEvent Advise(Me, New DdeAdviseEventArgs(item, text))
        End Sub

        Private Sub CheckConnected()
            If _IsDisposed Then Throw New ObjectDisposedException(Me.GetType().ToString())
            If Not _IsConnected Then Throw New InvalidOperationException("The client is not connected.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _IsDisposed Then Return
            If _IsConnected Then DdeMemoryService.Disconnect(Me)
            _IsConnected = False
            _IsDisposed = True
        End Sub

    End Class

End Namespace
