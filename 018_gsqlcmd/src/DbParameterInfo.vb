''' <summary>
''' A routine parameter as DatabaseLoader reads it. An OUT parameter is left out of generated
''' calls; IN and INOUT take values.
''' </summary>
Public Class DbParameterInfo
    Inherits DbFieldBaseInfo
    Implements IDbParameterInfo, IDbQueryBuilderField

    ''' <summary>
    ''' Not set by this class, so both stay False unless a caller assigns them.
    ''' </summary>
    Public Property SkipSelect As Boolean Implements IDbQueryBuilderField.SkipSelect
    Public Property DoNotSave As Boolean Implements IDbQueryBuilderField.DoNotSave

    Public ReadOnly Property IsOutputParameter As Boolean Implements IDbQueryBuilderField.IsOutputParameter
        Get
            ' The match is exact and ignores case: "out" gives True, while "IN", "INOUT" or a
            ' ParameterMode of Nothing gives False.
            Return String.Equals(ParameterMode, "OUT", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' A parameter is never reported as a context parameter.
    ''' </summary>
    Private ReadOnly Property IsContextParameter As Boolean Implements IDbQueryBuilderField.IsContextParameter
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property QueryBuilderName As String Implements IDbQueryBuilderField.Name
        Get
            Return Name
        End Get
    End Property

    Private ReadOnly Property QueryBuilderDataType As String Implements IDbQueryBuilderField.DataType
        Get
            Return DataType
        End Get
    End Property

    Private ReadOnly Property QueryBuilderDataTypeProperties As DbDataTypeProperties Implements IDbQueryBuilderField.DataTypeProperties
        Get
            Return DataTypeProperties
        End Get
    End Property

    ''' <summary>
    ''' Key, identity and computed are fixed at False for every parameter, whatever the catalog
    ''' holds.
    ''' </summary>
    Private ReadOnly Property IsPrimaryKey As Boolean Implements IDbQueryBuilderField.IsPrimaryKey
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IsIdentity As Boolean Implements IDbQueryBuilderField.IsIdentity
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IsNullable As Boolean Implements IDbQueryBuilderField.IsNullable
        Get
            ' Every parameter reports itself as nullable, with no catalog flag consulted.
            Return True
        End Get
    End Property

    Private ReadOnly Property IsComputed As Boolean Implements IDbQueryBuilderField.IsComputed
        Get
            Return False
        End Get
    End Property

End Class
