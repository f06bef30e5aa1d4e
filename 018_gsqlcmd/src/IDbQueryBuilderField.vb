''' <summary>
''' Per-column settings a query builder uses to generate statements: type details, key, identity,
''' nullability and computed flags, context and output parameter roles, and the writable SkipSelect
''' and DoNotSave switches.
''' </summary>
Public Interface IDbQueryBuilderField
    ReadOnly Property Name As String
    ReadOnly Property DataType As String
    ReadOnly Property DataTypeProperties As DbDataTypeProperties
    ReadOnly Property IsPrimaryKey As Boolean
    ReadOnly Property IsIdentity As Boolean
    ReadOnly Property IsNullable As Boolean
    ReadOnly Property IsComputed As Boolean
    ReadOnly Property IsContextParameter As Boolean
    ReadOnly Property IsOutputParameter As Boolean
    Property SkipSelect As Boolean
    Property DoNotSave As Boolean
End Interface
