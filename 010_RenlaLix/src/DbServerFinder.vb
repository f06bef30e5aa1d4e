' Works out which database server a connection targets from an ADO.NET provider name and a
' connection string. GetServerType first infers a provider family when none is given. It then
' sends OLE DB strings to a Provider= lookup and ODBC strings to a Driver= lookup. An unknown ODBC
' driver falls back to its DLL file name, and a string without Driver= resolves its DSN to a
' driver through OdbcTools and parses that driver. Any other provider name is matched against
' managed client namespaces. GetTerm pulls one key's value out of a connection string for these
' parsers, and all members are shared and keep no state.
Imports System.Globalization

Public NotInheritable Class DbServerFinder
    ''' <summary>
    ''' The private constructor stops the class from being instantiated, since every member is
    ''' shared.
    ''' </summary>
    Private Sub New()
    End Sub

    <DebuggerStepThrough()> _
    Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String
        Dim index As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        If index < 0 Then
            Return String.Empty
        End If
        s = s.Substring(index + name.Length).Trim()
        If String.IsNullOrEmpty(s) Then
            Return String.Empty
        End If
        ' Now we have to figure out how properties within the connection string are escaped.
        ' ODBC seems to use double-quotes, at least for Microsoft drivers.
        '  (The Oracle ODBC driver does not allow escaped properties.)
        ' I've seen OleDB only use semi-colons to terminate properties.
        '  The docs are silent on escaping, but it seems to use double-quotes.
        ' .Net does not allow escapeing. I'll use left and right curly braces.
        If s.Substring(0, 1) = """" Then
            ' A lone quote, or an opening quote with no closing one, yields an empty value rather
            ' than the rest of the string.
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                Return String.Empty
            Else
                s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()
            End If
        ElseIf s.Substring(0, 1) = "{" Then
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                Return String.Empty
            Else
                s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()
            End If
        ElseIf s.IndexOf(";"c) >= 0 Then
            ' An unquoted value runs to the first semicolon. With no semicolon it runs to the end
            ' of the string.
            s = s.Substring(0, s.IndexOf(";"c)).Trim()
        End If
        ' There are some buggy drivers out there
        If s.EndsWith("""", StringComparison.Ordinal) Then
            s = s.Substring(0, s.Length - 1).Trim()
        End If
        Return s
    End Function

    Private Shared Sub ParseOleDbString( _
            ByVal connectionString As String, _
            ByRef serverType As DbServerType)
        ' Provider names are matched by prefix, so any provider whose name begins with a listed
        ' text maps to that server type. A missing Provider= key gives Unknown.
        Dim provider As String = GetTerm(connectionString, "Provider=")
        If String.IsNullOrEmpty(provider) Then
            serverType = DbServerType.Unknown
        ElseIf provider.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf provider.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf provider.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf provider.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf provider.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf provider.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf provider.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServerCE
        Else
            serverType = DbServerType.Unknown
        End If
    End Sub

    Private Shared Sub ParseOdbcString(ByVal connectionString As String, ByRef serverType As DbServerType)
        Dim driver As String = GetTerm(connectionString, "Driver=")
        If String.IsNullOrEmpty(driver) Then
            ' With no Driver= key, the string is treated as a DSN reference instead.
            ParseDsnString(connectionString, serverType)
        ElseIf driver.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
        ElseIf driver.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
        ElseIf driver.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
        ElseIf driver.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.MySql
        Else
            ' An unrecognized driver name is resolved to its driver file. Only a path containing
            ' SQORA32.DLL, in any case, is classed as Oracle.
            Dim driverDllPath As String = OdbcTools.OdbcDriverFile(driver)
            If String.IsNullOrEmpty(driverDllPath) Then
                serverType = DbServerType.Unknown
            ElseIf driverDllPath.ToUpper(CultureInfo.InvariantCulture).Contains( _
                        "SQORA32.DLL") Then
                serverType = DbServerType.Oracle
            Else
                serverType = DbServerType.Unknown
            End If
        End If
    End Sub

    Private Shared Sub ParseDsnString(ByVal connectionString As String, ByRef serverType As DbServerType)
        ' The DSN is resolved to its driver name and then re-parsed as a "Driver=" string. An
        ' empty DSN or an unresolvable one ends as Unknown.
        Dim driver As String = OdbcTools.DsnDriver(GetTerm(connectionString, "DSN="))
        If String.IsNullOrEmpty(driver) Then
            serverType = DbServerType.Unknown
        Else
            ParseOdbcString("Driver=" + driver, serverType)
        End If
    End Sub

    Private Shared Sub ParseNetString( _
            ByVal providerName As String, _
            ByRef serverType As DbServerType)
        ' Only the provider name is examined here, by case-insensitive substring, and the first
        ' match in this order wins.
        If providerName.IndexOf("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.SqlServer
        ElseIf providerName.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.SqlServerCE
        ElseIf providerName.IndexOf("MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.MySql
        ElseIf providerName.IndexOf("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.Oracle
        ElseIf providerName.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.DB2
        ElseIf providerName.IndexOf("NuoDb.Data.Client", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.NuoDB
        ElseIf providerName.IndexOf("Npgsql", StringComparison.OrdinalIgnoreCase) >= 0 Then
            serverType = DbServerType.PostgreSQL
        Else
            serverType = DbServerType.Unknown
        End If
    End Sub

    ''' <summary>
    ''' Returns NotInitialized when both inputs are empty, or when no provider is given and the
    ''' string has none of the Provider=, Driver= or DSN= keys. Otherwise it returns a concrete type
    ''' or Unknown.
    ''' </summary>
    Friend Shared Function GetServerType(ByVal providerName As String, ByVal connectionString As String) As DbServerType
        If String.IsNullOrEmpty(providerName) AndAlso String.IsNullOrEmpty(connectionString) Then
            Return DbServerType.NotInitialized
        End If

        ' ProviderName can come back as empty. (Maybe the original author doesn't know ".Net" either.)
        ' The string coming up doesn't usually contains a Provider=<foo> token, at least not in ways that
        '  match expectations in available documentation,
        '  but if the provider is a substring of the string, we get a successful match.

        If String.IsNullOrEmpty(providerName) Then
            ' Provider= is tested first, so a string holding both Provider= and Driver= is treated
            ' as OLE DB.
            If connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.OleDb"
            ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.Odbc"
            ElseIf connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                providerName = "System.Data.Odbc"
            Else
                Return DbServerType.NotInitialized
            End If
        End If

        Dim serverType As DbServerType = DbServerType.NotInitialized

        ' The OLE DB and ODBC families are matched by substring before the managed-provider check.
        ' Any other name goes to ParseNetString, which ignores the connection string.
        If providerName.IndexOf("System.Data.OleDb", _
                        StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseOleDbString(connectionString, serverType)
        ElseIf providerName.IndexOf("System.Data.Odbc", _
                                StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseOdbcString(connectionString, serverType)
        Else
            ParseNetString(providerName, serverType)
        End If

        Return serverType
    End Function
End Class
