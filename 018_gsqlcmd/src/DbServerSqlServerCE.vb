' Describes Microsoft SQL Server Compact to the DbServer base, and builds its CREATE TABLE
' scripts. The constructor marks it as a single .sdf file with no server, database, schema or
' stored procedures, then registers its smaller list of types. Its scripts end statements with ";"
' and blank lines instead of GO, and print steps appear only as "-- print" comments. Unlike the
' server variant, GenerateCreateTableSql writes the caller's identity seed and adds no row GUID
' default.
Imports System.Text

Public Class DbServerSqlServerCE
    Inherits DbServer

    ''' <summary>
    ''' Table names are written without a schema, matching IsSchemaSupported being False below, so
    ''' schema and isNewSchema do not change the output.
    ''' </summary>
    Public Overrides Function GenerateCreateTableSql(ByVal schema As String, ByVal name As String, ByVal isNewSchema As Boolean, ByVal isNewTable As Boolean, ByVal fields As IEnumerable(Of IDbCreateTableFieldInfo), ByVal seed As Integer) As String
        If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
        Dim sql As New StringBuilder
        Dim pk As New StringBuilder

        If Not isNewTable Then
            sql.AppendFormat("DROP TABLE [{0}];", name).AppendLine()
            sql.AppendLine()
            sql.AppendFormat("-- print Table [{0}] has been dropped;", name).AppendLine()
            sql.AppendLine()
        End If
        sql.AppendFormat("CREATE TABLE [{0}](", name).AppendLine()
        For Each field In fields
            If String.IsNullOrEmpty(field.FieldName) Then Continue For
            If field.IsIdentity Then
                ' The seed becomes the identity start with step 1. For example, seed 100 gives
                ' IDENTITY(100,1). Formatting with the invariant culture keeps the number free of
                ' culture-specific characters.
                sql.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} IDENTITY({2},1) NOT NULL,", field.FieldName, field.DataType, seed))
            ElseIf field.IsRowGuidCol Then
                sql.AppendFormat("    [{0}] {1} ROWGUIDCOL NOT NULL,", field.FieldName, field.DataType).AppendLine()
            ElseIf field.IsPrimaryKey Then
                sql.AppendFormat("    [{0}] {1} NOT NULL,", field.FieldName, field.DataType).AppendLine()
            Else
                sql.AppendFormat("    [{0}] {1} NULL,", field.FieldName, field.DataType).AppendLine()
            End If
            If field.IsPrimaryKey Then
                If pk.Length > 0 Then pk.AppendLine(",")
                ' Key entries carry no ASC and are comma-separated only between entries.
                pk.AppendFormat("    [{0}]", field.FieldName)
            End If
        Next
        ' Every column line ends in a comma, so the key constraint must come last in the
        ' column list.
        ' Without key fields no constraint is written and the comma after the last column
        ' is dropped.
        If pk.Length > 0 Then
            ' The key constraint name holds the table name only, e.g. PK_Orders.
            sql.AppendFormat(" CONSTRAINT [PK_{0}] PRIMARY KEY", name).AppendLine()
            sql.AppendLine(" (")
            sql.AppendLine(pk.ToString)
            sql.AppendLine(" )")
        Else
            RemoveLastColumnComma(sql)
        End If
        sql.AppendLine(");")
        sql.AppendLine()
        sql.AppendFormat("-- print Table [{0}] has been created;", name).AppendLine()
        Return sql.ToString
    End Function


