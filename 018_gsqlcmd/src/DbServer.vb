' Describes one database server type as a set of capability flags and SQL text formats. Each holds
' a generic default, and the Protected setters let derived classes override it. The constructor
' records the server type and builds the DbDataTypes collection for this instance. The naming
' helpers strip brackets and then either join the parts plainly or wrap each part in
' ObjectNameFormat, depending on whether a part contains a dot. The execute, row and parameter
' formats are plain composite format strings that callers fill in. Equality and ordering look only
' at ServerType.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text

Public Class DbServer

#Region "General"

    ''' <summary>
    ''' While no non-empty name has been set, Name reports the ServerType enum member's text instead
    ''' of returning empty.
    ''' </summary>
    Private _Name As String
    Public Property Name As String
        Get
            If String.IsNullOrEmpty(_Name) Then
                Return _ServerType.ToString()
            Else
                Return _Name
            End If
        End Get
        Protected Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' NotInitialized lasts only until the constructor stores the real type; IsSaveToDB treats it
    ''' like Unknown.
    ''' </summary>
    Private _ServerType As DbServerType = DbServerType.NotInitialized
    Public ReadOnly Property ServerType As DbServerType
        Get
            Return _ServerType
        End Get
    End Property

    ''' <summary>
    ''' This Friend field is assigned from elsewhere in the assembly, and Queries stays Nothing
    ''' until that happens.
    ''' </summary>
    Friend _Queries As IDbServerQueries
    Friend ReadOnly Property Queries As IDbServerQueries
        Get
            Return Me._Queries
        End Get
    End Property

    Private _DefaultProvider As String
    Public Property DefaultProvider As String
        Get
            Return _DefaultProvider
        End Get
        Set(value As String)
            _DefaultProvider = value
        End Set
    End Property

#End Region

