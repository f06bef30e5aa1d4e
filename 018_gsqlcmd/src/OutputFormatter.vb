''' <summary>
''' Holds the formatting and execution settings that other code reads, and turns two kinds of
''' "name=value" lists into usable data. SqlParameters is split on semicolons into a
''' case-insensitive dictionary that is built once, on the first read of CommandValues, and then
''' cached. ParseAddedData splits its text on OutputSeparator and runs the pairs through
''' ArrayToCsvConverter to get one header line and one data line. Both parsers pass each value after
''' "=" to CommandLineFunctions.GetExpandedParameterValue with OutputEncoding. SqlParameters and
''' OutputEncoding should therefore be set before CommandValues is first read.
''' </summary>
Friend Class OutputFormatter

  Friend Enum DataFormat
    Auto
    TXT
    CSV
    HTM
  End Enum

  Public Property TraceEnabled As Boolean

  Public Property ConnectionTimeout As Integer = -1
  Public Property CommandTimeout As Integer = -1
  Public Property NoTransaction As Boolean

  Friend Property InputEncoding As System.Text.Encoding
  Friend Property OutputEncoding As System.Text.Encoding
  Public Property SqlParameters As String
  Private _CommandValues As Dictionary(Of String, Object)
  ''' <summary>
  ''' Later changes to SqlParameters do not rebuild the cached dictionary, because it is only parsed
  ''' while _CommandValues is still Nothing.
  ''' </summary>
  Public ReadOnly Property CommandValues As Dictionary(Of String, Object)
    Get
      If _CommandValues Is Nothing Then
        _CommandValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ParseCommandValues(Me.SqlParameters)
      End If
      Return _CommandValues
    End Get
  End Property
  ''' <summary>
  ''' Splits on ';' and drops empty entries, then cuts each entry at its first '='. For example,
  ''' "a=1;b=;c" gives a with the expanded value of "1", while b and c both map to Nothing. A
  ''' repeated name keeps its last value, because the indexer assignment overwrites the earlier one.
  ''' </summary>
  Private Sub ParseCommandValues(ByVal addText As String)
    _CommandValues.Clear()
    If String.IsNullOrEmpty(addText) Then
      Return
    End If

    Dim adddata() As String = addText.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
    Dim p As Integer
    For n As Integer = 0 To adddata.Length - 1
      p = adddata(n).IndexOf("="c)
      If p < 0 Then
        _CommandValues(adddata(n)) = Nothing
      ElseIf p = adddata(n).Length - 1 Then
        _CommandValues(adddata(n).Substring(0, p)) = Nothing
      Else
        ' Only the first '=' is used to split, so the value itself may contain further '='
        ' characters.
        _CommandValues(adddata(n).Substring(0, p)) = CommandLineFunctions.GetExpandedParameterValue(adddata(n).Substring(p + 1), Nothing, OutputEncoding)
      End If
    Next
  End Sub

  Private _InputSeparator As String
  Public Property InputSeparator As String
    Get
      Return _InputSeparator
    End Get
    Set(value As String)
      ' "tab" in any letter case becomes a tab character. Any other value, including Nothing, is
      ' stored unchanged.
      If String.Equals(value, "tab", StringComparison.OrdinalIgnoreCase) Then
        _InputSeparator = ControlChars.Tab
      Else
        _InputSeparator = value
      End If
    End Set
  End Property

  Friend Property OutputFormat As DataFormat = DataFormat.Auto
  Public Property Append As Boolean = False
  Public Property Add As String
  Public Property AddRowNum As Boolean = False
  Public Property DateTimeFormat As String
  Public Property DateFormat As String
  Public Property TimeFormat As String
  ''' <summary>
  ''' A semicolon is used until a caller sets something else, and ParseAddedData splits its input on
  ''' this value.
  ''' </summary>
  Private _OutputSeparator As String = ";"
  Public Property OutputSeparator As String
    Get
      Return _OutputSeparator
    End Get
    Set(value As String)
      If String.Equals(value, "tab", StringComparison.OrdinalIgnoreCase) Then
        _OutputSeparator = ControlChars.Tab
      Else
        _OutputSeparator = value
      End If
    End Set
  End Property

  Public Property QuoteChar As String = """"
  Public Property EscapeChar As String = """"
  Public Property SkipHeaders As Boolean = False

  Public Property NoTemplate As Boolean 
  Public Property Template As String 
  Public Property Title As String 
  Public Property PlaceHolder As String

  ''' <summary>
  ''' Leaves addHeader and addData untouched when addText is empty or when the CSV has no line break
  ''' after its first character, so callers keep whatever they passed in.
  ''' </summary>
  Friend Sub ParseAddedData(ByVal addText As String, ByRef addHeader As String, ByRef addData As String)
    If String.IsNullOrEmpty(addText) Then
      Return
    End If

    ' The split uses OutputSeparator rather than a fixed character, so with a tab separator the
    ' items must be tab-separated. Entries that are empty between separators are dropped.
    Dim addItems() As String = addText.Split(New String() {Me.OutputSeparator}, StringSplitOptions.RemoveEmptyEntries)
    ' Column 0 holds the name and column 1 the expanded value. Column 1 stays Nothing for "name"
    ' and for "name=".
    Dim values(addItems.Length - 1, 1) As Object
    Dim p As Integer
    For n As Integer = 0 To addItems.Length - 1
      p = addItems(n).IndexOf("="c)
      If p < 0 Then
        values(n, 0) = addItems(n)
      ElseIf p = addItems(n).Length - 1 Then
        values(n, 0) = addItems(n).Substring(0, p)
      Else
        values(n, 0) = addItems(n).Substring(0, p)
        values(n, 1) = CommandLineFunctions.GetExpandedParameterValue(addItems(n).Substring(p + 1), Nothing, OutputEncoding)
      End If
    Next

    ' Row numbers are turned off so the header and data lines hold only the added names and
    ' values.
    Dim csv As String = New ArrayToCsvConverter() With {
      .DateTimeFormat = Me.DateTimeFormat,
      .Separator = Me.OutputSeparator,
      .AddRowNumber = False
    }.ConvertTransposedArrayToCsv(values, Nothing)

    ' A line break at index 0 would give an empty header, so this test requires a position above
    ' zero.
    ' The converter ends lines with Environment.NewLine, a lone LF under Mono.
    If csv.IndexOf(Environment.NewLine, StringComparison.Ordinal) > 0 Then
      addHeader = csv.Substring(0, csv.IndexOf(Environment.NewLine, StringComparison.Ordinal))
      ' The line break is skipped, and TrimEnd drops the trailing one.
      addData = csv.Substring(csv.IndexOf(Environment.NewLine, StringComparison.Ordinal) + Environment.NewLine.Length).TrimEnd()
    End If
  End Sub

End Class
