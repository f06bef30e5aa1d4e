' Post-processes dictionaries of values read from data files and parses strings into numbers.
' CheckFileValues decides from the dictionary's emptiness whether to delete the file. The Add
' helpers enlarge the same dictionary in place, so their call order decides which aliases exist.
' TryParseNumber, with its K, M, B, T and % suffixes, underlies GetNumberValue and both
' AddNumberValues overloads.
Imports System.Globalization

#Region " Provider - Files - Read "

Friend Class ProviderHelper

    ''' <summary>
    ''' Shared across all calls: names of files already deleted for being empty, compared without
    ''' regard to case.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Returns -10 the first time a file yields no values, after trying to delete it. Returns 0
    ''' when it is empty again after a recorded deletion, setting rtd_StaticValues to 1. Returns 1
    ''' when values exist, which also clears the record.
    ''' </summary>
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer

        If values.Count = 0 Then
            If DeletedDataFiles.Contains(fileName) = False Then
                Try
                    System.IO.File.Delete(fileName)
                    ' Recorded only if Delete did not throw, so a failed deletion is retried and
                    ' returns -10 again on the next empty result.
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                End Try
                Return -10
            Else
                values("rtd_StaticValues") = 1
                Return 0
            End If
        Else
            DeletedDataFiles.Remove(fileName)
            Return 1
        End If
    End Function

#Region " Read Text File "
    ''' <summary>
    ''' Makes up to three attempts and returns Nothing if all fail; exception types not listed below
    ''' propagate.
    ''' </summary>
    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return Nothing
        For ii = 0 To 2
            Try
                Return System.IO.File.ReadAllText(fileName)
            Catch ex1 As System.IO.FileNotFoundException
            Catch ex2 As System.IO.DirectoryNotFoundException
            Catch ex3 As System.NotSupportedException
            Catch ex4 As System.UnauthorizedAccessException
            Catch ex5 As System.Security.SecurityException
            Catch ex As System.IO.IOException
                ' VB takes the first matching Catch, so missing paths, denied access and the other
                ' listed errors retry at once. Only remaining IOExceptions, such as a file locked
                ' by another process, wait 100 ms.
                System.Threading.Thread.Sleep(100)
            End Try
        Next ii
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Row ii maps source key (ii, 0) to target key (ii, 1). Rows run in order, so a target written
    ''' by one row can be the source of a later row; an existing target is overwritten.
    ''' </summary>
    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        For ii As Integer = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(ii, 0)) Then
                values(synonyms(ii, 1)) = values(synonyms(ii, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds companions for listed fields holding a Double, an Integer or a numeric string; other
    ''' types, Long included, get none.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each field As String In fields
            Dim v As Object = Nothing
            If values.TryGetValue(field, v) AndAlso v IsNot Nothing Then
                If TypeOf (v) Is String Then
                    Dim d As Double
                    If TryParseNumber(CType(v, String), d) Then
                        ' A spaced field such as Last Price gets only Last Price $, which
                        ' AddNameWithoutSpaces can later alias as LastPrice$.
                        If field.IndexOf(" "c) < 0 Then
                            values(field & "$") = d
                        End If
                        values(field & " $") = d
                    End If
                ElseIf TypeOf (v) Is Double OrElse TypeOf (v) Is Integer Then
                    If field.IndexOf(" "c) < 0 Then
                        values(field & "$") = v
                    End If
                    values(field & " $") = v
                End If
            End If
        Next
    End Sub
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
        ' Works on a snapshot, since adding keys while enumerating values would throw. Unlike the
        ' list overload, it adds both companion forms for every key.
        Dim ar As KeyValuePair(Of String, Object)() = values.ToArray
        For ii As Integer = 0 To ar.Length - 1
            Dim kvp As KeyValuePair(Of String, Object) = ar(ii)
            If TypeOf (kvp.Value) Is String Then
                Dim d As Double
                If TryParseNumber(CType(kvp.Value, String), d) Then
                    values(kvp.Key & "$") = d
                    values(kvp.Key & " $") = d
                End If
            ElseIf TypeOf (kvp.Value) Is Double OrElse TypeOf (kvp.Value) Is Integer Then
                values(kvp.Key & "$") = kvp.Value
                values(kvp.Key & " $") = kvp.Value
            End If
        Next
    End Sub
    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
        Dim ar As KeyValuePair(Of String, Object)() = values.ToArray
        For ii As Integer = 0 To ar.Length - 1
            Dim kvp As KeyValuePair(Of String, Object) = ar(ii)
            ' IndexOf > 0 skips keys beginning with a space; an existing space-free key is never
            ' overwritten.
            If kvp.Key.IndexOf(" "c) > 0 Then
                Dim k As String = kvp.Key.Replace(" ", "")
                If values.ContainsKey(k) = False Then
                    values(k) = kvp.Value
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
        Dim v As Double
        If TryParseNumber(value, v) Then
            Return v
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Strips at most one uppercase suffix and scales the rest. 1.5M gives 1500000, 12% gives 0.12,
    ''' and 1,234K gives 1234000. Lowercase suffixes are not recognized.
    ''' </summary>
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim fac As Double = 1.0
        If value.EndsWith("B", StringComparison.Ordinal) Then
            fac = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            fac = 1000000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            fac = 1000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            fac = 1000000000000.0
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            fac = 0.01
            value = value.Remove(value.Length - 1)
        End If
        If Double.TryParse(value, Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, v) Then
            v *= fac
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' N/A, NaN and - map to Nothing. Failing a plain parse, every % is removed and the rest is
    ''' divided by 100, so 5% gives 0.05. Unparseable text returns unchanged.
    ''' </summary>
    Friend Shared Function GetDouble(value As String) As Object
        Dim d As Double = 0
        If String.IsNullOrEmpty(value) _
            OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
            OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
            OrElse String.Equals(value, "-", StringComparison.Ordinal) Then Return Nothing
        If Double.TryParse(value, Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, d) Then
            Return d
        ElseIf Double.TryParse(value.Replace("%", ""), Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then
            Return d / 100
        Else
            Return value
        End If
    End Function


    ''' <summary>
    ''' Divides by 100 whether or not a % sign is present, so 5% and 5 both give 0.05.
    ''' </summary>
    Friend Shared Function GetPercent(value As String) As Object
        Dim d As Double = 0
        If String.IsNullOrEmpty(value) _
             OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
             OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
             OrElse String.Equals(value, "-", StringComparison.Ordinal) Then Return Nothing
        If Double.TryParse(value.Replace("%", ""), Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, d) Then
            Return d / 100
        Else
            Return value
        End If
    End Function


    ''' <summary>
    ''' Allows spaces, a sign and thousands separators but no point. 1,234 becomes Integer 1234,
    ''' 5000000000 becomes Long, and 1.5 returns as text.
    ''' </summary>
    Friend Shared Function GetInteger(value As String) As Object
        Dim i As Integer = 0
        Dim l As Long = 0
        If String.IsNullOrEmpty(value) _
          OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
          OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
          OrElse String.Equals(value, "-", StringComparison.Ordinal) Then Return Nothing
        If Integer.TryParse(value, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, i) Then
            Return i
        ElseIf Int64.TryParse(value, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.InvariantCulture, l) Then
            Return l
        Else
            Return value
        End If
    End Function
End Class

#End Region
