' Reads connection settings for a named ODBC data source. It looks first in the Windows registry,
' where user DSNs under HKEY_CURRENT_USER win over system DSNs under HKEY_LOCAL_MACHINE, and then
' in a db2cli.ini file in the user profile, which is read through GetPrivateProfileString. Each
' getter tries several alternative key names in a fixed order, and the first non-empty value wins.
' A leading "DSN=" is stripped case-insensitively, and a lookup that finds nothing yields Nothing
' or an empty string.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Text
Imports Microsoft.Win32

Friend NotInheritable Class OdbcTools

#Region "NativeMethods"
    Private NotInheritable Class NativeMethods

        Private Sub New()
        End Sub

        <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
        Friend Shared Function GetPrivateProfileString(lpApplicationName As String, _
                                                       lpKeyName As String, _
                                                       lpDefault As String, _
                                                       lpReturnedString As System.Text.StringBuilder, _
                                                       nSize As Integer, _
                                                       lpFileName As String) As Integer
        End Function

    End Class
#End Region ' NativeMethods

#Region "DSN Properties"
    ''' <summary>
    ''' Buffer size in characters for GetPrivateProfileString; a longer ini value comes back
    ''' truncated to fit.
    ''' </summary>
    Private Const MAX_ENTRY As Integer = 32768

    ''' <summary>
    ''' Private so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Falls back to Dbname only when no server-style key has a value. For "sales@dbhost" it
    ''' returns "dbhost". A value that starts with "@" fails the IndexOf &gt; 0 test, so Nothing is
    ''' returned.
    ''' </summary>
    Friend Shared Function DsnServer(dsnName As String) As String

        Dim s As String

        s = OdbcTools.DsnProperty(dsnName, {"Server", "DBAlias", "DBQ", "ServerName", "Hostname"})

        If Not String.IsNullOrEmpty(s) Then
            Return s
        End If

        s = OdbcTools.DsnProperty(dsnName, {"Dbname"})
        ' 資料庫後面帶上主機 (Ex: MIS@192.168.0.26)
        If Not s Is Nothing AndAlso s.IndexOf("@"c) > 0 Then
            Return s.Substring(s.IndexOf("@"c) + 1)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Mirrors DsnServer: "sales@dbhost" gives "sales", while a Dbname without "@" is returned
    ''' whole, which may be Nothing.
    ''' </summary>
    Friend Shared Function DsnDatabase(dsnName As String) As String

        Dim s As String

        s = OdbcTools.DsnProperty(dsnName, {"Database", "DBAlias", "Initial Catalog"})

        If Not String.IsNullOrEmpty(s) Then
            Return s
        End If

        s = OdbcTools.DsnProperty(dsnName, {"Dbname"})
        ' 資料庫後面帶上主機 (Ex: MIS@192.168.0.26)
        If Not s Is Nothing AndAlso s.IndexOf("@"c) > 0 Then
            Return s.Substring(0, s.IndexOf("@"c))
        Else
            Return s
        End If

    End Function

    ''' <summary>
    ''' Only the registry is consulted, not db2cli.ini. The first key with a non-empty value decides
    ''' the result. Any text other than YES, True or T, in any case, returns False without checking
    ''' the remaining key.
    ''' </summary>
    Friend Shared Function DsnIntegratedSecurity(dsnName As String) As Boolean

        Dim s1 As String
        Dim s2 As String

        For Each s1 In {"Trusted_Connection", "Integrated Security"}
            s2 = OdbcTools.DsnRegistryProperty(dsnName, s1)
            If Not String.IsNullOrEmpty(s2) Then
                If String.Equals(s2, "YES", StringComparison.OrdinalIgnoreCase) Or _
                    String.Equals(s2, "True", StringComparison.OrdinalIgnoreCase) Or _
                    String.Equals(s2, "T", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
        Return False

    End Function

    Friend Shared Function DsnUserName(dsnName As String) As String
        Return OdbcTools.DsnProperty(dsnName, {"UID", "User ID", "UserID", "UserName", "LastUser", "User"})
    End Function

    ''' <summary>
    ''' Registry keys are tried first, then "PWD" in db2cli.ini. A miss there gives String.Empty
    ''' rather than Nothing, because IniReadString returns String.Empty when nothing is read.
    ''' </summary>
    Friend Shared Function DsnPassword(dsnName As String) As String

        Dim s1 As String
        Dim s2 As String

        For Each s1 In {"PWD", "Password"}
            s2 = OdbcTools.DsnRegistryProperty(dsnName, s1)
            If Not String.IsNullOrEmpty(s2) Then
                Return s2
            End If
        Next

        Return OdbcTools.DsnDB2Property(dsnName, "PWD")

    End Function

    ''' <summary>
    ''' Every name is tried in the registry before any is tried in the ini file. So a registry value
    ''' under a later name beats an ini value under an earlier name. A Nothing dsnName fails at
    ''' StartsWith.
    ''' </summary>
    Friend Shared Function DsnProperty(dsnName As String, propertyNames As String()) As String

        Dim s1 As String
        Dim s2 As String
        Dim fileName As String

        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        For Each s1 In propertyNames
            s2 = OdbcTools.DsnRegistryProperty(dsnName, s1)
            If Not String.IsNullOrEmpty(s2) Then
                Return s2
            End If
        Next

        fileName = OdbcTools.DB2IniFile()
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If

        For Each s1 In propertyNames
            s2 = OdbcTools.IniReadString(fileName, dsnName, s1, Nothing)
            If Not String.IsNullOrEmpty(s2) Then
                Return s2
            End If
        Next

        Return Nothing

    End Function

#End Region ' DSN Properties

#Region "ODBC Data Source Administrator in Windows"
    ''' <summary>
    ''' Registry.GetValue returns the default Nothing when the key is missing, and CStr turns
    ''' non-string values such as DWORDs into text. An empty user-level value also falls through to
    ''' the system key.
    ''' </summary>
    Friend Shared Function DsnRegistryProperty(dsnName As String, propertyName As String) As String

        Dim value As String

        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        ' 先往使用者目錄下找 (User DSN)
        value = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))

        ' 再往系統目錄下找 (System DSN)
        If String.IsNullOrEmpty(value) Then
            value = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
        End If

        Return value

    End Function

    ''' <summary>
    ''' The DSN name serves as the ini section name, as in [MYDSN] with key PWD=....
    ''' </summary>
    Friend Shared Function DsnDB2Property(dsnName As String, propertyName As String) As String

        Dim fileName As String

        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        fileName = OdbcTools.DB2IniFile()
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If

        Return OdbcTools.IniReadString(fileName, dsnName, propertyName, Nothing)

    End Function

    ''' <summary>
    ''' Only the user profile folder is checked; if the file is absent, the ini fallback in
    ''' DsnProperty, DsnDB2Property and DsnPassword is skipped.
    ''' </summary>
    Friend Shared Function DB2IniFile() As String

        Dim s As String

        s = System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\db2cli.ini"

        If File.Exists(s) Then
            Return s
        Else
            Return Nothing
        End If

    End Function
#End Region ' ODBC Data Source Administrator in Windows

#Region "Helper"
    ''' <summary>
    ''' Reads the "ODBC Data Sources" list, whose value names are DSN names and whose data is the
    ''' driver's name. As with DsnRegistryProperty, user entries are checked before system entries.
    ''' </summary>
    Friend Shared Function DsnDriver(dsnName As String) As String

        Dim s As String

        If String.IsNullOrEmpty(dsnName) Then
            Return Nothing
        End If

        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        s = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))

        If String.IsNullOrEmpty(s) Then
            s = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
        End If

       Return s

    End Function

    ''' <summary>
    ''' The argument becomes a subkey of ODBCINST.INI, where drivers are registered by driver name,
    ''' so a driver name such as DsnDriver returns is what matches. The Wow6432Node path is tried
    ''' when the first path yields no Driver value.
    ''' </summary>
    Friend Shared Function OdbcDriverFile(dsnName As String) As String

        Dim driverFile As String

        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        driverFile = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))

        If String.IsNullOrEmpty(driverFile) Then
            driverFile = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
        End If

        Return driverFile

    End Function

    Private Shared Function IniReadString(fileName As String, _
                                          section As String, _
                                          key As String, _
                                          defVal As String) As String

        Dim stringBuilder As New StringBuilder(MAX_ENTRY)
        Dim returnVal As Integer

        ' The return value is the count of characters copied. With a Nothing default, a missing
        ' key copies nothing, so the count is 0.
        returnVal = NativeMethods.GetPrivateProfileString(section, key, defVal, stringBuilder, MAX_ENTRY, fileName)
        ' A present but empty value also gives 0, so both cases collapse to String.Empty.
        If returnVal = 0 Then
            Return String.Empty
        Else
            Return stringBuilder.ToString()
        End If

    End Function

#End Region ' Helper

End Class
