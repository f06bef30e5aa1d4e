' Turns events from the RTD server into fixed-width log lines and writes them through
' System.Diagnostics.Trace, and the whole class compiles only when the TRACE constant is defined.
' Most methods pad an event name, topic id, table, row, column and value into aligned columns and
' pass the text to WriteLine. WriteLine adds the time and thread id, then writes and flushes under
' a shared lock. The StringBuilder overloads of TraceRefreshData only append finished lines to a
' buffer the caller owns, so many entries can be gathered and written at once by the
' single-argument overload. The final write and flush swallow exceptions so a logging failure does
' not reach the host.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text
Imports System.Threading

Public NotInheritable Class RtdTrace
#If TRACE Then


    ''' <summary>
    ''' Shared by WriteLine, Close and the buffered RefreshData write, so lines from different
    ''' threads do not interleave and Close cannot run during a write.
    ''' </summary>
    Private Shared WriteLock As New Object
    ''' <summary>
    ''' The private constructor blocks instances, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The prefix is the local time to milliseconds, then the managed thread id right-aligned in
    ''' three characters, so id 7 prints as "  7". Flushing after each line keeps the log current if
    ''' the host ends abruptly.
    ''' </summary>
    Friend Shared Sub WriteLine(ByVal message As String)
        SyncLock WriteLock
            Try
                ' Include date, time, thread ID 
                Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message))
                Trace.Flush()
            Catch ex As Exception ' Exception here would cause Excel crash, so ignore it.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The invariant culture makes numbers read the same under any locale. String.Format runs
    ''' before the lock and outside the Try, so a format string whose placeholders do not match args
    ''' throws to the caller.
    ''' </summary>
    Friend Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
        WriteLine(String.Format(CultureInfo.InvariantCulture, format, args))
    End Sub

    Friend Shared Sub Close()
        SyncLock WriteLock
            Try
                Diagnostics.Trace.Close()
            Catch ex As Exception
                ' Generally RTD runs in Excel or displays tiny form. We cannot handle exceptions there,
                ' as it would cause UNHANDLED EXCEPTION dialog and terminate Excel session.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Columns are the event name padded to 17, the row id to 15 and the action to 3, then licensed
    ''' and non-licensed counts joined by a colon, e.g. "4:1".
    ''' </summary>
    Private Shared LicenseMessageFormat As String = "{0,-17} {1,-15}   {2,-3}   {3}:{4}"

    Friend Shared Sub TraceServerStart()
        WriteLine("ServerStart")
    End Sub

    Friend Shared Sub TraceServerTerminate(ByVal topicCount As Integer)
        ' Nothing in the topic-id slot formats as empty text, padded to four spaces, which keeps
        ' "Topics:" aligned with lines that do carry an id.
        WriteLine("{0,-17} {1,-4} Topics: {2}", "ServerTerminate", Nothing, topicCount)
    End Sub

    Friend Shared Sub TraceUpdateNotify()
        WriteLine("UpdateNotify")
    End Sub

