Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Text

''' <summary>
''' Writes arrays of column name and value pairs as CSV, appending them to an output file.
''' </summary>
Friend Class OutputCsvFormatter

   Public Property DateTimeFormat As String

   Private _Separator As String = ";"
   ''' <summary>Gets or sets the output field separator.</summary>
   Public Property Separator As String
      Get
         Return Me._Separator
      End Get
      Set(value As String)
         ' "tab" in any letter case becomes a tab character. Every other value is stored as
         ' given.
         If String.Equals(value, "tab", StringComparison.OrdinalIgnoreCase) Then
            Me._Separator = vbTab
         Else
            Me._Separator = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Gets or sets the quote character. Default value - double quote.
   ''' </summary>
   Public Property QuoteChar As String = """"

   ''' <summary>
   ''' Gets or sets the escape character. Default value - double quote.
   ''' </summary>
   Public Property EscapeChar As String = """"
   ''' <summary>
   ''' Determines if headers output is skipped.
   ''' </summary>
   Public Property NoHeaders As Boolean = False

   ''' <summary>
   ''' Determines if output should add row number column.
   ''' </summary>
   Public Property AddRowNum As Boolean = False

   ''' <summary>
   ''' Determines if output data already includes row numbers.
   ''' </summary>
   Public Property HasRowNumber As Boolean

   ''' <summary>
   ''' Gets or sets additional fields for output, without headers.
   ''' </summary>
   Public Property Add As String

   ''' <summary>
   ''' Gets or sets output parameter to append to the existing file contents.
   ''' </summary>
   Public Property Append As Boolean = False

   Private RequiredColumnList As New System.Collections.Generic.List(Of String)
   Private _RequiredColumns As String
   ''' <summary>
   ''' Gets or sets required column list.
   ''' </summary>
   Public Property RequiredColumns As String
      Get
         Return Me._RequiredColumns
      End Get
      Set(value As String)
         Me._RequiredColumns = value
         RequiredColumnList.Clear()
         If Not String.IsNullOrEmpty(value) Then
            ' The list is split with the Separator in force at assignment time. Set Separator
            ' first, because a later change does not split the list again.
            RequiredColumnList.AddRange(value.Split(New String() {Me.Separator}, StringSplitOptions.RemoveEmptyEntries))
         End If
      End Set
   End Property

   Private Sub ParseAddedData(inputFileName As String, inputEncoding As System.Text.Encoding,
                             ByRef addHeader As String, ByRef addData As String)
      If Not String.IsNullOrEmpty(Add) Then
         ' Each item has the form "name=value", "name=" or "name". The value may be left empty.
         Dim items = Add.Split(New String() {Me.Separator}, StringSplitOptions.RemoveEmptyEntries)
         ' Column 0 holds the header and column 1 the value. Items without a value leave column
         ' 1 as Nothing.
         Dim addValues As Object(,) = New Object(items.Length - 1, 1) {}
         For I = 0 To items.Length - 1
            Dim equalsPos = items(I).IndexOf("="c)
            If equalsPos < 0 Then
               addValues(I, 0) = items(I)
            ElseIf equalsPos = items(I).Length - 1 Then
               addValues(I, 0) = items(I).Substring(0, equalsPos)
            Else
               addValues(I, 0) = items(I).Substring(0, equalsPos)
               ' The value is passed through GetExpandedParameterValue with the input file and
               ' encoding before output.
               addValues(I, 1) = CommandLineFunctions.GetExpandedParameterValue(items(I).Substring(equalsPos + 1),
                                                                                inputFileName, inputEncoding)
            End If
         Next

         Dim additionalData = New ArrayToCsvConverter() With
            {
               .DateTimeFormat = Me.DateTimeFormat,
               .Separator = Me.Separator,
               .QuoteChar = Me.QuoteChar,
               .EscapeChar = Me.EscapeChar,
               .AddRowNumber = False
            }.ConvertTransposedArrayToCsv(addValues, Nothing)
         ' The result is split at its first line break into a header line and a data line, and the
         ' trailing line break is trimmed. If there is none past position 0, both ByRef
         ' outputs keep what they held.
         If additionalData.IndexOf(Environment.NewLine, StringComparison.Ordinal) > 0 Then
            addHeader = additionalData.Substring(0, additionalData.IndexOf(Environment.NewLine, StringComparison.Ordinal))
            addData = additionalData.Substring(additionalData.IndexOf(Environment.NewLine, StringComparison.Ordinal) + Environment.NewLine.Length).TrimEnd()
         End If
      End If
   End Sub

   Private CurrentFileName As String
   Private CurrentOutputColumns As New List(Of String)
   ''' <summary>
   ''' Loads column names from the first line of an existing output file. Any read error is
   ''' swallowed and leaves the list empty or partly filled.
   ''' </summary>
   Private Sub ReadCurrentOutputColumns(fileName As String, fileEncoding As System.Text.Encoding)
      Me.CurrentOutputColumns.Clear()
      Dim reader As StreamReader = Nothing
      Try
         ' Without an encoding, StreamReader uses UTF-8 and detects a byte-order mark.
         If fileEncoding Is Nothing Then
            reader = New StreamReader(fileName)
         Else
            reader = New StreamReader(fileName, fileEncoding)
         End If
         Dim headers As String = reader.ReadLine()
         If Not String.IsNullOrEmpty(headers) Then
            Dim columns = headers.Split(New String() {Me.Separator}, StringSplitOptions.RemoveEmptyEntries)
            ' remove quotes and escape symbols
            For Each column As String In columns
               If Not String.IsNullOrEmpty(Me.QuoteChar) Then
                  ' A column of two characters or fewer keeps its quote characters.
                  If column.Length > 2 AndAlso
                     column.StartsWith(Me.QuoteChar, StringComparison.Ordinal) AndAlso
                     column.EndsWith(Me.QuoteChar, StringComparison.Ordinal) Then
                     column = column.Substring(1, column.Length - 2)
                  End If
                  column = column.Replace(Me.EscapeChar & Me.QuoteChar, Me.QuoteChar)
               End If
               Me.CurrentOutputColumns.Add(column)
            Next
         End If
      Catch ex As Exception
         ' some error, can't read 
      Finally
         If reader IsNot Nothing Then reader.Close()
      End Try
   End Sub

   ''' <summary>
   ''' Outputs the array of key-value pairs to CSV.
   ''' </summary>
   ''' <param name="arr">Two-dimensional array of column names and items.</param>
   ''' <param name="inputFileName">The input file name.</param>
   Public Function PrintCSV(arr As Object(,), inputFileName As String, inputEncoding As System.Text.Encoding,
                            outputFileName As String, outputEncoding As System.Text.Encoding) As Boolean

      ' With no data there is no output, and False is returned.
      If arr Is Nothing OrElse arr.GetLength(1) = 0 Then
         Return False
      End If

      ' if required columns are missing in data, can skip output
      If Me.RequiredColumnList.Count > 0 Then
         ' Column names come from arr(I, 0) and match required names case-insensitively. One
         ' missing required column suppresses the whole output.
         Dim presentColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
         For I As Integer = 0 To arr.GetLength(0) - 1
            presentColumns.Add(CStr(arr(I, 0)))
         Next
         For Each requiredColumn As String In Me.RequiredColumnList
            If Not presentColumns.Contains(requiredColumn) Then
               Return False
            End If
         Next
      End If

      Dim arrayToCsv As New ArrayToCsvConverter With
        {
           .DateTimeFormat = Me.DateTimeFormat,
           .Separator = Me.Separator,
           .QuoteChar = Me.QuoteChar,
           .EscapeChar = Me.EscapeChar,
           .AddRowNumber = Me.AddRowNum,
           .HasRowNumber = Me.HasRowNumber
        }
      Me.ParseAddedData(inputFileName, inputEncoding, arrayToCsv.AddHeader, arrayToCsv.AddData)

      ' skip headers output if the file already exists and has data
      Dim fileHasData As Boolean = File.Exists(outputFileName) AndAlso New FileInfo(outputFileName).Length > 0
      ' Headers are left out when NoHeaders is set, or when appending to a file that is not
      ' empty.
      arrayToCsv.SkipHeaderOutput = Me.NoHeaders OrElse (Me.Append AndAlso fileHasData)

      ' The known columns are reset for an empty or missing file. For a non-empty file they are
      ' re-read only when its name differs, case-insensitively, from CurrentFileName.
      If Not fileHasData Then
         CurrentOutputColumns.Clear()
      ElseIf Not String.Equals(outputFileName, CurrentFileName, StringComparison.OrdinalIgnoreCase) Then
         ' When WebDataDebug.DebugWebDataClient.Enabled is set, the existing header is ignored
         ' and the known columns are cleared.
         If WebDataDebug.DebugWebDataClient.Enabled Then
            CurrentOutputColumns.Clear()
         Else
            ReadCurrentOutputColumns(outputFileName, outputEncoding)
         End If
      End If

      Dim csv As String = arrayToCsv.ConvertTransposedArrayToCsv(arr, CurrentOutputColumns)
      ' Output always goes through AppendAllText. True means data was converted and written.
      CommandLine.AppendAllText(outputFileName, csv, outputEncoding)
      Return True
   End Function

End Class
