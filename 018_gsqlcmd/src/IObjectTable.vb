''' <summary>
''' Read-only grid contract: inclusive row and column bounds plus GetValue(row, column) lookup.
''' </summary>
Public Interface IObjectTable
    ReadOnly Property FirstColumn As Integer
    ReadOnly Property LastColumn As Integer
    ReadOnly Property FirstRow As Integer
    ReadOnly Property LastRow As Integer
    Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object
End Interface
