''' <summary>
''' Database server families; a parsed connection that yields Unknown is rejected by
''' SqlExec.ParseConnectionString.
''' </summary>
Public Enum DbServerType
    NotInitialized
    Unknown
    SqlServer
    Oracle
    DB2
    MySql
    SqlServerCE
    OData
    Text
    NuoDB
    PostgreSQL
End Enum
