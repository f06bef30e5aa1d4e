Option Strict On
Option Explicit On

Imports System.Globalization

''' <summary>
''' Writes an IObjectTable as delimited text, one line per row. An instance keeps state: an invalid
''' DateTimeFormat is cleared on first use and stays cleared.
''' </summary>
Public Class ArrayToCsvConverter

#Region "Options"
	Public Property Separator As String = ";"
	Public Property QuoteChar As String = """"
	Public Property EscapeChar As String = """"
	Public Property DateTimeFormat As String = String.Empty

	Public Property AddRowNumber As Boolean
	Public Property HasRowNumber As Boolean

	Public Property AddHeader As String
	Public Property AddData As String

	Public Property SkipHeaderOutput As Boolean = False
#End Region

#Region "Struct ColumnInfo"
	Private Structure ColumnInfo
		Friend Name As String
		Friend Index As Integer
		Friend Value As String
	End Structure
#End Region

#Region "Public"
	Public Function ConvertArrayToCsv(dataArray(,) As Object, columns As IList(Of String)) As String
		Dim data As New ObjectTable(dataArray)
		Return ConvertArrayToCsv(data, columns)
	End Function

	Public Function ConvertTransposedArrayToCsv(dataArray(,) As Object, columns As IList(Of String)) As String
		Dim data As New ObjectTableTransposed(dataArray)
		Return ConvertArrayToCsv(data, columns)
	End Function

	Public Function ConvertArrayToCsv(data As IObjectTable, columns As IList(Of String)) As String
		' Nothing is returned for a missing table or one whose FirstColumn is below zero.
		If data Is Nothing OrElse data.FirstColumn < 0 Then Return Nothing

		Const format_text As Integer = 1

		Dim hasHeader As Boolean = True
		Dim columnFormats(data.LastColumn) As Integer
		' GetFormats overwrites hasHeader and replaces the columnFormats array, which stays
		' indexed by data column number.
		GetFormats(data, hasHeader, columnFormats)

		Dim outputColumns As New List(Of ColumnInfo)
		' Nothing is also returned when a column list is given and none of its names is in the
		' header.
		If Not GetOutputColumns(data, columns, hasHeader, outputColumns) Then Return Nothing

		Dim output As New System.Text.StringBuilder()

		' Output header
		If hasHeader AndAlso Not SkipHeaderOutput Then
			For column As Integer = 0 To outputColumns.Count - 1
				Dim value As Object = outputColumns(column).Name
				Dim index As Integer = outputColumns(column).Index
				' Added columns have a negative index, so their names are quoted only when they contain
				' the separator.
				If (index >= 0 AndAlso columnFormats(index) = format_text) OrElse
					(value IsNot Nothing AndAlso CStr(value).IndexOf(Separator, StringComparison.Ordinal) >= 0) Then
					value = FormatValue(value, format_text)
				End If
				If column > 0 Then
					output.Append(Separator)
				End If
				output.Append(value)
			Next
			output.AppendLine()
		End If

		' Output data
		For row As Integer = data.FirstRow + If(hasHeader, 1, 0) To data.LastRow
			' Each output column takes its value from the data row, or for an added column the
			' same AddData value on every row, or for an added row number column the row number.
			For column As Integer = 0 To outputColumns.Count - 1
				Dim value As Object
				Dim index As Integer = outputColumns(column).Index
				If index >= 0 Then
					' Normal column
					value = data.GetValue(row, index)
					' A null in a text column becomes two quote chars; in other columns it adds
					' nothing between the separators.
					value = FormatValue(value, columnFormats(index))
				ElseIf index = -2 Then
					' Added row number column
					value = (row - data.FirstRow + If(hasHeader, 0, 1)).ToString(CultureInfo.InvariantCulture)
				Else
					' Add header or add data column
					value = outputColumns(column).Value
				End If
				If column > 0 Then
					output.Append(Separator)
				End If
				output.Append(value)
			Next
			output.AppendLine()
		Next

		Return output.ToString()
	End Function
#End Region

