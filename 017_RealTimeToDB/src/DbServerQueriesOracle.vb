''' <summary>
''' Supplies the four IDbServerQueries texts for Oracle, each method returning its Ora-prefixed
''' project resource string unchanged, so the SQL lives in resources and one implementation of the
''' interface can stand in for another.
''' </summary>
Class DbServerQueriesOracle
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.OraGetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.OraGetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.OraGetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.OraGetQueryForRtdTables
    End Function
End Class
