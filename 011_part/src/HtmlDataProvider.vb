' Turns a URL key, optionally with a positive integer position key, into a cache file name and a
' download URL, then parses the cached HTML into a values dictionary. GetDataKey relies on the
' shared cache directory that Initialize stores, so Initialize must run first. GetDataFromFile
' reads the file through ProviderHelper.GetFileText and collects page headers for one key, or the
' value at the given position for two keys.
Imports System.Globalization
Imports System.Text

Public Class HtmlDataProvider
    Implements IDataProvider3

    ''' <summary>
    ''' Shared by every instance, so the latest Initialize call that carries this setting applies to
    ''' all of them.
    ''' </summary>
    Private Shared DataCacheDirectory As String

    Private Shared Function GetCacheFileName(url As String, dir As String) As String

        Dim filename As New StringBuilder(url)
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars
            filename.Replace(c, "%" & Asc(c).ToString("x2", CultureInfo.InvariantCulture))
        Next

        ' Stays under the 260-character Windows path limit once the caller adds its four-character
        ' extension. Longer names fall back to a fixed-length hash.
        If System.IO.Path.Combine(dir, filename.ToString).Length + 4 < 260 Then
            Return filename.ToString
        End If

        ' avoiding filenames that are too long - replace with MD5 hash of the url
        Dim b = Encoding.UTF8.GetBytes(url)
        Using md5 = System.Security.Cryptography.MD5.Create()
            Dim hash = md5.ComputeHash(b)
            ' The builder still holds the escaped URL, so it is emptied before the 32 lowercase
            ' hex digits of the 16-byte hash are written.
            filename.Clear()
            For i = 0 To hash.Length - 1
                filename.Append(hash(i).ToString("x2", CultureInfo.InvariantCulture))
            Next
        End Using
        Return filename.ToString
    End Function


    Public Sub Initialize(settings As System.Collections.Generic.IDictionary(Of String, Object)) Implements IDataProvider3.Initialize
        If settings IsNot Nothing Then
            If settings.ContainsKey("DataCacheDirectory") Then
                DataCacheDirectory = CStr(settings("DataCacheDirectory"))
            End If
        End If
    End Sub

    Public Sub GetSynonyms(synonyms As System.Collections.Generic.IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms

    End Sub

    Public Function GetDataKey(keys As System.Collections.Generic.IList(Of String)) As String Implements IDataProvider3.GetDataKey

        If keys Is Nothing OrElse keys.Count < 1 OrElse keys.Count > 2 Then
            Return Nothing
        End If

        Try
            ' Only absolute URIs pass here: the Uri constructor throws on relative or malformed
            ' text, and the Catch turns that into Nothing.
            If New Uri(keys(0)) Is Nothing Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        ' The second key does not enter the name, so both key forms for one URL share one cache
        ' file.
        Return GetCacheFileName(keys(0), DataCacheDirectory) & ".htm"
    End Function

    Public Function GetDataUrl(keys As System.Collections.Generic.IList(Of String)) As String Implements IDataProvider3.GetDataUrl
        If keys Is Nothing OrElse keys.Count < 1 OrElse keys.Count > 2 Then
            Return Nothing
        End If
        Return keys(0)
    End Function

    ''' <summary>
    ''' Returns -1 for bad arguments or a position search that found nothing, -10 for an unreadable
    ''' or empty file, and 0 otherwise.
    ''' </summary>
    Public Function GetDataFromFile(keys As System.Collections.Generic.IList(Of String), values As System.Collections.Generic.IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider3.GetDataFromFile

        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 2 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
            Return -1
        End If

        ' get file content
        Dim html = ProviderHelper.GetFileText(fileName)
        If String.IsNullOrEmpty(html) Then
            Return -10
        End If

        If keys.Count = 1 Then

            ' parse html headers
            HtmlHelper.ParseHtmlHeaders(html, values)

        Else

            ' parse html for the searched value
            Dim ind As Integer
            ' A non-numeric or non-positive position skips parsing, and the count check below then
            ' decides the result.
            If Integer.TryParse(keys(1), NumberStyles.Integer, CultureInfo.InvariantCulture, ind) AndAlso ind > 0 Then
                HtmlHelper.ParseHtmlText(html, keys(0), ind, values)
            End If

            ' stop if the provider found no data
            If values.Count = 0 Then
                ' Only the two-key path marks empty results this way; the one-key path returns 0
                ' whatever the headers gave.
                values("rtd_StaticValues") = 1
                Return -1
            End If
        End If

        Return 0
    End Function

End Class
