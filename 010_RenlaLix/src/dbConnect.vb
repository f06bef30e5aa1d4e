' Wraps an ADO.NET provider factory and one lazily created connection to run SQL text or
' caller-supplied command and reader delegates. A factory is resolved by invariant name, first
' from a shared case-insensitive cache, then from DbProviderFactories, then from the
' DbProviderFactories section of the executing assembly's own config file, and every factory found
' is cached. CreateDbConnection builds the connection from that factory, expanding one environment
' variable and adding timeout and provider-specific keys to the connection string. Execute is the
' single path behind ExecuteNonQuery, ExecuteReader and ExecuteCommand: it opens the connection,
' optionally wraps the work in a read-committed transaction, and closes the connection again
' before returning. Failures come back as False with the reason in LastMessage; exceptions
' rethrown by factory lookup or connection creation are caught in Execute and end the same way.
Imports System.Data.Common

<DebuggerDisplay("ProviderName: {ProviderName} ConnectionString: {ConnectionString}")> _
Public Class dbConnect
    ''' <summary>
    ''' Created on first use by Execute and kept between calls; Execute closes it after each call
    ''' and sets it to Nothing when opening fails, so the next call builds a fresh one.
    ''' </summary>
    Private Connection As System.Data.Common.DbConnection

    Public Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
        Set(ByVal value As String)
            _ProviderName = Value
            ' Recomputed on every assignment of ProviderName, so an explicit
            ' IsCommandTimeoutSupported value must be set after the provider name or it is
            ' overwritten. Names beginning with System.Data.SqlServerCe get False, so Execute
            ' leaves their command timeout at the default.
            IsCommandTimeoutSupported = True
            If Not value Is Nothing AndAlso value.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
                IsCommandTimeoutSupported = False
            End If
        End Set
    End Property
    Private _ProviderName As String

    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            _ConnectionString = Value
        End Set
    End Property
    Private _ConnectionString As String

    Public Property LastMessage() As String
        Get
            Return _LastMessage
        End Get
        Set(ByVal Value As String)
            _LastMessage = Value
        End Set
    End Property
    Private _LastMessage As String

    Public Shared Property ConnectionTimeout() As Integer
        Get
            Return _ConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            _ConnectionTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared by every instance; -1 means no timeout is added to the connection string.
    ''' CreateDbConnection reads it, so a change affects only connections created afterwards.
    ''' </summary>
    Private Shared _ConnectionTimeout As Integer = -1

    Public Shared Property CommandTimeout() As Integer
        Get
            Return _CommandTimeout
        End Get
        Set(ByVal Value As Integer)
            _CommandTimeout = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared by every instance; -1 leaves each command's timeout at the provider default. Execute
    ''' applies it only when IsCommandTimeoutSupported is True.
    ''' </summary>
    Private Shared _CommandTimeout As Integer = -1

    Public Property IsCommandTimeoutSupported() As Boolean
        Get
            Return _IsCommandTimeoutSupported
        End Get
        Set(ByVal Value As Boolean)
            _IsCommandTimeoutSupported = Value
        End Set
    End Property
    Private _IsCommandTimeoutSupported As Boolean

    Public Sub New(ByVal providerName As String, ByVal connectionString As String)
        ' Assigned through the property so the setter also derives IsCommandTimeoutSupported.
        ' Nothing connects here; the connection is created on the first Execute call.
        Me.ProviderName = providerName
        Me.ConnectionString = connectionString
    End Sub

    ' Using the factory more than once and saving every factory that is successfully got helps to work
    ' around race conditions in getting the factory.
    Private Shared KnownFactories As New Dictionary(Of String, System.Data.Common.DbProviderFactory)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns the factory for an invariant name, or Nothing. DbException, ArgumentException and
    ''' ConfigurationErrorsException from DbProviderFactories are recorded in LastMessage and the
    ''' lookup falls back to the config file next to the executing assembly; a Nothing result falls
    ''' back the same way. Any other exception is recorded and rethrown.
    ''' </summary>
    Friend Function GetFactory(ByVal providerName As String) As System.Data.Common.DbProviderFactory

        Dim factory As DbProviderFactory = Nothing
        Try
            If KnownFactories.TryGetValue(providerName, factory) Then
                Return factory
            End If
            factory = DbProviderFactories.GetFactory(providerName)
            If Not factory Is Nothing Then
                KnownFactories(providerName) = factory
                Return factory
            End If
        Catch dbExcept As System.Data.Common.DbException
            Me.LastMessage = GetFactoryException(providerName, dbExcept)
        Catch arEx As ArgumentException
            Me.LastMessage = GetFactoryException(providerName, arEx)
        Catch ceEx As System.Configuration.ConfigurationErrorsException
            Me.LastMessage = GetFactoryException(providerName, ceEx)
        Catch ex As Exception
            Me.LastMessage = GetFactoryException(providerName, ex)
            Throw
        End Try

        ' Manual provider lookup to work around a problem with install/uninstall of NuoDb
        factory = GetFactoryManual(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath & ".config", providerName)
        ' Only a found factory is cached, so a failed lookup is tried again in full on the next
        ' call.
        If Not factory Is Nothing Then
            KnownFactories(providerName) = factory
        End If
        Return factory

    End Function
    ''' <summary>
    ''' Reads configFilename as XML and takes the type attribute of the first DbProviderFactories
    ''' add element whose invariant attribute equals providerName exactly, case-sensitive unlike the
    ''' cache. Only IOException from loading is caught here. The type is then resolved and its
    ''' factory read from the public static Instance field declared on it, whose type must derive
    ''' from DbProviderFactory; any exception in that step yields Nothing.
    ''' </summary>
    Private Shared Function GetFactoryManual(ByVal configFilename As String, ByVal providerName As String) As System.Data.Common.DbProviderFactory
        Dim foundProvider As String = Nothing
        Dim document As New System.Xml.XmlDocument
        Try
            document.Load(configFilename)
        Catch ioEx As System.IO.IOException
            Return Nothing
        End Try
        For Each n As System.Xml.XmlNode In document.SelectNodes("//system.data/DbProviderFactories/add")
            If n.SelectSingleNode("@invariant").Value = providerName Then
                foundProvider = n.SelectSingleNode("@type").Value
                Exit For
            End If
        Next
        If foundProvider Is Nothing Then
            Return Nothing
        End If
        Try
            Dim t As Type = Type.GetType(foundProvider)
            If t Is Nothing Then
                Return Nothing
            End If
            Dim f As System.Reflection.FieldInfo = t.GetField("Instance", System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
            If (f Is Nothing) OrElse (Not f.FieldType.IsSubclassOf(GetType(System.Data.Common.DbProviderFactory))) Then
                Return Nothing
            End If
            ' GetValue with Nothing reads the static field, so the provider's own existing
            ' instance is returned rather than a new factory.
            Return CType(f.GetValue(Nothing), System.Data.Common.DbProviderFactory)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same reflection lookup as GetFactoryManual, but the assembly-qualified type name comes from
    ''' the matching row of DbProviderFactories.GetFactoryClasses. LastMessage is cleared on success
    ''' and set to the formatted exception on failure.
    ''' </summary>
    Private Function GetFactoryManual2(ByVal providerName As String) As System.Data.Common.DbProviderFactory
        Dim row As System.Data.DataRow = Nothing
        Try
            row = DbProviderFactories.GetFactoryClasses.Rows.Find(providerName)
        Catch ce As System.Configuration.ConfigurationException
            ' This can throw if reading the first (machine) config file fails
            Trace.WriteLine(ce.Message & vbCrLf & ce.StackTrace)
        End Try
        If row Is Nothing Then
            Return Nothing
        End If
        Try
            Dim t As Type = Type.GetType(CType(row("AssemblyQualifiedName"), String))
            If t Is Nothing Then
                Return Nothing
            End If
            Dim f As System.Reflection.FieldInfo = t.GetField("Instance", System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
            If (f Is Nothing) OrElse (Not f.FieldType.IsSubclassOf(GetType(System.Data.Common.DbProviderFactory))) Then
                Return Nothing
            End If
            Dim result As System.Data.Common.DbProviderFactory = CType(f.GetValue(Nothing), System.Data.Common.DbProviderFactory)
            Me.LastMessage = Nothing
            Return result
        Catch ex As Exception
            Me.LastMessage = GetFactoryException(providerName, ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the diagnostic for LastMessage: provider name and exception message, then the
    ''' installed provider list, the executing assembly's local path and the AppDomain's
    ''' APP_CONFIG_FILE path.
    ''' </summary>
    Private Shared Function GetFactoryException(ByVal providerName As String, ByVal ex As Exception) As String
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "GetFactory {0} Exception: {1}", providerName, ex.Message) & GetNetProviderList() _
            & " Executable: " & New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath _
            & " Config: " & AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString
    End Function
    Private Shared Function GetNetProviderList() As String
        Dim dt As System.Data.DataTable = DbProviderFactories.GetFactoryClasses
        Dim sb As New System.Text.StringBuilder
        sb.Append(" Installed .NET Providers: ")
        For Each r As DataRow In dt.Rows
            sb.Append(CType(r.Item("InvariantName"), String))
            sb.Append(",")
        Next
        ' Drops the trailing comma; with no providers registered it drops the header's trailing
        ' space instead.
        sb.Remove(sb.Length - 1, 1)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Replaces only the first %NAME% pair with that environment variable's value; later pairs stay
    ''' as written. For example, with DBDIR set to C:\db, "Data Source=%DBDIR%\a.sdf" becomes "Data
    ''' Source=C:\db\a.sdf". A lone %, or an unset or empty variable, returns the input unchanged.
    ''' </summary>
    Public Shared Function ExpandConnectionString(ByVal connectionString As String) As String
        If String.IsNullOrEmpty(connectionString) Then
            Return connectionString
        End If
        Dim envVarSeparatorStart As Integer = connectionString.IndexOf("%"c)
        If envVarSeparatorStart < 0 Then
            Return connectionString
        End If
        Dim envVarSeparatorEnd As Integer = connectionString.IndexOf("%"c, envVarSeparatorStart + 1)
        If envVarSeparatorEnd < 0 Then
            Return connectionString
        End If
        Dim envVarName As String = connectionString.Substring(envVarSeparatorStart + 1, envVarSeparatorEnd - envVarSeparatorStart - 1)
        Dim envVarValue As String = Environment.GetEnvironmentVariable(envVarName)
        If String.IsNullOrEmpty(envVarValue) Then
            Return connectionString
        End If
        ' Removes the whole span including both percent signs, then inserts the value where the
        ' first % stood.
        Return connectionString.Remove(envVarSeparatorStart, envVarSeparatorEnd - envVarSeparatorStart + 1).Insert(envVarSeparatorStart, envVarValue)
    End Function
    ''' <summary>
    ''' Returns an unopened connection or Nothing. If the factory yields no connection, Nothing
    ''' comes back; if the connection string is Nothing, the connection comes back without one; both
    ''' leave a note in LastMessage. DbException and ArgumentException lead to FailDbConnect, other
    ''' exceptions are recorded and rethrown.
    ''' </summary>
    Private Function CreateDbConnection(ByVal providerName As String _
            , ByVal connectionString As String) As System.Data.Common.DbConnection
        Dim pf As System.Data.Common.DbProviderFactory = GetFactory(providerName)
        If pf Is Nothing Then
            Return Nothing
        End If
        Dim connection As System.Data.Common.DbConnection = Nothing
        Try
            connection = pf.CreateConnection()
            If connection Is Nothing Then
                LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "CreateConnection Connection is Nothing")
                Return connection
            End If
            If connectionString Is Nothing Then
                LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "CreateConnection ConnectionString is Nothing")
                Return connection
            End If

            ' The expanded string is stored back into connectionString, so the fallback assignment
            ' further down also gets it.
            connectionString = ExpandConnectionString(connectionString)

            Dim csb As String = connectionString
            '*** Add connection timeout when needed
            If ConnectionTimeout > -1 Then
                Dim timeoutString As String = Nothing

                If TypeOf connection Is System.Data.Odbc.OdbcConnection Then
                    CType(connection, System.Data.Odbc.OdbcConnection).ConnectionTimeout = ConnectionTimeout
                ElseIf TypeOf connection Is System.Data.OleDb.OleDbConnection Then
                    If providerName.IndexOf("Oracle", StringComparison.OrdinalIgnoreCase) > 0 Then
                        timeoutString = "Connect Timeout="
                    Else
                        timeoutString = "Connection Timeout="
                    End If
                ElseIf Not providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
                    timeoutString = "Connection Timeout="
                End If
                ' The key is appended only when neither timeout key is present, so a timeout already
                ' in the string wins. For example, "Server=a" with a timeout of 30 becomes
                ' "Server=a;Connection Timeout=30".
                If (timeoutString IsNot Nothing) AndAlso (csb.IndexOf("Connection Timeout=", StringComparison.OrdinalIgnoreCase) < 0) AndAlso (csb.IndexOf("Connect Timeout=", StringComparison.OrdinalIgnoreCase) < 0) Then
                    csb = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0};{1}{2}", csb, timeoutString, ConnectionTimeout)
                End If
            End If

            ' Provider-specific defaults are appended only when their key is absent, so a value
            ' already in the connection string is kept.
            If providerName.StartsWith("NuoDb.Data.Client", StringComparison.OrdinalIgnoreCase) Then
                If csb.IndexOf("TimeZone=", StringComparison.OrdinalIgnoreCase) < 0 Then
                    csb &= ";TimeZone=America/New_York"
                End If
            ElseIf providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
                If csb.IndexOf("Max Database Size=", StringComparison.OrdinalIgnoreCase) < 0 Then
                    csb &= ";Max Database Size=4091"
                End If
            End If

            ' The augmented string is tried first; if the provider rejects it with DbException or
            ' ArgumentException, the expanded string without the added timeout and default keys is
            ' assigned instead, and an exception there reaches the outer handlers.
            Try
                connection.ConnectionString = csb
                Return connection
            Catch ex As DbException
            Catch ex As ArgumentException
                ' MySQL 2-64 doesn't like my ConnectionTiemout string
            End Try

            connection.ConnectionString = connectionString
            Return connection
        Catch dbex As DbException
            LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", dbex.Message)
            GoTo FailDbConnect
        Catch arEx As ArgumentException
            LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", arEx.Message)
            GoTo FailDbConnect
        Catch ex As Exception
            LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "CreateDbConnectionByFactory Exception: {0}", ex.Message)
            Throw
        End Try

