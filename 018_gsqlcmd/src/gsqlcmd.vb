' Entry point of the command-line tool. Main first chooses the registry product key from the
' assembly's major version, then parses the arguments into CommandLineParameters. CanContinue
' validates those arguments and handles the help cases, and Main then dispatches on Mode to
' SqlExec, CsvToInsert, CsvToFmt or the helpers here. Exit codes follow the shown code: 2 for
' argument errors, 1 after help is shown, 3 for any exception, and otherwise whatever the called
' code leaves. ListConnections prints the connection names found in the local, user and
' application configuration files. StartConnectionManager launches a separate executable that sits
' beside this one.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Friend Class gsqlcmd
  
  Friend Shared Sub ListConnections()
    Try
      ' Files are checked in the order local, user, application, so that is also the printed
      ' order. A file that does not exist is skipped.
      For Each sConfig As String In New String() {"LocalConfig", "UserConfig", "AppConfig"}
        Dim sFileName As String
        Select Case sConfig
          Case "LocalConfig"
            sFileName = ConfigurationHelper.GetLocalConfigurationFileName()
          Case "UserConfig"
            sFileName = SqlExec.GetUserConfigurationFileName()
          Case "AppConfig"
            sFileName = ConfigurationHelper.GetConfigurationFileName()
          Case Else
            Continue For
        End Select

        If Not File.Exists(sFileName) Then
          Continue For
        End If

        Dim cfg As System.Configuration.Configuration
        ' The Try sits outside the loop, so a ConfigurationException from one malformed file
        ' prints its message and ends the whole listing. Files later in the order are then not
        ' listed.
        cfg = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap() _
                                                              With {.ExeConfigFilename = sFileName}, _
                                                              ConfigurationUserLevel.None)
        Dim cs As ConnectionStringsSection = cfg.ConnectionStrings

        If cs Is Nothing Then
          Continue For
        End If

        Dim [cstr] As ConnectionStringSettingsCollection = cs.ConnectionStrings
        For Each cstrs As ConnectionStringSettings In [cstr]
          ' Entries with no recorded source file are not printed. Mono leaves Source empty; there
          ' IsPresent tells the file's own entries from the machine.config ones.
          If Not String.IsNullOrEmpty(cstrs.ElementInformation.Source) OrElse (Type.GetType("Mono.Runtime") IsNot Nothing AndAlso cstrs.ElementInformation.IsPresent) Then
            ' Prints the source label left-aligned in a 15-character column, followed by the
            ' connection name.
            Console.WriteLine("{0,-15} {1}", sConfig, cstrs.Name)
          End If
        Next
      Next
    Catch ex As ConfigurationException
      Console.WriteLine(ex.Message)
    End Try
  End Sub

  Friend Shared Sub StartConnectionManager(ByVal configFileName As String)
    Dim sFileName As String = GetConnectionManagerFileName()
    ' The path is wrapped in double quotes so a path containing spaces reaches the launched
    ' process as a single argument.
    Dim sArguments As String = String.Format(CultureInfo.InvariantCulture, """{0}""", configFileName)

    CommandLine.StartProcess(sFileName, sArguments)
  End Sub

  Friend Shared Function GetConnectionManagerFileName() As String
    Dim sExeName As String = Assembly.GetExecutingAssembly().Location
    ' Picks the companion executable in this assembly's directory. For example, a running
    ' "C:\tools\gsqlcmd32.exe" gives "C:\tools\gConnectionManager32.exe", and any other name gives
    ' "gConnectionManager.exe".
    Return Path.Combine(Path.GetDirectoryName(sExeName), _
      "gConnectionManager" & If(sExeName.EndsWith("32.exe", StringComparison.OrdinalIgnoreCase), "32.exe", ".exe"))
  End Function

  ''' <summary>
  ''' Builds "major.minor" and appends an edition name when the registration code is valid and its
  ''' product number is 151, 152 or 153. If no edition was appended, the short version string stays
  ''' under ten characters and gets a suffix instead: "3.2" becomes "3.2 Free", and a major version
  ''' below 3 such as "2.1" becomes "2.1 Express Edition".
  ''' </summary>
  Private Shared Function GetVersion() As String
    Dim ver As Version = Assembly.GetExecutingAssembly().GetName().Version
    Dim res As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", ver.Major, ver.Minor)
    Dim oldver As Boolean = (ver.Major < 3)
    ver = Nothing
    If DbRegRegistry.IsCodeOK() Then
      Dim pc As New PCode(DbRegRegistry.ProductCode)
      Select Case pc.Product
        Case 151
          res &= " Express Edition"
        Case 152
          res &= " Enterprise Edition"
        Case 153
          res &= " Personal Edition"
      End Select
    End If
    If res.Length < 10 Then
      res &= If(oldver, " Express Edition", " Free")
    End If
    Return res
  End Function

  Private Shared Sub ShowShortHelp()
    ' The help resource is used as a format string, with the version filling its first
    ' placeholder. ReadKey(True) waits for one key without echoing it.
    Console.WriteLine(My.Resources.HelpShort, GetVersion())
    Console.WriteLine()
    Console.WriteLine(My.Resources.PressAnyKeyToQuit)
    Console.ReadKey(True)
  End Sub

  Private Shared Sub ShowHelp()
    Console.WriteLine(My.Resources.Help, GetVersion())
    Console.WriteLine()
    Console.WriteLine(My.Resources.PressAnyKeyToQuit)
    Console.ReadKey(True)
  End Sub

  Private Shared Sub ShowChmHelp()
    Dim sHelpFile As String = CommandLine.FindHelpFile(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "gsqlcmd", ConfigurationHelper.GetAppCulture())
    If String.IsNullOrEmpty(sHelpFile) Then
      Console.WriteLine("gsqlcmd.chm not found")
    Else
      CommandLine.StartProcess(sHelpFile, Nothing)
    End If
  End Sub
  
  ''' <summary>
  ''' Returns False when the program should stop, leaving the exit code in Environment.ExitCode. It
  ''' relies on ExitCode still being 0 on entry, because any nonzero value set above makes it return
  ''' False.
  ''' </summary>
  Private Shared Function CanContinue(ByVal parameters As CommandLineParameters) As Boolean
    If parameters.Count < parameters.MinParameterCount Then
      Console.WriteLine(My.Resources.NotEnoughParameters)
      Environment.ExitCode = 2
    ElseIf parameters.MaxParameterCount > 0 Then
      ' Each parameter past MaxParameterCount is reported with its position. When
      ' MaxParameterCount is 0 or less, no upper limit is checked at all.
      For i As Integer = parameters.MaxParameterCount + 1 To parameters.Count
        Console.WriteLine(My.Resources.ParameterIsNotAllowed, i, parameters(i - 1))
        Environment.ExitCode = 2
      Next
    End If
    ' A "?" switches the mode to Help and stops the scan, so unknown options after it are not
    ' reported. Unknown options before it have already set ExitCode to 2, and that makes the
    ' function return False before help can be shown.
    For Each keyName As String In parameters.UnknownOptions
      If keyName = "?" Then
        If parameters.Mode = CommandLineParameters.Modes.Help Then
          Exit For
        End If
        parameters.Mode = CommandLineParameters.Modes.Help
        Exit For
      End If
      Console.WriteLine(My.Resources.UnknownOption, keyName)
      Environment.ExitCode = 2
    Next

    If Environment.ExitCode <> 0 Then
      Return False
    ElseIf parameters.Count = 1 Then
      ShowShortHelp()
      Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Help Then
      ' "chm" as the second parameter opens the compiled help file instead of printing help to the
      ' console.
      If String.Equals(parameters(2), "chm", StringComparison.OrdinalIgnoreCase) Then
        ShowChmHelp()
      Else
        ShowHelp()
      End If

      Environment.ExitCode = 1
      Return False
    ElseIf parameters.Mode = CommandLineParameters.Modes.Unknown Then
      Console.WriteLine(My.Resources.UnknownMode, parameters(1))
      Environment.ExitCode = 2
      Return False
    End If

    Return True
  End Function

  <STAThread()> _
  Public Shared Sub Main()
    Try
      Dim oldDataVer As Boolean

      Dim ver = Assembly.GetExecutingAssembly().GetName().Version
      ' This must run before CanContinue, because the help screens call GetVersion, which reads
      ' the edition through DbRegRegistry using this key. Versions 3 and above also call
      ' CopyRegInfo with the 2.0 key.
      oldDataVer = ver.Major < 3
      If oldDataVer Then
        DbRegRegistry.ProductAndVersion = "gsqlcmd\2.0"
      Else
        DbRegRegistry.ProductAndVersion = "gsqlcmd\3.0"
        DbRegRegistry.CopyRegInfo("gsqlcmd\2.0")
      End If

      Dim parameters As New CommandLineParameters(Environment.GetCommandLineArgs)

      ' Exit Try still runs the Finally block, so the trace is flushed even when the run stops
      ' after help or an argument error.
      If Not CanContinue(parameters) Then Exit Try

      With parameters

        Select Case .Mode
          Case CommandLineParameters.Modes.AppConfig
            StartConnectionManager(ConfigurationHelper.GetConfigurationFileName())
          Case CommandLineParameters.Modes.UserConfig
            StartConnectionManager(SqlExec.GetUserConfigurationFileName())
          Case CommandLineParameters.Modes.LocalConfig
            StartConnectionManager(ConfigurationHelper.GetLocalConfigurationFileName())
          Case CommandLineParameters.Modes.Connections
            ListConnections()
          Case CommandLineParameters.Modes.CreateSqlCe35
            SqlExec.CreateSqlCeDatabase("System.Data.SqlServerCe.3.5", parameters(2))
          Case CommandLineParameters.Modes.CreateSqlCe40
            SqlExec.CreateSqlCeDatabase("System.Data.SqlServerCe.4.0", parameters(2))
          ' Execute and ExecuteDefault take the same path, and the choice between them is made by
          ' the parser alone.
          Case CommandLineParameters.Modes.Execute, CommandLineParameters.Modes.ExecuteDefault
            SqlExec.ExecuteCommand(.Connection, .SrcFileName, .OutFileName, .InputEncoding, .OutputEncoding, .Formatter)
          Case CommandLineParameters.Modes.Prepare
            SqlExec.PrepareCommand(.Connection, .SrcFileName, .OutFileName, .InputEncoding, .OutputEncoding, False, .Formatter)
          Case CommandLineParameters.Modes.Parse
            SqlExec.PrepareCommand(.Connection, .SrcFileName, .OutFileName, .InputEncoding, .OutputEncoding, True, .Formatter)
          Case CommandLineParameters.Modes.Insert
            ' The Insert, Update, Delete and Merge modes make the same call and differ only in the
            ' CsvOperation value.
            CsvToInsert.MakeInserts(.Connection, .SrcFileName, .OutFileName, .FmtFileName, .Table, CsvToInsert.CsvOperation.Insert, .InsertIdentity, .InsertNulls, .SingleLineSQL, .GroupSize, .InputSeparator, .InputEncoding, .OutputEncoding, .Formatter)
          Case CommandLineParameters.Modes.Update
            CsvToInsert.MakeInserts(.Connection, .SrcFileName, .OutFileName, .FmtFileName, .Table, CsvToInsert.CsvOperation.Update, .InsertIdentity, .InsertNulls, .SingleLineSQL, .GroupSize, .InputSeparator, .InputEncoding, .OutputEncoding, .Formatter)
          Case CommandLineParameters.Modes.Delete
            CsvToInsert.MakeInserts(.Connection, .SrcFileName, .OutFileName, .FmtFileName, .Table, CsvToInsert.CsvOperation.Delete, .InsertIdentity, .InsertNulls, .SingleLineSQL, .GroupSize, .InputSeparator, .InputEncoding, .OutputEncoding, .Formatter)
          Case CommandLineParameters.Modes.Merge
            CsvToInsert.MakeInserts(.Connection, .SrcFileName, .OutFileName, .FmtFileName, .Table, CsvToInsert.CsvOperation.Merge, .InsertIdentity, .InsertNulls, .SingleLineSQL, .GroupSize, .InputSeparator, .InputEncoding, .OutputEncoding, .Formatter)
          Case CommandLineParameters.Modes.Create
            CsvToInsert.MakeCreate(.SrcFileName, .OutFileName, .Fmt, .Table, .Server, .InputSeparator, .InputEncoding, .OutputEncoding)
          Case CommandLineParameters.Modes.FmtPlus
            ' Derives the format file name from the source when none is given. An existing format
            ' file is reused rather than rebuilt, so edits to it carry into the files generated
            ' next. For "data.csv" this produces data.fmt, data.ini and data.create.sql. With
            ' MsSql set it also produces data.select.bulk.sql and data.select.ace.sql, plus
            ' data.insert.bulk.sql and data.insert.ace.sql when a table is given.
            If String.IsNullOrEmpty(.FmtFileName) Then
              .FmtFileName = Path.ChangeExtension(.SrcFileName, ".fmt")
            End If
            If Not File.Exists(.FmtFileName) Then
              CsvToFmt.MakeFmt(.SrcFileName, .FmtFileName, .InputSeparator, .InputEncoding, .OutputEncoding)
            End If
            CsvToFmt.MakeIni(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".ini"), .FmtFileName, .InputSeparator, .InputEncoding, .OutputEncoding)
            CsvToInsert.MakeCreate(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".create.sql"), .FmtFileName, .Table, .Server, .InputSeparator, .InputEncoding, .OutputEncoding)
            If .MsSql Then
              ' Passing Nothing as the table makes these calls produce the "select" variants. The
              ' "insert" variants below pass .Table instead.
              CsvToFmt.MakeBulk(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".select.bulk.sql"), .FmtFileName, Nothing, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
              CsvToFmt.MakeAce(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".select.ace.sql"), .FmtFileName, Nothing, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
              If Not String.IsNullOrEmpty(.Table) Then
                CsvToFmt.MakeBulk(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".insert.bulk.sql"), .FmtFileName, .Table, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
                CsvToFmt.MakeAce(.SrcFileName, Path.ChangeExtension(.SrcFileName, ".insert.ace.sql"), .FmtFileName, .Table, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
              End If
            End If
          Case CommandLineParameters.Modes.Fmt
            CsvToFmt.MakeFmt(.SrcFileName, .OutFileName, .InputSeparator, .InputEncoding, .OutputEncoding)
          Case CommandLineParameters.Modes.Ini
            CsvToFmt.MakeIni(.SrcFileName, .OutFileName, .FmtFileName, .InputSeparator, .InputEncoding, .OutputEncoding)
          Case CommandLineParameters.Modes.Bulk
            CsvToFmt.MakeBulk(.SrcFileName, .OutFileName, .FmtFileName, .Table, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
          Case CommandLineParameters.Modes.Ace
            CsvToFmt.MakeAce(.SrcFileName, .OutFileName, .FmtFileName, .Table, .InsertIdentity, .InputSeparator, .InputEncoding, .OutputEncoding)
          Case CommandLineParameters.Modes.Stamp
            ' The default format gives an eight-digit date, a dash and a six-digit 24-hour time.
            ' The invariant culture keeps the digits and separators the same on every system
            ' locale.
            Dim sTimeStampFormat As String = parameters(2)
            If String.IsNullOrEmpty(sTimeStampFormat) Then
              sTimeStampFormat = "yyyyMMdd-HHmmss"
            End If
            Console.WriteLine(Now.ToString(sTimeStampFormat, CultureInfo.InvariantCulture))
        End Select
      End With

    Catch ex As Exception
      Environment.ExitCode = 3
      ' An ArgumentNullException whose message contains the table-required text prints only that
      ' resource text, not the full exception message.
      If TypeOf ex Is ArgumentNullException AndAlso ex.Message.Contains(My.Resources.TableRequired) Then
        Console.WriteLine(My.Resources.TableRequired)
      Else
        Console.WriteLine(ex.Message)
      End If
    Finally
      ' Flushes any buffered trace output before the process ends. When a debugger is attached, it
      ' waits for Enter so the console window stays open.
      Trace.Flush()
      If Debugger.IsAttached Then
        Console.ReadLine()
      End If
    End Try
  End Sub

End Class
