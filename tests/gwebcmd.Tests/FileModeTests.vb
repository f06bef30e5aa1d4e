''' <summary>
''' texttocsv and the modes that clean or delete local files.
''' </summary>
Public Class FileModeTests

    ''' <summary>
    ''' Shared by several tests: a script, a comment, a paragraph and a table with a header row and
    ''' one data row.
    ''' </summary>
    Private Const Page As String =
        "<!DOCTYPE html><html><head><title>T</title><script>var x = 1;</script></head><body><!-- note -->" &
        "<p>Intro</p><table><tr><th>Symbol</th><th>Price</th></tr><tr><td>AAA</td><td>10.5</td></tr></table></body></html>"

    <Fact>
    Public Sub TextToCsv_Mask_OneCsvPerFile_ByOutputMask()
        Dim work = NewWorkFolder()
        ' Three inputs in different shapes: a JSON array of objects, a comma CSV with a header,
        ' and headerless numbers.
        File.WriteAllText(Path.Combine(work, "a.json"), "[{""id"":1,""name"":""Alpha""},{""id"":2,""name"":""Beta""}]")
        File.WriteAllText(Path.Combine(work, "b.txt"), "id,name" & vbCrLf & "3,Gamma" & vbCrLf)
        ' No header row, and a first-row number beyond the Integer range.
        File.WriteAllText(Path.Combine(work, "c.txt"), "5551234567,3" & vbCrLf & "5559876543,12" & vbCrLf)
        ' The output mask names a subfolder, so the test creates it first.
        Directory.CreateDirectory(Path.Combine(work, "out"))
        Dim output As String = Nothing
        ' An empty /QuoteChar turns quoting off (Alpha stays bare), and /Add=source=web puts a
        ' source column holding web in front of every row; the output separator is ;.
        Assert.Equal(0, Run(work, output, "texttocsv", "*.*", "out\*.csv", "/QuoteChar=", "/Add=source=web"))
        Assert.Equal({"source;id;name", "web;1;Alpha", "web;2;Beta"}, File.ReadAllLines(Path.Combine(work, "out", "a.csv")))
        Assert.Equal({"source;id;name", "web;3;Gamma"}, File.ReadAllLines(Path.Combine(work, "out", "b.csv")))
        ' The large numbers come through intact, e.g. 5559876543, which is above Integer.MaxValue
        ' (2147483647).
        Assert.Contains("5559876543;12", File.ReadAllText(Path.Combine(work, "out", "c.csv")))
    End Sub

    <Fact>
    Public Sub TextToCsv_FixedWidthText_ColumnsFromBlankPositions()
        Dim work = NewWorkFolder()
        ' Columns are cut at blank positions, so "Name   Qty Price" splits into Name, Qty and
        ' Price.
        File.WriteAllText(Path.Combine(work, "stock.txt"), "Name   Qty Price" & vbCrLf & "Apple    3 1.50" & vbCrLf & "Pear    12 0.75" & vbCrLf)
        Dim output As String = Nothing
        Assert.Equal(0, Run(work, output, "texttocsv", "stock.txt", "stock.csv"))
        ' Text is quoted and numbers are not, and 1.50 comes out as 1.5.
        Assert.Equal({"""Name"";Qty;Price", """Apple"";3;1.5", """Pear"";12;0.75"}, File.ReadAllLines(Path.Combine(work, "stock.csv")))
        ' A line that ends before the last column gets an empty field there.
        File.WriteAllText(Path.Combine(work, "short.txt"), "Name   Qty Price" & vbLf & "Apple    3 1.50" & vbLf & "Kiwi     7" & vbLf)
        ' This time the lines end with LF only.
        Assert.Equal(0, Run(work, output, "texttocsv", "short.txt", "short.csv"))
        ' Kiwi's line stops after 7, so Price becomes an empty quoted field.
        Assert.Equal({"""Name"";Qty;Price", """Apple"";3;1.5", """Kiwi"";7;"""""}, File.ReadAllLines(Path.Combine(work, "short.csv")))
    End Sub

    <Fact>
    Public Sub TextToCsv_TaskFileWithoutFileNameColumn_Message_ExitCode3()
        Dim work = NewWorkFolder()
        ' The task file, passed as @tasks.csv, has CsvFileName but no FileName column, which gives
        ' exit code 3 and a message naming the file.
        File.WriteAllText(Path.Combine(work, "tasks.csv"), "URL;CsvFileName" & vbCrLf & "x;y" & vbCrLf)
        Dim output As String = Nothing
        Assert.Equal(3, Run(work, output, "texttocsv", "@tasks.csv"))
        Assert.Contains("tasks.csv must have a FileName column", output)
    End Sub

    <Fact>
    Public Sub CleanHtml_CutsScriptsAndComments()
        Dim work = NewWorkFolder()
        ' A line break inside the <p> tag checks that cleanhtml writes the tag on one line with a
        ' single space.
        File.WriteAllText(Path.Combine(work, "p.htm"), Page.Replace("<p>", "<p" & vbLf & "class=""intro"">"))
        Dim output As String = Nothing
        ' /CutComments drops the HTML comment, and the script goes too.
        Assert.Equal(0, Run(work, output, "cleanhtml", "p.htm", "p.txt", "/CutComments"))
        Dim text = File.ReadAllText(Path.Combine(work, "p.txt"))
        Assert.Contains("<p class=""intro"">Intro</p>", text)
        Assert.Contains("<td>AAA</td>", text)
        Assert.DoesNotContain("var x", text)
        Assert.DoesNotContain("note", text)
    End Sub

    <Fact>
    Public Sub HtmlTables_KeepsOnlyTables()
        Dim work = NewWorkFolder()
        File.WriteAllText(Path.Combine(work, "p.htm"), Page)
        Dim output As String = Nothing
        ' htmltables keeps the table and drops the text around it, such as the paragraph.
        Assert.Equal(0, Run(work, output, "htmltables", "p.htm", "t.htm"))
        Dim text = File.ReadAllText(Path.Combine(work, "t.htm"))
        Assert.Contains("<td>AAA</td>", text)
        Assert.DoesNotContain("Intro", text)
    End Sub

    <Fact>
    Public Sub DelIfHtml_DeletesHtmlFiles_ExitCode2()
        Dim work = NewWorkFolder()
        File.WriteAllText(Path.Combine(work, "a.csv"), Page)
        File.WriteAllText(Path.Combine(work, "b.csv"), "id;name" & vbCrLf & "1;x" & vbCrLf)
        Dim output As String = Nothing
        ' In this case delifhtml exits with 2: a.csv, which holds HTML, is deleted, and b.csv,
        ' plain data, stays.
        Assert.Equal(2, Run(work, output, "delifhtml", "*.csv"))
        Assert.False(File.Exists(Path.Combine(work, "a.csv")))
        Assert.True(File.Exists(Path.Combine(work, "b.csv")))
    End Sub

    <Fact>
    Public Sub DelIfEmpty_DeletesEmptyAndBlankFiles_ExitCode2()
        Dim work = NewWorkFolder()
        File.WriteAllText(Path.Combine(work, "a.csv"), "")
        ' b.csv holds only spaces and a line break, so it counts as blank.
        File.WriteAllText(Path.Combine(work, "b.csv"), "  " & vbCrLf)
        File.WriteAllText(Path.Combine(work, "c.csv"), "x")
        Dim output As String = Nothing
        Assert.Equal(2, Run(work, output, "delifempty", "*.csv"))
        ' Only c.csv, which has a non-blank character, is left in the folder.
        Assert.Equal({"c.csv"}, Directory.GetFiles(work).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

End Class
