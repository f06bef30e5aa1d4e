Imports System.Text

''' <summary>
''' Reads named values out of saved HTML pages. Like the table scanners in the providers, this is a
''' minimal tag scanner, not an HTML parser: tags are matched by name, and the text between them is
''' joined, decoded and trimmed.
''' </summary>
Friend NotInheritable Class HtmlHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Values that the key statistics page shows outside its tables. Each search term is looked for
    ''' after the previous one, and the value is the text from there up to the end term.
    ''' </summary>
    Private Shared YahooFinanceSpecialValues As SpecialValueTask() = {
        New SpecialValueTask With {.ValueName = "CompanyName", .SearchTerms = {"<div class=""title""", "<h2>"}, .EndTerm = " ("},
        New SpecialValueTask With {.ValueName = "Last", .SearchTerms = {"time_rtq_ticker", ">", ">"}, .EndTerm = "<"},
        New SpecialValueTask With {.ValueName = "StockExchange", .SearchTerms = {"rtq_exch", "</span>"}, .EndTerm = "<"}
    }

    ''' <summary>
    ''' Reads the page into html and adds one value per table row of two or more cells: the first
    ''' cell, without a trailing colon, names the value held by the second. html stays Nothing when
    ''' the file cannot be read.
    ''' </summary>
    Friend Shared Sub GetHtmlValues(fileName As String, values As IDictionary(Of String, Object), ByRef html As String)
        html = ProviderHelper.GetFileText(fileName)
        If String.IsNullOrEmpty(html) Then
            Return
        End If

        For Each table In GetTables(html)
            AddRowValues(table, values)
        Next
    End Sub

    ''' <summary>
    ''' Adds the values listed in YahooFinanceSpecialValues that the page holds. A value whose terms
    ''' are not all found is left out.
    ''' </summary>
    Friend Shared Sub ParseYahooFinanceSpecialValues(html As String, values As IDictionary(Of String, Object))
        For Each task In YahooFinanceSpecialValues
            Dim value As String = FindValue(html, task)
            If Not String.IsNullOrEmpty(value) Then
                values(task.ValueName) = ProviderHelper.GetDouble(value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the page title as "Title" and each meta tag's content under its name, property or
    ''' http-equiv attribute.
    ''' </summary>
    Friend Shared Sub ParseHtmlHeaders(html As String, values As IDictionary(Of String, Object))
        Dim index As Integer = html.IndexOf("<title", StringComparison.OrdinalIgnoreCase)
        If index >= 0 Then
            Dim startIndex As Integer = html.IndexOf(">"c, index)
            Dim endIndex As Integer = html.IndexOf("</title", StringComparison.OrdinalIgnoreCase)
            If startIndex > 0 AndAlso endIndex > startIndex Then
                values("Title") = GetText(html.Substring(startIndex + 1, endIndex - startIndex - 1))
            End If
        End If

        index = html.IndexOf("<meta", StringComparison.OrdinalIgnoreCase)
        While index >= 0
            Dim endIndex As Integer = html.IndexOf(">"c, index)
            If endIndex < 0 Then Exit While
            Dim tag As String = html.Substring(index, endIndex - index + 1)
            Dim name As String = GetAttribute(tag, "name")
            If String.IsNullOrEmpty(name) Then name = GetAttribute(tag, "property")
            If String.IsNullOrEmpty(name) Then name = GetAttribute(tag, "http-equiv")
            Dim content As String = GetAttribute(tag, "content")
            If Not String.IsNullOrEmpty(name) AndAlso content IsNot Nothing Then
                values(name) = content
            End If
            index = html.IndexOf("<meta", endIndex, StringComparison.OrdinalIgnoreCase)
        End While
    End Sub

    ''' <summary>
    ''' Adds the rows of the index-th table of the page, counted from 1 in page order, as in
    ''' GetHtmlValues. The url is the address the page was loaded from. Nothing is added when the
    ''' page has fewer tables.
    ''' </summary>
    Friend Shared Sub ParseHtmlText(html As String, url As String, index As Integer, values As IDictionary(Of String, Object))
        Dim tables As List(Of List(Of List(Of String))) = GetTables(html)
        If index < 1 OrElse index > tables.Count Then
            Return
        End If
        AddRowValues(tables(index - 1), values)
    End Sub

    Private Shared Sub AddRowValues(table As List(Of List(Of String)), values As IDictionary(Of String, Object))
        For Each cells In table
            If cells.Count >= 2 Then
                Dim name As String = cells(0).TrimEnd(":"c).Trim()
                If Not String.IsNullOrEmpty(name) Then
                    values(name) = ProviderHelper.GetDouble(cells(1))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits the page into tables of rows of cell texts. A nested table starts a new entry, and
    ''' rows after its end go back to the enclosing one.
    ''' </summary>
    Private Shared Function GetTables(html As String) As List(Of List(Of List(Of String)))
        Dim tables As New List(Of List(Of List(Of String)))
        Dim openTables As New Stack(Of List(Of List(Of String)))
        Dim cells As New List(Of String)
        Dim cellText As New StringBuilder()
        Dim cellStarted As Boolean = False

        Dim index As Integer = html.IndexOf("<"c)
        Dim lastGreaterThan As Integer = index - 1
        While index >= 0
            If cellStarted AndAlso index > lastGreaterThan + 1 Then
                cellText.Append(html, lastGreaterThan + 1, index - lastGreaterThan - 1)
            End If

            Dim tagName As String = GetTagName(html, index)
            Select Case tagName
                Case "table"
                    Dim table As New List(Of List(Of String))
                    tables.Add(table)
                    openTables.Push(table)
                Case "/table"
                    If openTables.Count > 0 Then openTables.Pop()
                Case "tr"
                    cells = New List(Of String)
                    cellStarted = False
                Case "td", "th"
                    cellText.Clear()
                    cellStarted = True
                Case "/td", "/th"
                    If cellStarted Then cells.Add(GetText(cellText.ToString()))
                    cellStarted = False
                Case "/tr"
                    If openTables.Count > 0 AndAlso cells.Count > 0 Then openTables.Peek().Add(cells)
                    cells = New List(Of String)
                    cellStarted = False
                Case "br", "p", "div"
                    If cellStarted Then cellText.Append(" "c)
            End Select

            lastGreaterThan = html.IndexOf(">"c, index + 1)
            If lastGreaterThan < 0 Then Exit While
            index = html.IndexOf("<"c, lastGreaterThan + 1)
        End While

        Return tables
    End Function

    ''' <summary>
    ''' The lower-case tag name after "&lt;", with a leading "/" for end tags.
    ''' </summary>
    Private Shared Function GetTagName(html As String, index As Integer) As String
        Dim i As Integer = index + 1
        If i < html.Length AndAlso html.Chars(i) = "/"c Then i += 1
        Dim j As Integer = i
        While j < html.Length AndAlso Char.IsLetterOrDigit(html.Chars(j))
            j += 1
        End While
        Return html.Substring(index + 1, j - index - 1).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Removes tags, decodes entities and collapses white space.
    ''' </summary>
    Private Shared Function GetText(s As String) As String
        Dim text As New StringBuilder()
        Dim inTag As Boolean = False
        For Each c As Char In s
            If c = "<"c Then
                inTag = True
            ElseIf c = ">"c Then
                inTag = False
            ElseIf Not inTag Then
                text.Append(c)
            End If
        Next
        Dim decoded As String = System.Net.WebUtility.HtmlDecode(text.ToString()).Replace(ChrW(160), " "c)
        Return String.Join(" ", decoded.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>
    ''' Returns the value of a quoted or bare attribute of one tag, or Nothing when the tag lacks it.
    ''' </summary>
    Private Shared Function GetAttribute(tag As String, name As String) As String
        Dim index As Integer = 0
        Do
            index = tag.IndexOf(name, index, StringComparison.OrdinalIgnoreCase)
            If index < 0 Then Return Nothing
            Dim before As Char = tag.Chars(index - 1)
            Dim afterIndex As Integer = index + name.Length
            If Char.IsWhiteSpace(before) AndAlso afterIndex < tag.Length AndAlso tag.Chars(afterIndex) = "="c Then
                Dim valueStart As Integer = afterIndex + 1
                Dim quote As Char = tag.Chars(valueStart)
                If quote = """"c OrElse quote = "'"c Then
                    Dim valueEnd As Integer = tag.IndexOf(quote, valueStart + 1)
                    If valueEnd < 0 Then Return Nothing
                    Return System.Net.WebUtility.HtmlDecode(tag.Substring(valueStart + 1, valueEnd - valueStart - 1))
                End If
                Dim bareEnd As Integer = tag.IndexOfAny(New Char() {" "c, ">"c, "/"c}, valueStart)
                If bareEnd < 0 Then bareEnd = tag.Length
                Return System.Net.WebUtility.HtmlDecode(tag.Substring(valueStart, bareEnd - valueStart))
            End If
            index = afterIndex
        Loop
    End Function

    ''' <summary>
    ''' Returns the trimmed text after the task's last search term up to its end term, or Nothing.
    ''' </summary>
    Private Shared Function FindValue(html As String, task As SpecialValueTask) As String
        If task.SearchTerms Is Nothing OrElse String.IsNullOrEmpty(task.EndTerm) Then
            Return Nothing
        End If
        Dim index As Integer = 0
        For Each term In task.SearchTerms
            index = html.IndexOf(term, index, StringComparison.Ordinal)
            If index < 0 Then Return Nothing
            index += term.Length
        Next
        Dim endIndex As Integer = html.IndexOf(task.EndTerm, index, StringComparison.Ordinal)
        If endIndex < 0 Then Return Nothing
        Return GetText(html.Substring(index, endIndex - index))
    End Function

End Class
