Partial Friend Class DoubleBufferedTableLayoutPanel
    Inherits Global.System.Windows.Forms.TableLayoutPanel

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' 
        'DoubleBufferedTableLayoutPanel
        ' 
        Me.ResumeLayout(False)
    End Sub
End Class
