''' <summary>
''' Describes a database (object) type by storing a upper case type name.
''' </summary>
''' <remarks></remarks>
Public Class DbObjectType

    ''' <summary>
    ''' Set only by the three-argument constructor, and when Nothing, type changes notify no one.
    ''' </summary>
    Private TypeChanged As System.Action
    Private _TypeName As String
    ''' <summary>
    ''' Compares type names ignoring case. Two types whose names are both Nothing are equal, as are
    ''' two Nothing types.
    ''' </summary>
    Public Shared Shadows Function Equals(ByVal typeA As DbObjectType, ByVal typeB As DbObjectType) As Boolean
        If typeA Is Nothing AndAlso typeB Is Nothing Then
            Return True
        ElseIf typeA Is Nothing OrElse typeB Is Nothing Then
            Return False
        Else
            Return String.Equals(typeA.TypeName, typeB.TypeName, StringComparison.OrdinalIgnoreCase)
        End If
    End Function
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Goes through the property, but TypeChanged is still Nothing here, so no handler runs.
    ''' </summary>
    Public Sub New(ByVal typeName As String)
        Me.TypeName = typeName
    End Sub
    ''' <summary>
    ''' only those users how are interested in changes has to set this
    ''' </summary>
    ''' <param name="typeName"></param>
    ''' <param name="typeChangedHandler"></param>
    Public Sub New(ByVal typeName As String, ByVal typeChangedHandler As Action)
        ' Assigns the field directly so that the handler does not run for the initial value,
        ' before the owner's own fields exist.
        _TypeName = typeName
        Me.TypeChanged = typeChangedHandler
    End Sub
    ''' <summary>
    ''' Returns Nothing for a type without a name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return TypeName
    End Function

#Region "Object Type"
    ''' <summary>
    ''' Contains the type of the database object in upper case
    ''' </summary>
    ''' <value>The type of the object.</value>
    Public Property TypeName() As String
        Get
            Return _TypeName
        End Get
        Set(ByVal value As String)
            ' The value is stored as given and never upper-cased here. A change of case only, such
            ' as "table" to "TABLE", keeps the old text and fires no handler.
            If Not String.Equals(value, _TypeName, StringComparison.OrdinalIgnoreCase) Then
                _TypeName = value
                If TypeChanged IsNot Nothing Then
                    TypeChanged.Invoke()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True for both Nothing and an empty string.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Is this ObjectType supported in the query-table-list.
    ''' </summary>
    Public ReadOnly Property IsQueryListSupported() As Boolean
        Get
            ' An unknown (empty) type counts as supported here and for metadata, but not for
            ' fields, parameters or command values.
            Return IsDbObject OrElse _
                    IsDbCode OrElse _
                    IsOData OrElse _
                    IsEmpty
        End Get
    End Property

    ''' <summary>
    ''' Is this ObjectType supported for metadata?
    ''' </summary>
    Public ReadOnly Property IsMetadataSupported() As Boolean
        Get
            Return IsDbObject OrElse _
                    IsDbCode OrElse _
                    IsDbCustomCode OrElse _
                    IsOData OrElse _
                    IsHttp OrElse _
                    IsText OrElse _
                    IsEmpty
        End Get
    End Property

    ''' <summary>
    ''' Returns true if this type is supported for process control changes
    ''' </summary>
    Public ReadOnly Property IsCommandValuesSupported As Boolean
        Get
            ' Includes CMD and MACRO, which support neither fields nor metadata.
            Return IsDbObject OrElse _
                IsDbCode OrElse _
                IsDbCustomCode OrElse _
                IsOData OrElse _
                IsHttp OrElse _
                IsText OrElse _
                IsRunCmd OrElse _
                IsRunMacro
        End Get
    End Property

    ''' <summary>
    ''' Is this ObjectType supported for fields?
    ''' </summary>
    Public ReadOnly Property IsFieldsSupported() As Boolean
        Get
            Return IsDbObject OrElse _
                    IsDbCode OrElse _
                    IsOData OrElse _
                    IsHttp OrElse _
                    IsText
        End Get
    End Property

    ''' <summary>
    ''' Is this ObjectType supported for parameters?
    ''' </summary>
    Public ReadOnly Property IsParametersSupported() As Boolean
        Get
            ' EntitySet supports parameters but not parameter details, and CMD and MACRO likewise
            ' appear only here.
            Return IsDbRoutine OrElse _
                    IsODataFunctionImport OrElse _
                    IsODataEntitySet OrElse _
                    IsDbCode OrElse IsDbCustomCode OrElse _
                    IsHttp OrElse _
                    IsText OrElse _
                   IsRunCmd OrElse IsRunMacro
        End Get
    End Property

    ''' <summary>
    ''' Is this ObjectType supported for parameter details?
    ''' </summary>
    Public ReadOnly Property IsParameterInfoSupported() As Boolean
        Get
            Return IsDbRoutine OrElse _
                    IsODataFunctionImport OrElse _
                    IsDbCode OrElse IsDbCustomCode OrElse _
                    IsHttp OrElse _
                    IsText
        End Get
    End Property

    ''' <summary>
    ''' Is the ObjectCode property supported? 
    ''' Or does this type generate code by class?
    ''' </summary>
    Public ReadOnly Property IsObjectCodeSupported() As Boolean
        Get
            ' Only these types keep their content in ObjectCode. HTTP gets it from the name in
            ' DbObjectInfo.FixSchemaAndName.
            Return IsDbCode OrElse IsHttp OrElse IsText OrElse IsRunCmd OrElse IsRunMacro
        End Get
    End Property


    Public ReadOnly Property IsMenuSeparator() As Boolean
        Get
            Return DbObjectTypeHelper.IsMenuSeparator(_TypeName)
        End Get
    End Property
    Public ReadOnly Property IsRunRefresh() As Boolean
        Get
            Return DbObjectTypeHelper.IsRunRefresh(_TypeName)
        End Get
    End Property
    ''' <summary>
    ''' Is the type RunMacro
    ''' </summary>
    Public ReadOnly Property IsRunMacro() As Boolean
        Get
            Return DbObjectTypeHelper.IsRunMacro(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Is the type RunCmd
    ''' </summary>
    Public ReadOnly Property IsRunCmd() As Boolean
        Get
            Return DbObjectTypeHelper.IsRunCmd(_TypeName)
        End Get
    End Property

    Public ReadOnly Property IsQueryTableSupported() As Boolean
        Get
            ' An empty type counts as supported, and only TEXT, HTTP and OData types are excluded.
            Return Not IsText AndAlso Not IsWeb
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is TEXT
    ''' </summary>
    Public ReadOnly Property IsText() As Boolean
        Get
            Return DbObjectTypeHelper.IsText(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is HTTP
    ''' </summary>
    Public ReadOnly Property IsHttp() As Boolean
        Get
            Return DbObjectTypeHelper.IsHttp(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is CODE
    ''' </summary>
    Public ReadOnly Property IsDbCode() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbCode(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is CustomCODE
    ''' </summary>
    Public ReadOnly Property IsDbCustomCode() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbCustomCode(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is ComplexSelect (QUERY)
    ''' </summary>
    Public ReadOnly Property IsDbComplexSelect() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbComplexQuery(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is TABLE
    ''' </summary>
    Public ReadOnly Property IsDbTable() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbTable(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is VIEW
    ''' </summary>
    Public ReadOnly Property IsDbView() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbView(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if the type is TABLE or VIEW
    ''' </summary>
    Public ReadOnly Property IsDbTableOrView() As Boolean
        Get
            Return IsDbTable OrElse IsDbView
        End Get
    End Property
    ''' <summary>
    ''' Checks if type is ROUTINE
    ''' </summary>
    Public ReadOnly Property IsDbRoutine() As Boolean
        Get
            Return DbObjectTypeHelper.IsDbRoutine(_TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if type is <c>EntitySet</c>
    ''' </summary>
    Public ReadOnly Property IsODataEntitySet As Boolean
        Get
            Return DbObjectTypeHelper.IsODataEntitySet(Me._TypeName)
        End Get
    End Property
    ''' <summary>
    ''' Checks if type is <c>FunctionImport</c>
    ''' </summary>
    Public ReadOnly Property IsODataFunctionImport As Boolean
        Get
            Return DbObjectTypeHelper.IsODataFunctionImport(Me._TypeName)
        End Get
    End Property

    ''' <summary>
    ''' Checks if type is ROUTINE or TABLE or VIEW
    ''' </summary>
    Public ReadOnly Property IsDbObject() As Boolean
        Get
            ' Excludes QUERY, CODE and CUSTOMCODE, which IsDb includes.
            Return IsDbTableOrView OrElse IsDbRoutine
        End Get
    End Property

    ''' <summary>
    ''' Checks if type is <c>service</c>, OData, 
    ''' including <c>FunctionImport</c> and <c>EntitySet</c>
    ''' </summary>
    Public ReadOnly Property IsOData As Boolean
        Get
            Return IsODataEntitySet OrElse IsODataFunctionImport
        End Get
    End Property

    ''' <summary>
    ''' Checks if type is a database type: ComplexSelect, DbObject, CODE, CustomCODE
    ''' </summary>
    Public ReadOnly Property IsDb As Boolean
        Get
            Return _
                IsDbTableOrView _
                OrElse IsDbRoutine _
                OrElse IsDbComplexSelect _
                OrElse IsDbCode _
                OrElse IsDbCustomCode
        End Get
    End Property

    ''' <summary>
    ''' Checks if type is of HTTP, Service (OData)
    ''' </summary>
    Public ReadOnly Property IsWeb As Boolean
        Get
            ' True exactly when IsHttp or IsOData is true.
            Return _
                IsHttp _
                OrElse IsODataEntitySet _
                OrElse IsODataFunctionImport
        End Get
    End Property

#End Region

End Class
