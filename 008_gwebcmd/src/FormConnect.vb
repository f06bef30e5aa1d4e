' Shows a single-page connection dialog. DbConnectionData holds the connection object, the URL and
' a wizard helper. FormConnect creates one DbConnectionData and hands it to its only page, a
' PageConnectWeb. It also gives the page callbacks so the page can refresh the form's buttons and
' open help. The form closes from Cancel, or from Finish once the page's Confirm returns True.
Imports System.ComponentModel

Public Class DbConnectionData

#Region "Nested Types"

#End Region

#Region "Member Variables"
  ''' <summary>
  ''' Created with the instance and exposed read-only, so callers can change the connection's
  ''' contents but cannot replace the object.
  ''' </summary>
  Private _Connection As WebObjectConnection = New WebObjectConnection
  Private _Url As String
  Private _Helper As IConnectionWizardHelper
#End Region ' Member Variables

#Region "Constructors"
  ''' <summary>
  ''' Sets the default helper through the Helper property; callers may swap it afterwards.
  ''' </summary>
  Public Sub New()
    Helper = New ConnectionWizardHelper
  End Sub
#End Region ' Constructors

#Region "Public Properties"
  Public ReadOnly Property Connection() As WebObjectConnection
    Get
      Return _Connection
    End Get
  End Property

  Public Property Url() As String
    Get
      Return _Url
    End Get
    Set(ByVal Value As String)
      _Url = Value
    End Set
  End Property

  ''' <summary>
  ''' Friend limits this setter path to the same assembly; it routes through the public Url
  ''' property.
  ''' </summary>
  Friend Sub SetURL(ByVal value As String)
    Url = value
  End Sub

  Public Property Helper() As IConnectionWizardHelper
    Get
      Return _Helper
    End Get
    Set(ByVal value As IConnectionWizardHelper)
      _Helper = value
    End Set
  End Property
#End Region ' Public Properties

#Region "Private / Protected Methods"
#End Region ' Private / Protected Methods
End Class

Public Class FormConnect
  Inherits System.Windows.Forms.Form

#Region "Member Variables"
  Private _ConnectionData As DbConnectionData
  Private PageConnect As PageConnectWeb
  Private _SelectedPage As PageBase
#End Region ' Member Variables

#Region "Constructors"
  Public Sub New()
    MyBase.New()

    ConnectionData = New DbConnectionData
    PageConnect = New PageConnectWeb

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
  End Sub
#End Region ' Constructors

#Region "Public Properties"
  Public Property ConnectionData() As DbConnectionData
    Get
      Return _ConnectionData
    End Get
    Set(ByVal Value As DbConnectionData)
      _ConnectionData = Value
    End Set
  End Property

  ''' <summary>
  ''' The page shares this form's ConnectionData and receives callbacks into the form. It is docked
  ''' to fill PanelMiddle and starts hidden until Form_Load shows it.
  ''' </summary>
  Private Sub LoadPage(ByVal page As PageBase)
    page.ConnectionData = ConnectionData
    page.UpdateButtons = New System.Action(AddressOf UpdateButtons)
    page.ShowHelp = New System.Action(AddressOf ShowHelp)
    page.Dock = DockStyle.Fill
    page.Visible = False
    PanelMiddle.Controls.Add(page)
  End Sub

  Public Property SelectedPage() As PageBase
    Get
      Return _SelectedPage
    End Get
    Set(ByVal Value As PageBase)
      _SelectedPage = Value
    End Set
  End Property

  ''' <summary>
  ''' Order matters here. UpdateButtons reads SelectedPage.StepComplete, so the page must be loaded
  ''' and selected first, and it is only made visible after Reload.
  ''' </summary>
  Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    LoadPage(PageConnect)
    SelectedPage = PageConnect

    LocalizationManager.Load(Me)

    ' The wait cursor covers Reload, and Finally restores the default cursor even if Reload
    ' throws.
    Cursor = Cursors.WaitCursor
    Try
      PageConnect.Reload()
    Finally
      Cursor = Cursors.Default
    End Try

    UpdateButtons()
    SelectedPage.Visible = True
  End Sub

  Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
    Close()
  End Sub

  Private Sub ButtonBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBack.Click

  End Sub

  Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNext.Click

  End Sub

  Private Sub ButtonFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFinish.Click
    ' When Confirm returns False, the dialog stays open.
    If (SelectedPage.Confirm()) Then
      Close()
    End If
  End Sub

  Private Sub UpdateButtons()

    ' Back and Next are always disabled, and Finish follows the current page's StepComplete.
    ButtonBack.Enabled = False
    ButtonNext.Enabled = False
    ButtonFinish.Enabled = SelectedPage.StepComplete

  End Sub

  Private Sub ShowHelp()
    ' Every help entry point shows this same fixed topic id.
    AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1026")
  End Sub

  Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
    ShowHelp()
    ' Cancelling suppresses the default help-button behaviour after our help has been shown.
    e.Cancel = True
  End Sub

  Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
    ShowHelp()
    hlpevent.Handled = True
  End Sub

  Private Sub ButtonHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonHelp.Click
    ShowHelp()
  End Sub
#End Region ' Public Properties

#Region "Private / Protected Methods"
#End Region ' Private / Protected Methods

#Region "Nested Types"
#End Region ' Nested Types

End Class
