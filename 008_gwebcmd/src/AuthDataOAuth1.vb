' Stores and uses OAuth 1.0 credentials for one provider, and is serialized as a data contract.
' GetAuthData runs the three-legged flow: it POSTs for a request token, shows a browser dialog to
' get a verifier, then exchanges the token and verifier for an access token. GetAuthContent signs
' each exchange and GetPostResponse sends it, while GetAuthDataFromAccessResult copies the reply
' fields into an instance. Later, SetRequestAuth and SetUrlAuth look the provider up by name,
' refresh an expired token through RefreshToken, and SetRequestAuth signs outgoing requests with
' an OAuth Authorization header.
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Security
Imports System.Text

<DataContractAttribute()>
Friend Class AuthDataOAuth1
    Implements IAuthData
    ''' <summary>
    ''' Not a data member, so it is Nothing after deserialization until SetUrlAuth or SetRequestAuth
    ''' fetches it from OAuthProviderCache by ProviderName.
    ''' </summary>
    Private Property AuthProvider As OAuthProvider
    <DataMemberAttribute()> _
    Friend Property ProviderName As String
    <DataMemberAttribute()> _
    Friend Property oauth_token As String
    ''' <summary>
    ''' The serialized form of the token secret goes through WebAuthSecurity.Protect, and the setter
    ''' hands the stored text and the backing SecureString field to WebAuthSecurity.Unprotect.
    ''' </summary>
    <DataMemberAttribute()> _
    Friend Property oauth_token_secret_encrypted As String
        Get
            Return WebAuthSecurity.Protect(_oauth_token_secret_encrypted)
        End Get
        Set(ByVal value As String)
            WebAuthSecurity.Unprotect(value, _oauth_token_secret_encrypted)
        End Set
    End Property
    ''' <summary>
    ''' Plain-text view of the same SecureString, used when signing requests and when storing a
    ''' newly issued secret.
    ''' </summary>
    Private Property oauth_token_secret As String
        Get
            Return WebAuthSecurity.SecureStringToString(_oauth_token_secret_encrypted)
        End Get
        Set(ByVal value As String)
            _oauth_token_secret_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private _oauth_token_secret_encrypted As SecureString
    <DataMemberAttribute()> _
    Friend Property oauth_verifier As String
    <DataMemberAttribute()> _
    Friend Property oauth_expires_in As String
    ''' <summary>
    ''' DateTimeOffset.MinValue means no known expiry, and RefreshTokenIfNeeded never refreshes in
    ''' that case.
    ''' </summary>
    <DataMemberAttribute()> _
    Friend Property valid_to As DateTimeOffset
    <DataMemberAttribute()> _
    Friend Property oauth_session_handle_encrypted As String
        Get
            Return WebAuthSecurity.Protect(_oauth_session_handle_encrypted)
        End Get
        Set(ByVal value As String)
            WebAuthSecurity.Unprotect(value, _oauth_session_handle_encrypted)
        End Set
    End Property
    Private Property oauth_session_handle As String
        Get
            Return WebAuthSecurity.SecureStringToString(_oauth_session_handle_encrypted)
        End Get
        Set(ByVal value As String)
            _oauth_session_handle_encrypted = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private _oauth_session_handle_encrypted As SecureString
    ''' <summary>
    ''' Has no DataMember attribute, so this value is lost when the object is serialized and read
    ''' back.
    ''' </summary>
    Friend Property oauth_authorization_expires_in As String
    <DataMemberAttribute()> _
    Friend Property xoauth_yahoo_guid As String
    <DataMemberAttribute()> _
    Friend Property user_id As String
    <DataMemberAttribute()> _
    Friend Property screen_name As String

    ''' <summary>
    ''' Private: instances come only from GetAuthData or from deserialization.
    ''' </summary>
    Private Sub New(ByVal authProvider As OAuthProvider)
        Me.AuthProvider = authProvider
        ProviderName = authProvider.ProviderName
        valid_to = DateTimeOffset.MinValue
    End Sub

    ''' <summary>
    ''' Returns the text after the first case-insensitive match of term, up to the next "&amp;" or
    ''' the end, with no decoding; for "oauth_token=ab&amp;oauth_token_secret=cd" and "oauth_token="
    ''' it gives "ab". A missing term gives Nothing, and a match anywhere in the text counts, not
    ''' only at a pair's start.
    ''' </summary>
    Private Shared Function ParseTerm(ByVal data As String, ByRef term As String) As String
        Dim value = data
        Dim index = value.IndexOf(term, StringComparison.OrdinalIgnoreCase)

        If index >= 0 Then
            Dim v = value.Substring(index + term.Length)
            If v.IndexOf("&"c) >= 0 Then v = v.Substring(0, v.IndexOf("&"c))
            Return v
        Else
            value = Nothing
            Return Nothing
        End If
    End Function

    Private Shared Function GetRealm(ByVal uri As Uri) As String

        Dim realm As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}://{1}", uri.Scheme, uri.Host)

        If realm.EndsWith("yahooapis.com", StringComparison.OrdinalIgnoreCase) Then _
            Return "yahooapis.com"

        If (uri.Scheme = "http" And uri.Port = 80) Or _
            (uri.Scheme = "https" And uri.Port = 443) Then
            Return realm
        End If

        Return realm & ":" & uri.Port.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns True and sets authData only on success; on any False result authData is left as
    ''' passed in.
    ''' </summary>
    Friend Shared Function GetAuthData(ByVal authProvider As OAuthProvider, ByRef authData As IAuthData) As Boolean
        Dim authDataResult = New AuthDataOAuth1(authProvider)
        ' With no authorization URL nothing is fetched: the result carries an empty token and
        ' counts as success.
        If String.IsNullOrEmpty(authProvider.AuthorizationUrl) Then
            authDataResult.oauth_token = String.Empty
            authData = authDataResult
            Return True
        End If
        ' Request-token step: signed with the consumer secret only, because no token secret exists
        ' yet.
        Dim authResultRequest = GetAuthContent(authProvider.RequestUrl, authProvider, Nothing, Nothing, Nothing, authProvider.RedirectUrl, Nothing)
        Dim oauth_token = ParseTerm(authResultRequest, "oauth_token=")
        Dim oauth_token_secret = ParseTerm(authResultRequest, "oauth_token_secret=")
        If String.IsNullOrEmpty(oauth_token) Then
            Return False
        End If
        Dim oauth_verifier As String = Nothing
        ' The user approves access in the browser dialog, and the verifier comes back in the URI
        ' it ends on.
        Dim callbackUrl = authProvider.AuthorizationUrl & "?oauth_token=" & oauth_token
        Dim authWebBrowserParameters = New AuthWebBrowserParameters()
        authWebBrowserParameters.ConsentUrl = callbackUrl
        authWebBrowserParameters.RedirectUrl = authProvider.RedirectUrl
        Dim oAuthForm As FormAuthWebBrowser = Nothing
        Try
            oAuthForm = New FormAuthWebBrowser(authWebBrowserParameters)
            If Not oAuthForm.ShowDialogSuccessful() Then
                Return False
            End If
            If authWebBrowserParameters.AuthUri Is Nothing Then Return False
            Dim responseData As String = authWebBrowserParameters.AuthUri.ToString()
            ' Check for a verifier
            oauth_verifier = ParseTerm(responseData, "oauth_verifier=")
            If String.IsNullOrEmpty(oauth_verifier) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If oAuthForm IsNot Nothing Then
                oAuthForm.Dispose()
            End If
        End Try
        ' Access-token step, signed with the request token secret and carrying the verifier.
        Dim authResultAccess = GetAuthContent(authProvider.AccessUrl, authProvider, oauth_token, oauth_token_secret, oauth_verifier, authProvider.RedirectUrl, Nothing)
        authDataResult.oauth_verifier = oauth_verifier
        If Not GetAuthDataFromAccessResult(authDataResult, authResultAccess) Then
            Return False
        End If
        authData = authDataResult
        Return True
    End Function

    ''' <summary>
    ''' Returns True without any call when there is no provider or no known expiry, or when valid_to
    ''' has not yet passed.
    ''' </summary>
    Private Function RefreshTokenIfNeeded() As Boolean
        If AuthProvider Is Nothing Then
            Return True
        End If
        If Not valid_to = DateTimeOffset.MinValue AndAlso DateTimeOffset.Now > valid_to Then
            Return RefreshToken()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Updates this instance in place; the verifier and callback are passed as Nothing, and
    ''' GenerateSignatureBase skips empty values, so only the token and session handle are sent with
    ''' the consumer key.
    ''' </summary>
    Friend Function RefreshToken() As Boolean
        If AuthProvider Is Nothing Then
            Return True
        End If
        Dim authResultAccess = GetAuthContent(AuthProvider.AccessUrl, AuthProvider, oauth_token, oauth_token_secret, Nothing, Nothing, oauth_session_handle)
        If Not GetAuthDataFromAccessResult(Me, authResultAccess) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fails without changing authData when the reply has no oauth_token, for example when
    ''' GetPostResponse returns an HTTP error body. Optional fields are overwritten only when
    ''' present, so a refresh reply without a session handle keeps the old one.
    ''' </summary>
    Private Shared Function GetAuthDataFromAccessResult(ByVal authData As AuthDataOAuth1, ByVal accessResult As String) As Boolean
        '        oauth_token=xxxx&
        '        oauth_token_secret=xxxx&
        '        xoauth_yahoo_guid=xxx&
        '        oauth_session_handle=xxx&
        '        oauth_authorization_expires_in=xxx&
        '        oauth_expires_in=3596
        Dim oauth_token = OAuthBase.UrlDecode(ParseTerm(accessResult, "oauth_token="))
        If String.IsNullOrEmpty(oauth_token) Then
            Return False
        End If
        Dim oauth_token_secret = ParseTerm(accessResult, "oauth_token_secret=")
        authData.oauth_token = oauth_token
        authData.oauth_token_secret = oauth_token_secret
        ' If the reply has no oauth_expires_in, the previous value stays, and valid_to below is
        ' worked out again from it.
        Dim value = ParseTerm(accessResult, "oauth_expires_in=")
        If value IsNot Nothing Then
            authData.oauth_expires_in = value
        End If
        value = ParseTerm(accessResult, "oauth_session_handle=")
        If value IsNot Nothing Then
            authData.oauth_session_handle = value
        End If
        value = ParseTerm(accessResult, "oauth_authorization_expires_in=")
        If value IsNot Nothing Then
            authData.oauth_authorization_expires_in = value
        End If
        value = ParseTerm(accessResult, "xoauth_yahoo_guid=")
        If value IsNot Nothing Then
            authData.xoauth_yahoo_guid = value
        End If
        value = ParseTerm(accessResult, "user_id=")
        If value IsNot Nothing Then
            authData.user_id = value
        End If
        value = ParseTerm(accessResult, "screen_name=")
        If value IsNot Nothing Then
            authData.screen_name = value
        End If
        Dim expires_in As Integer
        ' For "3596", valid_to becomes now plus 3596 seconds; a non-numeric, zero or negative
        ' value leaves valid_to unchanged.
        If Not String.IsNullOrEmpty(authData.oauth_expires_in) AndAlso Integer.TryParse(authData.oauth_expires_in, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, expires_in) AndAlso expires_in > 0 Then
            authData.valid_to = DateTime.Now.AddSeconds(expires_in)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds and sends one signed POST. The HMAC key is the encoded consumer secret and the
    ''' encoded token secret joined by "&amp;".
    ''' </summary>
    Private Shared Function GetAuthContent(ByVal url As String, ByVal authProvider As OAuthProvider, ByVal requestToken As String, ByVal requestTokenSecret As String, ByVal verifier As String, ByVal redirectUrl As String, ByVal oauthSessionHandle As String) As String
        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing
        Dim oauthParameters = New OAuth1Parameters
        oauthParameters.oauth_consumer_key = authProvider.ClientId
        oauthParameters.oauth_token = requestToken
        oauthParameters.oauth_callback = redirectUrl
        oauthParameters.oauth_verifier = verifier
        oauthParameters.oauth_session_handle = oauthSessionHandle
        ' normalizedUrl keeps only scheme, host, non-default port and path, while the query pairs
        ' of url are placed into normalizedRequestParameters, so they travel in the POST body.
        Dim signatureBase = OAuthBase.GenerateSignatureBase(New Uri(url), "POST", oauthParameters.Parameters, normalizedUrl, normalizedRequestParameters)
        Dim signature = OAuthBase.GenerateSignature(signatureBase, WebAuthSecurity.SecureStringToString(authProvider.ClientSecret), requestTokenSecret)
        ' The signature is appended after signing, because it must not be part of the signed base.
        normalizedRequestParameters &= "&oauth_signature=" & Uri.EscapeDataString(signature)
        Return GetPostResponse(normalizedUrl, normalizedRequestParameters)
    End Function

    ''' <summary>
    ''' The body is ASCII, so it must already be percent-encoded, as the normalized parameters are.
    ''' </summary>
    Private Shared Function GetPostResponse(ByVal url As String, ByVal queryString As String) As String
        ' Set up the request
        Dim request As HttpWebRequest = Nothing
        request = CType(HttpWebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Encode the parameters as form data:
        Dim content = System.Text.Encoding.ASCII.GetBytes(queryString)
        request.ContentLength = content.Length

        Dim response As HttpWebResponse
        ' Write the request:
        Using requestStream = request.GetRequestStream()
            requestStream.Write(content, 0, content.Length)
        End Using
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            ' An HTTP error status still yields its response body as text, so callers see a failed
            ' parse and not an exception; any other WebException is rethrown.
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = CType(ex.Response, HttpWebResponse)
            Else
                Throw
            End If
        End Try
        Using responseReader = New System.IO.StreamReader(response.GetResponseStream())
            Return responseReader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Resolves the provider and refreshes an expired token, but leaves url unchanged. Unlike
    ''' SetRequestAuth, it does not fail when the cache has no provider.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
        End If
        If Not RefreshTokenIfNeeded() Then Return False
        If url.Contains("yahooapis.com/v1/user/me/") Then
            If String.IsNullOrEmpty(xoauth_yahoo_guid) Then
            End If
        End If
        Return True
    End Function

    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
            If AuthProvider Is Nothing Then Return False
        End If
        If Not RefreshTokenIfNeeded() Then Return False

        Dim normalizedUrl As String = Nothing
        Dim normalizedRequestParameters As String = Nothing

        Dim oauthParameters = New OAuth1Parameters
        oauthParameters.oauth_consumer_key = AuthProvider.ClientId
        oauthParameters.oauth_token = oauth_token
        ' Signs the request's own URI and method, so its query string and method must be final
        ' before this call.
        Dim signatureBase = OAuthBase.GenerateSignatureBase(request.RequestUri, request.Method, oauthParameters.Parameters, normalizedUrl, normalizedRequestParameters)
        Dim signature = OAuthBase.GenerateSignature(signatureBase, WebAuthSecurity.SecureStringToString(AuthProvider.ClientSecret), oauth_token_secret)

        Dim realm As String = GetRealm(request.RequestUri)

        ' Build the OAuth HTTP header from the realm and all parameters.
        Dim auth = New StringBuilder()
        auth.AppendFormat("OAuth realm=""{0}""", realm)
        auth.AppendFormat(",oauth_consumer_key=""{0}""", AuthProvider.ClientId)
        ' The header reuses the nonce and timestamp of the same oauthParameters object that was
        ' signed, so the server can rebuild the same signature base.
        auth.AppendFormat(",oauth_nonce=""{0}""", oauthParameters.oauth_nonce)
        auth.AppendFormat(",oauth_signature_method=""{0}""", "HMAC-SHA1")
        auth.AppendFormat(",oauth_timestamp=""{0}""", oauthParameters.oauth_timestamp)
        auth.AppendFormat(",oauth_token=""{0}""", OAuthBase.UrlEncode(oauth_token))
        auth.AppendFormat(",oauth_version=""{0}""", "1.0")
        auth.AppendFormat(",oauth_signature=""{0}""", Uri.EscapeDataString(signature))

        ' Adding a second Authorization header to the same request would duplicate it, so each
        ' request should be signed once.
        request.Headers.Add("Authorization", auth.ToString())
        Return True
    End Function

End Class
