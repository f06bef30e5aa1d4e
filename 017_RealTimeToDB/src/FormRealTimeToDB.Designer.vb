<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormRealTimeToDB
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                    If Not TrayIcon Is Nothing Then
                        TrayIcon.Dispose()
                    End If
                End If
                If Not Manager Is Nothing Then
                    Manager.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormRealTimeToDB))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MenuItemFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemOpenConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemConnectionManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemProviderManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemOperations = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemServiceStart = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemServicePause = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemServiceStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemDatabaseReload = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemDatabaseSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemInterfaceLanguage = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageEnglish = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageFrench = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageItalian = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemLanguageRussian = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemOnlineHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemSupport = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemWebsite = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparatorRealTimeToExcel = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemRealTimeToExcel = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemRealTimeToExcelHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemRealTimeToExcelOnlineHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemRealTimeToExcelProviderManager = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemRealTimeToExcelRegisterProduct = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemHelpRegister = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelpBuy = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItemHelpCheckUpdates = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuItemHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New RealTimeToDB.ToolStripEx()
        Me.ButtonServiceStart = New System.Windows.Forms.ToolStripButton()
        Me.ButtonServicePause = New System.Windows.Forms.ToolStripButton()
        Me.ButtonServiceStop = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ButtonDatabaseReload = New System.Windows.Forms.ToolStripButton()
        Me.ButtonDatabaseSave = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.ButtonConnections = New System.Windows.Forms.ToolStripButton()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.PanelTop = New System.Windows.Forms.Panel()
        Me.TableServices = New System.Windows.Forms.DataGridView()
        Me.ColumnStateImage = New System.Windows.Forms.DataGridViewImageColumn()
        Me.ColumnTable = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnRowCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnPendingRowCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnPendingTopics = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnLastNotify = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnLastRefresh = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnLastSave = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnTopicCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnAvgSaveRow = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnProgID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnServer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColumnDatabase = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.TextBoxLog = New System.Windows.Forms.TextBox()
        Me.MenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.TableServices, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 340)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(624, 22)
        Me.StatusStrip1.TabIndex = 5
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemFile, Me.MenuItemOperations, Me.MenuItemOptions, Me.MenuItemHelp})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(624, 24)
        Me.MenuStrip1.TabIndex = 6
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MenuItemFile
        '
        Me.MenuItemFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemOpenConfig, Me.MenuItemConnectionManager, Me.MenuItemProviderManager, Me.ToolStripSeparator1, Me.MenuItemFileExit})
        Me.MenuItemFile.Name = "MenuItemFile"
        Me.MenuItemFile.Size = New System.Drawing.Size(37, 20)
        Me.MenuItemFile.Text = "&File"
        '
        'MenuItemOpenConfig
        '
        Me.MenuItemOpenConfig.Name = "MenuItemOpenConfig"
        Me.MenuItemOpenConfig.Size = New System.Drawing.Size(218, 22)
        Me.MenuItemOpenConfig.Text = "Open Configuration File"
        '
        'MenuItemConnectionManager
        '
        Me.MenuItemConnectionManager.Image = My.Resources.Resources.gConnectionManager
        Me.MenuItemConnectionManager.Name = "MenuItemConnectionManager"
        Me.MenuItemConnectionManager.Size = New System.Drawing.Size(218, 22)
        Me.MenuItemConnectionManager.Text = "Open Connection Manager"
        '
        'MenuItemProviderManager
        '
        Me.MenuItemProviderManager.Image = My.Resources.Resources.RealTimeToExcel
        Me.MenuItemProviderManager.Name = "MenuItemProviderManager"
        Me.MenuItemProviderManager.Size = New System.Drawing.Size(218, 22)
        Me.MenuItemProviderManager.Text = "Open Provider Manager"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(215, 6)
        '
        'MenuItemFileExit
        '
        Me.MenuItemFileExit.Name = "MenuItemFileExit"
        Me.MenuItemFileExit.Size = New System.Drawing.Size(218, 22)
        Me.MenuItemFileExit.Text = "E&xit"
        '
        'MenuItemOperations
        '
        Me.MenuItemOperations.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemServiceStart, Me.MenuItemServicePause, Me.MenuItemServiceStop, Me.ToolStripSeparator2, Me.MenuItemDatabaseReload, Me.MenuItemDatabaseSave})
        Me.MenuItemOperations.Name = "MenuItemOperations"
        Me.MenuItemOperations.Size = New System.Drawing.Size(77, 20)
        Me.MenuItemOperations.Text = "O&perations"
        '
        'MenuItemServiceStart
        '
        Me.MenuItemServiceStart.Image = My.Resources.Resources.service_start
        Me.MenuItemServiceStart.Name = "MenuItemServiceStart"
        Me.MenuItemServiceStart.Size = New System.Drawing.Size(190, 22)
        Me.MenuItemServiceStart.Text = "S&tart Services"
        '
        'MenuItemServicePause
        '
        Me.MenuItemServicePause.Image = My.Resources.Resources.service_pause
        Me.MenuItemServicePause.Name = "MenuItemServicePause"
        Me.MenuItemServicePause.Size = New System.Drawing.Size(190, 22)
        Me.MenuItemServicePause.Text = "Pause Services"
        '
        'MenuItemServiceStop
        '
        Me.MenuItemServiceStop.Image = My.Resources.Resources.service_stop
        Me.MenuItemServiceStop.Name = "MenuItemServiceStop"
        Me.MenuItemServiceStop.Size = New System.Drawing.Size(190, 22)
        Me.MenuItemServiceStop.Text = "St&op Services"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(187, 6)
        '
        'MenuItemDatabaseReload
        '
        Me.MenuItemDatabaseReload.Image = My.Resources.Resources.database_reload
        Me.MenuItemDatabaseReload.Name = "MenuItemDatabaseReload"
        Me.MenuItemDatabaseReload.Size = New System.Drawing.Size(190, 22)
        Me.MenuItemDatabaseReload.Text = "&Reload Database Data"
        '
        'MenuItemDatabaseSave
        '
        Me.MenuItemDatabaseSave.Image = My.Resources.Resources.database_save
        Me.MenuItemDatabaseSave.Name = "MenuItemDatabaseSave"
        Me.MenuItemDatabaseSave.Size = New System.Drawing.Size(190, 22)
        Me.MenuItemDatabaseSave.Text = "&Save Data to Database"
        '
        'MenuItemOptions
        '
        Me.MenuItemOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemInterfaceLanguage})
        Me.MenuItemOptions.Name = "MenuItemOptions"
        Me.MenuItemOptions.Size = New System.Drawing.Size(61, 20)
        Me.MenuItemOptions.Text = "&Options"
        '
        'MenuItemInterfaceLanguage
        '
        Me.MenuItemInterfaceLanguage.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemLanguageEnglish, Me.MenuItemLanguageFrench, Me.MenuItemLanguageItalian, Me.MenuItemLanguageRussian})
        Me.MenuItemInterfaceLanguage.Name = "MenuItemInterfaceLanguage"
        Me.MenuItemInterfaceLanguage.Size = New System.Drawing.Size(175, 22)
        Me.MenuItemInterfaceLanguage.Text = "Interface Language"
        '
        'MenuItemLanguageEnglish
        '
        Me.MenuItemLanguageEnglish.Name = "MenuItemLanguageEnglish"
        Me.MenuItemLanguageEnglish.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageEnglish.Text = "English"
        '
        'MenuItemLanguageFrench
        '
        Me.MenuItemLanguageFrench.Name = "MenuItemLanguageFrench"
        Me.MenuItemLanguageFrench.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageFrench.Text = "French"
        '
        'MenuItemLanguageItalian
        '
        Me.MenuItemLanguageItalian.Name = "MenuItemLanguageItalian"
        Me.MenuItemLanguageItalian.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageItalian.Text = "Italian"
        '
        'MenuItemLanguageRussian
        '
        Me.MenuItemLanguageRussian.Name = "MenuItemLanguageRussian"
        Me.MenuItemLanguageRussian.Size = New System.Drawing.Size(114, 22)
        Me.MenuItemLanguageRussian.Text = "Russian"
        '
        'MenuItemHelp
        '
        Me.MenuItemHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemHelpContents, Me.MenuItemOnlineHelp, Me.MenuItemSupport, Me.MenuItemWebsite, Me.ToolStripSeparatorRealTimeToExcel, Me.MenuItemRealTimeToExcel, Me.toolStripSeparator5, Me.MenuItemHelpRegister, Me.MenuItemHelpBuy, Me.MenuItemHelpCheckUpdates, Me.ToolStripSeparator3, Me.MenuItemHelpAbout})
        Me.MenuItemHelp.Name = "MenuItemHelp"
        Me.MenuItemHelp.Size = New System.Drawing.Size(44, 20)
        Me.MenuItemHelp.Text = "&Help"
        '
        'MenuItemHelpContents
        '
        Me.MenuItemHelpContents.Image = My.Resources.Resources.help
        Me.MenuItemHelpContents.Name = "MenuItemHelpContents"
        Me.MenuItemHelpContents.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemHelpContents.Text = "&Help"
        '
        'MenuItemOnlineHelp
        '
        Me.MenuItemOnlineHelp.Image = My.Resources.Resources.html_page
        Me.MenuItemOnlineHelp.Name = "MenuItemOnlineHelp"
        Me.MenuItemOnlineHelp.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemOnlineHelp.Text = "Online Help"
        '
        'MenuItemSupport
        '
        Me.MenuItemSupport.Name = "MenuItemSupport"
        Me.MenuItemSupport.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemSupport.Text = "Technical Support"
        '
        'MenuItemWebsite
        '
        Me.MenuItemWebsite.Image = My.Resources.Resources.website
        Me.MenuItemWebsite.Name = "MenuItemWebsite"
        Me.MenuItemWebsite.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemWebsite.Text = "RealTimeDB Website"
        '
        'ToolStripSeparatorRealTimeToExcel
        '
        Me.ToolStripSeparatorRealTimeToExcel.Name = "ToolStripSeparatorRealTimeToExcel"
        Me.ToolStripSeparatorRealTimeToExcel.Size = New System.Drawing.Size(185, 6)
        '
        'MenuItemRealTimeToExcel
        '
        Me.MenuItemRealTimeToExcel.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItemRealTimeToExcelHelp, Me.MenuItemRealTimeToExcelOnlineHelp, Me.MenuItemRealTimeToExcelProviderManager, Me.MenuItemRealTimeToExcelRegisterProduct})
        Me.MenuItemRealTimeToExcel.Image = My.Resources.Resources.RealTimeToExcel
        Me.MenuItemRealTimeToExcel.Name = "MenuItemRealTimeToExcel"
        Me.MenuItemRealTimeToExcel.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemRealTimeToExcel.Text = "RealTimeToExcel"
        '
        'MenuItemRealTimeToExcelHelp
        '
        Me.MenuItemRealTimeToExcelHelp.Image = My.Resources.Resources.help
        Me.MenuItemRealTimeToExcelHelp.Name = "MenuItemRealTimeToExcelHelp"
        Me.MenuItemRealTimeToExcelHelp.Size = New System.Drawing.Size(168, 22)
        Me.MenuItemRealTimeToExcelHelp.Text = "Help"
        '
        'MenuItemRealTimeToExcelOnlineHelp
        '
        Me.MenuItemRealTimeToExcelOnlineHelp.Image = My.Resources.Resources.html_page
        Me.MenuItemRealTimeToExcelOnlineHelp.Name = "MenuItemRealTimeToExcelOnlineHelp"
        Me.MenuItemRealTimeToExcelOnlineHelp.Size = New System.Drawing.Size(168, 22)
        Me.MenuItemRealTimeToExcelOnlineHelp.Text = "Online Help"
        '
        'MenuItemRealTimeToExcelProviderManager
        '
        Me.MenuItemRealTimeToExcelProviderManager.Image = My.Resources.Resources.RealTimeToExcel
        Me.MenuItemRealTimeToExcelProviderManager.Name = "MenuItemRealTimeToExcelProviderManager"
        Me.MenuItemRealTimeToExcelProviderManager.Size = New System.Drawing.Size(168, 22)
        Me.MenuItemRealTimeToExcelProviderManager.Text = "Provider Manager"
        '
        'MenuItemRealTimeToExcelRegisterProduct
        '
        Me.MenuItemRealTimeToExcelRegisterProduct.Name = "MenuItemRealTimeToExcelRegisterProduct"
        Me.MenuItemRealTimeToExcelRegisterProduct.Size = New System.Drawing.Size(168, 22)
        Me.MenuItemRealTimeToExcelRegisterProduct.Text = "Register Product"
        '
        'toolStripSeparator5
        '
        Me.toolStripSeparator5.Name = "toolStripSeparator5"
        Me.toolStripSeparator5.Size = New System.Drawing.Size(185, 6)
        '
        'MenuItemHelpRegister
        '
        Me.MenuItemHelpRegister.Name = "MenuItemHelpRegister"
        Me.MenuItemHelpRegister.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemHelpRegister.Text = "Register Product"
        '
        'MenuItemHelpBuy
        '
        Me.MenuItemHelpBuy.Name = "MenuItemHelpBuy"
        Me.MenuItemHelpBuy.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemHelpBuy.Text = "Buy License"
        '
        'MenuItemHelpCheckUpdates
        '
        Me.MenuItemHelpCheckUpdates.Name = "MenuItemHelpCheckUpdates"
        Me.MenuItemHelpCheckUpdates.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemHelpCheckUpdates.Text = "Check Updates"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(185, 6)
        '
        'MenuItemHelpAbout
        '
        Me.MenuItemHelpAbout.Name = "MenuItemHelpAbout"
        Me.MenuItemHelpAbout.Size = New System.Drawing.Size(188, 22)
        Me.MenuItemHelpAbout.Text = "&About RealTimeToDB"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ButtonServiceStart, Me.ButtonServicePause, Me.ButtonServiceStop, Me.ToolStripSeparator4, Me.ButtonDatabaseReload, Me.ButtonDatabaseSave, Me.ToolStripSeparator6, Me.ButtonConnections})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(624, 25)
        Me.ToolStrip1.TabIndex = 7
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ButtonServiceStart
        '
        Me.ButtonServiceStart.Image = My.Resources.Resources.service_start
        Me.ButtonServiceStart.ImageTransparentColor = System.Drawing.Color.White
        Me.ButtonServiceStart.Name = "ButtonServiceStart"
        Me.ButtonServiceStart.Size = New System.Drawing.Size(51, 22)
        Me.ButtonServiceStart.Text = "Start"
        '
        'ButtonServicePause
        '
        Me.ButtonServicePause.Image = My.Resources.Resources.service_pause
        Me.ButtonServicePause.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonServicePause.Name = "ButtonServicePause"
        Me.ButtonServicePause.Size = New System.Drawing.Size(58, 22)
        Me.ButtonServicePause.Text = "Pause"
        '
        'ButtonServiceStop
        '
        Me.ButtonServiceStop.Image = My.Resources.Resources.service_stop
        Me.ButtonServiceStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonServiceStop.Name = "ButtonServiceStop"
        Me.ButtonServiceStop.Size = New System.Drawing.Size(51, 22)
        Me.ButtonServiceStop.Text = "Stop"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'ButtonDatabaseReload
        '
        Me.ButtonDatabaseReload.Image = CType(resources.GetObject("ButtonDatabaseReload.Image"), System.Drawing.Image)
        Me.ButtonDatabaseReload.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonDatabaseReload.Name = "ButtonDatabaseReload"
        Me.ButtonDatabaseReload.Size = New System.Drawing.Size(63, 22)
        Me.ButtonDatabaseReload.Text = "Reload"
        '
        'ButtonDatabaseSave
        '
        Me.ButtonDatabaseSave.Image = CType(resources.GetObject("ButtonDatabaseSave.Image"), System.Drawing.Image)
        Me.ButtonDatabaseSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonDatabaseSave.Name = "ButtonDatabaseSave"
        Me.ButtonDatabaseSave.Size = New System.Drawing.Size(51, 22)
        Me.ButtonDatabaseSave.Text = "Save"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'ButtonConnections
        '
        Me.ButtonConnections.Image = My.Resources.Resources.gConnectionManager
        Me.ButtonConnections.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ButtonConnections.Name = "ButtonConnections"
        Me.ButtonConnections.Size = New System.Drawing.Size(94, 22)
        Me.ButtonConnections.Text = "Connections"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 49)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.PanelTop)
        Me.SplitContainer1.Panel1.Controls.Add(Me.TableServices)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel1)
        Me.SplitContainer1.Size = New System.Drawing.Size(624, 291)
        Me.SplitContainer1.SplitterDistance = 150
        Me.SplitContainer1.SplitterWidth = 2
        Me.SplitContainer1.TabIndex = 8
        '
        'PanelTop
        '
        Me.PanelTop.BackColor = System.Drawing.SystemColors.ControlDark
        Me.PanelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelTop.Location = New System.Drawing.Point(0, 0)
        Me.PanelTop.Name = "PanelTop"
        Me.PanelTop.Size = New System.Drawing.Size(624, 1)
        Me.PanelTop.TabIndex = 1
        '
        'TableServices
        '
        Me.TableServices.AllowUserToAddRows = False
        Me.TableServices.AllowUserToDeleteRows = False
        Me.TableServices.AllowUserToResizeRows = False
        Me.TableServices.AutoGenerateColumns = False
        Me.TableServices.BackgroundColor = System.Drawing.SystemColors.ControlLightLight
        Me.TableServices.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TableServices.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.TableServices.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.TableServices.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.TableServices.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColumnStateImage, Me.ColumnTable, Me.ColumnRowCount, Me.ColumnPendingRowCount, Me.ColumnPendingTopics, Me.ColumnLastNotify, Me.ColumnLastRefresh, Me.ColumnLastSave, Me.ColumnStatus, Me.ColumnTopicCount, Me.ColumnAvgSaveRow, Me.ColumnProgID, Me.ColumnServer, Me.ColumnDatabase})
        Me.TableServices.DataSource = Me.BindingSource1
        Me.TableServices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableServices.GridColor = System.Drawing.SystemColors.ControlLight
        Me.TableServices.Location = New System.Drawing.Point(0, 0)
        Me.TableServices.Name = "TableServices"
        Me.TableServices.ReadOnly = True
        Me.TableServices.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.TableServices.RowHeadersVisible = False
        Me.TableServices.Size = New System.Drawing.Size(624, 150)
        Me.TableServices.TabIndex = 0
        '
        'ColumnStateImage
        '
        Me.ColumnStateImage.DataPropertyName = "Status"
        Me.ColumnStateImage.Frozen = True
        Me.ColumnStateImage.HeaderText = ""
        Me.ColumnStateImage.Image = My.Resources.Resources.bullet_green
        Me.ColumnStateImage.Name = "ColumnStateImage"
        Me.ColumnStateImage.ReadOnly = True
        Me.ColumnStateImage.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColumnStateImage.Width = 20
        '
        'ColumnTable
        '
        Me.ColumnTable.DataPropertyName = "Table"
        Me.ColumnTable.Frozen = True
        Me.ColumnTable.HeaderText = "Table"
        Me.ColumnTable.Name = "ColumnTable"
        Me.ColumnTable.ReadOnly = True
        Me.ColumnTable.Width = 120
        '
        'ColumnRowCount
        '
        Me.ColumnRowCount.DataPropertyName = "RowCount"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ColumnRowCount.DefaultCellStyle = DataGridViewCellStyle2
        Me.ColumnRowCount.HeaderText = "Rows"
        Me.ColumnRowCount.Name = "ColumnRowCount"
        Me.ColumnRowCount.ReadOnly = True
        Me.ColumnRowCount.Width = 40
        '
        'ColumnPendingRowCount
        '
        Me.ColumnPendingRowCount.DataPropertyName = "PendingRowCount"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.ColumnPendingRowCount.DefaultCellStyle = DataGridViewCellStyle3
        Me.ColumnPendingRowCount.HeaderText = "Pending"
        Me.ColumnPendingRowCount.Name = "ColumnPendingRowCount"
        Me.ColumnPendingRowCount.ReadOnly = True
        Me.ColumnPendingRowCount.Width = 52
        '
        'ColumnPendingTopics
        '
        Me.ColumnPendingTopics.DataPropertyName = "LastTopicCount"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.ColumnPendingTopics.DefaultCellStyle = DataGridViewCellStyle4
        Me.ColumnPendingTopics.HeaderText = "Last Topics"
        Me.ColumnPendingTopics.Name = "ColumnPendingTopics"
        Me.ColumnPendingTopics.ReadOnly = True
        Me.ColumnPendingTopics.Width = 70
        '
        'ColumnLastNotify
        '
        Me.ColumnLastNotify.DataPropertyName = "LastNotify"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.ColumnLastNotify.DefaultCellStyle = DataGridViewCellStyle5
        Me.ColumnLastNotify.HeaderText = "Last Notify"
        Me.ColumnLastNotify.Name = "ColumnLastNotify"
        Me.ColumnLastNotify.ReadOnly = True
        Me.ColumnLastNotify.Width = 75
        '
        'ColumnLastRefresh
        '
        Me.ColumnLastRefresh.DataPropertyName = "LastRefresh"
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.ColumnLastRefresh.DefaultCellStyle = DataGridViewCellStyle6
        Me.ColumnLastRefresh.HeaderText = "Last Refresh"
        Me.ColumnLastRefresh.Name = "ColumnLastRefresh"
        Me.ColumnLastRefresh.ReadOnly = True
        Me.ColumnLastRefresh.Width = 75
        '
        'ColumnLastSave
        '
        Me.ColumnLastSave.DataPropertyName = "LastSave"
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.ColumnLastSave.DefaultCellStyle = DataGridViewCellStyle7
        Me.ColumnLastSave.HeaderText = "Last Save"
        Me.ColumnLastSave.Name = "ColumnLastSave"
        Me.ColumnLastSave.ReadOnly = True
        Me.ColumnLastSave.Width = 75
        '
        'ColumnStatus
        '
        Me.ColumnStatus.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColumnStatus.DataPropertyName = "Status"
        Me.ColumnStatus.FillWeight = 300.0!
        Me.ColumnStatus.HeaderText = "Status"
        Me.ColumnStatus.MinimumWidth = 45
        Me.ColumnStatus.Name = "ColumnStatus"
        Me.ColumnStatus.ReadOnly = True
        '
        'ColumnTopicCount
        '
        Me.ColumnTopicCount.DataPropertyName = "TopicCount"
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.ColumnTopicCount.DefaultCellStyle = DataGridViewCellStyle8
        Me.ColumnTopicCount.HeaderText = "Topics"
        Me.ColumnTopicCount.Name = "ColumnTopicCount"
        Me.ColumnTopicCount.ReadOnly = True
        Me.ColumnTopicCount.Width = 45
        '
        'ColumnAvgSaveRow
        '
        Me.ColumnAvgSaveRow.DataPropertyName = "AvgSaveRowTime"
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.ColumnAvgSaveRow.DefaultCellStyle = DataGridViewCellStyle9
        Me.ColumnAvgSaveRow.HeaderText = "MSPR"
        Me.ColumnAvgSaveRow.Name = "ColumnAvgSaveRow"
        Me.ColumnAvgSaveRow.ReadOnly = True
        Me.ColumnAvgSaveRow.Width = 50
        '
        'ColumnProgID
        '
        Me.ColumnProgID.DataPropertyName = "ProgID"
        Me.ColumnProgID.HeaderText = "ProgID"
        Me.ColumnProgID.Name = "ColumnProgID"
        Me.ColumnProgID.ReadOnly = True
        Me.ColumnProgID.Width = 55
        '
        'ColumnServer
        '
        Me.ColumnServer.DataPropertyName = "ServerName"
        Me.ColumnServer.HeaderText = "Server"
        Me.ColumnServer.Name = "ColumnServer"
        Me.ColumnServer.ReadOnly = True
        Me.ColumnServer.Width = 80
        '
        'ColumnDatabase
        '
        Me.ColumnDatabase.DataPropertyName = "DatabaseName"
        Me.ColumnDatabase.HeaderText = "Database"
        Me.ColumnDatabase.Name = "ColumnDatabase"
        Me.ColumnDatabase.ReadOnly = True
        Me.ColumnDatabase.Width = 80
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Controls.Add(Me.TextBoxLog)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel1.Size = New System.Drawing.Size(624, 139)
        Me.Panel1.TabIndex = 0
        '
        'TextBoxLog
        '
        Me.TextBoxLog.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxLog.Location = New System.Drawing.Point(5, 0)
        Me.TextBoxLog.Margin = New System.Windows.Forms.Padding(5, 3, 3, 3)
        Me.TextBoxLog.Multiline = True
        Me.TextBoxLog.Name = "TextBoxLog"
        Me.TextBoxLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLog.Size = New System.Drawing.Size(619, 139)
        Me.TextBoxLog.TabIndex = 0
        '
        'FormRealTimeToDB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 362)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormRealTimeToDB"
        Me.Text = "RealTimeToDB"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.TableServices, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MenuItemFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemOperations As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemDatabaseReload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemDatabaseSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As RealTimeToDB.ToolStripEx
    Friend WithEvents ButtonServiceStart As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonServiceStop As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonDatabaseSave As System.Windows.Forms.ToolStripButton
    Friend WithEvents ButtonDatabaseReload As System.Windows.Forms.ToolStripButton
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TableServices As System.Windows.Forms.DataGridView
    Friend WithEvents TextBoxLog As System.Windows.Forms.TextBox
    Friend WithEvents MenuItemServiceStart As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemServiceStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BindingSource1 As System.Windows.Forms.BindingSource
    Friend WithEvents MenuItemOpenConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemServicePause As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonServicePause As System.Windows.Forms.ToolStripButton
    Friend WithEvents MenuItemHelpRegister As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelpBuy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemHelpCheckUpdates As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PanelTop As System.Windows.Forms.Panel
    Friend WithEvents ColumnStateImage As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents ColumnTable As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnRowCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnPendingRowCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnPendingTopics As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnLastNotify As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnLastRefresh As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnLastSave As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnTopicCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnAvgSaveRow As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnProgID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnServer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColumnDatabase As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MenuItemConnectionManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents MenuItemOnlineHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemSupport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemWebsite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparatorRealTimeToExcel As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuItemRealTimeToExcel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemRealTimeToExcelHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemRealTimeToExcelOnlineHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemRealTimeToExcelRegisterProduct As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemProviderManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemRealTimeToExcelProviderManager As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ButtonConnections As System.Windows.Forms.ToolStripButton
    Friend WithEvents MenuItemOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemInterfaceLanguage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemLanguageEnglish As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemLanguageFrench As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemLanguageItalian As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItemLanguageRussian As System.Windows.Forms.ToolStripMenuItem

End Class
