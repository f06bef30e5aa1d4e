''' <summary>
''' Supplies the four IDbServerQueries texts for SQL Server by returning the matching Sql-prefixed
''' project resource strings unchanged; no parsing, caching or parameter substitution happens here,
''' so query edits belong in the resources.
''' </summary>
Class DbServerQueriesSqlServer
    Implements IDbServerQueries

    Public Function GetRtdFields() As String Implements IDbServerQueries.GetRtdFields
        Return My.Resources.SqlGetRtdFields
    End Function

    Public Function GetRtdTables() As String Implements IDbServerQueries.GetRtdTables
        Return My.Resources.SqlGetRtdTables
    End Function

    Public Function GetQueryForRtdFields() As String Implements IDbServerQueries.GetQueryForRtdFields
        Return My.Resources.SqlGetQueryForRtdFields
    End Function

    Public Function GetQueryForRtdTables() As String Implements IDbServerQueries.GetQueryForRtdTables
        Return My.Resources.SqlGetQueryForRtdTables
    End Function
End Class
