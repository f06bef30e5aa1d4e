' Stores licensing and registrant details as registry values under a per-product Registration key
' and checks whether the stored codes are valid. Setting ProductAndVersion selects the product: it
' rebuilds the user and machine key paths and picks the read key, preferring the hive that holds
' both RegistrationCode and ActivationCode. Every property getter reads from that chosen key
' through GetValue, while every setter writes to UserKeyName through SetValue. SetAllUsers and
' CopyRegInfo therefore work by temporarily repointing UserKeyName or ProductAndVersion and
' restoring it in Finally. IsCodeOK checks the stored codes with ACode and RCode.
Imports System.Globalization
Imports System.IO
Imports System.Security
Imports Microsoft.Win32

Friend NotInheritable Class DbRegRegistry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The path is joined by plain concatenation, e.g. company key "Vendor\" and product "App\2.0"
    ''' give HKEY_CURRENT_USER\Software\Vendor\App\2.0\Registration; setters write here.
    ''' </summary>
    Friend Shared Property UserKeyName() As String = "HKEY_CURRENT_USER\Software\" & RegCompanyKey & _ProductAndVersion & "\Registration"
    Friend Shared Property MachineKeyName() As String = "HKEY_LOCAL_MACHINE\Software\" & RegCompanyKey & _ProductAndVersion & "\Registration"

    ''' <summary>
    ''' Key that every getter reads from; only the ProductAndVersion setter changes it.
    ''' </summary>
    Private Shared Property GetKeyName() As String = UserKeyName

    ''' <summary>
    ''' Must end with a backslash because it is joined directly to the product path.
    ''' </summary>
    Friend Shared Property RegCompanyKey As String = "Galtario\"

    Private Shared _ProductAndVersion As String = "SaveToDB\5.0"
    Friend Shared Property ProductAndVersion As String
        Get
            Return _ProductAndVersion
        End Get

        Set(value As String)
            ' The order matters: store the value, rebuild both paths, then choose the read key. A
            ' hive is chosen only if it holds both codes; if neither does, reads fall back to the
            ' user key even when the machine key has other values.
            _ProductAndVersion = value
            UserKeyName = "HKEY_CURRENT_USER\Software\" & RegCompanyKey & _ProductAndVersion & "\Registration"
            MachineKeyName = "HKEY_LOCAL_MACHINE\Software\" & RegCompanyKey & _ProductAndVersion & "\Registration"
            If Registry.GetValue(UserKeyName, "RegistrationCode", Nothing) IsNot Nothing AndAlso Registry.GetValue(UserKeyName, "ActivationCode", Nothing) IsNot Nothing Then
                GetKeyname = UserKeyName
            ElseIf Registry.GetValue(MachineKeyName, "RegistrationCode", Nothing) IsNot Nothing AndAlso Registry.GetValue(MachineKeyName, "ActivationCode", Nothing) IsNot Nothing Then
                GetKeyname = MachineKeyName
            Else
                GetKeyName = UserKeyName
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns False unless all three values are non-empty. Otherwise ACode.Verify must accept the
    ''' activation code as a base64 RSA SHA-1 signature over the ASCII registration code, and
    ''' AndAlso skips RCode.Verify when that fails.
    ''' </summary>
    Friend Shared Function IsCodeOK() As Boolean
        Dim productCode As String = dbregRegistry.ProductCode
        Dim registrationCode As String = dbregRegistry.RegistrationCode
        Dim activationCode As String = dbregRegistry.ActivationCode
        If Not String.IsNullOrEmpty(productCode) AndAlso Not String.IsNullOrEmpty(registrationCode) AndAlso Not String.IsNullOrEmpty(activationCode) Then
            Return ACode.Verify(registrationCode, activationCode) AndAlso RCode.Verify(productCode, registrationCode, Licensee)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs only when the current product has no first name and the old product name differs,
    ''' ignoring case. It reads every field under the old product, then switches back before
    ''' writing.
    ''' </summary>
    Friend Shared Sub CopyRegInfo(ByVal oldProductAndVersion As String)
        If String.IsNullOrEmpty(dbregRegistry.FirstName) AndAlso Not String.Equals(dbRegRegistry.ProductAndVersion, oldProductAndVersion, StringComparison.OrdinalIgnoreCase) Then
            Dim productAndVersion As String = dbRegRegistry.ProductAndVersion
            Try
                dbRegRegistry.ProductAndVersion = oldProductAndVersion
                ' Under the old product, reads come from whichever old hive holds both codes.
                Dim firstName As String = dbregRegistry.FirstName
                If Not String.IsNullOrEmpty(firstName) Then
                    Dim lastName As String = dbregRegistry.LastName
                    Dim email As String = dbregRegistry.email
                    Dim company As String = dbregRegistry.Company
                    Dim country As String = dbregRegistry.Country
                    Dim state As String = dbregRegistry.State
                    Dim productCode As String = dbregRegistry.ProductCode
                    Dim activationCode As String = dbregRegistry.ActivationCode
                    Dim registrationCode As String = dbregRegistry.RegistrationCode
                    Dim productRole As Integer = dbregRegistry.Role
                    ' This switch must happen before any setter runs, because setters write to the
                    ' UserKeyName just rebuilt for the current product.
                    dbRegRegistry.ProductAndVersion = productAndVersion
                    If Not String.IsNullOrEmpty(firstName) Then
                        dbregRegistry.FirstName = firstName
                    End If
                    If Not String.IsNullOrEmpty(lastName) Then
                        dbregRegistry.LastName = lastName
                    End If
                    If Not String.IsNullOrEmpty(email) Then
                        dbregRegistry.email = email
                    End If
                    If Not String.IsNullOrEmpty(company) Then
                        dbregRegistry.Company = company
                    End If
                    If Not String.IsNullOrEmpty(country) Then
                        dbregRegistry.Country = country
                    End If
                    If Not String.IsNullOrEmpty(state) Then
                        dbregRegistry.State = state
                    End If
                    ' Codes are copied only when the product code is non-empty and starts with
                    ' none of the five prefixes. For a product code starting with "82", names,
                    ' contact fields and role are copied, but the three codes keep their current
                    ' values.
                    If Not String.IsNullOrEmpty(productCode) AndAlso Not productCode.StartsWith("77", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("82", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("93", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("9B", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("9G", StringComparison.Ordinal) Then
                        If Not String.IsNullOrEmpty(productCode) Then
                            dbregRegistry.ProductCode = productCode
                        End If
                        If Not String.IsNullOrEmpty(activationCode) Then
                            dbregRegistry.ActivationCode = activationCode
                        End If
                        If Not String.IsNullOrEmpty(registrationCode) Then
                            dbregRegistry.RegistrationCode = registrationCode
                        End If
                    End If
                    ' Role is copied in every case; a missing old value becomes 0.
                    dbregRegistry.Role = productRole
                End If
            Finally
                ' Restoring runs the setter again, which picks the read key anew, so codes just
                ' written to the user key become readable. Finally also restores the product after
                ' an exception.
                dbRegRegistry.ProductAndVersion = productAndVersion
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies every field from the current read key into the machine hive by pointing UserKeyName
    ''' at MachineKeyName. SetValue swallows SecurityException and UnauthorizedAccessException, so a
    ''' write that is refused fails silently.
    ''' </summary>
    Friend Shared Sub SetAllUsers()
        Dim oldUserKey As String = dbRegRegistry.UserKeyName
        Try
            Dim firstname As String = dbRegRegistry.FirstName
            Dim lastname As String = dbregRegistry.LastName
            Dim email As String = dbregRegistry.email
            Dim company As String = dbRegRegistry.Company
            Dim country As String = dbregRegistry.Country
            Dim state As String = dbregRegistry.State
            Dim productCode As String = dbregRegistry.ProductCode
            Dim activationCode As String = dbregRegistry.ActivationCode
            Dim registrationCode As String = dbregRegistry.RegistrationCode
            Dim productRole As Integer = dbregRegistry.Role

            ' GetKeyName is left unchanged, so only the writes are redirected.
            dbRegRegistry.UserKeyName = dbRegRegistry.MachineKeyName
            dbRegRegistry.FirstName = firstname
            dbRegRegistry.LastName = lastname
            dbRegRegistry.email = email
            dbRegRegistry.Company = company
            dbRegRegistry.Country = country
            dbRegRegistry.State = state
            dbregRegistry.ProductCode = productCode
            dbregRegistry.ActivationCode = activationCode
            dbregRegistry.RegistrationCode = registrationCode
            dbRegRegistry.Role = productRole
        Finally
            ' Restored in Finally so later setters write to the current-user key again.
            dbRegRegistry.UserKeyName = oldUserKey
        End Try
    End Sub

    ''' <summary>
    ''' The default is used when the lookup yields Nothing or an empty string.
    ''' </summary>
    Friend Shared Function GetAssemblyVersion(ByVal asmName As String, ByVal defaultVersion As String) As String
        Dim version As String = GetAssemblyVersion(asmName)
        If String.IsNullOrEmpty(version) Then
            Return defaultVersion
        Else
            Return version
        End If
    End Function

    Friend Shared Function GetAssemblyVersion(ByVal asmName As String) As String
        Try
            If Not File.Exists(asmName) Then
                asmName = Path.Combine(Path.GetDirectoryName(New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath), Path.GetFileName(asmName))
            End If
            Dim versionInfo As Version = System.Reflection.AssemblyName.GetAssemblyName(asmName).Version
            Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", New [Object]() {versionInfo.Major, versionInfo.Minor})
        Catch ex As ArgumentException
        Catch ex As IO.IOException
        Catch ex As SecurityException
        Catch ex As BadImageFormatException
        End Try
        Return Nothing
    End Function

    Friend Shared ReadOnly Property Licensee() As String
        Get
            ' Missing parts become empty strings, so FirstName "A", no LastName and Company "C"
            ' give "A  C". This exact string is passed to RCode.Verify, so a change of format
            ' changes that input.
            Return CStr(GetValue("FirstName", "")) & " " & CStr(GetValue("LastName", "")) & " " & CStr(GetValue("Company", ""))
        End Get
    End Property

    Friend Shared Property FirstName() As String
        Get
            ' FirstName, LastName and email default to Nothing, while Company, Country, State and
            ' the codes default to an empty string; CopyRegInfo uses an empty FirstName as its
            ' trigger.
            Return CStr(GetValue("FirstName", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("FirstName", value)
        End Set
    End Property

    Friend Shared Property LastName() As String
        Get
            Return CStr(GetValue("LastName", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("LastName", value)
        End Set
    End Property

    Friend Shared Property Company() As String
        Get
            Return CStr(GetValue("Company", ""))
        End Get
        Set(ByVal value As String)
            SetValue("Company", value)
        End Set
    End Property

    Friend Shared Property email() As String
        Get
            Return CStr(GetValue("Email", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("Email", value)
        End Set
    End Property

    Friend Shared Property Country() As String
        Get
            Return CStr(GetValue("Country", ""))
        End Get
        Set(ByVal value As String)
            SetValue("Country", value)
        End Set
    End Property

    Friend Shared Property State() As String
        Get
            Return CStr(GetValue("State", ""))
        End Get
        Set(ByVal value As String)
            SetValue("State", value)
        End Set
    End Property

    Friend Shared Property Role() As Integer
        Get
            ' An Integer is passed to the Object SetValue overload, so Registry.SetValue stores it
            ' as a DWord.
            Return CInt(GetValue("Role", 0))
        End Get
        Set(ByVal value As Integer)
            SetValue("Role", value)
        End Set
    End Property

    Friend Shared Property Subscribe() As Integer
        Get
            ' Defaults to 1 when the value is absent.
            Return CInt(GetValue("Subscribe", 1))
        End Get
        Set(ByVal value As Integer)
            SetValue("Subscribe", value)
        End Set
    End Property

    Friend Shared Property ProductCode() As String
        Get
            Return CStr(GetValue("ProductCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("ProductCode", value)
        End Set
    End Property

    Friend Shared Property RegistrationCode() As String
        Get
            Return CStr(GetValue("RegistrationCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("RegistrationCode", value)
        End Set
    End Property

    Friend Shared Property ActivationCode() As String
        Get
            Return CStr(GetValue("ActivationCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("ActivationCode", value)
        End Set
    End Property

    Friend Shared Property InstallDate() As Date
        Get
            ' The value is stored as the 64-bit Date.ToBinary result in a QWord, so ticks and kind
            ' round-trip; a missing value gives FromBinary(0), the minimum Date.
            Return Date.FromBinary(CLng(GetValue("InstallDate", 0)))
        End Get
        Set(ByVal value As Date)
            SetValue("InstallDate", value.ToBinary(), Microsoft.Win32.RegistryValueKind.QWord)
        End Set
    End Property

    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key itself is absent, and the default only when
    ''' the value name is absent; the Nothing check applies the default in both cases.
    ''' </summary>
    Private Shared Function GetValue(Name As String, defaultValue As Object) As Object
        Dim value As Object = Registry.GetValue(GetKeyName, Name, defaultValue)
        If value Is Nothing Then
            value = defaultValue
        End If
        Return value
    End Function

    ''' <summary>
    ''' A non-null value is written, which creates the key if needed and infers the type. Nothing
    ''' deletes an existing value; the caught exceptions are swallowed, so a failed write leaves the
    ''' registry unchanged without notice.
    ''' </summary>
    Private Shared Sub SetValue(Name As String, value As Object)
        Try
            If value IsNot Nothing Then
                Registry.SetValue(UserKeyName, Name, value)
            ElseIf Registry.GetValue(UserKeyName, Name, Nothing) IsNot Nothing Then
                Dim keyname As RegistryKey
                ' The hive is picked from the path prefix because SetAllUsers points UserKeyName
                ' at the machine path.
                If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                    keyname = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                Else
                    keyname = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                End If
                keyname.DeleteValue(Name)
            End If
        Catch ex As ArgumentNullException
        Catch ex As SecurityException
        Catch ex As System.UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Same as the two-argument overload but with an explicit value kind, which InstallDate uses to
    ''' force a QWord.
    ''' </summary>
    Private Shared Sub SetValue(name As String, value As Object, valuekind As RegistryValueKind)
        Try
            If value IsNot Nothing Then
                Registry.SetValue(UserKeyName, name, value, valuekind)
            ElseIf Registry.GetValue(UserKeyName, name, Nothing) IsNot Nothing Then
                Dim keyname As RegistryKey
                If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                    keyname = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                Else
                    keyname = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                End If
                keyname.DeleteValue(name)
            End If
        Catch ex As ArgumentNullException
        Catch ex As SecurityException
        Catch ex As System.UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' String setters resolve here. Values are trimmed, so "  Ann " is stored as "Ann", and a blank
    ''' value deletes the entry so getters return defaults. CObj sends the call to the Object
    ''' overload instead of back into this one.
    ''' </summary>
    Private Shared Sub SetValue(Name As String, value As String)
        If String.IsNullOrEmpty(Trim(value)) Then
            SetValue(Name, CObj(Nothing))
        Else
            SetValue(Name, CObj(Trim(value)))
        End If
    End Sub

End Class
