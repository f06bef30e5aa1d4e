Imports System.Net
Imports System.Runtime.Serialization

''' <summary>
''' A service that needs no credentials. Tested is set once the service URL answered without them,
''' TestedRoot once its root did; ProviderName and scope keep an OAuth provider chosen for the
''' service before any token was had.
''' </summary>
<DataContract()> _
Friend Class AuthDataNone
    Implements IAuthData

    <DataMember()> _
    Friend Property [ProviderName] As String

    <DataMember()> _
    Friend scope As String

    <DataMember()> _
    Friend Property Tested As Boolean

    <DataMember()> _
    Friend Property TestedRoot As Boolean

    ''' <summary>
    ''' Nothing is added, so the URL is left unchanged.
    ''' </summary>
    Friend Function SetUrlAuth(ByRef url As String) As Boolean Implements IAuthData.SetUrlAuth
        Return True
    End Function

    ''' <summary>
    ''' Nothing is added, so the request goes as it is.
    ''' </summary>
    Friend Function SetRequestAuth(ByVal request As HttpWebRequest) As Boolean Implements IAuthData.SetRequestAuth
        Return True
    End Function
End Class
