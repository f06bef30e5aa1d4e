''' <summary>
''' Holds schema, name, code and type of a queryable object. The setters normalise these values, and
''' derived classes react through QueryObjectChanged.
''' </summary>
Public Class DbObjectInfo
    Implements IDbObjectInfo

#Region "IDbObjectInfo"
    Private _ObjectSchema As String
    Private _ObjectName As String
    Private _ObjectCode As String
    ''' <summary>
    ''' The handler makes every effective TypeName change re-run FixSchemaAndName, so setting the
    ''' type after the name still splits the name.
    ''' </summary>
    Private _ObjectType As New DbObjectType(Nothing, AddressOf FixSchemaAndName)

    ''' <summary>
    ''' The translated description of the object
    ''' </summary>
    Public Property TranslatedDescription As String Implements IDbObjectInfo.TranslatedDescription

    ''' <summary>
    ''' The translated comment of the object
    ''' </summary>
    Public Property TranslatedComment As String Implements IDbObjectInfo.TranslatedComment

    Public Property EditProcedureType As String Implements IDbObjectInfo.EditProcedureType

    Public Property InsertProcedure As String Implements IDbObjectInfo.InsertProcedure

    Public Property UpdateProcedure As String Implements IDbObjectInfo.UpdateProcedure

    Public Property DeleteProcedure As String Implements IDbObjectInfo.DeleteProcedure

    ''' <summary>
    ''' Contains the type of the database object
    ''' </summary>
    ''' <value>The type of the object.</value>
    Public ReadOnly Property ObjectType As DbObjectType Implements IDbObjectInfo.ObjectType
        Get
            Return _ObjectType
        End Get
    End Property

    ''' <summary>
    ''' Gets the translated type of the object.
    ''' UDFTABLE -> Function
    ''' </summary>
    ''' <value>The type of the translated.</value>
    Public ReadOnly Property TranslatedType As String Implements IDbObjectInfo.TranslatedType
        Get
            ' OData type names are returned as stored and CUSTOMCODE becomes "custom code". Every
            ' other type is lower-cased, so "UDFTABLE" becomes "udftable".
            If ObjectType.TypeName Is Nothing Then
                Return Nothing
            ElseIf ObjectType.IsOData Then
                Return ObjectType.TypeName
            ElseIf ObjectType.TypeName = "CUSTOMCODE" Then
                Return "custom code"
            Else
                Return ObjectType.TypeName.ToLowerInvariant
            End If
        End Get
    End Property

    ''' <summary>
    ''' Contains the schema of the database object
    ''' </summary>
    ''' <value>The schema of the object.</value>
    Public Property ObjectSchema As String Implements IDbObjectInfo.ObjectSchema
        Get
            Return _ObjectSchema
        End Get
        Set(value As String)
            ' A change of case only, such as "DBO" to "dbo", keeps the old value and raises no
            ' QueryObjectChanged.
            If Not String.Equals(_ObjectSchema, value, StringComparison.OrdinalIgnoreCase) Then
                _ObjectSchema = value
                QueryObjectChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the name of the database object
    ''' </summary>
    ''' <value>The name of the object.</value>
    Public Property ObjectName As String Implements IDbObjectInfo.ObjectName
        Get
            Return _ObjectName
        End Get
        Set(value As String)
            ' The name is split before QueryObjectChanged runs, so handlers already see the final
            ' schema, name and code. As with the schema, a change of case only is ignored.
            If Not String.Equals(_ObjectName, value, StringComparison.OrdinalIgnoreCase) Then
                _ObjectName = value
                FixSchemaAndName()
                QueryObjectChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Contains the code of the database object
    ''' </summary>
    ''' <value>The code of the object.</value>
    Public Property ObjectCode As String Implements IDbObjectInfo.ObjectCode
        Get
            Return _ObjectCode
        End Get
        Set(value As String)
            ' Compared ordinally, so a change of case in code does count. Setting the code does
            ' not re-run FixSchemaAndName.
            If Not String.Equals(_ObjectCode, value, StringComparison.Ordinal) Then
                _ObjectCode = value
                QueryObjectChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets from a qualified TableName a TableSchema and a TableName. If set to a simple name: Table
    ''' </summary>
    ''' <param name="queryObject">A qualified TableName</param>
    ''' <remarks>E.g.: dbo.Table or "dbo"."Table"</remarks>
    Public Sub SetQueryObject(ByVal queryObject As String)
        ' Passes the backing fields rather than the properties, so the setters' change checks and
        ' FixSchemaAndName are bypassed. QueryObjectChanged is raised even if nothing changed.
        DbSqlHelper.ParseQueryObject(queryObject, _ObjectSchema, _ObjectName)
        QueryObjectChanged()
    End Sub

    Private _TranslatedName As String
    ''' <summary>
    ''' Gets or Sets the TranslatedName property. 
    ''' Get: This property (normaly) takes the ObjectName and Schema of the query-table
    ''' If the TranslatedName property is set, this value will be returned by Get TranslatedName.
    ''' </summary>
    ''' <value>The translated name.</value>
    Public Property TranslatedName As String Implements IDbObjectInfo.TranslatedName
        Get
            ' An explicitly set value always wins, and an empty or Nothing name is returned as it
            ' is.
            If Not String.IsNullOrEmpty(_TranslatedName) Then
                Return _TranslatedName
            ElseIf String.IsNullOrEmpty(ObjectName) Then
                Return ObjectName
            ElseIf ObjectType.IsHttp Then
                ' cleanup SAP.T000.json?ObjectName=CODE.CODE&$format=json
                If ObjectName.IndexOf("?"c) > 0 AndAlso ObjectName.IndexOf("http", StringComparison.Ordinal) <> 0 Then
                    Return ObjectName.Substring(0, ObjectName.IndexOf("?"c))
                Else
                    Return ObjectName
                End If
            ElseIf String.IsNullOrEmpty(_ObjectSchema) Then
                Return ObjectName
            ElseIf ObjectType.IsOData Then
                Return _ObjectSchema & "." & _ObjectName
            ElseIf ObjectType.IsDbObject Then
                Return _ObjectSchema & "." & _ObjectName
            Else
                Return ObjectName
            End If
        End Get
        Set(ByVal value As String)
            _TranslatedName = value
        End Set
    End Property

    ''' <summary>
    ''' If schema not set: dbo.table -> schema=dbo, table=table
    ''' </summary>
    Private Sub FixSchemaAndName()
        ' The steps run in this order: detect HTTP, split an HTTP name into name and query,
        ' otherwise split a qualified database name. The fields are written directly, so no change
        ' event is raised here and callers raise it.
        If Not String.IsNullOrEmpty(_ObjectName) Then
            ' Setting TypeName fires this handler, so the method re-enters once and performs the
            ' HTTP split below. The outer call then finds _ObjectCode filled and skips that split.
            If ObjectType.TypeName Is Nothing _
                AndAlso String.IsNullOrEmpty(ObjectSchema) _
                AndAlso String.IsNullOrEmpty(ObjectCode) _
                AndAlso Not String.IsNullOrEmpty(GetHttpObjectQuery(_ObjectName)) Then
                ' Issue: 5.61 HTTP type detection and object type is unknown
                _ObjectType.TypeName = DbObjectTypeHelper.KeywordHttp
            End If
            ' An existing code is kept, so an explicit ObjectCode is never overwritten by the
            ' query taken from the name.
            If ObjectType.IsHttp AndAlso String.IsNullOrEmpty(_ObjectCode) Then
                ' For HTTP objects query part is in Object name
                ' Example: SAP.CSKC.json?Controllingarea=Mandt&$filter=LtbAktiv eq 0x01
                Dim httpObjectQuery = GetHttpObjectQuery(_ObjectName)
                If Not String.IsNullOrEmpty(httpObjectQuery) Then
                    _ObjectCode = httpObjectQuery
                    _ObjectName = GetHttpObjectName(_ObjectName)
                    _ObjectSchema = _ObjectType.TypeName.ToUpperInvariant
                    Exit Sub
                End If
            ElseIf String.IsNullOrEmpty(_ObjectSchema) Then
                ' no schema set
                If ObjectType.IsDbObject OrElse ObjectType.IsOData Then
                    ' we know this type, set schema
                    ' for rfc queries these types are not set (search strings)
                    Dim schema = DbSqlHelper.GetObjectSchema(_ObjectName)
                    Dim name = DbSqlHelper.GetObjectName(_ObjectName)
                    ' The name is replaced only when a schema was found, so an unqualified name is
                    ' left as it is.
                    If Not String.IsNullOrEmpty(schema) Then
                        _ObjectSchema = schema
                        _ObjectName = name
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Function GetHttpObjectQuery(ByVal queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return Nothing
        If queryObject.IndexOf("http", StringComparison.Ordinal) < 0 Then Return Nothing
        If queryObject.IndexOf("=http://", StringComparison.Ordinal) >= 0 Then Return queryObject.Substring(queryObject.IndexOf("=http://", StringComparison.Ordinal) + 1)
        If queryObject.IndexOf("=https://", StringComparison.Ordinal) >= 0 Then Return queryObject.Substring(queryObject.IndexOf("=https://", StringComparison.Ordinal) + 1)
        If queryObject.StartsWith("http://", StringComparison.Ordinal) OrElse queryObject.StartsWith("https://", StringComparison.Ordinal) Then Return queryObject
        Return Nothing
    End Function
    Private Shared Function GetHttpObjectName(ByVal queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return queryObject
        If queryObject.IndexOf("=http", StringComparison.Ordinal) < 0 Then Return queryObject
        Return queryObject.Substring(0, queryObject.IndexOf("=http", StringComparison.Ordinal))
    End Function
    ''' <summary>
    ''' Returns the text after the first "=", so "Q=SELECT 1" gives "SELECT 1". It gives Nothing
    ''' when "=" is the first or last character or is followed by a space. The last-character check
    ''' guarantees that Substring(eqPos, 2) has two characters to read.
    ''' </summary>
    Private Shared Function GetDbCodeQuery(ByVal queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return queryObject
        Dim eqPos = queryObject.IndexOf("="c)
        If eqPos <= 0 OrElse eqPos = queryObject.Length - 1 Then Return Nothing
        If queryObject.Substring(eqPos, 2) = "= " Then Return Nothing
        Return queryObject.Substring(eqPos + 1)
    End Function
    ''' <summary>
    ''' The counterpart of GetDbCodeQuery, which returns the whole text in exactly the cases where
    ''' GetDbCodeQuery returns Nothing.
    ''' </summary>
    Private Shared Function GetDbCodeName(ByVal queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return queryObject
        Dim eqPos = queryObject.IndexOf("="c)
        If eqPos <= 0 OrElse eqPos = queryObject.Length - 1 Then Return queryObject
        If queryObject.Substring(eqPos, 2) = "= " Then Return queryObject
        Return queryObject.Substring(0, eqPos)
    End Function

    ''' <summary>
    ''' Copy data from the passed object.
    ''' </summary>
    ''' <param name="objectInfo"></param>
    Public Sub CopyFromObjectInfo(ByVal objectInfo As IDbObjectInfo) Implements IDbObjectInfo.CopyFromObjectInfo
        ' A Nothing source is ignored.
        If objectInfo IsNot Nothing Then
            With objectInfo
                Me.InsertProcedure = .InsertProcedure
                Me.UpdateProcedure = .UpdateProcedure
                Me.DeleteProcedure = .DeleteProcedure
                Me.EditProcedureType = .EditProcedureType
                ' Reads the source's getter, so a name the source only derived is stored here as a
                ' fixed value and overrides this object's own derivation.
                Me.TranslatedName = .TranslatedName
                Me.TranslatedDescription = .TranslatedDescription
                Me.TranslatedComment = .TranslatedComment

                ' Identity fields are copied only when they differ. They are written to the fields
                ' so that a single QueryObjectChanged follows instead of one per setter.
                If Not EqualSchemaNameTypeCode(Me, objectInfo) Then
                    _ObjectSchema = objectInfo.ObjectSchema
                    _ObjectName = objectInfo.ObjectName
                    _ObjectCode = objectInfo.ObjectCode
                    ' Set after the fields, so if the type changes, FixSchemaAndName works on the
                    ' copied name, schema and code.
                    Me.ObjectType.TypeName = objectInfo.ObjectType.TypeName
                    QueryObjectChanged() ' update KeyFields, Fields etc
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reports if the Schema, Name, Type and Code properties are the same
    ''' </summary>
    Public Shared Function EqualSchemaNameTypeCode(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        ElseIf Not EqualSchemaNameType(objA, objB) Then
            Return False
        ElseIf Not String.Equals(objA.ObjectCode, objB.ObjectCode, StringComparison.Ordinal) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reports if the Schema, Name and Type properties are the same
    ''' </summary>
    Public Shared Function EqualSchemaNameType(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        ElseIf Not String.Equals(objA.ObjectName, objB.ObjectName, StringComparison.Ordinal) Then
            Return False
        ElseIf Not EqualSchemaType(objA, objB) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Reports if the Schema and Name property is the same
    ''' </summary>
    Public Shared Function EqualSchemaName(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        ElseIf Not String.Equals(objA.ObjectName, objB.ObjectName, StringComparison.Ordinal) Then
            Return False
        ElseIf objA.ObjectSchema Is Nothing AndAlso objB.ObjectSchema Is Nothing Then
            Return True
        ElseIf objA.ObjectSchema IsNot Nothing AndAlso objB.ObjectSchema IsNot Nothing Then
            Return String.Equals(objA.ObjectSchema, objB.ObjectSchema, StringComparison.Ordinal)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reports if the Schema and Type properties are the same. 
    ''' Treats TABLENAME and TABLE.TABLENAME as the same.
    ''' </summary>
    Public Shared Function EqualSchemaType(ByVal objA As IDbObjectInfo, ByVal objB As IDbObjectInfo) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        ElseIf Not DbObjectType.Equals(objA.ObjectType, objB.ObjectType) Then
            Return False
        ElseIf objA.ObjectSchema Is Nothing AndAlso objB.ObjectSchema Is Nothing Then
            Return True
        ElseIf objA.ObjectSchema IsNot Nothing AndAlso objB.ObjectSchema IsNot Nothing Then
            Return String.Equals(objA.ObjectSchema, objB.ObjectSchema, StringComparison.Ordinal)
        ElseIf objA.ObjectSchema Is Nothing Then
            Return String.Equals(objB.ObjectSchema, objB.ObjectType.TypeName, StringComparison.OrdinalIgnoreCase)
        Else
            Return String.Equals(objA.ObjectSchema, objA.ObjectType.TypeName, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

#End Region

    ''' <summary>
    ''' Call this procedure if a object details change.
    ''' </summary>
    Protected Overridable Sub QueryObjectChanged()
        ' do nothing in the base class
    End Sub

End Class
