Imports System.Net
Imports System.Security

''' <summary>
''' Static facade: the private constructor blocks instances, and the public members hand their work
''' to shared caches, the discoverer, storage or WebAuthRequest. As a result, all callers in the
''' process see one common state.
''' </summary>
Public NotInheritable Class WebAuthClient
#Region "Private Variables"
    ''' <summary>
    ''' Class-level dirty flag, reported alongside the per-provider HasChanges flags. It lets a
    ''' caller mark pending changes even when no provider is flagged.
    ''' </summary>
    Private Shared _HasOAuthProviderChanges As Boolean = False
#End Region

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "OAuth"
    ''' <summary>
    ''' A null provider is ignored silently. Otherwise the provider is stored in the cache first,
    ''' and then its domains are registered with the discoverer under its name, so both lookups find
    ''' it once the call returns.
    ''' </summary>
    Public Shared Sub AddOAuthProvider(ByVal provider As OAuthProvider)

        If provider Is Nothing Then
            Return
        End If

        Call OAuthProviderCache.AddOAuthProvider(provider)
        Call Discoverer.AddOAuthProviderDomains(provider.ProviderName, provider.Domains)
    End Sub

    ''' <summary>
    ''' Makes the same two registrations as the object overload, built from loose values. A null or
    ''' empty provider name makes the call a no-op, so nothing is cached and no domains are mapped.
    ''' </summary>
    Public Shared Sub AddOAuthProvider(ByVal providerName As String, _
                                       ByVal version As OAuthVersion, _
                                       ByVal isUserKey As Boolean, _
                                       ByVal appName As String, _
                                       ByVal clientId As String, _
                                       ByVal clientSecret As SecureString, _
                                       ByVal redirectUrl As String, _
                                       ByVal requestUrl As String, _
                                       ByVal authorizationUrl As String, _
                                       ByVal accessUrl As String, _
                                       ByVal responseType As OAuthResponseType, _
                                       ByVal domains As String())

        If String.IsNullOrEmpty(providerName) Then
            Return
        End If

        Call OAuthProviderCache.AddOAuthProvider(providerName, version, isUserKey, appName, clientId, clientSecret, redirectUrl, requestUrl, authorizationUrl, accessUrl, responseType, domains)
        Call Discoverer.AddOAuthProviderDomains(providerName, domains)
    End Sub

    Public Shared Function GetOAuthProviders() As IEnumerable(Of OAuthProvider)

        Return OAuthProviderCache.GetOAuthProviders
    End Function

    Public Shared Function GetOAuthProviderNames() As String()

        Return OAuthProviderCache.GetOAuthProviderNames
    End Function

    ''' <summary>
    ''' A missing file is not an error: nothing is loaded and the cache stays as it is.
    ''' </summary>
    Public Shared Sub LoadOAuthProvidersFromJsonFile(ByVal fileName As String)

        If IO.File.Exists(fileName) Then
            Call LoadOAuthProvidersFromJson(IO.File.ReadAllText(fileName))
        End If
    End Sub

    ''' <summary>
    ''' Deserializes an array of providers and registers each one through AddOAuthProvider, so their
    ''' domains get mapped as well as cached.
    ''' </summary>
    Public Shared Sub LoadOAuthProvidersFromJson(ByVal jsonData As String)

        Dim providers = CType(WebAuthSerializerJson.ReadObject(jsonData, GetType(OAuthProvider())), OAuthProvider())

        For Each provider In providers
            ' Providers that are not user-keyed must carry an encrypted client secret. Entries
            ' without one are skipped instead of being registered.
            If Not provider.IsUserKey AndAlso String.IsNullOrEmpty(provider.ClientSecretEncrypted) Then
                Continue For
            End If

            ' Freshly loaded providers match what is on disk, so their flag is cleared to keep
            ' HasOAuthProviderChanges from reporting them as unsaved.
            provider.HasChanges = False

            Call AddOAuthProvider(provider)
        Next
    End Sub

    ''' <summary>
    ''' With userOnly set, only user-keyed providers that have a client id are written. For example,
    ''' a cache holding one user-keyed provider with an empty ClientId and one non-user-keyed
    ''' provider yields no entries.
    ''' </summary>
    Public Shared Function SaveOAuthProvidersToJson(ByVal userOnly As Boolean) As String

        If userOnly Then
            Return WebAuthSerializerJson.WriteObject(OAuthProviderCache.GetOAuthProviders.Where(Function(p) p.IsUserKey AndAlso Not String.IsNullOrEmpty(p.ClientId)).ToArray)
        End If

        Return WebAuthSerializerJson.WriteObject(OAuthProviderCache.GetOAuthProviders.ToArray)
    End Function

    Public Shared Sub SaveOAuthProvidersToJsonFile(ByVal fileName As String, ByVal userOnly As Boolean)

        ' The change flags are reset only after WriteAllText returns. If writing throws, the
        ' pending changes stay reported.
        Call IO.File.WriteAllText(fileName, SaveOAuthProvidersToJson(userOnly))
        HasOAuthProviderChanges = False
    End Sub

    ''' <summary>
    ''' Reads as True if any cached provider has HasChanges set; otherwise it falls back to the
    ''' class flag.
    ''' </summary>
    Public Shared Property HasOAuthProviderChanges() As Boolean
        Get
            For Each provider In OAuthProviderCache.GetOAuthProviders
                If provider.HasChanges Then
                    Return True
                End If
            Next

            Return _HasOAuthProviderChanges
        End Get
        Set(ByVal value As Boolean)

            ' Setting False is a full reset that clears every provider's flag as well as the class
            ' flag. Setting True only raises the class flag. Example: with one dirty provider,
            ' setting False and then reading gives False; on a clean cache, setting True and then
            ' reading gives True.
            If Not value Then
                For Each provider In OAuthProviderCache.GetOAuthProviders
                    If provider.HasChanges Then
                        provider.HasChanges = False
                    End If
                Next
            End If

            _HasOAuthProviderChanges = value
        End Set
    End Property
