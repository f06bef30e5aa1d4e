Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Microsoft.Office.Interop.Excel
Imports RenlaLix

''' <summary>
''' Plays the host's part: starts RtdServer with an update callback, connects topics as cells do,
''' and calls RefreshData until every topic shows its expected value or a minute has passed. The
''' providers' http addresses reach a local web site through the standard proxy setting; https
''' pages are written beforehand under their cache names in the server's DataCacheDirectory.
''' </summary>
Friend Module ProviderHost

    Private Class UpdateEvent
        Implements IRTDUpdateEvent
        Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        End Sub
        Public Property HeartbeatInterval As Integer Implements IRTDUpdateEvent.HeartbeatInterval
        Public Sub Disconnect() Implements IRTDUpdateEvent.Disconnect
        End Sub
    End Class

    ''' <summary>
    ''' pages: rows of {part of the address, body}; the first row whose part the requested address
    ''' contains answers it, anything else gets 404. cacheFiles: rows of {cache file name, text}.
    ''' Returns what each topic shows; #N/A is returned as the text "#N/A".
    ''' </summary>
    Friend Function GetTopicValues(pages As String(,), cacheFiles As String(,), topics As Object()(), expected As Object()) As Object()
        Using site As New LocalWebSite(pages)
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", site.Port)
            Dim server As New RtdServer()
            server.ServerStart(New UpdateEvent())
            Try
                Dim getNewValues As Boolean
                Dim info As Array = New Object() {"RTD_SERVER_DATACACHEDIRECTORY"}
                Dim cacheDirectory As String = CStr(server.ConnectData(-1, info, getNewValues))
                For Each oldFile In Directory.GetFiles(cacheDirectory, CStr(topics(0)(0)) & ".*")
                    File.Delete(oldFile)
                Next
                For i = 0 To If(cacheFiles Is Nothing, -1, cacheFiles.GetLength(0) - 1)
                    File.WriteAllText(Path.Combine(cacheDirectory, cacheFiles(i, 0)), cacheFiles(i, 1))
                Next

                Dim actual(topics.Length - 1) As Object
                For i = 0 To topics.Length - 1
                    Dim strings As Array = topics(i)
                    actual(i) = Shown(server.ConnectData(i, strings, getNewValues))
                Next
                Dim deadline As Date = Date.Now.AddSeconds(60)
                While Not actual.SequenceEqual(expected) AndAlso Date.Now < deadline
                    Thread.Sleep(200)
                    Dim count As Integer
                    Dim data As Array = server.RefreshData(count)
                    For c = 0 To count - 1
                        actual(CInt(data.GetValue(0, c))) = Shown(data.GetValue(1, c))
                    Next
                End While
                For i = 0 To topics.Length - 1
                    server.DisconnectData(i)
                Next
                Return actual
            Finally
                server.ServerTerminate()
            End Try
        End Using
    End Function

    Private Function Shown(value As Object) As Object
        If TypeOf value Is ErrorWrapper Then Return "#N/A"
        Return value
    End Function

    ''' <summary>
    ''' A minimal HTTP server on 127.0.0.1 that answers proxy requests ("GET http://host/path"), one
    ''' connection at a time.
    ''' </summary>
    Private NotInheritable Class LocalWebSite
        Implements IDisposable

        Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly Pages As String(,)
        Friend ReadOnly Port As Integer

        Friend Sub New(pages As String(,))
            Me.Pages = pages
            Listener.Start()
            Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
            Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
            worker.Start()
        End Sub

        Private Sub Serve()
            Try
                Do
                    Using client As TcpClient = Listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                        Try
                            Answer(stream)
                        Catch ex As IOException
                        End Try
                    End Using
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
        End Sub

        Private Sub Answer(stream As NetworkStream)
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine As String = reader.ReadLine()
            While Not String.IsNullOrEmpty(reader.ReadLine())
            End While
            Dim body As String = Nothing
            Dim url As String = If(requestLine, "").Split(" "c).ElementAtOrDefault(1)
            For i = 0 To If(Pages Is Nothing, -1, Pages.GetLength(0) - 1)
                If url IsNot Nothing AndAlso url.Contains(Pages(i, 0)) Then
                    body = Pages(i, 1)
                    Exit For
                End If
            Next
            Dim content As Byte() = Encoding.UTF8.GetBytes(If(body, "Not found"))
            Dim header As String = String.Format("HTTP/1.1 {0}" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
                                                 "Content-Length: {1}" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf,
                                                 If(body Is Nothing, "404 Not Found", "200 OK"), content.Length)
            Dim headerBytes As Byte() = Encoding.ASCII.GetBytes(header)
            stream.Write(headerBytes, 0, headerBytes.Length)
            stream.Write(content, 0, content.Length)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class

End Module
