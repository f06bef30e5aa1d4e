''' <summary>
''' The modes that need neither files nor a web server: help, stamp, sleep and the checks of
''' CanContinue.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoMode_PrintsShortHelp_ExitCode1()
        Dim output As String = Nothing
        ' Run returns the exit code and hands the console text back through output; with no
        ' arguments at all the short help is printed and the exit code is 1, the same as for help.
        Assert.Equal(1, Run(NewWorkFolder(), output))
        Assert.Contains("gwebcmd 3.0", output)
        Assert.Contains("gwebcmd texttocsv", output)
    End Sub

    <Fact>
    Public Sub Help_PrintsOptions_ExitCode1()
        Dim output As String = Nothing
        Assert.Equal(1, Run(NewWorkFolder(), output, "help"))
        Assert.Contains("/RootPath", output)
    End Sub

    <Fact>
    Public Sub Stamp_WritesDateInGivenFormat()
        Dim output As String = Nothing
        Assert.Equal(0, Run(NewWorkFolder(), output, "stamp", "yyyy"))
        Assert.Equal(Date.Now.Year.ToString(), output.Trim())
    End Sub

    <Fact>
    Public Sub Sleep_WaitsTheGivenMilliseconds()
        Dim output As String = Nothing
        Dim watch = Stopwatch.StartNew()
        Assert.Equal(0, Run(NewWorkFolder(), output, "sleep", "700"))
        ' The stopwatch starts before Run, so process start-up is counted too; only a lower bound
        ' can be checked.
        Assert.True(watch.ElapsedMilliseconds >= 700)
    End Sub

    <Fact>
    Public Sub UnknownMode_Message_ExitCode2()
        Dim output As String = Nothing
        Assert.Equal(2, Run(NewWorkFolder(), output, "webtoxyz", "a"))
        Assert.Contains("Unknown mode: webtoxyz", output)
    End Sub

    <Fact>
    Public Sub UnknownOption_Message_ExitCode2()
        Dim output As String = Nothing
        ' The leading slash makes /NoSuchOption an option rather than the format for stamp, and
        ' usage errors like this one end with exit code 2.
        Assert.Equal(2, Run(NewWorkFolder(), output, "stamp", "/NoSuchOption"))
        Assert.Contains("Unknown option: /NoSuchOption", output)
    End Sub

    <Fact>
    Public Sub TooManyParameters_Message_ExitCode2()
        Dim output As String = Nothing
        Assert.Equal(2, Run(NewWorkFolder(), output, "sleep", "1", "2"))
        ' sleep takes one value, so the third argument is rejected, although the message numbers
        ' it 4.
        Assert.Contains("Parameter 4 is not allowed: 2", output)
    End Sub

End Class
