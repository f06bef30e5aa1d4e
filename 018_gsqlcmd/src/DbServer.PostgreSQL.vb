' Describes the PostgreSQL dialect to the shared DbServer machinery. The constructor sets
' capability flags and the SQL text templates other code fills in: identifier quoting, the :name
' parameter syntax and the pattern that finds it, row insert/update/delete statements, procedure
' calls and "-- print" progress lines. It then calls RegisterDataTypes, which maps each PostgreSQL
' type name to an Excel-side type, a DbType, a DDL pattern, a SELECT expression and a
' literal/format pair. GenerateCreateTableSql builds one CREATE TABLE script from field
' descriptions, using the same quoting, batch terminator and print prefix the constructor
' declares.
Imports System.Text
Imports System.Globalization

Public Class DbServerPostgreSQL
   Inherits DbServer


   ''' <summary>
   ''' Returns the script as text and runs nothing. With isNewSchema True and isNewTable False,
   ''' schema s, table t, and fields id (primary key, integer) and note (text), the output is:
   ''' CREATE SCHEMA, its print line, DROP TABLE, its print line, then CREATE TABLE with "id"
   ''' integer NOT NULL, "note" text, PRIMARY KEY ("id"), the closing ");" and the created print
   ''' line.
   ''' </summary>
   Public Overrides Function GenerateCreateTableSql(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String

      ' Only fields is checked; schema and name are inserted into the text as given.
      If fields Is Nothing Then Throw New ArgumentNullException("fields")

      ' ddl collects the whole script; pk collects the quoted key column names, comma separated,
      ' for the PRIMARY KEY clause.
      Dim ddl As New StringBuilder
      Dim pk As New StringBuilder

      If isNewSchema Then
         ' IF NOT EXISTS lets the script run again without failing. Names are wrapped in double
         ' quotes, and PostgreSQL keeps the case of quoted identifiers, so later references must
         ' use the same spelling.
         ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE SCHEMA IF NOT EXISTS ""{0}"";", schema))
         ' This line starts with the ScriptPrintCommand prefix set in the constructor and ends
         ' with the ";" batch terminator, so script runners see a progress message, not a
         ' statement.
         ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Schema {0} has been created;", schema))
         ddl.AppendLine()
      End If

      ' When the table is not new, any existing copy is dropped first so the CREATE below builds
      ' the table from scratch; IF EXISTS keeps the drop from failing when the table is absent.
      If Not isNewTable Then
         ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "DROP TABLE IF EXISTS ""{0}"".""{1}"";", schema, name))
         ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been dropped;", schema, name))
         ddl.AppendLine()
      End If

      ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE TABLE IF NOT EXISTS ""{0}"".""{1}"" (", schema, name))
      Dim indent As String = Nothing

      For Each field As IDbCreateTableFieldInfo In fields
         ' A field with a null or empty name is skipped entirely: it becomes neither a column nor
         ' part of the key.
         If Not String.IsNullOrEmpty(field.FieldName) Then

            ' Identity, row-guid and key columns all get NOT NULL. Because of the ElseIf chain, a
            ' field with several of these flags still gets exactly one column line. DataType is
            ' written verbatim, so it must already be PostgreSQL type text such as varchar(50).
            If field.IsIdentity Then
               ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
            ElseIf field.IsRowGuidCol Then
               ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
            ElseIf field.IsPrimaryKey Then
               ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
            Else
               ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
            End If

            ' This check runs apart from the branch above, so every key field is listed. Key order
            ' follows the order of fields: keys id then code give "id", "code".
            If field.IsPrimaryKey Then
               If pk.Length > 0 Then pk.Append(", ")
               pk.Append(String.Format(CultureInfo.InvariantCulture, """{0}""", field.FieldName))
            End If
         End If
      Next

      ' Every column line above ends with a comma. When there is a key, this clause is written last
      ' so the column list has no trailing comma; otherwise the last column's comma is removed.
      If pk.Length > 0 Then
         ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})", pk.ToString)) ' field names
      Else
         RemoveLastColumnComma(ddl)
      End If
      ' The closing parenthesis and blank line come before the created message, so the message
      ' stays a separate line after the statement.
      ddl.AppendLine(");")
      ddl.AppendLine()
      ddl.AppendLine(String.Format(CultureInfo.InvariantCulture, "-- print Table {0}.{1} has been created;", schema, name))

      If indent IsNot Nothing Then
         ddl.AppendLine(indent)
      End If

      ddl.AppendLine()
      ' The result ends with a blank line, so several generated scripts can be joined directly.
      Return ddl.ToString

   End Function

#Region " Class "

   ''' <summary>
   ''' Friend, so only code in this assembly creates the instance; the base constructor receives the
   ''' PostgreSQL server type before any property is set here.
   ''' </summary>
   Friend Sub New()
      MyBase.New(DbServerType.PostgreSQL)

      Me.Name = "PostgreSQL"
      Me._Queries = New DbServerQueriesPostgreSql
      Me.DefaultProvider = Nothing
      ' The port separator is the text ";Port=", so a port is added as its own key of the
      ' connection string.
      Me.PortDelimiter = ";Port="

      Me.IsServerSupported = True                              ' is server connection supported?
      Me.IsServerEmptySupported = True                         ' is empty server name allowed? 
      Me.IsDatabaseSupported = True                            ' is database supported?
      Me.IsDatabaseDiscoverable = True
      Me.IsFileNameSupported = False                           ' is database filename supported?
      Me.IsIntegratedSecuritySupported = True                  ' is Windows Authentication supported?
      Me.IsIntegratedSecurityByDefault = False                 ' is Windows Authentication used by default? If no, UserName and Password are prompted
      Me.IsUserNameSupported = True                            ' is username supported?
      Me.IsPasswordSupported = True                            ' is password supported?
      Me.IsPasswordRequired = True                             ' is password required?
      Me.IsServerNameCaseSensitive = False
      Me.IsSqlDB = True                                        ' is SQL-based on standard INFORMATION_SCHEMA views?
      Me.IsStoredProcedureSupported = True
      Me.IsSchemaRequired = False
      Me.IsSchemaSupported = True
      Me.IsDatabaseObjectInUppercase = False
      Me.IsDatabaseObjectInLowercase = False
      Me.IsColumnNameInUppercase = False
      Me.IsColumnNameInLowercase = False
      Me.IsHandlers2Supported = False

      ' Used as a derived table in place of information_schema.parameters. The join replaces each
      ' parameter's specific_name with its routine's name, so parameters can be matched by the
      ' plain routine name.
      Me.InformationSchemaObjectParameters = "(SELECT p.specific_schema, r.routine_name AS specific_name, p.ordinal_position, p.parameter_mode, p.parameter_name, p.data_type, p.character_maximum_length, p.numeric_precision, p.numeric_scale FROM information_schema.parameters p INNER JOIN information_schema.routines r ON r.specific_schema = p.specific_schema AND r.specific_name = p.specific_name)"
      Me.FileNameFilter = "All files (*.*)|*.*"
      ' Object names are wrapped in double quotes, the same quoting GenerateCreateTableSql writes.
      Me.ObjectNameFormat = """{0}"""
      Me.ParameterNameFormat = ""
      ' Parameters in generated code are written as :name, and the next pattern finds them in SQL
      ' text.
      Me.CodeParameterFormat = ":{0}"
      ' Captures a colon followed by word characters when the name comes after a space,
      ' parenthesis, comma or operator and is followed by a space, parenthesis, comma, operator,
      ' semicolon or line break. In "WHERE id = :id;" it captures ":id". In "x::int" neither colon
      ' is captured: the first is followed by a colon, and the second comes after a colon, which
      ' is not in the leading set.
      Me.SqlParameterPattern = "[ (,>+-/*<=](:\w+)[ ),+-/*;\r\n]"
      ' Procedures are called as functions in a FROM clause, so their result rows come back like a
      ' table: name in {0}, argument list in {1}.
      Me.ExecuteProcedureFormat = "SELECT * FROM {0} ({1});" & vbCrLf
      Me.ScriptBatchTerminator = ";"
      ' Script lines starting with "-- print" are SQL comments to the server but serve as progress
      ' messages to this tool; PrintTotalFormat below uses the same prefix.
      Me.ScriptPrintCommand = "-- print"
      Me.InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2});" & vbCrLf
      Me.UpdateRowFormat = "UPDATE {0} SET {1} WHERE {2};" & vbCrLf
      Me.DeleteRowFormat = "DELETE FROM {0} WHERE {1};" & vbCrLf
      Me.PrintTotalFormat = "-- print Processed {0} total records;" & vbCrLf

      ' Fills one parameter row with literal values. In PostgreSQL, 0 + NULL evaluates to NULL of
      ' integer type, so the length, precision and scale columns are numeric NULLs rather than
      ' untyped literals.
      Me.InformationSchemaObjectParameterFormatString = " '{0}' as specific_schema, '{1}' as specific_name, {2} as ordinal_position, 'in' as parameter_mode, '{3}' as parameter_name, '{4}' as data_type, 0 + NULL AS character_maximum_length, 0 + NULL AS numeric_precision, 0 + NULL AS numeric_scale, 0 + NULL AS datetime_precision"


      ' Runs last, after every format property above is set.
      Me.RegisterDataTypes()
      Me.RegisterVariantDataType()

   End Sub

#End Region


#Region " Data Types "

   ''' <summary>
   ''' In each AddDataType call the arguments are: type name, Excel-side type, DbType, DDL pattern
   ''' with the type name in {0}, SELECT expression for a column whose name is {0}, a flag, the SQL
   ''' literal pattern and the .NET format string. Where the SELECT expression is
   ''' Me.ColumnNameFormat, the column is selected as its quoted name unchanged.
   ''' </summary>
   Protected Sub RegisterDataTypes()

      Me.DataTypes.IsDataTypeInLowercase = True
      ' Set before the AddDataType calls because they read it; moving this below them would
      ' register the earlier value.
      Me.ColumnNameFormat = """{0}"""

      ' BigInt         : http://www.postgresql.org/docs/9.4/static/datatype-numeric.html
      Me.DataTypes.AddDataType("integer", DbExcelType.IntegerType, DbType.Int32, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      ' Integer types, serials included, are written as bare literals with the "G" general number
      ' format.
      Me.DataTypes.AddDataType("smallint", DbExcelType.IntegerType, DbType.Int16, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("bigint", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("serial", DbExcelType.IntegerType, DbType.Int32, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("smallserial", DbExcelType.IntegerType, DbType.Int16, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("bigserial", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")

      ' Boolean values are written inside single quotes, for example '1' or 'true', depending on
      ' the value's text.
      Me.DataTypes.AddDataType("boolean", DbExcelType.BooleanType, DbType.Boolean, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)

      ' Double precision: http://www.postgresql.org/docs/9.4/static/datatype-numeric.html
      Me.DataTypes.AddDataType("double precision", DbExcelType.DoubleType, DbType.Double, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("real", DbExcelType.DoubleType, DbType.Double, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
      ' Numeric DDL fills {2} and {3}: precision 18 and scale 2 produce numeric(18,2).
      Me.DataTypes.AddDataType("numeric", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("decimal", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G")
      Me.DataTypes.AddDataType("money", DbExcelType.DoubleType, DbType.Double, "{0}", Me.ColumnNameFormat, True, "{0}", "G")


      ' Time Time : http://www.postgresql.org/docs/9.4/static/datatype-datetime.html
      Me.DataTypes.AddDataType("time", DbExcelType.TimeType, DbType.Time, "{0}({3})", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss")
      ' time(1) to time(3) format values to milliseconds ("fff"). time(4) to time(6) use
      ' microseconds ("ffffff") and are selected as VARCHAR, so the full fraction is read back as
      ' text. Plain "time" takes its precision from {3} in the DDL.
      Me.DataTypes.AddDataType("time(1)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time(2)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time(3)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time(4)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("time(5)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("time(6)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")

      ' Same split as plain time: precision up to 3 is selected unchanged, 4 to 6 is cast to
      ' VARCHAR.
      Me.DataTypes.AddDataType("time without time zone", DbExcelType.TimeType, DbType.Time, "{0}({3})", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss")
      Me.DataTypes.AddDataType("time without time zone(1)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time without time zone(2)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time without time zone(3)", DbExcelType.TimeType, DbType.Time, "{0}", Me.ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
      Me.DataTypes.AddDataType("time without time zone(4)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("time without time zone(5)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("time without time zone(6)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff")

      ' Every with-time-zone variant is selected as VARCHAR, and each format ends with zzz, the
      ' offset: 12:30:45 at +02:00 formats as '12:30:45 +02:00'.
      Me.DataTypes.AddDataType("time with time zone", DbExcelType.TimeType, DbType.Time, "{0}({3})", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss zzz")
      Me.DataTypes.AddDataType("time with time zone(1)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("time with time zone(2)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("time with time zone(3)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("time with time zone(4)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff zzz")
      Me.DataTypes.AddDataType("time with time zone(5)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff zzz")
      Me.DataTypes.AddDataType("time with time zone(6)", DbExcelType.TimeType, DbType.Time, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "HH:mm:ss.ffffff zzz")


      ' Timestamp without Time zone & Time zone : http://www.postgresql.org/docs/9.4/static/datatype-datetime.html
      Me.DataTypes.AddDataType("date", DbExcelType.DateType, DbType.Date, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd")
      ' Timestamps follow the time scheme: milliseconds for precision 1 to 3, microseconds and a
      ' VARCHAR cast for 4 to 6, with the date as yyyy-MM-dd in front.
      Me.DataTypes.AddDataType("timestamp", DbExcelType.DateTimeType, DbType.DateTime, "{0}({3})", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
      Me.DataTypes.AddDataType("timestamp(1)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp(2)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp(3)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp(4)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("timestamp(5)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("timestamp(6)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")

      Me.DataTypes.AddDataType("timestamp without time zone", DbExcelType.DateTimeType, DbType.DateTime, "{0}({3})", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
      Me.DataTypes.AddDataType("timestamp without time zone(1)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp without time zone(2)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp without time zone(3)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
      Me.DataTypes.AddDataType("timestamp without time zone(4)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("timestamp without time zone(5)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")
      Me.DataTypes.AddDataType("timestamp without time zone(6)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff")

      ' Only the with-time-zone timestamps map to DateTimeOffset; their literals carry the offset
      ' through zzz.
      Me.DataTypes.AddDataType("timestamp with time zone", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}({3})", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(1)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(2)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(3)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(4)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(5)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")
      Me.DataTypes.AddDataType("timestamp with time zone(6)", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", True, "'{0}'", "yyyy-MM-dd HH:mm:ss.ffffff zzz")


      ' variable-length character varies: http://www.postgresql.org/docs/9.4/static/datatype-character.html
      Me.DataTypes.AddDataType("varchar", DbExcelType.StringType, DbType.String, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing) ' same as: character varying
      Me.DataTypes.AddDataType("character varying", DbExcelType.StringType, DbType.String, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing) ' same as: varchar
      Me.DataTypes.AddDataType("char", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing) ' same as: character
      Me.DataTypes.AddDataType("character", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "'{0}'", Nothing) ' same as: char
      ' A text value longer than 32767 characters is selected as the literal '<...>' instead of
      ' its contents; shorter values come back unchanged under the same column name.
      Me.DataTypes.AddDataType("text", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN '<...>' ELSE ""{0}"" END AS ""{0}""", False, "'{0}'", Nothing)

      Me.DataTypes.AddDataType("unknown", DbExcelType.VariantType, DbType.Object, "{0}", Me.ColumnNameFormat, True, "{0}", Nothing)

      ' refcursor has no SELECT expression or literal pattern, so it has no column or value
      ' formatting.
      Me.DataTypes.AddDataType("refcursor", DbExcelType.StringType, DbType.String, "{0}", Nothing, False, Nothing, Nothing)
      Me.DataTypes.AddDataType("enum", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)

      ' UUID maps to Guid but is selected as VARCHAR, so values are read back as text and written
      ' as quoted literals.
      Me.DataTypes.AddDataType("UUID", DbExcelType.GuidType, DbType.Guid, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", False, "'{0}'", Nothing)

      Me.DataTypes.AddDataType("interval", DbExcelType.StringType, DbType.String, "{0}", Me.ColumnNameFormat, True, "'{0}'", Nothing)

      ' network address:  http://www.postgresql.org/docs/9.4/static/datatype-net-types.html
      Me.DataTypes.AddDataType("cidr", DbExcelType.StringType, DbType.String, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", False, "'{0}'", Nothing)
      Me.DataTypes.AddDataType("inet", DbExcelType.StringType, DbType.String, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", False, "'{0}'", Nothing)
      Me.DataTypes.AddDataType("macaddr", DbExcelType.StringType, DbType.String, "{0}", "CAST(""{0}"" AS VARCHAR) AS ""{0}""", False, "'{0}'", Nothing)

      ' binary type:  http://www.postgresql.org/docs/9.4/static/datatype-binary.html
      Me.DataTypes.AddDataType("blob", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing)
      Me.DataTypes.AddDataType("bytea", DbExcelType.NotSupported, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
      Me.DataTypes.AddDataType("binary varying", DbExcelType.ImageType, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)
      Me.DataTypes.AddDataType("varbinary", DbExcelType.ImageType, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing)

   End Sub

#End Region

End Class
