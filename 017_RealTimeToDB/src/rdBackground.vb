' Runs one function on a BackgroundWorker thread and hands its outcome to a completion action.
' Start passes its argument to the function; the value it returns, or the exception it throws,
' reaches the completion action through RunWorkerCompleted.
Imports System.ComponentModel

Friend Class rdBackground : Implements IDisposable

    Private _DoWorkFunc As Func(Of Object, Object)
    Private _CompletedAction As Action(Of Object)
    Private Worker As System.ComponentModel.BackgroundWorker

    Public Sub New(doWorkFunc As Func(Of Object, Object), completedAction As Action(Of Object))

        _DoWorkFunc = doWorkFunc
        _CompletedAction = completedAction

        Worker = New BackgroundWorker

        AddHandler Worker.DoWork, AddressOf BackgroundWorker_DoWork
        AddHandler Worker.RunWorkerCompleted, AddressOf BackgroundWorker_RunWorkerCompleted

    End Sub

    Friend ReadOnly Property IsBusy As Boolean
        Get
            Return Worker.IsBusy
        End Get
    End Property

    ''' <summary>
    ''' A call made while a run is still in progress is dropped, not queued, so its argument is
    ''' lost.
    ''' </summary>
    Friend Sub Start(argument As Object)
        If Not Worker.IsBusy Then
            Worker.RunWorkerAsync(argument)
        End If
    End Sub

    Friend Sub Cancel()
        Worker.CancelAsync()
    End Sub

    ''' <summary>
    ''' Cancellation is checked only here, before the function starts; in that case the argument
    ''' itself is set as the result.
    ''' </summary>
    Private Sub BackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs)
        If DirectCast(sender, BackgroundWorker).CancellationPending Then
            e.Cancel = True
            e.Result = e.Argument
        Else
            e.Result = _DoWorkFunc.Invoke(e.Argument)
        End If
    End Sub

    Private Sub BackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        ' Without a completion action the outcome is discarded.
        If _CompletedAction Is Nothing Then Return
        ' An exception from the function is passed in place of a result, so the action must test
        ' the type of what it receives.
        If e.Error IsNot Nothing Then
            _CompletedAction.Invoke(e.Error)
        ElseIf e.Cancelled Then
            _CompletedAction.Invoke(e.Result)
        Else
            _CompletedAction.Invoke(e.Result)
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the BackgroundWorker is disposed; the delegates are left as they are.
        If Not Me.disposedValue Then
            If disposing Then
                If Worker IsNot Nothing Then
                    Worker.Dispose()
                End If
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
