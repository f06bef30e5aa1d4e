''' <summary>
''' Identifies a listed query by its schema, name, query object, translated name and version.
''' </summary>
Public Interface IDbQueryListInfo
    Property ObjectSchema As String
    Property ObjectName As String
    Property QueryObject As String
    Property TranslatedName As String
    Property Version As String
End Interface
