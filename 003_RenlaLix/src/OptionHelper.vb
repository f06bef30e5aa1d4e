' Converts between option contract codes and their parts. A code is the symbol, a yyMMdd expiry, C
' or P, and the strike times 1000 in eight digits. GetOptionParameters takes either one key, a
' whole code that ParseOptionCode splits, or four keys (symbol, expiry, strike, type) that
' GetYahooOptionCode joins into a code. Results come back through ByRef parameters. On a parse
' failure the methods return early, and any outputs they have not reached keep their incoming
' values.
Imports System.Globalization

Public Class OptionHelper

  Friend Shared Sub GetOptionParameters(keys As IList(Of String), ByRef optionCode As String, ByRef symbol As String, _
                                        ByRef expDate As Date, ByRef strike As Double, ByRef optionType As String)

    If keys.Count = 1 Then
      ' Carriage returns and line feeds inside the key would otherwise break the fixed offsets
      ' that ParseOptionCode relies on.
      optionCode = keys(0).Replace(ChrW(13), "").Replace(ChrW(10), "")
      ParseOptionCode(optionCode, symbol, expDate, strike, optionType)
    ElseIf keys.Count = 4 Then
      Dim tempDate As Double = 0.0
      ' If none of these date patterns match, the expiry is then read as an OLE Automation serial
      ' number such as 45000.0.
      If Not Date.TryParseExact(keys(1), {"yyyy-MM-dd", "yyMMdd", "MMMdd,yy", "MMMdd\'yy"}, _
                                CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, expDate) Then
        If Not Double.TryParse(keys(1), NumberStyles.Float, CultureInfo.InvariantCulture, tempDate) Then
          Return
        Else
          Try
            expDate = Date.FromOADate(tempDate)
          Catch ex As ArgumentException
            Return
          End Try
        End If
      End If

      ' Any type other than C, CALL, P or PUT, in any letter case, stops processing before the
      ' strike is read.
      If String.Equals(keys(3), "C", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "CALL", StringComparison.OrdinalIgnoreCase) Then
        optionType = "CALL"
      ElseIf String.Equals(keys(3), "P", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "PUT", StringComparison.OrdinalIgnoreCase) Then
        optionType = "PUT"
      Else
        Return
      End If

      ' symbol and optionCode are assigned only when the strike parses, so a bad strike still
      ' leaves expDate and optionType set.
      If Double.TryParse(keys(2), NumberStyles.Float, CultureInfo.InvariantCulture, strike) Then
        symbol = keys(0)
        optionCode = GetYahooOptionCode(symbol, expDate, strike, optionType)
      End If

    End If


  End Sub

  Friend Shared Sub ParseOptionCode(optionCode As String, ByRef symbol As String, ByRef expDate As Date, ByRef strike As Double, ByRef optionType As String)
    If Not String.IsNullOrEmpty(optionCode) Then
      Dim callPutIndex As Integer
      'Look for "1" or "2" in the name - one would obviously appear with time to expiration
      callPutIndex = optionCode.IndexOfAny(New Char() {"1"c, "2"c})
      If callPutIndex >= 0 Then
        'We know that a "1" or a "2" exists, so look for "C" or "P" from the string starting at that point.
        'We couldn't just start looking for "C" or "P" at the beginning because we wouldn't know if the symbol contains a "C" or a "P"
        callPutIndex = optionCode.IndexOfAny(New Char() {"C"c, "P"c}, callPutIndex)
        ' Requiring index 7 or higher keeps six date digits plus at least one symbol character
        ' before the C or P. For example, in "AAPL240119C00150000" the search finds "2" at index 4
        ' and "C" at index 10.
        If callPutIndex >= 7 Then
          If optionCode.Substring(callPutIndex, 1) = "C" Then
            optionType = "CALL"
          Else
            optionType = "PUT"
          End If
          If Date.TryParseExact(optionCode.Substring(callPutIndex - 6, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, expDate) AndAlso
             Double.TryParse(optionCode.Substring(callPutIndex + 1), NumberStyles.AllowLeadingWhite, CultureInfo.InvariantCulture, strike) Then
            ' The divisor depends on the number of strike digits. In the example above, "00150000"
            ' has 8 digits, giving 150000 / 1000 = 150. Other lengths are left unscaled.
            Select Case optionCode.Substring(callPutIndex + 1).Length
              Case 8
                strike = strike / 1000.0
              Case 7
                strike = strike / 100.0
              Case 6
                strike = strike / 10.0
            End Select
            symbol = optionCode.Substring(0, callPutIndex - 6)
            ' A leading "." and then a leading "^" are each stripped at most once, and only when
            ' characters remain after stripping.
            If symbol.Length > 1 AndAlso symbol.StartsWith(".", StringComparison.Ordinal) Then
              symbol = symbol.Substring(1)
            End If
            If symbol.Length > 1 AndAlso symbol.StartsWith("^", StringComparison.Ordinal) Then
              symbol = symbol.Substring(1)
            End If
          End If
        End If
      End If
    End If
  End Sub

  Friend Shared Function GetYahooOptionCode(symbol As String, expDate As Date, strike As Double, optionType As String) As String
    Dim keys As String
    If String.IsNullOrEmpty(symbol) Then
      keys = Nothing
    Else
      If symbol.StartsWith("^", StringComparison.Ordinal) Then
        symbol = symbol.Substring(1)
      End If
      ' A four-part dotted symbol is reduced to its third part, so "a.b.XYZ.d" becomes "XYZ".
      Dim symbolParts As String() = symbol.Split(New String() {"."}, StringSplitOptions.None)
      If symbolParts.Length = 4 Then
        symbol = symbolParts(2)
      End If
      ' A strike of 12.5 becomes "00012500", and "CALL" contributes "C". A strike of 100000 or
      ' more produces more than eight digits.
      keys = symbol.ToUpperInvariant() & expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) _
             & optionType.Substring(0, 1).ToUpperInvariant() & (strike * 1000).ToString("00000000", CultureInfo.InvariantCulture)
    End If

    Return keys
  End Function

  Friend Shared Function GetMsnMoneyStockSymbol(symbol As String) As String
    If String.IsNullOrEmpty(symbol) Then
      Return symbol
    End If
    ' Applies the same four-part dotted rule as GetYahooOptionCode, but without removing "^" and
    ' without upper-casing.
    Dim symbolParts As String() = symbol.Split(New String() {"."}, StringSplitOptions.None)
    If symbolParts.Length = 4 Then
      symbol = symbolParts(2)
    End If
    Return symbol
  End Function

  Friend Shared Function GetStockSymbol(symbol As String) As String
    If String.IsNullOrEmpty(symbol) Then
      Return symbol
    End If
    ' Drops one trailing "7" or "1", so "ABC7" becomes "ABC". Any other symbol is returned
    ' unchanged.
    If symbol.EndsWith("7", StringComparison.Ordinal) OrElse symbol.EndsWith("1", StringComparison.Ordinal) Then
      Return symbol.Substring(0, symbol.Length - 1)
    End If
    Return symbol
  End Function

End Class
