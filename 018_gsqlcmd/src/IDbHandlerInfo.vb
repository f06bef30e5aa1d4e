''' <summary>
''' Describes an event handler bound to a database object or one of its columns: the event, the
''' handler's schema, name, code and type, its target sheet, translated captions, menu order and
''' edit parameters.
''' </summary>
Public Interface IDbHandlerInfo
    Property ObjectSchema As String
    Property ObjectName As String
    Property ColumnName As String
    Property EventName As String
    Property HandlerSchema As String
    Property HandlerName As String
    Property HandlerCode As String
    ReadOnly Property HandlerType As DbObjectType
    Property TargetSheet As String
    Property TranslatedHandlerName As String
    Property TranslatedHandlerDescription As String
    Property TranslatedHandlerComment As String
    Property MenuOrder As String
    Property EditParameters As String

End Interface
