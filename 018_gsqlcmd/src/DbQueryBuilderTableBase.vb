' Builds SQL text that saves rows of a two-dimensional object array into one database table.
' InitializeFields turns field metadata into DbQueryFieldBinding records that say where each
' column's value comes from and whether it goes into INSERT, UPDATE SET or WHERE.
' GenerateSqlMergeTemplates reads those bindings once and produces merge-style INSERT and UPDATE
' format strings with placeholders, and BuildMergeQueries fills them for one row at a time.
' BuildInsertQuery, BuildUpdateQuery and BuildDeleteQuery format single-row statements from
' caller-supplied templates whose {0} is the table. Every value passes through
' server.DataTypes.ExcelValueToSqlValue, and the exact string "NULL" is the shared signal for a
' missing value.
Imports System.Globalization
Imports System.Text

Public Class DbQueryBuilderTableBase
    Inherits DbQueryBuilderBase

    Public Sub New(ByVal server As DbServer)
        MyBase.New(server)
    End Sub

    'One table
    Protected Friend Shared Sub InitializeFields(ByVal server As DbServer, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal fields As IList(Of DbQueryFieldBinding))
        ' Appends one binding per table field to fields, in field order, after any entries already
        ' there. values and loadedFieldColumns may be Nothing; a non-Nothing loadedFieldColumns
        ' switches on upsert rules for primary keys and the WHERE fallback at the end.
        If server Is Nothing Then Throw New ArgumentNullException("server")
        If tableFields Is Nothing Then Throw New ArgumentNullException("tableFields")
        If (fields Is Nothing) Then Throw New ArgumentNullException("fields")
        If (fieldColumns Is Nothing) Then Throw New ArgumentNullException("fieldColumns")

        'If loaded values are specified then this is Upsert request
        Dim isUpsert As Boolean = (loadedFieldColumns IsNot Nothing)
        ' These flags record whether any binding became an insert field or a WHERE field, for the
        ' fallback after the loop.
        Dim hasInsertFields As Boolean = False
        Dim hasWhereFields As Boolean = False

        For Each field As IDbQueryBuilderField In tableFields
            fields.Add(New DbQueryFieldBinding())
            ' The binding just added is always the last one, so Count - 1 addresses it even when
            ' fields already held earlier entries.
            With fields(fields.Count - 1)
                ' The column name is quoted or decorated through the server's format string, using
                ' invariant culture.
                .SqlName = String.Format(CultureInfo.InvariantCulture, server.ColumnNameFormat, field.Name)
                .DataTypeProperties = field.DataTypeProperties
                If server.ServerType = DbServerType.PostgreSQL Then
                    ' ValueFormat is later used with the column name as {0} and the SQL literal as
                    ' {1}, so a literal 5 for an integer column named id becomes "5::integer AS
                    ' id" in the row SELECT.
                    .ValueFormat = "{1}::" + .DataTypeProperties.DataType + " AS {0}"
                End If
                .IsPrimaryKey = field.IsPrimaryKey
                .IsIdentity = field.IsIdentity
                .IsNullable = field.IsNullable

                Dim col As Integer
                ' When the field has no loaded column, LoadedColumn keeps its default of 0, and
                ' later code treats values below 1 as not loaded.
                If (loadedFieldColumns IsNot Nothing AndAlso loadedFieldColumns.TryGetValue(field.Name, col)) Then .LoadedColumn = col

                'Initialize table column or common value
                .TableColumn = -1
                Dim val As Object = Nothing
                ' Source priority: a data column first, then a common value, and otherwise
                ' TableColumn stays -1 with the literal "NULL".
                If (fieldColumns.TryGetValue(field.Name, col)) Then
                    .TableColumn = col
                ElseIf (values IsNot Nothing AndAlso values.TryGetValue(field.Name, val)) Then
                    .CommonSQLValue = server.DataTypes.ExcelValueToSqlValue(val, .DataTypeProperties, .IsNullable)
                Else
                    ' rownum and rownum2 get the marker -2, which the per-row builders turn into
                    ' tableRow - 1; for example, row 3 yields 2. Any other field without a source
                    ' is marked skipped but still carries "NULL" as its common value.
                    If (String.Equals(field.Name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(field.Name, "rownum2", StringComparison.OrdinalIgnoreCase)) Then
                        .TableColumn = -2
                    Else
                        .IsSkipField = True
                    End If
                    .CommonSQLValue = "NULL"
                End If

                'Special fields which can't be saved must be skipped
                If (.DataTypeProperties IsNot Nothing AndAlso (.DataTypeProperties.ExcelType = DbExcelType.NotSupported OrElse .DataTypeProperties.ExcelType = DbExcelType.ImageType)) Then
                    ' Continue For leaves the insert, update and WHERE flags at their False
                    ' defaults, so unsupported or image columns never appear in any statement.
                    .IsSkipField = True
                    Continue For
                End If

                ' An identity column is inserted only when insertIdentity is set, is never
                ' updated, and always takes part in matching.
                If .IsIdentity Then
                    'Insert identity by demand
                    .IsInsertField = insertIdentity
                    .IsUpdateField = False
                    .IsWhereField = True
                ElseIf .IsPrimaryKey Then
                    'Any primary keys should be inserted (they must be not null)
                    .IsInsertField = True
                    ' Primary keys may be changed only in upsert mode. They are required unless
                    ' the key had no source, in which case a NULL key does not abandon the row.
                    .IsUpdateField = isUpsert
                    .IsWhereField = True
                    .IsRequired = Not .IsSkipField
                Else
                    'Non-primary field
                    .IsInsertField = Not field.IsComputed
                    .IsUpdateField = Not field.IsComputed
                End If
                ' DoNotSave clears the write flags set above but keeps any WHERE role.
                If field.DoNotSave Then
                    .IsInsertField = False
                    .IsUpdateField = False
                End If

                If (.IsInsertField) Then hasInsertFields = True
                If (.IsWhereField) Then hasWhereFields = True
            End With
        Next
        ' In upsert mode with no key or identity, every field loaded from a column above 0 becomes
        ' a WHERE field so existing rows can still be matched. This includes skipped fields,
        ' because only LoadedColumn is tested.
        If (hasInsertFields AndAlso Not hasWhereFields AndAlso loadedFieldColumns IsNot Nothing) Then
            'Use not-null fields from existing row in Upsert
            For Each field As DbQueryFieldBinding In fields
                If (field.LoadedColumn > 0) Then field.IsWhereField = True
            Next
        End If
    End Sub

    Protected Shared Sub GenerateSqlMergeTemplates(ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IList(Of DbQueryFieldBinding), ByVal isInsertedByRow As Boolean, ByVal isUpdatedByRow As Boolean, ByVal isUpdateGenerated As Boolean, ByRef insertCommandFormat As String, ByRef updateCommandFormat As String)
        ' Produces format strings with placeholders. For insert: {0} is the per-row SELECT of
        ' literals and, when isInsertedByRow is set, {1} is column names, {2} is s.-prefixed
        ' values, {3} is the ON condition and {4} is the column tested for IS NULL. These match
        ' the arguments BuildMergeQueries passes.
        If server Is Nothing Then Throw New ArgumentNullException("server")
        If (fields Is Nothing) Then Throw New ArgumentNullException("fields")

        Dim insertCmd As New StringBuilder()
        Dim updateCmd As New StringBuilder()
        Dim merge_whCmd As New StringBuilder()
        Dim update_setCmd As New StringBuilder()
        Dim update_whCmd As New StringBuilder()
        ' whColumn is the first WHERE column; after the LEFT OUTER JOIN, testing it for NULL on
        ' the target side selects source rows with no match.
        Dim whColumn As String = Nothing
        Dim insertFieldNames As New StringBuilder()
        Dim insertFieldValues As New StringBuilder()
        ' Set when a WHERE-only column must be projected for the join but not inserted, which
        ' forces an outer SELECT.
        Dim requireSubselect As Boolean = False
        For Each field As DbQueryFieldBinding In fields
            ' Skipped bindings contribute to no part of either template.
            If (field.IsSkipField) Then Continue For

            'INSERT INTO
            If (field.IsInsertField) Then
                If (insertFieldNames.Length > 0) Then insertFieldNames.Append(", ")
                insertFieldNames.Append(field.SqlName)
                If (insertFieldValues.Length > 0) Then insertFieldValues.Append(", ")
                insertFieldValues.AppendFormat("s.{0}", field.SqlName)
            End If

            'MERGE USING (especially important for insert by row)
            If (field.IsInsertField OrElse field.IsWhereField) Then
                If (merge_whCmd.Length > 0) Then merge_whCmd.Append(", ")
                merge_whCmd.AppendFormat("s.{0}", field.SqlName)
                ' For example, an identity column with insertIdentity off is a WHERE field but not
                ' an insert field, so the outer SELECT re-projects only the insert columns.
                If (Not field.IsInsertField) Then
                    'Add SELECT subselect for virtual primary keys
                    'We could also make "NOT NULL" field to an additional primary key
                    requireSubselect = True
                End If
            End If

            'WHERE
            If (field.IsWhereField) Then
                ' whColumn is taken from the first WHERE field only, before any " AND " is
                ' appended.
                If (update_whCmd.Length = 0) Then whColumn = field.SqlName
                If (update_whCmd.Length > 0) Then update_whCmd.Append(" AND ")
                update_whCmd.AppendFormat("t.{0} = s.{0}", field.SqlName)

            End If

            'UPDATE
            If Not isUpdatedByRow AndAlso (field.IsUpdateField) Then
                If (update_setCmd.Length > 0) Then update_setCmd.AppendLine() : update_setCmd.Append(", ")
                update_setCmd.AppendFormat("{0} = s.{0}", field.SqlName)
            End If
        Next

        ' With id as an insert and WHERE field, name as an insert field and no row or subselect
        ' options, the result reads "INSERT INTO T (id, name) SELECT s.id, s.name FROM ({0}) s
        ' LEFT OUTER JOIN T t ON t.id = s.id WHERE t.id IS NULL;".
        insertCmd.AppendFormat("INSERT INTO {0}", queryObject)
        insertCmd.Append(" (")
        If (isInsertedByRow) Then
            insertCmd.Append("{1}")
        Else
            insertCmd.Append(insertFieldNames.ToString())
        End If
        insertCmd.Append(")")
        If (requireSubselect) Then
            insertCmd.Append(" SELECT ")
            If (isInsertedByRow) Then
                insertCmd.Append("{2}")
            Else
                insertCmd.Append(insertFieldValues.ToString())
            End If
            insertCmd.Append(" FROM")
            insertCmd.Append(" (")
        End If
        insertCmd.Append(" SELECT ")
        insertCmd.Append(merge_whCmd.ToString())
        insertCmd.Append(" FROM")
        insertCmd.Append(" (")
        insertCmd.Append("{0}")
        ' The per-row SELECT in {0} has no FROM clause, so these servers get their one-row dummy
        ' table appended inside the parentheses.
        Select Case server.ServerType
            Case DbServerType.Oracle, DbServerType.NuoDB
                insertCmd.Append(" FROM DUAL")
            Case DbServerType.DB2
                insertCmd.Append(" FROM SYSIBM.SYSDUMMY1")
        End Select
        insertCmd.Append(") s")
        insertCmd.AppendFormat(" LEFT OUTER JOIN {0} t ON ", queryObject)
        ' By-row inserts take the ON condition and null-test column per row, unless an update
        ' template is also generated; in that case the static WHERE text is used.
        If (isInsertedByRow AndAlso Not isUpdateGenerated) Then
            insertCmd.Append("{3}")
        Else
            insertCmd.Append(update_whCmd.ToString())
        End If
        insertCmd.Append(" WHERE")
        If (isInsertedByRow AndAlso Not isUpdateGenerated) Then
            insertCmd.Append(" t.{4} IS NULL")
        Else
            insertCmd.AppendFormat(" t.{0} IS NULL", whColumn)
        End If
        ' This closes the outer SELECT opened when requireSubselect was set, giving it the alias
        ' s.
        If (requireSubselect) Then insertCmd.Append(") s")
        insertCmd.AppendLine(";")
        insertCommandFormat = insertCmd.ToString()

        ' When no update is generated, updateCommandFormat is not assigned and keeps the caller's
        ' value.
        If (isUpdateGenerated) Then
            ' The by-row form leaves {0} for the SET list and {1} for the WHERE condition, both
            ' filled by BuildMergeQueries.
            If (isUpdatedByRow) Then
                updateCmd.AppendFormat("UPDATE {0}", queryObject)
                updateCmd.Append(" SET")
                updateCmd.Append(" {0}")
                updateCmd.Append(" WHERE")
                updateCmd.AppendLine(" {1};")
            Else
                ' The set-based form updates target rows joined to the row SELECT placed in {0},
                ' and sets each update column from the source alias s.
                updateCmd.AppendFormat("UPDATE {0}", queryObject)
                updateCmd.AppendLine()
                updateCmd.AppendLine("SET")
                updateCmd.AppendLine(update_setCmd.ToString())
                updateCmd.AppendLine("FROM")
                updateCmd.AppendFormat("{0} t", queryObject)
                updateCmd.AppendLine()
                updateCmd.AppendLine("INNER JOIN (")
                updateCmd.AppendLine("{0}")
                updateCmd.AppendLine(") s ON")
                updateCmd.Append(update_whCmd.ToString())
                updateCmd.AppendLine(";")
            End If
            updateCommandFormat = updateCmd.ToString()
        End If
    End Sub

    Friend Shared Sub BuildMergeQueries(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal inverseArray As Boolean, ByVal server As DbServer, ByVal fields As IEnumerable(Of DbQueryFieldBinding), ByVal isInsertedByRow As Boolean, ByVal isUpdatedByRow As Boolean, ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, ByRef insertCommand As String, ByRef updateCommand As String)
        ' Builds the literal row SELECT and, when requested, a per-row insert and update for one
        ' row. The early exits inside the loop return before insertCommand and updateCommand are
        ' reset, so the caller's values are left as they were.
        Dim merge_whCmd As New StringBuilder()
        Dim update_setCmd As New StringBuilder()
        Dim update_whCmd As New StringBuilder()
        Dim insertFieldNames As New StringBuilder()
        Dim insertFieldValues As New StringBuilder()
        Dim merge_onCmd As New StringBuilder()
        Dim whColumn As String = Nothing
        Dim firstWhColumn As String = Nothing
        ' hasWhere becomes true only when a value read from a data column is not NULL; common
        ' values and rownum numbers never set it.
        Dim hasWhere As Boolean = False
        ' Set when a non-nullable identity WHERE field is NULL in this row, which suppresses the
        ' update command.
        Dim requireIdentityValue As Boolean = False

        Dim valObj As Object = Nothing
        Dim sqlValue As String = Nothing
        For Each field As DbQueryFieldBinding In fields
            With field
                If (.IsSkipField) Then Continue For

                'Get table column
                If (.TableColumn < 0) Then
                    ' The -2 marker from InitializeFields yields the row index minus one as the
                    ' value.
                    If (.TableColumn = -2) Then
                        'Generate autoincrement value here
                        sqlValue = server.DataTypes.ExcelValueToSqlValue(tableRow - 1, .DataTypeProperties, True)
                    Else
                        sqlValue = .CommonSQLValue
                    End If
                Else
                    ' inverseArray means the array is indexed column first, then row.
                    If (inverseArray) Then
                        valObj = tableData(.TableColumn, tableRow)
                    Else
                        valObj = tableData(tableRow, .TableColumn)
                    End If

                    'Check for long texts
                    If (DbSqlHelper.IsLongTextValue(valObj)) Then
                        'Merge should not insert long text fields
                        Continue For
                    End If
                    ' A missing value in a field flagged IsInsertGuid is replaced by a fresh GUID
                    ' before conversion.
                    If (valObj Is Nothing AndAlso .IsInsertGuid) Then valObj = Guid.NewGuid()

                    sqlValue = server.DataTypes.ExcelValueToSqlValue(valObj, .DataTypeProperties, .IsNullable)
                    If (Not String.Equals(sqlValue, "NULL", StringComparison.Ordinal)) Then hasWhere = True
                End If

                'Check required and available columns
                Dim isNull As Boolean = String.Equals(sqlValue, "NULL", StringComparison.Ordinal)
                ' A required field, meaning a primary key with a source, that is NULL abandons the
                ' whole row.
                If (.IsRequired AndAlso isNull) Then
                    'Return from sub
                    Exit Sub
                End If

                'INSERT
                If (.IsInsertField) Then
                    ' A NULL in a non-nullable column is left out of the insert column list rather
                    ' than written.
                    If (.IsNullable OrElse Not isNull) Then
                        If (insertFieldNames.Length > 0) Then insertFieldNames.Append(", ")
                        insertFieldNames.Append(.SqlName)
                        If (insertFieldValues.Length > 0) Then insertFieldValues.Append(", ")
                        insertFieldValues.AppendFormat("s.{0}", .SqlName)
                    End If
                End If
                ' The select list is built as "SELECT v1 AS c1, v2 AS c2"; for example, values
                ' converted to 5 and 'a' for id and name give "SELECT 5 AS id, 'a' AS name".
                If (.IsInsertField OrElse .IsWhereField) Then
                    If (merge_whCmd.Length = 0) Then
                        merge_whCmd.Append("SELECT ")
                    Else
                        merge_whCmd.Append(", ")
                    End If
                    If (field.ValueFormat Is Nothing) Then
                        merge_whCmd.AppendFormat(CultureInfo.InvariantCulture, "{1} AS {0}", .SqlName, sqlValue)
                    Else
                        merge_whCmd.AppendFormat(CultureInfo.InvariantCulture, field.ValueFormat, .SqlName, sqlValue)
                    End If
                End If

                'MERGE WHERE
                If (field.IsWhereField) Then
                    If (firstWhColumn Is Nothing) Then firstWhColumn = field.SqlName
                    If (merge_onCmd.Length > 0) Then merge_onCmd.Append(" AND ")
                    ' A NULL key cannot match with =, so the ON condition instead requires both
                    ' sides to be NULL.
                    If (String.Equals(sqlValue, "NULL", StringComparison.Ordinal)) Then
                        'We proved in first checking that if field is required then query can be executed
                        'However, we have to generate merge condition in accordance with IS + AND keywords
                        merge_onCmd.AppendFormat("t.{0} IS NULL AND s.{0} IS NULL", field.SqlName)
                    Else
                        merge_onCmd.AppendFormat("t.{0} = s.{0}", field.SqlName)
                        If (whColumn Is Nothing) Then whColumn = field.SqlName
                    End If
                End If

                'UPDATE
                If (isUpdatedByRow) Then

                    ' The SET list here uses the row's literals directly, not the s alias.
                    If (field.IsUpdateField) Then
                        'Important change! We assume that all non-nullable columns are required for update
                        'Otherwise column will be skipped
                        If (.IsNullable OrElse Not isNull) Then
                            If (update_setCmd.Length > 0) Then update_setCmd.Append(", ")
                            update_setCmd.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", .SqlName, sqlValue)
                        End If
                    End If

                    If (field.IsWhereField) Then
                        ' A NULL in a non-nullable WHERE field drops only the update when the
                        ' field is an identity, and abandons the row otherwise.
                        If (Not .IsNullable) Then
                            If (isNull) Then
                                If (.IsIdentity) Then
                                    'Do not include this WHERE condition since identity column does not mean anythin for update
                                    requireIdentityValue = True
                                Else
                                    'Required values (primary keys) can't be null, we couldn't execute INSERT
                                    'Return from sub
                                    Exit Sub
                                End If
                            End If
                        End If
                        If (update_whCmd.Length > 0) Then update_whCmd.Append(" AND ")
                        ' A NULL WHERE value is written as IS NULL, because = NULL would match
                        ' nothing.
                        If (isNull) Then
                            update_whCmd.AppendFormat(CultureInfo.InvariantCulture, "{0} IS NULL", .SqlName)
                        Else
                            update_whCmd.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", .SqlName, sqlValue)
                        End If
                    End If
                End If

            End With 'field
        Next

        ' Both outputs are reset only after the loop completes, so the exits above leave them
        ' untouched.
        insertCommand = Nothing
        updateCommand = Nothing

        'Any required fields available
        If (Not hasWhere) Then Exit Sub

        ' By-row mode formats the full insert statement; otherwise only the row SELECT is
        ' returned, for the caller to place into the template's {0}.
        If (isInsertedByRow) Then
            If (whColumn Is Nothing) Then whColumn = firstWhColumn
            insertCommand = String.Format(CultureInfo.InvariantCulture, insertCommandFormat, merge_whCmd.ToString(), insertFieldNames.ToString(), insertFieldValues.ToString(), merge_onCmd.ToString(), whColumn)
        Else
            insertCommand = merge_whCmd.ToString()
        End If
        ' The update is dropped when an identity WHERE field is NULL in this row, when the row
        ' has nothing to set, or when no update template was made.
        If Not String.IsNullOrEmpty(updateCommandFormat) AndAlso Not requireIdentityValue AndAlso update_setCmd.Length > 0 Then
            ' The update is formatted only in by-row mode, since the set-based template needs no
            ' per-row SET text.
            If (isUpdatedByRow) Then updateCommand = String.Format(CultureInfo.InvariantCulture, updateCommandFormat, update_setCmd.ToString(), update_whCmd.ToString())
        End If
    End Sub

    Friend Shared Function BuildInsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal inverseArray As Boolean, ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryFieldBinding), ByVal insertCommandFormat As String, ByVal insertNulls As Boolean) As String
        ' The template must use {0} for the table, {1} for column names and {2} for values. The
        ' values here are literals, not s.-prefixed.
        If tableData Is Nothing Then Throw New ArgumentNullException("tableData")

        Dim insertFieldNames As New StringBuilder()
        Dim insertFieldValues As New StringBuilder()

        For Each field As DbQueryFieldBinding In fields
            With field
                ' IsSkipField is not checked here. Skipped fields without a source carry
                ' CommonSQLValue "NULL" and so drop out below unless NULLs are allowed.
                If .IsInsertField Then
                    'INSERT INTO
                    Dim val As Object
                    Dim sqlValue As String
                    If (.TableColumn < 0) Then
                        If (.TableColumn = -2) Then
                            'Generate autoincrement value here
                            sqlValue = server.DataTypes.ExcelValueToSqlValue(tableRow - 1, .DataTypeProperties, True)
                        Else
                            sqlValue = .CommonSQLValue
                        End If
                    Else
                        If (inverseArray) Then
                            val = tableData(.TableColumn, tableRow)
                        Else
                            val = tableData(tableRow, .TableColumn)
                        End If

                        'Check for long texts
                        If (DbSqlHelper.IsLongTextValue(val)) Then
                            'Merge should not insert long text fields
                            Continue For
                        End If
                        If (val Is Nothing AndAlso field.IsInsertGuid) Then val = Guid.NewGuid()

                        sqlValue = server.DataTypes.ExcelValueToSqlValue(val, .DataTypeProperties, .IsNullable)
                    End If

                    ' A NULL is written only when insertNulls is set and the column is nullable;
                    ' otherwise the column is omitted and left to the database.
                    If Not String.Equals(sqlValue, "NULL", StringComparison.Ordinal) OrElse (insertNulls AndAlso field.IsNullable) Then
                        ' Both separators are added under the single test on insertFieldNames,
                        ' which keeps the two lists aligned.
                        If (insertFieldNames.Length > 0) Then insertFieldNames.Append(", ") : insertFieldValues.Append(", ")
                        insertFieldNames.Append(field.SqlName)
                        insertFieldValues.Append(sqlValue)
                    End If
                End If
            End With 'field
        Next

        ' If no column qualifies, both lists are empty and the statement still gets formatted.
        Return String.Format(CultureInfo.InvariantCulture, insertCommandFormat, queryObject, insertFieldNames.ToString(), insertFieldValues.ToString())
    End Function

    Friend Shared Function BuildUpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal inverseArray As Boolean, ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryFieldBinding), ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, ByVal insertNulls As Boolean) As String
        ' Builds a single-row UPDATE that sets only changed columns and matches on old loaded
        ' values. The template takes {0} for the table, {1} for SET and {2} for WHERE, and the
        ' result is Nothing when there is nothing to set or no condition.
        Dim updateSetCmd As New StringBuilder()
        Dim updateWhCmd As New StringBuilder()

        Dim newVal As String
        Dim colVal As String
        Dim valObj As Object
        Dim needUpdate As Boolean
        ' The flag is true when no loaded data is given; WHERE then uses the row's new values
        ' instead of loaded ones.
        Dim isUpsert As Boolean = (loadedData Is Nothing)
        For Each field As DbQueryFieldBinding In fields
            With field
                'Columns
                If (.IsUpdateField OrElse .IsWhereField) Then
                    If .TableColumn >= 0 Then
                        'Data column
                        If (inverseArray) Then
                            valObj = tableData(.TableColumn, tableRow)
                        Else
                            valObj = tableData(tableRow, .TableColumn)
                        End If
                        newVal = server.DataTypes.ExcelValueToSqlValue(valObj, .DataTypeProperties, .IsNullable)
                    Else
                        'Common value
                        valObj = Nothing
                        newVal = .CommonSQLValue
                    End If
                    ' With no loaded data, or a LoadedColumn below 1, the old value counts as
                    ' NULL.
                    If (loadedData Is Nothing OrElse .LoadedColumn < 1) Then
                        colVal = "NULL"
                    Else
                        colVal = server.DataTypes.ExcelValueToSqlValue(loadedData(loadedRow, .LoadedColumn), .DataTypeProperties, .IsNullable)
                    End If

                    'UPDATE SET value
                    If (.IsUpdateField) Then
                        ' A field without a loaded column is always set, unless its value is long
                        ' text; otherwise the converted SQL strings are compared, so equal
                        ' literals mean no change.
                        If (.LoadedColumn = 0) Then
                            'Field was loaded from Excel
                            needUpdate = Not DbSqlHelper.IsLongTextValue(valObj)
                        Else
                            'Field was loaded from database
                            If (newVal = colVal) Then
                                'Value has not been changed
                                needUpdate = False
                            Else
                                'Value has been changed
                                needUpdate = True
                            End If
                        End If

                        'Empty required values can't be overwritten
                        If (needUpdate AndAlso Not .IsNullable) Then
                            ' A NULL is never written into a non-nullable column.
                            If (String.Equals(newVal, "NULL", StringComparison.OrdinalIgnoreCase)) Then needUpdate = False
                        End If

                        If (needUpdate) Then
                            'Add SET to update item
                            If (updateSetCmd.Length > 0) Then updateSetCmd.Append(", ")
                            updateSetCmd.Append(.SqlName)
                            updateSetCmd.Append(" = ")
                            updateSetCmd.Append(newVal)
                        End If
                    End If 'IsUpdateField

                    'UPDATE WHERE value
                    If (.IsWhereField) Then
                        If (updateWhCmd.Length > 0) Then updateWhCmd.Append(" AND ")
                        updateWhCmd.Append(.SqlName)
                        updateWhCmd.Append(" = ")
                        ' Matching on the old loaded value lets a changed key still find the
                        ' stored row.
                        If (isUpsert) Then
                            updateWhCmd.Append(newVal)
                        Else
                            updateWhCmd.Append(colVal)

                            ' A primary key with no old value means the row was never stored, so
                            ' the whole call returns an insert instead. insertCommandFormat must
                            ' therefore follow the insert template layout.
                            If (.IsPrimaryKey AndAlso String.Equals(colVal, "NULL", StringComparison.OrdinalIgnoreCase)) Then
                                'Old primary key value can't be empty
                                'Otherwise another record (with empty value) should be edited
                                'We could possibly return absolute condition WHERE 1 = 0
                                'But we will use INSERT instead, it works just well
                                Return BuildInsertQuery(tableData, tableRow, inverseArray, server,
                                                            queryObject, fields, insertCommandFormat, insertNulls)
                            End If
                        End If
                    End If 'IsWhereField

                End If
            End With 'field
        Next

        ' Without a SET list or a WHERE condition there is no meaningful update, and Nothing tells
        ' the caller to skip the row.
        If updateSetCmd.Length > 0 AndAlso updateWhCmd.Length > 0 Then
            'Replace "= NULL" with "IS NULL"
            updateWhCmd.Replace("= NULL", "IS NULL")
            Return String.Format(CultureInfo.InvariantCulture, updateCommandFormat, queryObject, updateSetCmd.ToString(), updateWhCmd.ToString())
        Else
            Return Nothing
        End If
    End Function

    Friend Shared Function BuildDeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal useTableColumns As Boolean, ByVal inverseArray As Boolean, ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryFieldBinding), ByVal deleteCommandFormat As String) As String
        ' Builds a DELETE condition from WHERE fields. useTableColumns reads TableColumn,
        ' honouring inverseArray, and otherwise reads LoadedColumn row first. The template takes
        ' {0} for the table and {1} for the condition, which is empty when no WHERE field exists.
        If loadedData Is Nothing Then Throw New ArgumentNullException("loadedData")

        Dim whCmd As New StringBuilder()
        For Each field As DbQueryFieldBinding In fields
            If field.IsWhereField Then
                If whCmd.Length > 0 Then whCmd.Append(" AND ")
                whCmd.Append(field.SqlName)
                whCmd.Append(" = ")
                If useTableColumns Then
                    'For table source
                    If inverseArray Then
                        whCmd.Append(server.DataTypes.ExcelValueToSqlValue(loadedData(field.TableColumn, loadedRow), field.DataTypeProperties, field.IsNullable))
                    Else
                        whCmd.Append(server.DataTypes.ExcelValueToSqlValue(loadedData(loadedRow, field.TableColumn), field.DataTypeProperties, field.IsNullable))
                    End If
                Else
                    'For SQL source
                    whCmd.Append(server.DataTypes.ExcelValueToSqlValue(loadedData(loadedRow, field.LoadedColumn), field.DataTypeProperties, field.IsNullable))
                End If
            End If
        Next
        ' Equality against NULL is rewritten to IS NULL so rows with empty key values can still be
        ' matched.
        whCmd.Replace("= NULL", "IS NULL")
        Return String.Format(CultureInfo.InvariantCulture, deleteCommandFormat, queryObject, whCmd.ToString())
    End Function

End Class
