' Reads values out of ADO.NET, OLE DB and ODBC connection strings, rewrites single values in
' place, and builds new connection strings from separate parts. Every reader goes through GetTerm,
' which finds a key by case-insensitive substring search and cuts out its value in quoted, braced
' or semicolon-ended form. GetOracleTerm trims that result again at a closing parenthesis for
' descriptor-style text. Server, Database and ChangeDatabase choose which key to read by checking
' for marker text such as Driver=, DSN= or IBMDADB2, so the order of their branches decides the
' answer. The composing side runs through MakeConnectionString, which switches on the DbProvider's
' class type and provider type; ExcelConnectionString then adds a type prefix to its output.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text

''' -------------------------------------------------------------------------------------------------
''' <summary>
'''     提供数据库连接字符串操作的公共函数。
''' </summary>
' ----------------------------------------------------------------------------------------------------
Public NotInheritable Class DbConnectionStrings

#Region "Constructor"
    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 初始化DbConnectionStrings类。
    ''' </summary>
    ' ----------------------------------------------------------------------------------------------------
    Private Sub New()
    End Sub

#End Region

#Region "Common functions"

    ''' <summary>
    ''' Returns the value after the first case-insensitive occurrence of name, or String.Empty when
    ''' the key is absent or has no value, never Nothing. The match is not tied to a key boundary,
    ''' so the first place the text appears wins. A value opening with a double quote or a brace
    ''' runs to the next closing quote or brace, so semicolons inside it are kept. Otherwise the
    ''' value runs to the next semicolon or to the end of the string. Example:
    ''' 'Server={a;b};Database=x' with 'Server=' gives 'a;b'.
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String

        Dim index = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        If index < 0 Then Return String.Empty
        ' Drops the key and trims the remainder; with 'Database= x ;' this leaves 'x ;', which the
        ' semicolon cut and the second Trim turn into 'x'.
        s = s.Substring(index + name.Length).Trim
        If String.IsNullOrEmpty(s) Then Return String.Empty

        ' A quoted value keeps the text between the quotes: for 'Pwd="a;b";UID=u' the remainder is
        ' '"a;b";UID=u', and the result is 'a;b'.
        If s.Substring(0, 1) = """" Then
            ' A lone quote, or an opening quote with no closing one, gives an empty result, so the
            ' Substring below is never called with a negative length.
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim
        ElseIf s.Substring(0, 1) = "{" Then
            ' Braces follow the same rule as quotes: an unclosed '{' gives an empty result rather
            ' than a partial value.
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim
        ElseIf s.IndexOf(";"c) >= 0 Then
            s = s.Substring(0, s.IndexOf(";"c)).Trim
        End If
        ' Removes one trailing double quote left after the cuts above, so 'Name=abc"' yields
        ' 'abc'.
        If s.EndsWith("""", StringComparison.Ordinal) Then
            s = s.Substring(0, s.Length - 1).Trim
        End If

        Return s

    End Function

#End Region

