''' <summary>
''' One command of a script. An internal command (a print, prompt or echo line) is not sent to the
''' server: its text goes to the info message handler.
''' </summary>
Public Class DbExecuteCommand

    Public Sub New(ByVal commandText As String, ByVal isInternal As Boolean, ByVal isNonQuery As Boolean)
        Me.CommandText = commandText
        Me.IsInternal = isInternal
        Me.IsNonQuery = isNonQuery
    End Sub

    Public Property CommandText As String
    Public Property IsInternal As Boolean
    Public Property IsNonQuery As Boolean

End Class
