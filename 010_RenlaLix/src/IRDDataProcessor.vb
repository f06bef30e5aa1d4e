''' <summary>
''' A row of a table that RealTimeToDB saves: its cells are read and written by column name.
''' </summary>
Public Interface IRDDataRow
    Default Property Item(ByVal columnName As String) As Object
End Interface

''' <summary>
''' A plug-in that RealTimeToDB calls for each row before saving it. ProcessRow returning False skips
''' the row.
''' </summary>
Public Interface IRDDataProcessor
    Sub AppStart()
    Function ProcessRow(ByVal row As IRDDataRow) As Boolean
    Sub AppStop()
End Interface
