Imports System.Configuration
Imports System.Data.Common
Imports System.Reflection
Imports System.Security
Imports System.Threading

''' <summary>
''' One database a job test saves into: rtdb_pg on the PostgreSQL server of BACKEND_PG, rtdb_my on
''' the MariaDB server of BACKEND_MYSQL (own databases, because the configuration tables rtd_tables
''' and rtd_fields have fixed names; distinct names, because RealTimeToDB keys its connections by
''' server and database). Each holds the configuration tables and
'''   rtdb_source   the rows the RTD database-table topic {rtdb_src_xx, rtdb_source, symbol, price} reads
'''   rtdb_quotes   updated by its key: RTD server information, the RTD price, DDE RTDBDDE|quotes!symbol.last, =NOW()
'''   rtdb_history  IS_HISTORY, rows from LOAD_CODE (the symbols of rtdb_source): RTD price, =UTCNOW()
''' </summary>
Friend Class JobDatabase

    Friend ReadOnly Name As String
    Friend ReadOnly ProviderName As String
    Friend ReadOnly ConnectionString As String
    Private ReadOnly Factory As DbProviderFactory
    Private ReadOnly IsPg As Boolean
    ''' <summary>The column type of date and time columns.</summary>
    Friend ReadOnly TimestampType As String

    Friend Sub New(isPg As Boolean)
        Me.IsPg = isPg
        Dim envName = If(isPg, "BACKEND_PG", "BACKEND_MYSQL")
        Dim server = Environment.GetEnvironmentVariable(envName)
        Assert.False(String.IsNullOrEmpty(server), envName & " is not set (see README: database setup)")
        Name = If(isPg, "rtdb_pg", "rtdb_my")
        ProviderName = If(isPg, "Npgsql", "MySql.Data.MySqlClient")
        Factory = If(isPg, CType(Npgsql.NpgsqlFactory.Instance, DbProviderFactory), MySqlConnector.MySqlConnectorFactory.Instance)
        If isPg Then
            If OnServer(server, "SELECT COUNT(*) FROM pg_database WHERE datname = @p0", Name).ToString() = "0" Then OnServer(server, "CREATE DATABASE " & Name)
        Else
            OnServer(server, "CREATE DATABASE IF NOT EXISTS " & Name)
        End If
        Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = server}
        builder("Database") = Name
        ConnectionString = builder.ConnectionString

        Dim dbl = If(isPg, "DOUBLE PRECISION", "DOUBLE")
        TimestampType = If(isPg, "TIMESTAMP", "DATETIME(3)")
        Dim ts = TimestampType
        Drop()
        Execute("CREATE TABLE rtd_tables (TABLE_SCHEMA VARCHAR(128), TABLE_NAME VARCHAR(128) NOT NULL, LOAD_CODE VARCHAR(4000), IS_HISTORY INTEGER, TIME_ZONE VARCHAR(64), RTD_INSTANCE_NAME VARCHAR(64))")
        Execute("CREATE TABLE rtd_fields (TABLE_SCHEMA VARCHAR(128), TABLE_NAME VARCHAR(128) NOT NULL, COLUMN_NAME VARCHAR(128) NOT NULL, RTD_FORMULA VARCHAR(1024), IS_DISABLED INTEGER)")
        Execute("CREATE TABLE rtdb_source (symbol VARCHAR(10) PRIMARY KEY, price " & dbl & ")")
        Execute("CREATE TABLE rtdb_quotes (symbol VARCHAR(10) PRIMARY KEY, rtd_version VARCHAR(10), rtd_price " & dbl & ", dde_last " & dbl & ", updated " & ts & ")")
        Execute("CREATE TABLE rtdb_history (id " & If(isPg, "SERIAL", "INT AUTO_INCREMENT") & " PRIMARY KEY, symbol VARCHAR(10), rtd_price " & dbl & ", updated " & ts & ")")
        For Each row In {({"AAA", 10.5}), ({"BBB", 20.25})}
            Execute("INSERT INTO rtdb_source (symbol, price) VALUES (@p0, @p1)", row)
            Execute("INSERT INTO rtdb_quotes (symbol) VALUES (@p0)", row(0))
        Next
        Execute("INSERT INTO rtd_tables (TABLE_NAME, LOAD_CODE, IS_HISTORY) VALUES (@p0, @p1, @p2)", "rtdb_history", "SELECT symbol FROM rtdb_source ORDER BY symbol", 1)
        Dim price = "=RTD(""galtario.rtd"",,""rtdb_src_" & Name.Substring(5) & """,""rtdb_source"",""[symbol]"",""price"")"
        For Each field In {({"rtdb_quotes", "symbol", Nothing}), ({"rtdb_quotes", "rtd_version", "=RTD(""galtario.rtd"",,""RTD_SERVER_VERSION"")"}),
                           ({"rtdb_quotes", "rtd_price", price}), ({"rtdb_quotes", "dde_last", "=RTDBDDE|quotes!'[symbol].last'"}),
                           ({"rtdb_quotes", "updated", "=NOW()"}), ({"rtdb_history", "id", Nothing}), ({"rtdb_history", "symbol", Nothing}),
                           ({"rtdb_history", "rtd_price", price}), ({"rtdb_history", "updated", "=UTCNOW()"})}
            Execute("INSERT INTO rtd_fields (TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES (@p0, @p1, @p2)", field)
        Next
        ' DataProviders/rtdb_src_xx.config beside RealTimeToExcel.dll: the database of the topic.
        Dim providers = Path.Combine(Path.GetDirectoryName(New Uri(GetType(RenlaLix.RtdServer).Assembly.CodeBase).LocalPath), "DataProviders")
        Directory.CreateDirectory(providers)
        System.IO.File.WriteAllText(Path.Combine(providers, "rtdb_src_" & Name.Substring(5) & ".config"),
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings><add name=""" & Name & """ connectionString=""" &
            SecurityElement.Escape(ConnectionString) & """ providerName=""" & ProviderName & """ /></connectionStrings></configuration>")
    End Sub

    Friend Sub Drop()
        Execute("DROP TABLE IF EXISTS rtd_tables, rtd_fields, rtdb_source, rtdb_quotes, rtdb_history")
    End Sub

    Private Function Command(connection As DbConnection, sql As String, values() As Object) As DbCommand
        Dim cmd = connection.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To values.Length - 1
            Dim p = cmd.CreateParameter()
            p.ParameterName = "@p" & i
            p.Value = If(values(i), DBNull.Value)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    Private Function OnServer(server As String, sql As String, ParamArray values() As Object) As Object
        Using connection = Factory.CreateConnection()
            connection.ConnectionString = server
            connection.Open()
            Using cmd = Command(connection, sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function


    Friend Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return OnServer(ConnectionString, sql, values)
    End Function

    Friend Sub Execute(sql As String, ParamArray values() As Object)
        OnServer(ConnectionString, sql, values)
    End Sub

    Friend Function Count(sql As String, ParamArray values() As Object) As Integer
        Return Convert.ToInt32(Scalar(sql, values))
    End Function

End Class

''' <summary>
''' The window as the job tests open it: the two databases as its connection strings, a running
''' trial, the DDE service RTDBDDE serving quotes AAA.last and BBB.last.
''' </summary>
Friend Module JobHost

    ''' <summary>
    ''' Writes the connection strings and settings into this process's configuration file, as a
    ''' user writes RealTimeToDB.exe.config. Mono's RefreshSection does not re-read the file, so
    ''' its cached reading is dropped too.
    ''' </summary>
    Friend Sub Configure(databases As IEnumerable(Of JobDatabase), settings As IDictionary(Of String, String))
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        config.ConnectionStrings.ConnectionStrings.Clear()
        For Each db In databases
            config.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings(db.Name, db.ConnectionString, db.ProviderName))
        Next
        For Each setting In settings
            config.AppSettings.Settings.Remove(setting.Key)
            config.AppSettings.Settings.Add(setting.Key, setting.Value)
        Next
        config.Save()
        ConfigurationManager.RefreshSection("connectionStrings")
        ConfigurationManager.RefreshSection("appSettings")
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)?.GetValue(Nothing)
        If system IsNot Nothing Then system.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance)?.SetValue(system, Nothing)
    End Sub

    Friend Function OpenForm(databases As IEnumerable(Of JobDatabase), Optional settings As IDictionary(Of String, String) = Nothing) As FormRealTimeToDB
        Dim all As New Dictionary(Of String, String) From {{"RefreshTimerInterval", "500"}, {"MinimizeToTray", "false"}, {"AutoStart", "false"}}
        If settings IsNot Nothing Then
            For Each setting In settings
                all(setting.Key) = setting.Value
            Next
        End If
        Configure(databases, all)
        DbRegFunctions.RegInstallDate = Date.Today.AddDays(-1)
        DbRegFunctions.InstallDate = Date.Today.AddDays(-1)
        NDde.DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "1.5")
        NDde.DdeMemoryService.SetValue("RTDBDDE", "quotes", "BBB.last", "2.5")
        Dim form As New FormRealTimeToDB()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Pumps the window's messages until the condition holds.</summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            Try
                If condition() Then Return True
            Catch ex As DbException
            End Try
            Thread.Sleep(50)
        Loop While Date.Now < until
        Return False
    End Function

    ''' <summary>Pumps the window's messages for a while.</summary>
    Friend Sub Pump(seconds As Double)
        Dim until = Date.Now.AddSeconds(seconds)
        Do While Date.Now < until
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Closes the window as the user does: it waits for the tables to stop.</summary>
    Friend Sub CloseForm(form As FormRealTimeToDB)
        If form.IsDisposed Then Return
        form.Close()
        WaitFor(Function() form.IsDisposed)
    End Sub

End Module

''' <summary>
''' A web site on 127.0.0.1 that the data-provider plug-ins reach through the proxy setting: it
''' answers each proxied "GET http://host/path" with the body of the first page whose key the
''' address contains (404 otherwise).
''' </summary>
Friend NotInheritable Class JobWebSite
    Implements IDisposable

    Private ReadOnly Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    Private ReadOnly Pages As IDictionary(Of String, String)

    Friend Sub New(pages As IDictionary(Of String, String))
        Me.Pages = pages
        Listener.Start()
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using client = Listener.AcceptTcpClient(), stream = client.GetStream()
                    Dim reader As New StreamReader(stream, Text.Encoding.ASCII)
                    Dim url = If(reader.ReadLine(), "")
                    Do While Not String.IsNullOrEmpty(reader.ReadLine())
                    Loop
                    Dim body = Pages.Where(Function(p) url.Contains(p.Key)).Select(Function(p) p.Value).FirstOrDefault()
                    Dim content = Text.Encoding.UTF8.GetBytes(If(body, "Not found"))
                    Dim header = Text.Encoding.ASCII.GetBytes(If(body Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf &
                        "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    stream.Write(header, 0, header.Length)
                    stream.Write(content, 0, content.Length)
                End Using
            Loop
        Catch ex As Net.Sockets.SocketException
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        Net.WebRequest.DefaultWebProxy = Nothing
    End Sub

End Class
