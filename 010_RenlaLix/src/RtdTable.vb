' Holds one real-time data table: its source settings (a web data provider, or a database reached
' through a provider name and connection string), its refresh schedule and status, and its rows,
' columns and synonyms, each keyed without regard to case. GetRow creates rows on demand and
' stores each new one twice: in the row dictionary and in a pending list that GetNewRows drains in
' batches. Each new row also passes the table to DataManager. Row licensing uses a row limit
' shared by all tables, computed once from the registered product code. TryLockRowLicense grants
' or refuses a licence, and UnlockRowLicense releases one and hands it to a waiting row. LastError
' stamps LastUpdate, which topics compare against to decide when to re-read values.
Imports System.Reflection
Imports System.Runtime.InteropServices

Friend Class RtdTable

#Region "Constructors"
    Friend Sub New(ByVal tableName As String)
        _TableName = tableName
        ' CalculateRowCount always sets the limit to 20 or more, never back to 19, so 19 works as
        ' a "not yet calculated" mark: the first table built does the calculation and every later
        ' table reuses the result.
        If MaxLicensedRowCount = 19 Then CalculateRowCount()
    End Sub
#End Region

#Region "Properties"
    Private _TableName As String
    Friend ReadOnly Property TableName() As String
        Get
            Return _TableName
        End Get
    End Property

    Private _DatabaseTableName As String
    Friend Property DatabaseTableName() As String
        Get
            Return _DatabaseTableName
        End Get
        Set(ByVal value As String)
            _DatabaseTableName = value
        End Set
    End Property

    ''' <summary>
    ''' The three source checks overlap: a table with a DataProvider and also a provider name and
    ''' connection string counts as both web and database. Only a table with neither kind of source
    ''' is an error table.
    ''' </summary>
    Friend ReadOnly Property IsErrorTable() As Boolean
        Get
            Return (DataProvider Is Nothing) AndAlso (String.IsNullOrEmpty(ProviderName) OrElse String.IsNullOrEmpty(ConnectionString))
        End Get
    End Property

    Friend ReadOnly Property IsWebTable() As Boolean
        Get
            Return DataProvider IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property IsDbTable() As Boolean
        Get
            Return Not String.IsNullOrEmpty(ProviderName) AndAlso Not String.IsNullOrEmpty(ConnectionString)
        End Get
    End Property

    Private _DataProvider As IDataProvider
    Friend Property DataProvider() As IDataProvider
        Get
            Return _DataProvider
        End Get
        Set(ByVal value As IDataProvider)
            _DataProvider = value
        End Set
    End Property

    Private _DataManager As DataManager
    Friend Property DataManager() As DataManager
        Get
            Return _DataManager
        End Get
        Set(value As DataManager)
            _DataManager = value
        End Set
    End Property

    Private _DatabaseTable As dbTable
    Friend Property DatabaseTable() As dbTable
        Get
            Return _DatabaseTable
        End Get
        Set(value As dbTable)
            _DatabaseTable = value
        End Set
    End Property

    Private _ServerType As DbServerType = DbServerType.NotInitialized
    Friend ReadOnly Property ServerType() As DbServerType
        Get
            ' Resolved on the first read and cached from then on, so later changes to ProviderName
            ' or ConnectionString do not change it. If GetServerType itself returns
            ' NotInitialized, the next read asks again.
            If _ServerType = DbServerType.NotInitialized Then _ServerType = DbServerFinder.GetServerType(ProviderName, ConnectionString)
            Return _ServerType
        End Get
    End Property

    Private _LastUpdate As Date
    Friend Property LastUpdate() As Date
        Get
            Return _LastUpdate
        End Get
        Set(ByVal value As Date)
            _LastUpdate = value
        End Set
    End Property

    Private _LastError As Integer
    Friend Property LastError() As Integer
        Get
            Return _LastError
        End Get
        Set(ByVal value As Integer)
            _LastError = value
            Select Case _LastError
                Case 0
                    LastMessage = String.Empty
            End Select
            LastUpdate = Date.Now
        End Set
    End Property

    Private _LastMessage As String = String.Empty
    Friend Property LastMessage() As String
        Get
            Return _LastMessage
        End Get
        Set(ByVal value As String)
            _LastMessage = value
        End Set
    End Property

    Private _InQueue As Boolean
    Friend Property InQueue() As Boolean
        Get
            Return _InQueue
        End Get
        Set(ByVal value As Boolean)
            _InQueue = value
        End Set
    End Property

    Private _FieldsSql As String
    Friend Property FieldsSql() As String
        Get
            Return _FieldsSql
        End Get
        Set(ByVal value As String)
            _FieldsSql = value
        End Set
    End Property

    Private _IsLicensed As Boolean
    Friend Property IsLicensed() As Boolean
        Get
            Return _IsLicensed
        End Get
        Set(ByVal value As Boolean)
            _IsLicensed = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every table in the process, and 19 is the "not calculated" mark checked in the
    ''' constructor.
    ''' </summary>
    Private Shared _MaxLicensedRowCount As Integer = 19
    Private Shared Property MaxLicensedRowCount() As Integer
        Get
            Return _MaxLicensedRowCount
        End Get
        Set(ByVal value As Integer)
            _MaxLicensedRowCount = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 20 rows. When the registry check fails, a major assembly version of 4 or higher
    ''' with days left raises the limit to 10000. When the check passes, the verified product number
    ''' picks the limit, and an unlisted number keeps 20. For example, a verified code with product
    ''' 146 gives 510, while 148 stays at 20.
    ''' </summary>
    Private Shared Sub CalculateRowCount()
        'Calculate Row Count limit for using product
        Dim codeType As Integer = 0
        If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
            ' A code that cannot be parsed is swallowed here and leaves codeType at 0, which no
            ' case matches, so a registered installation with such a code keeps the 20-row limit.
            Try
                Dim code As New PCode(DbRegRegistry.ProductCode)
                If code.VerifyCode() Then
                    codeType = code.Product
                End If
            Catch ex As Exception
            End Try
        End If

        MaxLicensedRowCount = 20
        If Not DbRegRegistry.IsCodeOK() Then
            If Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 AndAlso DbRegFunctions.GetDaysLeft() > 0 Then
                MaxLicensedRowCount = 10000
            End If
        Else
            Select Case codeType
                Case 145 'Up to 50 rows
                    MaxLicensedRowCount = 50
                Case 146 'Up to 510 rows
                    MaxLicensedRowCount = 510
                Case 147 'Up to 1000 rows
                    MaxLicensedRowCount = 1000
                Case 149 'Unlimited
                    MaxLicensedRowCount = 1000000
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The lock is shared, so licence changes in all tables are serialized. The two counters belong
    ''' to each instance, though, so each table counts its own rows against the shared limit: with a
    ''' limit of 20, two tables can license 20 rows each.
    ''' </summary>
    Private Shared LicenseLock As New Object
    Private LicensedRowCount As Integer
    Private NonLicensedRowCount As Integer

    ''' <summary>
    ''' Calling this on a row that is already licensed does nothing, so a row is never counted
    ''' twice. At the limit the row stays unlicensed and is counted as waiting. For example, with a
    ''' limit of 20 and 20 rows licensed, the 21st request leaves LicensedRowCount at 20 and sets
    ''' NonLicensedRowCount to 1.
    ''' </summary>
    Friend Sub TryLockRowLicense(ByVal row As RtdRow)
        SyncLock LicenseLock
            If Not row.IsLicensed Then
                If LicensedRowCount >= MaxLicensedRowCount Then
                    NonLicensedRowCount += 1
                    If RtdConfiguration.TraceLicensing Then
                        RtdTrace.TraceTryLockRowLicense(row.RowID, "No", LicensedRowCount, NonLicensedRowCount)
                    End If
                Else
                    row.IsLicensed = True
                    LicensedRowCount += 1
                    If RtdConfiguration.TraceLicensing Then
                        RtdTrace.TraceTryLockRowLicense(row.RowID, "Yes", LicensedRowCount, NonLicensedRowCount)
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Undoes TryLockRowLicense for one row. Releasing a licensed row frees a slot, which goes to
    ''' the first other unlicensed row in dictionary order whose LicenseRequired is true. The
    ''' released row is skipped by reference because it may still be in _Rows. Stamping that
    ''' promoted row's LastRowUpdate makes its topics report new data. Releasing an unlicensed row
    ''' only takes it off the waiting count.
    ''' </summary>
    Friend Sub UnlockRowLicense(ByVal row As RtdRow)
        Dim update As Boolean = False
        SyncLock LicenseLock
            If row.IsLicensed Then
                row.IsLicensed = False
                LicensedRowCount -= 1
                If RtdConfiguration.TraceLicensing Then
                    RtdTrace.TraceUnlockRowLicense(row.RowID, "Yes", LicensedRowCount, NonLicensedRowCount)
                End If
                If NonLicensedRowCount > 0 Then
                    For Each r As RtdRow In _Rows.Values
                        If Not r.IsLicensed AndAlso r.LicenseRequired() AndAlso Not ReferenceEquals(r, row) Then
                            r.IsLicensed = True
                            r.LastRowUpdate = Now
                            LicensedRowCount += 1
                            NonLicensedRowCount -= 1
                            If RtdConfiguration.TraceLicensing Then
                                RtdTrace.TraceUnlockRowLicense(r.RowID, "Add", LicensedRowCount, NonLicensedRowCount)
                            End If
                            update = True
                            Exit For
                        End If
                    Next
                End If
            Else
                NonLicensedRowCount -= 1
                If RtdConfiguration.TraceLicensing Then
                    RtdTrace.TraceUnlockRowLicense(row.RowID, "No", LicensedRowCount, NonLicensedRowCount)
                End If
            End If
        End SyncLock
        ' Runs after the lock has been released, and only when a waiting row was promoted, so the
        ' refresh callback never executes while holding LicenseLock.
        If update Then DataManager.UpdateExcel.Invoke()
    End Sub
#End Region

#Region "Objects used in refresh"
    ''' <summary>
    ''' The default refresh interval is one hour. The data and load windows default to the whole day
    ''' (0 to 24 hours).
    ''' </summary>
    Private _RefreshInterval As TimeSpan = New TimeSpan(1, 0, 0)
    Friend Property RefreshInterval() As TimeSpan
        Get
            Return _RefreshInterval
        End Get
        Set(ByVal value As TimeSpan)
            _RefreshInterval = value
        End Set
    End Property

    Private _NextRequestDelay As Integer = 1000
    Friend Property NextRequestDelay() As Integer
        Get
            Return _NextRequestDelay
        End Get
        Set(ByVal value As Integer)
            _NextRequestDelay = value
        End Set
    End Property

    Private _DataStartTime As New TimeSpan(0, 0, 0)
    Friend Property DataStartTime() As TimeSpan
        Get
            Return _DataStartTime
        End Get
        Set(ByVal value As TimeSpan)
            _DataStartTime = value
        End Set
    End Property

    Private _DataEndTime As New TimeSpan(24, 0, 0)
    Friend Property DataEndTime() As TimeSpan
        Get
            Return _DataEndTime
        End Get
        Set(ByVal value As TimeSpan)
            _DataEndTime = value
        End Set
    End Property

    Private _LoadEndTime As New TimeSpan(24, 0, 0)
    Friend Property LoadEndTime() As TimeSpan
        Get
            Return _LoadEndTime
        End Get
        Set(ByVal Value As TimeSpan)
            _LoadEndTime = Value
        End Set
    End Property

    Private _LoadOnSaturday As Integer = 1
    Friend Property LoadOnSaturday() As Integer
        Get
            Return _LoadOnSaturday
        End Get
        Set(ByVal value As Integer)
            _LoadOnSaturday = value
        End Set
    End Property

    Private _LoadOnSunday As Integer = 1
    Friend Property LoadOnSunday() As Integer
        Get
            Return _LoadOnSunday
        End Get
        Set(ByVal value As Integer)
            _LoadOnSunday = value
        End Set
    End Property

    Friend Enum AuthProviders
        None
        Yahoo
    End Enum

    Private _AuthProvider As AuthProviders
    Friend Property AuthProvider() As AuthProviders
        Get
            Return _AuthProvider
        End Get
        Set(ByVal value As AuthProviders)
            _AuthProvider = value
        End Set
    End Property

    Private _ProviderName As String
    Friend Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
        Set(ByVal value As String)
            _ProviderName = value
        End Set
    End Property

    Private _ConnectionString As String
    Friend Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property

    Private _DefaultSchema As String
    Friend Property DefaultSchema() As String
        Get
            Return _DefaultSchema
        End Get
        Set(ByVal value As String)
            _DefaultSchema = value
        End Set
    End Property
#End Region

#Region "New Rows"
    Private Shared NewRowsLock As New Object
    Private NewRows As New List(Of RtdRow)

    ''' <summary>
    ''' The copy and the clear happen under the same lock, so each row that GetRow queues is
    ''' returned exactly once. Rows added while a batch is being drained land in the next batch.
    ''' </summary>
    Friend Function GetNewRows() As RtdRow()
        SyncLock NewRowsLock
            GetNewRows = NewRows.ToArray()
            NewRows.Clear()
        End SyncLock
    End Function

    ''' <summary>
    ''' RowsLock is shared, so this count waits on row changes in every table, not only this one.
    ''' </summary>
    Friend ReadOnly Property RowCount() As Integer
        Get
            SyncLock RowsLock
                Return _Rows.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Returns a copied array, so callers can enumerate it while rows are added or removed.
    ''' </summary>
    Friend Function GetRows() As RtdRow()
        SyncLock RowsLock
            GetRows = _Rows.Values.ToArray
        End SyncLock
    End Function

#End Region

#Region "Rows"
    Private Shared RowsLock As New Object
    ''' <summary>
    ''' Row IDs ignore case: "ABC" and "abc" address the same row.
    ''' </summary>
    Private _Rows As New Dictionary(Of String, RtdRow)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Property Rows() As IDictionary(Of String, RtdRow)
        Get
            Return _Rows
        End Get
    End Property
