' Shared helpers that data providers use to read downloaded data files and turn their text values
' into numbers, adding extra dictionary keys for them. CheckFileValues keeps a case-insensitive
' set of file names across calls. An empty result first deletes the file, and a repeat empty
' result for the same name is flagged as static instead. The number helpers share TryParseNumber,
' which accepts B, M, K, T and % suffixes. GetDouble, GetPercent and GetInteger treat N/A, NaN, a
' dash and empty text as Nothing.
Imports System.Globalization
Imports System.IO
Imports System.Security
Imports System.Threading

Friend Class ProviderHelper

    ''' <summary>
    ''' Names of files already deleted for yielding no values; shared by all callers and compared
    ''' without regard to case.
    ''' </summary>
    Private Shared DeletedDataFiles As New System.Collections.Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns -10 the first time a file yields no values, after deleting it. Returns 0 when the
    ''' same file is empty again, and 1 when values were read.
    ''' </summary>
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer

        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                Try
                    ' The name is recorded before the delete, so a second empty read reports
                    ' static values even when the delete failed.
                    DeletedDataFiles.Add(fileName)
                    File.Delete(fileName)
                Catch ex As Exception
                    'error while deleting outdated data file
                End Try
                Return -10
            Else
                ' Flags the result with rtd_StaticValues rather than deleting the file again.
                values("rtd_StaticValues") = 1
                Return 0
            End If
        Else
            ' A successful read clears the name, so a later empty read deletes the file again.
            DeletedDataFiles.Remove(fileName)
            Return 1
        End If

    End Function

    Friend Shared Function GetFileText(fileName As String) As String

        If String.IsNullOrEmpty(fileName) Then Return Nothing

        ' Up to three attempts are made; a null name or a file that stays unreadable yields
        ' Nothing.
        For i = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            Catch ex As NotSupportedException
            Catch ex As UnauthorizedAccessException
            Catch ex As SecurityException
            Catch ex As IOException
                ' Only a general IOException, such as a file still held by another process, waits
                ' 100 ms before retrying. The more specific exceptions above are caught first and
                ' retry at once, since the first matching Catch wins.
                Thread.Sleep(100)
            End Try
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Each row of synonyms maps a source key in column 0 to an alias in column 1; an existing
    ''' alias key is overwritten and missing sources are skipped.
    ''' </summary>
    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))

        For i = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next

    End Sub

    ''' <summary>
    ''' For the listed fields only, adds numeric copies under the name followed by " $", and also
    ''' "$" when the name has no space. For example, Volume holding "2K" gains Volume$ and Volume $,
    ''' both set to 2000.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))

        For Each fieldName In fields
            Dim valueObject As Object = Nothing
            If values.TryGetValue(fieldName, valueObject) AndAlso valueObject IsNot Nothing Then
                If TypeOf valueObject Is String Then
                    Dim number As Double
                    If TryParseNumber(valueObject, number) Then
                        If fieldName.IndexOf(" "c) < 0 Then values(fieldName & "$") = number
                        values(fieldName & " $") = number
                    End If
                ElseIf TypeOf valueObject Is Double OrElse TypeOf valueObject Is Integer Then
                    If fieldName.IndexOf(" "c) < 0 Then values(fieldName & "$") = valueObject
                    values(fieldName & " $") = valueObject
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Does the same as the overload above for every entry, but adds both suffixed keys regardless
    ''' of spaces.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))

        ' ToArray takes a snapshot because the loop adds keys to the dictionary it is reading;
        ' keys added here are not revisited.
        For Each pair In values.ToArray
            If TypeOf pair.Value Is String Then
                Dim number As Double
                If TryParseNumber(pair.Value, number) Then
                    values(pair.Key & "$") = number
                    values(pair.Key & " $") = number
                End If
            ElseIf TypeOf pair.Value Is Double OrElse TypeOf pair.Value Is Integer Then
                values(pair.Key & "$") = pair.Value
                values(pair.Key & " $") = pair.Value
            End If
        Next

    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))

        For Each pair In values.ToArray
            ' A key whose first space is at position 0 is skipped, and an existing key without
            ' spaces is never overwritten.
            If pair.Key.IndexOf(" "c) > 0 Then
                Dim s = pair.Key.Replace(" ", "")
                If Not values.ContainsKey(s) Then
                    values(s) = pair.Value
                End If
            End If
        Next

    End Sub

    Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each field In fields
            values.Remove(field)
        Next
    End Sub

    Friend Shared Function GetNumberValue(value As String) As Object
        ' Empty or null text is returned unchanged, and anything TryParseNumber rejects is
        ' returned as the original text.
        If String.IsNullOrEmpty(value) Then Return value
        Dim v As Double
        If TryParseNumber(value, v) Then
            Return v
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Only one trailing suffix is removed, and the match is case-sensitive. For example, 2.5M
    ''' gives 2500000, 1,234K gives 1234000 and 12% gives 0.12. A failed parse leaves v at zero.
    ''' </summary>
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim m As Double = 1
        If value.EndsWith("B", StringComparison.Ordinal) Then
            m = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            m = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            m = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            m = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            m = 0.01
            value = value.Remove(value.Length - 1)
        End If

        If Double.TryParse(value, NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, v) Then
            v = v * m
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>Parses the floating point value and returns a <see cref="Double"/> value if it is valid, or <see cref="String"/> otherwise.</summary>
    Friend Shared Function GetDouble(value As String) As Object
        Dim number As Double = 0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, number) Then
            Return number
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, number) Then
            Return number / 100
        Else
            Return value
        End If
    End Function

    Friend Shared Function GetPercent(value As String) As Object
        Dim number As Double = 0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            ' The value is always divided by 100, so both 12.5% and 12.5 give 0.125.
            Return number / 100
        Else
            Return value
        End If
    End Function

    Friend Shared Function GetInteger(value As String) As Object
        Dim intValue As Integer = 0
        Dim longValue As Long = 0
        If String.IsNullOrEmpty(value) OrElse
           String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
           String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
           String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Integer.TryParse(value, NumberStyles.Integer Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, intValue) Then
            Return intValue
        ElseIf Int64.TryParse(value, NumberStyles.Integer Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, longValue) Then
            Return longValue
        Else
            Return value
        End If
    End Function

End Class