FailDbConnect:

        ' Disposes a connection that was created but could not accept a connection string, so only
        ' a usable connection or Nothing leaves this method.
        If connection IsNot Nothing Then
            connection.Dispose()
            connection = Nothing
        End If

        Return Nothing

    End Function

#Region "Execute SQL Query Support"

    ''' <summary>
    ''' Both processors are Nothing, so Execute runs commandText as a non-query; True means it ran,
    ''' and committed when useTransaction is set, without an exception.
    ''' </summary>
    Friend Function ExecuteNonQuery(ByVal commandText As String, ByVal useTransaction As Boolean) As Boolean
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If
        Dim empty As Object = Nothing
        Return Execute(Of Object)(Nothing, empty, commandText, useTransaction, Nothing)
    End Function

    ''' <summary>
    ''' The processor gets the open reader, which Execute disposes as soon as the processor returns,
    ''' so everything needed must be read before then. context is passed by reference through to
    ''' Execute.
    ''' </summary>
    Friend Function ExecuteReader(Of T)(ByVal commandText As String _
            , ByVal useTransaction As Boolean _
            , ByVal processor As DbDataReaderProcessor(Of T) _
            , ByRef context As T) As Boolean
        If String.IsNullOrEmpty(commandText) Then
            Return False
        End If
        If processor Is Nothing Then
            Return False
        End If
        Return Execute(Of T)(Nothing, context, commandText, useTransaction, processor)
    End Function

    ''' <summary>
    ''' commandText is neither checked nor applied: Execute hands the prepared command to processor,
    ''' which sets its own text and parameters. The command already carries the open connection, the
    ''' command timeout and, with useTransaction, the transaction.
    ''' </summary>
    Friend Function ExecuteCommand(Of T)(ByVal commandText As String _
            , ByVal useTransaction As Boolean _
            , ByVal processor As DbCommandProcessor(Of T) _
            , ByRef context As T) As Boolean
        If processor Is Nothing Then
            Return False
        End If
        Return Execute(Of T)(processor, context, commandText, useTransaction, Nothing)
    End Function

    ''' <summary>
    ''' Order matters: the connection is created if needed and opened if closed, then the command
    ''' timeout and transaction are set before the work runs, and commit follows only when the work
    ''' completed. On failure the message, the command text with parameters and a rollback come
    ''' before the False return. The finally blocks dispose the transaction and command and close
    ''' the connection, so each call leaves it closed.
    ''' </summary>
    Private Function Execute(Of T)(ByVal processor As DbCommandProcessor(Of T) _
            , ByRef context As T _
            , ByVal commandText As String _
            , ByVal useTransaction As Boolean _
            , ByVal dataReaderProcessor As DbDataReaderProcessor(Of T)) As Boolean

        ' Cleared per call so LastMessage describes only this call's failure.
        LastMessage = Nothing
        Dim command As System.Data.Common.DbCommand = Nothing
        Try
            If Me.Connection Is Nothing Then
                Me.Connection = CreateDbConnection(ProviderName, ConnectionString)
            End If
            If Me.Connection Is Nothing Then
                Return False
            End If

            '*** Setup the command
            command = Me.Connection.CreateCommand
            command.Connection = Me.Connection

            'Use open connection
            Try
                If Me.Connection.State = ConnectionState.Closed Then
                    Me.Connection.Open()
                End If
            Catch ex As Exception
                ' Dropping the connection makes the next call build a new one instead of reusing
                ' the one that failed to open.
                Me.Connection = Nothing
                LastMessage = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Connection opening Exception: {0}", ex.Message)
                Return False
            End Try

            If (CommandTimeout <> -1) AndAlso IsCommandTimeoutSupported Then
                command.CommandTimeout = CommandTimeout
            End If

            Dim trans As System.Data.Common.DbTransaction = Nothing
            Try
                If useTransaction Then
                    trans = Me.Connection.BeginTransaction(Data.IsolationLevel.ReadCommitted)
                    command.Transaction = trans
                End If

                If processor IsNot Nothing Then
                    processor(command, context)

                Else
                    If dataReaderProcessor IsNot Nothing Then

                        'Run Reader
                        FixCommandText(commandText)
                        command.CommandText = commandText
                        command.CommandType = CommandType.Text
                        Using reader As System.Data.Common.DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                            dataReaderProcessor(reader, context)
                        End Using
                    Else

                        'Run SQL line
                        FixCommandText(commandText)
                        command.CommandText = commandText
                        command.CommandType = CommandType.Text
                        command.ExecuteNonQuery()
                    End If
                End If

                If trans IsNot Nothing Then
                    trans.Commit()
                End If
                Return True

            Catch ex As Exception
                ' Appends to any message already set, such as one left by factory lookup, and Trim
                ' removes the leading space when LastMessage was empty.
                LastMessage = (LastMessage & " " & String.Format(System.Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)).Trim
                ' The text is read back from the command, so for ExecuteCommand it is whatever the
                ' processor set, followed by its parameters.
                If (command IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(command.CommandText)) Then
                    LastMessage &= vbNewLine & String.Format(System.Globalization.CultureInfo.InvariantCulture, "CommandText: {0}", dbConnect.GetLogCommandText(command))
                End If
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
                trace.writeline("dbConnect.Execute Exception: " & LastMessage)
                Return False

            Finally
                If trans IsNot Nothing Then
                    trans.Dispose()
                End If
            End Try

        Catch ex As Exception
            LastMessage = (LastMessage & " " & String.Format(System.Globalization.CultureInfo.InvariantCulture, "Execute exception: {0}", ex.Message)).Trim
            Return False

        Finally
            If command IsNot Nothing Then
                command.Dispose()
            End If
            ' The connection object stays for reuse; only its open state is ended here, on success
            ' and failure alike.
            If (Me.Connection IsNot Nothing) AndAlso (Me.Connection.State <> ConnectionState.Closed) Then
                Me.Connection.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Inserts a space after a leading SELECT when the next character is a carriage return or line
    ''' feed. For example, "SELECT" &amp; vbCr &amp; "* FROM t" becomes "SELECT " &amp; vbCr &amp;
    ''' "* FROM t". Text that does not start with SELECT in any letter case is left unchanged.
    ''' </summary>
    Friend Shared Sub FixCommandText(ByRef commandText As String)
        If String.IsNullOrEmpty(commandText) Then
            Return
        End If
        ' Text of eight characters or fewer is left alone; the check also guarantees index 6
        ' exists for the Substring calls below.
        If commandText.Length <= 8 Then
            Return
        End If
        If Not commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        'Sql Server CE not happy with "Select[CR]"
        If commandText.Substring(6, 1) = vbCr OrElse commandText.Substring(6, 1) = vbLf Then
            commandText = commandText.Substring(0, 6) & " " & commandText.Substring(6)
        End If
    End Sub


    Friend Shared Function GetLogCommandText(ByVal command As System.Data.Common.DbCommand) As String
        If command Is Nothing Then
            Return Nothing
        End If
        If command.Parameters.Count = 0 Then
            Return command.CommandText
        End If

        Dim result As New System.Text.StringBuilder
        For Each p As DbParameter In command.Parameters
            result.AppendLine()
            result.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "{0} ({1}) = {2}", p.ParameterName, p.DbType, If(IsDBNull(p.Value), "NULL", p.Value))
        Next
        Return command.CommandText & result.ToString
    End Function

    ''' <summary>
    ''' Creates a new command on the same connection with the same timeout and transaction, so
    ''' commands made from it join the original's transaction; text, command type and parameters are
    ''' not copied.
    ''' </summary>
    Friend Shared Function CloneCommand(ByVal command As System.Data.Common.DbCommand) As System.Data.Common.DbCommand
        Dim clone As DbCommand = command.Connection.CreateCommand
        clone.Connection = command.Connection
        clone.CommandTimeout = command.CommandTimeout
        clone.Transaction = command.Transaction
        Return clone
    End Function

    Friend Function ParameterNameFormat() As String
        If ProviderName.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) Then
            Return "@P{0}"
        ElseIf ProviderName.StartsWith("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) Then
            Return ":p{0}"
        ElseIf ProviderName.StartsWith("Npgsql", StringComparison.OrdinalIgnoreCase) Then
            Return "@P{0}"
        End If
        Return "?"
    End Function

#End Region

End Class
