' Holds process-wide settings as shared properties and fills them from the add-in assembly's own
' .config file. It also configures each table from files in a DataProviders folder next to that
' file, optionally loading a data provider assembly. LoadConfiguration sets DataProviderDirectory
' and DataCacheDirectory, and LoadTableConfiguration reads both, so the load must run before any
' table is configured. Missing files, bad configuration and I/O errors are caught, which leaves
' the defaults or earlier values in place.
Imports System.Configuration

''' <summary>
''' The private constructor stops instances from being created, so all state lives in the shared
''' members.
''' </summary>
Friend NotInheritable Class RtdConfiguration
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Set to the current culture when no culture is configured or the configured name is unknown.
    ''' </summary>
    Friend Shared Property AppCultureInfo As System.Globalization.CultureInfo

    Friend Shared Property SkipDownload As Boolean = False
    Friend Shared Property TraceDownload As Boolean = False
    Friend Shared Property TraceServer As Boolean = False
    Friend Shared Property TraceLicensing As Boolean = False
    ''' <summary>
    ''' Kept at 2000 when the key is missing, because LoadConfiguration passes the current value as
    ''' the default.
    ''' </summary>
    Friend Shared Property RefreshTimerInterval As Integer = 2000
    Friend Shared Property DataCacheDirectory As String
    Friend Shared Property DataProviderDirectory As String
    Friend Shared Property LogFileName As String
    Friend Shared Property YahooConsumerKey As String
    Friend Shared Property YahooConsumerSecret As String
    Friend Shared Property TimeZone As TimeZoneInfo

    ''' <summary>
    ''' Set before loading starts, so a second call does nothing even if the first load failed; the
    ''' overload that takes a file name does not check it.
    ''' </summary>
    Private Shared ConfigurationLoaded As Boolean

    Friend Shared Sub LoadConfiguration()
        If Not ConfigurationLoaded Then
            ConfigurationLoaded = True
            Dim localPath As New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            LoadConfiguration(localPath.LocalPath & ".config")
        End If
    End Sub

    Friend Shared Sub LoadConfiguration(fileName As String)
        ' Assigned before the Try, so tables can still find their files when the config file
        ' cannot be read.
        DataProviderDirectory = IO.Path.Combine(IO.Path.GetDirectoryName(fileName), "DataProviders")

        Try
            ' The install date is taken from the folder's last write time; I/O and security errors
            ' leave it unchanged.
            DbRegFunctions.InstallDate = (New System.IO.DirectoryInfo(DataProviderDirectory)).LastWriteTime
        Catch ex As System.IO.IOException
        Catch ex As Security.SecurityException
        End Try

        Const defaultAppDataDirectory As String = "Galtario\RealTimeToExcel"
        ' The per-user local application data folder holds the log file and, by default, the data
        ' cache.
        Dim logDirectory As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), defaultAppDataDirectory)
        CreateDirectoryIfNotExist(logDirectory)

        Try
            ' OpenMappedExeConfiguration reads the given file rather than the host process's
            ' configuration.
            Dim configFile As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = fileName}, ConfigurationUserLevel.None)
            Dim settings As KeyValueConfigurationCollection = configFile.AppSettings.Settings

            ' The culture comes from ConfigurationHelper.GetAppSettingsString, not from the
            ' settings collection opened above.
            Dim appCulture As String = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
            If String.IsNullOrEmpty(appCulture) Then
                RtdConfiguration.AppCultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Else
                Try
                    RtdConfiguration.AppCultureInfo = System.Globalization.CultureInfo.GetCultureInfo(appCulture)
                Catch ex As System.Globalization.CultureNotFoundException
                    RtdConfiguration.AppCultureInfo = System.Globalization.CultureInfo.CurrentCulture
                End Try
            End If

            ' Each helper call returns its last argument when the key is absent.
            RefreshTimerInterval = ConfigurationHelper.GetInteger(settings, "RefreshTimerInterval", RefreshTimerInterval)
            DataCacheDirectory = ConfigurationHelper.GetString(settings, "DataCacheDirectory", Nothing)
            YahooConsumerKey = ConfigurationHelper.GetString(settings, "YahooConsumerKey", Nothing)
            YahooConsumerSecret = ConfigurationHelper.GetString(settings, "YahooConsumerSecret", Nothing)
            SkipDownload = ConfigurationHelper.GetBoolean(settings, "SkipDownload", False)

            ' TimeZone is filled through the ByRef argument; an empty or unparseable value falls
            ' back to the local zone.
            If Not TimeZoneHelper.ParseToTimeZoneInfo(ConfigurationHelper.GetString(settings, "TimeZone", ""), TimeZone) Then
                TimeZone = TimeZoneInfo.Local
            End If

            TraceDownload = ConfigurationHelper.GetBoolean(settings, "TraceDownload", False)
            ' There is no separate key for server tracing; it follows TraceDownload.
            TraceServer = TraceDownload
            If TraceDownload Then
                LogFileName = ConfigurationHelper.GetString(settings, "LogFilename", Nothing)
                If Not String.IsNullOrEmpty(LogFileName) Then
                    ' Path.Combine keeps LogFilename unchanged if it is already an absolute path.
                    LogFileName = IO.Path.Combine(logDirectory, LogFileName)

                    Dim logException As String = Nothing
                    ' Each load deletes the old log so tracing starts in a fresh file; a failed
                    ' delete keeps its message to be traced later.
                    If IO.File.Exists(LogFileName) Then
                        Try
                            IO.File.Delete(LogFileName)
                        Catch ex As System.IO.IOException
                            logException = ex.Message
                        Catch ex As System.UnauthorizedAccessException
                            logException = ex.Message
                        Catch ex As System.ArgumentException
                            logException = ex.Message
                        Catch ex As System.NotSupportedException
                            logException = ex.Message
                        End Try
                    End If

                    Try
                        ' The default listener is removed only when it is first in the list; the
                        ' file listener is then added.
                        If Trace.Listeners.Count > 0 AndAlso TypeOf Trace.Listeners(0) Is DefaultTraceListener Then Trace.Listeners.RemoveAt(0)
                        Dim textListener As New TextWriterTraceListener(LogFileName)
                        Trace.Listeners.Add(textListener)
                    Catch ex As System.ArgumentNullException
                    End Try

                    ' The message is written only after the file listener is attached, so it lands
                    ' in the new log.
                    If Not String.IsNullOrEmpty(logException) AndAlso TraceDownload Then RtdTrace.WriteLine(logException)
                End If
            End If
        Catch ex As System.Configuration.ConfigurationErrorsException
        End Try

        ' This runs whether or not the config file loaded, so a cache directory is always chosen:
        ' DataCache under the log directory unless one is configured.
        If String.IsNullOrEmpty(DataCacheDirectory) Then
            DataCacheDirectory = IO.Path.Combine(logDirectory, "DataCache")
        End If
        CreateDirectoryIfNotExist(DataCacheDirectory)
    End Sub

    Friend Shared Sub CreateDirectoryIfNotExist(path As String)
        ' Failures are swallowed and the caller is not told; later use of the path simply finds no
        ' directory.
        If Not System.IO.Directory.Exists(path) Then
            Try
                System.IO.Directory.CreateDirectory(path)
            Catch ex As System.IO.IOException
            Catch ex As System.UnauthorizedAccessException
            Catch ex As System.ArgumentException
            Catch ex As System.NotSupportedException
            End Try
        End If
    End Sub

    Friend Shared Sub LoadTableConfiguration(table As RtdTable)
        ' A provider assembly is expected at DataProviders\<TableName>.dll.
        Dim fileName As String = IO.Path.Combine(DataProviderDirectory, table.TableName & ".dll")
        If IO.File.Exists(fileName) Then
            table.DataProvider = LoadAssembly(Of IDataProvider)(fileName)
        Else
            ' Without a DLL the base name has no extension, so the settings file is
            ' <TableName>.config rather than <TableName>.dll.config.
            fileName = IO.Path.Combine(DataProviderDirectory, table.TableName)
        End If

        fileName &= ".config"
        If IO.File.Exists(fileName) Then
            ' Tables without a provider get a five-second refresh, which the RefreshInterval key
            ' below can still override.
            If table.DataProvider Is Nothing Then
                table.RefreshInterval = TimeSpan.FromSeconds(5)
            End If

            Try
                Dim configFile As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = fileName}, ConfigurationUserLevel.None)
                Dim settings As KeyValueConfigurationCollection = configFile.AppSettings.Settings
                ' Each table property passes its current value as the default, so missing keys
                ' leave it unchanged.
                table.NextRequestDelay = ConfigurationHelper.GetInteger(settings, "NextRequestDelay", table.NextRequestDelay)
                table.RefreshInterval = ConfigurationHelper.GetTimeSpan(settings, "RefreshInterval", table.RefreshInterval)
                table.DataStartTime = ConfigurationHelper.GetTimeSpan(settings, "DataStartTime", table.DataStartTime)
                table.DataEndTime = ConfigurationHelper.GetTimeSpan(settings, "DataEndTime", table.DataEndTime)
                table.LoadEndTime = ConfigurationHelper.GetTimeSpan(settings, "LoadEndTime", table.LoadEndTime)
                table.LoadOnSaturday = ConfigurationHelper.GetInteger(settings, "LoadOnSaturday", table.LoadOnSaturday)
                table.LoadOnSunday = ConfigurationHelper.GetInteger(settings, "LoadOnSunday", table.LoadOnSunday)

                ' The comparison ignores case; any other value leaves AuthProvider as it was.
                If String.Equals(ConfigurationHelper.GetString(settings, "AuthProvider", Nothing), "Yahoo", StringComparison.OrdinalIgnoreCase) Then
                    table.AuthProvider = RtdTable.AuthProviders.Yahoo
                End If

                If table.DataProvider IsNot Nothing Then
                    If TypeOf table.DataProvider Is IDataProvider2 Then
                        ' IDataProvider2 providers get the shared cache directory and the table's
                        ' DataSource in a case-insensitive dictionary.
                        Dim keyValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"DataCacheDirectory", RtdConfiguration.DataCacheDirectory},
                                                                                                                  {"DataSource", ConfigurationHelper.GetString(settings, "DataSource", Nothing)}}
                        DirectCast(table.DataProvider, IDataProvider2).Initialize(keyValues)
                    End If
                    If TypeOf table.DataProvider Is IDataProvider3 Then
                        ' IDataProvider3 providers add their own entries to the table's synonym
                        ' collection.
                        DirectCast(table.DataProvider, IDataProvider3).GetSynonyms(table.Synonyms)
                    End If
                Else
                    ' A table without a provider uses a provider name and connection string read
                    ' from its config file.
                    table.DefaultSchema = ConfigurationHelper.GetString(settings, "DefaultSchema", Nothing)

                    Dim connectionSection As ConnectionStringsSection = configFile.ConnectionStrings
                    For Each connectionString As ConnectionStringSettings In connectionSection.ConnectionStrings
                        ' Only the first connection string with a non-empty source is used. Later
                        ' entries are ignored.
                        ' Mono leaves Source empty; there IsPresent tells the file's own entries from
                        ' the machine.config ones.
                        If Not String.IsNullOrEmpty(connectionString.ElementInformation.Source) OrElse (Type.GetType("Mono.Runtime") IsNot Nothing AndAlso connectionString.ElementInformation.IsPresent) Then
                            table.ProviderName = connectionString.ProviderName
                            table.ConnectionString = connectionString.ConnectionString
                            Exit For
                        End If
                    Next
                End If
            Catch ex As System.Configuration.ConfigurationErrorsException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the assembly and creates the first exported concrete type whose name equals the
    ''' assembly's simple name and that implements T by full name. For example, an assembly named
    ''' Quotes must export a class Quotes. Creation needs a public parameterless constructor, which
    ''' is why MissingMethodException is caught.
    ''' </summary>
    Private Shared Function LoadAssembly(Of T)(filename As String) As T
        If Not IO.File.Exists(filename) Then Return Nothing
        Try
            Dim interfaceName As String = GetType(T).FullName
            Dim assembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(filename)
            Dim assemblyName As String = assembly.GetName.Name
            Dim exportedTypes As Type() = assembly.GetExportedTypes
            For Each type As Type In exportedTypes
                If (type.Name = assemblyName) AndAlso (type.GetInterface(interfaceName) IsNot Nothing) AndAlso Not type.IsAbstract Then
                    Return DirectCast(Activator.CreateInstance(type), T)
                End If
            Next
        Catch ex As IO.FileNotFoundException
        Catch ex As IO.FileLoadException
        Catch ex As BadImageFormatException
        Catch ex As Security.SecurityException
        Catch ex As Reflection.TargetInvocationException
        Catch ex As MissingMethodException
        End Try
        ' Reached when no exported type matches or one of the listed exceptions was caught; the
        ' table then keeps no provider.
        Return Nothing
    End Function
End Class
