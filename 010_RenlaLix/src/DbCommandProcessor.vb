' Callback shape that receives a database command plus caller-owned context passed by reference,
' so the callee can replace it.
Imports System.Data.Common

Public Delegate Sub DbCommandProcessor(Of T)(ByVal command As DbCommand, ByRef context As T)
