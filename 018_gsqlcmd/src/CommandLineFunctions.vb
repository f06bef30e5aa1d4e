' Turns command-line parameter values that spell a function call into runtime values, and passes
' every other value through unchanged. GetExpandedParameterValue matches the clock functions
' against the whole upper-cased text. It hands anything shaped like File...(...) to
' GetFileParameterValue, which takes a file name from between the parentheses, or the input file
' name when they are empty. That method then answers from the name, the last write time or the
' file's text. GetNyseDateTime shifts a time to the Eastern zone and rolls weekend and pre-9:30
' times back, for both the clock and the file-time variants.
Imports System.Text
Imports System.IO

' ReSharper disable MemberCanBePrivate.Global
Friend NotInheritable Class CommandLineFunctions

  Private Sub New()
  End Sub


#Region "method GetExpandedParameterValue"
  Friend Shared Function GetExpandedParameterValue(ByVal value As String, ByVal inputFileName As String, ByVal inputEncoding As Encoding) As Object
    ' Null and empty values come back as they are, so callers get Nothing or "" rather than an
    ' expanded object.
    If String.IsNullOrEmpty(value) Then Return value
    ' Expand Functions
    Select Case value.ToUpperInvariant
      ' Matching is on the whole value, ignoring case, so "now()" matches but "NOW" without
      ' parentheses or with a trailing space stays a plain string.
      Case "UTCNOW()", "UTCDATETIME()"
        Return DateTime.UtcNow
      Case "UTCDATE()"
        Return DateTime.UtcNow.Date
      Case "UTCTIME()"
        Return DateTime.UtcNow.TimeOfDay
      Case "NOW()", "DATETIME()"
        Return DateTime.Now
      Case "DATE()"
        Return DateTime.Now.Date
      Case "TIME()"
        Return DateTime.Now.TimeOfDay
      Case "NYSEDATETIME()"
        Return GetNyseDateTime(DateTime.Now)
      Case "NYSEDATE()"
        Return GetNyseDateTime(DateTime.Now).Date
      Case "NYSETIME()"
        Return GetNyseDateTime(DateTime.Now).TimeOfDay
      ' Only values that start with File and end with ")" are treated as file functions; anything
      ' else, such as "Files", is returned unchanged.
      Case Else
        ' Expand File Functions
        If value.StartsWith("File", StringComparison.OrdinalIgnoreCase) AndAlso _
            value.EndsWith(")", StringComparison.Ordinal) Then
          Return GetFileParameterValue(value, inputFileName, inputEncoding)
        Else
          Return value
        End If
    End Select
  End Function


  ''' <summary>
  ''' Returns a String, DateTime, TimeSpan, Integer or Nothing depending on the prefix; name-based
  ''' functions are answered before the existence check, so they work for files that do not exist.
  ''' </summary>
  Private Shared Function GetFileParameterValue(ByVal value As String, _
      ByVal inputFileName As String, ByVal inputEncoding As Encoding) As Object
    If Not value.EndsWith(")", StringComparison.Ordinal) Then Return value
    If Not value.StartsWith("File", StringComparison.OrdinalIgnoreCase) Then Return value

    Dim fileName As String = GetFunctionFileName(value, inputFileName)
    ' An empty name here means both the argument and inputFileName are empty; FilePage then
    ' defaults to page 1 and the other functions give Nothing.
    If String.IsNullOrEmpty(fileName) Then
      If value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then
        Return 1
      Else
        Return Nothing
      End If
    End If

    If value.StartsWith("FileName(", StringComparison.OrdinalIgnoreCase) Then
      Return Path.GetFileName(fileName)
    ElseIf value.StartsWith("FileNameWithoutExtension(", StringComparison.OrdinalIgnoreCase) OrElse _
        value.StartsWith("FileNameOnly(", StringComparison.OrdinalIgnoreCase) Then
      Return Path.GetFileNameWithoutExtension(fileName)
    ElseIf value.StartsWith("FileNameWithoutPage(", StringComparison.OrdinalIgnoreCase) Then
      ' Strips a trailing hyphen-number suffix: "report-12.csv" gives "report", while
      ' "report-a.csv" and "-5.csv" keep their whole base name because the tail is not an integer
      ' or the hyphen comes first.
      Dim f As String = Path.GetFileNameWithoutExtension(fileName)
      If String.IsNullOrEmpty(f) Then Return f
      Dim i As Integer = f.LastIndexOf("-"c)
      Dim p As Integer
      If i > 0 AndAlso i < f.Length - 1 AndAlso Integer.TryParse(f.Substring(i + 1), p) Then
        Return f.Substring(0, i)
      Else
        Return f
      End If
    ElseIf value.StartsWith("FilePage(", StringComparison.OrdinalIgnoreCase) Then
      ' The page comes from inputFileName, not from the argument, e.g. "data-3.csv" gives 3; a
      ' name with no numeric suffix gives 1.
      Dim f As String = Path.GetFileNameWithoutExtension(inputFileName)
      If String.IsNullOrEmpty(f) Then Return 1
      Dim i As Integer = f.LastIndexOf("-"c)
      Dim p As Integer
      If i > 0 AndAlso i < f.Length - 1 AndAlso Integer.TryParse(f.Substring(i + 1), p) Then
        Return p
      Else
        Return 1
      End If
    End If

    ' All the remaining functions need the file to exist
    If Not File.Exists(fileName) Then
      ' A missing file makes the listed functions return Nothing, while any other File...(...)
      ' text is returned as typed.
      If Not IsFileExistsFunction(value) Then Return value
      Return Nothing
    End If

    If value.StartsWith("FileDateTime(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTime(fileName)
    ElseIf value.StartsWith("FileDate(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTime(fileName).Date
    ElseIf value.StartsWith("FileTime(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTime(fileName).TimeOfDay

    ElseIf value.StartsWith("FileDateTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTimeUtc(fileName)
    ElseIf value.StartsWith("FileDateUtc(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTimeUtc(fileName).Date
    ElseIf value.StartsWith("FileTimeUtc(", StringComparison.OrdinalIgnoreCase) Then
      Return File.GetLastWriteTimeUtc(fileName).TimeOfDay

    ElseIf value.StartsWith("FileDateTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
      Return GetNyseDateTime(File.GetLastWriteTime(fileName))
    ElseIf value.StartsWith("FileDateNyse(", StringComparison.OrdinalIgnoreCase) Then
      Return GetNyseDateTime(File.GetLastWriteTime(fileName)).Date
    ElseIf value.StartsWith("FileTimeNyse(", StringComparison.OrdinalIgnoreCase) Then
      Return GetNyseDateTime(File.GetLastWriteTime(fileName)).TimeOfDay

    ElseIf value.StartsWith("FileText(", StringComparison.OrdinalIgnoreCase) Then
      ' Without an encoding, File.ReadAllText honours a byte order mark and otherwise reads UTF-8.
      If inputEncoding Is Nothing Then
        Return File.ReadAllText(fileName)
      Else
        Return File.ReadAllText(fileName, inputEncoding)
      End If

    Else
      Return value
    End If
  End Function


  ''' <summary>
  ''' Must list the same prefixes as the branches above, otherwise a missing file would yield the
  ''' raw text instead of Nothing.
  ''' </summary>
  Private Shared Function IsFileExistsFunction(ByVal value As String) As Boolean
    For Each name As String In New String() {"FileDateTime(", "FileDate(", "FileTime(", _
        "FileDateTimeUtc(", "FileDateUtc(", "FileTimeUtc(", _
        "FileDateTimeNyse(", "FileDateNyse(", "FileTimeNyse(", "FileText("}
      If value.StartsWith(name, StringComparison.OrdinalIgnoreCase) Then Return True
    Next
    Return False
  End Function


  ''' <summary>
  ''' Uses the argument between the parentheses when there is one, else the fallback name, so
  ''' "FileName()" resolves to the input file.
  ''' </summary>
  Private Shared Function GetFunctionFileName(ByVal s As String, ByVal fileName As String) As String
    s = GetFunctionFileName(s)
    If String.IsNullOrEmpty(s) Then Return fileName
    Return s
  End Function


  Private Shared Function GetFunctionFileName(ByVal s As String) As String
    If String.IsNullOrEmpty(s) Then Return Nothing
    Dim i As Integer = s.IndexOf("("c)
    ' Rejects values with no "(" or with nothing between the parentheses, e.g. in "FileText()" the
    ' "(" sits at Length-2.
    If i < 0 OrElse i >= s.Length - 2 OrElse Not s.EndsWith(")", StringComparison.Ordinal) Then Return Nothing
    s = s.Substring(i + 1, s.Length - i - 2)
    ' A quoted empty argument '' counts as no argument; other single-quoted names lose their
    ' quotes, so "FileText('a b.txt')" reads a b.txt.
    If s = "''" Then Return Nothing
    If s.StartsWith("'", StringComparison.Ordinal) AndAlso _
        s.EndsWith("'", StringComparison.Ordinal) Then
      s = s.Substring(1, s.Length - 2)
    End If
    Return s
  End Function


  Friend Shared Function GetNyseDateTime(ByVal value As DateTime) As DateTime
    Dim t As DateTime = value
    ' If the zone conversion throws, the unconverted time is returned without the weekend and 9:30
    ' adjustments.
    Try
      ' DST adjusted
      t = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(value, TimeZoneInfo.Local.Id, "Eastern Standard Time")
    Catch ex As Exception
      Return t
    End Try

    ' Saturday, Sunday and Monday before 9:30 all map to the previous Friday at 23:59:59, e.g.
    ' Sunday 10:00 becomes the date minus one day minus one second.
    Select Case t.DayOfWeek
      Case DayOfWeek.Sunday
        Return t.Date.AddDays(-1).AddSeconds(-1)
      Case DayOfWeek.Monday
        If t.TimeOfDay < New TimeSpan(9, 30, 0) Then Return t.Date.AddDays(-2).AddSeconds(-1)
      Case DayOfWeek.Saturday
        Return t.Date.AddSeconds(-1)
    End Select

    ' On other days, and on Monday from 9:30 on, a time before 9:30 maps to 23:59:59 of the
    ' previous day, e.g. Wednesday 08:00 becomes Tuesday 23:59:59.
    If t.TimeOfDay < New TimeSpan(9, 30, 0) Then
      Return t.Date.AddSeconds(-1)
    End If
    Return t
  End Function
#End Region

End Class
' ReSharper restore MemberCanBePrivate.Global
