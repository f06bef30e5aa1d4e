' Runs SQL scripts and parameterized batch commands against a database and records each outcome in
' the shared DbLastExecuteStatus, so handled errors leave a status rather than an exception. The
' public entry points and TestConnection all funnel into DbExecute, which creates and opens the
' connection through DbConnectionManager, splits the script with PrepareCommands, optionally opens
' a transaction, then runs ExecuteCommands followed by ExecuteBatchCommands before committing or
' rolling back and closing. Timeouts, UseTransaction, the last connection string and the trace
' stopwatch are shared members, so a setting applies to every later call. For PostgreSQL readers
' that return only a cursor name, the command is re-issued as a FETCH to get the real rows.
Imports System.Globalization
Imports System.Reflection
Imports System.Data.Common

''' <summary>
''' Methods to connect to a DBM and to run queries.
''' </summary>
Public NotInheritable Class DbSqlConnect

    ''' <summary>
    ''' Represents a BooleanSwitch.
    ''' </summary>
    Private Shared _TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL commands")

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Represents the TraceSQL property.
    ''' </summary>
    Friend Shared Property TraceSQL() As BooleanSwitch
        Get
            ' BooleanSwitch is the standard .NET diagnostics switch named "TraceSQL", so it can be
            ' turned on from the application configuration; every trace branch below checks its
            ' Enabled value.
            Return _TraceSQL
        End Get
        Set(ByVal Value As BooleanSwitch)
            ' Replacing the switch changes tracing for every later call, because all methods read
            ' it through this property.
            _TraceSQL = Value
        End Set
    End Property

    ''' <summary>
    ''' This one stopwatch is shared by the connection-opening trace, ExecuteCommands and
    ''' ExecuteBatchCommands; each restarts it, so a reported time counts only from the latest
    ''' restart.
    ''' </summary>
    Private Shared TraceStopWatch As New Stopwatch

    Private Shared _ExecutablePath As String

    ''' <summary>
    ''' Represents the ExecutablePath property.
    ''' </summary>
    Public Shared Property ExecutablePath() As String
        Get
            Return _ExecutablePath
        End Get
        Set(ByVal Value As String)
            _ExecutablePath = Value
            ' The setter also copies the value into DbSqlException, so exception processing sees
            ' the same path without being set on its own.
            DbSqlException.ExecutablePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Represents the KeepConnectionOpened property.
    ''' </summary>
    Friend Shared Property KeepConnectionOpened() As Boolean
        Get
            ' No state is kept here; reads and writes go straight to DbConnectionManager.
            Return DbConnectionManager.KeepConnectionOpened
        End Get
        Set(ByVal Value As Boolean)
            DbConnectionManager.KeepConnectionOpened = Value
        End Set
    End Property

    ''' <summary>
    ''' Represents the ConnectionTimeout property.
    ''' </summary>
    Private Shared _ConnectionTimeout As Integer = -1

    ''' <summary>
    ''' -1 is the initial value and is passed as is to DbConnectionManager.CreateDbConnection;
    ''' TestConnection swaps in a temporary value and restores this one afterwards.
    ''' </summary>
    Public Shared Property ConnectionTimeout() As Integer
        Get
            Return _ConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            _ConnectionTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Represents the CommandTimeout property.
    ''' </summary>
    Private Shared _CommandTimeout As Integer = -1

    ''' <summary>
    ''' -1 means the command keeps the provider's default timeout; DbExecute applies any other value
    ''' only when the server reports IsCommandTimeoutSupported.
    ''' </summary>
    Public Shared Property CommandTimeout() As Integer
        Get
            Return _CommandTimeout
        End Get
        Set(ByVal Value As Integer)
            _CommandTimeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Represents the UseTransaction property.
    ''' </summary>
    Private Shared _UseTransaction As Boolean = True

    ''' <summary>
    ''' Defaults to True, so each DbExecute call runs its commands inside one ReadCommitted
    ''' transaction; when False, ExecuteCommands reports a failing command's message and goes on
    ''' with the next command.
    ''' </summary>
    Public Shared Property UseTransaction() As Boolean
        Get
            Return _UseTransaction
        End Get
        Set(ByVal Value As Boolean)
            _UseTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' Set by every DbExecute call that gets past the empty checks, before the connection is even
    ''' created, so it holds the last attempted string whether or not that attempt succeeded.
    ''' </summary>
    Private Shared _LastConnectionString As String

    ''' <summary>
    ''' Reads data from a database for query and processes the data.
    ''' </summary>
    ''' <param name="provider">A dbProvider object.</param>
    ''' <param name="connectionString">Database connection string.</param>
    ''' <param name="query">DBM SQL query.</param>
    ''' <param name="processor">A delegate that processes the data.</param>
    ''' <param name="context">Processing context.</param>
    ''' <returns>False for exceptions.</returns>
    Public Shared Function DbExecuteReader(Of T)(ByVal provider As DbProvider, ByVal connectionString As String, ByVal query As String, ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T) As Boolean
        ' Both flags are passed ByRef into DbExecute, which hands them to OpenConnection; any
        ' value written back is dropped when this function returns.
        Dim encrypt As Boolean = False
        Dim trustServerCertificate As Boolean = True

        DbExecute(provider, connectionString, query, processor, context, Nothing, Nothing, encrypt, trustServerCertificate)
        ' Exceptions that DbSqlException.ProcessException classifies are absorbed into the status,
        ' so the Boolean is the only failure signal here. An empty query returns True without
        ' connecting, while an empty connection string returns False.
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    ''' <summary>
    ''' Executes a script to a database.
    ''' </summary>
    ''' <param name="provider">A dbProvider object.</param>
    ''' <param name="connectionString">Database connection string.</param>
    ''' <param name="query">DBM SQL query.</param>
    ''' <returns>False for exceptions</returns>
    Public Shared Function DbExecuteNonQuery(ByVal provider As DbProvider, ByVal connectionString As String, ByVal query As String) As Boolean
        ' Delegates with no info-message handler, so DbExecute asks CreateDbConnection for the
        ' variant without a caller handler.
        Return DbExecuteNonQuery(provider, connectionString, query, Nothing)
    End Function

    ''' <summary>
    ''' Executes a script to a database.
    ''' </summary>
    ''' <param name="provider">A dbProvider object.</param>
    ''' <param name="connectionString">Database connection string.</param>
    ''' <param name="query">DBM SQL query.</param>
    ''' <param name="infoMessageHandler">Handler for info messages.</param>
    ''' <returns>False for exceptions.</returns>
    Public Shared Function DbExecuteNonQuery(ByVal provider As DbProvider, ByVal connectionString As String, ByVal query As String, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As Boolean
        Dim encrypt As Boolean = False
        Dim trustServerCertificate As Boolean = True
        ' DbExecute needs a ByRef context even when no reader processor is given; Object is used
        ' as its type argument.
        Dim dummy As Object = Nothing

        DbExecute(provider, connectionString, query, Nothing, dummy, Nothing, infoMessageHandler, encrypt, trustServerCertificate)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    ''' <summary>
    ''' Executes a script to a database.
    ''' </summary>
    ''' <param name="provider">A dbProvider object.</param>
    ''' <param name="connectionString">Database connection string.</param>
    ''' <param name="batchCommands">BatchCommand object.</param>
    ''' <returns>False for exceptions.</returns>
    Public Shared Function DbExecuteBatchCommands(ByVal provider As DbProvider, ByVal connectionString As String, ByVal batchCommands As IList(Of DbBatchCommand)) As Boolean
        Dim encrypt As Boolean = False
        Dim trustServerCertificate As Boolean = True
        Dim dummy As Object = Nothing

        ' Passing Nothing for the query makes PrepareCommands parse the first batch command's
        ' server QueryPreamble instead of a script.
        DbExecute(provider, connectionString, Nothing, Nothing, dummy, batchCommands, Nothing, encrypt, trustServerCertificate)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    Friend Shared Function TestConnection(ByVal provider As DbProvider, ByVal dbConnectionString As String, ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean, ByVal force As Boolean, ByVal newConnectionTimeout As Integer, ByVal query As String) As DbExecuteStatus
        ' The check is skipped only for the same string with force False; it then reuses the
        ' status left by the latest DbExecute call without opening a connection.
        If dbConnectionString = _LastConnectionString And
            force = False Then
            Return DbLastExecuteStatus.LastStatus
        Else
            Dim saveConnectionTimeout = ConnectionTimeout
            ' -1 means "keep the current timeout"; any other value is used only for this test.
            If newConnectionTimeout <> -1 Then ConnectionTimeout = newConnectionTimeout
            Dim dummy As Object = Nothing
            Try
                DbExecute(provider, dbConnectionString, query, Nothing, dummy, Nothing, Nothing, encrypt, trustServerCertificate)
            Finally
                ' Restored in Finally, so an exception escaping DbExecute still leaves the shared
                ' timeout unchanged.
                ConnectionTimeout = saveConnectionTimeout
            End Try
            Return DbLastExecuteStatus.LastStatus
        End If
    End Function

    Friend Shared Sub DbExecute(Of T)(ByVal provider As DbProvider, ByVal dbConnectionString As String, ByVal query As String, ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T, ByVal batchCommands As IList(Of DbBatchCommand), ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs), ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean)
        ' Checked before anything else, so the connection string is not remembered and no
        ' connection is created.
        If String.IsNullOrEmpty(dbConnectionString) Then
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.EmptyConnectionString
            DbLastExecuteStatus.LastMessage = "Empty Connection String"
            Return
        End If

        If String.IsNullOrEmpty(query) Then
            ' A script-less call with no batch commands is treated as a successful no-op and never
            ' touches the database.
            If batchCommands Is Nothing OrElse batchCommands.Count = 0 Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
                DbLastExecuteStatus.LastMessage = "Empty Query"
                Return
            End If
        End If

        ' The status is reset to Ok here, so any other value seen after the run was set during
        ' this call.
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        DbLastExecuteStatus.LastMessage = "OK"

        'Create connection
        _LastConnectionString = dbConnectionString

        Try
            Dim currentConnection As DbConnection = Nothing
            Dim restoreUseTransaction As Boolean = False
            Try
                ' True exactly when the caller supplied no handler; the flag is passed on to
                ' CreateDbConnection.
                Dim removeInfoMessageHandler As Boolean = infoMessageHandler Is Nothing
                currentConnection = DbConnectionManager.CreateDbConnection(provider, dbConnectionString, ConnectionTimeout, removeInfoMessageHandler)
                ' Returning here still runs the outer Finally, which calls CloseConnection with
                ' the Nothing value.
                If currentConnection Is Nothing Then Return

                ' Add a custom info message handler?
                Dim myInfoMessageHandler As DbInfoMessageHandler = Nothing
                If infoMessageHandler IsNot Nothing Then
                    ' The wrapper returned here is passed on to ExecuteCommands, which routes
                    ' internal messages and, without a transaction, error messages through it.
                    myInfoMessageHandler = DbInfoMessageHandler.AddInfoMessageHandler(currentConnection, infoMessageHandler)
                End If

                Using command As DbCommand = currentConnection.CreateCommand
                    Try
                        command.Connection = currentConnection
                        command.CommandType = CommandType.Text
                        ' Set once on the shared command, so the timeout holds for every script
                        ' command and every batch row.
                        If CommandTimeout <> -1 AndAlso provider.Server.IsCommandTimeoutSupported Then
                            command.CommandTimeout = CommandTimeout
                        End If

                        'Prepare commands
                        Dim commands As IList(Of DbExecuteCommand) = PrepareCommands(provider, query, batchCommands)
                        ' A script that parses to no commands, with no batch commands either, ends
                        ' the call before the connection is opened.
                        If (commands Is Nothing OrElse commands.Count = 0) AndAlso (batchCommands Is Nothing OrElse batchCommands.Count = 0) Then
                            Return
                        End If

                        ' Oracle: if the only command is "commit", then the use of a transaction has to be avoided (it would result
                        ' in an error like "Client does not participate in distributed transaction" when the transaction is committed).
                        If UseTransaction AndAlso commands IsNot Nothing AndAlso commands.Count = 1 AndAlso commands(0).CommandText.EndsWith("COMMIT", StringComparison.OrdinalIgnoreCase) Then
                            ' This assigns the shared property for the rest of this call. The
                            ' Finally below sets it back to True.
                            UseTransaction = False
                            ' This flag lets the outer Finally restore the shared property whether
                            ' the run succeeds or throws.
                            restoreUseTransaction = True
                        End If

                        If TraceSQL.Enabled Then TraceStopWatch.Restart()

                        Try
                            ' A False result ends the call early; the Finally blocks still log the
                            ' elapsed time and close the connection.
                            If Not DbConnectionManager.OpenConnection(provider, currentConnection, encrypt, trustServerCertificate) Then
                                Return
                            End If
                        Finally
                            If TraceSQL.Enabled Then
                                TraceStopWatch.Stop()
                                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Opening connection: {0} ms", TraceStopWatch.ElapsedMilliseconds))
                            End If
                        End Try

                        'Run script
                        Dim transact As DbTransaction = Nothing
                        Try
                            'Turn transaction mode on.  Could be overridden by script e.g. postgresql if connection is to an ODBC
                            If UseTransaction Then
                                ' The one transaction covers both the script commands and all
                                ' batch rows, so a failure in any of them rolls all of them back
                                ' together.
                                transact = currentConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                                command.Transaction = transact
                            End If

                            'Run commands
                            If commands IsNot Nothing Then
                                ExecuteCommands(provider, command, commands, processor, context, myInfoMessageHandler)
                            End If

                            'Run batchCommands with parameters
                            If batchCommands IsNot Nothing Then
                                ExecuteBatchCommands(provider, command, batchCommands)
                            End If

                            ' Commit runs only after both phases finish without an exception
                            ' escaping; ExecuteCommands may swallow some errors, and those still
                            ' allow the commit.
                            If transact IsNot Nothing Then transact.Commit()

                        Catch ex As Exception
                            ' Rolls back, then rethrows the same exception to the outermost Catch
                            ' so it can be classified there.
                            If transact IsNot Nothing Then transact.Rollback()
                            Throw
                        Finally
                            If transact IsNot Nothing Then transact.Dispose()
                        End Try

                    Catch ex As Exception
                        Throw
                    End Try
                End Using

            Finally
                If restoreUseTransaction Then UseTransaction = True
                ' Runs on every path, including early returns; what CloseConnection does is
                ' decided by DbConnectionManager, for example under KeepConnectionOpened.
                DbConnectionManager.CloseConnection(currentConnection)
            End Try

        Catch ex As Exception
            ' ProcessException is skipped when the status already says UnhandledException;
            ' afterwards only that status rethrows, and every other classified failure is left in
            ' DbLastExecuteStatus for the caller.
            If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.UnhandledException Then
                DbSqlException.ProcessException(ex, provider, False)
            End If
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Splits a script into commands.
    ''' </summary>
    ''' <param name="provider">A dbProvider object.</param>
    ''' <param name="query">SQL query.</param>
    ''' <param name="batchCommands">BatchCommand object.</param>
    Private Shared Function PrepareCommands(ByVal provider As DbProvider, ByVal query As String, ByVal batchCommands As IList(Of DbBatchCommand)) As IList(Of DbExecuteCommand)
        ' Stays Nothing when there is neither a query nor any batch commands; DbExecute treats
        ' that as nothing to run.
        Dim commands As IList(Of DbExecuteCommand) = Nothing

        If Not String.IsNullOrEmpty(query) Then
            Dim server As DbServer = provider.Server
            ' Oracle scripts use their own parser, PostgreSQL and all other servers get the
            ' server's batch terminator and print command, and PostgreSQL has its own parser as
            ' well.
            Select Case server.ServerType
                Case DbServerType.Oracle
                    commands = DbSqlScriptParser.ParseOracleScriptToCommands(query)
                Case DbServerType.PostgreSQL
                    commands = DbSqlScriptParser.ParsePostgreSqlScriptToCommands(query, server.ScriptBatchTerminator, server.ScriptPrintCommand)
                Case Else
                    commands = DbSqlScriptParser.ParseStandardScriptToCommands(query, server.ScriptBatchTerminator, server.ScriptPrintCommand)
            End Select
            server = Nothing
        ElseIf batchCommands IsNot Nothing AndAlso batchCommands.Count > 0 Then
            Dim server As DbServer = provider.Server
            Select Case server.ServerType
                Case DbServerType.Oracle
                    ' Without a query, only the first batch command's QueryPreamble is parsed,
                    ' using that command's Server; the terminator and print command still come
                    ' from the provider's server.
                    commands = DbSqlScriptParser.ParseOracleScriptToCommands(batchCommands(0).Server.QueryPreamble)
                Case Else
                    commands = DbSqlScriptParser.ParseStandardScriptToCommands(batchCommands(0).Server.QueryPreamble, server.ScriptBatchTerminator, server.ScriptPrintCommand)
            End Select
            server = Nothing
        End If

        Return commands
    End Function

    Private Shared Sub ExecuteBatchCommands(ByVal provider As DbProvider, ByVal command As DbCommand, ByVal batchCommands As IList(Of DbBatchCommand))
        If batchCommands Is Nothing OrElse batchCommands.Count = 0 Then Return

        For Each batchCommand In batchCommands
            ' PrepareCommand configures the shared command for this batch; SetValues then fills it
            ' for each row before ExecuteNonQuery runs it.
            batchCommand.PrepareCommand(command)

            If TraceSQL.Enabled Then
                TraceStopWatch.Restart()
                Trace.WriteLine(batchCommand.CommandTextFormat)
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Records: {0}", batchCommand.RowCount))
            End If

            Try
                ' Rows run one at a time through the same command; with RowCount 0 nothing is
                ' executed, but the trace lines are still written.
                For j = 0 To batchCommand.RowCount - 1
                    batchCommand.SetValues(command, j)
                    command.ExecuteNonQuery()

                    ' Progress is logged every 1000 rows after the first; with RowCount 2500 lines
                    ' appear at j = 1000 and 2000, showing the time since this batch's restart.
                    If TraceSQL.Enabled AndAlso j > 0 AndAlso j Mod 1000 = 0 Then
                        Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Records: {0,-5} Elapsed time: {1} ms", j, TraceStopWatch.ElapsedMilliseconds))
                    End If
                Next

            Finally
                ' Stopping in Finally logs the batch total even when a row fails and the exception
                ' propagates.
                If TraceSQL.Enabled Then
                    TraceStopWatch.Stop()
                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Total execution time: {0} ms", TraceStopWatch.ElapsedMilliseconds))
                End If
            End Try
        Next
    End Sub

    Private Shared Sub ExecuteCommands(Of T)(ByVal provider As DbProvider, ByVal command As DbCommand, ByVal commands As IList(Of DbExecuteCommand), ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T, ByVal myInfoMessageHandler As DbInfoMessageHandler)
        If commands Is Nothing OrElse commands.Count = 0 Then Return

        ' Holds the stopwatch reading after the previous command, so each trace line shows only
        ' that command's time.
        Dim previousTime As Long = 0
        If TraceSQL.Enabled Then TraceStopWatch.Restart()

        Try
            Dim i As Integer

            'Execute commands
            For i = 0 To commands.Count - 1
                ' Internal commands are produced by the script parser rather than sent to the
                ' server; their text goes only to the info-message wrapper, if there is one.
                If commands(i).IsInternal Then
                    If myInfoMessageHandler IsNot Nothing Then
                        myInfoMessageHandler.InternalInfoMessageHandler(commands(i).CommandText)
                    End If
                    Continue For
                End If

                command.CommandText = commands(i).CommandText

                'Oracle specific
                Select Case provider.Server.ServerType
                    Case DbServerType.Oracle
                        ' Runs for every Oracle command, clearing parameters left from the
                        ' previous command on the shared DbCommand.
                        PrepareOracleCommand(command)
                End Select

                If TraceSQL.Enabled Then
                    Trace.WriteLine(commands(i).CommandText)
                End If

                ' Stays -1 on the reader paths, so the trace line shows a row count only for
                ' ExecuteNonQuery results.
                Dim resultObject As Object = -1
                Try
                    If commands(i).IsNonQuery Then
                        resultObject = command.ExecuteNonQuery()
                    Else
                        If processor Is Nothing Then
                            ' Without a processor the reader is opened and disposed at once, only
                            ' to execute the statement.
                            Using dataReader As DbDataReader = command.ExecuteReader()
                            End Using
                        Else
                            'Read refcursor into a variable
                            Dim newCommand As String = Nothing
                            Using dataReader As DbDataReader = command.ExecuteReader()
                                ' When IsReadRefcursor returns True it has already read the rows
                                ' and set newCommand, so the processor is skipped for this reader.
                                If Not IsReadRefcursor(dataReader, newCommand) Then
                                    'Process original datareader
                                    processor(dataReader, context)
                                End If
                            End Using

                            'Get the actual datareader
                            If newCommand IsNot Nothing Then
                                ' The command is executed again with the FETCH text, or with the
                                ' original text when the result was not a usable cursor name, and
                                ' only that reader reaches the processor.
                                command.CommandText = newCommand
                                Using dataReader As DbDataReader = command.ExecuteReader()
                                    'Process actual datareader
                                    processor(dataReader, context)
                                End Using
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Without a transaction, an error becomes an info message and the loop goes
                    ' on; with one, only a comment-only command's failure is ignored, and any
                    ' other error rethrows to DbExecute for rollback.
                    If Not UseTransaction Then
                        If myInfoMessageHandler IsNot Nothing Then
                            myInfoMessageHandler.InternalInfoMessageHandler(ex.Message)
                        End If
                    ElseIf Not IsCommentOnlyCommand(commands(i).CommandText) Then
                        Throw
                    End If
                End Try

                If TraceSQL.Enabled Then
                    ' For example, a command ending at 120 ms when the previous one ended at 80
                    ' ms, with ExecuteNonQuery returning 3, logs "40 ms - 3 rows affected".
                    Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} ms{1}", TraceStopWatch.ElapsedMilliseconds - previousTime, If(resultObject Is Nothing OrElse TypeOf resultObject Is String OrElse resultObject.ToString = "-1", "", " - " & resultObject.ToString & " rows affected")))
                    previousTime = TraceStopWatch.ElapsedMilliseconds
                End If
            Next

        Finally
            If TraceSQL.Enabled Then
                TraceStopWatch.Stop()
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Total execution time: {0} ms", TraceStopWatch.ElapsedMilliseconds))
            End If

        End Try
    End Sub

    Friend Shared Sub PrepareOracleCommand(ByVal command As DbCommand)
        If command Is Nothing Then Return

        ' Clearing first keeps a parameter added for an earlier BEGIN block from staying on the
        ' shared command.
        command.Parameters.Clear()

        If command.CommandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) Then
            ' An output parameter is added only for a block that starts with BEGIN and contains a
            ' ':' name.
            Dim paramName As String = GetOracleOutParameter(command.CommandText)
            If Not String.IsNullOrEmpty(paramName) Then
                Dim param As DbParameter = command.CreateParameter
                param.ParameterName = paramName
                param.Direction = ParameterDirection.Output
                param.DbType = DbType.Object

                'Is a refcursor in case of EXECUTE FUNCTION...
                Try
                    ' The property is set by late binding because DbParameter does not expose it;
                    ' on providers without it the exception is swallowed and the parameter is
                    ' still added as an Object output.
                    CallByName(param, "OracleDbType", CallType.Let, 121)
                Catch ex As Exception
                    'This is not an Oracle command
                End Try
                command.Parameters.Add(param)
            End If
        End If
    End Sub

    Private Shared Function GetOracleOutParameter(ByVal commandText As String) As String
        If String.IsNullOrEmpty(commandText) Then Return Nothing

        ' Only the first colon is used, so one output parameter at most is found per command.
        Dim index As Integer = commandText.IndexOf(":"c)
        If index < 0 Then Return Nothing

        Dim parameterName As String = commandText.Substring(index)

        index = parameterName.IndexOfAny({")"c, " "c, ";"c})
        ' For "BEGIN :result := f(1); END;" the substring is ":result := f(1); END;", the first
        ' space is at 7, and ":result" is returned with its colon. With no delimiter the rest of
        ' the text is returned.
        If index > 0 Then parameterName = parameterName.Substring(0, index)

        Return parameterName
    End Function

    Private Shared Function IsCommentOnlyCommand(ByVal commandText As String) As Boolean
        ' Splits on each CR and each LF and drops empty pieces, so blank lines never count. Empty
        ' text returns True.
        Dim lines As String() = commandText.Split(vbCrLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines
            ' The line must begin with "--" at its first character; "  -- note" counts as a
            ' statement because of the leading spaces.
            If Not line.StartsWith("--", StringComparison.Ordinal) Then
                Return False
            End If
        Next
        Return True
    End Function

    Friend Shared Function IsRefcursorNameSelect(ByVal reader As System.Data.IDataReader, ByVal colCount As Integer, ByVal rowCount As Integer, ByVal firstColumnName As String) As Boolean
        ' The rowCount argument is supplied by the caller; this method does not read any rows
        ' itself.
        If reader.FieldCount <> 1 Then Return False

        If rowCount <> 1 Then Return False

        Dim commandText As String

        If reader.GetType().FullName = "Npgsql.ForwardsOnlyDataReader" Then
            ' The executing command is not public on these readers, so it is read by reflection:
            ' the private _command field for Npgsql, or the non-public Command property for ODBC.
            Dim fi As FieldInfo = reader.GetType().GetField("_command", BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.Instance)
            If fi Is Nothing Then Return False
            Dim dbCommand As Object = fi.GetValue(reader)
            If dbCommand Is Nothing Then Return False
            commandText = CStr(CallByName(dbCommand, "CommandText", CallType.Get))
            ' Unlike IsReadRefcursor, this test needs FETCH to be present, and FETCH and the
            ' column name must each be found after the first character of the text.
            If commandText IsNot Nothing AndAlso
                commandText.IndexOf("FETCH", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
                commandText.IndexOf(firstColumnName, StringComparison.OrdinalIgnoreCase) > 0 Then Return True

        ElseIf TypeOf reader Is System.Data.Odbc.OdbcDataReader Then
            Dim pi As PropertyInfo = reader.GetType().GetProperty("Command", BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.Instance)
            If pi Is Nothing Then Return False
            Dim command As System.Data.Odbc.OdbcCommand = CType(pi.GetValue(reader, Nothing), System.Data.Odbc.OdbcCommand)
            If command Is Nothing Then Return False

            Dim connectionString = command.Connection.ConnectionString
            ' ODBC readers count only when the connection string mentions PostgreSQL.
            If connectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) < 0 Then Return False

            commandText = command.CommandText
            If commandText IsNot Nothing AndAlso
                commandText.IndexOf("FETCH", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
                commandText.IndexOf(firstColumnName, StringComparison.OrdinalIgnoreCase) > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    'PgClient does currently not return the data from a refcursor: It returns the name of the refcursor.
    'In this case, the new command is return through newCommandText to get the actual data.
    'We have to make sure that:
    ' - the name of the only (first) column in the resultset is part of the commandText
    ' - the commandText does not contain the keyword FETCH
    Friend Shared Function IsReadRefcursor(ByVal reader As System.Data.IDataReader, ByRef newCommandText As String) As Boolean
        ' Only single-column results are checked, so ordinary multi-column results go straight to
        ' the processor.
        If reader.FieldCount <> 1 Then Return False

        If reader.GetType().FullName = "Npgsql.ForwardsOnlyDataReader" Then
            Dim fi As FieldInfo = reader.GetType().GetField("_command", BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.Instance)
            If fi Is Nothing Then Return False
            Dim command As Object = fi.GetValue(reader)
            If command Is Nothing Then Return False
            Dim commandText As String = CStr(CallByName(command, "CommandText", CallType.Get))
            ' Both reader types end in the private overload, which does the actual check and may
            ' consume the reader's rows.
            Return IsReadRefcursor(reader, commandText, newCommandText)

        ElseIf TypeOf reader Is System.Data.Odbc.OdbcDataReader Then
            Dim pi As PropertyInfo = reader.GetType().GetProperty("Command", BindingFlags.NonPublic Or BindingFlags.GetField Or BindingFlags.Instance)
            If pi Is Nothing Then Return False
            Dim command As System.Data.Odbc.OdbcCommand = CType(pi.GetValue(reader, Nothing), System.Data.Odbc.OdbcCommand)
            If command Is Nothing Then Return False

            Dim connectionString = command.Connection.ConnectionString
            If connectionString.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) < 0 Then Return False

            Dim commandText = command.CommandText
            Return IsReadRefcursor(reader, commandText, newCommandText)
        Else
            Return False
        End If
    End Function

    Private Shared Function IsReadRefcursor(ByVal reader As System.Data.IDataReader, ByVal commandText As String, ByRef newCommandText As String) As Boolean
        ' A command that already contains FETCH, or whose text does not contain the column name,
        ' is left alone, so a FETCH command is never rewritten again.
        If commandText Is Nothing OrElse commandText.IndexOf("FETCH", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            commandText.IndexOf(reader.GetName(0), StringComparison.OrdinalIgnoreCase) < 0 Then Return False

        Dim commandResult As Object = Nothing
        Dim rowCount As Integer = 0
        While reader.Read()
            rowCount += 1
            ' Reading stops at the second row, which is enough to tell that there is more than
            ' one.
            If rowCount > 1 Then Exit While
            If Not reader.IsDBNull(0) Then commandResult = reader(0)
        End While

        If rowCount = 1 AndAlso commandResult IsNot Nothing Then
            Dim refcursor As String = CStr(commandResult)
            'refcursor must start and end with < and >
            If Not refcursor.StartsWith("<", StringComparison.Ordinal) OrElse Not refcursor.EndsWith(">", StringComparison.Ordinal) OrElse refcursor.Length < 3 OrElse refcursor.Length > 63 OrElse refcursor(1) = "?"c Then
                'Return actual datareader
                newCommandText = commandText
                Return True
            End If
            'Re-issue command to get actual datareader
            newCommandText = "FETCH ALL FROM """ & refcursor & """"
            Return True
        Else
            'Return actual datareader
            newCommandText = commandText
            Return True
        End If
    End Function
End Class
