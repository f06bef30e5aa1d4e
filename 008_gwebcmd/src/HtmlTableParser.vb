' Extracts HTML tables from raw page text into a two-dimensional object array whose first index is
' the column and second the row, and can also rewrite the tables as plain HTML. A character
' scanner walks the text for table, row and cell tags and drives a small state machine on
' HtmlNode. Each add or close call returns the node that becomes current, building a tree of
' document, tables, rows and cells that keep only start and end offsets into the shared text.
' FindTables then fixes the header row, either from the array passed in or from the largest table
' without nested tables, maps column names to array columns, and marks every table whose columns
' all match. AddTableData appends the data rows of each marked table, numbering them in column 0
' and dropping empty rows and some single-value rows. Cell text, header text and colspan are read
' from the document text only when asked for.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Globalization

Friend Class HtmlTableParser

    ''' <summary>
    ''' Fills or extends arr from the tables in text. A tableIndex above zero picks that table by
    ''' its 1-based position in document order, nested tables included; zero or less lets FindTables
    ''' choose. When arr already holds a header row, that header decides which tables match. arr is
    ''' left as it was when the text has no tables or tableIndex is past the last table.
    ''' </summary>
    Friend Shared Sub ParseText(ByVal text As String, ByRef arr As Object(,), ByVal tableIndex As Integer)

        ' This is a web page tables parser.
        ' Most tables on web pages are straight data tables like this:
        ' header1|header2|header3|header4
        '------------------------------------
        'data1|data2|data3
        'data1|data2|data3
        ' However, some tables have multiple records in a single cell like this:
        'header1|header2|header3|header4
        '------------------------------------
        '(record 1 data1|record1 data2|record1 data3)(record 2 data1|record 2 data2|record 2 data3)(record 3 data1|record 3 data2|record 3 data3)
        'data1|data2|data3
        'data1|data2|data3
        ' In addition to tables being tabular like this, there are two other arrangements with multiple records per cell like this:
        '(row 1 record 1 data1|row 1 record1 data2|row 1 record 1 data3)(row 1 record 2 data1|row 1 record 2 data2|row 1 record 2 data3)(row 1 record 3 data1|row 1 record 3 data2|row 1 record 3 data3)
        '(row 2 record 1 data1|row 2 record1 data2|row 2 record 1 data3)(row 2 record 2 data1|row 2 record 2 data2|row 2 record 2 data3)
        ' The other type looks like this:
        '(row 1 record 1 data1|row 1 record1 data2|row 1 record 1 data3)(row 1 record 2 data1|row 1 record 2 data2|row 1 record 2 data3)
        '(row 2 record 1 data1|row 2 record1 data2|row 2 record 1 data3)(row 2 record 2 data1|row 2 record 2 data2|row 2 record 2 data3)
        ' Here is how we will handle parsing these three arrangements of data.
        ' Case 1: Straight data tables
        ' - As long as there are no multiple record cells, just output the data just as is.
        ' - This should work for output to CSV or other spreadsheet-oriented formats.
        ' Case 2: Data with only one column with multiple records per cell
        ' - If only one sub-column has multiple records and customer just wants one part of data from each cell...
        ' - Just use the columns that make up the tabular part and replace each blank cell with the value above

        Dim doc As New HtmlTableParser.HtmlNodeDoc(text)
        If Not HtmlTableParser.FindTables(doc, arr, tableIndex) Then Return
        ' Tables are appended in document order, each one's rows after the previous table's, so
        ' row numbers keep rising across tables.
        For Each table As HtmlTableParser.HtmlNodeTable In doc.DocTables
            If table.IsOutput Then
                HtmlTableParser.AddTableData(arr, table)
            End If
        Next

    End Sub

    Private Shared Sub AddTableData(ByRef arr As Object(,), ByVal table As HtmlTableParser.HtmlNodeTable)
        ' col is a row slot in the second dimension, not a column; it starts on the last filled
        ' row, so the first data row lands just after the existing rows.
        Dim col As Integer = arr.GetLength(1) - 1
        ' ReDim Preserve may only grow the last dimension, which is why rows live there; room is
        ' made for every row of the table, header rows included, and the surplus is trimmed at the
        ' end.
        ReDim Preserve arr(0 To arr.GetLength(0) - 1, 0 To arr.GetLength(1) + table.Rows.Count - 1)
        Dim numCols As Integer = table.OutputIndexes.Count
        For Each row As HtmlTableParser.HtmlNodeRow In table.Rows
            ' Header rows include the one DetectColumns chose, which it marks when Columns is
            ' first read in TryAddTable, and any row holding a th cell.
            If row.IsHeader Then Continue For
            col += 1
            ' The first data slot is 1, so with only the header row present row numbers start at
            ' 0.
            arr(0, col) = col - 1 ' Row number
            ' ii is the logical column position, counting colspan, so it lines up with
            ' OutputIndexes, which was built from the span-expanded Columns list.
            Dim ii As Integer = 0
            Dim cnt As Integer = 0
            Dim colInd As Integer = -1
            For Each cell As HtmlTableParser.HtmlNodeCell In row.Cells
                Dim val As String = cell.Value
                ' Cells past the header's width and empty cells are skipped; a cell spanning
                ' several columns writes only to the output column of its first position.
                If ii < table.OutputIndexes.Count AndAlso Not String.IsNullOrEmpty(val) Then
                    Dim outCol As Integer = table.OutputIndexes(ii)
                    ' -1 marks a table column whose name is not in the output header.
                    If outCol >= 0 Then
                        arr(outCol, col) = val
                        cnt += 1
                        colInd = outCol
                    End If
                End If
                ii += cell.ColSpan
            Next
            ' Don't write a record if there was a two field cell with only one record in Case 2 records.
            If cnt = 0 Then
                ' A row with no non-empty mapped cells gives its slot to the next row. A cell
                ' holding only &nbsp; counts as empty.
                col -= 1
            ElseIf cnt = 1 AndAlso numCols > 3 AndAlso col > 5 Then
                ' A row with a single value, in a table with more than three output columns and
                ' past the fifth slot, is dropped when that value is text while every earlier row
                ' from slot 2 on holds a number, a date or nothing in the same column. Example:
                ' with col at 7 and only column 4 set to "Total", rows 2 to 6 holding amounts in
                ' column 4 mean slot 7 is reused by the next row.
                Dim val As Object = arr(colInd, col)
                If Not (HtmlTableParser.TestCanDouble(val) OrElse HtmlTableParser.TestCanDateTime(val)) Then
                    Dim blank As Boolean = False
                    ' Slot 1 is not part of the check; ii is reused here as the row counter after
                    ' the cell loop has finished.
                    For ii = 2 To col - 1
                        If Not (HtmlTableParser.TestCanDouble(arr(colInd, ii)) OrElse HtmlTableParser.TestCanDateTime(arr(colInd, ii))) Then
                            blank = True
                            Exit For
                        End If
                    Next
                    If Not blank Then
                        col -= 1
                    End If
                End If
            End If
        Next
        ' col is at most one less than the grown length, so this trims to col + 1 rows. Example:
        ' one header row plus a five-row table with one header row grows to six slots, and four
        ' kept rows leave col at 4 and five rows in all.
        If col < arr.GetLength(1) Then
            ReDim Preserve arr(0 To arr.GetLength(0) - 1, 0 To col)
        End If

    End Sub

    ''' <summary>
    ''' Nothing counts as numeric so that empty slots do not block the single-value check; otherwise
    ''' the string form must parse under NumberStyles.Any in at least one culture from
    ''' DataCleaner.GetNumberFormats.
    ''' </summary>
    Private Shared Function TestCanDouble(ByVal value As Object) As Boolean
        If value Is Nothing Then Return True
        For Each culture As CultureInfo In DataCleaner.GetNumberFormats
            Dim d As Double
            If Double.TryParse(CStr(value), System.Globalization.NumberStyles.Any, culture, d) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Same rule as TestCanDouble, but each entry pairs a culture with an exact format;
    ''' NoCurrentDateDefault keeps a time-only match from taking today's date.
    ''' </summary>
    Private Shared Function TestCanDateTime(ByVal value As Object) As Boolean
        If value Is Nothing Then Return True
        For Each tup As Tuple(Of CultureInfo, String) In DataCleaner.GetDateFormats
            Dim d As DateTime
            If DateTime.TryParseExact(CStr(value), tup.Item2, tup.Item1, System.Globalization.DateTimeStyles.NoCurrentDateDefault, d) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decides which tables are output and fills their OutputIndexes, creating the array header
    ''' when needed. Returns False only when the document has no tables or tableIndex points past
    ''' the last one, and ParseText then adds nothing.
    ''' </summary>
    Private Shared Function FindTables(ByVal doc As HtmlTableParser.HtmlNodeDoc, ByRef arr As Object(,), ByVal tableIndex As Integer) As Boolean

        If doc.DocTables.Count = 0 Then Return False
        ' An array bigger than one cell is taken as already carrying a header row in row 0, for
        ' instance from an earlier call, so its column names are kept and tables are matched
        ' against them.
        Dim doneWithArray As Boolean = arr IsNot Nothing AndAlso (arr.GetLength(0) > 1 OrElse arr.GetLength(1) > 1)

        If doneWithArray Then
            ' This sets up column indexes in HmlNodeDoc object
            HtmlTableParser.SetOutputColumnIndexes(doc, arr)
        End If

        ' tableIndex is 1-based over DocTables, which lists nested tables too, in the order their
        ' opening tags appear.
        If tableIndex > 0 Then
            If tableIndex > doc.DocTables.Count Then Return False
            Dim table As HtmlTableParser.HtmlNodeTable = doc.DocTables(tableIndex - 1)
            table.IsOutput = True
            If Not doneWithArray Then
                HtmlTableParser.AddOutputColumns(doc, arr, table)
            End If
            ' Only the chosen table gets OutputIndexes here; reading its Columns also marks its
            ' header row.
            HtmlTableParser.TryAddTable(doc, table)
            Return True
        End If

        If Not doneWithArray Then
            ' Find the biggest table short on any tables with child tables
            Dim maxTable As HtmlTableParser.HtmlNodeTable = doc.DocTables(0)
            ' Size is columns times rows; the strict comparison keeps the first of equal tables,
            ' and DocTables(0) stays chosen when every table has child tables or is empty.
            ' Example: 4 columns by 10 rows (40) beats 8 by 4 (32).
            Dim maxCnt As Integer = 0
            For Each table As HtmlTableParser.HtmlNodeTable In doc.DocTables
                If table.HasChildTables Then Continue For
                Dim cnt As Integer = table.Columns.Count * table.Rows.Count
                If cnt > maxCnt Then
                    maxCnt = cnt
                    maxTable = table
                End If
            Next
            ' Create column collection
            maxTable.IsOutput = True
            HtmlTableParser.AddOutputColumns(doc, arr, maxTable)
        End If

        ' Every table, the chosen one included, gets OutputIndexes, and any other table whose
        ' column names all appear in the header is marked for output too, so tables with the same
        ' columns are merged into one array.
        For Each table As HtmlTableParser.HtmlNodeTable In doc.DocTables
            TryAddTable(doc, table)
        Next
        Return True

    End Function

    Private Shared Sub AddOutputColumns(ByVal doc As HtmlTableParser.HtmlNodeDoc, _
      ByRef arr As Object(,), ByVal table As HtmlTableParser.HtmlNodeTable)
        ' Column 0 holds row numbers, so the array has one more column than the table, and a
        ' single row for the header.
        ReDim arr(0 To table.Columns.Count, 0 To 0)
        arr(0, 0) = "_RowNum"
        For ii As Integer = 1 To table.Columns.Count
            arr(ii, 0) = table.Columns(ii - 1)
        Next
        HtmlTableParser.SetOutputColumnIndexes(doc, arr)
    End Sub

    ''' <summary>
    ''' Maps each header name in row 0 to its array column, case-insensitively; a repeated name
    ''' keeps the last column, and _RowNum maps to 0.
    ''' </summary>
    Private Shared Sub SetOutputColumnIndexes(ByVal doc As HtmlTableParser.HtmlNodeDoc, ByRef arr As Object(,))
        If arr Is Nothing Then Return
        For ii As Integer = 0 To arr.GetLength(0) - 1
            doc.OutputColumnIndexes(CStr(arr(ii, 0))) = ii
        Next
    End Sub

    ''' <summary>
    ''' Builds one entry per table column, in column order: the array column for a matching name, or
    ''' -1.
    ''' </summary>
    Private Shared Sub TryAddTable(ByVal doc As HtmlTableParser.HtmlNodeDoc, ByVal table As HtmlTableParser.HtmlNodeTable)
        Dim cnt As Integer = 0
        For Each colName As String In table.Columns
            Dim index As Integer
            If doc.OutputColumnIndexes.TryGetValue(colName, index) Then
                table.OutputIndexes.Add(index)
                cnt += 1
            Else
                table.OutputIndexes.Add(-1)
            End If
        Next
        ' The - 1 accounts for the _RowNum entry: a table is marked when as many of its columns
        ' match as the header has data columns. Example: header _RowNum, Name, Price gives Count
        ' 3, so a table needs 2 matches, and extra unmatched columns do not stop it.
        If cnt = doc.OutputColumnIndexes.Count - 1 Then
            table.IsOutput = True
        End If
    End Sub

    ''' <summary>
    ''' Parses text with automatic table choice and prints the result; nothing is printed when no
    ''' table was found.
    ''' </summary>
    Friend Shared Sub PrintCsvArray(ByVal text As String)
        Dim arr As Object(,) = Nothing
        HtmlTableParser.ParseText(text, arr, -1)
        If arr IsNot Nothing Then
            HtmlTableParser.PrintArray(arr)
        End If
    End Sub

    ''' <summary>
    ''' Prints one line per array row, the second dimension, with each value followed by a
    ''' semicolon, the last included; Nothing prints as an empty field.
    ''' </summary>
    Friend Shared Sub PrintArray(ByRef arr As Object(,))
        Dim sb As New StringBuilder
        For ii As Integer = 0 To arr.GetLength(1) - 1
            For jj As Integer = 0 To arr.GetLength(0) - 1
                sb.Append(arr(jj, ii))
                sb.Append(";")
            Next
            sb.AppendLine()
        Next
        Console.WriteLine(sb.ToString())
    End Sub

    ''' <summary>
    ''' Rewrites the document's top-level tables as minimal HTML holding only text and colspan;
    ''' nested tables are reached through their cells, not through Tables.
    ''' </summary>
    Friend Shared Function GetStandardHtmlTables(ByVal text As String) As String
        Dim doc As New HtmlTableParser.HtmlNodeDoc(text)
        If doc.Tables Is Nothing Then Return Nothing
        Dim sb As New StringBuilder
        sb.AppendLine("<html>")
        sb.AppendLine("<body>")
        For Each table As HtmlTableParser.HtmlNodeTable In doc.Tables
            HtmlTableParser.AddStandardHtmlTable(table, sb, "")
        Next
        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
        Return sb.ToString()
    End Function

    Private Shared Sub AddStandardHtmlTable(ByVal table As HtmlTableParser.HtmlNodeTable, ByVal sb As StringBuilder, ByVal tab As String)
        sb.Append(tab)
        ' The id uses Number + 1, the 1-based position in DocTables, which matches the tableIndex
        ' that ParseText accepts.
        sb.AppendFormat(CultureInfo.InvariantCulture, "<table id=""t{0}"">", table.Number + 1)
        sb.AppendLine()
        If table.Rows IsNot Nothing Then
            ' The first row that has a cell list is written with th and all later rows with td,
            ' whatever tags the source used.
            Dim cellTag As String = "th"
            For Each row As HtmlTableParser.HtmlNodeRow In table.Rows
                sb.Append(tab)
                sb.AppendLine("  <tr>")
                If row.Cells IsNot Nothing Then
                    For Each cell As HtmlTableParser.HtmlNodeCell In row.Cells
                        sb.Append(tab)
                        sb.Append("    <")
                        sb.Append(cellTag)
                        If cell.ColSpan > 1 Then
                            sb.AppendFormat(CultureInfo.InvariantCulture, " colspan=""{0}""", cell.ColSpan)
                        End If
                        sb.Append(">")
                        ' A cell with nested tables outputs those tables, indented further,
                        ' instead of its own text.
                        If cell.Tables IsNot Nothing Then
                            sb.AppendLine()
                            For Each childTable As HtmlTableParser.HtmlNodeTable In cell.Tables
                                HtmlTableParser.AddStandardHtmlTable(childTable, sb, tab & "    ")
                            Next
                            sb.AppendLine()
                            sb.Append(tab)
                            sb.Append("    ")
                        Else
                            ' Only angle brackets are escaped; HeaderValue has already decoded
                            ' entities and cut off any trailing marker text.
                            sb.Append(cell.HeaderValue.Replace("<", "&lt;").Replace(">", "&gt;"))
                        End If
                        sb.Append("</")
                        sb.Append(cellTag)
                        sb.AppendLine(">")
                    Next
                    cellTag = "td"
                End If
                sb.Append(tab)
                sb.AppendLine("  </tr>")
            Next
        End If
        sb.Append(tab)
        sb.AppendLine("</table>")
    End Sub

    ''' <summary>
    ''' Root of the tree; parses on construction, and every node reads its text through Doc.Text.
    ''' </summary>
    Private Class HtmlNodeDoc
        Inherits HtmlNode
        ' This is the top item in the chain
        ' Text is the raw html text
        Friend Property Text As String
        ''' <summary>
        ''' DocTables holds every table in opening order, nested ones included, while Tables holds
        ''' only those opened at root level.
        ''' </summary>
        Friend Property DocTables As List(Of HtmlNodeTable)
        Friend Property Tables As List(Of HtmlNodeTable)
        ''' <summary>
        ''' Header name to array column, filled by SetOutputColumnIndexes and read by TryAddTable.
        ''' </summary>
        Private Readonly _OutputColumnIndexes As New Dictionary(Of String, Integer)(System.StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property OutputColumnIndexes As Dictionary(Of String, Integer)
            Get
                Return Me._OutputColumnIndexes
            End Get
        End Property

        ' el = element
        ' StartIndex = index of "<"
        ' EndIndex = index of ">"

        Sub New(ByVal text As String)
            MyBase.New(Nothing, 0, HtmlNodeType.Root)
            Me.Text = text
            ' Doc must be set before parsing, since each new node copies Doc from its parent.
            Me.Doc = Me
            Me.DocTables = New List(Of HtmlNodeTable)
            Me.Tables = New List(Of HtmlNodeTable)
            HtmlNodeDoc.ParseText(text, Me)
        End Sub

        ''' <summary>
        ''' Walks tag positions in ascending order with node as the current place in the tree; each
        ''' tag calls a node method that returns the new current node, so unclosed or stray tags are
        ''' closed or ignored by those methods rather than here.
        ''' </summary>
        Protected Overloads Shared Sub ParseText(ByVal text As String, ByVal doc As HtmlNode)
            Dim node As HtmlNode = doc
            ' sd holds, for each of the four case-sensitive prefixes, the position of its next
            ' match; being sorted, its first key is the earliest pending tag. Only the letter
            ' after < or </ has a fixed case; later letters are tested in both cases.
            Dim sd As New SortedDictionary(Of Integer, String)
            For Each s As String In New String() {"<t", "<T", "</t", "</T"}
                Dim ii As Integer = text.IndexOf(s, StringComparison.Ordinal)
                If ii >= 0 Then
                    sd(ii) = s
                End If
            Next
            Do While sd.Count > 0
                Dim ii As Integer = sd.Keys(0)
                Dim el As String = sd(ii)
                ' For a closing tag the fourth character names the tag: d or h closes a cell, r a
                ' row, a the table. Cell and row closers must be followed at once by >, so
                ' </thead> and </td > are ignored.
                If text(ii + 1) = "/" Then
                    Select Case text(ii + 3)
                        Case "D"c, "H"c, "d"c, "h"c
                            If text(ii + 4) <> ">"c Then Exit Select
                            node = node.CloseCell(ii)
                        Case "R"c, "r"c
                            If text(ii + 4) <> ">"c Then Exit Select
                            node = node.CloseRow(ii)
                        Case "A"c, "a"c
                            If Not String.Equals(text.Substring(ii, 8), "</table>", StringComparison.OrdinalIgnoreCase) Then Exit Select
                            node = node.CloseTable(ii)
                    End Select
                Else
                    ' An opening td, tr or th must be followed by a space, CR, LF or >, so
                    ' <thead>, <tbody> and <title> are skipped, and so is a tag followed by a tab.
                    Select Case text(ii + 3)
                        Case " "c, vbCrLf(0), vbCrLf(1), ">"c
                            Select Case text(ii + 2)
                                Case "D"c, "d"c
                                    node = node.AddCell(ii)
                                Case "R"c, "r"c
                                    node = node.AddRow(ii)
                                Case "H"c, "h"c
                                    node = node.AddHeaderCell(ii)
                            End Select
                        ' A b in fourth place can only start <table, confirmed case-insensitively.
                        Case "B"c, "b"c
                            If String.Equals(text.Substring(ii, 6), "<table", StringComparison.OrdinalIgnoreCase) Then
                                node = node.AddTable(ii)
                            End If
                    End Select
                End If
                ' The handled position is replaced by the next match of the same prefix after it,
                ' so each prefix keeps at most one pending entry and the loop ends when none
                ' remain.
                sd.Remove(ii)
                Dim jj As Integer = text.IndexOf(el, ii + 1, StringComparison.Ordinal)
                If jj >= 0 Then
                    sd(jj) = el
                End If
            Loop
            ' Fix any really ugly html that isn't closing cell, row, etc.
            node.CloseDoc(text.Length)
        End Sub

    End Class

    ''' <summary>
    ''' Table node: rows in source order, column names detected on first use, and the array column
    ''' for each name once TryAddTable has run.
    ''' </summary>
    Private Class HtmlNodeTable
        Inherits HtmlNode
        ''' <summary>
        ''' Number is the table's 0-based position in DocTables.
        ''' </summary>
        Friend Property Number As Integer
        Friend Property IsOutput As Boolean
        ''' <summary>
        ''' Set when a table opens inside one of this table's cells.
        ''' </summary>
        Friend Property HasChildTables As Boolean
        Private Readonly _Rows As New List(Of HtmlNodeRow)
        Private _Columns As List(Of String)
        Private ReadOnly _OutputIndexes As New List(Of Integer)

        Friend ReadOnly Property Rows As List(Of HtmlNodeRow)
            Get
                Return Me._Rows
            End Get
        End Property
        ''' <summary>
        ''' Reading Columns for the first time runs DetectColumns, which also marks the chosen
        ''' header row; the list is not rebuilt if rows are added later.
        ''' </summary>
        Friend ReadOnly Property Columns As List(Of String)
            Get
                If Me._Columns Is Nothing Then
                    Me._Columns = New List(Of String)
                    Me.DetectColumns()
                End If
                Return Me._Columns
            End Get
        End Property
        Friend ReadOnly Property OutputIndexes As List(Of Integer)
            Get
                Return Me._OutputIndexes
            End Get
        End Property

        Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Table)
        End Sub

        ''' <summary>
        ''' Picks a header row from the first two rows: the first when it alone is a header, the
        ''' second when it alone is, otherwise the second only if it has more cells. Only the chosen
        ''' row is marked here, so a first row passed over stays a data row unless it held th cells.
        ''' Each cell gives its HeaderValue once per spanned column, later copies suffixed with the
        ''' position: "Amount" spanning 3 gives Amount, Amount_2, Amount_3.
        ''' </summary>
        Friend Sub DetectColumns()
            If Me.Rows.Count = 0 Then Return
            Dim row As HtmlNodeRow = Me.Rows(0)
            If Me.Rows.Count > 1 Then
                If row.IsHeader AndAlso Not Me.Rows(1).IsHeader Then
                    ' The first row is the header
                ElseIf Not row.IsHeader AndAlso Me.Rows(1).IsHeader Then
                    row = Me.Rows(1)
                ElseIf Me.Rows(1).Cells.Count > row.Cells.Count Then
                    row = Me.Rows(1)
                End If
            End If
            row.IsHeader = True
            For Each cell As HtmlNodeCell In row.Cells
                Dim s As String = cell.HeaderValue
                Dim colSpan As Integer = cell.ColSpan
                For ii As Integer = 1 To colSpan
                    If ii = 1 Then
                        Me._Columns.Add(s)
                    Else
                        Me._Columns.Add(String.Format(CultureInfo.InvariantCulture, "{0}_{1}", s, ii))
                    End If

                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' IsHeader is set when a th cell opens in the row or when DetectColumns picks it.
    ''' </summary>
    Private Class HtmlNodeRow
        Inherits HtmlNode
        Friend Property IsHeader As Boolean
        Friend Property Cells As List(Of HtmlNodeCell)
        Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Row)
            Me.Cells = New List(Of HtmlNodeCell)
        End Sub
    End Class

    ''' <summary>
    ''' Tables stays Nothing until a table opens inside the cell.
    ''' </summary>
    Private Class HtmlNodeCell
        Inherits HtmlNode
        Friend Property IsHeader As Boolean
        Friend Property Tables As List(Of HtmlNodeTable)
        Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer)
            MyBase.New(parent, startIndex, HtmlNodeType.Cell)
        End Sub

        Private _ColSpan As Integer
        ''' <summary>
        ''' A positive value is cached after the first read; a colspan that parses to zero or less
        ''' is returned as is and read again next time.
        ''' </summary>
        Friend ReadOnly Property ColSpan As Integer
            Get
                If Me._ColSpan > 0 Then Return Me._ColSpan
                Me._ColSpan = Me.GetColSpan()
                Return Me._ColSpan
            End Get
        End Property
        ''' <summary>
        ''' Reads colspan from the opening tag; a missing, empty or non-integer value gives 1.
        ''' </summary>
        Private Function GetColSpan() As Integer
            Dim s As String = HtmlNode.GetAttributeValue(Me.OpenTag, "colspan")
            If String.IsNullOrEmpty(s) Then
                Return 1
            End If
            Dim ii As Integer
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, ii) Then
                Return ii
            End If
            Return 1
        End Function

    End Class

    Private Enum HtmlNodeType
        Root = 0
        Table = 1
        Row = 2
        Cell = 3
    End Enum

    ''' <summary>
    ''' Base for all nodes; the Add and Close methods act on the current node and return the node to
    ''' continue from, closing open inner nodes first so that each new element lands at the right
    ''' level.
    ''' </summary>
    Private MustInherit Class HtmlNode

        Friend Property NodeType As HtmlNodeType
        Friend Property Doc As HtmlNodeDoc
        Friend Property Parent As HtmlNode
        Friend Property StartIndex As Integer
        Friend Property EndIndex As Integer

        Protected Sub New(ByVal parent As HtmlNode, ByVal startIndex As Integer, ByVal nodeType As HtmlNodeType)
            ' Doc is copied from the parent, so the root has to set its own Doc.
            If parent IsNot Nothing Then Me.Doc = parent.Doc
            Me.Parent = parent
            Me.StartIndex = startIndex
            Me.NodeType = nodeType
        End Sub

        ''' <summary>
        ''' A table opened directly in a table or row ends that table and starts a sibling under the
        ''' same parent; at root level or in a cell it becomes a child.
        ''' </summary>
        Friend Function AddTable(ByVal startIndex As Integer) As HtmlNode
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Return Me.CloseTable(startIndex).AddTable(startIndex)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(startIndex).CloseTable(startIndex).AddTable(startIndex)
                Case Else
                    Dim table As New HtmlNodeTable(Me, startIndex)
                    ' Number is taken before adding, so it equals the table's index in DocTables.
                    table.Number = Me.Doc.DocTables.Count
                    Me.Doc.DocTables.Add(table)
                    Select Case Me.NodeType
                        Case HtmlNodeType.Root : DirectCast(Me, HtmlNodeDoc).Tables.Add(table)
                        Case HtmlNodeType.Cell
                            Dim cell As HtmlNodeCell = DirectCast(Me, HtmlNodeCell)
                            If cell.Tables Is Nothing Then
                                cell.Tables = New List(Of HtmlNodeTable)
                            End If
                            cell.Tables.Add(table)
                            ' A cell's parent is its row and the row's parent its table, so this
                            ' marks the enclosing table.
                            DirectCast(cell.Parent.Parent, HtmlNodeTable).HasChildTables = True
                    End Select
                    Return table
            End Select
        End Function

        ' Add table start or finish
        Friend Function CloseTable(ByVal index As Integer) As HtmlNode
            ' Unwinds any open cell and row before ending the table, so </table> also closes them;
            ' at root level a stray closer is ignored.
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(index).CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(index).CloseTable(index)
                Case HtmlNodeType.Table
                    Me.EndIndex = index
                    Return Me.Parent
                Case Else
                    ' Just continue
                    Return Me
            End Select
        End Function

        ' Add table row start
        Friend Function AddRow(ByVal startIndex As Integer) As HtmlNode
            ' A new row needs an open table; from a cell, the cell and row are closed first. A tr
            ' met while a row is open, or at root, adds nothing, and the cells after it join the
            ' current row.
            Select Case Me.NodeType
                Case HtmlNodeType.Table
                    Dim row As New HtmlNodeRow(Me, startIndex)
                    DirectCast(Me, HtmlNodeTable).Rows.Add(row)
                    Return row
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(startIndex).CloseRow(startIndex).AddRow(startIndex)
                Case Else
                    ' Just continue
                    Return Me
            End Select
        End Function

        ' Add table row end
        Friend Function CloseRow(ByVal index As Integer) As HtmlNode
            ' From a cell, the cell ends at the same index and the row closes; a closer with no
            ' open row changes nothing.
            Select Case Me.NodeType
                Case HtmlNodeType.Row
                    Me.EndIndex = index
                    Return Me.Parent
                Case HtmlNodeType.Cell
                    Me.EndIndex = index
                    Return Me.Parent.CloseRow(index)
                Case Else
                    ' Just continue
                    Return Me
            End Select
        End Function

        ' Add row header cell start
        Friend Function AddHeaderCell(ByVal startIndex As Integer) As HtmlNode
            ' Handle lines like this:
            ' [H20]<tr><th colspan=2>TOP PERFORMERS: TOP PERFORMERS BY GROUP</th><th>
            ' [H106]</th><th colspan=2>TOP PERFORMERS: # 1 PERFORMER</th></tr><tr><th></th><th>Amount</th><th></th><th>Amount</th></tr>
            ' The easiest way to handle this is to add cell on heading
            ' Then have the results dictate how the metadata is processed.
            Return Me.AddCell(startIndex, True)
        End Function

        ' Add row cell start
        Friend Function AddCell(ByVal startIndex As Integer) As HtmlNode
            Return Me.AddCell(startIndex, False)
        End Function

        ' Add row cell start
        Friend Function AddCell(ByVal startIndex As Integer, ByVal isHeader As Boolean) As HtmlNode
            ' A cell needs an open row; a new cell while one is open closes the old one first, and
            ' a cell tag outside any row adds nothing. A th cell marks its row as a header.
            Select Case Me.NodeType
                Case HtmlNodeType.Row
                    Dim cell As New HtmlNodeCell(Me, startIndex)
                    If isHeader Then
                        cell.IsHeader = isHeader
                        DirectCast(cell.Parent, HtmlNodeRow).IsHeader = isHeader
                    End If
                    DirectCast(Me, HtmlNodeRow).Cells.Add(cell)
                    Return cell
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(startIndex).AddCell(startIndex)
                Case Else
                    ' Just continue
                    Return Me
            End Select
        End Function

        ' Add row cell end
        Friend Function CloseCell(ByVal index As Integer) As HtmlNode
            ' Only an open cell is closed; a </td> anywhere else leaves the current node
            ' unchanged.
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Me.EndIndex = index
                    Return Me.Parent
                Case Else
                    ' Just continue
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Closes every node still open at the end of the text, cell, row and table in turn, with
        ''' EndIndex set to the text length, until the root is reached.
        ''' </summary>
        Friend Function CloseDoc(ByVal index As Integer) As HtmlNode
            ' Fix any really ugly html that isn't closing cell, row, etc.
            Select Case Me.NodeType
                Case HtmlNodeType.Cell
                    Return Me.CloseCell(index).CloseDoc(index)
                Case HtmlNodeType.Row
                    Return Me.CloseRow(index).CloseDoc(index)
                Case HtmlNodeType.Table
                    Select Case Me.Parent.NodeType
                    End Select
                    Return Me.CloseTable(index).CloseDoc(index)
                Case Else
                    Me.EndIndex = index
                    Return Me
            End Select
        End Function

        ''' <summary>
        ''' Nothing for nodes other than cells, because Value is Nothing for them.
        ''' </summary>
        Friend ReadOnly Property HeaderValue As String
            Get
                Return GetHeaderValue(Me.Value)
            End Get
        End Property

        Friend ReadOnly Property Value As String
            Get
                ' Only cells carry text; the span runs from the cell's opening tag to where its
                ' closing, or implied closing, tag begins.
                If Me.NodeType <> HtmlNodeType.Cell Then Return Nothing
                Return HtmlNode.GetValue(Me.Doc.Text, Me.StartIndex, Me.EndIndex)
            End Get
        End Property

        ''' <summary>
        ''' The opening tag without its closing &gt;, e.g. &lt;td colspan=2 for &lt;td
        ''' colspan=2&gt;; Nothing if no &gt; comes before the node's end.
        ''' </summary>
        Friend ReadOnly Property OpenTag As String
            Get
                Dim ii As Integer = Me.Doc.Text.IndexOf(">"c, Me.StartIndex)
                If ii < 0 Then Return Nothing
                If ii > Me.EndIndex Then Return Nothing
                Return Me.Doc.Text.Substring(Me.StartIndex, ii - Me.StartIndex)
            End Get
        End Property

        ''' <summary>
        ''' Each listed string, checked in turn, cuts the value at its first occurrence, and the
        ''' rest is trimmed.
        ''' </summary>
        Private Shared Function GetHeaderValue(ByVal value As String) As String
            ' Remove any hidden formatting text after up icon.
            If String.IsNullOrEmpty(value) Then Return value
            Dim ii As Integer
            For Each s As String In New String() {"&#xe004;", "&#xe002;", "&#10005;"}
                ii = value.IndexOf(s, StringComparison.OrdinalIgnoreCase)
                If ii >= 0 Then
                    value = value.Substring(0, ii)
                End If
            Next
            Return value.Trim
        End Function

        ''' <summary>
        ''' Joins the text between tags inside the element with single spaces, then decodes a few
        ''' entities. Example: for &lt;td&gt;&lt;b&gt;12&lt;/b&gt; kg&lt;/td&gt; the pieces 12 and
        ''' kg give "12 kg"; a cell holding only tags gives an empty string.
        ''' </summary>
        Private Shared Function GetValue(ByVal text As String, ByVal startIndex As Integer, ByVal endIndex As Integer) As String
            ' Get text data from an element in html text
            ' element is bounded by > and endIndex, the < at end tag, if startIndex is an open tag
            ' and < and endIndex are bounded the > and < of the end tag, if startIndex is an end tag
            If String.IsNullOrEmpty(text) Then Return Nothing
            Dim sb As New System.Text.StringBuilder
            Dim ii As Integer = text.IndexOf(">"c, startIndex)
            ' Stops when no > follows or the next > lies at or past endIndex, the start of the
            ' closing tag.
            Do While ii > 0 AndAlso ii < endIndex
                ii += 1
                Dim jj As Integer = text.IndexOf("<"c, ii)
                ' A space goes in before every later segment, even one that turns out empty,
                ' unless one is already there; the final Trim removes a trailing one.
                If sb.Length > 0 AndAlso sb.Chars(sb.Length - 1) <> " "c Then sb.Append(" ")
                ' With no further < the rest up to endIndex is taken.
                If jj < 0 Then
                    sb.Append(text.Substring(ii, endIndex - ii).Trim)
                    Exit Do
                ElseIf jj <> ii Then
                    sb.Append(text.Substring(ii, jj - ii).Trim)
                End If
                ii = text.IndexOf(">"c, jj)
            Loop
            Dim s As String = sb.ToString.Trim
            If s.IndexOf("&"c) >= 0 Then
                ' &amp; is replaced last, so "&amp;lt;" becomes "&lt;", not "<".
                s = s.Replace("&nbsp;", " ").Replace("&gt;", ">").Replace("&lt;", "<").Replace("&amp;", "&").Trim
                ' The listed marker and everything after it is dropped from the decoded value.
                For Each u As String In New String() {"&#10005;"}
                    ii = s.IndexOf(u, StringComparison.OrdinalIgnoreCase)
                    If ii >= 0 Then
                        s = s.Substring(0, ii).Trim
                    End If
                Next
            End If
            Return s
        End Function

        ''' <summary>
        ''' Finds name case-insensitively, skips spaces and an = after it, and reads a quoted value
        ''' up to the matching quote or an unquoted one up to the next space or the end. Example: in
        ''' &lt;td colspan=2 the value starts after =, no space follows, so 2 is returned;
        ''' colspan="3" gives 3.
        ''' </summary>
        Protected Shared Function GetAttributeValue(ByVal text As String, ByVal name As String) As String
            ' Get attibute value from an attribute string like this:
            ' The name is "Brand" in this string
            ' alt="" title="Sample item" id="item1" style="VERTICAL-ALIGN: MIDDLE" Brand="item_master" />
            ' Returns item_master
            If String.IsNullOrEmpty(text) Then Return Nothing
            ' The match may sit inside another word; then no = follows it and the search repeats
            ' on the rest of the text.
            Dim ii As Integer = text.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If ii < 0 Then Return Nothing
            Dim jj As Integer = -1
            Dim quote As Char = ChrW(0)
            ' jj marks the character after =, and ii the first character of the value, or the one
            ' after an opening quote.
            For kk As Integer = ii + name.Length To text.Length - 1
                ii = kk + 1
                Select Case text(kk)
                    Case " "c
                    Case "="c
                        jj = ii
                    Case """"c, "'"c
                        quote = text(kk)
                        Exit For
                    Case Else
                        ii = kk
                        Exit For
                End Select
            Next
            If ii > text.Length Then Return Nothing
            If jj = -1 Then
                Return GetAttributeValue(text.Substring(ii), name)
            End If
            If quote = ChrW(0) Then quote = " "c
            For kk As Integer = ii To text.Length - 1
                Select Case text.Chars(kk)
                    Case quote : Return text.Substring(ii, kk - ii)
                    Case ">"c : Return text.Substring(jj, kk - jj)
                End Select
            Next
            ' An unquoted value that runs to the end of the text is returned whole; an unclosed
            ' quoted value gives Nothing.
            If quote = " "c Then Return text.Substring(ii)
            Return Nothing
        End Function

    End Class

End Class
