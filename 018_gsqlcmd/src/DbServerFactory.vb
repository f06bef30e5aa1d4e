' Creates and caches one DbServer per server type. GetServer picks the server-specific subclass
' for known types and falls back to a plain DbServer for the rest, such as Unknown or
' NotInitialized. It stores the instance so later requests for that type return the same object.
Imports System.Diagnostics
Imports System.Globalization
Friend NotInheritable Class DbServerFactory
    ''' <summary>
    ''' DbProviders.GetProvider also checks this switch before tracing.
    ''' </summary>
    Friend Shared Property TraceProvider As BooleanSwitch = New BooleanSwitch("DebugDbProvider", "Trace DbServer and DbProvider creation")

    Friend Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        Dim info As DbServer = Nothing
        ' The dictionary is filled lazily, on the first request for each type.
        If Not Servers.TryGetValue(serverType, info) Then
            Select Case serverType
                Case DbServerType.SqlServer
                    info = New DbServerSqlServer()
                Case DbServerType.SqlServerCE
                    info = New DbServerSqlServerCE()
                Case DbServerType.Oracle
                    info = New DbServerOracle()
                Case DbServerType.DB2
                    info = New DbServerDB2()
                Case DbServerType.MySql
                    info = New DbServerMySQL()
                Case DbServerType.NuoDB
                    info = New DbServerNuoDB()
                Case DbServerType.PostgreSQL
                    info = New DbServerPostgreSQL()
                Case DbServerType.OData
                    info = New DbServerOData()
                Case DbServerType.Text
                    info = New DbServerText()
                Case Else
                    info = New DbServer(serverType)
            End Select
            Servers.Add(serverType, info)
            If TraceProvider.Enabled Then Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "DbServer created: {0}", info.DebugName()))
        End If
        Return info
    End Function

    Private Shared Servers As New Dictionary(Of DbServerType, DbServer)
    Private Sub New()
    End Sub
End Class
