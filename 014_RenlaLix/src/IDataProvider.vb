Imports System.Runtime.InteropServices

''' <summary>
''' This COM interface is matched by its GUID. With ComImport the member order sets the vtable
''' slots, so keep both the GUID and the member order unchanged.
''' </summary>
<ComImport(), Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")> _
Public Interface IDataProvider

  ''' <summary>
  ''' Returns the file name to use when storing data fetched for the specified keys.
  ''' If the file name cannot be determined for the specified keys, this should return Nothing or an empty string.
  ''' </summary>
  Function GetDataKey(keys As IList(Of String)) As String

  ''' <summary>
  ''' Populates the supplied value collection with data retrieved from the specified file.
  ''' The return value indicates success (0) or a negative error code on failure.
  ''' </summary>
  Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer

  ''' <summary>
  ''' Returns the remote URL for fetching data for the specified keys.
  ''' If the URL cannot be determined for the specified keys, this should return Nothing or an empty string.
  ''' </summary>
  Function GetDataUrl(keys As IList(Of String)) As String

End Interface

''' <summary>
''' Adds Initialize to IDataProvider, and implementers must also provide every IDataProvider member.
''' </summary>
<ComImport(), Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")> _
Public Interface IDataProvider2
  Inherits IDataProvider

  ''' <summary>
  ''' Initialize the instance with persistent settings.
  ''' </summary>
  Sub Initialize(settings As IDictionary(Of String, Object))

End Interface
