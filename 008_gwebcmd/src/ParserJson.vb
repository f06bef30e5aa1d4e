' Turns JSON response text into a two-dimensional table, growing the same array page by page and
' working out the URL of the next page. On the first ParseText call, ReadData scans the text once
' to build per-path column metadata, CalculateOutput and FindRoot choose the row-producing root
' path and assign output column indexes, and a second ReadData pass writes values under a header
' row. Later calls reuse that stored layout, count the new page's rows, enlarge the array and
' append after StartRow. The next URL comes from a "__next" column, a rel/href link pair, or a
' separate scan in GetNextUrl, which has its own route for option-chain URLs.
Imports System.Collections.Generic
Imports System.IO
Imports System.Globalization
Imports Newtonsoft

''' <summary>
''' Keeps state in ParserData across ParseText calls, so one instance serves the pages of one result
''' set and the column layout is fixed by the first page.
''' </summary>
Friend NotInheritable Class ParserJson
    Implements IParser

    ''' <summary>
    ''' Statistics for one dotted JSON property path, such as "d.results.Name", gathered by ReadData
    ''' and used to decide whether and where the path becomes an output column.
    ''' </summary>
    Private Class ColumnData
        Friend ColumnName As String
        ''' <summary>
        ''' Last segment of the path only; CalculateOutput filters on it ("type", "rel").
        ''' </summary>
        Friend PropertyName As String
        ''' <summary>
        ''' This counts scalar tokens, nulls included, of the last read pass.
        ''' </summary>
        Friend ValueCount As Integer
        Friend LastValue As Object
        ''' <summary>
        ''' Object nesting depth when the path was first met, 0 for properties of the outermost
        ''' object.
        ''' </summary>
        Friend ObjectLevel As Integer
        ''' <summary>
        ''' Number of arrays open when the path was first met; FindRoot treats 1 on the first
        ''' entries as a sign of a top-level array of records.
        ''' </summary>
        Friend ArrayLevel As Integer

        ''' <summary>
        ''' Objects counted directly inside the array most recently opened under this path,
        ''' restarting at zero for each such array.
        ''' </summary>
        Friend RowCount As Integer

        Friend OutputColumnName As String
        ''' <summary>
        ''' Zero means the path is not written to the output; several paths share one index when
        ''' their output names coincide.
        ''' </summary>
        Friend OutputColumnIndex As Integer

        ''' <summary>
        ''' Set when the name ends with an entry of KeptNodes, which forces output even for paths
        ''' with no values.
        ''' </summary>
        Friend IsKeptColumn As Boolean
    End Class

    ''' <summary>
    ''' Layout shared by all pages: the path metadata, the chosen root paths and the running row
    ''' offset.
    ''' </summary>
    Private Class ParserMetadata
        Friend Metadata As New Dictionary(Of String, ColumnData)
        ''' <summary>
        ''' True when the root came from the top-level-array case in FindRoot; RowCount then counts
        ''' root values instead of array items.
        ''' </summary>
        Friend IsArray As Boolean
        Friend RootColumns As New HashSet(Of String)
        ''' <summary>
        ''' Path of a "__next" property seen exactly once on the first page; GetNextUrl prefers its
        ''' value.
        ''' </summary>
        Friend NextUrlColumn As String

        ''' <summary>
        ''' Highest output column index assigned; array column 0 holds the row number.
        ''' </summary>
        Friend ColumnCount As Integer

        ''' <summary>
        ''' Last array row filled by earlier pages; the next page writes from StartRow + 1.
        ''' </summary>
        Friend StartRow As Integer

        ''' <summary>
        ''' Rows the current page contributes, summed over root paths; with no root the whole text
        ''' is one row. Example: a top-level array whose first property "Name" appeared three times
        ''' gives 3; root "d.results" holding an array of 20 objects gives 20.
        ''' </summary>
        Friend ReadOnly Property RowCount() As Integer
            Get
                If Me.RootColumns.Count = 0 Then
                    Return 1
                Else
                    Dim ret As Integer = 0
                    For Each Column In Me.RootColumns
                        If Me.IsArray Then
                            ret += Me.Metadata(Column).ValueCount
                        Else
                            ret += Me.Metadata(Column).RowCount
                        End If
                    Next
                    Return ret
                End If
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Persists between ParseText calls; an empty Metadata dictionary marks the first page.
    ''' </summary>
    Private ParserData As New ParserMetadata

    Private _RootPath As String
    Public Property RootPath As String
        Get
            Return _RootPath
        End Get
        Set(ByVal value As String)
            _RootPath = value
        End Set
    End Property

    Private _MaxDate As DateTime
    Private Property MaxDate As DateTime
        Get
            Return _MaxDate
        End Get
        Set(ByVal value As DateTime)
            _MaxDate = value
        End Set
    End Property

    Private _SkippedNodes As String
    Public Property SkippedNodes As String
        Get
            Return _SkippedNodes
        End Get
        Set(ByVal value As String)
            _SkippedNodes = value
        End Set
    End Property

    Private _KeptNodes As String
    Public Property KeptNodes As String
        Get
            Return _KeptNodes
        End Get
        Set(ByVal value As String)
            _KeptNodes = value
        End Set
    End Property

    ''' <summary>
    ''' Copies optional settings from the parameter dictionary; absent keys leave the fields at
    ''' Nothing or, for MaxDate, DateTime's default. Values go through CType and CDate, so they must
    ''' convert to String and Date.
    ''' </summary>
    Friend Sub New(ByVal parserParameters As IDictionary(Of String, Object))

        If parserParameters IsNot Nothing Then
            Dim obj As Object = Nothing

            If parserParameters.TryGetValue("RootPath", obj) Then
                Me.RootPath = CType(obj, String)
            End If

            If parserParameters.TryGetValue("SkippedNodes", obj) Then
                Me.SkippedNodes = CType(obj, String)
            End If

            If parserParameters.TryGetValue("KeptNodes", obj) Then
                Me.KeptNodes = CType(obj, String)
            End If

            If parserParameters.TryGetValue("MaxDate", obj) Then
                Me.MaxDate = CDate(obj)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Quick shape test on the trimmed text, nothing is parsed: "{..." and "[{..." pass, while
    ''' "[1,2]", "[ {" (space after the bracket), null and empty fail.
    ''' </summary>
    Friend Shared Function IsJSON(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        text = text.TrimStart()
        Return text.StartsWith("{", StringComparison.Ordinal) OrElse text.StartsWith("[{", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Debug dump of the next-link candidates; with Conditional("DEBUG"), calls to it are compiled
    ''' away in other builds.
    ''' </summary>
    <Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintNextUrl(nextLinks As List(Of String), nextUrlColumn As String, metadata As Dictionary(Of String, ColumnData))
        If WebDataDebug.DebugWebDataClient.Enabled Then
            If Not String.IsNullOrEmpty(nextUrlColumn) Then
                WebDataDebug.DebugStringBuilder.AppendLine(metadata(nextUrlColumn).LastValue)
            End If

            For j As Integer = 0 To nextLinks.Count - 1
                WebDataDebug.DebugStringBuilder.AppendLine(nextLinks(j))
            Next
        End If
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Private Shared Sub PrintMetaData(metadata As Dictionary(Of String, ColumnData))
        If WebDataDebug.DebugWebDataClient.Enabled Then
            Dim f As String = "{0,-2} {1,-2} {2,3} {3,3} {4,2} {5,-35} {6}"
            WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, f, "OL", "AL", "RC", "VC", "#", "ColumnName", "LastValue")
            WebDataDebug.DebugStringBuilder.AppendLine()
            For Each cd In metadata.Values
                WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, f, New Object() {cd.ObjectLevel, cd.ArrayLevel, cd.RowCount, cd.ValueCount, cd.OutputColumnIndex, cd.ColumnName, cd.LastValue})
                WebDataDebug.DebugStringBuilder.AppendLine()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Entry point per page. Empty text leaves arr untouched and clears nextUrl, which ends paging.
    ''' Each call reads the text twice: once to refresh counts, once to write values.
    ''' </summary>
    Friend Sub ParseText(text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
        If String.IsNullOrEmpty(text) Then
            nextUrl = Nothing
            Return
        End If

        Dim nextLinks As New List(Of String)
        With Me.ParserData
            ' First page: the layout is derived before allocating. The counting pass runs with arr
            ' Nothing, so it only fills metadata and next links.
            If .Metadata.Count = 0 Then
                'Calculate metadata
                'Read data and populate metadata
                ReadData(text, .Metadata, Nothing, Nothing, 0, nextLinks)
                'calculate output
                CalculateOutput(Me.ParserData, Me.RootPath, Me.SkippedNodes, Me.KeptNodes)

                ' Upper bounds: ColumnCount output columns plus column 0, and RowCount data rows
                ' plus header row 0.
                ReDim arr(0 To .ColumnCount, 0 To .RowCount)
                arr(0, 0) = "_RowNum"

                ' Row 0 holds the header names; paths with index 0 are not output, and paths
                ' sharing an index write the same name.
                For Each cd In .Metadata.Values
                    If cd.OutputColumnIndex > 0 Then
                        arr(cd.OutputColumnIndex, 0) = cd.OutputColumnName
                    End If
                Next
            Else
                'Calculate data only
                'Read data and populate data only
                ReadData(text, .Metadata, Nothing, Nothing, 0, nextLinks)
                ' Only the row dimension can grow under ReDim Preserve, so later pages keep the
                ' first page's columns. Example: a first page of 10 rows leaves bounds 0..10 and
                ' StartRow 10; a 5-row page then gives upper bound 11 + 5 - 1 = 15, filled at rows
                ' 11 to 15.
                ReDim Preserve arr(0 To .ColumnCount, 0 To arr.GetLength(1) + .RowCount - 1)
            End If

            'populate data
            ReadData(text, .Metadata, .RootColumns, arr, .StartRow, nextLinks)

            'MSN Money Agent feed doesn't give valid times, thus, we're changing
            'them here
            If String.Equals(RootPath, "Series", StringComparison.OrdinalIgnoreCase) AndAlso text.StartsWith("[{""Ct"":", StringComparison.Ordinal) Then
                ' Runs after the data pass, so it converts the raw values just written for this
                ' page, which begin after StartRow.
                ChangeMsnMoneyTimes(arr, .StartRow)
            End If

            ' Must come after the data pass and the time rewrite, which both use the old StartRow
            ' as this page's offset.
            .StartRow += .RowCount

            'get next url
            nextUrl = GetNextUrl(nextLinks, .NextUrlColumn, .Metadata, text, nextUrl)
        End With
    End Sub

    ''' <summary>
    ''' Decides the output columns once, on the first page. Kept flags are set first, FindRoot picks
    ''' root paths (and in its last fallback numbers every path itself), then each kept path, or
    ''' each path with a value under a root, gets an output name and index.
    ''' </summary>
    Private Shared Sub CalculateOutput(parserData As ParserMetadata, rootPath As String, skippedColumns As String, KeptColumns As String)
        Dim skippedNodesList As New List(Of String)
        If Not String.IsNullOrEmpty(skippedColumns) Then
            skippedNodesList.AddRange(skippedColumns.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        End If
        If Not String.IsNullOrEmpty(KeptColumns) Then
            Dim keptNodesList As String() = KeptColumns.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            ' Suffix match, case-insensitive: "Price" keeps "d.results.Price" and also
            ' "d.results.UnitPrice".
            For Each column In parserData.Metadata.Values
                For Each KeptColumn As String In keptNodesList
                    If column.ColumnName.EndsWith(KeptColumn, StringComparison.OrdinalIgnoreCase) Then
                        column.IsKeptColumn = True
                    End If
                Next
            Next
        End If

        'find the root columns
        FindRoot(parserData, rootPath)

        With parserData
            If .RootColumns.Count <> 0 Then

                'create property prefix for root columns
                Dim rootNodeWithPrefix As New List(Of String)(.RootColumns.ToArray())
                ' The trailing dot makes prefix tests match only descendants, so the root path
                ' itself, such as "d.results", is not output.
                For j As Integer = 0 To rootNodeWithPrefix.Count - 1
                    rootNodeWithPrefix(j) = rootNodeWithPrefix(j) & "."
                Next

                'loop through all properties and filter the root props which
                'aren't expanded as well as internal columns used with paged
                'queries
                Dim columnIndexByName As Dictionary(Of String, Integer)
                ' Case-insensitive, so "Name" and "name" reached through different paths share one
                ' output column.
                columnIndexByName = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For Each column In .Metadata.Values
                    'remembers the next url column
                    If column.ValueCount = 1 AndAlso _
                        column.ColumnName.EndsWith("__next", StringComparison.OrdinalIgnoreCase) Then

                        ' A later match replaces an earlier one, so the last "__next" path in
                        ' enumeration order wins.
                        parserData.NextUrlColumn = column.ColumnName
                    End If

                    'the column is selected, or has a value and represents neither metadata nor a feed type
                    If column.IsKeptColumn OrElse _
                        (column.ValueCount <> 0 AndAlso column.ColumnName.IndexOf("__metadata.", StringComparison.Ordinal) <= 0 AndAlso _
                         (column.LastValue Is Nothing OrElse Not column.LastValue.ToString().StartsWith("http://schemas.", StringComparison.OrdinalIgnoreCase)) AndAlso _
                         column.PropertyName <> "type" AndAlso column.PropertyName <> "rel") Then

                        ' IndexOf <= 0 in the test above still admits a name that begins with
                        ' "__metadata."; container paths that had no scalar values on the first
                        ' page are dropped unless kept.
                        Dim rootPrefix As String = Nothing
                        For i As Integer = 0 To rootNodeWithPrefix.Count - 1
                            ' With IsArray set, every path takes the first root's prefix;
                            ' otherwise a path must lie under one of the roots, first match
                            ' winning.
                            If parserData.IsArray OrElse column.ColumnName.StartsWith(rootNodeWithPrefix(i), StringComparison.OrdinalIgnoreCase) Then
                                rootPrefix = rootNodeWithPrefix(i)
                                Exit For
                            End If
                        Next

                        If Not String.IsNullOrEmpty(rootPrefix) Then
                            Dim ignored As Boolean = False
                            For Each skippedColumnName As String In skippedNodesList
                                ' The skip list is also suffix-matched, so it accepts full paths
                                ' and trailing segments alike.
                                If column.ColumnName.EndsWith(skippedColumnName, StringComparison.OrdinalIgnoreCase) Then
                                    ignored = True
                                    Exit For
                                End If
                            Next

                            If Not ignored Then
                                ' Replace removes every occurrence of the prefix. Example: root
                                ' "d.results" turns "d.results.Name" into "Name"; in the array
                                ' case root "Name" leaves "Price" unchanged.
                                column.OutputColumnName = column.ColumnName.Replace(rootPrefix, "")
                                Dim column2ndPriority As Integer
                                If columnIndexByName.TryGetValue(column.OutputColumnName, column2ndPriority) Then
                                    column.OutputColumnIndex = column2ndPriority
                                Else
                                    ' New names take the next free index, so numbering follows the
                                    ' enumeration order of the metadata.
                                    parserData.ColumnCount += 1
                                    column.OutputColumnIndex = parserData.ColumnCount
                                    columnIndexByName(column.OutputColumnName) = column.OutputColumnIndex
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills RootColumns by trying, in order, the RootPath setting, well-known wrappers, a
    ''' top-level array, the first array of objects without scalars, and finally numbering all paths
    ''' directly. Each step runs only if earlier ones found nothing, and ColumnCount is reset so
    ''' CalculateOutput can count afresh.
    ''' </summary>
    Private Shared Sub FindRoot(parserData As ParserMetadata, rootPath As String)
        With parserData
            .RootColumns.Clear()
            .ColumnCount = 0

            If .Metadata.Count = 0 Then
                Return
            End If

            'root path specific to current query
            If rootPath IsNot Nothing Then
                ' Entries are split on ";" or "," and compared case-insensitively with paths seen
                ' on the first page; the stored key keeps its own casing.
                Dim roots() As String = rootPath.Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                For Each e In roots
                    For Each col In .Metadata.Keys
                        If String.Equals(col, e, StringComparison.OrdinalIgnoreCase) Then
                            .RootColumns.Add(col)
                            Exit For
                        End If
                    Next
                Next

                ' With an explicit RootPath that matches nothing, no fallback runs, so there are
                ' no output columns and RowCount is 1.
                If .RootColumns.Count = 0 Then
                    Return
                End If
            End If

            'well known root nodes
            If .RootColumns.Count = 0 Then
                ' Only the first one present is used, "d.results" ahead of "feed.entry".
                Dim roots() As String = New String() {"d.results", "feed.entry"}
                For Each r In roots
                    If .Metadata.ContainsKey(r) Then
                        .RootColumns.Add(r)
                        Exit For
                    End If
                Next
            End If

            'special case for the cases where the root is a list of arrays
            If .RootColumns.Count = 0 Then
                ' A first path with ArrayLevel 1 comes from the first object of a top-level array.
                ' If it holds a scalar it becomes the root; otherwise the second path is tried,
                ' covering a first property that opens an object or array. Example:
                ' [{"Name":"a"},{"Name":"b"}] gives root "Name" with IsArray set.
                If .Metadata.Values(0).ArrayLevel = 1 Then
                    If .Metadata.Values(0).ValueCount > 0 Then
                        .RootColumns.Add(.Metadata.Values(0).ColumnName)
                        .IsArray = True
                    ElseIf .Metadata.Values.Count > 1 AndAlso .Metadata.Values(1).ArrayLevel = 1 AndAlso _
                        .Metadata.Values(1).ValueCount > 0 Then

                        .RootColumns.Add(.Metadata.Values(1).ColumnName)
                        .IsArray = True
                    End If
                End If
            End If

            'find the root column as the one on highest level with multiple values
            If .RootColumns.Count = 0 Then
                For Each column In .Metadata.Values
                    ' RowCount > 0 with ValueCount 0 marks a path whose value was an array of
                    ' objects, as "items" in {"items":[{"a":1}]}; the first such path in
                    ' enumeration order becomes the root.
                    If column.RowCount > 0 AndAlso column.ValueCount = 0 Then
                        .RootColumns.Add(column.ColumnName)
                        Exit For
                    End If
                Next
            End If

            'still no root columns found; returning all columns
            If .RootColumns.Count = 0 Then
                ' Every path becomes a column under its full name, in enumeration order;
                ' CalculateOutput then skips its own numbering because RootColumns stays empty.
                Dim index As Integer = 0
                For Each column In .Metadata.Values
                    index += 1
                    column.OutputColumnIndex = index
                    column.OutputColumnName = column.ColumnName
                Next
                .ColumnCount = index
            End If
        End With
    End Sub

    ''' <summary>
    ''' Picks the next-page URL in priority order: the "__next" column's latest value, the first
    ''' href paired with rel "next" collected by ReadData, then a dedicated scan of the text. The
    ''' scan updates url ByRef, so its result is what is returned.
    ''' </summary>
    Private Function GetNextUrl(nextLinks As List(Of String), nextUrlColumn As String, metadata As Dictionary(Of String, ColumnData), text As String, url As String) As String
        If Not String.IsNullOrEmpty(nextUrlColumn) Then
            Return metadata(nextUrlColumn).LastValue
        ElseIf nextLinks.Count > 0 Then
            'return first next link
            Return nextLinks(0)
        Else
            'try to calculate url from text
            GetNextUrl(text, url)
            Return url
        End If
    End Function

    ''' <summary>
    ''' Streams the text once, tracking the dotted path and a stack of open arrays. Each property
    ''' name becomes a metadata entry on first sight, and each object directly inside an array
    ''' raises that array's item count. When arr is given, each such object under a root (or under
    ''' the nameless top-level array) starts a new row, and each scalar of a path with an output
    ''' index is stored in that row.
    ''' </summary>
    Private Shared Sub ReadData(text As String, metadata As Dictionary(Of String, ColumnData), rootColumns As HashSet(Of String), ByRef arr(,) As Object, startRow As Integer, nextLinks As IList(Of String))
        ' Metadata of the current property; before any property is read it is this nameless entry,
        ' which then owns a top-level array and is never added to the metadata.
        Dim tempColumnData As New ColumnData
        tempColumnData.ColumnName = Nothing

        ' Paths and array stacks hold nesting up to CURRENT_PATH_SIZE levels.
        Const CURRENT_PATH_SIZE As Integer = 100
        ' -1 before the first object, so the outermost object's properties are at level 0.
        Dim currentPathKeyLength As Integer = -1
        Dim currentPathContainer(CURRENT_PATH_SIZE) As String

        Dim lastArrayStackIndex As Integer = 0
        Dim arrayStartLevels(CURRENT_PATH_SIZE) As Integer
        Dim arrayEndLevels(CURRENT_PATH_SIZE) As Integer
        Dim arrayStackCd(CURRENT_PATH_SIZE) As ColumnData

        Dim currentItems As Integer = 0
        ' -2 in stack slot 0 means no object outside every array passes the item test below, since
        ' object depth never drops below -1.
        arrayStartLevels(0) = -2
        Dim currentColumn As Integer = 0
        Dim currentRow As Integer = startRow
        Dim rowCounted As Boolean = False

        Dim markAsNext As Boolean = False

        'clear the list of next links
        nextLinks.Clear()
        ' Values are counted afresh on each pass, so a top-level array's RowCount is this page's.
        For Each cd In metadata.Values
            cd.ValueCount = 0
        Next

        Dim sr As StringReader = Nothing
        Dim r As Json.JsonTextReader = Nothing
        Try
            sr = New StringReader(text)
            r = New Json.JsonTextReader(sr)

            While r.Read()
                Select Case r.TokenType
                    Case Json.JsonToken.StartObject
                        ' An object is an item of the innermost open array exactly when the depth
                        ' recorded at StartArray equals the current depth; in
                        ' {"d":{"results":[{...}]}} the array opens at depth 1 and each item
                        ' starts at depth 1. Otherwise, with no roots, the first object on the
                        ' first page moves writing from the header to row 1.
                        If arrayStartLevels(lastArrayStackIndex) = currentPathKeyLength Then
                            currentItems = arrayEndLevels(lastArrayStackIndex) + 1
                            arrayEndLevels(lastArrayStackIndex) = currentItems
                            ' RowCount goes to the path that owned the array, because
                            ' tempColumnData was captured at StartArray.
                            arrayStackCd(lastArrayStackIndex).RowCount = currentItems

                            ' Rows are started only for items of a root array or of the nameless
                            ' top-level array; items of other arrays are only counted.
                            If arr IsNot Nothing AndAlso _
                                (String.IsNullOrEmpty(arrayStackCd(lastArrayStackIndex).ColumnName) OrElse _
                                    rootColumns.Contains(arrayStackCd(lastArrayStackIndex).ColumnName)) Then

                                'SharePoint REST API response has root node duplicated.
                                If Not rowCounted AndAlso currentRow > startRow Then
                                    ' A row begun but not yet given any value is reused;
                                    ' rowCounted is never cleared within the pass, so this applies
                                    ' only before the first stored value.
                                    currentRow -= 1
                                End If

                                currentRow += 1
                                ' Rows beyond the allocation are added one at a time; ReDim
                                ' Preserve may only change this last dimension.
                                If currentRow >= arr.GetLength(1) Then
                                    ReDim Preserve arr(0 To arr.GetLength(0) - 1, 0 To currentRow)
                                End If
                                ' Column 0 holds the absolute row number, which continues across
                                ' pages.
                                arr(0, currentRow) = currentRow
                            End If
                        ElseIf arr IsNot Nothing AndAlso rootColumns.Count = 0 AndAlso currentRow = 0 Then
                            'json text with simple values only
                            currentRow += 1
                        End If

                        ' Depth is raised after the item test, because that test compares the
                        ' depth outside the new object.
                        currentPathKeyLength += 1

                    Case Json.JsonToken.EndObject
                        currentPathKeyLength -= 1

                    Case Json.JsonToken.StartArray
                        ' Each new stack slot records the depth and owning path of the array;
                        ' nested arrays stack the same way.
                        lastArrayStackIndex += 1
                        arrayEndLevels(lastArrayStackIndex) = 0
                        arrayStartLevels(lastArrayStackIndex) = currentPathKeyLength
                        arrayStackCd(lastArrayStackIndex) = tempColumnData
                        currentItems = 0

                    Case Json.JsonToken.EndArray
                        lastArrayStackIndex -= 1
                        currentItems = arrayEndLevels(lastArrayStackIndex)

                    Case Json.JsonToken.PropertyName
                        Dim propertyName As String = CType(r.Value, String)
                        ' The prefix joins the names stored for levels 0 to depth - 1; deeper
                        ' slots may be stale but are not included. Example: at depth 2 under "d"
                        ' and "results", property "Name" yields "d.results.Name".
                        Dim columnNamePrefix As String = String.Join(".", currentPathContainer, 0, currentPathKeyLength)
                        Dim columnName As String = If([String].IsNullOrEmpty(columnNamePrefix), propertyName, columnNamePrefix & "." & propertyName)

                        ' Known paths reuse their output index; paths new on this pass get column
                        ' 0, so they are recorded but never written, keeping later pages within
                        ' the first page's columns.
                        If Not metadata.TryGetValue(columnName, tempColumnData) Then
                            tempColumnData = New ColumnData
                            With tempColumnData
                                .ColumnName = columnName
                                .PropertyName = propertyName
                                .ObjectLevel = currentPathKeyLength
                                ' These levels describe the first occurrence only.
                                .ArrayLevel = lastArrayStackIndex
                            End With

                            metadata.Add(columnName, tempColumnData)
                            currentColumn = 0
                        Else
                            currentColumn = tempColumnData.OutputColumnIndex
                        End If

                        ' Stored after the name is built so that deeper properties see this
                        ' segment in their prefix.
                        currentPathContainer(currentPathKeyLength) = propertyName

                    Case Json.JsonToken.String, _
                         Json.JsonToken.Date, _
                         Json.JsonToken.Boolean, _
                         Json.JsonToken.Float, _
                         Json.JsonToken.Integer, _
                         Json.JsonToken.Null

                        If r IsNot Nothing Then
                            Dim value As Object = r.Value
                            ' Nulls are counted too, so a path whose values were all null still
                            ' has ValueCount > 0 and can be output.
                            tempColumnData.ValueCount += 1
                            If value IsNot Nothing Then
                                tempColumnData.LastValue = value
                            End If

                            ' currentColumn still refers to the last property read, so scalar
                            ' items of a plain array under that property land in one cell, the
                            ' last one winning.
                            If arr IsNot Nothing AndAlso currentColumn > 0 Then
                                arr(currentColumn, currentRow) = value
                                rowCounted = True
                            End If

                            If r.TokenType = Json.JsonToken.String Then
                                ' Link pairs must appear rel first: a "next" value under a path
                                ' ending ".rel" arms markAsNext, and the next string under a path
                                ' ending ".href" is taken and disarms it.
                                If markAsNext AndAlso tempColumnData.ColumnName.EndsWith(".href", StringComparison.Ordinal) Then
                                    markAsNext = False
                                    nextLinks.Add(CStr(value))
                                End If

                                If String.Equals(CStr(value), "next", StringComparison.OrdinalIgnoreCase) _
                                    AndAlso tempColumnData.ColumnName.EndsWith(".rel", StringComparison.Ordinal) Then

                                    markAsNext = True
                                End If
                            End If
                        End If

                    Case Json.JsonToken.None
                        'default value, ignore

                    Case Json.JsonToken.Bytes
                        'ignore

                End Select

            End While
        Finally
            ' Closing the JsonTextReader also closes the StringReader under Json.NET's default
            ' CloseInput setting, so the StringReader is closed directly only when the reader was
            ' never created.
            If r IsNot Nothing Then
                r.Close()
                r = Nothing
            ElseIf sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try
    End Sub

