' Builds the URL of the next page of a paged web query by adding the page size to the offset
' parameter in the query string.
Option Strict Off
Option Explicit On

Imports System.Globalization

Public NotInheritable Class Utilities

    Private Sub New()
    End Sub


    ''' <summary>
    ''' Returns the match for the first value in list order that occurs at all, not the earliest
    ''' position, comparing case-insensitively.
    ''' </summary>
    Private Shared Function GetIndexOfAny(ByVal s As String, ByVal values As String(), ByVal startIndex As Integer) As Integer
        For i As Integer = 0 To values.Length - 1
            Dim index As Integer = s.IndexOf(values(i), startIndex, StringComparison.OrdinalIgnoreCase)
            If index >= 0 Then Return index
        Next
        Return -1
    End Function

    ''' <summary>
    ''' A size parameter and an offset parameter must both follow '?' and hold integers, or the
    ''' result is Nothing. For 'api?$top=50&amp;$skip=100' the size is 50 and the offset becomes
    ''' 150, giving 'api?$top=50&amp;$skip=150'; all other parameters are kept.
    ''' </summary>
    Public Shared Function GetNextPageUrl(ByVal url As String) As String
        If String.IsNullOrEmpty(url) Then Return Nothing

        Dim p1 As Integer = url.IndexOf("?"c)
        If p1 < 0 Then Return Nothing

        Dim p2 As Integer = GetIndexOfAny(url, New String() {"$limit=", "$top=", "max-results=", "toIndex="}, p1)
        If p2 < 0 Then Return Nothing
        Dim p3 As Integer = GetIndexOfAny(url, New String() {"$start=", "$offset=", "$skip=", "start-index=", "fromIndex="}, p1)
        If p3 < 0 Then Return Nothing

        Dim n As Integer
        ' The '=' found from p2 is the one that ends the matched name; the value runs to the next
        ' '&' or to the end.
        Dim p As Integer = url.IndexOf("="c, p2)
        Dim z As Integer = url.IndexOf("&"c, p)
        If z = -1 Then z = url.Length

        If Integer.TryParse(url.Substring(p + 1, z - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
            Dim size As Integer = n
            p = url.IndexOf("="c, p3)
            z = url.IndexOf("&"c, p)
            If z = -1 Then z = url.Length

            If Integer.TryParse(url.Substring(p + 1, z - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                Dim index As Integer = n + size
                Return url.Remove(p + 1, z - p - 1).Insert(p + 1, index.ToString("G", CultureInfo.InvariantCulture))
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class
