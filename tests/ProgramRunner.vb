Imports System.Diagnostics

''' <summary>
''' Starts a program built beside the tests as a user does: a child process under Mono with
''' MONO_IOMAP=all, or the exe itself on Windows, in a work folder, with standard input closed.
''' Linked into the test projects of the console programs.
''' </summary>
Friend Module ProgramRunner

    Friend Function ProgramPath(ByVal exeName As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(ProgramRunner).Assembly.CodeBase).LocalPath), exeName)
    End Function

    Friend Function NewProgramFolder(ByVal testsName As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), testsName, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Returns the exit code; output gets standard output followed by standard error.
    ''' </summary>
    Friend Function RunProgram(ByVal exePath As String, ByVal timeout As Integer, ByVal workFolder As String, ByRef output As String, ByVal args As String()) As Integer
        Dim quoted = String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))
        Dim info As New ProcessStartInfo With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .WorkingDirectory = workFolder
        }
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            info.FileName = "mono"
            info.Arguments = """" & exePath & """ " & quoted
            info.EnvironmentVariables("MONO_IOMAP") = "all"
        Else
            info.FileName = exePath
            info.Arguments = quoted
        End If
        Using p = Process.Start(info)
            p.StandardInput.Close()
            Dim stdErr = p.StandardError.ReadToEndAsync()
            Dim stdOut = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(timeout) Then
                p.Kill()
                Throw New TimeoutException(Path.GetFileNameWithoutExtension(exePath) & " " & quoted)
            End If
            output = stdOut & stdErr.Result
            Return p.ExitCode
        End Using
    End Function

End Module
