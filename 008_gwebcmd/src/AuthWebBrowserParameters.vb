''' <summary>
''' Groups the consent and redirect URLs, the auth URI, a cookie string and a title into one object
''' with settable properties.
''' </summary>
Public Class AuthWebBrowserParameters
    Public Property ConsentUrl As String
    Public Property RedirectUrl As String
    Public Property AuthUri As Uri
    Public Property AuthCookie As String
    Public Property Title As String
End Class
