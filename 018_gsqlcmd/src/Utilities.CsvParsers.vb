''' <summary>
''' Parses delimited text into a two-dimensional object array indexed by column, then row, with
''' headers in row 0. ReadData detects the column separator when none is configured and reads
''' headers through CsvReader until the first row end. It then sizes the array and fills the data
''' rows, adding a zero-based _RowNum column unless the text already starts with one. The static
''' separator guesses also decide whether text counts as CSV. Both IParser members report no next
''' URL, so CSV input is read as a single page.
''' </summary>
Public Class ParserCsv
    Implements IParser

    Public Property Unquote As Boolean = True

    ''' <summary>
    ''' Checks only the first 15 characters with quotes removed, so '"_RowNum","Id"' counts as
    ''' having a row-number column.
    ''' </summary>
    Public Shared Function HasRowNum(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then
            Return False
        Else
            Return text.Substring(0, If(text.Length > 15, 15, text.Length)).Trim.Replace("""", "").StartsWith("_RowNum", StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    ''' <summary>
    ''' Nothing unless the InputSeparator parameter is given, in which case ReadData uses it instead
    ''' of detecting one.
    ''' </summary>
    Private Property InputSeparator As String

    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))
        If Not parserParameters Is Nothing AndAlso parserParameters.ContainsKey("InputSeparator") Then
            InputSeparator = CStr(parserParameters.Item("InputSeparator"))
        End If
    End Sub

    ''' <summary>
    ''' A configured non-empty separator makes any non-empty text count as CSV. Otherwise the text
    ''' qualifies only when a separator can be guessed from its first line.
    ''' </summary>
    Friend Shared Function IsCSV(ByVal text As String, ByVal parserParameters As IDictionary(Of String, Object)) As Boolean
        ''
        ' Проверяет условия за которых считаем файл - CSV файлом
        ''
        If String.IsNullOrEmpty(text) Then
            Return False

        ElseIf Not parserParameters Is Nothing AndAlso parserParameters.ContainsKey("InputSeparator") AndAlso Not String.IsNullOrEmpty(CStr(parserParameters.Item("InputSeparator"))) Then
            Return True

        ElseIf ParserCsv.GetColumnSeparator(text) <> Chr(0) Then
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Counts candidates on the first line only. cc is the number of characters removed with ',,'
    ''' pairs, so cc = c means every comma sits in a pair, as in 'a,,b,,c' (c = 4, cc = 4). A strict
    ''' majority picks the separator, and on a tie any semicolon wins. So 'a;b,c' gives ';', while
    ''' 'a' &amp; tab &amp; 'b,c' gives Chr(0), meaning no guess.
    ''' </summary>
    Public Shared Function GetColumnSeparator(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return Nothing

        Else
            Dim firstLine As String
            Dim i As Integer = text.IndexOfAny(New Char() {ChrW(&HD), ChrW(&HA)})
            If i < 0 Then
                firstLine = text
            Else
                firstLine = text.Substring(0, i)
            End If
            Dim cc As Integer = firstLine.Length - firstLine.Replace(",,", "").Length
            Dim c As Integer = firstLine.Length - firstLine.Replace(",", "").Length
            Dim sc As Integer = firstLine.Length - firstLine.Replace(";", "").Length
            Dim tc As Integer = firstLine.Length - firstLine.Replace(vbTab, "").Length

            If cc > 0 AndAlso cc = c AndAlso c > tc AndAlso c > sc Then Return ",,"
            If sc > c AndAlso sc > tc Then Return ";"
            If c > sc AndAlso c > tc Then Return ","
            If tc > sc AndAlso tc > c Then Return vbTab
            If sc > 0 Then Return ";"
            Return Chr(0)
        End If
    End Function

    ''' <summary>
    ''' CRLF is tested before CR and LF so Windows text is not reported as CR alone; the first match
    ''' in that order is returned, not the earliest one in the text.
    ''' </summary>
    Public Shared Function GetLineSeparator(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return Nothing

        Else
            For Each separator As String In {vbCrLf, vbCr, vbLf}
                If text.IndexOf(separator, StringComparison.Ordinal) >= 0 Then Return separator
            Next
            Return Nothing
        End If
    End Function

    Public Shared Function GetStringDelimiter(ByVal text As String, ByVal columnSeparator As String) As Char
        Return """"c
    End Function

    Friend Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
        ReadData(text, InputSeparator, arr, Unquote)
        nextUrl = Nothing
    End Sub

    Friend Shared Sub ReadData(ByVal text As String, ByVal separator As String, ByRef arr As Object(,), ByVal unquote As Boolean)
        If String.IsNullOrEmpty(text) Then
            arr = Nothing
            Return
        End If
        Dim columnSeparator As String = If(String.IsNullOrEmpty(separator), ParserCsv.GetColumnSeparator(text), separator)
        Dim stringDelimiter As Char = ParserCsv.GetStringDelimiter(text, columnSeparator)

        Dim headers As New List(Of String)
        Dim value As String = Nothing

        Dim reader As New CsvReader(text, columnSeparator, stringDelimiter)
        Dim state As CsvReaderState = reader.ReadNext

        ' Собираем заголовки колонок
        Do While (state <> CsvReaderState.RowEnd)
            If state = CsvReaderState.ColumnEnd Then
                If unquote Then
                    reader.GetUnquotedValue(value)
                Else
                    reader.GetValue(value)
                End If
                headers.Add(value)
            End If

            state = reader.ReadNext
        Loop
        Dim columnCount As Integer = headers.Count
        ' If the first header is _RowNum, that column is reused; otherwise rowOffset = 1 shifts
        ' every column right to make room for a generated one.
        Dim rowOffset As Integer = If(String.Equals(headers(0), "_RowNum", StringComparison.OrdinalIgnoreCase), 0, 1)
        Dim rowCount As Integer = CsvReader.GetRowCount(text, stringDelimiter)

        ' Dimension 0 is the column and dimension 1 the row, with row 0 holding the headers.
        ReDim arr(columnCount + rowOffset - 1, rowCount - 1)

        Dim rowIndex As Integer = 0
        Dim columnIndex As Integer = rowOffset - 1
        If rowOffset = 1 Then arr(0, 0) = "_RowNum"

        ' Записываем заголовки колонок
        For Each column As String In headers
            columnIndex += 1
            arr(columnIndex, rowIndex) = column
        Next
        Dim arrMax As Integer = arr.GetUpperBound(0)

        ' Читаем данные
        Do While (state <> CsvReaderState.FileEnd)
            If state = CsvReaderState.RowStart Then
                rowIndex += 1
                columnIndex = rowOffset - 1
                ' Generated row numbers start at 0: the first data row has rowIndex 1 and stores
                ' 0.
                If rowOffset = 1 Then arr(0, rowIndex) = rowIndex - 1

            ElseIf state = CsvReaderState.ColumnEnd Then
                columnIndex += 1
                If unquote Then
                    reader.GetUnquotedValue(value)
                Else
                    reader.GetValue(value)
                End If
                ' Surplus values are joined onto the last column with the separator. With headers
                ' 'a,b' and a row '1,2,3', column b stores '2,3'.
                If columnIndex <= arrMax Then
                    arr(columnIndex, rowIndex) = value
                Else
                    arr(arrMax, rowIndex) = CStr(arr(arrMax, rowIndex)) & columnSeparator & value
                End If
            End If

            state = reader.ReadNext
        Loop
    End Sub

    Friend Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        nextUrl = Nothing
    End Sub

End Class
