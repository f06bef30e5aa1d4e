''' <summary>
''' Seven classes each implement IDbServerQueries by returning a different stored string from
''' QueryResources.Resources, one class per database server. Callers can pick the class matching
''' their server and get its field query text through the one interface. Each GetFields reads its
''' resource on every call and keeps no state.
''' </summary>
Friend Class DbServerQueriesSqlServer
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.SqlGetFields
    End Function
End Class

Friend Class DbServerQueriesSqlServerCE
    Implements IDbServerQueries

    ''' <summary>
    ''' SQL Server Compact has its own resource, separate from the one full SQL Server uses.
    ''' </summary>
    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.SqlCeGetFields
    End Function
End Class

Friend Class DbServerQueriesOracle
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.OraGetFields
    End Function
End Class

Friend Class DbServerQueriesDB2
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.Db2GetFields
    End Function
End Class

Friend Class DbServerQueriesMySql
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.MySqlGetFields
    End Function
End Class

Friend Class DbServerQueriesNuoDB
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.NuoDbGetFields
    End Function
End Class

Friend Class DbServerQueriesPostgreSQL
    Implements IDbServerQueries

    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return QueryResources.Resources.PostgreSqlGetFields
    End Function
End Class
