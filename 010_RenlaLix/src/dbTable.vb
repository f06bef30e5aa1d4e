''' <summary>
''' Describes one table of a dbDatabase: its name, its indexes keyed by name, and its columns kept
''' both as a list and as a name lookup.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")> _
Friend Class dbTable

#Region " Constructor "
    Friend Sub New(database As dbDatabase, name As String)
        Me.Database = database
        Me.Name = name
    End Sub
#End Region

#Region " Properties "
    Friend Property Database() As dbDatabase
    Friend Property Name() As String
    ''' <summary>
    ''' Both lookups use ordinal case-insensitive comparison, so "ID" and "id" find the same entry.
    ''' </summary>
    Friend Property IndexByNames() As New Dictionary(Of String, dbIndex)(StringComparer.OrdinalIgnoreCase)
    Friend Property Columns() As New List(Of dbColumn)
    Friend Property ColumnByNames() As New Dictionary(Of String, dbColumn)(StringComparer.OrdinalIgnoreCase)
    Friend Property UserColumnsAdded() As Boolean
#End Region

End Class
