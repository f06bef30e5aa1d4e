' Table layout panel that turns on double buffering after designer initialization in both
' constructors, cutting flicker on redraw; the container constructor also adds the panel to that
' container.
Partial Friend Class DoubleBufferedTableLayoutPanel

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.DoubleBuffered = true ' enable double buffering....
    End Sub

    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyBase.New()
        If container IsNot Nothing Then
            container.Add(Me)
        End If
        Me.InitializeComponent()
        Me.DoubleBuffered = True
    End Sub

End Class
