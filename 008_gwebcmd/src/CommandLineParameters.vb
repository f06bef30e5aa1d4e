' Holds the settings for one run of the command-line tool, and the constructor hands the raw
' arguments to the inherited ParseCommandLine. Nearly every property is a plain wrapper over its
' backing field. A few properties compute their result instead: the two file-name properties
' choose a positional argument by how many parameters there are, the code-page properties fall
' back to the system default encoding, and PostData reads a file when its value names one.
' RequestParameters and ParserParameters build a new object on every read from the current
' property values, so later changes do not reach objects already fetched.
Imports System.IO

''' <summary>
''' Application command line parameters.
''' </summary>
Friend Class CommandLineParameters
   Inherits CommandLine

   ''' <summary>
   ''' Application modes.
   ''' </summary>
   Public Enum Modes
      ''' <summary>
      ''' Unknown is the starting value of _Mode and is the only member without a ParameterCount
      ''' attribute.
      ''' </summary>
      Unknown
      ''' <summary>
      ''' In every attribute the first number is no larger than the second; Help and Stamp are the
      ''' only modes whose first number is 2.
      ''' </summary>
      <ParameterCount(2, 3)> Help
      <ParameterCount(3, 4)> WebToText
      ''' <summary>
      ''' The two CSV modes reading web or IE input are the only ones whose second number reaches 5.
      ''' </summary>
      <ParameterCount(3, 5)> WebToCSV
      <ParameterCount(3, 4)> IeToText
      <ParameterCount(3, 5)> IeToCSV
      <ParameterCount(3, 4)> TextToCSV
      ''' <summary>
      ''' PrintIeText, Sleep, DelIfHtml and DelIfEmpty use equal bounds of 3 and 3.
      ''' </summary>
      <ParameterCount(3, 3)> PrintIeText
      <ParameterCount(3, 4)> CleanHtml
      <ParameterCount(3, 4)> HtmlTables
      <ParameterCount(3, 3)> Sleep
      <ParameterCount(3, 3)> DelIfHtml
      <ParameterCount(3, 3)> DelIfEmpty
      <ParameterCount(2, 3)> Stamp
   End Enum

   ''' <summary>
   ''' Stays Unknown until something assigns the Mode property.
   ''' </summary>
   Private _Mode As Modes = Modes.Unknown                ' app mode

   ' I/O parameters
   Private _InputEncoding As System.Text.Encoding
   ''' <summary>
   ''' Both encodings stay Nothing until set, so callers that pass them on may receive Nothing; the
   ''' code-page getters report the default encoding's code page instead.
   ''' </summary>
   Private _OutputEncoding As System.Text.Encoding

   Private _EchoUrl As Boolean
   Private _EchoInputFileName As Boolean
   Private _EchoOutputFileName As Boolean

   ' HTTP parameters
   Private _Method As HttpMethod
   Private _PostData As String
   Private _Accept As String = "*/*"
   Private _ContentType As String
   Private _UserAgent As String
   ''' <summary>
   ''' Timeout defaults to 0, and RequestParameters passes it on unchanged.
   ''' </summary>
   Private _Timeout As Integer

   ' gets delay after query, in milliseconds
   Private _Delay As Integer

   ' must log on
   Private _ReLogon As Boolean = False
   ''' <summary>
   ''' Both logon flags default to False, and nothing here stops both from being set at once.
   ''' </summary>
   Private _NoLogon As Boolean = False

   ' actions
   Private _Actions As String

   ' number of pages to GET
   Private _Pages As Integer = 1

   ' delay between pages, milliseconds
   Private _Wait As Integer = 1000

   ' clean HTML parameters
   Private _CleanHtml As Boolean

   Private _CutTags As String
   Private _CutIDs As String
   Private _CutAttributes As String
   Private _CutComments As Boolean

   ''' <summary>
   ''' Like the other Cut settings, this is kept as one unsplit string; nothing in this class parses
   ''' it.
   ''' </summary>
   Private _AutoCorrectedTags As String

   ''' <summary>
   ''' InputSeparator is the only separator placed in ParserParameters; the output Separator is not.
   ''' </summary>
   Private _InputSeparator As String

   ' output parameters
   Private _Append As Boolean = False
   Private _Add As String
   Private _AddRowNum As Boolean = False

   Private _DateTimeFormat As String

   ''' <summary>
   ''' These defaults of a semicolon and a double quote match the defaults in OutputCsvFormatter.
   ''' </summary>
   Private _Separator As String = ";"
   Private _QuoteChar As String = """"
   Private _EscapeChar As String = """"

   ''' <summary>
   ''' False by default, so headers are written unless this is turned on.
   ''' </summary>
   Private _NoHeaders As Boolean = False

   ' HTML tables to collect and output
   Private _RootPath As String

   ' required CSV columns
   Private _RequiredColumns As String

   ' nodes removed and preserved for collapsing
   Private _CollapsedNodes As String
   Private _SkippedNodes As String

   ' web parser options
   Private _IgnoredTags As String
   ''' <summary>
   ''' The only Boolean among the parser options; it goes into ParserParameters as a boxed value.
   ''' </summary>
   Private _GoogleWebSearch As Boolean
   Private _KeptNodes As String
   Private _AttributedColumns As String

   ''' <summary>
   ''' Application parameters.
   ''' </summary>
   ''' <param name="args">Command line arguments.</param>
   Public Sub New(ByVal args As String())
      ' Field initializers run before this body, so any value ParseCommandLine assigns replaces
      ' the defaults above and is not overwritten by them.
      Me.ParseCommandLine(args)
   End Sub

   ' application mode
   Public Property Mode As Modes
      Get
         Return Me._Mode
      End Get
      Set(value As Modes)
         Me._Mode = value
      End Set
   End Property

   ' needed parameters 
   Public ReadOnly Property DownloadedFileName As String
      Get
         ' Returns a value only when there are more than four parameters, and then takes index 3.
         ' For example, with five parameters index 3 is the downloaded file and index 4 is the
         ' CSV; with four, this returns Nothing.
         If Me.Parameters.Count > 4 Then Return Me.FileNameParameter(3) Else Return Nothing
      End Get
   End Property

   Public ReadOnly Property CsvFileName As String
      Get
         ' Mirrors DownloadedFileName: with four or fewer parameters the CSV name is index 3,
         ' otherwise index 4. Even with fewer than four parameters it still asks for index 3.
         If Me.Parameters.Count <= 4 Then Return Me.FileNameParameter(3) Else Return Me.FileNameParameter(4)
      End Get
   End Property

   ' I/O encodings
   Friend Property InputEncoding As System.Text.Encoding
      Get
         Return Me._InputEncoding
      End Get
      Set
         Me._InputEncoding = Value
      End Set
   End Property

   Friend Property OutputEncoding As System.Text.Encoding
      Get
         Return Me._OutputEncoding
      End Get
      Set
         Me._OutputEncoding = Value
      End Set
   End Property

   Public Property InputCodePage As Integer
      Get
         ' Reading the code page never fails when no encoding is set, but InputEncoding itself
         ' stays Nothing until it is set.
         If Me.InputEncoding IsNot Nothing Then Return Me.InputEncoding.CodePage Else Return System.Text.Encoding.Default.CodePage
      End Get
      Set(value As Integer)
         ' Setting a code page replaces the encoding through Encoding.GetEncoding, which throws
         ' for a code page it does not know.
         Me.InputEncoding = System.Text.Encoding.GetEncoding(value)
      End Set
   End Property

   Public Property OutputCodePage As Integer
      Get
         ' Uses the same fallback as InputCodePage, so the output side defaults to the system's
         ' default code page.
         If Me.OutputEncoding IsNot Nothing Then Return Me.OutputEncoding.CodePage Else Return System.Text.Encoding.Default.CodePage
      End Get
      Set(value As Integer)
         Me.OutputEncoding = System.Text.Encoding.GetEncoding(value)
      End Set
   End Property

   ' program parameters
   Public Property EchoUrl As Boolean
      Get
         Return Me._EchoUrl
      End Get
      Set(value As Boolean)
         Me._EchoUrl = value
      End Set
   End Property

   Public Property EchoInputFileName As Boolean
      Get
         Return Me._EchoInputFileName
      End Get
      Set(value As Boolean)
         Me._EchoInputFileName = value
      End Set
   End Property

   Public Property EchoOutputFileName As Boolean
      Get
         Return Me._EchoOutputFileName
      End Get
      Set(value As Boolean)
         Me._EchoOutputFileName = value
      End Set
   End Property


   ' web retrieval parameters
   Friend ReadOnly Property RequestParameters As HttpRequestParameters
      Get
         ' Builds a new object on each read from Method, Accept, ContentType, UserAgent and
         ' Timeout only. PostData, Delay and the logon flags are not part of it.
         Return New HttpRequestParameters() With {.Method = Me.Method, .Accept = Me.Accept, .ContentType = Me.ContentType, .UserAgent = Me.UserAgent, .Timeout = Me.Timeout}
      End Get
   End Property

   Public Property Method As HttpMethod
      Get
         Return Me._Method
      End Get
      Set(value As HttpMethod)
         Me._Method = value
      End Set
   End Property

   Public Property PostData As String
      Get
         ' When the stored value is the path of an existing file, the getter returns that file's
         ' text, read with InputEncoding, and it rereads the file on every access. Any other
         ' value, including Nothing or empty, is returned exactly as stored.
         If Not String.IsNullOrEmpty(_PostData) AndAlso System.IO.File.Exists(_PostData) Then
            Return ReadAllText(_PostData, InputEncoding)
         Else
            Return _PostData
         End If
      End Get
      Set(value As String)
         Me._PostData = value
      End Set
   End Property

   Public Property Accept As String
      Get
         Return Me._Accept
      End Get
      Set(value As String)
         Me._Accept = value
      End Set
   End Property

   Public Property ContentType As String
      Get
         Return Me._ContentType
      End Get
      Set(value As String)
         Me._ContentType = value
      End Set
   End Property

   Public Property UserAgent As String
      Get
         Return Me._UserAgent
      End Get
      Set(value As String)
         Me._UserAgent = value
      End Set
   End Property

   Public Property Timeout As Integer
      Get
         Return Me._Timeout
      End Get
      Set(value As Integer)
         Me._Timeout = value
      End Set
   End Property

   Public Property Delay As Integer
      Get
         Return Me._Delay
      End Get
      Set(value As Integer)
         Me._Delay = value
      End Set
   End Property

   Public Property ReLogon As Boolean
      Get
         Return Me._ReLogon
      End Get
      Set(value As Boolean)
         Me._ReLogon = value
      End Set
   End Property

   Public Property NoLogon As Boolean
      Get
         Return Me._NoLogon
      End Get
      Set(value As Boolean)
         Me._NoLogon = value
      End Set
   End Property

   Public Property Actions As String
      Get
         Return Me._Actions
      End Get
      Set(value As String)
         Me._Actions = value
      End Set
   End Property

   Public Property Pages As Integer
      Get
         ' Defaults to one page.
         Return Me._Pages
      End Get
      Set(value As Integer)
         Me._Pages = value
      End Set
   End Property

   Public Property Wait As Integer
      Get
         ' Defaults to 1000 milliseconds between pages.
         Return Me._Wait
      End Get
      Set(value As Integer)
         Me._Wait = value
      End Set
   End Property

   ' HTML cleaning parameters
   Public Property CleanHtml As Boolean
      Get
         Return Me._CleanHtml
      End Get
      Set(value As Boolean)
         Me._CleanHtml = value
      End Set
   End Property

   Public Property CutTags As String
      Get
         Return Me._CutTags
      End Get
      Set(value As String)
         Me._CutTags = value
      End Set
   End Property

   Public Property CutIDs As String
      Get
         Return Me._CutIDs
      End Get
      Set(value As String)
         Me._CutIDs = value
      End Set
   End Property

   Public Property CutAttributes As String
      Get
         Return Me._CutAttributes
      End Get
      Set(value As String)
         Me._CutAttributes = value
      End Set
   End Property

   Public Property CutComments As Boolean
      Get
         Return Me._CutComments
      End Get
      Set(value As Boolean)
         Me._CutComments = value
      End Set
   End Property

   Public Property AutoCorrectedTags As String
      Get
         Return Me._AutoCorrectedTags
      End Get
      Set(value As String)
         Me._AutoCorrectedTags = value
      End Set
   End Property

   Public Property InputSeparator As String
      Get
         Return Me._InputSeparator
      End Get
      Set(value As String)
         Me._InputSeparator = value
      End Set
   End Property

   ' output

   Public Property Append As Boolean
      Get
         Return Me._Append
      End Get
      Set(value As Boolean)
         Me._Append = value
      End Set
   End Property

   Public Property Add As String
      Get
         Return Me._Add
      End Get
      Set(value As String)
         Me._Add = value
      End Set
   End Property

   Public Property AddRowNum As Boolean
      Get
         Return Me._AddRowNum
      End Get
      Set(value As Boolean)
         Me._AddRowNum = value
      End Set
   End Property

   Public Property DateTimeFormat As String
      Get
         Return Me._DateTimeFormat
      End Get
      Set(value As String)
         Me._DateTimeFormat = value
      End Set
   End Property

   ''' <summary>
   ''' Alias for Separator property.
   ''' </summary>
   Public Property OutputSeparator As String
      Get
         ' OutputSeparator and Separator share the same field, so setting either one changes both.
         Return Me.Separator
      End Get
      Set(value As String)
         Me.Separator = value
      End Set
   End Property

   Public Property Separator As String
      Get
         Return Me._Separator
      End Get
      Set(value As String)
         ' Stored exactly as given. Unlike OutputCsvFormatter.Separator, this setter does not turn
         ' "tab" into a tab character.
         Me._Separator = value
      End Set
   End Property

   Public Property QuoteChar As String
      Get
         Return Me._QuoteChar
      End Get
      Set(value As String)
         Me._QuoteChar = value
      End Set
   End Property

   Public Property EscapeChar As String
      Get
         Return Me._EscapeChar
      End Get
      Set(value As String)
         Me._EscapeChar = value
      End Set
   End Property
   ''' <summary>
   ''' Determines if headers output is skipped.
   ''' </summary>
   Public Property NoHeaders As Boolean
      Get
         Return Me._NoHeaders
      End Get
      Set(value As Boolean)
         Me._NoHeaders = value
      End Set
   End Property

   ''' <summary>
   ''' Gets or sets the root path, to dive into the HTML tree defined by nested tables.
   ''' </summary>
   Public Property RootPath As String
      Get
         Return Me._RootPath
      End Get
      Set(value As String)
         ' Kept as a raw string and handed to the parser under the key RootPath.
         Me._RootPath = value
      End Set
   End Property

   Public Property RequiredColumns As String
      Get
         Return Me._RequiredColumns
      End Get
      Set(value As String)
         Me._RequiredColumns = value
      End Set
   End Property

   Public Property CollapsedNodes As String
      Get
         Return Me._CollapsedNodes
      End Get
      Set(value As String)
         Me._CollapsedNodes = value
      End Set
   End Property

   Public Property SkippedNodes As String
      Get
         Return Me._SkippedNodes
      End Get
      Set(value As String)
         Me._SkippedNodes = value
      End Set
   End Property

   Public Property IgnoredTags As String
      Get
         Return Me._IgnoredTags
      End Get
      Set(value As String)
         Me._IgnoredTags = value
      End Set
   End Property

   Public Property GoogleWebSearch As Boolean
      Get
         Return Me._GoogleWebSearch
      End Get
      Set(value As Boolean)
         Me._GoogleWebSearch = value
      End Set
   End Property

   Public Property KeptNodes As String
      Get
         Return Me._KeptNodes
      End Get
      Set(value As String)
         Me._KeptNodes = value
      End Set
   End Property

   Public Property AttributedColumns As String
      Get
         Return Me._AttributedColumns
      End Get
      Set(value As String)
         Me._AttributedColumns = value
      End Set
   End Property

   ''' <summary>
   ''' Gets parameters for text parsing to HTML.
   ''' </summary>
   Public ReadOnly Property ParserParameters As IDictionary(Of String, Object)
      Get
         ' Builds a new dictionary with the same eight fixed keys on every read. Its keys ignore
         ' case, so a lookup of "rootpath" finds RootPath. The string values may be Nothing when
         ' they were never set.
         Return New System.Collections.Generic.Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From
            {
               {"RootPath", Me.RootPath},
               {"AttributedColumns", Me.AttributedColumns},
               {"CollapsedNodes", Me.CollapsedNodes},
               {"SkippedNodes", Me.SkippedNodes},
               {"KeptNodes", Me.KeptNodes},
               {"IgnoredTags", Me.IgnoredTags},
               {"GoogleWebSearch", Me.GoogleWebSearch},
               {"InputSeparator", Me.InputSeparator}
            }
      End Get
   End Property

End Class
