''' <summary>
''' The Insert, Update and Delete members return nothing. What they produce is read back through
''' HasData, Query or BatchCommands.
''' </summary>
Public Interface IDbQueryBuilder
    ' tableData, tableRow - Input data
    Sub InsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer)

    ' tableData, tableRow - Input data
    Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer)

    ' tableData, tableRow - Input data, loadedData, loadedRow - Data w/o changes
    Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer,
                    ByVal loadedData As Object(,), ByVal loadedRow As Integer)

    ' loadedData, loadedRow - Data w/o changes
    Sub DeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer)

    Function HasData() As Boolean
    Function Query() As String
    ReadOnly Property BatchCommands As IList(Of DbBatchCommand)

    Property InverseArray As Boolean
    Property GroupSize As Integer

End Interface
