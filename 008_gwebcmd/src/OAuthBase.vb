Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' OAuthBase Class:
''' Provides a base class to aid in OAuth method implementation
''' </summary>
Friend NotInheritable Class OAuthBase

#Region "  Private Fields  "
    ''' <summary>
    ''' Only shared members are used, so the private constructor stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' One shared generator serves every nonce, so instances created in quick succession don't
    ''' repeat the same seed.
    ''' </summary>
    Private Shared _Random As New Random()
#End Region

#Region "  Internal Methods  "

    ''' <summary>
    ''' HTML Encoding according to RFC 3986
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Friend Shared Function UrlEncode(value As String) As String
        ' Both null and empty encode to empty, so an absent token secret still yields the
        ' "consumerSecret&" key in GenerateSignature.
        If String.IsNullOrEmpty(value) Then
            Return [String].Empty
        End If
        Dim result = New StringBuilder()
        Dim valueBytes = Encoding.UTF8.GetBytes(value)
        For Each b In valueBytes
            ' Only RFC 3986 unreserved characters pass through unchanged.
            If "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~".IndexOf(ChrW(b)) <> -1 Then
                result.Append(ChrW(b))
            Else
                ' Hex digits are uppercase, as the OAuth signature base requires: a space gives
                ' "%20" and "*" gives "%2A".
                result.Append("%" & _
                              [String].Format(CultureInfo.InvariantCulture, "{0:X2}", b))
            End If
        Next
        Return result.ToString()
    End Function

    ''' <summary>
    ''' HTML Decoding according to RFC 3986
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Friend Shared Function UrlDecode(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return [String].Empty
        End If
        Dim percentIndex = value.IndexOf("%"c)
        ' A "%" in the last two positions has no full two-digit code after it, so it is left as
        ' is.
        While percentIndex >= 0 AndAlso percentIndex < value.Length - 2
            Dim partToConvert = value.Substring(percentIndex, 3)
            Dim charToReplace = CStr(Chr(Integer.Parse(partToConvert.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture)))
            ' Only this escape is replaced, and the search goes on after the decoded character,
            ' so a decoded "%" is never read again. For example, "a%3Db%3D" becomes "a=b=".
            value = value.Substring(0, percentIndex) & charToReplace & value.Substring(percentIndex + 3)
            percentIndex = value.IndexOf("%"c, percentIndex + 1)
        End While
        Return value
    End Function

    Friend Shared Function GenerateSignature(signatureBase As String, consumerSecret As String, oauth_token_secret As String) As String

        ' Both secrets are encoded before being joined, so an "&" inside a secret cannot move the
        ' key split. A missing token secret leaves a trailing "&".
        Dim hmacTextKey = UrlEncode(consumerSecret) & "&" & UrlEncode(oauth_token_secret)
        Dim hmacKeyBytes = Encoding.ASCII.GetBytes(hmacTextKey)
        Dim hashBytes() As Byte
        ' Initialize the keyed hash object.
        Using hmacsha1 = New HMACSHA1(hmacKeyBytes)
            Dim dataToDigestBytes = Encoding.ASCII.GetBytes(signatureBase)
            hashBytes = hmacsha1.ComputeHash(dataToDigestBytes)
        End Using
        ' HMAC-SHA1 produces 20 bytes, which become a 28-character Base64 string.
        Return [Convert].ToBase64String(hashBytes)
    End Function

    ''' <summary>
    ''' This function generates the base string of the oauth parameters which have to be signed
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="httpMethod"></param>
    ''' <param name="parameters"></param>
    ''' <param name="normalizedUrl"></param>
    ''' <param name="normalizedParameters"></param>
    ''' <returns></returns>
    Friend Shared Function GenerateSignatureBase(url As Uri, httpMethod As String, parameters As IEnumerable(Of KeyValuePair(Of String, String)), ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String

        ' add the query from the url
        Dim parameterString = New StringBuilder()
        ' Query text is added as it stands, without re-encoding, so it must already be
        ' percent-encoded. A bare "?" has length 1 and is skipped.
        If Not [String].IsNullOrEmpty(url.Query) AndAlso url.Query.Length > 1 Then
            parameterString.Append("&")
            parameterString.Append(url.Query.Substring(1))
        End If

        For Each kvp In parameters
            ' Parameters with empty values never enter the base string, which matches how
            ' OAuth1Parameters leaves them out.
            If Not String.IsNullOrEmpty(kvp.Value) Then
                parameterString.AppendFormat("&{0}={1}", kvp.Key, UrlEncode(kvp.Value))
            End If
        Next

        ' remove the initial '&' from the parameter list
        parameterString.Remove(0, 1)

        ' Pieces are sorted by name and then by value in byte order, so repeated names come out
        ' ordered by their encoded value. There must be at least one piece, or the Remove above
        ' fails on an empty builder.
        Dim sortedPieces = parameterString.ToString().Split("&"c)
        Array.Sort(sortedPieces, AddressOf ComparePieces)

        normalizedParameters = [String].Join("&", sortedPieces)

        ' Generate the normalized Url according to the RFC
        normalizedUrl = GetNormalizedUrl(url)

        ' Generate the signature base
        Dim signatureBase = New StringBuilder()
        ' Method, URL and parameters are each encoded again and joined with "&". An "&" inside a
        ' part therefore becomes "%26" and cannot pass for a separator.
        signatureBase.Append(httpMethod.ToUpper(CultureInfo.InvariantCulture))
        signatureBase.Append("&")
        signatureBase.Append(UrlEncode(normalizedUrl))
        signatureBase.Append("&")
        signatureBase.Append(UrlEncode(normalizedParameters))

        Return signatureBase.ToString()
    End Function

    Private Shared Function ComparePieces(x As String, y As String) As Integer
        Dim xEq = x.IndexOf("="c)
        Dim yEq = y.IndexOf("="c)
        Dim xName = If(xEq < 0, x, x.Substring(0, xEq))
        Dim yName = If(yEq < 0, y, y.Substring(0, yEq))
        Dim result = String.CompareOrdinal(xName, yName)
        If result <> 0 Then
            Return result
        End If
        Return String.CompareOrdinal(If(xEq < 0, String.Empty, x.Substring(xEq + 1)), If(yEq < 0, String.Empty, y.Substring(yEq + 1)))
    End Function

    Private Shared Function GetNormalizedUrl(url As Uri) As String
        Dim normalizedUrl As String = [String].Format(CultureInfo.InvariantCulture, "{0}://{1}", url.Scheme, url.Host)
        If Not ((url.Scheme = "http" AndAlso url.Port = 80) OrElse (url.Scheme = "https" AndAlso url.Port = 443)) Then
            normalizedUrl += ":" & url.Port.ToString("G", CultureInfo.InvariantCulture)
        End If
        normalizedUrl += url.AbsolutePath
        Return normalizedUrl
    End Function

    ''' <summary>
    ''' Generates a timestamp as required by the protocol
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GenerateTimeStamp() As String
        ' Default implementation of UNIX time of the current UTC time
        Dim ts As TimeSpan = DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0)
        ' Convert.ToInt64 rounds to the nearest second rather than truncating.
        Return [Convert].ToInt64(ts.TotalSeconds).ToString(CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Generates a nonce value as required by the protocol value
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GenerateNonce() As String
        ' Just a simple implementation of a random number between 123400 and 9999999
        Return _Random.Next(123400, 9999999).ToString(CultureInfo.InvariantCulture)
    End Function
#End Region

End Class
