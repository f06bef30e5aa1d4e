''' <summary>
''' Parses text into a two-dimensional array and returns the next URL to load.
''' </summary>
Friend Interface IParser

    Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByRef nextUrl As String)

End Interface
