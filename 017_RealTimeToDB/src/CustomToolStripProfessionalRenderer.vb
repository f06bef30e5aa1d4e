''' <summary>
''' В тулстрипе убираем закругления
''' </summary>
''' <remarks></remarks>
Public Class CustomToolStripProfessionalRenderer
    Inherits System.Windows.Forms.ToolStripProfessionalRenderer

    Public Sub New()
        ' Gives square corners instead of the renderer's default rounded edges.
        MyBase.RoundedEdges = False
    End Sub

End Class
