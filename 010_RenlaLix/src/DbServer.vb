' Gives each supported database server type one shared descriptor that holds its display name, its
' identifier quoting format, its query set and its type helper. GetServer builds a descriptor the
' first time a type is asked for and then returns the cached one, so callers share a single
' instance per type. The shared functions compare descriptors by server type alone.
' IsPrimaryKeyViolation decides, per server type, whether a provider exception reports a duplicate
' key. It reads error codes and messages by name at run time rather than through typed exception
' classes.
Imports System.Globalization

''' <summary>
''' The constructor is private, so instances exist only through GetServer, and two descriptors for
''' the same type are equal by value anyway.
''' </summary>
<DebuggerDisplay("{ServerType}")> Friend Class DbServer

    ' Class used by worksheet functions
    Private Shared Servers As New Dictionary(Of DbServerType, DbServer)

    ''' <summary>
    ''' Two descriptors are equal when their ServerType matches; their names and formats are not
    ''' compared. Two Nothing values are equal, and Nothing never equals an instance.
    ''' </summary>
    Public Shared Function Equals(ByVal objA As DbServer, ByVal objB As DbServer) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing Then
            Return False
        ElseIf objB Is Nothing Then
            Return False
        Else
            Return (objA.ServerType = objB.ServerType)
        End If
    End Function

    ''' <summary>
    ''' Nothing sorts before any instance. Otherwise the order follows the numeric values of the
    ''' DbServerType enum, so sorting a list puts Nothing entries first.
    ''' </summary>
    Public Shared Function Compare(ByVal objA As DbServer, ByVal objB As DbServer) As Integer
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return 0
        ElseIf objA Is Nothing Then
            Return -1
        ElseIf objB Is Nothing Then
            Return 1
        ElseIf objA.ServerType < objB.ServerType Then
            Return -1
        ElseIf objA.ServerType > objB.ServerType Then
            Return 1
        Else
            Return 0
        End If
    End Function

    Private _Name As String
    ''' <summary>
    ''' The constructor always replaces this value or throws, so NotInitialized never survives on a
    ''' built instance.
    ''' </summary>
    Private _ServerType As DbServerType = DbServerType.NotInitialized
    Friend _Queries As IDbServerQueries
    ''' <summary>
    ''' This is a composite format with one placeholder for the bare object name. The default leaves
    ''' the name unquoted.
    ''' </summary>
    Private _ObjectNameFormat As String = "{0}"
    Private _TypeHelper As DbTypeHelper

    ''' <summary>
    ''' Only the seven listed types are accepted. Unknown, NotInitialized and any other value fall
    ''' to Case Else and throw, and GetServer then caches nothing for that type.
    ''' </summary>
    Private Sub New(ByVal serverType As DbServerType)
        _ServerType = serverType
        Select Case _ServerType
            Case DbServerType.SqlServer
                _Name = "Microsoft SQL Server"
                _ObjectNameFormat = "[{0}]"
                _Queries = New DbServerQueriesSqlServer()
                _TypeHelper = New DbTypeHelperSqlServer()

            Case DbServerType.SqlServerCE
                _Name = "Microsoft SQL Server Compact"
                _ObjectNameFormat = "[{0}]"
                _Queries = New DbServerQueriesSqlServerCE()
                _TypeHelper = New DbTypeHelperSqlServerCE()

            Case DbServerType.Oracle
                _Name = "Oracle Database"
                ' The doubled quotes in the literal produce a format that wraps the name in double
                ' quotes. For example, ORDERS becomes "ORDERS".
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesOracle()
                _TypeHelper = New DbTypeHelperOracle()

            Case DbServerType.DB2
                _Name = "IBM DB2"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesDB2()
                _TypeHelper = New DbTypeHelperDB2()

            Case DbServerType.MySql
                _Name = "MySQL"
                _ObjectNameFormat = "`{0}`"
                _Queries = New DbServerQueriesMySql()
                _TypeHelper = New DbTypeHelperMySql()

            Case DbServerType.NuoDB
                _Name = "NuoDB"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesNuoDB()
                _TypeHelper = New DbTypeHelperNuoDB()

            Case DbServerType.PostgreSQL
                _Name = "PostgreSQL"
                _ObjectNameFormat = """{0}"""
                _Queries = New DbServerQueriesPostgreSQL()
                _TypeHelper = New DbTypeHelperPostgreSQL()

            Case Else
                Throw New ArgumentException("Unknown serverType", "serverType")
        End Select
    End Sub

    ''' <summary>
    ''' When no name was set, the enum member's name is returned instead, so the result is never
    ''' empty.
    ''' </summary>
    Public Property Name() As String
        Get
            If String.IsNullOrEmpty(_Name) Then
                Return _ServerType.ToString()
            Else
                Return _Name
            End If
        End Get
        Protected Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public ReadOnly Property ServerType() As DbServerType
        Get
            Return _ServerType
        End Get
    End Property

    Friend ReadOnly Property Queries() As IDbServerQueries
        Get
            Return _Queries
        End Get
    End Property

    Public Property ObjectNameFormat() As String
        Get
            Return _ObjectNameFormat
        End Get
        Protected Set(ByVal value As String)
            _ObjectNameFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Schema and name are each wrapped in the quoting format and joined with a dot. With the SQL
    ''' Server format, schema dbo and name Orders give [dbo].[Orders]. An empty or Nothing schema
    ''' gives just [Orders].
    ''' </summary>
    Friend Function QualifiedName(ByVal schema As String, ByVal name As String) As String
        If String.IsNullOrEmpty(schema) Then
            Return String.Format(CultureInfo.InvariantCulture, _ObjectNameFormat, name)
        Else
            Return String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, schema) _
                & "." & String.Format(CultureInfo.InvariantCulture, Me.ObjectNameFormat, name)
        End If
    End Function

    Public ReadOnly Property TypeHelper() As DbTypeHelper
        Get
            Return _TypeHelper
        End Get
    End Property

    ''' <summary>
    ''' This is a lazy cache keyed by server type. The entry is added only after construction
    ''' succeeds, so an unsupported type throws on every call rather than leaving a half-built
    ''' entry.
    ''' </summary>
    Friend Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        Dim Server As DbServer = Nothing
        If Not Servers.TryGetValue(serverType, Server) Then
            Server = New DbServer(serverType)
            Servers.Add(serverType, Server)
        End If
        Return Server
    End Function


    ''' <summary>
    ''' Returns True only when the exception's provider-specific code or message marks a duplicate
    ''' key. Every other case ends in False, including a failure to read the code property and any
    ''' server type without a branch.
    ''' </summary>
    Friend Shared Function IsPrimaryKeyViolation(ByVal ex as Exception, ByVal serverType as DbServerType) As Boolean
        Dim errorCode As Integer = 0

        ' Check for overflow. This cam happpen on no-data tables that ask for the next
        ' identity value.
        If TypeOf ex Is OverflowException Then
            Return False
        End If

        Select Case serverType
            Case DbServerType.SqlServer
                Try
                    ' CallByName reads the property by name at run time. An exception type without
                    ' a Number property raises MissingMemberException, which is taken as "not a
                    ' key violation".
                    errorCode = CType(CallByName(ex, "Number", CallType.Get), Integer)
                Catch e As ArgumentException
                    Return False
                Catch e As MissingMemberException
                    Return False
                End Try
                ' Reference: http://technet.microsoft.com/en-us/library/cc645603.aspx
                If errorCode = 2627 Then ' Return True for a primary key violation or a unique index violation
                    Return True
                End If

            Case DbServerType.SqlServerCE
                Try
                    errorCode = CType(CallByName(ex, "NativeError", CallType.Get), Integer)
                Catch e As ArgumentException
                    Return False
                Catch e As MissingMemberException
                    Return False
                End Try
                ' Reference: http://technet.microsoft.com/en-us/library/cc645603.aspx
                If errorCode = 25016 Then ' Return True for a primary key violation or a unique index violation
                    Return True
                End If

            Case DbServerType.Oracle
                ' Oracle is matched on message text alone. The error prefix may appear anywhere in
                ' the message, in any letter case.
                If (ex.Message IsNot Nothing) AndAlso (ex.Message.IndexOf("ORA-00001:", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return True
                End If

            Case DbServerType.DB2
                ' The spaces around the code mean it must appear as a separate word inside the
                ' message.
                If (ex.Message IsNot Nothing) AndAlso (ex.Message.IndexOf(" SQL0803N ", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return True
                End If

            Case DbServerType.MySql
                Try
                    errorCode = CType(CallByName(ex, "Number", CallType.Get), Integer)
                Catch e As ArgumentException
                    Return False
                Catch e As MissingMemberException
                    Return False
                End Try
                ' Reference: http://dev.mysql.com/doc/refman/5.5/en/error-messages-server.html
                If errorCode = 1062 Then ' Return True for a primary key violation or a unique index violation
                    Return True
                End If

            Case DbServerType.NuoDB
                ' The full runtime type name is compared as text. Only that exact class is probed
                ' for a nested Code object whose own Code property holds the number. The
                ' message-text test below runs whatever the exception type.
                Dim exType As String = ex.GetType().ToString()
                If exType = "NuoDb.Data.Client.NuoDbSqlException" Then
                    Dim codeObject As Object = CallByName(ex, "Code", CallType.Get)
                    Dim code As Integer = 0
                    If codeObject IsNot Nothing Then
                        code = CInt(CallByName(codeObject, "Code", CallType.Get))
                    End If
                    ' Return True for primary key violation or a unique index violation
                    If code = -27 Then
                        Return True
                    End If
                End If
                If (ex.Message IsNot Nothing) AndAlso (ex.Message.IndexOf("duplicate value in unique index ", StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Return True
                End If

            Case DbServerType.PostgreSQL
                ' Both the base exception type name and its server-error subclass are accepted,
                ' and the code is compared as a string.
                Dim exType As String = ex.GetType().ToString()
                ' The code is a five-character SQLSTATE string, not an integer.
                ' Current Npgsql throws its subclass PostgresException for server errors.
                If exType = "Npgsql.NpgsqlException" OrElse exType = "Npgsql.PostgresException" Then
                    Dim code As String = Nothing
                    Try
                        code = CStr(CallByName(ex, "Code", CallType.Get))
                    Catch e As MissingMemberException
                        Return False
                    End Try
                    ' A Nothing code compares unequal here, so a missing value falls through to
                    ' False.
                    If code = "23505" Then ' Return True for a primary key violation or a unique index violation
                        Return True
                    End If
                End If
        End Select
        Return False
    End Function

End Class
