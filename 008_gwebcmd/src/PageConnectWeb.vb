' Drives a wizard page where the user enters a web URL, an optional OAuth provider with its client
' settings, a scope and an Accept header, and then tests the connection. Reload binds the controls
' once, to the page's Url property, to connectionData.Connection and to the OAuthProviders list.
' Each new valid URL is probed by a TestedUrlData object, normally on a BackgroundWorker, and the
' result is cached in TestedUrls. UpdateFormByTestedData copies a cached result back into the
' connection and recomputes StepComplete and HasNextStep. The test button stores a fresh entry,
' and UpdateTestedConnection compares later edits against it.
Imports System
Imports System.ComponentModel
Imports System.Net

Public Class PageConnectWeb
  Inherits PageBase
  Implements INotifyPropertyChanged

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  ''' <summary>
  ''' The page does no sizing here; instead the VisibleChanged handler shrinks the parent form when
  ''' the page is shown.
  ''' </summary>
  Friend Overrides Sub AutoResize()
    'Dont call MyBase.AutoResize()
  End Sub

  ''' <summary>
  ''' Runs when the page is accepted: it takes the auth data held for the current service URL, then
  ''' stores the page's Url. It always returns True, so nothing here blocks leaving the page.
  ''' </summary>
  Friend Overrides Function Confirm() As Boolean
    With connectionData
      .Connection.AuthData = WebAuthClient.GetServiceAuthData(.Connection.ServiceUrl)
      .SetURL(Url)
    End With
    Return True
  End Function

  ''' <summary>
  ''' Binding happens only on the first call, which is detected by the URL combo having no bindings
  ''' yet; adding the same bindings again would make WinForms throw. Later calls only resync the
  ''' Accept name from the bound text and revalidate. Setting Url on the first call can start
  ''' discovery if the page is visible. The DiscoverOnUrlChange call below then finds the URL
  ''' already in TestedUrls and only refreshes the form from it.
  ''' </summary>
  Friend Overrides Sub Reload()
    If ComboBoxUrl.DataBindings.Count = 0 Then
      'load once
      LoadUrls()
      LoadProviders()
      BindControls()

      Url = connectionData.Url
    End If
    ' Reset on each reload; DiscoverUrlDataAsync shows it again whenever it starts a worker.
    LabelDiscovering.Visible = False

    ComboBoxAccept.SelectedItem = GetAcceptNameByText(ComboBoxAcceptText.Text)

    DiscoverOnUrlChange()
    UpdateStepComplete()
  End Sub

  Private Sub PageConnectDB_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
    'relayout may be delayed until next visible
    If Me.Visible Then
      Me.ParentForm.Size = Me.ParentForm.MinimumSize  'DO autofit since forms autofit is disabled
    End If
  End Sub

  ''' <summary>
  ''' The two-way Text bindings use the default update mode, so a typed value reaches
  ''' connectionData.Connection only when the control validates; that is why the TextChanged
  ''' handlers pass the control text explicitly. The label and client-setting bindings point at the
  ''' OAuthProviders list itself, so they follow its current item, which is the item the provider
  ''' combo selects because it shares that list as its data source.
  ''' </summary>
  Private Sub BindControls()
    ComboBoxUrl.DataBindings.Add("Text", Me, "Url")

    ComboBoxOAuthProvider.DataSource = OAuthProviders
    ComboBoxOAuthProvider.DisplayMember = "FriendlyName"
    ComboBoxOAuthProvider.ValueMember = "ProviderName"
    ComboBoxOAuthProvider.DataBindings.Add("Text", connectionData.Connection, "AuthProvider")

    ComboBoxServiceUrl.DataBindings.Add("Text", connectionData.Connection, "ServiceUrl")
    ComboBoxScope.DataBindings.Add("Text", connectionData.Connection, "Scope")
    ComboBoxAcceptText.DataBindings.Add("Text", connectionData.Connection, "Accept")

    ' Enabled tracks TestConnectionEnabled, which the Url setter announces through PropertyChanged
    ' on each change.
    ButtonTestWebConnection.DataBindings.Add("Enabled", Me, "TestConnectionEnabled", True, DataSourceUpdateMode.OnPropertyChanged)

    LabelClientId.DataBindings.Add("Text", OAuthProviders, "ClientIdText")
    LabelClientSecret.DataBindings.Add("Text", OAuthProviders, "ClientSecretText")

    LabelClientId.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
    LabelClientSecret.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
    LabelRedirectUrl.DataBindings.Add("Visible", OAuthProviders, "IsRedirectUrlRequired")
    TextBoxClientId.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
    TextBoxClientSecret.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
    TextBoxRedirectUrl.DataBindings.Add("Visible", OAuthProviders, "IsRedirectUrlRequired")

    TextBoxClientId.DataBindings.Add("Text", OAuthProviders, "ClientId")
    TextBoxClientSecret.DataBindings.Add("Text", OAuthProviders, "ClientSecret")
    TextBoxRedirectUrl.DataBindings.Add("Text", OAuthProviders, "RedirectUrl")
  End Sub

  ''' <summary>
  ''' Fills the URL drop-down only once, from the helper's list; a Nothing list leaves it empty, and
  ''' an ArgumentException from AddRange is swallowed.
  ''' </summary>
  Private Sub LoadUrls()
    If ComboBoxUrl.Items.Count <= 0 Then
      Dim urls As String() = connectionData.Helper.GetUrlList()
      If urls IsNot Nothing Then
        Try
          ComboBoxUrl.Items.AddRange(urls)
        Catch ex As ArgumentException
          'NOP
        End Try
      End If
    End If
  End Sub

  Private Sub LoadProviders()
    ' The first entry has no Provider and stands for no authentication; its ProviderName is an
    ' empty string, which is the value the combo reports for it.
    OAuthProviders.Add(New OAuthProviderInfo())
    For Each provider As OAuthProvider In WebAuthClient.GetOAuthProviders()
      OAuthProviders.Add(New OAuthProviderInfo() With {.Provider = provider})
    Next
  End Sub

  ''' <summary>
  ''' Adapts an OAuthProvider for binding. Each property falls back to an empty string, False or
  ''' Nothing when Provider is Nothing, and the setters ignore writes in that case, so the empty
  ''' first entry binds like the others.
  ''' </summary>
  Friend Class OAuthProviderInfo
    Friend Property Provider As OAuthProvider

    Public ReadOnly Property ProviderName As String
      Get
        Return If(Provider IsNot Nothing, Provider.ProviderName, String.Empty)
      End Get
    End Property

    Public ReadOnly Property FriendlyName As String
      Get
        Return If(Provider IsNot Nothing, LocalizationManager.GetString(Provider.ProviderName), String.Empty)
      End Get
    End Property

    Public ReadOnly Property IsScopeSupported As Boolean
      Get
        Return Provider IsNot Nothing AndAlso Provider.Version <> OAuthVersion.V1
      End Get
    End Property

    Public ReadOnly Property IsOAuthProviderConfigurable As Boolean
      Get
        Return Provider IsNot Nothing AndAlso Provider.IsUserKey
      End Get
    End Property

    Public ReadOnly Property IsRedirectUrlRequired As Boolean
      Get
        ' Requires a configurable provider, plus either a non-empty authorization URL or a type
        ' other than Yahoo. So a Yahoo provider with no authorization URL hides the redirect
        ' field, while every other configurable provider shows it.
        Return IsOAuthProviderConfigurable AndAlso
               (Not String.IsNullOrEmpty(Provider.AuthorizationUrl) OrElse Provider.ProviderType <> OAuthProviderType.Yahoo)  'Look at Yahoo v2
      End Get
    End Property

    Public ReadOnly Property ClientIdText As String
      Get
        ' Only OAuth 2 providers get the Client Id wording; version 1 providers and the empty
        ' entry get the Consumer Key wording.
        Return If(Provider Is Nothing OrElse Provider.Version <> OAuthVersion.V2, "Consumer Key:", "Client Id:")
      End Get
    End Property

    Public ReadOnly Property ClientSecretText As String
      Get
        Return If(Provider Is Nothing OrElse Provider.Version <> OAuthVersion.V2, "Consumer Secret:", "Client Secret:")
      End Get
    End Property

    Public Property ClientId As String
      Get
        Return If(Provider IsNot Nothing, Provider.ClientId, Nothing)
      End Get
      Set(value As String)
        If Provider IsNot Nothing Then
          Provider.ClientId = value
        End If
      End Set
    End Property

    Public Property ClientSecret As String
      Get
        Return If(Provider IsNot Nothing, Provider.UserClientSecretDecrypted, Nothing)
      End Get
      Set(value As String)
        If Provider IsNot Nothing Then
          Provider.UserClientSecretDecrypted = value
        End If
      End Set
    End Property

    Public Property RedirectUrl As String
      Get
        Return If(Provider IsNot Nothing, Provider.RedirectUrl, Nothing)
      End Get
      Set(value As String)
        If Provider IsNot Nothing Then
          Provider.RedirectUrl = value
        End If
      End Set
    End Property
  End Class

  ''' <summary>
  ''' When True, HasNextStep stays False whatever the metadata check finds.
  ''' </summary>
  Friend Property NextStepDisabled As Boolean
  ''' <summary>
  ''' Checks in order: first a valid URL, then a last status of exactly 200, since any other code,
  ''' redirects included, leaves the step incomplete. Only after StepComplete is set does it decide
  ''' HasNextStep: it is off when NextStepDisabled is set, and otherwise on when the service has
  ''' metadata and the URL is not an OData command.
  ''' </summary>
  Private Sub UpdateStepComplete()
    If Not IsUrlValid(Url) Then
      Me.StepComplete = False
      Return
    End If
    If Me.StatusCode <> 200 Then
      Me.StepComplete = False
      Return
    End If

    Me.StepComplete = True

    If Me.NextStepDisabled Then
      Me.HasNextStep = False
      Return
    End If

    If Me.connectionData.Connection.HasMetadata Then
      Me.HasNextStep = Not IsODataCommand(Me.connectionData.Connection.ServiceUrl, Url)
    Else
      Me.HasNextStep = False
    End If
  End Sub

  Public Shared Function IsODataCommand(ByVal serviceUrl As String, ByVal url As String) As Boolean
    If String.IsNullOrEmpty(serviceUrl) OrElse String.IsNullOrEmpty(url) Then
      Return False
    End If
    If url.Length > serviceUrl.Length AndAlso url.Substring(serviceUrl.Length).IndexOf(")/", StringComparison.Ordinal) > 0 Then
      Return True
    End If
    Return False
  End Function

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
    If Me.PropertyChangedEvent IsNot Nothing Then
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End If
  End Sub

  Private _Url As String
  ''' <summary>
  ''' Equal values return early, so binding round-trips do not raise events or rediscover. A change
  ''' notifies both Url and TestConnectionEnabled, because the button's Enabled binding depends on
  ''' the latter. Discovery starts only while the page is visible; Reload covers the hidden case.
  ''' </summary>
  Public Property Url As String
    Get
      Return _Url
    End Get
    Set(value As String)
      If _Url = value Then
        Return
      End If
      _Url = value
      NotifyPropertyChanged("Url")
      NotifyPropertyChanged("TestConnectionEnabled")
      If Me.Visible Then
        DiscoverOnUrlChange()
      End If
    End Set
  End Property

  Public ReadOnly Property TestConnectionEnabled As Boolean
    Get
      Return IsUrlValid(_Url)
    End Get
  End Property

  ''' <summary>
  ''' Status of the last discovery or test; it can also hold a WebExceptionStatus number, or 400 for
  ''' an invalid URL.
  ''' </summary>
  Private Property StatusCode As Integer

  Friend Property OAuthProviders As New BindingList(Of OAuthProviderInfo)
  Friend Property Scopes As New BindingList(Of String)

  ''' <summary>
  ''' Probe results keyed by URL text, ignoring case, so each URL is discovered once per page
  ''' instance; TestUrlConnect overwrites the entry with its own result.
  ''' </summary>
  Private TestedUrls As New Dictionary(Of String, TestedUrlData)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Chooses between background and inline discovery in DiscoverOnUrlChange.
  ''' </summary>
  Private IsDiscoverAsync As Boolean = True
  ''' <summary>
  ''' A URL seen for the first time gets its cache entry before the probe finishes. Later calls for
  ''' it therefore take the cached branch and refresh the form from whatever that entry holds so
  ''' far; an unfinished entry has status 0, which leaves the step incomplete.
  ''' </summary>
  Private Sub DiscoverOnUrlChange()
    If Not IsUrlValid(Url) Then
      Return
    End If
    Dim t As TestedUrlData = Nothing
    If Not TestedUrls.TryGetValue(Url, t) Then
      t = New TestedUrlData(Url, GetUrlForTest(Url))
      TestedUrls.Add(Url, t)
      If IsDiscoverAsync Then
        DiscoverUrlDataAsync(t)
      Else
        DiscoverUrlData(t)
      End If
    Else
      UpdateFormByTestedData(t)
    End If
  End Sub

  ''' <summary>
  ''' Asks the service which scopes the chosen provider offers; the empty entry just clears the
  ''' scope text. Scopes keeps every returned item, the drop-down gets only non-empty ones, and the
  ''' text takes the first item. For a result of '' and 'read', the list holds two items, the
  ''' drop-down holds only 'read', and the text becomes empty.
  ''' </summary>
  Private Sub DiscoverOnProviderChange()
    Dim provider As String = If(ComboBoxOAuthProvider.SelectedValue Is Nothing, Nothing, ComboBoxOAuthProvider.SelectedValue.ToString())
    If String.IsNullOrEmpty(provider) Then
      ComboBoxScope.Text = Nothing
    Else
      Dim scopeRequired As Boolean
      Dim scopes As String() = WebAuthClient.DiscoverScopes(connectionData.Connection.ServiceUrl, provider, scopeRequired)
      Me.Scopes.Clear()
      ComboBoxScope.Items.Clear()
      If scopes IsNot Nothing AndAlso scopes.Length > 0 Then
        For Each item As String In scopes
          Me.Scopes.Add(item)
          If Not String.IsNullOrEmpty(item) Then
            ComboBoxScope.Items.Add(item)
          End If
        Next
        ComboBoxScope.Text = Me.Scopes.Item(0)
      Else
        ComboBoxScope.Text = Nothing
      End If
    End If
  End Sub

  ''' <summary>
  ''' Applies a result only when its URL equals the combo text exactly, case included, unlike the
  ''' cache lookup; a late result for a URL the user has since left is ignored. Scope items are
  ''' appended without clearing the drop-down, skipping any already present.
  ''' </summary>
  Private Sub UpdateFormByTestedData(ByVal t As TestedUrlData)
    If String.Equals(t.Url, ComboBoxUrl.Text) Then
      Me.Scopes.Clear()
      If t.Scopes IsNot Nothing AndAlso t.Scopes.Length > 0 Then
        For Each item As String In t.Scopes
          Me.Scopes.Add(item)
          If Not String.IsNullOrEmpty(item) AndAlso ComboBoxScope.Items.IndexOf(item) < 0 Then
            ComboBoxScope.Items.Add(item)
          End If
        Next
      End If

      With connectionData
        .Connection.ServiceUrl = t.ServiceUrl
        .Connection.HasMetadata = t.HasMetadata
        .Connection.AuthProvider = t.AuthProvider
        .Connection.Scope = t.Scope
        ' Discovery never fills Accept, so the user's value survives; only entries written by
        ' TestUrlConnect carry one.
        If t.Accept IsNot Nothing Then
          .Connection.Accept = t.Accept
        End If
      End With

      Me.StatusCode = t.StatusCode

      UpdateStepComplete()
    End If
  End Sub


  ''' <summary>
  ''' Inline form of the worker path: it probes on the calling thread and applies the result at
  ''' once.
  ''' </summary>
  Private Sub DiscoverUrlData(ByVal t As TestedUrlData)
    t.DiscoverUrlData()
    UpdateFormByTestedData(t)
  End Sub

  ''' <summary>
  ''' One URL's probe result. Url is the typed text and the cache key, while ReadyUrl is that text
  ''' after the Preparer and is what gets requested. DiscoverUrlData fills it without touching any
  ''' control, so it can run on a worker thread.
  ''' </summary>
  Private Class TestedUrlData
    Friend Sub New(ByVal url As String, ByVal readyUrl As String)
      Me.Url = url
      Me.ReadyUrl = readyUrl
    End Sub
    Friend Url As String
    Friend ReadyUrl As String
    Friend StatusCode As Integer
    Friend ServiceUrl As String
    Friend HasMetadata As Boolean
    Friend AuthProvider As String
    Friend AuthProviders As String()
    Friend Scope As String
    Friend Scopes As String()
    Friend ScopeRequired As Boolean
    Friend Accept As String

    ''' <summary>
    ''' Order matters here: the service URL comes from ReadyUrl and feeds the metadata, provider and
    ''' scope lookups. Accept is still Nothing for a new entry, so the status request carries no
    ''' Accept value. A provider is picked only when exactly one is offered; zero or several leave
    ''' it empty, and DiscoverScopes then clears the scope fields.
    ''' </summary>
    Friend Sub DiscoverUrlData()
      Dim content As String = Nothing
      Me.StatusCode = WebAuthClient.GetUrlResponseText(Me.ReadyUrl, Me.Accept, Nothing, 0, content, False)
      Me.ServiceUrl = WebAuthClient.DiscoverServiceUrl(Me.ReadyUrl)
      Me.HasMetadata = WebAuthClient.DiscoverHasMetadata(Me.ServiceUrl, False)
      Me.AuthProviders = WebAuthClient.DiscoverOAuthProviders(Me.ServiceUrl)
      If Me.AuthProviders IsNot Nothing AndAlso Me.AuthProviders.Length = 1 Then
        Me.AuthProvider = Me.AuthProviders(0)
      Else
        Me.AuthProvider = Nothing
      End If
      Me.DiscoverScopes()
    End Sub

    ''' <summary>
    ''' With a provider, the first offered scope becomes the default; if none are offered, Scope
    ''' keeps its previous value, which is Nothing for a new entry.
    ''' </summary>
    Friend Sub DiscoverScopes()
      If String.IsNullOrEmpty(Me.AuthProvider) Then
        Me.Scope = Nothing
        Me.Scopes = Nothing
        Me.ScopeRequired = False
      Else
        Me.Scopes = WebAuthClient.DiscoverScopes(Me.ServiceUrl, Me.AuthProvider, Me.ScopeRequired)
        If Me.Scopes IsNot Nothing AndAlso Me.Scopes.Length > 0 Then
          Me.Scope = Me.Scopes(0)
        End If
      End If
    End Sub
  End Class

  ''' <summary>
  ''' bw holds a worker only during setup. The list keeps each running worker until its completion
  ''' handler removes and disposes it, and the list's count decides when the busy label is hidden.
  ''' </summary>
  Private bw As BackgroundWorker = Nothing
  Private BackgroundWorkerList As New List(Of BackgroundWorker)

  ''' <summary>
  ''' The label is shown before the start, and the entry travels as the worker argument, so DoWork
  ''' reads no page state.
  ''' </summary>
  Private Sub DiscoverUrlDataAsync(ByVal t As TestedUrlData)
    bw = New BackgroundWorker()
    AddHandler bw.DoWork, AddressOf BackgroundWorkerDiscoverer_DoWork
    AddHandler bw.RunWorkerCompleted, AddressOf BackgroundWorkerDiscoverer_RunWorkerCompleted
    BackgroundWorkerList.Add(bw)
    LabelDiscovering.Visible = True
    bw.RunWorkerAsync(t)
    bw = Nothing
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread; it only fills the entry and hands it back through e.Result.
  ''' </summary>
  Private Sub BackgroundWorkerDiscoverer_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
    Dim t As TestedUrlData = CType(e.Argument, TestedUrlData)
    t.DiscoverUrlData()
    e.Result = t
  End Sub

  ''' <summary>
  ''' Runs on the UI thread. A result is applied only if the work finished without error and the
  ''' result is still the cached object for its URL; if TestUrlConnect replaced the entry meanwhile,
  ''' the probe is dropped. The worker is removed and disposed whether or not it failed, and the
  ''' label is hidden once no workers remain.
  ''' </summary>
  Private Sub BackgroundWorkerDiscoverer_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    If e.Error Is Nothing AndAlso Not e.Cancelled Then
      Dim t As TestedUrlData = CType(e.Result, TestedUrlData)
      Dim current As TestedUrlData = Nothing
      If TestedUrls.TryGetValue(t.Url, current) AndAlso current Is t Then
        UpdateFormByTestedData(t)
      End If
    End If
    Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
    If worker IsNot Nothing Then
      If BackgroundWorkerList IsNot Nothing Then
        BackgroundWorkerList.Remove(worker)
      End If
      worker.Dispose()
    End If
    If BackgroundWorkerList IsNot Nothing AndAlso BackgroundWorkerList.Count = 0 Then
      LabelDiscovering.Visible = False
    End If
  End Sub

  ''' <summary>
  ''' Tries HttpStatusCode first, then WebExceptionStatus, then the bare number. For 404 it returns
  ''' 'NotFound', and for the 400 set on an invalid URL it returns 'BadRequest'. Small numbers
  ''' stored from a WebException's status fall below the HTTP range and map back to their
  ''' WebExceptionStatus names.
  ''' </summary>
  Private Shared Function GetHttpErrorMessage(ByVal statusCode As Integer) As String
    If [Enum].IsDefined(GetType(System.Net.HttpStatusCode), statusCode) Then
      Return CType(statusCode, HttpStatusCode).ToString()
    ElseIf [Enum].IsDefined(GetType(System.Net.WebExceptionStatus), statusCode) Then
      Return CType(statusCode, WebExceptionStatus).ToString()
    Else
      Return statusCode.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End If
  End Function

  ''' <summary>
  ''' Tests synchronously on the UI thread and recomputes the step before reporting; only a status
  ''' of exactly 200 counts as success.
  ''' </summary>
  Private Sub ButtonTestWebConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTestWebConnection.Click
    TestUrlConnect()
    UpdateStepComplete()
    If Me.StatusCode = 200 Then
      MsgBox(LocalizationManager.GetString("Test connection succeeded."), MsgBoxStyle.Information, Me.ParentForm.Text)
    Else
      MsgBox(GetHttpErrorMessage(Me.StatusCode), MsgBoxStyle.Critical, Me.ParentForm.Text)
    End If
  End Sub

  ''' <summary>
  ''' Optional hook that rewrites a URL before it is requested; GetUrlForTest always passes Nothing
  ''' as the values.
  ''' </summary>
  Friend Delegate Function UrlPreparer(ByVal url As String, ByVal values As IDictionary(Of String, Object)) As String
  Friend Property Preparer As UrlPreparer

  Friend Function GetUrlForTest(ByVal url As String) As String
    If Me.Preparer Is Nothing Then
      Return url
    End If
    Return Me.Preparer(url, Nothing)
  End Function

  ''' <summary>
  ''' Registers the service URL with its provider and scope before the request, then replaces
  ''' StatusCode with the outcome. On 200 it refreshes metadata, scope and auth data for the
  ''' service, and a metadata WebException counts as no metadata. On any other status, the service's
  ''' stored auth data is cleared.
  ''' </summary>
  Private Sub TestUrlConnect()
    If Not IsUrlValid(Url) Then
      Me.StatusCode = 400   'Bad Request
      Return
    End If
    WebAuthClient.AddServiceUrl(connectionData.Connection.ServiceUrl, connectionData.Connection.AuthProvider, connectionData.Connection.Scope)

    Dim result As String = Nothing
    Dim readyUrl As String = GetUrlForTest(Url)

    Try
      Me.StatusCode = WebAuthClient.GetUrlResponseText(readyUrl, connectionData.Connection.Accept, connectionData.Connection.UserAgent, connectionData.Connection.Timeout, result, True)
    Catch ex As Net.WebException
      ' The WebExceptionStatus number is stored in place of an HTTP code; GetHttpErrorMessage
      ' turns it back into a name.
      Me.StatusCode = CType(ex.Status, Integer)
    End Try

    If Me.StatusCode = 200 Then
      With connectionData.Connection
        Try
          .HasMetadata = WebAuthClient.DiscoverHasMetadata(.ServiceUrl, True)
        Catch ex As Net.WebException
          .HasMetadata = False
        End Try
        .Scope = WebAuthClient.GetServiceAuthScope(.ServiceUrl)
        .AuthData = WebAuthClient.GetServiceAuthData(.ServiceUrl)
      End With
    Else
      WebAuthClient.ClearServiceAuthData(connectionData.Connection.ServiceUrl)
    End If

    ' Store the test result so later URL, service, provider or scope edits compare against it
    ' instead of rediscovering. A new entry is stored so a discovery still running for this URL
    ' keeps its own object and its late result is dropped.
    Dim t As TestedUrlData = New TestedUrlData(Url, readyUrl)
    ' With no scopes, Count - 1 is -1, which declares an empty array, so the copy still works.
    Dim scopeList(Me.Scopes.Count - 1) As String
    Me.Scopes.CopyTo(scopeList, 0)
    t.Scopes = scopeList
    TestedUrls(Url) = t
    With connectionData
      t.ServiceUrl = .Connection.ServiceUrl
      t.HasMetadata = .Connection.HasMetadata
      t.AuthProvider = .Connection.AuthProvider
      t.Scope = .Connection.Scope
      t.StatusCode = Me.StatusCode
      t.Accept = .Connection.Accept
    End With

  End Sub

  Private Shared Function IsUrlValid(ByVal url As String) As Boolean
    If String.IsNullOrEmpty(url) Then
      Return False
    End If
    If Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
      Return False
    End If
    Try
      If New Uri(url) Is Nothing Then
        Return False
      End If
      Return True
    Catch exArgumentNullException As ArgumentNullException
      'NOP
    Catch exUriFormatException As UriFormatException
      'NOP
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Picking a list entry sets Url directly, which starts discovery without waiting for validation.
  ''' </summary>
  Private Sub ComboBoxUrl_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxUrl.SelectionChangeCommitted
    Me.Url = ComboBoxUrl.SelectedItem.ToString
  End Sub

  ''' <summary>
  ''' Passes the new control text, because the bound Connection properties are only written on
  ''' validation; the other values come from the connection as it stands. The handlers below follow
  ''' the same pattern.
  ''' </summary>
  Private Sub ComboBoxUrl_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxUrl.TextChanged
    With Me.connectionData.Connection
      UpdateTestedConnection(ComboBoxUrl.Text, .ServiceUrl, .AuthProvider, .Scope)
    End With
  End Sub

  Private Sub ComboBoxServiceUrl_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxServiceUrl.TextChanged
    With Me.connectionData.Connection
      UpdateTestedConnection(Me.Url, ComboBoxServiceUrl.Text, .AuthProvider, .Scope)
    End With
  End Sub

  ''' <summary>
  ''' The new provider is checked against the cache first; DiscoverOnProviderChange then refills the
  ''' scope list for it.
  ''' </summary>
  Private Sub ComboBoxOAuthProvider_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxOAuthProvider.SelectionChangeCommitted
    With Me.connectionData.Connection
      Dim provider As String = If(ComboBoxOAuthProvider.SelectedValue Is Nothing, Nothing, ComboBoxOAuthProvider.SelectedValue.ToString())
      UpdateTestedConnection(Me.Url, .ServiceUrl, provider, .Scope)
    End With
    DiscoverOnProviderChange()
  End Sub

  Private Sub ComboBoxScope_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxScope.TextChanged
    With Me.connectionData.Connection
      UpdateTestedConnection(Me.Url, .ServiceUrl, .AuthProvider, ComboBoxScope.Text)
    End With
  End Sub

  ''' <summary>
  ''' Choosing Custom keeps the typed Accept text; any other name writes its preset text, and Auto
  ''' writes Nothing.
  ''' </summary>
  Private Sub ComboBoxAccept_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAccept.SelectionChangeCommitted
    If String.Equals(ComboBoxAccept.Text, "CUSTOM", StringComparison.OrdinalIgnoreCase) Then
      Exit Sub
    End If
    ComboBoxAcceptText.Text = GetAcceptTextByName(ComboBoxAccept.Text)
  End Sub
  ''' <summary>
  ''' Keeps the name combo in step with typed text; text that matches no preset selects Custom.
  ''' </summary>
  Private Sub ComboBoxAcceptText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAcceptText.TextChanged
    ComboBoxAccept.SelectedItem = GetAcceptNameByText(ComboBoxAcceptText.Text)
  End Sub

  ''' <summary>
  ''' Does nothing while the page is hidden, and an invalid URL disables both testing and the step.
  ''' Otherwise the step completes only when the cached result for the URL had status 200 and
  ''' matches the given service URL (ignoring case), provider and scope (exactly, with null and
  ''' empty treated as equal). A result tested with scope 'read' stops completing the step once the
  ''' scope text becomes 'write', until it is tested again.
  ''' </summary>
  Private Sub UpdateTestedConnection(ByVal url As String, ByVal serviceUrl As String, ByVal provider As String, ByVal scope As String)
    If Not Me.Visible Then
      Exit Sub
    End If

    If Not IsUrlValid(url) Then
      ButtonTestWebConnection.Enabled = False
      Me.StepComplete = False
      Return
    End If
    ButtonTestWebConnection.Enabled = True

    Dim t As TestedUrlData = Nothing
    If TestedUrls.TryGetValue(url, t) Then
      Me.StepComplete = String.Equals(t.ServiceUrl, serviceUrl, StringComparison.OrdinalIgnoreCase) _
        AndAlso (String.Equals(t.AuthProvider, provider, StringComparison.Ordinal) OrElse (String.IsNullOrEmpty(t.AuthProvider) AndAlso String.IsNullOrEmpty(provider))) _
        AndAlso (String.Equals(t.Scope, scope) OrElse (String.IsNullOrEmpty(t.Scope) AndAlso String.IsNullOrEmpty(scope))) _
        AndAlso t.StatusCode = 200
      Me.HasNextStep = t.HasMetadata AndAlso Not Me.NextStepDisabled AndAlso Not IsODataCommand(serviceUrl, url)
    Else
      ' HasNextStep keeps its previous value when the URL has no cached result.
      Me.StepComplete = False
    End If
  End Sub

  ''' <summary>
  ''' Maps a preset name, in any case, to its Accept text; Auto, Custom and unknown names all give
  ''' Nothing.
  ''' </summary>
  Private Shared Function GetAcceptTextByName(ByVal name As String) As String
    If String.IsNullOrEmpty(name) Then
      Return Nothing
    End If

    Select Case name.ToUpperInvariant()
      Case "AUTO"
        Return Nothing

      Case "ODATA"
        Return "application/json,application/json;odata=verbose,application/atom+xml"

      Case "ATOM"
        Return "application/atom+xml"

      Case "JSON"
        Return "application/json,application/json;odata=verbose"

      Case "XML"
        Return "application/xml"

      Case "HTML"
        Return "text/html"

      Case "CSV"
        Return "text/plain"

      Case "CUSTOM"
        Return Nothing

      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Reverse of GetAcceptTextByName, compared in lower case; empty text gives Auto and unmatched
  ''' text gives Custom. It accepts more spellings than it produces, so
  ''' 'application/json;odata=verbose' maps to JSON even though the JSON preset writes a longer
  ''' string.
  ''' </summary>
  Private Shared Function GetAcceptNameByText(ByVal text As String) As String
    If String.IsNullOrEmpty(text) Then
      Return "Auto"
    End If

    Select Case text.ToLowerInvariant()
      Case "application/json,application/json;odata=verbose,application/atom+xml", _
           "application/json;odata=verbose,application/atom+xml"
        Return "OData"

      Case "application/atom+xml"
        Return "ATOM"

      Case "application/json", _
           "application/json,application/json;odata=verbose", _
           "application/json;odata=verbose"
        Return "JSON"

      Case "application/xml"
        Return "XML"

      Case "text/html"
        Return "HTML"

      Case "text/plain"
        Return "CSV"

      Case Else
        Return "Custom"
    End Select
  End Function
End Class
