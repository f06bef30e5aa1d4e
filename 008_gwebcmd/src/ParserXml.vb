' Turns an XML document into a two-dimensional table, row by row, and finds the page's next link.
' ParseText first walks the text with ReadData to build a dictionary of ColumnData keyed by dotted
' element and attribute path. CalculateOutput then picks a root element whose repeated children
' become rows and numbers the output columns, CalculateRowCount estimates the size of the array,
' and a second ReadData pass fills it through ReadValue. The ParserMetadata in ParserData lives as
' long as the parser, so later pages reuse the first page's column layout and are appended below
' the rows already written. Links marked rel="next" that are found while reading feed GetNextUrl,
' with a URL guessed from the current one as the last fallback.
Imports System.Globalization
Imports System.IO
Imports System.Xml

Friend Class ParserXml
    Implements IParser

#Region "Data"
    ' ###### DATA ######

    Private ParserData As New ParserMetadata
    Private _RootPath As String              ' XPath notation
    ''' <summary>
    ''' Entries are separated by ';' or ','. Each must be exactly element.attribute, meaning
    ''' elements with that name get that attribute's value appended to their column path. Entries
    ''' without exactly one dot are ignored.
    ''' </summary>
    Private _AttributedColumns As String     '   BuySell.SellerReceiver
    ''' <summary>
    ''' A column whose path ends with one of these values becomes a value parent, and its children's
    ''' text is merged into the parent's cell.
    ''' </summary>
    Private _CollapsedNodes As String        ' XPath notation
    ''' <summary>
    ''' Matched as case-insensitive suffixes of column paths, and a skipped column also skips all
    ''' its descendants.
    ''' </summary>
    Private _SkippedNodes As String          ' XPath notation
    ''' <summary>
    ''' Kept columns are output even when IsOutputColumn would reject them, as long as they lie
    ''' below the root.
    ''' </summary>
    Private _KeptNodes As String             ' XPath notation
    ''' <summary>
    ''' Compared with each column's PropertyName as a whole, ignoring case. A matching tag's text is
    ''' merged into its enclosing column.
    ''' </summary>
    Private _IgnoredTags As String           '   title;gml:pos

    ''' <summary>
    ''' Only AttributedColumns is read on every ParseText call. The other settings are used by
    ''' CalculateOutput, which runs only while the metadata is still empty, so changing them after
    ''' the first page has no effect on this instance.
    ''' </summary>
    Public Property RootPath() As String     ' XPath notation
        Get
            Return _RootPath
        End Get
        Set(value As String)
            _RootPath = value
        End Set
    End Property
    Public Property AttributedColumns() As String   '   BuySell.SellerReceiver
        Get
            Return _AttributedColumns
        End Get
        Set(value As String)
            _AttributedColumns = value
        End Set
    End Property
    Public Property CollapsedNodes() As String   ' XPath notation
        Get
            Return _CollapsedNodes
        End Get
        Set(value As String)
            _CollapsedNodes = value
        End Set
    End Property
    Public Property SkippedNodes() As String     ' XPath notation
        Get
            Return _SkippedNodes
        End Get
        Set(value As String)
            _SkippedNodes = value
        End Set
    End Property
    Public Property KeptNodes() As String
        Get
            Return _KeptNodes
        End Get
        Set(value As String)
            _KeptNodes = value
        End Set
    End Property
    Public Property IgnoredTags() As String   '   title;gml:pos
        Get
            Return _IgnoredTags
        End Get
        Set(value As String)
            _IgnoredTags = value
        End Set
    End Property
#End Region

