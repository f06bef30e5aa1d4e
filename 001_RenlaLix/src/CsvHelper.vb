' Splits one comma-separated line into typed values and stores them in a dictionary under field
' names matched by position, and can also render them as a JSON object. GetCsvLineValues scans the
' characters, tracking quote state and whether a field held a slash, colon or quote.
' GetCsvLineValue uses those flags to pick a parse path, and GetValue does the general number,
' date and percent conversion. Both Parse methods write into the caller's dictionary, so the
' fields list must be at least as long as the line's values.
Imports System.Globalization
Imports System.Text

''' <summary>Defines the methods to parse the comma-separated values lines.</summary>
Public Class CsvHelper

#Region " Friend "

    ''' <summary>Parses the comma-separated values into the name-value collection.</summary>
    ''' <param name="text">The one line of comma-separated values.</param>
    Friend Shared Sub ParseCsvLineText(text As String, fields As IList(Of String), values As IDictionary(Of String, Object))
        ' An empty or null line leaves the dictionary unchanged.
        If String.IsNullOrEmpty(text) Then Return

        Dim lineValues = CsvHelper.GetCsvLineValues(text)

        For i = 0 To lineValues.Count - 1
            ' Values are matched to field names purely by position, so fields must hold at least
            ' as many names as the line yields values; an existing entry with the same name is
            ' overwritten.
            values(fields(i)) = lineValues(i)
        Next
    End Sub

    ''' <summary>
    ''' Fills the dictionary exactly as ParseCsvLineText does and also returns the same values as
    ''' one JSON object, or Nothing for an empty line.
    ''' </summary>
    Friend Shared Function ParseCsvLineTextToJson(text As String, fields As IList(Of String), values As IDictionary(Of String, Object)) As String
        If String.IsNullOrEmpty(text) Then Return Nothing

        Dim lineValues = CsvHelper.GetCsvLineValues(text)
        Dim resultBuilder = New StringBuilder()
        resultBuilder.Append("{")

        For i = 0 To lineValues.Count - 1
            Dim lineValue = lineValues(i)
            values(fields(i)) = lineValue

            ' A length above 1 means a pair already follows the opening brace, so a comma
            ' separator is needed.
            If resultBuilder.Length > 1 Then resultBuilder.Append(",")
            resultBuilder.Append(ToJsonString(fields(i)))
            resultBuilder.Append(":")
            If lineValue Is Nothing Then
                resultBuilder.Append("null")
            ElseIf TypeOf lineValue Is Date Then
                Dim dt = CDate(lineValue)
                resultBuilder.Append("""")
                ' A value at exactly midnight is written as a date only, with no time part.
                If dt.TimeOfDay = TimeSpan.Zero Then
                    resultBuilder.Append(dt.ToString("yyyy-MM-dd"))
                ElseIf CDate(lineValue).Date = Nothing Then
                    resultBuilder.Append(dt.ToString("HH:mm:ss.fff"))
                Else
                    resultBuilder.Append(dt.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                End If
                resultBuilder.Append("""")
            ElseIf TypeOf lineValue Is String Then
                resultBuilder.Append(ToJsonString(CStr(lineValue)))
            Else
                ' Numbers are written with the invariant culture so the decimal separator is a
                ' dot, as JSON requires.
                resultBuilder.Append(Convert.ToString(lineValue, CultureInfo.InvariantCulture))
            End If
        Next

        resultBuilder.Append("}")

        Return resultBuilder.ToString
    End Function

    ''' <summary>Quotes the text as a JSON string, escaping backslashes and quotes.</summary>
    Private Shared Function ToJsonString(value As String) As String
        Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

