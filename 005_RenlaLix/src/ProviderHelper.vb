' Shared helpers for data providers: reading a saved data file, deciding what an empty result
' means, and reshaping the dictionary of parsed values in place. CheckFileValues remembers, across
' calls, which files it has deleted for being empty. The dictionary methods copy values under
' alternate names, add numeric companions under "name$" and "name $", add names without spaces and
' drop unwanted keys. The parse functions turn text such as "1.5M", "12%" or "N/A" into a Double,
' Integer, Long, Nothing or the original string.
Imports System.Globalization
Imports System.IO
Imports System.Security
Imports System.Threading

Friend Class ProviderHelper

    ''' <summary>
    ''' Names of files deleted for holding no values, shared by all callers and compared ignoring
    ''' case; a name leaves the set once a later check finds values for it.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' Return 1 if has data, 0 if file no longer valid, negative if error
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer
        ' The first empty result for a name deletes the file and returns -10; if the name is
        ' already recorded, values is marked with rtd_StaticValues and 0 is returned. A failed
        ' delete is swallowed and the name is not recorded, so the next check tries the delete
        ' again.
        If (values.Count = 0) Then
            If (Not DeletedDataFiles.Contains(fileName)) Then
                Try
                    File.Delete(fileName)
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                End Try
                Return -10
            Else
                values("rtd_StaticValues") = 1
                Return 0
            End If
        End If

        DeletedDataFiles.Remove(fileName)
        Return 1

    End Function

    ' Get the text from a file. 
    ' Tries a few times when sharing violations occur
    Friend Shared Function GetFileText(fileName As String) As String

        If (String.IsNullOrEmpty(fileName)) Then
            Return Nothing
        End If

        Dim i As Integer = 0
        ' Three attempts at most. A missing file or folder, an unsupported path or a permission
        ' failure ends the loop at once; any other IOException waits 100 ms and retries, so
        ' Nothing comes back after about 300 ms.
        For i = 0 To 2
            Try
                Dim jsonText As String = File.ReadAllText(fileName)
                Return jsonText
            Catch ex As FileNotFoundException
                Exit For
            Catch ex As DirectoryNotFoundException
                Exit For
            Catch ex As NotSupportedException
                Exit For
            Catch ex As UnauthorizedAccessException
                Exit For
            Catch ex As SecurityException
                Exit For
            Catch ex As IOException
                Thread.Sleep(100)
            End Try
        Next

        Return Nothing

    End Function

    ' Add synonyms for column names
    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        ' For each row, the value under the column 0 name is copied to the column 1 name,
        ' overwriting any value already there; rows whose source name is absent are skipped.
        For i As Integer = 0 To synonyms.GetLength(0) - 1
            If (values.ContainsKey(synonyms(i, 0))) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ' Add a $ to every field with a $ value
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
        ' A key without spaces gets both "key$" and "key $", while a key with a space gets only
        ' "key $". For example "Volume" = "1.5M" adds 1500000 under both, while "Market Cap" =
        ' "2B" adds only "Market Cap $" = 2000000000. Double and Integer values are copied
        ' unchanged; other types add nothing.
        For Each key In fields
            Dim value As Object = Nothing
            If (Not values.TryGetValue(key, value)) OrElse value Is Nothing Then
                Continue For
            End If

            If (TypeOf value Is String) Then
                ' Interpret words
                Dim value2 As Double
                If (TryParseNumber(CStr(value), value2)) Then
                    If (Not key.IndexOf(" "c) >= 0) Then
                        values(key & "$") = value2
                    End If
                    values(key & " $") = value2
                End If
            ElseIf (TypeOf value Is Double OrElse TypeOf value Is Integer) Then
                If (Not key.IndexOf(" "c) >= 0) Then
                    values(key & "$") = value
                End If
                values(key & " $") = value
            End If
        Next
    End Sub

    ' Add a $ to every field with a $ value
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
        ' ToArray snapshots the entries so keys can be added while looping; both "$" forms are
        ' added even for keys containing a space.
        For Each keyvalue In values.ToArray()
            If (TypeOf keyvalue.Value Is String) Then
                ' Interpret words
                Dim value2 As Double
                If (TryParseNumber(CStr(keyvalue.Value), value2)) Then
                    values(keyvalue.Key & "$") = value2
                    values(keyvalue.Key & " $") = value2
                End If
            ElseIf (TypeOf keyvalue.Value Is Double OrElse TypeOf keyvalue.Value Is Integer) Then
                values(keyvalue.Key & "$") = keyvalue.Value
                values(keyvalue.Key & " $") = keyvalue.Value
            End If
        Next
    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
        ' Add names without spaces
        For Each keyvalue In values.ToArray()
            ' The test needs a space after the first character. "Market Cap" also gets
            ' "MarketCap", unless that key already exists, in which case its value is kept.
            If (keyvalue.Key.IndexOf(" "c) > 0) Then
                Dim key2 = keyvalue.Key.Replace(" ", "")
                If (Not values.ContainsKey(key2)) Then
                    values(key2) = keyvalue.Value
                End If
            End If
        Next
    End Sub

    ' Remove extraneous values
    Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each key In fields
            values.Remove(key)
        Next
    End Sub

    ' Parse a number and return a double or string
    Friend Shared Function GetNumberValue(value As String) As Object
        If (String.IsNullOrEmpty(value)) Then
            Return value
        End If

        Dim v As Double
        If (TryParseNumber(value, v)) Then
            Return v
        End If

        Return value

    End Function

    ' Look for big numbers and percents
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean

        ' Only one suffix is stripped, case-sensitively: B, M, K and T scale by 1e9, 1e6, 1e3 and
        ' 1e12, and % by 0.01. "1,234.5K" gives 1234500 and "12.5%" gives 0.125. value must not be
        ' Nothing; empty text or a bare suffix fails.
        Dim multiply As Double = 1.0
        If (value.EndsWith("B", StringComparison.Ordinal)) Then
            multiply = 1.0E+9
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("M", StringComparison.Ordinal)) Then
            multiply = 1.0E+6
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("K", StringComparison.Ordinal)) Then
            multiply = 1000
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("T", StringComparison.Ordinal)) Then
            multiply = 1.0E+12
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("%", StringComparison.Ordinal)) Then
            multiply = 0.01
            value = value.Remove(value.Length - 1)
        End If
        ' Invariant culture with NumberStyles.Number allows white space, a sign, a decimal point
        ' and thousands separators, but no exponent.
        If (Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v)) Then
            v *= multiply
            Return True
        End If
        Return False

    End Function

    ' Parse a number and return a double or string
    Friend Shared Function GetDouble(value As String) As Object

        Dim v As Double = 0
        If (String.IsNullOrEmpty(value) OrElse
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
            String.Equals(value, "-", StringComparison.Ordinal)) Then
            Return Nothing
        ElseIf (Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v)) Then
            ' Parsed
        ElseIf (Double.TryParse(value.Replace("%", ""), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, v)) Then
            ' Reached only after the plain parse fails. These styles accept a subset of what the
            ' first parse accepts, so only text that contained % can succeed here; every % is
            ' removed and the result is scaled, e.g. "12.5%" gives 0.125.
            v = v / 100
        Else
            Return value
        End If

        Return v

    End Function

    ' Parse a percent (mostly number followed by %) and return a double or string
    Friend Shared Function GetPercent(value As String) As Object

        Dim v As Double = 0
        If (String.IsNullOrEmpty(value) OrElse
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
            String.Equals(value, "-", StringComparison.Ordinal)) Then
            Return Nothing
        ElseIf (Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, v)) Then
            ' The result is divided by 100 whether or not a % was present: "5%" and "5" both give
            ' 0.05.
            v = v / 100
        Else
            Return value
        End If

        Return v

    End Function

    ' Parse an integer and return an integer, long or string
    Friend Shared Function GetInteger(value As String) As Object

        ' Int32 is tried before Int64, so the result is a boxed Integer whenever it fits;
        ' "3,000,000,000" exceeds 2,147,483,647 and comes back as Long. No decimal point is
        ' allowed, so "1.5" returns the original string.
        Dim v4 As Integer = 0
        Dim v8 As Long = 0
        If (String.IsNullOrEmpty(value) OrElse
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse
            String.Equals(value, "-", StringComparison.Ordinal)) Then
            Return Nothing
        ElseIf (Int32.TryParse(value,
                               NumberStyles.AllowLeadingWhite Or
                               NumberStyles.AllowTrailingWhite Or
                               NumberStyles.AllowLeadingSign Or
                               NumberStyles.AllowThousands,
                               CultureInfo.InvariantCulture,
                               v4)) Then
            ' Parsed
            Return v4
        ElseIf (Int64.TryParse(value,
                               NumberStyles.AllowLeadingWhite Or
                               NumberStyles.AllowTrailingWhite Or
                               NumberStyles.AllowLeadingSign Or
                               NumberStyles.AllowThousands,
                               CultureInfo.InvariantCulture,
                               v8)) Then
            ' Parsed
            Return v8
        Else
            Return value
        End If

    End Function

End Class
