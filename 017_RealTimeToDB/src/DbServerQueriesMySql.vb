''' <summary>
''' Supplies the four IDbServerQueries strings from the project resources whose names begin with
''' MySql, so code that holds only the interface gets this server's text; each call reads the
''' resource again.
''' </summary>
Friend Class DbServerQueriesMySql
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.MySqlGetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.MySqlGetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.MySqlGetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.MySqlGetQueryForRtdTables
    End Function

End Class
