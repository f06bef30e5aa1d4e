' Supports installing the executing assembly: it writes registry and regasm script files beside
' it, runs reg.exe and regasm.exe without a window, and creates shell shortcuts. Most paths are
' built from the assembly's own location. ExecuteProcess is the shared runner. The reg and regasm
' helpers choose which executables to run from the OS and process bitness, or from the assembly's
' PE platform as reported by GetPlatformName. Failures are mostly returned as False, with the
' exception text in a ByRef message, rather than thrown.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Galtario.Helpers
    Public NotInheritable Class InstallerHelper
#Region "Ctors"
        Private Sub New()
        End Sub
#End Region

#Region "Create Files"
        ''' <summary>
        ''' Writes regFileText into regFileName inside the assembly directory and overwrites any
        ''' existing file. The name is joined with a backslash, so it must be a relative name.
        ''' Caught argument, I/O, access, security and format errors give False with message set to
        ''' the exception text.
        ''' </summary>
        Public Shared Function CreateRegFile(ByVal regFileName As String,
                                             ByVal regFileText As String,
                                             ByRef message As String) As Boolean
            message = Nothing
            Try
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\{1}", GetAssemblyDirectory(), regFileName), regFileText)
                Return True
            Catch ex As ArgumentException
                message = ex.Message
            Catch ex As IOException
                message = ex.Message
            Catch ex As UnauthorizedAccessException
                message = ex.Message
            Catch ex As Security.SecurityException
                message = ex.Message
            Catch ex As NotSupportedException
                message = ex.Message
            End Try
            Return False
        End Function
#End Region

