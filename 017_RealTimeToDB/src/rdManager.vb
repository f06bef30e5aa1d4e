' Builds a set of database tables fed by live-data servers and keeps them refreshed on a timer.
' Start reads connection strings into rdDatabase objects, loads each database's table and column
' configuration, and creates one rdTable for each table and server ProgID pair, plus one IRDServer
' for each ProgID. The timer asks every server to refresh, and servers report back through
' ServerWorkCompleted, which updates the matching tables and queues their saves. StopAll
' terminates tables asynchronously, and TableWorkCompleted removes each one as it finishes,
' calling the close callback when none remain. The timer's Elapsed handler is switched between a
' one-shot startup handler and the periodic refresh handler, and the Start/Pause/Stop enabled
' properties are raised through PropertyChanged for bound UI.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Globalization
Imports System.Reflection

Public Class rdManager
  Implements INotifyPropertyChanged
  Implements IDisposable

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' The form serves as the timer's SynchronizingObject, so Elapsed handlers run on its thread and
  ''' may change its cursor and the bound Tables list.
  ''' </summary>
  Private ParentForm As Form
  ''' <summary>
  ''' Keyed by "server.database", or by the server alone when the connection string names no
  ''' database; LoadConnections rebuilds it on each Start.
  ''' </summary>
  Private Databases As New Dictionary(Of String, rdDatabase)
  Private _Tables As New BindingList(Of rdTable)
  ''' <summary>
  ''' Keyed by ProgID: every table that uses the same ProgID shares one server instance.
  ''' </summary>
  Private Servers As New Dictionary(Of String, IRDServer)
  ''' <summary>
  ''' Set true only by StartAll, so the admin-restart prompt in Start appears for a user-initiated
  ''' start and never for StartAtStartup.
  ''' </summary>
  Private AdminRequestEnable As Boolean
  Private _IsStopping As Boolean
  Private _InstanceName As String
  ''' <summary>
  ''' A non-DDE server whose NoDataCycleCount exceeds this value is restarted in
  ''' ServerWorkCompleted; Start reloads it from the "NoDataLimit" setting.
  ''' </summary>
  Private NoDataLimit As Integer = 20
  ''' <summary>
  ''' Saved by StopAll and invoked once the last table has been removed.
  ''' </summary>
  Private CloseForm As Action

  Public Sub New(parent As Form)
    Me.ParentForm = parent
    Me.RefreshTimer = New Timers.Timer()
    ' Taken from the "RefreshTimerInterval" setting, with a default of 2000 ms; StartAll and
    ' StartAtStartup later change it to 100 ms, and Start sets it back.
    Me.RefreshTimer.Interval = ConfigurationHelper.GetAppSettingsInteger("RefreshTimerInterval", DefaultRefreshTimerInterval)
    Me.RefreshTimer.SynchronizingObject = parent
    Me.RefreshTimer.AutoReset = True
    ' Removing the handler before adding it keeps exactly one subscription; RemoveHandler does
    ' nothing when the handler is not attached.
    RemoveHandler Me.RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
    AddHandler Me.RefreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed
    ' When the setting is absent, -1 is passed to dbConnect unchanged, for both timeouts.
    dbConnect.ConnectionTimeout = ConfigurationHelper.GetAppSettingsInteger("ConnectionTimeout", -1)
    dbConnect.CommandTimeout = ConfigurationHelper.GetAppSettingsInteger("CommandTimeout", -1)
    ' The processor is attached once per manager, before any table exists, because
    ' rdTable.DataProcessor is shared by all tables.
    AttachDataProcessor()
  End Sub

