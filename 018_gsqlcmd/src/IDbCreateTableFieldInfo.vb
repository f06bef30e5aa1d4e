''' <summary>
''' Column definition for table creation: name, type, and key, identity and row-guid flags.
''' </summary>
Public Interface IDbCreateTableFieldInfo
    Property FieldName As String
    Property DataType As String
    Property IsPrimaryKey As Boolean
    Property IsIdentity As Boolean
    Property IsRowGuidCol As Boolean
End Interface
