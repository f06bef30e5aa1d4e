''' <summary>
''' Runs gwebcmd.exe, copied beside the tests, through ProgramRunner.
''' </summary>
Friend Module GwebcmdRunner

    Friend ReadOnly Property ExePath As String
        Get
            ' Tests that must place files beside the program build their paths from this one.
            Return ProgramPath("gwebcmd.exe")
        End Get
    End Property

    Friend Function NewWorkFolder() As String
        Return NewProgramFolder("gwebcmd.Tests")
    End Function

    Friend Function Run(ByVal workFolder As String, ByRef output As String, ParamArray args As String()) As Integer
        ' Each run may take up to 60000 ms.
        Return RunProgram(ExePath, 60000, workFolder, output, args)
    End Function

End Module
