' Reads a per-symbol quote JSON file from the Bing finance service and turns it into a dictionary
' of named, typed quote values. For a single symbol, the host gets a file name from GetDataKey and
' a download address from GetDataUrl, then calls GetDataFromFile with the downloaded file.
' GetDataFromFile reads the text with retries and has JsonHelper parse it. GetJsonValues then
' copies and converts the fields listed in the shared field tables into the caller's dictionary,
' and AddKnownValues computes combined fields from those typed values. GetSynonyms separately
' supplies alternate column names that map onto the output names.
Imports System.Globalization
Imports System.IO
Imports System.Threading

' Parses intra-day JSON data from Bing Finance
''' <summary>
''' Turns a downloaded quote JSON file into named quote fields and adds derived fields built from
''' them.
''' </summary>
Public Class MsnMoneyQuotes2
    Implements IDataProvider3

    ''' <summary>
    ''' Maps keys in the quote object to output names for text fields. Each value is stored as a
    ''' string, with its first and last characters removed when it begins with a double quote.
    ''' </summary>
    Private Shared StringFields As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) _
        From {{"Sym", "Symbol"},
               {"Cmp", "Company Name"},
               {"ShtName", "Short Name"},
               {"Cur", "Currency"},
               {"It", "Type"},
               {"tz", "TimeZone"},
               {"EExNm", "Stock Exchange"},
               {"FlIns", "MSN Symbol"},
               {"market", "Market"},
               {"utcOff", "UTC Offset"},
               {"Pid", "Pid"}}

    ''' <summary>
    ''' Percentage fields are stored as fractions rather than percents, so a quote value of "1.5"
    ''' becomes 0.015 under its output name.
    ''' </summary>
    Private Shared PercentFields As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) _
        From {{"Chp", "Change in Percent"},
               {"Dy", "Dividend Yield"},
               {"PrCh1Mo", "Price Change 1 mo"},
               {"PrCh3Mo", "Price Change 3 mo"},
               {"PrCh6Mo", "Price Change 6 mo"},
               {"yrr", "YRR"}}

    ''' <summary>
    ''' Numeric fields are parsed with the invariant culture and NumberStyles.Float. A decimal
    ''' point, sign and exponent are accepted but thousands separators are not. A value that fails
    ''' to parse is left out of the output rather than stored as zero.
    ''' </summary>
    Private Shared DoubleFields As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) _
        From {{"Ch", "Change"},
                {"Dh", "Days High"},
                {"Dl", "Days Low"},
                {"DvRt", "Dividend/Share"},
                {"Lp", "Last Trade Price"},
                {"Mc", "Market Cap"},
                {"Pe", "P/E Ratio"},
                {"V", "Volume"},
                {"Yh", "52-Week High"},
                {"Yl", "52-Week Low"},
                {"avgV", "Average Daily Volume"},
                {"Ask", "Ask"},
                {"AskSize", "Ask Size"},
                {"Bid", "Bid"},
                {"BidSize", "Bid Size"},
                {"Op", "Open"},
                {"Pp", "Previous Close"},
                {"SiMnRt", "SiMnRt"},
                {"Vp", "Vp"},
                {"YTD", "YTD"}}

    ''' <summary>
    ''' Date fields must match the day-month-four-digit-year pattern exactly, with dashes. Anything
    ''' else is skipped.
    ''' </summary>
    Private Shared DateFields As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) _
        From {{"Ld", "Last Trade Date"}}

    ''' <summary>
    ''' Time fields are parsed with the invariant constant TimeSpan format and stored as TimeSpan,
    ''' not DateTime. AddKnownValues handles both types.
    ''' </summary>
    Private Shared TimeFields As Dictionary(Of String, String) =
        New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) _
        From {{"Lt", "Last Trade Time"}}

    ''' <summary>
    ''' Rows pair a canonical output name (column 0) with an alias (column 1). A canonical name may
    ''' appear in several rows so that each of its aliases resolves to it.
    ''' </summary>
    Private Shared ColumnSynonyms As String(,) = {
        {"Last Trade DateTime", "LastTradeDateTime"},
        {"Last Trade Date", "LastTradeDate"},
        {"Last Trade Time", "LastTradeTime"},
        {"Last Trade Price", "Last"},
        {"Days High", "High"},
        {"Days Low", "Low"},
        {"Days High", "DaysHigh"},
        {"Days Low", "DaysLow"},
        {"Days Range", "DaysRange"},
        {"Change in Percent", "ChangeInPercent"},
        {"Change in Percent", "PercentChange"},
        {"Change in Percent", "Percent Change"},
        {"Previous Close", "PreviousClose"},
        {"Previous Close", "Prev Close"},
        {"Previous Close", "PrevClose"},
        {"52-Week Range", "YearRange"},
        {"52-Week Range", "52WeekRange"},
        {"52-Week Low", "YearLow"},
        {"52-Week High", "YearHigh"},
        {"52-Week Low", "52WeekLow"},
        {"52-Week High", "52WeekHigh"},
        {"52-Week Low Date", "YearLowDate"},
        {"52-Week High Date", "YearHighDate"},
        {"52-Week Low Date", "52WeekLowDate"},
        {"52-Week High Date", "52WeekHighDate"},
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
        {"50-Day Moving Average", "50DayMovingAverage"},
        {"200-Day Moving Average", "200DayMovingAverage"},
        {"50-Day Moving Average", "MA50"},
        {"200-Day Moving Average", "MA200"},
        {"50-Day Moving Average", "FiftydayMovingAverage"},
        {"200-Day Moving Average", "TwoHundredDayMovingAverage"},
        {"Change from 50-Day Moving Average", "ChangeFrom50DayMovingAverage"},
        {"Change from 50-Day Moving Average", "ChangeFromMA50"},
        {"Change from 50-Day Moving Average", "ChangeFromFiftyDayMovingAverage"},
        {"Change from 200-Day Moving Average", "ChangeFrom200DayMovingAverage"},
        {"Change from 200-Day Moving Average", "ChangeFromMA200"},
        {"Change from 200-Day Moving Average", "ChangeFromTwoHundredDayMovingAverage"},
        {"% Change from 50-Day Moving Average", "%ChangeFrom50DayMovingAverage"},
        {"% Change from 50-Day Moving Average", "PercentChangeFrom50DayMovingAverage"},
        {"% Change from 50-Day Moving Average", "PercentChangeFromMA50"},
        {"% Change from 50-Day Moving Average", "PercentChangeFromFiftyDayMovingAverage"},
        {"% Change from 200-Day Moving Average", "%ChangeFrom200DayMovingAverage"},
        {"% Change from 200-Day Moving Average", "PercentChangeFrom200DayMovingAverage"},
        {"% Change from 200-Day Moving Average", "PercentChangeFromMA200"},
        {"% Change from 200-Day Moving Average", "PercentChangeFromTwoHundredDayMovingAverage"},
        {"Average Daily Volume", "AverageDailyVolume"},
        {"Average Daily Volume", "Avg Vol (3 month)"},
        {"Market Cap", "MarketCap"},
        {"Market Cap", "MarketCapitalization"},
        {"Earnings/Share", "EPS"},
        {"Earnings/Share", "EarningsShare"},
        {"Earnings/Share", "Diluted EPS"},
        {"Earnings/Share", "DilutedEPS"},
        {"P/E Ratio", "PE"},
        {"P/E Ratio", "P/E"},
        {"P/E Ratio", "PE Ratio"},
        {"P/E Ratio", "PERatio"},
        {"P/E Ratio", "Trailing P/E"},
        {"P/E Ratio", "TrailingPE"},
        {"PEG Ratio", "PEGRatio"},
        {"PEG Ratio", "PEG"},
        {"Price/Sales", "PriceSales"},
        {"Price/Sales", "P/S"},
        {"Price/Sales", "PS"},
        {"Price/Book", "PriceBook"},
        {"Book Value", "BookValue"},
        {"Book Value", "Book Value Per Share"},
        {"Book Value", "BookValuePerShare"},
        {"One Year Target Price", "OneYearTargetPrice"},
        {"One Year Target Price", "OneYrTargetPrice"},
        {"EPS Estimate Current Year", "EPSEstimateCurrentYear"},
        {"EPS Estimate Next Quarter", "EPSEstimateNextQuarter"},
        {"EPS Estimate Next Year", "EPSEstimateNextYear"},
        {"EPS Estimate Current Year", "EPSEstCurrentYear"},
        {"EPS Estimate Next Quarter", "EPSEstNextQuarter"},
        {"EPS Estimate Next Year", "EPSEstNextYear"},
        {"Price/EPS Estimate Current Year", "P/E Estimate Current Year"},
        {"Price/EPS Estimate Next Year", "P/E Estimate Next Year"},
        {"Price/EPS Estimate Current Year", "PEEstimateCurrentYear"},
        {"Price/EPS Estimate Next Year", "PEEstimateNextYear"},
        {"Price/EPS Estimate Current Year", "PriceEPSEstimateCurrentYear"},
        {"Price/EPS Estimate Next Year", "PriceEPSEstimateNextYear"},
        {"Price/EPS Estimate Current Year", "PriceEPSEstCurrentYear"},
        {"Price/EPS Estimate Next Year", "PriceEPSEstNextYear"},
        {"Short Ratio", "ShortRatio"},
        {"Dividend Pay Date", "DividendPayDate"},
        {"Dividend Pay Date", "Dividend Date"},
        {"Dividend Pay Date", "DividendDate"},
        {"Dividend Pay Date", "DividendPayDate2"},
        {"Ex-Dividend Date", "ExDividendDate"},
        {"Ex-Dividend Date", "ExDividendDate2"},
        {"Dividend/Share", "DividendShare"},
        {"Dividend Yield", "DividendYield"},
        {"Dividend/Share", "Forward Annual Dividend Rate"},
        {"Dividend Yield", "Forward Annual Dividend Yield"},
        {"Company Name", "CompanyName"},
        {"Company Name", "Name"},
        {"Stock Exchange", "StockExchange"}
    }

    Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider3.Initialize
    End Sub

    ''' <summary>
    ''' Writes every row as alias → canonical name into the caller's dictionary and overwrites any
    ''' entry already held under that alias. A Nothing dictionary is ignored.
    ''' </summary>
    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        If synonyms IsNot Nothing Then
            ' GetLength(0) is the number of rows, so each alias row is visited once.
            For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
                synonyms(ColumnSynonyms(i, 1)) = ColumnSynonyms(i, 0)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the first key is used. A symbol such as "ABC" gives the file name "ABC.json", and a
    ''' missing or empty first key gives Nothing.
    ''' </summary>
    Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider2.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If

        ' we are assuming that this key will be for a file from MSN Money
        Return keys(0) & ".json"
    End Function

    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider2.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If
        ' The symbol replaces {0} in the query string exactly as given. The chart type and
        ' language stay fixed for every request.
        Dim url As String = "http://finance.services.appex.bing.com/Market.svc/ChartAndQuotes?symbols={0}&chartType=1d&lang=en-US&isCS=true&isVol=false"
        Return String.Format(CultureInfo.InvariantCulture, url, keys(0))
    End Function

    ''' <summary>
    ''' Returns -1 for unusable arguments and -10 when the file cannot be read, is empty, or yields
    ''' no values. It returns 0 after filling values, including the derived fields.
    ''' </summary>
    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider2.GetDataFromFile
        ' Exactly one key is accepted here, even though GetDataKey and GetDataUrl would tolerate
        ' extra keys.
        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 1 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
            Return -1
        End If

        ' read file contents into memory as quickly as possible, to minimize chance of file access conflict
        Dim fileText As String = GetFileText(fileName)
        If String.IsNullOrEmpty(fileText) Then
            Return -10
        End If

        ' Parsed fields are written straight into the caller's dictionary. Entries already there
        ' under the same output names are overwritten.
        GetJsonValues(JsonHelper.ParseJson(fileText), values)
        ' The count includes any entries the dictionary held before the call, so this check only
        ' catches an empty result when the dictionary arrived empty.
        If values.Count = 0 Then
            Return -10
        End If

        ' Runs after parsing because every derived field reads the typed values that GetJsonValues
        ' just stored.
        AddKnownValues(values)
        Return 0
    End Function


    ''' <summary>
    ''' Makes up to three read attempts and returns the whole file text, or Nothing when every
    ''' attempt throws one of the caught exceptions.
    ''' </summary>
    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If

        ' Only the IOException branch waits 100 ms before the next try. A missing file, missing
        ' folder, unsupported path, or denied access is retried immediately.
        For i As Integer = 0 To 2
            Try
                ' Returning from inside the Try ends the loop on the first successful read.
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
                ' file may not have been created yet
            Catch ex As DirectoryNotFoundException
                ' file may not have been created yet
            Catch ex As NotSupportedException
            Catch ex As UnauthorizedAccessException
            Catch ex As Security.SecurityException
            Catch ex As IOException
                ' file may be locked by another process
                Thread.Sleep(100)
            End Try
        Next

        ' Reached only after three failed attempts. GetDataFromFile treats this the same as an
        ' empty file and returns -10.
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects parsed JSON shaped as a list whose first element is an object holding a "Quotes"
    ''' object. Any other shape leaves values unchanged. Each field table is then looked up by its
    ''' keys in the quote object, and conversions follow the table's type.
    ''' </summary>
    Friend Shared Sub GetJsonValues(jsonObject As Object, values As IDictionary(Of String, Object))
        If jsonObject IsNot Nothing Then
            If TypeOf (jsonObject) Is IList(Of Object) Then
                ' Only the first element of the top-level list is read, so one call handles one
                ' symbol's quote.
                jsonObject = DirectCast(jsonObject, IList(Of Object))(0)
                If TypeOf (jsonObject) Is IDictionary(Of String, Object) Then
                    Dim value As Object = Nothing
                    If DirectCast(jsonObject, IDictionary(Of String, Object)).TryGetValue("Quotes", value) Then
                        Dim quotes As IDictionary(Of String, Object) = DirectCast(value, IDictionary(Of String, Object))

                        ' extract string values, surrounded in quotes, to eliminate comma confusion
                        For Each item As KeyValuePair(Of String, String) In StringFields
                            If quotes.TryGetValue(item.Key, value) Then
                                ' CStr accepts whatever object the parser produced for the field.
                                ' Numbers become their text form before being stored.
                                Dim textValue As String = CStr(value)
                                ' A quoted value loses its first and last characters, for example
                                ' "\"ABC Corp\"" becomes "ABC Corp".
                                If textValue IsNot Nothing AndAlso textValue.StartsWith("""", StringComparison.Ordinal) Then
                                    textValue = textValue.Substring(1, textValue.Length - 2)
                                End If
                                values(item.Value) = textValue
                            End If
                        Next

                        ' extract numeric values
                        For Each item As KeyValuePair(Of String, String) In DoubleFields
                            Dim numericValue As Double
                            If quotes.TryGetValue(item.Key, value) AndAlso
                               Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, numericValue) Then
                                ' Stored as a Double, which AddKnownValues relies on when it
                                ' applies CDbl.
                                values(item.Value) = numericValue
                            End If
                        Next

                        ' extract percentage values
                        For Each item As KeyValuePair(Of String, String) In PercentFields
                            Dim numericValue As Double
                            If quotes.TryGetValue(item.Key, value) AndAlso
                               Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, numericValue) Then
                                ' Dividing by 100 turns a percent into a fraction: 2.5 becomes
                                ' 0.025.
                                values(item.Value) = numericValue / 100
                            End If
                        Next

                        ' extract date values
                        Dim dateValue As DateTime
                        For Each item As KeyValuePair(Of String, String) In DateFields
                            If quotes.TryGetValue(item.Key, value) Then
                                Dim textValue As String = CStr(value)
                                If textValue IsNot Nothing AndAlso textValue.StartsWith("""", StringComparison.Ordinal) Then
                                    textValue = textValue.Substring(1, textValue.Length - 2)
                                End If
                                ' NoCurrentDateDefault keeps the result a date at midnight. The
                                ' trade time is added later in AddKnownValues.
                                If DateTime.TryParseExact(textValue, New String() {"dd-MM-yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
                                    values(item.Value) = dateValue
                                End If
                            End If
                        Next

                        ' extract time values
                        Dim timeValue As TimeSpan
                        For Each item As KeyValuePair(Of String, String) In TimeFields
                            If quotes.TryGetValue(item.Key, value) Then
                                Dim textValue As String = CStr(value)
                                If textValue IsNot Nothing AndAlso textValue.StartsWith("""", StringComparison.Ordinal) Then
                                    textValue = textValue.Substring(1, textValue.Length - 2)
                                End If
                                ' The constant format accepts forms such as hh:mm:ss, optionally
                                ' with days and fractional seconds. A value that does not fit is
                                ' skipped.
                                If TimeSpan.TryParseExact(textValue, New String() {"c"}, CultureInfo.InvariantCulture, TimeSpanStyles.None, timeValue) Then
                                    values(item.Value) = timeValue
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds fields computed from values already converted to Double, DateTime or TimeSpan. Each
    ''' field is written only when all of its inputs are present, and existing values are never
    ''' removed.
    ''' </summary>
    Private Shared Sub AddKnownValues(values As IDictionary(Of String, Object))
        ' add LastTradeDateTime
        Dim lastTradeDate As Object = Nothing
        Dim lastTradeTime As Object = Nothing
        ' Both the date and the time must exist, and the date must already be a DateTime, before a
        ' combined timestamp is built.
        If values.TryGetValue("Last Trade Date", lastTradeDate) AndAlso
           values.TryGetValue("Last Trade Time", lastTradeTime) AndAlso
           TypeOf (lastTradeDate) Is DateTime Then
            ' A DateTime time contributes only its TimeOfDay. A TimeSpan, which is the type
            ' GetJsonValues produces, is added as is, so midnight plus 14:30:00 gives 14:30 on the
            ' trade date.
            If TypeOf (lastTradeTime) Is DateTime Then
                values("Last Trade DateTime") = CDate(lastTradeDate).Add(CDate(lastTradeTime).TimeOfDay)
            ElseIf TypeOf (values("Last Trade Time")) Is TimeSpan Then
                values("Last Trade DateTime") = CDate(lastTradeDate).Add(CType(lastTradeTime, TimeSpan))
            End If
        End If

        Dim lastPrice As Object = Nothing
        Dim yearLow As Object = Nothing
        Dim yearHigh As Object = Nothing
        ' 52-week low used
        values.TryGetValue("Last Trade Price", lastPrice)
        ' Requiring a low above zero avoids division by zero. With a last price of 110 and a low
        ' of 100, the change is 10 and the percent change is 0.1.
        If values.TryGetValue("52-Week Low", yearLow) AndAlso yearLow IsNot Nothing AndAlso CDbl(yearLow) > 0 AndAlso
           lastPrice IsNot Nothing Then
            values("Change from 52-Week Low") = CDbl(lastPrice) - CDbl(yearLow)
            values("% Change from 52-Week Low") = (CDbl(lastPrice) - CDbl(yearLow)) / CDbl(yearLow)
        End If
        ' 52-week high used
        If values.TryGetValue("52-Week High", yearHigh) AndAlso yearHigh IsNot Nothing AndAlso CDbl(yearHigh) > 0 AndAlso
           lastPrice IsNot Nothing Then
            ' With a last price of 110 and a high of 120, the change is -10 and the percent change
            ' is about -0.0833. The result is negative whenever the price is below the high.
            values("Change from 52-Week High") = CDbl(lastPrice) - CDbl(yearHigh)
            values("% Change from 52-Week High") = (CDbl(lastPrice) - CDbl(yearHigh)) / CDbl(yearHigh)
        End If
        ' 52-week low and high used
        If yearLow IsNot Nothing AndAlso yearHigh IsNot Nothing Then
            ' Needs only that both values were found, not that they passed the positive checks
            ' above. "F" gives two decimals, so 100 and 120 become "100.00 - 120.00".
            values("52-Week Range") = CDbl(yearLow).ToString("F", CultureInfo.InvariantCulture) & " - " &
                                      CDbl(yearHigh).ToString("F", CultureInfo.InvariantCulture)
        End If

        Dim daysLow As Object = Nothing
        Dim daysHigh As Object = Nothing
        ' day low and high used
        If values.TryGetValue("Days Low", daysLow) AndAlso daysLow IsNot Nothing AndAlso
           values.TryGetValue("Days High", daysHigh) AndAlso daysHigh IsNot Nothing Then
            ' Built only when both the day's low and high exist, using the same two-decimal
            ' format, for example "98.50 - 101.25".
            values("Days Range") = CDbl(daysLow).ToString("F", CultureInfo.InvariantCulture) & " - " &
                                   CDbl(daysHigh).ToString("F", CultureInfo.InvariantCulture)
        End If

        ' BidX and AskX unknown, they simply combine Bid and Ask with the Sizes
        Dim bid As Object = Nothing
        Dim ask As Object = Nothing
        Dim bsize As Object = Nothing
        Dim asize As Object = Nothing
        If values.TryGetValue("Bid", bid) AndAlso values.TryGetValue("Bid Size", bsize) AndAlso
           bid IsNot Nothing AndAlso bsize IsNot Nothing Then
            ' The price is formatted with two decimals and the size with its default ToString, so
            ' a bid of 10.5 with size 200 gives "10.50x200".
            values("BidX") = CDbl(bid).ToString("F", CultureInfo.InvariantCulture) & "x" & bsize.ToString()
        End If
        If values.TryGetValue("Ask", ask) AndAlso values.TryGetValue("Ask Size", asize) AndAlso
           ask IsNot Nothing AndAlso asize IsNot Nothing Then
            ' Built the same way as BidX: an ask of 10.6 with size 300 gives "10.60x300".
            values("AskX") = CDbl(ask).ToString("F", CultureInfo.InvariantCulture) & "x" & asize.ToString()
        End If

    End Sub

End Class
