' Describes NuoDB to the shared DbServer base: the constructor sets connection capabilities,
' identifier and parameter formats, script templates and the data-type table, and
' GenerateCreateTableSql turns field descriptions into a CREATE script. The script uses
' double-quoted identifiers, ';' statement ends and '-- print' message lines, the same conventions
' the constructor registers as ObjectNameFormat, ScriptBatchTerminator and ScriptPrintCommand.
' Inside RegisterDataTypes, ColumnNameFormat is assigned before any AddDataType call, because
' those calls pass its current value.
Imports System.Globalization
Imports System.Text

Public Class DbServerNuoDB
    Inherits DbServer

    ''' <summary>
    ''' Builds the script as text and does not run it. Field data types are inserted verbatim.
    ''' Fields with an empty or null name are skipped, and a null field list throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Overrides Function GenerateCreateTableSql(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String
        If fields Is Nothing Then
            Throw New ArgumentNullException("fields")
        End If

        ' s accumulates the whole script, while peSql collects the quoted primary key column
        ' names, joined by commas.
        Dim s As StringBuilder = New StringBuilder()
        Dim peSql As StringBuilder = New StringBuilder()
        ' A new schema is created ahead of the table, and its print line follows the '-- print'
        ' convention.
        If isNewSchema Then
            s.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
            s.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Schema {0} has been created;", schema))
            s.AppendLine()
        End If

        ' When the table already exists, it is dropped before it is recreated, so its existing
        ' rows are not kept.
        If Not isNewTable Then
            s.AppendLine(String.Format(CultureInfo.InvariantCulture, "DROP TABLE ""{0}"".""{1}"";", schema, name))
            s.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been dropped;", schema, name))
            s.AppendLine()
        End If

        s.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE TABLE ""{0}"".""{1}"" (", schema, name))

        Dim peDef As String = Nothing
        ' Every column line ends with a comma. The last one is dropped below when no PRIMARY
        ' KEY clause follows it.
        For Each fi As IDbCreateTableFieldInfo In fields
            If Not String.IsNullOrEmpty(fi.FieldName) Then
                ' Branch order matters: an identity column gets the GENERATED clause even if it is
                ' also a key or row-guid column. The key check below runs separately, so such a
                ' column still joins the PRIMARY KEY list.
                If fi.IsIdentity Then
                    s.AppendLine(String.Format(CultureInfo.InvariantCulture, ("    ""{0}"" {1} NOT NULL GENERATED ALWAYS AS IDENTITY,"), fi.FieldName, fi.DataType))
                ElseIf fi.IsRowGuidCol Then
                    s.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fi.FieldName, fi.DataType))
                ElseIf fi.IsPrimaryKey Then
                    s.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fi.FieldName, fi.DataType))
                Else
                    s.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1},", fi.FieldName, fi.DataType))
                End If

                If fi.IsPrimaryKey Then
                    ' For key fields "a" then "b", peSql becomes "a", "b" with a separator only
                    ' between names.
                    If peSql.Length > 0 Then
                        peSql.Append(", ")
                    End If

                    peSql.Append(String.Format(CultureInfo.InvariantCulture, """{0}""", fi.FieldName))
                End If
            End If
        Next

        ' Example: an identity key "id" of type integer plus "name" varchar(50) gives the lines
        ' "id" integer NOT NULL GENERATED ALWAYS AS IDENTITY, then "name" varchar(50), then
        ' PRIMARY KEY ("id"). The comma after the last column is then correct because the key
        ' clause follows it.
        If peSql.Length > 0 Then
            s.AppendLine(String.Format(CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", peSql.ToString()))
        Else
            RemoveLastColumnComma(s)
        End If
        s.AppendLine(");")
        s.AppendLine()
        ' A print line is emitted after the table is created, following the same pattern as the
        ' schema and drop messages.
        s.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been created;", schema, name))

        If peDef IsNot Nothing Then
            s.AppendLine(peDef)
        End If

        s.AppendLine()

        Return s.ToString()
    End Function

    ''' <summary>
    ''' Friend limits construction to this assembly. The settings below drive how the shared code
    ''' connects, quotes names and formats generated SQL for NuoDB.
    ''' </summary>
    Friend Sub New()
        MyBase.New(DbServerType.NuoDB)

        Name = "NuoDB"
        _Queries = New DbServerQueriesNuoDB()
        ' No default client provider is named for NuoDB.
        DefaultProvider = Nothing
        ' In server strings, a port is joined to the host with a colon.
        PortDelimiter = ":"
        IsServerSupported = True
        IsServerEmptySupported = True
        IsDatabaseSupported = True
        ' The database name can be given but is not listed from the server.
        IsDatabaseDiscoverable = False
        IsFileNameSupported = False
        IsIntegratedSecuritySupported = False
        IsIntegratedSecurityByDefault = False
        IsUserNameSupported = True
        IsPasswordSupported = True
        ' Connections use a user name and a password, and the password is required because
        ' integrated security is not offered.
        IsPasswordRequired = True
        IsServerNameCaseSensitive = False
        IsSqlDB = True
        IsStoredProcedureSupported = True

        ' http://doc.nuodb.com/display/doc/Using+Schemas
        IsSchemaRequired = False
        IsSchemaSupported = True
        IsDatabaseObjectInUppercase = False
        IsDatabaseObjectInLowercase = False
        IsColumnNameInUppercase = False
        IsColumnNameInLowercase = False
        IsHandlers2Supported = False

        ' Procedure parameter metadata is read from this NuoDB system table.
        InformationSchemaObjectParameters = "SYSTEM.PROCEDURECOLUMNS"

        FileNameFilter = "All files (*.*)|*.*"

        ObjectNameFormat = """{0}"""
        ' Parameters carry no separate SQL name format. In generated code they are written as
        ' :name.
        ParameterNameFormat = ""
        CodeParameterFormat = ":{0}"

        ' Matches a colon parameter between delimiter characters. For example, in "WHERE id =
        ' :id;", the space before and the ';' after capture ":id". A parameter needs one of the
        ' listed characters on each side to match.
        SqlParameterPattern = "[ (,>+-/*<=](:\w+)[ ),+-/*;\r\n]"
        ' Procedures are invoked with CALL, for example CALL "p" (1, 'x'); followed by a line
        ' break.
        ExecuteProcedureFormat = "CALL {0} ({1});" & vbCrLf
        ScriptBatchTerminator = ";"
        ScriptPrintCommand = "-- print"

        InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2});" & vbCrLf
        UpdateRowFormat = "UPDATE {0} SET {1} WHERE {2};" & vbCrLf
        DeleteRowFormat = "DELETE FROM {0} WHERE {1};" & vbCrLf
        ' The total is reported through a '-- print' line, like the other script messages.
        PrintTotalFormat = "-- print Processed {0} total records;" & vbCrLf
        ' Builds one parameter row as a literal SELECT list. Mode is fixed to IN, and length,
        ' precision and scale are NULL via 0 + NULL so that they stay numeric expressions.
        InformationSchemaObjectParameterFormatString = " '{0}' AS SCHEMA, '{1}' AS PROCEDURENAME, {2} AS ORDINAL, 'IN' AS PARAMETER_MODE, '{3}' AS NAME, '{4}' AS DATATYPENAME, 0 + NULL AS LENGTH, 0 + NULL AS PRECISION, 0 + NULL AS SCALE"

        ' Registers the concrete types first, then the variant type.
        RegisterDataTypes()
        RegisterVariantDataType()
    End Sub

    ' https://doc.nuodb.com/Latest/Content/Data-Type-Mappings.htm
    Protected Sub RegisterDataTypes()
        ' ColumnNameFormat set here is reused as the plain read expression for the types that need
        ' no conversion.
        DataTypes.IsDataTypeInLowercase = True
        ColumnNameFormat = """{0}"""
        ' Numeric types use a bare {0} value pattern with the "G" format, so values go into SQL
        ' unquoted.
        DataTypes.AddDataType("integer", DbExcelType.IntegerType, System.Data.DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("smallint", DbExcelType.IntegerType, System.Data.DbType.Int16, "{0}", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("bigint", DbExcelType.IntegerType, System.Data.DbType.Int64, "{0}", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("boolean", DbExcelType.BooleanType, System.Data.DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("float", DbExcelType.DoubleType, System.Data.DbType.Double, "{0}", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("double", DbExcelType.DoubleType, System.Data.DbType.Double, "{0}", ColumnNameFormat, True, "{0}", "G")
        ' These three decimal spellings share one pattern that takes its extra numbers from
        ' placeholders {2} and {3}.
        DataTypes.AddDataType("number", DbExcelType.DoubleType, System.Data.DbType.Decimal, "{0}({2},{3})", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("numeric", DbExcelType.DoubleType, System.Data.DbType.Decimal, "{0}({2},{3})", ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("decimal", DbExcelType.DoubleType, System.Data.DbType.Decimal, "{0}({2},{3})", ColumnNameFormat, True, "{0}", "G")

        ' Plain time is read through a CAST to TIMESTAMP and formatted to whole seconds.
        DataTypes.AddDataType("time", DbExcelType.TimeType, System.Data.DbType.Time, "{0}({3})", "CAST(""{0}"" AS TIMESTAMP) AS ""{0}""", True, "'{0}'", "HH:mm:ss")
        ' Time types with explicit fractional precision are read as VARCHAR(255) text. Their
        ' format keeps seven fractional digits, "fffffff", which is more than precision (1) to (9)
        ' would all need.
        DataTypes.AddDataType("time(1)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(2)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(3)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(4)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(5)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(6)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(7)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(8)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(9)", DbExcelType.TimeType, System.Data.DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fffffff")

        DataTypes.AddDataType("date", DbExcelType.DateType, System.Data.DbType.Date, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd")

        ' Plain timestamp and timestamp(6) are read directly and formatted without fractions. The
        ' other precisions below go through VARCHAR text with seven fractional digits.
        DataTypes.AddDataType("timestamp", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}({3})", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("timestamp(6)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("timestamp(1)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(2)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(4)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(5)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(7)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(8)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("timestamp(9)", DbExcelType.DateTimeType, System.Data.DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR(255)) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")

        ' Character types take a length through placeholder {1}. Their values are wrapped in
        ' single quotes and have no format string.
        DataTypes.AddDataType("varchar", DbExcelType.StringType, System.Data.DbType.String, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("nvarchar", DbExcelType.StringType, System.Data.DbType.String, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("char", DbExcelType.StringType, System.Data.DbType.StringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("nchar", DbExcelType.StringType, System.Data.DbType.StringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)

        ' Long text values are cut off on read: anything longer than 32767 characters is returned
        ' as '<...>' under the same column alias.
        DataTypes.AddDataType("string", DbExcelType.StringType, System.Data.DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN '<...>' ELSE ""{0}"" END AS ""{0}""", True, "'{0}'", Nothing)
        ' text and clob differ from string only in passing False for the boolean argument.
        DataTypes.AddDataType("text", DbExcelType.StringType, System.Data.DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN '<...>' ELSE ""{0}"" END AS ""{0}""", False, "'{0}'", Nothing)
        DataTypes.AddDataType("clob", DbExcelType.StringType, System.Data.DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN '<...>' ELSE ""{0}"" END AS ""{0}""", False, "'{0}'", Nothing)

        DataTypes.AddDataType("enum", DbExcelType.StringType, System.Data.DbType.String, "{0}", ColumnNameFormat, True, "'{0}'", Nothing)

        ' Binary types have no read expression, value pattern or format. Only blob, binary varying
        ' and varbinary map to the image type.
        DataTypes.AddDataType("blob", DbExcelType.ImageType, System.Data.DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)

        ' Plain binary is registered as NotSupported for the Excel-side type, unlike the other
        ' binary spellings.
        DataTypes.AddDataType("binary", DbExcelType.NotSupported, System.Data.DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
        DataTypes.AddDataType("binary varying", DbExcelType.ImageType, System.Data.DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
        DataTypes.AddDataType("varbinary", DbExcelType.ImageType, System.Data.DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
    End Sub
End Class
