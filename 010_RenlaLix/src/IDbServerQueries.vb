''' <summary>
''' Assembly-internal contract requiring one parameterless GetFields function that returns a String.
''' </summary>
Friend Interface IDbServerQueries
    Function GetFields() As String
End Interface
