Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' Class for getting and setting values related to application registration.
''' </summary>
Friend NotInheritable Class DbRegRegistry

#Region "Member variables"

    ''' <summary>
    ''' Registry key name for the current user
    ''' </summary>
    Friend Shared Property UserKeyName As String

    ''' <summary>
    ''' Registry key name for the local machine
    ''' </summary>
    Friend Shared Property MachineKeyName As String

    ''' <summary>
    ''' Current registry key (user or local machine)
    ''' </summary>
    Private Shared Property GetKeyName As String

    ''' <summary>
    ''' Company registry key
    ''' </summary>
    Friend Shared Property RegCompanyKey As String

    ''' <summary>
    ''' Product and version registry key
    ''' </summary>
    Private Shared _ProductAndVersion As String
#End Region

    ''' <summary>
    ''' Initializes the <see cref="DbRegRegistry"/> class 
    ''' by determinating which registry key to use.
    ''' </summary>
    Shared Sub New()
        ' The ProductAndVersion setter rebuilds both paths from RegCompanyKey and the product, and
        ' picks the key that reads come from.
        UserKeyName = "HKEY_CURRENT_USER\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
        MachineKeyName = "HKEY_LOCAL_MACHINE\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
        ' Reads go through GetKeyName, while every SetValue overload writes to UserKeyName. Until
        ' ProductAndVersion is set, both point to the same key.
        GetKeyName = UserKeyName
        RegCompanyKey = "Galtario\"
        _ProductAndVersion = "SaveToDB\5.0"
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DbRegRegistry"/> class from being created.
    ''' </summary>
    Private Sub New()
        ' This private constructor prevents users from creating instances of this class.
        ' Make methods and properties inside this class Shared.
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Valid product and version using the <see cref="DbRegRegistry"/> class.
    ''' </summary>
    ''' <value>The valid product and version enumeration.</value>
    Friend Shared Property ProductAndVersion As String
        Get
            Return _ProductAndVersion
        End Get
        Set(ByVal value As String)
            _ProductAndVersion = value

            ' No separator is added after RegCompanyKey, so it must end with a backslash. For
            ' example, "A\" plus "B\1.0" gives "HKEY_CURRENT_USER\Software\A\B\1.0\Registration".
            UserKeyName = "HKEY_CURRENT_USER\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"
            MachineKeyName = "HKEY_LOCAL_MACHINE\Software\" + RegCompanyKey + _ProductAndVersion + "\Registration"

            ' The current-user key is read only when it holds both RegistrationCode and
            ' ActivationCode. Otherwise the machine key is read if it holds both. A key holding
            ' only one of the two codes is passed over.
            If Registry.GetValue(UserKeyName, "RegistrationCode", Nothing) IsNot Nothing AndAlso Registry.GetValue(UserKeyName, "ActivationCode", Nothing) IsNot Nothing Then
                GetKeyName = UserKeyName
            ElseIf Registry.GetValue(MachineKeyName, "RegistrationCode", Nothing) IsNot Nothing AndAlso Registry.GetValue(MachineKeyName, "ActivationCode", Nothing) IsNot Nothing Then
                GetKeyName = MachineKeyName
            Else
                ' When neither key is complete, reads fall back to the current user, so reads and
                ' writes use the same key.
                GetKeyName = UserKeyName
            End If
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Determines whether product code, registration code, 
    ''' activation code and license information is valid.
    ''' </summary>
    ''' <returns>True if product code, registration code, activation code and licensee information is valid, 
    ''' see the <see cref="DbRegRegistry">DbRegRegistry</see> properties: 
    ''' <see cref="DbRegRegistry.ProductCode">ProductCode</see>,
    ''' <see cref="DbRegRegistry.RegistrationCode">RegistrationCode</see>,
    ''' <see cref="DbRegRegistry.ActivationCode">ActivationCode</see>, 
    ''' <see cref="DbRegRegistry.FirstName">FirstName</see> and  
    ''' <see cref="DbRegRegistry.LastName">LastName</see>.</returns>
    ''' <remarks>The methods basically uses <see cref="Verify">RCode.Verify</see>
    ''' and <see cref="Verify">ACode.Verify</see>.></remarks>
    Friend Shared Function IsCodeOK() As Boolean
        Dim ProductCode As String = DbRegRegistry.ProductCode
        Dim RegistrationCode As String = DbRegRegistry.RegistrationCode
        Dim ActivationCode As String = DbRegRegistry.ActivationCode

        ' A missing or empty code fails here, before either Verify call.
        If String.IsNullOrEmpty(ProductCode) OrElse String.IsNullOrEmpty(RegistrationCode) OrElse String.IsNullOrEmpty(ActivationCode) Then
            Return False
        End If

        ' AndAlso skips RCode.Verify when ACode.Verify fails. Licensee is rebuilt from the
        ' registry on each call, so changing the name or company changes what RCode.Verify
        ' receives.
        Return ACode.Verify(RegistrationCode, ActivationCode) AndAlso RCode.Verify(ProductCode, RegistrationCode, Licensee)
    End Function

    ''' <summary>
    ''' Copies Registration information for the specified product and version.
    ''' </summary>
    ''' <param name="oldProductAndVersion">Product and version to copy from.</param>
    Friend Shared Sub CopyRegInfo(ByVal oldProductAndVersion As String)
        ' Copies only when the current version has no first name, so an existing registration is
        ' never overwritten. The source version must also differ, ignoring case.
        If (String.IsNullOrEmpty(DbRegRegistry.FirstName) AndAlso Not String.Equals(DbRegRegistry.ProductAndVersion, oldProductAndVersion, StringComparison.OrdinalIgnoreCase)) Then

            ' Kept so the Finally block can restore it. Setting ProductAndVersion switches both
            ' the write key and the read key.
            Dim v As String = DbRegRegistry.ProductAndVersion

            Try
                ' Reads now come from the old version's key, chosen by the same user-then-machine
                ' rule.
                DbRegRegistry.ProductAndVersion = oldProductAndVersion

                ' Only store values if info is correct
                Dim firstName As String = DbRegRegistry.FirstName
                ' Nothing is copied when the old version has no first name either. The Finally
                ' block still restores the version.
                If String.IsNullOrEmpty(firstName) Then
                    Return
                End If

                Dim lastName As String = DbRegRegistry.LastName
                Dim email As String = DbRegRegistry.email
                Dim company As String = DbRegRegistry.Company
                Dim country As String = DbRegRegistry.Country
                Dim state As String = DbRegRegistry.State
                Dim productCode As String = DbRegRegistry.ProductCode
                Dim activationCode As String = DbRegRegistry.ActivationCode
                Dim registrationCode As String = DbRegRegistry.RegistrationCode
                Dim role As Integer = DbRegRegistry.Role

                ' Switched back before writing, because the setters write to the current version's
                ' UserKeyName.
                DbRegRegistry.ProductAndVersion = v
                ' Empty values are skipped, because the String setter would delete the value
                ' instead of leaving it.
                If Not String.IsNullOrEmpty(firstName) Then DbRegRegistry.FirstName = firstName
                If Not String.IsNullOrEmpty(lastName) Then DbRegRegistry.LastName = lastName
                If Not String.IsNullOrEmpty(email) Then DbRegRegistry.email = email
                If Not String.IsNullOrEmpty(company) Then DbRegRegistry.Company = company
                If Not String.IsNullOrEmpty(country) Then DbRegRegistry.Country = country
                If Not String.IsNullOrEmpty(state) Then DbRegRegistry.State = state

                ' Trial code?
                If Not String.IsNullOrEmpty(productCode) AndAlso Not productCode.StartsWith("77", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("82", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("93", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("9B", StringComparison.Ordinal) AndAlso Not productCode.StartsWith("9G", StringComparison.Ordinal) Then
                    ' Normal Personal, Standard, Professional

                    If Not String.IsNullOrEmpty(productCode) Then DbRegRegistry.ProductCode = productCode
                    ' Reached only for a non-empty product code without any of the prefixes tested
                    ' above. Otherwise none of the three codes is copied.
                    If Not String.IsNullOrEmpty(activationCode) Then DbRegRegistry.ActivationCode = activationCode
                    If Not String.IsNullOrEmpty(registrationCode) Then DbRegRegistry.RegistrationCode = registrationCode
                End If

                ' Role is always written, including 0 when the old key had none, because the
                ' Integer setter never deletes.
                DbRegRegistry.Role = role
            Finally
                ' Runs on the early Return and on exceptions, so the paths and the read key end up
                ' as they were before the call.
                DbRegRegistry.ProductAndVersion = v
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies all Registration information (and settings) for all users.
    ''' </summary>
    Friend Shared Sub SetAllUsers()
        ' Values are read through GetKeyName and then rewritten with UserKeyName pointing at the
        ' machine key. Write failures from missing rights are caught in SetValue, so no error
        ' reaches the caller.
        Dim keyName As String = UserKeyName

        Try
            Dim firstName As String = DbRegRegistry.FirstName
            Dim lastName As String = DbRegRegistry.LastName
            Dim email As String = DbRegRegistry.email
            Dim company As String = DbRegRegistry.Company
            Dim country As String = DbRegRegistry.Country
            Dim state As String = DbRegRegistry.State
            Dim productCode As String = DbRegRegistry.ProductCode
            Dim activationCode As String = DbRegRegistry.ActivationCode
            Dim registrationCode As String = DbRegRegistry.RegistrationCode
            Dim role As Integer = DbRegRegistry.Role

            ' Every SetValue overload writes to UserKeyName, so all the following writes go to the
            ' machine key. GetKeyName is left unchanged.
            UserKeyName = MachineKeyName

            ' Unlike CopyRegInfo, an empty string here deletes the machine value instead of being
            ' skipped.
            DbRegRegistry.FirstName = firstName
            DbRegRegistry.LastName = lastName
            DbRegRegistry.email = email
            DbRegRegistry.Company = company
            DbRegRegistry.Country = country
            DbRegRegistry.State = state
            DbRegRegistry.ProductCode = productCode
            DbRegRegistry.ActivationCode = activationCode
            DbRegRegistry.RegistrationCode = registrationCode
            DbRegRegistry.Role = role
        Finally
            ' Restored even if a write throws.
            DbRegRegistry.UserKeyName = keyName
        End Try
    End Sub

    ''' <summary>
    ''' Gets the assembly version of the specified assembly name
    ''' or the default version if the specified assembly name cannot be found.
    ''' </summary>
    ''' <param name="asmName"><see cref="String">String</see> containing the 
    ''' assembly name or the <see cref="String.Empty">String.Empty</see> pointer.</param>
    ''' <param name="defaultVersion">The default product and version.</param>
    ''' <returns><see cref="String">String</see> containing the short version of the 
    ''' assembly name (i.e. "2.5") or the default version if the assembly name 
    ''' cannot be found.</returns>
    Friend Shared Function GetAssemblyVersion(ByVal asmName As String, ByVal defaultVersion As String) As String
        ' Both Nothing and an empty string give the default.
        Dim s As String = GetAssemblyVersion(asmName)
        If (String.IsNullOrEmpty(s)) Then
            Return defaultVersion
        End If
        Return s
    End Function

    ''' <summary>
    ''' Gets the assembly version of the specified assembly name.
    ''' </summary>
    ''' <param name="asmName"><see cref="String">String</see> containing the assembly name.</param>
    ''' <returns><see cref="String">String</see> containing the short version of the 
    ''' assembly name (i.e. "2.5") or Nothing if the assembly name 
    ''' cannot be found.</returns>
    Friend Shared Function GetAssemblyVersion(ByVal asmName As String) As String
        Try
            ' A name that is not an existing file is looked up by its file name in the folder of
            ' the executing assembly. CodeBase is a URI, and LocalPath turns it into a file path.
            If Not IO.File.Exists(asmName) Then
                asmName = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase).LocalPath), IO.Path.GetFileName(asmName))
            End If

            Dim Ver As Version = System.Reflection.AssemblyName.GetAssemblyName(asmName).Version
            Return String.Format(CultureInfo.InvariantCulture, "{0}.{1}", Ver.Major, Ver.Minor)
        Catch ex As System.ArgumentException
        Catch ex As System.IO.IOException
        Catch ex As System.Security.SecurityException
        Catch ex As System.BadImageFormatException
        End Try

        ' Reached when the file is missing, unreadable or not an assembly, because those
        ' exceptions are swallowed above.
        Return Nothing
    End Function

