' Callback shape that receives a data reader plus caller-owned context passed by reference, so the
' callee can replace it.
Imports System.Data.Common

Public Delegate Sub DbDataReaderProcessor(Of T)(ByVal dataReader As DbDataReader, ByRef context As T)
