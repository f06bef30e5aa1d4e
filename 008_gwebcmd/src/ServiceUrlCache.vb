''' <summary>
''' Maps service URLs to authentication data in one shared dictionary. Most members first normalise
''' the URL through UrlUtils.GetServiceUrl, so variants of one service share an entry. AddServiceUrl
''' seeds entries as untested AuthDataNone records holding a provider name and scope.
''' SetServiceAuthData later replaces them with data deserialised from JSON, and unless forced it
''' only overwrites an untested AuthDataNone. GetAuthData and SetAuthData use the key exactly as
''' given, so callers must pass an already normalised service URL.
''' </summary>
Friend NotInheritable Class ServiceUrlCache
    ''' <summary>
    ''' Cache of ServiceUrl to AuthData.
    ''' </summary>
    Private Shared ServiceUrlsAuthData As New Dictionary(Of String, IAuthData)()
    ''' <summary>
    ''' IWebAuthSerializer used to save/restore service URL auth data.
    ''' </summary>
    Private Shared Serializer As IWebAuthSerializer = New WebAuthSerializerJson()

    Private Sub New()

    End Sub

    Friend Shared Function GetServiceUrls() As String()
        Return ServiceUrlsAuthData.Keys.ToArray()
    End Function

    Friend Shared Function FindServiceUrl(url As String, ByRef serviceUrl As String) As Boolean
        url = UrlUtils.GetServiceUrl(url)
        If (ServiceUrlsAuthData.ContainsKey(url)) Then
            serviceUrl = url
            Return True
        End If

        For Each entry In ServiceUrlsAuthData.Keys
            serviceUrl = entry
            If (url.StartsWith(serviceUrl, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        Next

        ' Reset because the loop leaves the last key it tried in serviceUrl.
        serviceUrl = Nothing
        Return False
    End Function

    Friend Shared Sub AddServiceUrl(serviceUrl As String, providerName As String, scope As String)
        If (Not String.IsNullOrEmpty(serviceUrl)) Then
            serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

            '************************************************************************
            'Check whether an equal ServiceUrl has already been added to the cache
            '************************************************************************
            Dim authData As IAuthData = Nothing
            If (Not ServiceUrlsAuthData.TryGetValue(serviceUrl, authData)) Then
                ' New entries start with Tested = False, which lets SetServiceAuthData replace
                ' them later without overwrite.
                ServiceUrlsAuthData.Add(serviceUrl, New AuthDataNone With {.ProviderName = providerName, .scope = scope, .Tested = False})
            Else
                ' An existing entry is replaced by a fresh untested AuthDataNone only when its
                ' provider or scope differs; identical values keep the stored data.
                If (TypeOf authData Is AuthDataNone) Then
                    Dim authDataNone As AuthDataNone = DirectCast(authData, AuthDataNone)
                    If (Not String.Equals(authDataNone.ProviderName, providerName) OrElse Not String.Equals(authDataNone.scope, scope)) Then
                        ServiceUrlsAuthData(serviceUrl) = New AuthDataNone With {.ProviderName = providerName, .scope = scope, .Tested = False}
                    End If
                ElseIf (TypeOf authData Is AuthDataOAuth1) Then
                    ' OAuth1 data is compared by provider name alone; scope is not checked.
                    If (Not String.Equals(DirectCast(authData, AuthDataOAuth1).ProviderName, providerName)) Then
                        ServiceUrlsAuthData(serviceUrl) = New AuthDataNone With {.ProviderName = providerName, .scope = scope, .Tested = False}
                    End If
                ElseIf (TypeOf authData Is AuthDataOAuth2) Then
                    Dim authDataOAuth2 As AuthDataOAuth2 = DirectCast(authData, AuthDataOAuth2)
                    If (Not String.Equals(authDataOAuth2.ProviderName, providerName) OrElse Not String.Equals(authDataOAuth2.scope, scope)) Then
                        ServiceUrlsAuthData(serviceUrl) = New AuthDataNone With {.ProviderName = providerName, .scope = scope, .Tested = False}
                    End If
                Else
                    ' Other auth types are replaced only when a provider name is given.
                    If (Not String.IsNullOrEmpty(providerName)) Then
                        ServiceUrlsAuthData(serviceUrl) = New AuthDataNone With {.ProviderName = providerName, .scope = scope, .Tested = False}
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gets Scope saved for a given service URL.
    ''' </summary>
    ''' <param name="serviceUrl">The service URL to lookup.</param>
    ''' <returns>The Scope data.</returns>
    Friend Shared Function GetServiceAuthScope(serviceUrl As String) As String
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return Nothing
        End If

        serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

        Dim authData As IAuthData = Nothing
        If (ServiceUrlsAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing) Then
            ' Only OAuth2 and AuthDataNone entries carry a scope; any other type yields Nothing.
            If (TypeOf authData Is AuthDataOAuth2) Then
                Return DirectCast(authData, AuthDataOAuth2).scope
            ElseIf (TypeOf authData Is AuthDataNone) Then
                Return DirectCast(authData, AuthDataNone).scope
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets auth data saved for a given service URL.
    ''' </summary>
    ''' <param name="serviceUrl">The service URL to lookup.</param>
    ''' <returns>The auth data.</returns>
    Friend Shared Function GetServiceAuthData(serviceUrl As String) As String
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return Nothing
        End If

        serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

        Dim authData As IAuthData = Nothing
        If (ServiceUrlsAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing) Then
            ' The stored object is returned serialised through the JSON serializer, not as an
            ' IAuthData.
            Return Serializer.WriteObject(authData)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets auth data for a given service URL.
    ''' </summary>
    ''' <param name="serviceUrl">The service URL to store.</param>
    ''' <param name="authData">The auth data.</param>
    ''' <param name="overwrite">Whether to overwrite existing auth data.</param>
    Friend Shared Sub SetServiceAuthData(serviceUrl As String, authData As String, overwrite As Boolean)
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return
        End If

        serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

        ' Empty auth data removes the entry only when overwrite is set; otherwise the call changes
        ' nothing.
        If (String.IsNullOrEmpty(authData)) Then
            If (overwrite) Then
                ServiceUrlCache.ClearServiceAuthData(serviceUrl)
            End If
        Else
            Dim authDataVal As IAuthData = Nothing
            ' Without overwrite, stored data is replaced only when the key is missing, the value
            ' is Nothing, or it is an AuthDataNone whose Tested flag is still False; tested or
            ' OAuth entries are kept.
            If overwrite OrElse Not ServiceUrlsAuthData.TryGetValue(serviceUrl, authDataVal) OrElse _
                (authDataVal Is Nothing) OrElse (TypeOf authDataVal Is AuthDataNone AndAlso Not DirectCast(authDataVal, AuthDataNone).Tested) Then
                authDataVal = Serializer.ReadObject(authData)
                ServiceUrlsAuthData(serviceUrl) = authDataVal
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes auth data saved for a given service URL.
    ''' </summary>
    ''' <param name="serviceUrl">The service name to remove.</param>
    Friend Shared Sub ClearServiceAuthData(serviceUrl As String)
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return
        End If

        serviceUrl = UrlUtils.GetServiceUrl(serviceUrl)

        ' Removing a missing key just returns False, with no error.
        ServiceUrlsAuthData.Remove(serviceUrl)
    End Sub

    Friend Shared Function GetAuthData(serviceUrl As String, ByRef authData As IAuthData) As Boolean
        ' The key is not normalised here, and a stored Nothing counts as not found.
        If (Not String.IsNullOrEmpty(serviceUrl) AndAlso ServiceUrlsAuthData.TryGetValue(serviceUrl, authData) AndAlso authData IsNot Nothing) Then
            Return True
        End If

        Return False
    End Function

    Friend Shared Sub SetAuthData(serviceUrl As String, auth As IAuthData)
        ' The key is not normalised and a Nothing value is stored as is, which GetAuthData then
        ' reports as absent.
        ServiceUrlsAuthData(serviceUrl) = auth
    End Sub

End Class
