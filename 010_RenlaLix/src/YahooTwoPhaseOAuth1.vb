' Produces OAuth 1.0 HMAC-SHA1 signatures for HTTP calls. SetRequestAuth signs an existing
' HttpWebRequest with just a consumer key and secret, then adds the result as an Authorization
' header with a realm taken from the request URI. GetAuthContent signs a token-exchange POST and
' sends the signed parameters as a form body through GetResponse, returning the raw reply.
' OAuth1Parameters holds the protocol fields, fills the nonce and timestamp when constructed, and
' supplies the fields that are set to OAuthBase.GenerateSignature.
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Globalization

''' <summary>
''' Every member is Shared and the constructor is private, so the class is never instantiated.
''' </summary>
Public NotInheritable Class YahooTwoPhaseOAuth1

    Private Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Returns False only for a null request. The header reuses the timestamp and nonce of the same
    ''' OAuth1Parameters instance that was signed, so the header matches the signed data.
    ''' </summary>
    Public Shared Function SetRequestAuth(request As HttpWebRequest, clientID As String, clientSecret As String) As Boolean
        If request Is Nothing Then
            Return False
        End If
        Dim normalizedUrl As String = Nothing
        Dim normalizedParameters As String = Nothing
        ' An empty string rather than Nothing, so oauth_token is still included in the signed
        ' parameter list.
        Dim oauth_token As String = ""
        Dim oauth_token_secret As String = Nothing
        Dim p As New OAuth1Parameters()
        p.oauth_consumer_key = clientID
        p.oauth_token = oauth_token
        Dim oauth_signature As String = OAuthBase.GenerateSignature(request.RequestUri, request.Method, clientSecret, oauth_token_secret, p.Parameters, normalizedUrl, normalizedParameters)
        Dim realm As String = GetRealm(request.RequestUri)
        Dim sb As New StringBuilder
        sb.AppendFormat("OAuth realm=""{0}""", realm)
        sb.AppendFormat(",oauth_consumer_key=""{0}""", clientID)
        sb.AppendFormat(",oauth_token=""{0}""", OAuthBase.UrlEncode(oauth_token))
        sb.AppendFormat(",oauth_signature_method=""{0}""", "HMAC-SHA1")
        ' The signature is percent-encoded before it is quoted in the header.
        sb.AppendFormat(",oauth_signature=""{0}""", Uri.EscapeDataString(oauth_signature))
        sb.AppendFormat(",oauth_timestamp=""{0}""", p.oauth_timestamp)
        sb.AppendFormat(",oauth_nonce=""{0}""", p.oauth_nonce)
        sb.AppendFormat(",oauth_version=""{0}""", "1.0")
        request.Headers.Add("Authorization", sb.ToString)
        Return True
    End Function

    ''' <summary>
    ''' Optional fields left empty drop out of the signature through OAuth1Parameters.Parameters.
    ''' GenerateSignature fills normalizedUrl and normalizedParameters, which become the POST target
    ''' and its body.
    ''' </summary>
    Private Shared Function GetAuthContent(url As String, clientID As String, clientSecret As String, requestToken As String, requestTokenSecret As String, verifier As String, redirectUrl As String, oauthSessionHandle As String) As String
        Dim normalizedUrl As String = Nothing
        Dim normalizedParameters As String = Nothing
        Dim p As New OAuth1Parameters
        p.oauth_consumer_key = clientID
        p.oauth_token = requestToken
        p.oauth_callback = redirectUrl
        p.oauth_verifier = verifier
        p.oauth_session_handle = oauthSessionHandle
        Dim oauth_signature As String = OAuthBase.GenerateSignature(New Uri(url), "POST", clientSecret, requestTokenSecret, p.Parameters, normalizedUrl, normalizedParameters)
        normalizedParameters += "&oauth_signature=" + Uri.EscapeDataString(oauth_signature)
        Return GetResponse(normalizedUrl, normalizedParameters)
    End Function

    Private Shared Function GetRealm(uri As Uri) As String
        Dim realm As String = String.Format(CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)
        If Not (uri.Scheme = "http" And uri.Port = 80 Or uri.Scheme = "https" And uri.Port = 443) Then
            realm += ":" + uri.Port.ToString("G", CultureInfo.InvariantCulture)
        End If
        Return realm
    End Function

    ''' <summary>
    ''' Returns the text after the first case-insensitive match of term, up to the next '&amp;', or
    ''' Nothing when there is no match. For example, term "oauth_token=" in
    ''' "a=1&amp;oauth_token=xyz&amp;b=2" gives "xyz".
    ''' </summary>
    Private Shared Function ParseTerm(data As String, ByRef term As String) As String
        Dim e As String = data
        Dim i As Integer = e.IndexOf(term, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then
            e = Nothing
            Return Nothing
        End If
        e = e.Substring(i + term.Length)
        If e.IndexOf("&"c) >= 0 Then
            e = e.Substring(0, e.IndexOf("&"c))
        End If
        Return e
    End Function

    ''' <summary>
    ''' The body is sent as ASCII form data. A protocol-error reply still has its body read and
    ''' returned, so the caller sees the server's message; other web failures are rethrown.
    ''' </summary>
    Private Shared Function GetResponse(url As String, queryString As String) As String
        Dim request As HttpWebRequest = Nothing
        request = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        Dim postData() As Byte = Encoding.ASCII.GetBytes(queryString)
        request.ContentLength = postData.Length
        Dim response As HttpWebResponse
        Using reqStream As Stream = request.GetRequestStream()
            reqStream.Write(postData, 0, postData.Length)
        End Using
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = DirectCast(ex.Response, HttpWebResponse)
            Else
                Throw
            End If
        End Try
        Using responseStream As StreamReader = New StreamReader(response.GetResponseStream())
            Return responseStream.ReadToEnd()
        End Using
    End Function
End Class

Friend Class OAuth1Parameters
    Public Property oauth_consumer_key As String
    Public Property oauth_token As String
    Public Property oauth_verifier As String
    Public Property oauth_callback As String
    Public Property oauth_session_handle As String

    ''' <summary>
    ''' Set by the constructor, so each instance signs with a fresh nonce and timestamp.
    ''' </summary>
    Public Property oauth_timestamp As String
    Public Property oauth_nonce As String
    Public Property oauth_signature_method As String = "HMAC-SHA1"
    Public Property oauth_version As String = "1.0"

    Public Sub New()
        MyBase.New
        oauth_nonce = OAuthBase.GenerateNonce()
        oauth_timestamp = OAuthBase.GenerateTimeStamp()
    End Sub

    ''' <summary>
    ''' oauth_token is omitted only when it is Nothing, so an empty token is still listed. Every
    ''' other field is left out when it is null or empty.
    ''' </summary>
    Public ReadOnly Property Parameters As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            Dim list As New List(Of KeyValuePair(Of String, String))
            If Not String.IsNullOrEmpty(oauth_consumer_key) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", oauth_consumer_key))
            End If
            If oauth_token IsNot Nothing Then
                list.Add(New KeyValuePair(Of String, String)("oauth_token", oauth_token))
            End If
            If Not String.IsNullOrEmpty(oauth_verifier) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_verifier", oauth_verifier))
            End If
            If Not String.IsNullOrEmpty(oauth_callback) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_callback", oauth_callback))
            End If
            If Not String.IsNullOrEmpty(oauth_session_handle) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_session_handle", oauth_session_handle))
            End If
            If Not String.IsNullOrEmpty(oauth_timestamp) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_timestamp", oauth_timestamp))
            End If
            If Not String.IsNullOrEmpty(oauth_nonce) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_nonce", oauth_nonce))
            End If
            If Not String.IsNullOrEmpty(oauth_signature_method) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_signature_method", oauth_signature_method))
            End If
            If Not String.IsNullOrEmpty(oauth_version) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_version", oauth_version))
            End If
            Return list
        End Get
    End Property
End Class
