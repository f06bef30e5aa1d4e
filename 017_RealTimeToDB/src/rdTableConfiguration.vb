''' <summary>
''' Holds per-table settings; Table strips double quotes, square brackets and backticks from
''' TableName, so [dbo].[Quotes] becomes dbo.Quotes.
''' </summary>
Class rdTableConfiguration
   
    Friend Property TableName As String
    Friend Property LoadCode As String
    Friend Property IsHistory As Boolean
    Friend Property IsDisabled As Boolean
    Friend Property TimeZone As String
    Friend Property InstanceName As String

    Friend ReadOnly Property Table As String
        Get
            Return TableName.Replace("""", "").Replace("[", "").Replace("]", "").Replace("`", "")
        End Get
    End Property

End Class
