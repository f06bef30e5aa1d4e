''' <summary>
''' Parses fetched text into a two-dimensional array and extracts the next page URL.
''' </summary>
Interface IParser
    Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)
    Sub GetNextUrl(ByVal text As String, ByRef nextUrl As String)
End Interface
