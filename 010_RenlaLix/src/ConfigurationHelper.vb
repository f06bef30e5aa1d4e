Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection

''' <summary>
''' Reads appSettings either from the add-in's own .dll.config or from the host executable's
''' config, and falls back to the given default.
''' </summary>
Friend NotInheritable Class ConfigurationHelper
    Private Sub New()
    End Sub

    ' Default: "MyAssembly Files\MyAssembly.dll.config"
    Friend Shared Function GetAssemblyConfiguration() As System.Configuration.Configuration
        ' ConfigurationManager alone would read the host process's config, so the assembly's
        ' own file is mapped explicitly.
        Dim asmUri As Uri = New Uri(Assembly.GetExecutingAssembly().CodeBase)
        Dim asmFileMap As ExeConfigurationFileMap = New ExeConfigurationFileMap With
            {
                .ExeConfigFilename = asmUri.LocalPath & ".config"
            }
        Return ConfigurationManager.OpenMappedExeConfiguration(asmFileMap, ConfigurationUserLevel.None)
    End Function

#Region "Assembly Settings"
    ' Default: "MyAssembly Files\MyAssembly.dll.config"
    Friend Shared Function GetAssemblySettingsString(ByVal name As String, ByVal defaultValue As String) As String
        ' The file is reopened and parsed on every call, so edits are seen on the next read.
        Return GetAppSettingsString(GetAssemblyConfiguration(), name, defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' Nothing is passed as the default so that both a missing value and an unparsable
        ' value end up as defaultValue.
        Return ParseInteger(GetAssemblySettingsString(name, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Return ParseBoolean(GetAssemblySettingsString(name, Nothing), defaultValue)
    End Function
#End Region

#Region "AppSettings"
    ''' <summary>
    ''' Whitespace and a sign are accepted, but thousands separators are not. Overflow returns
    ''' the default, e.g. " 42 " gives 42 and "99999999999" gives defaultValue.
    ''' </summary>
    Private Shared Function ParseInteger(ByVal s As String, ByVal defaultValue As Integer) As Integer
        If s Is Nothing Then Return defaultValue
        Dim i As Integer
        If Integer.TryParse(s, i) Then Return i
        Return defaultValue
    End Function

    ''' <summary>
    ''' "True" and "false" match in any case. Integers follow: "2" gives True, while "0" and
    ''' "-1" give False. "yes" gives defaultValue.
    ''' </summary>
    Friend Shared Function ParseBoolean(ByVal s As String, ByVal defaultValue As Boolean) As Boolean
        If s Is Nothing Then Return defaultValue
        Dim b As Boolean
        If Boolean.TryParse(s, b) Then Return b
        Dim i As Integer
        If Integer.TryParse(s, i) Then Return (i > 0)
        Return defaultValue
    End Function

    Friend Shared Function GetAppSettingsString(ByVal config As System.Configuration.Configuration, ByVal name As String, ByVal defaultValue As String) As String
        Dim setting As KeyValueConfigurationElement = config.AppSettings.Settings.Item(name)
        ' An empty string is returned as is; only a missing key or a Nothing value gives the
        ' default.
        If setting Is Nothing OrElse setting.Value Is Nothing Then Return defaultValue
        Return setting.Value
    End Function

    ' Default: "MyApp.exe.config"
    Friend Shared Function GetAppSettingsString(ByVal name As String, ByVal defaultValue As String) As String
        ' This opens the running host executable's config, not the add-in's .dll.config.
        Return GetAppSettingsString(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None), name, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(ByVal config As System.Configuration.Configuration, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Return ParseInteger(GetAppSettingsString(config, name, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        Return ParseInteger(GetAppSettingsString(name, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(ByVal config As System.Configuration.Configuration, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Return ParseBoolean(GetAppSettingsString(config, name, Nothing), defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Return ParseBoolean(GetAppSettingsString(name, Nothing), defaultValue)
    End Function
#End Region

#Region "AppSettings Files"
#Region "<appSettings>"
    ' name: The string with which to specify the configuration element setting to retrieve.
    Friend Shared Function GetString(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As String) As String
        Try
            Dim setting As KeyValueConfigurationElement = settings.Item(name)
            If setting Is Nothing Then Return defaultValue
            ' Unlike GetAppSettingsString, a Nothing value is returned rather than replaced by
            ' the default.
            Return setting.Value
        Catch ex As FormatException
            ' The element was found, but the value was not in the correct format to be converted.
            Return defaultValue
        End Try
    End Function

    ' name: The string with which to specify the configuration element setting to retrieve.
    Friend Shared Function GetInteger(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Try
            Dim setting As KeyValueConfigurationElement = settings.Item(name)
            If setting Is Nothing Then Return defaultValue
            ' A Nothing value converts to 0, not the default. An out-of-range number gives the
            ' default.
            Return Convert.ToInt32(setting.Value, CultureInfo.InvariantCulture)
        Catch ex As OverflowException
            ' The value was outside the Integer range.
            Return defaultValue
        Catch ex As FormatException
            ' The element was found, but the value was not in the correct format to be converted.
            Return defaultValue
        End Try
    End Function

    ' name: The string with which to specify the configuration element setting to retrieve.
    Friend Shared Function GetBoolean(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Try
            Dim setting As KeyValueConfigurationElement = settings.Item(name)
            If setting Is Nothing Then Return defaultValue
            ' Only "True" and "False" (any case) are accepted, so "1" falls to the default. A
            ' Nothing value gives False.
            Return Convert.ToBoolean(setting.Value, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            ' The element was found, but the value was not in the correct format to be converted.
            Return defaultValue
        End Try
    End Function

    ' name: The string with which to specify the configuration element setting to retrieve.
    Friend Shared Function GetDateTime(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As DateTime) As DateTime
        Dim setting As KeyValueConfigurationElement = Nothing
        Try
            setting = settings.Item(name)
            If setting Is Nothing OrElse setting.Value Is Nothing Then
                ' The element was not found.
                Return defaultValue
            Else
                Dim dt As DateTime
                ' The invariant culture puts the month before the day, and a value without a
                ' time gives midnight.
                If DateTime.TryParse(setting.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    ' The value was succesfully parsed and will be returned.
                    Return dt
                Else
                    ' The value was not in the correct format to be converted.
                    Return defaultValue
                End If
            End If
        Catch ex As FormatException
            ' The value was not in the correct format to be converted.
            Return defaultValue
        End Try
    End Function

    ' name: The string with which to specify the configuration element setting to retrieve.
    Friend Shared Function GetTimeSpan(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As TimeSpan) As TimeSpan
        Dim setting As KeyValueConfigurationElement = Nothing
        Try
            setting = settings.Item(name)
            If setting Is Nothing OrElse setting.Value Is Nothing Then
                ' The element was not found.
                Return defaultValue
            Else
                Dim ts As TimeSpan
                ' Values in TimeSpan format, such as "02:30" or "1.02:30:00", are tried first.
                If TimeSpan.TryParse(setting.Value, CultureInfo.InvariantCulture, ts) Then
                    ' The value as TimeSpan was succesfully parsed and will be returned.
                    Return ts
                Else
                    Dim dt As DateTime
                    ' The result depends on the local current date. Midnight of a later day
                    ' gives 1.00:00:00, while midnight of today or earlier gives 00:00:00.
                    If DateTime.TryParse(setting.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                        ' The value was successfully parsed and will be converted and returned.
                        If dt.Date > Now.Date AndAlso dt.TimeOfDay = TimeSpan.Zero Then
                            ' Midnight of a later day is taken as 24:00:00.
                            Return dt.TimeOfDay.Add(New TimeSpan(24, 0, 0))
                        Else
                            Return dt.TimeOfDay
                        End If
                    Else
                        ' The value was not in the correct format to be converted.
                        Return defaultValue
                    End If
                End If
            End If
        Catch ex As FormatException
            ' The value was not in the correct format to be converted.
            Return defaultValue
        End Try
    End Function

#End Region

    ''' <summary>
    ''' The culture is read from the host's config, not the assembly config. A missing, empty or
    ''' unknown name gives the current culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        ' <add key="appCulture" value="el-GR" />
        Dim cultureSetting As String = GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(cultureSetting) Then Return CultureInfo.CurrentCulture
        Try
            Return CultureInfo.GetCultureInfo(cultureSetting) ' If the locale is not found, a CultureNotFoundException is thrown.
        Catch ex As CultureNotFoundException
            Return CultureInfo.CurrentCulture
        End Try
    End Function
#End Region

#Region "Helpers"
    Friend Shared Function GetLocalConfigurationFileName() As String
        ' Follows the current directory, which can change at run time and need not be the
        ' assembly's folder.
        Return Path.Combine(Environment.CurrentDirectory, Path.GetFileName(Assembly.GetExecutingAssembly().Location) & ".config")
    End Function

    Friend Shared Function GetConfigurationFileName() As String
        ' Location, unlike the CodeBase used by GetAssemblyConfiguration, can point into a
        ' shadow-copy cache.
        Return Assembly.GetExecutingAssembly().Location & ".config"
    End Function

    Friend Shared Function GetUserConfigurationFileName(ByVal appRoot As String) As String
        ' appRoot is joined without a separator, so it must end in a backslash, e.g. "MyApp\"
        ' gives ...\Local\MyApp\AddIn.dll.config.
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & appRoot & Path.GetFileName(Assembly.GetExecutingAssembly().Location) & ".config"
    End Function
#End Region

End Class
