Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a piece of gwebcmd in this process on an STA thread, as the program runs it, while a
''' WinForms timer on that thread hands every open form to a step, 10 times a second, the way a
''' user at the screen acts on the dialogs that open. Under Mono it needs an X display (Xvfb).
''' All runs share one thread: Mono's WinForms posts background results to the first UI thread.
''' </summary>
Friend Module FormRobot

    Private ReadOnly _Queue As New BlockingCollection(Of Action)()
    Private _Thread As Thread

    Friend Sub RunWithForms(ByVal work As Action, ByVal [step] As Action(Of Form))
        SyncLock _Queue
            If _Thread Is Nothing Then
                _Thread = New Thread(New ThreadStart(Sub()
                                                         For Each item In _Queue.GetConsumingEnumerable()
                                                             item()
                                                         Next
                                                     End Sub)) With {.IsBackground = True}
                _Thread.SetApartmentState(ApartmentState.STA)
                _Thread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            _Queue.Add(Sub()
                           Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
                           AddHandler timer.Tick, Sub()
                                                      For Each form In Application.OpenForms.Cast(Of Form)().ToArray()
                                                          [step](form)
                                                      Next
                                                  End Sub
                           timer.Start()
                           Try
                               work()
                           Catch ex As Exception
                               failure = ex
                           Finally
                               timer.Dispose()
                               done.Set()
                           End Try
                       End Sub)
            If Not done.Wait(60000) Then Throw New TimeoutException("The forms did not close.")
        End Using
        If failure IsNot Nothing Then Throw New InvalidOperationException(failure.Message, failure)
    End Sub

    ''' <summary>
    ''' A message box is answered with its default button.
    ''' </summary>
    Friend Function CloseMessageBox(ByVal form As Form) As Boolean
        If form.GetType().FullName.IndexOf("MessageBox", StringComparison.Ordinal) < 0 Then Return False
        If form.AcceptButton IsNot Nothing Then form.AcceptButton.PerformClick() Else form.Close()
        Return True
    End Function

    ''' <summary>
    ''' Raises SelectionChangeCommitted, as a pick from the list does.
    ''' </summary>
    Friend Sub SelectionCommitted(ByVal comboBox As ComboBox)
        Dim onCommitted = GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        onCommitted.Invoke(comboBox, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Raises the browser's DocumentCompleted for the page it would reach, which a WebBrowser
    ''' without an engine (Mono) never does itself.
    ''' </summary>
    Friend Sub CompleteDocument(ByVal browser As WebBrowser, ByVal url As String)
        Dim onCompleted = GetType(WebBrowser).GetMethod("OnDocumentCompleted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        onCompleted.Invoke(browser, New Object() {New WebBrowserDocumentCompletedEventArgs(New Uri(url))})
    End Sub

End Module
