''' <summary>
''' Concrete provider and driver variants for each supported server, split by access technology such
''' as .NET, OLE DB and ODBC, plus text and web sources.
''' </summary>
Public Enum DbProviderType
    NotInitialized
    Unknown
    SqlServerNet
    SqlServerOleDb
    SqlServerOleDb10
    SqlServerOleDb11
    SqlServerOdbc
    SqlServerOdbc10
    SqlServerOdbc11
    OracleNet
    OracleOleDb
    OracleOleDbMS
    OracleOdbc
    OracleOdbcMS
    DB2Net
    DB2OleDb
    DB2OleDbMS
    DB2Odbc
    MySqlNet
    MySqlOleDb
    MySqlOdbc
    NuoDbNet
    NuoDbOdbc
    PostgreSqlNet
    PostgreSqlOdbc
    SqlServerCeNet
    SqlServerCeOleDb
    GaltarioText
    GaltarioWeb
End Enum
