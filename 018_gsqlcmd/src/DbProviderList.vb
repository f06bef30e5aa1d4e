' Builds a list of database connection choices from four sources: installed .NET provider
' factories, OLE DB providers, ODBC drivers and ODBC data source names. Only entries matching
' known database families are kept. GetProviders reads the sources in a fixed order, so .NET
' entries come first, then OLE DB, then ODBC drivers, then system and user DSNs. Each entry pairs
' a key with display text. For non-.NET sources the key is a connection-string fragment such as
' "Provider=..." or "Driver=...". The ODBC lists are registry value names read by
' RegistryValueList.
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb

Friend NotInheritable Class DbProviderList
    Private Sub New()
    End Sub

    Friend Shared Function GetProviders() As IList(Of KeyValuePair(Of String, String))
        Dim list = New List(Of KeyValuePair(Of String, String))()

        ' Add .NET data providers.
        For Each item As KeyValuePair(Of String, String) In NetProviderFactoryClasses()
            ' Matching is a case-insensitive prefix test, so any invariant name beginning with one
            ' of these strings is accepted. The SqlServerCe test requires the trailing dot.
            If item.Key.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("System.Data.SqlServerCe.", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("Npgsql", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("NuoDb.Data.Client", StringComparison.OrdinalIgnoreCase) Then
                list.Add(New KeyValuePair(Of String, String)(item.Key, item.Value))
            End If
        Next

        ' Add OLE DB providers.
        For Each item As KeyValuePair(Of String, String) In OleDbProviderDictionary()
            If item.Key.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) OrElse
                    item.Key.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
                ' The key becomes a connection-string fragment, so SQLOLEDB yields
                ' "Provider=SQLOLEDB". The value keeps the enumerator's description.
                list.Add(New KeyValuePair(Of String, String)("Provider=" + item.Key, item.Value))
            End If
        Next

        ' Add ODBC drivers.
        For Each key As String In OdbcDriverList()
            ' Keys are value names under the ODBC Drivers registry key, so the driver name serves
            ' as both fragment and display text.
            If key.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) OrElse
                    key.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) OrElse
                    key.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) OrElse
                    key.StartsWith("MariaDB ODBC", StringComparison.OrdinalIgnoreCase) OrElse
                    key.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) OrElse
                    key.StartsWith("PostgreSQL ", StringComparison.OrdinalIgnoreCase) Then
                list.Add(New KeyValuePair(Of String, String)("Driver=" + key, key))
            ElseIf key.IndexOf("Microsoft", StringComparison.OrdinalIgnoreCase) < 0 AndAlso Not key.StartsWith("NuoDB ODBC", StringComparison.OrdinalIgnoreCase) Then
                list.Add(New KeyValuePair(Of String, String)("Driver=" + key, key))
            End If
        Next

        ' Add ODBC system DSNs.
        For Each key As String In OdbcSystemDsnList()
            ' System and user DSNs are not merged, so a name defined in both appears twice with
            ' the same "DSN=" key.
            list.Add(New KeyValuePair(Of String, String)("DSN=" + key, key))
        Next

        ' Add ODBC user DSNs.
        For Each key As String In OdbcUserDsnList()
            list.Add(New KeyValuePair(Of String, String)("DSN=" + key, key))
        Next

        Return list
    End Function

    Private Shared Function NetProviderFactoryClasses() As IDictionary(Of String, String)
        Dim dict = New Dictionary(Of String, String)()

        ' Only ConfigurationException is caught. It is traced, and whatever was added before the
        ' failure is returned instead of aborting the whole listing.
        Try
            Dim dt As DataTable = DbProviderFactories.GetFactoryClasses()
            For Each row As DataRow In dt.Rows
                dict.Add(CStr(row("InvariantName")), CStr(row("Name")))
            Next

        Catch ex As ConfigurationException
            Trace.WriteLine(ex.Message + vbNewLine + ex.StackTrace)
        End Try

        Return dict
    End Function

    Friend Shared Function OleDbProviderDictionary() As IDictionary(Of String, String)
        Dim dict = New Dictionary(Of String, String)()

        Dim oleDbEnumerator = New OleDbEnumerator()
        Dim dt As DataTable = oleDbEnumerator.GetElements()
        For Each row As DataRow In dt.Rows
            ' Only rows with SOURCES_TYPE 1 are kept. Assigning through the indexer means a
            ' repeated name overwrites the earlier description instead of throwing.
            If CInt(row("SOURCES_TYPE")) = 1 Then
                dict(CStr(row("SOURCES_NAME"))) = CStr(row("SOURCES_DESCRIPTION"))
            End If
        Next

        Return dict
    End Function

    Friend Shared Function OdbcDriverList() As IList(Of String)
        Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers")
    End Function

    Friend Shared Function OdbcSystemDsnList() As IList(Of String)
        Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
    End Function

    Friend Shared Function OdbcUserDsnList() As IList(Of String)
        Return RegistryValueList("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources")
    End Function

    Private Shared Function RegistryValueList(key As String) As IList(Of String)
        Dim list = New List(Of String)()

        ' The first path segment selects the hive. For example,
        ' "HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources" gives the hive plus four
        ' subkey names.
        Dim subkeys = key.Split("\"c)

        Dim baseKey As RegistryKey
        Select Case UCase(subkeys(0))
            Case "HKEY_LOCAL_MACHINE"
                baseKey = Registry.LocalMachine
            Case "HKEY_CURRENT_USER"
                baseKey = Registry.CurrentUser
            Case "HKEY_CLASSES_ROOT"
                baseKey = Registry.ClassesRoot
            Case "HKEY_CURRENT_CONFIG"
                baseKey = Registry.CurrentConfig
            ' An unrecognized hive name yields an empty list, not an error.
            Case Else
                Return list
        End Select

        ' The path is opened one segment at a time, and each intermediate key is closed once its
        ' child is open. The hive root at i = 1 is left open. If any segment is missing, an empty
        ' list is returned.
        For i = 1 To subkeys.Length - 1
            Dim parentKey As RegistryKey = baseKey
            baseKey = parentKey.OpenSubKey(subkeys(i))
            If i > 1 Then
                parentKey.Close()
            End If

            If baseKey Is Nothing Then
                Return list
            End If
        Next

        Try
            ' Only value names are collected; the value data is never read.
            Dim names As String() = baseKey.GetValueNames()
            For Each s As String In names
                list.Add(s)
            Next
        Finally
            ' Closes the final key even if reading its value names throws.
            baseKey.Close()
        End Try

        Return list
    End Function

End Class
