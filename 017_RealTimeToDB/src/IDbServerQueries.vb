''' <summary>
''' The configuration queries of one server type that rdDatabase runs: the queries that find the
''' objects holding table and field configuration, and the queries that read them.
''' </summary>
Friend Interface IDbServerQueries
    Function GetRtdFields() As String
    Function GetRtdTables() As String
    Function GetQueryForRtdFields() As String
    Function GetQueryForRtdTables() As String
End Interface