#Region "ConnectData traces"

    ''' <summary>
    ''' Only the last element of strings is shown; an empty array leaves that column blank.
    ''' </summary>
    Friend Shared Sub TraceConnectData(ByVal topicId As Integer, ByVal topic As IRtdTopic, ByRef strings As Array, ByRef GetNewValues As Boolean, ByVal value As Object)
        ' Display whole topic in the log window - so if formula was updated, new formula will be visible.
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} GetNewValues: {6,-5} LastError: {7}", "ConnectData", topicId, _
                  topic.Row.Table.TableName, _
                  topic.Row.RowID, _
                  If(strings.Length > 0, strings.GetValue(strings.Length - 1), Nothing), _
                  If(value Is Nothing, "Nothing", value), _
                  GetNewValues, topic.Row.LastError)
    End Sub

    ''' <summary>
    ''' Without a topic object, the first element fills the table column, the elements between first
    ''' and last are joined into the row column, and the last element follows. For example
    ''' {"T","a","b","X"} logs T, "ab", X; a single element leaves the first column blank and shows
    ''' itself as last.
    ''' </summary>
    Friend Shared Sub TraceConnectData(ByVal topicId As Integer, ByRef strings As Array, ByRef GetNewValues As Boolean, ByVal value As Object)
        Dim sb As New StringBuilder
        For i As Integer = 1 To strings.Length - 2
            sb.Append(strings.GetValue(i))
        Next
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} GetNewValues: {6,-5}", "ConnectData", _
                  topicId, _
                  If(strings.Length > 1, strings.GetValue(0), Nothing), _
                  sb.ToString, _
                  If(strings.Length > 0, strings.GetValue(strings.Length - 1), Nothing), _
                  If(value Is Nothing, "Nothing", value), GetNewValues)
    End Sub

#End Region

#Region "DisconnectData traces"
    Friend Shared Sub TraceDisconnectData(ByVal topicId As Integer, ByVal topic As IRtdTopic)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4}", "DisconnectData", topicId, topic.Row.Table.TableName, topic.Row.RowID, topic.Column.Name)
    End Sub

    Friend Shared Sub TraceDisconnectData(ByVal topicId As Integer)
        WriteLine("{0,-17} {1}", "DisconnectData", topicId)
    End Sub

#End Region

#Region "RefreshData traces"

    ''' <summary>
    ''' Builds its own time and thread prefix because these entries bypass WriteLine; ids 3 and 5
    ''' append "Topics: 3 5".
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As StringBuilder, ByVal topicIDs() As Integer)
        sb.AppendFormat("{0:HH:mm:ss.fff} {1,3} ", DateTime.Now, Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat("{0,-17} {1,-4} {2}", "RefreshData", Nothing, "Topics:")
        For Each id As Integer In topicIDs
            sb.Append(" ")
            sb.Append(id)
        Next
        sb.AppendLine()
    End Sub

    'Log Topic not in the topic list
    Friend Shared Sub TraceRefreshData(ByVal sb As StringBuilder, ByVal topicId As Integer)
        sb.AppendFormat("{0:HH:mm:ss.fff} {1,3} ", DateTime.Now, Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat("{0,-17} {1,-4} {2}", "RefreshData", topicId, "Topic not in the topic list")
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' When skipped is True the value column shows "Skipped" instead of the value.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As StringBuilder, ByVal topicId As Integer, ByVal topic As IRtdTopic, ByVal value As Object, ByVal skipped As Boolean, _
                                       ByVal topicTime As Date, ByVal rowTime As Date, ByVal reason As Integer)
        sb.AppendFormat("{0:HH:mm:ss.fff} {1,3} ", DateTime.Now, Thread.CurrentThread.ManagedThreadId)
        sb.AppendFormat("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-20} Reason: {6} TopicTime: {7} DownloadTime: {8} LastError: {9}", "RefreshData", _
                  topicId, _
                  topic.Row.Table.TableName, _
                  topic.Row.RowID, _
                  topic.Column.Name, _
                  If(Not skipped, If(value Is Nothing, "Nothing", value), "Skipped"), _
                  reason, If(topicTime = Date.MinValue, Date.MinValue, topicTime), rowTime, topic.Row.LastError)
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Writes the whole buffer in one call with no extra newline, since every entry already ended
    ''' with AppendLine; the builder is left uncleared for the caller.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal sb As StringBuilder)
        SyncLock WriteLock
            Try
                Trace.Write(sb.ToString)
                Trace.Flush()
            Catch ex As Exception
                ' Exception here would cause Excel crash, so ignore it.
            End Try
        End SyncLock
    End Sub

#End Region

    Friend Shared Sub TraceDownloadQueue(ByVal table As RtdTable)
        WriteLine("{0,-17} {1,-4} {2,-26} {3}", "DataManager", _
                  Nothing, _
                  table.TableName, _
                  "added to download queue")
    End Sub

    Friend Shared Sub TraceSkippedDownload(ByVal row As RtdRow, ByVal reason As String)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-26} LastError: {6}", "DownloadRow", _
                  Nothing, _
                  row.Table.TableName, _
                  row.RowID, _
                  Nothing, _
                  reason, _
                  row.LastError, row.LastMessage)
    End Sub

    ''' <summary>
    ''' Each pair is appended as key=value plus a space, e.g. "a=1 b=2 ".
    ''' </summary>
    Friend Shared Sub TraceDownloadRow(ByVal row As RtdRow, ByVal values As IDictionary(Of String, Object), ByVal isDownloaded As Boolean)
        Dim sb As New StringBuilder
        For Each key As KeyValuePair(Of String, Object) In values
            sb.AppendFormat(CultureInfo.InvariantCulture, "{0}={1} ", key.Key, key.Value)
        Next
        ' Drops that trailing space; an empty dictionary leaves the builder empty and nothing is
        ' removed.
        If sb.Length > 1 Then
            sb.Remove(sb.Length - 1, 1)
        End If

        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4,-18} {5,-10} Values: {6} LastError: {7} {8}", "DownloadRow", _
                  Nothing, _
                  row.Table.TableName, _
                  row.RowID, _
                  Nothing, _
                  If(isDownloaded, "Downloaded", "From cache"), _
                  sb.ToString, row.LastError, row.LastMessage)
    End Sub

    Friend Shared Sub TraceDownloadRow(ByVal row As RtdRow, ByVal url As String)
        WriteLine("{0,-17} {1,-4} {2,-26} {3,-20} {4}", "DownloadRow", _
                  Nothing, _
                  row.Table.TableName, _
                  row.RowID, url)
    End Sub

    ''' <summary>
    ''' Unlike the buffered RefreshData overloads, this one writes straight through WriteLine.
    ''' </summary>
    Friend Shared Sub TraceRefreshData(ByVal topicCount As Integer)
        WriteLine("{0,-17} TopicCount: {1}", "RefreshData", topicCount)
    End Sub

    Friend Shared Sub TraceGetNewRow(ByVal rowId As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        ' The empty string fills the action column, which GetNewRow has no value for.
        WriteLine(LicenseMessageFormat, "GetNewRow", rowId, "", LicensedRowCount, NonLicensedRowCount)
    End Sub

    Friend Shared Sub TraceTryLockRowLicense(ByVal rowId As String, ByVal action As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        WriteLine(LicenseMessageFormat, "TryLockRowLicense", rowId, action, LicensedRowCount, NonLicensedRowCount)
    End Sub

    Friend Shared Sub TraceUnlockRowLicense(ByVal rowId As String, ByVal action As String, ByVal LicensedRowCount As Integer, ByVal NonLicensedRowCount As Integer)
        WriteLine(LicenseMessageFormat, "UnlockRowLicense", rowId, action, LicensedRowCount, NonLicensedRowCount)
    End Sub

#End If
End Class
