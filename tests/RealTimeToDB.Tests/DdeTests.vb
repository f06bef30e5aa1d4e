Imports NDde

''' <summary>
''' ddeServer's conversations through the NDde stand-in's in-memory DDE service.
''' </summary>
Public Class DdeTests

    ''' <summary>
    ''' Minimal IRDTopic that keeps whatever any of its three setters receives in Value, so a test
    ''' can read back exactly what the DDE server delivered, whether it came from the first request
    ''' or from a later change.
    ''' </summary>
    Private Class Cell
        Implements IRDTopic
        Public Property TopicID As Integer Implements IRDTopic.TopicID
        Public Property Value As Object Implements IRDTopic.Value
        Public Property Topic As String Implements IRDTopic.Topic
        Public Property Item As String Implements IRDTopic.Item
        Public Property Connected As Boolean Implements IRDTopic.Connected
        Public Sub SetDdeValue(value As String) Implements IRDTopic.SetDdeValue
            Me.Value = value
        End Sub
        Public Sub SetInitialDdeValue(value As String) Implements IRDTopic.SetInitialDdeValue
            Me.Value = value
        End Sub
        Public Sub SetInitialValue(value As Object) Implements IRDTopic.SetInitialValue
            Me.Value = value
        End Sub
    End Class

    <Fact>
    Public Sub ConnectData_TakesServedValue_AndAdvisedChanges()
        ' The value is served before ConnectData because ConnectData requests the current value,
        ' and the first assertion expects it at once.
        DdeMemoryService.SetValue("RTDBTEST1", "quotes", "AAA.last", "10.5")
        Dim completed As Object = Nothing
        Using server As New ddeServer("RTDBTEST1", Sub(o) completed = o)
            server.ServerStart()
            Dim cell As New Cell()
            Assert.True(server.ConnectData(cell, New Object() {"quotes", "AAA.last"}))
            Assert.Equal("10.5", cell.Value)

            ' The change reaches the connected cell by the time SetValue returns, so the next line
            ' sees it without pumping any messages.
            DdeMemoryService.SetValue("RTDBTEST1", "quotes", "AAA.last", "11.25")
            Assert.Equal("11.25", cell.Value)
            ' RefreshAsync reports that it has finished through the callback given to the
            ' constructor, and it passes the server itself as the argument.
            server.RefreshAsync(False)
            Assert.Same(server, completed)
            server.ServerTerminate()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectData_ServiceNotRunning_FalseWithError()
        ' No value was ever set under this service name, so the connection has nothing to reach.
        Using server As New ddeServer("RTDBTEST_NONE", Sub(o) Return)
            server.ServerStart()
            Dim cell As New Cell()
            Assert.False(server.ConnectData(cell, New Object() {"quotes", "AAA.last"}))
            Assert.False(cell.Connected)
            Assert.False(String.IsNullOrEmpty(server.ErrorMessage))
            ' A failed connection leaves no DDE client counted by the server.
            Assert.Equal(0, server.DdeClientCount())
        End Using
    End Sub

End Class
