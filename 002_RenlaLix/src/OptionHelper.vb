' Turns caller keys into option parameters and option codes, and adjusts symbols. A code here is
' the root, six yyMMdd date digits, a type letter and the strike times 1000 as 8 digits.
' ParseOptionCode reads that layout and GetYahooOptionCode writes it. GetOptionParameters accepts
' either one code or four separate keys and fills its ByRef outputs only as far as parsing
' succeeds, so callers check the symbol before using the rest.
Imports System.Globalization

Public Class OptionHelper
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Accepts one key (an option code) or four keys (symbol, expiration, strike, type). Any other
    ''' count leaves every output unchanged.
    ''' </summary>
    Friend Shared Sub GetOptionParameters(keys As IList(Of String), ByRef optionCode As String, ByRef symbol As String, ByRef expDate As Date, ByRef strike As Double, ByRef optionType As String)

        If keys.Count = 1 Then
            ' Carriage returns and line feeds are removed so a pasted code still parses.
            optionCode = keys(0).Replace(ChrW(&HD), "").Replace(ChrW(&HA), "")
            ParseOptionCode(optionCode, symbol, expDate, strike, optionType)
        ElseIf keys.Count = 4 Then
            Dim d As Double = 0.0
            ' The expiration is tried against the listed exact formats first, then as an OLE
            ' Automation date serial number. Failure returns before the symbol is set.
            If Not Date.TryParseExact(keys(1), {"yyyy-MM-dd", "yyMMdd", "MMMdd,yy", "MMMdd\'yy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, expDate) Then
                If Not Double.TryParse(keys(1), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    Return
                End If
                Try
                    expDate = Date.FromOADate(d)
                Catch ex As ArgumentException
                    Return
                End Try
            End If

            If String.Equals(keys(3), "C", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "CALL", StringComparison.OrdinalIgnoreCase) Then
                optionType = "CALL"
            ElseIf String.Equals(keys(3), "P", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "PUT", StringComparison.OrdinalIgnoreCase) Then
                optionType = "PUT"
            Else
                Return
            End If

            ' The symbol and code are set only after the strike parses, so an empty symbol signals
            ' failure to callers even though the date and type may already be filled.
            If Double.TryParse(keys(2), NumberStyles.Float, CultureInfo.InvariantCulture, strike) Then
                symbol = keys(0)
                optionCode = GetYahooOptionCode(symbol, expDate, strike, optionType)
            End If
        End If
    End Sub

    Friend Shared Sub ParseOptionCode(ByRef optionCode As String, ByRef symbol As String, ByRef expDate As Date, ByRef strike As Double, ByRef optionType As String)
        If String.IsNullOrEmpty(optionCode) Then
            Return
        End If

        ' Finds the first of two marker characters, then the next type character from there. An
        ' index below 7 rejects codes with no room for a root plus the six date digits before the
        ' type.
        Dim index As Integer = optionCode.IndexOfAny(New Char() {ChrW(&H31), ChrW(&H32)})
        If index < 0 Then
            Return
        End If

        index = optionCode.IndexOfAny(New Char() {ChrW(67), ChrW(80)}, index)
        If index < 7 Then
            Return
        End If

        ' The type is assigned before the date and strike are checked, so a failed parse can still
        ' leave optionType set while symbol stays empty.
        If optionCode.Substring(index, 1) = ChrW(67) Then
            optionType = "CALL"
        Else
            optionType = "PUT"
        End If

        If Not (Date.TryParseExact(optionCode.Substring(index - 6, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, expDate) AndAlso
            Double.TryParse(optionCode.Substring(index + 1), NumberStyles.AllowLeadingWhite, CultureInfo.InvariantCulture, strike)) Then Return

        ' Strike digits without a separator are scaled by their count: 8 digits such as 00150500
        ' give 150.5, while 7 and 6 digits divide by 100 and by 10.
        Select Case optionCode.Substring(index + 1).Length
            Case 8
                strike = strike / 1000
            Case 7
                strike = strike / 100
            Case 6
                strike = strike / 10
        End Select

        ' The symbol is everything before the six date digits. A leading ChrW(&H2E) is dropped
        ' unless it is the whole symbol.
        symbol = optionCode.Substring(0, index - 6)
        If symbol.Length > 1 AndAlso symbol.StartsWith(ChrW(&H2E), StringComparison.Ordinal) Then
            symbol = symbol.Substring(1)
        End If

        ' A leading ChrW(&H5E) is removed from both the code and the symbol, so the code written
        ' back through ByRef matches the stripped symbol.
        If optionCode.StartsWith(ChrW(&H5E), StringComparison.Ordinal) Then
            optionCode = optionCode.Substring(1)
            symbol = symbol.Substring(1)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty symbol. The type is reduced to its uppercased first letter, so
    ''' CALL and PUT give single letters.
    ''' </summary>
    Friend Shared Function GetYahooOptionCode(symbol As String, expDate As Date, strike As Double, optionType As String) As String
        If String.IsNullOrEmpty(symbol) Then
            Return Nothing
        End If
        If symbol.StartsWith(ChrW(&H5E), StringComparison.Ordinal) Then
            symbol = symbol.Substring(1)
        End If

        ' A symbol with exactly four ChrW(&H2E)-separated parts is replaced by its third part.
        ' Other shapes are used whole.
        Dim parts As String() = symbol.Split(New String() {ChrW(&H2E)}, StringSplitOptions.None)
        If parts.Length = 4 Then
            symbol = parts(2)
        End If

        ' The strike is multiplied by 1000 and zero-padded to 8 digits. For example, 150.5 becomes
        ' 00150500, which ParseOptionCode turns back into 150.5.
        Return symbol.ToUpperInvariant() & expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) & optionType.Substring(0, 1).ToUpperInvariant() & (strike * 1000).ToString("00000000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Uses the same four-part rule as GetYahooOptionCode, without stripping a leading character or
    ''' changing case.
    ''' </summary>
    Friend Shared Function GetMsnMoneyStockSymbol(symbol As String) As String
        If String.IsNullOrEmpty(symbol) Then
            Return symbol
        End If
        Dim parts As String() = symbol.Split(New String() {ChrW(&H2E)}, StringSplitOptions.None)
        If parts.Length = 4 Then
            symbol = parts(2)
        End If
        Return symbol
    End Function

    ''' <summary>
    ''' Drops one trailing ChrW(&amp;H37) or ChrW(&amp;H31) character. Empty or Nothing is returned
    ''' as given.
    ''' </summary>
    Friend Shared Function GetStockSymbol(symbol As String) As String
        If String.IsNullOrEmpty(symbol) Then
            Return symbol
        End If
        If symbol.EndsWith(ChrW(&H37), StringComparison.Ordinal) OrElse symbol.EndsWith(ChrW(&H31), StringComparison.Ordinal) Then
            Return symbol.Substring(0, symbol.Length - 1)
        End If
        Return symbol
    End Function

End Class
