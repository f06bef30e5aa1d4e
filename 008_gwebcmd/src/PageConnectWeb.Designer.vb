<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PageConnectWeb
  Inherits PageBase


  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.ComboBoxUrl = New System.Windows.Forms.ComboBox()
    Me.ComboBoxOAuthProvider = New System.Windows.Forms.ComboBox()
    Me.LabelUrl = New System.Windows.Forms.Label()
    Me.LabelServiceUrl = New System.Windows.Forms.Label()
    Me.ComboBoxServiceUrl = New System.Windows.Forms.ComboBox()
    Me.TableLayoutPanelConnectOData = New System.Windows.Forms.TableLayoutPanel()
    Me.ComboBoxAcceptText = New System.Windows.Forms.ComboBox()
    Me.ComboBoxAccept = New System.Windows.Forms.ComboBox()
    Me.LabelAccept = New System.Windows.Forms.Label()
    Me.LabelRedirectUrl = New System.Windows.Forms.Label()
    Me.LabelClientSecret = New System.Windows.Forms.Label()
    Me.LabelClientId = New System.Windows.Forms.Label()
    Me.ButtonTestWebConnection = New System.Windows.Forms.Button()
    Me.ComboBoxScope = New System.Windows.Forms.ComboBox()
    Me.LabelOAuthProvider = New System.Windows.Forms.Label()
    Me.LabelScope = New System.Windows.Forms.Label()
    Me.LabelDiscovering = New System.Windows.Forms.Label()
    Me.TextBoxClientId = New System.Windows.Forms.TextBox()
    Me.TextBoxClientSecret = New System.Windows.Forms.TextBox()
    Me.TextBoxRedirectUrl = New System.Windows.Forms.TextBox()
    Me.TableLayoutPanelConnectOData.SuspendLayout()
    Me.SuspendLayout()
    '
    'ComboBoxUrl
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.ComboBoxUrl, 2)
    Me.ComboBoxUrl.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ComboBoxUrl.FormattingEnabled = True
    Me.ComboBoxUrl.Location = New System.Drawing.Point(118, 23)
    Me.ComboBoxUrl.Name = "ComboBoxUrl"
    Me.ComboBoxUrl.Size = New System.Drawing.Size(383, 21)
    Me.ComboBoxUrl.TabIndex = 0
    '
    'ComboBoxOAuthProvider
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.ComboBoxOAuthProvider, 2)
    Me.ComboBoxOAuthProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ComboBoxOAuthProvider.FormattingEnabled = True
    Me.ComboBoxOAuthProvider.ItemHeight = 13
    Me.ComboBoxOAuthProvider.Location = New System.Drawing.Point(118, 77)
    Me.ComboBoxOAuthProvider.Name = "ComboBoxOAuthProvider"
    Me.ComboBoxOAuthProvider.Size = New System.Drawing.Size(223, 21)
    Me.ComboBoxOAuthProvider.TabIndex = 2
    '
    'LabelUrl
    '
    Me.LabelUrl.AutoSize = True
    Me.LabelUrl.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelUrl.Location = New System.Drawing.Point(8, 20)
    Me.LabelUrl.Name = "LabelUrl"
    Me.LabelUrl.Size = New System.Drawing.Size(32, 27)
    Me.LabelUrl.TabIndex = 4
    Me.LabelUrl.Text = "URL:"
    Me.LabelUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelServiceUrl
    '
    Me.LabelServiceUrl.AutoSize = True
    Me.LabelServiceUrl.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelServiceUrl.Location = New System.Drawing.Point(8, 47)
    Me.LabelServiceUrl.Name = "LabelServiceUrl"
    Me.LabelServiceUrl.Size = New System.Drawing.Size(71, 27)
    Me.LabelServiceUrl.TabIndex = 5
    Me.LabelServiceUrl.Text = "Service URL:"
    Me.LabelServiceUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'ComboBoxServiceUrl
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.ComboBoxServiceUrl, 2)
    Me.ComboBoxServiceUrl.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ComboBoxServiceUrl.FormattingEnabled = True
    Me.ComboBoxServiceUrl.Location = New System.Drawing.Point(118, 50)
    Me.ComboBoxServiceUrl.Name = "ComboBoxServiceUrl"
    Me.ComboBoxServiceUrl.Size = New System.Drawing.Size(383, 21)
    Me.ComboBoxServiceUrl.TabIndex = 1
    '
    'TableLayoutPanelConnectOData
    '
    Me.TableLayoutPanelConnectOData.ColumnCount = 5
    Me.TableLayoutPanelConnectOData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5.0!))
    Me.TableLayoutPanelConnectOData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110.0!))
    Me.TableLayoutPanelConnectOData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
    Me.TableLayoutPanelConnectOData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanelConnectOData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 5.0!))
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxAcceptText, 3, 5)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxAccept, 2, 5)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelAccept, 1, 5)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelRedirectUrl, 1, 9)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelClientSecret, 1, 8)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelClientId, 1, 7)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ButtonTestWebConnection, 2, 10)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxUrl, 2, 1)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxServiceUrl, 2, 2)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxOAuthProvider, 2, 3)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.ComboBoxScope, 2, 4)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelUrl, 1, 1)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelServiceUrl, 1, 2)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelOAuthProvider, 1, 3)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelScope, 1, 4)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.LabelDiscovering, 2, 6)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.TextBoxClientId, 2, 7)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.TextBoxClientSecret, 2, 8)
    Me.TableLayoutPanelConnectOData.Controls.Add(Me.TextBoxRedirectUrl, 2, 9)
    Me.TableLayoutPanelConnectOData.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanelConnectOData.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanelConnectOData.Name = "TableLayoutPanelConnectOData"
    Me.TableLayoutPanelConnectOData.RowCount = 11
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayoutPanelConnectOData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanelConnectOData.Size = New System.Drawing.Size(509, 291)
    Me.TableLayoutPanelConnectOData.TabIndex = 1
    '
    'ComboBoxAcceptText
    '
    Me.ComboBoxAcceptText.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ComboBoxAcceptText.FormattingEnabled = True
    Me.ComboBoxAcceptText.Items.AddRange(New Object() {"", "application/json,application/json;odata=verbose,application/atom+xml", "application/json,application/json;odata=verbose", "application/atom+xml", "application/xml", "text/html", "text/plain"})
    Me.ComboBoxAcceptText.Location = New System.Drawing.Point(209, 131)
    Me.ComboBoxAcceptText.Name = "ComboBoxAcceptText"
    Me.ComboBoxAcceptText.Size = New System.Drawing.Size(292, 21)
    Me.ComboBoxAcceptText.TabIndex = 18
    '
    'ComboBoxAccept
    '
    Me.ComboBoxAccept.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.ComboBoxAccept.FormattingEnabled = True
    Me.ComboBoxAccept.ItemHeight = 13
    Me.ComboBoxAccept.Items.AddRange(New Object() {"Auto", "OData", "ATOM", "JSON", "XML", "HTML", "CSV", "Custom"})
    Me.ComboBoxAccept.Location = New System.Drawing.Point(118, 131)
    Me.ComboBoxAccept.Name = "ComboBoxAccept"
    Me.ComboBoxAccept.Size = New System.Drawing.Size(85, 21)
    Me.ComboBoxAccept.TabIndex = 17
    '
    'LabelAccept
    '
    Me.LabelAccept.AutoSize = True
    Me.LabelAccept.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelAccept.Location = New System.Drawing.Point(8, 128)
    Me.LabelAccept.Name = "LabelAccept"
    Me.LabelAccept.Size = New System.Drawing.Size(44, 27)
    Me.LabelAccept.TabIndex = 16
    Me.LabelAccept.Text = "Accept:"
    Me.LabelAccept.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelRedirectUrl
    '
    Me.LabelRedirectUrl.AutoSize = True
    Me.LabelRedirectUrl.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelRedirectUrl.Location = New System.Drawing.Point(8, 233)
    Me.LabelRedirectUrl.Name = "LabelRedirectUrl"
    Me.LabelRedirectUrl.Size = New System.Drawing.Size(66, 26)
    Me.LabelRedirectUrl.TabIndex = 12
    Me.LabelRedirectUrl.Text = "Redirect Url:"
    Me.LabelRedirectUrl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelClientSecret
    '
    Me.LabelClientSecret.AutoSize = True
    Me.LabelClientSecret.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelClientSecret.Location = New System.Drawing.Point(8, 207)
    Me.LabelClientSecret.Name = "LabelClientSecret"
    Me.LabelClientSecret.Size = New System.Drawing.Size(70, 26)
    Me.LabelClientSecret.TabIndex = 11
    Me.LabelClientSecret.Text = "Client Secret:"
    Me.LabelClientSecret.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelClientId
    '
    Me.LabelClientId.AutoSize = True
    Me.LabelClientId.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelClientId.Location = New System.Drawing.Point(8, 181)
    Me.LabelClientId.Name = "LabelClientId"
    Me.LabelClientId.Size = New System.Drawing.Size(48, 26)
    Me.LabelClientId.TabIndex = 10
    Me.LabelClientId.Text = "Client Id:"
    Me.LabelClientId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'ButtonTestWebConnection
    '
    Me.ButtonTestWebConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.ButtonTestWebConnection, 2)
    Me.ButtonTestWebConnection.Location = New System.Drawing.Point(347, 265)
    Me.ButtonTestWebConnection.Name = "ButtonTestWebConnection"
    Me.ButtonTestWebConnection.Size = New System.Drawing.Size(154, 23)
    Me.ButtonTestWebConnection.TabIndex = 8
    Me.ButtonTestWebConnection.Text = "&Test Connection"
    Me.ButtonTestWebConnection.UseVisualStyleBackColor = True
    '
    'ComboBoxScope
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.ComboBoxScope, 2)
    Me.ComboBoxScope.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ComboBoxScope.FormattingEnabled = True
    Me.ComboBoxScope.Location = New System.Drawing.Point(118, 104)
    Me.ComboBoxScope.Name = "ComboBoxScope"
    Me.ComboBoxScope.Size = New System.Drawing.Size(383, 21)
    Me.ComboBoxScope.TabIndex = 3
    '
    'LabelOAuthProvider
    '
    Me.LabelOAuthProvider.AutoSize = True
    Me.LabelOAuthProvider.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelOAuthProvider.Location = New System.Drawing.Point(8, 74)
    Me.LabelOAuthProvider.Name = "LabelOAuthProvider"
    Me.LabelOAuthProvider.Size = New System.Drawing.Size(82, 27)
    Me.LabelOAuthProvider.TabIndex = 6
    Me.LabelOAuthProvider.Text = "OAuth Provider:"
    Me.LabelOAuthProvider.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelScope
    '
    Me.LabelScope.AutoSize = True
    Me.LabelScope.Dock = System.Windows.Forms.DockStyle.Left
    Me.LabelScope.Location = New System.Drawing.Point(8, 101)
    Me.LabelScope.Name = "LabelScope"
    Me.LabelScope.Size = New System.Drawing.Size(41, 27)
    Me.LabelScope.TabIndex = 7
    Me.LabelScope.Text = "Scope:"
    Me.LabelScope.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'LabelDiscovering
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.LabelDiscovering, 2)
    Me.LabelDiscovering.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LabelDiscovering.Location = New System.Drawing.Point(118, 155)
    Me.LabelDiscovering.Name = "LabelDiscovering"
    Me.LabelDiscovering.Size = New System.Drawing.Size(383, 26)
    Me.LabelDiscovering.TabIndex = 9
    Me.LabelDiscovering.Text = "Discovering..."
    Me.LabelDiscovering.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'TextBoxClientId
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.TextBoxClientId, 2)
    Me.TextBoxClientId.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextBoxClientId.Location = New System.Drawing.Point(118, 184)
    Me.TextBoxClientId.Name = "TextBoxClientId"
    Me.TextBoxClientId.Size = New System.Drawing.Size(383, 20)
    Me.TextBoxClientId.TabIndex = 13
    '
    'TextBoxClientSecret
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.TextBoxClientSecret, 2)
    Me.TextBoxClientSecret.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextBoxClientSecret.Location = New System.Drawing.Point(118, 210)
    Me.TextBoxClientSecret.Name = "TextBoxClientSecret"
    Me.TextBoxClientSecret.Size = New System.Drawing.Size(383, 20)
    Me.TextBoxClientSecret.TabIndex = 14
    '
    'TextBoxRedirectUrl
    '
    Me.TableLayoutPanelConnectOData.SetColumnSpan(Me.TextBoxRedirectUrl, 2)
    Me.TextBoxRedirectUrl.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextBoxRedirectUrl.Location = New System.Drawing.Point(118, 236)
    Me.TextBoxRedirectUrl.Name = "TextBoxRedirectUrl"
    Me.TextBoxRedirectUrl.Size = New System.Drawing.Size(383, 20)
    Me.TextBoxRedirectUrl.TabIndex = 15
    '
    'PageConnectWeb
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.Controls.Add(Me.TableLayoutPanelConnectOData)
    Me.Name = "PageConnectWeb"
    Me.Size = New System.Drawing.Size(509, 291)
    Me.TableLayoutPanelConnectOData.ResumeLayout(False)
    Me.TableLayoutPanelConnectOData.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents ComboBoxUrl As System.Windows.Forms.ComboBox
  Friend WithEvents ComboBoxOAuthProvider As System.Windows.Forms.ComboBox
  Friend WithEvents LabelUrl As System.Windows.Forms.Label
  Friend WithEvents LabelServiceUrl As System.Windows.Forms.Label
  Friend WithEvents ComboBoxServiceUrl As System.Windows.Forms.ComboBox
  Friend WithEvents TableLayoutPanelConnectOData As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents ButtonTestWebConnection As System.Windows.Forms.Button
  Friend WithEvents ComboBoxScope As System.Windows.Forms.ComboBox
  Friend WithEvents LabelOAuthProvider As System.Windows.Forms.Label
  Friend WithEvents LabelScope As System.Windows.Forms.Label
  Friend WithEvents LabelDiscovering As System.Windows.Forms.Label
  Friend WithEvents LabelRedirectUrl As System.Windows.Forms.Label
  Friend WithEvents LabelClientSecret As System.Windows.Forms.Label
  Friend WithEvents LabelClientId As System.Windows.Forms.Label
  Friend WithEvents TextBoxClientId As System.Windows.Forms.TextBox
  Friend WithEvents TextBoxClientSecret As System.Windows.Forms.TextBox
  Friend WithEvents TextBoxRedirectUrl As System.Windows.Forms.TextBox
  Friend WithEvents ComboBoxAccept As System.Windows.Forms.ComboBox
  Friend WithEvents LabelAccept As System.Windows.Forms.Label
  Friend WithEvents ComboBoxAcceptText As System.Windows.Forms.ComboBox

End Class
