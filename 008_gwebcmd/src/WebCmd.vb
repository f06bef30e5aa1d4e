' Runs the command-line jobs: it fetches web pages or reads local text files and writes them as
' raw text, cleaned HTML or CSV. Each public entry point takes either a single URL or file
' pattern, or a task file named after a leading "@" whose rows supply URLs, file names and options
' for each item. Each item is handed to a loader that does the work for one item. Before requests,
' stored auth data and OAuth providers are loaded, and they are saved once the job ends. When
' logon is allowed and a request fails, a connection wizard form is shown and the request is
' retried once. Results are printed according to the Echo flags, and failures set
' Environment.ExitCode.
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms

Friend NotInheritable Class WebCmd

    ''' <summary>
    ''' Only shared members exist, so the constructor is private to block instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Because of the Conditional attribute, calls to this method are dropped unless the DEBUG
    ''' symbol is defined. It writes the client's collected debug text only when there is some.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintDebugTextToConsole(ByVal fileName As String, ByVal outputEncoding As System.Text.Encoding)
        If Not String.IsNullOrEmpty(WebDataClient.DebugText) Then
            CommandLine.WriteAllText(fileName, WebDataClient.DebugText, outputEncoding)
        End If
    End Sub

    ''' <summary>
    ''' The relative name resolves against the current working directory, so each working directory
    ''' keeps its own auth data.
    ''' </summary>
    Private Shared Function GetAuthDataFileName() As String
        Return System.IO.Path.GetFullPath("UserAuthData.txt")
    End Function

    ''' <summary>
    ''' The user provider file also resolves against the working directory. This is the only
    ''' provider file that SaveAuthData writes back.
    ''' </summary>
    Private Shared Function GetUserOAuthProviderFileName() As String
        Return System.IO.Path.GetFullPath("UserOAuthProviders.txt")
    End Function

    Private Shared Function GetAppOAuthProviderFileName() As String
        Return System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath) &
            "\AppOAuthProviders.txt"
    End Function

    ''' <summary>
    ''' Must run before any request so that credentials and providers are available. Providers are
    ''' loaded from the application file first and then from the user file, and the stored auth data
    ''' is loaded last.
    ''' </summary>
    Private Shared Sub LoadAuthData()
        WebAuthClient.LoadOAuthProvidersFromJsonFile(GetAppOAuthProviderFileName())
        WebAuthClient.LoadOAuthProvidersFromJsonFile(GetUserOAuthProviderFileName())
        WebAuthClient.LoadAuthDataFromFile(GetAuthDataFileName)

    End Sub

    ''' <summary>
    ''' Auth data is always written back. The user provider file is rewritten only when providers
    ''' changed, and the application provider file is never written here.
    ''' </summary>
    Private Shared Sub SaveAuthData()
        WebAuthClient.SaveAuthDataToFile(GetAuthDataFileName)

        If WebAuthClient.HasOAuthProviderChanges Then
            WebAuthClient.SaveOAuthProvidersToJsonFile(GetUserOAuthProviderFileName(), True)
        End If

    End Sub

    ''' <summary>
    ''' Splits the argument into a directory and a file-name pattern, and lets GetFiles expand
    ''' wildcards in the pattern without searching subfolders. For example, "data\*.htm" returns the
    ''' full paths of every .htm file directly inside data. When nothing matches, the list is empty.
    ''' </summary>
    Friend Shared Function GetFileList(ByVal fileName As String) As List(Of String)

        Dim dir = System.IO.Path.GetDirectoryName(fileName)
        ' A bare pattern such as "*.txt" has no directory part, so it is searched in the current
        ' directory.
        If String.IsNullOrEmpty(dir) Then
            dir = Environment.CurrentDirectory
        End If

        ' A missing directory is reported as an ArgumentException rather than as an empty list.
        If Not System.IO.Directory.Exists(dir) Then
            Throw New ArgumentException(String.Format(
                Globalization.CultureInfo.InvariantCulture,
                "Directory {0} not exists",
                dir))
        End If

        Dim di = New System.IO.DirectoryInfo(dir)

        Dim fileList = New List(Of String)

        For Each fi In di.GetFiles(System.IO.Path.GetFileName(fileName))
            fileList.Add(fi.FullName)
        Next

        Return fileList

    End Function

    ''' <summary>
    ''' Reads the "appCulture" setting. An empty value, or a name that CultureInfo does not know,
    ''' falls back to the current culture instead of failing.
    ''' </summary>
    Friend Shared Function GetAppCulture() As Globalization.CultureInfo
        Dim appCulture = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(appCulture) Then
            Return Globalization.CultureInfo.CurrentCulture
        End If
        Try
            Return Globalization.CultureInfo.GetCultureInfo(appCulture)
        Catch ex As Globalization.CultureNotFoundException
            Return Globalization.CultureInfo.CurrentCulture
        End Try
    End Function

    ''' <summary>
    ''' Shows the connection form modally with the failing URL already filled in, after loading help
    ''' and language files from the application folder. A WebException is shown in a message box and
    ''' reported as Abort. The Finally block disposes the form on every path. Callers retry the
    ''' request only when the result is OK.
    ''' </summary>
    Private Shared Function RunConnectionWizard(ByVal url As String) As DialogResult
        Dim frm As FormConnect = Nothing
        Try
            frm = New FormConnect()

            frm.ShowInTaskbar = True
            frm.ConnectionData.Url = url

            Dim uriBase = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            Dim appPath = System.IO.Path.GetDirectoryName(uriBase.LocalPath)

            Dim appCulture = GetAppCulture()
            AppHelp.Load(appPath, "gwebcmd", appCulture)

            ' Language files are looked up in the Languages subfolder of the application
            ' directory, using the "gwebcmd-" prefix and the chosen culture.
            LocalizationManager.Path = appPath & "\Languages"
            LocalizationManager.Load("gwebcmd-", appCulture)

            Application.EnableVisualStyles()

            Return frm.ShowDialog()

        Catch ex As Net.WebException
            MsgBox(ex.Message)
            Return DialogResult.Abort
        Finally
            If frm IsNot Nothing Then
                frm.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' These three flags choose which names the five-argument Echo prints for each processed item.
    ''' </summary>
    Public Shared Property EchoUrl As Boolean

    Public Shared Property EchoInputFileName As Boolean

    Public Shared Property EchoOutputFileName As Boolean

    ''' <summary>
    ''' Prints one console line of the form "name - status" and keeps it under 80 characters. When
    ''' status is Nothing, only the name is printed.
    ''' </summary>
    Private Shared Sub Echo(ByVal name As String, ByVal status As String)
        Dim suffix As String
        If status Is Nothing Then
            status = String.Empty
            suffix = String.Empty
        Else
            suffix = " - " & status
        End If
        ' For example, a 90-character name with status "ok" is too long. It is cut to 79 - 2 - 4 =
        ' 73 characters, followed by "... ok", for 79 characters in all.
        If name.Length + suffix.Length < 80 Then
            suffix = name & suffix
        Else
            If Not name.StartsWith("http", System.StringComparison.Ordinal) Then
                ' Math.Max stops a very long status from giving Substring a negative length. If
                ' the name is shorter than the computed cut, Substring throws.
                suffix = name.Substring(0, Math.Max(0, 79 - status.Length - 4)) & "... " & status
            Else
                Dim start = Math.Max(0, 79 - status.Length - 4)

                suffix = name.Substring(0, start) & "... " & status
            End If
        End If

        Console.WriteLine(suffix)

    End Sub

    ''' <summary>
    ''' Prints one line for each enabled flag that has a value, in the order URL, input file, output
    ''' file. File names are printed without their directory. errorObject is printed only when
    ''' nothing else was, so a failure still shows with all flags off.
    ''' </summary>
    Private Shared Sub Echo(ByVal url As String, ByVal inputFileName As String, ByVal outputFileName As String, ByVal errorObject As String, ByVal status As String)

        Dim logged As Boolean = False

        If EchoUrl AndAlso Not String.IsNullOrEmpty(url) Then
            logged = True
            Echo(url, status)
        End If

        If EchoInputFileName AndAlso Not String.IsNullOrEmpty(inputFileName) Then
            Dim fileName = System.IO.Path.GetFileName(inputFileName)
            logged = True
            Echo(fileName, status)
        End If

        If EchoOutputFileName AndAlso Not String.IsNullOrEmpty(outputFileName) Then
            Dim fileName = System.IO.Path.GetFileName(outputFileName)
            logged = True
            Echo(fileName, status)
        End If

        If Not logged AndAlso Not String.IsNullOrEmpty(errorObject) Then
            Try
                ' Only values with ':' or '\' after the first character are treated as paths and
                ' cut down to their last segment. Any exception from GetFileName leaves the value
                ' unchanged.
                If errorObject.IndexOfAny(New Char() {CChar(":"), "\"c}) > 0 Then
                    errorObject = System.IO.Path.GetFileName(errorObject)
                End If
            Catch ex As Exception
                ' Ignore PathTooLongException
            End Try
            Echo(errorObject, status)
        End If

    End Sub

#Region " Clean html "

    ''' <summary>
    ''' Expands the input pattern and, for each file, either reduces the HTML to its standard tables
    ''' or cleans the whole page, then writes it to an output name derived from the source name. An
    ''' exception for one file is printed, and the loop continues with the next file.
    ''' </summary>
    Friend Shared Sub CleanHtml(ByVal inputFileName As String, ByRef inputEncoding As System.Text.Encoding, ByVal outputFileName As String, ByVal outputEncoding As System.Text.Encoding, ByVal isTables As Boolean)

        Dim sourceFileNames As List(Of String) = GetFileList(inputFileName)

        For Each sourceFileName In sourceFileNames

            Dim html = CommandLine.ReadAllText(sourceFileName, inputEncoding)
            Dim currentOutputFileName = CommandLine.GetOutputFileName(sourceFileName, outputFileName)
            Try
                If isTables Then
                    html = HtmlTableParser.GetStandardHtmlTables(html)
                Else
                    html = HtmlCleaner.GetPageHtml(html)
                End If

                ' AppendAllText adds to an existing file, so the old output is deleted first to
                ' make the write a replacement.
                If System.IO.File.Exists(currentOutputFileName) Then
                    System.IO.File.Delete(currentOutputFileName)
                End If
                CommandLine.AppendAllText(currentOutputFileName, html, outputEncoding)

                ' On success only file names are passed, so nothing prints unless an Echo flag is
                ' set. On failure the source is passed as errorObject and always prints.
                Echo(Nothing, sourceFileName, currentOutputFileName, Nothing, Nothing)

            Catch ex As Exception
                Echo(Nothing, Nothing, Nothing, sourceFileName, "exception")
                Console.WriteLine(ex.Message)
            End Try

        Next

    End Sub

