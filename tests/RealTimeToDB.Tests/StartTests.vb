Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' RealTimeToDB.exe started as a user would after a fresh install: a new copy of the program
''' folder, a new home (registry, application data), MONO_IOMAP=all, on the test's display. The
''' window's log messages are read through the TraceApp switch of its configuration file.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub FreshInstall_WindowOpens_TrialOf30Days()
        Dim testDir = Path.GetDirectoryName(New Uri(GetType(StartTests).Assembly.CodeBase).LocalPath)
        ' A fresh GUID folder per run keeps the install and home folders apart from every other
        ' run.
        Dim root = Path.Combine(Path.GetTempPath(), "RealTimeToDB.Tests", Guid.NewGuid().ToString("N"))
        Dim install = Path.Combine(root, "RealTimeToDB")
        Dim home = Path.Combine(root, "home")
        Directory.CreateDirectory(home)
        ' Only the top-level files of the test output folder are copied, and the program runs from
        ' that copy.
        For Each file In Directory.GetFiles(testDir)
            Directory.CreateDirectory(install)
            System.IO.File.Copy(file, Path.Combine(install, Path.GetFileName(file)))
        Next
        Directory.CreateDirectory(Path.Combine(install, "Languages"))
        Dim traceFile = Path.Combine(root, "trace.log")
        Dim configFile = Path.Combine(install, "RealTimeToDB.exe.config")
        Dim config = System.IO.File.ReadAllText(configFile)
        ' TraceApp is switched from 0 to 1; if the configuration spells that element differently,
        ' Replace changes nothing and no messages reach the trace file.
        config = config.Replace("<add name=""TraceApp"" value=""0"" />", "<add name=""TraceApp"" value=""1"" />")
        ' The autoflushing file listener writes each message at once, so the file can be read
        ' while the program runs.
        config = config.Replace("<system.diagnostics>", "<system.diagnostics><trace autoflush=""true""><listeners><add name=""file"" type=""System.Diagnostics.TextWriterTraceListener"" initializeData=""" & traceFile & """ /></listeners></trace>")
        System.IO.File.WriteAllText(configFile, config)

        ' Under Mono the executable is started through the mono launcher with its path as the
        ' argument.
        Dim isMono = Type.GetType("Mono.Runtime") IsNot Nothing
        Dim info As New ProcessStartInfo With {
            .FileName = If(isMono, "mono", Path.Combine(install, "RealTimeToDB.exe")),
            .Arguments = If(isMono, """" & Path.Combine(install, "RealTimeToDB.exe") & """", ""),
            .WorkingDirectory = install,
            .UseShellExecute = False,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' HOME points at the empty home folder, so settings from earlier runs are not found.
        info.EnvironmentVariables("HOME") = home
        Dim errors As New Text.StringBuilder()
        Using p As Process = Process.Start(info)
            ' Standard error lines arrive on a worker thread, so the builder is locked both here
            ' and when it is read.
            AddHandler p.ErrorDataReceived, Sub(s, e)
                                                SyncLock errors
                                                    errors.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
            p.BeginErrorReadLine()
            ' Standard output is read only to drain the pipe so the program cannot block on a full
            ' buffer.
            p.BeginOutputReadLine()
            Dim trace As String = ""
            Dim until = Date.Now.AddSeconds(60)
            ' The loop polls every half second for up to 60 seconds and stops early if the program
            ' exits or the trace shows the trial message.
            Do While Date.Now < until AndAlso Not p.HasExited AndAlso Not trace.Contains("Trial period")
                Thread.Sleep(500)
                If System.IO.File.Exists(traceFile) Then
                    ' FileShare.ReadWrite lets the file be read while the running program still
                    ' holds it open for writing.
                    Using r As New StreamReader(New FileStream(traceFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        trace = r.ReadToEnd()
                    End Using
                End If
            Loop
            ' The running state is captured before Kill; an early exit fails the test with the
            ' program's standard error.
            Dim running = Not p.HasExited
            If running Then p.Kill()
            ' Waiting for exit releases the copied files so the folder can be deleted.
            p.WaitForExit(10000)
            SyncLock errors
                Assert.True(running, "RealTimeToDB.exe ended: " & errors.ToString())
            End SyncLock
            Assert.Contains("App Trial period expires in 30 days", trace)
        End Using
        ' This line runs only when both assertions passed.
        Directory.Delete(root, True)
    End Sub

End Class