#Region "Connection"

    ''' <summary>
    ''' A colon by default; only derived classes can change it.
    ''' </summary>
    Private _PortDelimiter As String = ":"
    Public Property PortDelimiter As String
        Get
            Return _PortDelimiter
        End Get
        Protected Set(value As String)
            _PortDelimiter = value
        End Set
    End Property

    ''' <summary>
    ''' The connection flags from here down are per-instance defaults; outside code can read them,
    ''' but only derived classes can change them.
    ''' </summary>
    Private _IsServerSupported As Boolean = True
    Public Property IsServerSupported As Boolean
        Get
            Return _IsServerSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerSupported = value
        End Set
    End Property

    Private _IsServerEmptySupported As Boolean = False
    Public Property IsServerEmptySupported As Boolean
        Get
            Return _IsServerEmptySupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerEmptySupported = value
        End Set
    End Property

    Private _IsDatabaseSupported As Boolean = True
    Public Property IsDatabaseSupported As Boolean
        Get
            Return _IsDatabaseSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseSupported = value
        End Set
    End Property

    Private _IsDatabaseDiscoverable As Boolean = True
    Public Property IsDatabaseDiscoverable As Boolean
        Get
            Return _IsDatabaseDiscoverable
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseDiscoverable = value
        End Set
    End Property

    Private _IsFileNameSupported As Boolean = False
    Public Property IsFileNameSupported As Boolean
        Get
            Return _IsFileNameSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsFileNameSupported = value
        End Set
    End Property

    Private _IsIntegratedSecuritySupported As Boolean = True
    Public Property IsIntegratedSecuritySupported As Boolean
        Get
            Return _IsIntegratedSecuritySupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsIntegratedSecuritySupported = value
        End Set
    End Property

    Private _IsIntegratedSecurityByDefault As Boolean = True
    Public Property IsIntegratedSecurityByDefault As Boolean
        Get
            Return _IsIntegratedSecurityByDefault
        End Get
        Protected Set(ByVal value As Boolean)
            _IsIntegratedSecurityByDefault = value
        End Set
    End Property

    Private _IsUserNameSupported As Boolean = True
    Public Property IsUserNameSupported As Boolean
        Get
            Return _IsUserNameSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsUserNameSupported = value
        End Set
    End Property

    Private _IsPasswordSupported As Boolean = True
    Public Property IsPasswordSupported As Boolean
        Get
            Return _IsPasswordSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsPasswordSupported = value
        End Set
    End Property

    Private _IsPasswordRequired As Boolean = False
    Public Property IsPasswordRequired As Boolean
        Get
            Return _IsPasswordRequired
        End Get
        Protected Set(ByVal value As Boolean)
            _IsPasswordRequired = value
        End Set
    End Property

    Private _IsCommandTimeoutSupported As Boolean = True
    Public Property IsCommandTimeoutSupported As Boolean
        Get
            Return _IsCommandTimeoutSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsCommandTimeoutSupported = value
        End Set
    End Property

    Private _IsServerNameCaseSensitive As Boolean = False
    Public Property IsServerNameCaseSensitive As Boolean
        Get
            Return _IsServerNameCaseSensitive
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerNameCaseSensitive = value
        End Set
    End Property

#End Region

#Region "Data Features"

    ''' <summary>
    ''' Computed from ServerType rather than stored, so any concrete server type reports True and
    ''' only Unknown and NotInitialized report False.
    ''' </summary>
    Public ReadOnly Property IsSaveToDB As Boolean
        Get
            Return (_ServerType <> DbServerType.Unknown) AndAlso (_ServerType <> DbServerType.NotInitialized)
        End Get
    End Property

    ''' <summary>
    ''' A stored flag independent of ServerType, unlike IsOData and IsText below, which compare the
    ''' type directly.
    ''' </summary>
    Private _IsSqlDB As Boolean = True
    Public Property IsSqlDB As Boolean
        Get
            Return _IsSqlDB
        End Get
        Protected Set(ByVal value As Boolean)
            _IsSqlDB = value
        End Set
    End Property

    Public ReadOnly Property IsOData As Boolean
        Get
            Return ServerType = DbServerType.OData
        End Get
    End Property

    Public ReadOnly Property IsText As Boolean
        Get
            Return ServerType = DbServerType.Text
        End Get
    End Property

    Private _IsStoredProcedureSupported As Boolean = True
    Public Property IsStoredProcedureSupported As Boolean
        Get
            Return _IsStoredProcedureSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsStoredProcedureSupported = value
        End Set
    End Property

    Private _IsSchemaRequired As Boolean = True
    Public Property IsSchemaRequired As Boolean
        Get
            Return _IsSchemaRequired
        End Get
        Protected Set(value As Boolean)
            _IsSchemaRequired = value
        End Set
    End Property

    Private _IsSchemaSupported As Boolean = True
    Public Property IsSchemaSupported As Boolean
        Get
            Return _IsSchemaSupported
        End Get
        Protected Set(value As Boolean)
            _IsSchemaSupported = value
        End Set
    End Property

    ''' <summary>
    ''' The uppercase and lowercase flags for objects and columns are separate fields, and each is
    ''' False unless a derived class sets it.
    ''' </summary>
    Private _IsDatabaseObjectInUppercase As Boolean = False
    Public Property IsDatabaseObjectInUppercase As Boolean
        Get
            Return _IsDatabaseObjectInUppercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseObjectInUppercase = value
        End Set
    End Property

    Private _IsDatabaseObjectInLowercase As Boolean = False
    Public Property IsDatabaseObjectInLowercase As Boolean
        Get
            Return _IsDatabaseObjectInLowercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseObjectInLowercase = value
        End Set
    End Property

    Private _IsColumnNameInUppercase As Boolean = False
    Public Property IsColumnNameInUppercase As Boolean
        Get
            Return _IsColumnNameInUppercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsColumnNameInUppercase = value
        End Set
    End Property

    Private _IsColumnNameInLowercase As Boolean = False
    Public Property IsColumnNameInLowercase As Boolean
        Get
            Return _IsColumnNameInLowercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsColumnNameInLowercase = value
        End Set
    End Property

    Private _IsHandlers2Supported As Boolean = False
    Public Property IsHandlers2Supported As Boolean
        Get
            Return _IsHandlers2Supported
        End Get
        Protected Set(value As Boolean)
            _IsHandlers2Supported = value
        End Set
    End Property

    ''' <summary>
    ''' Each instance gets its own set, and membership ignores case under ordinal rules, so "sys" or
    ''' "Information_Schema" also match.
    ''' </summary>
    Private _ReadOnlySchemas As HashSet(Of String) = _
    New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From _
    {
        "SYS", "SYSTEM", "INFORMATION_SCHEMA", "db_owner", "IBMSYS", "SYSCAT", "mysql"
    }
    ''' <summary>
    ''' This returns the live set rather than a copy, so a caller that adds or removes schemas
    ''' changes it for this server instance.
    ''' </summary>
    Public ReadOnly Property ReadOnlySchemas As ISet(Of String)
        Get
            Return Me._ReadOnlySchemas
        End Get
    End Property

#End Region

#Region "SqlFormat"

    ''' <summary>
    ''' The filter uses the "description|pattern" pairing of file dialog filters; by default it
    ''' offers every file.
    ''' </summary>
    Private _FileNameFilter As String = "All files (*.*)|*.*"
    Public Property FileNameFilter As String
        Get
            Return _FileNameFilter
        End Get
        Protected Set(value As String)
            _FileNameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' The default "{0}" leaves names unquoted; a derived format such as "[{0}]" would turn Orders
    ''' into [Orders] wherever GetCanonicObjectInternal applies it.
    ''' </summary>
    Private _ObjectNameFormat As String = "{0}"
    Public Property ObjectNameFormat As String
        Get
            Return _ObjectNameFormat
        End Get
        Protected Set(ByVal value As String)
            _ObjectNameFormat = value
        End Set
    End Property

    Private _ColumnNameFormat As String = "{0}"
    Public Property ColumnNameFormat As String
        Get
            Return _ColumnNameFormat
        End Get
        Protected Set(ByVal value As String)
            _ColumnNameFormat = value
        End Set
    End Property

    Private _ParameterNameFormat As String = "{0} = "
    Public Property ParameterNameFormat As String
        Get
            Return _ParameterNameFormat
        End Get
        Protected Set(ByVal value As String)
            _ParameterNameFormat = value
        End Set
    End Property

    Private _CodeParameterFormat As String = "@{0}"
    Public Property CodeParameterFormat As String
        Get
            Return _CodeParameterFormat
        End Get
        Protected Set(value As String)
            _CodeParameterFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Null or empty counts as friendly, so a missing schema never forces quoting. Any dot makes a
    ''' part unfriendly, because joining it with "." would make the schema boundary ambiguous.
    ''' </summary>
    Private Shared Function IsNameUserFriendly(name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return True
        Return (name.IndexOfAny(New Char() {"."c}) < 0)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty name. After brackets are stripped, a dot inside either
    ''' part sends the pair to GetCanonicObjectInternal, so ObjectNameFormat quotes it; otherwise
    ''' the parts are joined plainly. For example, "dbo" and "Orders" give "dbo.Orders".
    ''' </summary>
    Public Function GetQueryObject(schema As String, name As String) As String
        If String.IsNullOrEmpty(name) Then Return Nothing

        schema = DbSqlHelper.RemoveNameBrackets(schema)
        name = DbSqlHelper.RemoveNameBrackets(name)

        If Not IsNameUserFriendly(name) OrElse _
           Not IsNameUserFriendly(schema) Then
            Return GetCanonicObjectInternal(schema, name)
        End If

        ' The schema is dropped when empty or when the server has no schemas, so "dbo" and
        ' "Orders" become "Orders" if IsSchemaSupported is False.
        If String.IsNullOrEmpty(schema) OrElse Not IsSchemaSupported Then
            Return name
        Else
            Return schema & "." & name
        End If
    End Function

    ''' <summary>
    ''' Splits the single name with DbSqlHelper.ParseQueryObject and always formats the result,
    ''' unlike GetQueryObject, which formats only names containing dots.
    ''' </summary>
    Public Function GetCanonicObject(objectName As String) As String
        If String.IsNullOrEmpty(objectName) Then Return Nothing
        Dim schema As String = Nothing, name As String = Nothing
        DbSqlHelper.ParseQueryObject(objectName, schema, name)
        Return GetCanonicObjectInternal(schema, name)
    End Function

    ''' <summary>
    ''' Returns Nothing only when both parts are Nothing; an empty name with a schema still produces
    ''' formatted text.
    ''' </summary>
    Public Function GetCanonicObject(schema As String, name As String) As String
        If schema Is Nothing AndAlso name Is Nothing Then Return Nothing
        schema = DbSqlHelper.RemoveNameBrackets(schema)
        name = DbSqlHelper.RemoveNameBrackets(name)

        Return GetCanonicObjectInternal(schema, name)
    End Function

    ''' <summary>
    ''' Formats each part separately with ObjectNameFormat and joins them with a dot. With "[{0}]",
    ''' schema "dbo" and name "Orders" give "[dbo].[Orders]", and an empty schema gives "[Orders]".
    ''' InvariantCulture keeps the output independent of the machine's locale.
    ''' </summary>
    Private Function GetCanonicObjectInternal(schema As String, name As String) As String
        If schema Is Nothing AndAlso name Is Nothing Then Return Nothing

        If String.IsNullOrEmpty(schema) OrElse Not IsSchemaSupported Then
            Return String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, name)
        Else
            Return String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, schema) & "." & String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, name)
        End If
    End Function

    ''' <summary>
    ''' Group 1 captures an @-prefixed word only when a space, bracket, comma, comparison or
    ''' arithmetic character precedes it and a space, closing bracket, comma, operator, semicolon or
    ''' line break follows it. The surrounding characters keep an @ inside other text from matching
    ''' on its own.
    ''' </summary>
    Private _SqlParameterPattern As String = "[ (,>+-/*<=](@\w+)[ ),+-/*;\r\n]"
    Public Property SqlParameterPattern As String
        Get
            Return _SqlParameterPattern
        End Get
        Protected Set(value As String)
            _SqlParameterPattern = value
        End Set
    End Property

    ''' <summary>
    ''' The default used by ExecuteFormat for any object type without its own entry in
    ''' ExecuteFormats. The trailing newline puts consecutive calls on separate lines.
    ''' </summary>
    Private _ExecuteProcedureFormat As String = "EXEC {0} {1};" & vbNewLine
    Public Property ExecuteProcedureFormat As String
        Get
            Return _ExecuteProcedureFormat
        End Get
        Protected Set(value As String)
            _ExecuteProcedureFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Keys ignore case under ordinal rules, so "PROCEDURE" and "procedure" find the same format;
    ''' derived classes fill the dictionary through the Protected ExecuteFormats property.
    ''' </summary>
    Private _ExecuteFormats As Dictionary(Of String, String) _
        = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Protected ReadOnly Property ExecuteFormats As Dictionary(Of String, String)
        Get
            Return Me._ExecuteFormats
        End Get
    End Property

    ''' <summary>
    ''' Looks up a type-specific format and falls back to ExecuteProcedureFormat. A Nothing
    ''' objectType makes TryGetValue throw ArgumentNullException rather than fall back.
    ''' </summary>
    Public Function ExecuteFormat(objectType As String) As String
        Dim format As String = Nothing
        If _ExecuteFormats.TryGetValue(objectType, format) Then
            Return format
        Else
            Return ExecuteProcedureFormat
        End If
    End Function

    Private _QueryPreamble As String = String.Empty
    Public Property QueryPreamble As String
        Get
            Return _QueryPreamble
        End Get
        Protected Set(ByVal value As String)
            _QueryPreamble = value
        End Set
    End Property

#End Region

#Region "SqlScripting"

    ''' <summary>
    ''' Unlike most settings here, this one has a public setter, so callers can switch it per
    ''' instance.
    ''' </summary>
    Private _MergeBySelect As Boolean = False
    Public Property MergeBySelect As Boolean
        Get
            Return _MergeBySelect
        End Get
        Set(ByVal value As Boolean)
            _MergeBySelect = value
        End Set
    End Property

    ''' <summary>
    ''' The group terminator is empty by default, while the batch terminator defaults to a
    ''' semicolon.
    ''' </summary>
    Private _ScriptGroupTerminator As String = ""
    Public Property ScriptGroupTerminator As String
        Get
            Return _ScriptGroupTerminator
        End Get
        Protected Set(value As String)
            _ScriptGroupTerminator = value
        End Set
    End Property

    Private _ScriptBatchTerminator As String = ";"
    Public Property ScriptBatchTerminator As String
        Get
            Return _ScriptBatchTerminator
        End Get
        Protected Set(value As String)
            _ScriptBatchTerminator = value
        End Set
    End Property

    Private _ScriptPrintCommand As String = "-- print"
    Public Property ScriptPrintCommand As String
        Get
            Return _ScriptPrintCommand
        End Get
        Protected Set(value As String)
            _ScriptPrintCommand = value
        End Set
    End Property

    ''' <summary>
    ''' The three row formats take the target object first, and each ends with a newline so
    ''' generated statements stack one per line.
    ''' </summary>
    Private _InsertRowFormat As String = "INSERT INTO {0} ({1}) VALUES ({2});" & vbNewLine
    Public Property InsertRowFormat As String
        Get
            Return _InsertRowFormat
        End Get
        Protected Set(ByVal value As String)
            _InsertRowFormat = value
        End Set
    End Property

    Private _UpdateRowFormat As String = "UPDATE {0} SET {1} WHERE {2};" & vbNewLine
    Public Property UpdateRowFormat As String
        Get
            Return _UpdateRowFormat
        End Get
        Protected Set(ByVal value As String)
            _UpdateRowFormat = value
        End Set
    End Property

    Private _DeleteRowFormat As String = "DELETE FROM {0} WHERE {1};" & vbNewLine
    Public Property DeleteRowFormat As String
        Get
            Return _DeleteRowFormat
        End Get
        Protected Set(ByVal value As String)
            _DeleteRowFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The base class has no table-creation syntax and always throws with this server's type;
    ''' derived classes that support creating tables must override it.
    ''' </summary>
    Public Overridable Function GenerateCreateTableSql(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String
        Throw New UnsupportedDbFeaturesException(Me.ServerType)
    End Function

    ''' <summary>
    ''' Drops the comma that ends the last column line of a create-table script when no key
    ''' clause follows it.
    ''' </summary>
    Protected Shared Sub RemoveLastColumnComma(script As StringBuilder)
        ' The search looks for a comma followed by the platform newline, so a comma followed by a
        ' different line ending or trailing spaces is left in place.
        Dim lineEnd As String = "," & Environment.NewLine
        If script.ToString().EndsWith(lineEnd, StringComparison.Ordinal) Then
            ' Removes only the single comma at the start of the matched ending and keeps the
            ' newline, so "  id int," plus NewLine becomes "  id int" plus NewLine.
            script.Remove(script.Length - lineEnd.Length, 1)
        End If
    End Sub

    ''' <summary>
    ''' Both identity formats are empty by default.
    ''' </summary>
    Private _InsertIdentityOnFormat As String = String.Empty
    Public Property InsertIdentityOnFormat As String
        Get
            Return _InsertIdentityOnFormat
        End Get
        Protected Set(value As String)
            _InsertIdentityOnFormat = value
        End Set
    End Property

    Private _InsertIdentityOffFormat As String = String.Empty
    Public Property InsertIdentityOffFormat As String
        Get
            Return _InsertIdentityOffFormat
        End Get
        Protected Set(value As String)
            _InsertIdentityOffFormat = value
        End Set
    End Property

    ''' <summary>
    ''' {0} receives the record count, and the default emits it as an SQL comment line.
    ''' </summary>
    Private _PrintTotalFormat As String = "-- print Processed {0} total records;" & vbNewLine
    Public Property PrintTotalFormat As String
        Get
            Return _PrintTotalFormat
        End Get
        Protected Set(ByVal value As String)
            _PrintTotalFormat = value
        End Set
    End Property

#End Region

#Region "Procedure Parameters"

    ''' <summary>
    ''' The delegate is assigned from within the assembly; until then ParamListParser returns
    ''' Nothing without calling anything.
    ''' </summary>
    Friend Delegate Function ParamListParserDelegate(schema As String, name As String, paramList As String) As String
    Friend _ParamListParser As ParamListParserDelegate

    Friend Function ParamListParser(schema As String,
                                    name As String,
                                    paramList As String
                                   ) As String
        If _ParamListParser Is Nothing Then Return Nothing
        Return _ParamListParser(schema, name, paramList)
    End Function

    Private _InformationSchemaObjectParameters As String
    Public Property InformationSchemaObjectParameters As String
        Get
            Return Me._InformationSchemaObjectParameters
        End Get
        Protected Set(value As String)
            Me._InformationSchemaObjectParameters = value
        End Set
    End Property

    Private _InformationSchemaObjectParameterFormatString As String
    Public Property InformationSchemaObjectParameterFormatString As String
        Get
            Return Me._InformationSchemaObjectParameterFormatString
        End Get
        Protected Set(value As String)
            Me._InformationSchemaObjectParameterFormatString = value
        End Set
    End Property

    Friend Function GetInformationSchemaObjectParameters(schema As String,
                                                         name As String,
                                                         parameterNames As IList(Of String)
                                                        ) As String
        If parameterNames.Count = 0 Then Return Nothing

        Dim objectParameters As StringBuilder = New StringBuilder()
        objectParameters.Append("(")

        For index As Integer = 0 To parameterNames.Count - 1
            If index > 0 Then
                ' The previous SELECT already ended its line, so this extra break leaves a blank
                ' line before each UNION ALL.
                objectParameters.AppendLine()
                objectParameters.Append("UNION ALL ")
            End If
            ' "SELECT" is appended with no trailing space, so the format string must begin with
            ' its own separator.
            objectParameters.Append("SELECT")
            objectParameters.AppendFormat(CultureInfo.InvariantCulture, _
                                          Me.InformationSchemaObjectParameterFormatString,
                                          schema,
                                          name,
                                          index + 1,
                                          parameterNames(index).Replace("@", ""),
                                          "variant"
                                         )
            objectParameters.AppendLine()
        Next

        objectParameters.Append(")")
        Return objectParameters.ToString()
    End Function

#End Region

    ''' <summary>
    ''' Friend, so servers can only be created within this assembly. DataTypes is created here,
    ''' during base construction, before any derived constructor code runs.
    ''' </summary>
    Friend Sub New(serverType As DbServerType)
        _ServerType = serverType
        CreateDataTypes()
    End Sub

    Private Sub CreateDataTypes()
        _DataTypes = New DbDataTypes(Me)
    End Sub

    Private _DataTypes As DbDataTypes
    Public ReadOnly Property DataTypes As DbDataTypes
        Get
            Return _DataTypes
        End Get
    End Property

    ''' <summary>
    ''' ColumnNameFormat is read at call time and passed by value, so a derived class should set its
    ''' column format before calling this. The "variant" name matches the type literal passed by
    ''' GetInformationSchemaObjectParameters.
    ''' </summary>
    Protected Sub RegisterVariantDataType()
        DataTypes.AddDataType("variant", DbExcelType.VariantType, DbType.Object, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("Edm.String", DbExcelType.StringType, DbType.String, "{0}", ColumnNameFormat, True, "{0}", Nothing)
    End Sub

    ''' <summary>
    ''' Produces text like "DbServer(OData, " followed by the runtime type's full name and ")",
    ''' which separates derived classes that share a server type.
    ''' </summary>
    Public Function DebugName() As String
        Return String.Format(
            CultureInfo.InvariantCulture,
            "DbServer({0}, {1})",
            _ServerType,
            Me.GetType().ToString()
        )
    End Function

    ''' <summary>
    ''' Two servers are equal when their ServerType matches, whatever their Name or other settings;
    ''' two Nothing values are equal, and Nothing never equals an instance.
    ''' </summary>
    Public Shared Function Equals(ByVal objA As DbServer, ByVal objB As DbServer) As Boolean
        If (objA Is Nothing) AndAlso (objB Is Nothing) Then Return True
        If (objA Is Nothing) OrElse (objB Is Nothing) Then Return False
        Return objA.ServerType = objB.ServerType
    End Function

    ''' <summary>
    ''' Nothing sorts before any server; otherwise the order follows the ServerType enum values, so
    ''' the server with the smaller type value returns -1.
    ''' </summary>
    Public Shared Function Compare(ByVal objA As DbServer, ByVal objB As DbServer) As Integer
        If (objA Is Nothing) AndAlso (objB Is Nothing) Then Return 0
        If (objA Is Nothing) Then Return -1
        If (objB Is Nothing) Then Return 1

        If (objA.ServerType < objB.ServerType) Then
            Return -1
        ElseIf (objA.ServerType > objB.ServerType) Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Class
