Imports System.IO
Imports System.Reflection

''' <summary>
''' Remembers which service URL an input URL resolved to. Only hits are stored, so misses are
''' looked up again each time.
''' </summary>
Friend NotInheritable Class UrlCache
    Private Shared UrlToServiceUrls As New Dictionary(Of String, String)

    Private Sub New()

    End Sub

    ''' <summary>
    ''' If applicable, discovers a ServiceUrl for the given URL. Used for invoking datasource.
    ''' </summary>
    ''' <param name="url">The URL to check.</param>
    ''' <returns>The ServiceUrl.</returns>
    Friend Shared Function GetServiceUrl(url As String) As String
        If (String.IsNullOrEmpty(url)) Then
            Return Nothing
        End If

        ' This value only rejects URLs that cannot be normalised. The lookups below overwrite
        ' it.
        Dim serviceUrl As String = UrlUtils.GetServiceUrl(url)
        If (String.IsNullOrEmpty(serviceUrl)) Then
            Return Nothing
        End If

        'step 1: lookup service URL previously found for the given URL
        If (UrlToServiceUrls.TryGetValue(url, serviceUrl)) Then
            Return serviceUrl
        End If

        'step 2: attempt match on any previously enrolled URL, same host
        If (ServiceUrlCache.FindServiceUrl(url, serviceUrl)) Then
            ' The entry is never refreshed, so it keeps returning this service URL even if
            ' ServiceUrlCache later drops it.
            UrlToServiceUrls.Add(url, serviceUrl)
            Return serviceUrl
        End If

        Return Nothing
    End Function

End Class

Friend NotInheritable Class UrlUtils
    ''' <summary>
    ''' List of known service URLs.
    ''' </summary>
    Private Shared ServiceUrls As List(Of String) = Nothing

    Private Sub New()

    End Sub

    Private Shared Sub LoadServiceUrls()
        ' Loaded once from ServiceUrls.txt beside the assembly, one URL fragment per line. A
        ' missing or unreadable file leaves the list empty, and it is not retried.
        If (ServiceUrls Is Nothing) Then
            ServiceUrls = New List(Of String)()
            Dim filePath = Path.GetDirectoryName(New Uri([Assembly].GetExecutingAssembly().CodeBase).LocalPath) & "\ServiceUrls.txt"
            If File.Exists(filePath) Then
                Try
                    ServiceUrls.AddRange(File.ReadAllLines(filePath))
                Catch ex As ArgumentException
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                Catch ex As NotSupportedException
                Catch ex As Security.SecurityException
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Determines whether or not a url would be valid.
    ''' </summary>
    ''' <param name="url">The url to check.</param>
    ''' <returns>True if the url is valid.</returns>
    Friend Shared Function IsValidUrl(url As String) As Boolean
        If (String.IsNullOrEmpty(url)) Then
            Return False
        End If

        ' Both "http" and "https" pass this prefix test. The Uri constructor then rejects
        ' anything it cannot parse.
        If (Not (url.StartsWith("http", StringComparison.OrdinalIgnoreCase) AndAlso url.Contains("://"))) Then
            Return False
        End If

        Try
            Dim uri As New Uri(url)
            If (uri IsNot Nothing) Then
                Return True
            End If
        Catch ex As ArgumentNullException
        Catch ex As UriFormatException
        End Try

        Return False
    End Function

    Friend Shared Function GetHost(url As String) As String
        If Not IsValidUrl(url) Then
            Return Nothing
        End If

        Return GetHost(New Uri(url))
    End Function

    Friend Shared Function GetHost(uri As Uri) As String
        Return uri.GetComponents(UriComponents.SchemeAndServer, UriFormat.Unescaped)
    End Function

    ''' <summary>
    ''' Appends $metadata to the given serviceUrl.
    ''' </summary>
    ''' <param name="url">The URL to append.</param>
    ''' <returns>The metadata URL.</returns>
    Friend Shared Function GetMetadataUrl(url As String) As String
        If (String.IsNullOrEmpty(url)) Then
            Return Nothing
        End If

        If url.EndsWith("$metadata", StringComparison.OrdinalIgnoreCase) Then
            Return url
        End If

        Return If(url.EndsWith("/", StringComparison.Ordinal), url & "$metadata", url & "/$metadata")
    End Function

    ''' <summary>
    ''' If applicable, discovers a known service URL for the given URL. Used for invoking datasource.
    ''' </summary>
    ''' <param name="url">The URL to check.</param>
    ''' <param name="serviceUrl">The discovered known service URL.</param>
    Friend Shared Function GetKnownServiceUrl(url As String, ByRef serviceUrl As String) As Boolean
        If (String.IsNullOrEmpty(url)) Then
            Return False
        End If

        If (ServiceUrls Is Nothing) Then
            LoadServiceUrls()
        End If

        ' The first entry found anywhere in url wins, so file order decides between
        ' overlapping entries. The entry is returned with a trailing slash.
        For Each entry As String In ServiceUrls
            If (Not String.IsNullOrWhiteSpace(entry) AndAlso url.IndexOf(entry, StringComparison.OrdinalIgnoreCase) >= 0) Then
                serviceUrl = entry
                If (Not serviceUrl.EndsWith("/", StringComparison.Ordinal)) Then
                    serviceUrl = serviceUrl & "/"
                End If
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Gets a service URL from any given URL. Checks for a known service URL.
    ''' </summary>
    ''' <param name="url">The given URL.</param>
    ''' <returns>The discovered service URL.</returns>
    Friend Shared Function GetServiceUrl(url As String) As String
        Dim serviceUrl As String = Nothing
        ' The known list takes precedence over the string rules, and neither step touches the
        ' network.
        If (GetKnownServiceUrl(url, serviceUrl)) Then
            Return serviceUrl
        End If

        Return GetFormalServiceUrlByName(url)
    End Function

    Friend Shared Function GetFormalServiceUrlByName(url As String) As String
        Return UrlUtils.GetFormalServiceUrl(url)
    End Function

    ''' <summary>
    ''' Gets a service URL from any given URL. If a service document or $metadata exists the base url returned, 
    ''' this action will find either one, if not the original url returned.
    ''' </summary>
    ''' <param name="url">The given URL.</param>
    ''' <returns>The discovered service URL.</returns>
    Friend Shared Function GetFormalServiceUrl(url As String) As String
        ' Pure string rules, and the first that applies wins. A URL that is not valid gives
        ' Nothing.
        Dim host As String = GetHost(url)
        If (String.IsNullOrEmpty(host)) Then
            Return Nothing
        End If

        Dim serviceUrl As String = url

        Dim start As Integer = serviceUrl.IndexOf("/$metadata", StringComparison.OrdinalIgnoreCase)
        If (start > 0) Then
            Return serviceUrl.Substring(0, start + 1)
        End If

        'If this Url contains query string
        start = url.IndexOf("?"c)
        If (start > 0) Then
            serviceUrl = serviceUrl.Substring(0, start)
            start = serviceUrl.LastIndexOf("/"c)
            If (start > host.Length) Then
                serviceUrl = serviceUrl.Substring(0, start + 1)
            ElseIf (Not serviceUrl.EndsWith("/", StringComparison.Ordinal)) Then
                serviceUrl = serviceUrl & "/"
            End If
            Return serviceUrl
        End If

        'If this Url contains "~"
        start = url.IndexOf("~"c)
        If (start > 0) Then
            serviceUrl = serviceUrl.Substring(0, start)
            Return serviceUrl
        End If

        'if this Url contains .xml
        start = url.IndexOf(".xml", StringComparison.OrdinalIgnoreCase)
        If (start > 0) Then
            serviceUrl = serviceUrl.Substring(0, start)
            start = serviceUrl.LastIndexOf("/"c)
            If (start > host.Length) Then
                serviceUrl = serviceUrl.Substring(0, start + 1)
            Else
                serviceUrl = host & "/"
            End If
            Return serviceUrl
        End If

        If (Not serviceUrl.EndsWith("/", StringComparison.Ordinal)) Then
            serviceUrl = serviceUrl & "/"
        End If
        Return serviceUrl
    End Function

    Friend Shared Function CanHasNoCredentials(url As String, serviceUrl As String) As Boolean
        If String.Equals(url, serviceUrl, StringComparison.Ordinal) OrElse String.Equals(url.Replace("$metadata", ""), serviceUrl, StringComparison.Ordinal) Then
            Return True
        End If

        Return False
    End Function

End Class
