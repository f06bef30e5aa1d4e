' Shared helpers for data providers: reading a data file with retries, handling files that yielded
' no values, and adding derived entries to a values dictionary. The derived entries are synonym
' copies, numeric "$" and " $" variants, and keys without spaces. The parsing helpers turn text
' into numbers or leave it as text, return Nothing for placeholder strings such as N/A, and let
' callers tell the cases apart by the returned type.
Imports System.IO
Imports System.Globalization
Imports System.Threading

Friend Class ProviderHelper

    ''' <summary>
    ''' A separate set from the one in GoogleFinanceOptions, so deletions recorded here and there do
    ''' not affect each other.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An empty values dictionary deletes the file the first time (returning -10) and on later
    ''' calls marks the result as static values (returning 0). Non-empty values clear the record and
    ''' return 1.
    ''' </summary>
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer
        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                Try
                    DeletedDataFiles.Add(fileName)
                    File.Delete(fileName)
                Catch ex As Exception
                End Try
                Return -10
            End If

            values("rtd_StaticValues") = 1
            Return 0
        End If

        DeletedDataFiles.Remove(fileName)
        Return 1
    End Function

    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If

        ' Up to three reads are attempted (i = 0, 1, 2). Nothing is returned when all of them
        ' fail.
        Dim i As Integer = 0
        Do
            Try
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            Catch ex As NotSupportedException
            Catch ex As UnauthorizedAccessException
            Catch ex As System.Security.SecurityException
            Catch ex As IOException
                ' Only a general IOException waits 100 ms before retrying. The more specific
                ' exceptions caught above, including FileNotFoundException and
                ' DirectoryNotFoundException, retry at once because earlier Catch clauses take
                ' them first.
                Thread.Sleep(100)
            End Try

            i += 1
        Loop While i <= 2

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies each value stored under column 0 to the key in column 1 and overwrites any existing
    ''' entry there. Rows whose column-0 key is absent are skipped.
    ''' </summary>
    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        For i As Integer = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the listed fields are handled. A string gets a numeric copy only if TryParseNumber
    ''' accepts it. For example, Volume "1.5M" adds Volume$ and "Volume $" as 1500000.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each field As String In fields
            Dim value As Object = Nothing
            Dim doubleValue As Double
            If values.TryGetValue(field, value) AndAlso value IsNot Nothing Then
                If TypeOf (value) Is String Then
                    If TryParseNumber(CStr(value), doubleValue) Then
                        ' The "$" form without a space is added only for names that have no
                        ' spaces. The " $" form is always added.
                        If field.IndexOf(" "c) < 0 Then
                            values(field & "$") = doubleValue
                        End If
                        values(field & " $") = doubleValue
                    End If
                ElseIf TypeOf (value) Is Double OrElse TypeOf (value) Is Integer Then
                    If field.IndexOf(" "c) < 0 Then
                        values(field & "$") = value
                    End If
                    values(field & " $") = value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
        ' A snapshot is taken because the loop adds keys to the dictionary, and entries added here
        ' are not processed again.
        Dim items As KeyValuePair(Of String, Object)() = Linq.Enumerable.ToArray(values)
        For i As Integer = 0 To items.Length - 1
            Dim item As KeyValuePair(Of String, Object) = items(i)
            If TypeOf (item.Value) Is String Then
                Dim doubleValue As Double
                If TryParseNumber(CStr(item.Value), doubleValue) Then
                    values(item.Key & "$") = doubleValue
                    values(item.Key & " $") = doubleValue
                End If
            ElseIf TypeOf (item.Value) Is Double OrElse TypeOf (item.Value) Is Integer Then
                values(item.Key & "$") = item.Value
                values(item.Key & " $") = item.Value
            End If
        Next
    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
        Dim items As KeyValuePair(Of String, Object)() = Linq.Enumerable.ToArray(values)
        For i As Integer = 0 To items.Length - 1
            Dim item As KeyValuePair(Of String, Object) = items(i)
            ' Only keys with a space after the first character qualify. An existing key of the
            ' same spaceless name is never overwritten.
            If item.Key.IndexOf(" "c) > 0 Then
                Dim newKey As String = item.Key.Replace(" ", "")
                If Not values.ContainsKey(newKey) Then
                    values(newKey) = item.Value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each field As String In fields
            values.Remove(field)
        Next
    End Sub

    Friend Shared Function GetNumberValue(value As String) As Object
        If String.IsNullOrEmpty(value) Then Return value
        Dim result As Double
        If TryParseNumber(value, result) Then
            Return result
        End If
        Return value
    End Function

    ''' <summary>
    ''' At most one case-sensitive suffix is removed and applied as a scale: B, M, K, T or %. For
    ''' example, "2.3B" gives 2.3e9 and "12.5%" gives 0.125. Thousands separators are accepted.
    ''' </summary>
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim scale As Double = 1
        If value.EndsWith("B", StringComparison.Ordinal) Then
            scale = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            scale = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            scale = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            scale = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            scale = 0.01
            value = value.Remove(value.Length - 1)
        End If
        If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            v = v * scale
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for empty and placeholder values and a Double for plain numbers. A value
    ''' that parses once % is removed is divided by 100, so "5%" gives 0.05. Anything else is
    ''' returned as the original string.
    ''' </summary>
    Friend Shared Function GetDouble(value As String) As Object
        Dim v As Double = 0
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If
        If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            Return v
        End If
        If Double.TryParse(value.Replace("%", ""), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
            Return v / 100
        End If
        Return value
    End Function

    ''' <summary>
    ''' Divides by 100 whether or not the % sign is present, so both "3.5" and "3.5%" give 0.035.
    ''' </summary>
    Friend Shared Function GetPercent(value As String) As Object
        Dim v As Double = 0
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If
        If Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            Return v / 100
        End If
        Return value
    End Function

    ''' <summary>
    ''' Tries Integer first and then Long, so a value too large for Integer comes back as a Long.
    ''' Unparseable text is returned unchanged.
    ''' </summary>
    Friend Shared Function GetInteger(value As String) As Object
        Dim iv As Integer = 0
        Dim lv As Long = 0
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If
        If Integer.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, iv) Then
            Return iv
        End If
        If Long.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, lv) Then
            Return lv
        End If
        Return value
    End Function

End Class
