''' <summary>
''' One test per data provider, through RtdServer with DataProviders\&lt;Name&gt;.dll: two symbols
''' give the values of the file served or saved, a synonym column (where the provider has
''' synonyms) reads its canonical value, and an unknown symbol gives the provider's error result in
''' rtd_LastError. Each topic is {"&lt;Name&gt;", key…, column}.
''' </summary>
Public Class ProviderTests

    ''' <summary>
    ''' Check hands expected to GetTopicValues as the target to poll for, so a passing test returns
    ''' as soon as every topic matches, while a failing one waits out the full minute before
    ''' Assert.Equal reports the last values. Elements are compared as boxed objects, so an expected
    ''' 1234 (Integer) does not equal 1234.0 (Double); each expected value must have the type the
    ''' provider returns.
    ''' </summary>
    Private Shared Sub Check(pages As String(,), cacheFiles As String(,), topics As Object()(), expected As Object())
        Assert.Equal(expected, GetTopicValues(pages, cacheFiles, topics, expected))
    End Sub

    <Fact>
    Public Sub GoogleFinanceOptions()
        ' For "XYZ" and strike 105 the code format gives "XYZ261218C00105000" and the strike text
        ' "105.00"; each chain lists three calls so that Strike-1 and Strike+1 have a neighbour on
        ' each side of the middle strike.
        Dim chain = Function(code As String, strikes As Integer()) "{expiry:{y:2026,m:12,d:18},calls:[" &
            String.Join(",", strikes.Select(Function(k) String.Format("{{code:""{0}261218C{1:00000}000"",strike:""{1}.00""}}", code, k))) & "]}"
        ' The NOPE page has an expiry but no calls list. For the other topics the test expects
        ' Strike-1 of 105 to read 100.0, Strike+1 of 50 to read 55.0, and the expiry written as
        ' "20261218" to show #N/A.
        Check({{"q=XYZ&", chain("XYZ", {100, 105, 110})}, {"q=ABC&", chain("ABC", {45, 50, 55})}, {"q=NOPE&", "{expiry:{y:2026,m:12,d:18}}"}}, Nothing,
              {New Object() {"GoogleFinanceOptions", "XYZ", "2026-12-18", "105", "C", "Strike-1"},
               New Object() {"GoogleFinanceOptions", "XYZ", "2026-12-18", "105", "C", "Exp Date"},
               New Object() {"GoogleFinanceOptions", "ABC", "2026-12-18", "50", "C", "Strike+1"},
               New Object() {"GoogleFinanceOptions", "NOPE", "2026-12-18", "10", "C", "rtd_LastError"},
               New Object() {"GoogleFinanceOptions", "XYZ", "20261218", "105", "C", "Strike"}},
              {100.0, #12/18/2026#, 55.0, -10, "#N/A"})
    End Sub

    <Fact>
    Public Sub MsnMoneyQuotes2()
        ' Ld "11-12-2026" with Lt "16:00:00" is expected to read as 11 December 2026, 4 PM, so the
        ' day comes before the month.
        Dim quote = Function(sym As String, name As String, last As String, low As String, high As String) String.Format(
            "[{{""Quotes"":{{""Sym"":""{0}"",""Cmp"":""{1}"",""Lp"":{2},""Yl"":{3},""Yh"":{4},""Ld"":""11-12-2026"",""Lt"":""16:00:00""}}}}]", sym, name, last, low, high)
        ' The 52-Week Range combines Yl and Yh: 100 and 200 become the text "100.00 - 200.00".
        Check({{"symbols=MSFT&", quote("MSFT", "Microsoft Corp", "27.5", "20", "30")}, {"symbols=IBM&", quote("IBM", "IBM Corp", "150", "100", "200")},
               {"symbols=NOPE&", "[{""Error"":""Symbol not found""}]"}}, Nothing,
              {New Object() {"MsnMoneyQuotes2", "MSFT", "Last"},
               New Object() {"MsnMoneyQuotes2", "MSFT", "CompanyName"},
               New Object() {"MsnMoneyQuotes2", "IBM", "52-Week Range"},
               New Object() {"MsnMoneyQuotes2", "IBM", "LastTradeDateTime"},
               New Object() {"MsnMoneyQuotes2", "NOPE", "rtd_LastError"}},
              {27.5, "Microsoft Corp", "100.00 - 200.00", #12/11/2026 4:00:00 PM#, -10})
    End Sub

    <Fact>
    Public Sub YahooFinanceKeyStatistics()
        ' sharesOutstanding has raw 1 but a different fmt text; the expected "0.9B" shows that
        ' column reads fmt, while Beta is expected as the number 1.25.
        Dim summary = Function(beta As String, shares As String) "{""quoteSummary"":{""result"":[{""defaultKeyStatistics"":{""beta"":{""raw"":" & beta &
            ",""fmt"":""" & beta & """},""sharesOutstanding"":{""raw"":1,""fmt"":""" & shares & """}}}],""error"":null}}"
        ' The NOPE row's body is an empty string, not Nothing, so the local site answers 200 with
        ' no content rather than 404.
        Check({{"quoteSummary/MSFT?", summary("1.25", "7.5B")}, {"quoteSummary/IBM?", summary("0.75", "0.9B")}, {"quoteSummary/NOPE?", ""}}, Nothing,
              {New Object() {"YahooFinanceKeyStatistics", "MSFT", "Beta"},
               New Object() {"YahooFinanceKeyStatistics", "IBM", "SharesOutstanding"},
               New Object() {"YahooFinanceKeyStatistics", "NOPE", "rtd_LastError"}},
              {1.25, "0.9B", -10})
    End Sub

    <Fact>
    Public Sub YahooFinanceFinancials()
        Dim report = Function(rows As String) "<html><body><table>" & rows & "</table></body></html>"
        Dim row = Function(name As String, a As String, b As String) "<tr><td>" & name & "</td><td>" & a & "</td><td>" & b & "</td></tr>"
        ' body("1") puts "1,234" and "1,100" in the two period columns of Cash, so the default
        ' column reads 1234 and column "2" reads 1100; "(500)" is expected as -500.0.
        Dim body = Function(x As String) report(row("Period Ending", "Sep 30, 2026", "Jun 30, 2026") & row("Cash And Cash Equivalents", x & ",234", "1,100") &
                                                row("Net Receivables", "(500)", "400") & row("Total Revenue", x & ",000", "900"))
        ' The bs? and is? addresses separate the balance sheet from the income statement. The
        ' unknown symbol's rtd_LastError is expected to be -1 here, not -10, and a topic with no
        ' statement name is expected to show #N/A.
        Check({{"bs?s=MSFT", body("1")}, {"is?s=IBM", body("7")}, {"bs?s=NOPE", "<html><body><p>There is no Balance Sheet data available for NOPE.</p></body></html>"}}, Nothing,
              {New Object() {"YahooFinanceFinancials", "MSFT", "BalanceSheet", "Cash And Cash Equivalents"},
               New Object() {"YahooFinanceFinancials", "MSFT", "BalanceSheet", "2", "Cash And Cash Equivalents"},
               New Object() {"YahooFinanceFinancials", "MSFT", "BalanceSheet", "Net Receivables"},
               New Object() {"YahooFinanceFinancials", "IBM", "IncomeStatement", "Total Revenue"},
               New Object() {"YahooFinanceFinancials", "NOPE", "BalanceSheet", "rtd_LastError"},
               New Object() {"YahooFinanceFinancials", "MSFT", "Total Revenue"}},
              {1234, 1100, -500.0, 7000, -1, "#N/A"})
    End Sub

    <Fact>
    Public Sub HtmlDataProvider()
        ' The title holds two spaces and the meta content holds &amp;; the expected "Page one" and
        ' "Quotes & more" show spaces collapsed and the entity decoded.
        Check({{"//pages.example/one.htm", "<html><head><title>Page  one</title><meta name=""description"" content=""Quotes &amp; more""></head><body></body></html>"},
               {"//pages.example/two.htm", "<html><body><table><tr><th>Name</th><th>Value</th></tr><tr><td>Price:</td><td>42.50</td></tr>" &
                                           "<tr><td>Volume</td><td><b>1,200</b></td></tr></table></body></html>"}}, Nothing,
              {New Object() {"HtmlDataProvider", "http://pages.example/one.htm", "Title"},
               New Object() {"HtmlDataProvider", "http://pages.example/one.htm", "description"},
               New Object() {"HtmlDataProvider", "http://pages.example/two.htm", "1", "Volume"},
               New Object() {"HtmlDataProvider", "http://pages.example/two.htm", "2", "rtd_LastError"}},
              {"Page one", "Quotes & more", 1200.0, -1})
    End Sub

    ''' <summary>
    ''' Cell (i, c) holds x*i*c with thousands separators, across 17 rows and five dated columns.
    ''' Total Equity is row 17, so MSFT (x=100) reads 100*17*1 = 1700 in the first column and IBM
    ''' (x=10) reads 10*17*2 = 340 in column "2".
    ''' </summary>
    <Fact>
    Public Sub GoogleFinanceFinancials()
        ' The address is https, so the pages are saved under their cache names instead of served.
        Dim page = Function(x As Integer) "<html><body><table><tr><th>In Millions of USD (except for per share items)</th>" &
            String.Concat({"2026-09-30", "2026-06-30", "2026-03-31", "2025-12-31", "2025-09-30"}.Select(Function(d) "<th>As of " & d & "</th>")) & "</tr>" &
            String.Concat(Enumerable.Range(1, 17).Select(Function(i) "<tr><td>" & If(i = 17, "Total Equity", "Item " & i) & "</td>" &
                String.Concat(Enumerable.Range(1, 5).Select(Function(c) "<td>" & (x * i * c).ToString("#,##0", Globalization.CultureInfo.InvariantCulture) & "</td>")) & "</tr>")) & "</table></body></html>"
        ' Total Stockholder Equity is the synonym expected to read the same 1700, and Period
        ' Ending is expected to read the first column's date, 30 September 2026.
        Check(Nothing, {{"GoogleFinanceFinancials.MSFT.htm", page(100)}, {"GoogleFinanceFinancials.IBM.htm", page(10)},
                        {"GoogleFinanceFinancials.NOPE.htm", "<html><body>There is no Balance Sheet data available</body></html>"}},
              {New Object() {"GoogleFinanceFinancials", "MSFT", "BalanceSheet", "Total Equity"},
               New Object() {"GoogleFinanceFinancials", "MSFT", "BalanceSheet", "Total Stockholder Equity"},
               New Object() {"GoogleFinanceFinancials", "MSFT", "BalanceSheet", "Period Ending"},
               New Object() {"GoogleFinanceFinancials", "IBM", "BalanceSheet", "2", "Total Equity"},
               New Object() {"GoogleFinanceFinancials", "NOPE", "BalanceSheet", "rtd_LastError"}},
              {1700, 1700, #9/30/2026#, 340, -1})
    End Sub

    <Fact>
    Public Sub YahooFinanceHistoricalCSV()
        ' Each csv has two days, so Change for MSFT is 10.50 - 10.00 = 0.5.
        Dim csv = Function(close As String) "Date,Open,High,Low,Close,Volume,Adj Close" & vbLf & "2026-12-11,10.00,11.00,9.50," & close & ",1000," & close & vbLf &
            "2026-12-10,9.00,10.00,8.50,10.00,900,10.00" & vbLf
        ' SPY: a volume above Int32's range, and fewer days than 5 back to a date before the first date asked for.
        Dim spy = "Date,Open,High,Low,Close,Volume,Adj Close" & vbLf & "2026-12-11,10.00,11.00,9.50,10.50,3000000000,10.50" & vbLf &
            "2026-12-10,9.00,10.00,8.50,10.00,1000000000,10.00" & vbLf & "2000-01-03,1.00,1.00,1.00,1.00,2000,1.00" & vbLf
        ' SPY's AverageVolume over "2" days is (3000000000 + 1000000000) / 2 = 2000000000.0, a
        ' Double because the sum is past Int32. Day over "5" is expected to be 3, the number of
        ' rows the file has.
        Check({{"s=MSFT&", csv("10.50")}, {"s=IBM&", csv("12.00")}, {"s=NOPE&", "<html>" & vbLf & "<body>No data</body>" & vbLf & "</html>" & vbLf}, {"s=SPY&", spy}}, Nothing,
              {New Object() {"YahooFinanceHistoricalCSV", "MSFT", "2026-12-11", "Close"},
               New Object() {"YahooFinanceHistoricalCSV", "MSFT", "2026-12-11", "Change"},
               New Object() {"YahooFinanceHistoricalCSV", "IBM", "2026-12-11", "Adj Close"},
               New Object() {"YahooFinanceHistoricalCSV", "NOPE", "2026-12-11", "rtd_LastError"},
               New Object() {"YahooFinanceHistoricalCSV", "SPY", "2", "AverageVolume"},
               New Object() {"YahooFinanceHistoricalCSV", "SPY", "5", "Day"}},
              {10.5, 0.5, 12.0, -10, 2000000000.0, 3})
    End Sub

    <Fact>
    Public Sub GoogleFinanceHistoricalCSV()
        ' Dates use the dd-MMM-yy form, and the topic must name a date in that same form.
        Dim csv = Function(close As String) "Date,Open,High,Low,Close,Volume" & vbLf & "11-Dec-26,10.00,11.00,9.50," & close & ",1000" & vbLf &
            "10-Dec-26,9.00,10.00,8.50,10.00,900" & vbLf
        ' Prev Close reads the following row's 10.00, and IBM's Change is 12.00 - 10.00 = 2.0. A
        ' file with only the header line counts as an unknown symbol (-10), and Day over "5" is
        ' expected to be 2, the rows present.
        Check({{"q=MSFT&", csv("10.50")}, {"q=IBM&", csv("12.00")}, {"q=NOPE&", "Date,Open,High,Low,Close,Volume" & vbLf}}, Nothing,
              {New Object() {"GoogleFinanceHistoricalCSV", "MSFT", "11-Dec-26", "Close"},
               New Object() {"GoogleFinanceHistoricalCSV", "MSFT", "11-Dec-26", "Prev Close"},
               New Object() {"GoogleFinanceHistoricalCSV", "IBM", "11-Dec-26", "Change"},
               New Object() {"GoogleFinanceHistoricalCSV", "NOPE", "11-Dec-26", "rtd_LastError"},
               New Object() {"GoogleFinanceHistoricalCSV", "MSFT", "5", "Day"}},
              {10.5, 10.0, 2.0, -10, 2})
    End Sub

    <Fact>
    Public Sub MsnMoneyHistoricalDays()
        ' The first day counts minutes from 2000-01-01, the following days from the first.
        Dim firstDay As Integer = CInt((#12/10/2026# - #1/1/2000#).TotalMinutes)
        ' The second point's T of 1440 minutes is one day after firstDay, so the latest Date is
        ' expected to be 11 December 2026 and its Close 10.5.
        Dim series = Function(close As String) "[{""Series"":[{""H"":10.00,""L"":8.50,""O"":9.00,""C"":10.00,""T"":" & firstDay & ",""V"":900}," &
            "{""H"":11.00,""L"":9.50,""O"":10.00,""C"":" & close & ",""T"":1440,""V"":1000}],""Symbol"":""X""}]"
        Check({{"symbols=MSFT&", series("10.50")}, {"symbols=IBM&", series("12.00")}, {"symbols=NOPE&", "[{""Error"":""not found""}]"}}, Nothing,
              {New Object() {"MsnMoneyHistoricalDays", "MSFT", "Close"},
               New Object() {"MsnMoneyHistoricalDays", "MSFT", "Date"},
               New Object() {"MsnMoneyHistoricalDays", "IBM", "Prev Close"},
               New Object() {"MsnMoneyHistoricalDays", "NOPE", "rtd_LastError"}},
              {10.5, #12/11/2026#, 10.0, -10})
    End Sub

    <Fact>
    Public Sub YahooFinanceStocks()
        ' The label "Company Name" is expected to read the CompanyName element, and "Trade Start"
        ' the start element as a date.
        Dim stock = Function(sym As String, name As String, sector As String) "<?xml version=""1.0"" encoding=""UTF-8""?><query><results><stock symbol=""" & sym & """>" &
            "<CompanyName>" & name & "</CompanyName><start>1986-03-13</start><end>2026-12-14</end><Sector>" & sector & "</Sector></stock></results></query>"
        ' CUT's page ends in the middle of a tag.
        Check({{"MSFT", stock("MSFT", "Microsoft Corporation", "Technology")}, {"IBM", stock("IBM", "International Business Machines", "Services")},
               {"NOPE", "<?xml version=""1.0"" encoding=""UTF-8""?><query><results><stock symbol=""NOPE""/></results></query>"},
               {"CUT", stock("CUT", "Cut Corp", "Tech").Remove(150)}}, Nothing,
              {New Object() {"YahooFinanceStocks", "MSFT", "Sector"},
               New Object() {"YahooFinanceStocks", "MSFT", "Trade Start"},
               New Object() {"YahooFinanceStocks", "IBM", "Company Name"},
               New Object() {"YahooFinanceStocks", "NOPE", "rtd_LastError"},
               New Object() {"YahooFinanceStocks", "CUT", "Company Name"}},
              {"Technology", #3/13/1986#, "International Business Machines", -10, "Cut Corp"})
    End Sub

    <Fact>
    Public Sub YahooFinanceQuotes()
        ' LastTradeDate is written month first, 12/11/2026, and is expected as 11 December 2026.
        Dim quote = Function(sym As String, last As String, high As String) "<?xml version=""1.0"" encoding=""UTF-8""?><query><results><quote symbol=""" & sym & """>" &
            "<Symbol>" & sym & "</Symbol><LastTradePriceOnly>" & last & "</LastTradePriceOnly><DaysHigh>" & high & "</DaysHigh><LastTradeDate>12/11/2026</LastTradeDate></quote></results></query>"
        ' Page keys are plain substrings of the address and the first match wins, so a key such as
        ' "MSFT" answers any request whose address contains it. An empty results element counts as
        ' an unknown symbol (-10).
        Check({{"MSFT", quote("MSFT", "27.50", "28.00")}, {"IBM", quote("IBM", "150.25", "151.00")},
               {"NOPE", "<?xml version=""1.0"" encoding=""UTF-8""?><query><results/></query>"}}, Nothing,
              {New Object() {"YahooFinanceQuotes", "MSFT", "Last"},
               New Object() {"YahooFinanceQuotes", "MSFT", "Last Trade Date"},
               New Object() {"YahooFinanceQuotes", "IBM", "High"},
               New Object() {"YahooFinanceQuotes", "NOPE", "rtd_LastError"}},
              {27.5, #12/11/2026#, 151.0, -10})
    End Sub

End Class