#End Region

#Region "Synonyms"
    Private _Synonyms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property Synonyms() As IDictionary(Of String, String)
        Get
            Return _Synonyms
        End Get
    End Property
#End Region

#Region "Columns"
    Private _Columns As New Dictionary(Of String, RtdColumn)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Property Columns() As IDictionary(Of String, RtdColumn)
        Get
            Return _Columns
        End Get
    End Property

    ''' <summary>
    ''' Creates a column the first time its name is asked for. Clearing FieldsSql forces any cached
    ''' field list to be rebuilt so it includes the new column. Names ignore case, so "Bid" and
    ''' "BID" return the same column.
    ''' </summary>
    Friend Function GetColumn(ByVal columnName As String) As RtdColumn
        Dim column As RtdColumn = Nothing
        If Not Columns.TryGetValue(columnName, column) Then
            column = New RtdColumn(columnName)
            Columns.Add(columnName, column)
            FieldsSql = Nothing
        End If
        Return Columns(columnName)
    End Function
#End Region

#Region "Rows Management"
    ''' <summary>
    ''' An existing row is returned as it is. A new row is built from the keys. For a web table, a
    ''' row without a DataFilePrefix is thrown away and Nothing is returned; it is not stored, so
    ''' the next call with the same ID builds it again, and callers must expect Nothing. Every row
    ''' that is stored triggers DataManager.Add(Me).
    ''' </summary>
    Friend Function GetRow(ByVal rowID As String, ByRef keys As Array) As RtdRow
        Dim row As RtdRow = Nothing
        If Not _Rows.TryGetValue(rowID, row) Then
            If RtdConfiguration.TraceLicensing Then
                RtdTrace.TraceGetNewRow(rowID, LicensedRowCount, NonLicensedRowCount)
            End If
            row = New RtdRow(Me, rowID, keys)
            If IsWebTable AndAlso String.IsNullOrEmpty(row.DataFilePrefix) Then
                'Unknown file prefix - skip row
                Return Nothing
            End If
            SyncLock RowsLock
                _Rows.Add(rowID, row)
            End SyncLock
            SyncLock NewRowsLock
                NewRows.Add(row)
            End SyncLock
            DataManager.Add(Me)
        End If
        Return row
    End Function

    ''' <summary>
    ''' Unknown IDs are ignored. A row whose LastUpdate is still MinValue is also taken out of the
    ''' pending list, so GetNewRows does not return a row that has been removed. Licence counters
    ''' are not changed here; that is UnlockRowLicense's job.
    ''' </summary>
    Friend Sub RemoveRow(ByVal rowId As String)
        Dim row As RtdRow = Nothing
        If _Rows.TryGetValue(rowId, row) Then
            If row.LastUpdate = Date.MinValue Then
                SyncLock NewRowsLock
                    NewRows.Remove(row)
                End SyncLock
            End If
            SyncLock RowsLock
                _Rows.Remove(rowId)
            End SyncLock
        End If
    End Sub
#End Region

End Class
