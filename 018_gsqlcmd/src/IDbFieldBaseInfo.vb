''' <summary>
''' Shared description of a field or parameter: name, type with length, precision and scale as
''' strings, ordinal position and parameter mode, translated captions, and an optional value query
''' identified by schema, name and code. SetValues fills the members from a list of key and value
''' pairs.
''' </summary>
Public Interface IDbFieldBaseInfo
    Property Name As String
    Property DataType As String
    Property MaxLength As String
    Property Precision As String
    Property Scale As String
    ReadOnly Property DataTypeProperties As DbDataTypeProperties
    Property OrdinalPosition As String
    Property ParameterMode As String
    Property TranslatedName As String
    Property TranslatedDescription As String
    ReadOnly Property ValueQueryType As DbObjectType
    Property ValueQuerySchema As String
    Property ValueQueryName As String
    Property ValueQueryCode As String
    Property HasValueNames As Boolean
    Sub SetValues(ByVal values As IList(Of KeyValuePair(Of String, Object)))
End Interface
