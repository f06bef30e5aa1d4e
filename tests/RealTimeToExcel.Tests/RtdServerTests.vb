Imports System.Data.Common
Imports System.Security
Imports RenlaLix

''' <summary>
''' RealTimeToExcel.dll as a host loads it: DataProviders/ beside the library, topics through
''' RtdServer. The databases come from BACKEND_PG and BACKEND_MYSQL.
''' </summary>
Public Class RtdServerTests

    ''' <summary>
    ''' Uri.LocalPath turns the assembly's CodeBase URI into a file path. The config files the tests
    ''' write go here, and ServerInformationTopics expects the server to report this same directory,
    ''' so the topics read the configs from here.
    ''' </summary>
    Private Shared ReadOnly ProviderDirectory As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(RtdServer).Assembly.CodeBase).LocalPath), "DataProviders")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test. CreateDirectory
    ''' leaves a folder that already exists as it is.
    ''' </summary>
    Public Sub New()
        ' A fresh DataProviders folder starts the trial.
        Directory.CreateDirectory(ProviderDirectory)
    End Sub

    ''' <summary>
    ''' An unset or empty variable fails the test here with the variable's name, instead of passing
    ''' Nothing on to a connection constructor.
    ''' </summary>
    Private Shared Function Setting(name As String) As String
        Dim value = Environment.GetEnvironmentVariable(name)
        Assert.False(String.IsNullOrEmpty(value), name & " is not set (see README: database setup)")
        Return value
    End Function

    ''' <summary>
    ''' DataProviders/&lt;name&gt;.config: the connection string and DefaultSchema of a database
    ''' table topic.
    ''' </summary>
    Private Shared Sub WriteTableConfig(name As String, providerName As String, connectionString As String, defaultSchema As String, Optional nextRequestDelay As String = Nothing)
        ' Only the connection string goes through SecurityElement.Escape, since it can hold
        ' quotes, ampersands or angle brackets inside an XML attribute. Name, providerName,
        ' defaultSchema and nextRequestDelay go in as given and must already be XML-safe. The
        ' NextRequestDelay key is written only when a value is passed.
        File.WriteAllText(Path.Combine(ProviderDirectory, name & ".config"),
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
            "<configuration>" & vbLf &
            "  <connectionStrings>" & vbLf &
            "    <add name=""" & name & """ connectionString=""" & SecurityElement.Escape(connectionString) & """ providerName=""" & providerName & """ />" & vbLf &
            "  </connectionStrings>" & vbLf &
            "  <appSettings>" & vbLf &
            "    <add key=""DefaultSchema"" value=""" & defaultSchema & """ />" & vbLf &
            If(nextRequestDelay Is Nothing, "", "    <add key=""NextRequestDelay"" value=""" & nextRequestDelay & """ />" & vbLf) &
            "  </appSettings>" & vbLf &
            "</configuration>" & vbLf)
    End Sub

    Private Shared Sub Execute(connection As DbConnection, sql As String, ParamArray values() As Object)
        Using command = connection.CreateCommand()
            command.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim p = command.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = values(i)
                command.Parameters.Add(p)
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' rte_prices: primary key (symbol, trade_date), a second index on symbol alone.
    ''' </summary>
    Private Shared Sub CreatePrices(connection As DbConnection, priceType As String)
        ' Dropping first lets every test start from the same three rows, whatever an earlier run
        ' left behind.
        Execute(connection, "DROP TABLE IF EXISTS rte_prices")
        ' The price type is chosen by the caller per backend. Volume is text, so "1.5M" can be
        ' checked both as a string and, through the volume$ column, as 1500000.
        Execute(connection, "CREATE TABLE rte_prices (symbol varchar(10) NOT NULL, trade_date date NOT NULL, price " & priceType & " NULL, volume varchar(20) NULL, PRIMARY KEY (symbol, trade_date))")
        Execute(connection, "CREATE INDEX ix_rte_prices_symbol ON rte_prices (symbol)")
        Dim insert = "INSERT INTO rte_prices (symbol, trade_date, price, volume) VALUES (@p0, @p1, @p2, @p3)"
        ' AAPL gets two dates and MSFT one. The empty-key topics rely on this: for AAPL the MAX
        ' date is 2024-01-03 (12.25), and on 2024-01-02 the MAX symbol is MSFT (20.0).
        Execute(connection, insert, "AAPL", New Date(2024, 1, 2), 10.5, "1.5M")
        Execute(connection, insert, "AAPL", New Date(2024, 1, 3), 12.25, "2K")
        Execute(connection, insert, "MSFT", New Date(2024, 1, 2), 20.0, "3M")
    End Sub

    ''' <summary>
    ''' Topics {config, table, key…, column}: the row of the index with as many columns as keys,
    ''' MAX() for an empty key, the X$ and rtd_ columns, then an UPDATE seen through UpdateNotify,
    ''' RefreshData and the X:tick column.
    ''' </summary>
    Private Shared Sub CheckTableTopics(configName As String, connection As DbConnection)
        Dim host As New RtdHost()
        ' ServerStart is expected to return 1 before any topic is connected.
        Assert.Equal(1, host.Start())
        Try
            host.Connect(1, configName, "rte_prices", "AAPL", "2024-01-03", "price")
            ' With one key the row comes from the symbol-only index, and MSFT has a single row, so
            ' the value is 20.0.
            host.Connect(2, configName, "rte_prices", "MSFT", "price")
            ' An empty trade_date takes MAX(trade_date) for AAPL, which is 2024-01-03, giving
            ' 12.25.
            host.Connect(3, configName, "rte_prices", "AAPL", "", "price")
            host.Connect(4, configName, "rte_prices", "AAPL", "2024-01-02", "volume")
            ' The $ suffix reads the text "1.5M" as the number 1500000.0.
            host.Connect(5, configName, "rte_prices", "AAPL", "2024-01-02", "volume$")
            ' The tick column starts at 0 and is expected to reach 1 after the UPDATE below
            ' changes the row.
            host.Connect(6, configName, "rte_prices", "AAPL", "2024-01-03", "price:tick")
            host.Connect(7, configName, "rte_prices", "AAPL", "2024-01-03", "rtd_Table")
            ' The row id joins the key values with a dot: "AAPL.2024-01-03".
            host.Connect(8, configName, "rte_prices", "AAPL", "2024-01-03", "rtd_RowID")
            host.Connect(9, configName, "rte_prices", "AAPL", "2024-01-03", "rtd_LastError")
            ' An empty leading key takes the MAX symbol among rows dated 2024-01-02. That is MSFT,
            ' so the value is 20.0.
            host.Connect(10, configName, "rte_prices", "", "2024-01-02", "price")

            ' Values arrive asynchronously, so the test waits, up to WaitFor's 30 seconds, until
            ' two topics of different rows are filled. On a timeout, Describe dumps every topic's
            ' value.
            Assert.True(host.WaitFor(Function() Equals(host.Values(1), 12.25) AndAlso Equals(host.Values(4), "1.5M")), "no values: " & Describe(host))
            Assert.Equal(20.0, host.Values(2))
            Assert.Equal(12.25, host.Values(3))
            Assert.Equal(1500000.0, host.Values(5))
            Assert.Equal(0, host.Values(6))
            Assert.Equal(configName, host.Values(7))
            Assert.Equal("AAPL.2024-01-03", host.Values(8))
            Assert.Equal(0, host.Values(9))
            Assert.True(host.WaitFor(Function() Equals(host.Values(10), 20.0)), "no MAX row for an empty leading key: " & Describe(host))

            ' The change is made through the test's own connection, not through the server. Topics
            ' 1 and 3 point at the same row, so both should go from 12.25 to 13.0, and the tick
            ' goes from 0 to 1.
            Execute(connection, "UPDATE rte_prices SET price = @p0 WHERE symbol = @p1 AND trade_date = @p2", 13.0, "AAPL", New Date(2024, 1, 3))
            Assert.True(host.WaitFor(Function() Equals(host.Values(1), 13.0) AndAlso Equals(host.Values(3), 13.0) AndAlso Equals(host.Values(6), 1)), "no update: " & Describe(host))
            ' WaitFor also refreshes every second, so this check is what shows that the server
            ' itself signalled the change.
            Assert.True(host.NotifyCount > 0, "no UpdateNotify")
        Finally
            ' Terminating in Finally stops the server even when an assertion above throws.
            host.Server.ServerTerminate()
        End Try
    End Sub

    ''' <summary>
    ''' The output is Key=Value pairs joined by "; ", with Nothing written for a null value, for use
    ''' in failure messages.
    ''' </summary>
    Private Shared Function Describe(host As RtdHost) As String
        Return String.Join("; ", host.Values.Select(Function(p) p.Key & "=" & If(p.Value Is Nothing, "Nothing", p.Value.ToString())))
    End Function

    <Fact>
    Public Sub ServerInformationTopics()
        Dim host As New RtdHost()
        ' These topics need no database or config file: each is answered from the topic's single
        ' string.
        Assert.Equal(1, host.Start())
        Try
            Assert.Equal("4.0", host.Connect(1, "RTD_SERVER_VERSION"))
            Assert.StartsWith("Trial: ", CStr(host.Connect(2, "rtd_server_registration")))
            Assert.Equal(2000, host.Connect(3, "RTD_SERVER_REFRESHTIMERINTERVAL"))
            Assert.True(Directory.Exists(CStr(host.Connect(4, "RTD_SERVER_DATACACHEDIRECTORY"))))
            Assert.Equal(ProviderDirectory, host.Connect(5, "RTD_SERVER_DATAPROVIDERDIRECTORY"))
            Assert.Equal(TimeZoneInfo.Local.StandardName, host.Connect(6, "RTD_SERVER_TIMEZONE"))
            Assert.Equal(False, host.Connect(7, "RTD_SERVER_TRACEDOWNLOAD"))
            Assert.Equal(Date.Today, host.Connect(8, "RTD_SERVER_DATE"))
            Assert.Equal(RtdServer.GetLastTradeDate(Date.Now).Date, host.Connect(9, "RTD_SERVER_LASTCLOSEDTRADEDATE"))
            ' An unknown information name gives #N/A, the error code that IsNA checks.
            Assert.True(RtdHost.IsNA(host.Connect(10, "RTD_SERVER_NOSUCHTHING")))
            Assert.Equal(1, host.Server.Heartbeat())
            ' Server-information cells are answered at connect time and never refreshed.
            Assert.Equal(0, host.Refresh())
        Finally
            host.Server.ServerTerminate()
        End Try
    End Sub

    ''' <summary>
    ''' An open PostgreSQL connection, with rte_prices made and the RtePg topic config written.
    ''' </summary>
    Private Shared Function OpenPgPrices() As Npgsql.NpgsqlConnection
        ' The caller owns the returned open connection and must dispose it.
        Dim connectionString = Setting("BACKEND_PG")
        Dim connection As New Npgsql.NpgsqlConnection(connectionString)
        connection.Open()
        CreatePrices(connection, "double precision")
        ' PostgreSQL tables live in the public schema; the MariaDB config passes an empty
        ' DefaultSchema.
        WriteTableConfig("RtePg", "Npgsql", connectionString, "public")
        Return connection
    End Function

    <Fact>
    Public Sub PostgreSqlTableTopics()
        Using connection = OpenPgPrices()
            CheckTableTopics("RtePg", connection)
        End Using
    End Sub

    <Fact>
    Public Sub MariaDbTableTopics()
        Dim connectionString = Setting("BACKEND_MYSQL")
        Using connection As New MySqlConnector.MySqlConnection(connectionString)
            connection.Open()
            CreatePrices(connection, "double")
            ' The provider name in the config differs from the client library the test itself uses
            ' to set up the table.
            WriteTableConfig("RteMy", "MySql.Data.MySqlClient", connectionString, "")
            CheckTableTopics("RteMy", connection)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTableAndColumnGiveErrors()
        ' The connection is not in a Using block, so the Finally disposes it after the server has
        ' stopped.
        Dim connection = OpenPgPrices()
        Dim host As New RtdHost()
        host.Start()
        Try
            ' Only one key value is given for a table that does not exist; the rtd_LastMessage
            ' cell is expected to carry the server's message.
            host.Connect(1, "RtePg", "rte_nosuchtable", "AAPL", "rtd_LastMessage")
            ' An unknown column is expected to end as #N/A once the row query fails (checked
            ' further down).
            host.Connect(2, "RtePg", "rte_prices", "MSFT", "2024-01-02", "nosuchcolumn")
            host.Connect(3, "RtePg", "rte_prices", "MSFT", "2024-01-02", "price")
            host.Connect(5, "RtePg", "rte_prices", "MSFT", "2024-01-02", "rtd_LastError")
            host.Connect(6, "RtePg", "rte_prices", "MSFT", "2024-01-02", "rtd_LastMessage")
            ' A setting beyond the Integer range falls back to its default.
            WriteTableConfig("RteBig", "Npgsql", Setting("BACKEND_PG"), "public", "5000000000")
            ' 5000000000 is above Integer.MaxValue (2147483647), yet this topic must still deliver
            ' 20.0, like topic 3 on the valid config.
            host.Connect(7, "RteBig", "rte_prices", "MSFT", "2024-01-02", "price")
            Assert.True(host.WaitFor(Function() Equals(host.Values(1), "The table does not exist in a database") AndAlso Equals(host.Values(3), 20.0) AndAlso Equals(host.Values(7), 20.0)), Describe(host))
            ' A row query that fails hands its error on to the rtd_ cells.
            Execute(connection, "DROP TABLE rte_prices")
            ' After the table is dropped, rtd_LastError is expected to become -2 and
            ' rtd_LastMessage to name the table.
            Assert.True(host.WaitFor(Function() Equals(host.Values(5), -2)), Describe(host))
            Assert.Contains("rte_prices", CStr(host.Values(6)))
            Assert.True(RtdHost.IsNA(host.Values(2)), Describe(host))
            ' A configuration that names no connection makes no topic.
            Assert.True(RtdHost.IsNA(host.Connect(4, "RteNoSuchConfig", "rte_prices", "MSFT", "price")))
        Finally
            host.Server.ServerTerminate()
            connection.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectDataFreesTopic()
        ' The call is needed only to recreate rte_prices and write the RtePg config; the
        ' connection is disposed at once.
        OpenPgPrices().Dispose()
        Dim host As New RtdHost()
        host.Start()
        Try
            host.Connect(1, "RtePg", "rte_prices", "MSFT", "2024-01-02", "volume")
            ' Topics 1 and 2 share the row MSFT/2024-01-02, so the count is 2.
            Assert.Equal(2, host.Connect(2, "RtePg", "rte_prices", "MSFT", "2024-01-02", "rtd_TopicCount"))
            host.Server.DisconnectData(1)
            host.Server.DisconnectData(2)
            host.Refresh()
            ' The row went with its last topic: a new topic starts a new row.
            Assert.Equal(1, host.Connect(3, "RtePg", "rte_prices", "MSFT", "2024-01-02", "rtd_TopicCount"))
            host.Server.DisconnectData(3)
            Dim count As Integer
            ' Once every topic is disconnected, RefreshData is expected to report no updated
            ' topics.
            host.Server.RefreshData(count)
            Assert.Equal(0, count)
        Finally
            host.Server.ServerTerminate()
        End Try
    End Sub

End Class
