Imports System.Security.Principal

''' <summary>
''' Administrator rights of the running process, and a restart of the program with them.
''' </summary>
Friend NotInheritable Class AdminHelper

    Private Sub New()
    End Sub

    Friend Shared Function IsRunAsAdmin() As Boolean
        Try
            Dim principal As New WindowsPrincipal(WindowsIdentity.GetCurrent())
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch ex As Security.SecurityException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the program again with administrator rights ("runas") and the given arguments, and
    ''' closes this instance. False when the start was refused or failed.
    ''' </summary>
    Friend Shared Function RestartAsAdmin(args As String) As Boolean
        Dim processStartInfo As New ProcessStartInfo()
        processStartInfo.UseShellExecute = True
        processStartInfo.WorkingDirectory = Environment.CurrentDirectory
        processStartInfo.FileName = System.Reflection.Assembly.GetExecutingAssembly().Location
        processStartInfo.Arguments = args
        processStartInfo.Verb = "runas"
        Try
            Process.Start(processStartInfo)
        Catch ex As ComponentModel.Win32Exception
            'The user refused the elevation
            Return False
        Catch ex As InvalidOperationException
            Return False
        Catch ex As IO.FileNotFoundException
            Return False
        End Try
        Application.Exit()
        Return True
    End Function

End Class
