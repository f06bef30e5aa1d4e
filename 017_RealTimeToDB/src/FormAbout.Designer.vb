<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormAbout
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormAbout))
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.PanelBottomLine = New System.Windows.Forms.Panel()
        Me.PanelTop = New System.Windows.Forms.Panel()
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox()
        Me.LabelCopyrightCompany = New System.Windows.Forms.Label()
        Me.PanelTopLine = New System.Windows.Forms.Panel()
        Me.LabelCopyrightExpire = New System.Windows.Forms.Label()
        Me.LabelCopyrightAbout = New System.Windows.Forms.Label()
        Me.PanelBottom.SuspendLayout()
        Me.PanelTop.SuspendLayout()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonOK
        '
        Me.ButtonOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonOK.Location = New System.Drawing.Point(267, 6)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.Size = New System.Drawing.Size(75, 23)
        Me.ButtonOK.TabIndex = 22
        Me.ButtonOK.Text = "&OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'PanelBottom
        '
        Me.PanelBottom.BackColor = System.Drawing.Color.Transparent
        Me.PanelBottom.Controls.Add(Me.PanelBottomLine)
        Me.PanelBottom.Controls.Add(Me.ButtonOK)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 237)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(354, 35)
        Me.PanelBottom.TabIndex = 0
        '
        'PanelBottomLine
        '
        Me.PanelBottomLine.BackColor = System.Drawing.SystemColors.ControlDark
        Me.PanelBottomLine.Location = New System.Drawing.Point(12, 0)
        Me.PanelBottomLine.Name = "PanelBottomLine"
        Me.PanelBottomLine.Size = New System.Drawing.Size(330, 1)
        Me.PanelBottomLine.TabIndex = 23
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.PictureBoxLogo)
        Me.PanelTop.Controls.Add(Me.LabelCopyrightCompany)
        Me.PanelTop.Controls.Add(Me.PanelTopLine)
        Me.PanelTop.Controls.Add(Me.LabelCopyrightExpire)
        Me.PanelTop.Controls.Add(Me.LabelCopyrightAbout)
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(354, 237)
        Me.PanelTop.TabIndex = 1
        '
        'PictureBoxLogo
        '
        Me.PictureBoxLogo.Image = My.Resources.logo_en
        Me.PictureBoxLogo.Location = New System.Drawing.Point(15, 8)
        Me.PictureBoxLogo.Name = "PictureBoxLogo"
        Me.PictureBoxLogo.Size = New System.Drawing.Size(330, 65)
        Me.PictureBoxLogo.TabIndex = 24
        Me.PictureBoxLogo.TabStop = False
        '
        'LabelCopyrightCompany
        '
        Me.LabelCopyrightCompany.AutoSize = True
        Me.LabelCopyrightCompany.Location = New System.Drawing.Point(13, 119)
        Me.LabelCopyrightCompany.Name = "LabelCopyrightCompany"
        Me.LabelCopyrightCompany.Size = New System.Drawing.Size(217, 13)
        Me.LabelCopyrightCompany.TabIndex = 23
        Me.LabelCopyrightCompany.Text = "© 2013-2016 Galtario Technology Corporation"
        '
        'PanelTopLine
        '
        Me.PanelTopLine.BackColor = System.Drawing.SystemColors.ControlDark
        Me.PanelTopLine.Location = New System.Drawing.Point(12, 79)
        Me.PanelTopLine.Name = "PanelTopLine"
        Me.PanelTopLine.Size = New System.Drawing.Size(330, 1)
        Me.PanelTopLine.TabIndex = 20
        '
        'LabelCopyrightExpire
        '
        Me.LabelCopyrightExpire.Location = New System.Drawing.Point(12, 161)
        Me.LabelCopyrightExpire.Name = "LabelCopyrightExpire"
        Me.LabelCopyrightExpire.Size = New System.Drawing.Size(294, 73)
        Me.LabelCopyrightExpire.TabIndex = 17
        Me.LabelCopyrightExpire.Text = "This product is licensed to:"
        '
        'LabelCopyrightAbout
        '
        Me.LabelCopyrightAbout.AutoSize = True
        Me.LabelCopyrightAbout.Location = New System.Drawing.Point(13, 96)
        Me.LabelCopyrightAbout.Name = "LabelCopyrightAbout"
        Me.LabelCopyrightAbout.Size = New System.Drawing.Size(120, 13)
        Me.LabelCopyrightAbout.TabIndex = 16
        Me.LabelCopyrightAbout.Text = "RealTimeToDB X.X.X.X"
        '
        'FormAbout
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.ButtonOK
        Me.ClientSize = New System.Drawing.Size(354, 272)
        Me.Controls.Add(Me.PanelTop)
        Me.Controls.Add(Me.PanelBottom)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "Location", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = My.MySettings.Default.Location
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormAbout"
        Me.ShowInTaskbar = False
        Me.Text = "About RealTimeToDB"
        Me.PanelBottom.ResumeLayout(False)
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonOK As Button
    Friend WithEvents PanelBottom As Panel
    Friend WithEvents PanelTop As Panel
    Friend WithEvents LabelCopyrightExpire As Label
    Friend WithEvents LabelCopyrightAbout As Label
    Friend WithEvents PanelTopLine As Panel
    Friend WithEvents LabelCopyrightCompany As Label
    Friend WithEvents PanelBottomLine As Panel
    Friend WithEvents PictureBoxLogo As PictureBox
End Class
