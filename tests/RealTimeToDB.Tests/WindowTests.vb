Imports System.Diagnostics
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window and About, opened in this process (a display is needed: run the tests under
''' xvfb-run). The trial is set through DbRegFunctions' install dates, as a registry holding that
''' date would set it; nothing is written to the registry for it.
''' </summary>
Public Class WindowTests

    Private Shared Sub SetInstallDate(daysAgo As Integer)
        DbRegFunctions.RegInstallDate = Date.Today.AddDays(-daysAgo)
        DbRegFunctions.InstallDate = Date.Today.AddDays(-daysAgo)
    End Sub

    <Fact>
    Public Sub MainWindow_ShowsItsControls_ExpiredTrialDisablesStart()
        RunOnUi(
            Sub()
                SetInstallDate(40)
                Using form As New FormRealTimeToDB()
                    form.Show()
                    Application.DoEvents()

                    Assert.Equal({"File", "Operations", "Options", "Help"}, form.MenuStrip1.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text.Replace("&", "")).ToArray())
                    Assert.Equal(14, form.TableServices.Columns.Count)
                    Assert.NotNull(form.ButtonServiceStart.Image)
                    Assert.NotNull(form.ButtonDatabaseReload.Image)
                    Assert.NotNull(form.Icon)
                    Assert.False(form.ButtonServiceStart.Enabled)
                    Assert.False(form.MenuItemServiceStart.Enabled)
                    Assert.Contains("Trial period has expired", form.TextBoxLog.Text)
                    ' The Languages folder's date (today) gave way to the earlier stored install date.
                    Assert.True(DbRegFunctions.InstallDate = Date.Today.AddDays(-40), "Install date " & DbRegFunctions.InstallDate.ToString("s") & " (under Mono run the tests with MONO_IOMAP=all)")
                    form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub About_ShowsVersionAndLicenceState()
        RunOnUi(
            Sub()
                SetInstallDate(29)
                Using form As New FormAbout()
                    form.Show()
                    Application.DoEvents()
                    Assert.Equal("RealTimeToDB 4.0", form.LabelCopyrightAbout.Text)
                    Assert.Equal("Trial period expires today", form.LabelCopyrightExpire.Text)
                    form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub InterfaceLanguage_ReadsItsLanguageFile_AndKeepsTheChoice()
        RunOnUi(
            Sub()
                SetInstallDate(1)
                Dim languages = Path.Combine(Path.GetDirectoryName(New Uri(GetType(FormRealTimeToDB).Assembly.CodeBase).LocalPath), "Languages")
                Try
                    Using form As New FormRealTimeToDB()
                        form.Show()
                        Application.DoEvents()
                        ' The language files that ship (Languages/RealTimeToDB-fr.txt, -it.txt, -ru.txt).
                        form.MenuItemLanguageFrench.PerformClick()
                        Assert.Equal("&Fichier", form.MenuItemFile.Text)
                        Assert.True(form.MenuItemLanguageFrench.Checked)
                        Assert.Equal("fr-FR", FormRealTimeToDB.DisplayLanguage)
                        form.MenuItemLanguageItalian.PerformClick()
                        Assert.Equal("&Avvia i servizi", form.MenuItemServiceStart.Text)
                        form.MenuItemLanguageRussian.PerformClick()
                        Assert.Equal("Таблица", form.ColumnTable.HeaderText)

                        ' English also writes the interface texts out for translators (Languages/en_new.txt).
                        form.MenuItemLanguageEnglish.PerformClick()
                        Assert.Equal("&File", form.MenuItemFile.Text)
                        Assert.True(form.MenuItemLanguageEnglish.Checked)
                        Assert.Equal("en-US", FormRealTimeToDB.DisplayLanguage)
                        Assert.Contains("FormRealTimeToDB.MenuItemFile.Text=&File", System.IO.File.ReadAllText(Path.Combine(languages, "en_new.txt")))
                        form.Close()
                    End Using
                Finally
                    System.IO.File.Delete(Path.Combine(languages, "en_new.txt"))
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' MinimizeToTray puts the window's icon in the tray; Show restores the window with one manager
    ''' (the window handle made anew makes Mono raise Load again); the menu's Exit closes the window
    ''' (under xvfb-run no window manager minimizes a window, so the minimize itself is not seen here).
    ''' </summary>
    <Fact>
    Public Sub MinimizeToTray_TrayIconWithExit()
        RunOnUi(
            Sub()
                SetInstallDate(1)
                JobHost.Configure({}, New Dictionary(Of String, String) From {{"MinimizeToTray", "true"}})
                Try
                    Dim form As New FormRealTimeToDB()
                    form.Show()
                    Application.DoEvents()
                    Dim tray = CType(GetType(FormRealTimeToDB).GetField("TrayIcon", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), NotifyIcon)
                    Assert.True(tray.Visible)
                    Assert.Equal(form.Text, tray.Text)
                    Assert.Equal({"&Exit", "", "&Show"}, tray.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray())
                    Dim manager = GetType(FormRealTimeToDB).GetField("Manager", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    Dim first = manager.GetValue(form)
                    form.ShowInTaskbar = False
                    Application.DoEvents()
                    tray.ContextMenuStrip.Items(2).PerformClick()
                    Application.DoEvents()
                    Assert.Same(first, manager.GetValue(form))
                    tray.ContextMenuStrip.Items(0).PerformClick()
                    Application.DoEvents()
                    Assert.True(form.IsDisposed)
                Finally
                    JobHost.Configure({}, New Dictionary(Of String, String) From {{"MinimizeToTray", "false"}})
                End Try
            End Sub)
    End Sub

End Class
