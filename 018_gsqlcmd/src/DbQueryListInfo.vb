''' <summary>
''' Holds a query object's schema, name and version, and derives combined names from them. The
''' QueryObject getter joins schema and name with a dot, or returns the name alone when the schema
''' is null or empty: schema "dbo" with name "Orders" gives "dbo.Orders", and an empty schema gives
''' "Orders". Its setter splits the text through DbSqlHelper.GetObjectSchema and GetObjectName, so
''' assigning QueryObject overwrites both ObjectSchema and ObjectName. TranslatedName falls back to
''' QueryObject until a non-empty value is set, so until then it follows later schema or name
''' changes.
''' </summary>
Public Class DbQueryListInfo
    Implements IDbQueryListInfo

#Region "Properties"

    Private _ObjectSchema As String
    Public Property ObjectSchema() As String Implements IDbQueryListInfo.ObjectSchema
        Get
            Return _ObjectSchema
        End Get
        Set(ByVal value As String)
            _ObjectSchema = value
        End Set
    End Property

    Private _ObjectName As String
    Public Property ObjectName() As String Implements IDbQueryListInfo.ObjectName
        Get
            Return _ObjectName
        End Get
        Set(ByVal value As String)
            _ObjectName = value
        End Set
    End Property

    Private _Version As String
    Public Property Version() As String Implements IDbQueryListInfo.Version
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            _Version = value
        End Set
    End Property

    Public Property QueryObject() As String Implements IDbQueryListInfo.QueryObject
        Get
            If System.String.IsNullOrEmpty(_ObjectSchema) Then
                Return _ObjectName
            Else
                Return _ObjectSchema & "." & _ObjectName
            End If
        End Get
        Set(ByVal value As String)
            Me.ObjectSchema = DbSqlHelper.GetObjectSchema(value)
            Me.ObjectName = DbSqlHelper.GetObjectName(value)
        End Set
    End Property

    Private _TranslatedName As String
    Public Property TranslatedName() As String Implements IDbQueryListInfo.TranslatedName
        Get
            If String.IsNullOrEmpty(_TranslatedName) Then
                Return QueryObject
            Else
                Return _TranslatedName
            End If
        End Get
        Set(ByVal value As String)
            _TranslatedName = value
        End Set
    End Property

#End Region

End Class
