' Holds the parts of a database connection (provider, server, database or file, credentials,
' encryption flags, extra options and OData settings) and builds two cached connection strings
' from them: one for Excel and one for the database tools. SetConnectionString takes a whole
' string apart. It clears the caches and the parts, picks a provider, and then either stores a
' text source as it is or passes the string to ParseDbConnectionString. Every notifying setter
' goes through NotifyPropertyChanged, which clears the cached strings and raises change events.
' While a string is being applied, ConnectionStringChanging makes those events wait in a queue
' until the closing ExcelConnectionString notification. Keys, comparisons and credential checks
' are all derived from the same parts.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Text

Public Class DbObjectConnection
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Names of properties that changed while ConnectionStringChanging was True. They are raised in
    ''' arrival order, duplicates included, just before the ExcelConnectionString notification, and
    ''' then cleared.
    ''' </summary>
    Private delayedEvents As New List(Of String)

    ''' <summary>
    ''' Has three paths. With subscribers while a string is being applied, it only queues the name.
    ''' With subscribers otherwise, it raises events and may clear the caches. With no subscribers,
    ''' it only clears the caches under the same rules. Every notifying setter in the class funnels
    ''' through here.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        If Not PropertyChangedEvent Is Nothing Then
            ' While a string is being applied, the name is queued and the caches are not cleared.
            ' This keeps the caches that SetConnectionString fills directly for text sources.
            If Me.ConnectionStringChanging Then
                delayedEvents.Add(propertyName)
            Else
                ' The ExcelConnectionString notification is the flush signal. It releases the
                ' queued names first and then announces both derived strings, without clearing the
                ' caches.
                If String.Equals(propertyName, "ExcelConnectionString", StringComparison.Ordinal) Then
                    For Each name As String In delayedEvents
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
                    Next
                    ' Cleared so that a later flush does not raise the same names again.
                    delayedEvents.Clear()
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExcelConnectionString"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DatabaseConnectionString"))
                Else
                    ' Any other property change, apart from a DatabaseConnectionString notification,
                    ' invalidates both cached strings, so the next read of ExcelConnectionString or
                    ' DatabaseConnectionString rebuilds them from current values.
                    If Not String.Equals(propertyName, "DatabaseConnectionString", StringComparison.Ordinal) Then
                        ResetConnectionString()
                    End If
                    ' The changed property is raised together with both derived strings, because
                    ' every part can feed them. After SetConnectionString's second call, listeners
                    ' therefore see each string name twice.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExcelConnectionString"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DatabaseConnectionString"))
                End If
            End If
        Else
            ' Unit Testing
            If Not Me.ConnectionStringChanging AndAlso Not String.Equals(propertyName, "ExcelConnectionString", StringComparison.Ordinal) _
               AndAlso Not String.Equals(propertyName, "DatabaseConnectionString", StringComparison.Ordinal) Then
                ' With no subscribers nothing is raised, but the caches must still be dropped so
                ' the next read reflects the new value. The same exclusions apply as with
                ' subscribers.
                ResetConnectionString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Return "DbObjectConnection(ServerKey, DatabaseKey)".
    ''' FD #26 Support for Open with multiple objects
    ''' 
    ''' Example: DbObjectConnection(np:\\.\pipe\LOCALDB#E9C17483\tsql\query,gsqlcmd_AdventureWorksLT2012.dbo)
    ''' </summary>
    ''' <returns>Full description.</returns>
    Public Function DebugName() As String
        ' ServerKey and DatabaseKey are evaluated at call time, so the text follows the current
        ' provider and parts.
        Return String.Format(CultureInfo.InvariantCulture, _
                             "DbObjectConnection({0}, {1})", ServerKey, DatabaseKey)
    End Function

    ''' <summary>
    ''' DbObjectConnection has the CurrentDirectory to resolve relative database file names
    ''' This property is here to support deserialization.
    ''' </summary>
    ''' <returns></returns>
    Public Property CurrentDirectory() As String
        Get
            Return _CurrentDirectory
        End Get
        Set(ByVal value As String)
            Me._CurrentDirectory = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by FullFileName, which joins a relative FileName to this directory.
    ''' </summary>
    Private _CurrentDirectory As String

    ''' <summary>
    ''' Getters such as Database, FileName and ExcelConnectionString read _Provider.Server without a
    ''' null check, so _Provider must hold an object from the moment of construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.AllowChangeSqlOleDbToNet = True
        ' Assigned to the field rather than the property, so no notification is raised and
        ' Specific is not cleared.
        Me._Provider = DbProviders.NotInitializedProvider
        ' Note: Do not initialize Provider with Nothing (providerName:=Nothing, connectionString:=Nothing)
    End Sub
    Public Sub New(currentDirectory As String)
        MyBase.New()
        Me.AllowChangeSqlOleDbToNet = True
        Me._Provider = DbProviders.NotInitializedProvider
        ' The CurrentDirectory setter raises no notification, so cached strings already built are
        ' not cleared by this assignment.
        Me.CurrentDirectory = currentDirectory
    End Sub

    ''' <summary>
    ''' Dropping both caches makes the next read of either string property rebuild it from the
    ''' current parts.
    ''' </summary>
    Private Sub ResetConnectionString()
        Me._ExcelConnectionString = Nothing
        Me._DatabaseConnectionString = Nothing
    End Sub
    ''' <summary>
    ''' Puts every connection part back to its default through the setters. SetConnectionString
    ''' calls this while ConnectionStringChanging is True, so the resulting notifications are
    ''' queued. At this point the old provider is still in place.
    ''' </summary>
    Private Sub ResetConnectionProperties()
        Me.Server = Nothing
        Me.Database = Nothing
        Me.FileName = Nothing
        Me.UserName = Nothing
        ' The setter stores True only if the current provider supports integrated security. The
        ' Password assignment that follows recomputes it anyway from the now-empty user name and
        ' password.
        Me.IntegratedSecurity = True
        Me.Password = Nothing
        Me.Encrypt = False
        Me.Trust = False
        Me.CodePage = Nothing
        Me.Specific = Nothing
        Me.ServiceUrl = Nothing
        Me.HasMetadata = False
        Me.AuthProvider = Nothing
        Me.Scope = Nothing
        Me.Accept = Nothing
    End Sub

    ''' <summary>
    ''' ExcelConnectionString is used by Excel.exe to connect to OLEDB server
    ''' </summary>
    Public Property ExcelConnectionString() As String
        Get
            ' A Nothing or empty cache counts as not built. OData returns Nothing without caching,
            ' so every read checks again.
            If String.IsNullOrEmpty(Me._ExcelConnectionString) Then
                If Me._Provider.Server.IsOData Then
                    Return Nothing
                End If
                ' Built for the active Provider, not DatabaseProvider, and with the raw FileName
                ' rather than FullFileName, unlike MakeConnectionString.
                Me._ExcelConnectionString = DbConnectionStrings.ExcelConnectionString(Me._Provider, Me.Server, Me.Database, Me.FileName, Me.UserName, Me.Password, Me.Extended, Me.Specific, Me.Encrypt, Me.Trust)
            End If
            Return Me._ExcelConnectionString
        End Get
        Set(ByVal value As String)
            ' If the connection string is coming from Source App, then it goes to Exel, to Alter App, and comes back in this form.
            SetConnectionString(Nothing, value)
        End Set
    End Property
    ''' <summary>
    ''' Cache, cleared by ResetConnectionString. SetConnectionString fills it directly for text
    ''' sources.
    ''' </summary>
    Private _ExcelConnectionString As String

    ''' <summary>
    ''' Same as DatabaseConnectionString.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            ' Built on every read from Provider and never cached. It matches
            ' DatabaseConnectionString only when DatabaseProvider returns the same provider.
            Return MakeConnectionString(Me.Provider)
        End Get
    End Property

    ''' <summary>
    '''  DatabaseConnectionString is used by SqlCmd.exe to connect to data Server.
    ''' </summary>
    Public ReadOnly Property DatabaseConnectionString() As String
        Get
            ' Built lazily for DatabaseProvider, which may be a different provider from Provider.
            ' It stays cached until a notified change or SetConnectionString clears it.
            If String.IsNullOrEmpty(Me._DatabaseConnectionString) Then
                Me._DatabaseConnectionString = MakeConnectionString(Me.DatabaseProvider)
            End If
            Return Me._DatabaseConnectionString
        End Get
    End Property
    Private _DatabaseConnectionString As String

    ''' <summary>
    ''' Picks one of four shapes: OData gets the Excel string, NuoDb DSN gets DSN values, the
    ''' object's own provider gets all parts, and a substitute provider gets all parts except
    ''' Specific.
    ''' </summary>
    Private Function MakeConnectionString(ByVal targetProvider As DbProvider) As String
        If targetProvider.Server.IsOData Then
            ' For OData the Excel getter returns Nothing, so the database string is Nothing as
            ' well.
            Return MyClass.ExcelConnectionString
        ElseIf Me._Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso Me._Provider.ProviderClassType = DbProviderClassType.Dsn Then
            ' Workaround for NuoDb which requires set server, database, user id and pwd
            ' instead of Data Source
            Dim serverName As String = Me._Provider.DsnServer
            ' The NuoDb test looks at _Provider, not targetProvider. It therefore still applies
            ' when DatabaseProvider has swapped in NuoDbNetProvider, and that provider then
            ' receives the server and database taken from the DSN.
            Dim databaseName As String = Me._Provider.DsnDatabase
            ' A user name set on this object wins. Otherwise the DSN's user name is used.
            Dim userNameValue As String = If(String.IsNullOrEmpty(Me.UserName), Me._Provider.DsnUserName, Me.UserName)
            Dim pwd As String = If(String.IsNullOrEmpty(Me.Password), Me._Provider.DsnUserName, Me.Password)
            Return DbConnectionStrings.DatabaseConnectionString(targetProvider, serverName, databaseName, Me.FullFileName, userNameValue, pwd, Me.Extended, Me.Specific, Me.Encrypt, Me.Trust)
        ElseIf targetProvider Is Me._Provider Then
            Return DbConnectionStrings.DatabaseConnectionString(targetProvider, Me.Server, Me.Database, Me.FullFileName, Me.UserName, Me.Password, Me.Extended, Me.Specific, Me.Encrypt, Me.Trust)
        Else
            ' Specific is left out because its options were gathered from the original provider's
            ' builder keys and may not be valid for the substitute provider.
            Return DbConnectionStrings.DatabaseConnectionString(targetProvider, Me.Server, Me.Database, Me.FullFileName, Me.UserName, Me.Password, Me.Extended, Nothing, Me.Encrypt, Me.Trust)
        End If
    End Function


    ''' <param name="connectionString">Full connection string or substituted to excel as param
    ''' Possible ConnectionStrings are:
    ''' OLEDB;Provider=SQLOLEDB;DataSteam="SERVER='Server';DATABASE='Database'"
    ''' ODBC;DSN=SQL Server;DataSteam="SERVER='Server';DATABASE='Database'"
    ''' SqlClient;SERVER='Server';DATABASE='Database'
    ''' SqlCe;DataSource='FileName'
    ''' OData;DataSource="http://services.odata.org/Northwind/Northwind.svc/"
    ''' XmlSpreadsheet;D:\Temp\test.xml
    ''' ExcelDna;C:\_Test\Test.xlsx</param>
    Public Sub SetConnectionString(ByVal providerName As String, ByVal connectionString As String)
        ' The caches are cleared before the flag is set. The parts are then reset with their
        ' notifications queued, so listeners never see a half-parsed state.
        ResetConnectionString()
        Me.ConnectionStringChanging = True
        ResetConnectionProperties()
        Try
            ' The provider is chosen from the name and the string. The ExcelConnectionString
            ' setter passes Nothing, so the provider is then inferred from the string alone.
            ' Assigning through the property also clears Specific.
            Provider = DbProviders.GetProvider(providerName, connectionString)
            If Not String.IsNullOrEmpty(connectionString) Then
                ' When the string is only the provider name, there is nothing to parse and the
                ' parts stay at their defaults.
                If Not String.Equals(Me.Provider.ProviderName, connectionString, StringComparison.Ordinal) Then
                    If Me._Provider.Server.IsOData Then
                        ' The exception skips the two notifications at the end. The Finally block
                        ' still clears the flag, and the queued names wait in delayedEvents until
                        ' the next flush.
                        Throw New NotImplementedException("HttpLoader not implemented")
                    ElseIf Me._Provider.Server.IsText Then
                        ' For text sources the whole input acts as the file, and both caches take
                        ' the input verbatim. They survive because neither the queued setters nor
                        ' the closing notifications clear them.
                        FileName = DbConnectionStrings.Server(connectionString)
                        CodePage = DbConnectionStrings.CodePage(connectionString)
                        Me._ExcelConnectionString = connectionString
                        Me._DatabaseConnectionString = connectionString
                    Else
                        ' Parses with the chosen provider's name, not the caller's providerName.
                        ParseDbConnectionString(Me.Provider.ProviderName, connectionString)
                    End If
                End If
            End If
        Finally
            ' Runs even when parsing throws, so later setters notify and clear caches normally
            ' again.
            Me.ConnectionStringChanging = False
        End Try
        ' The first call flushes the queue and announces both strings. The second goes through the
        ' general path, which skips clearing for this name.
        NotifyPropertyChanged("ExcelConnectionString")
        NotifyPropertyChanged("DatabaseConnectionString")
    End Sub

    ''' <summary>
    ''' Reads the string through the provider's DbConnectionStringBuilder. It snapshots a fresh
    ''' builder's defaults so it can tell which keys the input actually changed. Known keys are
    ''' mapped to properties and the other non-default keys are collected into Specific. Gaps are
    ''' then filled from DbConnectionStrings helpers, and finally file-only providers are
    ''' normalised.
    ''' </summary>
    Friend Sub ParseDbConnectionString(ByVal providerName As String, ByVal connectionString As String)
        Dim builder As DbConnectionStringBuilder = Nothing
        Dim defaultOptions As New Dictionary(Of String, Object)
        Try
            ' DbProviderFactories.GetFactory throws when the invariant name is not registered.
            ' That lands in the Catch and switches to the helper-based fallback.
            builder = DbProviderFactories.GetFactory(Me.Provider.ProviderName).CreateConnectionStringBuilder
            For Each key As String In builder.Keys
                ' Values of a builder with no connection string. Keys in the input that still
                ' carry these values are later left out of Specific.
                defaultOptions(key) = builder(key)
            Next
            If connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase) Then
                ' Example: "OLEDB;Provider=SQLOLEDB;Data Source=srv" loses its 6-character
                ' "OLEDB;" prefix and becomes "Provider=SQLOLEDB;Data Source=srv".
                builder.ConnectionString = connectionString.Substring(6)
            ElseIf connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase) Then
                builder.ConnectionString = connectionString.Substring(5)
            ElseIf connectionString.StartsWith(providerName & ";", StringComparison.OrdinalIgnoreCase) Then
                ' A leading "<provider name>;" is removed. The extra 1 accounts for the semicolon.
                builder.ConnectionString = connectionString.Substring(providerName.Length + 1)
            Else
                builder.ConnectionString = connectionString
            End If
        Catch ex As Exception
            ' Any failure, including a malformed string rejected by the builder, discards the
            ' builder so the helper branch below does the parsing.
            builder = Nothing
        End Try
        Dim dataSource As String = Nothing
        Dim integratedSecuritySet As Boolean = False
        Dim port As String = Nothing
        If builder IsNot Nothing Then
            Dim specificBuilder As New StringBuilder()
            Dim value As Object = Nothing
            Dim defaultValue As Object = Nothing
            For Each key As String In builder.Keys
                ' The second lookup drops spaces, so a key listed with spaces can still be read
                ' when the builder resolves only its spaceless form.
                If builder.TryGetValue(key, value) OrElse _
                        builder.TryGetValue(key.Replace(" ", ""), value) Then
                    ' Lower-cased so that the synonyms used by different providers match
                    ' regardless of case.
                    Select Case key.ToLowerInvariant
                        Case "data source"
                            ' Must avoid reseting Server, Database, UerName, Password
                            ' set port in the end, it overrides Server
                            dataSource = CStr(value)
                        ' Several synonyms map to Server. If more than one appears, the one read
                        ' later in the loop wins.
                        Case "server", "hostname", "dbq", "location", "host" : Server = CStr(value)
                        ' Held back until Server is final, then appended near the end of the
                        ' method.
                        Case "port" : port = CStr(value)
                        Case "database", "initial catalog" : Database = CStr(value)
                        Case "initial file name", "attachdbfilename" : FileName = CStr(value)
                        Case "integrated security", "trusted_connection"
                            ' Must set IntegratedSecurity AFTER setting Username and Password
                            IntegratedSecurity = DbConnectionStrings.GetBooleanValue(CStr(value))
                            ' Marks the value as explicit, so the inference further down is
                            ' skipped. The UserName and Password setters recompute
                            ' IntegratedSecurity, so a credential key read after this one in the
                            ' loop can replace it.
                            integratedSecuritySet = True
                        Case "uid", "user id", "userid", "user", "uic", "username" : UserName = CStr(value)
                        Case "pwd", "password" : Password = CStr(value)
                        Case "codepage" : CodePage = CStr(value)
                        Case "encrypt" : Encrypt = DbConnectionStrings.GetBooleanValue(CStr(value))
                        Case "trustservercertificate" : Trust = DbConnectionStrings.GetBooleanValue(CStr(value))
                        ' These keys are neither mapped to a property nor copied into Specific.
                        Case "service_name", "provider", "driver", "dsn"
                            ' Skip parsing
                        Case Else
                            ' A key goes into Specific when it has no default, when exactly one of
                            ' value and default is Nothing, or when their text differs. Example: a
                            ' key whose default is "15" and whose value is "15" is dropped, while
                            ' value "30" adds "key=30".
                            If Not defaultOptions.TryGetValue(key, defaultValue) OrElse _
                                    (value Is Nothing Xor defaultValue Is Nothing) OrElse _
                                    (value IsNot Nothing AndAlso value.ToString() <> defaultValue.ToString()) Then
                                ' Produces "a=1;b=2" with no leading or trailing semicolon.
                                If specificBuilder.Length > 0 Then specificBuilder.Append(";"c)
                                specificBuilder.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}", key, value)
                            End If
                    End Select
                End If
            Next
            If specificBuilder.Length > 0 Then
                ' Set only when something was collected. Otherwise Specific stays Nothing, as left
                ' by the Provider setter.
                Specific = specificBuilder.ToString
            End If
        Else
            ' Fallback when no builder is available: credentials, options and port come from the
            ' DbConnectionStrings text helpers. Server, database and file are filled by the steps
            ' below because they are still empty.
            UserName = DbConnectionStrings.UserName(connectionString)
            Password = DbConnectionStrings.Password(connectionString)
            CodePage = DbConnectionStrings.CodePage(connectionString)
            Encrypt = DbConnectionStrings.Encrypt(connectionString)
            Trust = DbConnectionStrings.Trust(connectionString)
            port = DbConnectionStrings.Port(connectionString)
        End If
        '
        If String.IsNullOrEmpty(Me.Server) Then
            ' Data Source is trusted as the server only when a database name was also found.
            ' Otherwise the helper extracts the server. Example: "Data Source=srv;Initial
            ' Catalog=db" gives Server "srv".
            If Not String.IsNullOrEmpty(dataSource) AndAlso Not String.IsNullOrEmpty(Me.Database) Then
                ' set Data Source and server      
                Me.Server = dataSource
            Else
                ' set Server only
                Me.Server = DbConnectionStrings.Server(connectionString)
            End If
        End If
        ' Runs only when neither a database nor a file was found, so values from explicit keys are
        ' never overwritten.
        If String.IsNullOrEmpty(Me.Database) AndAlso String.IsNullOrEmpty(Me.FileName) Then
            Me.Database = DbConnectionStrings.Database(connectionString)
            Me.FileName = DbConnectionStrings.FileName(connectionString)
        End If
        If Not integratedSecuritySet Then
            ' Reads the _UserName and _Password fields because the getters return Nothing while
            ' IntegratedSecurity is True. It is on only if the server supports it and either the
            ' string asks for it, or the server defaults to it and no credentials were given.
            Me.IntegratedSecurity = _
                Me._Provider.Server.IsIntegratedSecuritySupported AndAlso _
                (DbConnectionStrings.IntergatedSecurity(connectionString) OrElse _
                 (Me._Provider.Server.IsIntegratedSecurityByDefault _
                  AndAlso String.IsNullOrEmpty(_UserName) AndAlso String.IsNullOrEmpty(_Password)))
        End If
        ' Adding port to Server, then seting ProviderType
        If Not String.IsNullOrEmpty(port) Then
            ' Writes the field directly, so no notification is raised. The port is joined using
            ' the provider's own PortDelimiter.
            Me._Server = DbConnectionStrings.AddPort(Me._Server, port, Me._Provider.Server.PortDelimiter)
        End If

        ' Parsing a connection string never yields OData settings, so any earlier ones are
        ' cleared.
        Me.ServiceUrl = Nothing
        Me.HasMetadata = False
        Me.AuthProvider = Nothing
        Me.Scope = Nothing
        Me.Accept = Nothing

        ' For Server a File
        If Me._Provider.Server.IsFileNameSupported AndAlso Not Me._Provider.Server.IsServerSupported _
           AndAlso String.IsNullOrEmpty(Me._FileName) AndAlso Not String.IsNullOrEmpty(Me._Server) Then
            ' For a provider that takes a file but no server, a value that ended up in Server is
            ' moved to FileName, and the field is cleared without notification.
            Me.FileName = Me._Server
            Me._Server = Nothing
        End If
        If Me._Provider.Server.IsFileNameSupported AndAlso Not Me._Provider.Server.IsDatabaseSupported _
           AndAlso String.IsNullOrEmpty(Me._FileName) AndAlso Not String.IsNullOrEmpty(Me._Database) Then
            ' The same move applies to providers that take a file but no database.
            Me.FileName = Me._Database
            Me._Database = Nothing
        End If
    End Sub

    ''' <summary>
    ''' If DefaultChangeSqlOleDbToNet is True, then all SQLOLEDB connections are sincerely change to SqlClient.
    ''' </summary>
    Public Shared Property DefaultChangeSqlOleDbToNet() As Boolean = False

    ''' <summary>
    ''' DBDiff uses OLE DB to get metadata from SQL Server. This can not be changed.
    ''' Otherwise SqlCmd, Odbc use SqlClient
    ''' </summary>
    Public Property AllowChangeSqlOleDbToNet() As Boolean
    ''' <summary>
    '''  SqlClient is faster, supports large datasets and store data in binary format.
    ''' </summary>
    Public ReadOnly Property DatabaseProvider() As DbProvider
        Get
            ' SQLOLEDB is detected by a case-insensitive substring of ProviderID. NuoDb ODBC is
            ' swapped only when a NuoDb .NET provider exists. Everything else keeps the original
            ' provider.
            If Me.AllowChangeSqlOleDbToNet AndAlso DefaultChangeSqlOleDbToNet Then
                If Me.Provider.ProviderID.IndexOf("Provider=SQLOLEDB", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return DbProviders.SqlServerNetProvider
                ElseIf Me.Provider.ProviderType = DbProviderType.NuoDbOdbc AndAlso DbProviders.NuoDbNetProvider IsNot Nothing Then
                    Return DbProviders.NuoDbNetProvider
                Else
                    Return Me._Provider
                End If
            Else
                Return Me._Provider
            End If
        End Get
    End Property


    Public Property Provider() As DbProvider
        Get
            Return Me._Provider
        End Get
        Set(ByVal value As DbProvider)
            ' Nothing is replaced with the provider GetProvider returns for Nothing, so _Provider
            ' never becomes Nothing.
            If Not DbProvider.Equals(Me._Provider, value) Then
                Me._Provider = If(value, DbProviders.GetProvider(Nothing))
                ' Listeners of the Provider event still see the old Specific. Clearing it raises
                ' its own notification afterwards.
                NotifyPropertyChanged("Provider")
                Me.Specific = Nothing
            End If
        End Set
    End Property
    Private _Provider As DbProvider

    Public Property Server() As String
        Get
            Return Me._Server
        End Get
        Set(ByVal value As String)
            ' The VB string operator treats Nothing and "" as equal, so switching between them
            ' raises nothing here. The setters that use String.Equals tell the two apart.
            If Me._Server <> value Then
                Me._Server = value
                NotifyPropertyChanged("Server")
            End If
        End Set
    End Property
    Private _Server As String

    Public Property Database() As String
        Get
            ' The stored value is hidden when the provider has no databases, not erased. Switching
            ' to a provider that has them shows it again, and DatabaseKey and the parser read the
            ' field directly.
            If Not Me._Provider.Server.IsDatabaseSupported Then
                Return Nothing
            Else
                Return Me._Database
            End If
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._Database, value, StringComparison.Ordinal) Then
                Me._Database = value
                NotifyPropertyChanged("Database")
            End If
        End Set
    End Property
    Private _Database As String

    ''' <summary>
    ''' There are two kinds of FileName. Absolute and Relative. Absolute name is combination of Server/Current Directory/File
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property FileName() As String
        Get
            ' Hidden rather than erased when the provider takes no file. FullFileName and
            ' DatabaseKey read the field but check support first.
            If Not Me._Provider.Server.IsFileNameSupported Then
                Return Nothing
            Else
                Return Me._FileName
            End If
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._FileName, value, StringComparison.Ordinal) Then
                Me._FileName = value
                NotifyPropertyChanged("FileName")
            End If
        End Set
    End Property
    Private _FileName As String

    Public Property IntegratedSecurity() As Boolean
        Get
            Return Me._IntegratedSecurity
        End Get
        Set(ByVal value As Boolean)
            If Not (Me._IntegratedSecurity = value) Then
                ' Stored as False whenever the provider lacks support. The comparison uses the
                ' request, so asking for True on such a provider raises a notification even though
                ' the stored value stays False.
                Me._IntegratedSecurity = value AndAlso Me._Provider.Server.IsIntegratedSecuritySupported
                NotifyPropertyChanged("IntegratedSecurity")
            End If
        End Set
    End Property
    Private _IntegratedSecurity As Boolean = True

    Public Property UserName() As String
        Get
            ' The stored user name is kept but reported as Nothing while integrated security is
            ' on. The connection string builders therefore receive no user name in that mode.
            If Not Me._IntegratedSecurity Then
                Return Me._UserName
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._UserName, value, StringComparison.Ordinal) Then
                Me._UserName = value
                NotifyPropertyChanged("UserName")
                ' Integrated security follows the credentials. Example: setting UserName to "u1"
                ' turns it off, and clearing both user name and password turns it back on if the
                ' provider supports it.
                Me.IntegratedSecurity = String.IsNullOrEmpty(Me._UserName) AndAlso _
                                        String.IsNullOrEmpty(Me._Password)
            End If
        End Set
    End Property
    Private _UserName As String
    
    Public Property Password() As String
        Get
            If Not Me._IntegratedSecurity Then
                Return Me._Password
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._Password, value, StringComparison.Ordinal) Then
                Me._Password = value
                NotifyPropertyChanged("Password")
                ' Same recomputation as in UserName, so the order of assigning user name and
                ' password does not change the final flag.
                Me.IntegratedSecurity = String.IsNullOrEmpty(Me._UserName) AndAlso _
                                        String.IsNullOrEmpty(Me._Password)
            End If
        End Set
    End Property
    Private _Password As String

    ''' <summary>
    ''' Encrypt connection
    ''' </summary>
    Public Property Encrypt() As Boolean
        Get
            Return Me._Encrypt
        End Get
        Set(ByVal value As Boolean)
            If Not (Me._Encrypt = value) Then
                Me._Encrypt = value
                NotifyPropertyChanged("Encrypt")
            End If
        End Set
    End Property
    Private _Encrypt As Boolean

    ''' <summary>
    ''' Trust server's non-self-signed TLS Certificates. Set When Encrypt is set
    ''' </summary>
    Public Property Trust() As Boolean
        Get
            Return Me._Trust
        End Get
        Set(ByVal value As Boolean)
            If Not (Me._Trust = value) Then
                Me._Trust = value
                NotifyPropertyChanged("Trust")
            End If
        End Set
    End Property
    Private _Trust As Boolean


    ''' <summary>
    '''  CodePage should be read from the text file and passed to the differencing
    ''' </summary>
    Public Property CodePage() As String
        Get
            Return Me._CodePage
        End Get
        Set(ByVal value As String)
            ' Feeds Extended, which passes "CodePage=..." into both connection strings.
            If Not String.Equals(Me._CodePage, value, StringComparison.Ordinal) Then
                Me._CodePage = value
                NotifyPropertyChanged("CodePage")
            End If
        End Set
    End Property
    Private _CodePage As String

    Public Property Specific() As String
        Get
            Return Me._Specific
        End Get
        Set(ByVal value As String)
            ' Uses the VB operator, so Nothing and "" count as equal, as in Server.
            If Me._Specific <> value Then
                Me._Specific = value
                NotifyPropertyChanged("Specific")
            End If
        End Set
    End Property
    Private _Specific As String

#Region " OData "

    Public Property ServiceUrl() As String
        Get
            Return Me._ServiceUrl
        End Get
        Set(ByVal value As String)
            ' Read by IsLocalhost and ServerDisplayName when Server is empty.
            If Me._ServiceUrl <> value Then
                Me._ServiceUrl = value
                NotifyPropertyChanged("ServiceUrl")
            End If
        End Set
    End Property
    Private _ServiceUrl As String

    Public Property HasMetadata() As Boolean
        Get
            Return Me._HasMetadata
        End Get
        Set(ByVal value As Boolean)
            If Not (Me._HasMetadata = value) Then
                Me._HasMetadata = value
                NotifyPropertyChanged("HasMetadata")
            End If
        End Set
    End Property
    Private _HasMetadata As Boolean

    Public Property AuthProvider() As String
        Get
            Return Me._AuthProvider
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._AuthProvider, value, StringComparison.Ordinal) Then
                Me._AuthProvider = value
                NotifyPropertyChanged("AuthProvider")
            End If
        End Set
    End Property
    Private _AuthProvider As String

    Public Property Scope() As String
        Get
            Return Me._Scope
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._Scope, value, StringComparison.Ordinal) Then
                Me._Scope = value
                NotifyPropertyChanged("Scope")
            End If
        End Set
    End Property
    Private _Scope As String

    ''' <summary>
    ''' Authentication data for OAuth
    ''' </summary>
    Public Property AuthData() As String
        Get
            Return Me._AuthData
        End Get
        Set(ByVal value As String)
            ' No notification, so changing AuthData does not clear the cached strings.
            Me._AuthData = value
        End Set
    End Property
    Private _AuthData As String

    ''' <summary>
    ''' application/atom+xml;q=0.9
    ''' application/xml;q=0.9, application/atom+xml;q=1
    ''' </summary>
    Public Property Accept() As String
        Get
            Return Me._Accept
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._Accept, value, StringComparison.Ordinal) Then
                Me._Accept = value
                NotifyPropertyChanged("Accept")
            End If
        End Set
    End Property
    Private _Accept As String

    ''' <summary>
    ''' HttpWebRequests require UserAgent, for example: gsqlcmd
    ''' </summary>
    Public Property UserAgent() As String
        Get
            Return Me._UserAgent
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._UserAgent, value, StringComparison.Ordinal) Then
                Me._UserAgent = value
                NotifyPropertyChanged("UserAgent")
            End If
        End Set
    End Property
    Private _UserAgent As String

    ''' <summary>
    ''' HttpWebRequests timeout in seconds.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return Me._Timeout
        End Get
        Set(ByVal value As Integer)
            ' Any notified change, this one included, clears the cached strings even though the
            ' value is not passed to the string builders.
            If Not (Me._Timeout = value) Then
                Me._Timeout = value
                NotifyPropertyChanged("Timeout")
            End If
        End Set
    End Property
    Private _Timeout As Integer

    ''' <summary>
    ''' Readers require maxpagesize specification.
    ''' The pages = 0 is all pages.
    ''' </summary>
    Public Property Pages() As Integer
        Get
            Return Me._Pages
        End Get
        Set(ByVal value As Integer)
            If Not (Me._Pages = value) Then
                Me._Pages = value
                NotifyPropertyChanged("Pages")
            End If
        End Set
    End Property
    Private _Pages As Integer

    Public Property RootPath() As String
        Get
            Return Me._RootPath
        End Get
        Set(ByVal value As String)
            If Not String.Equals(Me._RootPath, value, StringComparison.Ordinal) Then
                Me._RootPath = value
                NotifyPropertyChanged("RootPath")
            End If
        End Set
    End Property
    Private _RootPath As String
#End Region

#Region " ConnectionString Specific "
    Public Property DbFormatLoadQuery() As String
        Get
            Return _DbFormatLoadQuery
        End Get
        Set(ByVal value As String)
            ' Plain storage with no notification and no cache clearing.
            _DbFormatLoadQuery = value
        End Set
    End Property
    Private _DbFormatLoadQuery As String

    Public Property DbFormatSaveQuery() As String
        Get
            Return _DbFormatSaveQuery
        End Get
        Set(ByVal value As String)
            ' Plain storage with no notification and no cache clearing.
            _DbFormatSaveQuery = value
        End Set
    End Property
    Private _DbFormatSaveQuery As String
#End Region


    ''' <summary>
    ''' Set only by SetConnectionString. While it is True, NotifyPropertyChanged queues names and
    ''' never clears the caches.
    ''' </summary>
    Private ConnectionStringChanging As Boolean = False

    ''' <summary>
    ''' True if connection has username and passwors if needed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property IsServerCredentialsOk() As Boolean
        Get
            With Me.Provider.Server
                ' The checks run in order, and the first one that decides returns. Servers that do
                ' not save to a database never pass.
                If Not .IsSaveToDB Then
                    ' OData is not saved to DB
                    Return False
                ' A server name is required unless the server type accepts an empty one.
                ElseIf .IsServerSupported AndAlso String.IsNullOrEmpty(Me.Server) _
                        AndAlso Not .IsServerEmptySupported Then
                    Return False
                ' Integrated security satisfies the check without any user name or password.
                ElseIf .IsIntegratedSecuritySupported AndAlso Me.IntegratedSecurity Then
                    ' Integrated Security. OK.
                    Return True
                Else
                    ' Fails when a user name is supported but missing, or when a password is both
                    ' supported and required but missing.
                    If .IsUserNameSupported _
                            AndAlso (String.IsNullOrEmpty(Me.UserName) OrElse _
                                    (.IsPasswordSupported AndAlso .IsPasswordRequired AndAlso String.IsNullOrEmpty(Me.Password))) Then
                        ' UserName and Password missing
                        Return False
                    End If
                End If
            End With
            Return True
        End Get
    End Property

    ''' <summary>
    ''' True if connection has user name and passwors if needed, file name and database if needed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property IsDatabaseCredentialsOk() As Boolean
        Get
            ' Server checks come first. After that, it requires whichever of database and file the
            ' provider supports, and either one is enough when both are supported.
            If Not Me.IsServerCredentialsOk Then
                Return False
            ElseIf Not Me._Provider.Server.IsDatabaseSupported AndAlso Not Me._Provider.Server.IsFileNameSupported Then
                Return True
            ElseIf Me._Provider.Server.IsDatabaseSupported AndAlso Me._Provider.Server.IsFileNameSupported Then
                ' Error: Database can be getted only by ConnectionString lacking
                Return (Not String.IsNullOrEmpty(Me.Database)) OrElse (Not String.IsNullOrEmpty(Me.FileName))
            ElseIf Me._Provider.Server.IsDatabaseSupported Then
                Return (Not String.IsNullOrEmpty(Me.Database))
            ElseIf Me._Provider.Server.IsFileNameSupported Then
                Return (Not String.IsNullOrEmpty(Me.FileName))
            Else
                Return True
            End If
        End Get
    End Property

#Region " Particular server "
    Public ReadOnly Property IsSqlAzure() As Boolean
        Get
            If String.IsNullOrEmpty(Me.Server) Then
                Return False
            Else
                ' Requires a match after the first character, so a name such as
                ' "x.database.windows.net" matches at index 1 and returns True.
                Return Me.Server.IndexOf(".DATABASE.WINDOWS.NET", StringComparison.OrdinalIgnoreCase) > 0
            End If
        End Get
    End Property

#End Region


    Friend Shared Function IsLocalhostUrl(url As String) As Boolean
        ' http://localhost/Northwind.svc
        ' http://127.0.0.1/Northwind.svc
        If String.IsNullOrEmpty(url) Then
            Return False
        ElseIf url.StartsWith("http://localhost/", StringComparison.Ordinal) OrElse _
               url.StartsWith("http://127.0.0.1/", StringComparison.Ordinal) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Return true if server name is local. 
    ''' Are supported Server names: localhost, 127.0.0.1, (localdb)\mssqllocaldb, 
    ''' (localdb)\vxxx, (localdb)\shared, (localdb)\name, np:\\.\pipe\LOCALDB#9E886BBF\tsql\query.
    ''' The (localdb) names can have a suffix, ex: (localdb)\vxxx (local)
    ''' </summary>
    ''' <param name="serverName">Server name.</param>
    ''' <returns>
    ''' True: if Server name is localhost.
    ''' False: if Server name is remote server.
    ''' </returns>
    Friend Shared Function IsLocalhostServer(serverName As String) As Boolean
        ' Matching is ordinal and case-sensitive except for "(localdb)\". Examples: ".\SQLEXPRESS"
        ' and "localhost:1433" return True, while "LOCALHOST", "localhost,1433" and ".x" return
        ' False.
        If String.IsNullOrEmpty(serverName) Then
            Return False
        ElseIf serverName.StartsWith(".", StringComparison.Ordinal) Then
            If serverName.Equals(".", StringComparison.Ordinal) OrElse _
               serverName.StartsWith(".\", StringComparison.Ordinal) Then
                Return True
            End If
        ElseIf serverName.StartsWith("localhost", StringComparison.Ordinal) Then
            If serverName.Equals("localhost", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("localhost\", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("localhost;", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("localhost:", StringComparison.Ordinal) Then
                Return True
            End If
        ElseIf serverName.StartsWith("127.0.0.1", StringComparison.Ordinal) Then
            If serverName.Equals("127.0.0.1", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("127.0.0.1\", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("127.0.0.1;", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("127.0.0.1:", StringComparison.Ordinal) Then
                Return True
            End If
        ElseIf serverName.StartsWith("np:\\.\pipe\", StringComparison.Ordinal) OrElse _
               serverName.StartsWith("(localdb)\", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return False ' Not localhost
    End Function

    ''' <summary>
    ''' Return localhost. Supported Hosts are localhost and 127.0.0.1
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsLocalhost() As Boolean
        Get
            ' Server takes priority. ServiceUrl is checked only when no server is set.
            If Not String.IsNullOrEmpty(Me.Server) Then
                Return IsLocalhostServer(Me.Server)
            ElseIf Not String.IsNullOrEmpty(Me.ServiceUrl) Then
                Return IsLocalhostUrl(Me.ServiceUrl)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Server + Port for files
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property ServerDisplayName() As String
        Get
            ' Azure names are lower-cased so that differently cased spellings display the same.
            If IsSqlAzure Then
                Return LCase(Me._Server)
            ElseIf Not String.IsNullOrEmpty(Me._Server) Then
                Return Me._Server
            ElseIf Not String.IsNullOrEmpty(Me._ServiceUrl) Then
                Try
                    ' Shows only the host of the service address. A string that Uri rejects is
                    ' shown unchanged.
                    Dim serviceUri As New Uri(Me._ServiceUrl)
                    Return serviceUri.Host
                Catch ex As UriFormatException
                    Return Me._ServiceUrl
                End Try
            ElseIf Provider.ProviderClassType = DbProviderClassType.Dsn Then
                ' A DSN connection without a server shows the server recorded in the DSN.
                Return Provider.DsnServer
            Else
                Return Me._Server
            End If
        End Get
    End Property

    ''' <summary>
    ''' Database or FileName where DatabaseProvider or FileName provider do not have databases of any name.
    ''' </summary>
    Public ReadOnly Property DatabaseOrFileName() As String
        Get
            ' Uses the getters, so a database or file the provider does not support is skipped.
            If Not String.IsNullOrEmpty(Me.Database) Then
                Return Me.Database
            ElseIf Not String.IsNullOrEmpty(Me.FileName) Then
                Return Me.FileName
            ElseIf Provider.ProviderClassType = DbProviderClassType.Dsn Then
                Return Provider.DsnDatabase
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Server name is resolved with CurrentDirectory
    ''' For example: 
    ''' FileName=Shapes.mdb; CurrentDirectory=C:\Program Files\Office; FullFileName=C:\Program Files\Office\Shapes.mdb
    ''' FileName=E:\Temp\Shapes.mdb; CurrentDirectory=C:\Program Files\Office; FullFileName=E:\Temp\Shapes.mdb
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property FullFileName() As String
        Get
            ' The name is returned as it is when there is no CurrentDirectory, when it contains a
            ' '|' placeholder, or when it already has a directory part. Example: CurrentDirectory
            ' "C:\Data" and FileName "a.sdf" give "C:\Data\a.sdf".
            If Not Me._Provider.Server.IsFileNameSupported OrElse String.IsNullOrEmpty(Me._FileName) Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(CurrentDirectory) _
              OrElse Me._FileName.IndexOf("|"c) >= 0 OrElse Not String.IsNullOrEmpty(IO.Path.GetDirectoryName(Me._FileName)) Then
                Return Me._FileName
            ElseIf CurrentDirectory.EndsWith("\", StringComparison.Ordinal) Then
                Return IO.Path.Combine(CurrentDirectory, Me._FileName)
            Else
                Return IO.Path.Combine(CurrentDirectory & "\", Me._FileName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Extended values of ConnectionString. The CodePage now only value.
    ''' </summary>
    Public ReadOnly Property Extended() As String
        Get
            ' Nothing when no code page is set. Code page "65001" gives "CodePage=65001".
            Dim result As String = Nothing
            If Not String.IsNullOrEmpty(Me.CodePage) Then
                result = "CodePage=" & Me.CodePage
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The_ServerKey for objects
    ''' </summary>
    Public ReadOnly Property ServerKey() As String
        Get
            ' For SQL Server, the key is the server name cut at the first ';', so "srv;x" gives
            ' "srv". Other types are prefixed with the server type.
            If _Provider.Server.ServerType = DbServerType.SqlServer AndAlso Not String.IsNullOrEmpty(Me._Server) Then
                Return If(Server.IndexOf(";"c) < 0, Server, Server.Substring(0, Server.IndexOf(";"c)))
            ElseIf Me._Provider.IsDsn AndAlso String.IsNullOrEmpty(Me._Server) Then
                ' A DSN without a server is keyed by server type and ProviderID.
                Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", Me._Provider.Server.ServerType, Me._Provider.ProviderID)
            Else
                ' An empty server leaves the key as "<ServerType>." with nothing after the dot.
                Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", Me._Provider.Server.ServerType, If(String.IsNullOrEmpty(Me.Server) OrElse Me.Server.IndexOf(";"c) < 0, Server, Me.Server.Substring(0, Me.Server.IndexOf(";"c))))
            End If
        End Get
    End Property

    Public ReadOnly Property ServerDatabaseKey() As String
        Get
            ' Example: ServerKey "srv" and DatabaseKey "db" give "srv.db". An empty DatabaseKey
            ' leaves a trailing dot.
            Return Me.ServerKey & "." & Me.DatabaseKey
        End Get
    End Property

    ''' <summary>
    ''' The _DatabaseKey or filename is delimited by double quotes if has dots in name.
    ''' </summary>
    Public ReadOnly Property DatabaseKey() As String
        Get
            If Not String.IsNullOrEmpty(Me._Database) AndAlso Me._Provider.Server.IsDatabaseSupported Then
                ' A name containing a dot is wrapped in double quotes so it cannot be confused
                ' with the key's separators. Example: "a.b" becomes "\"a.b\"".
                Return If(Me._Database.IndexOf("."c) >= 0, """" & Me._Database & """", Me._Database)
            ElseIf Not String.IsNullOrEmpty(Me._FileName) AndAlso Me._Provider.Server.IsFileNameSupported Then
                Dim fileInfo As String
                Try
                    ' Only the file part of the name is used. Example: "C:\x\test.db" gives
                    ' "\"test.db\"", quoted because of the extension dot. If GetFileName rejects
                    ' the path, the whole value is used.
                    fileInfo = IO.Path.GetFileName(Me._FileName)
                Catch ex As ArgumentException
                    fileInfo = Me._FileName
                End Try

                Return If(fileInfo.IndexOf("."c) >= 0, """" & fileInfo & """", fileInfo)
            Else
                ' Empty rather than Nothing, so ServerDatabaseKey can always concatenate it.
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return true if Servers have the same name
    ''' </summary>
    ''' <param name="objA"></param>
    ''' <param name="objB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ServerEquals(ByVal objA As DbObjectConnection, ByVal objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            ' Server type and server name, the latter compared case-insensitively. The database is
            ' ignored.
            Return DbServer.Equals(objA.Provider.Server, objB.Provider.Server) AndAlso String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    ''' <summary>
    ''' Return true if databases have the same name
    ''' </summary>
    ''' <param name="objA"></param>
    ''' <param name="objB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DatabaseEquals(ByVal objA As DbObjectConnection, ByVal objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            ' Database names are compared only when the server type supports databases. The type
            ' is known to match because of the earlier condition.
            Return DbServer.Equals(objA.Provider.Server, objB.Provider.Server) _
                AndAlso String.Equals(objA.Server, objB.Server, StringComparison.OrdinalIgnoreCase) _
                AndAlso (Not objA.Provider.Server.IsDatabaseSupported OrElse _
                         String.Equals(objA.Database, objB.Database, StringComparison.OrdinalIgnoreCase))
        End If
    End Function

    ''' <summary>
    ''' Return true if connectionStrings are the same
    ''' </summary>
    ''' <param name="objA"></param>
    ''' <param name="objB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConnectionEquals(ByVal objA As DbObjectConnection, ByVal objB As DbObjectConnection) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            ' Reading both Excel strings builds their caches. Two OData connections both yield
            ' Nothing and therefore compare equal.
            Return String.Equals(objA.ExcelConnectionString, objB.ExcelConnectionString, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

End Class
