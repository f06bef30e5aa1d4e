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

    ''' <summary>
    ''' Parses a form-encoded body into a dictionary: split on &amp;, each pair on its first = only,
    ''' names and values unescaped, and a pair with no = gets an empty value, e.g. "code=abc&amp;x"
    ''' gives code=abc and x="". A + stays a plus sign, and a name given twice makes ToDictionary
    ''' throw.
    ''' </summary>
    Private Shared Function Form(ByVal body As String) As Dictionary(Of String, String)
        Return body.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="c}, 2)).
            ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) Uri.UnescapeDataString(If(p.Length > 1, p(1), "")))
    End Function

    ''' <summary>
    ''' Reads the name="value" pairs of an OAuth Authorization header; a null header or another
    ''' scheme gives an empty dictionary, so callers check ContainsKey before indexing.
    ''' </summary>
    Private Shared Function OAuthHeader(ByVal header As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        If header Is Nothing OrElse Not header.StartsWith("OAuth ", StringComparison.Ordinal) Then Return values
        For Each m As Match In Regex.Matches(header, "(\w+)=""([^""]*)""")
            ' Values are percent-decoded, and a repeated name keeps its last value.
            values(m.Groups(1).Value) = Uri.UnescapeDataString(m.Groups(2).Value)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Checks an OAuth 1.0 HMAC-SHA1 signature as the provider does (RFC 5849).
    ''' </summary>
    Private Shared Function SignedWith(ByVal request As HttpListenerRequest, ByVal values As Dictionary(Of String, String), ByVal consumerSecret As String, ByVal tokenSecret As String) As Boolean
        Dim signature As String = Nothing
        ' A request with no signature fails the check.
        If Not values.TryGetValue("oauth_signature", signature) Then Return False
        ' The base parameters are every OAuth value except the signature and realm, each name and
        ' value percent-encoded, joined as name=value and sorted ordinally; query parameters are
        ' not added, and the URLs signed here carry none.
        Dim pieces = values.Where(Function(p) p.Key <> "oauth_signature" AndAlso p.Key <> "realm").
            Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(p.Value)).OrderBy(Function(p) p, StringComparer.Ordinal)
        ' The base URL is the scheme, host, the port (always written) and the path, with no query.
        Dim url = request.Url.Scheme & "://" & request.Url.Host & ":" & request.Url.Port & request.Url.AbsolutePath
        ' The base string is the method, the encoded URL and the encoded parameter list, joined by
        ' &.
        Dim base = request.HttpMethod & "&" & Uri.EscapeDataString(url) & "&" & Uri.EscapeDataString(String.Join("&", pieces))
        ' The key is the encoded consumer secret, &, and the encoded token secret; at the
        ' request-token step there is no token secret yet, so only the consumer part comes before
        ' the &.
        Using hmac As New HMACSHA1(Encoding.ASCII.GetBytes(Uri.EscapeDataString(consumerSecret) & "&" & Uri.EscapeDataString(tokenSecret)))
            ' The Base64 of the digest must equal the sent signature exactly.
            Return Convert.ToBase64String(hmac.ComputeHash(Encoding.ASCII.GetBytes(base))) = signature
        End Using
    End Function

    Private Shared Function Protect(ByVal text As String) As String
        ' Encrypts a secret the way stored logons hold it, so the files written by these tests
        ' read as the program's own.
        Return WebAuthSecurity.Protect(WebAuthSecurity.StringToSecureString(text))
    End Function

    <Fact>
    Public Sub WebToText_401_WizardGetsOAuth2Token_StoresIt_LaterRunUsesIt()
        Using server As New LocalWebServer()
            Dim b = server.BaseUrl
            server.AddRoute("data.txt", Function(request, body, response)
                                            ' Only the token issued by the token route passes;
                                            ' anything else gets 401, which starts the wizard.
                                            If request.Headers("Authorization") = "Bearer tok2" Then Return "rows: 42"
                                            response.StatusCode = 401
                                            Return "no"
                                        End Function)
            server.AddRoute("token", Function(request, body, response)
                                         Dim f = Form(body)
                                         ' The exchange succeeds only with code abc from the
                                         ' consent redirect and the client id and secret the
                                         ' wizard types in.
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
            ' consents counts the consent dialogs answered; stage is 0 while the wizard is being
            ' filled, 1 once a consent is due, and 2 after it is answered.
            Dim consents = 0
            Dim stage = 0
            Dim savedDirectory = Environment.CurrentDirectory
            ' The in-process call finds UserOAuthProviders.txt and writes out.txt and
            ' UserAuthData.txt relative to the current directory, so that directory is switched to
            ' the work folder here and restored in Finally.
            Environment.CurrentDirectory = work
            Try
                ' Index 0 is the program name, so Parameter(2) is the URL and FileNameParameter(3)
                ' the output file.
                Dim parameters As New CommandLineParameters({"gwebcmd.exe", "webtotext", b & "data.txt", "out.txt"})
                RunWithForms(
                    Sub() WebCmd.WebToText(parameters.Parameter(2), parameters.PostData, parameters.RequestParameters, parameters.Pages, parameters.NoLogon,
                                           parameters.ReLogon, parameters.Delay, parameters.FileNameParameter(3), parameters.OutputEncoding),
                    Sub(f)
                        ' A message box gets its default button, and nothing else is done on this
                        ' tick.
                        If CloseMessageBox(f) Then Return
                        ' The consent browser is completed only once, after the wizard has set the
                        ' credentials (stage 1), with the redirect that carries code abc.
                        If TypeOf f Is FormAuthWebBrowser AndAlso f.Visible AndAlso stage = 1 Then
                            stage = 2
                            consents += 1
                            CompleteDocument(CType(f, FormAuthWebBrowser).WebBrowser, b & "callback?code=abc")
                        ElseIf TypeOf f Is FormConnect AndAlso f.Visible AndAlso stage = 0 Then
                            Dim page = CType(CType(f, FormConnect).SelectedPage, PageConnectWeb)
                            ' Waits for a later tick until discovery is over and the service URL
                            ' is known.
                            If page.LabelDiscovering.Visible OrElse page.ConnectionData.Connection.ServiceUrl Is Nothing Then Return
                            ' If the list has not chosen LocalAuth, it is selected and committed
                            ' as a pick by hand, and the step goes on at the next tick.
                            If Not Equals(page.ComboBoxOAuthProvider.SelectedValue, "LocalAuth") Then
                                ' When the list does not show the discovered provider (so under Mono), the user picks it.
                                page.ComboBoxOAuthProvider.SelectedIndex = page.OAuthProviders.ToList().FindIndex(Function(p) p.ProviderName = "LocalAuth")
                                SelectionCommitted(page.ComboBoxOAuthProvider)
                                Return
                            End If
                            ' The stage moves on before the clicks, so the consent dialog they
                            ' open is handled.
                            stage = 1
                            ' The user types client id and secret and leaves each box.
                            page.TextBoxClientId.Text = "cid"
                            ' WriteValue pushes the text into the bound data at once, as leaving
                            ' the box would.
                            page.TextBoxClientId.DataBindings("Text").WriteValue()
                            page.TextBoxClientSecret.Text = "sec"
                            page.TextBoxClientSecret.DataBindings("Text").WriteValue()
                            ' Clicks run after this tick, so the dialogs they open get ticks too.
                            f.BeginInvoke(New Action(Sub()
                                                         ' The test request hits the 401 and opens the
                                                         ' consent; Finish is clicked only if it became
                                                         ' enabled.
                                                         page.ButtonTestWebConnection.PerformClick()
                                                         If CType(f, FormConnect).ButtonFinish.Enabled Then CType(f, FormConnect).ButtonFinish.PerformClick()
                                                     End Sub))
                        End If
                    End Sub)
            Finally
                ' Restored even when the wizard fails or times out.
                Environment.CurrentDirectory = savedDirectory
            End Try
            Assert.Equal(1, consents)
            Assert.Equal("rows: 42", File.ReadAllText(Path.Combine(work, "out.txt")))
            ' The token is stored as an OAuth2 logon, and the typed client id is saved into the
            ' provider file.
            Assert.Contains("AuthDataOAuth2{", File.ReadAllText(Path.Combine(work, "UserAuthData.txt")))
            Assert.Contains("""ClientId"":""cid""", File.ReadAllText(Path.Combine(work, "UserOAuthProviders.txt")))
            ' A later run, without the wizard, signs in with what was stored.
            Dim output As String = Nothing
            ' /NoLogon rules out the wizard, so the stored token alone must sign the request.
            Assert.Equal(0, Run(work, output, "webtotext", b & "data.txt", "again.txt", "/NoLogon"))
            Assert.Equal("rows: 42", File.ReadAllText(Path.Combine(work, "again.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub OAuth1_ConsentVerifier_SignedTokenExchange_SignedRequest()
        Using server As New LocalWebServer()
            Dim b = server.BaseUrl
            server.AddRoute("o1/request_token", Function(request, body, response)
                                                    Dim f = Form(body)
                                                    ' Request-token step: the form body carries
                                                    ' oauth_callback and a signature made with the
                                                    ' consumer secret only.
                                                    If f("oauth_callback") = b & "o1/callback" AndAlso SignedWith(request, f, "cs1", "") Then Return "oauth_token=rt1&oauth_token_secret=rts1&oauth_callback_confirmed=true"
                                                    response.StatusCode = 401
                                                    Return "bad"
                                                End Function)
            server.AddRoute("o1/access_token", Function(request, body, response)
                                                   Dim f = Form(body)
                                                   ' Access-token step: signed with the request-token
                                                   ' secret rts1 and carrying the verifier v1 from the
                                                   ' callback.
                                                   If f("oauth_token") = "rt1" AndAlso f("oauth_verifier") = "v1" AndAlso SignedWith(request, f, "cs1", "rts1") Then Return "oauth_token=at1&oauth_token_secret=ats1&oauth_expires_in=3600"
                                                   response.StatusCode = 401
                                                   Return "bad"
                                               End Function)
            server.AddRoute("o1/data.txt", Function(request, body, response)
                                               Dim h = OAuthHeader(request.Headers("Authorization"))
                                               ' The data request sends its OAuth values in the
                                               ' Authorization header, signed with the access-token
                                               ' secret ats1.
                                               If h.ContainsKey("oauth_token") AndAlso h("oauth_token") = "at1" AndAlso SignedWith(request, h, "cs1", "ats1") Then Return "signed ok"
                                               response.StatusCode = 401
                                               Return "no"
                                           End Function)
            ' Registers version 1 in process with consumer key ck1, secret cs1, the callback, the
            ' request, authorize and access URLs, and the domain prefix that the data URL matches.
            WebAuthClient.AddOAuthProvider("Local1", OAuthVersion.V1, True, "gwebcmd", "ck1", WebAuthSecurity.StringToSecureString("cs1"), b & "o1/callback",
                                           b & "o1/request_token", b & "o1/authorize", b & "o1/access_token", OAuthResponseType.None, {b.Substring(7) & "o1/"})
            Dim consents = 0
            Dim status As Integer
            Dim text As String = Nothing
            ' The wizard's Test Connection request: the provider's consent page answers with the
            ' verifier on the redirect URL.
            RunWithForms(Sub() status = WebAuthClient.GetUrlResponseText(b & "o1/data.txt", Nothing, Nothing, 0, text, True),
                         Sub(f)
                             ' The consent is answered once, with the redirect the provider sends:
                             ' the request token plus the verifier.
                             If TypeOf f Is FormAuthWebBrowser AndAlso f.Visible AndAlso consents = 0 Then
                                 consents += 1
                                 CompleteDocument(CType(f, FormAuthWebBrowser).WebBrowser, b & "o1/callback?oauth_token=rt1&oauth_verifier=v1")
                             End If
                         End Sub)
            Assert.Equal(1, consents)
            ' A status of 200 means the single call ran the whole chain: request token, consent,
            ' access token and the signed data request.
            Assert.Equal(200, status)
            Assert.Equal("signed ok", text)
        End Using
    End Sub

    <Fact>
    Public Sub StoredLogons_FiveKinds_SignLaterRuns_AndSurviveTheirRewrite()
        Using server As New LocalWebServer()
            Dim b = server.BaseUrl
            ' The Basic value for user1:pass1, matching the Windows logon stored below.
            Dim basic = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("user1:pass1"))
            ' Each route answers "<name> ok" when its check passes; otherwise it sends 401 with a
            ' Basic challenge.
            Dim route = Sub(name As String, accepted As Func(Of HttpListenerRequest, Boolean))
                            server.AddRoute(name & "/data.txt", Function(request, body, response)
                                                                    If accepted(request) Then Return name & " ok"
                                                                    response.StatusCode = 401
                                                                    response.AddHeader("WWW-Authenticate", "Basic realm=""local""")
                                                                    Return "no"
                                                                End Function)
                        End Sub
            route("win", Function(r) r.Headers("Authorization") = basic)
            route("forms", Function(r) r.Headers("Cookie") = "auth=c1")
            ' Needs the stored token t1 and a signature made with consumer secret cs1 and token
            ' secret ts1.
            route("oauth1", Function(r) OAuthHeader(r.Headers("Authorization")).Contains(New KeyValuePair(Of String, String)("oauth_token", "t1")) AndAlso
                                        SignedWith(r, OAuthHeader(r.Headers("Authorization")), "cs1", "ts1"))
            route("oauth2", Function(r) r.Headers("Authorization") = "Bearer t2")
            ' none accepts every request.
            route("none", Function(r) True)
            Dim work = NewWorkFolder()
            ' UserAuthData.txt alternates a URL prefix line and a logon line, with each secret
            ' encrypted through Protect.
            File.WriteAllText(Path.Combine(work, "UserAuthData.txt"), String.Join(vbCrLf,
                b & "win/", "AuthDataWindows{""PasswordEncrypted"":""" & Protect("pass1") & """,""UserName"":""user1""}",
                b & "forms/", "AuthDataForms{""AuthCookieEncrypted"":""" & Protect("auth=c1") & """}",
                b & "oauth1/", "AuthDataOAuth1{""ProviderName"":""Stored1"",""oauth_token"":""t1"",""oauth_token_secret_encrypted"":""" & Protect("ts1") & """}",
                b & "oauth2/", "AuthDataOAuth2{""ProviderName"":""Stored2"",""access_token_encrypted"":""" & Protect("t2") & """,""token_type"":""bearer""}",
                b & "none/", "AuthDataNone{""Tested"":true,""TestedRoot"":true}"))
            ' The OAuth2 provider with client id ck2 and the encrypted client secret cs2.
            File.WriteAllText(Path.Combine(work, "UserOAuthProviders.txt"),
                "[{""ClientId"":""ck2"",""Domains"":[],""IsUserKey"":true,""ProviderName"":""Stored2"",""ResponseType"":1,""UserClientSecretEncrypted"":""" & Protect("cs2") & """,""Version"":2}]")
            ' The task file has one ;-separated row per logon kind: the URL and the file to write.
            File.WriteAllText(Path.Combine(work, "tasks.csv"), "URL;FileName" & vbCrLf &
                String.Join(vbCrLf, {"win", "forms", "oauth1", "oauth2", "none"}.Select(Function(n) b & n & "/data.txt;" & n & ".txt")) & vbCrLf)
            ' The OAuth 1 provider comes with the program, in AppOAuthProviders.txt beside gwebcmd.exe.
            Dim appProviders = Path.Combine(Path.GetDirectoryName(ExePath), "AppOAuthProviders.txt")
            ' Written beside the program, so Finally removes it and later tests do not see it.
            File.WriteAllText(appProviders,
                "[{""ClientId"":""ck1"",""Domains"":[],""IsUserKey"":true,""ProviderName"":""Stored1"",""UserClientSecretEncrypted"":""" & Protect("cs1") & """,""Version"":1}]")
            Try
                ' Two passes, so the second reads the logon file that the first wrote back.
                For Each pass In {1, 2}
                    Dim output As String = Nothing
                    Assert.Equal(0, Run(work, output, "webtotext", "@tasks.csv", "/NoLogon"))
                    For Each name In {"win", "forms", "oauth1", "oauth2", "none"}
                        Assert.Equal(name & " ok", File.ReadAllText(Path.Combine(work, name & ".txt")))
                        ' Deleted so the second pass must write each file again.
                        File.Delete(Path.Combine(work, name & ".txt"))
                    Next
                Next
            Finally
                File.Delete(appProviders)
            End Try
            ' The run wrote the logons back: the second pass read what the first one wrote.
            Dim stored = File.ReadAllText(Path.Combine(work, "UserAuthData.txt"))
            Assert.Contains("AuthDataWindows{", stored)
            Assert.Contains("AuthDataForms{", stored)
            Assert.Contains("AuthDataOAuth1{", stored)
            Assert.Contains("AuthDataOAuth2{", stored)
            Assert.Contains("AuthDataNone{", stored)
            ' The rewritten file does not hold the password in plain text.
            Assert.DoesNotContain("pass1", stored)
        End Using
    End Sub

End Class
