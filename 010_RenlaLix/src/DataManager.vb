''' <summary>
''' This is a singleton class that adds RTDTables to the download queue,
''' and performs the downloads, one at a time. Performing the downloads
''' one at a time is a huge performance win. The parallel downloading
''' that results from launching one thread per RTDTable is very inefficient.
''' </summary>
Friend MustInherit Class DataManager
    Implements IDisposable

    ''' <summary>
    ''' Once loaded, assign each RtdRow from this table to Excel.
    ''' </summary>
    ''' <param name="table">The RtdTable to update.</param>
    ''' <remarks>The RtdTable must already be locked by the current thread.</remarks>
    Friend UpdateExcel As UpdateExcelDelegate

    ''' <summary>
    ''' The lock is Shared, so every DataManager instance takes the same lock for Add,
    ''' ServerTerminate and the completion handler. It guards LoadQueue and each table's InQueue
    ''' flag. The Worker is per instance.
    ''' </summary>
    Private Shared RunLock As New Object
    Private Worker As System.ComponentModel.BackgroundWorker
    Private LoadQueue As New Queue(Of RtdTable)

    ''' <summary>
    ''' If no update is necessary, background retrieve of our row.
    ''' </summary>
    ''' <param name="row">The row to cache.</param>
    ''' <remarks>
    ''' Background retrieves do not allocate storage. Just update the cache.
    ''' The RtdTable that contains the row must already be locked by the current thread.
    ''' </remarks>
    Friend MustOverride Sub LoadFromCache(ByVal row As RtdRow)

    ''' <summary>
    ''' Do the download operation. The download may result in any amount
    ''' of data delivered to Excel.
    ''' </summary>
    ''' <param name="table">The RtdTable containing the query to run.</param>
    ''' <param name="worker">The BackgroundWorker invoking this method.</param>
    ''' <remarks>The RtdTable must not be locked by the current thread.</remarks>
    Friend MustOverride Sub DoLoad(ByVal table As RtdTable, ByVal worker As System.ComponentModel.BackgroundWorker)

    ''' <summary>
    ''' DoWork runs DoLoad on a thread-pool thread. RunWorkerCompleted is raised on the thread that
    ''' started the worker when that thread has a synchronization context.
    ''' </summary>
    Friend Sub New(ByVal UpdateExcel As UpdateExcelDelegate)
        Me.Worker = New System.ComponentModel.BackgroundWorker()
        Me.Worker.WorkerSupportsCancellation = True
        AddHandler Me.Worker.DoWork, AddressOf Worker_DoWork
        AddHandler Me.Worker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
        Me.UpdateExcel = UpdateExcel
    End Sub

    Friend Sub ServerTerminate()
        SyncLock RunLock
            ' The queue is cleared first so the completion handler finds nothing to restart.
            ' CancelAsync only sets CancellationPending, so the running DoLoad stops only if it
            ' checks the worker it was given.
            Me.LoadQueue.Clear()
            Try
                If Me.Worker.IsBusy Then
                    Me.Worker.CancelAsync()
                End If
            Catch ex As System.InvalidOperationException
                ' Invalid operation exceptions can occur on Cancel.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Add a table to the download queue, unless it's a duplicate.
    ''' </summary>
    ''' <param name="table">The table to add.</param>
    ''' <remarks>
    ''' This uses a global lock on downloading, inherently serializing
    ''' the request and throttling backend bandwidth. This works for
    ''' relatively few queries per refresh period, which is the target
    ''' market.
    ''' </remarks>
    Friend Sub Add(ByVal table As RtdTable)
        SyncLock RunLock
            If table.InQueue Then
                ' It's already downloading. It will load all pending rows
                ' when it finishes, so don't enqueue a second copy.
                Return
            End If
            ' Nothing here resets LastError, so a table with a nonzero LastError is skipped until
            ' something else clears it.
            If table.LastError <> 0 Then
                ' An error occured, so don't retry now. The next update
                ' requested by the user will cause another try.
                Return
            End If
            If RtdConfiguration.TraceDownload Then
                RtdTrace.TraceDownloadQueue(table)
            End If
            ' The flag is set before the table is queued or started. Any further Add for this
            ' table returns early until the completion handler clears the flag.
            table.InQueue = True
            ' The busy test and the start or enqueue happen under RunLock. The completion handler
            ' dequeues under the same lock, so no table is left waiting while the worker is idle.
            If (Me.Worker.IsBusy) Then
                Me.LoadQueue.Enqueue(table)
            Else
                Me.Worker.RunWorkerAsync(table)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Do the actual work of background retrieval.
    ''' No need for thread synchronization here.
    ''' The Worker only runs one job at a time.
    ''' </summary>
    ''' <param name="sender">The backgroundWorker that invoked the sub.</param>
    ''' <param name="e">State of the worker.</param>
    ''' <remarks>
    ''' When this sub is called, the RtdTable must not be locked by the current thread.
    ''' When this sub is complete, the DoLoad function may have locked one or more RtdRows.
    ''' If so, they will be COM threading locked by the calling thread. They must be 
    ''' unlocked by the calling thread with UnLockTable before they are definitively updated
    ''' to Excel.
    ''' </remarks>
    Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' The table is passed through as the result so the completion handler knows which table to
        ' clear InQueue on.
        e.Result = e.Argument
        If e.Argument IsNot Nothing Then
            Dim table As RtdTable = DirectCast(e.Argument, RtdTable)
            ' DoLoad gets the worker so it can poll CancellationPending during a long download.
            Try
                DoLoad(table, CType(sender, System.ComponentModel.BackgroundWorker))
            Catch
                ' The completion handler cannot read Result after a failure, so clear InQueue here.
                SyncLock RunLock
                    table.InQueue = False
                End SyncLock
                Throw
            End Try
        End If
    End Sub

    Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Critcal Section. The worker just finished, and we won't quit
        '  this method until the next job is queued or the queue is
        '  empty	
        If Not e.Cancelled Then
            ' After a cancel, the queue has already been emptied by ServerTerminate and nothing is
            ' restarted. Reading Result on a cancelled run would throw InvalidOperationException.
            SyncLock RunLock
                Try
                    ' If DoWork threw, reading Result rethrows that exception wrapped in
                    ' TargetInvocationException.
                    DirectCast(e.Result, RtdTable).InQueue = False
                Catch ex As System.Reflection.TargetInvocationException
                    ' Can occur at shutdown. Note that many different
                    ' exceptions may occur with COM object calls during
                    ' shutdown. They seem to be random, and nothing can be
                    ' done. But they are catastrophic to .NET unless intercepted
                    ' on the thread where the COM object is called.
                End Try
                ' IsBusy is already False when this handler runs, so an Add made just before this
                ' lock may have restarted the worker. Calling RunWorkerAsync on a busy worker
                ' throws InvalidOperationException.
                If LoadQueue.Count > 0 AndAlso Not Worker.IsBusy Then
                    Dim table As RtdTable = LoadQueue.Dequeue()
                    Me.Worker.RunWorkerAsync(table)
                End If
            End SyncLock
        End If
    End Sub

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If Me.Worker IsNot Nothing Then
                    Me.Worker.Dispose()
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so a later Dispose(True) skips the worker.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' This class declares no finalizer. The call matters only for derived classes that add
        ' one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
