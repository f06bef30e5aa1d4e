' Shared helpers for data providers: reading a cached file with retries, deciding what to do when
' a file yields no values, adding alias, numeric "$" and space-free keys to a values dictionary,
' and converting scraped text such as "N/A", "2.5M" or "12%" into numbers. Every member is Shared.
' The only state is DeletedDataFiles, through which CheckFileValues remembers which empty files it
' already deleted, so that a repeated empty result is reported differently.
Imports System.Globalization

Friend Class ProviderHelper

    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The first empty result for a file deletes it and returns -10; if the name is already
    ''' recorded, values gets rtd_StaticValues = 1 and 0 is returned. A non-empty result returns 1
    ''' and forgets the name, so a later empty result deletes again. A failed delete is not
    ''' recorded, so the next empty result tries again.
    ''' </summary>
    Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer

        ' stop if the provider found no data
        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                ' delete file with no data
                Try
                    System.IO.File.Delete(fileName)
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                    ' ignore possible delete errors
                End Try
                Return -10
            End If
            values("rtd_StaticValues") = 1
            Return 0
        End If

        DeletedDataFiles.Remove(fileName)
        Return 1
    End Function

    ''' <summary>
    ''' Makes at most three read attempts; a missing file or folder, an unsupported path or denied
    ''' access ends them at once, and Nothing comes back then or when all attempts fail.
    ''' </summary>
    Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If
        For i = 0 To 2
            Try
                Return System.IO.File.ReadAllText(fileName)
            Catch ex As System.IO.FileNotFoundException
                Exit For
            Catch ex As System.IO.DirectoryNotFoundException
                Exit For
            Catch ex As NotSupportedException
                Exit For
            Catch ex As UnauthorizedAccessException
                Exit For
            Catch ex As System.Security.SecurityException
                Exit For
            Catch ex As System.IO.IOException
                ' Only other IOExceptions, such as a file still held open elsewhere, get here,
                ' because the more specific IOException subclasses are caught above; the pause
                ' also follows the last attempt, so total failure takes about 300 ms.
                System.Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each row maps a source key in column 0 to an alias in column 1; an existing alias is
    ''' overwritten, and a later row can read an alias an earlier row created.
    ''' </summary>
    Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        For i = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' For listed fields holding a parseable string, a Double or an Integer, adds "field $" and, if
    ''' the name has no space, "field$": "Price" = "12.5" yields Price$ and Price $ = 12.5, while
    ''' "Market Cap" = "1.5B" yields only Market Cap $ = 1500000000. Long values, such as large
    ''' GetInteger results, are not copied.
    ''' </summary>
    Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))

        For Each field In fields
            Dim obj As Object = Nothing
            If values.TryGetValue(field, obj) AndAlso obj IsNot Nothing Then
                If TypeOf obj Is String Then
                    Dim v As Double
                    If TryParseNumber(CStr(obj), v) Then
                        If field.IndexOf(" "c) < 0 Then
                            values(field & "$") = v
                        End If
                        values(field & " $") = v
                    End If
                ElseIf TypeOf obj Is Double OrElse TypeOf obj Is Integer Then
                    If field.IndexOf(" "c) < 0 Then
                        values(field & "$") = obj
                    End If
                    values(field & " $") = obj
                End If
            End If
        Next
    End Sub

    Shared Sub AddNumberValues(values As IDictionary(Of String, Object))

        ' Enumerates a snapshot because the loop adds keys, which would break enumeration of the
        ' live dictionary; keys added here are not revisited. Unlike the overload above, "$" is
        ' added even to names with spaces.
        For Each kvp In values.ToArray
            If TypeOf kvp.Value Is String Then
                Dim v As Double
                If TryParseNumber(CStr(kvp.Value), v) Then
                    values(kvp.Key & "$") = v
                    values(kvp.Key & " $") = v
                End If
            ElseIf TypeOf kvp.Value Is Double OrElse TypeOf kvp.Value Is Integer Then
                values(kvp.Key & "$") = kvp.Value
                values(kvp.Key & " $") = kvp.Value
            End If
        Next
    End Sub

    Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))

        For Each kvp In values.ToArray
            ' IndexOf > 0 skips keys with no space and keys starting with a space; an existing
            ' space-free key is kept, so "Market Cap" is copied to "MarketCap" only if that name
            ' is free.
            If kvp.Key.IndexOf(" "c) > 0 Then
                Dim key As String = kvp.Key.Replace(" ", "")
                If Not values.ContainsKey(key) Then
                    values(key) = kvp.Value
                End If
            End If
        Next
    End Sub

    Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each field In fields
            values.Remove(field)
        Next
    End Sub

    Shared Function GetNumberValue(value As String) As Object
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        Dim d As Double
        If TryParseNumber(value, d) Then
            Return d
        End If
        Return value
    End Function
    ''' <summary>
    ''' Strips one case-sensitive suffix and scales the rest: "2.5M" gives 2.5 × 1,000,000 =
    ''' 2,500,000, "1,234K" gives 1,234,000 since thousands separators are allowed, and "12%" gives
    ''' 0.12. value must not be Nothing.
    ''' </summary>
    Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim mult As Double = 1
        If value.EndsWith("B", StringComparison.Ordinal) Then
            mult = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            mult = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            mult = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            mult = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            mult = 0.01
            value = value.Remove(value.Length - 1)
        End If

        If [Double].TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            v = v * mult
            Return True
        End If
        Return False
    End Function

    Shared Function GetDouble(value As String) As Object
        Dim v As Double = 0.0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf [Double].TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            Return v
        ElseIf [Double].TryParse(value.Replace("%", ""), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then
            ' Reached when the plain parse fails: every % is stripped and the rest is parsed
            ' without thousands separators, so "5.5%" gives 5.5 / 100 = 0.055 while "1,200%" comes
            ' back as text.
            Return v / 100.0
        End If
        Return value
    End Function

    Shared Function GetPercent(value As String) As Object
        Dim v As Double = 0.0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf [Double].TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            ' The % sign is optional, so "3" also becomes 0.03, and thousands separators are
            ' allowed, so "1,250%" becomes 12.5.
            Return v / 100.0
        End If
        Return value
    End Function

    Shared Function GetInteger(value As String) As Object
        Dim v1 As Integer = 0
        Dim v2 As Int64 = 0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf [Int32].TryParse(value,
                             NumberStyles.AllowLeadingWhite Or
                             NumberStyles.AllowTrailingWhite Or
                             NumberStyles.AllowLeadingSign Or
                             NumberStyles.AllowThousands,
                             CultureInfo.InvariantCulture, v1) Then
            ' Integer is tried first so ordinary values keep that type; only values beyond its
            ' range, such as "3,000,000,000", fall through to Long. Decimal points are not
            ' allowed, so "12.5" is returned as text.
            Return v1
        ElseIf [Int64].TryParse(value,
                             NumberStyles.AllowLeadingWhite Or
                             NumberStyles.AllowTrailingWhite Or
                             NumberStyles.AllowLeadingSign Or
                             NumberStyles.AllowThousands,
                             CultureInfo.InvariantCulture, v2) Then
            Return v2
        End If
        Return value
    End Function

End Class
