' Declares three COM interop interfaces, each extending the previous one. The base interface turns
' a list of keys into a data key or URL and reads values for those keys from a file into a
' dictionary; the later ones add initialization from a settings dictionary and the filling of a
' synonym table.
Imports System.Runtime.InteropServices

''' <summary>
''' TypeIdentifier makes these type-equivalent interop types, so the GUID rather than the declaring
''' assembly identifies each interface.
''' </summary>
<ComImport, Guid("58451B0E-10A7-44E4-B91A-A06E42A95575"), TypeIdentifier>
Public Interface IDataProvider
  Function GetDataKey(keys As IList(Of String)) As String
  Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer
  Function GetDataUrl(keys As IList(Of String)) As String
End Interface

<ComImport, Guid("58451B0E-10A7-44E4-B91A-A06E42A95578"), TypeIdentifier>
Public Interface IDataProvider2
  Inherits IDataProvider
  Sub Initialize(settings As IDictionary(Of String, Object))
End Interface

<ComImport, Guid("58451B0E-10A7-44E4-B91A-A06E42A95579"), TypeIdentifier>
Public Interface IDataProvider3
  Inherits IDataProvider2
  Sub GetSynonyms(synonyms As IDictionary(Of String, String))
End Interface
