' Gets OAuth 2 tokens for a provider, keeps them up to date and attaches them to outgoing web
' requests. GetAuthData runs the consent step in a browser dialog when the provider has an
' authorization URL. It then takes an access token straight from the redirect, or trades a code or
' client credentials for one at the access URL through GetToken. The resulting object is
' serialized by data contract: tokens live in SecureString fields and reach the serialized form
' only through the Protect/Unprotect wrappers. Before each use, SetUrlAuth or SetRequestAuth looks
' up the provider by name and refreshes an expired token.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography

<DataContract()> _
Friend Class AuthDataOAuth2
    Implements IAuthData

    Friend Shared DebugSwitch As New BooleanSwitch("DebugAuthDataOAuth2", "Debug AuthDataOAuth2", "1")
    ''' <summary>
    ''' Not a data member, so after deserialization this is Nothing until SetUrlAuth or
    ''' SetRequestAuth looks it up again by ProviderName.
    ''' </summary>
    Private AuthProvider As OAuthProvider

    <DataMember()> _
    Friend Property [ProviderName] As String

    <DataMember()> _
    Friend scope As String

    <DataMember()> _
    Friend Property token_type As String

    <DataMember()> _
    Friend Property expires_in As String

    ''' <summary>
    ''' DateTimeOffset.MinValue means no known expiry, and RefreshTokenIfNeeded then never
    ''' refreshes.
    ''' </summary>
    <DataMember()> _
    Friend Property valid_to As DateTimeOffset

    ''' <summary>
    ''' Serialized form of the access token: the getter hands the SecureString to Protect and the
    ''' setter decodes through Unprotect, so the plain token text is never itself a data member.
    ''' </summary>
    <DataMember()> _
    Friend Property [access_token_encrypted] As String
        Get
            Return WebAuthSecurity.Protect([_access_token_encrypted])
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, [_access_token_encrypted])
        End Set
    End Property
    ''' <summary>
    ''' Plain-text view used only when a URL, header or refresh query is built; assigning it
    ''' replaces the SecureString.
    ''' </summary>
    Private Property [access_token] As String
        Get
            Return WebAuthSecurity.SecureStringToString([_access_token_encrypted])
        End Get
        Set(value As String)
            [_access_token_encrypted] = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private [_access_token_encrypted] As SecureString

    <DataMember()> _
    Friend Property [refresh_token_encrypted] As String
        Get
            Return WebAuthSecurity.Protect([_refresh_token_encrypted])
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, [_refresh_token_encrypted])
        End Set
    End Property
    Private Property [refresh_token] As String
        Get
            Return WebAuthSecurity.SecureStringToString([_refresh_token_encrypted])
        End Get
        Set(value As String)
            [_refresh_token_encrypted] = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private [_refresh_token_encrypted] As SecureString

    ''' <summary>
    ''' Merges a newly received token into this object. Empty type, expiry and scope keep their
    ''' earlier values, and a Nothing refresh_token keeps the old one, so a refresh reply without a
    ''' new refresh token still allows later refreshes. valid_to is copied unconditionally.
    ''' </summary>
    Private Sub UpdateToken(ByVal token As OAuthToken)
        If Not String.IsNullOrEmpty(token.token_type) Then
            Me.token_type = token.token_type
        End If
        If (Not String.IsNullOrEmpty(token.expires_in)) Then
            Me.expires_in = token.expires_in
        End If
        If (Not String.IsNullOrEmpty(token.scope)) Then
            Me.scope = token.scope
        End If
        Me.valid_to = token.valid_to
        If Not token.access_token Is Nothing Then
            Me.access_token = token.access_token
        End If
        If Not token.refresh_token Is Nothing Then
            Me.refresh_token = token.refresh_token
        End If
    End Sub

    ''' <summary>
    ''' The scope passed in is kept only if the token brings no non-empty scope of its own.
    ''' </summary>
    Private Sub New(ByVal authProvider As OAuthProvider, ByVal scope As String, ByVal authToken As OAuthToken)
        Me.AuthProvider = authProvider
        Me.ProviderName = authProvider.ProviderName
        Me.scope = scope
        Me.valid_to = DateTimeOffset.MinValue
        UpdateToken(authToken)
    End Sub

    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
            If AuthProvider Is Nothing Then
                Return False
            End If
        End If
        ' Refresh runs before access_token is read, so an expired token is not put into the URL.
        If Not RefreshTokenIfNeeded() Then
            Return False
        End If
        If AuthProvider.ResponseType = OAuthResponseType.Token Then
            url = url & If(url.Contains("?"), "", "?") & "access_token=" & access_token
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only Code-type providers get a Bearer header here; Token-type providers carry the token in
    ''' the URL via SetUrlAuth, so this returns True without touching the request.
    ''' </summary>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        If AuthProvider Is Nothing Then
            AuthProvider = OAuthProviderCache.GetAuthProvider(ProviderName)
            If AuthProvider Is Nothing Then
                Return False
            End If
        End If
        If AuthProvider.ResponseType = OAuthResponseType.Code Then
            If Not RefreshTokenIfNeeded() Then
                Return False
            End If
            request.Headers.Add("Authorization", "Bearer " & access_token)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False only when a refresh was due and the token endpoint gave nothing back. valid_to
    ''' is set 10 seconds early, e.g. expires_in 3600 received at 12:00:00 gives 12:59:50, so a call
    ''' at 12:59:55 refreshes.
    ''' </summary>
    Private Function RefreshTokenIfNeeded() As Boolean
        If valid_to <> DateTimeOffset.MinValue Then
            If DateTimeOffset.Now > valid_to Then
                ' If no refresh token is stored, BuildTokenQuery leaves out the refresh_token
                ' term.
                Dim postData = BuildTokenQuery(AuthProvider.ClientId, AuthProvider.ClientSecret, "refresh_token", scope, Nothing, Nothing, refresh_token)
                Dim newToken As OAuthToken = GetToken(AuthProvider.AccessUrl, postData)
                If newToken Is Nothing Then
                    Return False
                End If
                UpdateToken(newToken)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False for a missing provider or client id, a cancelled or failed dialog, a missing
    ''' redirect URI, or a failed token request. authData is assigned only when True is returned.
    ''' </summary>
    Friend Shared Function GetAuthData(ByVal serviceUrl As String, ByVal authProvider As OAuthProvider, ByVal scope As String, ByRef authData As IAuthData) As Boolean
        If (authProvider Is Nothing) Then
            Return False
        End If
        If String.IsNullOrEmpty(authProvider.ClientId) Then
            Return False
        End If
        ' All stay Nothing except clientType for Azure Marketplace; BuildConsentFlowQuery skips
        ' null or whitespace values.
        Dim clientType As String = Nothing
        Dim requiredOffers As String = Nothing
        Dim permission As String = Nothing
        Dim state As String = Nothing
        If (authProvider.ProviderType = OAuthProviderType.WindowsAzureMarketplace) Then
            clientType = "account"
        End If
        Dim code As String = Nothing
        ' Without an authorization URL there is no browser step, code stays Nothing and the
        ' client_credentials grant is used below.
        If Not String.IsNullOrEmpty(authProvider.AuthorizationUrl) Then
            Dim getUrl = BuildConsentFlowQuery(authProvider.ClientId, If(authProvider.ResponseType = OAuthResponseType.Code, "code", "token"), authProvider.RedirectUrl, scope, state, permission, clientType, requiredOffers)
            ' getUrl begins with "?", so resolving it against the authorization URL keeps that
            ' URL's path and replaces only its query.
            Dim fullAuthUrl = New Uri(New Uri(authProvider.AuthorizationUrl), getUrl)
            Dim browserParams As New AuthWebBrowserParameters
            browserParams.ConsentUrl = fullAuthUrl.ToString()
            browserParams.RedirectUrl = authProvider.RedirectUrl
            Dim authDialog As FormAuthWebBrowser = Nothing
            ' The Finally disposes the dialog on every path, including the early returns and the
            ' caught exception.
            Try
                authDialog = New FormAuthWebBrowser(browserParams)
                If Not authDialog.ShowDialogSuccessful() Then
                    Return False
                End If
            Catch ex As Exception
                Return False
            Finally
                If Not authDialog Is Nothing Then
                    authDialog.Dispose()
                End If
            End Try
            If (browserParams.AuthUri Is Nothing) Then
                Return False
            End If
            Dim newToken = New OAuthToken
            ' Looks for a code in the redirect URI, then in the window title; only when none is
            ' found are token fields read from the URI.
            AuthDataOAuth2.ParseData(browserParams.AuthUri.ToString, browserParams.Title, code, newToken)
            ' A token in the redirect means no token endpoint call is needed.
            If Not String.IsNullOrEmpty(newToken.access_token) Then
                authData = New AuthDataOAuth2(authProvider, scope, newToken)
                Return True
            End If
            ' For Azure Marketplace the token request scope becomes the service URL's scheme and
            ' host with the path dropped. This scope is also what the new object stores.
            If (authProvider.ProviderType = OAuthProviderType.WindowsAzureMarketplace) Then
                scope = New Uri(serviceUrl).GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
            End If
        End If
        Dim postData As String
        ' No code means the client_credentials grant. With a code, authorization_code is used,
        ' except for the provider named Facebook, where grant_type is Nothing and BuildTokenQuery
        ' omits it.
        If code Is Nothing Then
            postData = BuildTokenQuery(authProvider.ClientId, authProvider.ClientSecret, "client_credentials", scope, Nothing, Nothing, Nothing)
        Else
            postData = BuildTokenQuery(authProvider.ClientId, authProvider.ClientSecret, If(authProvider.ProviderName = "Facebook", Nothing, "authorization_code"), scope, code, authProvider.RedirectUrl, Nothing)
        End If
        Dim token As OAuthToken = GetToken(authProvider.AccessUrl, postData)
        If (token Is Nothing) Then
            Return False
        End If
        authData = New AuthDataOAuth2(authProvider, scope, token)
        Return True
    End Function

    ''' <summary>
    ''' valid_to is set only when expires_in is present. NumberStyles.None accepts digits only, so
    ''' values like "-5" or " 60" fall back to 600 seconds. Example: expires_in=3600 gives Now plus
    ''' 3590 seconds.
    ''' </summary>
    Private Shared Sub ParseData(ByVal url As String, ByVal title As String, ByRef code As String, ByVal token As OAuthToken)
        code = ParseTerm(url, "code=")
        If String.IsNullOrEmpty(code) AndAlso Not String.IsNullOrEmpty(title) Then
            code = ParseTerm(title, "code=")
        End If
        If String.IsNullOrEmpty(code) Then
            token.access_token = ParseTerm(url, "access_token=")
            If String.IsNullOrEmpty(token.access_token) Then
                Return
            End If
            token.token_type = ParseTerm(url, "token_type=")
            token.refresh_token = ParseTerm(url, "refresh_token=")
            token.scope = ParseTerm(url, "scope=")
            token.expires_in = ParseTerm(url, "expires_in=")
            If Not String.IsNullOrEmpty(token.expires_in) Then
                Dim expire = 600
                If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, expire) Then
                    expire = 600
                End If
                token.valid_to = Now.AddSeconds(expire - 10)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive search anywhere in data, not only at a parameter start. Returns the text
    ''' after the first match up to the next '&amp;' or the end. Gives Nothing when the term is
    ''' absent and an empty string when it ends the data, e.g. "a=1&amp;code=" yields "".
    ''' </summary>
    Private Shared Function ParseTerm(ByVal data As String, ByRef term As String) As String
        Dim url = data
        Dim accessTokenIndex = url.IndexOf(term, StringComparison.OrdinalIgnoreCase)
        If (accessTokenIndex >= 0) Then
            Dim token = url.Substring(accessTokenIndex + term.Length)
            If token.IndexOf("&"c) >= 0 Then
                token = token.Substring(0, token.IndexOf("&"c))
            End If
            Return token
        End If
        url = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a query that starts with "?". client_id and optional values are escaped, and
    ''' optional values that are null or whitespace are skipped. response_type is inserted
    ''' unescaped, so it must already be URL-safe.
    ''' </summary>
    Private Shared Function BuildConsentFlowQuery(ByVal client_id As String, ByVal response_type As String, ByVal redirect_uri As String, ByVal scope As String, ByVal state As String, ByVal x_scope As String, ByVal x_permissions As String, ByVal x_required_offers As String) As String
        Dim builder As New System.Text.StringBuilder("?")
        builder.AppendFormat("client_id={0}", Uri.EscapeDataString(client_id))
        builder.AppendFormat("&response_type={0}", response_type)
        If Not String.IsNullOrWhiteSpace(redirect_uri) Then builder.AppendFormat("&redirect_uri={0}", Uri.EscapeDataString(redirect_uri))
        If Not String.IsNullOrWhiteSpace(scope) Then builder.AppendFormat("&scope={0}", Uri.EscapeDataString(scope))
        If Not String.IsNullOrWhiteSpace(state) Then builder.AppendFormat("&state={0}", Uri.EscapeDataString(state))
        If Not String.IsNullOrWhiteSpace(x_permissions) Then builder.AppendFormat("&x_permissions={0}", Uri.EscapeDataString(x_permissions))
        If Not String.IsNullOrWhiteSpace(x_required_offers) Then builder.AppendFormat("&x_required_offers=={0}", Uri.EscapeDataString(x_required_offers))
        If Not String.IsNullOrWhiteSpace(x_scope) Then builder.AppendFormat("&x_scope={0}", Uri.EscapeDataString(x_scope))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Returns a form body without a leading "?". Example: ("id", secret "s", "refresh_token",
    ''' Nothing, Nothing, Nothing, "r") gives
    ''' "client_id=id&amp;client_secret=s&amp;grant_type=refresh_token&amp;refresh_token=r".
    ''' </summary>
    Private Shared Function BuildTokenQuery(ByVal client_id As String, ByVal client_secret As SecureString, ByVal grant_type As String, ByVal scope As String, ByVal code As String, ByVal redirect_uri As String, ByVal refresh_token As String) As String
        Dim builder As New System.Text.StringBuilder
        builder.AppendFormat("client_id={0}", Uri.EscapeDataString(client_id))
        builder.AppendFormat("&client_secret={0}", Uri.EscapeDataString(WebAuthSecurity.SecureStringToString(client_secret)))
        If Not String.IsNullOrEmpty(grant_type) Then builder.AppendFormat("&grant_type={0}", Uri.EscapeDataString(grant_type))
        If Not String.IsNullOrEmpty(scope) Then builder.AppendFormat("&scope={0}", If(String.IsNullOrEmpty(scope), "", Uri.EscapeDataString(scope)))
        If Not String.IsNullOrWhiteSpace(code) Then builder.AppendFormat("&code={0}", Uri.EscapeDataString(code))
        If Not String.IsNullOrWhiteSpace(redirect_uri) Then builder.AppendFormat("&redirect_uri={0}", Uri.EscapeDataString(redirect_uri))
        If Not String.IsNullOrEmpty(refresh_token) Then builder.AppendFormat("&refresh_token={0}", Uri.EscapeDataString(refresh_token))
        Return builder.ToString
    End Function

    ''' <summary>
    ''' POSTs the form body and returns Nothing on a WebException. Exceptions of other types
    ''' propagate. The reply is read as JSON first; if that throws a SerializationException, it is
    ''' read as form-encoded text instead.
    ''' </summary>
    Private Shared Function GetToken(ByVal accessUri As String, ByVal postData As String) As OAuthToken
        Dim webReq As WebRequest = HttpWebRequest.Create(accessUri)
        webReq.ContentType = "application/x-www-form-urlencoded"
        webReq.Method = "POST"
        ' ASCII is enough because every value in postData has passed through Uri.EscapeDataString.
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(postData)
        webReq.ContentLength = bytes.Length
        Dim responseText As String = Nothing
        Dim webResp As WebResponse = Nothing
        Try
            Using requestStream = webReq.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using
            webResp = webReq.GetResponse()
            Using responseStream = webResp.GetResponseStream()
                responseText = New StreamReader(responseStream).ReadToEnd()
                If DebugSwitch.Enabled Then
                End If
            End Using
        Catch ex As WebException
            If DebugSwitch.Enabled Then
            End If
            ' Closing the error response frees its connection before returning Nothing.
            If Not ex.Response Is Nothing Then
                ex.Response.Close()
            End If
            Return Nothing
        Finally
            ' Closes the successful response on every path, including when reading it throws.
            If Not webResp Is Nothing Then
                webResp.Close()
            End If
        End Try
        Dim token As OAuthToken = Nothing
        Dim expiresInSeconds As Integer = 600
        Try
            Dim ser = New DataContractJsonSerializer(GetType(OAuthToken))
            Dim stream As MemoryStream = Nothing
            Dim writer As StreamWriter = Nothing
            ' The JSON serializer reads from a stream, so the text is written into a MemoryStream
            ' through a StreamWriter and rewound to position 0 before ReadObject.
            Try
                stream = New MemoryStream()
                writer = New StreamWriter(stream)
                writer.Write(responseText)
                writer.Flush()
                stream.Position = 0
                token = DirectCast(ser.ReadObject(stream), OAuthToken)
            Finally
                ' Closing the writer also closes the MemoryStream under it; the stream is closed
                ' directly only if the writer was never created.
                If Not writer Is Nothing Then
                    writer.Close()
                ElseIf Not stream Is Nothing Then
                    stream.Close()
                End If
            End Try

            If token Is Nothing Then
                Return token
            End If
            ' A missing or non-numeric expires_in falls back to 600 seconds.
            If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, expiresInSeconds) Then
                expiresInSeconds = 600
            End If
            ' make sure it won't expire while we serialize it
            token.valid_to = Now.AddSeconds(expiresInSeconds - 10)
            Return token
        Catch ex As SerializationException
            If DebugSwitch.Enabled Then
            End If
        End Try
        ' Form-encoded fallback reads "expires=" rather than "expires_in="; without it, TryParse
        ' fails on Nothing and 600 seconds is used.
        Dim AccessToken = ParseTerm(responseText, "access_token=")
        If AccessToken Is Nothing Then
            Return Nothing
        End If
        token = New OAuthToken
        token.access_token = AccessToken
        Dim Expires = ParseTerm(responseText, "expires=")
        If Not Expires Is Nothing Then
            token.expires_in = Expires
        End If
        If Not Integer.TryParse(token.expires_in, NumberStyles.None, CultureInfo.InvariantCulture, expiresInSeconds) Then
            expiresInSeconds = 600
        End If
        token.valid_to = Now.AddSeconds(expiresInSeconds - 10)
        Return token
    End Function

End Class