#End Region

#Region "Registry member variables"

    ''' <summary>
    ''' Gets the licensee - a combination of <see cref="FirstName">FirstName</see>,
    ''' <see cref="LastName">LastName</see> and <see cref="Company">Company</see>.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the licensee information (i.e. "Joe Smith ACME Inc").</value>
    Friend Shared ReadOnly Property Licensee() As String
        Get
            ' Missing parts become empty strings. For example, FirstName "Joe" with no last name
            ' or company gives "Joe" followed by two spaces.
            Return CStr(GetValue("FirstName", "")) + " " + CStr(GetValue("LastName", "")) + " " + CStr(GetValue("Company", ""))
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the first name.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the first name.</value>
    Friend Shared Property FirstName() As String
        Get
            ' Returns Nothing when the value is absent, while Company, Country and State return
            ' "". Callers test with IsNullOrEmpty, so both cases behave alike.
            Return CStr(GetValue("FirstName", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("FirstName", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the last name.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the last name.</value>
    Friend Shared Property LastName() As String
        Get
            Return CStr(GetValue("LastName", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("LastName", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the company.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the company.</value>
    Friend Shared Property Company() As String
        Get
            Return CStr(GetValue("Company", ""))
        End Get
        Set(ByVal value As String)
            SetValue("Company", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the e-mail.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the e-mail.</value>
    Friend Shared Property email() As String
        Get
            Return CStr(GetValue("Email", Nothing))
        End Get
        Set(ByVal value As String)
            SetValue("Email", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the country (as a 3-letter code).
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the country (as a 3-letter code).</value>
    Friend Shared Property Country() As String
        Get
            Return CStr(GetValue("Country", ""))
        End Get
        Set(ByVal value As String)
            SetValue("Country", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the state.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the state.</value>
    Friend Shared Property State() As String
        Get
            Return CStr(GetValue("State", ""))
        End Get
        Set(ByVal value As String)
            SetValue("State", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the role.
    ''' </summary>
    Friend Shared Property Role() As Integer
        Get
            ' A missing Role reads as 0.
            Return CInt(GetValue("Role", 0))
        End Get
        Set(ByVal value As Integer)
            SetValue("Role", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the subscription.
    ''' </summary>
    Friend Shared Property Subscribe() As Integer
        Get
            ' A missing Subscribe reads as 1.
            Return CInt(GetValue("Subscribe", 1))
        End Get
        Set(ByVal value As Integer)
            SetValue("Subscribe", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the product code.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the product code.</value>
    Friend Shared Property ProductCode() As String
        Get
            Return CStr(GetValue("ProductCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("ProductCode", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the registration code.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the registration code.</value>
    Friend Shared Property RegistrationCode() As String
        Get
            Return CStr(GetValue("RegistrationCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("RegistrationCode", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the activation code.
    ''' </summary>
    ''' <value>A <see cref="String">String</see> containing the activation code.</value>
    Friend Shared Property ActivationCode() As String
        Get
            Return CStr(GetValue("ActivationCode", ""))
        End Get
        Set(ByVal value As String)
            SetValue("ActivationCode", value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the install date.
    ''' </summary>
    ''' <value>A <see cref="DateTime">DateTime</see> containing the install date.</value>
    Friend Shared Property InstallDate() As Date
        Get
            ' A missing InstallDate reads as FromBinary(0), which is DateTime.MinValue.
            Return Date.FromBinary(CLng(GetValue("InstallDate", 0)))
        End Get
        Set(ByVal value As Date)
            ' ToBinary stored as a QWord round-trips through FromBinary, including the Kind.
            SetValue("InstallDate", value.ToBinary(), RegistryValueKind.QWord)
        End Set
    End Property

    ''' <summary>
    ''' Gets the registry using the specified name and default value.
    ''' </summary>
    ''' <param name="name">The name of the registry key entry.</param>
    ''' <param name="defaultValue">The default value.</param>
    ''' <returns>Value of the registry key name.</returns>
    Private Shared Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
        ' Registry.GetValue returns Nothing when the key itself is missing, even with a default
        ' given. This maps that case to the default too.
        Dim o As Object = Registry.GetValue(GetKeyName, name, defaultValue)
        If (o Is Nothing) Then
            o = defaultValue
        End If
        Return o
    End Function

    ''' <summary>
    ''' Sets the registry using the specified name and value.
    ''' </summary>
    ''' <param name="name">The name of the registry key entry.</param>
    ''' <param name="value">The value to set.</param>
    Private Shared Sub SetValue(ByVal name As String, ByVal value As Object)
        Try
            ' A value of Nothing deletes the entry if it exists. Writes go to UserKeyName, not
            ' GetKeyName, so a read may come from the machine key while the write goes to the user
            ' key.
            If value IsNot Nothing Then
                Registry.SetValue(UserKeyName, name, value)
            ElseIf Registry.GetValue(UserKeyName, name, Nothing) IsNot Nothing Then
                Dim k As RegistryKey
                ' OpenSubKey takes a path relative to the hive, so the hive prefix is stripped.
                If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                    k = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                Else
                    k = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                End If
                ' DeleteValue throws ArgumentException for a missing name, and that exception is
                ' not caught. The existence check above avoids it.
                k.DeleteValue(name)
            End If
        Catch ex As ArgumentNullException
        Catch ex As System.Security.SecurityException
        Catch ex As System.UnauthorizedAccessException
        End Try
    End Sub
    
    ''' <summary>
    ''' Sets the registry using the specified name, and value and value kind.
    ''' </summary>
    ''' <param name="name">The name of the registry key entry.</param>
    ''' <param name="value">The value to set.</param>
    ''' <param name="valueKind">The registry data type to use when storing the data.</param>
    Private Shared Sub SetValue(ByVal name As String, ByVal value As Object, ByVal valueKind As Microsoft.Win32.RegistryValueKind)
        Try
            If value IsNot Nothing Then
                ' Same as the two-argument overload, but stores with the given registry type.
                ' InstallDate uses it to force QWord.
                Registry.SetValue(UserKeyName, name, value, valueKind)
            ElseIf Registry.GetValue(UserKeyName, name, Nothing) IsNot Nothing Then
                Dim k As RegistryKey
                If UserKeyName.StartsWith("HKEY_LOCAL_MACHINE\", StringComparison.OrdinalIgnoreCase) Then
                    k = Registry.LocalMachine.OpenSubKey(UserKeyName.Replace("HKEY_LOCAL_MACHINE\", ""), True)
                Else
                    k = Registry.CurrentUser.OpenSubKey(UserKeyName.Replace("HKEY_CURRENT_USER\", ""), True)
                End If
                k.DeleteValue(name)
            End If
        Catch ex As ArgumentNullException
        Catch ex As System.Security.SecurityException
        Catch ex As System.UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Sets the registry using the specified name and value as string.
    ''' </summary>
    ''' <param name="name">The name of the registry key entry.</param>
    ''' <param name="value">The value to set.</param>
    Private Shared Sub SetValue(ByVal name As String, ByVal value As String)
        ' Values are trimmed, so "  Joe " is stored as "Joe", and whitespace-only values delete
        ' the entry. CObj selects the Object overload; without it the call would resolve back to
        ' this String overload.
        If String.IsNullOrEmpty(Trim(value)) Then
            SetValue(name, CObj(Nothing))
        Else
            SetValue(name, CObj(Trim(value)))
        End If
    End Sub

#End Region

End Class
