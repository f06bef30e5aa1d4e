Imports System.IO
Imports System.Text
Imports System.Globalization

''' <summary>
''' Static helpers that write SQL Server format files, text-driver schema files and import scripts
''' from a delimited text file.
''' </summary>
Public NotInheritable Class CsvToFmt
  Private Sub New()
  End Sub


#Region "method MakeFmt"
  ''' <summary>
  ''' Make a bulk 9.0 format file from CSV text file
  ''' </summary>
  ''' <param name="srcFileName">Source file to parse CSV data from</param>
  ''' <param name="outFileName">Output file name to write BULK 9.0 format file to</param>
  ''' <param name="inputSeparator">Specifies the field separator to use, or nothing to auto detect</param>
  ''' <param name="inputEncoding">Specifies the encoding to use when reading the input file and/or parsing values</param>
  ''' <param name="outputEncoding">Specifies the encoding to use when writing output to a file</param>
  ''' <remarks>
  ''' MS SQL Bulk format files are created in the following format
  ''' <pre>
  ''' 9.0
  ''' 25
  ''' 1  SQLCHAR   0  30    "\"" ID            Latin1_General_CI_AS
  ''' 2  SQLCHAR   0  255   "\"" FIELD2        Latin1_General_CI_AS
  ''' 3  SQLCHAR   0  255   "\"" FIELD3        Latin1_General_CI_AS
  ''' 4  SQLCHAR   0  255   "\",\r\n"           ""                       Latin1_General_CI_AS
  ''' </pre>
  ''' </remarks>
  Friend Shared Sub MakeFmt(ByVal srcFileName As String, ByVal outFileName As String, _
      ByVal inputSeparator As String, _
      ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding)
    If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")

    ' Case-insensitive keys, so the parser finds "InputSeparator" however it spells the key.
    Dim options As Dictionary(Of String, Object) = _
      New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    options("InputSeparator") = inputSeparator
    Dim parser As New ParserCsv(options)
    Dim fieldNames As String = Nothing
    Dim inData As String = CommandLine.ReadAllText(srcFileName, inputEncoding)
    Dim fileData(,) As Object = New Object(0, 0) {}
    ' Values keep their surrounding quotes so the loop below can tell quoted columns from unquoted
    ' ones.
    parser.Unquote = False
    parser.ParseText(inData, fileData, fieldNames)

    ' Columns before index k are left out of the format file.
    Dim k As Integer = If(ParserCsv.HasRowNum(inData), 0, 1) ' Start of actual data ignoring rownum and colname

    ' Loop through second row to determine which columns have
    ' quoted string literals and which do not
    Dim qc(fileData.GetLength(0) - 1) As Boolean
    ' fileData is indexed (column, row). Row 0 holds the field names, and the rest are data rows.
    For c As Integer = k To fileData.GetLength(0) - 1
      ' With no data rows the inner loop never runs, so every column stays marked as quoted.
      qc(c) = True ' Assume true and look for any column values that are not
      If fileData(c, 0) IsNot Nothing AndAlso TypeOf fileData(c, 0) Is String AndAlso CStr(fileData(c, 0)).Length > 1 AndAlso _
          CStr(fileData(c, 0)).StartsWith("""", StringComparison.Ordinal) AndAlso _
          CStr(fileData(c, 0)).EndsWith("""", StringComparison.Ordinal) Then
        ' The header name loses its quotes here because it is written into the format file as the
        ' column name.
        fileData(c, 0) = CStr(fileData(c, 0)).Substring(1, CStr(fileData(c, 0)).Length - 2)
      End If
      For i As Integer = 1 To fileData.GetLength(1) - 1
        If fileData(c, i) Is Nothing OrElse Not TypeOf fileData(c, i) Is String OrElse _
            Not CStr(fileData(c, i)).StartsWith("""", StringComparison.Ordinal) OrElse _
            Not CStr(fileData(c, i)).EndsWith("""", StringComparison.Ordinal) Then
          ' must not be quoted or is something other than string (Nothing, numeric, date, etc)
          qc(c) = False
          Exit For ' we know enough
        End If
      Next
    Next

    ' Determine field terminators and string delimiter
    Dim rowSeparator As String = ParserCsv.GetLineSeparator(inData)
    Dim colSeparator As String = If(String.IsNullOrEmpty(inputSeparator), ParserCsv.GetColumnSeparator(inData), inputSeparator)
    Dim strDelim As String = CStr(ParserCsv.GetStringDelimiter(inData, colSeparator))

    Dim output As New StringBuilder
    output.AppendLine("9.0") ' FileFormatVersion

    ' Build terminators
    Dim term As String = """" & colSeparator & """"
    ' Worked example for separator "," and delimiter a double quote: term ",", lastTerm \",",
    ' bothTerm \",\" and firstTerm ",\". The backslash escapes the delimiter inside the quoted
    ' terminator.
    Dim lastTerm As String = """\" & strDelim & colSeparator & """"
    Dim bothTerm As String = """\" & strDelim & colSeparator & "\" & strDelim & """"
    Dim firstTerm As String = """" & colSeparator & "\" & strDelim & """"

    Dim ordinal As Integer = 1, colNum As Integer = 1
    ' If the first column is quoted, an extra zero-length field mapped to server column 0 takes
    ' the opening quote. That is why the field count is one higher.
    If qc(k) Then
      Dim t As String = """\" & strDelim & """"
      ' Field count is the number of columns from k plus the FIRST_QUOTE field.
      output.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0}", fileData.GetLength(0) - k + 1)) ' Number of Fields
      output.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  0    {2,-8}     {3,-2}  {1,-30} """"", _
        ordinal, """FIRST_QUOTE""", t, 0)) ' starting with double quote
      ordinal += 1
    Else
      output.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0}", fileData.GetLength(0) - k)) ' Number of Fields
    End If

    ' row is a column index. Each terminator depends on this column's quoting, which gives the
    ' closing quote, and the next column's, which gives the opening quote. The last column is
    ' written after the loop.
    For row As Integer = k To fileData.GetLength(0) - 2
      Dim t As String
      If qc(row) AndAlso qc(row + 1) Then
        t = bothTerm
      ElseIf qc(row) Then
        t = lastTerm
      ElseIf qc(row + 1) Then
        t = firstTerm
      Else
        t = term
      End If
      ' Ordinal counts host fields including FIRST_QUOTE. colNum counts server columns without it,
      ' so the extra field does not shift the mapping.
      output.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"", _
        ordinal, """" & CStr(fileData(row, 0)) & """", t, colNum))
      ordinal += 1
      colNum += 1
    Next

    ' Optional quote and line terminator
    Dim lineTerm As String = """" & If(qc(fileData.GetLength(0) - 1), "\""", "") & _
      If(rowSeparator = vbCr, "\r", If(rowSeparator = vbLf, "\n", "\r\n")) & """"
    ' If the last column is quoted with CRLF rows, the terminator is \"\r\n. Any separator other
    ' than a lone CR or LF is written as \r\n.
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "{0,-2}  SQLCHAR   0  255  {2,-8}     {3,-2}  {1,-30} """"", _
        ordinal, """" & CStr(fileData(fileData.GetLength(0) - 1, 0)) & """", lineTerm, colNum)) ' Last field terminated by line separator

    CommandLine.WriteAllText(outFileName, output.ToString(), outputEncoding)
  End Sub
#End Region


#Region "method MakeIni"
  ''' <summary>
  ''' Make parser CSV Schema.ini file
  ''' </summary>
  ''' <param name="srcFileName">Source file to parse CSV data from</param>
  ''' <param name="outFileName">Output file name to write schema file to</param>
  ''' <param name="fmtFileName">Schema file to use or nothing to auto detect</param>
  ''' <param name="inputSeparator">Specifies the field separator to use, or nothing to auto detect</param>
  ''' <param name="inputEncoding">Specifies the encoding to use when reading the input file and/or parsing values</param>
  ''' <param name="outputEncoding">Specifies the encoding to use when writing output to a file</param>
  Friend Shared Sub MakeIni(ByVal srcFileName As String, ByVal outFileName As String, _
      ByVal fmtFileName As String, ByVal inputSeparator As String, _
      ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding)
    If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")

    If inputEncoding Is Nothing Then
      inputEncoding = CommandLine.DetectFileEncoding(srcFileName, Encoding.Default)
    End If
    ' CsvData resolves the separator and field names from the format file when given, otherwise
    ' from the source.
    Dim data As New CsvData(srcFileName, fmtFileName, inputEncoding, inputSeparator)

    Dim output As New StringBuilder
    ' The section name must match the data file name for the text driver to apply this schema.
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "[{0}]", Path.GetFileName(srcFileName)))
    output.AppendLine("ColNameHeader=True")
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "Format=Delimited({0})", data.ColumnSeparator))
    output.AppendLine("MaxScanRows=100")
    ' The code page is the one used to read the source, so the driver decodes it the same way.
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "CharacterSet={0}", inputEncoding.CodePage))

    For i As Integer = 0 To data.FieldNames.Count - 1
      ' Every column is declared as text up to 255 characters. Names are quoted so spaces survive.
      output.AppendLine(String.Format(CultureInfo.InvariantCulture, "Col{0}={1} Char Width 255", i + 1, """" & data.FieldNames(i) & """"))
    Next

    CommandLine.WriteAllText(outFileName, output.ToString(), outputEncoding)
  End Sub
#End Region


#Region "method MakeBulk"
  ''' <summary>
  ''' Writes an INSERT ... SELECT script that reads srcFileName through OPENROWSET(BULK) with a
  ''' format file. Without tableName only the SELECT is written.
  ''' </summary>
  Friend Shared Sub MakeBulk(ByVal srcFileName As String, ByVal outFileName As String, _
      ByVal fmtFileName As String, ByVal tableName As String, _
      ByVal insertIdentity As Boolean, _
      ByVal inputSeparator As String, _
      ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding)
    If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")

    If inputEncoding Is Nothing Then
      inputEncoding = CommandLine.DetectFileEncoding(srcFileName, Encoding.Default)
    End If
    Dim data As New CsvData(srcFileName, fmtFileName, inputEncoding, inputSeparator)

    Dim output As New StringBuilder
    Dim p As String = ""
    Dim dbs As DbServer = Nothing
    If Not String.IsNullOrEmpty(tableName) Then
      If insertIdentity Then
        dbs = New DbServerSqlServer
        ' dbs is created only here. The matching OFF statement is guarded by the same two
        ' conditions, so it is never reached with dbs Nothing.
        output.AppendFormat(CultureInfo.InvariantCulture, dbs.InsertIdentityOnFormat, tableName)
      End If
      output.Append("INSERT INTO ")
      output.AppendLine(tableName)
      ' p puts "( " before the first listed field and ", " before the rest. Skipped fields are
      ' left out of all three lists so the lists stay aligned.
      p = "( "
      For i As Integer = 0 To data.FieldNames.Count - 1
        If Not data.FieldSkipped(data.FieldNames(i)) Then
          output.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}[{0}]", data.FieldNames(i), p))
          p = ", "
        End If
      Next
      output.AppendLine("    )")
    End If
    output.AppendLine("SELECT")
    p = ""
    For i As Integer = 0 To data.FieldNames.Count - 1
      If Not data.FieldSkipped(data.FieldNames(i)) Then
        output.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}t.[{0}]", data.FieldNames(i), p))
        p = ", "
      End If
    Next
    output.AppendLine("FROM")
    output.AppendLine("    (")
    output.AppendLine("    SELECT")
    p = ""
    For i As Integer = 0 To data.FieldNames.Count - 1
      If Not data.FieldSkipped(data.FieldNames(i)) Then
        output.AppendLine(String.Format(CultureInfo.InvariantCulture, "        {1}[{0}] AS [{0}]", data.FieldNames(i), p))
        p = ", "
      End If
    Next
    output.AppendLine("    FROM")
    output.AppendLine("        OPENROWSET(")
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "            BULK '{0}',", _
      Path.GetFullPath(srcFileName)))
    ' The format file is expected beside the source with the same base name and a .fmt extension.
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "            FORMATFILE = '{0}',", _
      Path.ChangeExtension(Path.GetFullPath(srcFileName), ".fmt")))
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "            CODEPAGE = '{0}',", _
      inputEncoding.CodePage))
    ' FIRSTROW = 2 skips the header line.
    output.AppendLine("            FIRSTROW = 2) t")
    output.AppendLine("    ) t")
    If Not String.IsNullOrEmpty(tableName) Then
      If insertIdentity Then
        output.AppendFormat(CultureInfo.InvariantCulture, dbs.InsertIdentityOffFormat, tableName)
      End If
    End If

    CommandLine.WriteAllText(outFileName, output.ToString(), outputEncoding)
  End Sub
