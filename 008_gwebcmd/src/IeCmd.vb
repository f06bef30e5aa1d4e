' Drives Internet Explorer through late-bound COM to load pages, optionally fill fields or send
' keys, save the HTML and pass it to a CSV formatter, following next-page links. IeToCSV is the
' entry point: a plain URL goes straight to LoadUrl, while a URL prefixed with @ names a task file
' whose rows each supply a URL and optional per-row settings. LoadUrl calls OpenPage for each
' page; OpenPage snapshots the open shell-window URLs, navigates, and uses WaitPage to find the
' tab that now shows the page. The HTML is not read in-process: GetIeText starts this same
' executable with the PrintIeText argument and captures what that child prints. One IE object and
' one tab are passed ByRef across pages and rows and are quit once at the end.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Globalization

''' <summary>
''' Holds only shared members; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class IeCmd
    Public Shared Property EchoUrl As Boolean
    Public Shared Property EchoInputFileName As Boolean
    Public Shared Property EchoOutputFileName As Boolean
    Public Shared Property CleanHtml As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Clears the set, then fills it with every shell window's current URL; a window whose
    ''' LocationURL cannot be read is skipped, and duplicate URLs collapse into one entry.
    ''' </summary>
    Friend Shared Sub GetOpenedUrls(urls As HashSet(Of String))
        urls.Clear()
        For Each ie In CreateObject("Shell.Application").Windows
            Try
                urls.Add(ie.LocationURL)
            Catch ex As Exception
            End Try
        Next
    End Sub

    Private Shared Function GetUrlIeTab(urls As HashSet(Of String), ByRef ie As Object, ByRef url As String) As Boolean
        If String.IsNullOrEmpty(url) Then
            Return False
        End If

        Dim found As Boolean = False
        Dim url2 As String = url & "/"
        For Each ieTab In CreateObject("Shell.Application").Windows
            Try
                If ieTab.LocationURL = url OrElse ieTab.LocationURL = url2 Then
                    found = True
                    ie = ieTab
                End If
            Catch ex As Exception
            End Try
        Next
        If Not found Then
            Return False
        End If

        ' After a match, every open URL is recorded so that the later new-tab search in WaitPage
        ' does not treat these as new.
        For Each openedTab In CreateObject("Shell.Application").Windows
            Try
                urls.Add(openedTab.LocationURL)
            Catch ex As Exception
            End Try
        Next
        Return found
    End Function

    ''' <summary>
    ''' Looks for a window whose URL is not in the known set, which covers a page that redirected to
    ''' a different address. Every unseen URL is added to the set, but only the first one becomes
    ''' the result, and url is replaced with it.
    ''' </summary>
    Private Shared Function GetNewIeTab(urls As HashSet(Of String), ByRef ie As Object, ByRef url As String) As Boolean
        Dim found As Boolean = False
        For Each ieTab In CreateObject("Shell.Application").Windows
            Try
                Dim newUrl As String = ieTab.LocationURL
                If Not String.IsNullOrEmpty(newUrl) AndAlso Not urls.Contains(newUrl) Then
                    urls.Add(newUrl)
                    If Not found Then
                        found = True
                        ie = ieTab
                        url = newUrl
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return found
    End Function

    ''' <summary>
    ''' Tries the GetObject moniker first and falls back to CreateObject; an error from the moniker
    ''' is swallowed so the fallback can run, and an exception is thrown only if both yield nothing.
    ''' </summary>
    Private Shared Function GetIE() As Object
        Dim ie As Object = Nothing
        Try
            ie = GetObject("new:{D5E8041D-920F-45e9-B8FB-B1DEB82C6E5E}")
        Catch ex As Exception
        End Try
        If ie Is Nothing Then
            ie = CreateObject("InternetExplorer.Application")
        End If
        If ie Is Nothing Then
            Throw New Exception(My.Resources.IeIsNothing)
        End If
        Return ie
    End Function

    ''' <summary>
    ''' Saves pages without CSV output: the formatter and CSV file name are Nothing, and the parser
    ''' parameter dictionary starts empty and case-insensitive.
    ''' </summary>
    Friend Shared Sub IeToText(url As String, fileName As String, outputEncoding As Encoding, actions As String, pages As Integer,
                    wait As Integer, delay As Integer)
        Dim parserParameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        IeToCSV(url, fileName, Nothing, outputEncoding, actions, pages, wait, delay, Nothing, parserParameters)
    End Sub

    ''' <summary>
    ''' Returns at once on an empty URL. When a load fails, ExitCode is set to 3, and in task-file
    ''' mode processing continues with the remaining rows.
    ''' </summary>
    Friend Shared Sub IeToCSV(url As String, downloadFileName As String, csvFileName As String, outputEncoding As Encoding,
                    actions As String, pages As Integer, wait As Integer, delay As Integer, formatter As OutputCsvFormatter,
                    parserParameters As IDictionary(Of String, Object))
        If String.IsNullOrEmpty(url) Then
            Return
        End If

        Dim ieObj As Object = Nothing
        Dim ieTab As Object = Nothing
        ' A wait of 0 becomes 1000 ms, which WaitPage then spends mostly sleeping before it polls.
        If wait = 0 Then
            wait = 1000
        End If
        Try
            If Not url.StartsWith("@", StringComparison.Ordinal) Then
                If Not LoadUrl(url, downloadFileName, csvFileName, outputEncoding, actions, pages, wait, delay, formatter, parserParameters, ieObj, ieTab) Then
                    Environment.ExitCode = 3 'Fail to download page
                End If
                Return
            End If

            ' Everything after the @ is the task file path, read as code page 65001; the URL
            ' column is required.
            Dim taskFile As New TaskFile(url.Substring(1), Encoding.GetEncoding(65001))
            Dim urlIndex As Integer
            If Not taskFile.Columns.TryGetValue("URL", urlIndex) Then
                Console.WriteLine(My.Resources.TaskFileMustHaveURL, taskFile.FileName)
                Environment.ExitCode = 3 'Bad parameters
                Return
            End If
            Dim addIndex As Integer
            ' A missing optional column leaves its index at 0, and the row loop uses a column only
            ' when its index is above 0, so an optional column in position 0 is also ignored.
            taskFile.Columns.TryGetValue("add", addIndex)
            Dim actionsIndex As Integer
            taskFile.Columns.TryGetValue("actions", actionsIndex)
            Dim filenameIndex As Integer
            taskFile.Columns.TryGetValue("filename", filenameIndex)
            Dim csvFilenameIndex As Integer
            taskFile.Columns.TryGetValue("csvFilename", csvFilenameIndex)
            Dim rootPathIndex As Integer
            taskFile.Columns.TryGetValue("rootpath", rootPathIndex)
            Dim pagesIndex As Integer
            taskFile.Columns.TryGetValue("pages", pagesIndex)
            ' The save values keep the caller's original arguments, because the working variables
            ' are overwritten per row; emptiness is always tested on the saved values, so a row's
            ' value never blocks the next row from using its own.
            Dim formatterAdd As String = If(formatter Is Nothing, Nothing, formatter.Add)
            Dim saveFormatterAppend As Boolean = formatter Is Nothing OrElse formatter.Append
            Dim saveActions As String = actions
            Dim saveFileName As String = downloadFileName
            Dim saveCsvFileName As String = csvFileName
            Dim savePages As Integer = pages
            Dim rootPathValue As String = Nothing
            Dim rootPathObj As Object = Nothing
            If parserParameters IsNot Nothing AndAlso parserParameters.TryGetValue("RootPath", rootPathObj) Then
                rootPathValue = CStr(rootPathObj)
            End If
            ' For each row, a value given by the caller wins, and a task-file column fills it only
            ' when the caller left it empty. RootPath is written into parserParameters only when
            ' the caller supplied none.
            For rowIndex As Integer = 0 To taskFile.RowCount - 1
                url = taskFile.StringValue(rowIndex, urlIndex)
                If formatter IsNot Nothing AndAlso String.IsNullOrEmpty(formatterAdd) AndAlso addIndex > 0 Then
                    formatter.Add = taskFile.StringValue(rowIndex, addIndex)
                End If
                If String.IsNullOrEmpty(saveActions) AndAlso actionsIndex > 0 Then
                    actions = taskFile.StringValue(rowIndex, actionsIndex)
                End If
                If String.IsNullOrEmpty(saveFileName) AndAlso filenameIndex > 0 Then
                    downloadFileName = taskFile.StringValue(rowIndex, filenameIndex)
                End If
                If String.IsNullOrEmpty(saveCsvFileName) AndAlso csvFilenameIndex > 0 Then
                    csvFileName = taskFile.StringValue(rowIndex, csvFilenameIndex)
                End If
                If String.IsNullOrEmpty(rootPathValue) AndAlso rootPathIndex > 0 Then
                    parserParameters("RootPath") = taskFile.StringValue(rowIndex, rootPathIndex)
                End If
                ' With no page count from the caller, each row uses its pages column, or 1 when
                ' that column is absent.
                If savePages = 0 AndAlso pages >= 0 Then
                    pages = If(pagesIndex > 0, taskFile.IntegerValue(rowIndex, pagesIndex), 1)
                End If
                If Not LoadUrl(url, downloadFileName, csvFileName, outputEncoding, actions, pages, wait, delay, formatter, parserParameters, ieObj, ieTab) Then
                    Environment.ExitCode = 3 'Fail to download page
                End If
                ' With one caller-given CSV file, every later row appends to it. Otherwise Append
                ' is restored, so each row's own CSV file starts in the caller's original mode.
                If formatter IsNot Nothing Then
                    If Not String.IsNullOrEmpty(saveCsvFileName) Then
                        formatter.Append = True
                    Else
                        formatter.Append = saveFormatterAppend
                    End If
                End If
            Next
        Finally
            ' The tab is quit when one was found; otherwise the IE object is quit. This runs even
            ' after an exception or an early Return.
            If ieTab IsNot Nothing Then
                ieTab.Quit()
            ElseIf ieObj IsNot Nothing Then
                ieObj.Quit()
            End If
            ieTab = Nothing
            ieObj = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when a page cannot be opened. With pages 0 or less, the loop does not run
    ''' and True is returned. The page and delay limits below apply to this call only, since pages
    ''' and delay are passed ByVal.
    ''' </summary>
    Private Shared Function LoadUrl(url As String, downloadFileName As String, csvFileName As String, outputEncoding As Encoding,
            actions As String, pages As Integer, wait As Integer, delay As Integer, formatter As OutputCsvFormatter,
            parserParameters As IDictionary(Of String, Object), ByRef ie As Object, ByRef ieTab As Object) As Boolean
        Dim urlsVisited As New HashSet(Of String)

        ' The default MaxDate is five years ahead; only the Case 157 branch narrows it.
        parserParameters("MaxDate") = Now.AddYears(5)
        ' When the check fails, when the product code is not 156 or 157, or when reading it
        ' throws, pages is capped at 2 and the delay between pages is forced to 30 seconds.
        If Not DbRegRegistry.IsCodeOK() Then
            If pages > 2 Then
                pages = 2
            End If
            delay = 30000
        Else
            Try
                Select Case (New PCode(DbRegRegistry.ProductCode)).Product
                    Case 156
                    Case 157
                        Dim setMaxDate As Boolean = False
                        ' For Case 157, pages is capped at 5 when the GoogleWebSearch parameter is
                        ' True, or else when the URL contains the search-path literal after its
                        ' first character.
                        If parserParameters IsNot Nothing AndAlso parserParameters.TryGetValue("GoogleWebSearch", setMaxDate) AndAlso setMaxDate Then
                            If pages > 5 Then
                                pages = 5
                            End If
                        Else
                            If url.IndexOf("google.com/search?", StringComparison.OrdinalIgnoreCase) > 0 AndAlso pages > 5 Then
                                pages = 5
                            End If
                        End If
                        If pages > 1 Then
                            ' For multi-page runs, MaxDate moves four months ahead and then back
                            ' by the day of the month less one; from day 17 it steps back 16 days
                            ' to day 1.
                            parserParameters("MaxDate") = Now.AddMonths(4).AddDays(1 - Now.Day)
                        End If
                    Case Else
                        If pages > 2 Then
                            pages = 2
                        End If
                        delay = 30000
                End Select
            Catch ex As Exception
                If pages > 2 Then
                    pages = 2
                End If
                delay = 30000
            End Try
        End If

        For pageNumber As Integer = 1 To pages
            Dim text As String = Nothing
            If Not OpenPage(ie, ieTab, url, text, wait) Then
                Console.WriteLine(My.Resources.NotFound, url.Substring(0, If(url.Length > 50, 50, url.Length)))
                Return False
            End If
            ' Actions run only on the first page. Their Boolean result is ignored, but they can
            ' replace url and text through ByRef.
            If pageNumber = 1 Then
                ExecuteActions(ieTab, url, text, wait, actions)
            End If

            If Not String.IsNullOrEmpty(downloadFileName) Then
                ' With more than one page, each file gets a two-digit page suffix through
                ' GetPageFileName; a single page uses the name as given. Any existing file is
                ' deleted first.
                Dim fn As String = If(pages > 1, GetPageFileName(downloadFileName, pageNumber), downloadFileName)
                If File.Exists(fn) Then
                    File.Delete(fn)
                End If
                Try
                    ' If cleaning throws, the message is printed and the raw HTML is written
                    ' instead.
                    text = HtmlCleaner.GetPageHtml(text)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
                CommandLine.WriteAllText(fn, text, outputEncoding)
            End If
            If formatter IsNot Nothing Then
                ' Append is set after the first page so later pages add to the same CSV output
                ' rather than replacing it.
                WebCmd.TextToCSV(text, downloadFileName, outputEncoding, csvFileName, outputEncoding, formatter, parserParameters)
                formatter.Append = True
            End If
            ' The next link is searched only when more pages are asked for.
            If pageNumber = pages Then Exit For
            Dim nextUrl As String = Nothing
            HtmlNextPage.GetNextLink(text, url, nextUrl)
            ' Only next links are recorded as visited, and a repeated or missing link ends the
            ' run, so a page loop cannot go on forever.
            If String.IsNullOrEmpty(nextUrl) OrElse urlsVisited.Contains(nextUrl) Then
                Exit For
            End If
            urlsVisited.Add(nextUrl)
            url = nextUrl
            If delay > 0 Then
                Thread.Sleep(delay)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sleeps wait minus 100 ms, then polls every 100 ms. Polls 0 to 4 look for the requested URL,
    ''' and polls 5 to 19 accept any newly appeared URL. On poll 20 it gives up and returns False.
    ''' For wait 1000, that is 900 ms plus up to about 2.1 s before failing.
    ''' </summary>
    Private Shared Function WaitPage(urls As HashSet(Of String), ByRef ieTab As Object, ByRef url As String, wait As Integer) As Boolean
        If wait > 100 Then
            Thread.Sleep(wait - 100)
        End If
        For i As Integer = 0 To 20
            Thread.Sleep(100)
            If i < 5 Then
                If Not GetUrlIeTab(urls, ieTab, url) Then
                    Continue For
                End If
            ElseIf i < 20 Then
                If Not GetNewIeTab(urls, ieTab, url) Then
                    Continue For
                End If
            Else
                Return False
            End If
            Exit For
        Next
        Return True
    End Function

    Private Shared Function OpenPage(ByRef ie As Object, ByRef ieTab As Object, ByRef url As String, ByRef text As String, wait As Integer) As Boolean
        ' Snapshotting the URLs before navigation lets WaitPage tell which tab is new.
        Dim urls As New HashSet(Of String)
        GetOpenedUrls(urls)

        ' Without both an IE object and a tab, any old object is quit and a fresh one is created
        ' and shown. Otherwise the existing tab is reused with Navigate2 and a flag value.
        If ie Is Nothing OrElse ieTab Is Nothing Then
            If ie IsNot Nothing Then
                ie.Quit()
            End If
            ie = GetIE()
            ie.Navigate2(url)
            ie.Visible = True
        Else
            ieTab.Navigate2(url, &H4000)
        End If
        If Not WaitPage(urls, ieTab, url, wait) Then
            Return False
        End If

        Try
            ' url may have been replaced by WaitPage with the address actually found, so the text
            ' is fetched from that address.
            GetIeText(url, text)
        Catch ex As Exception
            Console.WriteLine("Open page:" & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Actions are separated by semicolons. An action of the form {…} longer than 3 characters is
    ''' sent as keystrokes. An action of the form id=value sets that element's Value. Anything else
    ''' is ignored, including text that starts with "=". Any exception prints a message and returns
    ''' False.
    ''' </summary>
    Friend Shared Function ExecuteActions(ByRef ieTab As Object, ByRef url As String, ByRef text As String,
                        wait As Integer, actions As String) As Boolean
        If String.IsNullOrEmpty(actions) Then
            Return True
        End If

        Try
            Dim actionList As String() = actions.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim urls As HashSet(Of String) = New HashSet(Of String)
            GetOpenedUrls(urls)

            Dim i As Integer = 0
            For Each action As String In actionList
                i += 1
                If action.Length > 3 AndAlso action.StartsWith("{", StringComparison.Ordinal) AndAlso action.EndsWith("}", StringComparison.Ordinal) Then
                    My.Computer.Keyboard.SendKeys(action, True)
                    ' Only an {Enter} that is not the last action waits for at least 1 second. A
                    ' final {Enter} relies on WaitPage below instead.
                    If String.Equals(action, "{Enter}", StringComparison.OrdinalIgnoreCase) AndAlso i < actionList.Length Then
                        Thread.Sleep(If(wait <= 1000, 1000, wait)) 'Wait for page loading
                    End If
                ElseIf action.IndexOf("="c) > 0 Then
                    ' The split is limited to two parts, so "q=a=b" sets element q to "a=b".
                    Dim elem() = action.Split(New Char() {"="c}, 2)
                    Dim obj As Object = ieTab.document.getElementById(elem(0))
                    If obj IsNot Nothing AndAlso Not TypeOf obj Is DBNull Then
                        obj.Value = elem(1)
                    End If
                End If

            Next

            ' The open-URL snapshot was taken before the keys were sent, so a page opened by them
            ' can be found as a new tab.
            If Not WaitPage(urls, ieTab, url, wait) Then
                Return False
            End If

            GetIeText(url, text)
            Return True
        Catch ex As Exception
            Console.WriteLine("Execute Actions:" & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the name unchanged when it is empty. D2 pads to at least two digits, so page 123
    ''' gives "-123".
    ''' </summary>
    Private Shared Function GetPageFileName(fileName As String, pageNumber As Integer) As String
        If String.IsNullOrEmpty(fileName) Then
            Return fileName
        End If
        Dim pos As Integer = fileName.LastIndexOf("."c)
        ' With no dot in the name, or a dot only before the last backslash, the number is
        ' appended. For example, "dir.v1\out" becomes "dir.v1\out-03", and "out.html" becomes
        ' "out-03.html".
        If pos < 0 OrElse pos < fileName.LastIndexOf("\"c) Then
            Return String.Format(CultureInfo.InvariantCulture, "{0}-{1:D2}", fileName, pageNumber)
        End If
        Return fileName.Insert(pos, String.Format(CultureInfo.InvariantCulture, "-{0:D2}", pageNumber))
    End Function

    ''' <summary>
    ''' Runs in the child process that GetIeText starts. It prints the outerHTML of the first window
    ''' matching the URL, allowing a trailing slash. Before printing, it polls Busy every 100 ms,
    ''' about 101 times at most (around 10 s).
    ''' </summary>
    Friend Shared Sub PrintIeText(url As String)
        If String.IsNullOrEmpty(url) Then
            Return
        End If
        Dim url2 As String = url & "/"
        For Each ieTab In CreateObject("Shell.Application").Windows
            Try
                If ieTab.LocationURL = url OrElse ieTab.LocationURL = url2 Then
                    Try
                        Dim i As Integer = 0
                        Do
                            i += 1
                            Threading.Thread.Sleep(100)
                        Loop While i <= 100 AndAlso CBool(ieTab.Busy)
                    Catch ex As Exception
                    End Try
                    Console.WriteLine(CStr(ieTab.Document.documentElement.outerHTML))
                    Return
                End If
            Catch ex As Exception
                ' An error on one window prints its message and sets ExitCode 3, then the search
                ' moves on to the next window.
                Console.WriteLine(ex.Message)
                Environment.ExitCode = 3
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Starts this program again with the PrintIeText argument and the quoted URL, and takes its
    ''' whole standard output as the page text. On a Win32, disposed-object or file-not-found error,
    ''' text is left unchanged.
    ''' </summary>
    Friend Shared Sub GetIeText(url As String, ByRef text As String)
        Dim info As New System.Diagnostics.ProcessStartInfo
        info.UseShellExecute = False
        info.WorkingDirectory = Environment.CurrentDirectory
        ' Removing ".vshost" from the path makes the real executable start when the program runs
        ' under the debugger's hosting process.
        info.FileName = Environment.GetCommandLineArgs()(0).Replace(".vshost", "")
        info.Arguments = "PrintIeText """ & url & """"
        info.RedirectStandardError = False
        info.RedirectStandardOutput = True
        Try
            Dim runProcess As System.Diagnostics.Process = System.Diagnostics.Process.Start(info)
            ' Standard output is read to the end before waiting, because waiting first could block
            ' the child on a full output pipe. The wait after that is limited to 10 s.
            text = runProcess.StandardOutput.ReadToEnd()
            runProcess.WaitForExit(10000)
            runProcess.Close()
        Catch ex As ComponentModel.Win32Exception
        Catch ex As ObjectDisposedException
        Catch ex As IO.FileNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Conditional("DEBUG") removes calls to this method from builds where DEBUG is not defined;
    ''' the same holds for the other test methods below.
    ''' </summary>
    <Conditional("DEBUG")>
    Friend Shared Sub TestOpenedUrls()
        Dim urls As New HashSet(Of String)
        GetOpenedUrls(urls)
        For Each url As String In urls
            Dim text As String = Nothing
            GetIeText(url, text)
            Console.WriteLine("{0}={1}", url.Substring(0, If(url.Length > 50, 50, url.Length)),
                              If(String.IsNullOrEmpty(text), "Nothing",
                              text.Substring(0, If(text.Length > 10, 10, text.Length - 1))))
        Next
    End Sub

    <Conditional("DEBUG")>
    Friend Shared Sub TestTaskFile(fileName As String)
        ' Prints each column name with its index, then each row's URL cell using the column-name
        ' indexer.
        Dim taskFile As New TaskFile(fileName, Encoding.UTF8)
        For Each col As String In taskFile.Columns.Keys
            Console.WriteLine("{0}->{1}", col, taskFile.Columns(col))
        Next
        For index As Integer = 0 To taskFile.RowCount - 1
            Console.WriteLine(taskFile(index, "URL"))
        Next
    End Sub

    ''' <summary>
    ''' After the first URL, the same tab is reused for the others, and it is quit at the end just
    ''' as IeToCSV does.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub TestMultipleTabs()
        Dim ie As Object = Nothing
        Dim ieTab As Object = Nothing
        Dim urls As String() = New String() {
            "http://www.google.com",
            "http://www.bing.com",
            "http://www.yahoo.com"
        }
        For Each url In urls
            Dim text As String = Nothing
            If OpenPage(ie, ieTab, url, text, 1000) Then
                Console.WriteLine("{0}={1}", url.Substring(0, If(url.Length > 50, 50, url.Length)),
                                  If(String.IsNullOrEmpty(text), "Nothing",
                                  text.Substring(0, If(text.Length > 10, 10, text.Length - 1))))
            Else
                Console.WriteLine("{0} not found", url.Substring(0, If(url.Length > 50, 50, url.Length)))
            End If
        Next
        If ieTab IsNot Nothing Then
            ieTab.Quit()
        ElseIf ie IsNot Nothing Then
            ie.Quit()
        End If
        ieTab = Nothing
        ie = Nothing
    End Sub

    ''' <summary>
    ''' Parses the page named by param1 and writes the result to "1.csv" in the system default
    ''' encoding.
    ''' </summary>
    <Conditional("DEBUG")>
    Friend Shared Sub Test(param1 As String)
        HtmlGoogleSearchParser.ParseAndPrintPage(param1, Encoding.Default, "1.csv", Encoding.Default)
    End Sub

End Class
