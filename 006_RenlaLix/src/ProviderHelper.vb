' Static helpers that normalize a dictionary of fetched field values and manage the cached data
' files behind them. Number strings such as "1.5M" or "12%" become doubles, and numeric fields
' gain companion keys ending in "$" and " $". Values are also copied under synonym keys and
' space-free keys, and listed fields can be removed. Single strings parse to doubles, percents or
' integers, with N/A-style markers turning into Nothing. CheckFileValues and GetFileText handle
' the cache files: reads are retried, and a file whose data is empty is deleted once before the
' request is marked static, tracked through the shared DeletedDataFiles set.
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Friend Class ProviderHelper
    ''' <summary>
    ''' Names of data files deleted after an empty result, matched case-insensitively and shared by
    ''' every caller in the process.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Return codes: -10 when an empty result is seen for the first time, 0 when it repeats after a
    ''' recorded deletion, and 1 when values are present.
    ''' </summary>
    Friend Shared Function CheckFileValues(fileName As String, values As System.Collections.Generic.IDictionary(Of String, Object)) As Integer
        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                Try
                    System.IO.File.Delete(fileName)
                    ' The name is recorded only if Delete did not throw, so a failed delete leads
                    ' to another attempt and another -10 on the next empty result.
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception

                End Try
                Return -10
            Else
                ' A second empty result for a file already deleted ends the delete-and-retry cycle
                ' by flagging the dictionary as static.
                values("rtd_StaticValues") = 1
                Return 0
            End If
        Else
            ' A good result clears the record, so a later empty read of the same file is again
            ' deleted once.
            DeletedDataFiles.Remove(fileName)
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Makes up to three read attempts and returns Nothing when all of them fail. Missing file,
    ''' missing directory, unsupported path, access and security errors retry at once with no pause.
    ''' Exception types not listed here propagate to the caller.
    ''' </summary>
    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        For n As Integer = 0 To 2
            Try
                Return System.IO.File.ReadAllText(fileName)
            Catch ex As System.IO.FileNotFoundException

            Catch ex As System.IO.DirectoryNotFoundException

            Catch ex As NotSupportedException

            Catch ex As UnauthorizedAccessException

            Catch ex As System.Security.SecurityException

            Catch ex As System.IO.IOException
                ' Only other IO errors, such as a file still locked by its writer, wait 100 ms
                ' before the next attempt, so the total wait is up to about 300 ms.
                System.Threading.Thread.Sleep(100)
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' synonyms is an N-by-2 array holding the source key in column 0 and the target key in column
    ''' 1. The target is overwritten, and missing sources are skipped. Rows are applied in order
    ''' against the live dictionary, so a row can read a key written by an earlier row.
    ''' </summary>
    Friend Shared Sub AddSynonyms(values As System.Collections.Generic.IDictionary(Of String, Object), synonyms As String(,))
        For i As Integer = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the named fields are handled. For example, "Price" = "1.5M" gives both "Price$" and
    ''' "Price $" the value 1500000.0. A key containing a space, such as "Market Cap", gets only
    ''' "Market Cap $". Integer and Double values are copied as they are, while other types and
    ''' unparsable strings are ignored.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As System.Collections.Generic.IDictionary(Of String, Object), fields As System.Collections.Generic.IList(Of String))
        For Each key As String In fields
            Dim value As Object = Nothing
            If values.TryGetValue(key, value) AndAlso (value IsNot Nothing) Then
                If TypeOf value Is String Then
                    Dim d As Double
                    If TryParseNumber(CStr(value), d) Then
                        If key.IndexOf(" "c) < 0 Then
                            values((key & "$")) = d
                        End If
                        values((key & " $")) = d
                    End If
                ElseIf TypeOf value Is Double OrElse TypeOf value Is Integer Then
                    If key.IndexOf(" "c) < 0 Then
                        values((key & "$")) = value
                    End If
                    values((key & " $")) = value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub AddNumberValues(values As System.Collections.Generic.IDictionary(Of String, Object))
        ' The entries are copied to an array first because adding keys while enumerating the
        ' dictionary would throw. Keys added here are also not processed again in this pass.
        Dim items As KeyValuePair(Of String, Object)() = System.Linq.Enumerable.ToArray(Of KeyValuePair(Of String, Object))(values)
        Dim i As Integer = 0
        ' Unlike the list overload, this one adds the "$" form even for keys that contain spaces.
        Do While (i < items.Length)
            Dim item As KeyValuePair(Of String, Object) = items(i)
            If TypeOf item.Value Is String Then
                Dim d As Double
                If TryParseNumber(CStr(item.Value), d) Then
                    values((item.Key & "$")) = (d)
                    values((item.Key & " $")) = (d)
                End If
            ElseIf TypeOf item.Value Is Double OrElse TypeOf item.Value Is Integer Then
                values(item.Key & "$") = item.Value
                values(item.Key & " $") = item.Value
            End If
            i += 1
        Loop
    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As System.Collections.Generic.IDictionary(Of String, Object))
        ' Same snapshot as above. Example: "Market Cap" also becomes "MarketCap" unless that key
        ' already exists, in which case the existing value is kept.
        Dim items As KeyValuePair(Of String, Object)() = System.Linq.Enumerable.ToArray(Of KeyValuePair(Of String, Object))(values)
        Dim i As Integer = 0
        Dim item As KeyValuePair(Of String, Object)
        Do While (i < items.Length)
            item = items(i)
            ' IndexOf > 0 skips keys whose first space is at position 0, as well as keys with no
            ' space at all.
            If (item.Key.IndexOf(" "c) > 0) Then
                Dim key As String = item.Key.Replace(" ", "")
                If (Not values.ContainsKey(key)) Then
                    values(key) = item.Value
                End If
            End If
            i += 1
        Loop
    End Sub

    Friend Shared Sub RemoveFields(values As System.Collections.Generic.IDictionary(Of String, Object), fields As System.Collections.Generic.IList(Of String))
        For Each key As String In fields
            ' Keys that are not present are ignored, since Remove just returns False.
            values.Remove(key)
        Next
    End Sub

    ''' <summary>
    ''' Returns a Double when the text parses, otherwise the original string. Nothing or empty input
    ''' is returned unchanged.
    ''' </summary>
    Friend Shared Function GetNumberValue(value As String) As Object
        If String.IsNullOrEmpty(value) Then Return value
        Dim v As Double
        If TryParseNumber(value, v) Then Return v
        Return value
    End Function

    ''' <summary>
    ''' Strips at most one case-sensitive trailing suffix and scales by it: T is 1e12, B is 1e9, M
    ''' is 1e6, K is 1e3, and % is 1/100. For example, "2.5B" gives 2500000000 and "12%" gives 0.12.
    ''' NumberStyles.Number accepts thousands separators and signs but no exponent, so "1,234K"
    ''' gives 1234000. value must not be Nothing.
    ''' </summary>
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim m As Double = 1
        If value.EndsWith("B", StringComparison.Ordinal) Then
            m = 1000000000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            m = 1000000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            m = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            m = 1000000000000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            m = 1 / 100
            value = value.Remove(value.Length - 1)
        End If
        If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            v *= m
            Return True
        Else
            Return False
        End If
    End Function

    Friend Shared Function GetDouble(value As String) As Object
        Dim dd As Double = 0

        ' "N/A", "NaN", "-" and empty input all mean no value.
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, dd) Then
            Return dd
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Float, CultureInfo.InvariantCulture, dd) Then
            Return dd / 100
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Divides by 100 whether or not a "%" is present, so "12.5%" and "12.5" both give 0.125.
    ''' </summary>
    Friend Shared Function GetPercent(value As String) As Object
        Dim dd As Double = 0

        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, dd) Then
            Return dd / 100
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Whole numbers only, since there is no decimal point style. Int32 is tried first, then Long
    ''' for larger values: "3,000,000,000" returns a Long. "1.5" is returned as a string.
    ''' </summary>
    Friend Shared Function GetInteger(value As String) As Object
        Dim i As Integer = 0
        Dim l As Long = 0

        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Integer.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, i) Then
            Return i
        ElseIf Long.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, l) Then
            Return l
        Else
            Return value
        End If
    End Function

End Class
