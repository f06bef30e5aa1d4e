Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' The one thread that opens and drives every window of the tests, as the program has one UI
''' thread: FormRealTimeToDB keeps the thread that first touched it as its UI thread (its log writes
''' only there), and Mono's Windows Forms must not be used from several threads.
''' </summary>
Friend Module UiThread

    Private ReadOnly Work As New Concurrent.BlockingCollection(Of Action)()
    Private ReadOnly Worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        Dim thread As New Thread(Sub()
                                     For Each action In Work.GetConsumingEnumerable()
                                         action()
                                     Next
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    ''' <summary>Runs the action on the UI thread and waits for it; its exception is rethrown.</summary>
    Friend Sub RunOnUi(action As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            Work.Add(Sub()
                         Try
                             action()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

End Module
