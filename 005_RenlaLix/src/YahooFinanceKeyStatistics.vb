' Supplies key statistics for a single ticker symbol: a data key and a quoteSummary request
' address built from the first key, and the parsing of a saved response back into a dictionary of
' named values. GetDataFromFile reads either a saved HTML page or JSON, copies flattened JSON
' names to display names through OutputNames, and derives change figures from the last price in
' AddKnownValues. It then strips section headings and sets Symbol from the key. GetSynonyms lets
' callers resolve the many alternative column names to the names produced here.
Imports System.Globalization

Public Class YahooFinanceKeyStatistics
    Implements IDataProvider3

    ''' <summary>
    ''' Each row pairs a name produced by this provider (column 0) with an alternative spelling
    ''' (column 1). One canonical name can have several alternatives, such as six for
    ''' ChangeInPercent. GetSynonyms maps column 1 to column 0, the opposite direction from
    ''' ProviderHelper.AddSynonyms.
    ''' </summary>
    Private Shared ColumnSynonyms(,) As String = New String(,) _
        {{"LastTradeDateTime", "Last Trade DateTime"},
         {"LastTradeDate", "Last Trade Date"},
         {"LastTradeTime", "Last Trade Time"},
         {"ChangeInPercent", "Change in Percent"},
         {"ChangeInPercent", "PercentChange"},
         {"ChangeInPercent", "Percent Change"},
         {"ChangeInPercent", "ChangePercent"},
         {"ChangeInPercent", "Change Percent"},
         {"ChangeInPercent", "% Change"},
         {"AfterHoursLast", "After Hours Last"},
         {"AfterHoursTradeDateTime", "After Hours Trade DateTime"},
         {"AfterHoursTradeDate", "After Hours Trade Date"},
         {"AfterHoursTradeTime", "After Hours Trade Time"},
         {"AfterHoursChange", "After Hours Change"},
         {"AfterHoursChangeInPercent", "After Hours Change In Percent"},
         {"AfterHoursChangeInPercent", "AfterHoursPercentChange"},
         {"AfterHoursChangeInPercent", "After Hours Percent Change"},
         {"PreviousClose", "PrevClose"},
         {"PreviousClose", "Prev Close"},
         {"PreviousClose", "Previous Close"},
         {"52-Week Range", "YearRange"},
         {"52-Week Range", "Year Range"},
         {"52-Week Range", "52WeekRange"},
         {"52-Week Low", "YearLow"},
         {"52-Week High", "YearHigh"},
         {"52-Week Low", "Year Low"},
         {"52-Week High", "Year High"},
         {"52-Week Low", "52WeekLow"},
         {"52-Week High", "52WeekHigh"},
         {"52-Week Low Date", "YearLowDate"},
         {"52-Week High Date", "YearHighDate"},
         {"52-Week Low Date", "52WeekLowDate"},
         {"52-Week High Date", "52WeekHighDate"},
         {"52-Week Low Date", "52-Week Low (Date)"},
         {"52-Week High Date", "52-Week High (Date)"},
         {"Change from 52-Week High", "ChangeFromYearHigh"},
         {"Change from 52-Week Low", "ChangeFromYearLow"},
         {"Change from 52-Week High", "ChangeFrom52WeekHigh"},
         {"Change from 52-Week Low", "ChangeFrom52WeekLow"},
         {"% Change from 52-Week High", "PercentChangeFromYearHigh"},
         {"% Change from 52-Week Low", "PercentChangeFromYearLow"},
         {"% Change from 52-Week High", "%ChangeFrom52WeekHigh"},
         {"% Change from 52-Week Low", "%ChangeFrom52WeekLow"},
         {"% Change from 52-Week High", "PercentChangeFrom52WeekHigh"},
         {"% Change from 52-Week Low", "PercentChangeFrom52WeekLow"},
         {"Avg Vol (3 month)", "AvgVol3Month"},
         {"Avg Vol (3 month)", "AverageDailyVolume"},
         {"Avg Vol (3 month)", "Average Daily Volume"},
         {"Avg Vol (10 day)", "AvgVol10Day"},
         {"50-Day Moving Average", "50DayMovingAverage"},
         {"200-Day Moving Average", "200DayMovingAverage"},
         {"50-Day Moving Average", "MA50"},
         {"200-Day Moving Average", "MA200"},
         {"Change from 50-Day Moving Average", "ChangeFrom50DayMovingAverage"},
         {"Change from 50-Day Moving Average", "ChangeFromMA50"},
         {"Change from 200-Day Moving Average", "ChangeFrom200DayMovingAverage"},
         {"Change from 200-Day Moving Average", "ChangeFromMA200"},
         {"% Change from 50-Day Moving Average", "%ChangeFrom50DayMovingAverage"},
         {"% Change from 50-Day Moving Average", "PercentChangeFrom50DayMovingAverage"},
         {"% Change from 50-Day Moving Average", "PercentChangeFromMA50"},
         {"% Change from 200-Day Moving Average", "%ChangeFrom200DayMovingAverage"},
         {"% Change from 200-Day Moving Average", "PercentChangeFrom200DayMovingAverage"},
         {"% Change from 200-Day Moving Average", "PercentChangeFromMA200"},
         {"Market Cap", "MarketCap"},
         {"Enterprise Value", "EnterpriseValue"},
         {"Enterprise Value Date", "EnterpriseValueDate"},
         {"Enterprise Value Date", "Enterprise Value (Date)"},
         {"Enterprise Value/Revenue", "EnterpriseValue/Revenue"},
         {"Enterprise Value/EBITDA", "EnterpriseValue/EBITDA"},
         {"Enterprise Value/Revenue", "EnterpriseValuePerRevenue"},
         {"Enterprise Value/EBITDA", "EnterpriseValuePerEBITDA"},
         {"Trailing P/E", "P/E"},
         {"Trailing P/E", "PE"},
         {"Trailing P/E", "PERatio"},
         {"Trailing P/E", "PE Ratio"},
         {"Trailing P/E", "TrailingPE"},
         {"Forward P/E", "ForwardPE"},
         {"Forward P/E Date", "ForwardPEDate"},
         {"PEG Ratio (5 yr expected)", "PEG Ratio"},
         {"PEG Ratio (5 yr expected)", "PEGRatio"},
         {"PEG Ratio (5 yr expected)", "PEG"},
         {"Price/Sales", "P/S"},
         {"Price/Sales", "PS"},
         {"Price/Sales", "PriceSales"},
         {"Price/Book", "PriceBook"},
         {"Fiscal Year Ends", "FiscalYearEnds"},
         {"Most Recent Quarter", "MostRecentQuarter"},
         {"Profit Margin", "ProfitMargin"},
         {"Operating Margin", "OperatingMargin"},
         {"Return on Assets", "ReturnOnAssets"},
         {"Return on Equity", "ReturnOnEquity"},
         {"Revenue Per Share", "RevenuePerShare"},
         {"Qtrly Revenue Growth", "QtrlyRevenueGrowth"},
         {"Gross Profit", "GrossProfit"},
         {"Net Income Avl to Common", "NetIncomeAvlToCommon"},
         {"Diluted EPS", "DilutedEPS"},
         {"Diluted EPS", "EPS"},
         {"Qtrly Earnings Growth", "QtrlyEarningsGrowth"},
         {"Total Cash", "TotalCash"},
         {"Total Cash Per Share", "TotalCashPerShare"},
         {"Total Debt", "TotalDebt"},
         {"Total Debt/Equity", "TotalDebt/Equity"},
         {"Total Debt/Equity", "TotalDebtPerEquity"},
         {"Current Ratio", "CurrentRatio"},
         {"Book Value Per Share", "BookValuePerShare"},
         {"Book Value Per Share", "BookValue"},
         {"Operating Cash Flow", "OperatingCashFlow"},
         {"Levered Free Cash Flow", "LeveredFreeCashFlow"},
         {"Shares Outstanding", "SharesOutstanding"},
         {"% Held by Insiders", "%HeldByInsiders"},
         {"% Held by Insiders", "PercentHeldByInsiders"},
         {"% Held by Institutions", "%HeldByInstitutions"},
         {"% Held by Institutions", "PercentHeldByInstitutions"},
         {"Shares Short", "SharesShort"},
         {"Shares Short Date", "SharesShortDate"},
         {"Shares Short Date", "Shares Short (Date)"},
         {"Short Ratio", "ShortRatio"},
         {"Short Ratio Date", "ShortRatioDate"},
         {"Short Ratio Date", "Short Ratio (Date)"},
         {"Short % of Float", "Short%OfFloat"},
         {"Short % of Float", "ShortPercentOfFloat"},
         {"Short % of Float Date", "Short%OfFloatDate"},
         {"Short % of Float Date", "ShortPercentOfFloatDate"},
         {"Short % of Float Date", "Short % of Float (Date)"},
         {"Shares Short (prior month)", "SharesShortPriorMonth"},
         {"Forward Annual Dividend Rate", "ForwardAnnualDividendRate"},
         {"Forward Annual Dividend Yield", "ForwardAnnualDividendYield"},
         {"Forward Annual Dividend Rate", "DividendShare"},
         {"Forward Annual Dividend Yield", "DividendYield"},
         {"Trailing Annual Dividend Rate", "TrailingAnnualDividendRate"},
         {"Trailing Annual Dividend Yield", "TrailingAnnualDividendYield"},
         {"5 Year Average Dividend Yield", "5YearAverageDividendYield"},
         {"Payout Ratio", "PayoutRatio"},
         {"Dividend Date", "DividendDate"},
         {"Dividend Date", "DividendPayDate"},
         {"Dividend Date", "Dividend Pay Date"},
         {"Ex-Dividend Date", "ExDividendDate"},
         {"Last Split Factor", "LastSplitFactor"},
         {"Last Split Date", "LastSplitDate"},
         {"CompanyName", "Company Name"},
         {"StockExchange", "Stock Exchange"}}

    ''' <summary>
    ''' Keys removed from every result just before Symbol is set. The array is passed to
    ''' ProviderHelper.RemoveFields as an IList(Of String), which arrays implement.
    ''' </summary>
    Private Shared RemoveFields() As String = _
        {"Financial Highlights", _
         "Key Statistics", _
         "Trading Information", _
         "Valuation Measures"}

    ''' <summary>
    ''' Keys are the flattened JSON names looked up after parsing with the quoteSummary_result_0_
    ''' prefix. Their first part matches one of the three modules requested in GetDataUrl. _fmt
    ''' entries carry formatted text and _raw entries carry numbers; where both exist, the raw value
    ''' goes to the display name plus " $", matching the "name $" convention of
    ''' ProviderHelper.AddNumberValues. Source keys are kept, so each value ends up under both
    ''' names.
    ''' </summary>
    Private Shared OutputNames As New Dictionary(Of String, String) From {
        {"calendarEvents_dividendDate_fmt", "Dividend Date"},
        {"calendarEvents_exDividendDate_fmt", "Ex-Dividend Date"},
        {"defaultKeyStatistics_52WeekChange_raw", "52-Week Change"},
        {"defaultKeyStatistics_beta_raw", "Beta"},
        {"defaultKeyStatistics_bookValue_raw", "Book Value Per Share"},
        {"defaultKeyStatistics_earningsQuarterlyGrowth_raw", "Qtrly Earnings Growth"},
        {"defaultKeyStatistics_enterpriseToEbitda_raw", "Enterprise Value/EBITDA"},
        {"defaultKeyStatistics_enterpriseToRevenue_raw", "Enterprise Value/Revenue"},
        {"defaultKeyStatistics_enterpriseValue_fmt", "Enterprise Value"},
        {"defaultKeyStatistics_enterpriseValue_raw", "Enterprise Value $"},
        {"defaultKeyStatistics_floatShares_fmt", "Float"},
        {"defaultKeyStatistics_floatShares_raw", "Float $"},
        {"defaultKeyStatistics_forwardPE_raw", "Forward P/E"},
        {"defaultKeyStatistics_heldPercentInsiders_raw", "% Held by Insiders"},
        {"defaultKeyStatistics_heldPercentInstitutions_raw", "% Held by Institutions"},
        {"defaultKeyStatistics_lastSplitDate_fmt", "Last Split Date"},
        {"defaultKeyStatistics_lastSplitFactor", "Last Split Factor"},
        {"defaultKeyStatistics_mostRecentQuarter_fmt", "Most Recent Quarter"},
        {"defaultKeyStatistics_netIncomeToCommon_fmt", "Net Income Avl to Common"},
        {"defaultKeyStatistics_netIncomeToCommon_raw", "Net Income Avl to Common $"},
        {"defaultKeyStatistics_nextFiscalYearEnd_fmt", "Fiscal Year Ends"},
        {"defaultKeyStatistics_pegRatio_raw", "PEG Ratio"},
        {"defaultKeyStatistics_priceToBook_raw", "Price/Book"},
        {"defaultKeyStatistics_priceToSalesTrailing12Months_raw", "Price/Sales"},
        {"defaultKeyStatistics_profitMargins_raw", "Profit Margin"},
        {"defaultKeyStatistics_revenueQuarterlyGrowth_raw", "Qtrly Revenue Growth"},
        {"defaultKeyStatistics_SandP52WeekChange_raw", "S&P500 52-Week Change"},
        {"defaultKeyStatistics_sharesOutstanding_fmt", "Shares Outstanding"},
        {"defaultKeyStatistics_sharesOutstanding_raw", "Shares Outstanding $"},
        {"defaultKeyStatistics_sharesShort_fmt", "Shares Short"},
        {"defaultKeyStatistics_sharesShort_raw", "Shares Short $"},
        {"defaultKeyStatistics_sharesShortPriorMonth_fmt", "Shares Short (prior month)"},
        {"defaultKeyStatistics_sharesShortPriorMonth_raw", "Shares Short (prior month) $"},
        {"defaultKeyStatistics_shortPercentOfFloat_raw", "Short % of Float"},
        {"defaultKeyStatistics_shortRatio_raw", "Short Ratio"},
        {"financialData_currentRatio_raw", "Current Ratio"},
        {"financialData_debtToEquity_raw", "Total Debt/Equity"},
        {"financialData_ebitda_fmt", "EBITDA"},
        {"financialData_ebitda_raw", "EBITDA $"},
        {"financialData_freeCashflow_fmt", "Levered Free Cash Flow"},
        {"financialData_freeCashflow_raw", "Levered Free Cash Flow $"},
        {"financialData_operatingMargins_raw", "Operating Margin"},
        {"financialData_grossProfits_fmt", "Gross Profit"},
        {"financialData_grossProfits_raw", "Gross Profit $"},
        {"financialData_operatingCashflow_fmt", "Operating Cash Flow"},
        {"financialData_operatingCashflow_raw", "Operating Cash Flow $"},
        {"financialData_returnOnAssets_raw", "Return on Assets"},
        {"financialData_returnOnEquity_raw", "Return on Equity"},
        {"financialData_revenuePerShare_raw", "Revenue Per Share"},
        {"financialData_totalCash_fmt", "Total Cash"},
        {"financialData_totalCash_raw", "Total Cash $"},
        {"financialData_totalCashPerShare_raw", "Total Cash Per Share"},
        {"financialData_totalDebt_fmt", "Total Debt"},
        {"financialData_totalDebt_raw", "Total Debt $"},
        {"financialData_totalRevenue_fmt", "Revenue"},
        {"financialData_totalRevenue_raw", "Revenue $"}
    }

    ' Called to allow the DataProvider to initialize itself
    Public Sub Initialize(settings As IDictionary(Of String, Object)) _
        Implements IDataProvider2.Initialize
    End Sub

    ' Called to allow the DataProvider to supply Synonyms for column names
    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) _
        Implements IDataProvider3.GetSynonyms

        ' A Nothing dictionary is ignored. Each alternative name is stored as a key pointing to
        ' its canonical name; the indexer overwrites, so an entry already in the caller's
        ' dictionary is replaced rather than raising a duplicate-key error.
        If (synonyms IsNot Nothing) Then
            For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
                synonyms(ColumnSynonyms(i, 1)) = ColumnSynonyms(i, 0)
            Next
        End If

    End Sub

    ' Called to get the key to save the data for a request. 
    ' If Nothing or an empty string is returned, the request is ignored
    Public Function GetDataKey(keys As IList(Of String)) As String _
        Implements IDataProvider.GetDataKey

        ' Only the first key is used, e.g. "ABC" gives "ABC.json". A Nothing or empty list, or an
        ' empty first key, gives Nothing, which the caller reads as a request to ignore.
        If (keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0))) Then
            Return Nothing
        End If

        Return keys(0) & ".json"

    End Function

    ' Called to get the URL to use to request the data from the web
    Public Function GetDataUrl(keys As IList(Of String)) As String _
        Implements IDataProvider.GetDataUrl

        If (keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0))) Then
            Return Nothing
        End If

        ' The symbol is placed verbatim in the path and the query asks for three modules.
        ' Invariant culture keeps the formatting independent of the machine's locale.
        Const baseUrl As String =
            "http://query2.finance.yahoo.com/v10/finance/quoteSummary/{0}" & _
            "?modules=defaultKeyStatistics,financialData,calendarEvents"
        Return String.Format(
            CultureInfo.InvariantCulture, baseUrl, keys(0))

    End Function

    ' Called to reinflate the values from a previously saved data file
    ' When a datafile is saved, if it is an empy file, the method
    ' should remove it and return a non-zero value
    Public Function GetDataFromFile(
        keys As IList(Of String),
        values As IDictionary(Of String, Object),
        fileName As String) _
        As Integer Implements IDataProvider.GetDataFromFile

        ' Exactly one key is required here, whereas GetDataKey and GetDataUrl accept longer lists
        ' and ignore the rest; any failed precondition gives -1.
        If (keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 1 OrElse
            values Is Nothing OrElse String.IsNullOrEmpty(fileName)) Then
            Return -1
        End If

        ' A file name ending in .htm, in any case, selects page parsing; anything else is read as
        ' JSON.
        If (fileName.EndsWith(".htm", StringComparison.OrdinalIgnoreCase)) Then

            Dim html As String = Nothing
            HtmlHelper.GetHtmlValues(fileName, values, html)
            ' An empty html result is reported as -10 before the values are checked.
            If (String.IsNullOrEmpty(html)) Then
                Return -10
            End If
            ' CheckFileValues either deletes a page that yielded no values and returns -10, or
            ' returns 0 with rtd_StaticValues set if the page was already deleted. Either code is
            ' passed straight back, and only 1 goes on to the special-value parsing.
            Dim errorCode = ProviderHelper.CheckFileValues(fileName, values)
            If (errorCode <> 1) Then
                Return errorCode
            End If

            HtmlHelper.ParseYahooFinanceSpecialValues(html, values)

        Else

            ' GetFileText gives Nothing for a missing or unreadable file, so read failures and
            ' empty files both end here with -10; this path does not go through CheckFileValues.
            Dim jsonText = ProviderHelper.GetFileText(fileName)
            If (String.IsNullOrEmpty(jsonText)) Then
                Return -10
            End If
            JsonHelper.ParseJsonToDictionary(jsonText, values, New String() {"quoteSummary_result_0_"})

            ' Add pretty names
            Dim value As Object = Nothing
            ' Only names present in the parsed data are copied, so an absent source leaves no
            ' display key at all rather than a Nothing value.
            For Each pair In YahooFinanceKeyStatistics.OutputNames
                If (values.TryGetValue(pair.Key, value)) Then
                    values(pair.Value) = value
                End If
            Next

            ' Always put the symbol in from the key
            values("Symbol") = keys(0)

        End If

        ' Derived values are computed after both branches have run, so HTML and JSON results both
        ' get them, and before RemoveFields and the final Symbol assignment.
        AddKnownValues(values)

        ' Remove extraneous values
        ProviderHelper.RemoveFields(values, YahooFinanceKeyStatistics.RemoveFields)

        ' Always put the symbol in from the key
        values("Symbol") = keys(0)

        ' Return success
        Return 0

    End Function

    ''' <summary>
    ''' Adds change figures from "Last" against the 52-week low and high and the 50- and 200-day
    ''' moving averages, and rebuilds "52-Week Range". Each change figure needs Last and a reference
    ''' above zero. The change is Last minus the reference, and the percent is that difference
    ''' divided by the reference, as a fraction. For example, Last 120 with a low of 80 gives 40 and
    ''' 0.5, and a high of 150 gives -30 and -0.2. Values pass through CDbl, so they must be numbers
    ''' or numeric text.
    ''' </summary>
    Private Shared Sub AddKnownValues(values As IDictionary(Of String, Object))
        Dim last As Object = Nothing
        Dim low As Object = Nothing
        Dim high As Object = Nothing
        ' last stays Nothing when there is no Last entry, which disables every change figure below
        ' but not the range.
        values.TryGetValue("Last", last)

        ' When low <= 0, it is supposed to be hidden, so don't show it
        If (values.TryGetValue("52-Week Low", low) AndAlso
            low IsNot Nothing AndAlso CDbl(low) > 0 AndAlso
            last IsNot Nothing) Then
            values.Item("Change from 52-Week Low") = CDbl(last) - CDbl(low)
            values.Item("% Change from 52-Week Low") = (CDbl(last) - CDbl(low)) / CDbl(low)
        End If

        ' When high <= 0, it is supposed to be hidden, so don't show it
        If (values.TryGetValue("52-Week High", high) AndAlso
            high IsNot Nothing AndAlso CDbl(high) > 0 AndAlso
            last IsNot Nothing AndAlso
            values.TryGetValue("Last", last)) Then
            values.Item("Change from 52-Week High") = CDbl(last) - CDbl(high)
            values.Item("% Change from 52-Week High") = (CDbl(last) - CDbl(high)) / CDbl(high)
        End If

        ' Update 52-Week Range
        If (low IsNot Nothing AndAlso high IsNot Nothing) Then
            ' low and high were filled by the TryGetValue calls above even when the rest of those
            ' tests failed, so the range is rebuilt whenever both exist, including zero or
            ' negative values. "F" gives two decimals in invariant culture: 80 and 150 give "80.00
            ' - 150.00".
            values.Item("52-Week Range") = String.Format(
                CultureInfo.InvariantCulture,
                "{0} - {1}",
                CDbl(low).ToString("F", CultureInfo.InvariantCulture),
                CDbl(high).ToString("F", CultureInfo.InvariantCulture))
        End If

        ' Calculate Changes for Moving Averages
        Dim average As Object = Nothing
        ' average is reused for both moving averages; TryGetValue resets it to Nothing when a key
        ' is missing, so the 50-day value cannot carry over into the 200-day test.
        If (values.TryGetValue("50-Day Moving Average", average) AndAlso
            average IsNot Nothing AndAlso CDbl(average) > 0 AndAlso
            last IsNot Nothing) Then
            values.Item("Change from 50-Day Moving Average") = CDbl(last) - CDbl(average)
            values.Item("% Change from 50-Day Moving Average") = (CDbl(last) - CDbl(average)) / CDbl(average)
        End If
        If (values.TryGetValue("200-Day Moving Average", average) AndAlso
            average IsNot Nothing AndAlso CDbl(average) > 0 AndAlso
            last IsNot Nothing) Then
            values.Item("Change from 200-Day Moving Average") = CDbl(last) - CDbl(average)
            values.Item("% Change from 200-Day Moving Average") = (CDbl(last) - CDbl(average)) / CDbl(average)
        End If

    End Sub

End Class
