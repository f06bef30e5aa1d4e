''' <summary>
''' Supplies the four IDbServerQueries strings from the project resources whose names begin with
''' PostgreSql, so code that holds only the interface gets this server's text; each call reads the
''' resource again.
''' </summary>
Friend Class DbServerQueriesPostgreSQL
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.PostgreSqlGetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.PostgreSqlGetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.PostgreSqlGetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.PostgreSqlGetQueryForRtdTables
    End Function

End Class
