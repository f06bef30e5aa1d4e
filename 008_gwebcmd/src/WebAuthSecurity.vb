Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Helpers for SecureString conversion, for DPAPI protection bound to the current Windows user, and
''' for password-based TripleDES encryption driven by shared settings.
''' </summary>
Public NotInheritable Class WebAuthSecurity
#Region "Private Variables"
    ''' <summary>
    ''' Extra entropy for DPAPI. Unprotect must pass the same bytes that Protect used, or decryption
    ''' fails.
    ''' </summary>
    Private Shared ReadOnly Entropy() As Byte = Encoding.UTF8.GetBytes("ENTROPY_PLACEHOLDER")
    ''' <summary>
    ''' Only stored here and exposed through DataComplete.
    ''' </summary>
    Private Shared _DataComplete As Boolean = True
    ''' <summary>
    ''' Salt, IV and password are held in SecureStrings (salt and IV as Base64) and are read again
    ''' by each Encrypt and Decrypt call.
    ''' </summary>
    Private Shared _Salt As SecureString = StringToSecureString("SALT_BASE64_PLACEHOLDER")
    ''' <summary>
    ''' PBKDF2 iteration count used by Encrypt and Decrypt. Any change alters the derived key.
    ''' </summary>
    Private Shared _Iterations As Integer = 1013
    Private Shared _IV As SecureString = StringToSecureString("IV_BASE64_PLACEHOLDER")
    Private Shared _Password As SecureString = StringToSecureString("PASSWORD_PLACEHOLDER")
#End Region

#Region "Constructors"
    Private Sub New()
    End Sub
