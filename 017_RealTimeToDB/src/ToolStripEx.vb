''' <summary>
''' The form's tool strip. With ClickThrough a click on a button of an inactive window both
''' activates the window and presses the button, instead of only activating it.
''' </summary>
Public Class ToolStripEx
    Inherits System.Windows.Forms.ToolStrip

    Private Const WM_MOUSEACTIVATE As Integer = &H21
    Private Const MA_ACTIVATE As Integer = 1
    Private Const MA_ACTIVATEANDEAT As Integer = 2

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property ClickThrough As Boolean

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If ClickThrough AndAlso m.Msg = WM_MOUSEACTIVATE AndAlso m.Result = New IntPtr(MA_ACTIVATEANDEAT) Then
            m.Result = New IntPtr(MA_ACTIVATE)
        End If
    End Sub

End Class
