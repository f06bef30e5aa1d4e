''' <summary>
''' Outcome codes of a database execution; SqlExec treats any value other than Ok as a failure and
''' sets exit code 4.
''' </summary>
Public Enum DbExecuteStatus
    NotInitialized
    Ok
    BadConnectionString
    ServerNotFound
    DatabaseNotFound
    LoginNotFound
    SqlError
    GeneralError
    CertificateNotTrusted
    EncryptionNotSupported
    SysNotSupported
    BracketsNotSupported
    ProviderNotInstalled
    NoPermission
    UnknownProviderName
    EmptyConnectionString
    UnhandledException
    PasswordExpired
End Enum
