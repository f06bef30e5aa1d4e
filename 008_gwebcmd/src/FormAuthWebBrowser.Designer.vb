<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAuthWebBrowser
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  Friend WithEvents WebBrowser As System.Windows.Forms.WebBrowser

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.WebBrowser = New System.Windows.Forms.WebBrowser
    Me.SuspendLayout()
    '
    'WebBrowser
    '
    Me.WebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
    Me.WebBrowser.Location = New System.Drawing.Point(0, 0)
    Me.WebBrowser.MinimumSize = New System.Drawing.Size(20, 20)
    Me.WebBrowser.Name = "WebBrowser"
    Me.WebBrowser.ScriptErrorsSuppressed = True
    Me.WebBrowser.Size = New System.Drawing.Size(784, 561)
    Me.WebBrowser.TabIndex = 0
    '
    'FormAuthWebBrowser
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(784, 561)
    Me.Controls.Add(Me.WebBrowser)
    Me.MinimizeBox = False
    Me.Name = "FormAuthWebBrowser"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Sign in"
    Me.ResumeLayout(False)

  End Sub

End Class
