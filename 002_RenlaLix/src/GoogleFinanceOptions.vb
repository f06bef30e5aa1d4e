' Builds the cache file name and request address for one option's chain, then reads a saved chain
' file and fills a values dictionary for that option. GetDataKey, GetDataUrl and GetDataFromFile
' each turn the keys into a symbol, expiration, strike and type through
' OptionHelper.GetOptionParameters, and each treats an empty symbol as unusable keys.
' GetDataFromFile writes the values it can derive from the keys, finds the call or put section,
' and cuts out the brace-delimited object that holds the option's code. It passes that object to
' GetValues, then records neighboring strikes. The shared DeletedDataFiles set lets a file that
' lacks the needed section be deleted once and then answered with static values only.
Imports System.Globalization
Imports System.IO

Public Class GoogleFinanceOptions
    Implements IDataProvider3

    ''' <summary>
    ''' Shared by all instances and compared case-insensitively: names of chain files deleted
    ''' because the needed section was missing. A successful section lookup removes the name, so the
    ''' same file can be deleted again if a later read finds the section gone.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Each row is a canonical name in column 0 and an alternate spelling in column 1. A canonical
    ''' name can repeat across rows, but each alternate appears only once.
    ''' </summary>
    Private Shared ColumnSynonyms As String(,) = {
     {"OptionCode", "Option Code"},
     {"OptionSymbol", "Option Symbol"},
     {"StockExchange", "Stock Exchange"},
     {"ChangeInPercent", "Change in Percent"},
     {"ChangeInPercent", "PercentChange"},
     {"ChangeInPercent", "Percent Change"},
     {"ChangeInPercent", "ChangePercent"},
     {"ChangeInPercent", "Change Percent"},
     {"ChangeInPercent", "% Change"},
     {"PreviousClose", "PrevClose"},
     {"PreviousClose", "Prev Close"},
     {"PreviousClose", "Previous Close"},
     {"ExpDate", "Exp Date"},
     {"ExpDate", "Expire Date"},
     {"ExpDate", "ExpireDate"},
     {"ExpDate", "Exp"},
     {"ExpDate", "Expiry"},
     {"OpenInt", "Open Int"},
     {"OpenInt", "Open Interest"},
     {"OpenInt", "OpenInterest"}
 }

    Public Sub New()
    End Sub

    Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider3.Initialize
    End Sub

    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        If synonyms IsNot Nothing Then
            For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
                ' Keyed by the alternate and pointing to the canonical name, for example "Open
                ' Interest" to "OpenInt". An entry the caller already had under the same alternate
                ' is overwritten.
                synonyms(ColumnSynonyms(i, 1)) = ColumnSynonyms(i, 0)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the keys give no symbol. Otherwise every option with the same stock
    ''' root and expiration maps to one file, because strike and type are left out of the name.
    ''' </summary>
    Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider3.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 Then
            Return Nothing
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As Date = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If String.IsNullOrEmpty(symbol) Then
            Return Nothing
        End If

        ' For example, symbol ABC7 drops its trailing character to give ABC-yyMMdd.json, with the
        ' expiration's two-digit year, month and day.
        Return OptionHelper.GetStockSymbol(symbol) & "-" & expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) & ".json"
    End Function

    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider3.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 Then
            Return Nothing
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As Date = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If String.IsNullOrEmpty(symbol) Then
            Return Nothing
        End If

        ' The query uses the full symbol, whose trailing character is not stripped, and the
        ' expiration split into day, month and year. Invariant culture keeps the numbers free of
        ' locale formatting.
        Return String.Format(CultureInfo.InvariantCulture, "http://www.google.com/finance/option_chain?q={0}&expd={1}&expm={2}&expy={3}&authuser=0&output=json", symbol, expDate.Day, expDate.Month, expDate.Year)
    End Function

    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider3.GetDataFromFile
        ' Return codes: -1 means unusable arguments or keys, -10 means no usable file text (the
        ' file may also have been deleted), and 0 means values were filled, possibly only the
        ' static ones.
        If keys Is Nothing OrElse keys.Count = 0 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
            Return -1
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As Date = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If String.IsNullOrEmpty(symbol) Then
            Return -1
        End If

        Dim text As String = ProviderHelper.GetFileText(fileName)
        If String.IsNullOrEmpty(text) Then
            Return -10
        End If

        ' The generated code is stored as OptionCode and is also the exact text searched for
        ' below, so its format must match how codes appear in the chain file.
        Dim yahooCode As String = OptionHelper.GetYahooOptionCode(symbol, expDate, strike, optionType)
        values("OptionCode") = yahooCode
        values("OptionSymbol") = symbol
        ' These static values are written before any parsing, so they are present even on the
        ' static-only and neighbor-scan paths below.
        values("Symbol") = If(symbol.EndsWith("7", StringComparison.Ordinal) OrElse symbol.EndsWith("1", StringComparison.Ordinal), symbol.Substring(0, symbol.Length - 1), symbol)
        values("ExpDate") = expDate
        values("Strike") = strike
        values("Type") = optionType

        Dim startIndex As Integer
        ' GetOptionParameters only produces CALL, PUT or leaves the type unset. An unset type
        ' falls to -1 and is handled like a missing section.
        Select Case optionType
            Case "CALL"
                startIndex = text.IndexOf("calls:" & ChrW(&H5B), StringComparison.Ordinal)
            Case "PUT"
                startIndex = text.IndexOf("puts:" & ChrW(&H5B), StringComparison.Ordinal)
            Case Else
                startIndex = -1
        End Select

        ' The chain lacks the section for this type. The first time, the file is deleted and -10
        ' is returned. If the deletion was already recorded, only static values are returned.
        If startIndex < 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                Try
                    DeletedDataFiles.Add(fileName)
                    File.Delete(fileName)
                Catch ex As Exception
                End Try
                Return -10
            End If

            values("rtd_StaticValues") = 1
            Return 0
        End If

        ' The section was found, so any earlier deletion record is cleared.
        DeletedDataFiles.Remove(fileName)

        ' The search starts at the type's section, so a code with the same text earlier in the
        ' file is not matched.
        Dim optionIndex As Integer = text.IndexOf(yahooCode, startIndex, StringComparison.Ordinal)
        If optionIndex < 0 Then
            values("rtd_StaticValues") = 1
            ' The exact code is absent, so only nearby listed strikes are reported, based on codes
            ' that share root, expiration and type.
            FindNeighborStrikesByScan(text, yahooCode, values)
            Return 0
        End If

        ' The option's object is taken as running from the last opening brace before the code to
        ' the first closing brace after it. This needs the object to contain no nested braces.
        optionIndex = text.Substring(0, optionIndex).LastIndexOf("{", StringComparison.Ordinal)
        GetValues(text.Substring(optionIndex, text.IndexOf("}", optionIndex, StringComparison.Ordinal) - optionIndex + 1), values)
        FindNeighborStrikes(text, optionIndex, values)
        Return 0
    End Function

    ''' <summary>
    ''' Sets Strike-0 and Strike+0 to the requested strike. It then reads the strike values of the
    ''' objects just before and just after the option's object, keeping them only if they are lower
    ''' or higher respectively.
    ''' </summary>
    Private Shared Sub FindNeighborStrikes(text As String, optionIndex As Integer, values As IDictionary(Of String, Object))
        Dim pivotStrike As Double = CDbl(values("Strike"))
        values("Strike-0") = pivotStrike
        values("Strike+0") = pivotStrike

        ' optionIndex is the opening brace of this option's object, so the last strike token
        ' before it belongs to the previous object. The value starts 9 characters after the token
        ' and runs to the next ChrW(&H22).
        Dim index As Integer = text.Substring(0, optionIndex).LastIndexOf(",strike:", StringComparison.Ordinal)
        If index > 0 Then
            Dim index2 As Integer = text.IndexOf(ChrW(&H22), index + 9)
            Dim strike As Double
            If Double.TryParse(text.Substring(index + 9, index2 - index - 9), strike) AndAlso strike < pivotStrike Then
                values("Strike-1") = strike
            End If
        End If

        ' The first strike token at or after optionIndex is this option's own. The second search
        ' skips past it to reach the following object's strike.
        index = text.IndexOf(",strike:", optionIndex, StringComparison.Ordinal)
        index = text.IndexOf(",strike:", index + 1, StringComparison.Ordinal)
        If index > 0 Then
            Dim index2 As Integer = text.IndexOf(ChrW(&H22), index + 9)
            Dim strike As Double
            If Double.TryParse(text.Substring(index + 9, index2 - index - 9), strike) AndAlso strike > pivotStrike Then
                values("Strike+1") = strike
            End If
        End If
    End Sub

    ''' <summary>
    ''' Used when the exact code is missing. The loop walks, in file order, every code that starts
    ''' with the same root, expiration and type. Because the strike part is a fixed 8-digit
    ''' zero-padded field, comparing equal-length strings orders them by strike.
    ''' </summary>
    Private Shared Sub FindNeighborStrikesByScan(text As String, optionCode As String, values As IDictionary(Of String, Object))
        Dim codeBase As String = GetOptionCodeBase(optionCode)
        If String.IsNullOrEmpty(codeBase) Then
            Return
        End If
        ' A four-character token that precedes each option code in the text. It is prefixed to
        ' both the search text and the pivot text, so matches are anchored to the start of a code.
        Dim sToken As String = ChrW(44) & ChrW(115) & ChrW(58) & ChrW(&H22)
        Dim searchText As String = sToken & codeBase
        Dim pivotText As String = sToken & optionCode
        Dim pivotLength As Integer = pivotText.Length
        Dim index As Integer = text.IndexOf(searchText, StringComparison.Ordinal)
        Dim lIndex As Integer = -1
        Dim pIndex As Integer = -1
        Dim uIndex As Integer = -1
        ' The loop keeps the last lower match and stops at the first higher one. With codes listed
        ' in ascending strike order, these are the nearest neighbors on each side.
        While index >= 0
            Dim sym As String = text.Substring(index, pivotLength)
            If sym < pivotText Then
                lIndex = index
            ElseIf sym > pivotText Then
                uIndex = index
                Exit While
            Else
                pIndex = index
            End If
            index = text.IndexOf(searchText, index + 1, StringComparison.Ordinal)
        End While

        Dim letter As Double
        Dim pivot As Double
        Dim higher As Double
        If lIndex >= 0 Then
            ' The slice after the prefix has the length of the strike digits, for example 8
            ' characters such as 00100000, which GetOptionStrike turns into 100.
            letter = GetOptionStrike(text.Substring(lIndex + searchText.Length, optionCode.Length - codeBase.Length))
            values("Strike-1") = letter
        End If
        If uIndex >= 0 Then
            higher = GetOptionStrike(text.Substring(uIndex + searchText.Length, optionCode.Length - codeBase.Length))
            values("Strike+1") = higher
        End If
        If pIndex >= 0 Then
            pivot = GetOptionStrike(text.Substring(pIndex + searchText.Length, optionCode.Length - codeBase.Length))
            values("Strike-0") = pivot
            values("Strike+0") = pivot
            values("Strike~0") = pivot
        Else
            ' No exact match. letter and higher stay 0 when no lower or higher code was found, and
            ' a 0 is not written.
            If letter > 0 Then
                values("Strike-0") = letter
            End If
            If higher > 0 Then
                values("Strike+0") = higher
            End If
            pivot = CDbl(values("Strike"))
            ' Picks the nearest listed strike and breaks ties toward the higher one. For example,
            ' requested 102 with neighbors 100 and 105 gives 2 < 3, so 100. With no higher code,
            ' the lower one (or 0) is used.
            If uIndex < 0 OrElse pivot - letter < higher - pivot Then
                values("Strike~0") = letter
            Else
                values("Strike~0") = higher
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the uppercased prefix through the type character, or Nothing when that character is
    ''' absent or sits before index 7. It uses the same search rule as OptionHelper.ParseOptionCode.
    ''' </summary>
    Private Shared Function GetOptionCodeBase(optionCode As String) As String
        If String.IsNullOrEmpty(optionCode) Then
            Return Nothing
        End If
        Dim index As Integer = optionCode.IndexOfAny(New Char() {ChrW(&H31), ChrW(&H32)})
        If index < 0 Then Return Nothing
        index = optionCode.IndexOfAny(New Char() {ChrW(67), ChrW(80)}, index)
        If index < 7 Then
            Return Nothing
        End If
        Return optionCode.Substring(0, index + 1).ToUpperInvariant
    End Function

    ''' <summary>
    ''' Parses a strike field and returns 0 when it is not a number. A field without a
    ''' ChrW(&amp;H2E) is scaled by its length, so 00150500 (8 characters) gives 150500 / 1000 =
    ''' 150.5.
    ''' </summary>
    Private Shared Function GetOptionStrike(value As String) As Double
        Dim strike As Double
        If Not Double.TryParse(value, strike) Then
            Return 0
        End If
        If value.IndexOf(ChrW(&H2E)) < 0 Then
            Select Case value.Length
                Case 8
                    strike = strike / 1000
                Case 7
                    strike = strike / 100
                Case 6
                    strike = strike / 10
            End Select
        End If
        Return strike
    End Function

    ''' <summary>
    ''' Parses one flat object whose keys are unquoted and whose values are quoted, such as
    ''' {key:"value",...}. It starts at index 1 to skip the opening brace. Only the matched short
    ''' keys are copied, and numbers go through ProviderHelper.GetDouble.
    ''' </summary>
    Private Shared Sub GetValues(text As String, values As IDictionary(Of String, Object))
        Dim startIndex As Integer = 1
        Dim index As Integer = text.IndexOf(ChrW(&H3A))
        Dim bid As Object = Nothing
        Dim ask As Object = Nothing
        Dim last As Object = Nothing
        Dim change As Object = Nothing
        While index >= 0
            ' The value starts two characters after the colon, skipping the colon and the opening
            ' quote, and ends at the next quote. When a value has no closing quote, parsing stops.
            Dim index2 As Integer = text.IndexOf(ChrW(&H22), index + 2)
            If index2 < 0 Then
                Exit While
            End If
            Dim field As String = text.Substring(startIndex, index - startIndex)
            Dim fieldValue As String = text.Substring(index + 2, index2 - index - 2)
            Select Case field
                Case ChrW(&H65)
                    values("StockExchange") = fieldValue
                Case ChrW(&H70)
                    last = ProviderHelper.GetDouble(fieldValue)
                    values("Last") = last
                Case ChrW(&H63)
                    change = ProviderHelper.GetDouble(fieldValue)
                    values("Change") = change
                Case ChrW(&H62)
                    bid = ProviderHelper.GetDouble(fieldValue)
                    values("Bid") = bid
                Case ChrW(&H61)
                    ask = ProviderHelper.GetDouble(fieldValue)
                    values("Ask") = ask
                Case ChrW(&H6F) & ChrW(&H69)
                    values("OpenInt") = ProviderHelper.GetDouble(fieldValue)
                Case ChrW(&H76) & ChrW(&H6F) & ChrW(&H6C)
                    values("Volume") = ProviderHelper.GetDouble(fieldValue)
            End Select
            ' Skips the closing quote and the separator so the next key starts right after them.
            ' This assumes exactly one separator character between pairs.
            startIndex = index2 + 2
            index = text.IndexOf(ChrW(&H3A), startIndex)
        End While
        ' GetDouble can return Nothing or the raw string, so the derived values are computed only
        ' when both inputs are parsed as Doubles. For example, bid 1.2 and ask 1.4 give a Mark of
        ' 1.3.
        If bid IsNot Nothing AndAlso TypeOf (bid) Is Double AndAlso ask IsNot Nothing AndAlso TypeOf (ask) Is Double Then
            values("Mark") = (CDbl(bid) + CDbl(ask)) / 2
        End If
        If last IsNot Nothing AndAlso TypeOf (last) Is Double AndAlso change IsNot Nothing AndAlso TypeOf (change) Is Double Then
            ' The previous close is last minus change, and the percent is a fraction of it. For
            ' example, last 5 and change 0.5 give 4.5 and about 0.111. A zero previous close
            ' writes neither value.
            Dim pClose As Double = CDbl(last) - CDbl(change)
            If pClose <> 0 Then
                values("PreviousClose") = pClose
                values("ChangeInPercent") = CDbl(change) / pClose
            End If
        End If
    End Sub
End Class
