''' <summary>
''' Enumerates OAuth provider kinds, OAuth response types and OAuth versions used for authentication
''' settings.
''' </summary>
Public Enum OAuthProviderType As Integer
    Unknown
    Google
    WindowsLive
    WindowsAzureMarketplace
    Facebook
    LinkedIn
    Twitter
    Yahoo
    Common
End Enum

Public Enum OAuthResponseType As Integer
    None
    Code
    Token
End Enum

Public Enum OAuthVersion As Integer
    None
    V1
    V2
End Enum
