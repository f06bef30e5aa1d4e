''' <summary>
''' Parses delimited text into a (column, row) object array. Row 0 holds the header values, and
''' column 0 holds "_RowNum". The separator comes from the InputSeparator parameter or is guessed
''' from the first line, and the string delimiter is always a double quote. A CsvReader walks the
''' text as a stream of row and column events. No next-page URL is ever produced.
''' </summary>
Public Class ParserCsv
	Implements IParser

	Property Unquote As Boolean = True ' Unquote column values

	''' <summary>
	''' Only the first 15 characters are checked, after trimming and removing quotes, so a header
	''' starting "_RowNum", counts.
	''' </summary>
	Public Shared Function HasRowNum(ByVal text As String) As Boolean
		If String.IsNullOrEmpty(text) Then Return False
		Return text.Substring(0, If(text.Length > 15, 15, text.Length)).Trim.Replace("""", "").StartsWith("_RowNum", StringComparison.OrdinalIgnoreCase)
	End Function

	Private Property InputSeparator As String

	Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
		If parserParameters IsNot Nothing AndAlso parserParameters.ContainsKey("InputSeparator") Then
			InputSeparator = CType(parserParameters.Item("InputSeparator"), String)
		End If
	End Sub

	''' <summary>
	''' An explicit separator accepts any non-empty text. Otherwise a separator must be guessable
	''' from the first line.
	''' </summary>
	Friend Shared Function IsCSV(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
		If String.IsNullOrEmpty(text) Then Return False
		If parserParameters IsNot Nothing AndAlso parserParameters.ContainsKey("InputSeparator") Then Return True
		Return GetColumnSeparator(text) <> vbNullChar
	End Function

	Public Shared Function GetColumnSeparator(ByVal text As String) As String
		If String.IsNullOrEmpty(text) Then Return Nothing

		' Search first CR or LF
		Dim line As String
		Dim i As Integer = text.IndexOfAny(New Char() {Chr(13), Chr(10)})
		If i < 0 Then
			line = text
		Else
			line = text.Substring(0, i)
		End If

		' us counts the characters inside ",," pairs, c counts commas, sc semicolons and t tabs.
		' In "a,,b,,c" both us and c are 4, so ",," is chosen. ",,," gives us 2 and c 3, so it
		' falls to ",". A tie such as "a,b;c" reaches the sc > 0 rule and yields ";".
		Dim us As Integer = line.Length - line.Replace(",,", "").Length
		Dim c As Integer = line.Length - line.Replace(",", "").Length
		Dim sc As Integer = line.Length - line.Replace(";", "").Length
		Dim t As Integer = line.Length - line.Replace(vbTab, "").Length
		If us > 0 AndAlso us = c AndAlso c > t AndAlso c > sc Then Return ",,"
		If sc > c AndAlso sc > t Then Return ";"
		If c > sc AndAlso c > t Then Return ","
		If t > sc AndAlso t > c Then Return vbTab
		If sc > 0 Then Return ";"
		Return vbNullChar
	End Function

	Public Shared Function GetLineSeparator(ByVal text As String) As String
		If String.IsNullOrEmpty(text) Then Return Nothing
		' CrLf is tried before its parts so that CR LF text isn't read as a bare CR. IndexOf
		' reports only the first occurrence, and one at index 0 is not accepted.
		For Each separator As String In {ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf}
			If text.IndexOf(separator, StringComparison.Ordinal) > 0 Then Return separator
		Next
		Return Nothing
	End Function

	Public Shared Function GetStringDelimiter(ByVal text As String, ByVal columnSeparator As String) As Char
		If String.IsNullOrEmpty(text) Then Return """"c
		Return """"c
	End Function

	Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)
		ReadData(text, InputSeparator, arr, Unquote)
		nextUrl = Nothing
	End Sub
	Private Sub IParser_ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
		Me.ParseText(text, arr, nextUrl)
	End Sub

	Friend Shared Sub ReadData(ByVal text As String, ByVal separator As String, ByRef arr As Object(,), ByVal unquote As Boolean)
		If String.IsNullOrEmpty(text) Then
			arr = Nothing
			Return
		End If

		Dim columnSeparator As String = If(String.IsNullOrEmpty(separator), GetColumnSeparator(text), separator)
		Dim stringDelimiter As Char = GetStringDelimiter(text, columnSeparator)

		Dim strings As New List(Of String)
		Dim value As String = Nothing
        Dim reader As New CsvReader(text, columnSeparator, stringDelimiter)
		' The first pass reads only the header row, up to RowEnd, which fixes the column count.
		Dim state As CsvReaderState = reader.ReadNext
		Do Until state = CsvReaderState.RowEnd
			If state = CsvReaderState.ColumnEnd Then
				If unquote Then
					reader.GetUnquotedValue(value)
				Else
					reader.GetValue(value)
				End If
				strings.Add(value)
			End If
			state = reader.ReadNext
		Loop

		' If the header doesn't already start with "_RowNum", an extra column 0 is reserved for
		' it.
		Dim row0 As Integer = If(String.Equals(strings.Item(0), "_RowNum", StringComparison.OrdinalIgnoreCase), 0, 1)
		Dim rowCount As Integer = CsvReader.GetRowCount(text, stringDelimiter)
		arr = New Object(strings.Count + row0 - 1, rowCount - 1) {}
		Dim row As Integer = 0
		Dim col As Integer = row0 - 1
		If row0 = 1 Then arr(0, 0) = "_RowNum"
		For Each item As String In strings
			col += 1
			arr(col, row) = item
		Next
		Dim colmax As Integer = arr.GetUpperBound(0)

		Do Until state = CsvReaderState.FileEnd
			Select Case state
				Case CsvReaderState.RowStart
					row += 1
					col = row0 - 1
					' The reserved column receives the row index minus one.
					If row0 = 1 Then arr(0, row) = row - 1

				Case CsvReaderState.ColumnEnd
					col += 1
					If unquote Then
						reader.GetUnquotedValue(value)
					Else
						reader.GetValue(value)
					End If
                    ' Surplus values are joined onto the last column with the separator. With
                    ' header a,b,c plus the reserved column, colmax is 3, so a row d,e,f,g,h
                    ' stores "f,g,h" in column 3. Short rows leave their later cells Nothing.
                    If col <= colmax Then
						arr(col, row) = value
                    Else
						arr(colmax, row) = CStr(arr(colmax, row)) & columnSeparator & value
                    End If

			End Select
			state = reader.ReadNext
		Loop
	End Sub

	Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String)
		nextUrl = Nothing
	End Sub

End Class
