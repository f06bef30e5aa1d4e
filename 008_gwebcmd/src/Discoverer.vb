Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Finds the root of an OData service from any link and picks OAuth providers and scopes for
''' it. All state is shared by the whole process and is not locked.
''' </summary>
Friend NotInheritable Class Discoverer
    ''' <summary>
    ''' Map from partial domain to OAuth provider name.
    ''' </summary>
    Private Shared DomainToProviderName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Set of serviceUrls tested for metadata
    ''' </summary>
    Private Shared TestedServiceUrlsByMetadata As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared TestedServiceUrlsByServiceDocument As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()

    End Sub

    ''' <summary>
    ''' The order matters: cached and known URLs are tried before any network request. The
    ''' result is Nothing only for an invalid URL or when no root can be derived. If both probes
    ''' fail, the truncated URL from step 3 is still returned.
    ''' </summary>
    Friend Shared Function DiscoverServiceUrl(url As String) As String
        If (Not UrlUtils.IsValidUrl(url)) Then
            Return Nothing
        End If

        Dim serviceUrl As String

        '******************************************************************************************
        '1. Find ServiceUrl in ServiceUrlCache
        '*****************************************************************************************
        serviceUrl = UrlCache.GetServiceUrl(url)
        If (Not String.IsNullOrEmpty(serviceUrl)) Then
            Return serviceUrl
        End If

        '************************************************************************************************
        '2. If a URL is a known dataservice URL
        '***********************************************************************************************
        If (UrlUtils.GetKnownServiceUrl(url, serviceUrl)) Then
            Return serviceUrl
        End If

        '*************************************************************************************************************
        '3. inspect the given URL and truncate it to the root URL (through $metadata or by HTTP errors)
        '************************************************************************************************************
        serviceUrl = UrlUtils.GetFormalServiceUrl(url)
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return Nothing
        End If

        '***************************************************************************************************************************
        '4. Discover the service Url by Metadata and Servicedocument
        '4.1 If $metadata exists, then the serviceUrl is discovered and returned.
        '**************************************************************************************************************************
        Dim serviceUrlByMetadata As String = DiscoverServiceUrlByMetadata(serviceUrl)
        If (Not String.IsNullOrEmpty(serviceUrlByMetadata)) Then
            Return serviceUrlByMetadata
        End If

        '****************************************************************************************************************************
        '4.2 If $metadata does not exist, then check whether the service document exists. If yes, return the service URL. 
        '***************************************************************************************************************************
        Dim serviceUrlByServiceDocument As String = DiscoverServiceUrlByServiceDocument(serviceUrl)
        If (Not String.IsNullOrEmpty(serviceUrlByServiceDocument)) Then
            Return serviceUrlByServiceDocument
        End If

        '***************************************************************************
        '5. None of metadata and service document exists. return the orginal service URL 
        '**************************************************************************
        Return serviceUrl
    End Function

    ''' <summary>
    ''' Access the service serviceUrl to discover the metadata.
    ''' </summary>
    ''' <param name="serviceUrl">The serviceUrl of the service</param>
    ''' <returns>The serviceUrl of the service if the metadata is found; otherwise, returns nothing.</returns>
    Private Shared Function DiscoverServiceUrlByMetadata(serviceUrl As String) As String
        Dim accept As [String] = "application/atom+xml,application/xml"
        Dim responseText As [String] = Nothing

        ' A malformed serviceUrl makes the Uri constructor throw, and that is treated as no
        ' metadata found.
        Try
            Dim url As New Uri(serviceUrl)
            Dim host As String = url.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)

            Dim path As String = serviceUrl

            If (Not path.EndsWith("/", StringComparison.Ordinal)) Then
                path = path & "/"
            End If

            While (path.Length >= host.Length)
                ' A path whose probe fails is remembered, so it is requested at most once per
                ' process. A found path returns before being recorded, so it is probed again
                ' on each call.
                If (Not TestedServiceUrlsByMetadata.Contains(path)) Then
                    'checking whether the $metadata exists. 
                    Dim statusCode As Integer
                    Try
                        statusCode = GetUrlResponseText(path + "$metadata", accept, Nothing, 5000, responseText, False)
                    Catch ex As ArgumentException
                        ' The server answered with a charset that cannot be decoded, so this
                        ' path is treated as having no metadata and the walk goes on.
                        responseText = Nothing
                        statusCode = CInt(HttpStatusCode.UnsupportedMediaType)
                    End Try
                    'Consider it as metadata Uri if the edmx element presents.
                    If (statusCode = 200 AndAlso responseText.IndexOf("edmx:Edmx", StringComparison.OrdinalIgnoreCase) > 0) Then
                        Return path
                    End If
                    ' No HTTP response at all, such as a timeout or failed name lookup, ends
                    ' the walk. The path is left unrecorded so a later call can retry it.
                    If (statusCode < 100) Then
                        Return Nothing
                    End If

                    TestedServiceUrlsByMetadata.Add(path)
                End If

                path = path.Substring(0, path.Substring(0, path.Length - 1).LastIndexOf("/"c) + 1)
            End While
        Catch ex As ArgumentException
        Catch ex As UriFormatException
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Access the service serviceUrl to discover the service document.
    ''' </summary>
    ''' <param name="serviceUrl">The serviceUrl of the service</param>
    ''' <returns>The serviceUrl of the service if the service document is found; otherwise, returns nothing.</returns>
    Private Shared Function DiscoverServiceUrlByServiceDocument(serviceUrl As String) As String
        Dim result As String = Nothing
        ' Unlike the metadata probe, JSON is accepted, because service documents may be JSON
        ' as well as Atom or XML.
        Dim accept As [String] = "application/json,application/atom+xml,application/json;odata=verbose,application/xml"
        Dim responseText As [String] = Nothing

        Try
            Dim url As New Uri(serviceUrl)
            Dim host As String = url.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)

            Dim path As String = serviceUrl

            If (Not path.EndsWith("/", StringComparison.Ordinal)) Then
                path = path & "/"
            End If

            ' The walk does not stop at a hit. Each hit overwrites result, so the match
            ' nearest the server root is returned.
            While (path.Length >= host.Length)
                If (Not TestedServiceUrlsByServiceDocument.Contains(path)) Then
                    'checking whether the service document exists. The request may be redirected to a login page.
                    Dim statusCode As Integer
                    Try
                        statusCode = GetUrlResponseText(path, accept, Nothing, 5000, responseText, False)
                    Catch ex As ArgumentException
                        responseText = Nothing
                        statusCode = CInt(HttpStatusCode.UnsupportedMediaType)
                    End Try
                    'Records the path if service document is found
                    If (statusCode = 200 AndAlso responseText IsNot Nothing) Then
                        'Service document starts with {"odata.metadata":...} (for application/json and application/json;odata=verbose)
                        'Or feed/service element (for application/atom+xml)or schema declaration (for application/xml)
                        If (responseText.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) OrElse responseText.StartsWith("{", StringComparison.OrdinalIgnoreCase)) Then
                            result = path
                        End If
                    End If
                    ' On a transport failure, any longer path that already matched is
                    ' returned.
                    If (statusCode < 100) Then
                        Return result
                    End If
                    ' Only paths without a match are recorded, so a later call over the same
                    ' paths still finds the service document.
                    If (result <> path) Then
                        TestedServiceUrlsByServiceDocument.Add(path)
                    End If
                End If

                path = path.Substring(0, path.Substring(0, path.Length - 1).LastIndexOf("/"c) + 1)
            End While
        Catch ex As ArgumentException
        Catch ex As UriFormatException
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Tests whether the service has metadata (without credentials).
    ''' </summary>
    ''' <param name="serviceUrl">The URL to check.</param>
    ''' <returns>True if the service has metadata, false if not or unknown.</returns>
    Friend Shared Function DiscoverHasMetadata(serviceUrl As String, useAuthData As Boolean) As Boolean
        If (Not UrlUtils.IsValidUrl(serviceUrl)) Then
            Return False
        End If

        Dim metadataUrl As String = UrlUtils.GetMetadataUrl(serviceUrl)
        Dim result As String = Nothing

        'checking whether the $metadata exists. The return code from the query could be 200, 302 (meaning metadata exists but not public)
        '* 401-403 (somehow the metata exists but not public) can not be used to consider $metadata exists.
        Dim accept As String = "application/atom+xml,application/xml"

        Dim statusCode As Integer
        Try
            statusCode = GetUrlResponseText(metadataUrl, accept, Nothing, 10000, result, useAuthData)
        Catch ex As ArgumentException
            Return False
        End Try
        'Consider it as metadata Uri if the edmx element presents.
        If (statusCode = 200 AndAlso result.IndexOf("edmx:Edmx", StringComparison.OrdinalIgnoreCase) > 0) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' HTTP Get the specified URL and return the response.
    ''' </summary>
    ''' <param name="url">The URL to GET.</param>
    ''' <param name="responseText">The response text.</param>
    ''' <returns>The http status code.</returns>
    Friend Shared Function GetUrlResponseText(url As String, accept As String, userAgent As String, timeout As Integer, ByRef responseText As String, useAuthData As Boolean) As Integer
        If (String.IsNullOrEmpty(url)) Then
            Return 400
        End If

        ' Credentials are checked before the request is built, so a missing sign-in costs no
        ' network round trip.
        If useAuthData AndAlso Not WebAuthClient.SetUrlAuth(url) Then
            Return 401
        End If

        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        request.Method = "GET"

        request.AllowAutoRedirect = False

        If (String.IsNullOrEmpty(accept)) Then
            accept = "*/*"
        End If
        If (accept IsNot Nothing) Then
            request.Accept = accept
        End If

        ' This later assignment is the one in effect. Redirects are followed, so the status
        ' and text are those of the final page.
        request.AllowAutoRedirect = True

        If (Not String.IsNullOrEmpty(userAgent)) Then
            request.UserAgent = userAgent
        End If

        ' A zero or negative timeout leaves the framework default of 100 seconds.
        If (timeout > 0) Then
            request.Timeout = timeout
        End If

        ' Compressed bodies are decoded before reading, so the text checks above see plain
        ' text.
        request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        If useAuthData AndAlso Not WebAuthClient.SetRequestAuth(request) Then
            Return 401
        End If

        Dim response As HttpWebResponse = Nothing
        Try
            response = DirectCast(request.GetResponse(), HttpWebResponse)
            Dim characterSet = response.CharacterSet
            ' Without a charset, StreamReader detects the encoding from a byte order mark and
            ' otherwise reads UTF-8.
            If (String.IsNullOrEmpty(characterSet)) Then
                Using reader = New StreamReader(response.GetResponseStream())
                    responseText = reader.ReadToEnd()
                End Using
            Else
                ' GetEncoding throws ArgumentException for an unrecognised charset name. This
                ' method lets it propagate, and the discovery probes catch it.
                Dim encoding As Encoding = Encoding.GetEncoding(characterSet)
                Using reader = New StreamReader(response.GetResponseStream(), encoding)
                    responseText = reader.ReadToEnd()
                End Using
            End If

            Return CInt(response.StatusCode)
        Catch exception As WebException
            responseText = Nothing
            ' A ProtocolError means the server answered with an error status. Its body is
            ' still read, so the caller gets both status and text.
            If (exception.Status = WebExceptionStatus.ProtocolError) Then
                response = DirectCast(exception.Response, HttpWebResponse)
                Dim characterSet = response.CharacterSet
                If (String.IsNullOrEmpty(characterSet)) Then
                    Using reader = New StreamReader(response.GetResponseStream())
                        responseText = reader.ReadToEnd()
                    End Using
                Else
                    Dim encoding As Encoding = Encoding.GetEncoding(characterSet)
                    Using reader = New StreamReader(response.GetResponseStream(), encoding)
                        responseText = reader.ReadToEnd()
                    End Using
                End If

                Return CInt(response.StatusCode)
            End If

            ' Timeouts, name lookup and connection failures have no response. Their status
            ' enum values are small integers, which is why callers treat anything below 100 as
            ' unreachable.
            Return CInt(exception.Status)
        Finally
            ' Closes success and error responses alike, which releases the connection.
            If (response IsNot Nothing) Then
                response.Close()
                response = Nothing
            End If
        End Try
    End Function
