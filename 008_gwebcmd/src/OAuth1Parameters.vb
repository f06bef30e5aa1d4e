''' <summary>
''' Each instance gets a new nonce and timestamp, so one instance must be created per signed
''' request.
''' </summary>
Class OAuth1Parameters

    ''' <summary>
    ''' Version and signature method are fixed to constant values here, so a caller only sets the
    ''' key, token and other fields its request needs. The nonce and timestamp come from OAuthBase
    ''' once per instance.
    ''' </summary>
    Sub New()
        Me.oauth_version = "1.0"
        Me.oauth_signature_method = "HMAC-SHA1"
        Me.oauth_nonce = OAuthBase.GenerateNonce()
        Me.oauth_timestamp = OAuthBase.GenerateTimeStamp()
    End Sub

    ''' <summary>
    ''' These properties start as Nothing, and each stays out of Parameters until it is given a
    ''' non-empty string, so one class covers requests that need different subsets of them.
    ''' </summary>
    Public Property oauth_consumer_key As String
    Public Property oauth_token As String
    Public Property oauth_verifier As String
    Public Property oauth_callback As String
    Public Property oauth_session_handle As String
    ''' <summary>
    ''' The constructor fills in timestamp and nonce. Setting either to an empty string drops it
    ''' from Parameters instead of sending a blank value.
    ''' </summary>
    Public Property oauth_timestamp As String
    Public Property oauth_nonce As String
    Public Property oauth_signature_method As String
    Public Property oauth_version As String
    Public Property xoauth_yahoo_guid As String

    ''' <summary>
    ''' Only non-empty values are listed, so unset fields are absent from both the signature base
    ''' and the request body. The order does not matter, because GenerateSignatureBase sorts the
    ''' pieces.
    ''' </summary>
    Public ReadOnly Property Parameters() As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            ' A new list is built on every read, so property changes show up on the next read,
            ' while a result taken earlier keeps the old pairs.
            Dim list As New List(Of KeyValuePair(Of String, String))()

            ' IsNullOrEmpty treats Nothing and "" alike: oauth_verifier = "" adds no pair, while
            ' "abc" adds ("oauth_verifier", "abc"). A value made only of spaces still counts as
            ' set and is listed.
            If Not String.IsNullOrEmpty(Me.oauth_consumer_key) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_consumer_key", Me.oauth_consumer_key))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_token) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_token", Me.oauth_token))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_verifier) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_verifier", Me.oauth_verifier))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_callback) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_callback", Me.oauth_callback))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_session_handle) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_session_handle", Me.oauth_session_handle))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_timestamp) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_timestamp", Me.oauth_timestamp))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_nonce) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_nonce", Me.oauth_nonce))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_signature_method) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_signature_method", Me.oauth_signature_method))
            End If
            If Not String.IsNullOrEmpty(Me.oauth_version) Then
                list.Add(New KeyValuePair(Of String, String)("oauth_version", Me.oauth_version))
            End If
            If Not String.IsNullOrEmpty(Me.xoauth_yahoo_guid) Then
                list.Add(New KeyValuePair(Of String, String)("xoauth_yahoo_guid", Me.xoauth_yahoo_guid))
            End If

            ' With only the constructor defaults and a consumer key set, the list holds at most
            ' five pairs: consumer key, timestamp, nonce, signature method and version.
            Return list
        End Get
    End Property

End Class
