''' <summary>
''' A column of a database table, as the field query reports it. DbType comes from the server's type
''' helper and types the key parameters of the index queries.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name} {DbType}")> _
Friend Class dbColumn

#Region " Constructor "
    Friend Sub New(name As String, dbType As DbType)
        Me.Name = name
        Me.DbType = dbType
    End Sub
#End Region

#Region " Properties "
    Friend Property Name() As String
    Friend Property DbType() As DbType
#End Region

End Class
