' Fetches web text over HTTP, applying cached or interactive authentication through WebAuthClient,
' and turns it into a two-dimensional object array using a parser chosen from the content.
' GetWebData loops over pages and calls GetWebText for each one. GetWebText applies
' HttpRequestParameters through PrepareRequest and retries after clearing cached auth data on a
' 401 or a logon redirect. The first page selects the parser, HTML pages can supply the next URL,
' and each page may be saved to a file. The shared AutoLogon and CleanHtml flags affect every
' call.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class HttpRequestParameters
    ''' <summary>
    ''' PrepareRequest resolves AUTO to GET or POST and writes the result back here, so a reused
    ''' instance keeps the resolved method.
    ''' </summary>
    Property Method As HttpMethod = HttpMethod.AUTO
    Property Accept As String
    Property ContentType As String
    Property UserAgent As String
    Property AllowRedirect As Boolean = True
    ''' <summary>
    ''' Milliseconds; only values above zero replace the request's default timeout.
    ''' </summary>
    Property Timeout As Integer
End Class

Public NotInheritable Class WebDataLoad

    Private Shared _AutoLogon As Boolean = True
    Private Shared _CleanHtml As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prefers an XML declaration over an HTML meta charset and returns Nothing when neither names
    ''' an encoding the platform knows.
    ''' </summary>
    Friend Shared Function DetectTextEncoding(ByVal text As String) As Encoding
        Dim textEncoding As Encoding = DetectXmlEncoding(text)
        If textEncoding Is Nothing Then
            textEncoding = DetectHtmlEncoding(text)
        End If
        Return textEncoding
    End Function

    Friend Shared Function DetectXmlEncoding(ByVal text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If
        Dim re As Regex = New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim textMatch As Match = re.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        ' Only the first 1000 characters are searched; GetEncoding throws on an unknown name, and
        ' the empty catch turns that into Nothing.
        Try
            If textMatch.Success Then
                Return Encoding.GetEncoding(textMatch.Groups(1).Value)
            End If
        Catch ex As System.Exception
        End Try
        Return Nothing
    End Function

    Friend Shared Function DetectHtmlEncoding(ByVal text As String) As Encoding
        If String.IsNullOrEmpty(text) Then
            Return Nothing
        End If
        ' The charset may be quoted or bare; for content="text/html; charset=utf-8" the capture
        ' stops at the closing quote and yields utf-8.
        Dim re As Regex = New Regex("<meta [^<]*?charset=[""']?([^""']+)")
        Dim textMatch As Match = re.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            If textMatch.Success Then
                Return Encoding.GetEncoding(textMatch.Groups(1).Value)
            End If
        Catch ex As System.Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Detectors run in a fixed order and the first one that accepts the text wins. Nothing means
    ''' no format was recognised.
    ''' </summary>
    Friend Shared Function GetParser(ByVal text As String, _
       ByVal parserParameters As IDictionary(Of String, Object)) As IParser
        If ParserJson.IsJSON(text) Then
            Return New ParserJson(parserParameters)
        ElseIf ParserHTML.IsHtml(text) Then
            Return New ParserHTML(parserParameters)
        ElseIf ParserXml.IsXML(text) Then
            Return New ParserXml(parserParameters)
        ElseIf ParserCsv.IsCSV(text, parserParameters) Then
            Return New ParserCsv(parserParameters)
        ElseIf ParserText.IsText(text) Then
            Return New ParserText(parserParameters)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Enables AutoLogon for all subsequent web calls.
    ''' </summary>
    ''' <value>True if the user is asked to enter password if not available.</value>
    Friend Shared Property AutoLogon() As Boolean
        Get
            Return _AutoLogon
        End Get
        Set(ByVal value As Boolean)
            _AutoLogon = value
        End Set
    End Property

    ''' <summary>
    ''' Remove noise from HTML pages (top and bottom lines, navigation panels, script sections, etc).
    ''' </summary>
    ''' <value>True if HTML data should be cleaned.</value>
    ''' <remarks>HTML cleaning is not fully checked out yet and may chop off useful information.</remarks>
    Friend Shared Property CleanHtml() As Boolean
        Get
            Return _CleanHtml
        End Get
        Set(ByVal value As Boolean)
            _CleanHtml = value
        End Set
    End Property

    ''' <summary>
    ''' Set the parameters in the HTTP request.
    ''' </summary>
    ''' <param name="request">Request object to be set.</param>
    ''' <param name="postData">Optional data for the POST request.</param>
    ''' <param name="parameters">Additional request parameters</param>
    Friend Shared Sub PrepareRequest(ByVal request As HttpWebRequest, ByVal postData As String, ByVal parameters As HttpRequestParameters)
        If parameters Is Nothing Then parameters = New HttpRequestParameters
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        If parameters.Accept IsNot Nothing Then
            request.Accept = parameters.Accept
        End If
        request.AllowAutoRedirect = True
        If Not String.IsNullOrEmpty(parameters.UserAgent) Then
            request.UserAgent = parameters.UserAgent
        End If
        If parameters.Timeout > 0 Then
            request.Timeout = parameters.Timeout
        End If
        ' The resolved method is written into the caller's object; a method chosen explicitly is
        ' kept even when there is no post data.
        If parameters.Method = HttpMethod.AUTO Then
            parameters.Method = If(String.IsNullOrEmpty(postData), HttpMethod.GET, HttpMethod.POST)
        End If
        request.Method = parameters.Method.ToString()
        If Not String.IsNullOrEmpty(postData) Then
            ' ContentLength must be the UTF-8 byte count: é is one character but two bytes.
            Dim data() As Byte = (New UTF8Encoding).GetBytes(postData)
            If parameters.ContentType Is Nothing Then
                parameters.ContentType = "application/x-www-form-urlencoded"
            End If
            request.ProtocolVersion = HttpVersion.Version10
            request.ContentType = parameters.ContentType
            request.ContentLength = data.Length
            ' Content type and length are set before the request stream is opened, because headers
            ' cannot change once the body is being written.
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(data, 0, data.Length)
                requestStream.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Retrieves text from the specified Web URL.
    ''' </summary>
    ''' <param name="url">Target data URL.</param>
    ''' <param name="postData">Data to be uploaded during POST request or Nothing for GET request.</param>
    ''' <param name="parameters">User specified HTTP request parameters.</param>
    ''' <returns>HTTP status code (200 OK if successful).</returns>
    Friend Shared Function GetWebText(ByVal url As String, ByVal postData As String, _
        parameters As HttpRequestParameters, ByRef responseText As String, ByRef responseCharacterSet As String) As Integer
        ' Cleared first so that failed calls return Nothing instead of text left over from a
        ' previous call.
        responseText = Nothing
        Dim httpStatus As Integer = HttpStatusCode.OK


        Dim serviceUrl As String = WebAuthClient.GetServiceUrl(url)
        Dim hasAuth As Boolean = Not String.IsNullOrEmpty(WebAuthClient.GetServiceAuthData(serviceUrl))

        Dim authUrl As String = url
        ' If authentication cannot be set up, 401 is returned before any request is sent.
        If hasAuth OrElse _AutoLogon Then
            If Not WebAuthClient.SetUrlAuth(authUrl) Then
                Return HttpStatusCode.Unauthorized
            End If
        End If

        Dim request As HttpWebRequest = CType(WebRequest.Create(authUrl), HttpWebRequest)
        PrepareRequest(request, postData, parameters)
        ' Address reflects the final URI after automatic redirects, so this path lets a redirect
        ' be detected once the response arrives.
        Dim oldPath As String = request.Address.AbsolutePath
        If hasAuth OrElse _AutoLogon Then
            If Not WebAuthClient.SetRequestAuth(request) Then
                Return HttpStatusCode.Unauthorized
            End If
        End If

        Dim response As HttpWebResponse = Nothing
        Try
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException
                ' ProtocolError means the server answered with an error status, and its response
                ' is read so the caller gets that status and body. Other failures return the
                ' WebExceptionStatus number, which GetWebErrorMessage can name.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    response = ex.Response
                Else
                    Return ex.Status
                End If
            End Try

            responseCharacterSet = response.CharacterSet
            ' Without a declared charset the reader uses UTF-8 unless the stream starts with a
            ' byte order mark.
            If String.IsNullOrEmpty(responseCharacterSet) Then
                Using reader = New StreamReader(response.GetResponseStream())
                    responseText = reader.ReadToEnd()
                End Using
            Else
                Dim textEncoding As Encoding = Encoding.GetEncoding(responseCharacterSet)
                Using reader = New StreamReader(response.GetResponseStream(), textEncoding)
                    responseText = reader.ReadToEnd()
                End Using
            End If

            httpStatus = response.StatusCode
            ' A changed path counts as a login redirect when the new query contains the escaped
            ' original path, as in /data/x to /login?ReturnUrl=%2Fdata%2Fx, or when it points to a
            ' logon.jsp or Login.aspx page.
            If Not String.Equals(request.Address.AbsolutePath, oldPath, StringComparison.Ordinal) Then
                If Not String.IsNullOrEmpty(request.Address.Query) AndAlso _
                        request.Address.Query.IndexOf(Uri.EscapeDataString(oldPath), StringComparison.OrdinalIgnoreCase) > 0 Then
                    httpStatus = HttpStatusCode.Redirect
                ElseIf request.Address.PathAndQuery.IndexOf("/logon.jsp?", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
                            request.Address.PathAndQuery.IndexOf("/Login.aspx?", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    httpStatus = HttpStatusCode.Redirect
                End If
            End If

        Finally
            If response IsNot Nothing Then
                response.Close()
            End If
            response = Nothing
        End Try

        ' A 401 is retried only if auth data was cached and AutoLogon is on; a login redirect is
        ' retried whenever AutoLogon is on. The recursive call repeats the whole sequence, so it
        ' can retry again.
        If (httpStatus = HttpStatusCode.Unauthorized AndAlso hasAuth AndAlso _AutoLogon) OrElse _
                    (httpStatus = HttpStatusCode.Redirect AndAlso _AutoLogon) Then
            'Cached auth data may have expired.
            WebAuthClient.ClearServiceAuthData(serviceUrl)
            authUrl = url
            If Not WebAuthClient.SetUrlAuth(authUrl) Then
                Return httpStatus
            End If
            Return GetWebText(url, postData, parameters, responseText, responseCharacterSet)
        End If

        Return httpStatus
    End Function

    ''' <summary>
    ''' Retrieves data from the specified Web URL.
    ''' </summary>
    ''' <param name="url">Target data URL.</param>
    ''' <param name="postData">Data to be uploaded during POST request or Nothing for GET request.</param>
    ''' <param name="parameters">User specified HTTP request parameters.</param>
    ''' <param name="pages">Number of pages to be retrieved.</param>
    ''' <param name="parserParameters">Specific parameters for the parsing engine</param>
    ''' <param name="arr">Retrieved data.</param>
    ''' <param name="fileName">Optional file name to save the data.</param>
    ''' <param name="outputEncoding">Text encoding in the text destination.</param>
    ''' <returns>HTTP status code of the first page (200 OK if successful).</returns>
    Friend Shared Function GetWebData(ByVal url As String, ByVal postData As String, _
        parameters As HttpRequestParameters, pages As Integer, _
        parserParameters As IDictionary(Of String, Object), ByRef arr As Object(,), _
        ByVal fileName As String, ByVal outputEncoding As System.Text.Encoding) As Integer
        ' Starts at 400, so an empty url, which never enters the loop, returns BadRequest.
        Dim httpStatus As Integer = HttpStatusCode.BadRequest
        Dim text As String = Nothing
        Dim responseCharacterSet As String = Nothing
        Dim nextUrl As String = url
        Dim pageCount As Integer = 0
        ' Auth data is seeded for each page and refreshed after each successful fetch, so
        ' credentials obtained on one page carry over to the next.
        Dim authData As String = WebAuthClient.GetServiceAuthData(WebAuthClient.GetServiceUrl(nextUrl))
        ' Ends the loop when a next link leads back to a page that was already fetched.
        Dim visitedUrls As New HashSet(Of String)()
        Dim parser As IParser = Nothing
        Dim htmlParser As Boolean = False
        While Not String.IsNullOrEmpty(nextUrl) AndAlso Not visitedUrls.Contains(nextUrl)
            visitedUrls.Add(nextUrl)
            WebAuthClient.SetServiceAuthData(nextUrl, authData, True)
            httpStatus = GetWebText(nextUrl, postData, parameters, text, responseCharacterSet)
            ' A non-200 page ends the run with that status; rows from earlier pages stay in arr,
            ' but the final CleanArray step is skipped.
            If httpStatus <> HttpStatusCode.OK Then
                Return httpStatus
            End If
            authData = WebAuthClient.GetServiceAuthData(nextUrl)
            ' The parser is chosen once from the first page and reused for every later page;
            ' unrecognised content returns 200 with arr unchanged.
            If parser Is Nothing Then
                parser = GetParser(text, parserParameters)
                If parser Is Nothing Then
                    Return httpStatus
                End If
                htmlParser = (TypeOf parser Is ParserHTML)
            End If
            Dim prevUrl = nextUrl
            ' Row count before parsing, 1 when arr is Nothing. Example: a header plus 10 rows
            ' gives 11; if the page adds 10 rows, dimension 1 reaches 21 and hasNewData is true.
            Dim rowCount = If(arr Is Nothing, 1, arr.GetLength(1))
            parser.ParseText(text, arr, nextUrl)
            Dim hasNewData As Boolean = (arr IsNot Nothing AndAlso arr.GetLength(1) > rowCount)
            ' Only the HTML parser supplies a next URL. For other formats nextUrl stays the
            ' already visited prevUrl, so the loop ends after the first page.
            If pages > 1 Then
                If htmlParser Then
                    nextUrl = prevUrl
                    parser.GetNextUrl(text, nextUrl)
                End If
            End If
            pageCount += 1
            If Not String.IsNullOrEmpty(fileName) Then
                Dim pgFileName As String
                ' Pages get numbered names when more may follow or this is not the first page, so
                ' out.csv becomes out-01.csv and out-02.csv; a single page keeps the given name.
                If (pages > 1 AndAlso Not String.IsNullOrEmpty(nextUrl)) OrElse pageCount > 1 Then
                    pgFileName = GetPageFileName(fileName, pageCount)
                Else
                    pgFileName = fileName
                End If
                If File.Exists(pgFileName) Then
                    File.Delete(pgFileName)
                End If
                ' The choice is made on the first saved page and then reused: an explicit
                ' encoding, then the response charset, then a declaration in the text, and UTF-8
                ' last.
                If outputEncoding Is Nothing Then
                    If Not String.IsNullOrEmpty(responseCharacterSet) Then
                        outputEncoding = Encoding.GetEncoding(responseCharacterSet)
                    Else
                        outputEncoding = DetectTextEncoding(text)
                    End If
                End If
                ' Cleaning changes only the saved text, because arr was already parsed; if
                ' cleaning fails, the raw page is saved.
                If _CleanHtml Then
                    If htmlParser Then
                        Try
                            text = HtmlCleaner.GetPageHtml(text)
                        Catch ex As System.Exception
                        End Try
                    End If
                End If
                ' Write failures are ignored, so the parsed data is still returned.
                Try
                    If outputEncoding Is Nothing Then
                        File.WriteAllText(pgFileName, text, Encoding.UTF8)
                    Else
                        File.WriteAllText(pgFileName, text, outputEncoding)
                    End If
                Catch ex As System.Exception
                End Try
            End If
            If pageCount >= pages OrElse Not hasNewData Then
                Exit While
            End If
        End While

        DataCleaner.CleanArray(arr)
        Return httpStatus
    End Function

    ''' <summary>
    ''' Inserts a two-digit page number before the extension, so C:\out\data.csv with 3 gives
    ''' C:\out\data-03.csv. A dot before the last backslash, as in C:\a.b\data, is not treated as an
    ''' extension, so -03 is appended.
    ''' </summary>
    Friend Shared Function GetPageFileName(ByVal fileName As String, ByVal pageNumber As Integer) As String
        If String.IsNullOrEmpty(fileName) Then
            Return fileName
        End If
        Dim index As Integer = fileName.LastIndexOf("."c)
        If index < 0 OrElse index < fileName.LastIndexOf("\"c) Then
            Return String.Format(CultureInfo.InvariantCulture, "{0}-{1:D2}", fileName, pageNumber)
        End If
        Return fileName.Insert(index, String.Format(CultureInfo.InvariantCulture, "-{0:D2}", pageNumber))
    End Function

End Class
