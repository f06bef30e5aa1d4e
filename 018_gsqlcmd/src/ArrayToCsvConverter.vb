Imports System.Globalization
Imports System.Text

''' <summary>
''' Provides methods for converting a data array to CSV format.
''' </summary>
Public Class ArrayToCsvConverter
    ''' <summary>
    ''' Specifies a string used as separator in the output data,
    ''' default is a semi-colon.
    ''' </summary>
    ''' <example>Set Separator = ",".</example>
    Property Separator As String = ";"
    ''' <summary>
    ''' Specifies a string used as quote char in the output data,
    ''' default is " (quote mark). If set to empty string, no quote chars will be used.
    ''' </summary>
    ''' <example>Set QuoteChar = "'".</example>
    Property QuoteChar As String = ControlChars.Quote
    ''' <summary>
    ''' Specifies a string used as escape char within the output data,
    ''' default is " (a second quote mark is inserted instead).
    ''' </summary>
    ''' <example>Set EscapeChar = "\".</example>
    Property EscapeChar As String = ControlChars.Quote
    ''' <summary>
    ''' Specifies a format string used (for the DateTime type) in the output 
    ''' data, default is empty string.
    ''' </summary>
    ''' <remarks>If the specified the format is invalid the value will be asigned
    ''' as empty string.</remarks>
    ''' <example>Set DateTimeFormat = "yyyy-MM-dd" and output the date 
    ''' value 2008-01-23.</example>
    Property DateTimeFormat As String = String.Empty
    ''' <summary>
    ''' With AddRowNumber, a _RowNum column is output first. It comes from the data's _RowNum column
    ''' if there is one, otherwise from column 0.
    ''' </summary>
    Property AddRowNumber As Boolean
    ''' <summary>
    ''' HasRowNumber outputs an existing _RowNum column first but never makes one up.
    ''' </summary>
    Property HasRowNumber As Boolean
    ''' <summary>
    ''' AddHeader lists extra column names separated by Separator, and AddData lists their constant
    ''' values in the same order. Empty entries are removed from both lists before they are paired
    ''' by position.
    ''' </summary>
    Property AddHeader As String
    Property AddData As String
    ''' <summary>
    ''' Specifies whether header rows should be output.
    ''' </summary>
    ''' <value><c>true</c> if when skipping header row output; otherwise, <c>false</c>.</value>
    Property SkipHeaderOutput As Boolean = False

    ''' <summary>
    ''' Converts the specified array data to CSV format.
    ''' </summary>
    ''' <param name="dataArray">The data array.</param>
    ''' <param name="columns">A list of columns for the output data or <c>null</c> 
    ''' for using default output.</param>
    ''' <returns><c>String</c> containing the data array converted to CSV format
    ''' or <c>null</c> if no valid data is found.</returns>
    Public Function ConvertArrayToCsv(ByVal dataArray As Object(,), _
                                      ByVal columns As IList(Of String)) As String

        Dim o = New ObjectTable(dataArray)
        Return Me.ConvertArrayToCsv(CType(o, IObjectTable), columns)
    End Function

    ''' <summary>
    ''' Converts the specified transposed array data to CSV format.
    ''' </summary>
    ''' <param name="dataArray">The data array.</param>
    ''' <param name="columns">A list of columns for the output data or <c>null</c> 
    ''' for using default output.</param>
    ''' <returns><c>String</c> containing the data array converted to CSV format
    ''' or <c>null</c> if no valid data is found.</returns>
    Public Function ConvertTransposedArrayToCsv(ByVal dataArray As Object(,), _
                                                ByVal columns As IList(Of String)) As String

        Dim o = New ObjectTableTransposed(dataArray)
        Return Me.ConvertArrayToCsv(CType(o, IObjectTable), columns)
    End Function

    ''' <summary>
    ''' Converts the specified array data to CSV format.
    ''' </summary>
    ''' <param name="data">The data structure.</param>
    ''' <param name="columns">A list of columns for the output data or <c>null</c> 
    ''' for using default output.</param>
    ''' <returns><c>String</c> containing the data array converted to CSV format
    ''' or <c>null</c> if no valid data is found.</returns>
    Public Function ConvertArrayToCsv(ByVal data As IObjectTable, _
                                      ByVal columns As IList(Of String)) As String

        ' A FirstColumn below zero means no data, and Nothing is returned instead of an empty
        ' string.
        If (data Is Nothing OrElse data.FirstColumn < 0) Then Return Nothing

        Dim hasHeader As Boolean = True
        ' Indexed directly by data column index, so it is sized by LastColumn, not by column
        ' count.
        Dim columnFormats() As Integer = New Integer(data.LastColumn) {}
        GetFormats(data, hasHeader, columnFormats)

        Dim outputColumns As New List(Of ColumnInfo)
        If (Not GetOutputColumns(data, columns, hasHeader, outputColumns)) Then Return Nothing

        Dim sb As New StringBuilder

        ' Adding header row
        If (hasHeader AndAlso Not SkipHeaderOutput) Then
            For i As Integer = 0 To outputColumns.Count - 1
                Dim v As Object = outputColumns(i).Name
                Dim t As Integer = outputColumns(i).Index

                ' A header name is quoted when its column holds text or when the name contains the
                ' separator. Extra columns (index -1) are quoted only in the second case.
                If (t >= 0 AndAlso columnFormats(t) = 1) OrElse (v IsNot Nothing AndAlso CStr(v).IndexOf(Separator, StringComparison.Ordinal) >= 0) Then
                    v = FormatValue(v, 1)
                End If

                If (i > 0) Then sb.Append(Separator)
                sb.Append(v)
            Next
            sb.AppendLine()
        End If

        ' Adding data rows
        For row As Integer = data.FirstRow + If(hasHeader, 1, 0) To data.LastRow
            For i As Integer = 0 To outputColumns.Count - 1
                Dim t As Integer = outputColumns(i).Index
                Dim v As Object
                If (t >= 0) Then
                    v = data.GetValue(row, t)
                    v = FormatValue(v, columnFormats(t))
                Else
                    ' An extra column repeats its constant on every row, and Nothing leaves an
                    ' empty field.
                    v = outputColumns(i).Value
                End If
                If (i > 0) Then sb.Append(Separator)
                sb.Append(v)
            Next
            sb.AppendLine()
        Next

        Return sb.ToString()
    End Function

    Private Structure ColumnInfo
        Public Name As String
        Public Index As Integer
        Public Value As String
    End Structure

    ''' <summary>
    ''' Returns a list of output columns.
    ''' </summary>
    ''' <param name="data">The data structure.</param>
    ''' <param name="columns">A list of columns for the output data or Nothing 
    ''' for using default output.</param>
    ''' <param name="hasHeader">Defines if data has a header row.</param>
    ''' <param name="outputColumns">A list of output columns.</param>
    ''' <returns>True if any valid columns were found.</returns>
    Private Function GetOutputColumns(ByVal data As IObjectTable, _
                                      ByVal columns As IList(Of String), _
                                      ByVal hasHeader As Boolean, _
                                      ByVal outputColumns As List(Of ColumnInfo)) As Boolean

        ' Matching ignores case. A later duplicate header name overwrites an earlier one, so the
        ' name maps to its last column.
        Dim dataColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If (hasHeader) Then
            For i As Integer = data.FirstColumn To data.LastColumn
                Dim s As Object = data.GetValue(data.FirstRow, i)
                If (s IsNot Nothing) Then
                    dataColumns(CStr(s)) = i
                End If
            Next
        End If

        ' With explicit columns and a header row, only those columns are output, in the given
        ' order. Without a header row the list is ignored and all columns are output.
        If (columns IsNot Nothing AndAlso columns.Count > 0) Then
            ' Specific output columns

            If (hasHeader) Then
                Dim addHeaderValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If (Not String.IsNullOrEmpty(AddHeader)) Then
                    Dim addHeaderColumns() As String = AddHeader.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
                    Dim addHeaderData() As String = New String() {}

                    If (Not String.IsNullOrEmpty(AddData)) Then
                        addHeaderData = AddData.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
                    End If

                    For i As Integer = 0 To addHeaderColumns.Length - 1
                        ' An extra name with no matching AddData entry gets Nothing.
                        addHeaderValues(addHeaderColumns(i)) = If(addHeaderData.Length > i, addHeaderData(i), Nothing)
                    Next
                End If

                Dim hasAnyIndex As Boolean = False
                For i As Integer = 0 To columns.Count - 1
                    Dim dci As New ColumnInfo
                    dci.Name = columns(i)
                    ' A requested name missing from the data is matched against the AddHeader
                    ' names, as given or in quoted form. Names that match nothing produce an empty
                    ' column.
                    If (dataColumns.TryGetValue(columns(i), dci.Index)) Then
                        hasAnyIndex = True
                    ElseIf (addHeaderValues.TryGetValue(columns(i), dci.Value) OrElse _
                            addHeaderValues.TryGetValue(CStr(FormatValue(columns(i), 1)), dci.Value)) Then
                        dci.Index = -1
                    Else
                        dci.Index = -1
                        dci.Value = Nothing
                    End If
                    outputColumns.Add(dci)
                Next
                ' False when no requested column exists in the data, so the caller returns Nothing
                ' even if extra columns matched.
                If (hasAnyIndex) Then Return True

                Return False
            End If
        End If

        If dataColumns.ContainsKey("_RowNum") AndAlso _
               (AddRowNumber OrElse HasRowNumber) Then

            outputColumns.Add(New ColumnInfo With {.Name = "_RowNum", _
                                                   .Index = dataColumns("_RowNum")})

        Else

            If AddRowNumber Then
                ' Column 0 then appears again among the data columns unless its header is _RowNum.
                outputColumns.Add(New ColumnInfo With {.Name = "_RowNum", _
                                                       .Index = 0})
            End If

        End If

        ' All columns

        Dim existingColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If (Not String.IsNullOrEmpty(AddHeader)) Then
            Dim addHeaderColumns() As String = AddHeader.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
            Dim addHeaderData() As String = Nothing

            If (Not String.IsNullOrEmpty(AddData)) Then
                addHeaderData = AddData.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
            End If

            For i As Integer = 0 To addHeaderColumns.Length - 1
                outputColumns.Add(New ColumnInfo With {.Name = addHeaderColumns(i), _
                                                       .Index = -1, _
                                                       .Value = If(addHeaderData IsNot Nothing AndAlso addHeaderData.Length > i, addHeaderData(i), Nothing)})

                ' Recorded so that a data column with the same name, plain or quoted, is left out
                ' and the extra column takes its place.
                existingColumns.Add(addHeaderColumns(i))
            Next
        End If

        If (hasHeader) Then
            ' Use headers

            For i As Integer = data.FirstColumn To data.LastColumn
                Dim s As String = CStr(data.GetValue(data.FirstRow, i))

                ' A _RowNum data column is output only through the row-number handling above.
                If (String.Equals(s, "_RowNum", StringComparison.OrdinalIgnoreCase)) Then
                    ' Not output
                ElseIf existingColumns.Contains(s) OrElse existingColumns.Contains(CStr(FormatValue(s, 1))) Then
                    ' Not output - already exists
                Else
                    outputColumns.Add(New ColumnInfo With {.Name = s, _
                                                           .Index = i})
                End If
            Next

        Else
            ' Make-up headers

            For i As Integer = data.FirstColumn To data.LastColumn
                ' For example, without a header, columns 0 to 2 are named F0, F1 and F2.
                outputColumns.Add(New ColumnInfo With {.Name = "F" & i.ToString("G", CultureInfo.InvariantCulture), _
                                                       .Index = i})
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Analyzes the specified data and figure out if data has a header and
    ''' backup column formats.
    ''' </summary>
    ''' <param name="data">The data array.</param>
    ''' <param name="hasHeader">Output parameter: Defines if data has a header row.</param>
    ''' <param name="columnFormats">Output parameter: Defines formats for each column in the 
    ''' data. 1=String/Text, 2=Numeric</param>
    Private Shared Sub GetFormats(ByVal data As IObjectTable, ByRef hasHeader As Boolean, ByRef columnFormats() As Integer)

        ' The first row is a header when every non-empty cell is a string or a whole number
        ' written with 1, 2 or 4 characters. For example, 7, 42 and 1234 count as header text,
        ' while 123, 3.5 or a DateTime mark the row as data. An all-empty first row counts as a
        ' header.
        hasHeader = True
        For i As Integer = data.FirstColumn To data.LastColumn
            Dim o As Object = data.GetValue(data.FirstRow, i)

            If (o IsNot Nothing) Then
                If (TypeOf o Is String) Then
                    ' Text is a header value
                ElseIf (TypeOf o Is Double) Then
                    If (CDbl(o) = Math.Truncate(CDbl(o))) Then
                        ' Same size as a year (4 digits) is considered to be a header
                        Select Case CDbl(o).ToString("G", CultureInfo.InvariantCulture).Length
                            Case 1, 2, 4
                                Continue For
                        End Select
                    End If

                    hasHeader = False
                    Exit For
                Else
                    hasHeader = False
                    Exit For
                End If
            End If
        Next

        ' Replaces the caller's array. Slots below FirstColumn stay 0, which FormatValue treats
        ' like numbers.
        columnFormats = New Integer(data.LastColumn) {}
        ' For header-only data all formats stay 0, so header names are quoted only when they
        ' contain the separator.
        If (data.LastRow = data.FirstRow AndAlso hasHeader) Then Return

        Dim v As Object
        For i As Integer = data.FirstColumn To data.LastColumn
            v = Nothing
            ' Each column's format comes from its first non-empty data cell. A string gives 1
            ' (quoted text); anything else, or an all-empty column, gives 2.
            For j As Integer = data.FirstRow + If(hasHeader, 1, 0) To data.LastRow
                v = data.GetValue(j, i)
                If (v IsNot Nothing) Then Exit For
            Next

            If (v Is Nothing) Then
                columnFormats(i) = 2
            Else
                Select Case v.GetType.ToString()
                    Case "System.String" : columnFormats(i) = 1
                    Case "System.DateTime" : columnFormats(i) = 2
                    Case Else : columnFormats(i) = 2
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Formats the specified value based on the format:
    ''' 1=String/Text
    ''' 2=Numeric
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="format">The format.</param>
    ''' <returns><c>Object</c> containing the formatted value.</returns>
    Private Function FormatValue(ByVal value As Object, ByVal format As Integer) As Object
        If (value Is Nothing) Then
            If (format = 1) Then
                ' A missing text value becomes an empty quoted field such as "". A missing value
                ' of any other format gives an empty field.
                value = QuoteChar & QuoteChar
            End If
            Return value
        End If

        Select Case value.GetType.ToString()
            Case "System.String"
                If (Not String.IsNullOrEmpty(QuoteChar)) Then
                    ' Every string is quoted, not only those containing the separator, and it is
                    ' trimmed first. For example, with the defaults, He said "hi" becomes "He said
                    ' ""hi""".
                    value = QuoteChar & CStr(value).Trim().Replace(QuoteChar, EscapeChar & QuoteChar) & QuoteChar
                ElseIf (CStr(value).IndexOf(Separator, StringComparison.Ordinal) >= 0) Then
                    ' Without QuoteChar, a value containing the separator is still wrapped in
                    ' double quote marks so the field is not split.
                    value = """" & CStr(value).Trim() & """"
                Else
                    value = CStr(value).Trim()
                End If

            Case "System.DateTime"
                If (Not String.IsNullOrEmpty(DateTimeFormat)) Then
                    Try
                        value = CDate(value).ToString(DateTimeFormat, CultureInfo.InvariantCulture)
                    Catch ex As FormatException
                        ' The format is cleared, so later DateTime values use the invariant
                        ' default form. This value is left unformatted.
                        DateTimeFormat = Nothing
                    Catch ex As ArgumentOutOfRangeException
                    End Try
                Else
                    ' The invariant culture keeps output independent of machine settings. For
                    ' example, 3.5 never becomes "3,5".
                    value = String.Format(CultureInfo.InvariantCulture, "{0}", value)
                End If

            Case Else
                value = String.Format(CultureInfo.InvariantCulture, "{0}", value)
        End Select

        Return value
    End Function

End Class
