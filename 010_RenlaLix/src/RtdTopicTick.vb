' Serves the direction of the latest change in a row's value instead of the value itself: -1 for
' down, 0 for no change or not comparable, and 1 for up. HasNewData runs only when the row time
' moves past the time this topic last saw. It compares the new value with the previous one and
' reports only when that direction differs from the last direction it sent. GetData sets the
' baseline value and resets the direction to 0.
Imports System.Runtime.InteropServices

Friend Class RtdTopicTick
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
    Private LastTick As Integer

    ''' <summary>
    ''' Only the row time is checked here; a newer table LastUpdate is ignored. LastValue is
    ''' replaced on every pass, so each comparison uses the newest pair of values. For example, a
    ''' move from 10.0 to 10.5 gives 1, which is pushed if the last tick was 0 and reported as
    ''' unchanged (reason 2) if it was already 1.
    ''' </summary>
    Friend Function HasNewData(ByRef value As Object, ByRef topicTime As Date, ByRef rowTime As Date, ByRef reason As Integer) As Boolean Implements IRtdTopic.HasNewData
        topicTime = LastUpdate
        rowTime = Row.LastUpdate

        If LastUpdate >= Row.LastRowUpdate Then
            'the value is not enough to update the topic or already sent the update in a previous loop
            reason = 1
            Return False
        Else
            LastUpdate = Row.LastRowUpdate
        End If

        'Update if tick changed
        Dim data As Object = Row.GetData(Column.Name)
        value = Compare(data, LastValue)
        LastValue = data
        ' Compare always returns an Integer, so this conversion cannot fail.
        If CInt(value) = LastTick Then
            reason = 2
            Return False
        Else
            LastTick = CInt(value)
            reason = 3
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns -1 when x is smaller, 1 when x is larger, and 0 when they are equal. It also returns
    ''' 0 when either value is Nothing, when the runtime types differ, or when the type is not one
    ''' of the six numeric types listed. For example, Int32 5 against Double 4.0 gives 0, and so do
    ''' two Decimals.
    ''' </summary>
    Friend Shared Function Compare(ByVal x As Object, ByVal y As Object) As Integer
        If x Is Nothing OrElse y Is Nothing Then
            'change to nothing
            Return 0
        End If
        If x.GetType.Equals(y.GetType) Then
            Select Case x.GetType.ToString
                Case "System.Double"
                    Dim xd As Double = CDbl(x)
                    Dim yd As Double = CDbl(y)
                    Return If(xd < yd, -1, If(xd > yd, 1, 0))
                Case "System.Single"
                    Dim xs As Single = CSng(x)
                    Dim ys As Single = CSng(y)
                    Return If(xs < ys, -1, If(xs > ys, 1, 0))
                Case "System.Int64"
                    Dim xl As Long = CLng(x)
                    Dim yl As Long = CLng(y)
                    Return If(xl < yl, -1, If(xl > yl, 1, 0))
                Case "System.Int32"
                    Dim xi As Integer = CInt(x)
                    Dim yi As Integer = CInt(y)
                    Return If(xi < yi, -1, If(xi > yi, 1, 0))
                Case "System.Int16"
                    Dim xs As Short = CShort(x)
                    Dim ys As Short = CShort(y)
                    Return If(xs < ys, -1, If(xs > ys, 1, 0))
                Case "System.Byte"
                    Dim xb As Byte = CByte(x)
                    Dim yb As Byte = CByte(y)
                    Return If(xb < yb, -1, If(xb > yb, 1, 0))
            End Select
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Stores the current value as the comparison baseline and always returns tick 0, so the first
    ''' real change seen by HasNewData is pushed.
    ''' </summary>
    Friend Function GetData() As Object Implements IRtdTopic.GetData
        LastUpdate = Row.LastRowUpdate
        LastValue = Row.GetData(Column.Name)
        LastTick = 0
        Return LastTick
    End Function
End Class
