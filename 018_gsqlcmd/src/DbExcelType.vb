''' <summary>
''' Broad value categories used when mapping database column types, including Unknown and
''' NotSupported for types with no mapping.
''' </summary>
Public Enum DbExcelType
    Unknown
    NotSupported
    NullType
    StringType
    IntegerType
    DoubleType
    BooleanType
    DateTimeType
    DateType
    TimeType
    DateTimeOffsetType
    GuidType
    VariantType
    RefCursor
    ImageType
End Enum
