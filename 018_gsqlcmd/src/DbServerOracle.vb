Imports System.Text
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Data.SqlTypes

''' <summary>
''' Oracle settings sit in inherited DbServer members, so the constructor and RegisterDataTypes
''' mostly assign to the base class.
''' </summary>
Public Class DbServerOracle
	Inherits DbServer

	'create sequence sequence_name start with 1;
	Public Overrides Function GenerateCreateTableSql(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean,
	                                                 fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Integer) As String
		' Builds a SQL*Plus script in this order: an optional DROP TABLE, then CREATE TABLE, then
		' an optional sequence, then a trigger, each followed by a prompt line. Example: schema
		' HR, table T, and key identity column ID of type NUMBER(10) give "ID" NUMBER(10) NOT
		' NULL, then CONSTRAINT "PK_T" PRIMARY KEY ("ID"), then sequence "HR"."SQ_T_ID" and
		' trigger "HR"."TBIUR_T_ID". A Nothing field list throws before any text is built.
		If fields Is Nothing Then
			Throw New ArgumentNullException("fields")
		End If
		Dim codeBuilder As New StringBuilder()
		Dim primaryKeyBuilder As New StringBuilder()
		' Holds the last identity or row-guid column seen in the loop; the sequence and trigger
		' names and the trigger body are all built from it.
		Dim fieldNameIdentity As String = String.Empty
		' When the table is not new, the script drops it first so the CREATE TABLE that follows
		' does not fail on an existing object.
		If Not isNewTable Then
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "DROP TABLE ""{0}"".""{1}"";", schema, name))
			codeBuilder.AppendLine()
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "prompt Table {0}.{1} has been dropped", schema, name))
			codeBuilder.AppendLine()
		End If
		codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE TABLE ""{0}"".""{1}"" (", schema, name))
		Dim hasIdentity As Boolean = False
		Dim hasRowGuid As Boolean = False
		For Each fi As IDbCreateTableFieldInfo In fields
			' A field with a null or empty name is skipped completely, so it appears neither in
			' the column list nor in the key.
			If Not String.IsNullOrEmpty(fi.FieldName) Then
				' The branch order means a column flagged both identity and row-guid counts only
				' as identity; identity, row-guid and key columns all get NOT NULL.
				If fi.IsIdentity Then
					hasIdentity = True
					fieldNameIdentity = fi.FieldName
					codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fi.FieldName, fi.DataType))
				ElseIf fi.IsRowGuidCol Then
					hasRowGuid = True
					fieldNameIdentity = fi.FieldName
					codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fi.FieldName, fi.DataType))
				ElseIf fi.IsPrimaryKey Then
					codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", fi.FieldName, fi.DataType))
				Else
					codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    ""{0}"" {1},", fi.FieldName, fi.DataType))
				End If
				' This is a separate test from the chain above, so an identity or row-guid column
				' can also join the key list, which grows like "A", "B".
				If fi.IsPrimaryKey Then
					If primaryKeyBuilder.Length > 0 Then
						primaryKeyBuilder.Append(", ")
					End If
					primaryKeyBuilder.Append(String.Format(CultureInfo.InvariantCulture, """{0}""", fi.FieldName))
				End If
			End If
		Next
		' Every column line ends with a comma, so the constraint line closes the list; its name
		' uses only the table, for example PK_T.
		If primaryKeyBuilder.Length > 0 Then
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, " CONSTRAINT ""PK_{0}"" PRIMARY KEY ({1})", name, primaryKeyBuilder.ToString()))
		Else
			' Without key columns there is no constraint, so the comma after the last column goes.
			RemoveLastColumnComma(codeBuilder)
		End If
		codeBuilder.AppendLine(");")
		codeBuilder.AppendLine()
		codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "prompt Table {0}.{1} has been created", schema, name))
		' A sequence is made only for identity, never for row-guid. It starts at the caller's
		' seed, for example START WITH 1.
		If hasIdentity Then
			' The old sequence is dropped only when the table is being replaced, matching the DROP
			' TABLE at the top.
			If Not isNewTable Then
				codeBuilder.AppendLine()
				codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "DROP SEQUENCE ""{0}"".""SQ_{1}_{2}"";", schema, name, fieldNameIdentity))
				codeBuilder.AppendLine()
				codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "prompt Sequence {0}.SQ_{1}_{2} has been dropped", schema, name, fieldNameIdentity))
			End If
			codeBuilder.AppendLine()
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE SEQUENCE ""{0}"".""SQ_{1}_{2}"" START WITH {3};", schema, name, fieldNameIdentity, seed))
			codeBuilder.AppendLine()
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "prompt Sequence {0}.SQ_{1}_{2} has been created", schema, name, fieldNameIdentity))
		End If
		' One trigger serves both cases. It fills the column only when an insert leaves it NULL,
		' so values the caller supplies are kept.
		If hasIdentity OrElse hasRowGuid Then
			codeBuilder.AppendLine()
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "CREATE OR REPLACE TRIGGER ""{0}"".""TBIUR_{1}_{2}""", schema, name, fieldNameIdentity))
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "BEFORE INSERT ON ""{0}"".""{1}""", schema, name))
			codeBuilder.AppendLine("FOR EACH ROW")
			codeBuilder.AppendLine("BEGIN")
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "  IF :new.""{0}"" IS NULL THEN", fieldNameIdentity))
			If hasIdentity Then
				' Identity draws the next sequence value through the dual table; the sequence name
				' here is written without the schema prefix.
				codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    SELECT ""SQ_{0}_{1}"".NEXTVAL INTO :new.""{1}"" FROM dual;", name, fieldNameIdentity))
			Else
				' For a row-guid column the value comes from SYS_GUID instead of a sequence.
				codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "    SELECT SYS_GUID() INTO :new.""{0}"" FROM dual;", fieldNameIdentity))
			End If
			codeBuilder.AppendLine("  END IF;")
			codeBuilder.AppendLine("END;")
			' The slash line makes SQL*Plus run the PL/SQL block, because the semicolons inside
			' the trigger body do not end the statement.
			codeBuilder.AppendLine("/")
			codeBuilder.AppendLine()
			codeBuilder.AppendLine(String.Format(CultureInfo.InvariantCulture, "prompt Trigger {0}.TBIUR_{1}_{2} has been created", schema, name, fieldNameIdentity))
			codeBuilder.AppendLine()
		End If
		Return codeBuilder.ToString()
	End Function

	''' <summary>
	''' Only code in the same assembly can create this object. The base constructor receives
	''' DbServerType.Oracle, and then every capability flag and format is assigned here.
	''' </summary>
	Friend Sub New()
		MyBase.New(DbServerType.Oracle)

		Name = "Oracle Database"
		_Queries = New DbServerQueriesOracle
		' Connection strings default to the Oracle OLE DB provider, which fits the OleDb import.
		DefaultProvider = "Provider=ORAOLEDB"
		PortDelimiter = ":"

		IsServerSupported = True
		' A server name is always needed, because an empty server is not accepted.
		IsServerEmptySupported = False

		' Oracle connections here name no database or file, so those inputs are switched off.
		IsDatabaseSupported = False
		IsDatabaseDiscoverable = False
		IsFileNameSupported = False

		IsIntegratedSecuritySupported = True
		IsIntegratedSecurityByDefault = False
		IsUserNameSupported = True
		IsPasswordSupported = True
		IsPasswordRequired = True

		IsServerNameCaseSensitive = False

		IsSqlDB = True
		IsStoredProcedureSupported = True

		' Objects must be qualified by schema, which matches the schema-qualified names written by
		' GenerateCreateTableSql.
		IsSchemaRequired = True
		IsSchemaSupported = True

		' Unquoted Oracle names are stored in uppercase, so object and column names are treated as
		' uppercase.
		IsDatabaseObjectInUppercase = True
		IsDatabaseObjectInLowercase = False
		IsColumnNameInUppercase = True
		IsColumnNameInLowercase = False

		IsHandlers2Supported = True
		' Procedure and function arguments are read from Oracle's data dictionary view of
		' arguments.
		InformationSchemaObjectParameters = "SYS.ALL_ARGUMENTS"

		FileNameFilter = FileNameFilter
		ObjectNameFormat = """{0}"""
		' This produces PL/SQL named notation, for example p_id => :p_id when combined with the
		' bind format below.
		ParameterNameFormat = "{0} => "
		CodeParameterFormat = ":{0}"
		' Matches a colon-prefixed word such as :id only when a space, parenthesis, comma or
		' operator precedes it and another delimiter or line end follows. A parameter at the very
		' start or end of the text has no neighbour character, so it is not matched.
		SqlParameterPattern = "[ (,>+-/*<=](:\w+)[ ),+-/*;\r\n]"

		' Procedures run inside an anonymous BEGIN/END block, and the trailing slash lets SQL*Plus
		' execute that block.
		ExecuteProcedureFormat = "BEGIN {0} ({1}); END;" & ControlChars.NewLine & "/" & ControlChars.NewLine
		' Doubled braces are how String.Format writes literal braces, so the result reads {CALL
		' name (args)}; once it is formatted.
		ExecuteFormats.Add("PROCEDURE", "{{CALL {0} ({1})}};" & ControlChars.NewLine)
		ExecuteFormats.Add("FUNCTION", "SELECT {0} ({1}) FROM DUAL;" & ControlChars.NewLine)
		ExecuteFormats.Add("PROCEDURE_NET", ExecuteProcedureFormat)
		ExecuteFormats.Add("FUNCTION_NET", ExecuteFormats("FUNCTION"))
		ScriptBatchTerminator = ";"
		ScriptPrintCommand = "prompt"
		PrintTotalFormat = "prompt Processed {0} total records" & ControlChars.NewLine & ControlChars.NewLine

		' Builds one synthetic argument row whose columns match the dictionary view named above.
		' Position {2} is left unquoted because it is numeric, and 0 + NULL gives a numeric NULL
		' instead of an untyped one.
		InformationSchemaObjectParameterFormatString = " '{0}' AS OWNER, '{1}' AS OBJECT_NAME, {2} AS POSITION, 'IN' AS IN_OUT, '{3}' AS ARGUMENT_NAME, '{4}' AS DATA_TYPE, 0 + NULL AS CHAR_LENGTH, 0 + NULL AS DATA_PRECISION, 0 + NULL AS RADIX"

		RegisterDataTypes()
		RegisterVariantDataType()
	End Sub

	''' <summary>
	''' Registers every Oracle type name with its spreadsheet type, its DbType, its definition
	''' format, its select expression and its literal format. Each precision variant is listed
	''' separately, so a lookup by type name such as TIMESTAMP(6) finds its own entry.
	''' </summary>
	Protected Sub RegisterDataTypes()
		' The session formats match the .NET formats used for literals below: yyyy-MM-dd HH:mm:ss
		' matches YYYY-MM-DD HH24:MI:SS, and zzz, as in +03:00, matches TZH:TZM. A quoted DATE
		' string therefore converts implicitly.
		QueryPreamble = "ALTER SESSION SET NLS_DATE_FORMAT='YYYY-MM-DD HH24:MI:SS';" & ControlChars.NewLine &
			"ALTER SESSION SET NLS_TIMESTAMP_FORMAT='YYYY-MM-DD HH24:MI:SSXFF';" & ControlChars.NewLine &
			"ALTER SESSION SET NLS_TIMESTAMP_TZ_FORMAT='YYYY-MM-DD HH24:MI:SSXFF TZH:TZM';" & ControlChars.NewLine
		DataTypes.IsDataTypeInUppercase = True

		' This must be assigned before the AddDataType calls, because each call receives the value
		' it has at that moment.
		ColumnNameFormat = """{0}"""

		DataTypes.AddDataType("FLOAT", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", "G")
		DataTypes.AddDataType("BINARY_FLOAT", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", "G")
		DataTypes.AddDataType("BINARY_DOUBLE", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", "G")
		' NUMBER takes its parenthesized values from placeholders {2} and {3}, while the character
		' types below use {1}.
		DataTypes.AddDataType("NUMBER", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", ColumnNameFormat, True, "{0}", "G")
		' A DATE literal is a plain quoted string, which relies on the session NLS_DATE_FORMAT set
		' in the preamble.
		DataTypes.AddDataType("DATE", DbExcelType.DateType, DbType.Date, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("TIMESTAMP(0)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss")
		' Precisions 1 to 3 keep milliseconds, with three fraction digits in the .NET format.
		DataTypes.AddDataType("TIMESTAMP(1)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		DataTypes.AddDataType("TIMESTAMP(2)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		DataTypes.AddDataType("TIMESTAMP(3)", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		' From precision 4 up, the column is selected as text under its own quoted name rather
		' than as a native value. Literals then use seven fraction digits, which is all that
		' DateTime holds.
		DataTypes.AddDataType("TIMESTAMP(4)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(5)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(6)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(7)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(8)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(9)", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("TIMESTAMP(0) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss")
		DataTypes.AddDataType("TIMESTAMP(1) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		DataTypes.AddDataType("TIMESTAMP(2) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		DataTypes.AddDataType("TIMESTAMP(3) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
		DataTypes.AddDataType("TIMESTAMP(4) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(5) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(6) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(7) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(8) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		DataTypes.AddDataType("TIMESTAMP(9) WITH LOCAL TIME ZONE", DbExcelType.DateTimeType, DbType.DateTime2, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
		' Only the form without a precision is read directly. Every precision variant is cast to
		' text, and all forms keep the offset through zzz.
		DataTypes.AddDataType("TIMESTAMP WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", ColumnNameFormat, True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
		DataTypes.AddDataType("TIMESTAMP(0) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss zzz")
		DataTypes.AddDataType("TIMESTAMP(1) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
		DataTypes.AddDataType("TIMESTAMP(2) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
		DataTypes.AddDataType("TIMESTAMP(3) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fff zzz")
		DataTypes.AddDataType("TIMESTAMP(4) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		DataTypes.AddDataType("TIMESTAMP(5) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		DataTypes.AddDataType("TIMESTAMP(6) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		DataTypes.AddDataType("TIMESTAMP(7) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		DataTypes.AddDataType("TIMESTAMP(8) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		DataTypes.AddDataType("TIMESTAMP(9) WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", "CAST(""{0}"" AS VARCHAR2(255)) AS ""{0}""", True, "timestamp'{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
		' Character types quote values as '{0}' and take their length from placeholder {1}.
		DataTypes.AddDataType("NVARCHAR2", DbExcelType.StringType, DbType.String, "{0}({1})", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("VARCHAR2", DbExcelType.StringType, DbType.String, "{0}({1})", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("NCHAR", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("CHAR", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'")
		' Values longer than 32767 characters are replaced by the text <...> in the select, so
		' only shorter values come through. Written values are wrapped in TO_CLOB.
		DataTypes.AddDataType("CLOB", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN TO_CLOB('<...>') ELSE ""{0}"" END AS ""{0}""", False, "TO_CLOB('{0}')")
		DataTypes.AddDataType("NCLOB", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN LENGTH(""{0}"") > 32767 THEN TO_NCLOB('<...>')  ELSE ""{0}"" END AS ""{0}""", False, "TO_NCLOB('{0}')")
		' LONG is registered with only four arguments, so every setting after the definition
		' format falls back to AddDataType's defaults.
		DataTypes.AddDataType("LONG", DbExcelType.NotSupported, DbType.String, "{0}")
		' RAW travels as a hex string: RAWTOHEX when it is read and HEXTORAW when it is written,
		' so the two directions match.
		DataTypes.AddDataType("RAW", DbExcelType.StringType, DbType.String, "{0}({1})", "RAWTOHEX(""{0}"") AS ""{0}""", False, "HEXTORAW('{0}')")
		' A 16-byte RAW is the size of a GUID, so it maps to the GUID spreadsheet type while
		' keeping the same hex conversion.
		DataTypes.AddDataType("RAW(16)", DbExcelType.GuidType, DbType.String, "{0}({1})", "RAWTOHEX(""{0}"") AS ""{0}""", False, "HEXTORAW('{0}')")
		DataTypes.AddDataType("ROWID", DbExcelType.NotSupported, DbType.Object, "{0}", ColumnNameFormat, False, "'{0}'")
		DataTypes.AddDataType("UROWID", DbExcelType.NotSupported, DbType.Object, "{0}({1})", ColumnNameFormat, False, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(0) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(1) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(2) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(3) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(4) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(5) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(6) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(7) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(8) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		DataTypes.AddDataType("INTERVAL YEAR(9) TO MONTH", DbExcelType.StringType, DbType.Object, "{0}", ColumnNameFormat, True, "'{0}'")
		' Cursor results from procedures get their own spreadsheet type, separate from ordinary
		' column types.
		DataTypes.AddDataType("REF CURSOR", DbExcelType.RefCursor, DbType.Object, "{0}", ColumnNameFormat, False, "'{0}'")
		' BLOB maps to the image type and, like the rows after it, uses only the four-argument
		' registration.
		DataTypes.AddDataType("BLOB", DbExcelType.ImageType, DbType.Binary, "{0}")
		DataTypes.AddDataType("LONG RAW", DbExcelType.NotSupported, DbType.Binary, "{0}")
		DataTypes.AddDataType("BFILE", DbExcelType.NotSupported, DbType.Object, "{0}")
		DataTypes.AddDataType("INTERVAL DAY TO SECOND", DbExcelType.NotSupported, DbType.Object, "{0}")
	End Sub

End Class