#Region "OAuth and authentication"
    ''' <summary>
    ''' domains must not be Nothing. A domain registered again maps to the later provider, and
    ''' domains match ignoring case.
    ''' </summary>
    Friend Shared Sub AddOAuthProviderDomains(providerName As String, domains As String())
        ' domain names
        For Each domain As String In domains
            DomainToProviderName(domain) = providerName
        Next
    End Sub

    ''' <summary>
    ''' Discover OAuth providers available for the specified serviceUrl.
    ''' </summary>
    ''' <param name="url">The URL of the service to discover OAuth providers for.</param>
    ''' <returns>An array of provider names supported by the service, or null if the cached auth data names no provider.</returns>
    Friend Shared Function DiscoverOAuthProviders(url As String) As String()
        If (String.IsNullOrEmpty(url)) Then
            Return OAuthProviderCache.GetOAuthProviderNames()
        End If

        '*******************************************************************************************
        '1. Find ServiceUrl in ServiceUrlCache ==> implictly include AuthProvider
        '*******************************************************************************************
        Dim serviceUrl As String = UrlCache.GetServiceUrl(url)
        If (Not String.IsNullOrEmpty(serviceUrl)) Then
            Dim authData As IAuthData = Nothing
            If (ServiceUrlCache.GetAuthData(serviceUrl, authData) AndAlso authData IsNot Nothing) Then
                ' An AuthDataNone that names a provider falls through to domain matching. One
                ' without a provider gives Nothing.
                If (TypeOf authData Is AuthDataNone) Then
                    If String.IsNullOrEmpty(DirectCast(authData, AuthDataNone).ProviderName) Then
                        Return Nothing
                    End If
                ElseIf (TypeOf authData Is AuthDataOAuth1) Then
                    Return New String() {DirectCast(authData, AuthDataOAuth1).ProviderName}
                ElseIf (TypeOf authData Is AuthDataOAuth2) Then
                    Return New String() {DirectCast(authData, AuthDataOAuth2).ProviderName}
                Else
                    Return Nothing
                End If
            End If
        End If

        '*****************************************************************************
        '2. Search DomainToProviderName using exact
        '******************************************************************************
        If (DomainToProviderName.ContainsKey(url)) Then
            Return New String() {DomainToProviderName(url)}
        End If

        '**********************************************************************************************************
        '3. Otherwise, search for a provider where the "domain" specified in App.config is contained in the url
        '**********************************************************************************************************
        For Each keyValue In DomainToProviderName
            If (url.IndexOf(keyValue.Key, StringComparison.OrdinalIgnoreCase) >= 0) Then
                Return New String() {keyValue.Value}
            End If
        Next

        '***********************************************************************************************
        '4. Otherwise, return all configured provider names.
        '***********************************************************************************************
        Return OAuthProviderCache.GetOAuthProviderNames()
    End Function

    ''' <summary>
    ''' scopeRequired becomes True only for OAuth2 providers whose type is not Common. Empty
    ''' inputs give Nothing with scopeRequired False.
    ''' </summary>
    Friend Shared Function DiscoverScopes(serviceUrl As String, providerName As String, ByRef scopeRequired As Boolean) As String()
        scopeRequired = False
        If (String.IsNullOrEmpty(serviceUrl) OrElse String.IsNullOrEmpty(providerName)) Then
            Return Nothing
        End If

        'in addition to providerName, the scope get from ServiceUrlCache is returned as well.
        Dim authData As IAuthData = Nothing
        Dim scopeInCache As String = Nothing
        ' serviceUrl is looked up as given, without normalising. The provider name comparison
        ' is ordinal and case-sensitive, unlike the provider cache keys.
        If (ServiceUrlCache.GetAuthData(serviceUrl, authData) AndAlso TypeOf authData Is AuthDataOAuth2) Then
            Dim authData2 As AuthDataOAuth2 = DirectCast(authData, AuthDataOAuth2)
            If (String.Equals(authData2.ProviderName, providerName)) Then
                scopeInCache = authData2.scope
            End If
        End If

        Dim provider As OAuthProvider = OAuthProviderCache.GetAuthProvider(providerName)
        If (provider Is Nothing) Then
            ' For an unknown provider, only the cached scope is returned and scopeRequired
            ' stays False.
            Return If((scopeInCache Is Nothing), Nothing, New String() {scopeInCache})
        End If

        '*************************************************************************************
        'User should not need knowledge of OAuth scope as we do not implement OAuth 1. 
        'The scope is used in OAuth2 access specific remote resource. For example, GData uses a URL for each remote resource.
        'In general the simplest configuration may be to GET $metadata and extract the scope from the metadata - however $metadata might not be public.
        'The scope URL could be configured by the developer, or solicited from the End User.
        '1. For Facebook, the OAuth2 scope for user authentication is similar to scope for application. In web client browser interaction, 
        ' we can get the accessToken before requesting resources using this scope. So, for Facebook, we do not need to have a new scope.
        '2. For Google DataService like GData, Google Calendar, etc, we need to popup a webbrowser control to get the token for the scope of individual Url.
        '3. For WindowsLive DataService like Graph API, we need use a general scope string as no need to redirect to the url itself.
        '******************************************************************************************
        'By default, assume no requirement of scope
        If (provider.Version = OAuthVersion.V1 OrElse provider.ProviderType = OAuthProviderType.Common) Then
            Return If((scopeInCache Is Nothing), Nothing, New String() {scopeInCache})
        End If

        '***********************************************************************************************************
        'The scope is required in V2. we can derive it from ServiceUrl or ServiceUrlCache
        '**********************************************************************************************************
        scopeRequired = True
        Dim scope As String() = Nothing
        Dim scopeInServiceUrl As String
        Select Case provider.ProviderType
            Case OAuthProviderType.Google
                scopeInServiceUrl = serviceUrl
                ' The cached scope comes first. For example, cached "A" with serviceUrl "B"
                ' gives {"A", "B"}, while cached "B" or none gives {"B"}.
                scope = If((scopeInCache Is Nothing OrElse scopeInCache = scopeInServiceUrl), New String() {scopeInServiceUrl}, New String() {scopeInCache, scopeInServiceUrl})
            Case OAuthProviderType.WindowsAzureMarketplace
                scopeInServiceUrl = New Uri(serviceUrl).GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
                scope = If((scopeInCache Is Nothing OrElse scopeInCache = scopeInServiceUrl), New String() {scopeInServiceUrl}, New String() {scopeInCache, scopeInServiceUrl})
            Case OAuthProviderType.WindowsLive
                scopeInServiceUrl = Nothing
                If (serviceUrl.IndexOf("apis.live.net/v5.0/me", StringComparison.OrdinalIgnoreCase) > 0) Then
                    scopeInServiceUrl = "wl.basic"
                End If
                ' scopeInServiceUrl stays Nothing unless the URL contains that path, and it is
                ' still placed in the array. Callers must allow a Nothing entry.
                scope = If((scopeInCache Is Nothing OrElse scopeInCache = scopeInServiceUrl), New String() {scopeInServiceUrl}, New String() {scopeInCache, scopeInServiceUrl})
            Case Else
                scope = If((scopeInCache Is Nothing), Nothing, New String() {scopeInCache})
        End Select

        Return scope
    End Function
#End Region
End Class
