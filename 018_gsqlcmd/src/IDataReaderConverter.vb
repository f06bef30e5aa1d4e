''' <summary>
''' Converter that consumes a data reader and then exposes the formatted text through Result.
''' </summary>
Friend Interface IDataReaderConverter
    Property Result As String
    Sub ConvertDataReader(ByVal reader As IDataReader)
End Interface
