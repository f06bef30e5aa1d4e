Imports System.Text

''' <summary>
''' webtotext and webtocsv against a local HTTP server that serves pages the test made.
''' </summary>
Public Class WebModeTests

    ''' <summary>
    ''' One header row of th cells and two data rows, with a script in the head; the CSV tests
    ''' expect the header row to fix the columns, and WebToCsv_HtmlTable_WritesRows adds a third
    ''' cell to the BBB row to show that cells beyond those columns are dropped.
    ''' </summary>
    Private Const TablePage As String =
        "<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8""><title>Prices</title><script>var x = 1;</script></head>" & vbLf &
        "<body><h1>Prices</h1>" & vbLf &
        "<table><tr><th>Symbol</th><th>Price</th></tr>" & vbLf &
        "<tr><td>AAA</td><td>10.5</td></tr>" & vbLf &
        "<tr><td>BBB</td><td>20.25</td></tr></table>" & vbLf &
        "</body></html>"

    <Fact>
    Public Sub WebToText_CleanHtml_WritesPageInItsOwnCharset()
        Dim page = "<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=windows-1251""><script>alert(1);</script></head>" &
                   "<body><p>Цены</p></body></html>"
        Using server As New LocalWebServer()
            ' The body is sent as windows-1251 bytes with a matching Content-Type, and the file is
            ' read back with the same code page, so the test only passes if the page is saved in
            ' its own charset rather than re-encoded.
            server.Add("ru.html", "text/html; charset=windows-1251", page, Encoding.GetEncoding(1251))
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            ' /CleanHtml must remove the script and its content while keeping ordinary markup such
            ' as the p element.
            Assert.Equal(0, Run(work, output, "webtotext", server.BaseUrl & "ru.html", "ru.txt", "/CleanHtml"))
            Dim text = File.ReadAllText(Path.Combine(work, "ru.txt"), Encoding.GetEncoding(1251))
            Assert.Contains("<p>Цены</p>", text)
            Assert.DoesNotContain("alert", text)
        End Using
    End Sub

    <Fact>
    Public Sub WebToText_NextLinks_NumberedFiles_TwoPagesUnregistered()
        Using server As New LocalWebServer()
            ' Each page links to the next through an absolute next URL built from BaseUrl, so the
            ' chain stays on the local server; the last page has no next field.
            server.Add("p1.json", "application/json", "{""items"":[{""id"":1}],""next"":""" & server.BaseUrl & "p2.json""}")
            server.Add("p2.json", "application/json", "{""items"":[{""id"":2}],""next"":""" & server.BaseUrl & "p3.json""}")
            server.Add("p3.json", "application/json", "{""items"":[{""id"":3}]}")
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            ' With /Pages the output name page.json becomes page-01.json, page-02.json and so on,
            ' with a two-digit page number before the extension.
            Assert.Equal(0, Run(work, output, "webtotext", server.BaseUrl & "p1.json", "page.json", "/Pages=3"))
            Assert.Contains("""id"":1", File.ReadAllText(Path.Combine(work, "page-01.json")))
            Assert.Contains("""id"":2", File.ReadAllText(Path.Combine(work, "page-02.json")))
            ' Without registration at most two pages are fetched.
            Assert.False(File.Exists(Path.Combine(work, "page-03.json")))
        End Using
    End Sub

    <Fact>
    Public Sub WebToText_RequestOptions_ReachTheServer()
        Using server As New LocalWebServer()
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            ' No output file is named, so the reply of the echo route, expected to list the
            ' method, headers and body it received, has to show up in the console text checked
            ' below.
            Assert.Equal(0, Run(work, output, "webtotext", server.BaseUrl & "echo", "/Method=PUT", "/PostData=a=1&b=2",
                                "/Accept=text/plain", "/ContentType=text/x-test", "/UserAgent=gwebcmd-test", "/Timeout=20000"))
            Assert.Contains("method=PUT", output)
            Assert.Contains("accept=text/plain", output)
            Assert.Contains("content-type=text/x-test", output)
            Assert.Contains("user-agent=gwebcmd-test", output)
            Assert.Contains("body=a=1&b=2", output)
        End Using
    End Sub

    <Fact>
    Public Sub WebToCsv_HtmlTable_WritesRows()
        Using server As New LocalWebServer()
            server.Add("table.html", "text/html; charset=utf-8", TablePage.Replace("<td>20.25</td>", "<td>20.25</td><td>note</td>"))
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            Assert.Equal(0, Run(work, output, "webtocsv", server.BaseUrl & "table.html", "prices.csv", "/Separator=,", "/AddRowNum"))
            ' The extra note cell of the BBB row is dropped; /AddRowNum puts a _RowNum column
            ' first, counting from 0, and only the text column Symbol is quoted, in its header as
            ' well as in its values.
            Assert.Equal({"_RowNum,""Symbol"",Price", "0,""AAA"",10.5", "1,""BBB"",20.25"}, File.ReadAllLines(Path.Combine(work, "prices.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub WebToCsv_Json_DownloadedFileAndCsv_WithRootPathAndSkippedNodes()
        Dim json = "{""meta"":{""count"":2},""data"":[{""id"":1,""name"":""Alpha"",""secret"":""x""},{""id"":2,""name"":""Beta"",""secret"":""y""}]}"
        Using server As New LocalWebServer()
            server.Add("data.json", "application/json", json)
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            ' Given two file names, the first gets the raw download, compared exactly below, and
            ' the second gets the CSV; /RootPath=data takes the rows from the data array so meta
            ' is ignored, /SkippedNodes drops the secret column, and an empty /QuoteChar turns
            ' quoting off, leaving the default ; separator in plain view.
            Assert.Equal(0, Run(work, output, "webtocsv", server.BaseUrl & "data.json", "data.json", "data.csv", "/RootPath=data", "/SkippedNodes=secret", "/QuoteChar="))
            Assert.Equal(json, File.ReadAllText(Path.Combine(work, "data.json")))
            Assert.Equal({"id;name", "1;Alpha", "2;Beta"}, File.ReadAllLines(Path.Combine(work, "data.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub WebToCsv_JsonNextLink_EveryRowOfEachPageOnce()
        Using server As New LocalWebServer()
            server.Add("p1.json", "application/json", "{""items"":[{""id"":1},{""id"":2}],""next"":""" & server.BaseUrl & "p2.json""}")
            server.Add("p2.json", "application/json", "{""items"":[{""id"":3},{""id"":4}]}")
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            Assert.Equal(0, Run(work, output, "webtocsv", server.BaseUrl & "p1.json", "items.csv", "/Pages=2"))
            ' The header is written once, and the rows of each page follow in page order with none
            ' repeated.
            Assert.Equal({"id", "1", "2", "3", "4"}, File.ReadAllLines(Path.Combine(work, "items.csv")))

            ' Pages by $skip: a top-level array, and a time series whose T minutes become times.
            server.AddRoute("array.json", Function(request, body, response)
                                              response.ContentType = "application/json"
                                              Return If(request.QueryString("$skip") = "0", "[{""id"":1},{""id"":2}]", "[{""id"":3},{""id"":4}]")
                                          End Function)
            server.AddRoute("series.json", Function(request, body, response)
                                               response.ContentType = "application/json"
                                               Return If(request.QueryString("$skip") = "0", "[{""Ct"":1,""Series"":[{""T"":570},{""T"":5}]}]", "[{""Ct"":1,""Series"":[{""T"":600},{""T"":5}]}]")
                                           End Function)
            Assert.Equal(0, Run(work, output, "webtocsv", server.BaseUrl & "array.json?$top=2&$skip=0", "array.csv", "/Pages=2"))
            Assert.Equal({"id", "1", "2", "3", "4"}, File.ReadAllLines(Path.Combine(work, "array.csv")))
            Assert.Equal(0, Run(work, output, "webtocsv", server.BaseUrl & "series.json?$top=2&$skip=0", "series.csv", "/Pages=2", "/RootPath=Series"))
            ' The first T of each page counts minutes from midnight and each later T adds minutes
            ' to the previous time: 570 gives 09:30, then 5 gives 09:35; on the second page 600
            ' gives 10:00, then 5 gives 10:05.
            Assert.Equal({"T", "01/01/2000 09:30:00", "01/01/2000 09:35:00", "01/01/2000 10:00:00", "01/01/2000 10:05:00"}, File.ReadAllLines(Path.Combine(work, "series.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub WebToCsv_TaskFile_OneCsvPerRow()
        Using server As New LocalWebServer()
            server.Add("table.html", "text/html; charset=utf-8", TablePage)
            server.Add("items.xml", "text/xml", "<?xml version=""1.0"" encoding=""utf-8""?><root><item><id>1</id><name>Alpha</name></item><item><id>2</id><name>Beta</name></item></root>")
            Dim work = NewWorkFolder()
            ' The task file is CSV with ; between fields and a header naming the columns; each row
            ' after it is one download, and its CsvFileName column names the CSV for that row.
            File.WriteAllText(Path.Combine(work, "tasks.csv"), "URL;CsvFileName" & vbCrLf &
                              server.BaseUrl & "table.html;t1.csv" & vbCrLf &
                              server.BaseUrl & "items.xml;t2.csv" & vbCrLf)
            Dim output As String = Nothing
            ' The @ prefix marks the argument as a task file; the XML page yields one row per
            ' repeated item element, just as the HTML table yields one per tr.
            Assert.Equal(0, Run(work, output, "webtocsv", "@tasks.csv", "/QuoteChar="))
            Assert.Equal({"Symbol;Price", "AAA;10.5", "BBB;20.25"}, File.ReadAllLines(Path.Combine(work, "t1.csv")))
            Assert.Equal({"id;name", "1;Alpha", "2;Beta"}, File.ReadAllLines(Path.Combine(work, "t2.csv")))
            ' With a CSV name on the command line, every row goes into that one file.
            File.WriteAllText(Path.Combine(work, "pages.csv"), "URL;FileName" & vbCrLf &
                              server.BaseUrl & "table.html;p1.htm" & vbCrLf &
                              server.BaseUrl & "table.html;p2.htm" & vbCrLf)
            Assert.Equal(0, Run(work, output, "webtocsv", "@pages.csv", "all.csv", "/QuoteChar="))
            ' Both rows of the task file land in all.csv under a single header, with the rows of
            ' the second page appended after those of the first.
            Assert.Equal({"Symbol;Price", "AAA;10.5", "BBB;20.25", "AAA;10.5", "BBB;20.25"}, File.ReadAllLines(Path.Combine(work, "all.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub WebToText_TaskFileWithoutUrlColumn_Message_ExitCode3()
        Dim work = NewWorkFolder()
        File.WriteAllText(Path.Combine(work, "tasks.csv"), "Address;FileName" & vbCrLf & "x;y" & vbCrLf)
        Dim output As String = Nothing
        ' A task file whose header has no URL column ends the run with exit code 3 and a message
        ' naming the file.
        Assert.Equal(3, Run(work, output, "webtotext", "@tasks.csv"))
        Assert.Contains("tasks.csv must have a URL column", output)
    End Sub

    <Fact>
    Public Sub NoLogon_NotFound_MessageAndStatusAsExitCode()
        Using server As New LocalWebServer()
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            ' The code sets exit code 404; a Unix process keeps its low eight bits.
            Assert.Equal(404 And &HFF, Run(work, output, "webtocsv", server.BaseUrl & "missing.html", "x.csv", "/NoLogon") And &HFF)
            Assert.Contains("NotFound", output)
            ' A failed download leaves no CSV file behind.
            Assert.False(File.Exists(Path.Combine(work, "x.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub NoLogon_ConnectionRefused_MessageAndExitCode2()
        Dim work = NewWorkFolder()
        Dim output As String = Nothing
        ' FreePort supplies a port with no server started on it, so the connection is refused;
        ' with no HTTP status to report, the exit code is 2 rather than a status code.
        Assert.Equal(2, Run(work, output, "webtotext", "http://127.0.0.1:" & LocalWebServer.FreePort() & "/a.html", "a.txt", "/NoLogon"))
        Assert.Contains("ConnectFailure", output)
    End Sub

End Class
