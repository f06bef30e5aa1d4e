' Data provider for quarterly and annual balance sheet, cash flow and income statement pages of a
' financial website. keys(0) is the symbol, keys(1) the report name and the optional keys(2) a
' column from 1 to 6. GetDataKey names the cache file and GetDataUrl builds the page address, both
' through GetReportType. GetDataFromFile reads the downloaded HTML, and ParseText scans its table
' rows into values keyed by row label, with FormatValue converting each cell. Results are 0 for
' success, -10 to ask for a fresh download, and -1 for failure, sometimes with the static flag
' set.
Imports System.Collections.Generic
Imports System.Text
Imports System.Globalization

Public Class YahooFinanceFinancials
    Implements IDataProvider3

    ''' <summary>
    ''' A separate set from the one in ProviderHelper, used only by GetDataFromFile.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#Region " IDataProvider3 Members "

    ''' <summary>
    ''' Matches case-insensitively after ToUpperInvariant, so "cashflow" maps to "cf_q". Names
    ''' without a suffix mean quarterly reports. Unknown names give Nothing, which all three public
    ''' methods treat as failure.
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

    Public Sub Initialize(settings As System.Collections.Generic.IDictionary(Of String, Object)) Implements IDataProvider2.Initialize

    End Sub

    Public Sub GetSynonyms(synonyms As System.Collections.Generic.IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms

    End Sub

    ''' <summary>
    ''' Example: ("ABC", "IS_A") gives "ABC-is_a.htm". The column in keys(2) is not part of the
    ''' name, so every column of a report shares one cached file.
    ''' </summary>
    Public Function GetDataKey(keys As System.Collections.Generic.IList(Of String)) As String Implements IDataProvider.GetDataKey
        If keys Is Nothing OrElse keys.Count < 2 OrElse keys.Count > 3 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing

        Dim reportType As String = GetReportType(keys(1))

        If String.IsNullOrEmpty(reportType) Then Return Nothing

        Return keys(0) & "-" & reportType & ".htm"
    End Function

    Public Function GetDataUrl(keys As System.Collections.Generic.IList(Of String)) As String Implements IDataProvider.GetDataUrl
        ' Uses the same key checks as GetDataKey, so the key and the URL are either both produced
        ' or both Nothing.
        If keys Is Nothing OrElse keys.Count < 2 OrElse keys.Count > 3 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing

        Dim format As String
        Select Case GetReportType(keys(1))
            Case "bs_q"
                format = "http://finance.yahoo.com/q/bs?s={0}"
            Case "bs_a"
                format = "http://finance.yahoo.com/q/bs?s={0}+Balance+Sheet&annual"
            Case "cf_q"
                format = "http://finance.yahoo.com/q/cf?s={0}"
            Case "cf_a"
                format = "http://finance.yahoo.com/q/cf?s={0}+Cash+Flow&annual"
            Case "is_q"
                format = "http://finance.yahoo.com/q/is?s={0}"
            Case "is_a"
                format = "http://finance.yahoo.com/q/is?s={0}+Income+Statement&annual"
            Case Else
                Return Nothing
        End Select

        Return String.Format(CultureInfo.InvariantCulture, format, keys(0))
    End Function

    Public Function GetDataFromFile(keys As System.Collections.Generic.IList(Of String), values As System.Collections.Generic.IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider.GetDataFromFile
        If keys Is Nothing OrElse keys.Count < 2 OrElse keys.Count > 3 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return -1

        Try
            Dim data As String = GetFileText(fileName)
            If String.IsNullOrEmpty(data) Then
                Return -10
            End If

            ' This phrase is checked whatever the report type. When it is found, nothing is parsed
            ' and the request is marked static.
            If data.IndexOf("There is no Balance Sheet data available", StringComparison.Ordinal) > 0 Then
                values("rtd_StaticValues") = 1
                Return -1
            End If

            If String.IsNullOrEmpty(GetReportType(keys(1))) Then
                values("rtd_StaticValues") = 1
                Return -1
            End If

            Dim column As Integer
            ' Column 1 is the first data column after the row label.
            If keys.Count < 3 Then
                column = 1
            Else
                If (Not Integer.TryParse(keys(2), NumberStyles.Integer, CultureInfo.InvariantCulture, column)) OrElse (column < 1 OrElse column > 6) Then
                    values("rtd_StaticValues") = 1
                    Return -1
                End If
            End If

            ' Results are added to the caller's dictionary, so any entries already there count
            ' toward the size check below.
            ParseText(data, column, values)

            If values.Count > 0 Then
                values("Symbol") = keys(0)
            End If

            ' Fewer than five values, Symbol included, counts as a bad download. The first time,
            ' the file is deleted and -10 asks for a new download; a repeat is marked static.
            If values.Count < 5 Then
                If Not DeletedDataFiles.Contains(fileName) Then
                    Try
                        ' The name is recorded before Delete, so it is marked even if the deletion
                        ' throws.
                        DeletedDataFiles.Add(fileName)
                        System.IO.File.Delete(fileName)
                    Catch ex As Exception

                    End Try
                    Return -10
                Else
                    values("rtd_StaticValues") = 1
                    Return -1
                End If
            Else
                DeletedDataFiles.Remove(fileName)
                Return 0
            End If
        Catch ex As System.IO.FileNotFoundException

        Catch ex As System.IO.DirectoryNotFoundException

        Catch ex As UriFormatException

        Catch ex As InvalidOperationException

        Catch ex As NotSupportedException

        End Try

        ' Reached only after one of the caught exceptions. It returns -1 without setting the
        ' static flag.
        Return -1
    End Function

#End Region


    ''' <summary>
    ''' Three attempts, pausing 100 ms after any IOException, including a missing file. Other
    ''' exceptions propagate to the handlers in GetDataFromFile.
    ''' </summary>
    Private Shared Function GetFileText(fileName As String) As String
        For n As Integer = 0 To 2
            Try
                Return System.IO.File.ReadAllText(fileName)
            Catch ex As System.IO.IOException
                System.Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' A tag scanner rather than an HTML parser: it jumps from each "&lt;" to the next "&gt;" and
    ''' classifies tags by their first four lowercased characters. At each row end with more than
    ''' two cells, cell 0 is the label and cell(column) the value. When cell 0 is blank, cell 1 is
    ''' the label and the value shifts right by one. Example: cells ["Total Assets", "1,234",
    ''' "1,100"] with column 1 store 1234. A repeated label overwrites the earlier entry.
    ''' </summary>
    Private Shared Sub ParseText(text As String, column As Integer, values As System.Collections.Generic.IDictionary(Of String, Object))
        Dim buf As New StringBuilder()
        Dim aRow As New List(Of String)()
        Dim startField As Boolean = False
        Dim span As Integer = 0
        Dim index As Integer = text.IndexOf("<"c)
        Dim currentOffset As Integer = index - 1
        While index >= 0
            ' Text between the previous ">" and this "<" is added only inside a cell, so the
            ' pieces around nested tags within a cell are joined together.
            If startField AndAlso index > currentOffset + 1 Then
                buf.Append(Trim(text.Substring(currentOffset + 1, index - currentOffset - 1)))
            End If
            ' Math.Min keeps Substring in range when fewer than four characters remain.
            Dim tag As String = text.Substring(index, Math.Min(4, text.Length - index)).ToLowerInvariant()
            Select Case tag
                Case "<td ", "<td>", "<th ", "<th>"
                    buf.Clear()
                    startField = True
                Case "<tr ", "<tr>"
                    span += 1
                    aRow.Clear()
                    startField = False
                Case "</td", "</th"
                    aRow.Add(buf.ToString())
                    startField = False
                Case "</tr"
                    ' Rows with two or fewer cells, such as headings, are skipped.
                    If aRow.Count > 2 Then
                        Dim key As String = FormatName(aRow(0))
                        If Not String.IsNullOrEmpty(key) Then
                            If column < aRow.Count Then
                                values(key) = FormatValue(aRow(column))
                            End If
                        Else
                            key = FormatName(aRow(1))
                            If Not String.IsNullOrEmpty(key) Then
                                If column < aRow.Count - 1 Then
                                    values(key) = FormatValue(aRow(column + 1))
                                End If
                            End If
                        End If
                    End If
                    aRow.Clear()
                    startField = False
                Case "<tab"
                    span = 0
            End Select
            currentOffset = text.IndexOf(">"c, index + 1)
            ' Text after the last complete tag is ignored.
            If currentOffset < 0 Then Exit While
            index = text.IndexOf("<"c, currentOffset + 1)
        End While
    End Sub

    Private Shared Function FormatName(s As String) As String
        ' Decodes only &nbsp; and &amp;, and collapses double spaces in a single pass, so four
        ' spaces become two.
        s = s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("  ", " ").Trim()
        Return s
    End Function

    Private Shared Function FormatValue(s As String) As Object
        s = s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("  ", " ").Trim()
        ' Accounting negatives such as "(1,234)" become "-1,234". The length check leaves "()"
        ' alone.
        If s.Length > 2 AndAlso s.StartsWith("(", StringComparison.Ordinal) AndAlso s.EndsWith(")", StringComparison.Ordinal) Then
            s = "-" & s.Substring(1, s.Length - 2)
        End If
        Dim n As Integer
        ' AllowThousands permits no sign or whitespace, so "1,234" returns Integer 1234, while
        ' "-1,234" falls through to the Double parse and returns -1234.0.
        If Integer.TryParse(s, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, n) Then
            Return n
        End If
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
            Return d
        End If
        Dim dt As DateTime
        ' Matches abbreviated-month dates in the form "MMM d, yyyy".
        If DateTime.TryParseExact(s, "MMM d, yyyy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
            Return dt
        End If
        ' "3.5%" gives 0.035.
        If s.EndsWith("%", StringComparison.Ordinal) AndAlso Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
            Return (d / 100)
        End If
        If String.Equals(s, "N/A", StringComparison.Ordinal) Then
            Return Nothing
        End If
        If String.Equals(s, "-", StringComparison.Ordinal) Then
            ' Here a dash means zero, while ProviderHelper's parsers map "-" to Nothing.
            Return 0
        End If
        Return s
    End Function
End Class
