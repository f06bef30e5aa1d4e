Imports System.Reflection

Partial Friend Class FormAbout

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LocalizationManager.Load(Me) 'Localize the interface if necessary

        'Display current version
        Dim appVersion As Version = Assembly.GetExecutingAssembly().GetName().Version
        ' Replaces the X.X.X.X placeholder in the designer text, so version 4.2.x.x shows as 4.2.
        LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace( _
            "X.X.X.X", String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", appVersion.Major, appVersion.Minor))
        appVersion = Nothing

        'Display registration information
        Dim daysLeft As Integer = DbRegFunctions.GetDaysLeft()
        Dim licensee, company, productName As String

        ' Licence details win over trial status; GetDaysLeft has already run regardless, and it
        ' also stores an install date in the registry when none is there.
        If DbRegRegistry.IsCodeOK() Then
            licensee = DbRegRegistry.FirstName & " " & DbRegRegistry.LastName
            company = DbRegRegistry.Company
            'Determine product name based on the product code
            productName = "RealTimeToDB"
            Dim pc As New PCode(DbRegRegistry.ProductCode)
            ' Unknown product numbers keep the plain RealTimeToDB name; for example, 122 becomes
            ' RealTimeToDB Standard.
            Select Case pc.Product
                Case 120
                    productName = "RealTimeToDB Express"
                Case 121
                    productName = "RealTimeToDB Personal"
                Case 122
                    productName = "RealTimeToDB Standard"
                Case 123
                    productName = "RealTimeToDB Professional"
                Case 124
                    productName = "RealTimeToDB Enterprise"
            End Select
            LabelCopyrightAbout.Text = LabelCopyrightAbout.Text.Replace("RealTimeToDB", productName)
            LabelCopyrightExpire.Text = LocalizationManager.GetString("This copy is licensed to{2}{2}{0}{2}{2}{1}", licensee, company, vbCrLf)

        ElseIf daysLeft = 0 Then
            ' GetDaysLeft gives zero once 30 or more days have passed, or when the install date is
            ' more than a day ahead of today.
            LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period has expired")
        ElseIf daysLeft = 1 Then
            LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period expires today")
        Else
            LabelCopyrightExpire.Text = LocalizationManager.GetString("Trial period expires in {0} days", daysLeft)
        End If

        Dim isoLang As String = LocalizationManager.CultureInfo.TwoLetterISOLanguageName
        ' The designer logo stays for Russian; every other language gets the English image.
        If isoLang <> "ru" Then
            PictureBoxLogo.Image = My.Resources.logo_en
        End If

    End Sub

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        Me.Close()
    End Sub

End Class
