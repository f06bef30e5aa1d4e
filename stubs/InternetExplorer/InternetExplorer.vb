' Plain stand-in for Internet Explorer ("InternetExplorer.Application") and the Windows shell
' ("Shell.Application"), the COM servers that gwebcmd's ietotext, ietocsv and printietext drive
' and that can't be had here. It has only the members gwebcmd calls: Navigate2, Visible, Busy,
' LocationURL, Document (documentElement.outerHTML, getElementById(...).value), Quit, and
' Shell.Application.Windows. Pages are loaded over HTTP and nothing is rendered: no window, no
' scripts, no keyboard input. Mono's Interaction.CreateObject finds these classes by their
' ProgId in the *.dll files beside the program.
' Like Internet Explorer's windows, the open windows are seen by every process: each one is a
' file in the temp folder ("InternetExplorer.Windows") holding its URL and its page, and it
' closes on Quit or when the process that opened it has ended.

Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One browser window. A new one has no page until Navigate2.
''' </summary>
<ProgId("InternetExplorer.Application")>
Public Class InternetExplorerApplication

    Private _FileName As String

    Public Sub New()
    End Sub

    Friend Sub New(ByVal fileName As String)
        _FileName = fileName
    End Sub

    Public Property Visible As Boolean

    ''' <summary>
    ''' Pages load before Navigate2 returns, so a window is never busy.
    ''' </summary>
    Public ReadOnly Property Busy As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property LocationURL As String
        Get
            Return WindowRegistry.Read(_FileName).Item1
        End Get
    End Property

    Public ReadOnly Property Document As HtmlDocument
        Get
            If _FileName Is Nothing OrElse Not File.Exists(_FileName) Then Return Nothing
            Return New HtmlDocument(_FileName)
        End Get
    End Property

    ''' <summary>
    ''' Loads url (redirects followed) into this window. Flags (new tab and so on) are ignored:
    ''' the page always opens in this window.
    ''' </summary>
    Public Sub Navigate2(ByVal url As Object, Optional ByVal flags As Object = Nothing, Optional ByVal targetFrameName As Object = Nothing,
                         Optional ByVal postData As Object = Nothing, Optional ByVal headers As Object = Nothing)
        Dim location As String = CStr(url)
        Dim html As String
        Try
            Dim request = CType(WebRequest.Create(location), HttpWebRequest)
            Using response = CType(request.GetResponse(), HttpWebResponse)
                location = response.ResponseUri.AbsoluteUri
                html = ReadText(response)
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            ' Like the browser, an error status shows the page the server sent.
            Using response = CType(ex.Response, HttpWebResponse)
                location = response.ResponseUri.AbsoluteUri
                html = ReadText(response)
            End Using
        Catch ex As WebException
            html = "<html><head><title>This page can't be displayed</title></head><body></body></html>"
        End Try
        If _FileName Is Nothing Then _FileName = WindowRegistry.NewWindow()
        WindowRegistry.Write(_FileName, location, html)
    End Sub

    Public Sub Quit()
        If _FileName IsNot Nothing Then WindowRegistry.Close(_FileName)
    End Sub

    Private Shared Function ReadText(ByVal response As HttpWebResponse) As String
        Dim encoding As Encoding = Encoding.UTF8
        Try
            If Not String.IsNullOrEmpty(response.CharacterSet) Then encoding = Encoding.GetEncoding(response.CharacterSet)
        Catch ex As ArgumentException
        End Try
        Using reader As New StreamReader(response.GetResponseStream(), encoding)
            Return reader.ReadToEnd()
        End Using
    End Function

End Class

