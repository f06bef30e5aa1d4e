''' <summary>
''' Supplies the four IDbServerQueries strings from the project resources whose names begin with
''' Db2, so code that holds only the interface gets this server's text; each call reads the resource
''' again.
''' </summary>
Friend Class DbServerQueriesDB2
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.Db2GetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.Db2GetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.Db2GetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.Db2GetQueryForRtdTables
    End Function

End Class
