''' <summary>
''' Plain data holder for a value name, its search terms and an end term.
''' </summary>
Friend Class SpecialValueTask
    Public Property ValueName As String
    Public Property SearchTerms As String()
    Public Property EndTerm As String
End Class
