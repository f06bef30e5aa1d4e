' The application's main window. Load picks a registry key and product version from the assembly's
' major version, subscribes to the shared app-message event and to the manager's PropertyChanged,
' binds the manager's table list to the grid, loads language and help, builds the optional tray
' icon and may auto-start the manager. Menu items and toolbar buttons share handlers that call the
' manager or launch helper programs beside the executable. Manager state comes back through
' PropertyChanged, which enables each menu item and its matching button. Closing is cancelled
' until the manager is ready, and StopAll receives Close as the callback that retries it.
Imports System.Globalization
Imports Microsoft.Win32

Partial Public Class FormRealTimeToDB

    ''' <summary>
    ''' Guards only LastMessage; the queue is locked on itself.
    ''' </summary>
    Private Shared MessageLock As New Object()
    ''' <summary>
    ''' Log lines waiting to be shown. Any thread can add to it, but only the main thread drains it,
    ''' so a line from a worker thread appears when the next message arrives on the main thread.
    ''' </summary>
    Private Shared MessageQueue As New Queue(Of String)()
    ''' <summary>
    ''' Taken once, when the class's shared fields are initialized, so it is the thread that first
    ''' uses the class.
    ''' </summary>
    Private Shared MainThreadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
    ''' <summary>
    ''' Created once in Load. A non-Nothing value stops repeated Load work and lets FormClosing save
    ''' state and wait for the tables.
    ''' </summary>
    Private Manager As rdManager
    ''' <summary>
    ''' Read from configuration in Load before InitializeTrayIcon, which builds the tray only when
    ''' this is True.
    ''' </summary>
    Private MinimizeToTray As Boolean
    Private TrayIcon As NotifyIcon
    Private TrayMenu As ContextMenuStrip
    ''' <summary>
    ''' The caption with "major.minor" appended; the instance name is added to it again each time
    ''' the title is rebuilt.
    ''' </summary>
    Private InitialText As String
    Private IsStartAtStartup As Boolean = False
    ''' <summary>
    ''' Full registry path used by DisplayLanguage. Load sets it before anything reads the language.
    ''' </summary>
    Private Shared KeyName As String
    ''' <summary>
    ''' Text of the previous message, used to drop an immediate repeat.
    ''' </summary>
    Private LastMessage As String

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Read command line args
    ''' </summary>
    Private Sub ReadCommandLineArgs()
        ' Element 0 is the program path, so only the first real argument is checked, without
        ' regard to case; "/start" and "/START" both request auto-start.
        Dim args As String() = System.Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            Dim arg As String = args(1).ToUpperInvariant()
            If arg = "/START" Then
                IsStartAtStartup = True
            End If
        End If
    End Sub

    Private Sub FormRealTimeToDB_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Mono raises Load again when the window handle is made anew (ShowInTaskbar changes on
        ' restore from the tray); the work is done once.
        If Manager IsNot Nothing Then Return
        ' Major versions below 4 use the 2.0 key. Version 4 and above use the 4.0 key and copy
        ' registration information from the 2.0 product.
        If System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major < 4 Then
            KeyName = "HKEY_CURRENT_USER\Software\Galtario\RealTimeToDB\2.0"
            DbRegRegistry.ProductAndVersion = "RealTimeToDB\2.0"
        Else
            KeyName = "HKEY_CURRENT_USER\Software\Galtario\RealTimeToDB\4.0"
            DbRegRegistry.ProductAndVersion = "RealTimeToDB\4.0"
            DbRegRegistry.CopyRegInfo("RealTimeToDB\2.0")
        End If
        ReadCommandLineArgs()
        ' Removing before adding keeps a single subscription, so each message is logged once even
        ' if this code runs again.
        RemoveHandler AppMessage.AppMessageAdded, AddressOf InfoMessage
        AddHandler AppMessage.AppMessageAdded, AddressOf InfoMessage
        Manager = New rdManager(Me)
        BindingSource1.DataSource = Manager.Tables
        ' Mono's grid maps its columns to the list's properties only when its own DataSource is set,
        ' not when the BindingSource gets its list after the grid was created.
        TableServices.DataSource = Nothing
        TableServices.DataSource = BindingSource1
        RemoveHandler Manager.PropertyChanged, AddressOf ManagerStateChanged
        AddHandler Manager.PropertyChanged, AddressOf ManagerStateChanged
        Dim versionInfo As String = My.Application.Info.Version.ToString()
        InitialText = Me.Text & " " & versionInfo.Substring(0, versionInfo.IndexOf("."c, 3))
        ' The instance name is appended only when it is non-empty.
        Me.Text = InitialText & If(String.IsNullOrEmpty(Manager.InstanceName), "", " - " & Manager.InstanceName)
        LoadLanguage()
        LoadHelp("RealTimeToDB")
        MinimizeToTray = ConfigurationHelper.GetAppSettingsBoolean("MinimizeToTray", False)
        InitializeTrayIcon()
        ToolStrip1.Renderer = New CustomToolStripProfessionalRenderer()
        ToolStrip1.ClickThrough = True
        ' The saved window state is restored before the controls are enabled from the manager's
        ' state.
        FormSettings.LoadFormState(Me)
        UpdateControls()
        ' CodeBase is a URI, so it is turned into a local file path before the directory is taken.
        Dim startupPath As String = System.IO.Path.GetDirectoryName((New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)).LocalPath)
        AppHelp.Load(startupPath, "realtimetodb", CultureInfo.CurrentCulture)
        ' The RealTimeToExcel menu is shown only when RealTimeToExcel.dll sits beside the
        ' executable.
        If Not System.IO.File.Exists(startupPath & "\RealTimeToExcel.dll") Then
            ToolStripSeparatorRealTimeToExcel.Visible = False
            MenuItemRealTimeToExcel.Visible = False
        End If
        If System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 Then
            DbRegFunctions.CheckRegIniFile()
            DbRegFunctions.CheckActivationCode()
        End If
        ' The connection manager entries are hidden when its executable is not found beside this
        ' one.
        If Not IO.File.Exists(GetConnectionManagerFileName()) Then
            MenuItemConnectionManager.Visible = False
            ButtonConnections.Visible = False
        End If
        If System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 Then
            ' 0 disables Start and reports expiry, 1 reports expiry today, and any higher number
            ' reports the count; for example, 5 gives "expires in 5 days". A negative value
            ' changes nothing.
            Dim daysLeft As Integer = DbRegFunctions.GetDaysLeft()
            Select Case daysLeft
                Case 0
                    MenuItemServiceStart.Enabled = False
                    ButtonServiceStart.Enabled = False
                    AppMessage.Add(Me, LocalizationManager.GetString("Trial period has expired"))
                Case 1
                    AppMessage.Add(Me, LocalizationManager.GetString("Trial period expires today"))
                Case Else
                    If daysLeft > 0 Then
                        AppMessage.Add(Me, LocalizationManager.GetString("Trial period expires in {0} days", daysLeft))
                    End If
            End Select
        End If
        ' Auto-start depends on the Start button being enabled. UpdateControls set it from the
        ' manager, and an expired trial may have cleared it above.
        If IsStartAtStartup OrElse ConfigurationHelper.GetAppSettingsBoolean("AutoStart", False) Then
            If ButtonServiceStart.Enabled Then
                Manager.StartAtStartup()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stored per user under KeyName. The getter returns Nothing when the value is missing.
    ''' </summary>
    Friend Shared Property DisplayLanguage As String
        Set(value As String)
            Registry.SetValue(KeyName, "DisplayLanguage", value)
        End Set
        Get
            Return CStr(Registry.GetValue(KeyName, "DisplayLanguage", Nothing))
        End Get
    End Property

    ''' <summary>
    ''' Resolution order is the registry value, then the appCulture setting, then the current
    ''' culture. When the registry is empty, the first call writes appCulture or "en-US" there but
    ''' leaves the local variable as it was. With no setting at all, this call returns the current
    ''' culture and later calls return en-US.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Dim displayLanguageName As String = DisplayLanguage
        If String.IsNullOrEmpty(displayLanguageName) Then
            displayLanguageName = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
            If Not String.IsNullOrEmpty(displayLanguageName) Then
                DisplayLanguage = displayLanguageName
            Else
                DisplayLanguage = "en-US"
            End If
        End If
        If String.IsNullOrEmpty(displayLanguageName) Then
            Return CultureInfo.CurrentCulture
        Else
            Try
                ' An unknown name throws CultureNotFoundException, and the current culture is used
                ' instead.
                Return System.Globalization.CultureInfo.GetCultureInfo(displayLanguageName)
            Catch ex As CultureNotFoundException
                Return CultureInfo.CurrentCulture
            End Try
        End If
    End Function

    Friend Sub LoadLanguage()
        Try
            Dim appDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim ci As CultureInfo = GetAppCulture()
            AppHelp.Load(appDir, "RealTimeToDB", ci)
            LocalizationManager.Path = appDir & "\Languages"
            Try
                ' The install date comes from the Languages folder's last write time. I/O or
                ' security errors leave it unchanged.
                DbRegFunctions.InstallDate = (New System.IO.DirectoryInfo(LocalizationManager.Path)).LastWriteTime
            Catch ex As System.IO.IOException
            Catch ex As System.Security.SecurityException
            End Try
            ' Strings are loaded for the prefix and culture first, then applied to this form's
            ' controls.
            LocalizationManager.Load("RealTimeToDB-", ci)
            LocalizationManager.Load(Me)
            ' Check marks follow the culture actually loaded, not the one requested, so no item is
            ' checked if it matches none of the four languages.
            Dim lang As String = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
            MenuItemLanguageEnglish.Checked = String.Equals(lang, "en", StringComparison.OrdinalIgnoreCase)
            MenuItemLanguageFrench.Checked = String.Equals(lang, "fr", StringComparison.OrdinalIgnoreCase)
            MenuItemLanguageItalian.Checked = String.Equals(lang, "it", StringComparison.OrdinalIgnoreCase)
            MenuItemLanguageRussian.Checked = String.Equals(lang, "ru", StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any failure is shown with its stack trace instead of escaping Load or a menu click.
            MsgBox(ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shared so it can be called without the form; the help menu uses it to switch help files.
    ''' </summary>
    Friend Shared Sub LoadHelp(baseFileName As String)
        Dim appDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim ci As CultureInfo = GetAppCulture()
        AppHelp.Load(appDir, baseFileName, ci)
    End Sub

    Private Sub FormRealTimeToDB_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Cursor = Cursors.Default
        If Not Manager Is Nothing Then
            ' Form state is saved on every close attempt, including the ones that get cancelled
            ' below.
            FormSettings.SaveFormState(Me)
            ' When tables are still open, the close is cancelled, the wait cursor is shown and
            ' StopAll is given Close to call back. The repeated close comes here again and goes
            ' through once ReadyToClose is True. Errors from StopAll are ignored, and the close
            ' stays cancelled.
            If Not Manager.ReadyToClose Then
                TextBoxLog.AppendText(DateTime.Now.ToString("HH:mm:ss", CultureInfo.CurrentCulture) & " " & "Waiting closing opened tables..." & vbCrLf)
                Try
                    Manager.StopAll(AddressOf Me.Close)
                Catch ex As Exception
                End Try
                Cursor = Cursors.WaitCursor
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each button copies its menu item's state. Reload and Save follow StopEnabled.
    ''' </summary>
    Private Sub UpdateControls()
        MenuItemServiceStart.Enabled = Manager.StartEnabled
        MenuItemServicePause.Enabled = Manager.PauseEnabled
        MenuItemServiceStop.Enabled = Manager.StopEnabled
        MenuItemDatabaseReload.Enabled = Manager.StopEnabled
        MenuItemDatabaseSave.Enabled = MenuItemDatabaseReload.Enabled
        ButtonServiceStart.Enabled = MenuItemServiceStart.Enabled
        ButtonServicePause.Enabled = MenuItemServicePause.Enabled
        ButtonServiceStop.Enabled = MenuItemServiceStop.Enabled
        ButtonDatabaseReload.Enabled = MenuItemDatabaseReload.Enabled
        ButtonDatabaseSave.Enabled = MenuItemDatabaseSave.Enabled
    End Sub

    ''' <summary>
    ''' Adds a timestamp to each message and logs it. Errors are ignored so that a logging failure
    ''' cannot reach the code that raised the event.
    ''' </summary>
    Private Sub InfoMessage(sender As Object, e As AppMessageEventArgs)
        Try
            SyncLock MessageLock
                ' Only consecutive identical messages are dropped: A, A, B, A logs A, B, A.
                If String.Equals(LastMessage, e.Message, StringComparison.Ordinal) Then
                    Return
                End If
                LastMessage = e.Message
            End SyncLock
            Dim s As String = DateTime.Now.ToString("HH:mm:ss", CultureInfo.CurrentCulture) & " " & e.Message & vbCrLf
            SyncLock MessageQueue
                MessageQueue.Enqueue(s)
            End SyncLock
            ' AppendText must run on the thread that owns the text box, so other threads only
            ' enqueue.
            If System.Threading.Thread.CurrentThread.ManagedThreadId <> MainThreadId Then
                Return
            End If
            ' When the log box is gone, lines stay in the queue.
            If Not TextBoxLog Is Nothing AndAlso Not TextBoxLog.IsDisposed Then
                SyncLock MessageQueue
                    While MessageQueue.Count > 0
                        TextBoxLog.AppendText(MessageQueue.Dequeue())
                    End While
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ManagerStateChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Events are ignored until the grid has columns, which it gains when it is bound in Load.
        If TableServices Is Nothing OrElse TableServices.ColumnCount = 0 Then
            Return
        End If
        Select Case e.PropertyName
            Case "StartEnabled"
                MenuItemServiceStart.Enabled = Manager.StartEnabled
                ButtonServiceStart.Enabled = MenuItemServiceStart.Enabled
            Case "PauseEnabled"
                MenuItemServicePause.Enabled = Manager.PauseEnabled
                ButtonServicePause.Enabled = MenuItemServicePause.Enabled
            Case "StopEnabled"
                MenuItemServiceStop.Enabled = Manager.StopEnabled
                MenuItemDatabaseReload.Enabled = MenuItemServiceStop.Enabled
                MenuItemDatabaseSave.Enabled = MenuItemServiceStop.Enabled
                ButtonServiceStop.Enabled = MenuItemServiceStop.Enabled
                ButtonDatabaseReload.Enabled = MenuItemDatabaseReload.Enabled
                ButtonDatabaseSave.Enabled = MenuItemDatabaseSave.Enabled
                ' The title and tray tooltip are rebuilt here, so a new instance name shows when
                ' the stop state changes.
                Me.Text = InitialText & If(String.IsNullOrEmpty(Manager.InstanceName), "", " - " & Manager.InstanceName)
                If Not Me.TrayIcon Is Nothing Then
                    Me.TrayIcon.Text = Me.Text
                End If
            Case Else
                ' Any other property name refreshes every control.
                UpdateControls()
        End Select
    End Sub

    Private Sub TableServices_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles TableServices.CellFormatting
        If e.ColumnIndex = ColumnStateImage.Index Then
            ' The row index is used directly on Manager.Tables. This works because the grid shows
            ' that list through BindingSource1.
            If Manager.Tables(e.RowIndex).IsOperational Then
                e.Value = My.Resources.bullet_green
            Else
                e.Value = My.Resources.bullet_red
            End If
        End If
    End Sub

    ''' <summary>
    ''' The tray icon is visible from the start, not only when the window is minimized.
    ''' </summary>
    Private Sub InitializeTrayIcon()
        If MinimizeToTray Then
            TrayMenu = New ContextMenuStrip()
            TrayMenu.Items.Add("&Exit", My.Resources.app_stop, AddressOf Me.TrayIconExit)
            TrayMenu.Items.Add("-")
            TrayMenu.Items.Add("&Show", My.Resources.app_show, AddressOf Me.TrayIconClick)
            TrayIcon = New NotifyIcon()
            TrayIcon.Text = Me.Text
            TrayIcon.Icon = Me.Icon
            TrayIcon.ContextMenuStrip = TrayMenu
            TrayIcon.Visible = True
            ' Remove before add keeps one Click handler.
            RemoveHandler TrayIcon.Click, AddressOf Me.TrayIconClick
            AddHandler TrayIcon.Click, AddressOf Me.TrayIconClick
        End If
    End Sub

    Private Sub TrayIconClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.WindowState = FormWindowState.Normal
        ' Showing in the taskbar again rebuilds the window handle, which can raise Load again; the
        ' Manager check there handles that.
        Me.ShowInTaskbar = True
    End Sub

    Private Sub TrayIconExit(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    Private Sub FormRealTimeToDB_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Only the minimized state hides the window from the taskbar. Restoring goes through the
        ' tray icon's Click or Show.
        If MinimizeToTray AndAlso Me.WindowState = FormWindowState.Minimized Then
            Me.TrayIcon.Visible = True
            Me.ShowInTaskbar = False
        End If
    End Sub

    Private Sub MenuItemOpenConfig_Click(sender As Object, e As EventArgs) Handles MenuItemOpenConfig.Click
        ' Opens the configuration file through the shell, using the program associated with it.
        Process.Start(GetConfigurationFileName())
    End Sub

    Private Sub MenuItemConnectionManager_Click(sender As Object, e As EventArgs) Handles ButtonConnections.Click, MenuItemConnectionManager.Click
        Dim fileName As String = GetConnectionManagerFileName()
        ' The path is quoted so that spaces survive as one argument.
        Dim args As String = """" & GetConfigurationFileName() & """"
        StartProcess(fileName, args)
    End Sub

    Private Sub MenuItemProviderManager_Click(sender As Object, e As EventArgs) Handles MenuItemProviderManager.Click, MenuItemRealTimeToExcelProviderManager.Click
        Dim fileName As String = GetProviderManagerFileName()
        Dim args As String = """" & GetDataProviderFolder() & """"
        StartProcess(fileName, args)
    End Sub

    Private Sub MenuItemFileExit_Click(sender As Object, e As EventArgs) Handles MenuItemFileExit.Click
        Me.Close()
    End Sub

    Private Sub MenuItemServiceStart_Click(sender As Object, e As EventArgs) Handles MenuItemServiceStart.Click, ButtonServiceStart.Click
        Manager.StartAll()
    End Sub

    Private Sub MenuItemServicePause_Click(sender As Object, e As EventArgs) Handles MenuItemServicePause.Click, ButtonServicePause.Click
        Manager.PauseAll()
    End Sub

    Private Sub MenuItemServiceStop_Click(sender As Object, e As EventArgs) Handles MenuItemServiceStop.Click, ButtonServiceStop.Click
        ' No callback is passed, since nothing needs to follow the stop.
        Manager.StopAll(Nothing)
        If System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 Then
            DbRegFunctions.SaveRegIniFile()
        End If
    End Sub

    Private Sub MenuItemDatabaseReload_Click(sender As Object, e As EventArgs) Handles MenuItemDatabaseReload.Click, ButtonDatabaseReload.Click
        Manager.ReloadAll()
    End Sub

    Private Sub MenuItemTableSave_Click(sender As Object, e As EventArgs) Handles MenuItemDatabaseSave.Click, ButtonDatabaseSave.Click
        Manager.SaveAll()
    End Sub

    Friend Shared Function GetConnectionManagerFileName() As String
        Dim fileName As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' An executable whose name ends in "32.exe" starts "gConnectionManager32.exe"; any other
        ' name starts "gConnectionManager.exe".
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(fileName), "gConnectionManager" + If(fileName.EndsWith("32.exe", StringComparison.OrdinalIgnoreCase), "32.exe", ".exe"))
    End Function

    Friend Shared Function GetConfigurationFileName() As String
        ' "x.exe" gives "x.exe.config".
        Return System.Reflection.Assembly.GetExecutingAssembly().Location & ".config"
    End Function

    Friend Shared Function GetProviderManagerFileName() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "gProviderManager.exe")
    End Function

    Friend Shared Function GetDataProviderFolder() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\DataProviders"
    End Function

    Friend Shared Function GetRegisterProductFileName() As String
        Return System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "RegisterProduct.exe")
    End Function

    ''' <summary>
    ''' Launch errors such as a missing file are swallowed, so the user gets no message.
    ''' </summary>
    Friend Shared Sub StartProcess(ByVal fileName As String, ByVal arguments As String)
        Dim processStartInfo As New ProcessStartInfo()
        processStartInfo.UseShellExecute = True
        processStartInfo.WorkingDirectory = System.Environment.CurrentDirectory
        processStartInfo.FileName = fileName
        processStartInfo.Arguments = arguments
        Try
            Process.Start(processStartInfo)
        Catch ex As System.ComponentModel.Win32Exception
        Catch ex As System.ObjectDisposedException
        Catch ex As System.IO.FileNotFoundException
        End Try
    End Sub

    Private Sub MenuItemHelpContents_Click(sender As Object, e As EventArgs) Handles MenuItemHelpContents.Click
        AppHelp.ShowHelp(Me.Parent, HelpNavigator.TopicId, "1000")
    End Sub

    Private Sub MenuItemRealTimeToExcelHelp_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelHelp.Click
        ' Switches to the other product's help file, shows it, then restores this product's file.
        LoadHelp("RealTimeToExcel")
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1000")
        LoadHelp("RealTimeToDB")
    End Sub

    Private Sub MenuItemOnlineHelp_Click(sender As Object, e As EventArgs) Handles MenuItemOnlineHelp.Click
        DbWebPages.OpenWebPage("realtimetodb_help")
    End Sub

    Private Sub MenuItemRealTimeToExcelOnlineHelp_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelOnlineHelp.Click
        DbWebPages.OpenWebPage("realtimetoexcel_help")
    End Sub

    Private Sub MenuItemWebsite_Click(sender As Object, e As EventArgs) Handles MenuItemWebsite.Click
        DbWebPages.OpenWebPage("realtimetodb")
    End Sub

    Private Sub MenuItemSupport_Click(sender As Object, e As EventArgs) Handles MenuItemSupport.Click
        DbWebPages.OpenWebPage("realtimetodb_support")
    End Sub

    Private Sub MenuItemHelpRegister_Click(sender As Object, e As EventArgs) Handles MenuItemHelpRegister.Click
        Dim version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim fileName As String = GetRegisterProductFileName()
        ' Passes the product name with major.minor; version 4.2 gives "RealTimeToDB 4.2".
        Dim arguments As String = "RealTimeToDB " & String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor)
        StartProcess(fileName, arguments)
        version = Nothing
    End Sub

    Private Sub MenuItemRealTimeToExcelRegisterProduct_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelRegisterProduct.Click
        Dim version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Dim fileName As String = GetRegisterProductFileName()
        Dim arguments As String = "RealTimeToExcel " & String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor)
        StartProcess(fileName, arguments)
        version = Nothing
    End Sub

    Private Sub MenuItemHelpBuy_Click(sender As Object, e As EventArgs) Handles MenuItemHelpBuy.Click
        DbWebPages.OpenWebPage("realtimetodb_buy")
    End Sub

    Private Sub MenuItemHelpCheckUpdates_Click(sender As Object, e As EventArgs) Handles MenuItemHelpCheckUpdates.Click
        DbWebPages.OpenWebPage("realtimetodb_updates")
    End Sub

    Private Sub MenuItemHelpAbout_Click(sender As Object, e As EventArgs) Handles MenuItemHelpAbout.Click
        ' The dialog is disposed even if showing it throws.
        Dim form As Form = Nothing
        Try
            form = New FormAbout()
            form.ShowDialog()
        Finally
            If Not form Is Nothing Then
                form.Dispose()
            End If
        End Try
    End Sub

    Private Sub MenuItemLanguageEnglish_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageEnglish.Click
        DisplayLanguage = "en-US"
        LoadLanguage()
        ' Unlike the other language items, English also saves the form's strings and the
        ' localization data.
        LocalizationManager.Save(Me)
        LocalizationManager.Save()
    End Sub

    Private Sub MenuItemLanguageFrench_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageFrench.Click
        DisplayLanguage = "fr-FR"
        LoadLanguage()
    End Sub

    Private Sub MenuItemLanguageItalian_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageItalian.Click
        DisplayLanguage = "it-IT"
        LoadLanguage()
    End Sub

    Private Sub MenuItemLanguageRussian_Click(sender As Object, e As EventArgs) Handles MenuItemLanguageRussian.Click
        DisplayLanguage = "ru-RU"
        LoadLanguage()
    End Sub

End Class