#End Region


#Region "method MakeAce"
  Friend Shared Sub MakeAce(ByVal srcFileName As String, ByVal outFileName As String, _
      ByVal fmtFileName As String, ByVal tableName As String, _
      ByVal insertIdentity As Boolean, _
      ByVal inputSeparator As String, _
      ByVal inputEncoding As Encoding, ByVal outputEncoding As Encoding)
    If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")

    If inputEncoding Is Nothing Then
      inputEncoding = CommandLine.DetectFileEncoding(srcFileName, Encoding.Default)
    End If
    Dim data As New CsvData(srcFileName, fmtFileName, inputEncoding, inputSeparator)

    Dim output As New StringBuilder
    Dim p As String = ""
    Dim dbs As DbServer = Nothing
    If Not String.IsNullOrEmpty(tableName) Then
      If insertIdentity Then
        dbs = New DbServerSqlServer
        output.AppendFormat(CultureInfo.InvariantCulture, dbs.InsertIdentityOnFormat, tableName)
      End If
      output.Append("INSERT INTO ")
      output.AppendLine(tableName)
      p = "( "
      For i As Integer = 0 To data.FieldNames.Count - 1
        If Not data.FieldSkipped(data.FieldNames(i)) Then
          output.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}[{0}]", data.FieldNames(i), p))
          p = ", "
        End If
      Next
      output.AppendLine("    )")
    End If
    output.AppendLine("SELECT")
    p = ""
    For i As Integer = 0 To data.FieldNames.Count - 1
      If Not data.FieldSkipped(data.FieldNames(i)) Then
        output.AppendLine(String.Format(CultureInfo.InvariantCulture, "    {1}t.[{0}]", data.FieldNames(i), p))
        p = ", "
      End If
    Next
    output.AppendLine("FROM")
    output.AppendLine("    (")
    output.AppendLine("    SELECT")
    p = ""
    For i As Integer = 0 To data.FieldNames.Count - 1
      If Not data.FieldSkipped(data.FieldNames(i)) Then
        output.AppendLine(String.Format(CultureInfo.InvariantCulture, "        {1}[{0}] AS [{0}]", data.FieldNames(i), p))
        p = ", "
      End If
    Next
    output.AppendLine("    FROM")
    ' Reads through the ACE text driver. The database is the source's folder and the table is its
    ' file name. HDR=Yes takes the first line as column names.
    output.AppendLine("        OPENROWSET('MICROSOFT.ACE.OLEDB.12.0',")
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "            'Text;Database={0};HDR=Yes;Format=Delimited({1})',", _
      Path.GetDirectoryName(Path.GetFullPath(srcFileName)), data.ColumnSeparator))
    output.AppendLine(String.Format(CultureInfo.InvariantCulture, "            'SELECT * FROM [{0}]') t", _
      Path.GetFileName(srcFileName)))
    output.AppendLine("    ) t")
    If Not String.IsNullOrEmpty(tableName) Then
      If insertIdentity Then
        output.AppendFormat(CultureInfo.InvariantCulture, dbs.InsertIdentityOffFormat, tableName)
      End If
    End If

    CommandLine.WriteAllText(outFileName, output.ToString(), outputEncoding)
  End Sub
#End Region

End Class
