Imports System.Security.Cryptography

''' <summary>
''' Activate key verification
''' </summary>
Friend NotInheritable Class ACode

    Private Sub New()
    End Sub

    ''' <summary>Verify activation code</summary>
    Friend Shared Function Verify(ByVal regCode As String, ByVal actCode As String) As Boolean
        ' Malformed keys, codes or Base64 input end in the catch blocks below, so callers only
        ' ever see True or False.
        Try
            ' Hard coded string representing the public key.
            Const publicKeyString As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            Dim hash As Byte()
            ' The registration code is hashed as ASCII, so any non-ASCII character becomes '?'
            ' before hashing.
            Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(regCode)
            Using sha As New SHA1CryptoServiceProvider
                ' Compute the hash of the data that was received from the
                ' signing client.
                hash = sha.ComputeHash(data)
            End Using

            ' Initialize the verifier with the value of the public key.
            Using csp As New RSACryptoServiceProvider()
                csp.FromXmlString(publicKeyString)

                Dim formatter As New RSAPKCS1SignatureDeformatter(csp)
                formatter.SetHashAlgorithm("SHA1")
                ' actCode must be the Base64 form of the signature; any other text raises
                ' FormatException and gives False.
                Dim key As Byte() = Convert.FromBase64String(actCode)
                Return formatter.VerifySignature(hash, key)
            End Using
        Catch ex As System.Security.Cryptography.CryptographicException
        Catch ex As ArgumentException
        Catch ex As FormatException
        End Try
        ' Reached only after one of the caught exceptions.
        Return False
    End Function

End Class
