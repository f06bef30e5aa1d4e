''' <summary>
''' Describes the text-file server kind used by the Galtario text provider. It has no server,
''' database, login, schemas or stored procedures, but takes a file name chosen through a filter for
''' all files, CSV, XML, HTML or JSON. Names are used unquoted, parameters are written as {name} and
''' matched by the same pattern as OData, and procedures get no EXEC prefix. No data types of its
''' own are registered beyond RegisterVariantDataType.
''' </summary>
Public Class DbServerText
    Inherits DbServer
    Public Sub New()
        MyBase.New(DbServerType.Text)
        Name = "Text"
        DefaultProvider = "Galtario.Data.Text"
        IsServerSupported = False
        IsDatabaseSupported = False
        IsDatabaseDiscoverable = False
        IsFileNameSupported = True
        IsIntegratedSecuritySupported = False
        IsIntegratedSecurityByDefault = False
        IsUserNameSupported = False
        IsPasswordSupported = False
        IsPasswordRequired = False
        IsServerNameCaseSensitive = False
        IsSqlDB = False ' supports SQL
        IsStoredProcedureSupported = False
        IsSchemaRequired = False
        IsSchemaSupported = False
        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False
        IsHandlers2Supported = False ' This server use only Handlers1

        FileNameFilter = "All files (*.*)|*.*|CSV files (*.csv)|*.csv|XML files (*.xml)|*.xml|HTML files (*.hml;*.html)|*.htm;*.html|JSON files (*.json)|*.json"

        ObjectNameFormat = "{0}"
        ColumnNameFormat = "{0}"

        ParameterNameFormat = "{0}="
        CodeParameterFormat = "{{{0}}}"
        SqlParameterPattern = "({[\w._][^}]*})"

        ExecuteProcedureFormat = Nothing ' Do not use "Exec"

        RegisterVariantDataType()
    End Sub

End Class
