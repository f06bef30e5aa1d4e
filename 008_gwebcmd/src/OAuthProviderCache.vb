' Keeps one shared, case-insensitive registry of OAuth providers keyed by provider name. A
' SortedDictionary is used, so names come back in ordinal-ignore-case order. Both AddOAuthProvider
' overloads end in the same dictionary write, and lookups and listings read that same dictionary.
Imports System.Security

Friend NotInheritable Class OAuthProviderCache
    ''' <summary>
    ''' Cache of OAuth providers with the key being the provider name (case-insensitive).
    ''' </summary>
    Private Shared AuthProviderCache As New SortedDictionary(Of String, OAuthProvider)(StringComparer.OrdinalIgnoreCase)

    Private Sub New()

    End Sub

    Friend Shared Sub AddOAuthProvider(provider As OAuthProvider)
        ' Assigning by key replaces any provider already held under the same name, ignoring case,
        ' so the last one added wins; a null ProviderName makes the SortedDictionary throw.
        AuthProviderCache(provider.ProviderName) = provider
    End Sub

    Friend Shared Sub AddOAuthProvider(providerName As String, version As OAuthVersion, isUserKey As Boolean, appName As String, clientId As String, clientSecret As SecureString, redirectUrl As String, requestUrl As String, authorizationUrl As String, accessUrl As String, responseType As OAuthResponseType, domains As String())
        ' A null or empty name registers nothing, silently.
        If (Not String.IsNullOrEmpty(providerName)) Then
            Dim provider As OAuthProvider = New OAuthProvider(providerName, version, isUserKey, appName, clientId, clientSecret, redirectUrl, requestUrl, authorizationUrl, accessUrl, responseType, domains)
            OAuthProviderCache.AddOAuthProvider(provider)
        End If
    End Sub

    Friend Shared Function GetOAuthProviders() As IEnumerable(Of OAuthProvider)
        Return OAuthProviderCache.AuthProviderCache.Values
    End Function

    Friend Shared Function GetOAuthProviderNames() As String()
        ' Keys.ToArray returns a sorted snapshot copy, or an empty array when nothing is
        ' registered.
        Return OAuthProviderCache.AuthProviderCache.Keys.ToArray()
    End Function

    Friend Shared Function GetAuthProvider(providerName As String) As OAuthProvider
        Dim authProvider As OAuthProvider = Nothing
        ' Checked first because TryGetValue on a SortedDictionary throws for a null key.
        If (String.IsNullOrEmpty(providerName)) Then
            Return Nothing
        ElseIf (OAuthProviderCache.AuthProviderCache.TryGetValue(providerName, authProvider)) Then
            Return authProvider
        Else
            Return Nothing
        End If
    End Function

End Class
