''' <summary>
''' The context and output flags are read-only. SkipSelect and DoNotSave can be set.
''' </summary>
Public Interface IDbQueryBuilderField
    ReadOnly Property IsContextParameter As Boolean
    ReadOnly Property IsOutputParameter As Boolean
    Property SkipSelect As Boolean
    Property DoNotSave As Boolean
End Interface
