' Lists the stages a CSV reader passes through, from file start to file end.
Imports System.Runtime.CompilerServices

Public Enum CsvReaderState
    FileStart
    RowStart
    ColumnStart
    ColumnEnd
    RowEnd
    FileEnd
End Enum
