Imports System.Runtime.InteropServices

''' <summary>Defines the contract that will be used by the <see cref="RealTimeDataServer"/> RTD server.</summary>
<ComImport(), Guid("58451B0E-10A7-44E4-B91A-A06E42A95575")>
Public Interface IDataProvider

    ''' <summary>Gets the key of corresponding data.</summary>
    ''' <param name="keys">The keys (parameters) of data request.</param>
    ''' <returns>Unique key of the data.</returns>
    Function GetDataKey(keys As IList(Of String)) As String

    ''' <summary>Prepares the values corresponding to keys.</summary>
    ''' <param name="keys">The keys (parameters) of data request.</param>
    ''' <param name="values">Returns the values corresponding to the keys.</param>
    ''' <param name="fileName">The file name of last downloaded file containing the data.</param>
    ''' <returns>State of these values.</returns>
    Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer

    ''' <summary>Gets the URL for downloading the required data by keys (parameters) or Nothing if loading data is not required.</summary>
    ''' <param name="keys">The keys (parameters) of data request.</param>
    ''' <returns>URL for downloading the data.</returns>
    Function GetDataUrl(keys As IList(Of String)) As String

End Interface

''' <summary>Defines the contract that will be used by the <see cref="RealTimeDataServer"/> RTD server.</summary>
<ComImport(), Guid("58451B0E-10A7-44E4-B91A-A06E42A95578")>
Public Interface IDataProvider2
    Inherits IDataProvider

    ''' <summary>Initializes the data provider.</summary>
    Sub Initialize(settings As IDictionary(Of String, Object))

End Interface

''' <summary>Defines the contract that will be used by the <see cref="RealTimeDataServer"/> RTD server.</summary>
<ComImport(), Guid("58451B0E-10A7-44E4-B91A-A06E42A95579")>
Public Interface IDataProvider3
    Inherits IDataProvider2

    ''' <summary>Gets the synonyms of field names.</summary>
    ''' <param name="synonyms">Returns the synonyms of field names.</param>
    Sub GetSynonyms(synonyms As IDictionary(Of String, String))

End Interface
