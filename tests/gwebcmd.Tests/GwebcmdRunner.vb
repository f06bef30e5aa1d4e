Imports System.Diagnostics

''' <summary>
''' Runs gwebcmd.exe, copied beside the tests, as a user would: a child process under the same
''' Mono (or directly on Windows), in a working folder, with MONO_IOMAP=all.
''' </summary>
Friend Module GwebcmdRunner

    Friend ReadOnly Property ExePath As String
        Get
            Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(GwebcmdRunner).Assembly.CodeBase).LocalPath), "gwebcmd.exe")
        End Get
    End Property

    Friend Function NewWorkFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "gwebcmd.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Returns the exit code; output holds standard output and standard error.
    ''' </summary>
    Friend Function Run(ByVal workFolder As String, ByRef output As String, ParamArray args As String()) As Integer
        Dim isMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim quoted = String.Join(" ", args.Select(Function(a) """" & a.Replace("""", "\""") & """"))
        Dim info As New ProcessStartInfo With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .WorkingDirectory = workFolder
        }
        If isMono Then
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
            If Not p.WaitForExit(60000) Then
                p.Kill()
                Throw New TimeoutException("gwebcmd " & quoted)
            End If
            output = stdOut & stdErr.Result
            Return p.ExitCode
        End Using
    End Function

End Module
