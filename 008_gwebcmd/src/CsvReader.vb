' Parses delimited text as a pull parser. ParseNext scans ahead to the next separator or line
' break outside a quoted section and stores the result in CurrentState. OutputState lags behind
' and moves forward one enum value per ReadNext call, so the caller sees each start and end state
' in turn. GetValue can read the current column only while ColumnEnd is being reported.
Option Strict On
Option Explicit On

Imports System.Text

Public Class CsvReader

#Region "Data Members"
	Private Text As String
	Private ColumnSeparator As String
	Private ColumnSeparatorFirstChar As Char
	Private StringDelimiter As Char

	Private SearchChars() As Char
	Private Current As Integer = 0
	' Needed for checking empty values for strings "" and returning null (Nothing) instead
	Private QuotedDelimiter As String

	Private OutputState As CsvReaderState
	Private CurrentState As CsvReaderState

	Private ColumnStart As Integer = 0
	Private ColumnEnd As Integer = -1
#End Region

#Region "Public"
	''' <summary>
	''' Appends each raw column value, with its quotes kept, followed by the new separator. At each
	''' row end it replaces the trailing separator with Environment.NewLine.
	''' </summary>
	Public Shared Function ConvertColumnSeparator(text As String, columnSeparator As Char, stringDelimiter As Char, newColumnSeparator As Char) As String
		Dim reader As New CsvReader(text, columnSeparator, stringDelimiter)
		Dim output As New StringBuilder()
		Dim state As CsvReaderState = reader.ReadNext()
		Dim value As String = Nothing
		While state <> CsvReaderState.FileEnd
			Select Case state
				Case CsvReaderState.ColumnEnd
					reader.GetValue(value)
					output.Append(value)
					output.Append(newColumnSeparator)
				Case CsvReaderState.RowEnd
					output.Remove(output.Length - 1, 1)  ' Remove extra column separator
					output.AppendLine()
			End Select
			state = reader.ReadNext()
		End While
		Return output.ToString()
	End Function

	''' <summary>
	''' A last row without a line break, or line breaks other than Environment.NewLine, make the
	''' round trip differ and the result False.
	''' </summary>
	Public Shared Function IsParsedTextTheSame(text As String, columnSeparator As Char, stringDelimiter As Char) As Boolean
		Return String.Equals(text, ConvertColumnSeparator(text, columnSeparator, stringDelimiter, columnSeparator), StringComparison.Ordinal)
	End Function

	''' <summary>
	''' Consecutive break characters count once. For "a\r\nb", CR at 1 counts a row and sets
	''' lastLineEnd to 2, and LF at 2 only moves it to 3. The leftover "b" then counts as the second
	''' row, giving 2.
	''' </summary>
	Public Shared Function GetRowCount(text As String, stringDelimiter As Char) As Integer
		If String.IsNullOrEmpty(text) Then Return 0
		Dim lineBreaks = {stringDelimiter, ControlChars.Cr, ControlChars.Lf}
		Dim count As Integer = 0
		Dim lastLineEnd As Integer = 0
		Dim inString As Boolean = False
		Dim index As Integer = text.IndexOfAny(lineBreaks)
		While index >= 0
			Dim ch As String = text.Substring(index, 1)
			If ch = stringDelimiter Then
				inString = Not inString
			ElseIf ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
				If Not inString Then
					If lastLineEnd = index Then
						lastLineEnd = index + 1
					Else
						count += 1
						lastLineEnd = index + 1
					End If
				End If
			End If
			index = text.IndexOfAny(lineBreaks, index + 1)
		End While
		' When row end is not detected after the last column, row is counted too
		If lastLineEnd < text.Length Then
			count += 1
		End If
		Return count
	End Function

	''' <summary>
	''' With an empty separator only the delimiter and line breaks are searched, so each line is
	''' read as one column. Empty text starts directly in FileEnd.
	''' </summary>
	Public Sub New(text As String, columnSeparator As String, stringDelimiter As Char)
		Me.Text = text
		Me.ColumnSeparator = If(String.IsNullOrEmpty(columnSeparator), String.Empty, columnSeparator)
		Me.StringDelimiter = stringDelimiter
		Me.QuotedDelimiter = CStr(stringDelimiter) & CStr(stringDelimiter)
		Me.ColumnSeparatorFirstChar = If(String.IsNullOrEmpty(columnSeparator), ChrW(0), columnSeparator(0))
		If String.IsNullOrEmpty(columnSeparator) Then
			Me.SearchChars = {stringDelimiter, ControlChars.Cr, ControlChars.Lf}
		Else
			Me.SearchChars = {Me.ColumnSeparatorFirstChar, stringDelimiter, ControlChars.Cr, ControlChars.Lf}
		End If
		If String.IsNullOrEmpty(text) Then
			Me.OutputState = CsvReaderState.FileEnd
		Else
			Me.OutputState = CsvReaderState.FileStart
		End If
		Me.CurrentState = Me.OutputState
	End Sub

	''' <summary>
	''' Parses again only once OutputState has caught up with CurrentState. After a parse,
	''' OutputState restarts at ColumnStart if a column end was last reported, or at RowStart
	''' otherwise, so the states up to the new one are replayed.
	''' </summary>
	Public Function ReadNext() As CsvReaderState

		If Me.OutputState < Me.CurrentState Then
			Me.OutputState = CType(Me.OutputState + 1, CsvReaderState)
		Else

			Me.ParseNext()

			If Me.OutputState = CsvReaderState.ColumnEnd Then
				Me.OutputState = CsvReaderState.ColumnStart
			ElseIf Me.CurrentState = CsvReaderState.FileEnd AndAlso Me.ColumnStart >= Me.Text.Length Then
				Me.OutputState = CsvReaderState.FileEnd
			ElseIf Me.OutputState = CsvReaderState.RowEnd Then
				Me.OutputState = CsvReaderState.RowStart
			Else
				Me.OutputState = CsvReaderState.RowStart
			End If

		End If

		Return Me.OutputState
	End Function

	''' <summary>
	''' With delimiter " the value "a""b" gives a"b. A blank value or a bare doubled delimiter gives
	''' Nothing.
	''' </summary>
	Public Sub GetUnquotedValue(ByRef value As String)
		Me.GetValue(value)
		If value IsNot Nothing Then
			Dim result = value.Trim()
			If result = "" OrElse result = Me.QuotedDelimiter Then
				result = Nothing
			ElseIf result.Length > 1 AndAlso result.StartsWith(CStr(Me.StringDelimiter), StringComparison.Ordinal) AndAlso result.EndsWith(CStr(Me.StringDelimiter), StringComparison.Ordinal) Then
				result = result.Substring(1, result.Length - 2)
				result = result.Replace(Me.QuotedDelimiter, CStr(Me.StringDelimiter))
			Else
				result = result.Replace(Me.QuotedDelimiter, CStr(Me.StringDelimiter))
			End If
			value = result
		End If
	End Sub

	''' <summary>
	''' Returns the raw slice with its quotes included. An empty column, or any state other than
	''' ColumnEnd, gives Nothing.
	''' </summary>
	Public Sub GetValue(ByRef value As String)
		If Me.OutputState = CsvReaderState.ColumnEnd Then
			If Me.ColumnStart >= Me.ColumnEnd Then
				value = Nothing
			Else
				value = Me.Text.Substring(Me.ColumnStart, Me.ColumnEnd - Me.ColumnStart)
			End If
		Else
			value = Nothing
		End If
	End Sub
