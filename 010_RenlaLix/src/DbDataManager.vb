' Fetches rows of a real-time table from a relational database and pushes each row's values in
' before asking the spreadsheet side to refresh. Each row is read by one parameterised SELECT on a
' database index. DoLoad opens the connection and loads the schema once per manager, then resolves
' the database table. It then runs DoLoadCommand through the connection's ExecuteCommand, which
' walks the current rows and then any rows added in the meantime. LoadRow builds its query through
' PrepareSelect, which reuses the cached field list and WHERE text and rebuilds the command only
' when the index changes or a key part is empty. Table and column names also get aliases with
' underscores removed, so names written without them still resolve.
Imports System.Data.Common
Imports System.Text
Imports System.Globalization
Friend Class DbDataManager
    Inherits DataManager
    ''' <summary>
    ''' Created on the first DoLoad from that table's provider, connection string and schema; later
    ''' tables passed to this manager share it whatever their own settings are.
    ''' </summary>
    Private Database As dbDatabase
    ''' <summary>
    ''' Once the schema load has failed, every later DoLoad reports -100 with the connection's last
    ''' message and does not try again.
    ''' </summary>
    Private IsConnectionOK As Boolean = True

    Friend Sub New(UpdateExcel As UpdateExcelDelegate)
        MyBase.New(UpdateExcel)
    End Sub

    ''' <summary>
    ''' Returns False without adding aliases when the schema load fails; otherwise adds the
    ''' underscore-free table aliases.
    ''' </summary>
    Friend Shared Function LoadDatabase(database As dbDatabase) As Boolean
        If Not dbDatabase.LoadDatabase(database) Then
            Return False
        End If
        AddUserTableNames(database)
        Return True
    End Function

    ''' <summary>
    ''' For example, "ORDER_LINES" gains the key "ORDERLINES" for the same table, unless a table
    ''' already has that name. The keys are copied with ToArray because the dictionary is changed
    ''' inside the loop.
    ''' </summary>
    Private Shared Sub AddUserTableNames(database As dbDatabase)
        For Each tname In database.TableByNames.Keys.ToArray
            Dim newc = tname.Replace("_", "")
            If Not String.Equals(tname, newc, StringComparison.Ordinal) AndAlso Not database.TableByNames.ContainsKey(newc) Then
                database.TableByNames(newc) = database.TableByNames(tname)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same aliasing for columns; the UserColumnsAdded flag limits it to one pass per table.
    ''' </summary>
    Private Shared Sub AddUserColumnNames(table As dbTable)
        If table.UserColumnsAdded Then
            Exit Sub
        End If
        For Each tname In table.ColumnByNames.Keys.ToArray
            Dim newc = tname.Replace("_", "")
            If Not String.Equals(tname, newc, StringComparison.Ordinal) AndAlso Not table.ColumnByNames.ContainsKey(newc) Then
                table.ColumnByNames(newc) = table.ColumnByNames(tname)
            End If
        Next
        table.UserColumnsAdded = True
    End Sub

    ''' <summary>
    ''' Overridden with an empty body, so a cache load leaves rows of this manager untouched.
    ''' </summary>
    Friend Overrides Sub LoadFromCache(row As RtdRow)
    End Sub

    ''' <summary>
    ''' Failures are written to the RtdTable before any query runs: -100 for a connection or schema
    ''' failure, -110 when the table is not found.
    ''' </summary>
    Friend Overrides Sub DoLoad(table As RtdTable, worker As System.ComponentModel.BackgroundWorker)
        If Database Is Nothing Then
            Database = New dbDatabase(table.ProviderName, table.ConnectionString, table.DefaultSchema)
            If Not LoadDatabase(Database) Then
                IsConnectionOK = False
                table.LastError = -100
                table.LastMessage = Database.Connect.LastMessage
                Exit Sub
            End If
        ElseIf Not IsConnectionOK Then
            table.LastError = -100
            table.LastMessage = Database.Connect.LastMessage
            Exit Sub
        End If
        ' The resolved table is cached on the RtdTable, so the lookup and the column aliasing
        ' happen only once per table.
        Dim dbTable = table.DatabaseTable
        If dbTable Is Nothing Then
            dbTable = Database.FindDatabaseTable(table.DatabaseTableName)
            If dbTable Is Nothing Then
                table.LastError = -110
                table.LastMessage = "The table does not exist in a database"
                Exit Sub
            End If
            table.DatabaseTable = dbTable
            AddUserColumnNames(dbTable)
        End If
        ' DoLoadCommand is the callback and the table is its context; the DbCommand it receives is
        ' reused for every row of this pass.
        Database.Connect.ExecuteCommand(Of RtdTable)(Nothing, False, AddressOf DoLoadCommand(Of RtdTable), table)
    End Sub

    ''' <summary>
    ''' The context goes through Object because a generic T cannot be cast straight to RtdTable.
    ''' currentIndex is shared across batches, so the SQL is not rebuilt while consecutive rows use
    ''' the same index. The loop ends when GetNewRows returns an empty array.
    ''' </summary>
    Private Sub DoLoadCommand(Of T)(command As DbCommand, ByRef context As T)
        Dim table = DirectCast(DirectCast(context, Object), RtdTable)
        Dim rows = table.GetRows()
        Dim currentIndex As dbIndex = Nothing
        LoadRows(table:=table, rows:=rows, command:=command, currentIndex:=currentIndex)
        rows = table.GetNewRows()
        While rows.Length > 0
            LoadRows(table:=table, rows:=rows, command:=command, currentIndex:=currentIndex)
            rows = table.GetNewRows()
        End While
    End Sub

    ''' <summary>
    ''' A row is skipped when it has a nonzero LastError, or when it was updated within
    ''' RefreshInterval or has no topics. For example, with a 5-second interval, a row updated 3
    ''' seconds ago is skipped. The batch stops when LoadRow returns False.
    ''' </summary>
    Friend Sub LoadRows(table As RtdTable, rows As RtdRow(), command As System.Data.Common.DbCommand, ByRef currentIndex As dbIndex)
        For Each row In rows
            If row.LastError <> 0 Then
                Continue For
            End If
            If Not (Now.Subtract(row.LastUpdate) > table.RefreshInterval AndAlso row.TopicCount > 0) Then
                Continue For
            End If
            If Not LoadRow(row, command, currentIndex) Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False only when the thread is aborted. Any other execution failure is logged, stored
    ''' on the row as -2, announced to the spreadsheet side and rethrown, which ends the whole pass.
    ''' It returns True even when the query finds no row.
    ''' </summary>
    Friend Function LoadRow(row As RtdRow, command As DbCommand, ByRef currentIndex As dbIndex) As Boolean
        PrepareSelect(row, command, currentIndex)
        Dim dr As IDataReader = Nothing
        Try
            Try
                dr = command.ExecuteReader()
            Catch ex As Threading.ThreadAbortException
                Return False
            Catch ex As Exception
                Dim message As New ExecuteMessages
                message.ProcessException(row.Table.TableName, command, ex)
                RtdTrace.WriteLine(message.Message)
                row.LastError = -2
                row.LastMessage = ex.Message
                ' As in WebDataManager, the attempt time hands the error on to the topics.
                row.LastUpdate = Now
                UpdateExcel.Invoke()
                Throw
            End Try
            ' A successful execution clears an earlier error even if the query returns no row.
            If row.LastError <> 0 Then
                row.LastError = 0
                row.LastMessage = Nothing
            End If
            ' Only the first result row is used; any further rows are ignored.
            If dr.Read Then
                Dim fields As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim timestamp = Now
                ' The column name normally sits in the first schema column. If that cell in the
                ' first schema row is not a String, names are read from the second schema column
                ' instead.
                Dim dt = dr.GetSchemaTable.Rows
                Dim columnNameIndex As Integer = 0
                If dt.Count > 0 Then
                    Dim name = dt(0)(0)
                    If Not (TypeOf name Is String) Then
                        columnNameIndex = 1
                    End If
                End If
                For i As Integer = 0 To dr.FieldCount - 1
                    ' Field lookup ignores case and DBNull becomes Nothing. If two result columns
                    ' share a name, the later one wins.
                    fields(CStr(dt(i)(columnNameIndex))) = If(dr.IsDBNull(i), Nothing, dr.GetValue(i))
                Next
                row.Update(fields, timestamp)
                UpdateExcel.Invoke()
            Else
                If RtdConfiguration.TraceDownload Then
                    RtdTrace.WriteLine("No rows for " + dbConnect.GetLogCommandText(command))
                End If
            End If
        Finally
            ' The reader is closed, or disposed if it is already closed, so the shared command can
            ' run the next row's query.
            If dr IsNot Nothing Then
                If dr.IsClosed Then
                    dr.Dispose()
                Else
                    dr.Close()
                End If
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Produces the row id, the SQL, the parameter count and each key with its position, e.g. "7
    ''' SELECT ... parameters: 2 0:ABC 1:X".
    ''' </summary>
    Private Shared Function GetDebugCommandText(row As RtdRow, command As DbCommand) As String
        Dim sb As New StringBuilder
        sb.Append(row.RowID)
        sb.Append(" ")
        sb.Append(command.CommandText)
        sb.Append(" parameters: ")
        sb.Append(command.Parameters.Count)
        For i As Integer = 0 To row.Keys.Count - 1
            sb.Append(" ")
            sb.Append(i)
            sb.Append(":")
            sb.Append(row.Keys(i))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Builds a readable error report; within one instance, each distinct SQL text (ignoring case)
    ''' is printed only once.
    ''' </summary>
    Private Class ExecuteMessages
        Private sb As New StringBuilder
        Private PrintedCommands As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub ProcessException(tableName As String, command As DbCommand, ex As Exception)
            sb.AppendLine()
            sb.Append("Table ")
            sb.Append(tableName)
            sb.Append(" Exception: ")
            sb.AppendLine(ex.Message)
            If Not PrintedCommands.Contains(command.CommandText) Then
                PrintedCommands.Add(command.CommandText)
                sb.Append("Command: ")
                sb.AppendLine(command.CommandText)
            End If
            sb.AppendLine("Parameters:")
            Dim v As Object
            ' Reading a value can throw, so the exception message is printed in its place. Each
            ' parameter becomes a line such as "DECLARE @P0 AS String = ABC", with Nothing or
            ' DBNull shown as NULL.
            For i As Integer = 0 To command.Parameters.Count - 1
                Try
                    v = command.Parameters(i).Value
                Catch ex2 As Exception
                    v = ex2.Message
                End Try
                sb.AppendFormat(CultureInfo.InvariantCulture, "DECLARE {0} AS {1} = {2}", command.Parameters(i).ParameterName, command.Parameters(i).DbType.ToString, If(v Is Nothing OrElse IsDBNull(v), "NULL", v.ToString))
                sb.AppendLine()
            Next
            sb.AppendLine()
        End Sub

        Friend ReadOnly Property Message As String
            Get
                Return sb.ToString
            End Get
        End Property

        Friend ReadOnly Property HasMessage As Boolean
            Get
                Return sb.Length > 0
            End Get
        End Property
    End Class

    Public Sub PrepareSelect(row As RtdRow, command As DbCommand, ByRef currentIndex As dbIndex)
        Dim IsOracle As Boolean = Database.ServerInfo.ServerType = DbServerType.Oracle
        Dim table = row.Table
        ' An index is chosen once per row: the first one whose column count equals the number of
        ' keys, or else the index under the first name.
        If row.DatabaseIndex Is Nothing Then
            For Each index In table.DatabaseTable.IndexByNames.Values
                If index.Columns.Count = row.Keys.Count Then
                    row.DatabaseIndex = index
                    Exit For
                End If
            Next
            If row.DatabaseIndex Is Nothing Then
                row.DatabaseIndex = table.DatabaseTable.IndexByNames(table.DatabaseTable.IndexByNames.Keys(0))
            End If
        End If
        ' An empty key part switches to a one-off query. It takes the MAX of every column and
        ' filters only on the non-empty parts. For example, keys ("A","") on index (Code, Date)
        ' filter on Code alone and collapse all matches into one row of per-column maxima.
        Dim hasNull = False
        For i = 0 To row.Keys.Count - 1
            If String.IsNullOrEmpty(row.Keys(i)) Then
                hasNull = True
                Exit For
            End If
        Next
        If hasNull Then
            Dim selectSql = PrepareTableFieldsSql(Database, table, True)
            Dim whereSql = PrepareIndexWhereSql(Database, row.DatabaseIndex, row.Keys)
            PrepareIndexCommand(row.DatabaseIndex, command, row.Keys)
            ' Placeholder {3} is " WHERE " or Nothing, so when every key part is empty the query
            ' has no WHERE clause. currentIndex is not updated here.
            command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT {0} FROM {1}{3}{2}", selectSql, table.DatabaseTable.Name, whereSql, If(String.IsNullOrEmpty(whereSql), Nothing, " WHERE "))
        ElseIf Not Object.Equals(row.DatabaseIndex, currentIndex) Then
            currentIndex = row.DatabaseIndex
            table.FieldsSql = PrepareTableFieldsSql(Database, table, False)
            row.DatabaseIndex.WhereSql = PrepareIndexWhereSql(Database, row.DatabaseIndex, Nothing)
            PrepareIndexCommand(row.DatabaseIndex, command, Nothing)
            command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT {0} FROM {1} WHERE {2}", table.FieldsSql, table.DatabaseTable.Name, row.DatabaseIndex.WhereSql)
        ElseIf command.Parameters.Count < row.Keys.Count Then
            PrepareIndexCommand(row.DatabaseIndex, command, Nothing)
            command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT {0} FROM {1} WHERE {2}", table.FieldsSql, table.DatabaseTable.Name, row.DatabaseIndex.WhereSql)
        End If

        ' Values are assigned by position among the parameters that exist. For example, keys
        ' ("A","","B") put "B" into parameter 1.
        For i = 0 To row.Keys.Count - 1
            If Not String.IsNullOrEmpty(row.Keys(i)) Then
                Dim v = row.DatabaseKeys(i)
                ' Empty key parts before this one have no parameter.
                Dim p = i - row.Keys.Take(i).Count(Function(k) String.IsNullOrEmpty(k))
                ' Oracle dates are sent as text in the same layouts as the TO_DATE masks that
                ' PrepareIndexWhereSql writes: yyyyMMdd, or yyyyMMdd HH:mm:ss.
                If IsOracle Then
                    Select Case row.DatabaseIndex.Columns(i).DbType
                        Case Data.DbType.Date
                            command.Parameters(p).DbType = Data.DbType.String
                            command.Parameters(p).Value = CDate(v).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                            Continue For
                        Case Data.DbType.DateTime, Data.DbType.DateTime2
                            command.Parameters(p).DbType = Data.DbType.String
                            command.Parameters(p).Value = CDate(v).ToString("yyyyMMdd HH\:mm\:ss", CultureInfo.InvariantCulture)
                            Continue For
                    End Select
                End If
                If p < command.Parameters.Count Then
                    command.Parameters(p).Value = v
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The plain field list is cached in table.FieldsSql, while the MAX form is rebuilt on every
    ''' call. A column missing from the database is marked NotExists and skipped from then on; a
    ''' found column is cached on the RtdColumn. With isMax, each name N becomes "MAX(N) AS N", with
    ''' N shaped by ObjectNameFormat.
    ''' </summary>
    Private Shared Function PrepareTableFieldsSql(database As dbDatabase, table As RtdTable, isMax As Boolean) As String
        If Not isMax AndAlso Not String.IsNullOrEmpty(table.FieldsSql) Then
            Return table.FieldsSql
        End If
        Dim sb As New StringBuilder
        Dim nameFormat As String = database.ServerInfo.ObjectNameFormat
        For Each column As RtdColumn In table.Columns.Values.ToArray
            If column.NotExists Then
                Continue For
            End If
            If column.DatabaseColumn Is Nothing Then
                Dim col As dbColumn = Nothing
                If Not table.DatabaseTable.ColumnByNames.TryGetValue(column.Name, col) Then
                    column.NotExists = True
                    Continue For
                End If
                column.DatabaseColumn = col
            End If
            If sb.Length > 0 Then
                sb.Append(",")
            End If
            If isMax Then
                sb.Append("MAX(")
                sb.AppendFormat(CultureInfo.InvariantCulture, nameFormat, column.DatabaseColumn.Name)
                sb.Append(") AS ")
                sb.AppendFormat(CultureInfo.InvariantCulture, nameFormat, column.DatabaseColumn.Name)
            Else
                sb.AppendFormat(CultureInfo.InvariantCulture, nameFormat, column.DatabaseColumn.Name)
            End If
        Next
        Return sb.ToString
    End Function

    Private Shared Function PrepareIndexWhereSql(database As dbDatabase, index As dbIndex, keys As IList(Of String)) As String
        If keys Is Nothing AndAlso Not String.IsNullOrEmpty(index.WhereSql) Then
            Return index.WhereSql
        End If
        Dim nameFormat As String = database.ServerInfo.ObjectNameFormat
        Dim paramFormat As String = database.Connect.ParameterNameFormat()
        Dim IsOracle As Boolean = database.ServerInfo.ServerType = DbServerType.Oracle
        Dim sb As New StringBuilder
        For i = 0 To index.Columns.Count - 1
            If keys IsNot Nothing AndAlso String.IsNullOrEmpty(keys(i)) Then
                Continue For
            End If
            Dim c = index.Columns(i)
            If sb.Length > 0 Then
                sb.Append(" AND ")
            End If
            sb.AppendFormat(CultureInfo.InvariantCulture, nameFormat, c.Name)
            sb.Append("= ")
            If IsOracle Then
                Select Case c.DbType
                    Case Data.DbType.Date
                        sb.Append(String.Format(CultureInfo.InvariantCulture, "TO_DATE(" & paramFormat & ", 'YYYYMMDD')", i))
                        Continue For
                    Case Data.DbType.DateTime, Data.DbType.DateTime2
                        sb.Append(String.Format(CultureInfo.InvariantCulture, "TO_DATE(" & paramFormat & ", 'YYYYMMDD HH24:MI:SS')", i))
                        Continue For
                End Select
            End If
            sb.Append(String.Format(CultureInfo.InvariantCulture, paramFormat, i))
        Next
        Return sb.ToString
    End Function

    Private Shared Sub PrepareIndexCommand(index As dbIndex, command As DbCommand, keys As IList(Of String))
        command.Parameters.Clear()

        For i = 0 To index.Columns.Count - 1
            If keys IsNot Nothing AndAlso String.IsNullOrEmpty(keys(i)) Then
                Continue For
            End If
            Dim c = index.Columns(i)
            Dim p = command.CreateParameter()
            p.Direction = ParameterDirection.Input
            p.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", i)
            p.DbType = c.DbType
            ' If the parameter did not keep DbType.Time and the command is a SqlClient one, the
            ' type is set through SqlDbType.Time instead.
            If p.DbType <> c.DbType AndAlso c.DbType = Data.DbType.Time AndAlso TypeOf command Is SqlClient.SqlCommand Then
                DirectCast(DirectCast(p, Object), SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
            End If
            command.Parameters.Add(p)
        Next
    End Sub

End Class
