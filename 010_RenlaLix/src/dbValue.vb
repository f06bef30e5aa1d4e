' Converts text read from Excel cells into database values chosen by a DbType. Numeric types
' become Double, date types become DateTime and Time becomes TimeSpan. Blank or unparseable text
' becomes DBNull.Value. ExcelValueToDbValue is the public entry point and hands off to two private
' parsers. The private constructor means the class is used only through its shared members, and
' unlisted types get the original string back.
Imports System.Globalization

Public NotInheritable Class dbValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A trailing percent sign is stripped and the number scaled, so "12.5 %" gives 0.125. Parsing
    ''' uses the invariant culture with NumberStyles.Any, so "1,234.5" gives 1234.5.
    ''' </summary>
    Private Shared Function ExcelValueToDouble(value As String) As Object
        Dim isPercent As Boolean = value.EndsWith("%", StringComparison.Ordinal)
        If isPercent Then value = value.Substring(0, value.Length - 1).TrimEnd()

        Dim d As Double
        If Double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            If isPercent Then d *= 0.01
            Return d
        Else
            Return DBNull.Value
        End If
    End Function

    Private Shared Function ExcelValueToDateTime(value As String) As Object
        Dim d As Double
        Dim dt As DateTime = DateTime.MinValue
        ' Numbers are tried before calendar formats, so a bare numeric string such as "2007" is
        ' read as an OLE Automation day count, not a year.
        If Double.TryParse(value, NumberStyles.Float, New NumberFormatInfo() With {.NumberDecimalSeparator = "."}, d) Then
            'handles dates in number form ("11111.724" as 1930-06-02 17:22:33 in Excel)
            Return DateTime.FromOADate(d)
        ElseIf Double.TryParse(value, NumberStyles.Float, New NumberFormatInfo() With {.NumberDecimalSeparator = ","}, d) Then
            'handles dates in number form ("11111,724" as 1930-06-02 17:22:33 in Excel)
            Return DateTime.FromOADate(d)
        ElseIf Date.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
            'handles dates in zone format (01/01/2007 11:11:11.000)
            Return dt
        ElseIf Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
            'handles dates in ISO format (yyyy-MM-dd HH:mm:ss.fffffff zz:zz)
            Return dt
        ElseIf Date.TryParseExact(value, New String() {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fffffff", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd HH:mm:ss.fffffff", "yyyy-MM-dd", "yyyyMMdd", "HH:mm:ss", "HH:mm:ss.fff", "HH:mm:ss.fffffff"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
            Return dt
        Else
            Return DBNull.Value
        End If
    End Function

    Public Shared Function ExcelValueToDbValue(value As String, targetType As DbType) As Object
        If String.IsNullOrEmpty(value) Then Return DBNull.Value
        ' Cells holding only whitespace also become DBNull.
        If String.IsNullOrEmpty(value.Trim()) Then Return DBNull.Value

        Select Case targetType
            ' Integer targets also come back as Double; no rounding or range check happens here.
            Case DbType.Byte, DbType.Int16, DbType.Int32, DbType.Int64, DbType.UInt16, DbType.UInt32, DbType.UInt64
                Return ExcelValueToDouble(value)
            Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single, DbType.VarNumeric
                Return ExcelValueToDouble(value)
            Case DbType.Date, DbType.DateTime, DbType.DateTime2
                Return ExcelValueToDateTime(value)
            Case DbType.Time 'Time is always converted to TimeSpan, no matter if the Excel value was a date.
                Dim d = ExcelValueToDateTime(value)
                If IsDBNull(d) Then Return d
                ' Only the time part is kept, so "2007-01-01 06:30:00" yields 06:30:00.
                Return CDate(d).TimeOfDay
        End Select

        ' Unlisted types such as String get the original, untrimmed text.
        Return value
    End Function

End Class
