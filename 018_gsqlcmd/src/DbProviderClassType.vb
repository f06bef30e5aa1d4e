''' <summary>
''' Groups providers by access technology; SqlExec strips the leading provider segment only for the
''' Net group.
''' </summary>
Public Enum DbProviderClassType
    NotInitialized
    Unknown
    Net
    OleDb
    Odbc
    Dsn
    Web
    Text
End Enum