#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Returns Nothing, not an empty SecureString, for null or empty input. On failure the partly
    ''' filled SecureString is disposed before the exception is rethrown.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function StringToSecureString(ByVal value As String) As SecureString

        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If

        Dim securestring As SecureString = Nothing

        Try
            securestring = New SecureString

            For Each c As Char In value
                securestring.AppendChar(c)
            Next

            Return securestring
        Catch ex As Exception
            If securestring IsNot Nothing Then
                securestring.Dispose()
            End If

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copies through an unmanaged BSTR, which is zeroed and freed at once. The returned value is
    ''' an ordinary managed string.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function SecureStringToString(ByVal value As SecureString) As String

        If value Is Nothing Then
            Return Nothing
        End If

        Dim pointer As IntPtr = Marshal.SecureStringToBSTR(value)
        Dim bstr = Marshal.PtrToStringBSTR(pointer)

        Marshal.ZeroFreeBSTR(pointer)

        Return bstr
    End Function

    ''' <summary>
    ''' Uses DPAPI with CurrentUser scope, so only the same Windows user can unprotect the Base64
    ''' result. Null or empty input, or any of the caught exception types, gives Nothing; other
    ''' exceptions propagate.
    ''' </summary>
    <DebuggerStepThrough()> _
    Friend Shared Function Protect(ByVal value As SecureString) As String

        If value Is Nothing OrElse value.Length = 0 Then
            Return Nothing
        End If

        Try
            Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(SecureStringToString(value)), Entropy, DataProtectionScope.CurrentUser))
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Catch ex As OutOfMemoryException
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Empty input succeeds without touching data, so the caller's value is kept. Bad Base64, or
    ''' data protected for another user or with other entropy, returns False and leaves data as it
    ''' was.
    ''' </summary>
    <DebuggerStepThrough()> _
    Friend Shared Function Unprotect(ByVal edata As String, ByRef data As SecureString) As Boolean

        If String.IsNullOrEmpty(edata) Then
            Return True
        End If

        Try
            Dim bytes = ProtectedData.Unprotect((Convert.FromBase64String(edata)), Entropy, DataProtectionScope.CurrentUser)
            data = StringToSecureString(Encoding.UTF8.GetString(bytes))
            Return True
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Catch ex As OutOfMemoryException
        End Try

        Return False
    End Function

    ''' <summary>
    ''' These setters replace shared settings for every later Encrypt and Decrypt call. Text
    ''' encrypted before such a change is then decrypted with different key material.
    ''' </summary>
    Friend Shared Property DataComplete() As Boolean
        Get
            Return _DataComplete
        End Get
        Set(ByVal value As Boolean)
            _DataComplete = value
        End Set
    End Property

    Friend Shared Property Salt() As SecureString
        Get
            Return _Salt
        End Get
        Set(ByVal value As SecureString)
            _Salt = value
        End Set
    End Property

    Friend Shared Property Iterations() As Integer
        Get
            Return _Iterations
        End Get
        Set(ByVal value As Integer)
            _Iterations = value
        End Set
    End Property

    Friend Shared Property IV() As SecureString
        Get
            Return _IV
        End Get
        Set(ByVal value As SecureString)
            _IV = value
        End Set
    End Property

    Friend Shared Property Password() As SecureString
        Get
            Return _Password
        End Get
        Set(ByVal value As SecureString)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Derives a 16-byte key from Password, Salt and Iterations with Rfc2898DeriveBytes (PBKDF2,
    ''' HMAC-SHA1 by default), which TripleDES uses as a two-key key. PKCS7 padding rounds up to
    ''' 8-byte blocks: "hello" (5 bytes) gives 8 cipher bytes, or 12 Base64 characters; 8 input
    ''' bytes give 16 cipher bytes, or 24 characters. Null, empty or failing input returns Nothing.
    ''' </summary>
    <DebuggerStepThrough()> _
    Friend Shared Function Encrypt(ByVal value As SecureString) As String

        If value Is Nothing OrElse value.Length = 0 Then
            Return Nothing
        End If

        Dim derivedbytes As Rfc2898DeriveBytes = Nothing
        Dim provider As TripleDESCryptoServiceProvider = Nothing
        Dim memorystream As MemoryStream = Nothing

        Try
            derivedbytes = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
            provider = New TripleDESCryptoServiceProvider
            provider.Key = derivedbytes.GetBytes(16)
            provider.IV = Convert.FromBase64String(SecureStringToString(IV))
            memorystream = New MemoryStream

            ' The CryptoStream writes ciphertext into memorystream. FlushFinalBlock emits the
            ' final padded block, without which ToArray would miss the last partial block.
            Dim cryptostream As New CryptoStream(memorystream, provider.CreateEncryptor, CryptoStreamMode.Write)

            Dim bytes = Encoding.UTF8.GetBytes(SecureStringToString(value))

            cryptostream.Write(bytes, 0, bytes.Length)
            cryptostream.FlushFinalBlock()

            derivedbytes.Reset()
            bytes = memorystream.ToArray
            memorystream.Close()
            memorystream = Nothing

            Return Convert.ToBase64String(bytes)
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Finally
            If derivedbytes IsNot Nothing Then
                derivedbytes.Dispose()
            End If

            If provider IsNot Nothing Then
                provider.Dispose()
            End If

            If memorystream IsNot Nothing Then
                memorystream.Dispose()
            End If
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors Encrypt, using the same key derivation and IV with a decrypting stream. Empty input
    ''' sets data to Nothing and succeeds; a caught exception sets data to Nothing and returns
    ''' False.
    ''' </summary>
    <DebuggerStepThrough()> _
    Friend Shared Function Decrypt(ByVal edata As String, ByRef data As SecureString) As Boolean

        If String.IsNullOrEmpty(edata) Then
            data = Nothing
            Return True
        End If

        Dim derivedbytes As Rfc2898DeriveBytes = Nothing
        Dim provider As TripleDESCryptoServiceProvider = Nothing
        Dim memorystream As MemoryStream = Nothing

        Try
            derivedbytes = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
            provider = New TripleDESCryptoServiceProvider
            provider.Key = derivedbytes.GetBytes(16)
            provider.IV = Convert.FromBase64String(SecureStringToString(IV))
            memorystream = New MemoryStream

            Dim cryptostream As New CryptoStream(memorystream, provider.CreateDecryptor(), CryptoStreamMode.Write)

            Dim bytes = Convert.FromBase64String(edata)

            cryptostream.Write(bytes, 0, bytes.Length)
            cryptostream.FlushFinalBlock()

            derivedbytes.Reset()
            ' A decrypted empty string also gives Nothing here, because StringToSecureString maps
            ' empty input to Nothing.
            data = StringToSecureString(Encoding.UTF8.GetString(memorystream.ToArray))
            memorystream.Close()
            memorystream = Nothing
            Return True
        Catch ex As FormatException
        Catch ex As CryptographicException
        Catch ex As ArgumentException
        Catch ex As NotSupportedException
        Finally
            If derivedbytes IsNot Nothing Then
                derivedbytes.Dispose()
            End If

            If provider IsNot Nothing Then
                provider.Dispose()
            End If

            If memorystream IsNot Nothing Then
                memorystream.Dispose()
            End If
        End Try

        data = Nothing
        Return False
    End Function
#End Region

#Region "Private Shared Functions"
    <Conditional("DEBUG")> _
    Private Shared Sub PrintDebugEncryptionSettings()

    End Sub
#End Region
End Class
