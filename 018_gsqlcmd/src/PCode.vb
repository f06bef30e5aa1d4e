''' <summary>
''' Product Code data and conversion.
''' </summary>
Friend Class PCode

	''' <summary>
	''' These are set once by the constructor through ParseCode; only _Key1 is exposed, as Key,
	''' while _Key2 and _CRC serve the checks.
	''' </summary>
	Private _Product As Byte
	Private _Key1, _Key2 As UInt32
	Private _CRC As Byte
	Private _IsCrcOk As Boolean

	Friend Sub New(ByVal value As String)
		_IsCrcOk = ParseCode(value)
	End Sub

	Friend ReadOnly Property IsCrcOk() As Boolean
		Get
			Return _IsCrcOk
		End Get
	End Property
	Friend ReadOnly Property Product() As Byte
		Get
			Return _Product
		End Get
	End Property
	Friend ReadOnly Property Key() As UInt32
		Get
			Return _Key1
		End Get
	End Property

	''' <summary>
	''' With dashes removed, the code must be 18 characters: 2 for the product, 7 and 7 for the two
	''' keys, and 2 for a checksum that must equal CalcCRC of the rest.
	''' </summary>
	Private Function ParseCode(ByVal code As String) As Boolean
		If String.IsNullOrEmpty(Trim(code)) Then Return False
		code = code.Replace("-", "")
		If code.Length <> 18 Then Return False
		Try
			_Product = CByte(Base32ToDec(code.Substring(0, 2)))
			_Key1 = Base32ToDec(code.Substring(2, 7))
			_Key2 = Base32ToDec(code.Substring(9, 7))
			_CRC = CByte(Base32ToDec(code.Substring(16, 2)))
			Return _CRC = CalcCRC(code)
		Catch ex As ArgumentException
		Catch ex As OverflowException
		Catch ex As NullReferenceException
		End Try
		Return False
	End Function
	Friend Function VerifyCode() As Boolean
		If Not _IsCrcOk Then Return False
		Dim bytes() As Byte = BitConverter.GetBytes(_Key1)
		' Widens the four key bytes to five so that the product byte is hashed with them; _Key2
		' must equal hash bytes 1 to 4 read as a UInt32.
		ReDim Preserve bytes(4)
		bytes(4) = _Product
		Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
		Try
			If BitConverter.ToUInt32(sha.ComputeHash(bytes), 1) <> _Key2 Then Return False
		Finally
			sha.Dispose()
		End Try
		Return True
	End Function
	Private Shared Function CalcCRC(ByVal value As String) As Byte
		Dim crc As Byte = 0
		If value IsNot Nothing Then
			Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(value.Substring(0, value.Length - 2).Replace("-", ""))
			For i As Int32 = 0 To bytes.Length - 1
				crc = crc Xor bytes(i)
			Next
		End If
		Return crc
	End Function
	''' <summary>
	''' Each character's position in the 24-character table is one digit, most significant first:
	''' "23" gives 0*24+1 = 1, and "32" gives 24. Seven digits can exceed the UInt32 range, which
	''' raises an OverflowException that ParseCode catches.
	''' </summary>
	Private Shared Function Base32ToDec(ByVal value As String) As UInt32
		Const table As String = "2346789BCDFGHJKMPQRTVWXY"
		Base32ToDec = 0
		For i As Int32 = 0 To value.Length - 1
			Base32ToDec *= table.Length
			Base32ToDec += table.IndexOf(value.Chars(i))
		Next
	End Function

End Class
