''' <summary>
''' Lists the stages a CSV reader moves through while reading a file.
''' </summary>
Public Enum CsvReaderState As Integer
    FileStart
    RowStart
    ColumnStart
    ColumnEnd
    RowEnd
    FileEnd
End Enum
