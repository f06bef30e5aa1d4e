''' <summary>
''' What fields and parameters share: name, type as the catalog gives it, translation, value query
''' and value list. DataTypeProperties is looked up on Connection's provider.
''' </summary>
Public MustInherit Class DbFieldBaseInfo
    Implements IDbFieldBaseInfo

    ''' <summary>
    ''' DataTypeProperties reads Provider from this connection, so it returns Nothing until
    ''' Connection is assigned.
    ''' </summary>
    Public Property Connection As DbObjectConnection

    Public Property Name As String Implements IDbFieldBaseInfo.Name
    Public Property DataType As String Implements IDbFieldBaseInfo.DataType
    ''' <summary>
    ''' MaxLength, Precision and Scale stay as catalog text and are handed unparsed, with DataType,
    ''' to DbDataTypes.GetDataTypeProperties.
    ''' </summary>
    Public Property MaxLength As String Implements IDbFieldBaseInfo.MaxLength
    Public Property Precision As String Implements IDbFieldBaseInfo.Precision
    Public Property Scale As String Implements IDbFieldBaseInfo.Scale
    Public Property OrdinalPosition As String Implements IDbFieldBaseInfo.OrdinalPosition
    Public Property ParameterMode As String Implements IDbFieldBaseInfo.ParameterMode
    Public Property TranslatedName As String Implements IDbFieldBaseInfo.TranslatedName
    Public Property TranslatedDescription As String Implements IDbFieldBaseInfo.TranslatedDescription

    ''' <summary>
    ''' Created once per instance and never reassigned, so every read of ValueQueryType returns the
    ''' same object.
    ''' </summary>
    Private ReadOnly _ValueQueryType As New DbObjectType()
    Public ReadOnly Property ValueQueryType As DbObjectType Implements IDbFieldBaseInfo.ValueQueryType
        Get
            Return _ValueQueryType
        End Get
    End Property
    Public Property ValueQuerySchema As String Implements IDbFieldBaseInfo.ValueQuerySchema
    Public Property ValueQueryName As String Implements IDbFieldBaseInfo.ValueQueryName
    Public Property ValueQueryCode As String Implements IDbFieldBaseInfo.ValueQueryCode
    Public Property HasValueNames As Boolean Implements IDbFieldBaseInfo.HasValueNames

    ''' <summary>
    ''' Values stays Nothing until SetValues is called, and SetValues may also be given Nothing.
    ''' </summary>
    Private _Values As IList(Of KeyValuePair(Of String, Object))
    Public ReadOnly Property Values As IList(Of KeyValuePair(Of String, Object))
        Get
            Return _Values
        End Get
    End Property

    Public Sub SetValues(ByVal values As IList(Of KeyValuePair(Of String, Object))) Implements IDbFieldBaseInfo.SetValues
        ' Stores the list reference itself, so later changes the caller makes to that list show
        ' through Values.
        _Values = values
    End Sub

    ''' <summary>
    ''' Nothing while Connection is not set.
    ''' </summary>
    Public ReadOnly Property DataTypeProperties As DbDataTypeProperties Implements IDbFieldBaseInfo.DataTypeProperties
        Get
            If Connection Is Nothing Then Return Nothing
            ' Looked up again on every read from the current DataType, MaxLength, Precision and
            ' Scale, so a change to any of them is seen on the next read.
            Return DbDataTypes.GetDataTypeProperties(Connection.Provider, DataType, MaxLength, Precision, Scale)
        End Get
    End Property

    ''' <summary>
    ''' Catalog flags come as text: YES, TRUE or 1 (and for keys PRI) count as set.
    ''' </summary>
    Protected Shared Function IsFlagSet(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        ' Trimming and upper-casing make the match case- and space-insensitive, so " yes " and
        ' "True" give True, while "NO", "0" and "N" fall through to False.
        Select Case value.Trim().ToUpperInvariant()
            Case "YES", "TRUE", "1", "Y", "PRI"
                Return True
        End Select
        Return False
    End Function

End Class
