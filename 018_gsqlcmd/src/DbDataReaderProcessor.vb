' Callback shape for code that consumes an open data reader and updates a context it receives by
' reference.
Imports System.Data

Public Delegate Sub DbDataReaderProcessor(Of T)(ByVal dataReader As IDataReader, ByRef context As T)
