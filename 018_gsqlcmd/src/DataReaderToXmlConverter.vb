Option Explicit On
Imports System.Text

''' <summary>
''' Class for exporting SQLDataReader object to Xml content.
''' </summary>
''' <remarks></remarks>
Public Class DataReaderToXmlConverter
	Implements IDataReaderConverter

	''' <summary>
	''' Gets or sets a value indicating whether the output will be HTML (default) or XML.
	''' </summary>
	''' <value>true for HTML (default); false for XML output.</value>
	''' <returns>bool</returns>
	''' <remarks></remarks>
	Public Property IsHtml As Boolean = True

	''' <summary>
	''' Gets or sets HTML tag for HTML table tag (default value table).
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Property TableTag As String = "table"

	''' <summary>
	''' Gets or sets HTML tag for table rows (default value tr).
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Property RowTag As String = "tr"

	''' <summary>
	''' Gets or sets HTML tag for HTML table heading (header), when IsHtml is True.
	''' This tag will be used for a column row. Typical values: th and td (default value).
	''' In case when IsHtml is False, value of this property will be used as XML separator
	''' after the row name.
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Property Separator As String = "td"

	''' <summary>
	''' Gets or sets default formatting specifier for DateTime arguments
	''' when columns have System.DateTime type (defaul value "G").
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks>Usual specifiers: 
	''' "G", "F", "f" - show date and time; 
	''' "d" - show only date; in that case property SkipTime can be set to true
	''' "s" - sortable date and time
	''' "O" - international date and time format
	''' </remarks>
	Public Property DateTimeFormat As String
		Get
			Return _DateTimeFormat
		End Get
		Set(value As String)
			' Check that format in correct
			Try
				' Formatting the current time is only a check; a format that throws is silently
				' dropped and the previous value is kept.
				Dim t As String = Now.ToString( _
				 value, Globalization.CultureInfo.InvariantCulture)
				_DateTimeFormat = value
			Catch ex As FormatException
			Catch ex As ArgumentOutOfRangeException
			End Try
		End Set
	End Property
	Private _DateTimeFormat As String = "G"

	''' <summary>
	''' Gets or sets default formatting specifier for DateTime arguments
	''' when columns have System.DateTime type.
	''' Return value "" by default.
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks>When the value is "" the XmlGenerator uses DateTimeFormat value.</remarks>
	Public Property DateFormat As String
		Get
			' An empty value falls back to DateTimeFormat, so this getter never returns an empty
			' string.
			If String.IsNullOrEmpty(_DateFormat) Then
				Return DateTimeFormat
			Else : Return _DateFormat
			End If
		End Get
		Set(ByVal value As String)
			_DateFormat = value
		End Set
	End Property
	Private _DateFormat As String = String.Empty

	''' <summary>
	''' Gets or sets default formatting specifier for TimeSpan arguments
	''' when columns have System.TimeSpan type (defaul value "HH\:mm\:ss").
	''' </summary>
	''' <value>String</value>
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Property TimeFormat As String
		Get
			Return _TimeFormat
		End Get
		Set(value As String)
			' Null or empty resets to the default, so TimeFormat is never empty.
			If String.IsNullOrEmpty(value) Then
				_TimeFormat = "HH\:mm\:ss"
			Else : _TimeFormat = value
			End If
		End Set
	End Property
	Private _TimeFormat As String = "HH\:mm\:ss"

	''' <summary>
	''' Gets or sets flag which tells that export will not show row numbers in results
	''' (default value True).
	''' </summary>
	''' <value>bool</value> True or False
	''' <returns>bool</returns>
	''' <remarks></remarks>
	Public Property SkipRowNumber As Boolean = True

	''' <summary>
	''' Gets or sets flag which tells that should not output first header row which contains column names
	''' (default value False).
	''' </summary>
	''' <value>bool</value> True or False
	''' <returns>bool</returns>
	''' <remarks></remarks>
	Public Property SkipHeaderOutput As Boolean = False


	''' <summary>
	''' Gets or sets result of the data export.
	''' After export of the every record result will be added to this string.
	''' </summary>
	''' <value>String</value> XML or HTML content
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Property Result As String Implements IDataReaderConverter.Result
		Get
			Return _Result
		End Get
		Set(ByVal value As String)
			_Result = value
		End Set
	End Property
	Private _Result As String

#Region " Convert DataReader to XML "
	''' <summary>
	''' Function converts DataReader to XML (or HTML) string.
	''' </summary>
	''' <param name="reader">IDataReader object</param>
	''' <remarks></remarks>
	Public Sub ConvertDataReader(reader As System.Data.IDataReader) Implements IDataReaderConverter.ConvertDataReader
		If reader Is Nothing Then Return
		' Do...Loop While converts the current result set before calling NextResult, so the first
		' set is never skipped and each set is appended as its own table.
		Do
			' Convert next ADO.NET data reader
			ConvertDataReaderToHtmlTable(reader)
			' Check that there are more results to process
		Loop While reader.NextResult()
	End Sub

	''' <summary>
	''' Converts the current result set of the data reader to an XML (or HTML) table.
	''' </summary>
	''' <param name="reader">IDataReader object</param>
	''' <remarks></remarks>
	Private Sub ConvertDataReaderToHtmlTable(reader As System.Data.IDataReader)

		Dim value As Object
		Dim outValue As String
		Dim colCount As Integer

		' A result set with no columns produces no table at all, not even the table tags.
		If reader Is Nothing OrElse reader.FieldCount = 0 Then Exit Sub

		' Number of columns in the data reader
		colCount = reader.FieldCount

		' XML tags for columns and values
		Dim colStart(0 To reader.FieldCount - 1) As String, _
		 colEnd(0 To reader.FieldCount - 1) As String

		If IsHtml Then
			For ord As Integer = 0 To colCount - 1
				colStart(ord) = "<" & Separator & ">"
				colEnd(ord) = "</" & Separator & ">"
			Next
		Else
			' In XML mode each column name, encoded as a valid XML name, becomes the element name,
			' so a value is written as <Name>value</Name> and the Separator value is not used.
			For ord As Integer = 0 To colCount - 1
				colStart(ord) = "<" & System.Xml.XmlConvert.EncodeLocalName(reader.GetName(ord)) & ">"
				colEnd(ord) = "</" & System.Xml.XmlConvert.EncodeLocalName(reader.GetName(ord)) & ">"
			Next
		End If

		Dim sb = New StringBuilder
		sb.Append("<") : sb.Append(TableTag) : sb.Append(">")
		sb.AppendLine()
		If IsHtml AndAlso Not SkipHeaderOutput Then
			' HTML table
			sb.Append("<tr>")
			' When row numbers are shown, the extra "#" header cell keeps the header aligned with
			' the number cell added to each row below.
			If Not SkipRowNumber Then
				sb.Append("<th>") : sb.Append("#") : sb.Append("</th>")
			End If
			For ord As Integer = 0 To colCount - 1
				colStart(ord) = "<" & Separator & ">"
				colEnd(ord) = "</" & Separator & ">"
				sb.Append("<th>") : sb.Append(System.Net.WebUtility.HtmlEncode(reader.GetName(ord))) : sb.Append("</th>")
			Next
			sb.Append("</tr>") : sb.AppendLine()
		End If

		' Base date for time
		Dim dt0 As New DateTime(1899, 12, 30)
		' Numbering starts at 1 and restarts for each result set.
		Dim rowNumber As Integer = 0
		Do While reader.Read()
			' increment number of rows
			rowNumber = rowNumber + 1

			sb.Append("<") : sb.Append(RowTag) : sb.Append(">")
			If Not SkipRowNumber Then
				sb.Append("<td>") : sb.Append(rowNumber) : sb.Append("</td>")
			End If

			' Append columns
			For icol As Integer = 0 To colCount - 1
				' A DBNull value leaves outValue as Nothing, which appends nothing, so the cell is
				' written empty, for example <td></td>.
				If Not reader.IsDBNull(icol) Then
					' Get object and its type
					value = reader(icol)
					If value Is Nothing Then
						' NULL in C#, VB.Net - Nothing
						outValue = Nothing
					Else
						' Get type
						Select Case value.GetType.ToString
							Case "System.DateTime"
								' Date value - use format
								outValue = CDate(value).ToString(DateTimeFormat, _
								 Globalization.CultureInfo.InvariantCulture)
							Case "System.String"
								' String value
								outValue = System.Net.WebUtility.HtmlEncode(CStr(value))
								' IndexOf and LastIndexOf differ only when there are at least two
								' line feeds, so a value with a single line break is not wrapped
								' in PRE.
								If outValue.IndexOf(ControlChars.Lf) <> outValue.LastIndexOf(ControlChars.Lf) Then
									' Multiline value - put in PRE tags
									outValue = "<pre>" & outValue & "</pre>"
								End If
							' The TimeSpan is added to a base date so that a DateTime format
							' string can be used. For example, 1:30:00 gives "01:30:00". With
							' "HH", 26 hours wraps and shows as "02:00:00".
							Case "System.TimeSpan"
								' Timespan value
								outValue = dt0.Add(CType(value, TimeSpan)).ToString( _
								 TimeFormat, Globalization.CultureInfo.InvariantCulture)
							Case "System.Guid"
								' GUID value
								outValue = CType(value, Guid).ToString()
							' For example, bytes 0A and FF give "0x0AFF". BitConverter writes
							' "0A-FF" in upper case and the dashes are then removed.
							Case "System.Byte[]"
								' Byte value - format as hex
								outValue = "0x" & BitConverter.ToString(CType(value, Byte())). _
								 Replace("-", "")
							Case Else
								' The invariant culture keeps numbers independent of the machine
								' locale, so 1.5 prints as "1.5" and not "1,5".
								outValue = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", value)
						End Select
					End If
				Else
					' DBNull value - use Nothing
					If IsHtml Then
						outValue = Nothing
					Else
						' XML data 
						outValue = Nothing
					End If
				End If

				' Append column
				sb.Append(colStart(icol))
				sb.Append(outValue)
				sb.Append(colEnd(icol))
			Next

			sb.Append("</") : sb.Append(RowTag) : sb.Append(">")
			sb.AppendLine()
		Loop
		sb.Append("</") : sb.Append(TableTag) : sb.Append(">")
		sb.AppendLine()

		' Update result
		Result += sb.ToString()
	End Sub
#End Region

	''' <summary>
	''' Make HTML document from given template and placeholder string.
	''' When template is empty, the function returns given text.
	''' </summary>
	''' <returns>HTML string</returns>
	''' <remarks></remarks>
	Public Shared Function MakeHtml(template As String, title As String, _
			placeHolder As String, text As String) As String

		' With no template the table text is returned without a page around it.
		If String.IsNullOrEmpty(template) Then Return text

		Dim s As String = template
		' Replace title placeholder
		Dim ph As String = "{title}", pos As Integer
		' Only the first {title} is replaced, and case is ignored. The placeholder is removed even
		' when the title is empty.
		pos = s.IndexOf(ph, StringComparison.OrdinalIgnoreCase)

		If pos >= 0 Then
			' Remove text ph from s
			s = s.Remove(pos, ph.Length)
			If Not String.IsNullOrEmpty(title) Then
				' Insert title into s
				s = s.Insert(pos, title)
			End If
		End If

		' Replace placeholder
		If String.IsNullOrEmpty(placeHolder) Then placeHolder = "{table}"
		' Only the first placeholder is replaced. Text placed there is trimmed at the end, but
		' text inserted before </body> or appended is not trimmed.
		pos = s.IndexOf(placeHolder, StringComparison.OrdinalIgnoreCase)

		If pos >= 0 Then
			' Remove text ph from s
			s = s.Remove(pos, placeHolder.Length)
			If Not String.IsNullOrEmpty(text) Then
				' Insert text into s
				s = s.Insert(pos, text.TrimEnd())
			End If
		ElseIf Not String.IsNullOrEmpty(text) Then
			' Placeholder not found
			' Find closing BODY tag and insert, otherwise
			' append given text
			pos = s.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
			If pos >= 0 Then
				s = s.Insert(pos, text)
			Else
				s &= text
			End If
		End If
		Return s
	End Function

	''' <summary>
	''' Change charset in meta http-equiv="Content-type" content="text/html; charset=ISO-8859-1">
	''' in HTML content.
	''' </summary>
	''' <param name="text">Source text in HTML format.</param>
	''' <param name="charset">Charset name, for example, "utf-8".</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function SetHtmlCharset(text As String, charset As String) As String
		If String.IsNullOrEmpty(text) Then Return text
		' This rewrites the charset value in every meta tag up to the next quote. For example,
		' charset=ISO-8859-1" with "utf-8" gives charset=utf-8".
		Return System.Text.RegularExpressions.Regex.Replace( _
		 text, "(<meta [^<]*?charset=)([^""']+)", "$1" & charset)
	End Function

End Class