#Region "Functions for parsing connection string"

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回数据库服务器名称。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>数据库服务器名称。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function Server(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        ' Branch order matters. A DB2 ODBC string also contains Driver=, so it must be tested
        ' before the general ODBC branch, which would look for Server= instead of Hostname=. Later
        ' branches are only reached when the earlier markers are absent, so a string holding
        ' several keys is read by the first branch that matches.
        If connectionString.IndexOf("IBM DB2 ODBC", StringComparison.OrdinalIgnoreCase) > 0 AndAlso _
           connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse db2.net odbc connection string
            Return GetTerm(connectionString, "Hostname=")

        ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
               connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse db2.net odbc, oracle odbc and sql server odbc connection string
            Dim my_server = GetTerm(connectionString, "Server=")
            ' MakeConnectionString writes the Oracle ODBC server as DBQ= rather than Server=, so
            ' DBQ= is the fallback when Server= yields nothing.
            If String.IsNullOrEmpty(my_server) Then my_server = GetTerm(connectionString, "DBQ=")
            Return my_server

        ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 AndAlso _
               connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse db2 oledb connection string
            Return GetTerm(connectionString, "Location=")

        ElseIf connectionString.IndexOf("(DESCRIPTION=(ADDRESS_LIST=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse oracle connection string
            Return OracleServer(connectionString)

        ElseIf connectionString.IndexOf("Server=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse sql server, mysql, nuodb, postgresql connection string
            Return GetTerm(connectionString, "Server=")

        ElseIf connectionString.IndexOf("Data Source=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse sql ce oledb connection string
            Return GetTerm(connectionString, "Data Source=")

        ElseIf connectionString.IndexOf("Host=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse nuodb.net connection string
            Return GetTerm(connectionString, "Host=")

        End If

        ' Not match known connection string, return nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Reads a value inside a descriptor such as (ADDRESS=(HOST=db1)(PORT=1521)). There GetTerm
    ''' would run on to the next semicolon or the end, so the value is cut at the first ')' to give
    ''' 'db1'. Port also uses this, so a plain 'Port=5432;' still yields '5432'.
    ''' </summary>
    <DebuggerStepThrough()> _
    Private Shared Function GetOracleTerm(ByVal s As String, ByVal name As String) As String

        Dim value = GetTerm(s, name)
        ' An empty GetTerm result has no ')' and passes through unchanged.
        If value.IndexOf(")"c) >= 0 Then value = value.Substring(0, value.IndexOf(")"c))
        Return value

    End Function

    ''' <summary>
    ''' Condenses an Oracle descriptor to host[:port]/service. Example: HOST=db1, PORT=1522 and
    ''' SERVICE_NAME=orcl give 'db1:1522/orcl'. With PORT=1521 the port is left out, giving
    ''' 'db1/orcl'. Absent parts come through as empty strings, so a descriptor without PORT gives
    ''' 'db1:/orcl'.
    ''' </summary>
    Private Shared Function OracleServer(ByVal connectionString As String) As String

        Dim serverName = GetOracleTerm(connectionString, "HOST=")
        Dim port = GetOracleTerm(connectionString, "PORT=")
        Dim service = GetOracleTerm(connectionString, "SERVICE_NAME=")

        ' Only the exact text '1521' drops the port; any other value, including an empty one, is
        ' written after a colon.
        If String.Equals(port, "1521") Then
            Return serverName & "/" & service
        Else
            Return serverName & ":" & port & "/" & service
        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回数据库名称。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>数据库名称。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function Database(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        ' The ODBC test comes first, so an ODBC string is read from Database= even if it also
        ' names IBMDADB2 or Initial Catalog. The DB2 OLE DB branch reads Data Source= because
        ' MakeConnectionString puts that provider's database there and its server under Location=.
        ' The last branch returns String.Empty, not Nothing, when no Initial Catalog= exists.
        If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
            connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse db2.net odbc, sql server odbc, mysql odbc, postgresql odbc connection string
            Return GetTerm(connectionString, "Database=")

        ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then

            ' Parse db2.oledb connection string
            Return GetTerm(connectionString, "Data Source=")

        ElseIf connectionString.IndexOf("Database=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse sql server, mysql, nuodb, postgresql connection string
            Return GetTerm(connectionString, "Database=")

        Else

            ' Parse oledb, db2.net
            Return GetTerm(connectionString, "Initial Catalog=")

        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 更改连接字符串中的数据库名称。
    ''' </summary>
    ''' <param name="connectionString">要更改的连接字符串。</param>
    ''' <param name="newDatabase">新的数据库名称。</param>
    ''' <returns>已更改数据库名称的连接字符串。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function ChangeDatabase(ByVal connectionString As String, ByVal newDatabase As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        ' Uses the same branch order as Database, so the key that is read is the one that gets
        ' rewritten. When that key is absent or empty, ChangeTermValue returns the string
        ' unchanged; no new database key is added.
        If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
           connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse db2.net odbc, sql server odbc, mysql odbc, postgresql odbc connection string
            Return ChangeTermValue(connectionString, "Database=", newDatabase)

        ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then

            ' Parse db2.oledb connection string
            Return ChangeTermValue(connectionString, "Data Source=", newDatabase)

        ElseIf connectionString.IndexOf("Database=", StringComparison.OrdinalIgnoreCase) >= 0 Then

            ' Parse sql server, mysql, nuodb, postgresql connection string
            Return ChangeTermValue(connectionString, "Database=", newDatabase)

        Else

            ' Parse oledb, db2.net
            Return ChangeTermValue(connectionString, "Initial Catalog=", newDatabase)

        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回文件名称。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>文件名称。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function FileName(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim value As String
        ' Initial File Name=, which MakeConnectionString writes for SQL Server OLE DB, is tried
        ' before AttachDbFileName=, which the .NET and ODBC forms use. The first non-empty value
        ' wins, and Nothing is returned when neither key has a value.
        For Each s In New String() {"Initial File Name=", "AttachDbFileName="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return Nothing

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回用户名。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>用户名。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function UserName(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim value As String
        ' Keys are tried in this order and the first non-empty value wins. UIC= is what
        ' MakeConnectionString writes for NuoDB ODBC, USERID= matches the DB2 .NET 'UserID=' form,
        ' and USER= matches the NuoDB .NET 'User=' form.
        For Each s In New String() {"UID=", "USER ID=", "USERID=", "USER=", "UIC="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return Nothing

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回用户密码。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>用户密码。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function Password(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim value As String
        ' PWD= is tried before PASSWORD=. Because the search is a substring match, PASSWORD= also
        ' finds the SQL CE OLE DB form 'SSCE:Database Password=p' and returns 'p'.
        For Each s In New String() {"PWD=", "PASSWORD="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return Nothing

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 用新的密码值替换连接字符串中的数据库密码。
    ''' </summary>
    ''' <param name="connectionString">要更改的连接字符串。</param>
    ''' <param name="newPassword">新的数据库密码。</param>
    ''' <returns>已更改数据库密码的连接字符串。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function ChangePassword(ByVal connectionString As String, ByVal newPassword As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        ' Only a key that already holds a value is rewritten; with no password key, or an empty
        ' one, the original string comes back without a new key. Example: 'UID=u;Pwd=old' with
        ' 'new' finds 'old' under PWD= and becomes 'UID=u;Pwd=new'.
        For Each s In {"PWD=", "PASSWORD="}
            If Not String.IsNullOrEmpty(GetTerm(connectionString, s)) Then Return ChangeTermValue(connectionString, s, newPassword)
        Next
        Return connectionString

    End Function

    ''' <summary>
    ''' Finds the old value with GetTerm, then searches for the literal text term plus value and
    ''' replaces only the value span, so the key keeps its original casing. If the value was quoted,
    ''' braced or had spaces after the '=', that literal text does not occur, and the string is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function ChangeTermValue(ByVal connectionString As String, ByVal term As String, ByVal newValue As String) As String

        Dim value = GetTerm(connectionString, term)
        If Not String.IsNullOrEmpty(value) Then
            Dim index = connectionString.IndexOf(term & value, StringComparison.OrdinalIgnoreCase)
            If index < 0 Then Return connectionString

            ' When the value ends the string, newValue is appended after the key. Otherwise Remove
            ' and Insert replace it in place: 'Database=a;Pwd=b' with 'Database=' and 'c' removes
            ' one character at index 9 and inserts 'c', giving 'Database=c;Pwd=b'.
            If index + term.Length + value.Length = connectionString.Length Then
                Return String.Concat(connectionString.Substring(0, index + term.Length), newValue)
            Else
                Return connectionString.Remove(index + term.Length, value.Length).Insert(index + term.Length, newValue)
            End If
        End If
        ' An absent or empty value leaves the string as it was, so callers cannot use this to add
        ' a key.
        Return connectionString

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回是否用域账号进行验证。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>True：用域账号进行验证；False：用用户密码方式进行验证。连接字符串为空时返回True，未指定时返回False。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function IntergatedSecurity(ByVal connectionString As String) As Boolean

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return True

        ' An empty connection string counts as integrated security (True), while a non-empty one
        ' with neither key counts as False. Integrated Security= is checked before
        ' Trusted_Connection=. GetBooleanValue maps the value, so 'Trusted_Connection=Yes' and
        ' 'Integrated Security=SSPI' both give True.
        Dim intergated As String
        For Each s In New String() {"Integrated Security=", "Trusted_Connection="}
            intergated = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(intergated) Then Return GetBooleanValue(intergated)
        Next
        Return False

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回是否进行加密。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>True：用安全连接；False：不使用安全连接。默认返回False。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function Encrypt(ByVal connectionString As String) As Boolean

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return False

        Dim value As String
        ' GetBooleanValue accepts both Encrypt=True and the ODBC Encrypt=Yes that
        ' MakeConnectionString writes. The SQL CE 'Encrypt Database=' key has a space before '=',
        ' so it does not match this key.
        For Each s In New String() {"Encrypt="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return GetBooleanValue(value)
        Next
        Return False

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回是否信任服务器证书。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>True：信任服务器证书；False：不信任服务器证书。默认返回False。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function Trust(ByVal connectionString As String) As Boolean

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return False

        Dim value As String
        ' An absent or empty TrustServerCertificate= value gives False; the value is interpreted
        ' by GetBooleanValue.
        For Each s In New String() {"TrustServerCertificate="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return GetBooleanValue(value)
        Next
        Return False

    End Function

    ''' <summary>
    ''' Case-insensitively treats TRUE, YES and SSPI as true; SSPI is included because
    ''' integrated-security keys carry it as their value. Anything else, including '1', 'on',
    ''' Nothing or an empty string, gives False.
    ''' </summary>
    Friend Shared Function GetBooleanValue(value As String) As Boolean

        Dim boolValue As String
        If Not String.IsNullOrEmpty(value) Then
            boolValue = UCase(value)
            If boolValue = "TRUE" OrElse boolValue = "YES" OrElse boolValue = "SSPI" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 返回文本文件代码页。
    ''' </summary>
    ''' <param name="connectionString">要分析的连接字符串。</param>
    ''' <returns>代码页。不存在返回Nothing。</returns>
    ' ----------------------------------------------------------------------------------------------------
    Friend Shared Function CodePage(connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim value As String
        ' The key includes its leading semicolon, so a CodePage= that starts the string, with no
        ' ';' before it, is not found. The separator also keeps the match from landing inside a
        ' longer key name that ends in CodePage=.
        For Each s In New String() {";CodePage="}
            value = GetTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Resolves a host name or address through DNS and returns the first address whose text
    ''' contains a dot, which normally picks an IPv4 address over IPv6. When no address has a dot,
    ''' the first address is returned. ArgumentException and SocketException from resolution give
    ''' Nothing; other exceptions propagate to the caller.
    ''' </summary>
    Public Shared Function HostIP(ByVal hostNameOrAddress As String) As String

        ' Only Nothing is screened here; an empty string still goes to the DNS call.
        If hostNameOrAddress Is Nothing Then Return Nothing

        Try
            Dim ipAddresses = System.Net.Dns.GetHostAddresses(hostNameOrAddress)
            For i As Integer = 0 To ipAddresses.Length - 1
                If ipAddresses(i).ToString.Contains(".") Then Return ipAddresses(i).ToString
            Next
            ' Reached only when no dotted address exists; an empty address array gives Nothing
            ' instead of an index error on the next line.
            If ipAddresses.Length = 0 Then Return Nothing
            Return ipAddresses(0).ToString
        Catch ae As ArgumentException
            Return Nothing
        Catch ex As SocketException
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses GetOracleTerm so that both 'Port=5432;' and a descriptor's '(PORT=1521)' yield the bare
    ''' number. The case-insensitive substring search also matches 'Network Port=' in the DB2 OLE DB
    ''' strings built below.
    ''' </summary>
    Public Shared Function Port(ByVal connectionString As String) As String

        ' Argument validation...
        If String.IsNullOrEmpty(connectionString) Then Return Nothing

        Dim value As String
        For Each s In New String() {"Port="}
            value = GetOracleTerm(connectionString, s)
            If Not String.IsNullOrEmpty(value) Then Return value
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Puts port after the host part of server, keeping any '/service' or '\instance' suffix and
    ''' replacing an existing port. Example: 'db1:1521/orcl' with '1522' and ':' splits off '/orcl',
    ''' cuts 'db1:1521' to 'db1', and returns 'db1:1522/orcl'. 'sql1\inst' with ',' and '1433' gives
    ''' 'sql1,1433\inst'.
    ''' </summary>
    Friend Shared Function AddPort(server As String, port As String, delimiter As String) As String

        ' An empty or Nothing server gives just the delimiter and the port, e.g. ':1522'.
        If String.IsNullOrEmpty(server) Then Return delimiter & port
        Dim extended As String
        ' '/' is looked for before '\', and each test uses > 0, so a separator in the first
        ' position is not taken as the start of a suffix.
        If server.IndexOf("/"c) > 0 Then
            extended = server.Substring(server.IndexOf("/"c))
            server = server.Substring(0, server.IndexOf("/"c))
        ElseIf server.IndexOf("\"c) > 0 Then
            extended = server.Substring(server.IndexOf("\"c))
            server = server.Substring(0, server.IndexOf("\"c))
        Else
            extended = String.Empty
        End If
        ' Anything from the first delimiter on is treated as the old port and dropped before the
        ' new one is added.
        If server.IndexOf(delimiter, StringComparison.Ordinal) > 0 Then
            server = server.Substring(0, server.IndexOf(delimiter, StringComparison.Ordinal))
        End If
        Return server & delimiter & port & extended

    End Function

#End Region

#Region "Functions for composing connection string"

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 组合完整的数据库连接字符串。
    ''' </summary>
    ''' <param name="provider">用于连接数据库的数据库提供程序。</param>
    ''' <param name="server">要连接的数据库服务器。</param>
    ''' <param name="database">数据库名称。</param>
    ''' <param name="fileName">文件名。</param>
    ''' <param name="userName">用户名。</param>
    ''' <param name="password">用户密码。</param>
    ''' <param name="extended">要附加的扩展属性部分。</param>
    ''' <param name="specific">要附加的特定属性部分。</param>
    ''' <param name="encrypt">是否加密。</param>
    ''' <param name="trust">是否绕过客户端证书验证。</param>
    ''' <returns>连接到数据库所需的完整ADO.NET连接字符串。</returns>
    ''' <exception cref="UnsupportedDbFeaturesException">无法支持连接到指定的数据库提供器类型。</exception>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function DatabaseConnectionString( _
                                        ByVal provider As DbProvider, _
                                        ByVal server As String, _
                                        ByVal database As String, _
                                        ByVal fileName As String, _
                                        ByVal userName As String, _
                                        ByVal password As String, _
                                        ByVal extended As String, _
                                        ByVal specific As String, _
                                        ByVal encrypt As Boolean, _
                                        ByVal trust As Boolean) As String

        ' Argument validation...
        If provider Is Nothing Then Return Nothing

        ' Does no work of its own: MakeConnectionString returns Nothing for an uninitialized or
        ' unknown class type and throws UnsupportedDbFeaturesException for provider types it does
        ' not handle.
        Return MakeConnectionString( _
            provider, server, database, fileName, userName, password, extended, specific, encrypt, trust _
        )

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 组合完整的Microsoft Office Excel连接字符串。
    ''' </summary>
    ''' <param name="provider">用于连接数据库的数据库提供程序。</param>
    ''' <param name="server">要连接的数据库服务器。</param>
    ''' <param name="database">数据库名称。</param>
    ''' <param name="fileName">文件名。</param>
    ''' <param name="userName">用户名。</param>
    ''' <param name="password">用户密码。</param>
    ''' <param name="extended">要附加的扩展属性部分。</param>
    ''' <param name="specific">要附加的特定属性部分。</param>
    ''' <param name="encrypt">是否加密。</param>
    ''' <param name="trust">是否绕过客户端证书验证。</param>
    ''' <returns>连接到Microsoft Office Excel所需的完整ADO.NET连接字符串。</returns>
    ''' <exception cref="UnsupportedDbFeaturesException">无法支持连接到指定的数据库提供器类型。</exception>
    ' ----------------------------------------------------------------------------------------------------
    Public Shared Function ExcelConnectionString( _
                                        ByVal provider As DbProvider, _
                                        ByVal server As String, _
                                        ByVal database As String, _
                                        ByVal fileName As String, _
                                        ByVal userName As String, _
                                        ByVal password As String, _
                                        ByVal extended As String, _
                                        ByVal specific As String, _
                                        ByVal encrypt As Boolean, _
                                        ByVal trust As Boolean) As String

        ' Argument validation...
        If provider Is Nothing Then Return Nothing

        ' Builds the ordinary string first; the branches below then choose a prefix from what that
        ' string contains.
        Dim connString = MakeConnectionString( _
            provider, server, database, fileName, userName, password, extended, specific, encrypt, trust _
        )

        ' Order matters: Provider= is tested before the ODBC markers. An OLE DB string gets
        ' 'OLEDB;' in front and Persist Security Info=True at the end, so 'Provider=X;Data
        ' Source=s' becomes 'OLEDB;Provider=X;Data Source=s;Persist Security Info=True'.
        If connString Is Nothing Then
            Return Nothing
        ElseIf connString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Need Persist Security Info=True to Save password
            Return "OLEDB;" & connString & ";Persist Security Info=True"
        ElseIf connString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
               connString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' ODBC and DSN strings get only the 'ODBC;' prefix, with no added key.
            Return "ODBC;" & connString
        ElseIf connString.StartsWith(provider.ProviderID & ";", StringComparison.Ordinal) Then
            ' The Web and Text forms already begin with the provider ID and ';', so they are
            ' returned as they are and the prefix is not doubled. Every other string gets the
            ' provider ID and ';' in front.
            Return connString
        Else
            Return provider.ProviderID & ";" & connString
        End If

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' 组合完整的数据库连接字符串。
    ''' </summary>
    ''' <param name="provider">用于连接数据库的数据库提供程序。</param>
    ''' <param name="server">要连接的数据库服务器。</param>
    ''' <param name="database">数据库名称。</param>
    ''' <param name="fileName">文件名。</param>
    ''' <param name="userName">用户名。</param>
    ''' <param name="password">用户密码。</param>
    ''' <param name="extended">要附加的扩展属性部分。</param>
    ''' <param name="specific">要附加的特定属性部分。</param>
    ''' <param name="encrypt">是否加密。</param>
    ''' <param name="trust">是否绕过客户端证书验证。</param>
    ''' <returns>连接到数据库所需的完整ADO.NET连接字符串。</returns>
    ''' <exception cref="UnsupportedDbFeaturesException">无法支持连接到指定的数据库提供器类型。</exception>
    ' ----------------------------------------------------------------------------------------------------
    Private Shared Function MakeConnectionString( _
                                        ByVal provider As DbProvider, _
                                        ByVal server As String, _
                                        ByVal database As String, _
                                        ByVal fileName As String, _
                                        ByVal userName As String, _
                                        ByVal password As String, _
                                        ByVal extended As String, _
                                        ByVal specific As String, _
                                        ByVal encrypt As Boolean, _
                                        ByVal trust As Boolean) As String

        ' Returns Nothing, rather than throwing, for a missing provider or a class type of
        ' NotInitialized or Unknown; ExcelConnectionString checks for that Nothing.
        If provider Is Nothing OrElse provider.ProviderClassType = DbProviderClassType.NotInitialized OrElse provider.ProviderClassType = DbProviderClassType.Unknown Then Return Nothing

        ' Odata连接字符串
        If provider.ProviderClassType = DbProviderClassType.Web Then
            ' The repeated {1} placeholder writes the server into both Data Source and Service
            ' Document Url. The other arguments are ignored, and the early return skips the
            ' specific and extended sections.
            Return String.Format(CultureInfo.InvariantCulture, "{0};Data Source={1};Service Document Url={1}", _
                                                               provider.ProviderID, server)
        End If

        ' 文本文件连接字符串
        If provider.ProviderClassType = DbProviderClassType.Text Then
            ' Adds a separating semicolon only when extended lacks one, so 'HDR=Yes' and
            ' ';HDR=Yes' both end as ';Data Source=file;HDR=Yes'. The early return means extended
            ' is not appended a second time at the end.
            If Not String.IsNullOrEmpty(extended) AndAlso Not extended.StartsWith(";", StringComparison.Ordinal) Then extended = ";" & extended
            Return String.Format(CultureInfo.InvariantCulture, "{0};Data Source={1}{2}", _
                                                               provider.ProviderID, fileName, extended)
        End If

        ' 组合其它信息
        Dim myConnInfo As String
        ' myConnInfo holds the credential section, and each form starts with ';' so it can follow
        ' any earlier key. With no user name, the ODBC and DSN forms fall back to
        ' Trusted_Connection=Yes and most others to an integrated-security key. The Oracle OLE DB
        ' and Oracle .NET cases below may replace it.
        Select Case provider.ProviderClassType
            Case DbProviderClassType.Dsn, DbProviderClassType.Odbc
                Select Case provider.ProviderType
                    Case DbProviderType.NuoDbOdbc
                        ' The format puts the password before the user: user 'u' and password 'p'
                        ' give ';PWD=p;UIC=u'. UserName and Password read these back through their
                        ' UIC= and PWD= keys.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Trusted_Connection=Yes", _
                                        String.Format(CultureInfo.InvariantCulture, ";PWD={1};UIC={0}", userName, password))
                    Case Else
                        ' User 'u' and password 'p' give ';Pwd=p;UID=u'; GetTerm's
                        ' case-insensitive search reads 'Pwd=' through PWD=.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Trusted_Connection=Yes", _
                                        String.Format(CultureInfo.InvariantCulture, ";Pwd={1};UID={0}", userName, password))
                End Select
            Case Else
                Select Case provider.ProviderType
                    ' CE .NET and CE OLE DB both decide on the password alone and write only the
                    ' password.
                    Case DbProviderType.SqlServerCeNet
                        ' Password 'p' gives ';Password=p'; the user name is never used for CE
                        ' .NET.
                        myConnInfo = If(String.IsNullOrEmpty(password), "", _
                                        String.Format(CultureInfo.InvariantCulture, ";Password={0}", password))
                    Case DbProviderType.SqlServerCeOleDb
                        ' The key is 'SSCE:Database Password=', which still contains 'Password=',
                        ' so Password and ChangePassword can find and rewrite it.
                        myConnInfo = If(String.IsNullOrEmpty(password), "", _
                                        String.Format(CultureInfo.InvariantCulture, ";SSCE:Database Password={0}", password))
                    Case DbProviderType.DB2Net
                        ' Gives ';UserID=u;Password=p', which UserName reads through its USERID=
                        ' key.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Integrated Security=SSPI", _
                                        String.Format(CultureInfo.InvariantCulture, ";UserID={0};Password={1}", userName, password))
                    Case DbProviderType.NuoDbNet
                        ' Gives ';User=u;Password=p', which UserName reads through its USER= key.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Integrated Security=SSPI", _
                                        String.Format(CultureInfo.InvariantCulture, ";User={0};Password={1}", userName, password))
                    Case DbProviderType.PostgreSqlNet
                        ' Uses 'true' rather than SSPI for integrated security; GetBooleanValue
                        ' reads either as True.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Integrated Security=true", _
                                        String.Format(CultureInfo.InvariantCulture, ";User Id={0};Password={1}", userName, password))
                    Case Else
                        ' Default form ';Password=p;User ID=u'; the DB2 OLE DB case below renames
                        ' its Password key.
                        myConnInfo = If(String.IsNullOrEmpty(userName), ";Integrated Security=SSPI", _
                                        String.Format(CultureInfo.InvariantCulture, ";Password={1};User ID={0}", userName, password))
                End Select
        End Select

        ' 创建连接字符串
        Dim connString As New StringBuilder
        ' The provider ID is written first. Server and Database are added only when the caller
        ' gave a value and the provider's DsnServer or DsnDatabase is empty. A value held there is
        ' not repeated or overridden.
        If provider.ProviderClassType = DbProviderClassType.Dsn Then
            connString.Append(provider.ProviderID)
            If String.IsNullOrEmpty(provider.DsnServer) AndAlso Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
            If String.IsNullOrEmpty(provider.DsnDatabase) AndAlso Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
            connString.Append(myConnInfo)
        Else
            Select Case provider.ProviderType
                ' No keys are written for these types, so the result holds only the specific and
                ' extended sections, each led by ';'.
                Case DbProviderType.NotInitialized, DbProviderType.Unknown
                Case DbProviderType.SqlServerNet
                    ' Data Source is written even when server is empty, while database and file
                    ' name are optional. For server 's', database 'd', user 'u', password 'p' and
                    ' encrypt set, the result is 'Data Source=s;Initial Catalog=d;Password=p;User
                    ' ID=u;Encrypt=True'.
                    connString.AppendFormat(CultureInfo.InvariantCulture, "Data Source={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Initial Catalog={0}", database)
                    If Not String.IsNullOrEmpty(fileName) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";AttachDbFileName={0}", fileName)
                    connString.Append(myConnInfo)
                    If encrypt Then connString.Append(";Encrypt=True")
                    If trust Then connString.Append(";TrustServerCertificate=True")
                Case DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10, DbProviderType.SqlServerOleDb11
                    ' Same layout as the .NET form, but led by the provider ID and using Initial
                    ' File Name=, the key FileName tries first.
                    connString.Append(provider.ProviderID)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Initial Catalog={0}", database)
                    If Not String.IsNullOrEmpty(fileName) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Initial File Name={0}", fileName)
                    connString.Append(myConnInfo)
                    If encrypt Then connString.Append(";Encrypt=True")
                    If trust Then connString.Append(";TrustServerCertificate=True")
                Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc10, DbProviderType.SqlServerOdbc11
                    connString.Append(provider.ProviderID)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    If Not String.IsNullOrEmpty(fileName) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";AttachDbFileName={0}", fileName)
                    connString.Append(myConnInfo)
                    ' ODBC takes Encrypt=Yes where the other SQL Server forms write True; Encrypt
                    ' reads both back as True.
                    If encrypt Then connString.Append(";Encrypt=Yes")
                    If trust Then connString.Append(";TrustServerCertificate=True")
                Case DbProviderType.SqlServerCeNet
                    ' The file name takes precedence; the database name becomes the Data Source
                    ' only when no file name is given.
                    connString.AppendFormat(CultureInfo.InvariantCulture, "Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))
                    connString.Append(myConnInfo)
                    ' The encryption key is added only when a password is present as well,
                    ' whatever encrypt says.
                    If encrypt AndAlso Not String.IsNullOrEmpty(password) Then connString.Append(";Encrypt Database=True")
                Case DbProviderType.SqlServerCeOleDb
                    connString.Append(provider.ProviderID)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", If(String.IsNullOrEmpty(fileName), database, fileName))
                    connString.Append(myConnInfo)
                    If encrypt AndAlso Not String.IsNullOrEmpty(password) Then connString.Append(";SSCE:Encrypt Database=True")
                Case DbProviderType.OracleNet
                    ' A user name of '/' with no password replaces the user/password section with
                    ' integrated security. An empty user name already got SSPI from the default
                    ' credential form.
                    If userName = "/" AndAlso String.IsNullOrEmpty(password) Then myConnInfo = ";Integrated Security=SSPI"
                    connString.AppendFormat(CultureInfo.InvariantCulture, "Data Source={0}", server)
                    connString.Append(myConnInfo)
                Case DbProviderType.OracleOleDb
                    ' An empty user name switches to OSAuthent=1. A user name of '/' with no
                    ' password keeps only ';User ID=/', with no Password key. Here the credentials
                    ' are written before Data Source.
                    If String.IsNullOrEmpty(userName) Then
                        myConnInfo = ";OSAuthent=1"
                    ElseIf userName = "/" AndAlso String.IsNullOrEmpty(password) Then
                        myConnInfo = String.Format(CultureInfo.InvariantCulture, ";User ID={0}", userName)
                    End If
                    connString.Append(provider.ProviderID)
                    connString.Append(myConnInfo)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", server)
                    ' 存储过程支持结果集
                    If String.IsNullOrEmpty(extended) OrElse extended.IndexOf("PLSQLRSet", StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' Added unless the caller's extended section already names PLSQLRSet, so
                        ' the key is not written twice when extended is appended at the end.
                        connString.Append(";PLSQLRSet=True")
                    End If
                Case DbProviderType.OracleOleDbMS
                    ' Same credential rules as the other Oracle OLE DB form, but no PLSQLRSet key
                    ' is added.
                    If String.IsNullOrEmpty(userName) Then
                        myConnInfo = ";OSAuthent=1"
                    ElseIf userName = "/" And String.IsNullOrEmpty(password) Then
                        myConnInfo = String.Format(CultureInfo.InvariantCulture, ";User ID={0}", userName)
                    End If
                    connString.Append(provider.ProviderID)
                    connString.Append(myConnInfo)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", server)
                Case DbProviderType.OracleOdbc
                    connString.Append(provider.ProviderID)
                    ' Oracle ODBC carries the server under DBQ=, which Server reads as its
                    ' fallback.
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";DBQ={0}", server)
                    connString.Append(myConnInfo)
                Case DbProviderType.OracleOdbcMS
                    connString.Append(provider.ProviderID)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
                    connString.Append(myConnInfo)
                Case DbProviderType.DB2OleDbMS
                    connString.Append(provider.ProviderID)
                    connString.Append(myConnInfo)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Initial Catalog={0}", database)
                    ' Server may be 'host', 'host:port' or ':port'. Without a colon, the whole
                    ' value is resolved through HostIP and port 50000 is used. 'db2srv:50001'
                    ' resolves 'db2srv' and writes Network Port=50001. A leading colon leaves the
                    ' address empty.
                    If String.IsNullOrEmpty(server) OrElse Not server.Contains(":") Then
                        ' HostIP gives Nothing for an empty or unresolvable name, and AppendFormat
                        ' writes that as an empty value.
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Address={0}", HostIP(server))
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Port={0}", "50000")
                    ElseIf server.IndexOf(":"c) = 0 Then
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Address={0}", "")
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Port={0}", server.Substring(server.IndexOf(":"c) + 1))
                    Else
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Address={0}", HostIP(server.Substring(0, server.IndexOf(":"c))))
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Network Port={0}", server.Substring(server.IndexOf(":"c) + 1))
                    End If
                    ' The database name is written both as Initial Catalog and as Package
                    ' Collection.
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Package Collection={0}", database)
                Case DbProviderType.DB2Net
                    connString.AppendFormat(CultureInfo.InvariantCulture, "Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                Case DbProviderType.DB2OleDb
                    ' Only the key name changes: ';Password=p;User ID=u' becomes ';Pwd=p;User
                    ' ID=u'. The integrated-security form has no Password key and stays as it is.
                    myConnInfo = myConnInfo.Replace(";Password=", ";Pwd=")
                    connString.Append(provider.ProviderID)
                    connString.Append(myConnInfo)
                    ' The database goes under Data Source and the server under Location, which is
                    ' why Server reads Location= and Database reads Data Source= for IBMDADB2
                    ' strings.
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Data Source={0}", database)
                    connString.AppendFormat(CultureInfo.InvariantCulture, ";Location={0}", server)
                    connString.Append(";Mode=ReadWrite")
                Case DbProviderType.DB2Odbc
                    connString.Append(provider.ProviderID)
                    ' Splits server as in the DB2 OLE DB MS case, but writes the host name as
                    ' given instead of resolving it. 'h:50001' gives
                    ' ';Hostname=h;Port=50001;Protocol=TCPIP', and a bare 'h' gets port 50000.
                    If String.IsNullOrEmpty(server) OrElse Not server.Contains(":") Then
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Hostname={0}", server)
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Port={0};Protocol=TCPIP", "50000")
                    ElseIf server.IndexOf(":"c) = 0 Then
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Hostname={0}", "")
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Port={0};Protocol=TCPIP", server.Substring(server.IndexOf(":"c) + 1))
                    Else
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Hostname={0}", server.Substring(0, server.IndexOf(":"c)))
                        connString.AppendFormat(CultureInfo.InvariantCulture, ";Port={0};Protocol=TCPIP", server.Substring(server.IndexOf(":"c) + 1))
                    End If
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                    If String.IsNullOrEmpty(extended) OrElse extended.IndexOf("LONGDATACOMPAT=", StringComparison.OrdinalIgnoreCase) < 0 Then
                        ' Added unless extended already sets LONGDATACOMPAT=, so the key appears
                        ' once after extended is appended.
                        connString.Append(";LONGDATACOMPAT=1")
                    End If
                Case DbProviderType.MySqlOdbc
                    connString.Append(provider.ProviderID)
                    ' Both server and database are optional; with neither, only the provider ID
                    ' and the credential section remain.
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                Case DbProviderType.MySqlNet
                    ' Here the credential section falls between Server and Database. With an empty
                    ' server the string begins with the ';' of myConnInfo.
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, "Server={0}", server)
                    connString.Append(myConnInfo)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                Case DbProviderType.NuoDbOdbc
                    connString.Append(provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                Case DbProviderType.NuoDbNet
                    ' Same layout as the MySQL .NET form: Server, then credentials, then Database.
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, "Server={0}", server)
                    connString.Append(myConnInfo)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                Case DbProviderType.PostgreSqlNet
                    ' An empty database defaults to 'postgres', so the Database key below is
                    ' always written.
                    If String.IsNullOrEmpty(database) Then database = "postgres"
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, "Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                Case DbProviderType.PostgreSqlOdbc
                    ' Same 'postgres' default as the .NET form, placed before the optional Server
                    ' and Database keys.
                    If String.IsNullOrEmpty(database) Then database = "postgres"
                    connString.Append(provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then connString.AppendFormat(CultureInfo.InvariantCulture, ";Database={0}", database)
                    connString.Append(myConnInfo)
                Case Else
                    ' Any other provider type throws. DSN class types never reach this point
                    ' because they take the earlier branch.
                    Throw New UnsupportedDbFeaturesException(provider.ProviderType)
            End Select
        End If

        ' 添加特定属性部分
        If Not String.IsNullOrEmpty(specific) Then connString.Append(";"c) : connString.Append(specific)

        ' 添加扩展属性部分
        If Not String.IsNullOrEmpty(extended) Then connString.Append(";"c) : connString.Append(extended)

        ' The specific section is appended before extended, each with its own ';'. A base of
        ' 'Server=s' with specific 'A=1' and extended 'B=2' gives 'Server=s;A=1;B=2'. A leading
        ' ';' in these sections is not stripped here, unlike in the Text branch.
        Return connString.ToString()

    End Function

#End Region

End Class
