Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Logons: the connection wizard, the OAuth consent and token exchange, stored logons. A local
''' server stands for the web service and its OAuth provider. The consent dialog's browser has no
''' engine under Mono, so the tests hand it the redirect the provider would send.
''' </summary>
Public Class LogonTests

    Private Shared Function Form(ByVal body As String) As Dictionary(Of String, String)
        Return body.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="c}, 2)).
            ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) Uri.UnescapeDataString(If(p.Length > 1, p(1), "")))
    End Function

    Private Shared Function OAuthHeader(ByVal header As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        If header Is Nothing OrElse Not header.StartsWith("OAuth ", StringComparison.Ordinal) Then Return values
        For Each m As Match In Regex.Matches(header, "(\w+)=""([^""]*)""")
            values(m.Groups(1).Value) = Uri.UnescapeDataString(m.Groups(2).Value)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Checks an OAuth 1.0 HMAC-SHA1 signature as the provider does (RFC 5849).
    ''' </summary>
    Private Shared Function SignedWith(ByVal request As HttpListenerRequest, ByVal values As Dictionary(Of String, String), ByVal consumerSecret As String, ByVal tokenSecret As String) As Boolean
        Dim signature As String = Nothing
        If Not values.TryGetValue("oauth_signature", signature) Then Return False
        Dim pieces = values.Where(Function(p) p.Key <> "oauth_signature" AndAlso p.Key <> "realm").
            Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)).OrderBy(Function(p) p, StringComparer.Ordinal)
        Dim url = request.Url.Scheme & "://" & request.Url.Host & ":" & request.Url.Port & request.Url.AbsolutePath
        Dim base = request.HttpMethod & "&" & Uri.EscapeDataString(url) & "&" & Uri.EscapeDataString(String.Join("&", pieces))
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(Uri.EscapeDataString(consumerSecret) & "&" & Uri.EscapeDataString(tokenSecret)))
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(base))) = signature
        End Using
    End Function

    Private Shared Function Protect(ByVal text As String) As String
        Return WebAuthSecurity.Protect(WebAuthSecurity.StringToSecureString(text))
    End Function

    <Fact>
    Public Sub WebToText_401_WizardGetsOAuth2Token_StoresIt_LaterRunUsesIt()
        Using server As New LocalWebServer()
            Dim b = server.BaseUrl
            server.AddRoute("data.txt", Function(request, body, response)
                                            If request.Headers("Authorization") = "Bearer tok2" Then Return "rows: 42"
                                            response.StatusCode = 401
                                            Return "no"
                                        End Function)
            server.AddRoute("token", Function(request, body, response)
                                         Dim f = Form(body)
                                         If f("grant_type") = "authorization_code" AndAlso f("code") = "abc" AndAlso f("client_id") = "cid" AndAlso f("client_secret") = "sec" Then
                                             response.ContentType = "application/json"
                                             Return "{""access_token"":""tok2"",""token_type"":""bearer"",""expires_in"":""3600""}"
                                         End If
                                         response.StatusCode = 400
                                         Return "bad"
                                     End Function)
            Dim work = NewWorkFolder()
            ' The provider the user set up before, still without client id and secret.
            File.WriteAllText(Path.Combine(work, "UserOAuthProviders.txt"),
                "[{""AccessUrl"":""" & b & "token"",""AuthorizationUrl"":""" & b & "authorize"",""Domains"":[""" & b.Substring(7) & """],""IsUserKey"":true," &
                """ProviderName"":""LocalAuth"",""RedirectUrl"":""" & b & "callback"",""ResponseType"":1,""Version"":2}]")
            Dim consents As New List(Of String)
            Dim stage = 0
            Dim savedDirectory = Environment.CurrentDirectory
            Environment.CurrentDirectory = work
            Try
                Dim parameters As New CommandLineParameters({"gwebcmd.exe", "webtotext", b & "data.txt", "out.txt"})
                RunWithForms(
                    Sub() WebCmd.WebToText(parameters.Parameter(2), parameters.PostData, parameters.RequestParameters, parameters.Pages, parameters.NoLogon,
                                           parameters.ReLogon, parameters.Delay, parameters.FileNameParameter(3), parameters.OutputEncoding),
                    Sub(f)
                        If CloseMessageBox(f) Then Return
                        If TypeOf f Is FormAuthWebBrowser AndAlso f.Visible AndAlso stage = 1 Then
                            stage = 2
                            consents.Add(f.Text)
                            CompleteDocument(CType(f, FormAuthWebBrowser).WebBrowser, b & "callback?code=abc")
                        ElseIf TypeOf f Is FormConnect AndAlso f.Visible AndAlso stage = 0 Then
                            Dim page = CType(CType(f, FormConnect).SelectedPage, PageConnectWeb)
                            IO.File.AppendAllText("/tmp/robot.log", "page " & page.LabelDiscovering.Visible & " [" & CStr(page.ComboBoxOAuthProvider.SelectedValue) & "] " & page.ComboBoxOAuthProvider.Text & " / " & page.ConnectionData.Connection.ServiceUrl & " / " & page.ConnectionData.Connection.AuthProvider & vbLf)
                            If page.LabelDiscovering.Visible OrElse page.ConnectionData.Connection.ServiceUrl Is Nothing Then Return
                            If Not Equals(page.ComboBoxOAuthProvider.SelectedValue, "LocalAuth") Then
                                ' Mono's binding does not show the discovered provider: the user picks it.
                                page.ComboBoxOAuthProvider.SelectedIndex = page.OAuthProviders.ToList().FindIndex(Function(p) p.ProviderName = "LocalAuth")
                                SelectionCommitted(page.ComboBoxOAuthProvider)
                                Return
                            End If
                            stage = 1
                            ' The user types client id and secret and leaves each box.
                            page.TextBoxClientId.Text = "cid"
                            page.TextBoxClientId.DataBindings("Text").WriteValue()
                            page.TextBoxClientSecret.Text = "sec"
                            page.TextBoxClientSecret.DataBindings("Text").WriteValue()
                            page.ButtonTestWebConnection.PerformClick()
                            Assert.True(CType(f, FormConnect).ButtonFinish.Enabled)
                            CType(f, FormConnect).ButtonFinish.PerformClick()
                        End If
                    End Sub)
            Finally
                Environment.CurrentDirectory = savedDirectory
            End Try
            Assert.Equal(1, consents.Count)
            Assert.Equal("rows: 42", File.ReadAllText(Path.Combine(work, "out.txt")))
            Assert.Contains("AuthDataOAuth2{", File.ReadAllText(Path.Combine(work, "UserAuthData.txt")))
            Assert.Contains("""ClientId"":""cid""", File.ReadAllText(Path.Combine(work, "UserOAuthProviders.txt")))
            ' A later run, without the wizard, signs in with what was stored.
            Dim output As String = Nothing
            Assert.Equal(0, Run(work, output, "webtotext", b & "data.txt", "again.txt", "/NoLogon"))
            Assert.Equal("rows: 42", File.ReadAllText(Path.Combine(work, "again.txt")))
        End Using
    End Sub

End Class
