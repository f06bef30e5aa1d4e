' Builds SQL that merges rows of a two-dimensional data array into a database table. Its output is
' either a text script or parameterized batch commands for update and insert. Both constructors
' resolve the target object and call Initialize. Initialize classifies the fields and creates the
' format templates. It also decides whether updates and inserts are written per row or as one
' set-based statement per group over a UNION ALL of row SELECTs. Callers then pass rows to
' InsertQuery and at the end read Query in script mode or BatchCommands in batch mode. Across
' these calls, SelectSQL holds the pending text of the current group and TotalQuery the finished
' script.
Imports System.Text
Imports System.Globalization
Imports System.Collections.Generic
Imports System.StringComparison

Public Class DbQueryBuilderTableMerge
    Inherits DbQueryBuilderTableBase
    Implements IDbQueryBuilder

    ''' <summary>
    ''' Set by the first Query call, so the closing statements and the total line are appended to
    ''' TotalQuery only once.
    ''' </summary>
    Private IsCodeGenerated As Boolean = False
    Private UseBatch As Boolean

    ''' <summary>
    ''' Built on first read of BatchCommands and then reused.
    ''' </summary>
    Private _BatchCommands As IList(Of DbBatchCommand)

    ''' <summary>
    ''' True writes a statement per row. False collects rows in SelectSQL and wraps them once per
    ''' group with InsertCommandFormat or UpdateCommandFormat, whose {0} receives the collected
    ''' SELECTs.
    ''' </summary>
    Private IsInsertedByRow As Boolean = True
    Private IsUpdatedByRow As Boolean = True
    ''' <summary>
    ''' Composite-format templates made in Initialize. An empty InsertCommandFormat makes Query
    ''' return only a notice comment and makes InsertQuery ignore every row.
    ''' </summary>
    Private InsertCommandFormat As String
    Private UpdateCommandFormat As String

    ''' <summary>
    ''' Each entry binds a table field either to a data column (TableColumn &gt;= 0) or to a fixed
    ''' SQL value. It also carries the field's insert, update, where and skip flags.
    ''' </summary>
    Private Fields As New List(Of DbQueryFieldBinding)
    ''' <summary>
    ''' Pending text of the current group. In set-based mode it holds row SELECTs joined by UNION
    ''' ALL; in per-row mode it holds complete insert statements.
    ''' </summary>
    Private SelectSQL As New StringBuilder
    Private InsertBatchCommand As DbBatchCommand
    Private UpdateBatchCommand As DbBatchCommand

    Public Property InverseArray As Boolean Implements IDbQueryBuilder.InverseArray
    ''' <summary>
    ''' Set when a key (where) field is also a skip field; then only plain row inserts are built and
    ''' no update template exists.
    ''' </summary>
    Private UseInsertOnly As Boolean


    Public Sub New(ByVal server As DbServer, _
                   ByVal queryObject As String, _
                   ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), _
                   ByVal fieldColumns As IDictionary(Of String, Integer), _
                   ByVal values As IDictionary(Of String, Object), _
                   ByVal useBatch As Boolean, _
                   ByVal singleLineSQL As Boolean, _
                   ByVal rowCount As Integer, _
                   ByVal insertIdentity As Boolean)
        MyBase.New(server)

        If tableFields Is Nothing Then Throw New ArgumentNullException("tableFields")
        If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")

        Dim objectSchema As String = Nothing
        Dim objectName As String = Nothing
        DbSqlHelper.ParseQueryObject(queryObject, objectSchema, objectName)
        Initialize(server, objectSchema, objectName, tableFields, fieldColumns, values, useBatch, singleLineSQL, rowCount, insertIdentity)
    End Sub

    Public Sub New(ByVal server As DbServer, _
                   ByVal objectSchema As String, _
                   ByVal objectName As String, _
                   ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), _
                   ByVal fieldColumns As IDictionary(Of String, Integer), _
                   ByVal values As IDictionary(Of String, Object), _
                   ByVal useBatch As Boolean, _
                   ByVal singleLineSQL As Boolean, _
                   ByVal rowCount As Integer, _
                   ByVal insertIdentity As Boolean)
        MyBase.New(server)

        If tableFields Is Nothing Then Throw New ArgumentNullException("tableFields")
        If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")

        Initialize(server, objectSchema, objectName, tableFields, fieldColumns, values, useBatch, singleLineSQL, rowCount, insertIdentity)
    End Sub

    Private Sub Initialize(ByVal server As DbServer, _
                           ByVal objectSchema As String, _
                           ByVal objectName As String, _
                           ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), _
                           ByVal fieldColumns As IDictionary(Of String, Integer), _
                           ByVal values As IDictionary(Of String, Object), _
                           ByVal useBatch As Boolean, _
                           ByVal singleLineSQL As Boolean, _
                           ByVal rowCount As Integer, _
                           ByVal insertIdentity As Boolean)
        ' Fills mergedate and merge_date in the caller's dictionary unless they are already
        ' present. Both get one DateTime.Now reading, the current local time, shared by every row
        ' of the run.
        If values IsNot Nothing Then
            Dim UtcNow As DateTime = DateTime.Now
            If Not values.ContainsKey("mergedate") Then values.Item("mergedate") = UtcNow
            If Not values.ContainsKey("merge_date") Then values.Item("merge_date") = UtcNow
        End If

        Me.TotalQuery.Append(server.QueryPreamble)

        Me.UseBatch = useBatch
        ' Batch mode, SQL Server CE and single-line output all force per-row statements. Otherwise
        ' the server's MergeBySelect flag selects set-based statements for both inserts and
        ' updates.
        If Me.UseBatch OrElse server.ServerType = DbServerType.SqlServerCE OrElse singleLineSQL Then
            Me.IsInsertedByRow = True
            Me.IsUpdatedByRow = True
        Else
            Me.IsInsertedByRow = Not server.MergeBySelect
            Me.IsUpdatedByRow = Not server.MergeBySelect
        End If

        ' -----------------------------------------------
        ' Inicializa lista de campos y detecta la clave.
        ' -----------------------------------------------
        Me.QueryObject = server.GetCanonicObject(objectSchema, objectName)
        InitializeFields(server, tableFields, fieldColumns, Nothing, values, insertIdentity, Me.Fields)

        ' Set-based mode is dropped for both inserts and updates as soon as one inserted or
        ' updated field is neither a key field nor nullable.
        If Not Me.IsInsertedByRow OrElse Not Me.IsUpdatedByRow Then
            For Each Field As DbQueryFieldBinding In Me.Fields
                If Field.IsInsertField OrElse Field.IsUpdateField Then
                    If Not Field.IsWhereField AndAlso Not Field.IsNullable Then
                        Me.IsInsertedByRow = True
                        Me.IsUpdatedByRow = True
                        Exit For
                    End If
                End If
            Next Field
        End If

        ' Any where field counts as a key. One skipped key field is enough to switch the builder
        ' to insert-only mode.
        Dim UsingKey As Boolean = False
        For Each Field As DbQueryFieldBinding In Me.Fields
            If Field.IsWhereField Then
                UsingKey = True
                If Field.IsSkipField Then
                    Me.UseInsertOnly = True
                End If
            End If
        Next Field

        ' Without a key, every insert field becomes a where field, so the update conditions
        ' compare all inserted columns, and inserts are written per row.
        If Not UsingKey Then
            Me.IsInsertedByRow = True
            For Each Field As DbQueryFieldBinding In Me.Fields
                If Field.IsInsertField Then
                    Field.IsWhereField = True
                End If
            Next Field
        End If

        ' ------------------------------------
        ' Genera los campos de la sentencia SQL
        ' ------------------------------------
        If Me.UseInsertOnly Then
            Me.IsInsertedByRow = True
            Me.InsertCommandFormat = server.InsertRowFormat
        Else
            GenerateSqlMergeTemplates(server, Me.QueryObject, Me.Fields, Me.IsInsertedByRow, Me.IsUpdatedByRow, UsingKey, Me.InsertCommandFormat, Me.UpdateCommandFormat)
        End If

        ' Both batch commands are sized by rowCount. GenerateBatchTemplates must run after the
        ' formats above are set, because it writes its text into them.
        If useBatch Then
            Me.InsertBatchCommand = New DbBatchCommand(server, rowCount)
            Me.UpdateBatchCommand = New DbBatchCommand(server, rowCount)
            Me.GenerateBatchTemplates()
        End If
    End Sub

    ''' <summary>
    ''' Builds the parameterized batch templates. Each data-bound field adds a parameter, and that
    ''' parameter's index becomes a {n} placeholder; fixed-value fields embed CommonSQLValue
    ''' directly. Example: A bound to column 0 and B with the fixed value 'x', both insert fields,
    ''' give SELECT {0} AS A, 'x' AS B, which then fills InsertCommandFormat's {0}. String.Format
    ''' does not reparse substituted text, so the {n} placeholders survive for the batch command.
    ''' </summary>
    Private Sub GenerateBatchTemplates()
        Dim FieldsCommandFormat As New StringBuilder
        Dim SetCommandFormat As New StringBuilder
        Dim WhereCommandFormat As New StringBuilder

        Dim ValueFormat As String
        For FieldIndex = 0 To Me.Fields.Count - 1
            Dim Field As DbQueryFieldBinding = Me.Fields(FieldIndex)
            If Not Field.IsSkipField Then
                If Field.IsInsertField Then
                    If Field.TableColumn >= 0 Then
                        Me.InsertBatchCommand.AddParameter(Field.SqlName, Field.DataTypeProperties, Field.TableColumn)
                        ' The escaped braces yield a literal placeholder such as {2} for the
                        ' parameter just added, at index Count - 1.
                        ValueFormat = String.Format(CultureInfo.InvariantCulture, "{{{0}}}", Me.InsertBatchCommand.Parameters.Count - 1)
                    Else
                        ValueFormat = Field.CommonSQLValue
                    End If
                    If FieldsCommandFormat.Length = 0 Then
                        FieldsCommandFormat.Append("SELECT ")
                    Else
                        FieldsCommandFormat.Append(", ")
                    End If
                    FieldsCommandFormat.AppendFormat(CultureInfo.InvariantCulture, "{1} AS {0}", Field.SqlName, ValueFormat)
                End If
            End If
        Next FieldIndex
        Me.InsertBatchCommand.SqlCommandFormat = String.Format(CultureInfo.InvariantCulture, Me.InsertCommandFormat, FieldsCommandFormat.ToString())

        ' The update command numbers its parameters in one sequence, SET fields first and then
        ' WHERE fields. So with two bound SET fields, {0} and {1}, the first bound key field gets
        ' {2}.
        For FieldIndex = 0 To Me.Fields.Count - 1
            Dim Field As DbQueryFieldBinding = Me.Fields(FieldIndex)
            If Not Field.IsSkipField Then
                If Field.IsUpdateField Then
                    If Field.TableColumn >= 0 Then
                        Me.UpdateBatchCommand.AddParameter(Field.SqlName, Field.DataTypeProperties, Field.TableColumn)
                        ValueFormat = String.Format(CultureInfo.InvariantCulture, "{{{0}}}", Me.UpdateBatchCommand.Parameters.Count - 1)
                    Else
                        ValueFormat = Field.CommonSQLValue
                    End If
                    If SetCommandFormat.Length > 0 Then
                        SetCommandFormat.AppendLine()
                        SetCommandFormat.Append(", ")
                    End If
                    SetCommandFormat.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", Field.SqlName, ValueFormat)
                End If
            End If
        Next FieldIndex

        For FieldIndex = 0 To Me.Fields.Count - 1
            Dim Field As DbQueryFieldBinding = Me.Fields(FieldIndex)
            If Not Field.IsSkipField Then
                If Field.IsWhereField Then
                    If Field.TableColumn >= 0 Then
                        Me.UpdateBatchCommand.AddParameter(Field.SqlName, Field.DataTypeProperties, Field.TableColumn)
                        ValueFormat = String.Format(CultureInfo.InvariantCulture, "{{{0}}}", Me.UpdateBatchCommand.Parameters.Count - 1)
                    Else
                        ValueFormat = Field.CommonSQLValue
                    End If
                    If WhereCommandFormat.Length > 0 Then
                        WhereCommandFormat.AppendLine()
                        WhereCommandFormat.Append(" AND ")
                    End If
                    WhereCommandFormat.AppendFormat(CultureInfo.InvariantCulture, "{0} = {1}", Field.SqlName, ValueFormat)
                End If
            End If
        Next FieldIndex

        ' UpdateCommandFormat takes the SET list as {0} and the AND-joined conditions as {1}. In
        ' insert-only mode it is Nothing, and the update batch command gets no command format.
        If Not String.IsNullOrEmpty(Me.UpdateCommandFormat) Then
            Me.UpdateBatchCommand.SqlCommandFormat = String.Format(CultureInfo.InvariantCulture, Me.UpdateCommandFormat, SetCommandFormat.ToString(), WhereCommandFormat.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Script mode only; in batch mode it returns Nothing. The first call closes the last group: it
    ''' appends the set-based update when updates are not per row, then either the set-based insert
    ''' or the pending per-row inserts, then the server's total line with TotalCount. Later calls
    ''' only return the base result.
    ''' </summary>
    Public Overloads Function Query() As String Implements IDbQueryBuilder.Query
        If Me.UseBatch Then
            Return Nothing
        ElseIf String.IsNullOrEmpty(Me.InsertCommandFormat) Then
            Return "-- There are no common columns in source and database tables"
        End If

        If Not Me.IsCodeGenerated Then
            Me.IsCodeGenerated = True

            If Not Me.IsUpdatedByRow AndAlso Not String.IsNullOrEmpty(Me.UpdateCommandFormat) Then
                Me.TotalQuery.AppendFormat(CultureInfo.InvariantCulture, Me.UpdateCommandFormat, Me.SelectSQL.ToString())
            End If

            If Not Me.IsInsertedByRow Then
                Me.TotalQuery.AppendFormat(CultureInfo.InvariantCulture, Me.InsertCommandFormat, Me.SelectSQL.ToString())
            Else
                Me.TotalQuery.Append(Me.SelectSQL.ToString())
            End If

            Me.TotalQuery.AppendFormat(CultureInfo.InvariantCulture, Me.Server.PrintTotalFormat, Me.TotalCount)
        End If

        Return MyBase.Query()
    End Function


    Public Property GroupSize As Integer Implements IDbQueryBuilder.GroupSize
        Get
            Return Me.BaseGroupSize
        End Get
        Set(ByVal value As Integer)
            Me.BaseGroupSize = value
        End Set
    End Property

    Public ReadOnly Property BatchCommands As IList(Of DbBatchCommand) Implements IDbQueryBuilder.BatchCommands
        Get
            ' Exists only in batch mode, since UpdateBatchCommand is created only there. The list
            ' holds the update command first, then the insert command.
            If Me._BatchCommands Is Nothing AndAlso Me.UpdateBatchCommand IsNot Nothing Then
                Me._BatchCommands = New List(Of DbBatchCommand)
                Me._BatchCommands.Add(Me.UpdateBatchCommand)
                Me._BatchCommands.Add(Me.InsertBatchCommand)
            End If
            Return Me._BatchCommands
        End Get
    End Property

    ''' <summary>
    ''' True when the current group has pending text or the insert batch holds rows.
    ''' </summary>
    Public Function HasData() As Boolean Implements IDbQueryBuilder.HasData
        Return Me.SelectSQL.Length > 0 OrElse (Me.InsertBatchCommand IsNot Nothing AndAlso Me.InsertBatchCommand.RowCount > 0)
    End Function

    ''' <summary>
    ''' Adds one data row. In batch mode the row goes to both batch commands. In script mode
    ''' BuildMergeQueries, or BuildInsertQuery in insert-only mode, yields the row's insert and
    ''' update text; a row that yields neither is dropped and not counted.
    ''' </summary>
    Public Sub InsertQuery(ByVal tableData As Object(,), _
                           ByVal tableRow As Integer) Implements IDbQueryBuilder.InsertQuery

        If tableData Is Nothing Then
            Throw New ArgumentNullException("tableData")
        End If

        If Me.UseBatch Then
            Me.InsertBatchCommand.AddData(tableData, tableRow)
            Me.UpdateBatchCommand.AddData(tableData, tableRow)
            Return
        ElseIf String.IsNullOrEmpty(Me.InsertCommandFormat) Then
            Return
        End If


        Dim InsertSQL As String = Nothing
        Dim UpdateSQL As String = Nothing

        If Me.UseInsertOnly Then
            InsertSQL = DbQueryBuilderTableBase.BuildInsertQuery(tableData, tableRow, Me.InverseArray, Me.Server, Me.QueryObject, Me.Fields, Me.InsertCommandFormat, False)
        Else
            BuildMergeQueries(tableData, tableRow, Me.InverseArray, Me.Server, Me.Fields, Me.IsInsertedByRow, Me.IsUpdatedByRow, Me.InsertCommandFormat, Me.UpdateCommandFormat, InsertSQL, UpdateSQL)
        End If
        If String.IsNullOrEmpty(InsertSQL) AndAlso String.IsNullOrEmpty(UpdateSQL) Then Return


        Me.TotalCount += 1
        ' Flushes the previous group when a row starts a new one. With GroupSize 100, TotalCount
        ' 101 gives 101 Mod 100 = 1, so the first 100 rows' statements are written, each followed
        ' by the group terminator, and SelectSQL is cleared. TotalCount 1 also gives 1 but is
        ' excluded because no group precedes it.
        If Me.TotalCount Mod Me.GroupSize = 1 AndAlso Me.TotalCount > 1 Then
            If Not Me.IsUpdatedByRow AndAlso Not String.IsNullOrEmpty(Me.UpdateCommandFormat) Then
                Me.TotalQuery.AppendFormat(CultureInfo.InvariantCulture, Me.UpdateCommandFormat, Me.SelectSQL.ToString())
            End If
            Me.TotalQuery.Append(Me.Server.ScriptGroupTerminator)

            If Me.IsInsertedByRow Then
                Me.TotalQuery.Append(Me.SelectSQL.ToString())
            Else
                Me.TotalQuery.AppendFormat(CultureInfo.InvariantCulture, Me.InsertCommandFormat, Me.SelectSQL.ToString())
            End If
            Me.TotalQuery.Append(Me.Server.ScriptGroupTerminator)

            Me.SelectSQL.Clear()
        End If

        ' Per-row inserts are added as complete statements. Set-based rows are SELECTs joined by
        ' UNION ALL on a new line, which InsertCommandFormat wraps when the group is flushed.
        If Not String.IsNullOrEmpty(InsertSQL) Then
            If Me.IsInsertedByRow Then
                Me.SelectSQL.Append(InsertSQL)
            Else
                If Me.SelectSQL.Length > 0 Then
                    Me.SelectSQL.AppendLine()
                    Me.SelectSQL.Append("UNION ALL ")
                End If
                Me.SelectSQL.Append(InsertSQL)
            End If
        End If

        ' Per-row updates go straight into TotalQuery, so they come before the group's inserts,
        ' which wait in SelectSQL until the flush.
        If Not String.IsNullOrEmpty(UpdateSQL) AndAlso Me.IsUpdatedByRow Then
            Me.TotalQuery.Append(UpdateSQL)
        End If
    End Sub

    Public Sub UpdateQuery(ByVal tableData As Object(,), _
                           ByVal tableRow As Integer) Implements IDbQueryBuilder.UpdateQuery
        UpdateQuery(tableData, tableRow, Nothing, 0)
    End Sub

    ''' <summary>
    ''' This builder supports neither updates against loaded data nor deletes; both methods throw
    ''' unconditionally.
    ''' </summary>
    Public Sub UpdateQuery(ByVal tableData As Object(,), _
                           ByVal tableRow As Integer, _
                           ByVal loadedData As Object(,), _
                           ByVal loadedRow As Integer) Implements IDbQueryBuilder.UpdateQuery
        Throw New UnsupportedDbFeaturesException(Me.Server.ServerType)
    End Sub

    Public Sub DeleteQuery(ByVal loadedData As Object(,), _
                           ByVal loadedRow As Integer) Implements IDbQueryBuilder.DeleteQuery
        Throw New UnsupportedDbFeaturesException(Me.Server.ServerType)
    End Sub


End Class
