''' <summary>
''' The outcome of the last database call: DbSqlConnect resets it at the start of each call, and
''' callers read it afterwards.
''' </summary>
Public NotInheritable Class DbLastExecuteStatus

    Private Sub New()
    End Sub

    Public Shared Property LastStatus As DbExecuteStatus = DbExecuteStatus.NotInitialized

    Public Shared Property LastMessage As String = String.Empty

End Class
