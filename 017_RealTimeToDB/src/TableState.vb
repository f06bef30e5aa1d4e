''' <summary>
''' The stage of an rdTable's background work.
''' </summary>
Public Enum TableState
    NotInitialized
    Loading
    Loaded
    Saving
    Saved
    Reconnecting
    Reconnected
    Terminating
    Terminated
End Enum
