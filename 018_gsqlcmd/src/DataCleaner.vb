' Detects and converts numeric and date columns in a two-dimensional object array indexed as
' (column, row), whose row 0 is left out of type detection. CleanArray gives each column fresh
' copies of the candidate number cultures and date formats. TestType samples rows, with
' TestCanDouble and TestCanDate removing the candidates each value rules out, and picks a column
' type plus the first surviving format. ChangeToDouble or ChangeToDate then rewrites every row of
' that column, turning placeholders such as "N/A" or "nan" into Nothing and leaving unparsable
' values as strings.
Imports Microsoft.VisualBasic

Friend NotInheritable Class DataCleaner

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Builds four writable copies of the invariant culture (a new CultureInfo("") can be modified,
    ''' unlike InvariantCulture). They cover the decimal/group pairs dot/comma, dot/space, comma/dot
    ''' and comma/space. Order matters because TestType takes the first survivor, so a value like 12
    ''' that every culture accepts is read with dot decimals and comma groups.
    ''' </summary>
    Friend Shared Function GetNumberFormats() As System.Collections.Generic.IList(Of System.Globalization.CultureInfo)
        Dim number1 As New System.Globalization.CultureInfo("")
        Dim f1 As System.Globalization.NumberFormatInfo = number1.NumberFormat
        f1.NumberDecimalSeparator = "."
        f1.CurrencyDecimalSeparator = "."
        f1.NumberGroupSeparator = ","
        f1.CurrencyGroupSeparator = ","

        Dim number2 As New System.Globalization.CultureInfo("")
        Dim f2 As System.Globalization.NumberFormatInfo = number2.NumberFormat
        f2.NumberDecimalSeparator = "."
        f2.CurrencyDecimalSeparator = "."
        f2.NumberGroupSeparator = " "
        f2.CurrencyGroupSeparator = " "

        Dim number3 As New System.Globalization.CultureInfo("")
        Dim f3 As System.Globalization.NumberFormatInfo = number3.NumberFormat
        f3.NumberDecimalSeparator = ","
        f3.CurrencyDecimalSeparator = ","
        f3.NumberGroupSeparator = "."
        f3.CurrencyGroupSeparator = "."

        Dim number4 As New System.Globalization.CultureInfo("")
        Dim f4 As System.Globalization.NumberFormatInfo = number4.NumberFormat
        f4.NumberDecimalSeparator = ","
        f4.CurrencyDecimalSeparator = ","
        f4.NumberGroupSeparator = " "
        f4.CurrencyGroupSeparator = " "

        Dim result As New System.Collections.Generic.List(Of System.Globalization.CultureInfo)
        result.Add(number1)
        result.Add(number2)
        result.Add(number3)
        result.Add(number4)

        Return result
    End Function


    ''' <summary>
    ''' Only DoubleType and DateType lead to a conversion; a column for which TestType returns False
    ''' stays as it is.
    ''' </summary>
    Private Enum DataType
        Unknown
        StringType
        DoubleType
        IntegerType
        DateType
    End Enum


    ''' <summary>
    ''' Candidate (culture, format) pairs for TryParseExact: the standard en-US specifiers, the same
    ''' specifiers under the invariant culture, then explicit patterns whose backslashes make / and
    ''' . literal rather than the culture's date separator. Earlier entries win when several fit
    ''' every sampled value, so an ambiguous 3/4/2020 that the en-US short date accepts throughout
    ''' is read month first.
    ''' </summary>
    Friend Shared Function GetDateFormats() As System.Collections.Generic.IList(Of System.Tuple(Of System.Globalization.CultureInfo, String))
        Dim result As New System.Collections.Generic.List(Of System.Tuple(Of System.Globalization.CultureInfo, String))
        Dim c As System.Globalization.CultureInfo
        c = New System.Globalization.CultureInfo("en-US")
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "g"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "G"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "D"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "f"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "F"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "O"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "R"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "s"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "t"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "T"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "u"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "U"))
        c = System.Globalization.CultureInfo.InvariantCulture
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "g"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "G"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "D"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "f"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "F"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "O"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "R"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "s"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "t"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "T"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "u"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "U"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyy-MM-dd HH:mm:ss.fff"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyy-MM-dd HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyy-MM-dd HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyy-MM-dd"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyyMMdd HH:mm:ss.fff"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyyMMdd HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyyMMdd HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "yyyyMMdd"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\/M\/yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\/M\/yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\/M\/yyyy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\.M\.yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\.M\.yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d\.M\.yyyy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\/d\/yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\/d\/yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\/d\/yyyy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\.d\.yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\.d\.yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "M\.d\.yyyy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yyyy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "d-MMM-yy"))

        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "MMM d, yyyy HH:mm:ss"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "MMM d, yyyy HH:mm"))
        result.Add(New System.Tuple(Of System.Globalization.CultureInfo, String)(c, "MMM d, yyyy"))
        Return result
    End Function


    Friend Shared Sub CleanArray(ByVal dataArray As Object(,))

        ' With fewer than two rows there is nothing below row 0 to sample, so the array is left
        ' unchanged.
        If dataArray.GetLength(1) < 2 Then Return

        ' define values which will be treated as empty
        Dim emptyValues As New System.Collections.Generic.HashSet(Of String) From {"--", "-", "N/A", "null"}
        ' define number formats
        Dim numberFormats As System.Collections.Generic.IList(Of System.Globalization.CultureInfo) = GetNumberFormats()
        ' define date formats
        Dim dateFormats As System.Collections.Generic.IList(Of System.Tuple(Of System.Globalization.CultureInfo, String)) = GetDateFormats()

        ' we will try to automatically detect numbers in the column
        Dim testValueCount As Integer = If(
            dataArray.GetLength(1) > 100, 100, dataArray.GetLength(1) - 1)

        ' Sampled rows are 1 through min(100, rows - 1): 50 rows give 49 samples, and 500 rows
        ' give 100.
        For columnIndex As Integer = 0 To dataArray.GetLength(0) - 1

            Dim columnType As DataType = DataType.Unknown    ' data type of column
            Dim culture As System.Globalization.CultureInfo = Nothing
            Dim dateFormat As System.Tuple(Of System.Globalization.CultureInfo, String) = Nothing

            ' format info lists contains formats which can be applied.
            ' During the test process formats which no longer apply 
            ' are removed from the list
            Dim numbers As New System.Collections.Generic.List(Of System.Globalization.CultureInfo)(numberFormats)
            ' Fresh copies per column, because TestType and its helpers remove entries from these
            ' lists.
            Dim dates As New System.Collections.Generic.List(Of System.Tuple(Of System.Globalization.CultureInfo, String))(dateFormats)
            If TestType(dataArray, columnIndex, testValueCount, emptyValues, numbers, dates, columnType, culture, dateFormat) Then
                Select Case columnType

                    Case DataType.DoubleType
                        ChangeToDouble(dataArray, columnIndex, emptyValues, culture)

                    Case DataType.DateType
                        ChangeToDate(dataArray, columnIndex, emptyValues, dateFormat)

                End Select
            End If
        Next
    End Sub


    ''' <summary>
    ''' Rewrites every row, row 0 included, with the culture TestType chose; a value that fails to
    ''' parse stays a string, and the "nan" check is case-sensitive.
    ''' </summary>
    Private Shared Sub ChangeToDouble(ByVal dataArray As Object(,), ByVal columnIndex As Integer, ByVal emptyValues As System.Collections.Generic.HashSet(Of String), ByVal culture As System.Globalization.CultureInfo)

        For rowIndex As Integer = 0 To dataArray.GetLength(1) - 1
            Dim value As Object = dataArray(columnIndex, rowIndex)

            If value IsNot Nothing Then

                Dim s As String = CStr(value)
                If emptyValues.Contains(s) Then
                    dataArray(columnIndex, rowIndex) = Nothing
                ElseIf String.Equals(s, "nan", StringComparison.Ordinal) Then
                    dataArray(columnIndex, rowIndex) = Nothing
                ElseIf s.IndexOf(","c) > 0 Then
                    ' Values with a comma after the first character parse with NumberStyles.Any,
                    ' so "1,234.5" gives 1234.5 under the comma-group format; other values parse
                    ' with the chosen culture and NumberStyles.Number.
                    Dim d As Double
                    If Double.TryParse(s, System.Globalization.NumberStyles.Any, culture, d) Then
                        dataArray(columnIndex, rowIndex) = d
                    End If
                Else
                    Dim d As Double
                    If Double.TryParse(s, System.Globalization.NumberStyles.Number, culture, d) Then
                        dataArray(columnIndex, rowIndex) = d
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Converts each row with the one format TestType kept, using TryParseExact so the pattern must
    ''' match exactly; values that fail stay strings and placeholders become Nothing.
    ''' </summary>
    Private Shared Sub ChangeToDate(ByVal dataArray As Object(,), ByVal columnIndex As Integer, ByVal emptyValues As System.Collections.Generic.HashSet(Of String), ByVal dateFormat As System.Tuple(Of System.Globalization.CultureInfo, String))

        For rowIndex As Integer = 0 To dataArray.GetLength(1) - 1
            Dim value As Object = dataArray(columnIndex, rowIndex)

            If value IsNot Nothing Then

                Dim s As String = CStr(value)
                If emptyValues.Contains(s) Then
                    dataArray(columnIndex, rowIndex) = Nothing
                ElseIf String.Equals(s, "nan", StringComparison.Ordinal) Then
                    dataArray(columnIndex, rowIndex) = Nothing
                Else
                    Dim d As System.DateTime
                    If System.DateTime.TryParseExact(s, dateFormat.Item2, dateFormat.Item1, Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then
                        dataArray(columnIndex, rowIndex) = d
                    End If
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Decides a column's type from rows 1 to testValueCount, narrowing the two candidate lists in
    ''' place. It returns False as soon as a sampled cell is neither null nor a string, so such a
    ''' column is left as is. Null, empty and placeholder cells are skipped, and sampling stops
    ''' early once neither numbers nor dates remain possible.
    ''' </summary>
    Private Shared Function TestType(ByVal dataArray As Object(,), ByVal columnIndex As Integer, ByVal testValueCount As Integer, ByVal emptyValues As System.Collections.Generic.HashSet(Of String), ByVal numberFormats As System.Collections.Generic.List(Of System.Globalization.CultureInfo), ByVal dateFormats As System.Collections.Generic.List(Of System.Tuple(Of System.Globalization.CultureInfo, String)), ByRef columnDatatype As DataType, ByRef culture As System.Globalization.CultureInfo, ByRef dateFormat As System.Tuple(Of System.Globalization.CultureInfo, String)) As Boolean

        If columnDatatype <> DataType.Unknown Then
            Return False
        End If

        Dim MaybeNumber As Boolean = True
        Dim MaybeDate As Boolean = True
        Dim MaybeNumberGroupComma As Boolean = True
        Dim MaybeNumberGroupDot As Boolean = True
        ' Min starts at MaxValue and max at MinValue, so the first parsed date sets both.
        Dim DateMinValue As Date = Date.MaxValue
        Dim DateMaxValue As Date = Date.MinValue

        For rowIndex As Integer = 1 To testValueCount

            Dim value As Object = dataArray(columnIndex, rowIndex)
            If value Is Nothing Then Continue For

            If Not TypeOf value Is String Then Return False
            Dim s As String = CStr(value)
            If String.IsNullOrEmpty(s) OrElse emptyValues.Contains(s) OrElse String.Equals(s, "nan", StringComparison.Ordinal) Then Continue For

            If MaybeNumber Then TestCanDouble(s, numberFormats, MaybeNumberGroupComma, MaybeNumberGroupDot, MaybeNumber)
            If MaybeDate Then TestCanDate(s, dateFormats, DateMinValue, DateMaxValue, MaybeDate)
            If Not MaybeNumber AndAlso Not MaybeDate Then Exit For
        Next

        ' Group-separator guesses from TestCanDouble only prune cultures whose group mark was
        ' ruled out; space-group cultures are never removed here.
        If MaybeNumber Then
            ' remove numberFormats which are not applicable
            For i As Integer = numberFormats.Count - 1 To 0 Step -1

                If numberFormats(i).NumberFormat.NumberGroupSeparator = "," AndAlso
                    Not MaybeNumberGroupComma Then

                    numberFormats.RemoveAt(i)
                ElseIf numberFormats(i).NumberFormat.NumberGroupSeparator = "." AndAlso
                    Not MaybeNumberGroupDot Then

                    numberFormats.RemoveAt(i)
                End If
            Next
            MaybeNumber = numberFormats.Count > 0
        End If

        If MaybeDate Then

            ' When a column fits both types, dates win if more than five rows were sampled and
            ' every parsed date lies from 1970-01-01 up to five years from now. Example: values
            ' like 20200304 parse as numbers and, via yyyyMMdd, as dates, so such a column becomes
            ' dates. A sample of only empty cells also passes, because the untouched min/max
            ' bounds satisfy both checks, so with more than five rows it is typed as dates.
            If MaybeNumber AndAlso testValueCount > 5 AndAlso
                DateMinValue >= New Date(1970, 1, 1) Then

                If DateMaxValue < Now.AddYears(5) Then
                    ' we presume that there are no future dates
                    MaybeNumber = False
                End If
            End If
        End If

        ' Numbers take precedence over dates unless cleared above, and the chosen format is the
        ' first surviving list entry.
        If MaybeNumber Then

            columnDatatype = DataType.DoubleType
            culture = numberFormats(0)

        ElseIf MaybeDate Then

            columnDatatype = DataType.DateType
            dateFormat = dateFormats(0)
        Else
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Narrows numberFormats to the cultures that parse s with NumberStyles.Any and clears
    ''' canDouble when none remain.
    ''' </summary>
    Private Shared Sub TestCanDouble(ByVal s As String, ByVal numberFormats As System.Collections.Generic.List(Of System.Globalization.CultureInfo), ByRef canNumberGroupComma As Boolean, ByRef canNumberGroupDot As Boolean, ByRef canDouble As Boolean)

        ' A leading zero not followed by a decimal mark, as in 007 or 0123, rules out a number
        ' column, and so does a value longer than 15 characters; codes like these stay text.
        If s.StartsWith("0", StringComparison.Ordinal) AndAlso
            Not s.StartsWith("0.", StringComparison.Ordinal) AndAlso
            Not s.StartsWith("0,", StringComparison.Ordinal) AndAlso
            Not String.Equals(s, "0", StringComparison.Ordinal) Then

            canDouble = False
        ElseIf s.Length > 15 Then

            canDouble = False
        End If

        If canDouble Then

            ' remove numberFormats which can no longer be applied
            For i As Integer = numberFormats.Count - 1 To 0 Step -1

                Dim test As Double
                If Not Double.TryParse(s, System.Globalization.NumberStyles.Any, numberFormats(i), test) Then
                    numberFormats.RemoveAt(i)
                End If
            Next
            canDouble = numberFormats.Count > 0
        End If

        ' The grouping guess runs only while more than one culture remains, and only on values
        ' holding just one kind of mark. If the last comma (or dot) has fewer than three
        ' characters after it, it cannot be a group separator, as in 1,5. If a digit sits four
        ' places after it, the group is longer than three, as in 1,2345. Exactly three trailing
        ' digits, as in 1,234, stays ambiguous.
        If canDouble AndAlso numberFormats.Count > 1 Then

            If canNumberGroupComma OrElse canNumberGroupDot Then

                Dim commaIndex As Integer = s.IndexOf(","c)
                Dim dotIndex As Integer = s.IndexOf("."c)
                If commaIndex > 0 AndAlso dotIndex < 0 Then
                    commaIndex = s.LastIndexOf(","c)
                    If commaIndex > s.Length - 4 Then
                        canNumberGroupComma = False
                    ElseIf commaIndex < s.Length - 4 AndAlso
                    "0123456789".IndexOf(s(commaIndex + 4)) >= 0 Then
                        canNumberGroupComma = False
                    End If
                ElseIf dotIndex > 0 AndAlso commaIndex < 0 Then
                    dotIndex = s.LastIndexOf("."c)
                    If dotIndex > s.Length - 4 Then
                        canNumberGroupDot = False
                    ElseIf dotIndex < s.Length - 4 AndAlso
                    "0123456789".IndexOf(s(dotIndex + 4)) >= 0 Then
                        canNumberGroupDot = False
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Strings of four or fewer characters without a colon, such as 2020 or 12, rule out a date
    ''' column. Otherwise every format that fails TryParseExact on this value is removed, and each
    ''' successful parse under any format widens minDate and maxDate for TestType's date check.
    ''' NoCurrentDateDefault puts time-only values on 0001-01-01 rather than today.
    ''' </summary>
    Private Shared Sub TestCanDate(ByVal s As String, ByVal dateFormats As System.Collections.Generic.List(Of System.Tuple(Of System.Globalization.CultureInfo, String)), ByRef minDate As Date, ByRef maxDate As Date, ByRef canDate As Boolean)

        If canDate Then

            If s.Length <= 4 AndAlso s.IndexOfAny({":"c}) < 0 Then
                canDate = False
            Else
                ' remove dateFormats which can no longer be applied
                For i As Integer = dateFormats.Count - 1 To 0 Step -1

                    Dim test As System.DateTime
                    If Not System.DateTime.TryParseExact(s, dateFormats(i).Item2, dateFormats(i).Item1, Globalization.DateTimeStyles.NoCurrentDateDefault, test) Then
                        dateFormats.RemoveAt(i)
                    Else

                        If minDate > test Then minDate = test
                        If maxDate < test Then maxDate = test
                    End If
                Next
                canDate = dateFormats.Count > 0
            End If
        End If
    End Sub

End Class
