' Reads typed settings from .config files and returns a caller-supplied default whenever a key is
' missing or its text does not parse. The string lookups are the base: the integer and boolean
' variants ask them for the raw text with a Nothing default and pass it to ParseInteger or
' ParseBoolean, so absence and bad text fall to the same default. Sources are the assembly's own
' mapped config, the running executable's config, a caller-opened Configuration, or an already
' loaded KeyValueConfigurationCollection. Each call reopens its file, and nothing is cached.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection

''' <summary>
''' Helps to read properties and settings from Configuration (config) file.
''' </summary>
Friend NotInheritable Class ConfigurationHelper

	Private Sub New()
	End Sub

	''' <summary>
	''' CodeBase is a file URI; LocalPath turns it into a file system path, so a library x.dll reads
	''' x.dll.config beside it rather than the host executable's config.
	''' </summary>
	Friend Shared Function GetAssemblyConfiguration() As System.Configuration.Configuration
		Dim asmInfo As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
		Return ConfigurationManager.OpenMappedExeConfiguration(New ExeConfigurationFileMap With {.ExeConfigFilename = asmInfo.LocalPath & ".config"}, ConfigurationUserLevel.None)
	End Function
	Friend Shared Function GetAssemblySettingsString(ByVal name As String, ByVal defaultValue As String) As String
		Return GetAppSettingsString(GetAssemblyConfiguration, name, defaultValue)
	End Function
	Friend Shared Function GetAssemblySettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
		Return ParseInteger(GetAssemblySettingsString(name, Nothing), defaultValue)
	End Function
	Friend Shared Function GetAssemblySettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
		Return ParseBoolean(GetAssemblySettingsString(name, Nothing), defaultValue)
	End Function

	''' <summary>
	''' Parses with the current culture: "42" gives 42, while "" or "abc" gives defaultValue.
	''' </summary>
	Private Shared Function ParseInteger(ByVal s As String, ByVal defaultValue As Integer) As Integer
		If s Is Nothing Then Return defaultValue
		Dim i As Integer
		If Integer.TryParse(s, i) Then Return i Else Return defaultValue
	End Function
	''' <summary>
	''' Accepts "true" or "false" in any case, then falls back to integers where only a positive
	''' value counts as true: "1" gives True, "0" or "-2" give False, and "yes" gives the default.
	''' </summary>
	Friend Shared Function ParseBoolean(ByVal s As String, ByVal defaultValue As Boolean) As Boolean
		If s Is Nothing Then Return defaultValue
		Dim b As Boolean
		If Boolean.TryParse(s, b) Then
			Return b
		Else
			Dim i As Integer
			If Int32.TryParse(s, i) Then
				Return i > 0
			Else
				Return defaultValue
			End If
		End If
	End Function

	Friend Shared Function GetAppSettingsString(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As String) As String
		Dim setting As KeyValueConfigurationElement = config.AppSettings.Settings(name)
		' A key that is present with an empty value returns the empty string, not the default.
		If (setting Is Nothing) OrElse (setting.Value Is Nothing) Then Return defaultValue
		Return setting.Value
	End Function
	''' <summary>
	''' Unlike GetAssemblySettingsString, this opens the running executable's config, not the one
	''' beside this assembly.
	''' </summary>
	Friend Shared Function GetAppSettingsString(ByVal name As String, ByVal defaultValue As String) As String
		Return GetAppSettingsString(System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None), name, defaultValue)
	End Function
	Friend Shared Function GetAppSettingsInteger(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Integer) As Integer
		Return ParseInteger(GetAppSettingsString(config, name, Nothing), defaultValue)
	End Function
	Friend Shared Function GetAppSettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
		Return ParseInteger(GetAppSettingsString(name, Nothing), defaultValue)
	End Function
	Friend Shared Function GetAppSettingsBoolean(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
		Return ParseBoolean(GetAppSettingsString(config, name, Nothing), defaultValue)
	End Function
	Friend Shared Function GetAppSettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
		Return ParseBoolean(GetAppSettingsString(name, Nothing), defaultValue)
	End Function

	''' <summary>
	''' The variants that take a collection skip opening any file; a FormatException during
	''' conversion maps to defaultValue.
	''' </summary>
	Friend Shared Function GetString(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As String) As String
		Try
			Dim setting As KeyValueConfigurationElement = settings(name)
			If setting Is Nothing Then Return defaultValue
			Return setting.Value
		Catch ex As FormatException
			Return defaultValue
		End Try
	End Function
	Friend Shared Function GetInteger(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Integer) As Integer
		Try
			Dim setting As KeyValueConfigurationElement = settings(name)
			If setting Is Nothing Then Return defaultValue
			' Convert.ToInt32 returns 0 for a null value, so a key with no value yields 0 rather
			' than the default.
			Return Convert.ToInt32(setting.Value, CultureInfo.InvariantCulture)
		Catch ex As FormatException
			Return defaultValue
		End Try
	End Function
	Friend Shared Function GetBoolean(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
		Try
			Dim setting As KeyValueConfigurationElement = settings(name)
			If setting Is Nothing Then Return defaultValue
			' Convert.ToBoolean accepts only true or false text, so unlike ParseBoolean a value of
			' "1" raises FormatException and returns the default.
			Return Convert.ToBoolean(setting.Value, CultureInfo.InvariantCulture)
		Catch ex As FormatException
			Return defaultValue
		End Try
	End Function
	Friend Shared Function GetDateTime(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As DateTime) As DateTime
		Dim setting As KeyValueConfigurationElement = Nothing
		Try
			setting = settings(name)
			If (setting Is Nothing) OrElse (setting.Value Is Nothing) Then Return defaultValue
			Dim d As DateTime
			If DateTime.TryParse(setting.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
			Return defaultValue
		Catch ex As FormatException
			Return defaultValue
		End Try
	End Function
	Friend Shared Function GetTimeSpan(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, ByVal defaultValue As TimeSpan) As TimeSpan
		Dim setting As KeyValueConfigurationElement = Nothing
		Try
			setting = settings(name)
			If (setting Is Nothing) OrElse (setting.Value Is Nothing) Then Return defaultValue
			Dim ts As TimeSpan
			' A TimeSpan string such as "01:30:00" is used directly; otherwise date-time text such
			' as "2:30 PM" contributes only its time of day, 14:30.
			If TimeSpan.TryParse(setting.Value, CultureInfo.InvariantCulture, ts) Then Return ts
			Dim d As DateTime
			If DateTime.TryParse(setting.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
				' A date after today at midnight maps to one day instead of zero, so a value
				' naming tomorrow at 00:00 yields 1.00:00:00.
				If DateTime.Compare(d.Date, DateAndTime.Now.Date) > 0 AndAlso d.TimeOfDay = TimeSpan.Zero Then
					Return d.TimeOfDay.Add(TimeSpan.FromDays(1))
				End If
				Return d.TimeOfDay
			End If
			Return defaultValue
		Catch ex As FormatException
			Return defaultValue
		End Try
	End Function

	Friend Shared Function GetAppCulture() As CultureInfo
		Dim s As String = GetAppSettingsString("appCulture", Nothing)
		' An empty or missing appCulture, or a name the runtime does not know, falls back to the
		' thread's current culture.
		If String.IsNullOrEmpty(s) Then Return CultureInfo.CurrentCulture
		Try
			Return CultureInfo.GetCultureInfo(s)
		Catch ex As System.Globalization.CultureNotFoundException
			Return CultureInfo.CurrentCulture
		End Try
	End Function

	Friend Shared Function GetLocalConfigurationFileName() As String
		' Uses the working directory, so the result differs from GetConfigurationFileName when the
		' process starts from another folder.
		Return Path.Combine(Environment.CurrentDirectory, Path.GetFileName(Assembly.GetExecutingAssembly.Location) & ".config")
	End Function
	Friend Shared Function GetConfigurationFileName() As String
		Return Assembly.GetExecutingAssembly.Location & ".config"
	End Function
	Friend Shared Function GetUserConfigurationFileName(ByVal appRoot As String) As String
		' appRoot is joined directly to the file name, so it must end with a backslash to name a
		' subfolder; for example, "Tools\" gives ...\Tools\x.exe.config.
		Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & appRoot & Path.GetFileName(Assembly.GetExecutingAssembly.Location) & ".config"
	End Function

End Class
