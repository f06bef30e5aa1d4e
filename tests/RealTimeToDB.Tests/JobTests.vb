Imports NDde

''' <summary>
''' RealTimeToDB's jobs through its window's handlers, saving into PostgreSQL and MariaDB at once
''' (see JobDatabase for the tables).
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' The PostgreSQL database comes first and the MariaDB one second, so every Count result is a
    ''' two-element array in that order, which is why the assertions compare with pairs such as {0,
    ''' 0}.
    ''' </summary>
    Private ReadOnly Databases As New List(Of JobDatabase)
    ''' <summary>
    ''' Start sets this; it stays Nothing in a test that never opens the window, and Dispose then
    ''' skips closing.
    ''' </summary>
    Private Form As FormRealTimeToDB
    ''' <summary>
    ''' The message event may be raised off the UI thread, so every read and write of this builder
    ''' goes through SyncLock on it.
    ''' </summary>
    Private ReadOnly Messages As New Text.StringBuilder()

    Public Sub New()
        ' Each JobDatabase constructor drops and recreates its tables and seed rows, so each test
        ' starts from the two symbols AAA and BBB.
        Databases.Add(New JobDatabase(True))
        Databases.Add(New JobDatabase(False))
        ' The handler is hooked before any window opens, so the connection messages logged during
        ' Start are captured.
        AddHandler AppMessage.AppMessageAdded, AddressOf MessageAdded
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing waits for the tables to stop, and it runs on the UI thread where the form was
        ' created.
        If Form IsNot Nothing Then RunOnUi(Sub() CloseForm(Form))
        ' The event is shared, so unhooking it keeps this instance from collecting the next test's
        ' messages.
        RemoveHandler AppMessage.AppMessageAdded, AddressOf MessageAdded
        For Each db In Databases
            ' The tables are dropped only after the window has closed and its tables have stopped,
            ' so nothing still saves into them.
            db.Drop()
        Next
    End Sub

    Private Sub MessageAdded(sender As Object, e As AppMessageEventArgs)
        SyncLock Messages
            Messages.AppendLine(e.Message)
        End SyncLock
    End Sub

    ''' <summary>Every message the window's log was given (from any thread).</summary>
    Private Function Log() As String
        SyncLock Messages
            Return Messages.ToString()
        End SyncLock
    End Function

    ''' <summary>The statement's count in each database.</summary>
    Private Function Count(sql As String) As Integer()
        ' The same scalar query runs in each database in list order; a DbException propagates from
        ' here, and WaitFor ignores it while polling.
        Return Databases.Select(Function(db) db.Count(sql)).ToArray()
    End Function

    ''' <summary>Waits until the statement counts the given rows in each database.</summary>
    Private Sub WaitForCount(sql As String, rows As Integer)
        ' The failure text carries the query and the whole log, which is the main clue when a wait
        ' gives up after 30 seconds.
        Assert.True(WaitFor(Function() Count(sql).All(Function(c) c = rows)), sql & vbLf & Log())
    End Sub

    ''' <summary>Opens the window, clicks Start and waits until both databases got the first RTD values.</summary>
    Private Sub Start()
        ' OpenForm also writes the configuration and serves AAA.last 1.5 and BBB.last 2.5 under
        ' RTDBDDE, the DDE values later tests compare against.
        Form = OpenForm(Databases)
        Form.ButtonServiceStart.PerformClick()
        ' rtdb_source gives AAA the price 10.5, so this row matches only once the RTD
        ' database-table topic has been read and saved; requiring it in both databases means both
        ' connections work.
        WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'AAA' AND rtd_price = 10.5", 1)
    End Sub

    <Fact>
    Public Sub Start_SavesRtdDdeAndFormulaValues_AndTheirChanges()
        RunOnUi(
            Sub()
                Start()
                Assert.Contains("Connection 127.0.0.1.rtdb_pg added", Log())
                Assert.Contains("Connection 127.0.0.1.rtdb_my added", Log())
                ' The grid holds one row per table and server pair: rtdb_quotes uses an RTD and a
                ' DDE server and rtdb_history only RTD, which gives three pairs per database and
                ' six for both.
                Assert.Equal(6, Form.TableServices.Rows.Count)
                Assert.Contains("Table rtdb_quotes loaded", Form.TextBoxLog.Text)
                ' Each grid row must show OK and a row count of 2, the two seeded symbols; on
                ' failure the message lists every grid row's cells separated by bars.
                Assert.True(WaitFor(Function() Form.TableServices.Rows.Cast(Of DataGridViewRow).All(Function(r) "OK".Equals(r.Cells(Form.ColumnStatus.Index).Value) AndAlso 2.Equals(r.Cells(Form.ColumnRowCount.Index).Value))), String.Join(vbLf, Form.TableServices.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join(" | ", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value)))))
                ' Both seeded quote rows must carry the RTD server version and a NOW() time in
                ' each database.
                Assert.Equal({2, 2}, Count("SELECT COUNT(*) FROM rtdb_quotes WHERE rtd_version = '4.0' AND updated IS NOT NULL"))
                ' The history rows come from LOAD_CODE, one per rtdb_source symbol, and each holds
                ' that symbol's source price.
                WaitForCount("SELECT COUNT(*) FROM rtdb_history WHERE updated IS NOT NULL AND (symbol = 'AAA' AND rtd_price = 10.5 OR symbol = 'BBB' AND rtd_price = 20.25)", 2)

                ' The first DDE number the column saves has thousands commas; BBB's requested value is saved with it.
                DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "1,234,567")
                ' The OR matches at most one row per symbol, so a count of 2 means AAA holds the
                ' parsed 1234567 and BBB holds its requested 2.5 in each database.
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'AAA' AND dde_last = 1234567 OR symbol = 'BBB' AND dde_last = 2.5", 2)
                For Each db In Databases
                    ' The source price changes in both databases, so the RTD topic in each has a
                    ' new value to deliver.
                    db.Execute("UPDATE rtdb_source SET price = @p0 WHERE symbol = @p1", 12.5, "AAA")
                Next
                ' This DDE change comes after the price change, and both must end up in the same
                ' quote row.
                DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "1.75")
                ' The RTD price read from the updated source and the newer DDE value have to land
                ' together in AAA's row.
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'AAA' AND rtd_price = 12.5 AND dde_last = 1.75", 1)
                ' Exactly one history row holds the new price, so the change adds a single row for
                ' AAA.
                WaitForCount("SELECT COUNT(*) FROM rtdb_history WHERE symbol = 'AAA' AND rtd_price = 12.5", 1)
            End Sub)
    End Sub

    <Fact>
    Public Sub SaveDataToDatabase_SavesTheRequestedDdeValues()
        RunOnUi(
            Sub()
                Start()
                ' No DDE change arrives, so the values the DDE requests gave wait for a save.
                Pump(1.5)
                ' After 1.5 seconds, three refresh intervals of 500 ms, nothing is saved yet, so
                ' requested DDE values alone do not cause a save.
                Assert.Equal({0, 0}, Count("SELECT COUNT(*) FROM rtdb_quotes WHERE dde_last IS NOT NULL"))
                ' The Save button writes the pending requested values.
                Form.ButtonDatabaseSave.PerformClick()
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'AAA' AND dde_last = 1.5 OR symbol = 'BBB' AND dde_last = 2.5", 2)
            End Sub)
    End Sub

    <Fact>
    Public Sub Pause_StopsSaving_StartResumes()
        RunOnUi(
            Sub()
                Start()
                Form.ButtonServicePause.PerformClick()
                ' Pausing enables Start again and disables Pause.
                Assert.True(Form.ButtonServiceStart.Enabled)
                Assert.False(Form.ButtonServicePause.Enabled)
                ' This change arrives while saving is paused.
                DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "3.5")
                Pump(2)
                ' Two seconds of pumping, four refresh intervals, and still nothing is saved.
                Assert.Equal({0, 0}, Count("SELECT COUNT(*) FROM rtdb_quotes WHERE dde_last = 3.5"))
                Form.ButtonServiceStart.PerformClick()
                ' After resuming, the change made during the pause is saved, so it was kept and
                ' not dropped.
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE dde_last = 3.5", 1)
            End Sub)
    End Sub

    <Fact>
    Public Sub Stop_TerminatesTablesAndServers()
        RunOnUi(
            Sub()
                Start()
                ' Stop ends the tables without blocking; the grid is empty once every table has
                ' stopped.
                Form.ButtonServiceStop.PerformClick()
                Assert.True(WaitFor(Function() Form.TableServices.Rows.Count = 0), Log())
                Assert.Contains("Table rtdb_history stopped", Log())
                Assert.Contains("Server RTDBDDE stopped", Log())
                Assert.True(Form.ButtonServiceStart.Enabled)
                Assert.False(Form.ButtonServiceStop.Enabled)
                ' This change comes after both the tables and the DDE server were stopped.
                DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "4.5")
                Pump(1.5)
                ' Nothing reaches either database after Stop.
                Assert.Equal({0, 0}, Count("SELECT COUNT(*) FROM rtdb_quotes WHERE dde_last = 4.5"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ReloadDatabaseData_TakesRowsAddedToTheTable()
        RunOnUi(
            Sub()
                Start()
                For Each db In Databases
                    ' A key is added directly to the table while the job runs.
                    db.Execute("INSERT INTO rtdb_quotes (symbol) VALUES (@p0)", "CCC")
                Next
                Pump(1.5)
                ' After three refresh intervals the new row still has no value, so a running table
                ' does not pick up new rows by itself.
                Assert.Equal({0, 0}, Count("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'CCC' AND rtd_version IS NOT NULL"))
                Form.ButtonDatabaseReload.PerformClick()
                ' Reload reads the table again, and the new key gets the RTD server version.
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'CCC' AND rtd_version = '4.0'", 1)
            End Sub)
    End Sub

    ''' <summary>
    ''' rtdb_quotes takes its rows from LOAD_CODE too: a new source row reloads both tables, the new
    ''' key is inserted into rtdb_quotes (no row matches it) and gets its history row.
    ''' </summary>
    <Fact>
    Public Sub LoadCodeResultChanges_TableReloads_NewKeyInserted()
        RunOnUi(
            Sub()
                For Each db In Databases
                    ' The LOAD_CODE row makes rtdb_quotes take its keys from rtdb_source, so its
                    ' rows follow the source symbols.
                    db.Execute("INSERT INTO rtd_tables (TABLE_NAME, LOAD_CODE) VALUES (@p0, @p1)", "rtdb_quotes", "SELECT symbol FROM rtdb_source ORDER BY symbol")
                Next
                Start()
                For Each db In Databases
                    ' The new source row changes the LOAD_CODE result, and the test clicks nothing
                    ' after this.
                    db.Execute("INSERT INTO rtdb_source (symbol, price) VALUES (@p0, @p1)", "CCC", 30.5)
                Next
                ' CCC has no row in rtdb_quotes yet, so it must be inserted with its RTD price
                ' 30.5.
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'CCC' AND rtd_price = 30.5", 1)
                ' The history table, loaded from the same query, also gets a row for CCC.
                WaitForCount("SELECT COUNT(*) FROM rtdb_history WHERE symbol = 'CCC' AND rtd_price = 30.5", 1)
            End Sub)
    End Sub

    ''' <summary>
    ''' An IS_HISTORY table with a natural key: inserting a known key violates it, and the row is
    ''' updated instead (PostgreSQL raises PostgresException, MariaDB error 1062).
    ''' </summary>
    <Fact>
    Public Sub HistoryTableWithKey_KnownKeyIsUpdated()
        RunOnUi(
            Sub()
                For Each db In Databases
                    ' rtdb_quotes becomes a history table while symbol stays its primary key, so
                    ' inserting an existing symbol breaks the key.
                    db.Execute("INSERT INTO rtd_tables (TABLE_NAME, IS_HISTORY) VALUES (@p0, @p1)", "rtdb_quotes", 1)
                Next
                Start()
                DdeMemoryService.SetValue("RTDBDDE", "quotes", "BBB.last", "5.5")
                WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'BBB' AND dde_last = 5.5", 1)
                ' No INSERT command appears in the log, so the duplicate key ended in an update.
                Assert.DoesNotContain("Command: INSERT", Log())
            End Sub)
    End Sub

    <Fact>
    Public Sub Closing_WaitsForTheTablesToStop()
        RunOnUi(
            Sub()
                Start()
                ' Close returns at once; the form logs that it is waiting and is disposed only
                ' after its tables stop.
                Form.Close()
                Assert.Contains("Waiting closing opened tables...", Form.TextBoxLog.Text)
                Assert.True(WaitFor(Function() Form.IsDisposed))
                ' The quote table was stopped before the form was disposed.
                Assert.Contains("Table rtdb_quotes stopped", Log())
            End Sub)
    End Sub

    ''' <summary>
    ''' The trial allows 7 tables (8 table and server pairs are configured here) of 20 rows each
    ''' (rtdb_quotes holds 25).
    ''' </summary>
    <Fact>
    Public Sub Start_TrialLimits_SevenTablesOfTwentyRows()
        RunOnUi(
            Sub()
                For Each db In Databases
                    ' The DDE column on rtdb_history gives that table a DDE server too, which
                    ' makes four pairs per database and eight in all.
                    db.Execute("INSERT INTO rtd_fields (TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES (@p0, @p1, @p2)", "rtdb_history", "dde_last", "=RTDBDDE|quotes!'[symbol].last'")
                    ' 23 more symbols plus AAA and BBB make 25 quote rows.
                    For i = 1 To 23
                        db.Execute("INSERT INTO rtdb_quotes (symbol) VALUES (@p0)", "S" & i)
                    Next
                Next
                Start()
                ' Only seven of the eight pairs start, and the refused one is logged as not
                ' licensed.
                Assert.Equal(7, Form.TableServices.Rows.Count)
                Assert.True(Log().Contains("is not licensed"), Log())
                ' Every started rtdb_quotes pair shows the same row count, 20, although the table
                ' holds 25 rows.
                Assert.Equal({20}, Form.TableServices.Rows.Cast(Of DataGridViewRow).Where(Function(r) "rtdb_quotes".Equals(r.Cells(Form.ColumnTable.Index).Value)).Select(Function(r) r.Cells(Form.ColumnRowCount.Index).Value).Distinct())
            End Sub)
    End Sub

    ''' <summary>
    ''' A data-provider topic (DataProviders/MsnMoneyQuotes2.dll, its site served locally) in
    ''' rtdb_quotes.rtd_version's place.
    ''' </summary>
    <Fact>
    Public Sub Start_SavesDataProviderTopicValues()
        RunOnUi(
            Sub()
                For Each db In Databases
                    ' The version column now reads a data-provider topic keyed by the row's
                    ' symbol.
                    db.Execute("UPDATE rtd_fields SET RTD_FORMULA = @p0 WHERE TABLE_NAME = 'rtdb_quotes' AND COLUMN_NAME = 'rtd_version'", "=RTD(""galtario.rtd"",,""MsnMoneyQuotes2"",""[symbol]"",""CompanyName"")")
                Next
                ' This builds the JSON one symbol's page returns; only the company name, the
                ' symbol followed by Corp, is checked.
                Dim quote = Function(sym As String) "[{""Quotes"":{""Sym"":""" & sym & """,""Cmp"":""" & sym & " Corp"",""Lp"":27.5,""Yl"":20,""Yh"":30}}]"
                ' The keys match the query part of each requested address; the site also sets the
                ' default proxy so the provider's requests reach it, and disposing it clears the
                ' proxy.
                Using site As New JobWebSite(New Dictionary(Of String, String) From {{"symbols=AAA&", quote("AAA")}, {"symbols=BBB&", quote("BBB")}})
                    Start()
                    ' The wait stays inside the Using block because the site must still answer
                    ' while the values arrive.
                    WaitForCount("SELECT COUNT(*) FROM rtdb_quotes WHERE rtd_version = 'AAA Corp' OR rtd_version = 'BBB Corp'", 2)
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' The built-in formulas in a table of time zone +03:00: TABLENOW() is three hours ahead of
    ''' TIMESTAMP() (UTC); DATE(), TIME5(), DATETIME0() and DATETIME60() round the row's change time.
    ''' </summary>
    <Fact>
    Public Sub BuiltInFormulas_FillDateAndTimeColumns()
        RunOnUi(
            Sub()
                For Each db In Databases
                    ' The date and time columns use TimestampType so each backend gets a type it
                    ' supports.
                    db.Execute("ALTER TABLE rtdb_quotes ADD COLUMN d DATE, ADD COLUMN t TIME, ADD COLUMN dt60 " & db.TimestampType & ", ADD COLUMN tnow " & db.TimestampType & ", ADD COLUMN stamp " & db.TimestampType & ", ADD COLUMN dt0 " & db.TimestampType)
                    For Each field In {({"d", "=DATE()"}), ({"t", "=TIME5()"}), ({"dt60", "=DATETIME60()"}), ({"tnow", "=TABLENOW()"}), ({"stamp", "=TIMESTAMP()"}), ({"dt0", "=DATETIME0()"})}
                        db.Execute("INSERT INTO rtd_fields (TABLE_NAME, COLUMN_NAME, RTD_FORMULA) VALUES (@p0, @p1, @p2)", "rtdb_quotes", field(0), field(1))
                    Next
                    ' The table's time zone, +03:00, is what makes TABLENOW three hours ahead of
                    ' TIMESTAMP.
                    db.Execute("INSERT INTO rtd_tables (TABLE_NAME, TIME_ZONE) VALUES (@p0, @p1)", "rtdb_quotes", "+03:00")
                Next
                Start()
                For Each db In Databases
                    ' Start has already waited for AAA's row to be saved, so these columns are
                    ' expected to be filled.
                    Dim tnow = CDate(db.Scalar("SELECT tnow FROM rtdb_quotes WHERE symbol = 'AAA'"))
                    ' The difference is 180 minutes, with one minute either way for rounding and
                    ' the time between saves.
                    Assert.InRange((tnow - CDate(db.Scalar("SELECT stamp FROM rtdb_quotes WHERE symbol = 'AAA'"))).TotalMinutes, 179, 181)
                    Assert.Equal(tnow.Date, CDate(db.Scalar("SELECT d FROM rtdb_quotes WHERE symbol = 'AAA'")))
                    Dim t = CType(db.Scalar("SELECT t FROM rtdb_quotes WHERE symbol = 'AAA'"), TimeSpan)
                    ' TIME5 must be a five-minute mark from tnow less one second up to five
                    ' minutes after it; for example, tnow 10:07:30 allows 10:10:00.
                    Assert.True(t.Seconds = 0 AndAlso t.Minutes Mod 5 = 0 AndAlso t >= tnow.TimeOfDay.Add(TimeSpan.FromSeconds(-1)) AndAlso t <= tnow.TimeOfDay.Add(TimeSpan.FromMinutes(5)), db.Name & " " & t.ToString() & " " & tnow.ToString("s"))
                    Dim dt60 = CDate(db.Scalar("SELECT dt60 FROM rtdb_quotes WHERE symbol = 'AAA'"))
                    ' DATETIME60 must be a whole hour from tnow less one second up to one hour
                    ' after it; for example, tnow 10:07:30 allows 11:00:00.
                    Assert.True(dt60.Minute = 0 AndAlso dt60.Second = 0 AndAlso dt60 >= tnow.AddSeconds(-1) AndAlso dt60 <= tnow.AddHours(1), db.Name & " " & dt60.ToString("s") & " " & tnow.ToString("s"))
                    Dim dt0 = CDate(db.Scalar("SELECT dt0 FROM rtdb_quotes WHERE symbol = 'AAA'"))
                    ' DATETIME0 must be a whole second from one minute before tnow up to one
                    ' second after it.
                    Assert.True(dt0.Ticks Mod TimeSpan.TicksPerSecond = 0 AndAlso dt0 >= tnow.AddMinutes(-1) AndAlso dt0 <= tnow.AddSeconds(1), db.Name & " " & dt0.ToString("o") & " " & tnow.ToString("o"))
                Next
            End Sub)
    End Sub

End Class
