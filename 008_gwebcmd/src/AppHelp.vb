' Finds a culture-specific compiled HTML help file, keeps its path in shared state, and opens it
' through Windows Forms help; call Load before ShowHelp, which does nothing while no file has been
' found.
Imports System.IO
Imports System.Globalization
Imports System.Windows.Forms

Public NotInheritable Class AppHelp

    Private Sub New()
    End Sub

    Friend Shared Property HelpFile As String = Nothing

    Public Shared Sub Load(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As CultureInfo)
        HelpFile = FindHelpFile(path, baseFileName, cultureInfo)
    End Sub

    Public Shared Function FindHelpFile(ByVal path As String, ByVal baseFileName As String, ByVal cultureInfo As CultureInfo) As String
        If String.IsNullOrEmpty(baseFileName) Then
            Return Nothing
        End If
        If cultureInfo Is Nothing Then
            cultureInfo = New CultureInfo("en-US")
        End If

        ' A trailing .chm in any letter case is removed so the extension is not doubled when it is
        ' added back below.
        If baseFileName.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
            baseFileName = baseFileName.Substring(0, baseFileName.Length - 4)
        End If

        ' Search order for French, for example: -fr, _fr, -en, _en, then no suffix.
        Dim suffixes As New List(Of String)
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then
            suffixes.AddRange(New String() {"-" & cultureInfo.TwoLetterISOLanguageName, "_" & cultureInfo.TwoLetterISOLanguageName})
        End If
        suffixes.AddRange(New String() {"-en", "_en", ""})

        ' The help subfolder is searched with every suffix before the base folder, and the first
        ' file that exists wins.
        For Each subDir As String In New String() {path & "\help", path}
            For Each suffix As String In suffixes
                If File.Exists(subDir & "\" & baseFileName & suffix & ".chm") Then
                    Return subDir & "\" & baseFileName & suffix & ".chm"
                End If
            Next
        Next

        Return Nothing
    End Function

    Public Shared Sub ShowHelp(ByVal parent As Control, ByVal command As HelpNavigator, ByVal parameter As Object)
        If Not String.IsNullOrEmpty(HelpFile) Then Help.ShowHelp(parent, HelpFile, command, parameter)
    End Sub

End Class
