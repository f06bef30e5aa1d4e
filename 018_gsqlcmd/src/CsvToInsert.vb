' Turns a parsed CSV file into SQL text: MakeCreate infers column types and a single primary key
' to emit a CREATE TABLE statement, and MakeInserts emits insert, update, delete or merge
' statements, or routine and code calls, for every data row. Both build CsvData, clean it, and
' write the result with CommandLine.WriteAllText. Type inference runs GetFields, which calls
' GetField per column and GetDbType to map a .NET type to a server-specific SQL type. Statement
' generation resolves the target through a connection string, picks a query builder by object kind
' and feeds it rows from index 1, since row 0 holds headers.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")>
Public NotInheritable Class CsvToInsert

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Swaps Console.OutputEncoding only when the requested encoding differs by code page, and
    ''' restores the previous encoding in Finally even if the write throws.
    ''' </summary>
    Private Shared Sub ConsoleWrite(text As String, outputEncoding As Encoding)
        If outputEncoding Is Nothing OrElse
            Console.OutputEncoding.CodePage = outputEncoding.CodePage Then

            Console.Write(text)

        Else
            Dim currConsoleEncoding As Encoding = Console.OutputEncoding
            Console.OutputEncoding = outputEncoding
            Try
                Console.Write(text)

            Finally
                Console.OutputEncoding = currConsoleEncoding

            End Try

        End If

    End Sub

