''' <summary>
''' A table or view column as DatabaseLoader reads it. The catalog's text flags are also given as
''' Booleans to the query builders.
''' </summary>
Public Class DbFieldInfo
    Inherits DbFieldBaseInfo
    Implements IDbFieldInfo, IDbQueryBuilderField

    ''' <summary>
    ''' These five flags hold the catalog text as loaded. The Boolean query-builder views below pass
    ''' them through IsFlagSet again on every read.
    ''' </summary>
    Public Property ColumnDefault As String Implements IDbFieldInfo.ColumnDefault
    Public Property IsNullable As String Implements IDbFieldInfo.IsNullable
    Public Property IsIdentity As String Implements IDbFieldInfo.IsIdentity
    Public Property IsComputed As String Implements IDbFieldInfo.IsComputed
    Public Property IsPrimaryKey As String Implements IDbFieldInfo.IsPrimaryKey

    ''' <summary>
    ''' Not set by this class, so both stay False unless a caller assigns them.
    ''' </summary>
    Public Property SkipSelect As Boolean Implements IDbQueryBuilderField.SkipSelect
    Public Property DoNotSave As Boolean Implements IDbQueryBuilderField.DoNotSave

    ''' <summary>
    ''' The IDbQueryBuilderField members are Private explicit implementations, reachable only
    ''' through that interface, and they forward the base class values unchanged.
    ''' </summary>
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

    Private ReadOnly Property QueryBuilderIsPrimaryKey As Boolean Implements IDbQueryBuilderField.IsPrimaryKey
        Get
            ' For example, "PRI" or "yes" gives True, while an empty value or Nothing gives False.
            Return IsFlagSet(IsPrimaryKey)
        End Get
    End Property

    Private ReadOnly Property QueryBuilderIsIdentity As Boolean Implements IDbQueryBuilderField.IsIdentity
        Get
            Return IsFlagSet(IsIdentity)
        End Get
    End Property

    Private ReadOnly Property QueryBuilderIsNullable As Boolean Implements IDbQueryBuilderField.IsNullable
        Get
            Return IsFlagSet(IsNullable)
        End Get
    End Property

    Private ReadOnly Property QueryBuilderIsComputed As Boolean Implements IDbQueryBuilderField.IsComputed
        Get
            Return IsFlagSet(IsComputed)
        End Get
    End Property

    ''' <summary>
    ''' A table column is never a context or output parameter, so both members return a constant
    ''' False.
    ''' </summary>
    Private ReadOnly Property IsContextParameter As Boolean Implements IDbQueryBuilderField.IsContextParameter
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property IsOutputParameter As Boolean Implements IDbQueryBuilderField.IsOutputParameter
        Get
            Return False
        End Get
    End Property

End Class
