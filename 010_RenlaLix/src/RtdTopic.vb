' Serves one cell value, taken from one column of one row. GetData supplies the first value and
' records the row time. HasNewData is polled after that. It first checks whether the row time, or
' else the table time, is newer than the time this topic last saw, then compares values as text.
' Its reason codes are 1 for no newer time, 2 for unchanged, 3 for changed, and 4 for an error.
' Values are converted by ProtectExcelValue before they leave the topic.
Imports System.Runtime.InteropServices

Friend Class RtdTopic
    Implements IRtdTopic

    Friend Sub New(ByVal row As RtdRow, ByVal column As RtdColumn, ByVal isFree As Boolean)
        Me.Row = row
        Me.Column = column
        Me.IsFree = isFree
    End Sub

    Friend Property Row() As RtdRow Implements IRtdTopic.Row
    Friend Property Column() As RtdColumn Implements IRtdTopic.Column
    Property IsFree() As Boolean Implements IRtdTopic.IsFree
    Private LastUpdate As Date
    Private LastValue As Object

    ''' <summary>
    ''' The row time takes priority. A newer table LastUpdate, for example from the LastError
    ''' setter, also forces a re-read, and rowTime then reports the table time. topicTime always
    ''' returns the previous time. For example, if the topic last saw 10:00 and the row shows 10:05,
    ''' LastUpdate moves to 10:05 and the value is read.
    ''' </summary>
    Friend Function HasNewData(ByRef value As Object, ByRef topicTime As Date, ByRef rowTime As Date, ByRef reason As Integer) As Boolean Implements IRtdTopic.HasNewData
        Dim oldTime As Date = LastUpdate
        topicTime = LastUpdate
        rowTime = Row.LastRowUpdate
        If LastUpdate < Row.LastRowUpdate Then
            LastUpdate = Row.LastRowUpdate
        ElseIf LastUpdate < Row.Table.LastUpdate Then
            LastUpdate = Row.Table.LastUpdate
            rowTime = Row.Table.LastUpdate
        Else
            'Either some data is missing and we don't force an update
            'or the value is not enough to update the topic
            'or we already sent the update in a previous loop
            reason = 1
            Return False
        End If

        value = Row.GetData(Column.Name)
        ' Errors are passed on without being stored in LastValue, so the last good value stays the
        ' baseline for the next comparison.
        If TypeOf value Is ErrorWrapper Then
            reason = 4
            Return True
        End If

        'Update if value changed
        If LastValue Is Nothing AndAlso value Is Nothing Then
            reason = 2
            Return False
        ElseIf LastValue Is Nothing Then
            LastValue = value
            value = ProtectExcelValue(value)
            reason = 3
            Return True
        ElseIf value Is Nothing Then
            LastValue = value
            reason = 3
            Return True
        ElseIf LastValue.ToString = value.ToString Then
            reason = 2
            Return False
        Else
            reason = 3
            LastValue = value
            value = ProtectExcelValue(value)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Recording the row time here stops the next HasNewData call from reporting the same data
    ''' again. Error results are returned but never kept as LastValue.
    ''' </summary>
    Friend Function GetData() As Object Implements IRtdTopic.GetData
        LastUpdate = Row.LastRowUpdate
        Dim reply As Object = Row.GetData(Column.Name)
        If Not (TypeOf reply Is ErrorWrapper) Then LastValue = reply
        Return ProtectExcelValue(reply)
    End Function

    ''' <summary>
    ''' A TimeSpan becomes a Date on the first calendar day that holds the span as its time of day;
    ''' 1:30 becomes 01:30 on that day. A byte array becomes uppercase hex with the dashes removed,
    ''' so {1, 171} gives "0x01AB".
    ''' </summary>
    Private Shared Function ProtectExcelValue(ByVal value As Object) As Object
        If value Is Nothing Then Return value
        If TypeOf value Is System.TimeSpan Then
            Return Date.MinValue.Add(CType(value, TimeSpan))
        ElseIf TypeOf value Is Byte() Then
            Dim s As String = BitConverter.ToString(CType(value, Byte())).Replace("-", "")
            Return "0x" & s
        End If
        Return value
    End Function
End Class
