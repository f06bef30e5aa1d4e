' Maps a provider name, a connection string or both to a shared DbProvider that records the client
' library family, the specific driver and the kind of database server. ParseConnectionString picks
' the OLE DB, DSN, ODBC or .NET parser from the keys in the string. Each parser uses GetTerm to
' pull out the Provider=, Driver= or DSN= value and classifies it by prefix. GetProvider then
' reuses or registers a DbProvider under the normalised provider ID. ProviderList fills the same
' dictionary from the installed providers, and the shared read-only properties fetch well-known
' providers through GetProvider on first use.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Globalization
Imports gsqlcmd.OdbcTools

Public NotInheritable Class DbProviders

    ''' <summary>
    ''' Single-entry cache holding the raw arguments of the last GetProvider call and its result.
    ''' </summary>
    Private Shared LastProviderName As String = Nothing
    Private Shared LastConnectionString As String = Nothing
    Private Shared LastProvider As DbProvider = Nothing

    '
    ' The list of the installed providers
    '
    Private Shared _ProviderInfoList As New Dictionary(Of String, DbProvider)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set by the first ProviderList call; later calls return the dictionary contents without
    ''' rescanning. The dictionary above is keyed by provider ID case-insensitively, so
    ''' "provider=sqloledb" and "Provider=SQLOLEDB" share one entry.
    ''' </summary>
    Private Shared _ProvidersLoaded As Boolean = False

    '
    ' Special provider names
    '
    Private Const WebDataProviderName As String = "Galtario.Data.Web"
    Private Const TextDataProviderName As String = "Galtario.Data.Text"
    Private Const OracleNetProviderName As String = "Oracle.DataAccess.Client"
    Private Const MySqlProviderName As String = "MySql.Data.MySqlClient"
    Private Const SqlServerCeProviderName As String = "System.Data.SqlServerCe.4.0"
    Private Const NuoDbNetProviderName As String = "NuoDb.Data.Client"
    Private Const PostgreSqlNetProviderName As String = "Npgsql"

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
        ' Do not permit to create an instance
    End Sub

    '**************************************************************************
    ' 
    ' Connection string parsing methods
    '
    '**************************************************************************
    <DebuggerStepThrough()> _
    Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String
        ' s should be the trimmed connection string
        Dim j As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        ' Returns the value that follows the key name, which includes its '='. Returns an empty
        ' string when the key is absent or a quoted or braced value is not closed. Only the first
        ' case-insensitive occurrence of the key anywhere in s is used.
        If j < 0 Then
            ' not found
            Return String.Empty
        End If
        ' search for provider=<name> containing both spaces and ';'
        s = s.Substring(j + name.Length).Trim()
        ' Unquoted example: s = "Provider=SQLOLEDB.1;Data Source=x" with name "Provider=" leaves
        ' "SQLOLEDB.1;Data Source=x" here, and the semicolon branch below cuts it to "SQLOLEDB.1".
        ' With no semicolon, the whole remainder is the value.
        If String.IsNullOrEmpty(s) Then Return String.Empty
        If s.Substring(0, 1) = Chr(34) Then
            ' double-quote: search for the closing quote
            If s.Length = 1 OrElse s.IndexOf(Chr(34), 1) < 0 Then Return String.Empty
            ' The value is what lies between the opening quote and the next quote, so semicolons
            ' inside it are kept. For Driver="SQL Server";Server=x the closing quote sits at index
            ' 11, so Substring(1, 10) gives "SQL Server".
            s = s.Substring(1, s.IndexOf(Chr(34), 1) - 1).Trim()
        ElseIf s.Substring(0, 1) = Chr(123) Then
            ' open-brace: search for the closing brace
            If s.Length = 1 OrElse s.IndexOf(Chr(125), 1) < 0 Then Return String.Empty
            ' Braces work the same way: Driver={SQL Server Native Client 11.0};Server=x yields
            ' "SQL Server Native Client 11.0". The first closing brace ends the value.
            s = s.Substring(1, s.IndexOf(Chr(125), 1) - 1).Trim()
        ElseIf s.IndexOf(";"c) >= 0 Then
            ' search for the following semicolon (term end)
            s = s.Substring(0, s.IndexOf(";"c)).Trim()
        End If
        ' Drops one trailing double quote left on an unquoted value, for example when the
        ' remainder had no semicolon and ended with a quote.
        If s.EndsWith(Chr(34), StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim()
        Return s
    End Function
    ''' <summary>
    ''' Classifies an OLE DB string by the prefix of its Provider= value and returns providerID as
    ''' "Provider=" plus that value, e.g. "Provider=SQLOLEDB.1", with providerName set to
    ''' System.Data.OleDb. An unrecognised provider yields an empty providerID with Unknown types. A
    ''' missing Provider= term falls through to the last line and yields providerID "Provider=" with
    ''' Unknown types.
    ''' </summary>
    Private Shared Sub ParseOleDbString(ByRef providerName As String, ByVal connectionString As String, ByRef providerID As String, _
           ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        providerName = "System.Data.OleDb"
        providerID = GetTerm(connectionString, "Provider=")
        providerClassType = DbProviderClassType.OleDb
        If String.IsNullOrEmpty(providerID) Then
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb
        ElseIf providerID.StartsWith("SQLNCLI10", StringComparison.OrdinalIgnoreCase) Then
            ' SQLNCLI10 is tested before the shorter SQLNCLI prefix; otherwise it would land in
            ' the SqlServerOleDb11 branch. SQLNCLI11 and any other SQLNCLI variant reach the next
            ' branch.
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb10
        ElseIf providerID.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb11
        ElseIf providerID.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOleDb
        ElseIf providerID.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOleDbMS
        ElseIf providerID.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2OleDb
        ElseIf providerID.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2OleDbMS
        ElseIf providerID.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServerCE
            providerType = DbProviderType.SqlServerCeOleDb
        Else
            ' An unrecognised provider gets no ID and returns before the prefix is added.
            providerID = ""
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
            Return
        End If
        providerID = "Provider=" & providerID
    End Sub
    ''' <summary>
    ''' Applies the same scheme to ODBC: the Driver= value is classified by prefix and returned as
    ''' "Driver=" plus the value, with providerName set to System.Data.Odbc. A missing Driver= term
    ''' yields providerID "Driver=" with Unknown types.
    ''' </summary>
    Private Shared Sub ParseOdbcString(ByRef providerName As String, ByVal connectionString As String, ByRef providerID As String, _
           ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        providerName = "System.Data.Odbc"
        providerID = GetTerm(connectionString, "Driver=")
        providerClassType = DbProviderClassType.Odbc
        If String.IsNullOrEmpty(providerID) Then
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("SQL SERVER NATIVE CLIENT 10", StringComparison.OrdinalIgnoreCase) Then
            ' Prefixes are tested from longest to shortest. "SQL Server Native Client 11.0" skips
            ' the version 10 branch and matches the generic Native Client branch, and only other
            ' "SQL Server..." names reach SqlServerOdbc.
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc10
        ElseIf providerID.StartsWith("SQL SERVER NATIVE CLIENT", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc11
        ElseIf providerID.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc
        ElseIf providerID.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOdbcMS
        ElseIf providerID.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2Odbc
        ElseIf providerID.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.MySql
            providerType = DbProviderType.MySqlOdbc
        ElseIf providerID.StartsWith("MariaDB ODBC", StringComparison.OrdinalIgnoreCase) Then
            ' A MariaDB driver keeps its Driver= ID but gets Unknown types, so ProviderList leaves
            ' it out.
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("NuoDB ODBC", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.NuoDB
            providerType = DbProviderType.NuoDbOdbc
        ElseIf providerID.StartsWith("PostgreSQL ", StringComparison.OrdinalIgnoreCase) Then
            ' The prefix includes a trailing space, so the driver name must continue after
            ' "PostgreSQL" to match.
            serverType = DbServerType.PostgreSQL
            providerType = DbProviderType.PostgreSqlOdbc
        Else
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
            ' Any other driver is identified by the file behind its name. When that lookup returns
            ' nothing, the provider is unknown and gets no ID.
            Dim sdriver As String = OdbcTools.OdbcDriverFile(providerID)
            If String.IsNullOrEmpty(sdriver) Then
                providerID = ""
                Return
            End If
            ' A driver file name containing SQORA32.DLL, compared in upper case, is taken as the
            ' Oracle ODBC driver; any other file leaves the provider unknown with no ID.
            If sdriver.ToUpper(CultureInfo.InvariantCulture).Contains("SQORA32.DLL") Then
                serverType = DbServerType.Oracle
                providerType = DbProviderType.OracleOdbc
            Else
                ' Unknown provider
                providerID = ""
                Return
            End If
        End If
        providerID = "Driver=" & providerID
    End Sub
    ''' <summary>
    ''' Resolves DSN=name to its driver and classifies that driver with ParseOdbcString. It then
    ''' overwrites providerID with "DSN=" plus the name and sets the class type to Dsn, keeping the
    ''' provider and server types derived from the driver. Example: "DSN=Sales;UID=u" gives
    ''' providerID "DSN=Sales". When no driver is found, the types are Unknown but the DSN ID and
    ''' Dsn class type are still returned.
    ''' </summary>
    Private Shared Sub ParseDsnString(ByRef providerName As String, ByVal connectionString As String, ByRef providerID As String, _
           ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        Dim odbcConnectionString As String
        Dim dsnName As String = GetTerm(connectionString, "DSN=")
        Dim dsnDriver As String = OdbcTools.DsnDriver(dsnName)
        If String.IsNullOrEmpty(dsnDriver) Then
            providerName = "System.Data.Odbc"
            providerType = DbProviderType.Unknown
            serverType = DbServerType.Unknown
        Else
            ' Builds a minimal ODBC string so that GetTerm inside ParseOdbcString finds the driver
            ' name.
            odbcConnectionString = "Driver=" & dsnDriver
            ParseOdbcString(providerName, odbcConnectionString, providerID, providerClassType, providerType, serverType)
        End If
        providerID = "DSN=" & dsnName
        providerClassType = DbProviderClassType.Dsn
    End Sub
    ''' <summary>
    ''' Recognises .NET and Galtario providers by an exact provider name or by that name appearing
    ''' anywhere in the connection string. Branches are tested in the order below; the first match
    ''' wins and normalises providerName. providerID is set to the resulting providerName. An
    ''' unknown provider gives empty values, Unknown types and class type Net.
    ''' </summary>
    Private Shared Sub ParseNetString(ByRef providerName As String, ByVal connectionString As String, ByRef providerID As String, _
           ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' Nothing becomes an empty string so the StartsWith, IndexOf and Substring calls below are
        ' never made on Nothing.
        If String.IsNullOrEmpty(providerName) Then providerName = ""
        If String.IsNullOrEmpty(connectionString) Then connectionString = ""
        If String.Equals(providerName, "System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = "System.Data.SqlClient"
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerNet
            serverType = DbServerType.SqlServer
        ElseIf String.Equals(providerName, MySqlProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(MySqlProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = MySqlProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.MySqlNet
            serverType = DbServerType.MySql
        ElseIf String.Equals(providerName, OracleNetProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(OracleNetProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = OracleNetProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.OracleNet
            serverType = DbServerType.Oracle
        ElseIf providerName.StartsWith("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) Then
            providerName = providerName
            ' DB2 and SQL Server CE provider names keep their full text, such as a version suffix,
            ' instead of being replaced by a fixed constant.
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.DB2Net
            serverType = DbServerType.DB2
        ElseIf connectionString.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' A DB2 name found in the connection string is copied from the match to the end of the
            ' string. The semicolon cut at the end of this method then keeps only the name.
            providerName = connectionString.Substring(connectionString.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase))
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.DB2Net
            serverType = DbServerType.DB2
        ElseIf providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
            providerName = providerName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerCeNet
            serverType = DbServerType.SqlServerCE
        ElseIf connectionString.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Example: "System.Data.SqlServerCe.4.0;Data Source=a.sdf" is copied from index 0 and
            ' later cut to "System.Data.SqlServerCe.4.0".
            providerName = connectionString.Substring(connectionString.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase))
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerCeNet
            serverType = DbServerType.SqlServerCE
        ElseIf String.Equals(providerName, WebDataProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(WebDataProviderName, StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
              String.Equals(providerName, "Galtario.Data.OData", StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf("Galtario.Data.OData", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Both the Web and OData provider names map to the single Web provider with the OData
            ' server type.
            providerName = WebDataProviderName
            providerClassType = DbProviderClassType.Web
            providerType = DbProviderType.GaltarioWeb
            serverType = DbServerType.OData
        ElseIf String.Equals(providerName, TextDataProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
           connectionString.IndexOf(TextDataProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = TextDataProviderName
            providerClassType = DbProviderClassType.Text
            providerType = DbProviderType.GaltarioText
            serverType = DbServerType.Text
        ElseIf String.Equals(providerName, NuoDbNetProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(NuoDbNetProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = NuoDbNetProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.NuoDbNet
            serverType = DbServerType.NuoDB
        ElseIf String.Equals(providerName, PostgreSqlNetProviderName, StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(PostgreSqlNetProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = PostgreSqlNetProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.PostgreSqlNet
            serverType = DbServerType.PostgreSQL
        Else
            ' Unrecognised names are cleared, and the class type still reports Net.
            providerName = ""
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.Unknown
            serverType = DbServerType.Unknown
        End If
        ' Trims a name copied from the connection string at its first semicolon. A semicolon at
        ' index 0 is left because the test is greater than zero.
        If providerName.IndexOf(";"c) > 0 Then providerName = providerName.Substring(0, providerName.IndexOf(";"c))
        providerID = providerName
    End Sub
    ''' <summary>
    ''' Chooses the parser by testing, in order: OLE DB (explicit System.Data.OleDb name, a
    ''' Provider= key at the start or after a semicolon, or an OLEDB; prefix), then any DSN= key,
    ''' then ODBC (explicit name, any Driver= key or an ODBC; prefix), then .NET. Because DSN= is
    ''' tested before Driver=, a string with both is handled as a DSN. A Provider= string is OLE DB
    ''' even if it also contains DSN=.
    ''' </summary>
    Private Shared Sub ParseConnectionString(ByRef providerName As String, ByVal connectionString As String, ByRef providerID As String, _
           ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' With an empty string only providerName can decide. Even System.Data.OleDb or
        ' System.Data.Odbc names go to ParseNetString here and come back Unknown.
        If String.IsNullOrEmpty(connectionString) Then
            ' We cannot open an empty connection string
            ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
            Return
        End If
        If String.Equals(providerName, "System.Data.OleDb", StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf(";Provider=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
              connectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
            ParseOleDbString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ElseIf connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseDsnString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ElseIf String.Equals(providerName, "System.Data.Odbc", StringComparison.OrdinalIgnoreCase) OrElse _
              connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
              connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
            ParseOdbcString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        Else
            ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        End If
    End Sub

    '**************************************************************************
    ' 
    ' Provider creations methods
    '
    '**************************************************************************
    Public Shared Function GetProvider(ByVal connectionString As String) As DbProvider
        ' The single string is treated as a connection string. A bare provider name such as
        ' System.Data.SqlClient still resolves, because ParseNetString searches the connection
        ' string for provider names.
        Return GetProvider(Nothing, connectionString)
    End Function

    ''' <summary>
    ''' Returns the shared DbProvider for the arguments, creating and registering one on first use,
    ''' so equal normalised IDs yield the same instance. Lookups run from cheapest to most
    ''' expensive: the last-call cache, the whole connection string as a stored ID, and finally a
    ''' full parse followed by an ID lookup.
    ''' </summary>
    Public Shared Function GetProvider(ByVal providerName As String, ByVal connectionString As String) As DbProvider
        Dim providerID As String
        Dim providerClassType As DbProviderClassType
        Dim providerType As DbProviderType
        Dim serverType As DbServerType

        If String.IsNullOrEmpty(connectionString) AndAlso String.IsNullOrEmpty(providerName) Then
            ' gsqlcmd use "GetProvider()" to get the not initialized provider.
            If DbServerFactory.TraceProvider.Enabled Then Trace.WriteLine("DbProviderFactory.GetProvider called with Nothing")
            ' The placeholder provider is not stored in the dictionary and leaves the last-call
            ' cache untouched.
            Return NotInitializedProvider
        End If
        ' We may assume that the ConnectionString is constat for many calls in a row
        If LastProvider IsNot Nothing AndAlso String.Equals(LastConnectionString, connectionString, StringComparison.Ordinal) AndAlso String.Equals(LastProviderName, providerName, StringComparison.Ordinal) Then
            ' The cache compares the caller's raw strings ordinally, so a change in letter case
            ' forces a reparse. The case-insensitive dictionary lookup then still finds the same
            ' instance.
            Return LastProvider
        End If
        ' The raw arguments are saved before parsing, because ParseConnectionString rewrites
        ' providerName through ByRef.
        LastProviderName = providerName
        LastConnectionString = connectionString
        ' quick method 1: look for the specific connection provider
        If Not String.IsNullOrEmpty(connectionString) AndAlso _ProviderInfoList.TryGetValue(connectionString, LastProvider) Then Return LastProvider
        ' quick method 2: look for the standard connection provider
        providerID = Nothing
        ' Quick method 1 above hits only when the whole string equals a stored ID such as
        ' "System.Data.SqlClient"; a failed TryGetValue sets LastProvider to Nothing. The parse
        ' always assigns providerID, so the lookup below never gets Nothing as a key.
        ParseConnectionString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ' Connection strings that differ only in other terms, such as two servers behind
        ' Provider=SQLOLEDB, parse to the same ID and share one provider.
        If _ProviderInfoList.TryGetValue(providerID, LastProvider) Then
            Return LastProvider
        End If
        ' Add a new provider
        LastProvider = New DbProvider(providerName, providerID, providerClassType, providerType, serverType)
        _ProviderInfoList.Add(providerID, LastProvider)
        Return LastProvider
    End Function

    ''' <summary>
    ''' Builds the catalogue of installed providers once. The names from
    ''' DbProviderList.GetProviders, plus the Galtario Web and Text providers when they are absent,
    ''' are parsed like connection strings. Those with a known server type become DbProvider entries
    ''' marked Installed with their description, and OLE DB version aliases are linked to their
    ''' generic entry. Later calls return the dictionary contents, including any provider
    ''' GetProvider has added since.
    ''' </summary>
    Public Shared Function ProviderList() As System.Collections.Generic.IList(Of DbProvider)
        If _ProvidersLoaded Then
            Return _ProviderInfoList.Values.ToList()
        End If
        Dim providerPairs As IList(Of KeyValuePair(Of String, String))
        Dim providerName1 As String
        Dim providerID1 As String
        Dim classType As DbProviderClassType
        Dim providerType As DbProviderType
        Dim serverType As DbServerType
        Dim providerInfo1 As DbProvider = Nothing
        Dim providerTypeList As New Dictionary(Of DbProviderType, DbProvider)()

        ' The flag is set before loading. Clear drops providers GetProvider registered earlier,
        ' while the shared properties below keep the instances they already hold.
        _ProvidersLoaded = True
        _ProviderInfoList.Clear()

        ' retrieve the Dictionary<proiderID, Description>
        providerPairs = DbProviderList.GetProviders()
        ' Checks whether the list already has entries whose names start with the Web or Text
        ' provider names. ElseIf lets one entry set at most one flag.
        Dim hasWebProvider As Boolean = False
        Dim hasTextProvider As Boolean = False
        For Each kvp As KeyValuePair(Of String, String) In providerPairs
            If Not hasWebProvider AndAlso kvp.Key.StartsWith(WebDataProviderName, StringComparison.OrdinalIgnoreCase) Then
                hasWebProvider = True
            ElseIf Not hasTextProvider AndAlso kvp.Key.StartsWith(TextDataProviderName, StringComparison.OrdinalIgnoreCase) Then
                hasTextProvider = True
            End If
        Next
        ' Appends the missing Galtario providers with a fixed description, so they are listed even
        ' when not registered.
        If Not hasWebProvider Then providerPairs.Add(New KeyValuePair(Of String, String)(WebDataProviderName, "Galtario Web Data Provider"))
        If Not hasTextProvider Then providerPairs.Add(New KeyValuePair(Of String, String)(TextDataProviderName, "Galtario Text Data Provider"))

        providerName1 = Nothing
        providerID1 = Nothing
        providerInfo1 = Nothing
        For Each kvp As KeyValuePair(Of String, String) In providerPairs
            ' A key that already equals a stored ID is not parsed again, but it still gets its
            ' description and Installed flag updated below.
            If Not _ProviderInfoList.TryGetValue(kvp.Key, providerInfo1) Then
                ' This is a new Key
                providerName1 = Nothing
                ' providerName1 is reset on each pass because the parser reads it as an explicit
                ' provider name.
                ParseConnectionString(providerName1, kvp.Key, providerID1, classType, providerType, serverType)
                ' Entries the parsers cannot classify, such as unknown OLE DB providers or ODBC
                ' drivers, are left out of the list.
                If serverType = DbServerType.Unknown Then Continue For
                providerInfo1 = New DbProvider(providerName1, providerID1, classType, providerType, serverType)
                ' Entries are stored under the parsed ID rather than the raw key. Two listed names
                ' that parse to one ID therefore end up as a single entry, with the later one
                ' replacing the earlier.
                _ProviderInfoList(providerID1) = providerInfo1
            End If
            ' Remembers one provider per provider type for the Oracle checks below.
            providerTypeList(providerType) = providerInfo1
            providerInfo1.Description = kvp.Value
            providerInfo1.Installed = True
        Next
        ' The Microsoft Oracle OLE DB entry (MSDAORA) stays marked installed only when an ORAOLEDB
        ' entry was also found. The next line applies the same rule to Microsoft ODBC for Oracle
        ' and the SQORA32 driver.
        If Not providerTypeList.ContainsKey(DbProviderType.OracleOleDb) AndAlso providerTypeList.TryGetValue(DbProviderType.OracleOleDbMS, providerInfo1) Then providerInfo1.Installed = False
        If Not providerTypeList.ContainsKey(DbProviderType.OracleOdbc) AndAlso providerTypeList.TryGetValue(DbProviderType.OracleOdbcMS, providerInfo1) Then providerInfo1.Installed = False

        ' ProviderX.1 and ProviderX.2 are considered equivalent to ProviderX
        For Each providerInfo1 In _ProviderInfoList.Values
            ' An OLE DB ID ending in .1 or .2 whose stem is also listed, e.g.
            ' "Provider=SQLOLEDB.1" next to "Provider=SQLOLEDB", points to the stem through
            ' ProviderGenericID and is hidden from the connection wizard. An alias without its
            ' stem stays visible.
            If providerInfo1.ProviderClassType = DbProviderClassType.OleDb Then
                If providerInfo1.ProviderID.EndsWith(".1", StringComparison.Ordinal) OrElse providerInfo1.ProviderID.EndsWith(".2", StringComparison.Ordinal) Then
                    Dim s As String = providerInfo1.ProviderID.Substring(0, providerInfo1.ProviderID.Length - 2)
                    If _ProviderInfoList.ContainsKey(s) Then
                        providerInfo1.ProviderGenericID = s
                        providerInfo1.ShowInConnectionWizard = False
                    End If
                End If
            End If
        Next
        Return _ProviderInfoList.Values.ToList()
    End Function

    ''' <summary>
    ''' Each property below fetches a well-known provider through GetProvider on first access and
    ''' keeps it in its own shared field. Later reads skip GetProvider and keep that instance even
    ''' after ProviderList clears the dictionary. "Provider=SQLOLEDB" parses as OLE DB with ID
    ''' "Provider=SQLOLEDB".
    ''' </summary>
    Public Shared ReadOnly Property SqlServerOleDbProvider As DbProvider
        Get
            If _SqlServerOleDbProvider Is Nothing Then
                _SqlServerOleDbProvider = DbProviders.GetProvider("Provider=SQLOLEDB")
            End If
            Return _SqlServerOleDbProvider
        End Get
    End Property
    Private Shared _SqlServerOleDbProvider As DbProvider
    Public Shared ReadOnly Property SqlServerNetProvider As DbProvider
        Get
            If _SqlServerNetProvider Is Nothing Then
                ' The provider name is passed as the connection string; ParseNetString finds it
                ' there and returns System.Data.SqlClient as both name and ID.
                _SqlServerNetProvider = DbProviders.GetProvider("System.Data.SqlClient")
            End If
            Return _SqlServerNetProvider
        End Get
    End Property
    Private Shared _SqlServerNetProvider As DbProvider
    Public Shared ReadOnly Property SqlServerCeNetProvider As DbProvider
        Get
            If _SqlServerCeNetProvider Is Nothing Then
                ' The CE name keeps its version suffix, so the provider ID is
                ' System.Data.SqlServerCe.4.0.
                _SqlServerCeNetProvider = DbProviders.GetProvider(SqlServerCeProviderName)
            End If
            Return _SqlServerCeNetProvider
        End Get
    End Property
    Private Shared _SqlServerCeNetProvider As DbProvider

    Public Shared ReadOnly Property NuoDbNetProvider As DbProvider
        Get
            If _NuoDbNetProvider Is Nothing Then
                _NuoDbNetProvider = DbProviders.GetProvider(NuoDbNetProviderName)
            End If
            Return _NuoDbNetProvider
        End Get
    End Property
    Private Shared _NuoDbNetProvider As DbProvider
    Public Shared ReadOnly Property PostgreSqlNetProvider As DbProvider
        Get
            If _PostgreSqlNetProvider Is Nothing Then
                _PostgreSqlNetProvider = DbProviders.GetProvider(PostgreSqlNetProviderName)
            End If
            Return _PostgreSqlNetProvider
        End Get
    End Property
    Private Shared _PostgreSqlNetProvider As DbProvider
    Public Shared ReadOnly Property WebProvider As DbProvider
        Get
            If _WebProvider Is Nothing Then
                _WebProvider = DbProviders.GetProvider(WebDataProviderName)
            End If
            Return _WebProvider
        End Get
    End Property
    Private Shared _WebProvider As DbProvider
    Public Shared ReadOnly Property TextProvider As DbProvider
        Get
            If _TextProvider Is Nothing Then
                _TextProvider = DbProviders.GetProvider(TextDataProviderName)
            End If
            Return _TextProvider
        End Get
    End Property
    Private Shared _TextProvider As DbProvider

    ''' <summary>
    ''' A placeholder with empty name and ID and NotInitialized types. It is created once and never
    ''' added to the dictionary, and GetProvider returns it when both arguments are empty.
    ''' </summary>
    Public Shared ReadOnly Property NotInitializedProvider As DbProvider
        Get
            If _NotInitializedProvider Is Nothing Then
                _NotInitializedProvider = New DbProvider(String.Empty, String.Empty, DbProviderClassType.NotInitialized, DbProviderType.NotInitialized, DbServerType.NotInitialized)
            End If
            Return _NotInitializedProvider
        End Get
    End Property
    Private Shared _NotInitializedProvider As DbProvider
End Class
