''' <summary>
''' Shows a consent or login page and closes with OK as soon as the browser reaches the redirect
''' URL. The page address, title and cookies at that moment go back through the parameters.
''' </summary>
Public Class FormAuthWebBrowser

  Private ReadOnly _Parameters As AuthWebBrowserParameters

  Public Sub New(ByVal parameters As AuthWebBrowserParameters)
    InitializeComponent()
    _Parameters = parameters
  End Sub

  ''' <summary>
  ''' True only when the redirect URL was reached. Closing the window gives False.
  ''' </summary>
  Public Function ShowDialogSuccessful() As Boolean
    Return Me.ShowDialog() = System.Windows.Forms.DialogResult.OK
  End Function

  Private Sub FormAuthWebBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    WebBrowser.Navigate(_Parameters.ConsentUrl)
  End Sub

  Private Sub WebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser.DocumentCompleted
    If Not String.IsNullOrEmpty(WebBrowser.DocumentTitle) Then Me.Text = WebBrowser.DocumentTitle
    If e.Url Is Nothing OrElse String.IsNullOrEmpty(_Parameters.RedirectUrl) Then Return
    If Not e.Url.ToString().StartsWith(_Parameters.RedirectUrl, StringComparison.OrdinalIgnoreCase) Then Return
    _Parameters.AuthUri = e.Url
    _Parameters.Title = WebBrowser.DocumentTitle
    If WebBrowser.Document IsNot Nothing Then _Parameters.AuthCookie = WebBrowser.Document.Cookie
    Me.DialogResult = System.Windows.Forms.DialogResult.OK
  End Sub

End Class
