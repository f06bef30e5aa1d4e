''' <summary>
''' Builds the query text for a procedure from one row of a two-dimensional data array.
''' </summary>
Public Interface IDbQueryBuilderTableProcedure
    Property InverseArray As Boolean
    Function Query(ByVal data As Object(,), ByVal row As Integer) As String
End Interface
