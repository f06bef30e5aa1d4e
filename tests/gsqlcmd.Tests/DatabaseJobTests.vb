''' <summary>
''' The modes that talk to a database, run through gsqlcmd.exe against PostgreSQL ("pg") and
''' MariaDB ("my").
''' </summary>
Public Class DatabaseJobTests

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub ExecuteWritesTextCsvAndHtml(ByVal server As String)
        Dim folder = NewWorkFolder()
        Dim table = NewTableName()
        Try
            CreateTable(folder, server, table)
            Dim sql = "SELECT id, name FROM " & table & " ORDER BY id"
            Dim output As String = Nothing

            ' Without a mode word, the arguments are just the connection and the SQL. The text
            ' output right-aligns numbers, so the rows read " 1 Apple".
            Assert.Equal(0, Run(folder, output, Connection(server), sql))
            Assert.Equal("id name" & vbLf & " 1 Apple" & vbLf & " 2 Pear", output.Replace(vbCr, "").Trim())

            ' /Add=src=db puts a constant column src first. In the CSV, text values are quoted and
            ' the integer id is not.
            Assert.Equal(0, Run(folder, output, "execute", Connection(server), sql, "out.csv", "/Separator=,", "/Add=src=db"))
            Assert.Equal("""src"",id,""name""" & vbLf & """db"",1,""Apple""" & vbLf & """db"",2,""Pear""", File.ReadAllText(Path.Combine(folder, "out.csv")).Replace(vbCr, "").Trim())

            ' The .htm extension selects HTML output, and /Title fills the title element.
            Assert.Equal(0, Run(folder, output, "execute", Connection(server), sql, "out.htm", "/Title=Fruit"))
            Dim html = File.ReadAllText(Path.Combine(folder, "out.htm"))
            Assert.Contains("<title>Fruit</title>", html)
            Assert.Contains("<tr><td>2</td><td>Pear</td></tr>", html)
        Finally
            ' DropTable ignores gsqlcmd's exit code, so cleanup does not hide the assertion that
            ' failed.
            DropTable(folder, server, table)
        End Try
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub FailingCommandReportsErrorAndRollsBack(ByVal server As String)
        Dim folder = NewWorkFolder()
        Dim table = NewTableName()
        Try
            CreateTable(folder, server, table)
            File.WriteAllText(Path.Combine(folder, "script.sql"),
                "INSERT INTO " & table & " (id, name) VALUES (3, 'Plum');" & vbLf &
                "SELECT * FROM gsql_no_such_table;" & vbLf &
                "INSERT INTO " & table & " (id, name) VALUES (4, 'Fig');" & vbLf)
            Dim output As String = Nothing

            ' The script fails on its second statement, and the exit code is expected to be 4.
            Assert.Equal(4, Run(folder, output, Connection(server), "script.sql"))
            Assert.Contains("Execution error:", output)
            Assert.Contains("gsql_no_such_table", output)
            ' A count of "2" shows that the Plum insert before the error was rolled back and the
            ' Fig insert never kept.
            Assert.Equal("2", Query(folder, server, "SELECT COUNT(*) FROM " & table))
        Finally
            DropTable(folder, server, table)
        End Try
    End Sub

    <Fact>
    Public Sub NoTransactionReportsErrorAndGoesOn()
        Dim folder = NewWorkFolder()
        Dim table = NewTableName()
        Try
            CreateTable(folder, "my", table)
            Dim output As String = Nothing
            ' With /NoTransaction the error is printed, yet the exit code stays 0 and the INSERT
            ' after it is kept, so the count becomes 3.
            Assert.Equal(0, Run(folder, output, Connection("my"),
                "SELECT * FROM gsql_no_such_table; INSERT INTO " & table & " (id, name) VALUES (3, 'Plum')", "/NoTransaction"))
            Assert.Contains("gsql_no_such_table", output)
            Assert.Equal("3", Query(folder, "my", "SELECT COUNT(*) FROM " & table))
        Finally
            DropTable(folder, "my", table)
        End Try
    End Sub

    <Fact>
    Public Sub PrepareExpandsSetValues()
        Dim output As String = Nothing
        ' The connection string holds only a provider and a host. :name becomes the quoted literal
        ' 'Plum', and DATE() becomes today's date formatted as yyyy-MM-dd.
        Dim code = Run(NewWorkFolder(), output, "prepare", "Npgsql;Host=127.0.0.1", "SELECT * FROM t WHERE name = :name AND d < :d", "/Set=name=Plum;d=DATE()")
        Assert.Equal(0, code)
        Assert.Equal("SELECT * FROM t WHERE name = 'Plum' AND d < '" & Date.Today.ToString("yyyy-MM-dd") & "'", output.Trim())
        ' A name that begins with another parameter's name keeps its own value.
        Assert.Equal(0, Run(NewWorkFolder(), output, "prepare", "Npgsql;Host=127.0.0.1", "SELECT :id, :id2", "/Set=id=Plum;id2=Pear"))
        ' If :id were replaced inside :id2, the result would be 'Plum'2 instead of 'Pear'.
        Assert.Equal("SELECT 'Plum', 'Pear'", output.Trim())
    End Sub

    <Fact>
    Public Sub ParseSplitsScriptIntoCommands()
        Dim folder = NewWorkFolder()
        File.WriteAllText(Path.Combine(folder, "script.sql"),
            "-- print Start;" & vbLf &
            "CREATE FUNCTION f() RETURNS int AS $$ BEGIN RETURN 1; END; $$ LANGUAGE plpgsql;" & vbLf &
            "SELECT 'a;b';" & vbLf)
        Dim output As String = Nothing
        ' Expected output: the "-- print" line becomes an internal command. The semicolons inside
        ' the $$ body and inside 'a;b' do not split a command, and each command's trailing
        ' semicolon is dropped.
        Assert.Equal(0, Run(folder, output, "parse", "Npgsql;Host=127.0.0.1", "script.sql"))
        Assert.Equal(String.Join(vbLf,
            "-- Internal Command Start", "Start", "-- Internal Command End",
            "-- Command Start", "CREATE FUNCTION f() RETURNS int AS $$ BEGIN RETURN 1; END; $$ LANGUAGE plpgsql", "-- Command End",
            "-- Command Start", "SELECT 'a;b'", "-- Command End"), output.Replace(vbCr, "").Trim())
    End Sub

    ''' <summary>
    ''' Generates the SQL of a CSV operation and runs it with execute; returns the table rows.
    ''' </summary>
    Private Shared Function ApplyCsv(ByVal server As String, ByVal mode As String, ByVal csv As String) As String
        ' Each call makes its own table holding (1, Apple, 1.50) and (2, Pear, 2.25). The result
        ' is read back through Query, so rows are ';'-separated with names quoted, as in
        ' "1;\"Apple\";1.50".
        Dim folder = NewWorkFolder()
        Dim table = NewTableName()
        Try
            CreateTable(folder, server, table)
            File.WriteAllText(Path.Combine(folder, "rows.csv"), csv)
            Dim output As String = Nothing
            ' The mode only writes SQL to out.sql; the separate execute run is what changes the
            ' table.
            Dim code = Run(folder, output, mode, Connection(server), "rows.csv", "out.sql", "/table=" & table)
            Assert.True(code = 0, mode & " failed (" & code & "): " & output)
            code = Run(folder, output, "execute", Connection(server), "out.sql")
            Assert.True(code = 0, "execute " & mode & " SQL failed (" & code & "): " & output)
            Return Query(folder, server, "SELECT id, name, price FROM " & table & " ORDER BY id")
        Finally
            DropTable(folder, server, table)
        End Try
    End Function

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub InsertAddsCsvRows(ByVal server As String)
        ' The inserted price 3.5 comes back as 3.50 because of the decimal(10,2) column.
        Assert.Equal("1;""Apple"";1.50" & vbLf & "2;""Pear"";2.25" & vbLf & "3;""Plum"";3.50",
                     ApplyCsv(server, "insert", "id;name;price" & vbLf & "3;Plum;3.5" & vbLf))
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub UpdateChangesRowsByKey(ByVal server As String)
        ' Rows are matched on id, so both rows take the CSV's name and price.
        Assert.Equal("1;""Apple"";1.75" & vbLf & "2;""Big pear"";2.25",
                     ApplyCsv(server, "update", "id;name;price" & vbLf & "1;Apple;1.75" & vbLf & "2;Big pear;2.25" & vbLf))
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub DeleteRemovesRowsByKey(ByVal server As String)
        ' Only the id decides which rows go; the name column in the CSV does not prevent the
        ' delete.
        Assert.Equal("2;""Pear"";2.25", ApplyCsv(server, "delete", "id;name" & vbLf & "1;Apple" & vbLf))
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub DeleteTakesCsvOfKeyColumnOnly(ByVal server As String)
        ' CRLF, a blank line and a last line with no break.
        Assert.Equal("", ApplyCsv(server, "delete", "id" & vbCrLf & "1" & vbCrLf & vbCrLf & "2"))
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub MergeUpdatesAndInserts(ByVal server As String)
        ' Id 2 is updated to 9.00 and id 5 is inserted; id 1, absent from the CSV, stays as it
        ' was.
        Assert.Equal("1;""Apple"";1.50" & vbLf & "2;""Pear"";9.00" & vbLf & "5;""Kiwi"";0.50",
                     ApplyCsv(server, "merge", "id;name;price" & vbLf & "2;Pear;9" & vbLf & "5;Kiwi;0.5" & vbLf))
        ' A CSV of the key column alone has nothing to set: known keys stay, new ones are added.
        Assert.Equal("1;""Apple"";1.50" & vbLf & "2;""Pear"";2.25" & vbLf & "7;"""";",
                     ApplyCsv(server, "merge", "id" & vbLf & "1" & vbLf & "7" & vbLf))
    End Sub

    <Theory>
    <InlineData("pg")>
    <InlineData("my")>
    Public Sub UnknownTableIsReported(ByVal server As String)
        Dim folder = NewWorkFolder()
        File.WriteAllText(Path.Combine(folder, "rows.csv"), "id;name" & vbLf & "1;a" & vbLf)
        Dim output As String = Nothing
        ' An unknown table gives exit code 3 and names the table in the output.
        Assert.Equal(3, Run(folder, output, "insert", Connection(server), "rows.csv", "/table=gsql_no_such_table"))
        Assert.Contains("Database object gsql_no_such_table does not exist.", output)
    End Sub

    <Fact>
    Public Sub MoreThan500RowsNeedRegistration()
        Dim folder = NewWorkFolder()
        ' The file holds the header plus 500 data rows.
        File.WriteAllLines(Path.Combine(folder, "rows.csv"), {"id;name"}.Concat(Enumerable.Range(1, 500).Select(Function(i) i & ";n" & i)))
        Dim output As String = Nothing
        ' The connection string holds only a provider and a host.
        Assert.Equal(3, Run(folder, output, "insert", "Npgsql;Host=127.0.0.1", "rows.csv", "/table=t"))
        Assert.Contains("more than 500 rows", output)
    End Sub

    <Fact>
    Public Sub ConnectionsListsLocalConfigNames()
        Dim folder = NewWorkFolder()
        ' The config file is written into the work folder, and the connections mode is expected to
        ' list its entry under LocalConfig.
        File.WriteAllText(Path.Combine(folder, "gsqlcmd.exe.config"),
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>" &
            "<add name=""gsql_pg"" providerName=""Npgsql"" connectionString=""Host=127.0.0.1"" />" &
            "</connectionStrings></configuration>")
        Dim output As String = Nothing
        Assert.Equal(0, Run(folder, output, "connections"))
        Assert.Matches("LocalConfig\s+gsql_pg", output)
    End Sub

    <Fact>
    Public Sub NamedConnectionRunsQuery()
        Dim folder = NewWorkFolder()
        ' This strips the "MySql.Data.MySqlClient;" prefix that Connection adds, leaving the bare
        ' connection string for the config attribute, which is then XML-escaped.
        Dim value = Connection("my").Substring("MySql.Data.MySqlClient;".Length)
        File.WriteAllText(Path.Combine(folder, "gsqlcmd.exe.config"),
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>" &
            "<add name=""gsql_my"" providerName=""MySql.Data.MySqlClient"" connectionString=""" & Security.SecurityElement.Escape(value) & """ />" &
            "</connectionStrings></configuration>")
        Dim output As String = Nothing
        ' The configured name stands in for the "provider;connection string" argument. The output
        ' is the column header "answer" over the value 42.
        Assert.Equal(0, Run(folder, output, "gsql_my", "SELECT 40 + 2 AS answer"))
        Assert.Equal("answer" & vbLf & "42", output.Replace(vbCr, "").Trim())
    End Sub

End Class
