' Reads a saved Google Finance financials HTML page and fills the caller's dictionary with one
' period column of one statement, keyed by row label. GetDataKey and GetDataUrl both depend only
' on the symbol in keys(0), so every report type for a symbol shares one page and one file name;
' GetDataFromFile does the parsing. A tag scanner splits the text into tables, rows and cells,
' FindRowList picks the table whose header shape fits the report type, and FormatValue turns cell
' text into numbers, dates or strings. The shared DeletedDataFiles set carries state between calls
' so a file that parses short is deleted once and then reported as failed.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Class GoogleFinanceFinancials
  Implements IDataProvider2

  ''' <summary>
  ''' After a parse of enough rows, each label found here also gets its value copied under the
  ''' mapped name; the original label stays in the dictionary.
  ''' </summary>
  Private Shared ColumnSynonyms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Cost of Revenue, Total", "Cost of Revenue"},
        {"Research & Development", "Research Development"},
        {"Total Operating Expense", "Total Operating Expenses"},
        {"Operating Income", "Operating Income or Loss"},
        {"Net Income Before Extra. Items", "Net Income From Continuing Ops"},
        {"Total Equity", "Total Stockholder Equity"},
        {"Net Income/Starting Line", "Net Income"},
        {"Depreciation/Depletion", "Depreciation"},
        {"Cash from Operating Activities", "Total Cash Flow From Operating Activities"},
        {"Cash from Investing Activities", "Total Cash Flows From Investing Activities"},
        {"Cash from Financing Activities", "Total Cash Flows From Financing Activities"},
        {"Net Change in Cash", "Change In Cash and Cash Equivalents"}
  }

  ''' <summary>
  ''' Matching is case-insensitive because the name is upper-cased first; an unknown name gives
  ''' Nothing, which every caller treats as invalid keys.
  ''' </summary>
  Private Shared Function GetReportType(name As String) As String
    Select Case name.ToUpperInvariant()
      Case "BALANCESHEET", "BS", "BS_Q"
        Return "bs_q"
      Case "BALANCESHEETANNUAL", "BS_A"
        Return "bs_a"
      Case "CASHFLOW", "CF", "CF_Q"
        Return "cf_q"
      Case "CASHFLOWANNUAL", "CF_A"
        Return "cf_a"
      Case "INCOMESTATEMENT", "IS", "IS_Q"
        Return "is_q"
      Case "INCOMESTATEMENTANNUAL", "IS_A"
        Return "is_a"
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Settings are ignored; the provider keeps no per-instance state.
  ''' </summary>
  Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider2.Initialize
  End Sub

  ''' <summary>
  ''' Needs two or three keys with a known report name in keys(1); for example {"MSFT","IS_A","2"}
  ''' gives "MSFT.htm", the same file as for "BS" or "CF".
  ''' </summary>
  Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
    If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
      Return Nothing
    End If

    If keys.Count <= 1 OrElse keys.Count > 3 Then
      Return Nothing
    End If

    If String.IsNullOrEmpty(GetReportType(keys(1))) Then
      Return Nothing
    End If

    Return keys(0) & ".htm"
  End Function

  ''' <summary>
  ''' Only keys(0) is checked and inserted as given, without URL encoding; report type and column
  ''' play no part in the address.
  ''' </summary>
  Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
    If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
      Return Nothing
    End If

    Const AddressFormat As String = "https://www.google.com/finance?q={0}&fstype=ii"
    Return String.Format(CultureInfo.InvariantCulture, AddressFormat, keys(0))
  End Function

  ''' <summary>
  ''' Shared by all instances and compared case-insensitively, so two spellings of one path count as
  ''' the same file.
  ''' </summary>
  Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Returns 0 on success, -10 when the file text is empty or a first short parse deleted it, and
  ''' -1 otherwise; most data failures also set rtd_StaticValues to 1.
  ''' </summary>
  Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider.GetDataFromFile
    If keys Is Nothing OrElse keys.Count = 0 Then
      Return -1
    End If

    If values Is Nothing Then
      Return -1
    End If

    If String.IsNullOrEmpty(fileName) Then
      Return -1
    End If

    ' A wrong key count returns 0 and leaves values untouched.
    If keys.Count <= 1 OrElse keys.Count > 3 Then
      Return 0
    End If

    ' Only the exception types listed at the end become -1; any other exception reaches the
    ' caller.
    Try
      Dim text As String = GetFileText(fileName)
      If String.IsNullOrEmpty(text) Then
        Return -10
      End If

      ' The phrase must start after the first character of the text to count.
      If text.IndexOf("There is no Balance Sheet data available", StringComparison.Ordinal) > 0 Then
        values("rtd_StaticValues") = 1
        Return -1
      End If

      Dim reportType As String = GoogleFinanceFinancials.GetReportType(keys(1))
      If String.IsNullOrEmpty(reportType) Then
        values("rtd_StaticValues") = 1
        Return -1
      End If

      Dim column As Integer
      ' Cell 0 of each row holds the label, so column 1 is the first period; keys(2) = "3" reads
      ' the fourth cell of each row.
      If keys.Count < 3 Then
        column = 1
      Else
        If Not Integer.TryParse(keys(2), NumberStyles.Integer, CultureInfo.InvariantCulture, column) OrElse column < 1 OrElse column > 6 Then
          values("rtd_StaticValues") = 1
          Return -1
        End If
      End If

      ParseText(text, reportType, column, values)
      ' The count below includes Symbol and any entries the caller already had in the dictionary,
      ' not only parsed rows.
      If values.Count > 0 Then
        values("Symbol") = keys(0)
      End If

      ' The first short result for a file deletes it and returns -10. A second short result for
      ' the same name gives up.
      If values.Count < 5 Then
        ' The name is recorded before the delete, and delete errors are swallowed, so a failed
        ' delete still uses up the one retry.
        If Not DeletedDataFiles.Contains(fileName) Then
          Try
            DeletedDataFiles.Add(fileName)
            File.Delete(fileName)
          Catch ex As Exception
          End Try

          Return -10
        End If

        values("rtd_StaticValues") = 1
        Return -1
      Else
        ' A full parse forgets the name, so a later short result for the same file gets another
        ' delete.
        DeletedDataFiles.Remove(fileName)
      End If

      For Each key As String In GoogleFinanceFinancials.ColumnSynonyms.Keys
        If values.ContainsKey(key) Then
          values(GoogleFinanceFinancials.ColumnSynonyms(key)) = values(key)
        End If
      Next

      Dim value As Object = Nothing
      ' The first table row is stored under its label cell, so its value is that column's period
      ' header; it is still a string only if FormatValue could not turn it into a number or date.
      If values.TryGetValue("In Millions of USD (except for per share items)", value) AndAlso TypeOf (value) Is String Then
        Dim keyValue As String = CStr(value)
        If keyValue.StartsWith("As of ", StringComparison.Ordinal) Then
          values("Period Ending") = FormatValue(keyValue.Substring("As of ".Length))
        ElseIf keyValue.IndexOf("weeks ending", StringComparison.Ordinal) > 0 Then
          ' The cut is a fixed 16 characters, which fits any two-digit week count such as "13
          ' weeks ending " or "52 weeks ending ".
          values("Period Ending") = FormatValue(keyValue.Substring("13 weeks ending ".Length))
        End If
      End If

      Return 0
    Catch ex As FileNotFoundException
    Catch ex As DirectoryNotFoundException
    Catch ex As UriFormatException
    Catch ex As InvalidOperationException
    Catch ex As NotSupportedException
    End Try

    Return -1
  End Function

  ''' <summary>
  ''' Tries the read up to three times with a 100 ms pause after each IOException; a missing file or
  ''' directory is also an IOException, so it ends here as Nothing rather than reaching the caller's
  ''' catch blocks.
  ''' </summary>
  Private Shared Function GetFileText(fileName As String) As String
    Const MaxRetries As Integer = 2
    For i As Integer = 0 To MaxRetries
      Try
        Return File.ReadAllText(fileName)
      Catch ex As IOException
        Threading.Thread.Sleep(100)
      End Try
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' Rows too short for the requested column are skipped; a repeated label keeps the value from its
  ''' last row.
  ''' </summary>
  Private Shared Sub ParseText(text As String, reportType As String, column As Integer, values As IDictionary(Of String, Object))
    Dim tableList As New List(Of List(Of List(Of String)))()
    ParseText(text, tableList)

    Dim rowList As List(Of List(Of String)) = GoogleFinanceFinancials.FindRowList(reportType, tableList)
    If rowList Is Nothing Then
      Return
    End If

    For Each cellList As List(Of String) In rowList
      If column < cellList.Count Then
        values(cellList(0)) = FormatValue(cellList(column))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns the first table in document order with at least 18 rows whose header fits; quarterly
  ''' forms want six-cell headers (label plus five periods) or non-year headers, while the annual
  ''' balance sheet test also holds for a six-cell header.
  ''' </summary>
  Private Shared Function FindRowList(reportType As String, tableList As List(Of List(Of List(Of String)))) As List(Of List(Of String))
    Select Case reportType
      Case "bs_q"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count = 6 AndAlso rowList(0)(2).StartsWith("As of", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next

      Case "bs_a"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count > 2 AndAlso rowList(0)(2).StartsWith("As of", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next

      Case "cf_q"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count >= 5 AndAlso Not IsYearData(rowList) AndAlso rowList(1).Count >= 5 AndAlso rowList(1)(0).StartsWith("Net Income", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next

      Case "cf_a"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count > 2 AndAlso IsYearData(rowList) AndAlso rowList(1).Count > 2 AndAlso rowList(1)(0).StartsWith("Net Income", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next

      Case "is_q"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count = 6 AndAlso Not IsYearData(rowList) AndAlso rowList(1).Count = 6 AndAlso rowList(1)(0).StartsWith("Revenue", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next

      Case "is_a"
        For Each rowList As List(Of List(Of String)) In tableList
          If rowList.Count >= 18 AndAlso rowList(0).Count > 2 AndAlso IsYearData(rowList) AndAlso rowList(1).Count > 2 AndAlso rowList(1)(0).StartsWith("Revenue", StringComparison.Ordinal) Then
            Return rowList
          End If
        Next
      Case Else
        Return Nothing
    End Select

    Return Nothing
  End Function

  ''' <summary>
  ''' AndAlso binds tighter than OrElse, so this is true when the first two period headers both
  ''' start with "52 weeks" or both start with "12 months".
  ''' </summary>
  Private Shared Function IsYearData(rowList As List(Of List(Of String))) As Boolean
    If rowList(0).Count < 3 Then Return False
    Return rowList(0)(1).StartsWith("52 weeks", StringComparison.Ordinal) AndAlso rowList(0)(2).StartsWith("52 weeks", StringComparison.Ordinal) OrElse rowList(0)(1).StartsWith("12 months", StringComparison.Ordinal) AndAlso rowList(0)(2).StartsWith("12 months", StringComparison.Ordinal)
  End Function

  ''' <summary>
  ''' Text between tags is added only while a td or th cell is open, and pieces from nested tags are
  ''' trimmed and joined with no space between them.
  ''' </summary>
  Private Shared Sub ParseText(text As String, tableList As List(Of List(Of List(Of String))))
    Dim cellValue As New StringBuilder()
    Dim cellList As New List(Of String)()
    Dim cellStarted As Boolean = False
    Dim tableRowIndex As Integer = 0

    Dim index As Integer = text.IndexOf("<"c)
    ' Starting one before the first "<" means no text before it is read.
    Dim lastGreaterThan As Integer = index - 1
    Do While index >= 0
      If cellStarted AndAlso index > lastGreaterThan + 1 Then
        cellValue.Append(Trim(text.Substring(lastGreaterThan + 1, index - lastGreaterThan - 1)))
      End If

      ' Tags are matched on their first four characters, so "<tab" catches table but not tbody,
      ' and "<thead" matches nothing.
      Dim tagName As String = text.Substring(index, Math.Min(4, text.Length - index)).ToLowerInvariant()
      Select Case tagName
        Case "<td ", "<td>", "<th ", "<th>"
          cellValue.Clear()
          cellStarted = True
        Case "<tr ", "<tr>"
          tableRowIndex += 1
          ' A new row drops any cells collected outside a row.
          cellList.Clear()
          cellStarted = False
        Case "</td", "</th"
          cellList.Add(cellValue.ToString())
          cellStarted = False
        Case "</tr"
          Dim rowList As New List(Of String)()
          ' Rows go into the most recently opened table, so a closing tr needs an earlier table
          ' tag.
          tableList(tableList.Count - 1).Add(rowList)

          For Each cellText As String In cellList
            rowList.Add(FormatName(cellText))
          Next

          cellList.Clear()
          cellStarted = False
        Case "<tab"
          tableList.Add(New List(Of List(Of String))())
          tableRowIndex = 0
      End Select

      ' The scan ends as soon as a tag has no closing ">" or no further "<" follows it.
      lastGreaterThan = text.IndexOf(">"c, index + 1)
      If lastGreaterThan < 0 Then Exit Do
      index = text.IndexOf("<"c, lastGreaterThan + 1)
    Loop
  End Sub

  ''' <summary>
  ''' Decodes the entities that appear in labels, so "Research &amp;amp; Development" becomes the
  ''' ColumnSynonyms key "Research &amp; Development"; each double space is halved in one pass, so
  ''' longer runs may not shrink to a single space.
  ''' </summary>
  Private Shared Function FormatName(s As String) As String
    s = s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("&#39;", "'").Replace("  ", " ").Trim()
    Return s
  End Function

  Private Shared Function FormatValue(s As String) As Object
    s = s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("  ", " ").Trim()
    ' Accounting negatives become signed text: "(1,234)" turns into "-1,234"; the length check
    ' leaves "()" unchanged.
    If s.Length > 2 AndAlso s.StartsWith("(", StringComparison.Ordinal) AndAlso s.EndsWith(")", StringComparison.Ordinal) Then
      s = "-" + s.Substring(1, s.Length - 2)
    End If

    Dim intValue As Integer
    Dim doubleValue As Double
    Dim dateValue As DateTime
    ' AllowThousands allows no sign, so "-1,234" falls through to the Double parse and returns
    ' -1234.0; values outside the Integer range also come back as Double.
    If Integer.TryParse(s, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, intValue) Then
      Return intValue
    ElseIf Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, doubleValue) Then
      Return doubleValue
    ElseIf s.EndsWith("%", StringComparison.Ordinal) AndAlso Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, doubleValue) Then
      Return doubleValue / 100
    ElseIf String.Equals(s, "N/A", StringComparison.Ordinal) Then
      Return Nothing
    ElseIf String.Equals(s, "-", StringComparison.Ordinal) Then
      ' A lone dash counts as zero and returns an Integer.
      Return 0
    ElseIf DateTime.TryParseExact(s, New String() {"yyyy-MM-dd", "MMM d, yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
      Return dateValue
    Else
      Return s
    End If
  End Function

End Class
