' Holds a user name and password for servers that use HTTP or Windows authentication and attaches
' them to requests as a NetworkCredential. GetAuthData prompts up to three times and checks each
' entry with a test request. It creates the object only for credentials the server accepted. The
' password sits in a SecureString and reaches the serialized form only through Protect/Unprotect.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Security
Imports System.Security.Cryptography

<DataContract()> _
Friend Class AuthDataWindows
    Implements IAuthData

    <DataMember()> _
    Friend Property [UserName] As String
    <DataMember()> _
    Friend Property [PasswordEncrypted] As String
        Get
            Return WebAuthSecurity.Protect([_PasswordEncrypted])
        End Get
        Set(value As String)
            WebAuthSecurity.Unprotect(value, [_PasswordEncrypted])
        End Set
    End Property
    Private Property [Password] As String
        Get
            Return WebAuthSecurity.SecureStringToString([_PasswordEncrypted])
        End Get
        Set(value As String)
            [_PasswordEncrypted] = WebAuthSecurity.StringToSecureString(value)
        End Set
    End Property
    Private [_PasswordEncrypted] As SecureString

    ''' <summary>
    ''' Not a data member; it is built on the first SetRequestAuth call and rebuilt after
    ''' deserialization.
    ''' </summary>
    Private [Credential] As NetworkCredential


    Private Sub New()
    End Sub

    ''' <summary>
    ''' Credentials travel in the request, so the URL is left unchanged.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return True
    End Function

    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        If Credential Is Nothing Then
            Credential = New NetworkCredential(UserName, Password)
        End If
        request.Credentials = CredentialCache.DefaultCredentials
        request.Credentials = Credential
        Return True
    End Function

    ''' <summary>
    ''' The prompt shows the scheme and host, a "/", a line break, then the path. Cancel ends at
    ''' once. A rejected entry re-prompts until three tries are used. Network errors other than HTTP
    ''' status errors propagate from TestCredentials.
    ''' </summary>
    Friend Shared Function GetAuthData(ByVal url As String, ByRef authData As IAuthData) As Boolean
        Dim userName = String.Empty
        Dim password = String.Empty
        Dim uri = New Uri(url)
        Dim server = uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped) & "/" & vbCrLf & _
             uri.GetComponents(UriComponents.Path, UriFormat.Unescaped)

        For index = 3 To 1 Step -1
            Dim result = CredentialsUI.PromptForPassword(server, userName, password)
            If result = MsgBoxResult.Cancel Then
                Return False
            End If
            If TestCredentials(url, userName, password) Then
                authData = New AuthDataWindows() With {.UserName = userName, .Password = password}
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function TestCredentials(ByVal url As String, ByVal userName As String, ByVal password As String) As Boolean
        Return TestCredentials(url, userName, password, "HEAD")
    End Function

    ''' <summary>
    ''' Redirects are not followed, so 302 Found counts as accepted. 405 and 501 mean the server
    ''' refused the method, not the credentials. A 404 to HEAD is retried once with GET. Any other
    ''' status returns False, and non-protocol WebExceptions are rethrown.
    ''' </summary>
    Private Shared Function TestCredentials(ByVal url As String, ByVal userName As String, ByVal password As String, ByVal method As String) As Boolean
        Dim req As HttpWebRequest = WebRequest.Create(url)
        req.Method = method
        req.AllowAutoRedirect = False
        req.Credentials = CredentialCache.DefaultCredentials
        req.Credentials = New NetworkCredential(userName, password)
        Dim resp As HttpWebResponse
        Try
            resp = DirectCast(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            If ex.Status = WebExceptionStatus.ProtocolError Then
                resp = DirectCast(ex.Response, HttpWebResponse)
            Else
                Throw
            End If
        End Try
        Dim status = resp.StatusCode
        resp.Close()
        Select Case status
            Case HttpStatusCode.OK, HttpStatusCode.Found, HttpStatusCode.MethodNotAllowed, HttpStatusCode.NotImplemented
                Return True
            Case HttpStatusCode.Unauthorized
                Return False
            Case HttpStatusCode.NotFound
                If String.Equals(method, "HEAD", StringComparison.Ordinal) Then
                    Return TestCredentials(url, userName, password, "GET")
                Else
                    Return False
                End If
        End Select
        Return False
    End Function
End Class