#Region "Data Processor"
  ''' <summary>
  ''' Resolves the "DataProcessor" setting first as a path on its own and then as a file next to
  ''' this assembly. Whether loading fails or AppStart throws, rdTable.DataProcessor ends up
  ''' Nothing, so Dispose never calls AppStop on a processor that did not start.
  ''' </summary>
  Private Sub AttachDataProcessor()
    Dim processorName As String = ConfigurationHelper.GetAppSettingsString("DataProcessor", "")
    If Not String.IsNullOrEmpty(processorName) Then
      ' CodeBase is a URI string; LocalPath turns it into a file-system path.
      Dim uri As Uri = New Uri(Assembly.GetExecutingAssembly().CodeBase)
      Dim ownDir As String = IO.Path.GetDirectoryName(uri.LocalPath)
      Dim filename As String
      If IO.File.Exists(processorName) Then
        filename = processorName
      ElseIf IO.File.Exists(IO.Path.Combine(ownDir, processorName)) Then
        filename = IO.Path.Combine(ownDir, processorName)
      Else
        AppMessage.Add(Me, "Data processor {0} does not exists", processorName)
        Return
      End If
      Dim message As String = Nothing
      ' When no instance is returned, message holds the reason, and it is logged below.
      rdTable.DataProcessor = LoadAssembly(Of RenlaLix.IRDDataProcessor)(filename, message)
      If rdTable.DataProcessor Is Nothing Then
        AppMessage.Add(Me, "Attaching data processor {0}: {1}", processorName, message)
      Else
        Try
          rdTable.DataProcessor.AppStart()
        Catch ex As Exception
          rdTable.DataProcessor = Nothing
          AppMessage.Add(Me, "Attaching data processor {0}: {1}", processorName, ex.Message)
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Scans the assembly's public types in order and instantiates the first one that implements T,
  ''' matching T by full name. Returns Nothing and sets message when no type matches or loading
  ''' fails; every exception is turned into message rather than thrown.
  ''' </summary>
  Private Shared Function LoadAssembly(Of T)(filename As String, ByRef message As String) As T
    ' Returns without setting message; AttachDataProcessor checks that the file exists before
    ' calling.
    If Not IO.File.Exists(filename) Then Return Nothing
    Try
      Dim interfaceName As String = GetType(T).FullName
      For Each anAssembly As Type In Reflection.Assembly.LoadFrom(filename).GetExportedTypes()
        If anAssembly.GetInterface(interfaceName) IsNot Nothing Then
          ' CreateInstance needs a public parameterless constructor; otherwise the
          ' MissingMethodException below is caught, and a constructor that throws arrives as
          ' TargetInvocationException.
          Return DirectCast(Activator.CreateInstance(anAssembly), T)
        End If
      Next
      ' Reached only after every exported type has been checked without a match.
      message = String.Format(CultureInfo.InvariantCulture, "The {0} interface is not implemented", interfaceName)
    Catch ex As IO.FileNotFoundException
      message = ex.Message
    Catch ex As IO.FileLoadException
      message = ex.Message
    Catch ex As BadImageFormatException
      message = ex.Message
    Catch ex As Security.SecurityException
      message = ex.Message 'user must add the dll to the trusted list
    Catch ex As Reflection.TargetInvocationException
      message = ex.Message
    Catch ex As MissingMethodException
      message = ex.Message
    Catch ex As Exception
      message = ex.Message
    End Try
    Return Nothing
  End Function