#Region "Initialization"
    ' ###### INITIALIZATION ######

    Friend Sub New(parserParameters As IDictionary(Of String, Object))
        ' With no parameters every setting stays Nothing, which each Calculate step treats as not
        ' configured.
        If parserParameters Is Nothing Then
            Return
        End If
        ' Each key is optional. A missing key leaves its property unset, and a present value is
        ' converted with CStr.
        Dim o As Object = Nothing
        If parserParameters.TryGetValue("RootPath", o) Then
            RootPath = CStr(o)
        End If
        If parserParameters.TryGetValue("AttributedColumns", o) Then
            AttributedColumns = CStr(o)
        End If
        If parserParameters.TryGetValue("CollapsedNodes", o) Then
            CollapsedNodes = CStr(o)
        End If
        If parserParameters.TryGetValue("SkippedNodes", o) Then
            SkippedNodes = CStr(o)
        End If
        If parserParameters.TryGetValue("KeptNodes", o) Then
            KeptNodes = CStr(o)
        End If
        If parserParameters.TryGetValue("IgnoredTags", o) Then
            IgnoredTags = CStr(o)
        End If
    End Sub

    ''' <summary>
    ''' Checks cheaply, without parsing, whether text looks like XML: either an XML declaration, or
    ''' an opening tag whose closing tag appears later. Example:
    ''' "&lt;feed&gt;&lt;a/&gt;&lt;/feed&gt;" gives rootName "&lt;/feed", found at 11, after the
    ''' first '&gt;' at 5, so the result is True.
    ''' </summary>
    Friend Shared Function IsXML(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then
            Return False
        End If
        text = text.Trim()
        If Not text.StartsWith("<", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If text.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        ' The tag name ends at the first space or '>'. An index below 2 means there is no name, as
        ' in "<>" or "< a>".
        Dim index As Integer = text.IndexOfAny(New Char() {" "c, ">"c})
        If index < 2 Then
            Return False
        End If
        ' Turns "<feed" into "</feed" by inserting a slash after the '<'.
        Dim rootName As String = text.Substring(0, index).Insert(1, "/")
        index = text.IndexOf(rootName, StringComparison.Ordinal)
        Return (index > 0 AndAlso text.IndexOf(">", StringComparison.Ordinal) < index)
    End Function

    ''' <summary>
    ''' Calls to this method are removed from builds without DEBUG defined. At runtime the output
    ''' also requires DebugWebDataClient.Enabled.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Shared Sub PrintNextUrl(nextLinks As List(Of String), nextUrlColumn As String, metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then
            Return
        End If
        If Not String.IsNullOrEmpty(nextUrlColumn) Then
            WebDataDebug.DebugStringBuilder.AppendLine(CStr(metadata(nextUrlColumn).LastValue))
        End If
        For i = 0 To nextLinks.Count - 1
            WebDataDebug.DebugStringBuilder.AppendLine(nextLinks(i))
        Next
    End Sub

    <Conditional("DEBUG")>
    Private Shared Sub PrintMetaData(metadata As Dictionary(Of String, ColumnData))
        If Not WebDataDebug.DebugWebDataClient.Enabled Then
            Return
        End If
        ' The columns are object level, array level, row count, value count, output index, path
        ' and last value, each padded to a fixed width.
        Dim fmt = "{0,-2} {1,-2} {2,3} {3,3} {4,2} {5,-35} {6}"
        WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, fmt, "OL", "AL", "RC", "VC", "#", "ColumnName", "LastValue")
        WebDataDebug.DebugStringBuilder.AppendLine()
        For Each pcd In metadata.Values
            WebDataDebug.DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, fmt, pcd.ObjectLevel, pcd.ArrayLevel, pcd.RowCount, pcd.ValueCount, pcd.OutputColumnIndex, pcd.ColumnName, pcd.LastValue)
            WebDataDebug.DebugStringBuilder.AppendLine()
        Next
    End Sub
#End Region

#Region "Specific implementation"
    ' ###### SPECIFIC IMPLEMENTATION ######

    ' ParseText
    Friend Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String) Implements IParser.ParseText
        ' Empty input clears nextUrl and leaves arr untouched.
        If String.IsNullOrEmpty(text) Then
            nextUrl = Nothing
            Return
        End If
        ' Maps an element name to the attribute whose value indexes it. For example, "field.name"
        ' maps field to name, so <field name="Seller"> becomes column ...field.Seller. Keys ignore
        ' case, and a repeated element name keeps the last attribute given.
        Dim attrColumns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If Not String.IsNullOrEmpty(AttributedColumns) Then
            Dim cols = AttributedColumns.Split(New [Char]() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To cols.Length - 1
                Dim v = cols(i).Split(New [Char]() {"."c})
                If v.Length = 2 Then
                    attrColumns(v(0)) = v(1)
                End If
            Next
        End If
        ' Filled by ReadData with href values of elements marked rel="next". Only the last
        ' ReadData pass decides what GetNextUrl sees.
        Dim nextLinks As New List(Of String)
        ' Because ParserData lives as long as this parser, paths first seen on a later page are
        ' added to the metadata with output index 0 and never reach the array.
        With ParserData
            ' On the first page for this instance, ReadData runs without an array and only gathers
            ' paths and counts; the layout is then computed once and the array is created with
            ' headers. On later pages the Else branch keeps the layout, grows arr by the new
            ' RowCount rows and fills from StartRow, the last row written so far. Example: 10 rows
            ' leave bounds 0..10 and StartRow 10. A 10-row second page raises the upper bound to
            ' 11+10-1=20, and ReadValue, which advances the row before writing, fills rows 11..20.
            If .Metadata.Count = 0 Then
                ' Read metadata ...
                ReadData(text, .Metadata, Nothing, 0, nextLinks, attrColumns)
                ' ... and initialize column information and
                ' create output array ...
                CalculateOutput(ParserData, RootPath, CollapsedNodes, SkippedNodes, KeptNodes, IgnoredTags)
                ' ... and free row information for unused columns
                CalculateRowCount(ParserData)
                ' With no root or no rows, the method returns with arr and nextUrl as the caller
                ' passed them.
                If (.RowCount = 0 OrElse .ColumnCount = 0) Then
                    Return
                End If
                ' These are upper bounds, not sizes. Column 0 holds the row number and row 0 the
                ' headers, so data columns run 1..ColumnCount and data rows 1..RowCount.
                ReDim arr(.ColumnCount, .RowCount)
                arr(0, 0) = "_RowNum"
                ' Only columns given an output index by CalculateOutputColumns get a header. The
                ' remaining metadata serves only for structure and counts.
                For Each pcd In .Metadata.Values
                    If pcd.OutputColumnIndex > 0 Then
                        arr(pcd.OutputColumnIndex, 0) = pcd.OutputColumnName
                    End If
                Next
            Else
                ' Refresh metadata ...
                ReadData(text, .Metadata, Nothing, 0, nextLinks, attrColumns)
                ' ... recalculate row count ...
                CalculateRowCount(ParserData)
                ' ... and extend array
                ReDim Preserve arr(.ColumnCount, arr.GetLength(1) + .RowCount - 1)
            End If
            ' Read data
            ReadData(text, .Metadata, arr, .StartRow, nextLinks, attrColumns)
            ' Adjust start row for the next iteration of data at output level
            .StartRow = arr.GetLength(1) - 1
            ' Look for nextUrl
            nextUrl = GetNextUrl(nextLinks, .NextUrlColumn, .Metadata, nextUrl)
        End With
    End Sub
#End Region

#Region "Calculate Output"
    ' ###### CALCULATE OUTPUT ######

    Private Shared Sub CalculateSkippedColumns(parserData As ParserMetadata, skippedColumns As String)
        ' Marks every column whose path ends with any listed value, ignoring case, and every
        ' column whose parent is already marked. The inheritance relies on ReadData having
        ' inserted each parent before its children, so that the parent is visited first. The root
        ' has no parent name and is never skipped.
        If String.IsNullOrEmpty(skippedColumns) Then
            Return
        End If
        Dim values = skippedColumns.Split(New [Char]() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each pcd In parserData.Metadata.Values
            If Not String.IsNullOrEmpty(pcd.ParentName) Then
                If parserData.Metadata(pcd.ParentName).IsSkippedColumn Then
                    pcd.IsSkippedColumn = True
                Else
                    For Each value In values
                        If pcd.ColumnName.EndsWith(value, StringComparison.OrdinalIgnoreCase) Then
                            pcd.IsSkippedColumn = True
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    Private Shared Sub CalculateKeptColumns(parserData As ParserMetadata, keptColumns As String)
        ' Flags every column whose path ends with any listed value. Unlike skipping, this has no
        ' inheritance. CalculateOutputColumns then outputs a flagged column even when
        ' IsOutputColumn would reject it.
        If String.IsNullOrEmpty(keptColumns) Then
            Return
        End If
        Dim values = keptColumns.Split(New [Char]() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each pcd In parserData.Metadata.Values
            For Each value In values
                If pcd.ColumnName.EndsWith(value, StringComparison.OrdinalIgnoreCase) Then
                    pcd.IsKeptColumn = True
                End If
            Next
        Next
    End Sub
    Private Shared Sub CalculateCollapsedColumns(parserData As ParserMetadata, collapsedColumns As String)
        ' A column whose direct parent is a value parent points ValueParentName at that parent, so
        ' ReadValue writes its text into the parent's cell. Otherwise a suffix match turns the
        ' column itself into a value parent. Skipped columns and the root are left alone, and the
        ' result depends on parents being visited before their children.
        If String.IsNullOrEmpty(collapsedColumns) Then
            Return
        End If
        Dim values = collapsedColumns.Split(New [Char]() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each pcd In parserData.Metadata.Values
            If Not String.IsNullOrEmpty(pcd.ParentName) AndAlso Not pcd.IsSkippedColumn Then
                If (parserData.Metadata(pcd.ParentName).IsValueParentColumn) Then
                    pcd.ValueParentName = pcd.ParentName
                Else
                    For Each value In values
                        If pcd.ColumnName.EndsWith(value, StringComparison.OrdinalIgnoreCase) Then
                            pcd.IsValueParentColumn = True
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    Private Shared Sub CalculateIgnoredTags(parserData As ParserMetadata, ignoredTags As String)
        ' Matches whole tag names, not paths. A matching column's text is redirected to its
        ' parent, which becomes a value parent, or, when the parent already redirects, to the same
        ' target as the parent. Example: IgnoredTags "b" with <title>A<b>B</b></title> sends B
        ' into title's cell instead of a column of its own.
        If String.IsNullOrEmpty(ignoredTags) Then
            Return
        End If
        Dim values = ignoredTags.Split(New [Char]() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each pcd In parserData.Metadata.Values
            If Not String.IsNullOrEmpty(pcd.ParentName) AndAlso Not pcd.IsSkippedColumn Then
                For Each value In values
                    If String.Equals(pcd.PropertyName, value, StringComparison.OrdinalIgnoreCase) Then
                        Dim parent = parserData.Metadata(pcd.ParentName)
                        If String.IsNullOrEmpty(parent.ValueParentName) Then
                            parent.IsValueParentColumn = True
                            pcd.ValueParentName = pcd.ParentName
                        Else
                            pcd.ValueParentName = parent.ValueParentName
                        End If
                    End If
                Next
            End If
        Next
    End Sub
    Private Shared Sub CalculateRoot(parserData As ParserMetadata, rootPath As String, ByRef rootColumn As ColumnData)
        ' Chooses the element whose repeated occurrences become rows. A configured path is tried
        ' first as an exact column path and then as a case-insensitive suffix. If neither matches,
        ' the method returns with no root and the output stays empty. A path of "." selects the
        ' first metadata entry, which is the document root with the empty name.
        If Not String.IsNullOrEmpty(rootPath) Then
            If Not rootPath.StartsWith(".", StringComparison.Ordinal) Then
                ' Column paths start with a dot, so "feed.entry" becomes ".feed.entry".
                rootPath = "." + rootPath
            End If
            For Each pcd In parserData.Metadata.Values
                If (rootPath = ".") Then
                    rootColumn = pcd
                    Exit For
                ElseIf (pcd.ColumnName = rootPath) Then
                    rootColumn = pcd
                    Exit For
                End If
            Next
            If (rootColumn Is Nothing) Then
                For Each pcd In parserData.Metadata.Values
                    If pcd.ColumnName.EndsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then
                        rootColumn = pcd
                        Exit For
                    End If
                Next
            End If
            If (rootColumn Is Nothing) Then
                Return
            End If
        End If
        ' Without a configured root, .feed.entry is preferred when it repeats, carries no direct
        ' text and has a parent.
        For Each columnName In New String() {".feed.entry"}
            If parserData.Metadata.ContainsKey(columnName) AndAlso (rootColumn Is Nothing) Then
                Dim candidate = parserData.Metadata(columnName)
                With candidate
                    If (.RowCount > 0) AndAlso (.ValueCount = 0) AndAlso (.ParentName IsNot Nothing) Then
                        rootColumn = candidate
                        Exit For
                    End If
                End With
            End If
        Next
        ' As a fallback, for a column with more values than any seen so far, take its parent if
        ' the parent occurred exactly as often. For example, 20 entries each starting with a title
        ' give .feed.entry.title 20 values and .feed.entry a RowCount of 20. The scan stops at the
        ' first such parent that repeats and sits at array level 2 or deeper; otherwise the last
        ' qualifying candidate wins.
        If (rootColumn Is Nothing) Then
            Dim maxRowCount As Integer = 0
            For Each pcd In parserData.Metadata.Values
                If pcd.ValueCount > maxRowCount Then
                    Dim candidate = parserData.Metadata(pcd.ParentName)
                    If candidate.RowCount = pcd.ValueCount Then
                        rootColumn = candidate
                        maxRowCount = rootColumn.RowCount
                        ' Return only when RowCount > 1 AND ArrayLevel >= 2 
                        ' so that we don't get stuck with a column 
                        ' named ".feed.subtitle" when the root column is "feed.entry" 
                        If (maxRowCount > 1) AndAlso (rootColumn.ArrayLevel >= 2) Then
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    Private Shared Sub CalculateOutputColumns(parserData As ParserMetadata, rootColumn As ColumnData)
        ' Numbers output columns 1, 2, ... in metadata order, taking only columns strictly below
        ' the root, so ColumnCount ends equal to the highest index. With no root, ColumnCount is
        ' left unchanged.
        If (rootColumn IsNot Nothing) Then
            ' The trailing dot keeps a sibling such as .feed.entryX from matching the root
            ' .feed.entry.
            Dim rootName As String = rootColumn.ColumnName + "."
            With parserData
                .ColumnCount = 0
                For Each pcd In .Metadata.Values
                    With pcd
                        ' exactly the same name or under root
                        If (.ColumnName.StartsWith(rootName, StringComparison.OrdinalIgnoreCase)) Then
                            ' is self/root level or _really_ is output column
                            If (pcd Is rootColumn) OrElse (pcd.IsKeptColumn) OrElse (IsOutputColumn(pcd)) Then
                                .OutputColumnIndex = (parserData.ColumnCount + 1)
                                parserData.ColumnCount = (.OutputColumnIndex)
                                ' Header names are paths relative to the root with the namespace
                                ' prefix removed. For example,
                                ' .feed.entry.content.m:properties.d:Name with prefix d becomes
                                ' content.m:properties.Name and then content.Name.
                                .OutputColumnName = .ColumnName.Substring(rootName.Length)
                                If (Not String.IsNullOrEmpty(.Prefix)) Then
                                    .OutputColumnName = .OutputColumnName.Replace(.Prefix + ":", "")
                                End If
                                .OutputColumnName = .OutputColumnName.Replace(".m:properties.", ".")
                            End If
                        End If
                    End With
                Next
            End With
        End If
    End Sub
    Private Shared Sub CalculateOutput(parserData As ParserMetadata, rootPath As String, collapsedColumns As String, skippedColumns As String, keptColumns As String, ignoredTags As String)
        ' The order matters. Skip flags must exist before collapsing and ignoring, since those
        ' leave skipped columns alone, and every flag must be set before IsOutputColumn runs
        ' inside CalculateOutputColumns.
        CalculateSkippedColumns(parserData, skippedColumns)
        CalculateKeptColumns(parserData, keptColumns)
        CalculateCollapsedColumns(parserData, collapsedColumns)
        CalculateIgnoredTags(parserData, ignoredTags)
        Dim rootColumn As ColumnData = Nothing
        CalculateRoot(parserData, rootPath, rootColumn)
        CalculateOutputColumns(parserData, rootColumn)
    End Sub
    Private Shared Sub CalculateRowCount(parserData As ParserMetadata)
        ' Estimates how many data rows this page yields. The parent of the first output column met
        ' in metadata order is taken as the row parent. The RowCount of that parent's children met
        ' after that point is summed, and the total is raised to the largest ValueCount of any
        ' output column. ReadValue grows the array if the estimate falls short, and ReadData trims
        ' unused rows afterwards.
        Dim parent As ColumnData = Nothing
        Dim children As Integer = 0
        ' Reset because the same ParserMetadata is recounted for every page.
        parserData.RowCount = 0
        For Each child In parserData.Metadata.Values
            If (parent IsNot Nothing) AndAlso (parent.ColumnName = child.ParentName) AndAlso (child.RowCount > 0) Then
                parserData.RowCount += child.RowCount
            End If
            If (child.OutputColumnIndex <> 0) Then
                If (parent Is Nothing) Then
                    parent = parserData.Metadata(child.ParentName)
                End If
                If (children < child.ValueCount) Then
                    children = child.ValueCount
                End If
            End If
        Next
        If (parserData.RowCount < children) Then
            parserData.RowCount = children
        End If
    End Sub

    ''' <summary>
    ''' The rules are tried in order and the first one that applies decides: user flags first, then
    ''' known metadata paths, tag names, suffixes and values, and finally whether the column carried
    ''' any value in the last pass.
    ''' </summary>
    Private Shared Function IsOutputColumn(columnData As ColumnData) As Boolean
        With columnData
            ' Determine the output columns ...
            If (.IsSkippedColumn) Then       ' defined by user/site
                Return False
            ElseIf (Not String.IsNullOrEmpty(.ValueParentName)) Then
                ' Its text is written into the value parent's cell, so it gets no column of its
                ' own.
                Return False
            ElseIf (.IsValueParentColumn) Then
                Return True
            End If
            ' Programmatically known columns.
            For Each value In New String() {".feed.entry.category.term", ".feed.title.type", ".feed.subtitle.type"}
                If (String.Equals(.ColumnName, value, StringComparison.OrdinalIgnoreCase)) Then
                    Return False
                End If
            Next
            For Each value In New String() {"rel", "m:type", "m:null"}
                If (String.Equals(.PropertyName, value, StringComparison.OrdinalIgnoreCase)) Then
                    Return False
                End If
            Next
            For Each value In New String() {".link.title", ".link.type", ".title.type", ".content.type", ".rights.type"}
                If (.ColumnName.EndsWith(value, StringComparison.OrdinalIgnoreCase)) Then
                    Return False
                End If
            Next
            For Each value In New String() {".feed.xmlns"}
                If (.ColumnName.StartsWith(value, StringComparison.OrdinalIgnoreCase)) Then
                    Return False
                End If
            Next
            If (.LastValue IsNot Nothing) Then
                For Each value In New String() {"http://schemas."}
                    If (CStr(.LastValue).StartsWith(value, StringComparison.OrdinalIgnoreCase)) Then
                        Return False
                    End If
                Next
            End If
            ' A link href counts only when its last value starts with http.
            If (.ColumnName.EndsWith(".link.href", StringComparison.OrdinalIgnoreCase)) AndAlso (Not (.LastValue.ToString().StartsWith("http", StringComparison.OrdinalIgnoreCase))) Then
                Return False
            End If
            If (.ValueCount > 0) Then        ' Probably an output column
                Return True
            Else                             ' Probably a column with metadata info
                Return False
            End If
        End With
    End Function
#End Region


    ''' <summary>
    ''' The priority is the last value of a configured next-URL column, then the first rel="next"
    ''' href found on this page, then whatever Utilities.GetNextPageUrl returns for the current URL.
    ''' </summary>
    Private Shared Function GetNextUrl(nextLinks As List(Of String), nextUrlColumn As String, metadata As Dictionary(Of String, ColumnData), url As String) As String
        If (Not String.IsNullOrEmpty(nextUrlColumn)) Then
            Return CStr(metadata(nextUrlColumn).LastValue)
        ElseIf (nextLinks.Count > 0) Then
            Return nextLinks(0)
        Else
            Return Utilities.GetNextPageUrl(url)
        End If
    End Function

#Region "ReadData"
    ' ###### READ DATA ######

    Private Shared Sub ReadData(text As String, metadata As Dictionary(Of String, ColumnData), ByRef arr As Object(,), startRow As Integer, nextLinks As IList(Of String), attrColumns As IDictionary(Of String, String))
        ' Streams the XML once, keeping columnData as the column of the current element. An
        ' element start descends into a child path, and an end element climbs back via ParentName.
        ' With arr Nothing it only records paths, counts and last values; with an array it also
        ' writes cells through ReadValue, starting after startRow. For example, <feed><entry><link
        ' href> gives .feed.entry.link.href.
        Dim columnData As ColumnData
        Dim previousColumnData As ColumnData = Nothing
        ' The empty-named entry is the document root and the starting point. It must exist before
        ' anything else so that every ParentName lookup finds a column.
        If (metadata.Count = 0) Then
            columnData = New ColumnData()
            With columnData
                .ColumnName = String.Empty
                .PropertyName = String.Empty
            End With
            metadata.Add(columnData.ColumnName, columnData)
        Else
            ' Counts are per page and restart on every pass, while flags, output indexes, data
            ' types and LastValue carry over.
            For Each cd In metadata.Values
                cd.RowCount = 0
                cd.ValueCount = 0
            Next
            columnData = metadata(String.Empty)
        End If
        ' Progress for rows and columns.
        Dim outputRowIndex As Integer = startRow
        ' Starts at 1 so that the first value of the pass, even one in column 1, opens a new row
        ' in ReadValue.
        Dim outputColIndex As Integer = 1
        ' Progress in columns per row.
        Dim lastColumnData As ColumnData = Nothing
        ' Only the links of the current pass remain.
        nextLinks.Clear()
        Dim stringReader As StringReader = Nothing
        Dim xmlReader As XmlReader = Nothing
        Try
            stringReader = New StringReader(text)
            Dim textReader As New XmlTextReader(stringReader)
            ' With no resolver, external resources referenced by the document are not resolved.
            textReader.XmlResolver = Nothing
            xmlReader = textReader
            Dim value As String = Nothing
            While (xmlReader.Read())
                Select Case xmlReader.NodeType
                    Case XmlNodeType.Element
                        ' The current column becomes the parent of the element being opened.
                        previousColumnData = columnData
                        Dim nodeName As String = xmlReader.Name
                        Dim attrProperty As String = Nothing
                        Dim attrPrefix As String = Nothing
                        Dim columnName As String = previousColumnData.ColumnName + "." + nodeName
                        Dim isEmpty As Boolean = xmlReader.IsEmptyElement
                        Dim isAttribute As Boolean = False
                        Dim attrValue As String = Nothing
                        If (attrColumns.TryGetValue(nodeName, attrValue)) AndAlso (xmlReader.AttributeCount > 0) Then
                            ' The subelement is indexed by the value of the
                            ' given attribute in order to distinguish between ...
                            '
                            '     <field name="SellerReceiver">
                            ' and ...
                            '
                            '     <field name="Seller">
                            '     <field name="Receiver">
                            '
                            ' Otherwise we would end up with fields
                            ' named:
                            '   .BuySell.field.Seller
                            '   .BuySell.field.Receiver
                            ' and one of them would be overwritten (e.g. Seller)
                            ' with the values of the other (i.e Receiver).
                            attrProperty = xmlReader.LocalName
                            attrPrefix = xmlReader.Prefix
                            ' LocalName and Prefix were read above because MoveToAttribute
                            ' repositions the reader on the attribute, after which those
                            ' properties describe the attribute instead.
                            xmlReader.MoveToAttribute(attrValue)
                            value = xmlReader.Value
                            columnName += "." + value
                            isAttribute = True
                        End If
                        ' The first sighting of a path creates its column one level deeper than
                        ' its parent. The parent remembers its first child's name, which later
                        ' counts its rows.
                        If Not metadata.TryGetValue(columnName, columnData) Then
                            ' Add current column
                            columnData = New ColumnData()
                            With columnData
                                .ColumnName = columnName
                                If (isAttribute) Then
                                    .Prefix = attrPrefix
                                    .PropertyName = attrProperty + "." + value
                                Else
                                    .Prefix = xmlReader.Prefix
                                    .PropertyName = xmlReader.LocalName
                                End If
                                .ParentName = previousColumnData.ColumnName
                                .ObjectLevel = (previousColumnData.ObjectLevel + 1)
                            End With
                            metadata.Add(columnName, columnData)
                            If (previousColumnData.FirstChildName Is Nothing) Then
                                previousColumnData.FirstChildName = columnData.PropertyName
                            End If
                        End If
                        If Not String.Equals(previousColumnData.LastChildName, columnData.PropertyName, StringComparison.Ordinal) Then
                            previousColumnData.LastChildName = columnData.PropertyName
                        End If
                        ' Every occurrence of the parent's first child counts one row of the
                        ' parent, and from the second on the parent is marked as an array at its
                        ' own depth. Example: three entries each beginning with an id give
                        ' .feed.entry a RowCount of 3 and an ArrayLevel of 2.
                        If String.Equals(previousColumnData.FirstChildName, columnData.PropertyName, StringComparison.Ordinal) Then
                            previousColumnData.RowCount += 1
                            If (previousColumnData.RowCount > 1) Then
                                previousColumnData.ArrayLevel = previousColumnData.ObjectLevel
                            End If
                        End If
                        ' Process attributes.
                        Dim href As String = Nothing
                        Dim rel As String = Nothing
                        ' Each attribute becomes a child column of the element and its value is
                        ' read like text. The exception is the indexing attribute, which is
                        ' already part of the path.
                        For index = 0 To (xmlReader.AttributeCount - 1)
                            xmlReader.MoveToAttribute(index)
                            Dim attrName As String = xmlReader.Name
                            If Not isAttribute OrElse (Not String.Equals(attrName, attrValue, StringComparison.OrdinalIgnoreCase)) Then
                                Dim columnName2 As String = columnData.ColumnName + "." + xmlReader.Name
                                Dim columnData2 As ColumnData = Nothing
                                If Not metadata.TryGetValue(columnName2, columnData2) Then
                                    columnData2 = New ColumnData()
                                    With columnData2
                                        .ColumnName = columnName2
                                        .PropertyName = xmlReader.Name
                                        .ParentName = columnData.ColumnName
                                        .ObjectLevel = (columnData.ObjectLevel + 1)
                                        .IsAttribute = True
                                    End With
                                    metadata.Add(columnName2, columnData2)
                                End If
                                value = xmlReader.Value
                                ReadValue(metadata, columnData2, lastColumnData, value, arr, outputRowIndex, outputColIndex)
                                ' Record the relation links
                                ' as candidates to the next page.
                                Select Case (attrName.ToUpperInvariant())
                                    Case "HREF"
                                        href = value
                                    Case "REL"
                                        rel = value
                                End Select
                            End If
                        Next
                        ' Both attributes must be on the same element, and their order within it
                        ' does not matter.
                        If (Not String.IsNullOrEmpty(rel)) AndAlso (Not String.IsNullOrEmpty(href)) AndAlso (String.Equals(rel, "next", StringComparison.OrdinalIgnoreCase)) Then
                            nextLinks.Add(href)
                        End If
                        ' isEmpty was captured before the attribute moves, because afterwards the
                        ' reader sits on an attribute.
                        If (isEmpty) Then
                            ' An empty tag has no end element,
                            ' so step back to the parent column here.
                            columnData = metadata(columnData.ParentName)
                        End If
                    Case XmlNodeType.EndElement
                        ' A closing tag climbs back to the parent column.
                        columnData = metadata(columnData.ParentName)
                    ' Attributes are handled inline above. Whitespace, comments and other node
                    ' types not listed here are ignored.
                    Case XmlNodeType.Attribute
                    Case XmlNodeType.Text, XmlNodeType.CDATA
                        value = xmlReader.Value
                        ReadValue(metadata, columnData, lastColumnData, value, arr, outputRowIndex, outputColIndex)
                End Select
            End While
        Finally
            ' Closes the XmlReader when it was created, otherwise only the StringReader.
            If (xmlReader IsNot Nothing) Then
                xmlReader.Close()
                xmlReader = Nothing
            ElseIf (stringReader IsNot Nothing) Then
                stringReader.Close()
                stringReader = Nothing
            End If
        End Try
        ' ... adjust the size the array to the actual size of data processed.
        If Not (arr Is Nothing) AndAlso (outputRowIndex < arr.GetLength(1)) Then
            ' Shrinks the array to the last row actually written. For example, an estimate of 25
            ' rows with 20 written leaves an upper bound of 20. Only the last dimension changes,
            ' as ReDim Preserve requires.
            ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
        End If
    End Sub
    ''' <summary>
    ''' Records one text or attribute value and, when an array is given, places it.
    ''' previousColumnData is ReadData's lastColumnData, and together with outputRowIndex and
    ''' outputColIndex it carries the write cursor between calls.
    ''' </summary>
    Private Shared Sub ReadValue(metadata As Dictionary(Of String, ColumnData), columnData As ColumnData, ByRef previousColumnData As ColumnData, value As String, ByRef arr As Object(,), ByRef outputRowIndex As Integer, ByRef outputColIndex As Integer)
        ' Missing values are always null (i.e. the empty
        ' string means an empty string). So, the last
        ' field combination will be OK for out-of-sequence
        ' missing values. A column that was initially present
        ' will behave as expected.
        ' The server does not send us any information about
        ' how many columns per row are expected.
        If (value = "null") Then
            value = Nothing
        End If
        ' Only real values count toward ValueCount, which drives root choice, IsOutputColumn and
        ' the row estimate.
        If value IsNot Nothing Then
            columnData.ValueCount += 1
            columnData.LastValue = value
        End If
        ' Determine the data output column.
        ' When the column is a nested value of a parent column,
        '  use the parent column instead.
        If (arr IsNot Nothing) Then
            Dim kvp As ColumnData = columnData
            If (Not String.IsNullOrEmpty(columnData.ValueParentName)) Then
                ' Redirects to the value parent set by collapsed columns or ignored tags.
                kvp = metadata(columnData.ValueParentName)
            End If
            With kvp
                ' Columns without an output index are counted above but never written.
                If (.OutputColumnIndex <> 0) Then
                    If (.OutputColumnIndex = outputColIndex) AndAlso (outputColIndex > 1) Then
                        ' If not at the first output column AND
                        ' we are still in the same column as last time
                        ' or nested below the current parent column
                        ' then append to the current value
                        arr(outputColIndex, outputRowIndex) = Concatenate(CStr(arr(outputColIndex, outputRowIndex)), value)
                        Return
                    ElseIf (.OutputColumnIndex <= outputColIndex) Then
                        ' When transitioning to a new column AND
                        ' we reached a value that is positioned in an earlier
                        ' than the current column, start a new row and pad 
                        ' with the previous values until the output column
                        ' is reached, unless there are attributes that point
                        ' to a previous column, in which case there is
                        ' no need to increment the _output_ row index
                        If (previousColumnData Is Nothing) OrElse (Not previousColumnData.IsAttribute) OrElse (columnData.IsAttribute) OrElse (previousColumnData.ParentName <> columnData.ColumnName) Then
                            ' No new row is started when an element's own text follows its
                            ' attributes, as in <link href="x">text</link>: the previous value was
                            ' an attribute whose parent is this very column.
                            outputRowIndex += 1
                            ' Grows by one row when the estimate from CalculateRowCount was short.
                            If (outputRowIndex >= arr.GetLength(1)) Then
                                ReDim Preserve arr(arr.GetLength(0) - 1, outputRowIndex)
                            End If
                            ' Start new row
                            arr(0, outputRowIndex) = outputRowIndex
                            ' Rescue values from when the last column broke the row
                            ' (i.e. the transition from one pivot row to the next)
                            For i = 1 To (.OutputColumnIndex - 1)
                                ' Example with columns title 1, id 2 and href 3: an entry giving
                                ' title then id fills one row, and the next title (1 <= 2) opens a
                                ' new row. If an entry gives only an id after a row that reached
                                ' column 3, the new row copies title from the row above.
                                arr(i, outputRowIndex) = arr(i, outputRowIndex - 1)
                            Next
                        End If
                    End If
                    ' Get value for new output column
                    previousColumnData = columnData
                    ' The cursor moves to this column even for a null value, so a later value in
                    ' an earlier column still starts a new row.
                    outputColIndex = .OutputColumnIndex
                    If (value IsNot Nothing) Then
                        ' The first non-null value fixes the type. Value-parent columns are always
                        ' strings because their cells hold concatenated text.
                        If (.DataType = ColumnDataType.Unknown) Then
                            If (.IsValueParentColumn) Then
                                .DataType = ColumnDataType.StringType
                            Else
                                DetectColumnDataType(value, .DataType)
                            End If
                        End If
                        Select Case (.DataType)
                            Case ColumnDataType.StringType
                                arr(outputColIndex, outputRowIndex) = value
                            Case ColumnDataType.DateTimeType
                                Try
                                    ' A later value that is not a date demotes the whole column to
                                    ' strings from here on, while cells already converted stay
                                    ' DateTime.
                                    arr(outputColIndex, outputRowIndex) = System.Xml.XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind)
                                Catch ex As FormatException
                                    arr(outputColIndex, outputRowIndex) = value
                                    .DataType = ColumnDataType.StringType
                                End Try
                        End Select
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' A column's type stays Unknown until its first non-null value is seen.
    ''' </summary>
    Private Enum ColumnDataType
        Unknown = 0
        StringType
        DateTimeType
    End Enum
    Private Shared Sub DetectColumnDataType(value As String, ByRef dataType As ColumnDataType)
        If dataType <> ColumnDataType.Unknown Then
            Return
        End If
        ' Short values without a colon, such as "1999" or "12", stay strings so that they are not
        ' read as dates.
        If ((value.Length <= 4) AndAlso (value.IndexOfAny(New [Char]() {":"c}) < 0)) Then
            dataType = ColumnDataType.StringType
            Return
        End If
        Try
            ' Dates earlier than DateTime.FromOADate(0) are treated as strings, as are values
            ' XmlConvert cannot parse.
            If (XmlConvert.ToDateTime(value, XmlDateTimeSerializationMode.RoundtripKind) < DateTime.FromOADate(0)) Then
                dataType = ColumnDataType.StringType
            Else
                dataType = ColumnDataType.DateTimeType
            End If
        Catch ex As FormatException
            dataType = ColumnDataType.StringType
        End Try
    End Sub
    ''' <summary>
    ''' Joins the fragments of one cell. Empty parts are dropped, a fragment starting with '.' or
    ''' ',' is glued on directly, and otherwise a single space separates the trimmed parts. For
    ''' example, "Hello" and ", world" give "Hello, world", and "A " and " B" give "A B".
    ''' </summary>
    Private Shared Function Concatenate(value1 As String, value2 As String) As String
        If String.IsNullOrEmpty(value2) Then
            Return value1
        ElseIf String.IsNullOrEmpty(value1) Then
            Return value2
        ElseIf value2.IndexOfAny(New [Char]() {"."c, ","c}) = 0 Then
            Return value1 + value2
        Else
            Return value1.TrimEnd() + " " + value2.Trim()
        End If
    End Function
    ''' <summary>
    ''' One node of the path tree built by ReadData, standing for an element or an attribute. The
    ''' same instance keeps its structure across pages and recounts its values on every pass.
    ''' </summary>
    Private Class ColumnData
        ''' <summary>
        ''' Dotted path from the root and the key in metadata, such as .feed.entry.title.
        ''' </summary>
        Friend ColumnName As String
        ''' <summary>
        ''' The local name for elements, the full name for attributes, or name.value for indexed
        ''' elements.
        ''' </summary>
        Friend PropertyName As String
        Friend ParentName As String
        ''' <summary>
        ''' Target column for this column's text, set by collapsed columns or ignored tags.
        ''' </summary>
        Friend ValueParentName As String
        Friend IsValueParentColumn As Boolean
        Friend IsSkippedColumn As Boolean
        Friend IsKeptColumn As Boolean
        ''' <summary>
        ''' Number of non-null values in the current pass.
        ''' </summary>
        Friend ValueCount As Integer
        Friend LastValue As Object
        ''' <summary>
        ''' PropertyName of the first child ever seen. Its occurrences are the rows counted in
        ''' RowCount.
        ''' </summary>
        Friend FirstChildName As String
        Friend LastChildName As String
        Friend Prefix As String = String.Empty
        Friend IsAttribute As Boolean
        ''' <summary>
        ''' Depth: 0 for the root and 1 for the outermost document element.
        ''' </summary>
        Friend ObjectLevel As Integer
        ''' <summary>
        ''' Set to ObjectLevel once the element repeats. CalculateRoot prefers roots at level 2 or
        ''' deeper.
        ''' </summary>
        Friend ArrayLevel As Integer
        ''' <summary>
        ''' Occurrences of FirstChildName under this column in the current pass.
        ''' </summary>
        Friend RowCount As Integer
        Friend OutputColumnName As String
        ''' <summary>
        ''' 0 means the column is not output; otherwise it is the 1-based column index in arr.
        ''' </summary>
        Friend OutputColumnIndex As Integer 'define output order
        Friend DataType As ColumnDataType = ColumnDataType.Unknown
    End Class

    ''' <summary>
    ''' Per-instance state shared by every ParseText call.
    ''' </summary>
    Private Class ParserMetadata
        Friend Metadata As New Dictionary(Of String, ColumnData)
        ''' <summary>
        ''' When set, GetNextUrl reads the next page from this column's last value.
        ''' </summary>
        Friend NextUrlColumn As String
        Friend ColumnCount As Integer    ' calculated
        Friend RowCount As Integer       ' calculated
        ''' <summary>
        ''' Last array row filled, so that the next page continues after it.
        ''' </summary>
        Friend StartRow As Integer       ' used during reading data
    End Class
#End Region

#Region "GetNextUrl"
    '   PARSING FOR NEXT HREF TAG
    ''' <summary>
    ''' Find the attributes of each tag until a tag contains
    ''' an attribute rel="next" and get the value of the attribute
    ''' href. If no such href is found, a guessed next page url
    ''' is derived from the current url.
    ''' </summary>
    ''' <param name="text">XML document text</param>
    ''' <param name="nextUrl">The current url on input, the next url on output</param>
    Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        ' Stops at the first element carrying rel="next" together with an href. The Finally block
        ' still closes the readers on that early return.
        Dim stringReader As StringReader = Nothing
        Dim xmlReader As XmlReader = Nothing
        Try
            stringReader = New StringReader(text)
            Dim textReader As New XmlTextReader(stringReader)
            textReader.XmlResolver = Nothing
            xmlReader = textReader
            While (xmlReader.Read())
                Select Case xmlReader.NodeType
                    Case XmlNodeType.Element
                        Dim href As String = Nothing
                        Dim rel As String = Nothing
                        For index = 0 To (xmlReader.AttributeCount - 1)
                            xmlReader.MoveToAttribute(index)
                            ' Attribute names are compared case-insensitively, so REL and Href are
                            ' also accepted.
                            Dim attrName As String = xmlReader.Name.ToUpperInvariant()
                            Select Case attrName
                                Case "HREF"
                                    href = xmlReader.Value
                                Case "REL"
                                    rel = xmlReader.Value
                            End Select
                        Next
                        If (Not String.IsNullOrEmpty(rel)) AndAlso (Not String.IsNullOrEmpty(href)) AndAlso (String.Equals(rel, "next", StringComparison.OrdinalIgnoreCase)) Then
                            nextUrl = href
                            Return
                        End If
                    Case XmlNodeType.EndElement
                End Select
            End While
        Finally
            If Not (xmlReader Is Nothing) Then
                xmlReader.Close()
                xmlReader = Nothing
            ElseIf Not (stringReader Is Nothing) Then
                stringReader.Close()
                stringReader = Nothing
            End If
        End Try
        ' If not found, make a wild guess on behalf of the user
        nextUrl = Utilities.GetNextPageUrl(nextUrl)
    End Sub
#End Region


End Class
