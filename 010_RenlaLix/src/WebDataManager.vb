' Loads the rows of web-backed tables and fills them with parsed values. For each row it chooses a
' source: the cache file on disk, or a new HTTP GET that downloads into a temp file and replaces
' the cache only after the table's DataProvider parses it. DoLoad drives LoadRows, which filters
' rows and calls LoadRow. LoadRow records an error code and message on the row, updates it, and
' invokes UpdateExcel. DownloadData does the raw request and file write. The ByRef delayRequired
' flag passes between rows and batches, so the table's NextRequestDelay is applied only after a
' row actually went to the network.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Represents a data manager for all url based requests
''' </summary>
Friend Class WebDataManager
    Inherits DataManager

    Friend Sub New(ByVal UpdateExcel As UpdateExcelDelegate)
        MyBase.New(UpdateExcel)
    End Sub

    ''' <summary>
    ''' The first pass covers all current rows. GetNewRows is then polled until it returns an empty
    ''' array, so rows added while a batch was loading are handled in the same call. One
    ''' delayRequired variable serves every batch, so a pause earned by the last download of one
    ''' batch applies to the first row of the next.
    ''' </summary>
    Friend Overrides Sub DoLoad(ByVal table As RtdTable, ByVal worker As BackgroundWorker)
        Dim delayRequired As Boolean = False
        Dim rows() As RtdRow = table.GetRows()
        LoadRows(table, rows, delayRequired, worker)

        rows = table.GetNewRows()
        Do While rows.Length > 0
            LoadRows(table, rows, delayRequired, worker)
            rows = table.GetNewRows()
        Loop

    End Sub

    ''' <summary>
    ''' The skip checks run in order: error, too recent, no topics, static. Each skip is traced when
    ''' TraceDownload is on, and only rows passing all four reach LoadRow.
    ''' </summary>
    Friend Sub LoadRows(ByVal table As RtdTable, ByVal rows() As RtdRow,
                        ByRef delayRequired As Boolean, ByVal worker As BackgroundWorker)

        For Each row As RtdRow In rows
            ' Cancellation is checked before each row, so it never interrupts a download already
            ' under way.
            If worker.CancellationPending Then Exit For
            If row.LastError <> 0 Then
                If RtdConfiguration.TraceDownload Then RtdTrace.TraceSkippedDownload(row, "Skipped by error")
                Continue For
            End If

            ' With a 5 minute RefreshInterval, a row updated 3 minutes ago is skipped and one
            ' updated 6 minutes ago is loaded.
            If DateTime.Now.Subtract(row.LastUpdate) <= table.RefreshInterval Then
                If RtdConfiguration.TraceDownload Then RtdTrace.TraceSkippedDownload(row, "Skipped by RefreshInterval")
                Continue For
            End If

            If row.TopicCount = 0 Then
                If RtdConfiguration.TraceDownload Then RtdTrace.TraceSkippedDownload(row, "Skipped by TopicCount=0")
                Continue For
            End If

            If row.StaticValues Then
                If RtdConfiguration.TraceDownload Then RtdTrace.TraceSkippedDownload(row, "Skipped by StaticValues")
                Continue For
            End If

            ' delayRequired holds the doGetData result of the previous LoadRow, so rows served
            ' from cache run back to back without sleeping.
            If delayRequired Then Thread.Sleep(row.Table.NextRequestDelay)
            LoadRow(row, delayRequired)
        Next
    End Sub

    ''' <summary>
    ''' Builds the same cache file name as LoadRow and updates the row only when parsing returns 0.
    ''' The file's write time becomes the row's timestamp, so the row reflects the age of the data
    ''' rather than the time it was read.
    ''' </summary>
    Friend Overrides Sub LoadFromCache(ByVal row As RtdRow)
        Dim fileName As String = row.Table.TableName & "." & row.DataFilePrefix
        ' Characters from GetInvalidPathChars are dropped by splitting on them and rejoining with
        ' nothing, and colons are removed as well, so "T.A:B" becomes "T.AB".
        fileName = String.Join("", fileName.Split(Path.GetInvalidPathChars))
        fileName = fileName.Replace(":", "")
        Dim cachePath As String = System.IO.Path.Combine(RtdConfiguration.DataCacheDirectory,
                                                    fileName)

        If File.Exists(cachePath) Then
            Dim data As New Dictionary(Of String, Object)(
                System.StringComparer.OrdinalIgnoreCase)
            If row.Table.DataProvider.GetDataFromFile(row.Keys, data, cachePath) = 0 Then
                ' Updates the content for the current row
                Dim lastUpdate As DateTime = New FileInfo(cachePath).LastWriteTime
                row.Update(data, lastUpdate)
            End If
        End If

    End Sub

    Private Sub LoadRow(ByVal row As RtdRow, ByRef delayRequired As Boolean)

        ' The flag is cleared first, so if an exception type not caught below leaves the method,
        ' the caller does not pause before the next row.
        delayRequired = False
        ' data for row arrives here as a dictionary
        Dim data As New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)
        ' Safer to create new data and then assign when done.
        Dim fileName As String = row.Table.TableName & "." & row.DataFilePrefix
        fileName = String.Join("", fileName.Split(Path.GetInvalidPathChars))
        fileName = fileName.Replace(":", "")
        Dim cachePath As String = System.IO.Path.Combine(RtdConfiguration.DataCacheDirectory, _
                                                    fileName)
        Dim message As String = String.Empty


        Dim doGetData As Boolean = False

        ' Now is kept as the timestamp when no cache file exists; otherwise it is replaced by the
        ' file's write time.
        Dim lastUpdate As DateTime = DateTime.Now

        Try
            ' With no cache, the data is downloaded. With SkipDownload set, the cache is always
            ' used. Otherwise the data is downloaded once the file is older than RefreshInterval:
            ' for a file written at 10:00, a 15 minute interval and the time now 10:20, 10:15 is
            ' earlier than 10:20, so the download runs.
            If Not File.Exists(cachePath) Then
                doGetData = True
            Else
                lastUpdate = New FileInfo(cachePath).LastWriteTime
                If RtdConfiguration.SkipDownload Then
                    doGetData = False
                ElseIf DateTime.Compare(
                        lastUpdate.Add(row.Table.RefreshInterval), Now) < 0 Then
                    doGetData = True
                Else
                    doGetData = False
                End If
            End If

            If Not doGetData Then
                'gets it from disk
                row.LastError = row.Table.DataProvider.GetDataFromFile(
                                               row.Keys, data, cachePath)
                ' An empty parsed cache forces a download even when SkipDownload is set.
                If row.LastError = -10 Then ' File parsed was empty)
                    doGetData = True
                End If
            End If

            If doGetData Then
                Dim url As String = row.Table.DataProvider.GetDataUrl(row.Keys)
                ' Exit Try still reaches the trace and update steps below, so the row takes the
                ' error branch with code -3.
                If String.IsNullOrEmpty(url) Then
                    row.LastError = -3
                    Exit Try
                End If
                ' This literal URL reads the cache path instead of the network, yet doGetData
                ' stays True, so the next row still waits.
                If String.Equals(url, "test-data.xml", StringComparison.Ordinal) Then
                    row.LastError = row.Table.DataProvider.GetDataFromFile(
                                               row.Keys, data, cachePath)
                    Exit Try
                End If

                If RtdConfiguration.TraceDownload Then RtdTrace.TraceDownloadRow(row, url)
                ' Downloading data into a temporary file and then moving to the
                ' original file will avoid threading issues if calculations happen at
                ' the same time as the data update
                Dim tempPath As String = System.IO.Path.ChangeExtension(
                            cachePath, ".tmp")

                ' Sometimes a file is hung and the FileCopy fails throwing an exception
                If File.Exists(tempPath) Then
                    ' Up to five delete attempts are made, 100 ms apart. If all of them fail, the
                    ' leftover file is overwritten when DownloadData writes to it.
                    For i As Integer = 0 To 4
                        Try
                            File.Delete(tempPath)
                            Exit For
                        Catch ex As Exception
                            Thread.Sleep(100)
                        End Try
                    Next
                End If

                ' Downloads the data into a temporary file
                Dim useYahooAuth As Boolean = row.Table.AuthProvider = RtdTable.AuthProviders.Yahoo
                row.LastError = DownloadData(url, useYahooAuth, tempPath, message)

                If row.LastError = 0 Then
                    ' The webpage was downloaded to the machine, now try to parse it
                    row.LastError = row.Table.DataProvider.GetDataFromFile(row.Keys, data, tempPath)
                    If Not row.LastError = 0 Then
                        row.LastMessage = "Data file parse error"
                    Else
                        ' In these three cases LastError stays 0 and the row is still updated with
                        ' the possibly empty dictionary, but the temp file is not moved and the
                        ' cache is left as it was.
                        If data.Count = 0 Then
                            row.LastMessage = "Data file has no values"
                        ElseIf data.ContainsKey("rtd_StaticValues") AndAlso
                            data.Count < 3 Then
                            row.LastMessage = "Data file has no specified data"
                        Else
                            ' The old cache is deleted first because File.Move fails when the
                            ' destination exists.
                            If File.Exists(cachePath) Then
                                For i As Integer = 0 To 4
                                    Try
                                        'Sometimes files are hung and cannot be read/deleted
                                        File.Delete(cachePath)
                                        Exit For
                                    Catch ex As Exception
                                        Thread.Sleep(100)
                                    End Try
                                Next
                            End If
                            If File.Exists(tempPath) Then
                                ' Success is confirmed by the file existing at cachePath. The
                                ' row's timestamp is then read from that file, so later age checks
                                ' in this method compare against the same value.
                                For i As Integer = 0 To 2
                                    Try
                                        'occasionally a process is using the file preventing a move
                                        System.IO.File.Move(tempPath, cachePath)
                                        If File.Exists(cachePath) Then
                                            lastUpdate = New FileInfo(cachePath).LastWriteTime
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                        Thread.Sleep(100)
                                    End Try
                                Next
                            Else
                                lastUpdate = DateTime.MinValue
                            End If
                        End If
                    End If

                    ' The marker key is removed before the values reach the row. Setting
                    ' StaticValues makes LoadRows skip this row on every later pass.
                    If data.ContainsKey("rtd_StaticValues") Then
                        row.StaticValues = True
                        data.Remove("rtd_StaticValues")
                    End If

                Else
                    'The webpage was not downloaded to the machine
                    row.LastMessage = message
                    If File.Exists(tempPath) Then
                        For i As Integer = 0 To 4
                            Try
                                'Sometimes files are hung and cannot be read/deleted
                                File.Delete(tempPath)
                                Exit For
                            Catch ex As Exception
                                Thread.Sleep(100)
                            End Try
                        Next
                    End If

                End If
            End If

        Catch ex As FileNotFoundException
            ' Only these exception types become code -2. Any other type propagates out of LoadRow.
            row.LastError = -2
            row.LastMessage = ex.Message
        Catch ex As DirectoryNotFoundException
            row.LastError = -2
            row.LastMessage = ex.Message
        Catch ex As UriFormatException
            row.LastError = -2
            row.LastMessage = ex.Message
        Catch ex As InvalidOperationException
            row.LastError = -2
            row.LastMessage = ex.Message
        Catch ex As NotSupportedException
            row.LastError = -2
            row.LastMessage = ex.Message
        End Try

        If RtdConfiguration.TraceDownload Then RtdTrace.TraceDownloadRow(row, data, doGetData)
        ' Both branches notify Excel. On an error the row keeps its old values and only its
        ' LastUpdate is stamped with the current time.
        Select Case row.LastError
            Case 0
                ' Updates the content for the current row
                row.Update(data, lastUpdate)
                UpdateExcel.Invoke()

            Case Else
                row.LastUpdate = Now
                UpdateExcel.Invoke()
        End Select
        ' This is True for every path that tried to fetch, including an empty URL and the test
        ' file, not just for real downloads.
        delayRequired = doGetData
    End Sub

    ''' <summary>
    ''' Sends a HTTP GET request to the specified URL.  
    ''' </summary>
    ''' <returns>
    ''' 0 if successfull. Otherwise, returns HTTP status codes returned by the server.
    ''' Or -3 if the request failed before getting an status code.
    ''' </returns>
    ''' <remarks>
    ''' If successfull, the data is written to the given file</remarks>
    Friend Shared Function DownloadData(ByVal url As String, ByVal useYahooKey As Boolean, ByVal fileName As String, ByRef message As String) As Integer
        ' Returns 0 once the body is written to fileName. Server failures return the HTTP status,
        ' such as 404. Other WebExceptions return the WebExceptionStatus value as an integer.
        ' Local failures return -3.
        Dim completeCode As Integer

        Try

            Dim req As HttpWebRequest = Nothing
            req = CType(WebRequest.Create(url), HttpWebRequest)

            req.Method = "GET"

            ' Required to correctly identify Yahoo requests
            If useYahooKey AndAlso Not String.IsNullOrEmpty(RtdConfiguration.YahooConsumerSecret) Then
                ' The OAuth signature is added only when a consumer secret is configured, so an
                ' empty secret sends the request unsigned.
                YahooTwoPhaseOAuth1.SetRequestAuth(req, RtdConfiguration.YahooConsumerKey, _
                                                   RtdConfiguration.YahooConsumerSecret)
            End If

            ' Get response from server
            ' This can also throw various exceptions (specific to HttpWebRequest)
            Dim res As HttpWebResponse

            Try
                res = CType(req.GetResponse, HttpWebResponse)
            Catch ex As WebException
                ' ProtocolError means the server answered, so the response carries a status code.
                ' It is closed once that code is read.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    'HttpWebResponse may contain more info about the error
                    res = CType(ex.Response, HttpWebResponse)
                    message = ex.Message
                    Dim statusCode As Integer = CInt(res.StatusCode)
                    res.Close()
                    Return statusCode
                Else
                    message = ex.Message
                    'WebExceptionStatus may contain more info about the error
                    Return CInt(ex.Status)
                End If
            End Try

            Dim CharacterSet As String = res.CharacterSet
            Dim data As String

            ' Without a charset in the response, the StreamReader default encoding is used.
            If String.IsNullOrEmpty(CharacterSet) Then
                Using resreader As New StreamReader(res.GetResponseStream())
                    data = resreader.ReadToEnd()
                End Using
            Else
                Dim responseEncoding As Encoding = Encoding.GetEncoding(CharacterSet)
                Using resreader As New StreamReader(res.GetResponseStream(), responseEncoding)
                    data = resreader.ReadToEnd()
                End Using
            End If

            ' Places the return data to the output data
            For i As Integer = 0 To 4
                ' Up to five write attempts are made, 100 ms apart. The fifth failure rethrows,
                ' and the IOException handler below turns it into -3.
                Try
                    File.WriteAllText(fileName, data) ' for now keep this way
                    Exit For
                Catch ex As IOException
                    If i = 4 Then Throw
                    Thread.Sleep(100)
                End Try
            Next

            completeCode = 0
        Catch ex As UriFormatException
            message = ex.Message
            completeCode = -3
        Catch ex As FileNotFoundException
            message = ex.Message
            completeCode = -3
        Catch ex As DirectoryNotFoundException
            message = ex.Message
            completeCode = -3
        Catch ex As InvalidOperationException
            message = ex.Message
            completeCode = -3
        Catch ex As NotSupportedException
            message = ex.Message
            completeCode = -3
        Catch ex As ArgumentException
            message = ex.Message
            completeCode = -3
        Catch ex As IOException
            message = ex.Message
            completeCode = -3
        End Try

        ' Finally, returns the function result
        Return completeCode

    End Function


End Class
