' Derives the URL of the next result page by adding a query's page-size value to its offset value,
' accepting several common paging parameter spellings. Nothing means no next page can be derived.
Imports System.Globalization

Public NotInheritable Class Utilities

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the position of the first listed token that is found, checked in list order rather
    ''' than by earliest position, searching case-insensitively from startIndex.
    ''' </summary>
    Private Shared Function GetIndexOfAny(s As String, values As String(), startIndex As Integer) As Integer
        For i = 0 To values.Length - 1
            Dim index As Integer = s.IndexOf(values(i), startIndex, StringComparison.OrdinalIgnoreCase)
            If index >= 0 Then
                Return index
            End If
        Next
        Return -1
    End Function

    Public Shared Function GetNextPageUrl(url As String) As String
        If String.IsNullOrEmpty(url) Then
            Return Nothing
        End If
        Dim index As Integer = url.IndexOf("?"c)
        If index < 0 Then
            Return Nothing
        End If
        Dim sizeIndex As Integer = GetIndexOfAny(url, _
            New String() {"$limit=", "$top=", "max-results=", "toIndex="}, index)
        If sizeIndex < 0 Then
            Return Nothing
        End If
        Dim startIndex As Integer = GetIndexOfAny(url, _
          New String() {"$start=", "$offset=", "$skip=", "start-index=", "fromIndex="}, index)
        If startIndex < 0 Then
            Return Nothing
        End If
        ' Each number runs from its '=' to the next '&' or to the end of the URL.
        Dim start As Integer = url.IndexOf("="c, sizeIndex)
        Dim [end] As Integer = url.IndexOf("&"c, start)
        If [end] = -1 Then
            [end] = url.Length
        End If
        Dim increase As Integer = 0
        If Not Integer.TryParse(url.Substring(start + 1, [end] - start - 1), _
                                    NumberStyles.Integer, CultureInfo.InvariantCulture, increase) Then
            Return Nothing
        End If
        start = url.IndexOf("="c, startIndex)
        [end] = url.IndexOf("&"c, start)
        If [end] = -1 Then
            [end] = url.Length
        End If
        Dim current As Integer = 0
        If Not Integer.TryParse(url.Substring(start + 1, [end] - start - 1), _
                               NumberStyles.Integer, CultureInfo.InvariantCulture, current) Then
            Return Nothing
        End If
        ' Example: ?$top=50&$skip=100 reads 50 and 100, and the $skip value is rewritten in place
        ' as 150. A value that fails to parse, such as an empty one, returns Nothing.
        current += increase
        Return url.Remove(start + 1, [end] - start - 1).Insert(start + 1, _
                                current.ToString("G", CultureInfo.InvariantCulture))
    End Function
End Class
