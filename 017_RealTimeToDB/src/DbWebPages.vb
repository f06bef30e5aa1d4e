' Opens product web pages: OpenWebPage appends a page name to the language-specific base address
' from GetWebsiteUrl and launches it through the shell, reporting a failure as False rather than
' throwing.
Imports System
Imports System.IO
Imports System.Diagnostics

Friend NotInheritable Class DbWebPages

    Private Sub New()
    End Sub

    Friend Shared Function OpenWebPage(name As String) As Boolean
        Dim url As String = GetWebsiteUrl() + name
        Try
            Process.Start(url)
            Return True
        Catch ex As ComponentModel.Win32Exception
            'Cannot find the shell application
            Return False
        Catch ex As ObjectDisposedException
            'The process corresponding to the Process component has exited
            Return False
        Catch ex As FileNotFoundException
            'The file is not found
            Return False
        End Try
    End Function

    Friend Shared Function GetWebsiteUrl() As String
        Dim isoLang As String = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
        ' Only a Russian interface gets the Russian site and any other language the default one;
        ' both bases end with a slash, so page names should not begin with one.
        If isoLang = "ru" Then
            Return "http://ru.product-site.example/"
        Else
            Return "http://www.product-site.example/"
        End If
    End Function

End Class