#Region "Get Next Url"

    ''' <summary>
    ''' Scans the JSON for a next-page link with a small state machine, after sending option-chain
    ''' URLs to their own date-based routine. It returns the href of an object whose "rel" is "next"
    ''' (in either order within the object), or a "next" property whose string value is an absolute
    ''' http or https URL; if neither is found, the incoming URL goes to Utilities.GetNextPageUrl
    ''' and is replaced by its result.
    ''' </summary>
    Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        If nextUrl IsNot Nothing AndAlso _
            nextUrl.IndexOf("google.com/finance/option_chain?", StringComparison.OrdinalIgnoreCase) > 0 Then
            GetGoogleOptionsNextLink(text, nextUrl)
            Return
        End If

        Dim sr As StringReader = Nothing
        Dim r As Json.JsonTextReader = Nothing
        Try
            Dim hRef As String = Nothing
            Dim inALink As Boolean = False
            Dim isNext As Boolean = False
            Dim isNextHref As Boolean = False
            Dim inHRef As Boolean = False

            sr = New StringReader(text)
            r = New Json.JsonTextReader(sr)

            While r.Read()
                Select Case r.TokenType
                    Case Json.JsonToken.PropertyName
                        Dim pr As String = CStr(r.Value).ToUpperInvariant()
                        If pr = "REL" Then
                            inALink = True
                        ElseIf pr = "TYPE" Then
                            ' "type" leaves the link state alone, so a "type" entry between "rel"
                            ' and "href" does not break the pair.
                            Continue While
                        ElseIf pr = "HREF" Then
                            inHRef = True
                        ElseIf pr = "NEXT" Then
                            ' A "next" property starts a separate mode and ends any rel/href
                            ' pairing in progress.
                            isNextHref = True
                            inALink = False
                            isNext = False
                            inHRef = False
                        Else
                            inALink = False
                            isNext = False
                            inHRef = False
                        End If

                    Case Json.JsonToken.String
                        If inALink OrElse inHRef OrElse isNextHref Then
                            If r IsNot Nothing AndAlso r.TokenType = Json.JsonToken.String Then
                                Dim s As String = CStr(r.Value)
                                ' Branch order matters: while a rel value is pending, the string
                                ' is taken as that rel value even if "next" mode is also on.
                                If inALink Then
                                    If Not String.Equals(s, "next", StringComparison.OrdinalIgnoreCase) Then
                                        inALink = False
                                    Else
                                        isNext = True
                                    End If
                                ElseIf inHRef Then
                                    If isNext Then
                                        nextUrl = s
                                        Return
                                    Else
                                        ' An href seen before its rel is held until EndObject,
                                        ' where a matching rel "next" releases it.
                                        hRef = s
                                    End If
                                ElseIf isNextHref Then
                                    If s.StartsWith("http://", StringComparison.Ordinal) OrElse _
                                        s.StartsWith("https://", StringComparison.Ordinal) Then

                                        nextUrl = s
                                        Return
                                    End If

                                    ' A string that is not an absolute URL ends "next" mode, so
                                    ' later strings are not taken for it.
                                    isNextHref = False
                                End If
                            End If
                        End If
                    Case Json.JsonToken.EndObject
                        If isNext AndAlso Not String.IsNullOrEmpty(hRef) Then
                            'finding next link scenario
                            nextUrl = hRef
                            Return
                        End If

                        inALink = False
                        isNext = False
                        inHRef = False
                    Case Else
                        'ignore
                End Select
            End While
        Finally
            If r IsNot Nothing Then
                r.Close()
                r = Nothing
            ElseIf sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try

        ' Reached only when the scan returned nothing itself.
        nextUrl = Utilities.GetNextPageUrl(nextUrl)
    End Sub

    ''' <summary>
    ''' Moves option-chain paging to the next expiration: reads the current expiry and the list of
    ''' expirations from the page, strips the date filters from the URL and appends the earliest
    ''' listed date after the current one and before MaxDate. nextUrl becomes Nothing, ending
    ''' paging, when the page lacks dates or no date qualifies; if MaxDate was never set it keeps
    ''' DateTime's default, so no date qualifies.
    ''' </summary>
    Friend Sub GetGoogleOptionsNextLink(text As String, ByRef nextUrl As String)

        If Not String.IsNullOrEmpty(nextUrl) Then
            'Find current set of dates
            Dim dates As New List(Of DateTime)
            Dim currentDate As DateTime = Nothing
            GetGoogleOptionsDates(text, currentDate, dates)
            ' Comparing with Nothing tests for DateTime's default, meaning no expiry object was
            ' read.
            If currentDate = Nothing OrElse dates.Count = 0 Then
                nextUrl = Nothing
                Return
            End If

            'remove date filters
            For Each f In New String() {"&expy=", "&expm=", "&expd="}
                ' Example: for "...&expy=A&expm=B&expd=C&output=json" each pass cuts from the
                ' filter's "&" up to the next "&", leaving "...&output=json"; a filter at the end
                ' is cut to the string's end. Only the first occurrence of each filter is removed.
                Dim i As Integer = nextUrl.IndexOf(f, StringComparison.OrdinalIgnoreCase)
                If i > 0 Then
                    Dim j As Integer = nextUrl.IndexOf("&"c, i + 1)
                    If j < 0 Then
                        nextUrl = nextUrl.Substring(0, i)
                    Else
                        nextUrl = nextUrl.Remove(i, j - i)
                    End If
                End If
            Next

            'sort dates
            dates.Sort()
            ' Sorting makes the first qualifying date the nearest one after currentDate.
            For Each d In dates
                If d > currentDate AndAlso d < MaxDate Then

                    nextUrl += String.Format(CultureInfo.InvariantCulture, "&expy={0}&expm={1}&expd={2}", d.Year, d.Month, d.Day)
                    Return
                End If
            Next

            nextUrl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Reads expiry data with a status code: 1 after an "expiry" property, 2 after "expirations", 3
    ''' once its array opens. Integers under "y", "m" and "d" are captured, and an object ending
    ''' right after a "d" property becomes a date: the current date in status 1, a list entry in
    ''' status 3. The scan stops at the end of the expirations array, so
    ''' {"expiry":{...},"expirations":[{...},{...}]} yields currentDate and two list entries.
    ''' </summary>
    Friend Shared Sub GetGoogleOptionsDates(text As String, ByRef currentDate As DateTime, dates As IList(Of DateTime))
        Dim sr As StringReader = Nothing
        Dim r As Json.JsonTextReader = Nothing
        Try
            Dim currentStatus As Integer = 0
            Dim propertyName As Integer = 0
            Dim y As Integer
            Dim m As Integer
            Dim d As Integer
            sr = New StringReader(text)
            r = New Json.JsonTextReader(sr)

            While r.Read()
                Select Case r.TokenType
                    Case Json.JsonToken.StartArray
                        If currentStatus = 2 Then
                            currentStatus = 3
                        End If
                    Case Json.JsonToken.EndArray
                        If currentStatus = 3 Then
                            Return
                        End If
                    Case Json.JsonToken.EndObject
                        If currentStatus = 3 AndAlso propertyName = 3 Then
                            dates.Add(New Date(y, m, d))
                            ' Reset so a later object without its own "d" is not added with stale
                            ' values.
                            propertyName = 0
                        ElseIf currentStatus = 1 AndAlso propertyName = 3 Then
                            currentDate = New Date(y, m, d)
                        End If

                    Case Json.JsonToken.PropertyName
                        Select Case CStr(r.Value).ToUpperInvariant()
                            Case "EXPIRY"
                                currentStatus = 1
                            Case "EXPIRATIONS"
                                currentStatus = 2
                            Case "Y"
                                propertyName = 1
                            Case "M"
                                propertyName = 2
                            Case "D"
                                propertyName = 3
                            Case Else
                                ' Any other property clears the marker, so "d" must be the last
                                ' property of an object for it to count.
                                propertyName = 0
                        End Select
                    Case Json.JsonToken.Integer
                        Select Case propertyName
                            Case 1
                                y = CInt(r.Value)
                            Case 2
                                m = CInt(r.Value)
                            Case 3
                                d = CInt(r.Value)
                        End Select
                    Case Json.JsonToken.StartObject, _
                         Json.JsonToken.StartConstructor, _
                         Json.JsonToken.Comment, _
                         Json.JsonToken.Raw
                        'ignore
                End Select
            End While
        Finally
            If r IsNot Nothing Then
                r.Close()
                r = Nothing
            ElseIf sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Zero point for the time column rewrite.
    ''' </summary>
    Private Const BaseDate As Date = #1/1/2000#

    ''' <summary>
    ''' Rewrites the "T" column of the current page: the first row's value is minutes after
    ''' BaseDate, and each later row's value is minutes after that first time. Example: values 60, 5
    ''' and 10 become BaseDate plus 60, 65 and 70 minutes. An array holding only the header row is
    ''' left alone.
    ''' </summary>
    Private Shared Sub ChangeMsnMoneyTimes(ByRef arr(,) As Object, startRow As Integer)
        'find time column
        If arr.GetLength(1) <> 1 Then
            Dim timeColumn As Integer = -1
            For c As Integer = 0 To arr.GetLength(0) - 1
                If CStr(arr(c, 0)) = "T" Then
                    timeColumn = c
                    Exit For
                End If
            Next

            If timeColumn <> -1 Then
                ' The page's first data row follows startRow, the last row of earlier pages.
                startRow += 1

                Dim minutes As Integer = CInt(arr(timeColumn, startRow))
                arr(timeColumn, startRow) = BaseDate.AddMinutes(minutes)
                ' Runs to the array's end, which after the data pass is this page's last row.
                For r As Integer = startRow + 1 To arr.GetLength(1) - 1
                    arr(timeColumn, r) = BaseDate.AddMinutes(minutes + CInt(arr(timeColumn, r)))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints the token stream to the console as an indented tree. Objects raise the depth twice,
    ''' so their members sit two levels deeper, and a property name is written without a line break
    ''' so its scalar value follows on the same line; brandNew records whether the current line is
    ''' empty.
    ''' </summary>
    Friend Shared Sub PrintJson(text As String)
        Dim depth As Integer = 0
        Dim brandNew As Boolean = True
        Dim sr As StringReader = Nothing
        Dim r As Json.JsonTextReader = Nothing
        Try
            sr = New StringReader(text)
            r = New Json.JsonTextReader(sr)

            While r.Read()
                Select Case r.TokenType
                    Case Json.JsonToken.StartObject
                        If Not brandNew Then
                            Console.WriteLine()
                            brandNew = True
                        End If
                        depth += 1
                        Console.WriteLine("{0} {1}", New [String](" "c, depth * 2), r.TokenType.ToString())
                        depth += 1
                    Case Json.JsonToken.EndObject
                        depth -= 1
                        Console.WriteLine("{0} {1}", New [String](" "c, depth * 2), r.TokenType.ToString())
                        depth -= 1
                    Case Json.JsonToken.StartArray
                        If Not brandNew Then
                            Console.WriteLine()
                            brandNew = True
                        End If
                        depth += 1
                        Console.WriteLine("{0} {1}", New [String](" "c, depth * 2), r.TokenType.ToString())
                    Case Json.JsonToken.EndArray
                        Console.WriteLine("{0} {1}", New [String](" "c, depth * 2), r.TokenType.ToString())
                        depth -= 1
                    Case Json.JsonToken.PropertyName
                        Console.Write("{0} {1} {2,-20}", New [String](" "c, depth * 2), r.TokenType.ToString(), r.Value)
                        brandNew = False
                    Case Json.JsonToken.Null
                        Console.WriteLine(" {0} {1}", r.TokenType.ToString(), r.Value)
                        brandNew = True
                    Case Json.JsonToken.String, Json.JsonToken.Date, Json.JsonToken.Boolean, Json.JsonToken.Float, Json.JsonToken.Integer
                        If brandNew Then
                            Console.WriteLine("{0} {1} {2,-20}", New [String](" "c, depth * 2), r.TokenType.ToString(), r.Value)
                        Else
                            ' CR-LF pairs in values become spaces so each property stays on one
                            ' console line.
                            Console.WriteLine(" {0} {1}", r.TokenType.ToString(), r.Value.ToString().Replace(vbCrLf, " "))
                            brandNew = True
                        End If
                    Case Json.JsonToken.None
                        'ignore
                    Case Json.JsonToken.Bytes
                        'ignore
                End Select
            End While
        Finally
            If r IsNot Nothing Then
                r.Close()
                r = Nothing
            ElseIf sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
        End Try
    End Sub
End Class
