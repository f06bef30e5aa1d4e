Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>
''' An HttpListener on 127.0.0.1 that serves the pages a test made. A path that is not added gives
''' 404. The path /echo answers with the request's method, headers and body as plain text. A path
''' added with a handler answers what the handler returns (it may set status and headers).
''' </summary>
Friend NotInheritable Class LocalWebServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener()
    ''' <summary>
    ''' Pages are keyed by path with a leading slash, ignoring case, and hold the content type and
    ''' the already encoded bytes.
    ''' </summary>
    Private ReadOnly _Pages As New Dictionary(Of String, Tuple(Of String, Byte()))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Handlers are looked up before /echo and the pages, so a route wins over a page at the same
    ''' path.
    ''' </summary>
    Private ReadOnly _Handlers As New Dictionary(Of String, Func(Of HttpListenerRequest, String, HttpListenerResponse, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _Thread As Thread

    Friend ReadOnly Property BaseUrl As String

    Friend Sub New()
        Dim port = FreePort()
        ' BaseUrl ends with /, so page paths are appended to it directly.
        BaseUrl = "http://127.0.0.1:" & port & "/"
        _Listener.Prefixes.Add(BaseUrl)
        ' The listener starts before the thread, so IsListening is already true when Serve first
        ' checks it.
        _Listener.Start()
        _Thread = New Thread(AddressOf Serve) With {.IsBackground = True}
        _Thread.Start()
    End Sub

    ''' <summary>
    ''' A port that nothing listens on at the moment of the call.
    ''' </summary>
    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port; the probe is stopped so HttpListener can
        ' take the port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Friend Sub Add(ByVal path As String, ByVal contentType As String, ByVal content As String, Optional ByVal encoding As Encoding = Nothing)
        ' Adding a path again replaces its page; text is encoded as UTF-8 unless an encoding is
        ' given.
        _Pages("/" & path) = Tuple.Create(contentType, If(encoding, Encoding.UTF8).GetBytes(content))
    End Sub

    ''' <summary>
    ''' The handler gets the request, its body and the response, and returns the text to send.
    ''' </summary>
    Friend Sub AddRoute(ByVal path As String, ByVal handler As Func(Of HttpListenerRequest, String, HttpListenerResponse, String))
        ' Stored under "/" plus the path to match Url.AbsolutePath.
        _Handlers("/" & path) = handler
    End Sub

    Private Sub Serve()
        ' Dispose stops the listener, which makes GetContext throw, and Serve then returns.
        While _Listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Dim request = context.Request
                Dim response = context.Response
                Dim page As Tuple(Of String, Byte()) = Nothing
                Dim handler As Func(Of HttpListenerRequest, String, HttpListenerResponse, String) = Nothing
                If _Handlers.TryGetValue(request.Url.AbsolutePath, handler) Then
                    Dim body As String
                    ' The body is read as UTF-8 before the call, so the handler gets it as text.
                    Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                        body = reader.ReadToEnd()
                    End Using
                    ' A default content type that the handler may change; it is read back below as
                    ' the type to send.
                    response.ContentType = "text/plain; charset=utf-8"
                    Dim text = handler(request, body, response)
                    ' A handler that returns Nothing sends an empty body.
                    page = Tuple.Create(response.ContentType, Encoding.UTF8.GetBytes(If(text, "")))
                ElseIf request.Url.AbsolutePath = "/echo" Then
                    Dim body As String
                    Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                        body = reader.ReadToEnd()
                    End Using
                    Dim text = String.Format("method={0}" & vbLf & "accept={1}" & vbLf & "content-type={2}" & vbLf & "user-agent={3}" & vbLf & "body={4}" & vbLf,
                                             request.HttpMethod, request.Headers("Accept"), request.ContentType, request.UserAgent, body)
                    page = Tuple.Create("text/plain; charset=utf-8", Encoding.UTF8.GetBytes(text))
                ElseIf Not _Pages.TryGetValue(request.Url.AbsolutePath, page) Then
                    page = Nothing
                End If
                ' Unknown paths get 404 with a small HTML body.
                If page Is Nothing Then
                    response.StatusCode = 404
                    page = Tuple.Create("text/html", Encoding.UTF8.GetBytes("<html><body>Not found</body></html>"))
                End If
                response.ContentType = page.Item1
                ' The length is set before the write, so the response is sent with Content-Length.
                response.ContentLength64 = page.Item2.Length
                response.OutputStream.Write(page.Item2, 0, page.Item2.Length)
                response.Close()
            Catch ex As Exception
                Try
                    context.Response.Abort()
                Catch
                End Try
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' An already disposed listener is ignored, so Dispose can be called more than once.
            _Listener.Stop()
            _Listener.Close()
        Catch ex As ObjectDisposedException
        End Try
    End Sub

End Class
