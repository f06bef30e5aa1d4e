''' <summary>
''' Supplies the four IDbServerQueries texts for SqlServerCE by returning the SqlCe-prefixed project
''' resource strings unchanged, keeping each method a one-line lookup, so changing a resource alters
''' that query without touching code.
''' </summary>
Class DbServerQueriesSqlServerCE
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.SqlCeGetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.SqlCeGetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.SqlCeGetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.SqlCeGetQueryForRtdTables
    End Function
End Class