#End Region

    ''' <summary>
    ''' Splits the line on commas outside double quotes. Each quote toggles the quoted state, so a
    ''' doubled quote inside a quoted field toggles twice and leaves it unchanged. The flags for a
    ''' field are reset only at a splitting comma. A field of zero length adds no entry, so later
    ''' values move up one position.
    ''' </summary>
    Friend Shared Function GetCsvLineValues(text As String) As IList(Of Object)
        Dim values = New List(Of Object)
        Dim start As Integer = 0
        Dim hasQuote = False
        Dim quoteStarted = False
        Dim hasSlash = False
        Dim hasColon = False

        ' A trailing line feed is left out of the last field.
        Dim textLength As Integer = If(text.EndsWith(vbLf, StringComparison.Ordinal), text.Length - 1, text.Length)

        For c = 0 To textLength - 1
            Select Case text(c)
                Case """"c
                    quoteStarted = Not quoteStarted
                    hasQuote = True
                Case ":"c
                    hasColon = True
                Case "/"c
                    hasSlash = True
                Case ","c
                    If quoteStarted = False Then
                        If start < c Then values.Add(GetCsvLineValue(text.Substring(start, c - start), hasSlash, hasColon, hasQuote))
                        start = c + 1
                        hasColon = False
                        hasSlash = False
                        hasQuote = False
                    End If
            End Select
        Next

        ' The text after the last splitting comma is the final field; nothing is added when the
        ' line ends with a comma.
        If start < textLength Then values.Add(GetCsvLineValue(text.Substring(start, textLength - start), hasSlash, hasColon, hasQuote))

        Return values
    End Function

    ''' <summary>Parses the value and returns the string, DateTime or Double value if it is valid, or Nothing otherwise.</summary>
    Private Shared Function GetCsvLineValue(value As String, hasSlash As Boolean, hasColon As Boolean, hasQuote As Boolean) As Object
        ' The slash test runs first, so a field with both a slash and a colon is tried only as a
        ' date.
        If hasSlash Then
            If value = "N/A" OrElse value = """N/A""" Then Return Nothing

            Dim v As DateTime
            ' The first and last characters are dropped before parsing, expecting the value to be
            ' wrapped in quotes; if parsing fails, the raw text, quotes included, is returned.
            If DateTime.TryParseExact(value.Substring(1, value.Length - 2), "M/d/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, v) Then
                Return v
            Else
                Return value
            End If
        ElseIf hasColon Then
            Dim v As DateTime
            If DateTime.TryParseExact(value.Substring(1, value.Length - 2), "h:mmtt", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, v) Then
                Return v
            Else
                Return value
            End If
        ElseIf hasQuote Then
            If value.StartsWith("""", StringComparison.Ordinal) AndAlso value.EndsWith("""", StringComparison.Ordinal) Then
                ' Surrounding quotes are removed and doubled quotes collapsed before conversion,
                ' so a quoted 1,234 becomes the Integer 1234.
                Return GetValue(value.Substring(1, value.Length - 2).Replace("""""", """"))
            Else
                Return GetValue(value)
            End If
        Else
            ' YahooFinance computer platform converts a "0.00" quote values to "nan" (CSV field 31) without quotation marks
            If value = "nan" Then Return Nothing
            Return GetValue(value)
        End If
    End Function

    ''' <summary>Parses the value and returns the string, DateTime, Integer or Double value if it is valid, or Nothing otherwise.</summary>
    Friend Shared Function GetValue(value As String) As Object
        ' Empty or null input is returned unchanged rather than as Nothing.
        If String.IsNullOrEmpty(value) Then Return value
        If value.Equals("N/A", StringComparison.Ordinal) OrElse
           value.Equals("NaN", StringComparison.Ordinal) Then Return Nothing
        ' A lone dash becomes the Integer zero.
        If value.Equals("-", StringComparison.Ordinal) Then Return 0

        Dim v As DateTime
        Dim number As Double
        Dim intValue As Integer
        ' Integer is tried before Double, so a whole number like 1,234 comes back as the Integer
        ' 1234 and only fractional values such as 1.5 become Double.
        If Integer.TryParse(value, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, intValue) Then
            Return intValue
        ElseIf Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            Return number
        ElseIf value.IndexOf(","c) > 0 AndAlso DateTime.TryParseExact(value, New String() {"MMM d, yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, v) Then
            Return v
        ElseIf value.IndexOf("/"c) > 0 AndAlso DateTime.TryParseExact(value, New String() {"MM/dd/yyyy", "MM/dd/yy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, v) Then
            Return v
        ElseIf value.IndexOf("-"c) > 0 AndAlso DateTime.TryParseExact(value, New String() {"dd-MMM-yy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, v) Then
            Return v
        ElseIf value.EndsWith("%", StringComparison.Ordinal) AndAlso Double.TryParse(value.Substring(0, value.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            ' NumberStyles.Number rejects a percent sign, so a value like 5.5% reaches this branch
            ' and returns 0.055.
            Return number / 100
        Else
            Return value
        End If
    End Function

End Class
