''' <summary>
''' Turns a data provider's informational-message event into one plain-text Message. One constructor
''' takes the text directly. The other checks the runtime type name of the event arguments and reads
''' the text by late binding. For the MySQL providers it joins the Message of each item in the
''' errors collection, one per line. For Npgsql it reads Notice.MessageText, and for any other
''' provider a Message property. If the arguments are Nothing, a member is missing, or the access
''' raises ArgumentException, Message stays Nothing.
''' </summary>
Public Class DbInfoMessageEventArgs
    Inherits EventArgs

    Public ReadOnly Property Message As String

    Public Sub New(ByVal message As String)
        Me.Message = message
    End Sub

    Public Sub New(ByVal eventArgs As EventArgs)
        If eventArgs IsNot Nothing Then
            Try
                Select Case eventArgs.GetType().ToString()
                    Case "MySql.Data.MySqlClient.MySqlInfoMessageEventArgs", "MySqlConnector.MySqlInfoMessageEventArgs"
                        Dim Errors = DirectCast(CallByName(eventArgs, "errors", CallType.Get), IEnumerable).Cast(Of Object)().ToArray()
                        Dim MessageBuilder As New System.Text.StringBuilder()
                        For I = 0 To Errors.Length - 1
                            MessageBuilder.AppendLine(CStr(CallByName(Errors(I), "Message", CallType.Get)))
                        Next I
                        Message = MessageBuilder.ToString()

                    Case "Npgsql.NpgsqlNoticeEventArgs"
                        Dim Notice As Object = CallByName(eventArgs, "Notice", CallType.Get)
                        If Notice IsNot Nothing Then Message = CStr(CallByName(Notice, "MessageText", CallType.Get))

                    Case Else
                        Message = CStr(CallByName(eventArgs, "Message", CallType.Get))

                End Select
            Catch ex As ArgumentException
            Catch ex As MissingMemberException
            End Try
        End If
    End Sub

End Class
