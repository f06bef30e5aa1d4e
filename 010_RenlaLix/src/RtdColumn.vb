''' <summary>
''' A column asked for by a topic. For database tables it is bound to its database column when the
''' field list is first built; a name the table lacks is flagged NotExists and left out of queries.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")> _
Friend Class RtdColumn

#Region " Constructor "
    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub
#End Region

#Region " Properties "
    Friend Property Name() As String
    Friend Property NotExists() As Boolean
    Friend Property DatabaseColumn() As dbColumn
#End Region

End Class
