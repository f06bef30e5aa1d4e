' Resolves a connection name or a raw connection string into a provider and a usable connection
' string, loads the query either as literal text or from a file, and expands it with command
' values. PrepareCommand then writes this text out without running it, either as is or split into
' framed script commands, while ExecuteCommand runs it and streams rows into a text, CSV or HTML
' converter before writing the result. Both paths call ParseConnectionString first because it
' rewrites the connection string that later calls receive. Failures are reported on the console
' and through Environment.ExitCode, not by exceptions; an unrecognised connection is the only case
' that throws.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports gsqlcmd.ConfigurationHelper

''' <summary>
''' Static helper holder; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class SqlExec

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Passed to DbExecute as the informational-message callback, so server print output appears on
    ''' the console as it arrives.
    ''' </summary>
    Friend Shared Sub InfoMessageHandler(ByVal sender As Object, ByVal e As DbInfoMessageEventArgs)
        Console.WriteLine(e.Message)
    End Sub

    ''' <summary>
    ''' Gives the shared helper this tool's folder path to locate the per-user configuration file.
    ''' </summary>
    Friend Shared Function GetUserConfigurationFileName() As String
        Return ConfigurationHelper.GetUserConfigurationFileName("Galtario\gsqlcmd\")
    End Function

    ''' <summary>
    ''' Checks the local, user and application configuration files in that order and returns True
    ''' for the first one that both exists and contains the named entry, filling both ByRef outputs.
    ''' When nothing matches, the outputs are left untouched and the result is False. A
    ''' ConfigurationException in any file is printed and ends the whole search, so files after the
    ''' broken one are never checked.
    ''' </summary>
    Friend Shared Function FindConnectionString(ByVal name As String, ByRef providerName As String,
                                                ByRef connectionString As String) As Boolean
        Try
            Dim fileNames As String() = New String() {
                GetLocalConfigurationFileName(),
                GetUserConfigurationFileName(),
                GetConfigurationFileName()}
            For Each fileName In fileNames
                If File.Exists(fileName) Then
                    ' Mapping the file path lets an arbitrary file be opened as a configuration
                    ' file, not only the executable's own.
                    Dim connectionStringSection As ConnectionStringsSection =
                            ConfigurationManager.OpenMappedExeConfiguration(
                                New ExeConfigurationFileMap() With {.ExeConfigFilename = fileName},
                                ConfigurationUserLevel.None).ConnectionStrings
                    If connectionStringSection IsNot Nothing Then
                        Dim connectionStringSetting As ConnectionStringSettings =
                                connectionStringSection.ConnectionStrings(name)
                        If connectionStringSetting IsNot Nothing Then
                            providerName = connectionStringSetting.ProviderName
                            connectionString = connectionStringSetting.ConnectionString
                            Return True
                        End If
                    End If
                End If
            Next
        Catch ex As ConfigurationException
            Console.WriteLine(ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' On entry connectionString holds either a stored connection name or a raw string, and on exit
    ''' it holds the string to connect with. The name argument is passed by value, so it keeps the
    ''' original text even when the ByRef output is overwritten in the same call. Either a stored
    ''' match or a parsed raw string sets the provider.
    ''' </summary>
    Friend Shared Sub ParseConnectionString(ByRef connectionString As String, ByRef provider As DbProvider)
        Dim providerName As String = Nothing
        If FindConnectionString(connectionString, providerName, connectionString) Then
            provider = DbProviders.GetProvider(providerName, connectionString)
        Else
            ' A bare existing .sdf path is turned into a provider-prefixed string, for example
            ' C:\db\a.sdf becomes System.Data.SqlServerCe.4.0;Data Source=C:\db\a.sdf, so that
            ' provider detection can recognise it.
            If connectionString.EndsWith(".sdf", StringComparison.OrdinalIgnoreCase) AndAlso
               File.Exists(connectionString) Then
                connectionString = "System.Data.SqlServerCe.4.0;Data Source=" & connectionString
            End If
            provider = DbProviders.GetProvider(connectionString)
            ' An unrecognised server stops execution with an exception before any connection
            ' attempt.
            If provider.Server.ServerType = DbServerType.Unknown Then
                Throw New ArgumentException(
                    String.Format(CultureInfo.InvariantCulture, "Unknown connection: {0}", connectionString))
            ElseIf provider.ProviderClassType = DbProviderClassType.Net Then
                ' For .NET providers the text up to and including the first semicolon is removed,
                ' so System.Data.SqlServerCe.4.0;Data Source=a.sdf becomes Data Source=a.sdf. A
                ' string with no semicolon is left unchanged.
                Dim i As Integer = connectionString.IndexOf(";"c)
                If i >= 0 Then
                    connectionString = connectionString.Substring(i + 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the given file if it exists, then table-template.htm under Resources next to the
    ''' executable, and finally the embedded default template. An existing but empty file also falls
    ''' back to the embedded default.
    ''' </summary>
    Private Shared Function GetTemplate(ByVal templateFileName As String) As String
        If String.IsNullOrEmpty(templateFileName) OrElse Not File.Exists(templateFileName) Then
            templateFileName = HtmlTemplateFileName()
        End If
        Dim template As String = Nothing
        If Not String.IsNullOrEmpty(templateFileName) Then
            template = File.ReadAllText(templateFileName)
        End If
        If String.IsNullOrEmpty(template) Then
            template = My.Resources.table_template_default
        End If
        Return template
    End Function

    Private Shared Function HtmlTemplateFileName() As String
        ' The assembly CodeBase is a URI, so it is converted to a local path before taking its
        ' directory.
        Dim reference As New Uri([Assembly].GetExecutingAssembly().CodeBase)
        Dim templateFile As String = Path.GetDirectoryName(reference.LocalPath) & "\Resources\table-template.htm"
        If File.Exists(templateFile) Then
            Return templateFile
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Exit code 4 marks failure. Any message from the engine command is printed whether or not the
    ''' command succeeded.
    ''' </summary>
    Friend Shared Sub ExecuteSqlCeEngineCommand(ByVal providerName As String, ByVal connectionString As String,
                                                ByVal command As String)
        Dim message As String = Nothing
        If Not DbSqlCeHelper.ExecuteEngineCommand(providerName, connectionString, command, message) Then
            Environment.ExitCode = 4
        End If
        If Not String.IsNullOrEmpty(message) Then
            Console.WriteLine(message)
        End If
    End Sub

    Friend Shared Sub CreateSqlCeDatabase(ByVal providerName As String, ByVal fileName As String)
        Dim message As String = Nothing
        Dim connectionString As String = "Data Source=" & fileName
        If Not DbSqlCeHelper.CreateDatabase(providerName, connectionString, message) Then
            Environment.ExitCode = 4
            Console.WriteLine(message)
        ElseIf providerName.StartsWith("System.Data.SqlServerCe.", StringComparison.OrdinalIgnoreCase) Then
            Console.WriteLine(
                "SqlServerCe.{1} database {0} has been created.", fileName,
                providerName.Substring("System.Data.SqlServerCe.".Length))
        Else
            Console.WriteLine("Database {0} has been created.", fileName)
        End If
    End Sub

    ''' <summary>
    ''' Never executes anything: it writes the query after file loading and value expansion, or in
    ''' parse mode the script split into commands. An empty query writes nothing, and in parse mode
    ''' a script that yields no commands writes nothing.
    ''' </summary>
    Friend Shared Sub PrepareCommand(ByVal connectionString As String, ByVal query As String, ByVal fileName As String,
                                     ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding,
                                     ByVal parseMode As Boolean, ByVal formatter As OutputFormatter)
        If Not String.IsNullOrEmpty(query) Then
            Dim provider As DbProvider = Nothing
            ParseConnectionString(connectionString, provider)
            Try
                ' If the query text is an existing file path, its contents replace it. Any error
                ' while checking or reading the file is swallowed, so the text is then used
                ' literally as SQL.
                If Not String.IsNullOrEmpty(query) AndAlso query.IndexOfAny(Path.GetInvalidPathChars()) < 0 AndAlso
                   File.Exists(query) Then
                    query = CommandLine.ReadAllText(query, inputEncoding)
                End If
            Catch ex As Exception
            End Try

            ' Expansion needs provider.Server, which is why ParseConnectionString runs first.
            If formatter.CommandValues.Count > 0 Then
                query = DbQueryBuilderSqlCode.ExpandDbCodeQuery(provider.Server, query, formatter.CommandValues)
            End If
            If Not parseMode Then
                CommandLine.WriteAllText(fileName, query, outputEncoding)
            Else
                Dim commands As IList(Of DbExecuteCommand) = Nothing
                ' Oracle scripts are split without a batch terminator or print command. PostgreSQL
                ' and all other servers get the server's own terminator and print command.
                With provider.Server
                    Select Case .ServerType
                        Case DbServerType.Oracle
                            commands = DbSqlScriptParser.ParseOracleScriptToCommands(query)
                        Case DbServerType.PostgreSQL
                            commands = DbSqlScriptParser.ParsePostgreSqlScriptToCommands(
                                query, .ScriptBatchTerminator, .ScriptPrintCommand)
                        Case Else
                            commands = DbSqlScriptParser.ParseStandardScriptToCommands(
                                query, .ScriptBatchTerminator, .ScriptPrintCommand)
                    End Select
                End With
                If commands IsNot Nothing AndAlso commands.Count <> 0 Then
                    Dim sb As New StringBuilder()
                    For i As Integer = 0 To commands.Count - 1
                        ' Each command is framed by marker lines, and internal commands get
                        ' distinct markers so the two kinds can be told apart in the output.
                        If commands(i).IsInternal Then
                            sb.AppendLine("-- Internal Command Start")
                            sb.AppendLine(commands(i).CommandText)
                            sb.AppendLine("-- Internal Command End")
                        Else
                            sb.AppendLine("-- Command Start")
                            sb.AppendLine(commands(i).CommandText)
                            sb.AppendLine("-- Command End")
                        End If
                    Next
                    CommandLine.WriteAllText(fileName, sb.ToString(), outputEncoding)
                End If
            End If
        End If
    End Sub

    Friend Shared Sub ExecuteCommand(ByVal connectionString As String, ByVal query As String, ByVal fileName As String,
                                     ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding,
                                     ByVal formatter As OutputFormatter)
        Dim provider As DbProvider = Nothing
        ParseConnectionString(connectionString, provider)
        ' For SQL Server CE, a query equal to an engine command name in any letter case, for
        ' example compact, runs that engine operation and returns. This check happens before file
        ' loading, so a query file with such a name is never read.
        If provider.Server.ServerType = DbServerType.SqlServerCE Then
            Dim commands As String() = {
                "CreateDatabase", "Compact", "Repair", "Shrink", "Upgrade"}
            For Each cmd In commands
                If String.Equals(query, cmd, StringComparison.OrdinalIgnoreCase) Then
                    ExecuteSqlCeEngineCommand(provider.ProviderName, connectionString, cmd)
                    Return
                End If
            Next
        End If

        Try
            If Not String.IsNullOrEmpty(query) AndAlso query.IndexOfAny(Path.GetInvalidPathChars()) < 0 AndAlso
               File.Exists(query) Then
                query = CommandLine.ReadAllText(query, inputEncoding)
            End If
        Catch ex As Exception
        End Try

        If formatter.CommandValues.Count > 0 Then
            query = DbQueryBuilderSqlCode.ExpandDbCodeQuery(provider.Server, query, formatter.CommandValues)
        End If

        ' Output is later appended, so an existing file is deleted first. It is kept when
        ' appending, and also when it is the template file itself, which the HTM branch reads
        ' later.
        If File.Exists(fileName) AndAlso Not formatter.Append AndAlso
           Not String.Equals(fileName, formatter.Template) Then
            File.Delete(fileName)
        End If

        Dim converter As IDataReaderConverter
        Select Case formatter.OutputFormat
            Case OutputFormatter.DataFormat.Auto, OutputFormatter.DataFormat.TXT
                converter = New DataReaderToTxtConverter()
                With DirectCast(converter, DataReaderToTxtConverter)
                    ' AndAlso binds tighter than OrElse, so headers are skipped when requested or
                    ' when appending to an existing non-empty file. For example, appending to a
                    ' 120-byte file omits the header row so that it is not repeated.
                    .SkipHeaderOutput = formatter.SkipHeaders OrElse
                                        formatter.Append AndAlso File.Exists(fileName) AndAlso
                                        New FileInfo(fileName).Length > 0
                    .SkipRowNumber = Not formatter.AddRowNum
                    .DateTimeFormat = formatter.DateTimeFormat
                End With
            Case OutputFormatter.DataFormat.CSV
                converter = New DataReaderToCsvConverter()
                With DirectCast(converter, DataReaderToCsvConverter)
                    .SkipHeaderOutput = formatter.SkipHeaders OrElse
                                        formatter.Append AndAlso File.Exists(fileName) AndAlso
                                        New FileInfo(fileName).Length > 0
                    .SkipRowNumber = Not formatter.AddRowNum
                    .DateTimeFormat = formatter.DateTimeFormat
                    .DateFormat = formatter.DateFormat
                    .TimeFormat = formatter.TimeFormat
                    .Separator = formatter.OutputSeparator
                    .QuoteChar = formatter.QuoteChar
                    .EscapeChar = formatter.EscapeChar
                    ' The Add option is passed to ParseAddedData together with the converter's
                    ' AddHeader and AddData members.
                    formatter.ParseAddedData(formatter.Add, .AddHeader, .AddData)
                End With
            Case OutputFormatter.DataFormat.HTM
                converter = New DataReaderToXmlConverter()
                With DirectCast(converter, DataReaderToXmlConverter)
                    .DateTimeFormat = formatter.DateTimeFormat
                    .SkipRowNumber = Not formatter.AddRowNum
                End With
            ' An unsupported format sets exit code 2 and returns before any connection is made.
            Case Else
                Console.WriteLine("Unknown output format")
                Environment.ExitCode = 2
                Return
        End Select

        ' The converter's method is wrapped as an Action and passed, boxed as the Object context,
        ' to the generic reader processor. This is how rows reach the converter during DbExecute.
        Dim action As Action(Of IDataReader) = AddressOf converter.ConvertDataReader

        Dim encrypt As Boolean = False
        Dim trustServerCertificate As Boolean = True
        ' A value given on the command line is used when it is 0 or greater. Otherwise the app
        ' setting is used, or -1 if that is absent. These are shared settings on DbSqlConnect, so
        ' they carry over to any later calls.
        DbSqlConnect.ConnectionTimeout = If(formatter.ConnectionTimeout >= 0,
                                            formatter.ConnectionTimeout,
                                            ConfigurationHelper.GetAppSettingsInteger("ConnectionTimeout", -1))
        DbSqlConnect.CommandTimeout = If(formatter.CommandTimeout >= 0,
                                         formatter.CommandTimeout,
                                         ConfigurationHelper.GetAppSettingsInteger(
                                             "CommandTimeout", -1))
        DbSqlConnect.UseTransaction = Not formatter.NoTransaction
        If formatter.TraceEnabled Then
            DbSqlConnect.TraceSQL.Enabled = True
            ' A console listener is added only when no listener exists or only the default one
            ' does, so trace output is not duplicated when other listeners are already configured.
            If Trace.Listeners.Count = 0 OrElse
               Trace.Listeners.Count = 1 AndAlso TypeOf Trace.Listeners(0) Is DefaultTraceListener Then
                Trace.Listeners.Add(New ConsoleTraceListener())
            End If
        End If
        DbSqlConnect.DbExecute(provider, connectionString, query,
                               New DbDataReaderProcessor(Of Object)(AddressOf DbDataReaders.DbDataReaderByAction),
                               CObj(action),
                               Nothing, AddressOf InfoMessageHandler,
                               encrypt, trustServerCertificate)

        ' On failure nothing is written, but an output file deleted earlier stays deleted.
        If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.Ok Then
            Console.WriteLine("Execution error: {0}", DbLastExecuteStatus.LastMessage)
            Environment.ExitCode = 4
            Return
        End If

        Dim result As String = converter.Result
        Select Case formatter.OutputFormat
            Case OutputFormatter.DataFormat.Auto, OutputFormatter.DataFormat.TXT
                ' Text output is wrapped into the HTML template only when an existing template
                ' file is given. The template's charset is set to the output encoding first.
                If Not String.IsNullOrEmpty(formatter.Template) AndAlso
                   File.Exists(formatter.Template) Then
                    result = DataReaderToXmlConverter.MakeHtml(
                        DataReaderToXmlConverter.SetHtmlCharset(
                            CommandLine.ReadAllText(formatter.Template, outputEncoding), outputEncoding.WebName),
                        formatter.Title, formatter.PlaceHolder, result)
                End If
            ' CSV output is written exactly as the converter produced it.
            Case OutputFormatter.DataFormat.CSV
            Case OutputFormatter.DataFormat.HTM
                Dim template As String
                ' An existing output file at this point survived the earlier delete, because
                ' appending was on or it is the template file. Its contents become the template
                ' and the file is deleted, so the page is rebuilt rather than appended to.
                If Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName) Then
                    template = CommandLine.ReadAllText(fileName, outputEncoding)
                    File.Delete(fileName)
                ElseIf formatter.NoTemplate Then
                    template = Nothing
                Else
                    template = GetTemplate(formatter.Template)
                    template = DataReaderToXmlConverter.SetHtmlCharset(template, outputEncoding.WebName)
                End If
                result = DataReaderToXmlConverter.MakeHtml(template, formatter.Title, formatter.PlaceHolder, result)
            Case Else
                Return
        End Select
        ' Because any earlier file was deleted or consumed as a template, this append writes the
        ' whole file unless appending was requested.
        CommandLine.AppendAllText(fileName, result, outputEncoding)
    End Sub

End Class