#End Region

#Region "Services"
    ''' <summary>
    ''' The members of this region pass their arguments straight through, so checks on empty or
    ''' invalid input happen, if at all, in the called classes.
    ''' </summary>
    Public Shared Sub SaveAuthDataToFile(ByVal fileName As String)

        Call WebAuthStorage.SaveAuthData(fileName)
    End Sub

    Public Shared Sub LoadAuthDataFromFile(ByVal fileName As String)

        Call WebAuthStorage.LoadAuthData(fileName)
    End Sub

    Public Shared Function GetServiceUrl(ByVal url As String) As String

        Return UrlCache.GetServiceUrl(url)
    End Function

    Public Shared Function DiscoverServiceUrl(ByVal url As String) As String

        Return Discoverer.DiscoverServiceUrl(url)
    End Function

    Public Shared Function DiscoverOAuthProviders(ByVal url As String) As String()

        Return Discoverer.DiscoverOAuthProviders(url)
    End Function

    ''' <summary>
    ''' scopeRequired is passed by reference so the flag set by the discoverer reaches the caller.
    ''' </summary>
    Public Shared Function DiscoverScopes(ByVal serviceUrl As String, ByVal providerName As String, ByRef scopeRequired As Boolean) As String()

        Return Discoverer.DiscoverScopes(serviceUrl, providerName, scopeRequired)
    End Function

    Public Shared Function DiscoverHasMetadata(ByVal serviceUrl As String, ByVal useAuthData As Boolean) As Boolean

        Return Discoverer.DiscoverHasMetadata(serviceUrl, useAuthData)
    End Function

    ''' <summary>
    ''' responseText is passed by reference and receives the text filled in by the discoverer. The
    ''' Integer result is returned unchanged.
    ''' </summary>
    Public Shared Function GetUrlResponseText(ByVal url As String, ByVal accept As String, ByVal userAgent As String, ByVal timeout As Integer, ByRef responseText As String, ByVal useAuthData As Boolean) As Integer

        Return Discoverer.GetUrlResponseText(url, accept, userAgent, timeout, responseText, useAuthData)
    End Function

    Public Shared Sub AddServiceUrl(ByVal serviceUrl As String, ByVal providerName As String, ByVal scope As String)

        Call ServiceUrlCache.AddServiceUrl(serviceUrl, providerName, scope)
    End Sub

    Public Shared Function GetServiceAuthData(ByVal serviceUrl As String) As String

        Return ServiceUrlCache.GetServiceAuthData(serviceUrl)
    End Function

    Public Shared Function GetServiceAuthScope(ByVal serviceUrl As String) As String

        Return ServiceUrlCache.GetServiceAuthScope(serviceUrl)
    End Function

    Public Shared Sub SetServiceAuthData(ByVal serviceUrl As String, ByVal authData As String, ByVal overwrite As Boolean)

        Call ServiceUrlCache.SetServiceAuthData(serviceUrl, authData, overwrite)
    End Sub

    Public Shared Sub ClearServiceAuthData(ByVal serviceUrl As String)

        Call ServiceUrlCache.ClearServiceAuthData(serviceUrl)
    End Sub

    Public Shared Function GetServiceUrls() As String()

        Return ServiceUrlCache.GetServiceUrls
    End Function

    ''' <summary>
    ''' url is passed by reference down to WebAuthRequest.SetUrlAuth, so any change made there is
    ''' visible to the caller.
    ''' </summary>
    Public Shared Function SetUrlAuth(ByRef url As String) As Boolean

        Return WebAuthRequest.SetUrlAuth(url)
    End Function

    Public Shared Function SetRequestAuth(ByVal request As System.Net.HttpWebRequest) As Boolean

        Return WebAuthRequest.SetRequestAuth(request)
    End Function
#End Region
End Class

#Region "Debug"
Friend NotInheritable Class WebAuthDebug
    ''' <summary>
    ''' BooleanSwitch with a default value of "1", meaning it is enabled unless the application
    ''' configuration sets the switch otherwise.
    ''' </summary>
    Friend Shared DebugWebAuthClient As New BooleanSwitch("DebugWebAuthClient", "Debug WebAuthClient", "1")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Conditional("DEBUG") makes the compiler drop calls to these overloads from builds without
    ''' the DEBUG symbol, so they cost nothing in release builds.
    ''' </summary>
    <System.Diagnostics.Conditional("DEBUG")> Friend Shared Sub PrintText(ByVal value As Object)

        If Not DebugWebAuthClient.Enabled Then
            Return
        End If
    End Sub

    <System.Diagnostics.Conditional("DEBUG")> Friend Shared Sub PrintText(ByVal format As String, ByVal ParamArray args() As Object)

        If Not DebugWebAuthClient.Enabled Then
            Return
        End If

        If args Is Nothing OrElse args.Length = 0 Then
            Return
        End If
    End Sub
End Class
#End Region
