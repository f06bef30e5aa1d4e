''' <summary>
''' The script-file modes (fmt, ini, bulk, ace, create, fmt+), SQL Server Compact files
''' (createsqlce35/40, execute on an .sdf), through Main on CSV files made here.
''' </summary>
Public Class ScriptModeTests

    ' A header row, a quoted field holding the separator and doubled quotes, numbers and dates.
    Private Const DataCsv As String =
        "id,name,price,day,note" & vbCrLf &
        "1,""Apple, red"",1.25,2024-01-15,""said """"hi""""""" & vbCrLf &
        "2,""Pear"",10,2024-02-01,plain" & vbCrLf &
        "3,""Plum"",-3.5,2024-03-31," & vbCrLf

    ''' <summary>
    ''' Gives each caller its own folder from NewWorkFolder with DataCsv written as data.csv, so the
    ''' modes below can name the input and their outputs relative to the folder that Run is given.
    ''' </summary>
    Private Shared Function NewCsvFolder() As String
        Dim folder = NewWorkFolder()
        File.WriteAllText(Path.Combine(folder, "data.csv"), DataCsv)
        Return folder
    End Function

    ''' <summary>
    ''' Fails the test unless the exit code is 0 and puts the program's output in the failure
    ''' message, so a failed run shows its cause; on success it returns the output for content
    ''' checks.
    ''' </summary>
    Private Shared Function RunOk(ByVal folder As String, ParamArray args As String()) As String
        Dim output As String = Nothing
        Dim code = Run(folder, output, args)
        Assert.True(code = 0, output)
        Return output
    End Function

    <Fact>
    Public Sub FmtWritesFormatFileOfColumns()
        Dim folder = NewCsvFolder()
        ' The test reads the format file back from disk: data.fmt.
        RunOk(folder, "fmt", "data.csv", "data.fmt")
        Dim lines = File.ReadAllLines(Path.Combine(folder, "data.fmt"))
        Assert.Equal("9.0", lines(0))
        Assert.Equal("5", lines(1))
        ' name is quoted in every row: the field before it ends with the opening quote and name
        ' itself with the closing one.
        Assert.Matches("^1\s+SQLCHAR\s+0\s+255\s+"",\\""""\s+1\s+""id""", lines(2))
        ' name ends with its closing quote and then the comma, so its terminator is \" followed by
        ' a comma; the regex escapes the backslash, and the doubled VB quotes stand for single
        ' ones.
        Assert.Matches("^2\s+SQLCHAR\s+0\s+255\s+""\\"",""\s+2\s+""name""", lines(3))
        ' note, the last field, ends at the row break, so its terminator is \r\n rather than a
        ' comma; it is the fifth column, at lines(6) after the two heading lines.
        Assert.Matches("^5\s+SQLCHAR\s+0\s+255\s+""\\r\\n""\s+5\s+""note""", lines(6))
    End Sub

    <Fact>
    Public Sub IniReadsSeparatorAndCodePageGiven()
        Dim folder = NewWorkFolder()
        ' The bytes are written in code page 1252, so a non-ASCII letter reads back right only if
        ' /InputCodePage=1252 is applied; the quoted second field holds the ; separator itself.
        File.WriteAllBytes(Path.Combine(folder, "semi.csv"),
            Text.Encoding.GetEncoding(1252).GetBytes("id;name;amount" & vbCrLf & "1;""Müller; Hans"";3,5" & vbCrLf))
        ' The result of ini is checked through the text it prints.
        Dim output = RunOk(folder, "ini", "semi.csv", "/InputSeparator=;", "/InputCodePage=1252")
        Assert.Contains("[semi.csv]", output)
        Assert.Contains("Format=Delimited(;)", output)
        Assert.Contains("CharacterSet=1252", output)
        ' Col2 is name, and text columns are given Char Width 255.
        Assert.Contains("Col2=""name"" Char Width 255", output)
        ' Three header fields give Col1 to Col3 only; a Col4 would mean the ; inside the quoted
        ' name had been taken as a separator.
        Assert.DoesNotContain("Col4=", output)
    End Sub

    <Fact>
    Public Sub BulkWithTableAndInsertIdentityWritesInsert()
        Dim folder = NewCsvFolder()
        ' With /InsertIdentity, the printed insert sits between IDENTITY_INSERT ON and OFF for the
        ' table.
        Dim output = RunOk(folder, "bulk", "data.csv", "/table=dbo.items", "/InsertIdentity")
        ' The printed script can start with a byte order mark (U+FEFF), which is trimmed so
        ' StartsWith sees the first statement.
        Assert.StartsWith("SET IDENTITY_INSERT dbo.items ON;", output.TrimStart(ChrW(&HFEFF)))
        Assert.Contains("INSERT INTO dbo.items", output)
        ' The script names data.csv and its format file data.fmt by full path, built here from the
        ' same folder string.
        Assert.Contains("BULK '" & Path.Combine(folder, "data.csv") & "'", output)
        Assert.Contains("FORMATFILE = '" & Path.Combine(folder, "data.fmt") & "'", output)
        Assert.Contains("SET IDENTITY_INSERT dbo.items OFF;", output)
    End Sub

    <Fact>
    Public Sub AceWithoutTableWritesSelectOnly()
        Dim folder = NewCsvFolder()
        ' Without /table, ace prints only the SELECT over the text driver and no INSERT.
        Dim output = RunOk(folder, "ace", "data.csv")
        Assert.DoesNotContain("INSERT", output)
        ' The connection text uses the folder as the database, with a header row and the comma as
        ' separator.
        Assert.Contains("'Text;Database=" & folder & ";HDR=Yes;Format=Delimited(,)'", output)
        Assert.Contains("'SELECT * FROM [data.csv]'", output)
        ' Columns after the first follow a comma, each with a bracketed alias of its own name.
        Assert.Contains(", [price] AS [price]", output)
    End Sub

    <Fact>
    Public Sub CreateForMySqlTypesColumnsFromData()
        Dim folder = NewCsvFolder()
        ' /MySql switches to backtick quoting and the type names checked below.
        Dim output = RunOk(folder, "create", "data.csv", "/table=shop.items", "/MySql")
        Assert.Contains("CREATE TABLE `shop`.`items` (", output)
        ' id, whose values are whole numbers, becomes the auto-increment column and the primary
        ' key checked below.
        Assert.Contains("`id` int NOT NULL AUTO_INCREMENT,", output)
        Assert.Contains("`name` varchar(255),", output)
        ' price holds 1.25, 10 and -3.5, so it is typed float and not int.
        Assert.Contains("`price` float,", output)
        ' The day values parse as dates, so the column becomes datetime.
        Assert.Contains("`day` datetime,", output)
        Assert.Contains("PRIMARY KEY (`id`)", output)
    End Sub

    <Fact>
    Public Sub FmtPlusReusesExistingFmtAndWritesScripts()
        Dim folder = NewCsvFolder()
        ' A format file that maps only two columns: every script must follow it, not the CSV.
        Dim fmt = "9.0" & vbCrLf & "2" & vbCrLf &
            "1   SQLCHAR   0  255  "",""   1   ""id""    """"" & vbCrLf &
            "2   SQLCHAR   0  255  ""\r\n""  2   ""name""  """"" & vbCrLf
        File.WriteAllText(Path.Combine(folder, "data.fmt"), fmt)
        ' fmt+ writes every script beside data.csv: data.ini, data.create.sql,
        ' data.insert.bulk.sql and data.select.ace.sql, and it uses the data.fmt already there.
        RunOk(folder, "fmt+", "data.csv", "/table=dbo.items")
        ' The existing data.fmt must come back exactly as written.
        Assert.Equal(fmt, File.ReadAllText(Path.Combine(folder, "data.fmt")))
        Dim ini = File.ReadAllText(Path.Combine(folder, "data.ini"))
        Assert.Contains("Col2=""name""", ini)
        ' The ini follows the two-column format file, so price, the third CSV column, is absent.
        Assert.DoesNotContain("price", ini)
        Assert.Contains("CREATE TABLE [dbo].[items]", File.ReadAllText(Path.Combine(folder, "data.create.sql")))
        Assert.Contains("INSERT INTO dbo.items", File.ReadAllText(Path.Combine(folder, "data.insert.bulk.sql")))
        Assert.DoesNotContain("price", File.ReadAllText(Path.Combine(folder, "data.select.ace.sql")))
    End Sub

    <Fact>
    Public Sub MissingInputFileGivesExitCode3()
        Dim output As String = Nothing
        ' A missing input file gives exit code 3, and the output names the file.
        Dim code = Run(NewWorkFolder(), output, "fmt", "missing.csv")
        Assert.Equal(3, code)
        Assert.Contains("missing.csv", output)
    End Sub

    <Fact>
    Public Sub CreatedSdfIsFilledAndQueriedWithExecute()
        Dim folder = NewCsvFolder()
        ' createsqlce40 makes db.sdf in the work folder and prints this confirmation.
        Assert.Contains("SqlServerCe.4.0 database db.sdf has been created.", RunOk(folder, "createsqlce40", "db.sdf"))
        ' With /SqlCe and an output name, create writes the table script to items.sql.
        RunOk(folder, "create", "data.csv", "items.sql", "/SqlCe", "/table=items")
        ' execute runs a script file against the .sdf; the next call passes SQL text itself, two
        ' statements split by ;.
        RunOk(folder, "execute", "db.sdf", "items.sql")
        ' id is left out, so the identity column numbers the rows 1 and 2.
        RunOk(folder, "execute", "db.sdf", "INSERT INTO items (name, price, day) VALUES ('Apple', 1.25, '2024-01-15'); INSERT INTO items (name, price, day) VALUES ('Pear', 10, '2024-02-01')")
        ' A fourth argument sends the result to out.csv: a header and two rows, ; separated, with
        ' text quoted and numbers plain.
        RunOk(folder, "execute", "db.sdf", "SELECT id, name, price FROM items ORDER BY id", "out.csv")
        Dim lines = File.ReadAllLines(Path.Combine(folder, "out.csv"))
        Assert.Equal(3, lines.Length)
        Assert.Equal("1;""Apple"";1.25", lines(1))
        Assert.Equal("2;""Pear"";10", lines(2))
    End Sub

    <Fact>
    Public Sub SetValueGoesIntoSdfQuery()
        Dim folder = NewWorkFolder()
        RunOk(folder, "createsqlce40", "db.sdf")
        RunOk(folder, "execute", "db.sdf", "CREATE TABLE parts (name nvarchar(50), qty int); INSERT INTO parts VALUES ('One', 1), ('Three', 3)")
        ' /Set=n=Three binds @n to Three, so only the row with qty 3 matches.
        Dim output = RunOk(folder, "execute", "db.sdf", "SELECT qty FROM parts WHERE name = @n", "/Set=n=Three")
        ' Line endings in the output vary, so CR is removed and outer whitespace trimmed before
        ' comparing the header and the value.
        Assert.Equal("qty" & vbLf & "3", output.Replace(vbCr, "").Trim())
    End Sub

    <Fact>
    Public Sub EngineCommandsRunOnSdfConnection()
        Dim folder = NewWorkFolder()
        ' A connection string with a provider prefix, not a plain file name, so CreateDatabase
        ' knows the engine and the file to make.
        Dim connection = "System.Data.SqlServerCe.3.5;Data Source=engine.sdf"
        ' CreateDatabase is an engine command rather than SQL, and it creates engine.sdf in the
        ' work folder.
        RunOk(folder, "execute", connection, "CreateDatabase")
        Assert.True(File.Exists(Path.Combine(folder, "engine.sdf")))
        ' Each engine command runs against the file named by itself.
        For Each engineCommand In {"Compact", "Repair", "Shrink", "Upgrade"}
            RunOk(folder, "execute", "engine.sdf", engineCommand)
        Next
        Dim output As String = Nothing
        ' A second CreateDatabase on the existing file exits with 4 and reports that it already
        ' exists.
        Assert.Equal(4, Run(folder, output, "execute", connection, "CreateDatabase"))
        Assert.Contains("already exists", output)
    End Sub

End Class