#End Region
#Region "Properties"
  ''' <summary>
  ''' True while nothing is loaded or while the timer is paused. For example, 3 tables with the
  ''' timer stopped by PauseAll give True.
  ''' </summary>
  Public ReadOnly Property StartEnabled As Boolean
    Get
      Return Me.Tables.Count = 0 OrElse Not Me.RefreshTimer.Enabled
    End Get
  End Property

  Public ReadOnly Property PauseEnabled As Boolean
    Get
      ' Also False during StopAll, so a stop cannot be turned into a pause.
      Return Me.Tables.Count > 0 AndAlso Me.RefreshTimer.Enabled AndAlso Not Me.IsStopping
    End Get
  End Property

  Public ReadOnly Property StopEnabled As Boolean
    Get
      ' Stays available while the timer is paused, but not after a stop has begun.
      Return Me.Tables.Count > 0 AndAlso Not Me.IsStopping
    End Get
  End Property

  Public ReadOnly Property ReadyToClose As Boolean
    Get
      ' The form can close only after every table has terminated and been removed and the timer is
      ' stopped.
      Return Me.Tables.Count = 0 AndAlso Not Me.RefreshTimer.Enabled
    End Get
  End Property

  Protected Sub NotifyPropertyChanged(propertyName As String)
    ' PropertyChangedEvent is the backing field that VB generates for the event; the check skips
    ' building event args when nothing is subscribed.
    If PropertyChangedEvent IsNot Nothing Then
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End If
  End Sub

  Public ReadOnly Property Tables As BindingList(Of rdTable)
    Get
      Return Me._Tables
    End Get
  End Property

  Private Property IsStopping As Boolean
    Get
      Return Me._IsStopping
    End Get
    Set(value As Boolean)
      ' Raises the three notifications only on an actual change, because StopAll and
      ' TableWorkCompleted may set the same value again.
      If Me._IsStopping = value Then Return
      Me._IsStopping = value
      NotifyPropertyChanged("StartEnabled")
      NotifyPropertyChanged("PauseEnabled")
      NotifyPropertyChanged("StopEnabled")
    End Set
  End Property

  ''' <summary>
  ''' Lazily filled from the "InstanceName" setting, falling back to "x64" or "x86" by process
  ''' bitness. Setting Nothing forces a re-read on the next get, which Start uses. A table whose
  ''' configuration names a different instance is skipped.
  ''' </summary>
  Public Property InstanceName As String
    Get
      If String.IsNullOrEmpty(Me._InstanceName) Then
        Me._InstanceName = ConfigurationHelper.GetAppSettingsString("InstanceName", Nothing)
        If String.IsNullOrEmpty(Me._InstanceName) Then Me._InstanceName = If(Environment.Is64BitProcess, "x64", "x86")
      End If
      Return Me._InstanceName
    End Get
    Set(value As String)
      Me._InstanceName = value
    End Set
  End Property

#End Region

#Region "Connection"
  ''' <summary>
  ''' On a configuration error it logs and returns before clearing, so Databases keeps its previous
  ''' contents.
  ''' </summary>
  Private Sub LoadConnections()
    Dim connections As ConnectionStringSettingsCollection = Nothing
    Try
      connections = ConfigurationManager.ConnectionStrings
    Catch ex As ConfigurationErrorsException
      If ex.InnerException IsNot Nothing Then
        AppMessage.Add(Me, "Loading connections: {0}", ex.Message & " " & ex.InnerException.Message)
      Else
        AppMessage.Add(Me, "Loading connections: {0}", ex.Message)
      End If
      Return
    End Try

    Databases.Clear()

    For Each item As ConnectionStringSettings In connections
      ' Skips empty strings, entries without a source file, and any connection string containing
      ' "aspnet". Mono leaves Source empty; there IsPresent tells the file's own entries from the
      ' machine.config ones.
      If Not String.IsNullOrEmpty(item.ConnectionString) AndAlso (Not String.IsNullOrEmpty(item.ElementInformation.Source) OrElse (Type.GetType("Mono.Runtime") IsNot Nothing AndAlso item.ElementInformation.IsPresent)) AndAlso item.ConnectionString.IndexOf("aspnet", StringComparison.OrdinalIgnoreCase) < 0 Then
        Dim server As String = DbNameHelper.GetServer(item.ConnectionString)
        Dim database As String = DbNameHelper.GetDatabase(item.ConnectionString)
        ' Example: server "srv" and database "db" give "srv.db"; an empty database gives "srv".
        Dim databaseName As String = If(String.IsNullOrEmpty(database), server, server & "." & database)
        Dim rdDatabase As rdDatabase = Nothing
        ' The first entry for a key wins; any later entry with the same key is only logged.
        If Not Databases.TryGetValue(databaseName, rdDatabase) Then
          Dim dbType As DbServerType = DbServerFinder.GetServerType(item.ProviderName, item.ConnectionString)
          ' Unknown and Sybase server types are never added.
          If dbType <> DbServerType.Unknown AndAlso dbType <> DbServerType.Sybase Then
            ' For a SQL Server CE connection, the database file has to exist before rdDatabase is
            ' built on it.
            CreateLocalDB(dbType, item.ConnectionString)
            rdDatabase = New rdDatabase(item.ProviderName, item.ConnectionString, dbType)
            Databases.Add(databaseName, rdDatabase)
            AppMessage.Add(Me, "Connection {0} added", databaseName)
          End If
        Else
          AppMessage.Add(Me, "Duplicated connection {0} skipped", databaseName)
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Copies the template Resources\rtd.sdf from this assembly's folder to the path named in a SQL
  ''' Server CE connection string. It does so only when that path ends with rtd.sdf and no file
  ''' exists there yet.
  ''' </summary>
  Friend Shared Sub CreateLocalDB(serverType As DbServerType, connectionString As String)
    If serverType <> DbServerType.SqlServerCE OrElse String.IsNullOrEmpty(connectionString) Then Return
    ' The connection string is expanded first, so the file path is checked after expansion.
    Dim fileName = DbNameHelper.GetServer(dbConnect.ExpandConnectionString(connectionString))
    If String.IsNullOrEmpty(fileName) OrElse IO.File.Exists(fileName) OrElse Not fileName.EndsWith("rtd.sdf", StringComparison.OrdinalIgnoreCase) Then Return

    Dim uri As Uri = New Uri(Assembly.GetExecutingAssembly().CodeBase)
    Dim ownDir As String = IO.Path.GetDirectoryName(uri.LocalPath)
    Dim resourceFile As String = IO.Path.Combine(ownDir, "Resources\rtd.sdf")
    If Not IO.File.Exists(resourceFile) Then Return

    Try
      If Not IO.Directory.Exists(IO.Path.GetDirectoryName(fileName)) Then
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(fileName))
      End If
      ' The copy never overwrites. Any directory or copy error is ignored, so a missing file shows
      ' up later when the database is loaded.
      IO.File.Copy(resourceFile, fileName, False)
    Catch ex As ArgumentException
    Catch ex As IO.IOException
    Catch ex As NotSupportedException
    Catch ex As UnauthorizedAccessException
    End Try
  End Sub
