''' <summary>
''' Database server kinds, with separate members for a not-yet-determined state and an unrecognised
''' server.
''' </summary>
Friend Enum DbServerType
    NotInitialized
    Unknown
    SqlServer
    SqlServerCE
    Oracle
    DB2
    MySql
    NuoDB
    PostgreSQL
    Sybase
End Enum
