' Describes the OData server kind used with the Galtario web provider. The constructor sets the
' capability flags and name formats that shared DbServer code reads, then registers the Edm data
' types. Object and column names are used unquoted, and parameters are written as {name} in code
' and found by the pattern below. Procedures are called without an EXEC prefix, and integrated
' security is on by default with no user name or password.
Imports System.Data.OleDb
Imports System.Data.SqlDbType
Imports System.Data
Imports System.Data.SqlClient

Public Class DbServerOData
    Inherits DbServer
    Public Sub New()
        MyBase.New(DbServerType.OData)
        Name = "OData"
        DefaultProvider = "Galtario.Data.Web"
        IsServerSupported = True
        IsDatabaseSupported = False
        IsDatabaseDiscoverable = False
        IsFileNameSupported = False
        IsIntegratedSecuritySupported = True
        IsIntegratedSecurityByDefault = True
        IsUserNameSupported = False
        IsPasswordSupported = False
        IsPasswordRequired = False
        IsServerNameCaseSensitive = True
        IsSqlDB = False ' supports SQL
        IsStoredProcedureSupported = True
        IsSchemaRequired = True
        IsSchemaSupported = True
        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False
        IsHandlers2Supported = False ' This server use only Handlers1


        FileNameFilter = FileNameFilter
        ObjectNameFormat = "{0}"
        ColumnNameFormat = "{0}"

        ' ParameterNameFormat turns name into "name=", while CodeParameterFormat turns name into
        ' "{name}". The doubled braces are String.Format escapes.
        ParameterNameFormat = "{0}="
        CodeParameterFormat = "{{{0}}}"
        ' The pattern captures a brace-enclosed token that starts with a word character or dot and
        ' runs to the first closing brace, e.g. "{id}" or "{a.b}".
        SqlParameterPattern = "({[\w._][^}]*})"

        ExecuteProcedureFormat = Nothing ' Do not use "Exec"

        RegisterDataTypes()
        RegisterVariantDataType()
    End Sub
    ''' <summary>
    ''' Maps each OData Edm type name to a spreadsheet type and a DbType, with a .NET format string
    ''' such as "G" or a date pattern. Edm.Float and Edm.Double both map to DbType.Double, and
    ''' Edm.Decimal also uses the double spreadsheet type. Guid and Binary pass False in the boolean
    ''' argument that the others set to True. Binary also gets no formats and NotSupported.
    ''' </summary>
    Protected Sub RegisterDataTypes()
        ColumnNameFormat = "{0}"

        ' use .Net variant types
        DataTypes.AddDataType("Edm.Int32", DbExcelType.IntegerType, DbType.Int32, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "G")
        DataTypes.AddDataType("Edm.Int16", DbExcelType.IntegerType, DbType.Int16, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "G")
        DataTypes.AddDataType("Edm.Int64", DbExcelType.IntegerType, DbType.Int64, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "G")
        DataTypes.AddDataType("Edm.SByte", DbExcelType.IntegerType, DbType.SByte, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "G")
        DataTypes.AddDataType("Edm.Byte", DbExcelType.IntegerType, DbType.Byte, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "G")

        DataTypes.AddDataType("Edm.Boolean", DbExcelType.BooleanType, DbType.Boolean, _
            "{0}", ColumnNameFormat, True, _
            "{0}", Nothing)

        DataTypes.AddDataType("Edm.Double", DbExcelType.DoubleType, DbType.Double, _
            "{0}", ColumnNameFormat, _
            True, _
            "{0}", "G")
        DataTypes.AddDataType("Edm.Float", DbExcelType.DoubleType, DbType.Double, _
            "{0}", ColumnNameFormat, _
            True, _
            "{0}", "G")
        DataTypes.AddDataType("Edm.Decimal", DbExcelType.DoubleType, DbType.Decimal, _
            "{0}", ColumnNameFormat, _
            True, _
            "{0}", "G")

        DataTypes.AddDataType("Edm.Guid", DbExcelType.GuidType, DbType.Guid, _
            "{0}", ColumnNameFormat, False, _
            "{0}", Nothing)

        DataTypes.AddDataType("Edm.DateTime", DbExcelType.DateTimeType, DbType.DateTime, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("Edm.DateTimeOffset", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "yyyy-MM-dd HH:mm:ss zzz")
        DataTypes.AddDataType("Edm.Time", DbExcelType.TimeType, DbType.Time, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", "HH:mm:ss")
        DataTypes.AddDataType("Edm.String", DbExcelType.StringType, DbType.String, _
             "{0}", ColumnNameFormat, _
             True, _
             "{0}", Nothing)

        DataTypes.AddDataType("Edm.Binary", DbExcelType.NotSupported, DbType.Binary, _
             "{0}", Nothing, _
             False, _
             Nothing, Nothing)
    End Sub


End Class
