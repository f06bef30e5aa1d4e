Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Configuration of one OAuth provider. HasChanges records edits through the setters and is not
''' serialized. Deserialization also runs these setters.
''' </summary>
<DataContract()> _
Public Class OAuthProvider
    ''' <summary>
    ''' Holds one OAuth provider's settings as data-contract members and works out ProviderType from
    ''' the URLs as they are assigned. The client secret is kept in two slots, one for user keys and
    ''' one for other keys, and IsUserKey picks which one is used. Each slot is a SecureString
    ''' paired with an encrypted string. Setting ClientSecret encrypts the secret into the matching
    ''' encrypted property, and that property's setter decrypts it straight back. Callers must
    ''' therefore set IsUserKey before the secret.
    ''' </summary>
    Public Sub New()
        HasChanges = False
    End Sub

    Public Sub New(ByVal providerName As String, ByVal version As OAuthVersion, ByVal isUserKey As Boolean, ByVal appName As String, ByVal clientId As String, ByVal clientSecret As SecureString, ByVal redirectUrl As String, ByVal requestUrl As String, ByVal authorizationUrl As String, ByVal accessUrl As String, ByVal responseType As OAuthResponseType, ByVal domains As String())
        HasChanges = False
        ' Set first, so that the ClientSecret assignment below fills the matching slot and picks
        ' Protect or Encrypt.
        Me.IsUserKey = isUserKey
        Me.ProviderName = providerName
        Me.Version = version
        Me.AppName = appName
        Me.ClientId = clientId
        ' This assignment runs EncryptClientSecret and then the encrypted setter, which decrypts
        ' again, so both slot fields change before the next line.
        Me.ClientSecret = clientSecret
        Me.RedirectUrl = redirectUrl
        Me.RequestUrl = requestUrl
        Me.AuthorizationUrl = authorizationUrl
        ' Runs after AuthorizationUrl, so its own match only applies when the authorization URL
        ' left the type at Unknown.
        Me.AccessUrl = accessUrl
        Me.ResponseType = responseType
        Me.Domains = domains
        ' The setters above set HasChanges, so it is cleared last. A freshly built provider counts
        ' as unchanged.
        Me.HasChanges = False
    End Sub

    ''' <summary>
    ''' Only AppName, ClientId, RedirectUrl, the secret and encrypted setters and
    ''' UserClientSecretDecrypted set this flag. ProviderName, Version, the request, authorization
    ''' and access URLs, ResponseType, Domains and IsUserKey leave it unchanged.
    ''' </summary>
    Public Property HasChanges As Boolean

    <DataMember()> _
    Public Property ProviderName As String
        Get
            Return _ProviderName
        End Get
        Private Set(value As String)
            _ProviderName = value
        End Set
    End Property
    Private _ProviderName As String

    <DataMember()> _
    Public Property Version As OAuthVersion
        Get
            Return _Version
        End Get
        Private Set(value As OAuthVersion)
            _Version = value
        End Set
    End Property
    Private _Version As OAuthVersion

    <DataMember()> _
    Public Property AppName As String
        Get
            Return _AppName
        End Get
        Private Set(value As String)
            _AppName = value
            HasChanges = True
        End Set
    End Property
    Private _AppName As String

    <DataMember()> _
    Public Property ClientId As String
        Get
            Return _ClientId
        End Get
        Set(value As String)
            ' String.Equals treats two Nothing values as equal, so reassigning Nothing or the same
            ' text leaves HasChanges untouched.
            If String.Equals(_ClientId, value) Then
                Return
            End If
            _ClientId = value
            HasChanges = True
        End Set
    End Property
    Private _ClientId As String

    ''' <summary>
    ''' Assigning the same text does nothing. Otherwise the text is decrypted into the SecureString,
    ''' and the text is cleared if that fails. Which SecureString is filled depends on IsUserKey at
    ''' that moment.
    ''' </summary>
    <DataMember()> _
    Public Property ClientSecretEncrypted As String
        Get
            Return _ClientSecretEncrypted
        End Get
        Set(value As String)
            ' With no Order given, data-contract members are read alphabetically. This member is
            ' therefore read before IsUserKey, while IsUserKey still holds its default of False.
            If String.Equals(_ClientSecretEncrypted, value) Then
                Return
            End If
            _ClientSecretEncrypted = value
            ' DecryptClientSecret works on the slot chosen by IsUserKey, not on this property. If
            ' IsUserKey is True and the user slot fails to decrypt, this newly assigned text is
            ' cleared even though it was never decrypted.
            If Not DecryptClientSecret() Then
                _ClientSecretEncrypted = Nothing
            End If
            ' Set even when decryption failed and the text was cleared.
            HasChanges = True
        End Set
    End Property
    <DataMember()> _
    Public Property UserClientSecretEncrypted As String
        Get
            Return _UserClientSecretEncrypted
        End Get
        Set(value As String)
            If String.Equals(_UserClientSecretEncrypted, value) Then
                Return
            End If
            _UserClientSecretEncrypted = value
            If Not DecryptClientSecret() Then
                _UserClientSecretEncrypted = Nothing
            End If
            HasChanges = True
        End Set
    End Property
    Private _ClientSecretEncrypted As String
    Private _UserClientSecretEncrypted As String

    ''' <summary>
    ''' IsUserKey selects between two separate secrets. Setting a secret re-encrypts it: user keys
    ''' with Protect, others with Encrypt. The encrypted setters then decrypt it back, so the
    ''' SecureString is replaced by the decrypted copy.
    ''' </summary>
    Friend Property ClientSecret As SecureString
        Get
            ' The same IsUserKey test is used by the setter, EncryptClientSecret and
            ' DecryptClientSecret, so all four always touch the same slot.
            If IsUserKey Then
                Return _UserClientSecret
            Else
                Return _ClientSecret
            End If
        End Get
        Private Set(value As SecureString)
            If IsUserKey Then
                _UserClientSecret = value
            Else
                _ClientSecret = value
            End If
            ' If the new encrypted text equals the stored text, the encrypted setter returns
            ' early. No decryption follows, and the slot keeps the SecureString assigned above.
            EncryptClientSecret()
            HasChanges = True
        End Set
    End Property
    Public Property UserClientSecretDecrypted() As String
        Get
            ' Reads the user slot directly, whatever IsUserKey currently says.
            Return WebAuthSecurity.SecureStringToString(_UserClientSecret)
        End Get
        Set(value As String)
            ' Switches to the user key first, so ClientSecret stores and returns this value.
            IsUserKey = True
            ClientSecret = WebAuthSecurity.StringToSecureString(value)
            ' Redundant with the ClientSecret setter, which already set the flag.
            HasChanges = True
        End Set
    End Property
    Private _ClientSecret As SecureString
    Private _UserClientSecret As SecureString

    <DataMember()> _
    Public Property RedirectUrl As String
        Get
            Return _RedirectUrl
        End Get
        Set(value As String)
            ' Unlike ClientId, there is no equality check, so assigning the same URL still marks
            ' the provider changed.
            _RedirectUrl = value
            HasChanges = True
        End Set
    End Property
    Private _RedirectUrl As String

    <DataMember()> _
    Public Property RequestUrl As String
        Get
            Return _RequestUrl
        End Get
        Private Set(value As String)
            _RequestUrl = value
            ' The request URL identifies Yahoo only while the type is still Unknown.
            If ProviderType = OAuthProviderType.Unknown _
                AndAlso Not String.IsNullOrEmpty(value) Then
                ' This is a case-insensitive prefix match, so a URL with a query string after this
                ' prefix still counts.
                If value.StartsWith("https://api.login.yahoo.com/oauth/v2/get_token", StringComparison.OrdinalIgnoreCase) Then
                    ProviderType = OAuthProviderType.Yahoo
                End If
            End If
        End Set
    End Property
    Private _RequestUrl As String

    <DataMember()> _
    Public Property AuthorizationUrl As String
        Get
            Return _AuthorizationUrl
        End Get
        Private Set(value As String)
            ' This setter always overwrites ProviderType, while RequestUrl and AccessUrl only fill
            ' in Unknown. So it must be assigned before them, as the constructor does.
            _AuthorizationUrl = value
            ' Nothing and empty text both reset the type to Unknown, whatever the other URL
            ' setters set earlier.
            If String.IsNullOrEmpty(value) Then
                ProviderType = OAuthProviderType.Unknown
            ElseIf value.StartsWith("https://accounts.google.com/o/oauth2/auth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Google
            ElseIf value.StartsWith("https://login.live.com/oauth20_authorize.srf", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.WindowsLive
            ElseIf value.StartsWith("https://datamarket.azure.com/embedded/consent", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.WindowsAzureMarketplace
            ElseIf value.StartsWith("http://www.facebook.com/dialog/oauth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Facebook
            ElseIf value.StartsWith("https://www.linkedin.com/uas/oauth/authorize", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.LinkedIn
            ElseIf value.StartsWith("https://api.twitter.com/oauth/authorize", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Twitter
            ElseIf value.StartsWith("https://api.login.yahoo.com/oauth/v2/request_auth", StringComparison.OrdinalIgnoreCase) Then
                ProviderType = OAuthProviderType.Yahoo
            Else
                ProviderType = OAuthProviderType.Unknown
            End If
        End Set
    End Property
    Private _AuthorizationUrl As String

    <DataMember()> _
    Public Property AccessUrl As String
        Get
            Return _AccessUrl
        End Get
        Private Set(value As String)
            _AccessUrl = value
            ' This check only fills in Unknown; a type already set by another URL is never
            ' replaced here.
            If ProviderType = OAuthProviderType.Unknown _
                AndAlso Not String.IsNullOrEmpty(value) Then
                If value.StartsWith("https://datamarket.accesscontrol.windows.net/v2/OAuth2-13", StringComparison.OrdinalIgnoreCase) Then
                    ProviderType = OAuthProviderType.WindowsAzureMarketplace
                End If
            End If
        End Set
    End Property
    Private _AccessUrl As String

    <DataMember()> _
    Public Property ResponseType As OAuthResponseType
        Get
            Return _ResponseType
        End Get
        Private Set(value As OAuthResponseType)
            _ResponseType = value
        End Set
    End Property
    Private _ResponseType As OAuthResponseType

    Public Property ProviderType As OAuthProviderType
        Get
            Return _ProviderType
        End Get
        Private Set(value As OAuthProviderType)
            _ProviderType = value
        End Set
    End Property
    Private _ProviderType As OAuthProviderType

    Public ReadOnly Property IsScopeSupported As Boolean
        Get
            ' Only OAuth 2 providers take a scope.
            Return (Version = OAuthVersion.V2)
        End Get
    End Property


    <DataMember()> _
    Public Property Domains As String()
        Get
            Return _Domains
        End Get
        Set(value As String())
            ' Stores the caller's array reference without setting HasChanges, so later edits to
            ' the array are not tracked.
            _Domains = value
        End Set
    End Property
    Private _Domains As String()

    ''' <summary>
    ''' Changing this value moves no secret between slots. It only changes which slot ClientSecret
    ''' and the encryption helpers use from then on.
    ''' </summary>
    <DataMember()> _
    Public Property IsUserKey As Boolean = False

    Private Sub EncryptClientSecret()
        If IsUserKey Then
            ' Writes through the public setters on purpose, so the text is decrypted again and
            ' HasChanges is set.
            UserClientSecretEncrypted = WebAuthSecurity.Protect(_UserClientSecret)
        Else
            ClientSecretEncrypted = WebAuthSecurity.Encrypt(_ClientSecret)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the selected encrypted text can't be turned back into a secret.
    ''' </summary>
    Private Function DecryptClientSecret() As Boolean
        If IsUserKey Then
            ' Unprotect is given the user field to fill, and the result only says whether the text
            ' could be read back. Nothing, or unreadable text, gives False.
            If WebAuthSecurity.Unprotect(UserClientSecretEncrypted, _UserClientSecret) Then
                Return True
            End If
        ElseIf WebAuthSecurity.Decrypt(ClientSecretEncrypted, _ClientSecret) Then
            Return True
        End If
        Return False
    End Function
End Class
