Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a piece of gwebcmd in this process on an STA thread, as the program runs it, while a
''' WinForms timer on that thread hands every open form to a step, 10 times a second, the way a
''' user at the screen acts on the dialogs that open. Under Mono it needs an X display (Xvfb).
''' </summary>
Friend Module FormRobot

    Friend Sub RunWithForms(ByVal work As Action, ByVal [step] As Action(Of Form))
        Dim failure As Exception = Nothing
        Dim thread As New Thread(New ThreadStart(
            Sub()
                Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler timer.Tick,
                    Sub()
                        IO.File.AppendAllText("/tmp/robot.log", String.Join(",", Application.OpenForms.Cast(Of Form)().Select(Function(x) x.GetType().Name & ":" & x.Visible)) & vbLf)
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
                End Try
            End Sub))
        thread.SetApartmentState(ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        If Not thread.Join(30000) Then Throw New TimeoutException("The forms did not close.")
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
