''' <summary>
''' Exposes the My.Resources.ServerQueries resources through a friend type with a parameterless
''' constructor.
''' </summary>
Friend Class ServerQueries
    Inherits My.Resources.ServerQueries

    Friend Sub New()
    End Sub
End Class