#Region " Initialization "

    ''' <summary>
    ''' Capabilities differ from the server variant: there is no server, database, user name or
    ''' integrated security, and a password is accepted but optional.
    ''' </summary>
    Friend Sub New()
        MyBase.New(DbServerType.SqlServerCE)
        Me.Name = "Microsoft SQL Server Compact"
        Me._Queries = New DbServerQueriesSqlServerCE
        Me.DefaultProvider = "System.Data.SqlServerCe.4.0"
        Me.PortDelimiter = ""
        Me.IsServerSupported = False
        Me.IsServerEmptySupported = True
        Me.IsDatabaseSupported = False
        Me.IsDatabaseDiscoverable = False
        Me.IsFileNameSupported = True
        Me.IsIntegratedSecuritySupported = False
        Me.IsIntegratedSecurityByDefault = False
        Me.IsUserNameSupported = False
        Me.IsPasswordSupported = True
        Me.IsPasswordRequired = False
        Me.IsServerNameCaseSensitive = True
        Me.IsSqlDB = True
        Me.IsStoredProcedureSupported = False
        Me.IsSchemaRequired = False
        Me.IsSchemaSupported = False
        Me.IsDatabaseObjectInUppercase = False
        Me.IsDatabaseObjectInLowercase = False
        Me.IsColumnNameInUppercase = False
        Me.IsColumnNameInLowercase = False
        Me.IsHandlers2Supported = False
        Me.InformationSchemaObjectParameters = Nothing

        Me.FileNameFilter = "Microsoft SQL Server Compact Databases (*.sdf)|*.sdf|All files (*.*)|*.*"
        Me.ObjectNameFormat = "[{0}]"
        ' Both are empty because stored procedures are not supported here.
        Me.ParameterNameFormat = ""
        Me.CodeParameterFormat = "@{0}"
        Me.SqlParameterPattern = "[ (,>+-/*<=](@\w+)[ ),+-/*;\r\n]"
        Me.ExecuteProcedureFormat = ""
        Me.ScriptBatchTerminator = ";"
        Me.ScriptPrintCommand = "-- print"
        ' Each generated row statement and each IDENTITY_INSERT switch ends with its own
        ' ";" batch terminator.
        Me.InsertRowFormat = "INSERT INTO {0} ({1}) VALUES ({2});" & vbCrLf
        ' Without TOP(1), the generated UPDATE and DELETE affect every row the WHERE clause
        ' matches.
        Me.UpdateRowFormat = "UPDATE {0} SET {1} WHERE {2};" & vbCrLf
        Me.DeleteRowFormat = "DELETE FROM {0} WHERE {1};" & vbCrLf
        Me.InsertIdentityOnFormat = "SET IDENTITY_INSERT {0} ON;" & vbCrLf
        Me.InsertIdentityOffFormat = "SET IDENTITY_INSERT {0} OFF;" & vbCrLf
        ' The total record count is emitted only as a comment line.
        Me.PrintTotalFormat = "-- print Processed {0} total records" & vbCrLf
        Me.InformationSchemaObjectParameterFormatString = "'{0}' AS SPECIFIC_SCHEMA, '{1}' AS SPECIFIC_NAME, {2} AS ORDINAL_POSITION, '{3}' AS PARAMETER_NAME, '{4}' AS DATA_TYPE"
        Me.IsCommandTimeoutSupported = False

        Me.RegisterDataTypes()
        Me.RegisterVariantDataType()
    End Sub

    ''' <summary>
    ''' Registers only the types listed here, with the same argument layout as the server variant.
    ''' money maps to DbType.Currency, and datetime literals use the dashed yyyy-MM-dd HH:mm:ss.fff
    ''' form.
    ''' </summary>
    Protected Sub RegisterDataTypes()
        DataTypes.IsDataTypeInLowercase = True
        Me.ColumnNameFormat = "[{0}]"
        DataTypes.AddDataType("int", DbExcelType.IntegerType, DbType.Int32, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("tinyint", DbExcelType.IntegerType, DbType.Byte, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("smallint", DbExcelType.IntegerType, DbType.Int16, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("bigint", DbExcelType.IntegerType, DbType.Int64, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("bit", DbExcelType.BooleanType, DbType.Boolean, "{0}", Me.ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("float", DbExcelType.DoubleType, DbType.Double, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("numeric", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", Me.ColumnNameFormat, True, "{0}", "G") ' float string type
        DataTypes.AddDataType("real", DbExcelType.DoubleType, DbType.Single, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("money", DbExcelType.DoubleType, DbType.Currency, "{0}", Me.ColumnNameFormat, True, "{0}", "G")
        DataTypes.AddDataType("datetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", Me.ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
        DataTypes.AddDataType("nvarchar", DbExcelType.StringType, DbType.String, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'string
        DataTypes.AddDataType("nchar", DbExcelType.StringType, DbType.StringFixedLength, "{0}({1})", Me.ColumnNameFormat, True, "N'{0}'", Nothing) 'fixed 
        DataTypes.AddDataType("ntext", DbExcelType.StringType, DbType.String, "{0}", "CASE WHEN DATALENGTH([{0}]) > 65534 THEN '<...>' ELSE [{0}] END AS [{0}]", False, "N'{0}'", Nothing) 'string
        ' GUIDs are read as NVARCHAR text, because nvarchar is the only variable-length character
        ' type registered here.
        DataTypes.AddDataType("uniqueidentifier", DbExcelType.GuidType, DbType.Guid, "{0}", "CAST([{0}] AS NVARCHAR(255)) AS [{0}]", False, "'{0}'", Nothing) 'guid > cast to string
        ' timestamp and rowversion are read as BIGINT numbers and have no literal form.
        DataTypes.AddDataType("timestamp", DbExcelType.NotSupported, DbType.Binary, "{0}", "CAST({0} AS BIGINT) AS [{0}]", False, Nothing, Nothing) 'timestamp > cast to number 
        DataTypes.AddDataType("rowversion", DbExcelType.NotSupported, DbType.Binary, "{0}", "CAST({0} AS BIGINT) AS [{0}]", False, Nothing, Nothing) 'raw
        DataTypes.AddDataType("binary", DbExcelType.NotSupported, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing) 'fixed raw
        DataTypes.AddDataType("varbinary", DbExcelType.ImageType, DbType.Binary, "{0}({1})", Nothing, False, Nothing, Nothing) 'raw(2000)
        DataTypes.AddDataType("image", DbExcelType.ImageType, DbType.Binary, "{0}", Nothing, False, Nothing, Nothing) 'raw(max) - odbc: BLOB; jdbc: LONGVARBINARY 
    End Sub

#End Region

End Class
