Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' Encapsulates the parsing of a command line.
''' </summary>
Friend Class CommandLine
    Private _Parameters As New List(Of String)
    Private _Options As New List(Of String)
    ''' <summary>
    ''' Filled only as HasOption and GetOptionValue are called, so UnknownOptions reflects just the
    ''' names queried so far.
    ''' </summary>
    Private KnownOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Analyses the array of string to identify
    ''' <list type="bullet">
    ''' <item>Parameters</item>
    ''' <item>Options
    ''' <list type="bullet">
    ''' <item>of type <term>string</term> (/option=value)</item>
    ''' <item>of type <term>bool</term> (/option)</item>
    ''' <item>of type <term>int</term> (/option=value)</item>
    ''' <item>of type <term>double</term> (/option=value)</item>
    ''' <item>of type <term>datetime</term> (/option=value)</item>
    ''' <item>of type <term>enum</term> (/option=value)</item>
    ''' </list>
    ''' </item>
    ''' </list>
    ''' </summary>
    Protected Friend Sub ParseCommandLine(ByVal args() As String)
        If args Is Nothing Then Exit Sub
        For Each a As String In args
            ' Both "/" and "-" start an option, so a value such as "-5" is taken as option "5". A
            ' lone "/" or "-" is dropped.
            ' The first argument is the program's path; under Mono it starts with "/".
            If a Is args(0) Then
                _Parameters.Add(a)
            ElseIf a.StartsWith("/", StringComparison.Ordinal) OrElse a.StartsWith("-", StringComparison.Ordinal) Then
                If a.Length > 1 Then _Options.Add(a.Substring(1))

            Else : _Parameters.Add(a)
            End If
        Next
        ' Mode is read from the second positional parameter, ignoring case, and an unknown word
        ' leaves Mode unchanged. A public Mode is also visited by the loop below, so an explicit
        ' /Mode=value, applied later, wins.
        Dim pMode As PropertyInfo = Me.GetType().GetProperty("Mode", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)

        If _Parameters.Count >= 2 AndAlso pMode IsNot Nothing AndAlso pMode.PropertyType.IsEnum Then
            Try
                pMode.SetValue(Me, [Enum].Parse(pMode.PropertyType, _Parameters(1), True), Nothing)
            Catch ex As ArgumentException
            End Try
        End If

        ' Only public properties with both a public getter and a public setter become options,
        ' each named after its property. Querying them here is also what registers them in
        ' KnownOptions.
        For Each p As PropertyInfo In Me.GetType().GetProperties
            If Not p.PropertyType.IsArray AndAlso p.GetGetMethod IsNot Nothing AndAlso p.GetSetMethod IsNot Nothing Then
                Dim pValue As String = Nothing

                If p.PropertyType Is GetType(String) Then
                    ' "/name=" with nothing after the "=" sets the string to Nothing.
                    If GetOptionValue(p.Name, pValue) Then p.SetValue(Me, pValue, Nothing)

                ElseIf p.PropertyType Is GetType(Boolean) Then
                    ' A Boolean is only ever switched on, by the bare option. "/name=false" does
                    ' not match and leaves the property unchanged, yet is not reported as unknown.
                    If HasOption(p.Name) Then p.SetValue(Me, True, Nothing)

                ElseIf p.PropertyType Is GetType(Int32) Then
                    Dim value As Int32
                    ' Unparsable numbers and dates are ignored silently and the property keeps its
                    ' current value.
                    If GetOptionValue(p.Name, pValue) AndAlso Integer.TryParse(pValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then p.SetValue(Me, value, Nothing)

                ElseIf p.PropertyType Is GetType(Double) Then
                    Dim value As Double
                    ' Parsing uses the invariant culture, so "." is the decimal point and a "," is
                    ' read as a thousands separator: "1,5" becomes 15.
                    If GetOptionValue(p.Name, pValue) AndAlso Double.TryParse(pValue, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value) Then p.SetValue(Me, value, Nothing)

                ElseIf p.PropertyType Is GetType(DateTime) Then
                    Dim value As DateTime
                    If GetOptionValue(p.Name, pValue) AndAlso DateTime.TryParse(pValue, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, value) Then p.SetValue(Me, value, Nothing)

                ElseIf p.PropertyType.BaseType Is GetType([Enum]) Then
                    If GetOptionValue(p.Name, pValue) Then
                        Try
                            p.SetValue(Me, [Enum].Parse(p.PropertyType, pValue, True), Nothing)
                        Catch ex As ArgumentException
                            ' Unlike numbers, a bad enum value stops parsing, and the message
                            ' repeats the option, for example "/Mode=foo : ...".
                            Throw New ArgumentException("/" & p.Name & "=" & pValue & " : " & ex.Message, ex)
                        End Try
                    End If

                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Print the list of parameter to the console
    ''' </summary>
    Friend Sub PrintParameters()
        For Each p As String In _Parameters
            Console.WriteLine(p)
        Next
        For Each pInfo As PropertyInfo In Me.GetType().GetProperties
            ' Getter exceptions are swallowed so one failing property does not stop the listing.
            If pInfo.CanRead AndAlso Not pInfo.PropertyType.IsArray AndAlso pInfo.GetGetMethod IsNot Nothing AndAlso pInfo.GetSetMethod IsNot Nothing Then
                Dim value As Object = Nothing
                Try
                    value = pInfo.GetValue(Me, Nothing)
                    Console.WriteLine("{0}={1}", pInfo.Name, value)
                Catch ex As Exception
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Gets a parameter value by position in the list
    ''' </summary>
    ''' <param name="index">The parameter index. Starting at 0.</param>
    ''' <remarks> Returns null if the index points to a missing parameter.</remarks>
    Default Friend ReadOnly Property Parameter(ByVal index As Int32) As String
        Get
            ' Values are trimmed. Index 1 is also the one read into Mode.
            If index < 0 OrElse _Parameters.Count <= index Then
                Return Nothing
            Else : Return _Parameters(index).Trim
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets a parameter file name by position in the list
    ''' </summary>
    ''' <param name="index">The parameter index. Starting at 0.</param>
    ''' <remarks> Returns null if the index points to a missing parameter.</remarks>
    Friend ReadOnly Property FileNameParameter(ByVal index As Int32) As String
        Get
            If index < 0 OrElse _Parameters.Count <= index Then
                Return Nothing
            Else : Return GetSafeFileMask(_Parameters(index).Trim)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of parameter in the list.
    ''' </summary>
    Friend ReadOnly Property Count() As Int32
        Get
            Return _Parameters.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so changes show through Parameter and Count.
    ''' </summary>
    Protected ReadOnly Property Parameters() As IList(Of String)
        Get
            Return _Parameters
        End Get
    End Property


    ''' <summary>
    ''' Get the mode parameter.
    ''' </summary>
    ''' <returns>ParameterCountAttribute</returns>
    ''' <remarks>Returns Nothing if the Mode property is not implemented by the parent class.</remarks>
    Private Function GetParamCountAttribute() As ParameterCountAttribute
        Dim pMode As PropertyInfo = Me.GetType().GetProperty("Mode", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If pMode IsNot Nothing AndAlso pMode.PropertyType.IsEnum Then
            Try
                ' Mode's text is its member name. A combined flags value or an undefined number
                ' has no such member, so no attribute is found.
                Dim memberInfo() As MemberInfo = pMode.PropertyType.GetMember(pMode.GetValue(Me, {}).ToString)
                If memberInfo IsNot Nothing AndAlso memberInfo.Length > 0 Then Return TryCast(Attribute.GetCustomAttribute(memberInfo(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
            Catch ex As ArgumentException

            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the parameter count attribute of the mode parameter.
    ''' </summary>
    ''' <returns>ParameterCountAttribute</returns>
    Private Shared Function GetParamCountAttribute(ByVal mode As Object) As ParameterCountAttribute
        If mode IsNot Nothing Then
            Dim memberInfo() As MemberInfo = mode.GetType.GetMember(mode.ToString)
            If memberInfo IsNot Nothing AndAlso memberInfo.Length > 0 Then Return TryCast(Attribute.GetCustomAttribute(memberInfo(0), GetType(ParameterCountAttribute)), ParameterCountAttribute)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the minimum number of parameter for the given mode.
    ''' </summary>
    ''' <remarks>Returns 0 if the Mode property is not implemented by the parent class, or if Mode is not part of an enumeration.</remarks>
    Friend Function MinParameterCount() As Integer
        ' Reads the current Mode, so call after ParseCommandLine. Also returns 0 when the member
        ' has no ParameterCountAttribute.
        Dim attr As ParameterCountAttribute = GetParamCountAttribute()
        If attr IsNot Nothing Then Return attr.MinCount
        Return 0
    End Function


    ''' <summary>
    ''' Gets the maximum number of parameter for the given mode.
    ''' </summary>
    ''' <remarks>Returns 0 if the Mode property is not implemented by the parent class, or if Mode is not part of an enumeration.</remarks>
    Friend Function MaxParameterCount() As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute()
        If attr IsNot Nothing Then Return attr.MaxCount
        Return 0
    End Function


    ''' <summary>
    ''' Gets the minimum number of parameter for the given mode.
    ''' </summary>
    ''' <param name="mode">The Mode parameter.</param>
    ''' <remarks>Returns 0 if the Mode property is not implemented by the parent class, or if Mode is not part of an enumeration.</remarks>
    Friend Shared Function MinParameterCount(ByVal mode As Object) As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute(mode)
        If attr IsNot Nothing Then Return attr.MinCount
        Return 0
    End Function


    ''' <summary>
    ''' Gets the maximum number of parameter for the given mode.
    ''' </summary>
    ''' <param name="mode">The Mode parameter.</param>
    ''' <remarks>Returns 0 if the Mode property is not implemented by the parent class, or if Mode is not part of an enumeration.</remarks>
    Friend Shared Function MaxParameterCount(ByVal mode As Object) As Integer
        Dim attr As ParameterCountAttribute = GetParamCountAttribute(mode)
        If attr IsNot Nothing Then Return attr.MaxCount
        Return 0
    End Function

    ''' <summary>
    ''' List of unparsed options.
    ''' </summary>
    Protected ReadOnly Property Options() As IList(Of String)
        Get
            Return _Options
        End Get
    End Property


    Private Function IsKnownOption(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If KnownOptions.Contains(name) Then Return True
        ' "name=value" counts as known when the part before the first "=" is known. An option
        ' starting with "=" never is.
        If name.IndexOf("="c) <= 0 Then Return False
        If KnownOptions.Contains(name.Substring(0, name.IndexOf("="c))) Then Return True
        Return False
    End Function

    Protected Function HasOption(ByVal name As Object) As Boolean
        ' An enum value is looked up by its member name. A value with no defined name gives
        ' Nothing and so False.
        If TypeOf name Is [Enum] Then Return HasOption([Enum].GetName(name.GetType, name))
        Return HasOption(CType(name, String))
    End Function

    Protected Function HasOption(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        KnownOptions.Add(name)

        For Each opt As String In Options
            ' The whole option must equal the name, ignoring case, so "/name=x" does not count.
            If String.Equals(opt, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False

    End Function

    Protected Function GetOptionValue(ByVal name As String, ByRef value As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        KnownOptions.Add(name)
        For Each opt As String In Options
            ' The "=" in the prefix keeps "/names=x" from matching "name". The first match wins.
            If opt.StartsWith(name & "=", StringComparison.OrdinalIgnoreCase) Then
                If opt.Length = name.Length + 1 Then

                    value = Nothing
                Else : value = opt.Substring(name.Length + 1)
                End If
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A new list is built on each call. Call it after ParseCommandLine and after every other
    ''' option has been queried, or valid options show up as unknown.
    ''' </summary>
    Friend ReadOnly Property UnknownOptions() As IList(Of String)
        Get
            Dim result As New List(Of String)
            For Each opt As String In Options
                If Not IsKnownOption(opt) Then result.Add(opt)
            Next
            Return result
        End Get
    End Property

#Region " Static helper methods "

    Friend Shared Sub DeleteLogFile(ByVal fileName As String)
        On Error Resume Next
        ' Relative names resolve against the executable's folder, not the current directory, while
        ' an absolute name is used as is. Every error is ignored by On Error Resume Next.
        Dim cd As String = Path.GetDirectoryName((New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)).LocalPath)
        fileName = Path.Combine(cd, fileName)
        If File.Exists(fileName) Then File.Delete(fileName)
    End Sub

    ''' <summary>
    ''' Eliminate characters in file name that are not handled by DOS or Windows
    ''' </summary>
    ''' <param name="fileName">The file name</param>
    ''' <returns>A file name without invalid characters</returns>
    Friend Shared Function GetSafeFileMask(ByVal fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return fileName

        ' The folder is split off so that "\" and ":" in the path survive, and only the name part
        ' is cleaned. A root such as "C:\" already ends with "\", hence no extra character to
        ' skip.
        Dim folder As String = IO.Path.GetDirectoryName(fileName)

        If Not String.IsNullOrEmpty(folder) Then
            fileName = fileName.Substring(folder.Length + If(folder.EndsWith("\", StringComparison.Ordinal), 0, 1))
        End If

        For Each c As Char In Path.GetInvalidFileNameChars
            Select Case c
                ' In the case of a 'mask', we can't remove this character. It need to be left as is. It's unlikely that a valid filename will contains one of these value
                Case "*"c, "?"c ' :, /, \, <, > and | are not valid in mask (they will be replaced anyway)

                Case Else : fileName = fileName.Replace(c, "_")

            End Select
        Next
        Return Path.Combine(folder, fileName)
    End Function


    ''' <summary>
    ''' Gets a single output file name from an input file name and an output file name or mask. The mask can contains "*" to be replaced with the file name.
    ''' </summary>
    ''' <param name="inputFileName">The input file name.</param>
    ''' <param name="outputFileName">Output file name or mask</param>
    Friend Shared Function GetOutputFileName(ByVal inputFileName As String, ByVal outputFileName As String) As String

        ' Prerequisite
        If String.IsNullOrEmpty(outputFileName) Then Return outputFileName
        ' Without an input name the mask is returned as is, stars included.
        If String.IsNullOrEmpty(inputFileName) Then Return outputFileName

        ' if the formating contains a "*" then we must format the different file name.
        If outputFileName.Contains("*") Then
            ' A single "*" stands for the whole input name unless the mask has its own extension.
            ' With two or more stars, the first becomes the name and every later one the
            ' extension. For input "data.csv": "out\*" gives "out\data.csv", "*.txt" gives
            ' "data.txt", "report.*" gives "report.csv", and "*_copy.*" gives "data_copy.csv".
            If outputFileName.IndexOf("*"c) = outputFileName.LastIndexOf("*"c) Then
                If IO.Path.GetExtension(outputFileName) = "" Then
                    outputFileName = outputFileName.Replace("*", "{0}.{1}")
                ElseIf IO.Path.GetExtension(outputFileName) = ".*" Then
                    outputFileName = outputFileName.Replace("*", "{1}")
                Else : outputFileName = outputFileName.Replace("*", "{0}")
                End If
            Else : outputFileName = outputFileName.Insert(outputFileName.IndexOf("*"c) + 1, "{0}").Remove(outputFileName.IndexOf("*"c), 1).Replace("*", "{1}")
            End If
        End If

        Dim inputFileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(inputFileName)
        Dim inputExtension As String = IO.Path.GetExtension(inputFileName)
        ' The extension loses its dot because the mask already supplies one. When the input has no
        ' extension, a trailing ".{1}" is dropped, so "report.*" with input "data" yields
        ' "report", not "report.".
        If Not String.IsNullOrEmpty(inputExtension) Then
            inputExtension = inputExtension.Substring(1)
        ElseIf outputFileName.EndsWith(".{1}", StringComparison.Ordinal) Then
            outputFileName = outputFileName.Replace(".{1}", "")
        End If

        ' The mask is a composite format string: {0} is the name, {1} the extension without its
        ' dot, and {2} the current local time. So "{0}_{2:yyyyMMdd}.{1}" adds a date. Literal
        ' braces in a mask must be doubled or formatting throws.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, outputFileName, inputFileNameWithoutExtension, inputExtension, Now)
    End Function

    ''' <summary>
    ''' Looks for the localized version of a help file. The search order is:
    ''' <list type="number">
    ''' <item>folder-lang-code
    ''' <list type="bullet">
    ''' <item>c:\folder\file-lang.chm</item>
    ''' <item>c:\folder\file_lang.chm</item>
    ''' <item>c:\folder\file.chm</item>
    ''' </list>
    ''' </item>
    ''' <item>Same first 3 steps without the lang code.</item>
    ''' <item>folder-en-code
    ''' <list type="bullet">
    ''' <item>c:\folder\file-en.chm</item>
    ''' <item>c:\folder\file_en.chm</item>
    ''' <item>c:\folder\file.chm</item>
    ''' </list>
    ''' </item>
    ''' <item>Same first 3 steps without the lang code.</item>
    ''' </list>
    ''' </summary>
    ''' <param name="path">is the current execution directory.</param>
    ''' <param name="baseFileName">is the name of the help file.</param>
    ''' <returns>Return the name of the file found or Nothing if no file is found.</returns>
    Friend Shared Function FindHelpFile(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As Globalization.CultureInfo) As String
        If cultureInfo Is Nothing Then cultureInfo = New Globalization.CultureInfo("en-US")

        Dim prefixes As New List(Of String)
        ' For English cultures only the English and plain names are tried, so no name is checked
        ' twice.
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then prefixes.AddRange({"-" & cultureInfo.TwoLetterISOLanguageName, "_" & cultureInfo.TwoLetterISOLanguageName})
        prefixes.AddRange({"-en", "_en", ""})
        ' For culture "fr" and name "x" the order is help\x-fr.chm, help\x_fr.chm, help\x-en.chm,
        ' help\x_en.chm, help\x.chm, then the same five in the folder itself. A Nothing culture is
        ' treated as en-US.
        For Each folder As String In {path & "\help", path}
            For Each prefix As String In prefixes
                If IO.File.Exists(folder & "\" & baseFileName & prefix & ".chm") Then Return folder & "\" & baseFileName & prefix & ".chm"
            Next
        Next
        Return Nothing
    End Function

    Friend Shared Sub StartProcess(ByVal fileName As String, ByVal arguments As String)
        ' With shell execution the file may be a document opened by its associated program. Start
        ' failures are swallowed and the caller is not told.
        Dim info As New ProcessStartInfo With {
            .UseShellExecute = True,
            .WorkingDirectory = Environment.CurrentDirectory,
            .FileName = fileName,
            .Arguments = arguments
        }

        Try
            Process.Start(info)
        Catch ex As System.ComponentModel.Win32Exception

        Catch ex As ObjectDisposedException

        Catch ex As FileNotFoundException

        End Try

    End Sub

    Friend Shared Function ReadAllConsoleText() As String
        Dim text As New System.Text.StringBuilder()
        Dim line As String = Console.ReadLine
        While line IsNot Nothing
            ' AppendLine adds Environment.NewLine after each line, so the result always ends with
            ' a line break and line endings become uniform. Reading stops only at end of input.
            text.AppendLine(line)
            line = Console.ReadLine()
        End While
        Return text.ToString()
    End Function

    Friend Shared Function ReadAllConsoleAllLines() As String()
        Dim result As New List(Of String)
        Dim line As String = Console.ReadLine
        While line IsNot Nothing
            result.Add(line)
            line = Console.ReadLine()
        End While
        Return result.ToArray()
    End Function

    Friend Shared Function ReadAllText(ByVal fileName As String, ByVal fileEncoding As Text.Encoding) As String
        ' An empty or missing file name means standard input. File.ReadAllText still honours a
        ' byte-order mark over the given encoding, and the fallback is Encoding.Default, the
        ' system ANSI code page.
        If String.IsNullOrEmpty(fileName) Then Return ReadAllConsoleText()
        If fileEncoding Is Nothing Then fileEncoding = DetectFileEncoding(fileName, Text.Encoding.Default)

        Return File.ReadAllText(fileName, fileEncoding)
    End Function

    Friend Shared Function ReadAllLines(ByVal fileName As String, ByVal fileEncoding As Text.Encoding) As String()
        If String.IsNullOrEmpty(fileName) Then Return ReadAllConsoleAllLines()
        If fileEncoding Is Nothing Then fileEncoding = DetectFileEncoding(fileName, Text.Encoding.Default)

        Return File.ReadAllLines(fileName, fileEncoding)
    End Function

    Friend Shared Sub WriteAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            WriteAllTextToConsole(text, outputEncoding)
            Exit Sub
        End If

        If outputEncoding Is Nothing Then
            ' Without an encoding, File.WriteAllText writes UTF-8 without a byte-order mark.
            File.WriteAllText(fileName, text)
        Else
            File.WriteAllText(fileName, text, outputEncoding)
        End If
    End Sub

    Friend Shared Sub AppendAllText(ByVal fileName As String, ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        If String.IsNullOrEmpty(fileName) Then
            WriteAllTextToConsole(text, outputEncoding)
            Exit Sub
        End If

        If outputEncoding Is Nothing Then
            ' AppendAllText creates the file when it does not exist.
            File.AppendAllText(fileName, text)
        Else
            File.AppendAllText(fileName, text, outputEncoding)
        End If

    End Sub

    Friend Shared Sub WriteAllTextToConsole(ByVal text As String, ByVal outputEncoding As System.Text.Encoding)
        ' Encodings are compared by code page, so equal encodings held in different instances
        ' don't trigger a switch.
        If outputEncoding Is Nothing OrElse Console.OutputEncoding.CodePage = outputEncoding.CodePage Then
            Console.Write(text)
        Else
            Dim wasEncoding As System.Text.Encoding = Console.OutputEncoding
            Console.OutputEncoding = outputEncoding
            Try
                Console.Write(text)
            Finally
                ' Restored in Finally so the console keeps its encoding even if writing fails.
                Console.OutputEncoding = wasEncoding
            End Try
        End If
    End Sub

    Friend Shared Function DetectFileEncoding(ByVal fileName As String, ByVal defaultEncoding As Text.Encoding) As Text.Encoding
        If Not System.IO.File.Exists(fileName) Then Return defaultEncoding

        Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' At most 1000 bytes are sampled. Under 4 bytes the default is returned, which keeps
            ' buffer(3) in range for the checks below.
            Dim nbByteToRead As Int32 = If(fs.Length > 1000, 1000, CType(fs.Length, Int32))
            If nbByteToRead < 4 Then Return defaultEncoding

            If fs.CanSeek Then
                Dim buffer(nbByteToRead - 1) As Byte
                fs.Read(buffer, 0, nbByteToRead)

                ' Byte-order marks are checked before any declaration. Without a mark, the sample
                ' is decoded as UTF-8, which reads an ASCII declaration correctly in any
                ' ASCII-compatible encoding.
                If buffer(0) = &HEF AndAlso buffer(1) = &HBB AndAlso buffer(2) = &HBF Then
                    Return Text.Encoding.UTF8

                ElseIf buffer(0) = &HFF AndAlso buffer(1) = &HFE Then
                    Return Text.Encoding.Unicode

                ElseIf buffer(0) = &HFE AndAlso buffer(1) = &HFF Then
                    Return Text.Encoding.Unicode

                ElseIf buffer(0) = 0 AndAlso buffer(1) = 0 AndAlso buffer(2) = &HFE AndAlso buffer(3) = &HFF Then
                    Return Text.Encoding.UTF32

                Else : Return DetectTextEncoding(Text.Encoding.UTF8.GetString(buffer, 0, nbByteToRead), defaultEncoding)
                End If

            End If
        End Using
        Return defaultEncoding

    End Function

    Private Shared Function DetectTextEncoding(ByVal text As String, ByVal defaultEncoding As System.Text.Encoding) As System.Text.Encoding
        ' An XML declaration takes precedence over an HTML meta charset.
        Dim enc As System.Text.Encoding = DetectXmlEncoding(text)
        If enc Is Nothing Then enc = DetectHtmlEncoding(text)
        If enc Is Nothing Then enc = defaultEncoding

        Return enc
    End Function

    Private Shared Function DetectXmlEncoding(ByVal text As String) As System.Text.Encoding
        If String.IsNullOrEmpty(text) Then Return Nothing

        ' Only a double-quoted value within the first 1000 characters is recognised, so
        ' encoding='x' is not. An unknown name makes GetEncoding throw, which is caught so the
        ' next detector runs.
        Dim pattern As New Regex("<?xml [^<]*?encoding=""([^""']+)")
        Dim m As Match = pattern.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))

        Try
            If m.Success Then Return System.Text.Encoding.GetEncoding(m.Groups(1).Value)

        Catch ex As ArgumentException

        Catch ex As NotSupportedException

        End Try
        Return Nothing
    End Function

    Private Shared Function DetectHtmlEncoding(ByVal text As String) As System.Text.Encoding
        If String.IsNullOrEmpty(text) Then Return Nothing

        ' The match is case-sensitive, so "<META" is not found. content="text/html;
        ' charset=windows-1252" yields "windows-1252".
        Dim pattern As New Regex("<meta [^<]*?charset=[""']?([^""']+)")
        Dim m As Match = pattern.Match(text.Substring(0, If(text.Length > 1000, 1000, text.Length)))
        Try
            If m.Success Then Return System.Text.Encoding.GetEncoding(m.Groups(1).Value)
        Catch ex As ArgumentException

        Catch ex As NotSupportedException

        End Try
        Return Nothing
    End Function

#End Region

End Class
