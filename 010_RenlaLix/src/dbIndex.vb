''' <summary>
''' Holds an index's owning table, name, column list and optional filter text; the debugger shows it
''' by Name.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name}")> _
Friend Class dbIndex

#Region " Constructor "
    Friend Sub New(table As dbTable, name As String)
        Me.Table = table
        Me.Name = name
    End Sub
#End Region

#Region " Properties "
    Friend Property Table() As dbTable
    Friend Property Name() As String
    ''' <summary>
    ''' Starts as an empty list for each instance; callers append to it.
    ''' </summary>
    Friend Property Columns() As New List(Of dbColumn)
    Friend Property WhereSql As String
#End Region

End Class
