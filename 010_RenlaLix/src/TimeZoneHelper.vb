Imports System.Globalization

Friend NotInheritable Class TimeZoneHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Tries, in order: empty means the local zone, "UTC"/"GMT" means UTC, a system zone ID, then a
    ''' fixed offset. On False, tz is left unassigned.
    ''' </summary>
    Friend Shared Function ParseToTimeZoneInfo(ByVal timeZone As String, ByRef tz As TimeZoneInfo) As Boolean
        ' First try to parse timezone name/id, for instance "Eastern Standard Time". This allows to select time zones of other geographical regions, not just local one.
        ' Last known system time zones are defined in the registry HKLM\Software\Microsoft\Windows NT\CurrentVersion\Time Zones.

        If String.IsNullOrEmpty(timeZone) Then
            tz = TimeZoneInfo.Local
            Return True

        ElseIf String.Equals(timeZone, "UTC", StringComparison.OrdinalIgnoreCase) OrElse _
            String.Equals(timeZone, "GMT", StringComparison.OrdinalIgnoreCase) Then
            ' Some web services return GMT or UTC time zone names, so map them to UTC here.
            tz = TimeZoneInfo.Utc
            Return True

        Else
            Try
                tz = TimeZoneInfo.FindSystemTimeZoneById(timeZone)
                Return True

            Catch ex As ArgumentNullException
                ' ignore to try custom time zone below, for instance GMT-1
            Catch ex As Security.SecurityException
            Catch ex As InvalidTimeZoneException
            Catch ex As TimeZoneNotFoundException
            Catch ex As OutOfMemoryException
            End Try
        End If

        ' time zone is not found among system's time zones, so create custom one. Custom time zone can be parsed only in the form of +01:00 or -10:30.
        Dim UtcOffset As String
        ' timeZone cannot be Nothing here because the empty case already returned. "GMT+02:00"
        ' becomes "+02:00".
        If timeZone.StartsWith("GMT", StringComparison.OrdinalIgnoreCase) OrElse timeZone.StartsWith("UTC", StringComparison.OrdinalIgnoreCase) Then
            UtcOffset = timeZone.Substring(3)
        Else
            UtcOffset = timeZone
        End If

        ' Skip the leading + symbol
        If UtcOffset.StartsWith("+", StringComparison.Ordinal) Then
            UtcOffset = UtcOffset.Substring(1)
            If String.IsNullOrEmpty(UtcOffset) Then
                Return False
            End If
        End If

        Dim pureOffset As TimeSpan
        If Not TimeSpan.TryParseExact(UtcOffset, "c", CultureInfo.InvariantCulture, pureOffset) Then
            Return False
        End If

        Try
            ' Use original timeZone string for the display name
            tz = TimeZoneInfo.CreateCustomTimeZone(timeZone, pureOffset, timeZone, timeZone)
            Return True

        Catch ex As ArgumentNullException
            Return False
        Catch ex As ArgumentOutOfRangeException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

End Class
