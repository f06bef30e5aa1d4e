Imports System
Imports System.IO
Imports System.Reflection
Imports System.Text

Friend NotInheritable Class DbRegFunctions

    Friend Shared RegVersion As Integer = 0
    Friend Shared RegInstallDate As DateTime = DateTime.MinValue
    Friend Shared InstallDate As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the trial days left, from 31 down to 0. RegVersion is set negative only by
    ''' CheckActivationCode, so that should run first for an activated copy to return its negative
    ''' product value. MinValue means that no date has been read yet.
    ''' </summary>
    Friend Shared Function GetDaysLeft() As Integer
        'Check for an updated install date (if application is running by Terminal Services)
        If (RegInstallDate = DateTime.MinValue) Then
            RegInstallDate = DbRegRegistry.InstallDate
        End If

        If (RegInstallDate = DateTime.MinValue) Then
            'No install date stored in registry. Then save current install date.
            DbRegRegistry.InstallDate = InstallDate
            ' The install date can only move earlier. The earliest of the stored date and the
            ' current date wins.
            RegInstallDate = InstallDate
        ElseIf (InstallDate > RegInstallDate) Then
            'Registry install date is earlier than current install date. Adjust it.
            InstallDate = RegInstallDate
        End If

        'Check for activation code
        If RegVersion < 0 Then Return RegVersion

        ' Installed 10 days ago gives 30 - 10 = 20. Day 30 or later gives 0. An install date up to
        ' one day ahead gives 31, and a date further ahead gives 0.
        Dim timeSpending As TimeSpan = DateTime.Today - InstallDate

        If timeSpending.Days > 30 Then
            Return 0
        ElseIf timeSpending.Days >= -1 Then
            Return (30 - timeSpending.Days)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' On success RegVersion becomes the negated product number, so product 122 gives -122. Every
    ''' step must pass, or RegVersion stays unchanged.
    ''' </summary>
    Friend Shared Sub CheckActivationCode()
        Dim productCode As String = DbRegRegistry.ProductCode

        If String.IsNullOrEmpty(productCode) Then
            Return
        End If

        Dim appVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        ' Product codes starting with "82" are never activated on major version 4 or later.
        If appVersion.Major >= 4 AndAlso productCode.StartsWith("82", StringComparison.Ordinal) Then
            Return
        End If

        Dim pc As New PCode(productCode)
        If pc.VerifyCode() Then
            Dim registrationCode As String = DbRegRegistry.RegistrationCode

            If Not String.IsNullOrEmpty(registrationCode) AndAlso RCode.Verify(productCode, registrationCode, DbRegRegistry.Licensee) Then
                Dim activationCode As String = DbRegRegistry.ActivationCode
                If ACode.Verify(registrationCode, activationCode) Then
                    RegVersion = CShort(-pc.Product)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' All three codes must be present. Any empty code returns False without any verification.
    ''' </summary>
    Friend Shared Function IsCodeOK() As Boolean
        Dim productCode As String = DbRegRegistry.ProductCode
        Dim registrationCode As String = DbRegRegistry.RegistrationCode
        Dim activationCode As String = DbRegRegistry.ActivationCode

        If String.IsNullOrEmpty(productCode) OrElse String.IsNullOrEmpty(registrationCode) OrElse String.IsNullOrEmpty(activationCode) Then
            Return False
        End If

        Return ACode.Verify(registrationCode, activationCode) _
          AndAlso RCode.Verify(productCode, registrationCode, DbRegRegistry.Licensee)
    End Function

    ''' <summary>
    ''' The file is written only once per major version, for example "realtimetodb4.ini". Its
    ''' creation time then marks the first install, which CheckRegIniFile relies on. Every file
    ''' error is swallowed.
    ''' </summary>
    Friend Shared Sub SaveRegIniFile()
        Dim pathRegDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToDB")
        If Not Directory.Exists(pathRegDir) Then
            Try
                ' If creation fails, the write below fails too and is caught there.
                Directory.CreateDirectory(pathRegDir)
            Catch ex As IO.IOException
                'The directory specified by path is read - only or is not empty.
            Catch ex As UnauthorizedAccessException
                'The caller does not have the required permission. 
            Catch ex As NotSupportedException
                'path contains a colon(":") in the middle of the string
            End Try
        End If
        Dim pathReg As String = Path.Combine(pathRegDir, "realtimetodb" + Assembly.GetExecutingAssembly().GetName().Version.Major.ToString("G", Globalization.CultureInfo.InvariantCulture) + ".ini")

        Try
            ' The file is never overwritten, because that would reset its creation time.
            If File.Exists(pathReg) Then Return
        Catch ex As DirectoryNotFoundException
            'The specified path is invalid (for example, it is on an unmapped drive). 
        Catch ex As FileNotFoundException
            'The file cannot be found. 
        Catch ex As IOException
            'path includes an incorrect or invalid syntax for file name, directory name, or volume label syntax. 
        Catch ex As UnauthorizedAccessException
            'The caller does not have the required permission. 
        Catch ex As Security.SecurityException
            'The caller does not have the required Microsoft Windows file system permission. 
        Catch ex As NotSupportedException
            'path is in an invalid format. 
        End Try

        Dim sbIniFormat As New StringBuilder()
        sbIniFormat.AppendLine("[Install]")
        sbIniFormat.AppendFormat(Globalization.CultureInfo.InvariantCulture, "InstallDirectory={0}", Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath))
        sbIniFormat.AppendLine()
        ' With invariant culture the date is written as "MM/dd/yyyy HH:mm:ss".
        sbIniFormat.AppendFormat(Globalization.CultureInfo.InvariantCulture, "InstallDate={0}", RegInstallDate)
        sbIniFormat.AppendLine()
        Dim appVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        sbIniFormat.AppendFormat(Globalization.CultureInfo.InvariantCulture, "InstallVersion={0}", _
            String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", appVersion.Major, appVersion.Minor))
        appVersion = Nothing
        sbIniFormat.AppendLine()
        sbIniFormat.Append("InstallLanguages=")
        Dim langSeparator As [String] = ""
        ' Culture names are separated by spaces, for example "en-US ru-RU".
        For Each [lang] As InputLanguage In InputLanguage.InstalledInputLanguages
            sbIniFormat.Append(langSeparator)
            sbIniFormat.Append([lang].Culture)
            langSeparator = " "
        Next
        sbIniFormat.AppendLine()
        Try
            File.WriteAllText(pathReg, sbIniFormat.ToString())
        Catch ex As DirectoryNotFoundException
            'Path is invalid(for example it is on an unmappeddrive).
        Catch ex As FileNotFoundException
            'file cannot be found.
        Catch ex As IOException
            'is an I/O Error.
        Catch ex As UnauthorizedAccessException
            'path is a directory, Or that the caller Do Not have the required permissions.
        Catch ex As Security.SecurityException
            'does Not have the required permission.
        Catch ex As NotSupportedException
            'path is in an invalid format.
        End Try
    End Sub

    ''' <summary>
    ''' An ini file older than InstallDate moves the stored date back. If the file is gone and no
    ''' date is stored, the trial starts now.
    ''' </summary>
    Friend Shared Sub CheckRegIniFile()
        Dim pathReg As String = Path.Combine( _
            Path.Combine( _
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                "Galtario\RealTimeToDB"), _
            "realtimetodb" + Assembly.GetExecutingAssembly().GetName().Version.Major.ToString("G", Globalization.CultureInfo.InvariantCulture) + ".ini")

        Try
            If (File.Exists(pathReg)) Then
                Dim creationTime As DateTime = _
                            (New FileInfo(pathReg)).CreationTime
                'Update install date in registry if file is older
                If (creationTime < InstallDate) Then
                    DbRegRegistry.InstallDate = creationTime
                End If
            ElseIf DbRegRegistry.InstallDate = DateTime.MinValue Then
                'Update current install date in registry if reg ini file is deleted
                DbRegRegistry.InstallDate = DateTime.Now
            End If
        Catch ex As IO.IOException
            'Handle an I/O error.
        Catch ex As Security.SecurityException
            'Handle a security error(user may not have required file permission).
        End Try
    End Sub

End Class
