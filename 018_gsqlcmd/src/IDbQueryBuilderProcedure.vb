''' <summary>
''' Builds the query text for a procedure call from named parameter values.
''' </summary>
Public Interface IDbQueryBuilderProcedure
    Function Query(ByVal values As IDictionary(Of String, Object)) As String
End Interface
