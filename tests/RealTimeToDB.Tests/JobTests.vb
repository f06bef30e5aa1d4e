Imports NDde

''' <summary>
''' RealTimeToDB's jobs through its window's handlers, saving into PostgreSQL and MariaDB at once
''' (see JobDatabase for the tables).
''' </summary>
Public Class JobTests
    Implements IDisposable

    Private ReadOnly Databases As New List(Of JobDatabase)
    Private Form As FormRealTimeToDB

    Public Sub New()
        Databases.Add(New JobDatabase(True))
        Databases.Add(New JobDatabase(False))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then CloseForm(Form)
        For Each db In Databases
            db.Drop()
        Next
    End Sub

    Private Function Log() As String
        Return Form.TextBoxLog.Text
    End Function

    ''' <summary>Opens the window, clicks Start and waits until both databases got the first RTD values.</summary>
    Private Sub Start(Optional settings As IDictionary(Of String, String) = Nothing)
        Form = OpenForm(Databases, settings)
        Form.ButtonServiceStart.PerformClick()
        For Each db In Databases
            Assert.True(WaitFor(Function() db.Count("SELECT COUNT(*) FROM rtdb_quotes WHERE rtd_price = 10.5") = 1), db.Name & ": " & Log())
        Next
    End Sub

    <Fact>
    Public Sub Start_SavesRtdDdeAndFormulaValues_AndTheirChanges()
        Start()
        Assert.Contains("Connection 127.0.0.1.rtdb_pg added", Log())
        Assert.Contains("Connection 127.0.0.1.rtdb_my added", Log())
        Assert.Equal(6, Form.TableServices.Rows.Count)
        For Each db In Databases
            Assert.Equal(2, db.Count("SELECT COUNT(*) FROM rtdb_quotes WHERE rtd_version = '4.0' AND updated IS NOT NULL"))
            Assert.True(WaitFor(Function() db.Count("SELECT COUNT(*) FROM rtdb_history WHERE updated IS NOT NULL AND (symbol = 'AAA' AND rtd_price = 10.5 OR symbol = 'BBB' AND rtd_price = 20.25)") = 2), db.Name & ": " & Log())
            db.Execute("UPDATE rtdb_source SET price = @p0 WHERE symbol = @p1", 12.5, "AAA")
        Next
        DdeMemoryService.SetValue("RTDBDDE", "quotes", "AAA.last", "1.75")
        For Each db In Databases
            Assert.True(WaitFor(Function() db.Count("SELECT COUNT(*) FROM rtdb_quotes WHERE symbol = 'AAA' AND rtd_price = 12.5 AND dde_last = 1.75") = 1), db.Name & ": " & Log())
            Assert.True(WaitFor(Function() db.Count("SELECT COUNT(*) FROM rtdb_history WHERE symbol = 'AAA' AND rtd_price = 12.5") = 1), db.Name & ": " & Log())
        Next
    End Sub

End Class
