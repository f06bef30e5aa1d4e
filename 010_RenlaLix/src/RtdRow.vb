' Represents one keyed row of an RTD table. It holds the latest field values pushed in by Update,
' counts the topics that cells have opened on it, and answers each cell's read through GetData.
' CreateTopic and RemoveTopic must be paired per topic. The first non-free topic asks the table to
' lock a row license and the last one releases it. When the topic count falls to zero, the row
' asks its table to remove it. GetData gates non-free columns on licensing, then resolves a name
' through direct values, table synonyms, database column names, a "$" numeric form and the rtd_
' diagnostic columns.
Imports System.Runtime.CompilerServices
Imports System.Globalization
Friend Class RtdRow
    Friend Property Table As RtdTable
    Friend Property RowID As String
    Friend Property DataFilePrefix As String
    Friend Property Keys As IList(Of String)
    ''' <summary>
    ''' Shared by every RtdRow, so topic counting on all rows goes through one monitor even though
    ''' each row keeps its own count.
    ''' </summary>
    Private Shared ReadOnly TopicLock As New Object
    Private _TopicCount As Integer
    Friend Property TopicCount As Integer
        Get
            Return _TopicCount
        End Get
        Private Set(value As Integer)
            _TopicCount = value
        End Set
    End Property
    Private _LastUpdate As Date
    Private _LastRowUpdate As Date
    Friend Property LastRowUpdate As Date
        Get
            Return _LastRowUpdate
        End Get
        Set(value As Date)
            _LastRowUpdate = value
        End Set
    End Property
    ''' <summary>
    ''' Setting LastUpdate also moves LastRowUpdate to the same time, while LastRowUpdate can be set
    ''' alone.
    ''' </summary>
    Friend Property LastUpdate As Date
        Get
            Return _LastUpdate
        End Get
        Set(value As Date)
            _LastUpdate = value
            _LastRowUpdate = value
        End Set
    End Property
    ''' <summary>
    ''' Ignores case, so "last" and "Last" find the same field.
    ''' </summary>
    Friend Property Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend Property StaticValues As Boolean
    Private _LastError As Integer
    Friend Property LastError As Integer
        Get
            Return _LastError
        End Get
        Set(value As Integer)
            _LastError = value
            ' A zero code clears LastMessage, and a nonzero code leaves the message as it was.
            Select Case _LastError
                Case 0
                    LastMessage = Nothing
                Case Else
            End Select
        End Set
    End Property
    Friend Property LastMessage As String
    Private _DatabaseIndex As dbIndex
    ''' <summary>
    ''' Setting the index rebuilds DatabaseKeys from Keys at once, so Keys must hold at least as
    ''' many entries as the index has columns.
    ''' </summary>
    Friend Property DatabaseIndex As dbIndex
        Get
            Return _DatabaseIndex
        End Get
        Set(value As dbIndex)
            _DatabaseIndex = value
            DatabaseKeys = New List(Of Object)()
            CalculateDatabaseKeys()
        End Set
    End Property
    ''' <summary>
    ''' Pairs key c with index column c and converts it to that column's DbType.
    ''' </summary>
    Private Sub CalculateDatabaseKeys()
        For c As Integer = 0 To _DatabaseIndex.Columns.Count - 1
            DatabaseKeys.Add(dbValue.ExcelValueToDbValue(Keys(c), _DatabaseIndex.Columns(c).DbType))
        Next
    End Sub
    Friend Property DatabaseKeys As IList(Of Object)
    ''' <summary>
    ''' Number of non-free topics open on this row, read and written under the shared LicenseLock.
    ''' </summary>
    Private LicenseTopicCount As Integer
    ''' <summary>
    ''' Set when the row's second key names a free column, which makes every column of the row free.
    ''' </summary>
    Private IsFree As Boolean
    Private Shared ReadOnly FreeColumns As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "Row is not licensed",
        "TradingDay",
        "Date",
        "Symbol",
        "Last",
        "Close",
        "Price",
        "OptionCode",
        "OptionSymbol",
        "Exp",
        "ExpDate",
        "Strike",
        "Stike+0",
        "Strike-0",
        "Strike+1",
        "Strike-1",
        "Type",
        "LastTradeDate",
        "LastTradeTime",
        "LastTradeDateTime"
    }
    Private Shared ReadOnly LicenseLock As New Object
    Friend Function LicenseRequired() As Boolean
        SyncLock LicenseLock
            Return (LicenseTopicCount > 0)
        End SyncLock
    End Function
    Friend Property IsLicensed As Boolean
    Friend Sub New(ByVal table As RtdTable, ByVal rowID As String, ByRef keys As Array)
        Me.Table = table
        Me.RowID = rowID
        ' The keys argument must really be a String array, or this cast fails.
        Me.Keys = New List(Of String)(CType(CObj(keys), String()))
        ' Only the second key is checked: keys {"SPY","Last"} make the row free, while
        ' {"SPY","Volume"} do not.
        If keys.Length() > 1 Then
            If FreeColumns.Contains(CStr(keys.GetValue(1))) Then
                IsFree = True
            End If
        End If
        If table.DataProvider IsNot Nothing Then
            DataFilePrefix = table.DataProvider.GetDataKey(Me.Keys)
            Try
                ' A prefix whose extension is a bare dot gets ".xml". An ArgumentException from
                ' the path helpers keeps the prefix as the provider returned it.
                If Not String.IsNullOrEmpty(DataFilePrefix) AndAlso IO.Path.GetExtension(DataFilePrefix) = "." Then
                    DataFilePrefix = IO.Path.ChangeExtension(DataFilePrefix, ".xml")
                End If
            Catch ex As ArgumentException
            End Try
        End If
        ' Runs last so the cache loader sees Keys and DataFilePrefix already set.
        table.DataManager.LoadFromCache(Me)
    End Sub
    Public Function CreateTopic(ByVal columnName As String) As IRtdTopic
        ' Tests the full name, so "Last:tick" is not free on a non-free row even though "Last" is.
        Dim topicIsFree As Boolean = Me.IsFree OrElse columnName.StartsWith("rtd_", StringComparison.OrdinalIgnoreCase) OrElse
                                    FreeColumns.Contains(columnName)

        If Not topicIsFree Then
            Dim lockedLicense As Boolean
            SyncLock LicenseLock
                LicenseTopicCount += 1
                lockedLicense = LicenseTopicCount = 1
            End SyncLock
            ' Only the 0-to-1 transition locks the license, and the table is called outside
            ' LicenseLock.
            If lockedLicense Then
                Me.Table.TryLockRowLicense(Me)
            End If
        End If


        SyncLock TopicLock
            _TopicCount += 1
        End SyncLock

        ' "Last:tick" opens a tick topic on column "Last", while a bare ":tick" is looked up as an
        ' ordinary column.
        If columnName.EndsWith(":tick", StringComparison.OrdinalIgnoreCase) AndAlso columnName.Length <> 5 Then
            Dim columnName1 As String = columnName.Substring(0, columnName.Length - 5)
            Dim column As RtdColumn = Me.Table.GetColumn(columnName1)
            Return New RtdTopicTick(Me, column, topicIsFree)
        Else
            Dim column As RtdColumn = Me.Table.GetColumn(columnName)
            Return New RtdTopic(Me, column, topicIsFree)
        End If
    End Function
    Public Sub RemoveTopic(ByVal topic As IRtdTopic)
        ' Uses the flag the topic got at creation, which keeps LicenseTopicCount balanced with
        ' CreateTopic.
        If Not topic.IsFree Then

            Dim lockedLicense As Boolean
            SyncLock LicenseLock
                LicenseTopicCount -= 1
                lockedLicense = LicenseTopicCount = 0
            End SyncLock


            ' Only the 1-to-0 transition unlocks the license.
            If lockedLicense Then
                Me.Table.UnlockRowLicense(Me)
            End If
        End If


        Dim removed As Boolean
        SyncLock TopicLock
            _TopicCount -= 1
            removed = _TopicCount = 0
        End SyncLock


        ' Once the last topic is gone, the table drops the row by RowID.
        If removed Then
            Table.RemoveRow(Me.RowID)
        End If
    End Sub
    Friend Function GetData(ByVal columnName As String) As Object
        Dim value As Object = Nothing

        Dim columnIsFree As Boolean = Me.IsFree OrElse columnName.StartsWith("rtd_", StringComparison.OrdinalIgnoreCase) OrElse
                                    FreeColumns.Contains(columnName)
        ' Free and rtd_ columns skip these checks, so diagnostics stay readable on unlicensed
        ' rows.
        If Not columnIsFree Then

            If Not Table.IsLicensed Then
                Return "Table is not licensed"
            End If


            If Not IsLicensed Then
                Return "Row is not licensed"
            End If

            ' The trial check applies only when this assembly's major version is 4 or higher.
            If Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major >= 4 Then
                If DbRegFunctions.GetDaysLeft() = 0 Then
                    Return "Trial period has expired"
                End If
            End If

        End If

        If Values.TryGetValue(columnName, value) Then
            Return value
        End If

        ' If the table maps "Price" to "Last", a read of "Price" returns Values("Last").
        Dim synonym As String = Nothing
        If Table.Synonyms.TryGetValue(columnName, synonym) Then
            If Values.TryGetValue(synonym, value) Then
                Return value
            End If
        End If


        Dim dbCol As dbColumn = Nothing
        ' If we have a matching column name in the database and saved values
        ' for that column, then return the saved value. This is to support
        ' the automatic syncing between the spreadsheet and the database.
        If Table.DatabaseTable IsNot Nothing AndAlso Table.DatabaseTable.ColumnByNames.TryGetValue(columnName, dbCol) Then
            ' A name known to the database table returns its saved value. If no value is saved,
            ' the read gives Nothing, unless the name ends in "$", which falls through to numeric
            ' parsing.
            If Values.TryGetValue(dbCol.Name, value) Then
                Return value
            ElseIf Not columnName.EndsWith("$", StringComparison.Ordinal) Then
                Return Nothing
            End If
        End If

        If columnName.EndsWith("$", StringComparison.Ordinal) Then

            ' With Values("Volume") = "1.5M", "Volume$" returns 1500000.0. An unparsable value
            ' returns Nothing rather than #N/A.
            Dim colbase As String = columnName.Remove(columnName.Length - 1).Trim()
            Dim parsedValue As Object = Nothing
            If Values.TryGetValue(colbase, value) Then
                If TryParseNumber(value, parsedValue) Then
                    Return parsedValue
                Else
                    Return Nothing
                End If
            End If

            Dim big As String = Nothing
            If Table.Synonyms.TryGetValue(colbase, big) Then
                If Values.TryGetValue(big, value) Then
                    If TryParseNumber(value, parsedValue) Then
                        Return parsedValue
                    Else
                        Return Nothing
                    End If
                End If
            End If
        End If

        Select Case LCase(columnName)
            Case "rtd_lasterror"
                If Table.LastError <> 0 Then
                    Return Table.LastError
                Else
                    Return Me.LastError
                End If
            ' Picks a message by priority: table error, table license, row license while one is
            ' required, then the row's own message, with an empty string in place of Nothing.
            Case "rtd_lastmessage"
                If Table.LastError <> 0 Then
                    Return Table.LastMessage
                ElseIf Not Table.IsLicensed Then
                    Return "Table is not licensed"
                ElseIf Not IsFree AndAlso Not columnIsFree AndAlso Not IsLicensed AndAlso LicenseRequired() Then
                    Return "Row is not licensed"
                ElseIf String.IsNullOrEmpty(LastMessage) Then
                    Return String.Empty
                Else
                    Return LastMessage
                End If
            ' LastUpdate is treated as local time and converted to the configured time zone.
            Case "rtd_lastupdate"
                Return TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone)
            Case "rtd_lastupdatedate"
                Return TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone).Date
            Case "rtd_lastupdatetime"
                ' The date part is DateTime.MinValue, so the cell receives only the time of day.
                Return DateTime.MinValue.Add(TimeZoneInfo.ConvertTime(LastUpdate, TimeZoneInfo.Local, RtdConfiguration.TimeZone).TimeOfDay)
            Case "rtd_dataprovider"
                Return Table.TableName
            Case "rtd_table"
                Return Table.TableName
            Case "rtd_rowid"
                Return RowID
            Case "rtd_topiccount"
                Return TopicCount
            Case "rtd_inqueue"
                Return Table.InQueue
            Case "rtd_refreshinterval"
                Return Table.RefreshInterval
            Case "rtd_staticvalues"
                Return CInt(If(StaticValues, 1, 0))
            Case Else
                ' An unknown column gives #N/A when the row has an error or has other values. It
                ' gives Nothing while no values have arrived.
                If LastError <> 0 Then
                    Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
                Else
                    If Values.Count = 0 Then
                        Return Nothing
                    Else
                        Return ExcelFunctions.CVErr(ExcelFunctions.CVErrEnum.ErrNA)
                    End If
                End If
        End Select
    End Function
    ''' <summary>
    ''' An empty dictionary is ignored and keeps the old values and timestamp. Otherwise values are
    ''' replaced, not merged, and both timestamps move to timeStamp. Input keys that differ only by
    ''' case collide, because Values ignores case.
    ''' </summary>
    Friend Sub Update(ByVal values As Dictionary(Of String, Object), ByVal timeStamp As Date)
        If values.Count <> 0 Then
            Me.Values.Clear()
            For Each pair In values
                Me.Values.Add(pair.Key, pair.Value)
            Next
            LastUpdate = timeStamp
        End If
    End Sub

    ''' <summary>
    ''' Double, Integer and Long pass through unchanged. Nothing, and any other non-string type,
    ''' return False.
    ''' </summary>
    Friend Shared Function TryParseNumber(ByVal value As Object, ByRef newValue As Object) As Boolean
        If value Is Nothing Then Return False
        If ((TypeOf value Is Double OrElse TypeOf value Is Integer) Or TypeOf value Is Long) Then
            newValue = value
            Return True
        ElseIf TypeOf value Is String Then
            Dim mult As Double = 1
            Dim str As String = CStr(value)
            ' One trailing suffix, matched case-sensitively, scales the number: "2.5K" gives 2500,
            ' "-3B" gives -3000000000 and "12%" gives 0.12. A lowercase "k" stays in the string
            ' and the parse fails.
            If str.EndsWith("B", StringComparison.Ordinal) Then
                mult = 1000000000
                str = str.Remove(str.Length - 1)
            ElseIf str.EndsWith("M", StringComparison.Ordinal) Then
                mult = 1000000
                str = str.Remove(str.Length - 1)
            ElseIf str.EndsWith("K", StringComparison.Ordinal) Then
                mult = 1000
                str = str.Remove(str.Length - 1)
            ElseIf str.EndsWith("T", StringComparison.Ordinal) Then
                mult = 1000000000000
                str = str.Remove(str.Length - 1)
            ElseIf str.EndsWith("%", StringComparison.Ordinal) Then
                mult = 1 / 100
                str = str.Remove(str.Length - 1)
            End If
            Dim num As Double
            ' Invariant culture with NumberStyles.Number, so "1,234.5" parses to 1234.5 on any
            ' locale, and string input always yields a Double.
            If Double.TryParse(str, NumberStyles.Number, CultureInfo.InvariantCulture, num) Then
                newValue = num * mult
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
