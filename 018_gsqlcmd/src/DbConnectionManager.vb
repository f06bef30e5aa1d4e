' Keeps a process-wide pool of shared database connections with reference counts, and builds,
' opens and closes connections for the rest of the program. A shareable request is keyed by
' provider name and raw connection string. The first request creates and registers the connection,
' and later requests with the same key reuse it and raise its count. CloseConnection lowers the
' count and closes the connection only when the last user leaves, unless KeepConnectionOpened
' holds idle connections open until that flag is turned off. Creation tries the provider factory
' first and then falls back to picking a client class from the connection string's prefix,
' recording failures in DbLastExecuteStatus.
Imports System.Data.Common
Imports System.Globalization
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO

Friend NotInheritable Class DbConnectionManager

#Region " Data "

    ''' <summary>
    ''' Reference count for one shared connection, together with the key it is stored under in
    ''' ConnectionsByStrings, so the forward entry can be removed when only the connection is known.
    ''' </summary>
    Private Class ConnectionData
        Private _Count As Integer
        Private _ConnectionStringID As String

        Public Property Count() As Integer
            Get
                Return Me._Count
            End Get
            Set(value As Integer)
                Me._Count = value
            End Set
        End Property

        Public Property ConnectionStringID() As String
            Get
                Return Me._ConnectionStringID
            End Get
            Set(value As String)
                Me._ConnectionStringID = value
            End Set
        End Property

        Public Sub New(connectionStringID As String)
            Me.ConnectionStringID = connectionStringID
            ' Starts at 1 because the caller that causes creation is the first user.
            Me.Count = 1
        End Sub

        Public Sub AddCount()
            Me.Count = Me.Count + 1
        End Sub

        Public Sub DecCount()
            Me.Count = Me.Count - 1
        End Sub

    End Class

#End Region

