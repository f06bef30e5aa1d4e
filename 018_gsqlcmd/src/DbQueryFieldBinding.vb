''' <summary>
''' Holds one table field's quoted SQL name, value source (data column, loaded column or common
''' literal) and the flags that place it in INSERT, UPDATE SET or WHERE.
''' </summary>
<DebuggerDisplay("{SqlName}")> _
Public Class DbQueryFieldBinding
    Friend SqlName As String
    Friend DataTypeProperties As DbDataTypeProperties
    Friend TableColumn As Integer
    Friend LoadedColumn As Integer
    Friend CommonSQLValue As String
    Friend ValueFormat As String
    Friend IsInsertField As Boolean
    Friend IsUpdateField As Boolean
    Friend IsWhereField As Boolean
    Friend IsInsertGuid As Boolean
    Friend IsNullable As Boolean
    Friend IsPrimaryKey As Boolean
    Friend IsIdentity As Boolean
    Friend IsRequired As Boolean
    Friend IsSkipField As Boolean
End Class
