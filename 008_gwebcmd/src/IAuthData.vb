''' <summary>
''' Applies stored credentials to a web request or to a URL.
''' </summary>
Friend Interface IAuthData

    Function SetRequestAuth(ByVal request As System.Net.HttpWebRequest) As Boolean

    Function SetUrlAuth(ByRef url As String) As Boolean

End Interface
