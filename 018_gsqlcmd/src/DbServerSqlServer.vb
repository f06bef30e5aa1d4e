' Describes Microsoft SQL Server to the shared DbServer base, and builds its CREATE TABLE scripts.
' The constructor sets the name, connection capability flags and the script and statement format
' strings, then fills the data-type table. The format strings take positional placeholders that
' shared code fills in: InsertRowFormat takes table, column list and value list as {0}, {1} and
' {2}. GenerateCreateTableSql splits its output into GO-separated batches, each followed by a
' print, so the text must run through a client that understands GO.
Imports System.Text

Public Class DbServerSqlServer
    Inherits DbServer

    ''' <summary>
    ''' Builds the script in this order: an optional CREATE SCHEMA, a DROP TABLE when the table
    ''' already exists, the CREATE TABLE, an optional default constraint for a ROWGUIDCOL column,
    ''' and a final print. Identity columns are always written as IDENTITY(1,1).
    ''' </summary>
    Public Overrides Function GenerateCreateTableSql(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo), ByVal seed As Integer) As String
        ' Only fields is checked; schema and name are placed into the text as given.
        If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
        Dim sql As New StringBuilder
        ' Key columns are gathered apart from the column list, in field order, so the clustered
        ' key constraint can be written after every column.
        Dim pk As New StringBuilder
        ' Stays Nothing unless a ROWGUIDCOL field is seen. When several fields are marked, each
        ' overwrites it, so only the last one gets a default constraint.
        Dim rowGuidColSql As String = Nothing

        If isNewSchema Then
            ' CREATE SCHEMA must be the only statement in its batch, which is why GO follows it at
            ' once.
            sql.AppendFormat("CREATE SCHEMA [{0}]", schema).AppendLine()
            sql.AppendLine("GO")
            sql.AppendFormat("print N'Schema [{0}] has been created'", schema).AppendLine()
            sql.AppendLine("GO")
        End If
        ' A False isNewTable means the table already exists, so it is dropped in its own batch
        ' before it is created again.
        If Not isNewTable Then
            sql.AppendFormat("DROP TABLE [{0}].[{1}]", schema, name).AppendLine()
            sql.AppendLine("GO")
            sql.AppendFormat("print N'Table [{0}].[{1}] has been dropped'", schema, name).AppendLine()
            sql.AppendLine("GO")
        End If
        sql.AppendFormat("CREATE TABLE [{0}].[{1}] (", schema, name).AppendLine()
        For Each field In fields
            ' A field with a null or empty name is skipped, so it adds neither a column nor a key
            ' entry.
            If String.IsNullOrEmpty(field.FieldName) Then Continue For
            ' The branches are checked in order: identity wins over row GUID, and row GUID wins
            ' over primary key. A field that is both identity and key gets the IDENTITY line and
            ' still joins the key list below, because key membership is tested separately.
            If field.IsIdentity Then
                sql.AppendFormat("    [{0}] {1} IDENTITY(1,1) NOT NULL,", field.FieldName, field.DataType).AppendLine()
            ElseIf field.IsRowGuidCol Then
                sql.AppendFormat("    [{0}] {1} ROWGUIDCOL NOT NULL,", field.FieldName, field.DataType).AppendLine()
                ' Brackets are stripped from the field name so that it fits inside the bracketed
                ' constraint name. For example, schema dbo, table Orders and field [Id] give
                ' DF_Orders_dbo_Id, with a newid() default on [Id].
                rowGuidColSql = String.Format(Globalization.CultureInfo.InvariantCulture, "ALTER TABLE [{0}].[{1}] ADD CONSTRAINT [DF_{1}_{0}_{2}] DEFAULT (newid()) FOR [{2}]", schema, name, field.FieldName.Replace("[", "").Replace("]", ""))
            ElseIf field.IsPrimaryKey Then
                ' Key columns are declared NOT NULL, and all other plain columns are nullable.
                sql.AppendFormat("    [{0}] {1} NOT NULL,", field.FieldName, field.DataType).AppendLine()
            Else
                sql.AppendFormat("    [{0}] {1} NULL,", field.FieldName, field.DataType).AppendLine()
            End If
            If field.IsPrimaryKey Then
                ' The separator goes before every entry but the first, so the list has no trailing
                ' comma. Keys A and B give "[A] ASC," on one line and "[B] ASC" on the next.
                If pk.Length > 0 Then pk.AppendLine(",")
                pk.AppendFormat("    [{0}] ASC", field.FieldName)
            End If
        Next
        If pk.Length > 0 Then
            ' The constraint name joins table and schema in that order, e.g. PK_Orders_dbo. It
            ' follows the comma left by the last column line.
            sql.AppendFormat("  CONSTRAINT [PK_{1}_{0}] PRIMARY KEY CLUSTERED", schema, name)
            sql.AppendLine(" (")
            sql.AppendLine(pk.ToString)
            sql.AppendLine("  )")
        End If
        sql.AppendLine(")")

        sql.AppendLine("GO")
        ' The default constraint needs the table to exist, so it is written after the CREATE TABLE
        ' batch and closed with its own GO.
        If rowGuidColSql IsNot Nothing Then
            sql.AppendLine(rowGuidColSql)
            sql.AppendLine("GO")
        End If
        sql.AppendFormat("print N'Table [{0}].[{1}] has been created'", schema, name).AppendLine()
        sql.AppendLine("GO")
        Return sql.ToString
    End Function

#Region " Initialization "

    ''' <summary>
    ''' Sets every capability flag and format string the shared code reads for this server: a named
    ''' server, a discoverable database, an .mdf file name, integrated security on by default, a
    ''' user name and a required password.
    ''' </summary>
    Friend Sub New()
        MyBase.New(DbServerType.SqlServer)
        Me.Name = "Microsoft SQL Server"
        Me._Queries = New DbServerQueriesSqlServer
        Me.DefaultProvider = "Provider=SQLOLEDB"
        ' SQL Server writes a port after a comma, as in host,1433.
        Me.PortDelimiter = ","
        Me.IsServerSupported = True
        Me.IsServerEmptySupported = True
        Me.IsDatabaseSupported = True
        Me.IsDatabaseDiscoverable = True
        Me.IsFileNameSupported = True
        Me.IsIntegratedSecuritySupported = True
        Me.IsIntegratedSecurityByDefault = True
        Me.IsUserNameSupported = True
        Me.IsPasswordSupported = True
        Me.IsPasswordRequired = True
        Me.IsServerNameCaseSensitive = False
        Me.IsSqlDB = True
        Me.IsStoredProcedureSupported = True
        Me.IsSchemaRequired = True
        Me.IsSchemaSupported = True
        Me.IsDatabaseObjectInUppercase = False
        Me.IsDatabaseObjectInLowercase = False
        Me.IsColumnNameInUppercase = False
        Me.IsColumnNameInLowercase = False
        Me.IsHandlers2Supported = True
        Me.InformationSchemaObjectParameters = "INFORMATION_SCHEMA.PARAMETERS"

        Me.FileNameFilter = "Microsoft SQL Server Databases (*.mdf)|*.mdf|All files (*.*)|*.*"
        Me.ObjectNameFormat = "[{0}]"
        ' Parameters are passed to EXEC by name, so argument id becomes "@id = " followed by its
        ' value.
        Me.ParameterNameFormat = "@{0} = "
        Me.CodeParameterFormat = "@{0}"
        ' Captures an @name that has a space, bracket, comma or operator before it and a space,
        ' closing bracket, comma, operator, semicolon or line break after it. For example, "WHERE
        ' id = @id;" captures @id. A name that ends the text has nothing after it, so it is not
        ' captured.
        Me.SqlParameterPattern = "[ (,>+-/*<=](@\w+)[ ),+-/*;\r\n]"
        Me.ExecuteProcedureFormat = "EXEC {0} {1};" & vbCrLf
        ' Functions are run as table-valued: SELECT * FROM name (args).
        Me.ExecuteFormats("FUNCTION") = "SELECT * FROM {0} ({1});" & vbCrLf
        Me.MergeBySelect = True
        Me.ScriptGroupTerminator = "GO" & vbCrLf
        Me.ScriptBatchTerminator = "GO"
        ' Print lines are emitted as SQL comments, so they do not run.
        Me.ScriptPrintCommand = "-- print"
        Me.InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2});" & vbCrLf
        ' TOP(1) limits each generated UPDATE or DELETE to one row, even when the WHERE clause
        ' matches several rows.
        Me.UpdateRowFormat = "UPDATE TOP(1) {0} SET {1} WHERE {2};" & vbCrLf
        Me.DeleteRowFormat = "DELETE TOP(1) FROM {0} WHERE {1};" & vbCrLf
        Me.InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & vbCrLf
        Me.InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & vbCrLf
        ' Starts with GO so that the total record count prints in a new batch.
        Me.PrintTotalFormat = "GO" & vbCrLf & "print 'Processed {0} total records';" & vbCrLf
        ' Builds one row shaped like INFORMATION_SCHEMA.PARAMETERS from literals. 0 + NULL yields
        ' an int-typed NULL, so the length, precision and scale columns are numeric rather than
        ' untyped.
        Me.InformationSchemaObjectParameterFormatString = " '{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHARACTER_MAXIMUM_LENGTH, 0 + NULL AS NUMERIC_PRECISION, 0 + NULL AS NUMERIC_SCALE, 0 + NULL AS DATETIME_PRECISION"

        Me.RegisterDataTypes()
        Me.RegisterVariantDataType()
    End Sub

    ''' <summary>
    ''' Each entry gives the type key, an Excel-side type, a DbType, a pattern for the type text, a
    ''' select expression, a flag, a literal wrapper and a .NET format string. In the type text,
    ''' nvarchar adds one value after the name and numeric adds two. Types with a Nothing select
    ''' expression and literal wrapper get no column read or literal from these entries.
    ''' </summary>
    Protected Sub RegisterDataTypes()
        DataTypes.IsDataTypeInLowercase = True
        ' ColumnNameFormat is set here because the entries below pass it as the plain select
        ' expression.
        Me.ColumnNameFormat = "[{0}]"
        DataTypes.AddDataType("int", DbExcelType.IntegerType, DbType.Int32, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("tinyint", DbExcelType.IntegerType, DbType.Byte, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("smallint", DbExcelType.IntegerType, DbType.Int16, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("bigint", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("bit", DbExcelType.BooleanType, DbType.Boolean, "{0}", Me.ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("float", DbExcelType.DoubleType, DbType.Double, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("numeric", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G") ' float string type
        DataTypes.AddDataType("decimal", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("real", DbExcelType.DoubleType, DbType.Single, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("smallmoney", DbExcelType.DoubleType, DbType.Decimal, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("money", DbExcelType.DoubleType, DbType.Decimal, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        ' Dates are selected as DATETIME and written as quoted yyyyMMdd literals, which have no
        ' separators.
        DataTypes.AddDataType("date", DbExcelType.DateType, DbType.Date, "{0}", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd")
        DataTypes.AddDataType("smalldatetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyyMMdd HH:mm:ss")
        DataTypes.AddDataType("datetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        ' For datetime2, precision 0 to 3 fits DATETIME and is cast to it. Precision 4 to 7 is
        ' cast to VARCHAR(255) and formatted with seven fraction digits, because DATETIME would
        ' round those digits away.
        DataTypes.AddDataType("datetime2", DbExcelType.DateTimeType, DbType.DateTime2, "{0}({2})", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
        DataTypes.AddDataType("datetime2(0)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss")
        DataTypes.AddDataType("datetime2(1)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        DataTypes.AddDataType("datetime2(2)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        DataTypes.AddDataType("datetime2(3)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS DATETIME) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff")
        DataTypes.AddDataType("datetime2(4)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
        DataTypes.AddDataType("datetime2(5)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
        DataTypes.AddDataType("datetime2(6)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
        DataTypes.AddDataType("datetime2(7)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff")
        ' Every datetimeoffset is read as text so that the offset survives; the zzz in the format
        ' writes it as, for example, +02:00.
        DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}({2})", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
        DataTypes.AddDataType("datetimeoffset(0)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss zzz")
        DataTypes.AddDataType("datetimeoffset(1)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff zzz")
        DataTypes.AddDataType("datetimeoffset(2)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff zzz")
        DataTypes.AddDataType("datetimeoffset(3)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fff zzz")
        DataTypes.AddDataType("datetimeoffset(4)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
        DataTypes.AddDataType("datetimeoffset(5)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
        DataTypes.AddDataType("datetimeoffset(6)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
        DataTypes.AddDataType("datetimeoffset(7)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "yyyyMMdd HH:mm:ss.fffffff zzz")
        ' Casting a time to DATETIME dates it 1900-01-01, and DATEADD moves it back one day. Only
        ' time(0) to time(3) use this; higher precisions are read as text.
        DataTypes.AddDataType("time", DbExcelType.TimeType, DbType.Time, "{0}({2})", "DATEADD(DAY, -1, CAST([{0}] AS DATETIME)) AS [{0}]", True, "'{0}'", "HH:mm:ss")
        DataTypes.AddDataType("time(0)", DbExcelType.TimeType, DbType.Time, "{0}", "DATEADD(DAY, -1, CAST([{0}] AS DATETIME)) AS [{0}]", True, "'{0}'", "HH:mm:ss")
        DataTypes.AddDataType("time(1)", DbExcelType.TimeType, DbType.Time, "{0}", "DATEADD(DAY, -1, CAST([{0}] AS DATETIME)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fff")
        DataTypes.AddDataType("time(2)", DbExcelType.TimeType, DbType.Time, "{0}", "DATEADD(DAY, -1, CAST([{0}] AS DATETIME)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fff")
        DataTypes.AddDataType("time(3)", DbExcelType.TimeType, DbType.Time, "{0}", "DATEADD(DAY, -1, CAST([{0}] AS DATETIME)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fff")
        DataTypes.AddDataType("time(4)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(5)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(6)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fffffff")
        DataTypes.AddDataType("time(7)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", True, "'{0}'", "HH:mm:ss.fffffff")
        ' All character types, varchar and char included, get N'...' literals.
        DataTypes.AddDataType("nvarchar", DbExcelType.StringType, DbType.String, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'string
        DataTypes.AddDataType("varchar", DbExcelType.StringType, DbType.AnsiString, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'string
        DataTypes.AddDataType("nchar", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'fixed 
        DataTypes.AddDataType("char", DbExcelType.StringType, DbType.AnsiStringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'fixed 
        DataTypes.AddDataType("sysname", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)
        ' The -1 length key maps to varchar(max). Values longer than 32767 characters are read as
        ' '<...>' instead of their content.
        DataTypes.AddDataType("varchar(-1)", DbExcelType.StringType, DbType.AnsiString, "varchar(max)", "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE [{0}] END AS [{0}]", False, "N'{0}'", Nothing) 'string
        DataTypes.AddDataType("nvarchar(-1)", DbExcelType.StringType, DbType.String, "nvarchar(max)", "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE [{0}] END AS [{0}]", False, "N'{0}'", Nothing) 'string
        ' DATALENGTH counts bytes, so the text limit is 32767 bytes. The ntext limit of 65534
        ' bytes is 32767 two-byte characters.
        DataTypes.AddDataType("text", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN DATALENGTH([{0}]) > 32767 THEN '<...>' ELSE [{0}] END AS [{0}]", False, "N'{0}'", Nothing) 'string
        DataTypes.AddDataType("ntext", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN DATALENGTH([{0}]) > 65534 THEN '<...>' ELSE [{0}] END AS [{0}]", False, "N'{0}'", Nothing) 'string
        ' xml is cast to NVARCHAR(MAX) both to measure its length and to return it.
        DataTypes.AddDataType("xml", DbExcelType.StringType, DbType.Xml, "{0}", "CASE WHEN LEN(CAST([{0}] AS NVARCHAR(MAX))) > 32767 THEN '<...>' ELSE CAST([{0}] AS NVARCHAR(MAX)) END AS [{0}]", False, "'{0}'", Nothing) 'string
        DataTypes.AddDataType("sql_variant", DbExcelType.VariantType, DbType.Object, "{0}", Me.ColumnNameFormat, True, "{0}", Nothing) 'variant
        DataTypes.AddDataType("uniqueidentifier", DbExcelType.GuidType, DbType.Guid, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", False, "'{0}'", Nothing) 'guid > cast to string
        DataTypes.AddDataType("hierarchyid", DbExcelType.StringType, DbType.Binary, "{0}", "CAST([{0}] AS VARCHAR(255)) AS [{0}]", False, "'{0}'", Nothing) 'string
        ' timestamp and rowversion are read as BIGINT numbers and have no literal form, so they
        ' cannot be written back.
        DataTypes.AddDataType("timestamp", DbExcelType.NotSupported, DbType.Binary, "{0}", "CAST({0} AS BIGINT) AS [{0}]", False, Nothing, Nothing) 'timestamp > cast to number 
        DataTypes.AddDataType("rowversion", DbExcelType.NotSupported, DbType.Binary, "{0}", "CAST({0} AS BIGINT) AS [{0}]", False, Nothing, Nothing) 'raw
        ' The binary, image and structured types below have no select expression and no literal
        ' format.
        DataTypes.AddDataType("binary", DbExcelType.NotSupported, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing) 'fixed raw
        DataTypes.AddDataType("varbinary", DbExcelType.ImageType, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing) 'raw(2000)
        DataTypes.AddDataType("image", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing) 'raw(max) - odbc: BLOB; jdbc: LONGVARBINARY 
        DataTypes.AddDataType("table", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        DataTypes.AddDataType("cursor", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        DataTypes.AddDataType("geography", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        DataTypes.AddDataType("geometry", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
    End Sub

#End Region

End Class
