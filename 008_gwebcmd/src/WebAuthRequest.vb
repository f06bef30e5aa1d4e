Imports System.Net

''' <summary>
''' Attaches authentication to outgoing URLs and HttpWebRequests by looking up, or establishing,
''' auth data for the service a URL belongs to.
''' </summary>
Friend NotInheritable Class WebAuthRequest
#Region "Private Variables"
    ''' <summary>
    ''' Repeat guard shared by all calls: GetRequestAuth returns True without probing when given the
    ''' same URL as its previous probe. SetUrlAuth clears it first; SetRequestAuth does not, so two
    ''' successive requests to one uncached URL probe the server only once.
    ''' </summary>
    Private Shared LastUrl As String
#End Region

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Null or empty URLs need no auth and succeed. False means auth data could not be obtained or
    ''' applied; True with no auth data means the URL is used unchanged.
    ''' </summary>
    Friend Shared Function SetUrlAuth(ByRef url As String) As Boolean

        If String.IsNullOrEmpty(url) Then
            Return True
        End If

        Dim authData As IAuthData = Nothing

        ' Cleared so the repeat guard never short-circuits a URL-based call.
        LastUrl = Nothing

        If Not GetRequestAuth(url, authData) Then
            Return False
        End If

        If authData Is Nothing Then
            Return True
        End If

        If Not authData.SetUrlAuth(url) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A null request succeeds with no change. The request URI decides which service's auth data is
    ''' applied.
    ''' </summary>
    Friend Shared Function SetRequestAuth(ByVal request As System.Net.HttpWebRequest) As Boolean

        If request Is Nothing Then
            Return True
        End If

        Dim url = request.RequestUri
        Dim authData As IAuthData = Nothing

        If Not GetRequestAuth(url.ToString, authData) Then
            Return False
        End If

        If authData Is Nothing Then
            Return True
        End If

        If Not authData.SetRequestAuth(request) Then
            Return False
        End If

        Return True
    End Function
#End Region

#Region "Private Shared Functions"
    ''' <summary>
    ''' Resolves auth data for url and caches it under the service URL. Returns False for an invalid
    ''' URL or when a scheme-specific GetAuthData call fails.
    ''' </summary>
    Private Shared Function GetRequestAuth(ByVal url As String, ByRef authData As IAuthData) As Boolean

        If Not UrlUtils.IsValidUrl(url) Then
            Return False
        End If

        ' For a known service the cached data is reused; for an unknown one the service URL is
        ' derived from the URL itself and the server is probed.
        Dim serviceUrl = UrlCache.GetServiceUrl(url)
        Dim statusCode = HttpStatusCode.OK
        Dim location As String = Nothing

        If String.IsNullOrEmpty(serviceUrl) Then
            serviceUrl = UrlUtils.GetServiceUrl(url)
        Else
            ' Cached credentials of any type other than AuthDataNone are returned at once, with no
            ' network call.
            If ServiceUrlCache.GetAuthData(serviceUrl, authData) Then
                If Not TypeOf authData Is AuthDataNone Then
                    Return True
                End If

                Dim noneAuth = CType(authData, AuthDataNone)
                ' A no-auth entry that names a provider means OAuth is needed. The probe is
                ' skipped, and the Unauthorized branch runs with the stored provider and scope.
                If Not String.IsNullOrEmpty(noneAuth.ProviderName) Then
                    statusCode = HttpStatusCode.Unauthorized
                Else
                    ' An entry already tested for the service needs no new probe. The same holds
                    ' for an entry tested at the root when this URL may go without credentials.
                    If noneAuth.Tested Then
                        Return True
                    End If

                    If noneAuth.TestedRoot AndAlso UrlUtils.CanHasNoCredentials(url, serviceUrl) Then
                        Return True
                    End If
                End If

                ' Clears only the local variable; authData still holds the cached entry for the
                ' branches below.
                noneAuth = Nothing
            End If
        End If

        If String.Equals(url, LastUrl) Then
            Return True
        End If

        ' Only a real probe sets the status, so a preset Unauthorized is never overwritten.
        If statusCode = HttpStatusCode.OK Then
            ' TouchUrl rethrows WebExceptions other than protocol errors. Such an exception
            ' propagates out of this method, and LastUrl is not updated.
            Call TouchUrl(New System.Uri(url), statusCode, location)
        End If

        LastUrl = url

        ' Example: a 302 reply goes to forms auth with the Location header, and a 401 goes to
        ' OAuth or Windows auth. Any status not listed, such as 403, leaves authData unchanged and
        ' still returns True.
        Select Case statusCode
            Case HttpStatusCode.OK
                ' This is a protected URL or the service root with CanHasNoCredentials
                ' passing our proxy authentication. Flag the service as tested for
                ' the root and if we can use the no credentials.

                If authData Is Nothing Then
                    authData = New AuthDataNone()
                End If

                CType(authData, AuthDataNone).TestedRoot = True

                ' If this URL may go without credentials, only TestedRoot is recorded, so later
                ' URLs of the service that need credentials are probed again. Otherwise Tested is
                ' set, which skips the probe for every later URL of the service.
                If UrlUtils.CanHasNoCredentials(url, serviceUrl) Then
                    Exit Select
                End If

                CType(authData, AuthDataNone).Tested = True

            Case HttpStatusCode.Found
                ' Forms Authentication
                If Not AuthDataForms.GetAuthData(serviceUrl, location, authData) Then
                    Return False
                End If

            Case HttpStatusCode.BadRequest, HttpStatusCode.Unauthorized, HttpStatusCode.MethodNotAllowed
                ' Doesn't like our request most likely we got redirected to the IdP and could not
                ' follow with our modified request

                ' OAuth
                '
                ' Calling this twice can distort the auth data.

                Dim providerName As String = Nothing
                Dim scope As String = Nothing

                ' With nothing cached, a provider is chosen only if discovery finds exactly one,
                ' and a scope only if exactly one scope is found. Otherwise providerName stays
                ' Nothing.
                If authData Is Nothing Then
                    Dim providerNames = Discoverer.DiscoverOAuthProviders(serviceUrl)

                    If providerNames.Length = 1 Then
                        providerName = providerNames(0)
                        Dim scopeRequired As Boolean

                        Dim scopes = Discoverer.DiscoverScopes(serviceUrl, providerName, scopeRequired)

                        If scopes IsNot Nothing AndAlso scopes.Length = 1 Then
                            scope = scopes(0)
                        End If
                    End If
                Else
                    ' With a cached entry, provider and scope come from it instead; AuthDataOAuth1
                    ' supplies only a provider name.
                    If TypeOf authData Is AuthDataNone Then
                        providerName = CType(authData, AuthDataNone).ProviderName
                        scope = CType(authData, AuthDataNone).scope
                    Else
                        If TypeOf authData Is AuthDataOAuth1 Then
                            providerName = CType(authData, AuthDataOAuth1).ProviderName
                        ElseIf TypeOf authData Is AuthDataOAuth2 Then
                            providerName = CType(authData, AuthDataOAuth2).ProviderName
                            scope = CType(authData, AuthDataOAuth2).scope
                        End If
                    End If
                End If

                ' With no matching provider, Windows authentication is used. A provider of any
                ' other version leaves authData as it was.
                Dim provider = OAuthProviderCache.GetAuthProvider(providerName)
                If provider Is Nothing Then
                    ' Windows User Authentication
                    If Not AuthDataWindows.GetAuthData(url, authData) Then
                        Return False
                    End If
                ElseIf provider.Version = OAuthVersion.V1 Then
                    If Not AuthDataOAuth1.GetAuthData(provider, authData) Then
                        Return False
                    End If
                ElseIf provider.Version = OAuthVersion.V2 Then
                    If Not AuthDataOAuth2.GetAuthData(serviceUrl, provider, scope, authData) Then
                        Return False
                    End If
                End If

        End Select

        ' Whatever auth data results, including a no-auth marker, is stored for the service so the
        ' next call is answered from the cache.
        If authData IsNot Nothing Then
            Call ServiceUrlCache.SetAuthData(serviceUrl, authData)
        End If

        Return True
    End Function

    ''' <summary>
    ''' AllowAutoRedirect is off so that a 302 comes back to this code with its Location header
    ''' instead of being followed.
    ''' </summary>
    Private Shared Sub TouchUrl(ByVal uri As System.Uri, ByRef statusCode As HttpStatusCode, ByRef location As String)

        Dim request = CType(HttpWebRequest.Create(uri), HttpWebRequest)
        request.Method = "GET"
        request.Accept = "*/*"
        request.AllowAutoRedirect = False

        Dim response As HttpWebResponse = Nothing

        Try
            response = CType(request.GetResponse, HttpWebResponse)
            statusCode = response.StatusCode
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                response = CType(ex.Response, HttpWebResponse)
                statusCode = response.StatusCode
            Else
                Throw
            End If
        Finally
            ' Runs on both the success and error paths, so a 302's Location is captured before the
            ' response is closed.
            If statusCode = HttpStatusCode.Found Then
                location = response.Headers("Location")
            End If

            If response IsNot Nothing Then
                response.Close()
                response = Nothing
            End If
        End Try
    End Sub
#End Region
End Class
