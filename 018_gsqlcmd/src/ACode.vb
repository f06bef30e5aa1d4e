''' <summary>
''' Checks an activation code against a registration code. The registration code's ASCII bytes are
''' hashed with SHA-1, and the activation code, decoded from Base64, must be a PKCS#1 RSA signature
''' of that hash under the embedded public key. Any parsing or cryptographic failure yields False.
''' </summary>
Friend NotInheritable Class ACode

	Private Sub New()
	End Sub

	Friend Shared Function Verify(ByVal regCode As String, ByVal actCode As String) As Boolean
		Const modulus As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
		Try
			Dim responseData As Byte() = System.Text.Encoding.ASCII.GetBytes(regCode)
			Dim result() As Byte
			Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
			Try
				result = sha.ComputeHash(responseData)
			Finally
				sha.Dispose()
			End Try
			Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider
			Try
				rsa.FromXmlString(modulus)
				Dim rsaFmt As New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(rsa)
				rsaFmt.SetHashAlgorithm("SHA1")
				' Malformed Base64 raises FormatException and a null code raises
				' ArgumentNullException; both are caught below and end in False.
				Dim signa() As Byte = System.Convert.FromBase64String(actCode)
				Return rsaFmt.VerifySignature(result, signa)
			Finally
				rsa.Dispose()
			End Try
		Catch ex As System.Security.Cryptography.CryptographicException
		Catch ex As System.ArgumentException
		Catch ex As System.FormatException
		End Try
		Return False
	End Function

End Class
