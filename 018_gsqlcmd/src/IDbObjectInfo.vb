''' <summary>
''' Describes a database object with its schema, name, code and type, the procedures used to insert,
''' update and delete its rows, and its translated captions. CopyFromObjectInfo copies these members
''' from another instance.
''' </summary>
Public Interface IDbObjectInfo
    Property ObjectSchema As String
    Property ObjectName As String
    Property ObjectCode As String
    ReadOnly Property ObjectType As DbObjectType
    ReadOnly Property TranslatedType As String
    Property InsertProcedure As String
    Property UpdateProcedure As String
    Property DeleteProcedure As String
    Property EditProcedureType As String
    Property TranslatedName As String
    Property TranslatedDescription As String
    Property TranslatedComment As String
    Sub CopyFromObjectInfo(ByVal objectInfo As IDbObjectInfo)
End Interface
