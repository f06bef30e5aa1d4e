' Holds an OAuth 2 token reply as a data contract, with valid_to kept outside serialization.
Imports System.Runtime.Serialization
Imports System.Security

<DataContractAttribute()>
Friend Class OAuthToken
    <DataMemberAttribute()> _
    Friend Property access_token As String
    <DataMemberAttribute()> _
    Friend Property token_type As String
    <DataMemberAttribute()> _
    Friend Property expires_in As String
    ''' <summary>
    ''' Alias for expires_in, so a reply that uses either name fills the same value.
    ''' </summary>
    <DataMemberAttribute()> _
    Friend Property expires As String
        Get
            Return expires_in
        End Get
        Set(value As String)
            expires_in = value
        End Set
    End Property
    <DataMemberAttribute()> _
    Friend Property refresh_token As String
    <DataMemberAttribute()> _
    Friend Property scope As String
    Friend Property valid_to As Date
End Class