#Region " CreateTable "

    ''' <summary>
    ''' Matches on the type's full name, so only DateTime, Int32 and Double get date or numeric
    ''' types; any other type becomes a 255-character string type, and a server type not listed
    ''' keeps the varchar(255) default.
    ''' </summary>
    Friend Shared Function GetDbType(server As DbServer, t As Type) As String
        Dim dt As String = "varchar(255)"
        Select Case server.ServerType
            Case DbServerType.SqlServer, DbServerType.SqlServerCE
                Select Case t.ToString()
                    Case "System.DateTime" : dt = "datetime"
                    Case "System.Int32" : dt = "int"
                    Case "System.Double" : dt = "float"
                    Case Else : dt = "nvarchar(255)"
                End Select

            Case DbServerType.MySql
                Select Case t.ToString()
                    Case "System.DateTime" : dt = "datetime"
                    Case "System.Int32" : dt = "int"
                    Case "System.Double" : dt = "float"
                    Case Else : dt = "varchar(255)"
                End Select

            Case DbServerType.Oracle
                Select Case t.ToString()
                    Case "System.DateTime" : dt = "TIMESTAMP(0)"
                    Case "System.Int32" : dt = "NUMBER"
                    Case "System.Double" : dt = "BINARY_FLOAT"
                    Case Else : dt = "VARCHAR2(255)"
                End Select

            Case DbServerType.DB2
                Select Case t.ToString()
                    Case "System.DateTime" : dt = "TIMESTAMP(0)"
                    Case "System.Int32" : dt = "INTEGER"
                    Case "System.Double" : dt = "DOUBLE"
                    Case Else : dt = "VARCHAR(255)"
                End Select

            Case DbServerType.NuoDB
                Select Case t.ToString()
                    Case "System.DateTime" : dt = "timestamp"
                    Case "System.Int32" : dt = "int"
                    Case "System.Double" : dt = "double"
                    Case Else : dt = "varchar(255)"
                End Select
        End Select
        Return dt

    End Function

    ''' <summary>
    ''' Scans one column's data rows (index 1 upward) to set SystemType, IsPrimaryKey and
    ''' IsIdentity. The type comes from the first non-null value; the column stays a key candidate
    ''' only if it has no null and no repeated value, judged by HashSet equality. A column with no
    ''' data rows keeps String and remains a key candidate.
    ''' </summary>
    Friend Shared Sub GetField(csv As CsvData, server As DbServer, field As DbCreateTableFieldInfo, column As Integer)
        Dim fieldData As New HashSet(Of Object)
        Dim fieldPk As Boolean = True
        Dim fieldFirst As Boolean = True
        Dim fieldIsDouble As Boolean = False
        Dim fieldOK As Boolean = True

        field.SystemType = GetType(String)

        For i As Integer = 1 To csv.Data.GetLength(1) - 1
            Dim value As Object = csv.Data(column, i)

            If value Is Nothing Then
                fieldPk = False

            Else
                If fieldFirst Then
                    fieldFirst = False
                    field.SystemType = value.GetType()
                    If TypeOf value Is Double Then
                        fieldIsDouble = True
                    End If
                End If

                ' For a column whose first value is Double, fieldOK stays True only while every
                ' non-null value is a Double equal to its Long conversion; OrElse keeps CLng from
                ' running on non-Double values. E.g. 1.0, 2.0, 3.0 keep it True, while 2.5
                ' converts to 2 and clears it.
                If fieldIsDouble Then
                    If fieldOK AndAlso
                        (Not (TypeOf value Is Double) OrElse CLng(value) <> CDbl(value)) Then

                        fieldOK = False

                    End If
                End If

                If fieldPk Then
                    If fieldData.Contains(value) Then
                        fieldPk = False
                    Else
                        fieldData.Add(value)
                    End If
                End If

            End If

        Next

        If fieldPk Then field.IsPrimaryKey = True

        ' Whole-number Double columns are narrowed to Integer and become identity only if they
        ' also qualified as key; a column whose first value was not Double is never narrowed.
        If field.SystemType Is GetType(Double) Then
            If fieldOK Then
                field.SystemType = GetType(Integer)
                If field.IsPrimaryKey Then field.IsIdentity = True
            End If
        End If

        field.DataType = GetDbType(server, field.SystemType)

    End Sub

    ''' <summary>
    ''' Builds one field per non-skipped name in FieldNames order, then rewrites the key flags so
    ''' exactly one primary key remains, except when no field is produced, in which case the list is
    ''' left empty.
    ''' </summary>
    Friend Shared Sub GetFields(csv As CsvData, server As DbServer, fields As List(Of DbCreateTableFieldInfo))
        Dim i As Integer
        For i = 0 To csv.FieldNames.Count - 1
            Dim fldName As String = csv.FieldNames(i)
            If Not csv.FieldSkipped(fldName) Then
                Dim field As New DbCreateTableFieldInfo
                field.FieldName = fldName

                GetField(csv, server, field, csv.FieldColumns(fldName))
                fields.Add(field)
            End If
        Next

        If fields.Count = 0 Then Exit Sub

        Dim pkn As Integer = 0
        Dim idn As Integer = 0

        For i = 0 To fields.Count - 1
            With fields(i)
                ' _RowNum is cleared before counting, so it can neither be chosen as key nor
                ' counted as identity below.
                If String.Equals(.FieldName, "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                    .IsPrimaryKey = False
                    .IsIdentity = False
                End If

                If .IsPrimaryKey Then pkn += 1
                If .IsIdentity Then idn += 1
            End With
        Next

        ' With no key candidate, a synthetic ID integer identity key is put first; e.g. a file
        ' whose columns all contain repeats gets ID followed by its own columns.
        If pkn = 0 Then
            Dim idField As New DbCreateTableFieldInfo
            idField.FieldName = "ID"
            idField.SystemType = GetType(Integer)
            idField.DataType = GetDbType(server, idField.SystemType)
            idField.IsPrimaryKey = True
            idField.IsIdentity = True
            fields.Insert(0, idField)

        ElseIf pkn > 1 Then
            ' Identity is only set on key fields, so with exactly one identity that field alone
            ' keeps the key.
            If idn = 1 Then
                For i = 0 To fields.Count - 1
                    With fields(i)
                        If .IsPrimaryKey AndAlso Not .IsIdentity Then .IsPrimaryKey = False
                    End With
                Next

            ElseIf idn = 0 Then
                ' Without any identity, the first key candidate in field order keeps the key and
                ' later ones lose it.
                Dim at_pk As Boolean = False
                For i = 0 To fields.Count - 1
                    With fields(i)
                        If .IsPrimaryKey AndAlso Not at_pk Then
                            at_pk = True
                        ElseIf .IsPrimaryKey Then
                            .IsPrimaryKey = False
                        End If
                    End With
                Next

            Else
                ' With several identities, the first key that is also identity keeps both flags
                ' and every later key loses both.
                Dim at_id As Boolean = False
                For i = 0 To fields.Count - 1
                    With fields(i)
                        If .IsPrimaryKey AndAlso .IsIdentity AndAlso Not at_id Then
                            at_id = True
                        ElseIf .IsPrimaryKey Then
                            .IsPrimaryKey = False
                            .IsIdentity = False
                        End If
                    End With
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads and cleans the CSV, infers the fields, splits tableName into schema and object name,
    ''' and writes the server's CREATE TABLE text to outFileName.
    ''' </summary>
    Friend Shared Sub MakeCreate(srcFileName As String, outFileName As String, fmtFileName As String, tableName As String, server As DbServer, inputSeparator As String, inputEncoding As Encoding, outputEncoding As Encoding)
        If server Is Nothing Then Throw New ArgumentNullException("server")
        If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")

        Dim csv As New CsvData(srcFileName, fmtFileName, inputEncoding, inputSeparator)
        csv.CleanData()

        Dim fields As New List(Of DbCreateTableFieldInfo)
        GetFields(csv, server, fields)

        Dim schema As String = Nothing
        Dim objName As String = Nothing
        DbSqlHelper.ParseQueryObject(tableName, schema, objName)

        Dim query As String = server.GenerateCreateTableSql(schema, objName, False, True, fields, 0)

        CommandLine.WriteAllText(outFileName, query, outputEncoding)

    End Sub

#End Region

#Region " QueryBuilder "

    ''' <summary>
    ''' Merge rows go through InsertQuery like Insert; the difference lies in the merge builder
    ''' chosen for tables and views, while routines and SQL code force Insert.
    ''' </summary>
    Friend Enum CsvOperation
        Insert
        Update
        Delete
        Merge
    End Enum

    Friend Shared Sub MakeInserts(connectionString As String, srcFileName As String,
                                  outFileName As String, fmtFileName As String, table As String,
                                  operation As CsvOperation, insertIdentity As Boolean, insertNulls As Boolean,
                                  singleLineSQL As Boolean, groupSize As Integer,
                                  inputSeparator As String, inputEncoding As Encoding, outputEncoding As Encoding,
                                  formatter As OutputFormatter)

        If connectionString Is Nothing Then Throw New ArgumentNullException("connectionString")
        If srcFileName Is Nothing Then Throw New ArgumentNullException("srcFileName")
        If String.IsNullOrEmpty(table) Then Throw New ArgumentNullException(My.Resources.TableRequired)

        Dim csv As New CsvData(srcFileName, fmtFileName, inputEncoding, inputSeparator)
        csv.CleanData()

        ' GetLength(1) counts rows including the header, so more than 500 rows is refused with an
        ' ArgumentException unless a registered code is present and its product value is 152 or
        ' 153.
        If csv.Data.GetLength(1) > 500 AndAlso Not DbRegRegistry.IsCodeOK Then
            csv.Data = New Object(csv.Data.GetLength(0) - 1, 500) {}
            Throw New ArgumentException(My.Resources.EnterpriseEditionRequired)

        ElseIf csv.Data.GetLength(1) > 500 AndAlso DbRegRegistry.IsCodeOK Then
            Select Case New PCode(DbRegRegistry.ProductCode).Product
                Case 152, 153 'OK
                Case Else
                    csv.Data = New Object(csv.Data.GetLength(0) - 1, 500) {}
                    Throw New ArgumentException(My.Resources.EnterpriseEditionRequired)
            End Select

        End If

        Dim pv As DbProvider = Nothing
        ' The provider comes back through pv, and its ProviderName configures the connection used
        ' both for metadata loading and by the builders.
        SqlExec.ParseConnectionString(connectionString, pv)

        Dim objectConn As New DbObjectConnection
        objectConn.SetConnectionString(pv.ProviderName, connectionString)

        Dim objectInfo As New DbObjectInfo
        Dim fieldList As New List(Of DbFieldInfo)
        Dim paramList As New List(Of DbParameterInfo)

        ' A table argument naming an existing file is treated as SQL code, read with inputEncoding
        ' when one is given; otherwise it names a database object whose metadata is loaded, and
        ' any failed load throws with the last status message.
        If File.Exists(table) Then
            objectInfo.ObjectType.TypeName = "CODE"
            If inputEncoding Is Nothing Then
                objectInfo.ObjectCode = File.ReadAllText(table)
            Else
                objectInfo.ObjectCode = File.ReadAllText(table, inputEncoding)
            End If

        Else
            objectInfo.SetQueryObject(table)

            Dim loader As DatabaseLoader = CType(DataLoader.GetDataLoader(objectConn, New DbObjectFactoryDefault, Nothing), DatabaseLoader)
            If Not loader.LoadObjectInfo(Nothing, objectInfo.ObjectSchema, objectInfo.ObjectName, objectInfo) Then
                Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
            End If

            If objectInfo.ObjectType.TypeName Is Nothing Then
                Throw New ArgumentException([String].Format(Globalization.CultureInfo.InvariantCulture, My.Resources.DatabaseObjectNotExists, table))
            End If

            If objectInfo.ObjectType.IsDbTableOrView Then
                If Not loader.LoadFields(objectInfo.ObjectSchema, objectInfo.ObjectName, Nothing, objectInfo.ObjectType, fieldList) Then
                    Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
                End If

                ' Each loaded field, like each routine parameter below, is tied to objectConn
                ' before being handed to a builder.
                For Each field As DbFieldInfo In fieldList
                    field.Connection = objectConn
                Next

            ElseIf objectInfo.ObjectType.IsDbRoutine Then
                If Not loader.LoadParameters(objectInfo.ObjectSchema, objectInfo.ObjectName, paramList) Then
                    Throw New InvalidOperationException(DbLastExecuteStatus.LastMessage)
                End If

                For Each param As DbParameterInfo In paramList
                    param.Connection = objectConn
                Next

            Else
                Throw New ArgumentException([String].Format(Globalization.CultureInfo.InvariantCulture, My.Resources.UnsupportedDatabaseObject, objectInfo.ObjectType))
            End If

        End If

        Dim dbs As DbServer = objectConn.Provider.Server
        Dim queryBuilder As IDbQueryBuilder

        ' Tables and views use the merge builder, which also receives the row count including the
        ' header, or the table builder for other operations; routines and code switch operation to
        ' Insert and are wrapped by DbQueryBuilderProcedures. Any other object kind returns
        ' without writing output.
        If objectInfo.ObjectType.IsDbTableOrView Then
            If operation = CsvOperation.Merge Then
                queryBuilder = New DbQueryBuilderTableMerge(dbs, table, fieldList, csv.FieldColumns, formatter.CommandValues, False, singleLineSQL, csv.Data.GetLength(1), insertIdentity)

            Else
                queryBuilder = New DbQueryBuilderTable(dbs, table, fieldList, csv.FieldColumns, Nothing, formatter.CommandValues, insertIdentity)
                CType(queryBuilder, DbQueryBuilderTable).InsertNulls = insertNulls

            End If

        ElseIf objectInfo.ObjectType.IsDbRoutine Then
            operation = CsvOperation.Insert

            Dim qbt As IDbQueryBuilderTableProcedure = New DbQueryBuilderTableProcedure(dbs, objectConn.Provider.ExecuteFormat(objectInfo.ObjectType.TypeName), dbs.GetQueryObject(objectInfo.ObjectSchema, objectInfo.ObjectName), objectInfo.ObjectType.TypeName, paramList, csv.FieldColumns, formatter.CommandValues)
            queryBuilder = New DbQueryBuilderProcedures(dbs, qbt, Nothing, Nothing)

        ElseIf objectInfo.ObjectType.IsDbCode Then
            operation = CsvOperation.Insert

            Dim qbt As IDbQueryBuilderTableProcedure = New DbQueryBuilderTableSqlCode(dbs, objectInfo.ObjectCode, csv.FieldColumns, formatter.CommandValues)
            queryBuilder = New DbQueryBuilderProcedures(dbs, qbt, Nothing, Nothing)

        Else
            Exit Sub

        End If

        ' Set before any row is passed; rows here are the second index of Data.
        queryBuilder.InverseArray = True

        ' A groupSize of zero or less leaves the builder's own GroupSize unchanged.
        If groupSize > 0 Then
            queryBuilder.GroupSize = groupSize
        End If

        ' Each loop starts at 1 to skip the header row, and the output text is taken once from
        ' Query() after all rows are passed.
        Select Case operation
            Case CsvOperation.Update
                For i As Integer = 1 To csv.Data.GetLength(1) - 1
                    queryBuilder.UpdateQuery(csv.Data, i)
                Next

            Case CsvOperation.Delete
                For i As Integer = 1 To csv.Data.GetLength(1) - 1
                    queryBuilder.DeleteQuery(csv.Data, i)
                Next

            Case Else
                For i As Integer = 1 To csv.Data.GetLength(1) - 1
                    queryBuilder.InsertQuery(csv.Data, i)
                Next
        End Select

        CommandLine.WriteAllText(outFileName, queryBuilder.Query(), outputEncoding)

    End Sub

#End Region

End Class
