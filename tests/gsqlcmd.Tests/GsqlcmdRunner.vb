''' <summary>
''' Runs gsqlcmd.exe, built beside the tests, through ProgramRunner.
''' </summary>
Friend Module GsqlcmdRunner

    Friend Function NewWorkFolder() As String
        Return NewProgramFolder("gsqlcmd.Tests")
    End Function

    Friend Function Run(ByVal workFolder As String, ByRef output As String, ParamArray args As String()) As Integer
        Return RunProgram(ProgramPath("gsqlcmd.exe"), 120000, workFolder, output, args)
    End Function

End Module
