' Keeps one database table in memory as a grid of rdCell objects, subscribes each cell to a
' real-time or DDE server (IRDServer) using per-column request strings, and writes changed rows
' back with parameterized UPDATE and INSERT commands. The Friend *Async methods set State and
' start an rdBackground worker that runs DoWork. DoWork saves pending rows, rotates connected
' rows, may reload, and connects or terminates. WorkCompleted then turns the intermediate state
' into a final one, raises PropertyChanged and calls the parent callback. SetCellChanged fills
' RowsToUpdate under RowsToUpdateLock and the save loop drains it. DoLoadTable must size Cells and
' the per-row arrays before any connect, and it also prepares the INSERT/UPDATE text.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text
Imports RenlaLix

''' <summary>
''' Implementing IRDDataRow lets a data processor read and write the cells of the row chosen by
''' CurrentRow, using column names as keys.
''' </summary>
<DebuggerDisplay("{TableName}")> _
Public Class rdTable
    Implements INotifyPropertyChanged
    Implements IDisposable
    Implements IRDDataRow

#Region " Class Members "

    'Public Members:
    Public ReadOnly Property ServerName() As String
        Get
            ' The server and database names are parsed from this table's own dbConnect connection
            ' string, which the constructor copies from the database's connection.
            Return DbNameHelper.GetServer(Connect.ConnectionString)
        End Get
    End Property
    Public ReadOnly Property DatabaseName() As String
        Get
            Return DbNameHelper.GetDatabase(Connect.ConnectionString)
        End Get
    End Property
    Public ReadOnly Property Table() As String
        Get
            ' Strips every quoting character from the name, so "[dbo].[Quotes]" becomes
            ' "dbo.Quotes" and "`Quotes`" becomes "Quotes".
            Return TableName.Replace("""", "").Replace("[", "").Replace("]", "").Replace("`", "")
        End Get
    End Property
    Public ReadOnly Property ProgID() As String
        Get
            Return Server.ProgID
        End Get
    End Property

    ''' <summary>
    ''' The lock keeps increments and decrements made during connect and disconnect from
    ''' interleaving with each other and with reads through TopicCount.
    ''' </summary>
    Private TopicCountLock As New Object()
    Private _TopicCount As Integer
    Private Sub ResetTopicCount()
        SyncLock TopicCountLock
            _TopicCount = 0
        End SyncLock
    End Sub
    Private Sub IncTopicCount()
        SyncLock TopicCountLock
            _TopicCount += 1
        End SyncLock
    End Sub
    Private Sub DecTopicCount()
        SyncLock TopicCountLock
            _TopicCount -= 1
        End SyncLock
    End Sub
    Public ReadOnly Property TopicCount() As String
        Get
            SyncLock TopicCountLock
                ' The count is returned as invariant text, so 42 becomes "42".
                Return _TopicCount.ToString("G", CultureInfo.InvariantCulture)
            End SyncLock
        End Get
    End Property
    Public ReadOnly Property PendingRowCount() As Integer
        Get
            SyncLock RowsToUpdateLock
                ' Counts distinct rows marked by SetCellChanged that the save loop has not yet
                ' taken; the HashSet keeps a row changed twice from counting twice.
                Return RowsToUpdate.Count
            End SyncLock
        End Get
    End Property
    Private _LastTopicCount As Integer
    ''' <summary>
    ''' Nothing in this class sets this value; its setter only stores it and raises PropertyChanged.
    ''' </summary>
    Public Property LastTopicCount() As Integer
        Get
            Return _LastTopicCount
        End Get
        Set(ByVal value As Integer)
            _LastTopicCount = value
            NotifyPropertyChanged("LastTopicCount")
        End Set
    End Property


    Private _Status As String
    ''' <summary>
    ''' The getter ranks sources in order: a stopped server overrides everything, then any stored
    ''' message, then "No loaded rows" when Cells is empty, otherwise "OK". WorkCompleted assigns
    ''' Connect.LastMessage here, so a Nothing message brings back these computed texts.
    ''' </summary>
    Public Property Status() As String
        Get
            If Not IsDDE AndAlso Not Server.IsOperational Then
                Return "RTD server is not running"
            ElseIf IsDDE AndAlso Not Server.IsOperational Then
                Return "DDE server is not running"
            ElseIf _Status IsNot Nothing Then
                Return _Status
            ElseIf RowCount = 0 Then
                Return "No loaded rows"
            Else
                Return "OK"
            End If
        End Get
        Set(ByVal value As String)
            ' An ordinal comparison drops assignments of the same text, so a repeated message
            ' raises no extra notification.
            If Not String.Equals(_Status, value, StringComparison.Ordinal) Then
                _Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property
    Public ReadOnly Property LastNotify() As String
        Get
            ' DateTime.MinValue means no notification time has been recorded yet, and the property
            ' then gives Nothing instead of "00:00:00.000".
            If LastNotifyTime = DateTime.MinValue Then
                Return Nothing
            Else
                Return LastNotifyTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
            End If
        End Get
    End Property
    Private _LastNotifyTime As DateTime
    Friend Property LastNotifyTime() As DateTime
        Get
            Return _LastNotifyTime
        End Get
        Set(value As DateTime)
            _LastNotifyTime = value
            ' The notification names LastNotify, the formatted property that displays this value,
            ' not LastNotifyTime itself.
            NotifyPropertyChanged("LastNotify")
        End Set
    End Property
    Public ReadOnly Property LastRefresh() As String
        Get
            If LastStartRefreshTime = DateTime.MinValue Then
                Return Nothing
            Else
                Return LastStartRefreshTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
            End If
        End Get
    End Property
    Private _LastStartRefreshTime As DateTime
    Friend Property LastStartRefreshTime() As DateTime
        Get
            Return _LastStartRefreshTime
        End Get
        Set(value As DateTime)
            _LastStartRefreshTime = value
            NotifyPropertyChanged("LastRefresh")
        End Set
    End Property
    Public ReadOnly Property LastSave() As String
        Get
            ' Reads the finish time of the last save. Its setter raises nothing, so WorkCompleted
            ' raises "LastSave" after each worker run.
            If _LastSaveFinishTime = DateTime.MinValue Then
                Return Nothing
            Else
                Return _LastSaveFinishTime.ToString("HH:mm:ss.fff", CultureInfo.InvariantCulture)
            End If
        End Get
    End Property
    Public ReadOnly Property IsOperational() As Boolean
        Get
            Return Me.Server.IsOperational
        End Get
    End Property

    Private _LastSaveStartTime As DateTime
    ''' <summary>
    ''' Only DoSaveTable sets these two times, just before and just after running the save command.
    ''' </summary>
    Public Property LastSaveStartTime() As DateTime
        Get
            Return _LastSaveStartTime
        End Get
        Private Set(ByVal value As DateTime)
            If _LastSaveStartTime <> value Then
                _LastSaveStartTime = value
            End If
        End Set
    End Property
    Private _LastSaveFinishTime As DateTime
    Public Property LastSaveFinishTime() As DateTime
        Get
            Return _LastSaveFinishTime
        End Get
        Private Set(ByVal value As DateTime)
            If _LastSaveFinishTime <> value Then
                _LastSaveFinishTime = value
            End If
        End Set
    End Property
    Private _MaxDelay As Integer
    Public Property MaxDelay() As Integer
        Get
            Return _MaxDelay
        End Get
        Set(ByVal value As Integer)
            _MaxDelay = value
        End Set
    End Property
    Private TotalSaveRowCount As Integer
    Private TotalSaveRowTime As Double
    ''' <summary>
    ''' Average milliseconds per processed row. For example, 300 ms of save time over 4 rows gives
    ''' 75. With no rows processed it returns 0, which avoids dividing by zero.
    ''' </summary>
    Public ReadOnly Property AvgSaveRowTime As Integer
        Get
            If TotalSaveRowCount = 0 Then Return 0
            Return CInt(TotalSaveRowTime / TotalSaveRowCount)
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    'Friend Members:
    Friend Property Connect() As dbConnect
    Friend Property Database() As rdDatabase
    Friend Property TableName() As String
    Friend Property TimeZone() As TimeZoneInfo
    Friend ReadOnly Property IsDDE() As Boolean
        Get
            Return Server.IsDDE
        End Get
    End Property
    ''' <summary>
    ''' Upper bound on rows read by LoadTableData and by CheckTableTask; it is shared by all tables
    ''' and defaults to 20.
    ''' </summary>
    Friend Shared Property LicensedRowCount() As Integer = 20
    Public Property State() As TableState
        Get
            Return _State
        End Get
        Protected Set(ByVal value As TableState)
            _State = value
        End Set
    End Property

    ''' <summary>
    ''' Each table gets its own dbConnect built from the database's provider and connection string.
    ''' The constructor keeps only the columns this server can feed, plus keys, calculated columns
    ''' and their sources, then builds the SELECT text and the worker.
    ''' </summary>
    Friend Sub New(ByVal database As rdDatabase, ByVal tableName As String, ByVal columns As IList(Of rdColumn), ByVal loadCommandText As String, ByVal isHistory As Boolean, ByVal server As IRDServer, ByVal workCompletedAction As Action(Of Object))
        Me.Database = database
        Me.TableName = tableName
        Me.IsHistory = isHistory
        Me.Server = server
        Me.LoadCommandText = loadCommandText
        Me.Connect = New dbConnect(database.Connect.ProviderName, database.Connect.ConnectionString)
        Me.ParentWorkCompleted = workCompletedAction

        'leave only columns that satisfy us (for workspace file load) and their SourceColumns
        Dim keepColumns As New HashSet(Of String)
        For i As Integer = 0 To columns.Count - 1
            With columns(i)
                ' A disabled column is dropped unless it is a primary key.
                If Not .IsDisabled OrElse .IsPrimaryKey Then
                    ' Keeps keys, calculated fields, and fields of this server's ProgID that match
                    ' the server kind. For a DDE server the test is IsDdeField = True or
                    ' IsRtdField = False. keepColumns is passed to GetSourceColumns, and the
                    ' second loop keeps every column whose name ends up in the set.
                    If .IsPrimaryKey OrElse (.ProgID = server.ProgID AndAlso (.IsDdeField = server.IsDDE OrElse .IsRtdField = Not server.IsDDE)) OrElse .IsCalculatedField Then
                        keepColumns.Add(.Name)
                        .GetSourceColumns(keepColumns)
                    End If
                End If
            End With
        Next
        Me.Columns = New List(Of rdColumn)
        ' A second pass keeps the caller's column order. Each kept column's Index equals its
        ' position in Me.Columns, and ColumnIndexes maps its name to that position.
        For i As Integer = 0 To columns.Count - 1
            If keepColumns.Contains(columns(i).Name) Then
                Dim col As rdColumn = columns(i).Clone
                With col
                    .Table = Me
                    .Index = Me.Columns.Count
                    Me.ColumnIndexes(.Name) = .Index
                End With
                Me.Columns.Add(col)
            End If
        Next
        ' The SELECT text depends on both Columns and LoadCommandText, so it is built only after
        ' both are set.
        PrepareSelect()

        Worker = New rdBackground(AddressOf DoWork, AddressOf WorkCompleted)
    End Sub
    ''' <summary>
    ''' Shared by all tables. When set, DoSaveTableData asks it about each row before saving, and a
    ''' False answer skips that row.
    ''' </summary>
    Friend Shared Property DataProcessor() As IRDDataProcessor

    Friend IsHistory As Boolean
    Friend Server As IRDServer
    Private ParentWorkCompleted As Action(Of Object)
    Private Columns As IList(Of rdColumn)
    ''' <summary>
    ''' Case-insensitive, so reader column names and [Name] placeholders in request strings match
    ''' regardless of case.
    ''' </summary>
    Private ColumnIndexes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Worker As rdBackground
    Private _State As TableState = TableState.NotInitialized

    'Cell or column:
    Private CurrentRow As Integer = 0
    ''' <summary>
    ''' An unknown column name reads as Nothing, and writes to it are ignored.
    ''' </summary>
    Private Property RdCellValue(ByVal columnName As String) As Object Implements RenlaLix.IRDDataRow.Item
        Get
            Dim colIndex As Integer = 0
            If Me.ColumnIndexes.TryGetValue(columnName, colIndex) Then
                Return Me.Cells(colIndex, Me.CurrentRow).Value
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            Dim colIndex As Integer = 0
            If Me.ColumnIndexes.TryGetValue(columnName, colIndex) Then
                Me.Cells(colIndex, Me.CurrentRow).Value = value
            End If
        End Set
    End Property

    'NO COLUMNS CHANGED:
    Private LoadCommandText As String
    Private SelectCommandText As String
    Private UpdateCommandText As String
    ''' <summary>
    ''' The *Parameters lists hold, for each placeholder in order, the position of the column in
    ''' Columns. The *Columns lists hold that column's Index, which DoSaveTableDataCommand uses with
    ''' the same i to pick the cell.
    ''' </summary>
    Private UpdateParameters As New List(Of Integer)
    Private UpdateColumns As New List(Of Integer)
    Private InsertCommandText As String
    Private InsertParameters As New List(Of Integer)
    Private InsertColumns As New List(Of Integer)
    ''' <summary>
    ''' Lists every table field quoted by the server's name format. With nameFormat "[{0}]", key Id
    ''' and field Price, and a load command present, this gives "SELECT [Id],[Price] FROM Quotes
    ''' WHERE [Id] IS NULL". LoadTableData then uses only the schema of that reader.
    ''' </summary>
    Public Sub PrepareSelect()
        Dim fields As New StringBuilder
        Dim where As String = Nothing

        Dim nameFormat As String = Database.ServerInfo.ObjectNameFormat

        For i As Integer = 0 To Columns.Count - 1
            With Columns(i)
                If .IsTableField Then
                    If fields.Length > 0 Then
                        fields.Append(",")
                    End If
                    fields.AppendFormat(CultureInfo.InvariantCulture, nameFormat, .Name)
                    ' Only the first key column found goes into the IS NULL filter.
                    If .IsPrimaryKey AndAlso String.IsNullOrEmpty(where) Then
                        where = .Name
                    End If
                End If
            End With
        Next

        ' Without a load command there is no filter, so the SELECT returns the whole table and
        ' LoadTableData reads its rows.
        If String.IsNullOrEmpty(LoadCommandText) Then
            where = Nothing
        Else
            where = " WHERE " & String.Format(CultureInfo.InvariantCulture, nameFormat, where) & " IS NULL"
        End If
        SelectCommandText = String.Format(CultureInfo.InvariantCulture, "SELECT {0} FROM {1}{2}", fields.ToString, TableName, where)
    End Sub
    Public Sub PrepareInsertUpdate()
        Dim ins As New StringBuilder
        Dim val As New StringBuilder
        Dim upd As New StringBuilder
        Dim whr As New StringBuilder

        Me.InsertParameters.Clear()
        Me.UpdateParameters.Clear()

        Dim nameFormat As String = Database.ServerInfo.ObjectNameFormat
        Dim paramFormat As String = Connect.ParameterNameFormat
        For i As Integer = 0 To Me.Columns.Count - 1
            With Me.Columns(i)
                If .IsInsertable Then
                    If ins.Length > 0 Then
                        ins.Append(", ")
                        val.Append(", ")
                    End If
                    ins.AppendFormat(CultureInfo.InvariantCulture, nameFormat, .Name)
                    val.AppendFormat(CultureInfo.InvariantCulture, paramFormat, Me.InsertParameters.Count)
                    Me.InsertParameters.Add(i)
                End If
                If .IsUpdateable Then
                    If upd.Length > 0 Then
                        upd.Append(", ")
                    End If
                    upd.AppendFormat(CultureInfo.InvariantCulture, nameFormat, .Name)
                    upd.Append(" = ")
                    upd.AppendFormat(CultureInfo.InvariantCulture, paramFormat, Me.UpdateParameters.Count)
                    Me.UpdateParameters.Add(i)
                End If
            End With
        Next
        For i As Integer = 0 To Me.Columns.Count - 1
            With Me.Columns(i)
                If .IsPrimaryKey Then
                    If whr.Length > 0 Then
                        whr.Append(" AND ")
                    End If
                    whr.AppendFormat(CultureInfo.InvariantCulture, nameFormat, .Name)
                    whr.Append(" = ")
                    ' Key placeholders continue the numbering after the SET placeholders. This way
                    ' UpdateParameters lists SET columns first and then keys, the same order
                    ' PrepareUpdateCommand uses to create parameters.
                    whr.AppendFormat(CultureInfo.InvariantCulture, paramFormat, Me.UpdateParameters.Count)
                    Me.UpdateParameters.Add(i)
                End If
            End With
        Next
        For i As Integer = 0 To Me.InsertParameters.Count - 1
            Me.InsertColumns.Add(Me.Columns(Me.InsertParameters(i)).Index)
        Next
        For i As Integer = 0 To Me.UpdateParameters.Count - 1
            Me.UpdateColumns.Add(Me.Columns(Me.UpdateParameters(i)).Index)
        Next
        Me.InsertCommandText = String.Format(CultureInfo.InvariantCulture, "INSERT INTO {0} ({1}) VALUES ({2})", Me.TableName, ins.ToString, val.ToString)
        Me.UpdateCommandText = String.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET {1} WHERE {2}", Me.TableName, upd.ToString, whr.ToString)
    End Sub

    'CALCULATED ON COLUMN OR RECORD COUNT:
    Public ReadOnly Property RowCount() As Integer
        Get
            If Cells Is Nothing Then Return 0
            ' Cells is indexed (column, row), so the row count is the second dimension.
            Return Cells.GetLength(1)
        End Get
    End Property
    Public ReadOnly Property ColumnCount() As Integer
        Get
            ' Reports zero columns until rows are loaded. This keeps the connect and disconnect
            ' loops away from a grid that does not exist.
            If Cells Is Nothing Then Return 0
            Return Columns.Count
        End Get
    End Property

    'CALCULATED ON DATABASE LOAD:
    Private Cells(,) As rdCell
    Public Function RowLastUpdate(ByVal row As Integer) As DateTime
        ' Returns the time SetCellChanged recorded, already converted into the table's TimeZone,
        ' or DateTime.MinValue if the row has not changed since load.
        Return _RowLastUpdateTime(row)
    End Function
    ''' <summary>
    ''' These per-row arrays are sized to RowCount by DoLoadTable. In _RowConnectionTimes,
    ''' DateTime.MinValue means the row is not counted as connected.
    ''' </summary>
    Private _RowPrimaryKeyChanges() As Boolean
    Private _RowLastUpdateTime() As DateTime
    Private _RowConnectionTimes() As DateTime
    ''' <summary>
    ''' Used only when the server limits how many rows may be connected at once. ActiveRows holds
    ''' the connected rows, and PendingRows is the queue of rows waiting for a turn.
    ''' </summary>
    Private ActiveRows As New HashSet(Of Integer)
    Private PendingRows As New Queue(Of Integer)
    ''' <summary>
    ''' Moves one row to the back of the queue and connects the row at the front. With active {0,1}
    ''' and pending [2,3], swapping row 0 leaves pending [3,0] and connects row 2.
    ''' </summary>
    Private Sub SwapRow(ByVal row As Integer)
        If PendingRows.Count = 0 Then Exit Sub

        DoDisconnectRow(row)
        PendingRows.Enqueue(row)
        Dim r As Integer = PendingRows.Dequeue
        DoConnectRow(r)
        rdTrace.WriteLine("rdTable.SwapRow {0} {1} {2}", TableName, row, r)
    End Sub
    Private Sub SwapRows()
        If ActiveRows.Count <= 0 Then Exit Sub

        Dim c As Integer = ActiveRows.Count
        Dim items(c - 1) As Integer
        ' Works on a copy because SwapRow removes rows from and adds rows to ActiveRows during the
        ' loop.
        ActiveRows.CopyTo(items, 0, c)
        For i As Integer = 0 To items.Count - 1
            ' Swaps rows connected longer than MaxUpdateTime seconds. With MaxUpdateTime 30, a row
            ' connected at 10:00:00 and checked at 10:00:31 gives 31 > 30, so it is swapped.
            If DateDiff(DateInterval.Second, Me._RowConnectionTimes(items(i)), Now) > Me.Server.MaxUpdateTime Then
                SwapRow(items(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marks the row for the next save. A changed key sets a flag so the save tries an INSERT
    ''' first.
    ''' </summary>
    Friend Sub SetCellChanged(ByVal row As Integer, ByVal column As rdColumn)
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            rdTrace.WriteLine("rdTable.SetCellChanged {0} {1} {2}", TableName, column.Name, row)
        End If
        SyncLock RowsToUpdateLock
            RowsToUpdate.Add(row)
        End SyncLock
        If column.IsPrimaryKey Then
            _RowPrimaryKeyChanges(row) = True
        End If
        ' Local now is converted into the table's TimeZone. DoSaveTableDataCommand later passes
        ' this time to rdCell.DbValue.
        _RowLastUpdateTime(row) = TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, TimeZone)
    End Sub

    Private RowsToUpdateLock As New Object()
    Private RowsToUpdate As New HashSet(Of Integer)

#End Region 'Class Members

#Region " Connect table "

    ''' <summary>
    ''' Concatenated text of the last load-command result. CheckTableTask compares a fresh stamp
    ''' with it to detect a changed task.
    ''' </summary>
    Private CurrentTaskStamp As String
    Private LastCheckTime As DateTime
    ''' <summary>
    ''' Milliseconds; CheckTaskChanges divides by 1000 to compare with elapsed seconds.
    ''' </summary>
    Friend Shared RefreshTaskInterval As Integer
    ''' <summary>
    ''' Set by CheckTableTask and read by DoWork, which turns the current save cycle into a reload.
    ''' </summary>
    Private ReloadTask As Boolean

    'Calculates strings that contain fields values in braces:
    Private Sub UpdateCellStrings(ByVal row As Integer, ByVal col As Integer, ByRef strings() As Object)
        Dim k As Integer
        Dim value As String
        Dim p As Integer
        Dim q As Integer
        For i As Integer = 0 To strings.GetLength(0) - 1
            If Columns(col).Strings.GetValue(i) IsNot Nothing Then
                value = CType(Columns(col).Strings.GetValue(i), String)
                p = value.IndexOf("["c)
                q = value.IndexOf("]"c)
                If p >= 0 AndAlso q > p Then
                    ' The entry is first reset to the template. The caller reuses the same array
                    ' for every row, so this keeps the previous row's values from staying in it.
                    strings(i) = value
                    Do
                        If ColumnIndexes.TryGetValue(value.Substring(p + 1, q - p - 1), k) Then
                            strings.SetValue(CType(strings.GetValue(i), String).Replace(value.Substring(p, q - p + 1), CType(Cells(k, row).Value, String)), i)
                        End If
                        p = value.IndexOf("["c, q + 1)
                        ' Both searches restart after the last closing bracket. The loop ends when
                        ' no further properly ordered pair exists.
                        q = value.IndexOf("]"c, q + 1)
                    Loop Until p < 0 OrElse q <= p
                End If
            End If
        Next
    End Sub
    Private Sub DoConnectTable()
        ' Connecting needs a running server and loaded cells.
        If Not Server.IsOperational OrElse Cells Is Nothing Then Exit Sub

        ' The count restarts and then counts only subscriptions that ConnectData accepts.
        ResetTopicCount()
        Dim strings() As Object
        ' Caps connected rows at MaxUpdateRows when that limit is positive and smaller than the
        ' table. With MaxUpdateRows 5 and 20 rows, rows 0–4 are connected; with 0, all rows are
        ' connected.
        Dim reqRowCount As Integer = If(Server.MaxUpdateRows > 0 AndAlso Server.MaxUpdateRows < RowCount, Server.MaxUpdateRows, RowCount)

        For col As Integer = 0 To ColumnCount - 1
            If Columns(col).Strings IsNot Nothing Then
                ' The template copy is made once per column and reused for all rows, because
                ' UpdateCellStrings resets each templated entry before filling it.
                ReDim strings(Columns(col).Strings.Length - 1)
                Columns(col).Strings.CopyTo(strings, 0)
                For row As Integer = 0 To reqRowCount - 1
                    UpdateCellStrings(row, col, strings)
                    ' A refused cell is skipped while the server is still running. If the server
                    ' has stopped, the whole pass ends and the rotation sets stay empty.
                    If Server.ConnectData(Cells(col, row), strings) Then
                        IncTopicCount()
                        If _RowConnectionTimes(row) = DateTime.MinValue Then _RowConnectionTimes(row) = Now
                    ElseIf Not Server.IsOperational Then 'server was terminated
                        Exit Sub
                    End If
                Next
            End If
        Next
        ' Rotation is set up only when rows were capped. The first MaxUpdateRows rows become
        ' active and the rest are queued in order, for example 5..19 in the case above.
        If Server.MaxUpdateRows > 0 AndAlso Server.MaxUpdateRows < RowCount Then
            For i = 0 To Server.MaxUpdateRows - 1
                Me.ActiveRows.Add(i)
            Next
            For i = Server.MaxUpdateRows To RowCount - 1
                PendingRows.Enqueue(i)
            Next
        End If
    End Sub

#End Region

#Region " Disconnect table "

    Private Sub DoDisconnectTable()
        ' Nothing is done if the server is down or nothing was counted as connected.
        If Not Server.IsOperational OrElse _TopicCount = 0 Then Exit Sub

        PendingRows.Clear()
        ActiveRows.Clear()
        ' Clears every row's connection time and calls DisconnectData for every existing cell,
        ' whatever its Connected flag, before the count is zeroed.
        For row As Integer = 0 To RowCount - 1
            _RowConnectionTimes(row) = DateTime.MinValue
            For col As Integer = 0 To ColumnCount - 1
                If Cells(col, row) IsNot Nothing Then
                    Server.DisconnectData(Cells(col, row))
                End If
            Next
        Next
        ResetTopicCount()
    End Sub

    ''' <summary>
    ''' Unlike DoDisconnectTable, this calls nothing on the server. It only clears rotation state
    ''' and the counter, and DoWork then drops Cells.
    ''' </summary>
    Private Sub DoTerminateTable()
        If Not Server.IsOperational OrElse _TopicCount = 0 Then Exit Sub
        PendingRows.Clear()
        ActiveRows.Clear()
        ResetTopicCount()
    End Sub

#End Region

#Region " Swap row "

    ''' <summary>
    ''' Connects one row the way DoConnectTable does for each row. Refused cells are ignored, and
    ''' the connection time is set even if no cell connected.
    ''' </summary>
    Private Sub DoConnectRow(ByVal row As Integer)

        Dim strings() As Object
        For col As Integer = 0 To ColumnCount - 1
            If Columns(col).Strings IsNot Nothing Then
                ReDim strings(Columns(col).Strings.Length - 1)
                Columns(col).Strings.CopyTo(strings, 0)
                UpdateCellStrings(row, col, strings)
                If Server.ConnectData(Cells(col, row), strings) Then IncTopicCount()
            End If
        Next

        If _RowConnectionTimes(row) = DateTime.MinValue Then _RowConnectionTimes(row) = Now
        ' The row is recorded as active only while rotation is in use, which is signalled by a
        ' non-empty ActiveRows.
        If ActiveRows.Count > 0 Then ActiveRows.Add(row)
    End Sub

    Private Sub DoDisconnectRow(ByVal row As Integer)
        For col As Integer = 0 To ColumnCount - 1
            ' Only cells flagged as connected are disconnected, so the topic count drops once for
            ' each real subscription.
            If Cells(col, row) Is Nothing OrElse Not Cells(col, row).Connected Then Continue For
            Server.DisconnectData(Cells(col, row))
            DecTopicCount()
        Next
        _RowConnectionTimes(row) = DateTime.MinValue
        If ActiveRows.Count > 0 Then ActiveRows.Remove(row)
    End Sub

#End Region

#Region " Load table "

    ''' <summary>
    ''' Runs the SELECT (full rows, or schema only when a load command exists) and then the load
    ''' command for the task rows. It then builds INSERT/UPDATE text and sizes the per-row arrays to
    ''' RowCount. It returns False if an RTD server is down or either query fails; DDE tables load
    ''' even when their server is down.
    ''' </summary>
    Friend Function DoLoadTable() As Boolean

        If Not IsDDE AndAlso Not Server.IsOperational Then Return False

        'Make query:
        Dim readerContext As Object = Nothing
        If Not Connect.ExecuteReader(Of Object)(SelectCommandText, False, AddressOf LoadTableData, readerContext) Then Return False
        If Not String.IsNullOrEmpty(LoadCommandText) AndAlso Not Connect.ExecuteReader(Of Object)(LoadCommandText, False, AddressOf LoadTableTask, readerContext) Then Return False

        Me.PrepareInsertUpdate()
        ' With no rows loaded, RowCount is 0 and these become empty arrays.
        ReDim _RowPrimaryKeyChanges(Me.RowCount - 1)
        ReDim _RowLastUpdateTime(Me.RowCount - 1)
        ReDim _RowConnectionTimes(Me.RowCount - 1)
        Return True
    End Function

    ''' <summary>
    ''' These adapters fit the ExecuteReader callback signature; the context is ignored, and the
    ''' flag tells LoadTableData whether the reader is the task query.
    ''' </summary>
    Private Sub LoadTableData(Of T)(ByVal reader As IDataReader, ByRef context As T)
        LoadTableData(reader, False)
    End Sub
    Private Sub LoadTableTask(Of T)(ByVal reader As IDataReader, ByRef context As T)
        LoadTableData(reader, True)
    End Sub
    ''' <summary>
    ''' Maps table columns to reader ordinals by name and then copies each reader row into a new
    ''' rdCell per column. Columns missing from the reader get cells with value Nothing. The grid
    ''' grows in 1000-row blocks and is trimmed at the end.
    ''' </summary>
    Private Sub LoadTableData(ByVal reader As IDataReader, ByVal isTask As Boolean)
        Dim columnsToIndexes(Columns.Count - 1) As Integer
        Dim schemaTable As DataTable
        Dim colIndex As Integer = 0
        Dim readIndex As Integer
        Dim typeMatches As Boolean
        Dim value As Object
        For colIndex = 0 To Columns.Count - 1
            columnsToIndexes(colIndex) = -1
        Next
        readIndex = 0
        schemaTable = reader.GetSchemaTable
        typeMatches = False
        For Each schemaRow As DataRow In schemaTable.Rows
            If Me.ColumnIndexes.TryGetValue(CStr(schemaRow("ColumnName")), colIndex) Then
                ' DataType is stored as the full type name when the schema gives a Type, otherwise
                ' as its text.
                Me.Columns(colIndex).ColumnType = If(TypeOf schemaRow("DataType") Is Type, (DirectCast(schemaRow("DataType"), Type)).FullName, CStr(schemaRow("DataType")))
                ' Columns returned by the load command are marked as having a default value.
                If isTask Then Me.Columns(colIndex).HasDefaultValue = True
                columnsToIndexes(colIndex) = readIndex
                typeMatches = True
            End If
            readIndex += 1
        Next
        ' A reader sharing no column names with the table loads nothing and leaves Cells
        ' unchanged.
        If Not typeMatches Then Exit Sub

        ' When a load command exists, the plain SELECT pass only records column types; the rows
        ' come from the task pass.
        If Not isTask AndAlso Not String.IsNullOrEmpty(Me.LoadCommandText) Then Exit Sub           ' No task.
        Dim task As New StringBuilder
        Dim currentRowCount As Integer = 0
        Dim loadedRowCount As Integer = -1
        While reader.Read
            loadedRowCount += 1
            ' Stops at LicensedRowCount rows. With a cap of 20 and 25 rows, the 21st read pushes
            ' the index to 20, which is set back to 19 before leaving.
            If loadedRowCount >= LicensedRowCount Then
                loadedRowCount -= 1
                Exit While
            End If
            If loadedRowCount = currentRowCount Then
                currentRowCount += 1000
                If loadedRowCount = 0 Then
                    ' The first row allocates a fresh 1000-row grid; later blocks use Preserve,
                    ' which only the row dimension allows.
                    ReDim Me.Cells(Me.Columns.Count - 1, currentRowCount - 1)
                Else
                    ReDim Preserve Me.Cells(Me.Columns.Count - 1, currentRowCount - 1)
                End If
            End If
            If isTask Then
                For i As Integer = 0 To reader.FieldCount - 1
                    ' Each task row adds its fields separated by ";", and a null adds an empty
                    ' field, so ("ABC", NULL) adds "ABC;;".
                    If Not reader.IsDBNull(i) Then task.Append(reader(i).ToString)
                    task.Append(";")
                Next
            End If
            For colIndex = 0 To Me.Columns.Count - 1
                readIndex = columnsToIndexes(colIndex)
                If readIndex < 0 Then
                    value = Nothing
                ElseIf reader.IsDBNull(readIndex) Then
                    value = Nothing
                Else
                    value = reader.GetValue(readIndex)
                End If
                Me.Cells(colIndex, loadedRowCount) = New rdCell(loadedRowCount, Me.Columns(colIndex), value)
            Next
        End While
        CurrentTaskStamp = task.ToString
        ' Trims the last block to the rows actually read; 20 rows read into a 1000-row block end
        ' as rows 0..19. With no rows read, loadedRowCount stays -1 and nothing is trimmed.
        If loadedRowCount < currentRowCount - 1 Then
            ReDim Preserve Me.Cells(Me.Columns.Count - 1, loadedRowCount)
        End If
        ' Resetting the check time makes CheckTaskChanges wait a full interval after a load.
        LastCheckTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Within RefreshTaskInterval of the last check it returns True without a query. With an
    ''' interval of 5000 and a check 3 seconds ago, nothing runs. Otherwise it reruns the load
    ''' command; False means only that the query failed.
    ''' </summary>
    Public Function CheckTaskChanges() As Boolean
        DateDiff(DateInterval.Second, LastCheckTime, DateTime.Now)
        If RefreshTaskInterval > 0 AndAlso DateDiff(DateInterval.Second, LastCheckTime, DateTime.Now) < RefreshTaskInterval / 1000 Then Return True
        Dim readerContext As Object = Nothing
        If Not String.IsNullOrEmpty(LoadCommandText) AndAlso Not Connect.ExecuteReader(Of Object)(LoadCommandText, False, AddressOf CheckTableTask, readerContext) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Builds the stamp with the same format and row cap as LoadTableData, so an unchanged result
    ''' gives an identical string and no reload.
    ''' </summary>
    Private Sub CheckTableTask(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim sb As New StringBuilder
        Dim loadedRowCount As Integer = -1
        While reader.Read
            loadedRowCount += 1
            If loadedRowCount >= LicensedRowCount Then
                loadedRowCount -= 1
                Exit While
            End If
            For i As Integer = 0 To reader.FieldCount - 1
                If Not reader.IsDBNull(i) Then sb.Append(reader(i).ToString)
                sb.Append(";")
            Next
        End While
        If Not String.Equals(CurrentTaskStamp, sb.ToString, StringComparison.Ordinal) Then
            CurrentTaskStamp = sb.ToString
            ReloadTask = True
        End If
        LastCheckTime = DateTime.Now
    End Sub

#End Region

#Region " Save table "

    Private Sub PrepareInsertCommand(ByVal command As DbCommand)
        command.CommandType = CommandType.Text
        command.CommandText = Me.InsertCommandText
        Dim isMsSql As Boolean = TypeOf command Is System.Data.SqlClient.SqlCommand
        Dim cp As DbParameter
        Dim colDbType As DbType
        For i As Integer = 0 To Me.InsertParameters.Count - 1
            cp = command.CreateParameter
            cp.Direction = ParameterDirection.Input
            cp.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", i)
            colDbType = Me.Columns(Me.InsertParameters(i)).DbType
            cp.DbType = colDbType
            ' When the provider does not keep DbType.Time as set, a SqlClient parameter is
            ' switched to SqlDbType.Time directly.
            If cp.DbType <> colDbType AndAlso colDbType = DbType.Time AndAlso isMsSql Then DirectCast(cp, SqlParameter).SqlDbType = SqlDbType.Time
            command.Parameters.Add(cp)
        Next
    End Sub
    Private Sub PrepareUpdateCommand(ByVal command As DbCommand)
        command.CommandType = CommandType.Text
        command.CommandText = Me.UpdateCommandText
        Dim isMsSql As Boolean = TypeOf command Is System.Data.SqlClient.SqlCommand
        Dim cp As DbParameter
        Dim colDbType As DbType
        For i As Integer = 0 To Me.UpdateParameters.Count - 1
            cp = command.CreateParameter
            cp.Direction = ParameterDirection.Input
            cp.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", i)
            colDbType = Me.Columns(Me.UpdateParameters(i)).DbType
            cp.DbType = colDbType
            If cp.DbType <> colDbType AndAlso colDbType = DbType.Time AndAlso isMsSql Then DirectCast(cp, SqlParameter).SqlDbType = SqlDbType.Time
            command.Parameters.Add(cp)
        Next
    End Sub
    ''' <summary>
    ''' Collects error text for one save pass. Each distinct command text is printed once, and each
    ''' failure lists its parameters as DECLARE lines, with NULL for Nothing or DBNull.
    ''' </summary>
    Private Class ExecuteMessages
        Private sb As New StringBuilder
        Private PrintedCommands As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Friend Sub ProcessException(ByVal tableName As String, ByVal command As DbCommand, ByVal ex As Exception)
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
            Dim value As Object
            For i As Integer = 0 To command.Parameters.Count - 1
                Try
                    value = command.Parameters(i).Value
                Catch iex As Exception
                    ' A parameter whose Value throws is shown with that exception's message
                    ' instead.
                    value = iex.Message
                End Try
                sb.AppendFormat(CultureInfo.InvariantCulture, "DECLARE {0} AS {1} = {2}", command.Parameters(i).ParameterName, command.Parameters(i).DbType.ToString, If(value Is Nothing OrElse IsDBNull(value), "NULL", value.ToString))
                sb.AppendLine()
            Next
            sb.AppendLine()
        End Sub
        Friend ReadOnly Property Message() As String
            Get
                Return sb.ToString
            End Get
        End Property
        Friend ReadOnly Property HasMessage() As Boolean
            Get
                Return sb.Length > 0
            End Get
        End Property
    End Class
    Private Sub DoSaveTable()
        SyncLock RowsToUpdateLock
            ' The lock is held only for the emptiness check; the save itself runs outside it.
            If RowsToUpdate.Count = 0 Then Exit Sub
        End SyncLock
        LastSaveStartTime = DateTime.Now
        ' The update text seeds the command passed to DoSaveTableData, and the INSERT command is
        ' later cloned from it.
        Connect.ExecuteCommand(Of Object)(UpdateCommandText, False, AddressOf DoSaveTableData, Me)
        LastSaveFinishTime = DateTime.Now
        ' Whole milliseconds of this save are added to the total that AvgSaveRowTime divides.
        TotalSaveRowTime += CInt((LastSaveFinishTime - LastSaveStartTime).TotalMilliseconds)
    End Sub
    ''' <summary>
    ''' Takes a snapshot of pending rows and removes each row from the set before saving it, so a
    ''' change arriving mid-save marks the row again. Rows changed during a pass are picked up by up
    ''' to ten passes while State stays Saving.
    ''' </summary>
    Private Sub DoSaveTableData(Of T)(ByVal updateCommand As DbCommand, ByRef context As T)
        Me.PrepareUpdateCommand(updateCommand)
        Dim insertCommand As DbCommand = Nothing
        Try
            Dim sb As New ExecuteMessages
            Dim repeatCount As Integer = 0
            Dim rows() As Integer
            SyncLock RowsToUpdateLock
                rows = RowsToUpdate.ToArray
            End SyncLock
            Do While rows.Length > 0
                For i As Integer = 0 To rows.Length - 1
                    TotalSaveRowCount += 1
                    Dim row As Integer = rows(i)
                    SyncLock RowsToUpdateLock
                        RowsToUpdate.Remove(row)
                    End SyncLock

                    CurrentRow = row
                    If DataProcessor IsNot Nothing Then
                        Try
                            ' A False answer skips the row. An exception from the processor is
                            ' ignored and the row is saved anyway.
                            Dim b As Boolean = DataProcessor.ProcessRow(Me)
                            If Not b Then Continue For
                        Catch ex As Exception

                        End Try
                    End If

                    Dim recordNotSaved As Boolean = False
                    ' History tables and rows whose key changed try an INSERT first. Only a 0
                    ' result (no row affected, or a key violation) goes on to the UPDATE; any
                    ' other result, success included, ends the row here.
                    If Me.IsHistory OrElse _RowPrimaryKeyChanges(row) Then
                        If insertCommand Is Nothing Then
                            insertCommand = dbConnect.CloneCommand(updateCommand)
                            Me.PrepareInsertCommand(insertCommand)
                        End If
                        'execute insert
                        If Me.DoSaveTableDataCommand(insertCommand, Me.InsertParameters, Me.InsertColumns, row, sb) <> 0 Then recordNotSaved = True
                    End If
                    ' An UPDATE affecting no rows, or hitting a key violation, falls back to an
                    ' INSERT, whose result is not checked.
                    If Not recordNotSaved AndAlso Me.DoSaveTableDataCommand(updateCommand, Me.UpdateParameters, Me.UpdateColumns, row, sb) = 0 Then
                        'потерялась строка (отсутствует ключевое поле)
                        If insertCommand Is Nothing Then
                            insertCommand = dbConnect.CloneCommand(updateCommand)
                            Me.PrepareInsertCommand(insertCommand)
                        End If
                        'execute insert
                        Me.DoSaveTableDataCommand(insertCommand, Me.InsertParameters, Me.InsertColumns, row, sb)
                    End If
                Next
                ' A state change made while saving, such as LoadAsync or TerminateAsync, ends the
                ' loop after the current pass so DoWork can move on.
                If State <> TableState.Saving Then Exit Do
                repeatCount += 1
                If repeatCount = 10 Then Exit Do
                SyncLock RowsToUpdateLock
                    rows = RowsToUpdate.ToArray
                End SyncLock
            Loop
            If sb.HasMessage Then Connect.LastMessage &= sb.Message
        Finally
            ' The cloned INSERT command is disposed here, even after an exception.
            If insertCommand IsNot Nothing Then insertCommand.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Возвращает 1, в случае успеха,
    ''' 0, в случае повторяемой первичной ошибки PRIMARY KEY VIOLATION,
    '''-1 в случае отсутствия значения ключевого поля
    ''' </summary>
    ''' <param name="command">Блядь, понятно что.</param>
    ''' <param name="parameters">Список параметров</param>
    ''' <param name="columns">Список колонок, соответствующих каждому параметру с одинаковым индексом</param>
    ''' <param name="row">Сохраняемая строка</param>
    ''' <param name="messageBuilder">Служебный класс, формирующий сообщения об ошибках</param>
    ''' <returns>1 в случае успеха; 0 в случае повторяемой первичной ошибки PRIMARY KEY VIOLATION; - 1 в случае отсутствия значения ключевой колонки</returns>
    Private Function DoSaveTableDataCommand(ByVal command As DbCommand, ByVal parameters As List(Of Integer), ByVal columns As List(Of Integer), ByVal row As Integer, ByVal messageBuilder As ExecuteMessages) As Integer
        ' Binds each parameter from its cell's DbValue. A DateTime value replaces the time passed
        ' to later cells, so cells after a date column see that date instead of the row's update
        ' time.
        Dim lastUpdate As DateTime = Me.RowLastUpdate(row)
        For i As Integer = 0 To parameters.Count - 1
            Dim conVal As Object = Me.Cells(columns(i), row).DbValue(lastUpdate)
            ' A null in a non-nullable column returns -1 without running the command.
            If Not Me.Columns(columns(i)).IsNullable AndAlso IsDBNull(conVal) Then
                Return -1
            End If
            If TypeOf conVal Is DateTime Then
                lastUpdate = CDate(conVal)
            End If
            command.Parameters(i).Value = conVal
        Next
        Try
            Dim rows As Integer = command.ExecuteNonQuery
            If rows > 0 Then
                ' A successful write clears the key-change flag, so later saves of this row use
                ' UPDATE first.
                Me._RowPrimaryKeyChanges(row) = False
                Return 1
            Else
                Return 0
            End If
        Catch iex As Exception
            If DbServer.IsPrimaryKeyViolation(iex, Me.Database.ServerInfo.ServerType) Then Return 0
            messageBuilder.ProcessException(Me.TableName, command, iex)
            ' Errors other than a key violation are logged and give -2, which callers treat as
            ' neither success nor a retry case.
            Return -2
        End Try
    End Function
#End Region

#Region " Background worker "

    Friend ReadOnly Property IsBusy() As Boolean
        Get
            Return Worker.IsBusy
        End Get
    End Property

    'ReconnectAsync: reconnect table and refresh cell strings (no reload)
    Friend Sub ReconnectAsync()
        ' The state is set even while the worker is busy. If DoWork has already passed its checks,
        ' WorkCompleted sees Reconnecting and starts the worker again.
        State = TableState.Reconnecting
        AppMessage.Add(Me, "Table {0} reconnecting...", Table)
        If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} reconnecting...", TableName)
        If Not Worker.IsBusy Then Worker.Start(Me)
    End Sub

    'LoadAsync: load table and reconnect
    Friend Sub LoadAsync()
        ' A second load request while loading is ignored. If the worker is busy, the running
        ' DoWork may still see Loading at one of its later state checks.
        If State = TableState.Loading Then Exit Sub

        State = TableState.Loading
        AppMessage.Add(Me, "Table {0} loading...", Table)
        If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} loading...", TableName)
        If Not Worker.IsBusy Then Worker.Start(Me)
    End Sub

    Private NoDataCycleCount As Integer = 0
    'SaveAsync: if data is changed, save table then reconnect
    'Else: reconnect table (refresh cell strings)
    Friend Sub SaveAsync()
        Dim count As Integer
        SyncLock RowsToUpdateLock
            count = RowsToUpdate.Count
        End SyncLock
        If count = 0 Then
            NoDataCycleCount += 1
            If NoDataCycleCount > 5 AndAlso Not rdTrace.SavingStopped Then rdTrace.SavingStopped = True
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then rdTrace.WriteLine("rdTable.SaveAsync {0} RowsToUpdate.Count = 0", TableName)
        Else
            NoDataCycleCount = 0
            rdTrace.SavingStopped = False
        End If
        ' Loading, reconnecting and terminating take priority over a save request.
        If State = TableState.Loading OrElse State = TableState.Reconnecting OrElse State = TableState.Terminating Then
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then rdTrace.WriteLine("rdTable.SaveAsync {0} State {1}", TableName, State)
            Exit Sub
        End If

        State = TableState.Saving
        NotifyPropertyChanged("PendingRowCount")
        If Worker.IsBusy Then
            If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then rdTrace.WriteLine("rdTable.SaveAsync {0} Worker.IsBusy", TableName)
            Exit Sub
        End If

        Worker.Start(Me)
    End Sub

    'TerminateAsync: remove references to rdServer.
    Friend Sub TerminateAsync()
        ' Repeated terminate requests are ignored. If the worker is busy, the running save loop
        ' stops on the state change and DoWork's later checks see Terminating.
        If State = TableState.Terminating Then
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("rdTable.TerminateAsync", Me, "Terminating")
            Exit Sub
        End If

        State = TableState.Terminating
        AppMessage.Add(Me, "Table {0} stopping...", Table)
        If Worker.IsBusy Then
            If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("rdTable.TerminateAsync", Me, "Worker.IsBusy")
            Exit Sub
        End If

        If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("rdTable.TerminateAsync", Me, "Worker.Start")
        Worker.Start(Me)
    End Sub

    ''' <summary>
    ''' Runs on the worker. It always saves first, so pending changes are written before any reload
    ''' or terminate, then acts on whatever State holds at each later check.
    ''' </summary>
    Private Function DoWork(ByVal value As Object) As Object
        Dim tracingSaving As Boolean = False
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            tracingSaving = True
            rdTrace.WriteLine("rdTable.DoWork {0} started", DirectCast(value, rdTable).TableName)
        End If
        DoSaveTable()
        ' Rotation is skipped when terminating because the rows are about to be released.
        If State <> TableState.Terminating Then SwapRows()
        If State = TableState.Saving Then
            ' The load command is checked only in a save cycle; a changed stamp turns the cycle
            ' into a reload.
            CheckTaskChanges()
            If ReloadTask Then
                State = TableState.Loading
                ReloadTask = False
            End If
        End If
        If State = TableState.Loading Then
            ' A reload disconnects and drops the old grid, then reconnects only if the new load
            ' succeeded.
            DoDisconnectTable()
            Cells = Nothing
            If DoLoadTable() Then DoConnectTable()
        End If
        If State = TableState.Terminating Then
            DoTerminateTable()
            Cells = Nothing
        ElseIf State = TableState.Reconnecting Then
            DoConnectTable()
            ' Reconnected tells WorkCompleted that the reconnect actually ran, which it reports as
            ' Loaded.
            State = TableState.Reconnected
        End If
        If tracingSaving Then rdTrace.WriteLine("rdTable.DoWork {0} finished", DirectCast(value, rdTable).TableName)
        Return value
    End Function

    ''' <summary>
    ''' Runs when DoWork finishes. It maps Loading to Loaded, Saving to Saved, Reconnected to Loaded
    ''' and Terminating to Terminated, refreshes bound properties and calls the parent callback;
    ''' exceptions, including the callback's, are reported and swallowed.
    ''' </summary>
    Private Sub WorkCompleted(ByVal result As Object)
        Dim tracingSaving As Boolean = False
        If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
            rdTrace.WriteLine("rdTable.WorkCompleted {0} started", TableName)
            tracingSaving = True
        End If
        Try
            NotifyPropertyChanged("PendingRowCount")
            NotifyPropertyChanged("LastSave")
            NotifyPropertyChanged("AvgSaveRowTime")
            ' Copies the connection's last message into Status. Nothing restores the computed
            ' status text.
            Status = Connect.LastMessage
            If Connect.LastMessage IsNot Nothing Then AppMessage.Add(Me, Connect.LastMessage)
            Select Case State
                Case TableState.Loading
                    NotifyPropertyChanged("RowCount")
                    NotifyPropertyChanged("ColumnCount")
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Loaded
                    AppMessage.Add(Me, "Table {0} loaded", Table)
                    If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} loaded", TableName)
                Case TableState.Saving
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Saved
                Case TableState.Reconnected
                    NotifyPropertyChanged("TopicCount")
                    State = TableState.Loaded
                    AppMessage.Add(Me, "Table {0} reconnected", Table)
                    If rdTrace.TraceSaving.Enabled Then rdTrace.WriteLine("Table {0} reconnected", TableName)
                Case TableState.Terminating
                    State = TableState.Terminated
            End Select
            NotifyPropertyChanged("Status")
            ParentWorkCompleted.Invoke(result)
        Catch ex As Exception
            AppMessage.Add(Me, ex.Message)
            rdTrace.WriteLine("rdTable.WorkCompleted {0} exception: {1}", TableName, ex.Message)
        End Try
        If tracingSaving Then rdTrace.WriteLine("rdTable.WorkCompleted {0} finished", TableName)
        ' Restarts the worker for a reconnect requested while the previous run was already past
        ' its state checks.
        If State = TableState.Reconnecting AndAlso Not Worker.IsBusy Then Worker.Start(Me)
    End Sub

#End Region

#Region " IDisposable Support "

    Private disposedValue As Boolean

    'IDisposable

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The worker is disposed at most once, and only from Dispose(); the flag is set on every
        ' call.
        If Not Me.disposedValue Then
            If disposing AndAlso Not Worker Is Nothing Then
                If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("rdTable.Dispose", Me, "Worker.Dispose")
                Worker.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
