Imports System.Threading

Imports NDde
Imports NDde.Client

Partial Friend Class ddeServer

    ''' <summary>
    ''' Opens the conversation with the service on a topic. Transient DDE errors are retried 50 ms
    ''' apart, as in ConnectItem; Nothing is returned when no conversation could be established.
    ''' </summary>
    Private Function CreateClient(topic As String) As DdeClient
        For attempt As Integer = 1 To 5
            Dim client As New DdeClient(_Service, topic)
            Try
                client.Connect()
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeCreateClient(topic)
                Return client
            Catch ex As DdeException
                client.Dispose()
                If rdTrace.TraceDDE.Enabled Then rdTrace.TraceDdeCreateClientException(topic, ex.Code, ex.Message, attempt)
                ErrorMessage = ex.Message
                Select Case ex.Code
                    Case 16384, 16385, 16386, 16389, _
                         16394, 16395, 16396, 16397, _
                         16400 ' transient problems, try again
                        Exit Try

                    Case Else ' other errors, give up
                        Exit For

                End Select
            End Try
            If attempt < 5 Then Thread.Sleep(50)
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Closes every conversation and starts again; the tables connect their cells anew.
    ''' </summary>
    Public Function ServerRestart() As Integer Implements IRDServer.ServerRestart
        ServerTerminate()
        _IsOperational = True
        Return ServerStart()
    End Function

    ''' <summary>
    ''' 1 while the server is operational, 0 otherwise.
    ''' </summary>
    Public Function Heartbeat() As Integer Implements IRDServer.Heartbeat
        Return If(IsOperational, 1, 0)
    End Function

End Class
