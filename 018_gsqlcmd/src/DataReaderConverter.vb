''' <summary>
''' Two IDataReader converters render each result set that has columns as text and append it to
''' Result: one as delimited CSV, the other as space-aligned columns. In each, ConvertDataReader
''' calls a private per-result-set routine, then advances with NextResult until no sets remain, so
''' one Result holds all sets in order. Result is never cleared here, so calling ConvertDataReader
''' again on the same instance adds to the earlier output. Format properties and the row-number and
''' header switches are read during conversion, and the CSV converter may clear DateTimeFormat
''' itself after a failed format.
''' </summary>
Public Class DataReaderToCsvConverter : Implements IDataReaderConverter

    Public Property Separator As String = ";"
    Public Property QuoteChar As String = """"
    Public Property EscapeChar As String = """"
    Public Property DateTimeFormat As String = String.Empty

    Private _DateFormat As String = String.Empty
    ''' <summary>
    ''' Falls back to DateTimeFormat when empty, so setting DateTimeFormat alone also governs
    ''' date-only values.
    ''' </summary>
    Public Property DateFormat As String
        Get
            If String.IsNullOrEmpty(Me._DateFormat) Then
                Return Me.DateTimeFormat
            Else
                Return Me._DateFormat
            End If
        End Get
        Set(ByVal Value As String)
            Me._DateFormat = Value
        End Set
    End Property

    Private _TimeFormat As String = "HH:mm:ss"
    Public Property TimeFormat As String
        Get
            Return Me._TimeFormat
        End Get
        Set(ByVal Value As String)
            ' Empty or Nothing restores a default with escaped colons, which formats the same as
            ' the initial "HH:mm:ss" under the invariant culture.
            If String.IsNullOrEmpty(Value) Then
                Me._TimeFormat = "HH\:mm\:ss"
            Else
                Me._TimeFormat = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' When False, each data row starts with a zero-based counter and, unless headers are skipped,
    ''' the header starts with "_RowNum".
    ''' </summary>
    Public Property SkipRowNumber As Boolean = True

    ''' <summary>
    ''' AddHeader and AddData form an extra leading column after the row number: AddHeader in the
    ''' header line, AddData in every data row, each unquoted and followed by Separator.
    ''' </summary>
    Public Property AddHeader As String
    Public Property AddData As String

    Public Property SkipHeaderOutput As Boolean = False

    Public Property Result As String Implements IDataReaderConverter.Result

    Public Sub ConvertDataReader(ByVal reader As System.Data.IDataReader) _
        Implements IDataReaderConverter.ConvertDataReader

        ' A Nothing reader leaves Result unchanged.
        If reader Is Nothing Then Return
        Do
            Me.ConvertDataReaderToCsv(reader)
        Loop While reader.NextResult()
    End Sub

    Private Sub ConvertDataReaderToCsv(ByVal reader As System.Data.IDataReader)

        ' A result set with no columns contributes nothing, not even a line break.
        If reader Is Nothing OrElse reader.FieldCount = 0 Then Exit Sub

        Dim sb As New System.Text.StringBuilder
        Dim fmtList As New List(Of String)
        Dim schema As System.Data.DataTable = reader.GetSchemaTable
        ' Per column: 0 means no hint, 1 a provider type of "date" and 2 "time"; set only for
        ' DateTime columns and used to pick the format for each value.
        Dim timeColumn(reader.FieldCount - 1) As Integer

        If schema IsNot Nothing Then

            If Not Me.SkipRowNumber AndAlso Not Me.SkipHeaderOutput Then
                sb.Append("_RowNum")
                sb.Append(Me.Separator)
            End If
            If Not String.IsNullOrEmpty(Me.AddHeader) AndAlso Not Me.SkipHeaderOutput Then
                sb.Append(Me.AddHeader)
                sb.Append(Me.Separator)
            End If

            Dim i As Integer = -1
            For Each col As System.Data.DataRow In schema.Rows

                i += 1

                Dim name As String = CType(col("ColumnName"), String)
                Dim dataType As Object = col("DataType")
                ' DataType is handled either as a Type or as a type name string, so both compare
                ' against the full names below.
                Dim typeName As String = If(TypeOf dataType Is Type, CType(dataType, System.Type).FullName,
                                            CType(dataType, String))
                Dim providerType As Object
                ' Reading a ProviderType column the schema lacks throws ArgumentException, which
                ' leaves no hint; DbType values become their enum name so "Date" and "Time" match
                ' after lowercasing.
                Try
                    providerType = col("ProviderType")
                    If TypeOf providerType Is DbType Then _
                        providerType = CType(providerType, DbType).ToString
                Catch ex As ArgumentException
                    providerType = Nothing
                End Try
                Dim fmt As String = "{0}"
                ' Only string and byte array columns get quoted; numeric and all other types keep
                ' the bare "{0}" pattern.
                Select Case typeName
                    Case "System.String", "System.Byte[]"
                        fmt = Me.QuoteChar & "{0}" & Me.QuoteChar
                    Case "System.Double", "System.Decimal", "System.Single"
                    Case "System.DateTime"
                        If providerType IsNot Nothing Then
                            Select Case providerType.ToString.ToLowerInvariant
                                Case "date"
                                    timeColumn(i) = 1
                                Case "time"
                                    timeColumn(i) = 2
                            End Select
                        End If
                End Select
                fmtList.Add(fmt)
                If Not Me.SkipHeaderOutput Then
                    ' The header uses the column's own pattern, so a string column Name prints as
                    ' "Name" in quotes with the default QuoteChar; names are not escaped.
                    sb.Append(String.Format(Globalization.CultureInfo.InvariantCulture, fmt, name))
                    sb.Append(Me.Separator)
                End If
            Next
            If Not Me.SkipHeaderOutput Then
                ' Drops the one trailing character left after the last header cell.
                sb.Remove(sb.Length - 1, 1)
                sb.AppendLine()
            End If
        End If

        Dim tmpVal As Object
        ' TimeSpan values are added to this fixed date and formatted with TimeFormat, so only the
        ' time of day shows: 1:02:03 gives "01:02:03", and 25:00:00 rolls into the next day and
        ' gives "01:00:00".
        Dim baseTime As New Date(1899, 12, 30)
        Dim rowIndex As Integer = 0
        Do While reader.Read()

            If Not Me.SkipRowNumber Then
                sb.Append(rowIndex)
                sb.Append(Me.Separator)
            End If
            If Not String.IsNullOrEmpty(Me.AddData) Then
                sb.Append(Me.AddData)
                sb.Append(Me.Separator)
            End If
            rowIndex += 1
            For i As Integer = 0 To reader.FieldCount - 1
                If i > 0 Then sb.Append(Me.Separator)
                If reader.IsDBNull(i) Then
                    ' A null cell formats an empty string through the column pattern, so string
                    ' columns print two quote characters and others print nothing.
                    sb.AppendFormat(fmtList(i), "")
                    Continue For
                End If
                tmpVal = reader.GetValue(i)
                If tmpVal Is Nothing Then
                    tmpVal = String.Empty
                Else
                    Select Case tmpVal.GetType.ToString
                        Case "System.String"
                            ' Each double quote gets EscapeChar in front; with the default
                            ' EscapeChar, ab"c becomes ab""c before quoting.
                            tmpVal = CStr(tmpVal).Replace("""", Me.EscapeChar & """")
                        Case "System.Byte[]"
                            ' Bytes print as 0x plus uppercase hex without dashes, e.g. bytes 0A
                            ' FF give "0x0AFF".
                            tmpVal = "0x" & BitConverter.ToString(CType(tmpVal, Byte())).Replace("-", "")
                        Case "System.DateTime"
                            Dim dateVal As Date = CType(tmpVal, Date)
                            ' Date-only columns, and any value outside a time-only column whose
                            ' time is midnight, use DateFormat. That falls back to DateTimeFormat
                            ' when it is empty.
                            If timeColumn(i) = 1 OrElse (timeColumn(i) <> 2 AndAlso dateVal.TimeOfDay = TimeSpan.Zero) Then
                                tmpVal = dateVal.ToString(Me.DateFormat, Globalization.CultureInfo.InvariantCulture)
                            ElseIf timeColumn(i) = 2 OrElse dateVal.Date = Date.MinValue Then
                                tmpVal = dateVal.ToString(Me.TimeFormat, Globalization.CultureInfo.InvariantCulture)
                            Else
                                If Not String.IsNullOrEmpty(Me.DateTimeFormat) Then
                                    Try
                                        tmpVal = dateVal.ToString(Me.DateTimeFormat, Globalization.CultureInfo.InvariantCulture)
                                    Catch ex As System.FormatException
                                        ' An invalid DateTimeFormat is cleared after its first
                                        ' failure, so later DateTime values fall back to default
                                        ' invariant formatting instead of failing again.
                                        Me.DateTimeFormat = Nothing
                                        tmpVal = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", reader.GetValue(i))
                                    Catch ex As System.ArgumentOutOfRangeException
                                        ' Here the format is kept; only this value falls back to
                                        ' default formatting.
                                        tmpVal = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", reader.GetValue(i))
                                    End Try
                                Else
                                    tmpVal = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", tmpVal)
                                End If
                            End If
                        Case "System.TimeSpan"
                            tmpVal = baseTime.Add(CType(tmpVal, TimeSpan)).ToString(Me.TimeFormat, Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            tmpVal = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", tmpVal)
                    End Select
                End If
                sb.AppendFormat(fmtList(i), tmpVal)
            Next
            sb.AppendLine()
        Loop

        ' Appending lets several result sets concatenate, each with its own header line.
        Me.Result &= sb.ToString

    End Sub
End Class

Public Class DataReaderToTxtConverter : Implements IDataReaderConverter

    Private _DateTimeFormat As String = "G"
    Public Property DateTimeFormat As String
        Get
            Return Me._DateTimeFormat
        End Get
        Set(ByVal Value As String)
            ' The candidate pattern is test-formatted on the current time; if that throws, the
            ' previous format silently stays.
            Try
                Dim _Now As String = Now.ToString(Value, Globalization.CultureInfo.InvariantCulture)
                Me._DateTimeFormat = Value
            Catch ex As System.FormatException
            Catch ex As System.ArgumentOutOfRangeException
            End Try
        End Set
    End Property

    Private _DateFormat As String = String.Empty
    Public Property DateFormat As String
        Get
            If String.IsNullOrEmpty(Me._DateFormat) Then
                Return Me.DateTimeFormat
            Else
                Return Me._DateFormat
            End If
        End Get
        Set(ByVal Value As String)
            Me._DateFormat = Value
        End Set
    End Property

    Private _TimeFormat As String = "HH\:mm\:ss"
    Public Property TimeFormat As String
        Get
            Return Me._TimeFormat
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                Me._TimeFormat = "HH\:mm\:ss"
            Else
                Me._TimeFormat = Value
            End If
        End Set
    End Property

    Private _SkipRowNumber As Boolean = True
    Public Property SkipRowNumber As Boolean
        Get
            Return Me._SkipRowNumber
        End Get
        Set(ByVal Value As Boolean)
            Me._SkipRowNumber = Value
        End Set
    End Property

    Private _SkipHeaderOutput As Boolean = False
    Public Property SkipHeaderOutput As Boolean
        Get
            Return Me._SkipHeaderOutput
        End Get
        Set(ByVal Value As Boolean)
            Me._SkipHeaderOutput = Value
        End Set
    End Property

    Public Property Result As String Implements IDataReaderConverter.Result

    ''' <summary>
    ''' Records that the previous result set's trailing line break was removed, so the next set that
    ''' is written restores it first.
    ''' </summary>
    Private IsRemovedLineEnd As Boolean

    Public Sub ConvertDataReader(ByVal reader As System.Data.IDataReader) _
        Implements IDataReaderConverter.ConvertDataReader

        If reader Is Nothing Then Return
        Do
            Me.ConvertDataReaderToText(reader)
        Loop While reader.NextResult()
    End Sub

    Private Sub ConvertDataReaderToText(ByVal reader As System.Data.IDataReader)

        If reader Is Nothing OrElse reader.FieldCount = 0 Then Return

        Dim cols As Integer = reader.FieldCount
        ' Widest character count seen per column, starting from the header name.
        Dim colBytes(reader.FieldCount - 1) As Integer
        ' Set when any value of the column falls to the Case Else branch; such columns are
        ' right-aligned.
        Dim colTypeNum(reader.FieldCount - 1) As Boolean
        Dim colFormat(reader.FieldCount - 1) As String
        Dim currentRowNum As Integer = -1
        Dim initialBuffer As Integer = 1000
        ' Indexed (column, row) with row 0 holding column names; rows are the last dimension
        ' because ReDim Preserve can only resize the last dimension.
        Dim dataBuffer(cols - 1, initialBuffer - 1) As String

        ' 読み込み
        currentRowNum += 1
        For i As Integer = 0 To cols - 1
            dataBuffer(i, currentRowNum) = reader.GetName(i)
            colBytes(i) = reader.GetName(i).Length
        Next
        Dim tmpVal As Object
        Dim baseTime As New Date(1899, 12, 30)
        Do While reader.Read()
            currentRowNum += 1
            ' The buffer grows by 1000 rows each time it fills.
            If currentRowNum = initialBuffer Then
                initialBuffer += 1000
                ReDim Preserve dataBuffer(cols - 1, initialBuffer - 1)
            End If
            For colIdx As Integer = 0 To cols - 1
                ' Null cells stay Nothing, print as blank padded cells and do not widen the
                ' column.
                If Not reader.IsDBNull(colIdx) Then
                    tmpVal = reader(colIdx)
                    If tmpVal IsNot Nothing Then
                        Select Case tmpVal.GetType.ToString
                            Case "System.DateTime"
                                ' DateTime values here always use DateTimeFormat.
                                dataBuffer(colIdx, currentRowNum) = CType(tmpVal, Date).ToString(Me.DateTimeFormat, Globalization.CultureInfo.InvariantCulture)
                            Case "System.String"
                                dataBuffer(colIdx, currentRowNum) = CType(tmpVal, String)
                            Case "System.TimeSpan"
                                dataBuffer(colIdx, currentRowNum) = baseTime.Add(CType(tmpVal, TimeSpan)).ToString(Me.TimeFormat, Globalization.CultureInfo.InvariantCulture)
                            Case "System.Guid"
                                dataBuffer(colIdx, currentRowNum) = CType(tmpVal, System.Guid).ToString
                            Case "System.Byte[]"
                                dataBuffer(colIdx, currentRowNum) = "0x" & BitConverter.ToString(CType(tmpVal, Byte())).Replace("-", "")
                            Case Else
                                ' Numbers, booleans and any other unlisted type mark the column
                                ' for right alignment.
                                colTypeNum(colIdx) = True
                                dataBuffer(colIdx, currentRowNum) = String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", tmpVal)
                        End Select
                        If dataBuffer(colIdx, currentRowNum).Length > colBytes(colIdx) Then colBytes(colIdx) = dataBuffer(colIdx, currentRowNum).Length
                    End If
                End If
            Next
        Loop
        ' Buffered rows are written only when IsRefcursorNameSelect returns False; otherwise this
        ' result set adds nothing to Result.
        If Not DbSqlConnect.IsRefcursorNameSelect(reader, cols, currentRowNum, dataBuffer(0, 0)) Then
            ' Includes the header row, so three data rows give 4.
            Dim totalRows As Integer = currentRowNum + 1

            ' 書式文字列生成
            For i As Integer = 0 To cols - 2
                If colTypeNum(i) Then
                    ' A numeric column of width 6 gets "{0,6}" (right-aligned); text gets "{0,-6}"
                    ' (left-aligned); a single space separates columns.
                    colFormat(i) = "{0," & colBytes(i).ToString("G", Globalization.CultureInfo.InvariantCulture) & "}"
                Else
                    colFormat(i) = "{0,-" & colBytes(i).ToString("G", Globalization.CultureInfo.InvariantCulture) & "}"
                End If
            Next
            ' The last column is not padded, so lines carry no trailing spaces.
            colFormat(cols - 1) = "{0}"
            ' Width is the digit count of totalRows; 120 rows give "{0,-3}".
            Dim rowNumFormat As String = "{0,-" & totalRows.ToString("G", Globalization.CultureInfo.InvariantCulture).Length.ToString("G", Globalization.CultureInfo.InvariantCulture) & "}"

            ' フラグ
            Dim addRowNum As Boolean = Not Me.SkipRowNumber AndAlso Not Me.SkipHeaderOutput
            ' With the header shown, its line gets "#" and numbering starts on the next line; with
            ' the header skipped, every printed line is numbered. Numbers are buffer indexes, so
            ' the first data row is 1 either way.
            Dim skipRowNum As Boolean = Not Me.SkipRowNumber AndAlso Me.SkipHeaderOutput

            ' 書き出し
            Dim sb As New System.Text.StringBuilder
            ' Starting at 1 leaves out the header row.
            For i As Integer = If(Me.SkipHeaderOutput, 1, 0) To totalRows - 1
                If skipRowNum Then
                    sb.AppendFormat(rowNumFormat, i)
                    sb.Append(" ")
                ElseIf addRowNum Then
                    sb.AppendFormat(rowNumFormat, "#")
                    sb.Append(" ")
                    skipRowNum = True
                End If
                For ii As Integer = 0 To cols - 2
                    sb.AppendFormat(colFormat(ii), dataBuffer(ii, i))
                    sb.Append(" ")
                Next
                sb.AppendFormat(colFormat(cols - 1), dataBuffer(cols - 1, i))
                sb.AppendLine()
            Next
            ' Applies when there is exactly one data row in one column and nothing has been
            ' written yet: the final line break is removed, so a scalar 42 with the header skipped
            ' yields Result "42".
            If totalRows = 2 AndAlso cols = 1 AndAlso String.IsNullOrEmpty(Me.Result) AndAlso sb.Length > 1 Then
                ' シェル実行時など、SkipHeaderOutput ができないときの
                ' パッチ
                ' AppendLine ends the line with Environment.NewLine, one character under Mono.
                sb.Remove(sb.Length - Environment.NewLine.Length, Environment.NewLine.Length)
                Me.IsRemovedLineEnd = True
            ElseIf Me.IsRemovedLineEnd Then
                ' Puts back the line break removed from the previous set before appending this
                ' one.
                Me.Result &= vbCrLf
                Me.IsRemovedLineEnd = False
            End If
            Me.Result &= sb.ToString
        End If
    End Sub
End Class
