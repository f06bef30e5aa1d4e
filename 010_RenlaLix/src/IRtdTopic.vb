''' <summary>
''' Per-topic data source tied to a row and column, reporting new values with timestamps and a
''' reason code.
''' </summary>
Friend Interface IRtdTopic
    Function HasNewData(ByRef value As Object, ByRef topicTime As DateTime, ByRef rowTime As DateTime, ByRef reason As Integer) As Boolean
    Function GetData() As Object
    Property IsFree() As Boolean
    ReadOnly Property Row() As RtdRow
    ReadOnly Property Column() As RtdColumn
End Interface
