''' <summary>
''' Keeps a form's position between runs in My.Settings.Location.
''' </summary>
Friend NotInheritable Class FormSettings

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Places the form where it was last closed; "0, 0", the setting's default, leaves the
    ''' designer's position.
    ''' </summary>
    Friend Shared Sub LoadFormState(form As Form)
        Dim location As Point = My.Settings.Location
        If location.IsEmpty Then Return
        form.StartPosition = FormStartPosition.Manual
        form.Location = location
    End Sub

    ''' <summary>
    ''' Remembers the position of a form in its normal state; My.Application saves the settings on
    ''' exit.
    ''' </summary>
    Friend Shared Sub SaveFormState(form As Form)
        If form.WindowState <> FormWindowState.Normal Then Return
        My.Settings.Location = form.Location
    End Sub

End Class
