''' <summary>
''' ietotext and ietocsv: gwebcmd drives the Internet Explorer stand-in (stubs/InternetExplorer),
''' which loads the pages from a local HTTP server, and reads each page back through a child
''' "gwebcmd printietext". A run of one page ends without the next-page lookup (the WinForms
''' WebBrowser, which has no engine under Mono).
''' </summary>
Public Class IeModeTests

    Private Const FormPage As String =
        "<!DOCTYPE html>" & vbLf & "<html><head><title>Stock</title></head><body>" & vbLf &
        "<form><input id=""q"" name=""q"" type=""text""></form>" & vbLf &
        "<table><tr><th>Name</th><th>Qty</th></tr><tr><td>Apple</td><td>3</td></tr><tr><td>Pear</td><td>5</td></tr></table>" & vbLf &
        "</body></html>"

    <Fact>
    Public Sub IeToText_Actions_SetFieldAndWritePage()
        Using server As New LocalWebServer()
            server.Add("stock.html", "text/html; charset=utf-8", FormPage)
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            Assert.Equal(0, Run(work, output, "ietotext", server.BaseUrl & "stock.html", "stock.htm", "/Actions=q=pears", "/Wait=200"))
            Dim text = File.ReadAllText(Path.Combine(work, "stock.htm"))
            Assert.Contains("value=""pears""", text)
            Assert.Contains("<td>Pear</td>", text)
        End Using
    End Sub

    <Fact>
    Public Sub IeToCsv_PageTable_WritesRows()
        Using server As New LocalWebServer()
            server.Add("stock.html", "text/html; charset=utf-8", FormPage)
            Dim work = NewWorkFolder()
            Dim output As String = Nothing
            Assert.Equal(0, Run(work, output, "ietocsv", server.BaseUrl & "stock.html", "stock.csv", "/Separator=,", "/Wait=200"))
            Assert.Equal({"""Name"",Qty", """Apple"",3", """Pear"",5"}, File.ReadAllLines(Path.Combine(work, "stock.csv")))
        End Using
    End Sub

End Class