''' <summary>
''' The shell: Windows lists the open browser windows of every process.
''' </summary>
<ProgId("Shell.Application")>
Public Class ShellApplication

    Public Function Windows() As IEnumerable
        Return WindowRegistry.OpenWindows().Select(Function(f) New InternetExplorerApplication(f)).ToList()
    End Function

End Class

''' <summary>
''' The page of a window. Changes made through it (element values) are kept in the window.
''' </summary>
Public Class HtmlDocument

    Private ReadOnly _FileName As String

    Friend Sub New(ByVal fileName As String)
        _FileName = fileName
    End Sub

    Public ReadOnly Property documentElement As HtmlElement
        Get
            Return New HtmlElement(_FileName, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no tag has this id.
    ''' </summary>
    Public Function getElementById(ByVal id As String) As HtmlElement
        If HtmlElement.FindTag(WindowRegistry.Read(_FileName).Item2, id) Is Nothing Then Return Nothing
        Return New HtmlElement(_FileName, id)
    End Function

End Class

''' <summary>
''' The whole page (no id) or one tag found by its id.
''' </summary>
Public Class HtmlElement

    Private ReadOnly _FileName As String
    Private ReadOnly _Id As String

    Friend Sub New(ByVal fileName As String, ByVal id As String)
        _FileName = fileName
        _Id = id
    End Sub

    ''' <summary>
    ''' For the page: the text from its html tag on, as the browser has no doctype in it.
    ''' </summary>
    Public ReadOnly Property outerHTML As String
        Get
            Dim html = WindowRegistry.Read(_FileName).Item2
            If _Id Is Nothing Then
                Dim start = html.IndexOf("<html", StringComparison.OrdinalIgnoreCase)
                Return If(start > 0, html.Substring(start), html)
            End If
            Dim tag = FindTag(html, _Id)
            Return If(tag Is Nothing, Nothing, tag.Value)
        End Get
    End Property

    ''' <summary>
    ''' The value attribute of the tag. Setting it writes the attribute into the page.
    ''' </summary>
    Public Property value As String
        Get
            Dim tag = FindTag(WindowRegistry.Read(_FileName).Item2, _Id)
            If tag Is Nothing Then Return Nothing
            Dim attr = Regex.Match(tag.Value, "\svalue\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]*))", RegexOptions.IgnoreCase)
            Return If(attr.Success, WebUtility.HtmlDecode(attr.Groups(2).Value & attr.Groups(3).Value & attr.Groups(4).Value), String.Empty)
        End Get
        Set(ByVal newValue As String)
            Dim window = WindowRegistry.Read(_FileName)
            Dim tag = FindTag(window.Item2, _Id)
            If tag Is Nothing Then Return
            Dim attribute = " value=""" & WebUtility.HtmlEncode(newValue) & """"
            Dim text = Regex.Replace(tag.Value, "\svalue\s*=\s*(""[^""]*""|'[^']*'|[^\s>]*)", "", RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "\s*/?>$", Function(m) attribute & m.Value)
            WindowRegistry.Write(_FileName, window.Item1, window.Item2.Substring(0, tag.Index) & text & window.Item2.Substring(tag.Index + tag.Length))
        End Set
    End Property

    Friend Shared Function FindTag(ByVal html As String, ByVal id As String) As Match
        If String.IsNullOrEmpty(html) OrElse String.IsNullOrEmpty(id) Then Return Nothing
        Dim m = Regex.Match(html, "<[a-z][^>]*\sid\s*=\s*[""']?" & Regex.Escape(id) & "(?=[""'\s/>])[^>]*>", RegexOptions.IgnoreCase)
        Return If(m.Success, m, Nothing)
    End Function

End Class

''' <summary>
''' The open windows, shared by all processes: one file each, named after the process that opened
''' it, holding the URL on the first line and the page after it.
''' </summary>
Friend NotInheritable Class WindowRegistry

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property Folder As String
        Get
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "InternetExplorer.Windows")
            Directory.CreateDirectory(path)
            Return path
        End Get
    End Property

    Friend Shared Function NewWindow() As String
        Return Path.Combine(Folder, Process.GetCurrentProcess().Id & "-" & Guid.NewGuid().ToString("N") & ".window")
    End Function

    Friend Shared Function OpenWindows() As List(Of String)
        Dim result As New List(Of String)
        For Each fileName In Directory.GetFiles(Folder, "*.window").OrderBy(Function(f) File.GetCreationTimeUtc(f))
            If IsOpen(fileName) Then
                result.Add(fileName)
            Else
                Close(fileName)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' A window lives as long as the process that opened it.
    ''' </summary>
    Private Shared Function IsOpen(ByVal fileName As String) As Boolean
        Dim pid As Integer
        If Not Integer.TryParse(Path.GetFileName(fileName).Split("-"c)(0), pid) Then Return False
        Try
            Return Not Process.GetProcessById(pid).HasExited
        Catch ex As ArgumentException
            Return False
        Catch ex As InvalidOperationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' URL and page; both empty for a closed window.
    ''' </summary>
    Friend Shared Function Read(ByVal fileName As String) As Tuple(Of String, String)
        If fileName Is Nothing OrElse Not File.Exists(fileName) Then Return Tuple.Create(String.Empty, String.Empty)
        Dim text = File.ReadAllText(fileName, Encoding.UTF8)
        Dim lineEnd = text.IndexOf(ControlChars.Lf)
        If lineEnd < 0 Then Return Tuple.Create(text, String.Empty)
        Return Tuple.Create(text.Substring(0, lineEnd), text.Substring(lineEnd + 1))
    End Function

    Friend Shared Sub Write(ByVal fileName As String, ByVal url As String, ByVal html As String)
        Dim temp = fileName & ".tmp"
        File.WriteAllText(temp, url & ControlChars.Lf & html, Encoding.UTF8)
        If File.Exists(fileName) Then
            File.Replace(temp, fileName, Nothing)
        Else
            File.Move(temp, fileName)
        End If
    End Sub

    Friend Shared Sub Close(ByVal fileName As String)
        Try
            File.Delete(fileName)
        Catch ex As IOException
        End Try
    End Sub

End Class