#Region "Execute Commands"
        ''' <summary>
        ''' Runs reg.exe from the system folder first. On a 64-bit OS it runs the command again from
        ''' the other registry view: the SystemX86 copy from a 64-bit process, or the sysnative copy
        ''' from a 32-bit one. The returned Boolean and message come only from the last run.
        ''' </summary>
        Friend Shared Function ExecuteRegCommand(ByVal command As String, ByRef message As String) As Boolean
            Dim dir As String = GetAssemblyDirectory()
            Dim bmark = ExecuteProcess(GetReg(), command, dir, message)
            If Environment.Is64BitOperatingSystem Then
                If Environment.Is64BitProcess Then
                    bmark = ExecuteProcess(GetReg32(), command, dir, message)
                Else
                    bmark = ExecuteProcess(GetReg64(), command, dir, message)
                End If
            End If
            Return bmark
        End Function

        ''' <summary>
        ''' CodeBase is a URI, so LocalPath turns it back into a file path; this can differ from
        ''' Location when the assembly is shadow-copied.
        ''' </summary>
        Public Shared Function GetAssemblyDirectory() As String
            Return Path.GetDirectoryName(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath)
        End Function

        ''' <summary>
        ''' Replaces the assembly extension at the end of the CodeBase URI, so a CodeBase ending in
        ''' "/Addin.dll" becomes ".../Addin.vsto|vstolocal". The length of the extension is measured
        ''' on Location but cut from CodeBase, so both must end in the same extension.
        ''' </summary>
        Friend Shared Function GetAddInManifest() As String
            Dim a As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
            Dim ext As String = Path.GetExtension(a.Location)
            Return a.CodeBase.Substring(0, a.CodeBase.Length - ext.Length) & ".vsto|vstolocal"
        End Function

        Friend Shared Function GetReg() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.System) & "\reg.exe"
        End Function

        Friend Shared Function GetReg32() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) & "\reg.exe"
        End Function

        ''' <summary>
        ''' The sysnative alias resolves only for a 32-bit process on 64-bit Windows, which is the
        ''' only case where ExecuteRegCommand uses it.
        ''' </summary>
        Friend Shared Function GetReg64() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\sysnative\reg.exe"
        End Function

        ''' <summary>
        ''' Starts fileName with the given arguments in workingDirectory and blocks until the
        ''' process exits. True means only that the process started and finished; its exit code is
        ''' not checked. Win32, disposed-object and file-not-found exceptions give False with
        ''' message set. Other exceptions propagate, and the Process is disposed either way.
        ''' </summary>
        Public Shared Function ExecuteProcess(ByVal fileName As String,
                                              ByVal arguments As String,
                                              ByVal workingDirectory As String,
                                              ByRef message As String) As Boolean
            message = Nothing
            Dim p As Process = Nothing
            Try
                ' Hide the console window of the started process.
                p = New Process
                With p.StartInfo
                    .CreateNoWindow = True
                    .ErrorDialog = False
                    ' CreateNoWindow only takes effect without shell execution, and FileName is
                    ' then run as an executable path instead of through a file association.
                    .UseShellExecute = False
                    .FileName = fileName
                    .Arguments = arguments
                    .WorkingDirectory = workingDirectory
                End With
                p.Start()
                p.WaitForExit()
                Return True
            Catch ex As ComponentModel.Win32Exception
                message = ex.Message
            Catch ex As ObjectDisposedException
                message = ex.Message
            Catch ex As IO.FileNotFoundException
                message = ex.Message
            Finally
                If p IsNot Nothing Then
                    p.Dispose()
                End If
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Passes the quoted assembly path followed by command, so "/codebase" becomes
        ''' "\"C:\App\Lib.dll\" /codebase". An x86 or x64 assembly uses only the matching regasm.
        ''' </summary>
        Public Shared Function ExecuteRegasmCommand(ByVal command As String, ByRef message As String) As Boolean
            Dim asm As String = New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath
            Dim args As String = String.Format(CultureInfo.InvariantCulture, """{0}"" {1}", asm, command)
            Dim dir As String = GetAssemblyDirectory()
            Select Case GetPlatformName()
                Case "x86"
                    Return ExecuteProcess(GetRegasm86(), args, dir, message)
                Case "x64"
                    Return ExecuteProcess(GetRegasm64(), args, dir, message)
                ' Reached when GetPlatformName returns Nothing. The 32-bit regasm always runs, and
                ' the 64-bit one also runs on a 64-bit OS; only the last result and message are
                ' returned.
                Case Else
                    Dim bmark As Boolean = ExecuteProcess(GetRegasm86(), args, dir, message)
                    If Environment.Is64BitOperatingSystem Then
                        bmark = ExecuteProcess(GetRegasm64(), args, dir, message)
                    End If
                    Return bmark
            End Select
        End Function

        ''' <summary>
        ''' Writes Register&lt;name&gt;.cmd and Unregister&lt;name&gt;.cmd next to the assembly,
        ''' using the same platform choice as ExecuteRegasmCommand. For "C:\App\Lib.dll" these are
        ''' "C:\App\RegisterLib.cmd" and "C:\App\UnregisterLib.cmd". The message is left unchanged
        ''' on success.
        ''' </summary>
        Public Shared Function CreateRegasmCmd(ByRef message As String) As Boolean
            Dim asm As String = New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath
            Dim registerCmd As New StringBuilder()
            registerCmd.AppendLine("@echo off")
            registerCmd.AppendLine()
            registerCmd.Append("set asm=")
            registerCmd.AppendLine(asm)
            registerCmd.AppendLine()
            ' Copying the header at this point, before any regasm lines exist, gives both scripts
            ' the same echo-off and "set asm=" start.
            Dim unregisterCmd As New StringBuilder(registerCmd.ToString())

            Select Case GetPlatformName()
                Case "x86"
                    registerCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm86(), vbCrLf)
                    unregisterCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm86(), vbCrLf)
                Case "x64"
                    registerCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm64(), vbCrLf)
                    unregisterCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm64(), vbCrLf)
                ' The 32-bit line is always written, and the 64-bit line is added only on a 64-bit
                ' OS, matching the two runs in ExecuteRegasmCommand.
                Case Else
                    registerCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm86(), vbCrLf)
                    unregisterCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm86(), vbCrLf)
                    If Environment.Is64BitOperatingSystem Then
                        registerCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /codebase{1}", GetRegasm64(), vbCrLf)
                        unregisterCmd.AppendFormat(CultureInfo.InvariantCulture, """{0}"" ""%asm%"" /unregister{1}", GetRegasm64(), vbCrLf)
                    End If
            End Select

            Dim dirName As String = Path.GetDirectoryName(asm)
            Dim fileName As String = Path.GetFileNameWithoutExtension(asm)
            Try
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\Register{1}.cmd", dirName, fileName), registerCmd.ToString())
                File.WriteAllText(String.Format(CultureInfo.InvariantCulture, "{0}\Unregister{1}.cmd", dirName, fileName), unregisterCmd.ToString())
                Return True
            Catch ex As ArgumentException
                message = ex.Message
            Catch ex As IOException
                message = ex.Message
            Catch ex As UnauthorizedAccessException
                message = ex.Message
            Catch ex As Security.SecurityException
                message = ex.Message
            Catch ex As NotSupportedException
                message = ex.Message
            End Try
            Return False
        End Function

        Friend Shared Function GetRegasm86() As String
            ' Forces the 32-bit framework folder even when running as 64-bit, so
            ' "...\Framework64\<version>\" becomes "...\Framework\<version>\regasm.exe".
            Return Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory().Replace("\Framework64\", "\Framework\") & "regasm.exe"
        End Function

        Friend Shared Function GetRegasm64() As String
            ' Derives the 64-bit path from the 32-bit one, so both always point at the same
            ' runtime version folder.
            Return GetRegasm86().Replace("\Framework\", "\Framework64\")
        End Function

        Friend Shared Function GetPlatformName() As String
            Return GetPlatformName(Reflection.Assembly.GetExecutingAssembly())
        End Function

        ''' <summary>
        ''' GetPEKind reports the PE flags and the target machine. "x86" needs Required32Bit
        ''' together with I386, and "x64" needs PE32Plus together with AMD64. Any other combination,
        ''' such as an IL-only image, gives Nothing, which the regasm methods treat as a request to
        ''' use both versions.
        ''' </summary>
        Friend Shared Function GetPlatformName(asm As Assembly) As String
            Dim pek As PortableExecutableKinds
            Dim machine As ImageFileMachine
            asm.ManifestModule.GetPEKind(pek, machine)
            If (pek And PortableExecutableKinds.Required32Bit) <> 0 AndAlso machine = ImageFileMachine.I386 Then
                Return "x86"
            ElseIf (pek And PortableExecutableKinds.PE32Plus) <> 0 AndAlso machine = ImageFileMachine.AMD64 Then
                Return "x64"
            End If
            Return Nothing
        End Function
#End Region

#Region "Processing Values"
        ''' <summary>
        ''' Writes one "key=value" line per entry in enumeration order. StringDictionary stores its
        ''' keys in lowercase, so the keys come out lowercased.
        ''' </summary>
        Friend Shared Function GetAsText(ByVal dic As System.Collections.Specialized.StringDictionary) As String
            Dim sb As New StringBuilder()
            For Each key As String In dic.Keys
                sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}{2}", key, dic(key), vbCrLf)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' A nested dictionary prints a "key:" line and then its own entries recursively, without
        ''' indentation, so {a=1, b={c=2}} yields the lines "a=1", "b:" and "c=2". The keys must be
        ''' strings for the For Each cast to succeed, and a Nothing value prints as "key=".
        ''' </summary>
        Friend Shared Function GetAsText(ByVal dic As System.Collections.IDictionary) As String
            Dim sb As New StringBuilder()
            For Each key As String In dic.Keys
                Dim value As Object = dic(key)
                If value IsNot Nothing AndAlso TypeOf value Is System.Collections.IDictionary Then
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}:{1}", key, vbCrLf)
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}", GetAsText(CType(value, System.Collections.IDictionary)))
                Else
                    sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1}{2}", key, value, vbCrLf)
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Returns the variable reference itself, not its value, so the text can be expanded later.
        ''' "%LOCALAPPDATA%" is preferred when that variable is set, then "%APPDATA%". When neither
        ''' is set, the result is still "%LOCALAPPDATA%".
        ''' </summary>
        Public Shared Function GetLocalAppDataVariable() As String
            Dim vars() As String = {"%LOCALAPPDATA%", "%APPDATA%"}
            For Each var As String In vars
                If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable(var.Trim("%"c))) Then
                    Return var
                End If
            Next
            Return "%LOCALAPPDATA%"
        End Function
#End Region

#Region "Create Shortcut"
        ''' <summary>
        ''' An existing file counts as success and is left untouched; this check comes before the
        ''' empty-name tests. An empty fileName or targetPath returns False with message still
        ''' Nothing. The shortcut is built through the late-bound WScript.Shell COM object, so any
        ''' exception is caught into message.
        ''' </summary>
        Public Shared Function CreateShortcut(ByVal fileName As String,
                                              ByVal targetPath As String,
                                              ByVal workingDirectory As String,
                                              ByVal iconLocation As String,
                                              ByRef message As String) As Boolean
            message = Nothing
            If File.Exists(fileName) Then
                Return True
            ElseIf String.IsNullOrEmpty(fileName) Then
                Return False
            ElseIf String.IsNullOrEmpty(targetPath) Then
                Return False
            End If

            Try
                ' http://www.microsoft.com/technet/prodtechnol/winxppro/reskit/c26420.mspx - 26.3.1.1	Creating InternetShortcut Files
                Dim windowsShell = CreateObject("WScript.Shell")
                With windowsShell.CreateShortcut(fileName)
                    .TargetPath = targetPath
                    If Not String.IsNullOrEmpty(workingDirectory) Then
                        .WorkingDirectory = workingDirectory
                    End If
                    ' A target starting with "http" (case-sensitive) that has no icon gets the URL
                    ' icon from Url.dll.
                    If String.IsNullOrEmpty(iconLocation) AndAlso targetPath.StartsWith("http", StringComparison.Ordinal) Then
                        iconLocation = "%SystemRoot%\System32\Url.dll"
                    End If
                    If Not String.IsNullOrEmpty(iconLocation) Then
                        .IconLocation = iconLocation
                    End If
                    .WindowStyle = 1 ' Normal Window (1), Maximized Window (3) or Minimized Window (7)
                    .Save()
                End With
                Return True
            Catch ex As Exception
                message = ex.Message
            End Try
            Return False
        End Function
#End Region

#Region "Create Directories"
        ''' <summary>
        ''' Creates the directory when it is missing. I/O, access, argument and format failures are
        ''' swallowed, so the directory can still be absent afterwards; other exceptions propagate.
        ''' </summary>
        Private Shared Sub CreateDirectoryIfNotExist(ByVal path As String)
            If Not IO.Directory.Exists(path) Then
                Try
                    IO.Directory.CreateDirectory(path)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                Catch ex As ArgumentException
                Catch ex As NotSupportedException
                End Try
            End If
        End Sub
#End Region

    End Class
End Namespace