#End Region

#Region " Html to text "

    ''' <summary>
    ''' An empty URL does nothing. A plain URL is fetched directly. A value starting with "@" names
    ''' a task file, and each of its rows supplies a URL and, optionally, an output file name.
    ''' </summary>
    Friend Shared Sub WebToText(ByVal url As String,
                         ByVal postData As String,
                         ByVal parameters As HttpRequestParameters,
                         ByVal pages As Integer,
                         ByVal noLogon As Boolean, ByVal reLogon As Boolean,
                         ByVal delay As Integer,
                         ByVal fileName As String,
                         ByVal outputEncoding As System.Text.Encoding)

        If String.IsNullOrEmpty(url) Then
            Exit Sub
        End If

        LoadAuthData()

        ' Turning this off with noLogon affects every later request made through the shared
        ' client.
        WebDataClient.AutoLogon = Not noLogon

        ' Reading URL
        If Not url.StartsWith("@", System.StringComparison.Ordinal) Then

            LoadWebToText(url, postData, parameters, pages, noLogon, reLogon, delay, fileName, outputEncoding)

            SaveAuthData()

            Exit Sub
        End If

        ' CSV or TXT file with URL values
        Dim tf = New TaskFile(url.Substring(1), System.Text.Encoding.GetEncoding(65001))

        ' A task file without a URL column prints a message, sets exit code 3 and fetches nothing.
        Dim bcUrl As Integer
        If Not tf.Columns.TryGetValue("URL", bcUrl) Then
            Console.WriteLine(My.Resources.TaskFileMustHaveURL, tf.FileName)
            Environment.ExitCode = 3
            Exit Sub
        End If

        ' A missing column leaves the index at 0, and the "> 0" test treats that as absent. A
        ' file-name column at index 0 is therefore never used.
        Dim bcFileName As Integer
        tf.Columns.TryGetValue("filename", bcFileName)
        ' Keeps the command-line name, because fileName is overwritten row by row. Row names are
        ' used only when no name was given on the command line.
        Dim outputFileName2 = fileName

        For i2 = 0 To tf.RowCount - 1
            url = tf.StringValue(i2, bcUrl)
            If String.IsNullOrEmpty(outputFileName2) AndAlso bcFileName > 0 Then
                fileName = tf.StringValue(i2, bcFileName)
            End If

            ' The result is ignored, so a failing row does not stop later rows. The exit code it
            ' set stays in place after them.
            LoadWebToText(url, postData, parameters, pages, noLogon, reLogon, delay, fileName, outputEncoding)
        Next

        SaveAuthData()

    End Sub

    ''' <summary>
    ''' Fetches the URL and, when pages is above 1, follows next-page links found by a parser. Each
    ''' page is written to a file. Returns False at the first status other than OK or Created, and
    ''' returns True when no next URL remains or the next one was already fetched.
    ''' </summary>
    Private Shared Function LoadWebToText(ByVal url As String, ByVal postData As String, ByVal parameters As HttpRequestParameters, ByVal pages As Integer, ByVal noLogon As Boolean, ByVal reLogon As Boolean, ByVal delay As Integer, ByVal fileName As String, ByVal outputEncoding As System.Text.Encoding) As Boolean
        Dim currentUrl As String

        Dim nextUrl = url
        Dim counter = 0
        ' Remembers every fetched URL, so a next link that points back to an earlier page ends the
        ' loop instead of repeating.
        Dim urlHasbeen = New HashSet(Of String)
        Dim parserParameters = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The parser's default date limit is five years from now.
        parserParameters("MaxDate") = Now.AddYears(5)

        ' Without a valid registration code, at most 2 pages are fetched. With one, the product
        ' number decides: 156 sets no limit, 157 limits matching search URLs to 5 pages and
        ' narrows MaxDate, and any other number or an unreadable code keeps the limit of 2.
        If Not DbRegRegistry.IsCodeOK() Then

            If pages > 2 Then
                pages = 2
            End If

        Else

            Try
                Dim _cc = New PCode(DbRegRegistry.ProductCode)

                Select Case _cc.Product
                    Case 156
                    Case 157
                        ' IndexOf > 0 requires the text to appear after the first character, which
                        ' holds for any full URL containing it.
                        If url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0 AndAlso pages > 5 Then
                            pages = 5
                        End If
                        If pages > 1 Then
                            ' This gives the first day of the month four months ahead. For
                            ' example, on 15 March, AddMonths(4) gives 15 July, and AddDays(1 -
                            ' 15) gives 1 July.
                            parserParameters("MaxDate") = Now.AddMonths(4).AddDays(1 - Now.Day)
                        End If

                    Case Else
                        If pages > 2 Then
                            pages = 2
                        End If
                End Select

            Catch ex As Exception
                ' Incorrect product code
                If pages > 2 Then
                    pages = 2
                End If
            End Try

        End If

        Dim p As IParser = Nothing

        Do While Not String.IsNullOrEmpty(nextUrl) AndAlso Not urlHasbeen.Contains(nextUrl)

            currentUrl = nextUrl
            urlHasbeen.Add(currentUrl)
            Dim s As String = Nothing
            Dim actualUrl As String = Nothing
            Dim webStatus As Integer
            ' reLogon skips the first request and pretends it was Unauthorized, so the wizard
            ' opens before anything is fetched.
            If reLogon Then
                webStatus = Net.HttpStatusCode.Unauthorized
            Else
                webStatus = WebDataClient.GetWebText(currentUrl, postData, parameters, s, actualUrl)
            End If

            ' When logon is allowed, or reLogon is set, a 401 or 403 opens the wizard and the
            ' request is repeated once, but only if the user confirms. Otherwise the failing
            ' status passes on to the check below.
            If Not noLogon OrElse reLogon Then
                ' Statuses that are not members of HttpStatusCode skip the cast and the wizard.
                If System.Enum.IsDefined(GetType(Net.HttpStatusCode), webStatus) Then
                    Select Case CType(webStatus, Net.HttpStatusCode)
                        Case Net.HttpStatusCode.Forbidden,
                             Net.HttpStatusCode.Unauthorized

                            Dim dr = RunConnectionWizard(currentUrl)
                            If dr = DialogResult.OK Then
                                webStatus = WebDataClient.GetWebText(currentUrl, postData, parameters, s, actualUrl)
                            End If

                        Case Else


                    End Select
                End If

            End If

            ' The file at the base name is removed on every pass, before the status check, so a
            ' failed fetch leaves no old output under that name.
            If System.IO.File.Exists(fileName) Then
                Call System.IO.File.Delete(fileName)
            End If

            Dim success As Boolean = False
            If System.Enum.IsDefined(GetType(Net.HttpStatusCode), webStatus) Then
                Select Case CType(webStatus, Net.HttpStatusCode)
                    Case Net.HttpStatusCode.Created,
                         Net.HttpStatusCode.OK
                        success = True

                    Case Else
                End Select
            End If

            ' The exit code becomes the numeric status, and the URL is echoed with the error text.
            ' The loop stops here, and pages already written remain on disk.
            If Not success Then
                Environment.ExitCode = webStatus
                Echo(currentUrl, Nothing, fileName, currentUrl, WebDataClient.GetWebErrorMessage(webStatus))
                Return False
            End If

            ' The parser is chosen from the first page's content and reused for every later page.
            ' For example, with pages = 3, pages 1 and 2 look for a next URL and page 3 clears it.
            ' With pages <= 1, no parser is made and only one page is fetched.
            counter += 1
            If counter = 1 AndAlso pages > 1 Then
                p = WebDataLoad.GetParser(s, parserParameters)
                p.GetNextUrl(s, nextUrl)
            ElseIf counter < pages AndAlso pages > 1 Then
                p.GetNextUrl(s, nextUrl)
            Else
                nextUrl = Nothing
            End If

            ' The encoding is detected only when the caller gave none. Once set, the parameter
            ' keeps that value for later pages. A parser that is neither XML nor HTML leaves it
            ' Nothing.
            If outputEncoding Is Nothing Then
                If p Is Nothing Then
                    outputEncoding = WebDataLoad.DetectTextEncoding(s)
                ElseIf TypeOf p Is ParserXml Then
                    outputEncoding = WebDataLoad.DetectXmlEncoding(s)
                ElseIf TypeOf p Is ParserHTML Then
                    outputEncoding = WebDataLoad.DetectHtmlEncoding(s)
                End If
            End If

            ' On a single-page fetch no parser exists yet, so one is created here only to learn
            ' whether the text is HTML. A cleaning error is printed, and the raw text is kept.
            If WebDataLoad.CleanHtml Then
                If p Is Nothing Then
                    p = WebDataLoad.GetParser(s, Nothing)
                End If

                If TypeOf p Is ParserHTML Then
                    Try
                        s = HtmlCleaner.GetPageHtml(s)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                End If

            End If

            ' AndAlso binds tighter than OrElse. A numbered page file name is used when another
            ' page follows or this is not the first page, so a one-page result uses fileName as it
            ' is.
            CommandLine.WriteAllText(If(pages > 1 AndAlso Not String.IsNullOrEmpty(nextUrl) OrElse counter > 1,
                                        WebDataLoad.GetPageFileName(fileName, counter),
                                        fileName),
                                   s, outputEncoding)

            Echo(currentUrl, Nothing, fileName, Nothing, "ok")

            ' The delay is in milliseconds and also runs after the last page.
            If delay > 0 Then
                System.Threading.Thread.Sleep(delay)
            End If
        Loop

        Return True
    End Function

#End Region

#Region " Html to CSV "

    ''' <summary>
    ''' Works like WebToText, but each URL is downloaded to downloadFileName and then turned into
    ''' CSV by the formatter. Task-file rows can also supply an add value, a CSV name, a root path
    ''' and a page count.
    ''' </summary>
    Friend Shared Sub WebToCSV(ByVal url As String,
                         ByVal postData As String,
                         ByVal parameters As HttpRequestParameters,
                         ByVal pages As Integer,
                         ByVal noLogon As Boolean, ByVal reLogon As Boolean,
                         ByVal delay As Integer,
                         ByVal downloadFileName As String, ByVal csvFileName As String,
                         ByVal outputEncoding As System.Text.Encoding,
                         ByVal formatter As OutputCsvFormatter,
                         ByVal parserParameters As IDictionary(Of String, Object))

        If String.IsNullOrEmpty(url) Then
            Exit Sub
        End If

        LoadAuthData()

        WebDataClient.AutoLogon = Not noLogon

        ' Reading URL
        If Not url.StartsWith("@", System.StringComparison.Ordinal) Then

            ' The CSV name is derived from the download name and the CSV name given.
            Dim outputFileName As String = CommandLine.GetOutputFileName(downloadFileName, csvFileName)

            LoadWebToCSV(url, postData, parameters, pages, noLogon, reLogon, delay, downloadFileName, outputFileName, outputEncoding, formatter, parserParameters)

            SaveAuthData()

            Exit Sub
        End If

        ' CSV or TXT file with URL values
        Dim tf = New TaskFile(url.Substring(1), System.Text.Encoding.GetEncoding(65001))

        Dim bcUrl As Integer
        ' A task file without a URL column prints a message, sets exit code 3 and processes
        ' nothing.
        If Not tf.Columns.TryGetValue("URL", bcUrl) Then
            Console.WriteLine(My.Resources.TaskFileMustHaveURL, tf.FileName)
            Environment.ExitCode = 3
            Exit Sub
        End If
        ' Each optional column that is absent leaves its index at 0, which the "> 0" tests below
        ' treat as no column.
        Dim bcAdd As Integer
        tf.Columns.TryGetValue("add", bcAdd)
        Dim bcFileName As Integer
        tf.Columns.TryGetValue("filename", bcFileName)
        Dim bcCsvFileName As Integer
        tf.Columns.TryGetValue("csvfilename", bcCsvFileName)
        Dim bcRootPath As Integer
        tf.Columns.TryGetValue("rootpath", bcRootPath)
        Dim bcPages As Integer
        tf.Columns.TryGetValue("pages", bcPages)


        ' These copies hold the command-line values, because the originals are overwritten row by
        ' row. A row's value only fills a setting the command line left empty.
        Dim formatterAdd = If(formatter Is Nothing, Nothing, formatter.Add)
        Dim outputFileName2 = downloadFileName
        Dim csvFileName2 = csvFileName
        Dim pages2 = pages
        Dim rootPath As String = Nothing
        Dim rootPathObj As Object = Nothing
        ' A RootPath given before the loop wins over the task file's column.
        If parserParameters IsNot Nothing Then
            If parserParameters.TryGetValue("RootPath", rootPathObj) Then
                rootPath = CType(rootPathObj, String)
            End If
        End If

        For i2 = 0 To tf.RowCount - 1
            url = CStr(tf(i2, bcUrl))
            If formatter IsNot Nothing AndAlso String.IsNullOrEmpty(formatterAdd) AndAlso bcAdd > 0 Then
                formatter.Add = tf.StringValue(i2, bcAdd)
            End If

            If String.IsNullOrEmpty(outputFileName2) AndAlso bcFileName > 0 Then
                downloadFileName = tf.StringValue(i2, bcFileName)
            End If

            If String.IsNullOrEmpty(csvFileName2) AndAlso bcCsvFileName > 0 Then
                csvFileName = tf.StringValue(i2, bcCsvFileName)
            End If

            If String.IsNullOrEmpty(rootPath) AndAlso bcRootPath > 0 Then
                ' A row's root path is written into the shared dictionary, so it persists until a
                ' later row replaces it. This assignment needs parserParameters to be non-null.
                parserParameters("RootPath") = tf.StringValue(i2, bcRootPath)
            End If

            ' The page column is used only when the command line gave 0 pages. After a row sets a
            ' negative count, the "pages >= 0" test keeps later rows from changing it.
            If pages2 = 0 AndAlso pages >= 0 AndAlso bcPages > 0 Then
                pages = tf.IntegerValue(i2, bcPages)
            End If

            Dim outputFileName As String = CommandLine.GetOutputFileName(downloadFileName, csvFileName)
            Dim isFirstFile = LoadWebToCSV(url, postData, parameters, pages, noLogon, reLogon, delay, downloadFileName, outputFileName, outputEncoding, formatter, parserParameters)
            ' Once a row succeeds with a command-line download file name, or with a command-line CSV
            ' name that every row writes as it is, later rows append to the CSV instead of replacing
            ' it. Append is never reset within the loop.
            If isFirstFile AndAlso formatter IsNot Nothing AndAlso (Not String.IsNullOrEmpty(outputFileName2) OrElse (Not String.IsNullOrEmpty(csvFileName2) AndAlso String.Equals(outputFileName, csvFileName2))) Then
                formatter.Append = True
            End If
        Next

        SaveAuthData()

    End Sub


    ''' <summary>
    ''' Fetches the URL and has the client parse it into the two-dimensional args table, then prints
    ''' the table to the CSV file through the formatter. Returns False on a status other than OK, or
    ''' when the formatter finds no required columns. parserParameters and formatter must not be
    ''' null here.
    ''' </summary>
    Private Shared Function LoadWebToCSV(ByVal url As String,
                    ByVal postData As String,
                    ByVal parameters As HttpRequestParameters,
                    ByVal pages As Integer,
                    ByVal noLogon As Boolean, ByVal reLogon As Boolean,
                    ByVal delay As Integer,
                    ByVal downloadFileName As String, ByVal csvFileName As String,
                    ByVal outputEncoding As System.Text.Encoding,
                    ByVal formatter As OutputCsvFormatter,
                    ByVal parserParameters As IDictionary(Of String, Object)) As Boolean

        Dim args(0, 0) As Object

        LoadAuthData()

        ' MaxDate is written into the caller's dictionary, so it is reset on every call and is
        ' still visible after return.
        parserParameters("MaxDate") = Now.AddYears(5)

        ' Applies the same page limits as LoadWebToText, based on the registration code and
        ' product number.
        If Not DbRegRegistry.IsCodeOK() Then

            If pages > 2 Then
                pages = 2
            End If

        Else

            Try
                Dim _cc = New PCode(DbRegRegistry.ProductCode)

                Select Case _cc.Product
                    Case 156
                    Case 157
                        If url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0 AndAlso pages > 5 Then
                            pages = 5
                        End If
                        If pages > 1 Then
                            parserParameters("MaxDate") = Now.AddMonths(4).AddDays(1 - Now.Day)
                        End If

                    Case Else
                        If pages > 2 Then
                            pages = 2
                        End If
                End Select

            Catch ex As Exception
                If pages > 2 Then
                    pages = 2
                End If
            End Try

        End If

        Dim webStatus As Integer
        If reLogon Then
            webStatus = Net.HttpStatusCode.Unauthorized
        Else
            webStatus = WebDataClient.GetWebData(url, postData, parameters, pages, parserParameters, args, downloadFileName, outputEncoding)
        End If

        ' Unlike text mode, any status other than OK opens the wizard here when logon is allowed.
        If Not noLogon OrElse reLogon Then
            ' run connection wizard on error
            If webStatus <> Net.HttpStatusCode.OK Then
                Dim dr = RunConnectionWizard(url)
                If dr = DialogResult.OK Then
                    webStatus = WebDataClient.GetWebData(url, postData, parameters, pages, parserParameters, args, downloadFileName, outputEncoding)
                End If
            End If
        End If

        ' stop processing when error occurs
        If webStatus <> Net.HttpStatusCode.OK Then
            ' The error is printed directly, whatever the Echo flags say. Returning here leaves
            ' any existing CSV untouched.
            Environment.ExitCode = webStatus
            Console.WriteLine("{0} {1}", webStatus, WebDataClient.GetWebErrorMessage(webStatus))
            Return False
        End If

        ' While Append is False, each call replaces the CSV. Once a task loop sets Append, later
        ' rows add to the same file.
        If System.IO.File.Exists(csvFileName) AndAlso Not formatter.Append Then
            System.IO.File.Delete(csvFileName)
        End If

        ' A table without the required columns is reported, still waits for the delay and returns
        ' False without changing the exit code.
        If Not formatter.PrintCSV(args, downloadFileName, outputEncoding, csvFileName, outputEncoding) Then
            Echo(url, downloadFileName, csvFileName, downloadFileName, "no required columns")
            If delay > 0 Then
                System.Threading.Thread.Sleep(delay)
            End If
            Return False
        End If

        ' The first index of the table's second dimension is the header, so for example
        ' GetLength(1) = 11 is reported as "10 rows".
        Echo(url, downloadFileName, csvFileName, Nothing, String.Format(Globalization.CultureInfo.InvariantCulture, "{0} rows", args.GetLength(1) - 1))

        If delay > 0 Then
            System.Threading.Thread.Sleep(delay)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Converts local text files to CSV. A plain pattern is expanded with GetFileList. A name
    ''' starting with "@" is a task file whose FileName column lists the inputs, with optional add,
    ''' CSV name and root path columns.
    ''' </summary>
    Friend Shared Sub TextToCSV(ByVal textFileName As String, ByVal inputEncoding As System.Text.Encoding, ByVal csvFileName As String, ByVal outputEncoding As System.Text.Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object))
        If String.IsNullOrEmpty(textFileName) Then
            Exit Sub
        End If

        If Not textFileName.StartsWith("@", System.StringComparison.Ordinal) Then
            Dim fileList = GetFileList(textFileName)


            For Each fileName In fileList
                textFileName = fileName

                Dim text = CommandLine.ReadAllText(textFileName, inputEncoding)

                Dim outputFileName As String = CommandLine.GetOutputFileName(textFileName, csvFileName)
                TextToCSV(text, textFileName, inputEncoding, outputFileName, outputEncoding, formatter, parserParameters)

                ' When the derived output name equals the CSV name given, every file writes the
                ' same CSV. After the first file, later files are appended to it, whether or not
                ' that file succeeded.
                If String.Equals(csvFileName, outputFileName) Then
                    formatter.Append = True
                End If

            Next

            Exit Sub
        End If

        ' CSV or TXT file with file names
        Dim tf = New TaskFile(textFileName.Substring(1), System.Text.Encoding.GetEncoding(65001))

        Dim bcInputFileName As Integer
        ' A task file without a FileName column prints a message, sets exit code 3 and converts
        ' nothing.
        If Not tf.Columns.TryGetValue("FileName", bcInputFileName) Then
            Console.WriteLine(My.Resources.TaskFileMustHaveFileName, tf.FileName)
            Environment.ExitCode = 3
            Exit Sub
        End If
        Dim bcAdd As Integer
        tf.Columns.TryGetValue("add", bcAdd)
        tf.Columns.TryGetValue("filename", bcInputFileName)
        Dim bcCsvFileName As Integer
        tf.Columns.TryGetValue("csvfilename", bcCsvFileName)

        Dim bcRootPath As Integer
        tf.Columns.TryGetValue("rootpath", bcRootPath)

        Dim formatterAdd = If(formatter Is Nothing, Nothing, formatter.Add)
        Dim csvFileName2 = csvFileName
        Dim rootPath As String = Nothing
        Dim rootPathObj As Object = Nothing
        If parserParameters IsNot Nothing Then
            If parserParameters.TryGetValue("RootPath", rootPathObj) Then
                rootPath = CType(rootPathObj, String)
            End If
        End If


        ' Rows naming a file that does not exist are skipped without any message.
        For i2 = 0 To tf.RowCount - 1
            textFileName = tf.StringValue(i2, bcInputFileName)
            If Not System.IO.File.Exists(textFileName) Then
                Continue For
            End If

            If formatter IsNot Nothing AndAlso String.IsNullOrEmpty(formatterAdd) AndAlso bcAdd > 0 Then
                formatter.Add = tf.StringValue(i2, bcAdd)
            End If

            If String.IsNullOrEmpty(csvFileName2) AndAlso bcCsvFileName > 0 Then
                csvFileName = tf.StringValue(i2, bcCsvFileName)
            End If

            If String.IsNullOrEmpty(rootPath) AndAlso bcRootPath > 0 Then
                parserParameters("RootPath") = tf.StringValue(i2, bcRootPath)
            End If

            Dim text = CommandLine.ReadAllText(textFileName, inputEncoding)

            Dim outputFileName As String = CommandLine.GetOutputFileName(textFileName, csvFileName)
            Dim isAppend = TextToCSV(text, textFileName, inputEncoding, outputFileName, outputEncoding, formatter, parserParameters)
            ' Appending starts only after a successful conversion, and only when the CSV name came
            ' from the command line.
            If isAppend AndAlso formatter IsNot Nothing AndAlso Not String.IsNullOrEmpty(csvFileName2) Then
                formatter.Append = True
            End If
        Next

    End Sub

    ''' <summary>
    ''' Parses the text into the args table through the client, then prints it to the output file.
    ''' Returns True only when the table was written, which lets callers decide when to switch to
    ''' appending.
    ''' </summary>
    Friend Shared Function TextToCSV(ByVal text As String, ByVal textFileName As String, ByVal inputEncoding As System.Text.Encoding, ByVal outputFileName As String, ByVal outputEncoding As System.Text.Encoding, ByVal formatter As OutputCsvFormatter, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
        Dim args(0, 0) As Object
        ' The 1-by-1 table starts with "No data" in its only cell.
        args(0, 0) = "No data"

        Dim webStatus As Integer
        Try
            ' A WebException from parsing is echoed against the input file. The method then
            ' returns without deleting or writing the output.
            webStatus = WebDataClient.GetTextData(text, parserParameters, args)
        Catch ex As Net.WebException
            Echo(Nothing, textFileName, outputFileName, textFileName, ex.Message)
            Return False
        End Try


        ' The old output is removed unless appending, and before the status check, so a failed
        ' parse still removes it.
        If System.IO.File.Exists(outputFileName) AndAlso Not formatter.Append Then
            System.IO.File.Delete(outputFileName)
        End If

        ' stop processing when error occurs
        If webStatus <> Net.HttpStatusCode.OK Then
            ' A status other than OK sets the exit code and is echoed with its error text for this
            ' input file.
            Environment.ExitCode = webStatus
            Echo(Nothing, textFileName, outputFileName, textFileName, WebDataClient.GetWebErrorMessage(webStatus))
            Return False
        End If

        ' check if text file has field RowNum
        formatter.HasRowNumber = ParserCsv.HasRowNum(text)

        ' A table without the required columns is echoed as such, and the method returns False
        ' without setting an exit code.
        If Not formatter.PrintCSV(args, textFileName, inputEncoding, outputFileName, outputEncoding) Then
            Echo(Nothing, textFileName, outputFileName, textFileName, "no required columns")
            Return False
        End If

        ' The reported count leaves out the header row at index 0 of the second dimension.
        Echo(Nothing, textFileName, outputFileName, Nothing, String.Format(Globalization.CultureInfo.InvariantCulture, "{0} rows", args.GetLength(1) - 1))

        Return True
    End Function

#End Region

End Class
