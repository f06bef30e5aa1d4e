' Builds MySQL scripts and registers the settings that describe how this program talks to a MySQL
' server. The constructor passes the server type to the base class, then fills quoting formats,
' parameter syntax, script line templates and feature flags, and finally registers the column data
' types. GenerateCreateTableSql turns a list of field descriptions into one script of
' backtick-quoted statements, each followed by a "-- print" line that uses the same prefix as
' ScriptPrintCommand.
Imports System.Text
Imports System.Globalization

''' <summary>
''' represents MySQL specific runtime information related to the database server
''' </summary>
''' <remarks></remarks>
Public Class DbServerMySQL
    Inherits DbServer

    ''' <summary>
    ''' generates the create table sql query script for creating db table
    ''' </summary>
    ''' <param name="schema"></param>
    ''' <param name="name"></param>
    ''' <param name="fields"></param>
    ''' <param name="seed"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GenerateCreateTableSql(schema As String, name As String,
                                        isNewSchema As Boolean, isNewTable As Boolean,
                                        fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String
        ' Only a null list is rejected; an empty list still produces a CREATE TABLE with no column
        ' lines.
        If fields Is Nothing Then
            Throw New ArgumentNullException("fields")
        End If

        Dim sqls As New StringBuilder()
        Dim primarykeys As New StringBuilder()

        ' The schema is created before the table because the table is qualified by that schema.
        If isNewSchema Then
            sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE SCHEMA `{0}`;", schema))
            sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Schema {0} has been created;", schema))
            sqls.AppendLine()
        End If

        ' When the table already exists it is dropped first, so the CREATE TABLE below runs
        ' against a free name.
        If Not isNewTable Then
            sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "DROP TABLE `{0}`.`{1}`;", schema, name))
            sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been dropped;", schema, name))
            sqls.AppendLine()
        End If

        sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE TABLE `{0}`.`{1}` (", schema, name))

        Dim triggersql As String = Nothing
        For Each field In fields
            ' A field with no name gets neither a column line nor a place in the key list.
            If String.IsNullOrEmpty(field.FieldName) Then
                Continue For
            End If

            ' Only one branch applies, so a field that is both identity and row guid is written as
            ' AUTO_INCREMENT and gets no trigger.
            If field.IsIdentity Then
                sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL AUTO_INCREMENT,", field.FieldName, field.DataType))
            ElseIf field.IsRowGuidCol Then
                ' The trigger sets a uuid() when MySQL's ASCII() of the inserted value is 0, as it
                ' is for an empty string. The text is overwritten on each row-guid field, so only
                ' the last such field gets a trigger.
                triggersql = vbCrLf + String.Format(CultureInfo.InvariantCulture, "CREATE TRIGGER `{0}`.`before_insert_{1}` BEFORE INSERT ON `{0}`.`{1}` FOR EACH ROW IF ASCII(new.`{2}`)=0 THEN SET new.`{2}` = uuid(); END IF;", schema, name, field.FieldName) _
                    + vbCrLf + vbCrLf + String.Format(CultureInfo.InvariantCulture, "-- print Trigger {0}.before_insert_{1} has been created;", schema, name)
                ' A row-guid column is NOT NULL, so inserts must pass a value, such as an empty
                ' string, for the trigger to replace.
                sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", field.FieldName, field.DataType))
            ElseIf field.IsPrimaryKey Then
                sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", field.FieldName, field.DataType))
            Else
                sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "    `{0}` {1},", field.FieldName, field.DataType))
            End If

            ' This check is separate from the branch above, so identity and row-guid fields can
            ' also join the key. For key fields A and B the list becomes "`A`, `B`".
            If field.IsPrimaryKey Then
                If primarykeys.Length > 0 Then
                    primarykeys.Append(", ")
                End If
                primarykeys.Append(String.Format(CultureInfo.InvariantCulture, "`{0}`", field.FieldName))
            End If
        Next

        ' When there is a key, the unnamed key line follows the column lines and makes their
        ' trailing commas valid. Without a key, the last trailing comma is removed.
        If primarykeys.Length > 0 Then
            ' For Id (identity, key) and Name (varchar(50)) the body reads "`Id` int NOT NULL
            ' AUTO_INCREMENT," then "`Name` varchar(50)," then "PRIMARY KEY (`Id`)".
            sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", primarykeys.ToString()))
        Else
            RemoveLastColumnComma(sqls)
        End If
        sqls.AppendLine(");")
        sqls.AppendLine()

        sqls.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been created;", schema, name))

        ' The trigger is appended after the closing ");" because it refers to the table, which
        ' must exist first.
        If triggersql IsNot Nothing Then
            sqls.AppendLine(triggersql)
        End If

        ' The trailing blank line separates this script from whatever text is appended after it.
        sqls.AppendLine()

        Return sqls.ToString()
    End Function

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
        ' The base constructor runs first, so the assignments below replace any values it set.
        MyBase.New(DbServerType.MySql)

        'name
        Me.Name = "MySQL"

        'queries
        Me._Queries = New DbServerQueriesMySql()

        'connectionstrings
        Me.DefaultProvider = Nothing
        ' A server written as "localhost;Port=3306" is split at this text into host and port.
        Me.PortDelimiter = ";Port=" 'e.g. localhost;Port=3306 for MySql

        'properties
        Me.IsServerSupported = True
        ' An empty server name is accepted here, unlike with the file-name and integrated-security
        ' options, which are turned off.
        Me.IsServerEmptySupported = True
        Me.IsDatabaseSupported = True
        Me.IsDatabaseDiscoverable = True
        Me.IsFileNameSupported = False
        Me.IsIntegratedSecuritySupported = False
        Me.IsIntegratedSecurityByDefault = False
        Me.IsUserNameSupported = True
        Me.IsPasswordSupported = True
        Me.IsPasswordRequired = False
        Me.IsServerNameCaseSensitive = False
        Me.IsSqlDB = True
        Me.IsStoredProcedureSupported = True
        Me.IsSchemaRequired = False
        Me.IsSchemaSupported = True
        Me.IsDatabaseObjectInUppercase = False
        Me.IsDatabaseObjectInLowercase = True
        Me.IsColumnNameInUppercase = False
        Me.IsColumnNameInLowercase = False
        Me.IsHandlers2Supported = False
        Me.InformationSchemaObjectParameters = Nothing

        'minor properties
        Me.FileNameFilter = "All files (*.*)|*.*"
        ' Object names are quoted with backticks, so orders becomes `orders`.
        Me.ObjectNameFormat = "`{0}`"
        Me.ParameterNameFormat = ""
        ' A parameter named id is written in code as :id.
        Me.CodeParameterFormat = ":{0}"
        ' Group 1 captures a colon-prefixed word between delimiters such as spaces, parentheses,
        ' commas, operators, a semicolon or a line break. In "where id=:id;" it captures ":id".
        Me.SqlParameterPattern = "[ (,>+-/*<=](:\w+)[ ),+-/*;\r\n]"

        'command
        Me.ExecuteProcedureFormat = "CALL {0} ({1});" + vbCrLf

        'script
        Me.ScriptBatchTerminator = ";"
        ' Lines starting with this prefix are ordinary SQL comments, so the server ignores them
        ' when a script runs.
        Me.ScriptPrintCommand = "-- print"

        ' {0} is the table, {1} the column list and {2} the values; each row statement ends with
        ' ";" and a line break to match ScriptBatchTerminator.
        Me.InsertRowFormat = "insert into {0} ({1}) values ({2});" + vbCrLf
        Me.UpdateRowFormat = "update {0} set {1} where {2};" + vbCrLf
        Me.DeleteRowFormat = "delete from {0} where {1};" + vbCrLf
        ' With a count of 12 this yields "-- print Processed 12 total records;".
        Me.PrintTotalFormat = "-- print Processed {0} total records;" + vbCrLf

        'information schema
        Me.InformationSchemaObjectParameterFormatString = " '{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHARACTER_MAXIMUM_LENGTH, 0 + NULL AS NUMERIC_PRECISION, 0 + NULL AS NUMERIC_SCALE"
        ' Parameter-list parsing is handed to the shared DbMySQL.ParamListParser method through
        ' this delegate.
        Me._ParamListParser = New ParamListParserDelegate(AddressOf DbMySQL.ParamListParser)

        'dt
        Me.RegisterDataTypes()
        ' Data types are registered last, after the column format and the other settings are in
        ' place.
        Me.RegisterVariantDataType()
    End Sub

    ''' <summary>
    ''' register datatype support
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub RegisterDataTypes()
        Me.DataTypes.IsDataTypeInLowercase = True
        ' ColumnNameFormat is assigned before any AddDataType call because every call below reads
        ' its current value.
        Me.ColumnNameFormat = "`{0}`"

        'unquoted strings (this is simple)
        Me.DataTypes.AddDataType("int", DbExcelType.IntegerType, DbType.Int32, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        ' The numeric types are written unquoted through "{0}" and formatted with "G".
        Me.DataTypes.AddDataType("tinyint", DbExcelType.IntegerType, DbType.Byte, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        Me.DataTypes.AddDataType("smallint", DbExcelType.IntegerType, DbType.Int16, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        Me.DataTypes.AddDataType("mediumint", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        Me.DataTypes.AddDataType("bigint", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        ' The type-name formats differ: "{0}" is the bare name, while "{0}({1})" and
        ' "{0}({2},{3})" add further values.
        Me.DataTypes.AddDataType("year", DbExcelType.IntegerType, DbType.Int16, "{0}({2})", Me.ColumnNameFormat, True, "{0}", "G")
        ' bit is registered without a format string, unlike the other numeric types.
        Me.DataTypes.AddDataType("bit", DbExcelType.BooleanType, DbType.Boolean, "{0}", Me.ColumnNameFormat, True, "{0}", Nothing)
        Me.DataTypes.AddDataType("decimal", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")
        Me.DataTypes.AddDataType("float", DbExcelType.DoubleType, DbType.Double, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")
        Me.DataTypes.AddDataType("double", DbExcelType.DoubleType, DbType.Double, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")

        'quoted strings
        'Microsoft time value: https://msdn.microsoft.com/en-us/library/dd877976%28VS.85%29.aspx
        Me.DataTypes.AddDataType("time", DbExcelType.TimeType, DbType.Time, "{0}", "1.0000000*TIME_TO_SEC(`{0}`)/86400 AS `{0}`", True, "'{0}'", "HH:mm:ss")
        ' Date and time values are quoted and written with fixed invariant patterns, for example
        ' '2020-01-31 13:05:00' for datetime.
        Me.DataTypes.AddDataType("date", DbExcelType.DateType, DbType.Date, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd")
        Me.DataTypes.AddDataType("datetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        Me.DataTypes.AddDataType("timestamp", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        Me.DataTypes.AddDataType("varchar", DbExcelType.StringType, DbType.String, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("char", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("tinytext", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, False, "'{0}'", Nothing)
        ' This select expression returns '<...>' instead of any value longer than 32767
        ' characters. mediumtext and longtext use the same expression.
        Me.DataTypes.AddDataType("text", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN CHAR_LENGTH(`{0}`) > 32767 THEN '<...>' ELSE `{0}` END AS `{0}`", False, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("mediumtext", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN CHAR_LENGTH(`{0}`) > 32767 THEN '<...>' ELSE `{0}` END AS `{0}`", False, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("longtext", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN CHAR_LENGTH(`{0}`) > 32767 THEN '<...>' ELSE `{0}` END AS `{0}`", False, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("enum", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)
        Me.DataTypes.AddDataType("set", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)

        'blobs
        Me.DataTypes.AddDataType("blob", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("tinyblob", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("mediumblob", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("longblob", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)
        ' binary is marked NotSupported, while varbinary with the same settings maps to ImageType.
        Me.DataTypes.AddDataType("binary", DbExcelType.NotSupported, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("varbinary", DbExcelType.ImageType, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)

        'geometry
        Me.DataTypes.AddDataType("geometry", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        ' All geometry types map to DbType.Object and NotSupported.
        Me.DataTypes.AddDataType("point", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("linestring", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("polygon", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("multipoint", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("multilinestring", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("multipolygon", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
        Me.DataTypes.AddDataType("geometrycollection", DbExcelType.NotSupported, DbType.Object, "{0}", Nothing, False, Nothing, Nothing)
    End Sub

End Class
