''' <summary>
''' Computes date and time values for a cell through shared functions that each take one rdCell and,
''' having no declared return type, return Object. A few read the clock; the rest read the last
''' update time of the cell's row from its table. Some of these round that time up to a whole second
''' or to a multiple of minutes through RoundTimeUp.
''' </summary>
Friend NotInheritable Class rdFormula

    ''' <summary>
    ''' The private constructor blocks instances, so every function is called through the class
    ''' name.
    ''' </summary>
    Private Sub New()
    End Sub

    ' NOTE: All functions MUST take 1 argument of rdCell type!
    Friend Shared Function GetNow(cell As rdCell)
        ' The cell is not used here or in GetUtcNow; it only keeps the shared one-rdCell
        ' signature.
        Return DateTime.Now
    End Function

    Friend Shared Function GetUtcNow(cell As rdCell)
        Return DateTime.UtcNow
    End Function

    Friend Shared Function GetTableNow(cell As rdCell)
        ' Shifts the local clock into the time zone of the cell's table, e.g. 12:00 local at UTC+1
        ' becomes 06:00 for a table at UTC-5.
        Return TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.Local, cell.Column.Table.TimeZone)
    End Function

    Friend Shared Function GetDateTime(cell As rdCell)
        Return cell.Column.Table.RowLastUpdate(cell.Row)
    End Function

    Friend Shared Function GetDateTime0(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        If dt.Ticks Mod TimeSpan.TicksPerSecond = 0 Then Return dt
        ' Rounds up to the next whole second, e.g. 10:15:30.250 becomes 10:15:31.000; a whole
        ' second is returned as is.
        Return dt.AddTicks(TimeSpan.TicksPerSecond - dt.Ticks Mod TimeSpan.TicksPerSecond)
    End Function

    Friend Shared Function GetDateTime1(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        ' Rounding can carry past midnight: 23:59:30 with a 1-minute step gives 1440 minutes, so
        ' Date.Add returns 00:00 of the next day.
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 1))
    End Function

    Friend Shared Function GetDateTime5(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 5))
    End Function

    Friend Shared Function GetDateTime10(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 10))
    End Function

    Friend Shared Function GetDateTime15(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 15))
    End Function

    Friend Shared Function GetDateTime20(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 20))
    End Function

    Friend Shared Function GetDateTime60(cell As rdCell)
        Dim dt = cell.Column.Table.RowLastUpdate(cell.Row)
        Return dt.Date.Add(RoundTimeUp(dt.TimeOfDay, 60))
    End Function

    Friend Shared Function GetDate(cell As rdCell)
        Return cell.Column.Table.RowLastUpdate(cell.Row).Date
    End Function

    Friend Shared Function GetTime(cell As rdCell)
        Return cell.Column.Table.RowLastUpdate(cell.Row).TimeOfDay
    End Function

    Friend Shared Function GetTime0(cell As rdCell)
        Dim time As TimeSpan = GetTime(cell)
        ' Fractional seconds go up to the next second, e.g. 08:00:00.001 becomes 08:00:01; whole
        ' seconds pass through Math.Ceiling unchanged.
        If time = TimeSpan.Zero Then Return time
        Return TimeSpan.FromSeconds(Math.Ceiling(time.TotalSeconds))
    End Function

    Friend Shared Function GetTime1(cell As rdCell)
        ' The TimeSpan is not wrapped to one day, so 23:58 with a 5-minute step returns 24:00.
        Return RoundTimeUp(GetTime(cell), 1)
    End Function

    Friend Shared Function GetTime5(cell As rdCell)
        Return RoundTimeUp(GetTime(cell), 5)
    End Function

    Friend Shared Function GetTime10(cell As rdCell)
        Return RoundTimeUp(GetTime(cell), 10)
    End Function

    Friend Shared Function GetTime15(cell As rdCell)
        Return RoundTimeUp(GetTime(cell), 15)
    End Function

    Friend Shared Function GetTime20(cell As rdCell)
        Return RoundTimeUp(GetTime(cell), 20)
    End Function

    Friend Shared Function GetTime60(cell As rdCell)
        Return RoundTimeUp(GetTime(cell), 60)
    End Function

#Region " Internal services "

    Friend Shared Function RoundTimeUp(time As TimeSpan, ByVal minutes As Byte) As TimeSpan
        ' Divides total minutes by the step, takes the ceiling and scales back: 10:07 with 5 gives
        ' 607/5 = 121.4, then 122, then 610 minutes = 10:10. An exact multiple is kept. A step of
        ' 0 yields NaN, which TimeSpan.FromMinutes rejects with an exception.
        Return TimeSpan.FromMinutes(minutes * Math.Ceiling(time.TotalMinutes / minutes))
    End Function

    Friend Shared Function RoundSecondUp(time As TimeSpan) As TimeSpan
        ' Only the millisecond part is tested, so ticks below a millisecond remain: 10.2505 s has
        ' 250 ms, gets 750 ms added and becomes 11.0005 s.
        If time.Milliseconds = 0 Then Return time
        Return time.Add(TimeSpan.FromMilliseconds(1000 - time.Milliseconds))
    End Function

    Friend Shared Function RoundSecondUp(time As DateTime) As DateTime
        If time.Millisecond = 0 Then Return time
        Return time.AddMilliseconds(1000 - time.Millisecond)
    End Function

#End Region

End Class