#End Region

#Region "Private"
	''' <summary>
	''' After a multi-character separator the whole separator is skipped. inString restarts on each
	''' call because every scan begins at a column start.
	''' </summary>
	Private Sub ParseNext()
		If Me.CurrentState = CsvReaderState.ColumnEnd AndAlso Me.ColumnSeparator.Length > 1 Then
			Me.ColumnStart = Me.ColumnEnd + Me.ColumnSeparator.Length
		Else
			Me.ColumnStart = Me.ColumnEnd + 1
		End If

		Dim index As Integer = Me.Text.IndexOfAny(Me.SearchChars, Me.Current)
		Dim inString As Boolean = False

		Do While index >= 0
			Me.Current = index + 1

			Select Case Me.Text.Chars(index)

				Case Me.ColumnSeparatorFirstChar
					' A multi-character separator counts only when it matches in full here; a lone
					' first character is data.
					If Not inString AndAlso (Me.ColumnSeparator.Length <= 1 OrElse (index <= Me.Text.Length - Me.ColumnSeparator.Length AndAlso
																		 Me.Text.Substring(index, Me.ColumnSeparator.Length) = Me.ColumnSeparator)) Then

						Me.CurrentState = CsvReaderState.ColumnEnd
						Me.ColumnEnd = index
						Return
					End If

				Case Me.StringDelimiter
					inString = Not inString

				Case ControlChars.Cr
					If Not inString Then
						' The first break character ends the row. Breaks right after it, such as
						' the LF of CRLF or blank lines, only move ColumnStart forward, so no
						' empty rows appear.
						If Not Me.CurrentState = CsvReaderState.RowEnd Then
							Me.CurrentState = CsvReaderState.RowEnd
							Me.ColumnEnd = index
							Return
						Else
							Me.ColumnStart = index + 1
						End If
					End If

				Case ControlChars.Lf
					If Not inString Then
						If Not Me.CurrentState = CsvReaderState.RowEnd Then
							Me.CurrentState = CsvReaderState.RowEnd
							Me.ColumnEnd = index
							Return
						Else
							Me.ColumnStart = index + 1
						End If
					End If

			End Select

			index = Me.Text.IndexOfAny(Me.SearchChars, Me.Current)
		Loop

		' No search character is left, so the rest of the text is the last column.
		Me.ColumnEnd = Me.Text.Length
		Me.CurrentState = CsvReaderState.FileEnd
	End Sub
#End Region

End Class
