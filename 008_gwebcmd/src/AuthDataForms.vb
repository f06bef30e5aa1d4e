Imports System.Net
Imports System.Runtime.Serialization
Imports System.Security

''' <summary>
''' Forms logon: the cookie that the service set after its login page. The cookie is serialized
''' only in protected form and held as a SecureString otherwise.
''' </summary>
<DataContract()> _
Friend Class AuthDataForms
    Implements IAuthData

    <DataMember()> _
    Friend Property [AuthCookieEncrypted] As String
        Get
            Return WebAuthSecurity.Protect([_AuthCookieEncrypted])
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, [_AuthCookieEncrypted])
        End Set
    End Property
    Private Property [AuthCookie] As String
        Get
            Return WebAuthSecurity.SecureStringToString([_AuthCookieEncrypted])
        End Get
        Set(value As String)
            [_AuthCookieEncrypted] = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private [_AuthCookieEncrypted] As SecureString

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The cookie travels on the request, so the URL is left unchanged.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return True
    End Function

    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        request.Headers(HttpRequestHeader.Cookie) = AuthCookie
        Return True
    End Function

    ''' <summary>
    ''' Shows the login page that the service redirected to (location, relative to the service URL
    ''' or absolute) and waits until the browser comes back to the service URL. Cancel, or no
    ''' cookie, gives False.
    ''' </summary>
    Friend Shared Function GetAuthData(ByVal serviceUrl As String, ByVal location As String, ByRef authData As IAuthData) As Boolean
        Dim browserParams As New AuthWebBrowserParameters
        browserParams.ConsentUrl = If(String.IsNullOrEmpty(location), serviceUrl, New Uri(New Uri(serviceUrl), location).ToString())
        browserParams.RedirectUrl = serviceUrl
        Dim authDialog As FormAuthWebBrowser = Nothing
        Try
            authDialog = New FormAuthWebBrowser(browserParams)
            If Not authDialog.ShowDialogSuccessful() Then
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If authDialog IsNot Nothing Then
                authDialog.Dispose()
            End If
        End Try
        If String.IsNullOrEmpty(browserParams.AuthCookie) Then
            Return False
        End If
        authData = New AuthDataForms() With {.AuthCookie = browserParams.AuthCookie}
        Return True
    End Function
End Class
