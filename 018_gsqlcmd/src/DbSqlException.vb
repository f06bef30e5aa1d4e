' Turns exceptions raised during database work into a status value and a message stored in
' DbLastExecuteStatus. ProcessException first records a de-duplicated copy of the exception
' message and a general error status. It then pulls an error number, code or message out of the
' exception, either from known provider types or by runtime lookup on the exception's type name.
' It passes that to GetExecuteStatus, which maps it per provider family to a specific status.
' Anything unmatched falls back to a bad connection string while connecting, or an SQL error
' otherwise.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Friend NotInheritable Class DbSqlException

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Read only by the Oracle branch of GetExecuteStatus. When it contains an opening bracket,
    ''' ORA-12154 for OracleOleDb or ORA-06413 for OracleOleDbMS becomes BracketsNotSupported. If it
    ''' is left as Nothing, that check is skipped.
    ''' </summary>
    Public Shared Property ExecutablePath As String

    ''' <summary>
    ''' Collapses runs of identical adjacent lines into one line with a count suffix, ending every
    ''' line with a newline. For example, "A\nA\nB" gives "A (2)" and then "B", each on its own
    ''' line. Null or empty input is returned unchanged.
    ''' </summary>
    Private Shared Function ReformatErrorMessage(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return text

        Dim lineSeparators() As Char = {ChrW(10), ChrW(13)}
        ' RemoveEmptyEntries drops the empty pieces left between CR and LF and any blank lines.
        ' This way "A\r\n\r\nA" yields two equal lines that are merged.
        Dim lines() As String = text.Split(lineSeparators, StringSplitOptions.RemoveEmptyEntries)
        Dim lastMessage As String = Nothing
        Dim duplicateCount As Integer = 0
        Dim sb As New StringBuilder()

        For Each line As String In lines
            ' Only consecutive repeats are merged: "A\nB\nA" stays as three lines. The comparison
            ' is ordinal, so it is case-sensitive.
            If String.Equals(line, lastMessage, StringComparison.Ordinal) Then
                duplicateCount += 1 'It's a duplicate message.
            Else
                'It's a different message.
                If duplicateCount > 1 Then 'The previous message occurred more than once. Denote number of duplicates.
                    sb.AppendFormat(CultureInfo.InvariantCulture, " ({0})", duplicateCount)
                    sb.AppendLine()
                ElseIf duplicateCount <> 0 Then 'The previous message was singular. Break the line.
                    sb.AppendLine()
                End If
                lastMessage = line
                duplicateCount = 1 '1 because it's a singular message so far.
                sb.Append(line)
            End If
        Next

        ' The loop only writes a line's suffix or line break when a different line follows, so the
        ' last run is closed here.
        If duplicateCount > 1 Then
            sb.AppendFormat(CultureInfo.InvariantCulture, " ({0})", duplicateCount)
            sb.AppendLine()
        ElseIf duplicateCount <> 0 Then
            sb.AppendLine()
        End If

        ' Input made only of CR and LF characters leaves no entries and returns an empty string.
        Return sb.ToString()
    End Function

    Friend Shared Sub ProcessException(ByVal ex As Exception, ByVal provider As DbProvider, ByVal IsConnectionOpening As Boolean)
        ' Set before any type test, so every branch that does not assign a status keeps
        ' GeneralError with the reformatted message.
        DbLastExecuteStatus.LastMessage = ReformatErrorMessage(ex.Message)
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.GeneralError

        If TypeOf ex Is SqlException Then
            With CType(ex, SqlException)
                DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .Number, .Message, IsConnectionOpening)
            End With
        ElseIf TypeOf ex Is OleDbException Then
            With CType(ex, OleDbException)
                ' Uses the first error's NativeError, falling back to the exception's ErrorCode
                ' when that is zero or when there are no errors at all.
                If .Errors.Count = 0 Then
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .ErrorCode, .Message, IsConnectionOpening)
                Else
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, If(.Errors(0).NativeError = 0, .ErrorCode, .Errors(0).NativeError), .Errors(0).Message, IsConnectionOpening)
                End If
            End With
        ElseIf TypeOf ex Is OdbcException Then
            With CType(ex, OdbcException)
                ' Uses the last error in the collection. This also replaces LastMessage with that
                ' error's own message, which is not passed through ReformatErrorMessage.
                If .Errors.Count > 0 Then
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .Errors(.Errors.Count - 1).NativeError, .Message, IsConnectionOpening)
                    DbLastExecuteStatus.LastMessage = .Errors(.Errors.Count - 1).Message
                Else
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .ErrorCode, .Message, IsConnectionOpening)
                End If
            End With
        ElseIf ex.GetType().ToString().StartsWith("System.Data.SqlServerCe.SqlCeException", StringComparison.OrdinalIgnoreCase) Then
            'Data.SqlServerCe.SqlCeException, SqlServerCeEssentials
            With ex
                Dim errorNumber As Integer = CInt(CallByName(ex, "NativeError", CallType.Get))
                Dim message As String = CType(ex, SystemException).Message()
                DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, errorNumber, message, IsConnectionOpening)
            End With
        ElseIf TypeOf ex Is Common.DbException Then
            ' Chooses by full type name. Each Case reads its provider-specific property through
            ' late binding; unknown DbException types use the common ErrorCode.
            Select Case ex.GetType().ToString()
                Case "MySql.Data.MySqlClient.MySqlException", "MySqlConnector.MySqlException" 'MySql.Data, MySqlConnector
                    With ex
                        Dim errorNumber As Integer = CInt(CallByName(ex, "Number", CallType.Get))
                        Dim message As String = CType(ex, SystemException).Message()
                        DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, errorNumber, message, IsConnectionOpening)
                    End With
                Case "NuoDb.Data.Client.NuoDbSqlException" 'NuoDb.Data.Client
                    With ex
                        ' The NuoDb error number sits one level down, in the Code property of the
                        ' Code object. If the outer Code is Nothing, the number stays 0, and
                        ' GetExecuteStatus then decides from the message prefix.
                        Dim code As Object = CallByName(ex, "Code", CallType.Get)
                        Dim errorNumber As Integer = 0
                        If code IsNot Nothing Then errorNumber = CInt(CallByName(code, "Code", CallType.Get))
                        DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, errorNumber, ex.Message, IsConnectionOpening)
                    End With
                Case "IBM.Data.DB2.DB2Exception" 'IBM.Data.DB2
                    With CType(ex, Common.DbException)
                        DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .ErrorCode, .Message, IsConnectionOpening)
                    End With
                Case "Npgsql.NpgsqlException", "Npgsql.PostgresException" 'Npgsql
                    With ex
                        ' The code is passed as an Object without conversion. The PostgreSQL
                        ' branch of GetExecuteStatus reads it with CStr as a five-character
                        ' SQLSTATE, such as "28P01".
                        Dim code As Object = CallByName(ex, "Code", CallType.Get)
                        DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, code, ex.Message, IsConnectionOpening)
                    End With
                Case Else
                    With CType(ex, Common.DbException)
                        DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, .ErrorCode, .Message, IsConnectionOpening)
                    End With
            End Select
        ElseIf TypeOf ex Is SocketException Then
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.ServerNotFound
        ElseIf TypeOf ex Is ArgumentException Then
            ' Outside connection opening, an ArgumentException keeps GeneralError.
            If IsConnectionOpening Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString
            End If
        ElseIf TypeOf ex Is InvalidCastException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is UnsupportedDbFeaturesException OrElse TypeOf ex Is SystemException OrElse TypeOf ex Is AccessViolationException OrElse TypeOf ex Is FileNotFoundException Then
            'Ignore
        Else
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException
        End If
    End Sub

    ''' <summary>
    ''' Returns from the first matching code or message test for the provider family. A family whose
    ''' tests all miss drops to the final line.
    ''' </summary>
    Private Shared Function GetExecuteStatus(ByVal providerType As DbProviderType, ByVal errorCode As Object, ByVal message As String, ByVal IsConnectionOpening As Boolean) As DbExecuteStatus
        Select Case providerType
            Case DbProviderType.SqlServerNet, DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10, DbProviderType.SqlServerOleDb11, DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc10, DbProviderType.SqlServerOdbc11
                ' Non-string families convert the code with CInt, so it must be numeric.
                Select Case CInt(errorCode)
                    Case -2146893019
                        Return DbExecuteStatus.EncryptionNotSupported
                    Case -2146762481
                        Return DbExecuteStatus.CertificateNotTrusted
                    Case 17, 2, 53 'SQL Server does not exist or access denied
                        Return DbExecuteStatus.ServerNotFound
                    Case 4060
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 18456, 184569 'ODBC login failed/OLE DB Provider
                        Return DbExecuteStatus.LoginNotFound
                    Case -2146232009
                        Return DbExecuteStatus.LoginNotFound
                    Case 18487, 18488 'Password needs to be updated.
                        Return DbExecuteStatus.PasswordExpired
                    Case 229
                        Return DbExecuteStatus.NoPermission
                End Select
            Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                Select Case CInt(errorCode)
                    Case -2147467259, 25046
                        Return DbExecuteStatus.DatabaseNotFound
                    Case -2147217843, 25028 'The SQL Server Compact edition login information could not be found in the connection string.
                        Return DbExecuteStatus.LoginNotFound
                    Case 28609
                        Return DbExecuteStatus.BadConnectionString
                End Select
            Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS, DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS
                ' Messages shorter than ten characters return SqlError even while a connection is
                ' opening.
                If message.Length < 10 Then Return DbExecuteStatus.SqlError
                Dim messageNumber As String = String.Empty
                If message.IndexOf("ORA-", StringComparison.Ordinal) >= 0 Then
                    ' Takes the nine characters starting at the first "ORA-". For example,
                    ' "ORA-01017: invalid username/password" gives "ORA-01017" and so
                    ' LoginNotFound. Without "ORA-", the empty string matches no Case.
                    messageNumber = message.Substring(message.IndexOf("ORA-", StringComparison.Ordinal), 9)
                End If
                Select Case messageNumber
                    Case "ORA-12154"
                        If providerType = DbProviderType.OracleOleDb AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.Contains("(") Then
                            Return DbExecuteStatus.BracketsNotSupported
                        End If
                        Return DbExecuteStatus.ServerNotFound
                    Case "ORA-06413"
                        If providerType = DbProviderType.OracleOleDbMS AndAlso ExecutablePath IsNot Nothing AndAlso ExecutablePath.Contains("(") Then
                            Return DbExecuteStatus.BracketsNotSupported
                        End If
                        Return DbExecuteStatus.ServerNotFound
                    Case "ORA-12504", "ORA-12514"
                        Return DbExecuteStatus.DatabaseNotFound
                    Case "ORA-01017" 'Invalid username/password
                        Return DbExecuteStatus.LoginNotFound
                    Case "ORA-01005"
                        Return DbExecuteStatus.LoginNotFound
                    Case "ORA-28009"
                        Return DbExecuteStatus.SysNotSupported
                End Select
            Case DbProviderType.DB2OleDb
                Select Case CInt(errorCode)
                    Case -1336
                        Return DbExecuteStatus.ServerNotFound
                    Case -30061
                        Return DbExecuteStatus.DatabaseNotFound
                    Case -30082
                        Return DbExecuteStatus.LoginNotFound
                    Case -119
                        Return DbExecuteStatus.SqlError
                End Select
            Case DbProviderType.DB2Net, DbProviderType.DB2Odbc
                ' Tested in this order against the message text, so the first marker present
                ' decides the status.
                If message.Contains("SQL1336N") Then Return DbExecuteStatus.ServerNotFound
                If message.Contains("SQL30061N") Then Return DbExecuteStatus.DatabaseNotFound
                If message.Contains("SQL30082N") Then Return DbExecuteStatus.LoginNotFound
                If message.Contains("SQL0119N") Then Return DbExecuteStatus.SqlError
            Case DbProviderType.DB2OleDbMS
                Select Case CInt(errorCode)
                    Case -1000
                        Return DbExecuteStatus.LoginNotFound
                    Case -360
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 10057
                        Return DbExecuteStatus.ServerNotFound
                End Select
            Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc
                Select Case CInt(errorCode)
                    Case 2005, 2017
                        Return DbExecuteStatus.ServerNotFound
                    Case 1049
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 1045
                        Return DbExecuteStatus.LoginNotFound
                End Select
            Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                Select Case CInt(errorCode)
                    ' A zero code whose message matches neither prefix falls through to the final
                    ' fallback.
                    Case 0
                        If message.StartsWith("Authentication failed for database", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.LoginNotFound
                        ElseIf message.StartsWith("No such database:", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.DatabaseNotFound
                        End If
                    Case -50, -41, -4, -2, -1, -49
                        Return DbExecuteStatus.SqlError
                    Case -13
                        ' For example, "requested access to X is denied" gives NoPermission, while
                        ' any other message with -13 gives LoginNotFound.
                        If message.StartsWith("requested access to", StringComparison.Ordinal) AndAlso message.EndsWith("is denied", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.NoPermission
                        End If
                        Return DbExecuteStatus.LoginNotFound
                End Select
            Case DbProviderType.PostgreSqlNet, DbProviderType.PostgreSqlOdbc
                ' The code is compared as text, because SQLSTATE values such as "42P13" are not
                ' numeric.
                Select Case CStr(errorCode)
                    Case "01007" 'Warning Privilege not granted
                        Return DbExecuteStatus.NoPermission
                    Case "42P13", "42601"
                        Return DbExecuteStatus.SqlError
                    Case "28P01"
                        Return DbExecuteStatus.LoginNotFound
                    Case "3D000"
                        Return DbExecuteStatus.DatabaseNotFound
                    Case Else
                        If message.StartsWith("Failed to establish a connection to", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.ServerNotFound
                        End If
                End Select
            Case Else
                ' The exception propagates out of ProcessException, after LastMessage and the
                ' GeneralError status have already been stored.
                Throw New UnsupportedDbFeaturesException(providerType)
        End Select

        ' The fallback for codes no branch matched: an unlisted SQL Server number such as 208
        ' gives BadConnectionString while connecting and SqlError otherwise.
        If IsConnectionOpening Then Return DbExecuteStatus.BadConnectionString Else Return DbExecuteStatus.SqlError
    End Function

End Class
