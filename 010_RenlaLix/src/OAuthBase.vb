Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Provides a predefined set of algorithms that are supported officially by the protocol
''' </summary>
Friend NotInheritable Class OAuthBase

    ''' <summary>
    ''' Only shared members are used, and the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
        'Cannot instantiate this class.
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Provides a predefined value for unreserved characters
    ''' </summary>
    Private Const UnreservedChars As String = _
            "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789-_.~"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Provides a predefined random number generator
    ''' </summary>
    Private Shared _Random As New Random()

    ''' <summary>
    ''' Provides a URI string-encoder based on the unreserved characters provided in the
    ''' RFC 3986 (OAuth 1.0a protocol)
    ''' </summary>
    Friend Shared Function UrlEncode(value As String) As String
        ' Initializes internal variables and properties
        If String.IsNullOrEmpty(value) Then
            ' Null and empty both encode to an empty string, so callers never get Nothing back.
            Return String.Empty
        End If

        Dim result As New StringBuilder()

        ' Checks every UTF-8 byte of the specified string and take action based on it
        For Each symbol As Byte In Encoding.UTF8.GetBytes(value)
            ' Characters in UnreservedChars pass through unchanged. Every other byte becomes
            ' "%" plus its code in uppercase hex, so a space gives "%20" and "/" gives
            ' "%2F".
            If UnreservedChars.IndexOf(ChrW(symbol)) <> -1 Then
                ' The character is an unreserved character, no encoding is needed.
                result.Append(ChrW(symbol))
            Else
                ' The byte is part of a normal character, it will be encoded as its hexadecimal code
                result.Append("%" + [String].Format(CultureInfo.InvariantCulture, "{0:X2}", _
                                                     symbol))
            End If
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Provides a URI string-decoder based on the unreserved characters provided in the
    ''' RFC 3986 (OAuth 1.0a protocol)
    ''' </summary>
    Friend Shared Function UrlDecode(value As String) As String
        ' Initializes internal variables and properties
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        ' Each pass decodes the first remaining "%XX" and replaces every occurrence of that same
        ' sequence, so "a%20b%20c" becomes "a b c" in one pass.
        Dim characterPosition As Integer = value.IndexOf("%"c)

        ' The loop stops at the first "%" that lacks two characters after it, so a trailing "%" or
        ' "%A" is left as it is.
        While characterPosition >= 0 AndAlso characterPosition < value.Length - 2
            Dim characterCode As String = value.Substring(characterPosition, 3)
            Dim decodedCharacter As String = _
                    CStr(Chr(Int32.Parse(characterCode.Substring(1), _
                                         NumberStyles.HexNumber, CultureInfo.InvariantCulture)))

            ' Replaces the existing value for the new one
            value = value.Replace(characterCode, decodedCharacter)

            ' Prepares for the next iteration
            characterPosition = value.IndexOf("%"c)
        End While

        Return value
    End Function

    ''' <summary>
    ''' Generates a signature based on the specified base string and consumer secret
    ''' </summary>
    Friend Shared Function GenerateSignature(url As Uri, httpMethod As String,
            consumerSecret As String, oauth_token_secret As String,
            parameters As IEnumerable(Of KeyValuePair(Of String, String)), _
            ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String

        ' This call fills normalizedUrl and normalizedParameters, which return to the caller
        ' through ByRef.
        Dim signatureBase As String = GenerateSignatureBase(url, httpMethod,
                parameters, normalizedUrl, normalizedParameters)

        ' Generates the signature with the appropriate key
        Using hmacsha1 As New HMACSHA1()
            ' The key is the encoded consumer secret, then "&", then the encoded token secret.
            ' With no token secret the "&" stays, so secret "abc" gives the key "abc&".
            hmacsha1.Key = Encoding.ASCII.GetBytes(
                            [String].Format(CultureInfo.InvariantCulture, "{0}&{1}",
                                            UrlEncode(consumerSecret),
                                            If(String.IsNullOrEmpty(oauth_token_secret), "",
                                               UrlEncode(oauth_token_secret))))

            Dim dataBuffer As Byte() = Encoding.ASCII.GetBytes(signatureBase)
            ' HMAC-SHA1 yields 20 bytes, so the Base64 signature is always 28 characters.
            Dim hashBytes As Byte() = hmacsha1.ComputeHash(dataBuffer)
            Return Convert.ToBase64String(hashBytes)
        End Using
    End Function

    ''' <summary>
    ''' Generates a signature base with the given HTTP method, URI and parameters
    ''' </summary>
    Private Shared Function GenerateSignatureBase(url As Uri, httpMethod As String,
            parameters As IEnumerable(Of KeyValuePair(Of String, String)), _
            ByRef normalizedUrl As String, ByRef normalizedParameters As String) As String

        ' Adds all the parameters into a new array
        Dim result As New StringBuilder

        ' Parameters from the URL query enter the signature as written in the URL, without further
        ' encoding. A bare "?" adds nothing.
        If Not String.IsNullOrEmpty(url.Query) AndAlso _
            url.Query.Length > 1 Then

            result.Append("&")
            result.Append(url.Query.Substring(1))
        End If

        For Each parameter As KeyValuePair(Of String, String) In parameters
            ' Parameters with empty values are dropped, except oauth_token, which is kept as
            ' "oauth_token=" even when empty.
            If Not String.IsNullOrEmpty(parameter.Value) OrElse _
                String.Equals(parameter.Key, "oauth_token", StringComparison.OrdinalIgnoreCase) Then
                result.AppendFormat("&{0}={1}", parameter.Key, UrlEncode(parameter.Value))
            End If
        Next
        ' Every entry was written with a leading "&", and this drops the first one.
        result.Remove(0, 1)

        ' Sorts the parameters by name and then by value in byte order, as the protocol
        ' requires: the server signs them in that order.
        Dim unsortedParameters() As String = result.ToString().Split("&"c)
        Array.Sort(unsortedParameters, AddressOf CompareParameters)

        normalizedParameters = [String].Join("&", unsortedParameters)

        ' Generates the base string as stated in the protocol
        ' This value is used to generate the authentication signature later
        normalizedUrl = GetNormalizedUrl(url)
        Dim signatureBase As New StringBuilder()
        ' The base string is METHOD&url&params, with url and params each encoded again. The "&"
        ' and "=" inside the parameters therefore become "%26" and "%3D".
        signatureBase.AppendFormat("{0}&", httpMethod.ToUpper(CultureInfo.InvariantCulture))
        signatureBase.AppendFormat("{0}&", UrlEncode(normalizedUrl))
        signatureBase.AppendFormat("{0}", UrlEncode(normalizedParameters))

        Return signatureBase.ToString()
    End Function

    Private Shared Function CompareParameters(x As String, y As String) As Integer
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

    ''' <summary>
    ''' Normalizes the URL according to the RFC 3986 protocol (OAuth 1.0a)
    ''' </summary>
    Private Shared Function GetNormalizedUrl(url As Uri) As String
        ' Query and fragment are left out here; the query enters through GenerateSignatureBase
        ' instead.
        Dim normalizedUrl As String = [String].Format(CultureInfo.InvariantCulture, _
                                                      "{0}://{1}", url.Scheme, url.Host)

        ' Gets the appropriate string depending the port used
        If (url.Scheme <> "http" OrElse url.Port <> 80) AndAlso _
            (url.Scheme <> "https" OrElse url.Port <> 443) Then
            normalizedUrl += ":" & url.Port.ToString("G", CultureInfo.InvariantCulture)
        End If

        normalizedUrl += url.AbsolutePath

        Return normalizedUrl
    End Function

    ''' <summary>
    ''' Generates a time-stamp in seconds since 1970-01-01 based on the UTC value
    ''' </summary>
    Friend Shared Function GenerateTimeStamp() As String
        ' This is whole seconds since the Unix epoch in UTC. Convert.ToInt64 rounds the fractional
        ' part to the nearest second.
        Return Convert.ToInt64((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, _
                                                               0)).TotalSeconds _
                                                               ).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Generates a random alphanumeric string (nonce) with numeric values
    ''' </summary>
    Friend Shared Function GenerateNonce() As String
        ' Generates a random number and then casts it to a string
        Return _Random.[Next](123400, 9999999).ToString(CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
