' Turns an HTML page into a (column, row) object array and finds the next page's URL. The parser
' parameters choose one of three routes in ParseText. The first is a Google web search page. The
' second is the date list of a Yahoo option chain page when RootPath is "Dates". The third is an
' HTML table picked by TableIndex, after a Yahoo address book export may be rewritten into a plain
' table. GetNextUrl pages option chains by their date codes and other pages through HtmlNextPage,
' falling back to Utilities.GetNextPageUrl.
Imports System.Text

Public Class ParserHTML
	Implements IParser

    Public Property RootPath As String
    Public Property TableIndex As Integer
    Public Property AsGoogleWebSearch As Boolean
	Private Property MaxDate As Date

	Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
		If parserParameters IsNot Nothing Then
			Dim val As Object = Nothing
			If parserParameters.TryGetValue("RootPath", val) Then RootPath = CType(val, String)
			If parserParameters.TryGetValue("GoogleWebSearch", val) Then AsGoogleWebSearch = CType(val, Boolean)
			If parserParameters.TryGetValue("MaxDate", val) Then MaxDate = CType(val, Date)
			' RootPath "2" gives TableIndex 2, a non-numeric or negative RootPath such as "Dates"
			' gives -1, and with no RootPath it stays 0.
			If Not String.IsNullOrEmpty(RootPath) AndAlso (Not Integer.TryParse(RootPath, TableIndex) OrElse TableIndex < 0) Then TableIndex = -1
		End If
	End Sub

    Friend Shared Function IsHtml(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        ' Only all-lowercase or all-uppercase tags match, and <body must not sit at index 0. The
        ' second test accepts the fragment shape that the address book rewrite's second pattern
        ' reads.
        If (text.IndexOf("<html", StringComparison.Ordinal) >= 0 OrElse text.IndexOf("<HTML", StringComparison.Ordinal) >= 0) AndAlso _
            (text.IndexOf("<body", StringComparison.Ordinal) > 0 OrElse text.IndexOf("<BODY", StringComparison.Ordinal) > 0) Then Return True
        If text.StartsWith("<style ", StringComparison.Ordinal) AndAlso text.EndsWith("</div>", StringComparison.Ordinal) Then Return True
		Return False
	End Function

	Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)
		nextUrl = Nothing
		If AsGoogleWebSearch Then
			HtmlGoogleSearchParser.ParsePage(text, arr)
        ElseIf String.Equals(RootPath, "Dates", StringComparison.OrdinalIgnoreCase) Then
            ParseYahooOptionChainDates(text, arr)
        Else
            ' When the text is an address book export it is rewritten in place, so the table
            ' parser reads the generated name/email table instead.
            PrepareYahooAddressBook(text)
            HtmlTableParser.ParseText(text, arr, TableIndex)
			nextUrl = Nothing
		End If
	End Sub
	Private Sub IParser_ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
		Me.ParseText(text, arr, nextUrl)
	End Sub
	''' <summary>
	''' On entry nextUrl holds the current page's URL, and on exit it holds the next URL or Nothing.
	''' url keeps the original because nextUrl is overwritten.
	''' </summary>
	Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
		If nextUrl IsNot Nothing AndAlso nextUrl.IndexOf("finance.yahoo.com/q/op?", StringComparison.OrdinalIgnoreCase) > 0 Then
			GetYahooOptionsNextLink(text, nextUrl)
		Else
			Dim url As String = nextUrl
			HtmlNextPage.GetNextLink(text, url, nextUrl)
			If String.IsNullOrEmpty(nextUrl) Then
				nextUrl = Utilities.GetNextPageUrl(url)
			End If
		End If
	End Sub

    Friend Shared Function PrepareYahooAddressBook(ByRef text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        If Not (text.Contains("Yahoo! Address Book") OrElse text.Contains("Yahoo Address Book")) Then Return False
        Dim expr As String
        Dim second As Boolean
        ' In the phead layout, the two captured rows are copied raw into one <tr> so that their
        ' own cells become columns. The div layout wraps the name and value in <td> itself.
        If text.Contains("<tr class=""phead""") Then
            expr = "<tr class=\""phead\""[^>]*>(.*?)</tr>.*?<tr>(.*?)</tr>"
        ElseIf text.StartsWith("<style ", StringComparison.Ordinal) AndAlso text.EndsWith("</div>", StringComparison.Ordinal) Then
            expr = "<span.*?<b>(.*?)</b>.*?</span>.*?</div>.*?<br>.*?<div.*?<div.*?<div.*?<div.?>(.*?)</div>"
			second = True
        Else
            Return False
        End If

        Dim regEx As New System.Text.RegularExpressions.Regex(expr)

		Dim yahooAddressValues As New StringBuilder
		yahooAddressValues.AppendLine("<html><body><table>")
		yahooAddressValues.AppendLine("<tr><td>name</td><td>email</td></tr>")
		' CR and LF become spaces because the patterns aren't Singleline, so .*? couldn't
		' otherwise cross a line break.
		For Each match As System.Text.RegularExpressions.Match In regEx.Matches(text.Replace(vbCr, " ").Replace(vbLf, " "))
			yahooAddressValues.Append("<tr>")
			If second Then yahooAddressValues.Append("<td>")
			yahooAddressValues.Append(NormalizeString(match.Groups(1).Value))
			If second Then yahooAddressValues.Append("</td><td>")
			yahooAddressValues.Append(NormalizeString(match.Groups(2).Value))
			If second Then yahooAddressValues.Append("</td>")
			yahooAddressValues.AppendLine("</tr>")
		Next
		yahooAddressValues.AppendLine("</table></body></html>")
		text = yahooAddressValues.ToString()
		Return True
	End Function

	Private Shared Function NormalizeString(ByVal value As String) As String
		' A single pass only, so four spaces become two, not one. "&nbsp" without a semicolon is
		' also replaced.
		Return value.Replace("&nbsp;", " ").Replace("&nbsp", " ").Replace("  ", " ").Trim()
	End Function

    Friend Sub GetYahooOptionsNextLink(ByVal text As String, ByRef nextUrl As String)
        Dim links As New List(Of Tuple(Of String, Date))
        GetYahooDateCodes(text, links)
        Dim sep As String = "&date="
		' Codes are kept in page order. A URL without a date gets the second code. Otherwise the
		' first code wins whose full URL sorts above the current one and whose date is before
		' MaxDate. With codes A, B and C and current date B, C is taken if its date qualifies. An
		' unset MaxDate is Date.MinValue, so then no code qualifies.
		If links.Count <= 1 Then
			nextUrl = Nothing
			Return
		End If

		If nextUrl.IndexOf(sep, StringComparison.OrdinalIgnoreCase) < 0 Then
			nextUrl = nextUrl & sep & links.Item(1).Item1
			Return
		End If

        Dim url As String = nextUrl.Substring(0, nextUrl.IndexOf(sep, StringComparison.OrdinalIgnoreCase) + sep.Length)
        For Each link As Tuple(Of String, Date) In links
            If url & link.Item1 > nextUrl AndAlso link.Item2 < MaxDate Then
                nextUrl = url & link.Item1
                Return
            End If
        Next
        nextUrl = Nothing
	End Sub

    Friend Shared Sub GetYahooDateCodes(ByVal text As String, ByVal dateCodes As IList(Of Tuple(Of String, Date)))
        ' finance.yahoo.com/q/op?s=FB
        Dim optionStart As Integer = text.IndexOf("<option", StringComparison.Ordinal)
        Do While optionStart > 0
            Dim textEnd As Integer = text.IndexOf("</option>", optionStart, StringComparison.Ordinal)
            If textEnd < 0 Then Exit Do
            Dim optionLink As String = text.Substring(optionStart, textEnd - optionStart + "</option>".Length)
            Dim codeStart As Integer = text.IndexOf(">"c, optionStart + 1)
            Dim dateValue As Date
            ' An option counts only if its text contains the quoted "/q/op?s= path and the text
            ' between the first > and </option> parses as a date. The code stored is the value
            ' attribute.
            If optionLink.IndexOf("""/q/op?s=", StringComparison.Ordinal) > 0 AndAlso codeStart > 0 AndAlso Date.TryParse(text.Substring(codeStart + 1, textEnd - codeStart - 1), dateValue) Then
                codeStart = optionLink.IndexOf("""/q/op?s=", StringComparison.Ordinal)
                Dim code As String = optionLink.Substring(codeStart + 9)
                code = code.Substring(0, code.IndexOfAny(New Char() {"&"c, """"c}))

                codeStart = optionLink.IndexOf("value=""", StringComparison.Ordinal)
                If codeStart > 0 Then
                    Dim value As String = optionLink.Substring(codeStart + "value=""".Length)
                    value = value.Substring(0, value.IndexOf(""""c))
                    dateCodes.Add(New Tuple(Of String, Date)(value, dateValue))
                End If
            End If
            optionStart = text.IndexOf("<option", optionStart + optionLink.Length, StringComparison.Ordinal)
        Loop
    End Sub

    Friend Shared Sub ParseYahooOptionChainDates(ByVal text As String, ByRef data As Object(,))
        Dim links As New List(Of Tuple(Of String, Date))
        GetYahooDateCodes(text, links)
		' The array has three columns (row number, date, code) and links.Count + 1 rows. Row 0
		' holds headers, so an empty list still yields the header row.
		ReDim data(2, links.Count)
        Dim rowIndex As Integer = 0

		data(0, 0) = "_RowNum"
        data(1, 0) = "Date"
        data(2, 0) = "Code"
        For Each link As Tuple(Of String, Date) In links
            rowIndex += 1
			data(0, rowIndex) = rowIndex
            data(1, rowIndex) = link.Item2
            data(2, rowIndex) = link.Item1
        Next
    End Sub

End Class
