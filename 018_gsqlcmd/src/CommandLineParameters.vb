' Turns the program's command-line arguments into the settings for one run. The constructor parses
' the arguments through the base class and forces FmtPlus for the fmt+ keyword.
' CalculateParameters then assigns positional values to connection, source and output file
' according to the mode. It also derives the output format and encoding from the output file name.
' Most formatting options are not stored here but forwarded to the Formatter instance. Server
' choice lives in one field that the database flags replace, with SQL Server as the lazy default.
Option Strict Off
Option Explicit On

Imports System.Text

Friend Class CommandLineParameters
    Inherits CommandLine

    ''' <summary>
    ''' Unknown is the initial value; CalculateParameters turns it into ExecuteDefault when at least
    ''' three positional values exist.
    ''' </summary>
    Public Enum Modes
        Unknown = 0
        <ParameterCount(2, 3)> Help = 1
        <ParameterCount(2, 2)> AppConfig = 2
        <ParameterCount(2, 2)> UserConfig = 3
        <ParameterCount(2, 2)> LocalConfig = 4
        <ParameterCount(2, 2)> Connections = 5
        <ParameterCount(3, 3)> CreateSqlCe35 = 6
        <ParameterCount(3, 3)> CreateSqlCe40 = 7
        <ParameterCount(3, 3)> FmtPlus = 8
        <ParameterCount(3, 4)> Fmt = 9
        <ParameterCount(3, 4)> Create = 10
        <ParameterCount(3, 4)> Bulk = 11
        <ParameterCount(3, 4)> Ini = 12
        <ParameterCount(3, 4)> Ace = 13
        <ParameterCount(4, 5)> Insert = 14
        <ParameterCount(4, 5)> Update = 15
        <ParameterCount(4, 5)> [Delete] = 16
        <ParameterCount(4, 5)> Merge = 17
        <ParameterCount(4, 5)> Execute = 18
        <ParameterCount(3, 4)> ExecuteDefault = 19
        <ParameterCount(4, 5)> Parse = 20
        <ParameterCount(4, 5)> Prepare = 21
        <ParameterCount(2, 3)> Stamp = 22
    End Enum

    ''' <summary>
    ''' ParseCommandLine must run before Me(1) is read and before CalculateParameters, since both
    ''' use the positional values it fills. Instance initializers such as Formatter and Mode run
    ''' right after MyBase.New, so Formatter already exists when parsing starts.
    ''' </summary>
    Public Sub New(ByVal args As String())
        MyBase.New()
        ParseCommandLine(args)
        ' The fmt+ keyword is matched case-insensitively and overrides whatever Mode holds, so it
        ' goes to the FmtPlus branch below.
        If String.Equals(Me(1), "fmt+", StringComparison.OrdinalIgnoreCase) Then Mode = Modes.FmtPlus
        CalculateParameters()
    End Sub

    ''' <summary>
    ''' Expects Mode and the positional values to be set already. Position 1 holds the mode keyword,
    ''' so file-only modes read positions 2 and 3, while database modes put the connection at 2 and
    ''' shift source and output to 3 and 4.
    ''' </summary>
    Private Sub CalculateParameters()

        Select Case Mode

            Case Modes.FmtPlus, Modes.Fmt, Modes.Create, Modes.Bulk, Modes.Ini, Modes.Ace
                ' Modes in this group work on files only, so any connection is cleared.
                Connection = Nothing
                SrcFileName = Me(2)
                OutFileName = Me(3)

            Case Modes.Insert, Modes.Update, Modes.Delete, Modes.Merge
                Connection = Me(2)
                SrcFileName = Me(3)
                OutFileName = Me(4)

            ' Same position layout as the data-changing modes above.
            Case Modes.Execute, Modes.Parse, Modes.Prepare
                Connection = Me(2)
                SrcFileName = Me(3)
                OutFileName = Me(4)

            ' With no recognized mode keyword, position 1 is taken as the connection itself. Fewer
            ' than three values leave Mode as Unknown, and the names are not assigned here.
            Case Modes.Unknown
                If Me.Parameters.Count >= 3 Then
                    Mode = Modes.ExecuteDefault
                    Connection = Me(1)
                    SrcFileName = Me(2)
                    OutFileName = Me(3)
                End If
        End Select

        ' An explicit format wins; only Auto is refined from the output extension, compared
        ' case-insensitively. So 'report.Html' selects HTM, while an unlisted extension such as
        ' '.xml' keeps Auto.
        If Formatter.OutputFormat = OutputFormatter.DataFormat.Auto AndAlso Not String.IsNullOrEmpty(OutFileName) AndAlso Not String.IsNullOrEmpty(IO.Path.GetExtension(OutFileName)) Then
            Select Case IO.Path.GetExtension(OutFileName).ToUpperInvariant
                Case ".TXT" : Formatter.OutputFormat = OutputFormatter.DataFormat.TXT
                Case ".CSV" : Formatter.OutputFormat = OutputFormatter.DataFormat.CSV
                Case ".HTM", ".HTML" : Formatter.OutputFormat = OutputFormatter.DataFormat.HTM
            End Select
        End If

        'Пробуем угадать нужный оутпут енкодинг
        If OutputEncoding Is Nothing Then
            ' An encoding set through OutputCodePage before this point is kept. Otherwise console
            ' output uses the console's encoding and file output uses the system default encoding.
            If String.IsNullOrEmpty(OutFileName) Then OutputEncoding = Console.OutputEncoding Else OutputEncoding = System.Text.Encoding.Default
        End If
    End Sub


    Public Property Mode As Modes = Modes.Unknown

    ''' <summary>
    ''' Setting these directly does not reach Formatter; only the code-page setters below copy the
    ''' encoding into it.
    ''' </summary>
    Friend Property InputEncoding As System.Text.Encoding
    Friend Property OutputEncoding As System.Text.Encoding

    ''' <summary>
    ''' Reports the system default code page while no encoding has been chosen. The setter resolves
    ''' the number through Encoding.GetEncoding, which throws for a code page the platform does not
    ''' support, and mirrors the result into Formatter.
    ''' </summary>
    Public Property InputCodePage As Integer
        Get
            If InputEncoding Is Nothing Then Return System.Text.Encoding.Default.CodePage Else Return InputEncoding.CodePage
        End Get
        Set(ByVal value As Integer)
            InputEncoding = System.Text.Encoding.GetEncoding(value)
            Formatter.InputEncoding = InputEncoding
        End Set
    End Property
    ''' <summary>
    ''' Works like InputCodePage for the output side. A value set here before CalculateParameters
    ''' runs also stops the output encoding from being guessed.
    ''' </summary>
    Public Property OutputCodePage As Integer
        Get
            If OutputEncoding Is Nothing Then Return System.Text.Encoding.Default.CodePage Else Return OutputEncoding.CodePage
        End Get
        Set(ByVal value As Integer)
            OutputEncoding = System.Text.Encoding.GetEncoding(value)
            Formatter.OutputEncoding = OutputEncoding
        End Set
    End Property

    Friend Property Connection As String
    Friend Property SrcFileName As String
    Friend Property OutFileName As String
    ''' <summary>
    ''' Alias of Fmt; both names read and write the same value.
    ''' </summary>
    Friend Property FmtFileName As String
        Get
            Return Fmt
        End Get
        Set(ByVal value As String)
            Fmt = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing while the format is Auto. The setter also accepts 'text' and 'html'. An
    ''' unknown name prints a message, sets exit code 2 and leaves the format unchanged without
    ''' throwing.
    ''' </summary>
    Public Property OutputFormat As String
        Get
            Select Case Formatter.OutputFormat
                Case OutputFormatter.DataFormat.TXT : Return "txt"
                Case OutputFormatter.DataFormat.CSV : Return "csv"
                Case OutputFormatter.DataFormat.HTM : Return "htm"
            End Select
            Return Nothing
        End Get
        Set(ByVal value As String)
            Select Case value.ToUpperInvariant
                Case "TXT", "TEXT" : Formatter.OutputFormat = OutputFormatter.DataFormat.TXT
                Case "CSV" : Formatter.OutputFormat = OutputFormatter.DataFormat.CSV
                Case "HTM", "HTML" : Formatter.OutputFormat = OutputFormatter.DataFormat.HTM
                Case Else
                    Environment.ExitCode = 2
                    Console.WriteLine("Unknown format: {0}", value)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Each As* setter either selects its format or resets to Auto. So clearing one flag also
    ''' clears a different format: AsCsv = False after AsTxt = True leaves Auto.
    ''' </summary>
    Public Property AsTxt As Boolean
        Get
            Return Formatter.OutputFormat = OutputFormatter.DataFormat.TXT
        End Get
        Set(value As Boolean)
            Formatter.OutputFormat = If(value, OutputFormatter.DataFormat.TXT, OutputFormatter.DataFormat.Auto)
        End Set
    End Property
    Public Property AsCsv As Boolean
        Get
            Return Formatter.OutputFormat = OutputFormatter.DataFormat.CSV
        End Get
        Set(value As Boolean)
            Formatter.OutputFormat = If(value, OutputFormatter.DataFormat.CSV, OutputFormatter.DataFormat.Auto)
        End Set
    End Property
    Public Property AsHtm As Boolean
        Get
            Return Formatter.OutputFormat = OutputFormatter.DataFormat.HTM
        End Get
        Set(value As Boolean)
            Formatter.OutputFormat = If(value, OutputFormatter.DataFormat.HTM, OutputFormatter.DataFormat.Auto)
        End Set
    End Property

    Public Property Append As Boolean
        Get
            Return Formatter.Append
        End Get
        Set(value As Boolean)
            Formatter.Append = value
        End Set
    End Property

    Public Property AddRowNum As Boolean
        Get
            Return Formatter.AddRowNum
        End Get
        Set(value As Boolean)
            Formatter.AddRowNum = value
        End Set
    End Property

    Public Property DateTimeFormat As String
        Get
            Return Formatter.DateTimeFormat
        End Get
        Set(value As String)
            Formatter.DateTimeFormat = value
        End Set
    End Property
    Public Property DateFormat As String
        Get
            Return Formatter.DateFormat
        End Get
        Set(value As String)
            Formatter.DateFormat = value
        End Set
    End Property
    Public Property TimeFormat As String
        Get
            Return Formatter.TimeFormat
        End Get
        Set(value As String)
            Formatter.TimeFormat = value
        End Set
    End Property

    ''' <summary>
    ''' NoHeaders and SkipHeaders are two names for the same Formatter setting, so setting either
    ''' changes both.
    ''' </summary>
    Public Property NoHeaders As Boolean
        Get
            Return Formatter.SkipHeaders
        End Get
        Set(value As Boolean)
            Formatter.SkipHeaders = value
        End Set
    End Property

    Public Property SkipHeaders As Boolean
        Get
            Return Formatter.SkipHeaders
        End Get
        Set(value As Boolean)
            Formatter.SkipHeaders = value
        End Set
    End Property

    Public Property InputSeparator As String
        Get
            Return Formatter.InputSeparator
        End Get
        Set(value As String)
            Formatter.InputSeparator = value
        End Set
    End Property
    Public Property Add As String
        Get
            Return Formatter.Add
        End Get
        Set(value As String)
            Formatter.Add = value
        End Set
    End Property

    Public Property OutputSeparator As String
        Get
            Return Formatter.OutputSeparator
        End Get
        Set(value As String)
            Formatter.OutputSeparator = value
        End Set
    End Property
    ''' <summary>
    ''' Another name for OutputSeparator; the input separator is a separate setting.
    ''' </summary>
    Public Property Separator As String
        Get
            Return Formatter.OutputSeparator
        End Get
        Set(value As String)
            Formatter.OutputSeparator = value
        End Set
    End Property

    Public Property QuoteChar As String
        Get
            Return Formatter.QuoteChar
        End Get
        Set(value As String)
            Formatter.QuoteChar = value
        End Set
    End Property

    Public Property EscapeChar As String
        Get
            Return Formatter.EscapeChar
        End Get
        Set(value As String)
            Formatter.EscapeChar = value
        End Set
    End Property

    Public Property NoTemplate As Boolean
        Get
            Return Formatter.NoTemplate
        End Get
        Set(value As Boolean)
            Formatter.NoTemplate = value
        End Set
    End Property
    Public Property Template As String
        Get
            Return Formatter.Template
        End Get
        Set(value As String)
            Formatter.Template = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return Formatter.Title
        End Get
        Set(value As String)
            Formatter.Title = value
        End Set
    End Property

    Public Property PlaceHolder As String
        Get
            Return Formatter.PlaceHolder
        End Get
        Set(value As String)
            Formatter.PlaceHolder = value
        End Set
    End Property

    ''' <summary>
    ''' These three, like Table, Fmt and InsertIdentity below, are held on this object and are not
    ''' forwarded to Formatter.
    ''' </summary>
    Public Property InsertNulls As Boolean
    Public Property SingleLineSQL As Boolean
    Public Property GroupSize As Integer

    Public Property Trace As Boolean
        Get
            Return Formatter.TraceEnabled
        End Get
        Set(value As Boolean)
            Formatter.TraceEnabled = value
        End Set
    End Property

    Public Property ConnectionTimeout As Integer
        Get
            Return Formatter.ConnectionTimeout
        End Get
        Set(value As Integer)
            Formatter.ConnectionTimeout = value
        End Set
    End Property

    Public Property CommandTimeout As Integer
        Get
            Return Formatter.CommandTimeout
        End Get
        Set(value As Integer)
            Formatter.CommandTimeout = value
        End Set
    End Property

    Public Property NoTransaction As Boolean
        Get
            Return Formatter.NoTransaction
        End Get
        Set(value As Boolean)
            Formatter.NoTransaction = value
        End Set
    End Property

    ''' <summary>
    ''' Bracketed because Set is a keyword; its text goes to Formatter.SqlParameters.
    ''' </summary>
    Public Property [Set] As String
        Get
            Return Formatter.SqlParameters
        End Get
        Set(value As String)
            Formatter.SqlParameters = value
        End Set
    End Property

    Public Property Table As String
    Public Property Fmt As String
    Public Property InsertIdentity As Boolean
    ''' <summary>
    ''' Receives most formatting, timeout and transaction options through the forwarding properties
    ''' above. It is created with the instance, so those setters always find it present.
    ''' </summary>
    Friend Formatter As New OutputFormatter

    ''' <summary>
    ''' Nothing means no database flag has chosen a server; Server and MsSql both treat that as SQL
    ''' Server.
    ''' </summary>
    Private _Server As DbServer

    ''' <summary>
    ''' Creates the SQL Server implementation on first read and keeps it, so after one read the
    ''' default stays fixed until a flag replaces it.
    ''' </summary>
    Friend Property Server As DbServer
        Get
            If _Server Is Nothing Then _Server = New DbServerSqlServer()
            Return _Server
        End Get
        Set(value As DbServer)
            _Server = value
        End Set
    End Property

    ''' <summary>
    ''' True while no server is chosen, matching the lazy default. Each flag setter replaces the
    ''' whole server, so the last flag set to True wins. Setting a flag to False drops the current
    ''' choice even if it is a different server: SqlCe = False after MySql = True reverts to the SQL
    ''' Server default.
    ''' </summary>
    Public Property MsSql As Boolean
        Get
            Return _Server Is Nothing OrElse Me.Server.ServerType = DbServerType.SqlServer
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerSqlServer(), Nothing)
        End Set
    End Property
    ''' <summary>
    ''' Reads _Server rather than Server first, so checking this flag does not create the default
    ''' SQL Server instance.
    ''' </summary>
    Public Property SqlCe As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.SqlServerCE
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerSqlServerCE(), Nothing)
        End Set
    End Property
    Public Property MySql As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.MySql
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerMySQL(), Nothing)
        End Set
    End Property
    Public Property Oracle As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.Oracle
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerOracle(), Nothing)
        End Set
    End Property
    Public Property DB2 As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.DB2
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerDB2(), Nothing)
        End Set
    End Property
    Public Property NuoDB As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.NuoDB
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerNuoDB(), Nothing)
        End Set
    End Property
    Public Property PgSQL As Boolean
        Get
            Return _Server IsNot Nothing AndAlso Me.Server.ServerType = DbServerType.PostgreSQL
        End Get
        Set(value As Boolean)
            _Server = If(value, New DbServerPostgreSQL(), Nothing)
        End Set
    End Property
End Class
