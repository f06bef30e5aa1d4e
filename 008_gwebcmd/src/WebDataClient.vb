Imports System.Globalization
Imports System.Net
Imports System.Text

''' <summary>
''' Public entry point that forwards to WebDataLoad and DataCleaner.
''' </summary>
Public NotInheritable Class WebDataClient

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Text of the last debug output.
    ''' </summary>
    ''' <value>Text since last access to WebDataClient.</value>
    Public Shared ReadOnly Property DebugText() As String
        Get
            ' Text accumulates only in DEBUG builds with the DebugWebDataClient switch on. Reading
            ' it does not clear it.
            Return WebDataDebug.DebugText
        End Get
    End Property

    Public Shared Function GetWebErrorMessage(ByVal statusCode As Integer) As String
        ' Results from GetWebText mix HTTP codes with WebExceptionStatus values returned on
        ' transport failures. Both are tried, and an unknown number falls back to its decimal
        ' text.
        If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then
            Return CType(statusCode, HttpStatusCode).ToString()
        ElseIf [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then
            Return CType(statusCode, WebExceptionStatus).ToString()
        Else
            Return statusCode.ToString(CultureInfo.InvariantCulture)
        End If
    End Function

    ''' <summary>
    ''' Enables AutoLogon for all subsequent web calls.
    ''' </summary>
    ''' <value>True if the user is asked to enter password if not available.</value>
    Friend Shared Property AutoLogon() As Boolean
        Get
            Return WebDataLoad.AutoLogon
        End Get
        Set(ByVal value As Boolean)
            WebDataLoad.AutoLogon = value
        End Set
    End Property

    ''' <summary>
    ''' Remove noise from HTML pages (top and bottom lines, navigation panels, script sections, etc).
    ''' </summary>
    ''' <value>True if HTML data should be cleaned.</value>
    ''' <remarks>HTML cleaning is not fully checked out yet and may chop off useful information.</remarks>
    Public Shared Property CleanHtml() As Boolean
        Get
            Return WebDataLoad.CleanHtml
        End Get
        Set(ByVal value As Boolean)
            WebDataLoad.CleanHtml = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves text from the specified Web URL.
    ''' </summary>
    ''' <param name="url">Target data URL.</param>
    ''' <param name="postData">Data to be uploaded during POST request or Nothing for GET request.</param>
    ''' <param name="parameters">User specified HTTP request parameters.</param>
    ''' <param name="responseText">Text in the HTTP response.</param>
    ''' <returns>HTTP status code (200 OK if successful).</returns>
    Public Shared Function GetWebText(ByVal url As Uri, ByVal postData As String, _
        parameters As HttpRequestParameters, ByRef responseText As String, ByRef responseCharacterSet As String) As Integer
        ' Checked here so the exception names the argument rather than failing inside ToString.
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        Return WebDataLoad.GetWebText(url.ToString(), postData, parameters, responseText, responseCharacterSet)
    End Function

    Public Shared Function GetWebText(ByVal url As String, ByVal postData As String, _
        parameters As HttpRequestParameters, ByRef responseText As String, ByRef responseCharacterSet As String) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        ' New Uri throws on relative or malformed text. Its ToString round-trip normalizes the
        ' address, for example a bare host gains a trailing slash.
        Return GetWebText(New Uri(url), postData, parameters, responseText, responseCharacterSet)
    End Function

    ''' <summary>
    ''' Retrieves data from the specified Web URL.
    ''' </summary>
    ''' <param name="url">Target data URL.</param>
    ''' <param name="postData">Data to be uploaded during POST request or Nothing for GET request.</param>
    ''' <param name="parameters">User specified HTTP request parameters.</param>
    ''' <param name="pages">Number of pages to be retrieved.</param>
    ''' <param name="parserParameters">Specific parameters for the parsing engine</param>
    ''' <param name="dataArray">Retrieved data.</param>
    ''' <param name="fileName">Optional file name to save the data.</param>
    ''' <param name="outputEncoding">Text encoding in the text destination.</param>
    ''' <returns>HTTP status code of the first page (200 OK if successful).</returns>
    Public Shared Function GetWebData(ByVal url As Uri, ByVal postData As String, _
        parameters As HttpRequestParameters, pages As Integer, _
        parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,), _
        ByVal fileName As String, ByVal outputEncoding As System.Text.Encoding) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        Return WebDataLoad.GetWebData(url.ToString(), postData, parameters, pages, parserParameters, dataArray, fileName, outputEncoding)
    End Function

    Public Shared Function GetWebData(ByVal url As String, ByVal postData As String, _
        parameters As HttpRequestParameters, pages As Integer, _
        parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,), _
        ByVal fileName As String, ByVal outputEncoding As System.Text.Encoding) As Integer
        If url Is Nothing Then
            Throw New ArgumentNullException("url")
        End If

        ' Same Uri round-trip as GetWebText, so the address passed on may differ textually from
        ' the input.
        Return GetWebData(New Uri(url), postData, parameters, pages, parserParameters, dataArray, fileName, outputEncoding)
    End Function

    ''' <summary>
    ''' Retrieves text from the specified URL file.
    ''' </summary>
    ''' <param name="text">Source data.</param>
    ''' <param name="parserParameters">Specific parameters for the parsing engine</param>
    ''' <param name="dataArray">Retrieved data.</param>
    ''' <returns>HTTP status code for success (200 OK).</returns>
    Public Shared Function GetTextData(ByVal text As String, _
        parserParameters As IDictionary(Of String, Object), ByRef dataArray As Object(,)) As Integer
        ' The parser is chosen by sniffing the content, not by file extension or content type.
        Dim parser = WebDataLoad.GetParser(text, parserParameters)
        If parser Is Nothing Then
            ' Unrecognized text still reports 200 and leaves dataArray untouched, so callers
            ' cannot tell it apart from a successful parse.
            Return HttpStatusCode.OK
        End If
        ' No source URL is given, so the parser has no page address to work from.
        parser.ParseText(text, dataArray, Nothing)
        DataCleaner.CleanArray(dataArray)
        Return HttpStatusCode.OK
    End Function

    ''' <summary>
    ''' Remove extra rows from the parsed data array (blank and single-cell rows).
    ''' </summary>
    ''' <param name="dataArray">Parsed data set</param>
    Public Shared Sub CleanArray(ByVal dataArray As Object(,))
        DataCleaner.CleanArray(dataArray)
    End Sub

End Class