#Region "Private"
	''' <summary>
	''' Returns False only when a column list is given, a header exists and no listed name matches a
	''' header name.
	''' </summary>
	Private Function GetOutputColumns(data As IObjectTable, columns As IList(Of String), hasHeader As Boolean, outputColumns As List(Of ColumnInfo)) As Boolean
		Const format_text As Integer = 1

		' Get indexes of column names from the first row
		Dim names As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
		If hasHeader Then
			For column As Integer = data.FirstColumn To data.LastColumn
				Dim value = data.GetValue(data.FirstRow, column)
				If value IsNot Nothing Then
					' Lookup ignores case; a name repeated in the header maps to its last column.
					names(CStr(value)) = column
				End If
			Next
		End If

		' Without a header the column list is ignored and all columns are written.
		If columns IsNot Nothing AndAlso columns.Count > 0 AndAlso hasHeader Then

			' Get values of added columns by their header names
			Dim addDataByHeader As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			If Not String.IsNullOrEmpty(AddHeader) Then
				' Empty entries are dropped, so with ";" AddData "a;;b" gives values a and b to
				' the first two headers; headers beyond the data get Nothing.
				Dim addHeaders() As String = AddHeader.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
				Dim addDatas() As String = New String() {}
				If Not String.IsNullOrEmpty(AddData) Then
					addDatas = AddData.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
				End If
				For index As Integer = 0 To addHeaders.Length - 1
					addDataByHeader(addHeaders(index)) = If(addDatas.Length > index, addDatas(index), Nothing)
				Next
			End If

			Dim hasAny As Boolean = False
			' Loop over all columns in the list
			For colIndex As Integer = 0 To columns.Count - 1
				Dim info As New ColumnInfo()
				info.Name = columns(colIndex)
				' Try to find the column in the header
				' If column is found, add it with the index
				If names.TryGetValue(columns(colIndex), info.Index) Then
					' We have found at least one column from the header
					hasAny = True
					' If column is not found, check if we can add it from AddData/AddHeader
				ElseIf addDataByHeader.TryGetValue(columns(colIndex), info.Value) _
				OrElse addDataByHeader.TryGetValue(CStr(FormatValue(columns(colIndex), format_text)), info.Value) Then
					' The second lookup uses the quoted form, so an AddHeader entry written with
					' quote chars still matches the plain column name.
					info.Index = -1
					' No data available for some columns
				Else
					info.Index = -1
					info.Value = Nothing
				End If

				outputColumns.Add(info)
			Next

			' Matches on added columns alone do not count.
			If Not hasAny Then
				Return False
			End If

		Else

			' First column is _RowNum if requested
			If names.ContainsKey("_RowNum") Then
				' An existing _RowNum column is written only when row numbers are requested; it is
				' never written as an ordinary column.
				If AddRowNumber OrElse HasRowNumber Then
					outputColumns.Add(New ColumnInfo() With {.Name = "_RowNum", .Index = names("_RowNum")})
				End If
			Else
				If AddRowNumber Then
					outputColumns.Add(New ColumnInfo() With {.Name = "_RowNum", .Index = -2})
				End If
			End If

			' Get added column names
			Dim addedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			If Not String.IsNullOrEmpty(AddHeader) Then
				Dim addHeaders() As String = AddHeader.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
				Dim addDatas() As String = Nothing
				If Not String.IsNullOrEmpty(AddData) Then
					addDatas = AddData.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
				End If

				For index As Integer = 0 To addHeaders.Length - 1
					' Added columns come after _RowNum and before the data columns, in AddHeader
					' order.
					outputColumns.Add(New ColumnInfo() With {.Name = addHeaders(index), .Index = -1, .Value = If(addDatas IsNot Nothing AndAlso addDatas.Length > index, addDatas(index), Nothing)})
					addedNames.Add(addHeaders(index))
				Next
			End If

			If hasHeader Then
				For column As Integer = data.FirstColumn To data.LastColumn
					Dim name = CStr(data.GetValue(data.FirstRow, column))

					' Add header column
					If Not String.Equals(name, "_RowNum", StringComparison.OrdinalIgnoreCase) AndAlso
					 Not addedNames.Contains(name) AndAlso
						 Not addedNames.Contains(CStr(FormatValue(name, format_text))) Then

						' A data column named like an added column, plain or quoted, is left out
						' so the added value takes its place.
						outputColumns.Add(New ColumnInfo() With {.Name = name, .Index = column})
					End If
				Next
			Else
				' Without a header columns are named F and the column number, e.g. F0, F1, using
				' invariant digits.
				For column As Integer = data.FirstColumn To data.LastColumn
					' Add header column
					outputColumns.Add(New ColumnInfo() With {.Name = "F" & column.ToString("G", CultureInfo.InvariantCulture), .Index = column})
				Next
			End If

		End If

		Return True
	End Function

	''' <summary>
	''' The first row is a header unless it holds a non-null value that is neither a string nor a
	''' whole Double written with 1, 2 or 4 characters, e.g. 12 and 1234 pass, 123 and 1.5 do not.
	''' </summary>
	Private Shared Sub GetFormats(data As IObjectTable, ByRef hasHeader As Boolean, ByRef columnFormats() As Integer)
		Const format_text As Integer = 1
		Const format_other As Integer = 2

		hasHeader = True
		Dim value As Object
		For column As Integer = data.FirstColumn To data.LastColumn
			value = data.GetValue(data.FirstRow, column)
			' Null values are considered to be strings
			If value IsNot Nothing AndAlso TypeOf value IsNot String Then
				' A header may hold whole numbers with 1, 2 or 4 digits
				If TypeOf value Is Double AndAlso Math.Abs(CDbl(value)) < Integer.MaxValue AndAlso CDbl(value) = CInt(value) Then
					Select Case CDbl(value).ToString("G", CultureInfo.InvariantCulture).Length
						Case 1, 2, 4
							' Value is accepted in a header
						Case Else
							hasHeader = False
							Exit For
					End Select
				Else
					' Other values are said to be not a header
					hasHeader = False
					Exit For
				End If
			End If
		Next

		' Values are considered to be the type of the first value in the column that is not null
		' If the type is string, the format is quote string field. Otherwise no quotes.
		ReDim columnFormats(data.LastColumn)
		' A table whose only row is the header gets no formats; all stay 0, so header names are
		' quoted only when they contain the separator.
		If data.LastRow <> data.FirstRow OrElse Not hasHeader Then
			' Get column formats by checking the type of the first value that is not null
			' Handle also the situation that all values in a column are null
			For column As Integer = data.FirstColumn To data.LastColumn
				value = Nothing
				For row As Integer = data.FirstRow + If(hasHeader, 1, 0) To data.LastRow
					value = data.GetValue(row, column)
					If value IsNot Nothing Then
						Exit For
					End If
				Next
				' An all-null column gets format_other so its nulls are written empty instead of
				' as two quote chars.
				If value Is Nothing Then
					' All values are null => use other formatting than ""
					columnFormats(column) = format_other
				Else
					' Only strings make a column text; DateTime and all other types share
					' format_other.
					Select Case value.GetType().ToString()
						Case "System.String"
							columnFormats(column) = format_text
						Case "System.DateTime"
							columnFormats(column) = format_other
						Case Else
							columnFormats(column) = format_other
					End Select
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' The format only changes how Nothing is written; other values are formatted by their own
	''' type, whatever the column format.
	''' </summary>
	Private Function FormatValue(value As Object, format As Integer) As Object
		If value Is Nothing Then
			' Null values are written as ""
			If format = 1 Then
				value = QuoteChar & QuoteChar
			End If
			' Else null values are written as nothing
		Else
			Select Case value.GetType().ToString
				Case "System.String"
					' Strings are always trimmed. With a quote char they are quoted and embedded
					' quote chars escaped, e.g. a"b becomes "a""b" with the defaults.
					If Not String.IsNullOrEmpty(QuoteChar) Then
						' Escape quote char in strings when using quotes
						value = QuoteChar & CStr(value).Trim().Replace(QuoteChar, EscapeChar & QuoteChar) & QuoteChar
					Else
						' Else escape separator char in strings
						If CStr(value).IndexOf(Separator, StringComparison.Ordinal) >= 0 Then
							' Without a quote char, a literal double quote wraps only values that
							' contain the separator.
							value = """" & CStr(value).Trim() & """"
						Else
							' Else use no quotes
							value = CStr(value).Trim()
						End If
					End If

				Case "System.DateTime"
					' Format DateTimes by using CultureInfo.InvariantCulture
					If Not String.IsNullOrEmpty(DateTimeFormat) Then
						Try
							' On FormatException the value stays a DateTime and is appended with
							' its own ToString; later dates use the invariant default pattern.
							value = CDate(value).ToString(DateTimeFormat, CultureInfo.InvariantCulture)
						Catch ex As FormatException
							' Format is invalid, don't use it anymore
							DateTimeFormat = Nothing
						Catch ex As ArgumentOutOfRangeException
							' Input value out of range
						End Try
					Else
						' The invariant general pattern is MM/dd/yyyy HH:mm:ss.
						value = String.Format(CultureInfo.InvariantCulture, "{0}", value)
					End If

				Case Else
					' Invariant culture keeps "." as the decimal point, so numbers contain no ";"
					' to clash with the default separator.
					value = String.Format(CultureInfo.InvariantCulture, "{0}", value)
			End Select
		End If

		Return value
	End Function
#End Region

End Class