#Region " Fields "

    ''' <summary>
    ''' Guards both dictionaries, which must always be changed together so each shared connection
    ''' appears in both or in neither.
    ''' </summary>
    Private Shared ConnectionLock As New Object()

    Private Shared ConnectionsByStrings As New Dictionary(Of String, DbConnection)(StringComparer.Ordinal)

    ''' <summary>
    ''' Reverse map from connection to its count and key, compared with the default equality
    ''' comparer; unshared connections never enter it, which is how CloseConnection tells them
    ''' apart.
    ''' </summary>
    Private Shared Connections As New Dictionary(Of DbConnection, ConnectionData)()

    Private Shared _KeepConnectionOpened As Boolean = False

#End Region

#Region " Properties "

    Friend Shared Property KeepConnectionOpened As Boolean
        Get
            Return DbConnectionManager._KeepConnectionOpened
        End Get
        Set(value As Boolean)
            DbConnectionManager._KeepConnectionOpened = value
            ' Turning the flag on only changes later CloseConnection calls, while turning it off
            ' at once closes every shared connection whose count has already dropped to zero.
            If Not value Then
                DbConnectionManager.CloseSharedConnections()
            End If
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' With canShare False a new connection is returned each time and never registered. With True,
    ''' concurrent callers are serialized by ConnectionLock, so two threads asking for the same key
    ''' get the same object.
    ''' </summary>
    Friend Shared Function CreateDbConnection(provider As DbProvider, connectionString As String, connectionTimeout As Integer, canShare As Boolean) As DbConnection

        Dim workingConnectionString As String = DbConnectionManager.PrepareConnectionString(provider, connectionString, connectionTimeout)

        If Not canShare Then

            Return DbConnectionManager.CreateDbConnection(provider, workingConnectionString, connectionTimeout)

        Else

            ' The key uses the connection string as passed in, before timeout and defaults are
            ' added, so callers differing only in timeout share one connection. The null char
            ' keeps provider name and string apart, and the key is compared with regard to
            ' case.
            Dim workingConnectionStringID As String = provider.ProviderName + vbNullChar + connectionString
            Dim workingConnection As DbConnection = Nothing

            SyncLock DbConnectionManager.ConnectionLock

                If Not DbConnectionManager.ConnectionsByStrings.TryGetValue(workingConnectionStringID, workingConnection) Then

                    workingConnection = DbConnectionManager.CreateDbConnection(provider, workingConnectionString, connectionTimeout)

                    ' A failed creation registers nothing, so a later request with the same key
                    ' tries again.
                    If workingConnection Is Nothing Then
                        Return workingConnection
                    Else
                        DbConnectionManager.ConnectionsByStrings.Item(workingConnectionStringID) = workingConnection
                        DbConnectionManager.Connections.Item(workingConnection) = New ConnectionData(workingConnectionStringID)
                    End If

                Else

                    ' Reuse only raises the count; the connection is returned in whatever state it
                    ' is in, so callers still go through OpenConnection.
                    DbConnectionManager.Connections.Item(workingConnection).AddCount()

                End If

            End SyncLock

            Return workingConnection

        End If

    End Function

    ''' <summary>
    ''' Retries Open after correcting the connection string for two known failures, each at most
    ''' once, because the ByRef flag is cleared after its correction. Example: encrypt True, the
    ''' first Open fails with EncryptionNotSupported, ";Encrypt=True" is removed, encrypt becomes
    ''' False and Open runs again; a second such failure returns False. An already open connection
    ''' returns True without calling Open.
    ''' </summary>
    Friend Shared Function OpenConnection(provider As DbProvider, connection As DbConnection, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean) As Boolean

        While connection.State <> ConnectionState.Open
            Try
                connection.Open()
                Return True
            Catch ex As Exception
                DbSqlException.ProcessException(ex, provider, True)
                If DbLastExecuteStatus.LastStatus = DbExecuteStatus.EncryptionNotSupported Then
                    If encrypt AndAlso DbConnectionManager.CorrectConnectionEncrypt(connection) Then
                        encrypt = False
                        Continue While
                    End If
                ElseIf DbLastExecuteStatus.LastStatus = DbExecuteStatus.CertificateNotTrusted Then
                    If trustServerCertificate AndAlso DbConnectionManager.CorrectConnectionCertificate(connection) Then
                        trustServerCertificate = False
                        Continue While
                    End If
                ElseIf DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException Then
                    ' Rethrows the original exception with its stack for failures that
                    ' ProcessException does not classify; other failures end the method with
                    ' False.
                    Throw
                End If
                Return False
            End Try
        End While

        Return True
    End Function

    Friend Shared Sub CloseConnection(connection As DbConnection)

        If connection IsNot Nothing Then

            Dim workingConnectionData As ConnectionData = Nothing

            SyncLock DbConnectionManager.ConnectionLock
                If DbConnectionManager.Connections.TryGetValue(connection, workingConnectionData) Then
                    ' With KeepConnectionOpened set, the count may reach zero while the connection
                    ' stays open and registered, so CloseSharedConnections can close it later.
                    ' Exit Sub inside SyncLock still releases the lock.
                    If DbConnectionManager.KeepConnectionOpened OrElse workingConnectionData.Count > 1 Then
                        DbConnectionManager.Connections.Item(connection).DecCount()
                        Exit Sub
                    Else
                        DbConnectionManager.ConnectionsByStrings.Remove(workingConnectionData.ConnectionStringID)
                        DbConnectionManager.Connections.Remove(connection)
                    End If
                End If
            End SyncLock

            ' Reached for unshared connections and for the last user of a shared one, which by now
            ' has left both dictionaries.
            If connection.State <> ConnectionState.Closed Then
                connection.Close()
            End If

        End If

    End Sub

    Private Shared Sub CloseSharedConnections()

        Dim workingConnections As New List(Of DbConnection)()

        SyncLock DbConnectionManager.ConnectionLock

            ' ToArray takes a snapshot so entries can be removed from Connections while looping;
            ' only idle entries with count zero are dropped, so connections still in use stay
            ' open.
            For Each workingConnectionData As KeyValuePair(Of DbConnection, ConnectionData) In DbConnectionManager.Connections.ToArray()
                If workingConnectionData.Value.Count = 0 Then
                    workingConnections.Add(workingConnectionData.Key)
                    DbConnectionManager.ConnectionsByStrings.Remove(workingConnectionData.Value.ConnectionStringID)
                    DbConnectionManager.Connections.Remove(workingConnectionData.Key)
                End If
            Next

        End SyncLock

        ' Closing happens after the lock is released, so slow server round trips do not block
        ' other threads creating or closing connections.
        For i As Integer = 0 To workingConnections.Count - 1

            Dim workingConnection As DbConnection = workingConnections(i)

            If workingConnection.State <> ConnectionState.Closed Then
                workingConnection.Close()
            End If

            workingConnection = Nothing

        Next i

        workingConnections.Clear()

    End Sub

    ''' <summary>
    ''' The factory path wins when the provider name resolves and accepts the string; in that case
    ''' connectionTimeout is not applied here and counts only through the string built by
    ''' PrepareConnectionString.
    ''' </summary>
    Friend Shared Function CreateDbConnection(provider As DbProvider, connectionString As String, connectionTimeout As Integer) As DbConnection

        Dim workingConnection As DbConnection = Nothing

        workingConnection = DbConnectionManager.CreateDbConnectionByFactory(provider, connectionString)
        If workingConnection IsNot Nothing Then
            Return workingConnection
        End If

        workingConnection = DbConnectionManager.CreateDbConnectionByConnectionString(provider, connectionString)
        If workingConnection Is Nothing Then
            Return Nothing
        End If

        ' For ODBC the timeout is set through the property rather than through the string, and
        ' only on a connection not yet open.
        If workingConnection.State <> ConnectionState.Open AndAlso connectionTimeout > -1 Then
            If TypeOf workingConnection Is OdbcConnection Then
                CType(workingConnection, OdbcConnection).ConnectionTimeout = connectionTimeout
            End If
        End If

        If workingConnection IsNot Nothing Then
            Return workingConnection
        End If

        DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing with UnknownProviderName and the message recorded when the provider name
    ''' cannot be resolved, letting the caller fall back; any other exception is shown and rethrown.
    ''' </summary>
    Private Shared Function GetFactory(provider As DbProvider) As DbProviderFactory

        Try
            Return DbProviderFactories.GetFactory(provider.ProviderName)
        Catch ex As DbException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As Exception
            ReportError(ex)
            Throw
        End Try
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnknownProviderName

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the error in a message box; where no window can open (a console without a display),
    ''' the error goes to the console.
    ''' </summary>
    Private Shared Sub ReportError(ex As Exception)
        Try
            MsgBox(ex.GetType.ToString & ":" & vbCrLf & ex.Message, MsgBoxStyle.Critical, Nothing)
        Catch msgBoxEx As Exception
            Console.WriteLine(ex.GetType.ToString & ":" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Shared Function CreateDbConnectionByFactory(provider As DbProvider, connectionString As String) As DbConnection

        Dim connectionFactory As DbProviderFactory = DbConnectionManager.GetFactory(provider)
        If connectionFactory Is Nothing Then
            Return Nothing
        End If

        Dim workingConnection As DbConnection = Nothing
        Try
            workingConnection = connectionFactory.CreateConnection
            ' An unknown keyword or malformed string makes this setter throw ArgumentException,
            ' and then the connection just created is disposed below.
            workingConnection.ConnectionString = connectionString
            Return workingConnection
        Catch ex As DbException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As Exception
            ReportError(ex)
            Throw
        End Try
        If workingConnection IsNot Nothing Then
            workingConnection.Dispose()
            workingConnection = Nothing
        End If

        DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString

        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the client class by a case-insensitive prefix, checked in order, so "Provider="
    ''' always means OLE DB, whatever the server type. Example: "DSN=Sales;UID=u" gives an
    ''' OdbcConnection. With no matching prefix and a server type other than SQL Server, it returns
    ''' Nothing and leaves the last status as earlier code set it.
    ''' </summary>
    Private Shared Function CreateDbConnectionByConnectionString(provider As DbProvider, connectionString As String) As DbConnection
        Dim connection As DbConnection = Nothing
        Dim workingConnection As DbConnection = Nothing
        Try

            If connectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                workingConnection = New OleDbConnection(connectionString)
            ElseIf connectionString.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
                workingConnection = New OdbcConnection(connectionString)
            ElseIf connectionString.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
                workingConnection = New OdbcConnection(connectionString)
            ElseIf provider.Server.ServerType = DbServerType.SqlServer Then
                workingConnection = New SqlConnection(connectionString)
            Else
                workingConnection = Nothing
            End If

            If workingConnection IsNot Nothing Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
                DbLastExecuteStatus.LastMessage = "OK"
                ' Hands ownership to connection and clears workingConnection, so the Finally block
                ' disposes only an object that was not handed back.
                connection = workingConnection
                workingConnection = Nothing
            End If

        Catch ex As DbException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As IOException
            DbLastExecuteStatus.LastMessage = ex.Message
        Finally
            If workingConnection IsNot Nothing Then
                workingConnection.Dispose()
            End If
        End Try

        Return connection
    End Function

    Friend Shared Function PrepareConnectionString(provider As DbProvider, connectionString As String, connectionTimeout As Integer) As String

        connectionString = DbConnectionManager.ExpandConnectionString(connectionString)

        ' A timeout is added only when connectionTimeout is above -1 and the string names neither
        ' timeout keyword; for other provider types, nothing is added here. Example: SqlServerNet,
        ' "Server=s;Database=d" and 30 give "Server=s;Database=d;Connection Timeout=30".
        ' InvariantCulture keeps the number free of local formatting.
        If connectionTimeout > -1 AndAlso connectionString.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) < 0 AndAlso connectionString.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) < 0 Then
            Select Case provider.ProviderType
                Case DbProviderType.SqlServerNet
                    connectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connection Timeout={1}", connectionString, connectionTimeout)
                Case DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10, DbProviderType.SqlServerOleDb11, DbProviderType.DB2OleDbMS
                    connectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connect Timeout={1}", connectionString, connectionTimeout)
                Case DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS
                    connectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connection Timeout={1}", connectionString, connectionTimeout)
            End Select
        End If

        ' Adds a default for the listed providers only when the caller's string does not already
        ' set that keyword, so explicit values always win.
        Select Case provider.ProviderType
            Case DbProviderType.MySqlNet
                If connectionString.IndexOf("CharacterSet=", StringComparison.OrdinalIgnoreCase) < 0 Then
                    connectionString = connectionString & ";CharacterSet=utf8"
                End If
            Case DbProviderType.NuoDbNet
                If connectionString.IndexOf("TimeZone=", StringComparison.OrdinalIgnoreCase) < 0 Then
                    connectionString = connectionString & ";TimeZone=America/New_York"
                End If
            Case DbProviderType.SqlServerCeNet
                If connectionString.IndexOf("Max Database Size=", StringComparison.OrdinalIgnoreCase) < 0 Then
                    connectionString = connectionString & ";Max Database Size=4091"
                End If
        End Select

        Return connectionString

    End Function

    ''' <summary>
    ''' Replaces only the first %NAME% pair with that environment variable's value. Example: with
    ''' DBDIR set to C:\data, "Data Source=%DBDIR%\a.db" becomes "Data Source=C:\data\a.db". An
    ''' unmatched %, or a variable that is unset or empty, leaves the whole string unchanged.
    ''' </summary>
    Friend Shared Function ExpandConnectionString(connectionString As String) As String

        If String.IsNullOrEmpty(connectionString) Then
            Return connectionString
        End If

        Dim workingIndex1 As Integer = connectionString.IndexOf("%"c)
        If workingIndex1 < 0 Then
            Return connectionString
        End If

        Dim workingIndex2 As Integer = connectionString.IndexOf("%"c, workingIndex1 + 1)
        If workingIndex2 < 0 Then
            Return connectionString
        End If

        Dim workingText As String = Environment.GetEnvironmentVariable(connectionString.Substring(workingIndex1 + 1, workingIndex2 - workingIndex1 - 1))
        If String.IsNullOrEmpty(workingText) Then
            Return connectionString
        End If

        Return connectionString.Remove(workingIndex1, workingIndex2 - workingIndex1 + 1).Insert(workingIndex1, workingText)
    End Function

    ''' <summary>
    ''' Removes the first listed encryption setting that occurs, matched with regard to case and
    ''' only when preceded by a semicolon; the match must not start at position 0. Replace drops
    ''' every occurrence of that exact text, and True tells OpenConnection a retry may help.
    ''' </summary>
    Private Shared Function CorrectConnectionEncrypt(connection As DbConnection) As Boolean
        For Each workingString As String In New String() {";Encrypt=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True", ";Encrypt Database=True"}
            If connection.ConnectionString.IndexOf(workingString, StringComparison.Ordinal) > 0 Then
                connection.ConnectionString = connection.ConnectionString.Replace(workingString, "")
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function CorrectConnectionCertificate(connection As DbConnection) As Boolean
        ' Only the TrustServerCertificate setting is removed here, so a certificate failure never
        ' turns encryption off.
        For Each workingString As String In New String() {";TrustServerCertificate=True"}
            If connection.ConnectionString.IndexOf(workingString, StringComparison.Ordinal) > 0 Then
                connection.ConnectionString = connection.ConnectionString.Replace(workingString, "")
                Return True
            End If
        Next
        Return False
    End Function

#End Region

End Class
