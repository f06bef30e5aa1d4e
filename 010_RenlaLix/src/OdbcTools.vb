' Reads ODBC data source settings, looking in the registry first (per-user key, then per-machine
' key) and then, where a DSN property allows it, in a db2cli.ini file in the user profile. Each
' public Dsn* lookup tries an ordered list of property names and returns the first non-empty
' value, mostly through DsnProperty. A leading "DSN=" is stripped so full connection-string
' fragments can be passed. Every member is shared and stateless.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Provide information about ODBC dsn
''' </summary>
Friend NotInheritable Class OdbcTools
    ''' <summary>
    ''' Buffer size in characters handed to GetPrivateProfileString; longer ini values come back
    ''' truncated to fit.
    ''' </summary>
    Private Const MAX_ENTRY As Integer = 32768

    Private NotInheritable Class NativeMethods
        ''' <summary>
        ''' CharSet.Unicode binds the wide-character API, so StringBuilder contents need no ANSI
        ''' conversion.
        ''' </summary>
        <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", CharSet:=CharSet.Unicode)> _
        Friend Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
                                                       ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        End Function

        Private Sub New()
        End Sub
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' When none of the server-style names is set, it falls back to a Dbname of the form
    ''' database@server and returns the part after the "@": "sales@host1" gives "host1". A Dbname
    ''' with no "@" yields Nothing.
    ''' </summary>
    Friend Shared Function DsnServer(ByVal dsnName As String) As String
        Dim s As String = DsnProperty(dsnName, New String() { _
            "Server", _
            "DBAlias", _
            "DBQ", _
            "ServerName", _
            "Hostname" _
        })
        If Not String.IsNullOrEmpty(s) Then
            Return s
        End If
        s = DsnProperty(dsnName, New String() {"Dbname"})
        If s IsNot Nothing Then
            Dim index As Integer = s.IndexOf("@"c)
            ' Requiring index > 0 rejects a value that starts with "@", which would leave no
            ' database part.
            If index > 0 Then
                Return s.Substring(index + 1)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors DsnServer but keeps the part before the "@": "sales@host1" gives "sales". Unlike
    ''' DsnServer, a Dbname without "@" is returned whole, so a plain database name still works.
    ''' </summary>
    Friend Shared Function DsnDatabase(ByVal dsnName As String) As String
        Dim s As String = DsnProperty(dsnName, New String() { _
            "Database", _
            "DBAlias", _
            "Initial Catalog" _
        })
        If Not String.IsNullOrEmpty(s) Then
            Return s
        End If

        s = DsnProperty(dsnName, New String() {"Dbname"})
        If s IsNot Nothing Then
            Dim index As Integer = s.IndexOf("@"c)
            If index > 0 Then
                Return s.Substring(0, index)
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Only the registry is consulted. The first property that has any value decides the result:
    ''' YES, True or T in any case give True, and any other text, such as "No", gives False without
    ''' trying the next name.
    ''' </summary>
    Friend Shared Function DsnIntegratedSecurity(ByVal dsnName As String) As Boolean
        Dim propertyNames As String() = New String() { _
            "Trusted_Connection", _
            "Integrated Security" _
        }
        For Each propertyName As String In propertyNames
            Dim s As String = DsnRegistryProperty(dsnName, propertyName)
            If Not String.IsNullOrEmpty(s) Then
                Return (String.Equals(s, "YES", StringComparison.OrdinalIgnoreCase) _
                        Or String.Equals(s, "True", StringComparison.OrdinalIgnoreCase) _
                        Or String.Equals(s, "T", StringComparison.OrdinalIgnoreCase))
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Names are tried in this order, so a UID entry wins over a stale LastUser entry.
    ''' </summary>
    Friend Shared Function DsnUserName(ByVal dsnName As String) As String
        Return DsnProperty(dsnName, New String() { _
            "UID", _
            "User ID", _
            "UserID", _
            "UserName", _
            "LastUser", _
            "User" _
        })
    End Function

    ''' <summary>
    ''' Registry names are tried first. Only PWD is read from db2cli.ini, which gives Nothing when
    ''' that file is absent and an empty string when the file exists but has no such key.
    ''' </summary>
    Friend Shared Function DsnPassword(ByVal dsnName As String) As String
        Dim propertyNames As String() = New String() {"PWD", "Password"}
        For Each propertyName As String In propertyNames
            Dim s As String = DsnRegistryProperty(dsnName, propertyName)
            If Not String.IsNullOrEmpty(s) Then
                Return s
            End If
        Next
        Return DsnDB2Property(dsnName, "PWD")
    End Function

    ''' <summary>
    ''' Two passes run: every name in the registry, then every name in the ini file. A registry hit
    ''' on a later name therefore beats an ini hit on an earlier one. Nothing is returned when all
    ''' lookups are empty.
    ''' </summary>
    Friend Shared Function DsnProperty(ByVal dsnName As String, ByVal propertyNames As String()) As String
        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If

        For Each propertyName As String In propertyNames
            Dim s As String = DsnRegistryProperty(dsnName, propertyName)
            If Not String.IsNullOrEmpty(s) Then
                Return s
            End If
        Next

        Dim db2File As String = DB2IniFile()
        If String.IsNullOrEmpty(db2File) Then
            Return Nothing
        End If
        For Each propertyName As String In propertyNames
            ' The DSN name is the ini section, and each property name is a key inside it.
            Dim s As String = IniReadString(db2File, dsnName, propertyName, Nothing)
            If Not String.IsNullOrEmpty(s) Then
                Return s
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The per-user key is checked before the per-machine one, so a user DSN overrides a system DSN
    ''' of the same name. Registry.GetValue returns Nothing for a missing key, and CStr turns
    ''' numeric values into text such as "1".
    ''' </summary>
    Friend Shared Function DsnRegistryProperty(ByVal dsnName As String, ByVal propertyName As String) As String
        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim result As String = CStr(Registry.GetValue( _
            "HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
        If String.IsNullOrEmpty(result) Then
            result = CStr(Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
        End If
        Return result
    End Function

    Friend Shared Function DsnDB2Property(ByVal dsnName As String, ByVal propertyName As String) As String
        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim db2File As String = DB2IniFile()
        If String.IsNullOrEmpty(db2File) Then
            Return Nothing
        End If
        Return IniReadString(db2File, dsnName, propertyName, Nothing)
    End Function

    ''' <summary>
    ''' Only the user-profile location is checked, and a missing file disables every ini fallback.
    ''' </summary>
    Friend Shared Function DB2IniFile() As String
        Dim db2File As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\db2cli.ini"
        If File.Exists(db2File) Then
            Return db2File
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The "ODBC Data Sources" key maps each DSN name to its driver's name, so the result is a
    ''' driver name rather than a file path. Null or empty input returns Nothing.
    ''' </summary>
    Friend Shared Function DsnDriver(ByVal dsnName As String) As String
        If String.IsNullOrEmpty(dsnName) Then
            Return Nothing
        End If
        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim result As String = CStr(Registry.GetValue( _
            "HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
        If String.IsNullOrEmpty(result) Then
            result = CStr(Registry.GetValue( _
                "HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
        End If
        Return result
    End Function

    ''' <summary>
    ''' The argument is used as a key name under ODBCINST.INI, the registry area indexed by driver
    ''' name, and its "Driver" value is the driver library path. The Wow6432Node branch finds 32-bit
    ''' registrations on 64-bit Windows.
    ''' </summary>
    Friend Shared Function OdbcDriverFile(ByVal dsnName As String) As String
        If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
            dsnName = dsnName.Substring(4)
        End If
        Dim result As String = _
            CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
        If String.IsNullOrEmpty(result) Then
            result = _
                CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", _
                                       Nothing))
        End If
        Return result
    End Function

    ''' <summary>
    ''' The API returns the number of characters copied, and zero is mapped to String.Empty. A
    ''' missing key and an empty value therefore look the same, and defVal is not returned in that
    ''' case.
    ''' </summary>
    Private Shared Function IniReadString(ByVal fileName As String, ByVal section As String, ByVal key As String, ByVal defVal As String) As String
        Dim buffer As New StringBuilder(MAX_ENTRY)
        If NativeMethods.GetPrivateProfileString(section, key, defVal, buffer, MAX_ENTRY, fileName) = 0 Then
            Return String.Empty
        End If
        Return buffer.ToString()
    End Function
End Class
