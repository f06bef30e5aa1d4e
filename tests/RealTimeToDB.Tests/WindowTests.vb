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
    End Sub

    <Fact>
    Public Sub About_ShowsVersionAndLicenceState()
        SetInstallDate(29)
        Using form As New FormAbout()
            form.Show()
            Application.DoEvents()
            Assert.Equal("RealTimeToDB 4.0", form.LabelCopyrightAbout.Text)
            Assert.Equal("Trial period expires today", form.LabelCopyrightExpire.Text)
            form.Close()
        End Using
    End Sub

End Class
