' COM-visible provider contracts, each identified by a fixed Guid and layered by inheritance. The
' base interface maps a list of keys to a key string or URL and fills a value dictionary from a
' file, returning an integer. IDataProvider2 adds an Initialize call taking a settings dictionary,
' and IDataProvider3 adds filling a caller-supplied synonym dictionary.
Imports System.Runtime.InteropServices

<ComImport()> _
<Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")> _
Public Interface IDataProvider
    Function GetDataKey(ByVal keys As IList(Of String)) As String
    Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object), ByVal fileName As String) As Integer
    Function GetDataUrl(ByVal keys As IList(Of String)) As String
End Interface

<ComImport()> _
<Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")> _
Public Interface IDataProvider2
    Inherits IDataProvider
    Sub Initialize(ByVal settings As IDictionary(Of String, Object))
End Interface

<ComImport()> _
<Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")> _
Public Interface IDataProvider3
    Inherits IDataProvider2
    Sub GetSynonyms(ByVal synonyms As IDictionary(Of String, String))
End Interface
