' Runs a command-line tool that reads the command line, validates it, and dispatches on its mode
' to web download, browser capture, text-to-CSV, HTML cleaning, file deletion, sleep or timestamp
' operations. Main builds a CommandLineParameters object, and CanContinue decides whether to
' proceed or only print errors or help. Before dispatching, Main pushes HTML cleaner settings and
' echo flags into shared properties of WebCmd, IeCmd, WebDataClient and HtmlCleaner, so these must
' be set before the mode's operation runs. The exit code reports the outcome: 1 after help, 2 for
' bad input or a deleted file, 3 for an exception.
Imports System.Configuration
Imports System.Reflection
Imports System.Text

Class gwebcmd

    ''' <summary>
    ''' Builds a new CSV formatter on each call by copying the separator, quoting, date and column
    ''' options from the parsed parameters.
    ''' </summary>
    Private Shared Function GetCsvFormatter(ByVal parameters As CommandLineParameters) As OutputCsvFormatter

        Return New OutputCsvFormatter() With {.Separator = parameters.Separator, .QuoteChar = parameters.QuoteChar, .EscapeChar = parameters.EscapeChar, .DateTimeFormat = parameters.DateTimeFormat, .NoHeaders = parameters.NoHeaders, .AddRowNum = parameters.AddRowNum, .Append = parameters.Append, .Add = parameters.Add, .RequiredColumns = parameters.RequiredColumns}

    End Function

    ''' <summary>
    ''' Does nothing unless HTML cleaning is on. For auto-corrected tags, cut tags, cut attributes
    ''' and cut IDs, a non-empty command-line value wins over the appSettings value. Single tags and
    ''' new-line tags come only from appSettings. Empty values leave the cleaner's existing settings
    ''' untouched.
    ''' </summary>
    Private Shared Sub LoadHtmlCleanerSettings(ByVal parameters As CommandLineParameters)
        If parameters.CleanHtml Then
            WebDataClient.CleanHtml = parameters.CleanHtml
            IeCmd.CleanHtml = parameters.CleanHtml
            Dim cFg As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            Dim singleTags As String = ConfigurationHelper.GetAppSettingsString(cFg, "SingleTags", Nothing)
            Dim autoCorrectedTags As String = ConfigurationHelper.GetAppSettingsString(cFg, "AutoCorrectedTags", Nothing)
            Dim newLineTags As String = ConfigurationHelper.GetAppSettingsString(cFg, "NewLineTags", Nothing)
            Dim cutTags As String = ConfigurationHelper.GetAppSettingsString(cFg, "CutTags", Nothing)
            Dim cutAttributes As String = ConfigurationHelper.GetAppSettingsString(cFg, "CutAttributes", Nothing)
            Dim cutIDs As String = ConfigurationHelper.GetAppSettingsString(cFg, "CutIDs", Nothing)
            ' Comments are cut if either the command-line option or the CutComments appSetting
            ' asks for it.
            HtmlCleaner.CutComments = parameters.CutComments OrElse ConfigurationHelper.GetAppSettingsBoolean(cFg, "CutComments", False)
            If Not String.IsNullOrEmpty(singleTags) Then HtmlCleaner.SetSingleTags(singleTags)
            If Not String.IsNullOrEmpty(newLineTags) Then HtmlCleaner.SetNewLineTags(newLineTags)
            If Not String.IsNullOrEmpty(parameters.AutoCorrectedTags) Then
                HtmlCleaner.SetAutoCorrectedTags(parameters.AutoCorrectedTags)
            ElseIf Not String.IsNullOrEmpty(autoCorrectedTags) Then
                HtmlCleaner.SetAutoCorrectedTags(autoCorrectedTags)
            End If
            If Not String.IsNullOrEmpty(parameters.CutTags) Then
                HtmlCleaner.SetCutTags(parameters.CutTags)
            ElseIf Not String.IsNullOrEmpty(cutTags) Then
                HtmlCleaner.SetCutTags(cutTags)
            End If
            If Not String.IsNullOrEmpty(parameters.CutAttributes) Then
                HtmlCleaner.SetCutAttributes(parameters.CutAttributes)
            ElseIf Not String.IsNullOrEmpty(cutAttributes) Then
                HtmlCleaner.SetCutAttributes(cutAttributes)
            End If
            If Not String.IsNullOrEmpty(parameters.CutIDs) Then
                HtmlCleaner.SetCutIDs(parameters.CutIDs)
            ElseIf Not String.IsNullOrEmpty(cutIDs) Then
                HtmlCleaner.SetCutIDs(cutIDs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the echo flags to both WebCmd and IeCmd, so either one sees the same flags whichever
    ''' mode runs.
    ''' </summary>
    Private Shared Sub SetSharedProperties(ByVal parameters As CommandLineParameters)
        WebCmd.EchoUrl = parameters.EchoUrl
        WebCmd.EchoInputFileName = parameters.EchoInputFileName
        WebCmd.EchoOutputFileName = parameters.EchoOutputFileName
        IeCmd.EchoUrl = parameters.EchoUrl
        IeCmd.EchoInputFileName = parameters.EchoInputFileName
        IeCmd.EchoOutputFileName = parameters.EchoOutputFileName
    End Sub

    ''' <summary>
    ''' Deletes each file matching the mask whose text contains "!doctype" or "&lt;html" in any
    ''' letter case, and sets exit code 2 when at least one file is deleted.
    ''' </summary>
    Friend Shared Sub DeleteIfHtml(ByVal fileMask As String)
        Dim files As List(Of String) = WebCmd.GetFileList(fileMask)
        For Each fileName As String In files
            Dim content As String = System.IO.File.ReadAllText(fileName, Encoding.Default)
            If content.IndexOf("!doctype", StringComparison.OrdinalIgnoreCase) >= 0 OrElse content.IndexOf("<html", StringComparison.OrdinalIgnoreCase) >= 0 Then
                System.IO.File.Delete(fileName)
                Environment.ExitCode = 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' A zero-length file is deleted without being read. A file under 100 bytes is read and deleted
    ''' if it is only whitespace. Files of 100 bytes or more are always kept, even if they hold only
    ''' whitespace.
    ''' </summary>
    Friend Shared Sub DeleteIfEmpty(ByVal fileMask As String)
        Dim files As List(Of String) = WebCmd.GetFileList(fileMask)
        For Each fileName As String In files
            Dim len As Long = New System.IO.FileInfo(fileName).Length
            If len = 0 OrElse (len < 100 AndAlso String.IsNullOrEmpty(System.IO.File.ReadAllText(fileName).Trim())) Then
                System.IO.File.Delete(fileName)
                Environment.ExitCode = 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns "major.minor" plus an edition suffix taken from the registered product code.
    ''' </summary>
    Private Shared Function GetVersion() As String
        Dim ver = Assembly.GetExecutingAssembly().GetName().Version
        Dim versionText As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor)
        Dim isExpressVer = ver.Major < 3
        ver = Nothing
        If DbRegRegistry.IsCodeOK Then
            Dim parsedCode As New PCode(DbRegRegistry.ProductCode)
            Select Case parsedCode.Product
                Case 155
                    versionText &= " Express Edition"
                Case 156
                    versionText &= " Enterprise Edition"
                Case 157
                    versionText &= " Personal Edition"
            End Select
        End If
        ' A short text means no edition was appended. For example, "3.0" (3 chars) becomes "3.0
        ' Free", while version 2.x becomes "2.x Express Edition".
        If versionText.Length < 10 Then versionText &= If(isExpressVer, " Express Edition", " Free")
        Return versionText
    End Function

    ''' <summary>
    ''' The help resource takes the version as format argument {0}. The method then waits for a key
    ''' press before returning.
    ''' </summary>
    Private Shared Sub ShowShortHelp()
        Console.WriteLine(My.Resources.HelpShort, GetVersion())
        Console.WriteLine()
        Console.WriteLine(My.Resources.PressAnyKeyToQuit)
        Console.ReadKey(True)
    End Sub

    Private Shared Sub ShowHelp()
        Console.WriteLine(My.Resources.Help, GetVersion())
        Console.WriteLine()
        Console.WriteLine(My.Resources.PressAnyKeyToQuit)
        Console.ReadKey(True)
    End Sub

    ''' <summary>
    ''' Searches the executable's folder for the help file that matches the app culture, and opens
    ''' it with no arguments.
    ''' </summary>
    Private Shared Sub ShowChmHelp()
        Dim helpFile As String = CommandLine.FindHelpFile(IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "gwebcmd", ConfigurationHelper.GetAppCulture())
        If String.IsNullOrEmpty(helpFile) Then
            Console.WriteLine("gwebcmd.chm not found")
        Else
            CommandLine.StartProcess(helpFile, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Prints every problem it finds and sets exit code 2. It returns True only when no error was
    ''' recorded and the mode is neither help nor unknown.
    ''' </summary>
    Private Shared Function CanContinue(ByVal parameters As CommandLineParameters) As Boolean
        If parameters.Count < parameters.MinParameterCount Then
            Console.WriteLine(My.Resources.NotEnoughParameters)
            Environment.ExitCode = 2
        ElseIf parameters.MaxParameterCount > 0 Then
            ' Reports each argument beyond the maximum with its one-based position. For example,
            ' with a maximum of 3 and a count of 5, positions 4 and 5 are reported, using
            ' parameters(3) and parameters(4).
            For ind As Integer = parameters.MaxParameterCount + 1 To parameters.Count
                Console.WriteLine(My.Resources.ParameterIsNotAllowed, ind, parameters(ind - 1))
                Environment.ExitCode = 2
            Next
        End If
        For Each opt As String In parameters.UnknownOptions
            ' "?" switches to help mode and ends the loop, so unknown options after it are not
            ' reported.
            If opt = "?" Then
                If parameters.Mode <> CommandLineParameters.Modes.Help Then
                    parameters.Mode = CommandLineParameters.Modes.Help
                End If
                Exit For
            Else
                Console.WriteLine(My.Resources.UnknownOption, opt)
                Environment.ExitCode = 2
            End If
        Next
        ' Any nonzero exit code set above converts to True here and stops the run.
        If Environment.ExitCode Then
            Return False
        ElseIf parameters.Count = 1 Then
            ShowShortHelp()
            Environment.ExitCode = 1
            Return False
        ElseIf parameters.Mode = CommandLineParameters.Modes.Help Then
            ' The first argument after the mode selects the compiled help file when it is "chm";
            ' otherwise the console help is shown.
            If String.Equals(parameters(2), "chm", StringComparison.OrdinalIgnoreCase) Then
                ShowChmHelp()
            Else
                ShowHelp()
            End If
            Environment.ExitCode = 1
            Return False
        ElseIf parameters.Mode = CommandLineParameters.Modes.Unknown Then
            Console.WriteLine(My.Resources.UnknownMode, parameters(1))
            Environment.ExitCode = 2
            Return False
        Else
            Return True
        End If
    End Function

    <STAThread>
    Public Shared Sub Main()
        Try
            ' The registry key depends on the assembly major version. From version 3 on,
            ' CopyRegInfo is also called with the 2.0 key.
            CommandLine.DeleteLogFile("gwebcmd.log")
            If Assembly.GetExecutingAssembly().GetName().Version.Major < 3 Then
                DbRegRegistry.ProductAndVersion = "gwebcmd\2.0"
            Else
                DbRegRegistry.ProductAndVersion = "gwebcmd\3.0"
                DbRegRegistry.CopyRegInfo("gwebcmd\2.0")
            End If
            Dim parameters As New CommandLineParameters(Environment.GetCommandLineArgs())
            If Not CanContinue(parameters) Then Return
            Select Case parameters.Mode
                Case CommandLineParameters.Modes.Sleep
                    ' Sleep takes the argument as whole milliseconds, parsed with the invariant
                    ' culture. A non-numeric value throws and ends with exit code 3.
                    System.Threading.Thread.Sleep(Integer.Parse(parameters(2), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture))
                    Return
                Case CommandLineParameters.Modes.PrintIeText
                    IeCmd.PrintIeText(parameters(2))
                    Return
            End Select
            ' Sleep and print modes have already returned, so cleaner settings load only for the
            ' modes below. Clean-HTML mode forces the flag so that LoadHtmlCleanerSettings reads
            ' the configuration.
            If parameters.Mode = CommandLineParameters.Modes.CleanHtml Then parameters.CleanHtml = True
            LoadHtmlCleanerSettings(parameters)
            SetSharedProperties(parameters)
            With parameters
                Select Case parameters.Mode
                    Case CommandLineParameters.Modes.TextToCSV
                        WebCmd.TextToCSV(.FileNameParameter(2), .InputEncoding, .FileNameParameter(3), .OutputEncoding, GetCsvFormatter(parameters), .ParserParameters)
                    Case CommandLineParameters.Modes.WebToText
                        WebCmd.WebToText(.Parameter(2), .PostData, .RequestParameters, .Pages, .NoLogon, .ReLogon, .Delay, .FileNameParameter(3), .OutputEncoding)
                    Case CommandLineParameters.Modes.WebToCSV
                        WebCmd.WebToCSV(.Parameter(2), .PostData, .RequestParameters, .Pages, .NoLogon, .ReLogon, .Delay, .DownloadedFileName, .CsvFileName, .OutputEncoding, GetCsvFormatter(parameters), .ParserParameters)
                    Case CommandLineParameters.Modes.IeToText
                        IeCmd.IeToText(.Parameter(2), .FileNameParameter(3), .OutputEncoding, .Actions, .Pages, .Wait, .Delay)
                    Case CommandLineParameters.Modes.IeToCSV
                        IeCmd.IeToCSV(.Parameter(2), .DownloadedFileName, .CsvFileName, .OutputEncoding, .Actions, .Pages, .Wait, .Delay, GetCsvFormatter(parameters), .ParserParameters)
                    Case CommandLineParameters.Modes.CleanHtml
                        ' CleanHtml and HtmlTables call the same routine and differ only in the
                        ' last flag.
                        WebCmd.CleanHtml(.FileNameParameter(2), .InputEncoding, .FileNameParameter(3), .OutputEncoding, False)
                    Case CommandLineParameters.Modes.DelIfHtml
                        DeleteIfHtml(.FileNameParameter(2))
                    Case CommandLineParameters.Modes.DelIfEmpty
                        DeleteIfEmpty(.FileNameParameter(2))
                    Case CommandLineParameters.Modes.HtmlTables
                        WebCmd.CleanHtml(.FileNameParameter(2), .InputEncoding, .FileNameParameter(3), .OutputEncoding, True)
                    Case CommandLineParameters.Modes.Stamp
                        Dim fmt As String = parameters(2)
                        ' Without a format argument, the timestamp is printed as digits for date
                        ' and time joined by a hyphen.
                        If String.IsNullOrEmpty(fmt) Then fmt = "yyyyMMdd-HHmmss"
                        Console.WriteLine(Now.ToString(fmt, Globalization.CultureInfo.InvariantCulture))
                End Select
            End With
        Catch ex As Exception
            ' Any exception ends with exit code 3 and prints only its message. The stack trace is
            ' printed as well when a debugger is attached.
            Environment.ExitCode = 3
            Console.WriteLine(ex.Message)
            If Diagnostics.Debugger.IsAttached Then Console.WriteLine(ex.StackTrace)
        Finally
            ' When a debugger is attached, the console stays open until Enter is pressed.
            If Diagnostics.Debugger.IsAttached Then Console.ReadLine()
        End Try
        ' The trace is flushed only when the Try block falls through or an exception is caught.
        ' The early returns above skip this line.
        Diagnostics.Trace.Flush()
    End Sub

End Class