#End Region

#Region "Server and Tables"
  ''' <summary>
  ''' Acts only when nothing is loaded and the timer is idle. It arms a one-shot 100 ms timer that
  ''' runs RefreshTimer_StartElapsed, with admin prompts turned off.
  ''' </summary>
  Public Sub StartAtStartup()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("StartAtStartup")
    ' Not applies after the comparison, so this reads "no tables and timer not running".
    If Not Me.Tables.Count > 0 AndAlso Not Me.RefreshTimer.Enabled Then
      RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_Elapsed
      RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_StartElapsed
      AddHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_StartElapsed
      Me.AdminRequestEnable = False
      Me.RefreshTimer.AutoReset = False
      Me.RefreshTimer.Interval = 100
      Me.RefreshTimer.Start()
    End If
  End Sub

  ''' <summary>
  ''' With tables already loaded this only resumes refreshing; otherwise it schedules the same
  ''' deferred full start as StartAtStartup, but with admin prompts allowed.
  ''' </summary>
  Public Sub StartAll()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("StartAll")
    If Me.Tables.Count > 0 Then
      Me.StartTimer()
    Else
      RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_Elapsed
      RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_StartElapsed
      AddHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_StartElapsed
      Me.AdminRequestEnable = True
      ' AutoReset False makes the startup handler fire once; RefreshTimer_StartElapsed turns it
      ' back on.
      Me.RefreshTimer.AutoReset = False
      Me.RefreshTimer.Interval = 100
      Me.RefreshTimer.Start()
    End If
  End Sub

  ''' <summary>
  ''' Swaps back to the refresh handler before calling Start. Start may start the timer, and each
  ''' tick after that must reach RefreshTimer_Elapsed rather than start again.
  ''' </summary>
  Private Sub RefreshTimer_StartElapsed(sender As Object, e As Timers.ElapsedEventArgs)
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("RefreshTimer_StartElapsed")
    Me.RefreshTimer.Stop()

    RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_StartElapsed
    RemoveHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_Elapsed
    AddHandler Me.RefreshTimer.Elapsed, AddressOf Me.RefreshTimer_Elapsed

    Me.ParentForm.Cursor = Cursors.WaitCursor
    Try
      Me.RefreshTimer.AutoReset = True
      Me.Start()
    Finally
      ' The wait cursor is restored even when Start throws.
      Me.ParentForm.Cursor = Cursors.Default
    End Try
  End Sub

  Private Sub Start()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("Start")
    ' When the assembly's major version is 4 or higher and GetDaysLeft returns 0, Start returns
    ' without loading anything.
    If Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 AndAlso DbRegFunctions.GetDaysLeft() = 0 Then Return
    If Me.Tables.Count > 0 Then
      Me.StartTimer()
      Return
    End If

    ' Clearing the name makes the next read take the current setting.
    Me.InstanceName = Nothing
    ' Padding with spaces lets the checks below match whole tokens. Example: the setting "ABC"
    ' becomes " ABC ", then " TOS ABC ", then " VFX TOS ABC ", so TOS and VFX are always in the
    ' list.
    Dim asAdmin As String = String.Concat(" ", ConfigurationHelper.GetAppSettingsString("ServersAsAdmin", "TOS VFX").Trim(), " ")
    If asAdmin.IndexOf(" TOS ", StringComparison.OrdinalIgnoreCase) < 0 Then asAdmin = String.Concat(" TOS ", asAdmin.Trim(), " ")
    If asAdmin.IndexOf(" VFX ", StringComparison.OrdinalIgnoreCase) < 0 Then asAdmin = String.Concat(" VFX ", asAdmin.Trim(), " ")
    Me.LoadConnections()
    NoDataLimit = ConfigurationHelper.GetAppSettingsInteger("NoDataLimit", 20)
    rdTable.RefreshTaskInterval = ConfigurationHelper.GetAppSettingsInteger("RefreshTaskInterval", 0)
    ' Only tableCollumns is cleared for each database; tableConfigurations is filled by each
    ' db.Load and is never cleared inside this loop.
    Dim tableConfigurations As New Dictionary(Of String, rdTableConfiguration)(StringComparer.OrdinalIgnoreCase)
    Dim tableCollumns As New Dictionary(Of String, List(Of rdColumn))(StringComparer.OrdinalIgnoreCase)
    Dim defaultConfiguration As New rdTableConfiguration()
    Dim isAdmin As Boolean = AdminHelper.IsRunAsAdmin()
    Dim isSkipped As Boolean = True
    Dim doNotAskAgain As Boolean = False
    For Each db As rdDatabase In Databases.Values
      tableCollumns.Clear()
      AppMessage.Add(db, "Database {0} loading ...", db.DatabaseName)
      ' A failed load logs the connection's last message when there is one, and the database is
      ' skipped.
      If Not db.Load(tableConfigurations, tableCollumns) Then
        If String.IsNullOrEmpty(db.Connect.LastMessage) Then
          AppMessage.Add(db, "Error of database {0} loading", db.DatabaseName)
        Else
          AppMessage.Add(db, db.Connect.LastMessage)
        End If
        Continue For
      End If

      If tableCollumns.Count = 0 Then
        AppMessage.Add(Me, "Database {0} has no configuration", db.DatabaseName)
        Continue For
      End If

      AppMessage.Add(db, "Database {0} loaded", db.DatabaseName)

      'to avoid duplicates
      Dim tableNamesAndProgIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
      Dim tableConfiguration As rdTableConfiguration = Nothing
      For Each tableName As String In tableCollumns.Keys
        If Not tableConfigurations.TryGetValue(tableName, tableConfiguration) Then
          ' Tables without a configuration entry use the shared default configuration, with
          ' TableName set to this table.
          tableConfiguration = defaultConfiguration
          tableConfiguration.TableName = tableName
        Else
          If tableConfiguration.IsDisabled Then
            AppMessage.Add(Me, "Table {0} is disabled", tableConfiguration.Table)
            Continue For
          ElseIf Not String.IsNullOrEmpty(tableConfiguration.InstanceName) AndAlso Not String.Equals(tableConfiguration.InstanceName, Me.InstanceName, StringComparison.OrdinalIgnoreCase) Then
            AppMessage.Add(Me, "Table {0} is skipped by instance name {1}", tableConfiguration.Table, tableConfiguration.InstanceName)
            Continue For
          End If
        End If

        Dim columns As List(Of rdColumn) = tableCollumns(tableName)
        For Each column As rdColumn In columns
          'column is the server name
          If column.ProgID IsNot Nothing Then
            Dim tableNameAndProgId As String = tableName & "." & column.ProgID
            If Not tableNamesAndProgIDs.Contains(tableNameAndProgId) Then
              tableNamesAndProgIDs.Add(tableNameAndProgId)
              ' True when this ProgID appears in the admin-only list.
              isSkipped = (asAdmin.IndexOf(" " & column.ProgID & " ", StringComparison.OrdinalIgnoreCase) >= 0)
              ' The prompt appears only for an admin-only server, when the process is not
              ' elevated, the user has not declined yet, and the start came from StartAll.
              If isSkipped AndAlso Not isAdmin AndAlso Not doNotAskAgain AndAlso Me.AdminRequestEnable Then
                If MsgBox(LocalizationManager.GetString("Server {0} requires admin privileges to get the data.\r\nWould you like to restart the app with the admin privileges?", column.ProgID), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then
                  doNotAskAgain = True
                  ' Declining skips this column and suppresses the prompt for the rest of this
                  ' Start.
                  Continue For
                Else
                  ' When the restart succeeds, Start returns before any server starts. When it
                  ' fails, the code falls through and the table is logged as skipped.
                  If AdminHelper.RestartAsAdmin("/start") Then
                    Return
                  End If
                End If
              End If

              If isSkipped AndAlso Not isAdmin Then
                AppMessage.Add(Me, "Table {0} is skipped as required Admin privileges for {1} server", tableConfiguration.Table, column.ProgID)
              Else
                Me.AddTable(db, tableName, column.ProgID, column.IsDdeField, tableConfiguration, columns)
              End If
            End If
          End If
        Next
      Next
    Next

    ' Runs ServerStart once on every server created above and logs its status.
    For Each server As IRDServer In Me.Servers.Values
      Dim start As Integer = server.ServerStart()
      AppMessage.Add(Me, "Server {0} start status: {1}", server.ProgID, start)
    Next

    'the first fast loading
    Dim loadingStarted As Boolean = False
    ' Only operational tables get the first load, and the timer starts only if at least one load
    ' was started.
    For Each table As rdTable In Me.Tables
      If table.IsOperational Then
        table.LoadAsync()
        loadingStarted = True
      End If
    Next

    ' Replaces the 100 ms startup interval with the configured refresh interval.
    Me.RefreshTimer.Interval = ConfigurationHelper.GetAppSettingsInteger("RefreshTimerInterval", DefaultRefreshTimerInterval)
    If loadingStarted Then
      StartTimer()
    End If
    NotifyPropertyChanged("StartEnabled")
    NotifyPropertyChanged("PauseEnabled")
    NotifyPropertyChanged("StopEnabled")
  End Sub

  ''' <summary>
  ''' Ignores a table that already exists for the same database, table name and ProgID. Otherwise it
  ''' checks, in order, the time zone, the table count, the number of distinct connection strings
  ''' and the server count, and any failed check logs a message and adds nothing.
  ''' </summary>
  Private Sub AddTable(database As rdDatabase, tableName As String, progID As String, isDDE As Boolean, configuration As rdTableConfiguration, columns As List(Of rdColumn))
    If Me.TableIndexOf(database, tableName, progID) < 0 Then
      Dim timeZoneInfo As TimeZoneInfo = Nothing
      ' An unparseable time zone refuses the table.
      If Not TimeZoneHelper.ParseToTimeZoneInfo(configuration.TimeZone, timeZoneInfo) Then
        AppMessage.Add(Me, "Table {0} has invalid time zone: {1}", tableName, configuration.TimeZone)
        Return
      End If
      'licensing
      Dim codeProduct As Integer = 0
      ' Any exception while parsing or verifying the product code leaves codeProduct at 0.
      If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
        Try
          Dim pcd As New PCode(DbRegRegistry.ProductCode)
          If pcd.VerifyCode() Then
            codeProduct = pcd.Product
          End If
        Catch ex As Exception
        End Try
      End If
      ' Up to 7 tables need no code. After that: 121 allows up to 10 tables, 122 up to 15, 124 has
      ' no limit, and anything else is refused. Example: 121 with 10 tables already loaded fails
      ' Count < 10, so the 11th table is refused.
      If Me.Tables.Count >= 7 Then
        If Not DbRegRegistry.IsCodeOK() Then
          'free table count has been used
          AppMessage.Add(Me, "Table {0} is not licensed", tableName)
          Return
        ElseIf (codeProduct = 121 AndAlso Me.Tables.Count < 10) OrElse (codeProduct = 122 AndAlso Me.Tables.Count < 15) Then
          'licensed
        ElseIf codeProduct <> 124 Then
          AppMessage.Add(Me, "Table {0} is not licensed", tableName)
          Return
        End If
      End If

      ' Counts distinct connection strings, including the new table's. More than 2 needs IsCodeOK,
      ' with 122 allowing up to 5 and 124 no limit.
      Dim servers As New HashSet(Of String)
      For Each existingTable As rdTable In Me.Tables
        servers.Add(existingTable.Database.Connect.ConnectionString)
      Next
      servers.Add(database.Connect.ConnectionString)
      If servers.Count > 2 Then
        If Not DbRegRegistry.IsCodeOK() Then
          'free table count has been used
          AppMessage.Add(Me, "Database table {0} is not licensed", tableName)
          Return
        ElseIf codeProduct = 122 AndAlso servers.Count <= 5 Then
          'licensed
        ElseIf codeProduct <> 124 Then
          AppMessage.Add(Me, "Database table {0} is not licensed", tableName)
          Return
        End If
      End If

      Dim server As IRDServer = Nothing
      If Not Me.Servers.TryGetValue(progID, server) Then
        ' AndAlso binds tighter than OrElse: a new server is allowed while fewer than 2 exist, or
        ' when the code is OK and the product is 122 or 124.
        If Me.Servers.Count < 2 OrElse DbRegRegistry.IsCodeOK() AndAlso (codeProduct = 122 OrElse codeProduct = 124) Then
          If isDDE Then
            server = New ddeServer(progID, AddressOf Me.ServerWorkCompleted)
          Else
            server = New rdServer(progID, AddressOf Me.ServerWorkCompleted)
          End If
          Me.Servers.Add(progID, server)
          If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("AddServer", server)
        Else
          'free server count has been used
          AppMessage.Add(Me, "Server {0} is not licensed", progID)
          Return
        End If
      End If
      ' LicensedRowCount is shared by all tables; any other product code leaves it unchanged.
      If DbRegRegistry.IsCodeOK() Then
        If codeProduct = 120 Then
          rdTable.LicensedRowCount = 50
        ElseIf codeProduct = 121 Then
          rdTable.LicensedRowCount = 510
        ElseIf codeProduct = 122 Then
          rdTable.LicensedRowCount = 1000
        ElseIf codeProduct = 124 Then
          rdTable.LicensedRowCount = 1000000
        End If
      End If

      Dim table As rdTable = Nothing
      Dim tempTable As rdTable = Nothing
      Try
        ' If anything after construction throws, tempTable is still set and Finally disposes the
        ' half-built table; the exception still propagates.
        tempTable = New rdTable(database, tableName, columns, configuration.LoadCode, configuration.IsHistory, server, AddressOf Me.TableWorkCompleted)
        table = tempTable
        table.TimeZone = timeZoneInfo
        tempTable = Nothing
      Finally
        If tempTable IsNot Nothing Then tempTable.Dispose()
      End Try

      ' Adding to the BindingList notifies any bound UI.
      Me.Tables.Add(table)
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("AddTable", table)
      AppMessage.Add(Me, "Table {0} added", table.Table)
    End If
  End Sub

  ''' <summary>
  ''' Names are compared case-insensitively and the database by reference. Returns -1 when there is
  ''' no match.
  ''' </summary>
  Private Function TableIndexOf(database As rdDatabase, queryObject As String, progID As String) As Integer
    For i As Integer = 0 To Me.Tables.Count - 1
      Dim table As rdTable = Me.Tables(i)
      If String.Equals(table.TableName, queryObject, StringComparison.OrdinalIgnoreCase) AndAlso _
          String.Equals(table.ProgID, progID, StringComparison.OrdinalIgnoreCase) AndAlso _
          Object.ReferenceEquals(table.Database, database) Then
        Return i
      End If
      table = Nothing
    Next

    Return -1
  End Function

  ''' <summary>
  ''' Only stops the timer; tables and servers stay, so StartAll resumes through StartTimer.
  ''' </summary>
  Public Sub PauseAll()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("PauseAll")
    Me.StopTimer()
  End Sub

  ''' <summary>
  ''' Tables end asynchronously and are removed in TableWorkCompleted. Servers are terminated,
  ''' removed and disposed here. closeForm runs at once only when no tables were loaded; otherwise
  ''' it runs when the last table is removed.
  ''' </summary>
  Public Sub StopAll(closeForm As Action)
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("StopAll")
    Me.CloseForm = closeForm
    Me.IsStopping = True
    Me.StopTimer()
    ' ToArray: under Mono a table that terminates at once can complete (and be removed in
    ' TableWorkCompleted) while this loop still runs.
    For Each table As rdTable In Me.Tables.ToArray()
      table.TerminateAsync()
    Next
    ' ToArray is needed because TerminateServer removes each server from the dictionary inside the
    ' loop.
    For Each server As IRDServer In Me.Servers.Values.ToArray()
      TerminateServer(server)
    Next

    If Me.Tables.Count = 0 Then
      Me.IsStopping = False
      If closeForm IsNot Nothing Then closeForm()
    End If
  End Sub

  Public Sub ReloadAll()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("ReloadAll")
    ' Unlike Start, this reloads every table, whether or not it is operational.
    For Each table As rdTable In Me.Tables
      table.LoadAsync()
    Next
  End Sub

  Public Sub SaveAll()
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("SaveAll")
    For Each server As IRDServer In Me.Servers.Values
      ' Passes True, while the timer's refresh passes False.
      server.RefreshAsync(True)
    Next
  End Sub

  Private Sub TerminateServer(server As IRDServer)
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("TerminateServer", server)
    server.ServerTerminate()
    ' The "stopped" message is logged only when IsOperational is still true after ServerTerminate.
    If server.IsOperational Then AppMessage.Add(Me, "Server {0} stopped", server.ProgID)
    Me.Servers.Remove(server.ProgID)
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("RemoveServer", server)
    server.Dispose()
  End Sub

  ''' <summary>
  ''' Restarts the server and then asks each table using its ProgID to reconnect.
  ''' </summary>
  Private Sub RestartServer(server As IRDServer)
    Dim status As Integer = server.ServerRestart()
    AppMessage.Add(Me, "Server {0} restart status: {1}", server.ProgID, status)
    If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then rdTrace.WriteLine("Server {0} restart status: {1}", server.ProgID, status)
    For Each table As rdTable In Me.Tables
      If table.ProgID = server.ProgID Then
        table.ReconnectAsync()
      End If
    Next
  End Sub
#End Region

#Region "Completions"
  ''' <summary>
  ''' Passed to each server when it is created. For every table with the server's ProgID, it copies
  ''' the error text, topic count and notify time, and queues a save unless a stop is under way. It
  ''' then logs the error once and restarts a silent non-DDE server.
  ''' </summary>
  Public Sub ServerWorkCompleted(result As Object)
    Dim server As IRDServer = TryCast(result, IRDServer)
    ' Checked before anything else, so callbacks that arrive after Dispose do nothing.
    If Me.disposedValue Then
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("ServerWorkCompleted", server, "Disposed")
      Return
    End If

    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerServerEvent("ServerWorkCompleted", server)
    If server Is Nothing Then
      rdTrace.WriteLine("rdManager.WorkCompleted Server is nothing")
      Return
    End If

    Dim trace As Boolean = False
    If rdTrace.TraceSaving.Enabled AndAlso rdTrace.SavingStopped Then
      rdTrace.WriteLine("rdManager.WorkCompleted {0} started", IIf(server Is Nothing, "empty!", server.ProgID))
      trace = True
    End If

    For Each table As rdTable In Me.Tables
      If table.ProgID = server.ProgID Then
        If Not String.IsNullOrEmpty(server.ErrorMessage) Then
          table.Status = server.ErrorMessage
        End If
        If trace Then rdTrace.WriteLine("Server {0} returns {1} topics", server.ProgID, server.LastTopicCount)
        table.LastTopicCount = server.LastTopicCount
        table.LastNotifyTime = server.NotifyTime
        ' The refresh start time moves forward only when topics arrived, or when the notify time
        ' is not earlier than the previous start.
        If server.LastTopicCount > 0 OrElse server.NotifyTime >= table.LastStartRefreshTime Then
          table.LastStartRefreshTime = server.StartRefreshTime
        End If
        If Not IsStopping Then
          table.SaveAsync()
        End If
      End If
    Next

    If Not String.IsNullOrEmpty(server.ErrorMessage) Then
      AppMessage.Add(Me, server.ErrorMessage)
      ' Clearing the error after logging means each message is reported once, even when many
      ' tables share the server.
      server.ErrorMessage = Nothing
    End If

    ' Example: with NoDataLimit at 20, a count of 21 triggers a restart and 20 does not.
    If Not IsStopping AndAlso Not server.IsDDE AndAlso server.NoDataCycleCount > NoDataLimit Then
      'restart the server
      Me.RestartServer(server)
    End If
    If trace Then rdTrace.WriteLine("rdManager.WorkCompleted {0} finished", IIf(server Is Nothing, "empty!", server.ProgID))
  End Sub

  ''' <summary>
  ''' Acts only on tables in the Terminated state. It removes and disposes each one, and when the
  ''' last is gone it clears IsStopping and runs the saved close callback.
  ''' </summary>
  Public Sub TableWorkCompleted(result As Object)
    Dim table As rdTable = TryCast(result, rdTable)
    If Me.disposedValue Then
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("TableWorkCompleted", table, "Disposed")
      Return
    End If

    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("TableWorkCompleted", table)
    If table IsNot Nothing AndAlso table.State = TableState.Terminated Then
      Me.Tables.Remove(table)
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerTableEvent("RemoveTable", table)
      AppMessage.Add(Me, "Table {0} stopped", table.Table)
      table.Dispose()

      If Me.Tables.Count = 0 Then
        Me.IsStopping = False
        If Me.CloseForm IsNot Nothing Then Me.CloseForm()
      End If
    End If
  End Sub
#End Region

#Region "Timer"
  Private Const DefaultRefreshTimerInterval As Integer = 2000
  Private RefreshTimer As Timers.Timer

  ''' <summary>
  ''' Notifies only on a real state change; StopEnabled does not depend on the timer, so it is not
  ''' raised.
  ''' </summary>
  Private Sub StartTimer()
    If Not Me.RefreshTimer.Enabled Then
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("RefreshTimer.Start")
      Me.RefreshTimer.Start()
      NotifyPropertyChanged("StartEnabled")
      NotifyPropertyChanged("PauseEnabled")
    End If
  End Sub

  Private Sub StopTimer()
    If Me.RefreshTimer.Enabled Then
      If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("RefreshTimer.Stop")
      Me.RefreshTimer.Stop()
      NotifyPropertyChanged("StartEnabled")
      NotifyPropertyChanged("PauseEnabled")
    End If
  End Sub

  ''' <summary>
  ''' Runs on the form's thread and only queues asynchronous refreshes; the results come back
  ''' through ServerWorkCompleted.
  ''' </summary>
  Private Sub RefreshTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
    If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("RefreshTimer_Elapsed")
    For Each server As IRDServer In Me.Servers.Values
      server.RefreshAsync(False)
    Next
  End Sub
#End Region

#Region "IDisposable Support"
  ''' <summary>
  ''' Also read by both completion callbacks, so late callbacks are ignored after disposal.
  ''' </summary>
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If rdTrace.TraceManager.Enabled Then rdTrace.TraceManagerEvent("Dispose")

        If RefreshTimer IsNot Nothing Then
          If RefreshTimer.Enabled Then RefreshTimer.Stop()
          RefreshTimer.Dispose()
        End If

        If rdTable.DataProcessor IsNot Nothing Then
          Try
            rdTable.DataProcessor.AppStop()
          Catch ex As Exception
          End Try
        End If

        For Each table As rdTable In Me.Tables
          If table IsNot Nothing Then table.Dispose()
        Next

        For Each server As IRDServer In Me.Servers.Values.ToArray()
          If server IsNot Nothing Then server.Dispose()
        Next
      End If
    End If
    ' Set even when disposing is False, so later calls and callbacks do nothing.
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    ' Dispose(True) has already released everything, so finalization is suppressed.
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
