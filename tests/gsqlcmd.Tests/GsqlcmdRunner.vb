Imports System.Diagnostics

''' <summary>
''' Starts gsqlcmd.exe (built beside the tests) as a user does: a child process under Mono with
''' MONO_IOMAP=all, or the exe itself on Windows, in a work folder, with standard input closed.
''' </summary>
Friend Module GsqlcmdRunner

    Friend ReadOnly Property ExePath As String
        Get
            Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(GsqlcmdRunner).Assembly.CodeBase).LocalPath), "gsqlcmd.exe")
        End Get
    End Property

    Friend Function NewWorkFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "gsqlcmd.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Returns the exit code; output gets standard output followed by standard error.
    ''' </summary>
    Friend Function Run(ByVal workFolder As String, ByRef output As String, ParamArray args As String()) As Integer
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
            info.Arguments = """" & ExePath & """ " & quoted
            info.EnvironmentVariables("MONO_IOMAP") = "all"
        Else
            info.FileName = ExePath
            info.Arguments = quoted
        End If
        Using p = Process.Start(info)
            p.StandardInput.Close()
            Dim stdErr = p.StandardError.ReadToEndAsync()
            Dim stdOut = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("gsqlcmd " & quoted)
            End If
            output = stdOut & stdErr.Result
            Return p.ExitCode
        End Using
    End Function

End Module
