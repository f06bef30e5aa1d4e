''' <summary>
''' Extends the base field description with default value and nullability, identity, computed and
''' primary-key flags, all stored as strings.
''' </summary>
Public Interface IDbFieldInfo
    Inherits IDbFieldBaseInfo

    Property ColumnDefault As String
    Property IsNullable As String
    Property IsIdentity As String
    Property IsComputed As String
    Property IsPrimaryKey As String

End Interface
