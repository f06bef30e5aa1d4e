Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Office.Interop.Excel
Imports RenlaLix

''' <summary>
''' Plays Excel's part: receives UpdateNotify and calls the server as Excel does.
''' </summary>
Friend Class RtdHost
    Implements IRTDUpdateEvent

    Friend ReadOnly Server As IRtdServer = New RtdServer()
    Friend ReadOnly Notified As New AutoResetEvent(False)
    ''' <summary>The last value RefreshData gave for each topic.</summary>
    Friend ReadOnly Values As New Dictionary(Of Integer, Object)

    Friend NotifyCount As Integer

    Public Sub UpdateNotify() Implements IRTDUpdateEvent.UpdateNotify
        Interlocked.Increment(NotifyCount)
        Notified.Set()
    End Sub

    Public Property HeartbeatInterval As Integer = 15000 Implements IRTDUpdateEvent.HeartbeatInterval

    Public Sub Disconnect() Implements IRTDUpdateEvent.Disconnect
    End Sub

    Friend Function Start() As Integer
        Return Server.ServerStart(Me)
    End Function

    Friend Function Connect(topicId As Integer, ParamArray strings() As Object) As Object
        Dim arr As Array = strings
        Dim getNewValues As Boolean
        Dim value = Server.ConnectData(topicId, arr, getNewValues)
        Values(topicId) = value
        Return value
    End Function

    ''' <summary>
    ''' Calls RefreshData and keeps the values it returns; the count of updated topics.
    ''' </summary>
    Friend Function Refresh() As Integer
        Dim count As Integer
        Dim data = Server.RefreshData(count)
        For i As Integer = 0 To count - 1
            Values(CInt(data.GetValue(0, i))) = data.GetValue(1, i)
        Next
        Return count
    End Function

    ''' <summary>
    ''' Refreshes after each UpdateNotify, as Excel does, and at least each second, until the
    ''' condition holds.
    ''' </summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do
            Notified.WaitOne(1000)
            Refresh()
            If condition() Then Return True
        Loop While DateTime.Now < until
        Return False
    End Function

    Friend Shared Function IsNA(value As Object) As Boolean
        Return TypeOf value Is ErrorWrapper AndAlso DirectCast(value, ErrorWrapper).ErrorCode = (&H800A0000 Or 2042)
    End Function
End Class
