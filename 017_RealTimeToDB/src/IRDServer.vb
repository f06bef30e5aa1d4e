''' <summary>
''' A data server that feeds table cells: an RTD server (rdServer) or a DDE service (ddeServer).
''' rdManager keeps one per ProgID, and rdTable connects its cells through it.
''' </summary>
Friend Interface IRDServer
    Inherits IDisposable

    ReadOnly Property ProgID As String
    ReadOnly Property IsDDE As Boolean
    ReadOnly Property IsOperational As Boolean
    Property ErrorMessage As String
    ReadOnly Property HasChanges As Boolean
    ReadOnly Property LastTopicCount As Integer
    ReadOnly Property NoDataCycleCount As Integer
    ReadOnly Property NotifyTime As Date
    ReadOnly Property StartRefreshTime As Date
    ReadOnly Property MaxUpdateRows As Integer
    ReadOnly Property MaxUpdateTime As Integer

    Function ServerStart() As Integer
    Function ServerRestart() As Integer
    Function Heartbeat() As Integer
    Sub ServerTerminate()
    Sub RefreshAsync(force As Boolean)
    Function ConnectData(topic As IRDTopic, ByRef strings As Object()) As Boolean
    Sub DisconnectData(topic As IRDTopic)

End Interface
