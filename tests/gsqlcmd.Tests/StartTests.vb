Imports System.Text.RegularExpressions

''' <summary>
''' The program starts: help, stamp and the parameter errors through Main.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoParametersPrintsShortHelpWithVersion()
        Dim output As String = Nothing
        ' Without arguments the exit code is 1, and a short help begins with name, version and
        ' edition and points to "gsqlcmd help".
        Dim code = Run(NewWorkFolder(), output)
        Assert.Equal(1, code)
        Assert.StartsWith("gsqlcmd 3.0 Free", output)
        Assert.Contains("gsqlcmd help", output)
    End Sub

    <Fact>
    Public Sub HelpPrintsModesAndOptions()
        Dim output As String = Nothing
        ' help exits with 1 as well, like a run without parameters.
        Dim code = Run(NewWorkFolder(), output, "help")
        Assert.Equal(1, code)
        Assert.Contains("/NoTransaction", output)
        Assert.Contains("connections", output)
    End Sub

    <Fact>
    Public Sub StampPrintsTimeStamp()
        Dim output As String = Nothing
        ' stamp is the one successful mode here: eight digits, a dash and six digits, with only
        ' trailing whitespace after them.
        Dim code = Run(NewWorkFolder(), output, "stamp")
        Assert.Equal(0, code)
        Assert.Matches("^\d{8}-\d{6}\s*$", output)
    End Sub

    <Fact>
    Public Sub UnknownModeGivesExitCode2()
        Dim output As String = Nothing
        Dim code = Run(NewWorkFolder(), output, "nomode")
        Assert.Equal(2, code)
        Assert.Contains("Unknown mode: nomode", output)
    End Sub

    <Fact>
    Public Sub UnknownOptionGivesExitCode2()
        Dim output As String = Nothing
        ' The option is reported without its leading slash.
        Dim code = Run(NewWorkFolder(), output, "stamp", "/NoSuchOption")
        Assert.Equal(2, code)
        Assert.Contains("Unknown option: NoSuchOption", output)
    End Sub

    <Fact>
    Public Sub TooManyParametersGiveExitCode2()
        Dim output As String = Nothing
        ' A parameter past those stamp takes gives exit code 2 and is named in the output.
        Dim code = Run(NewWorkFolder(), output, "stamp", "yyyy", "extra")
        Assert.Equal(2, code)
        Assert.Contains("extra", output)
    End Sub

End Class
