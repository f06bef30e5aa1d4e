Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Represents the Real Time Data Server
''' </summary>
Friend Class RtdManager

    ''' <summary>
    ''' Holds a reference to a delegate to update Excel
    ''' </summary>
    Private UpdateExcel As UpdateExcelDelegate

    ''' <summary>
    ''' Holds a reference to the web data manager. This handles all url based requests
    ''' </summary>
    Private WebDataManager As WebDataManager

    ''' <summary>
    ''' Holds a dictionary of database data managers. This handles all database requests
    ''' </summary>
    Private DatabaseDataManagers As New Dictionary(Of String, DbDataManager)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Holds a dictionary of topics
    ''' </summary>
    Friend Property Tables As New Dictionary(Of String, RtdTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Holds a dictionary of the query object names
    ''' </summary>
    Private DbProviders As New Dictionary(Of String, RtdTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Keeps the number of tables that are licensed
    ''' </summary>
    Private LicensedTableCount As Integer = 5

    ''' <summary>
    ''' Licenses are recalculated only when this removal leaves the table with no rows, because only
    ''' then can a license be freed.
    ''' </summary>
    Friend Sub RemoveTopic(ByVal topic As IRtdTopic)
        Dim oldTable As RtdTable = topic.Row.Table
        topic.Row.RemoveTopic(topic)

        If oldTable.RowCount = 0 Then
            RecalcLicenses()
        End If
    End Sub

    ''' <summary>
    ''' Creates a topic in the table specified in the given string array
    ''' </summary>
    Friend Function CreateTopic(ByRef Strings As System.Array) As IRtdTopic
        ' Gets the table object based on the arguments given
        Dim newTable As RtdTable = GetTable(Strings)

        ' Check if table was found
        If newTable Is Nothing Then Return Nothing

        ' The license is checked only for the first row of a table; later rows reuse the table's
        ' license state.
        If newTable.RowCount = 0 Then CheckLicense(newTable)

        ' Gets the column passed from Excel
        Dim Col As String = Strings.GetValue(Strings.Length - 1)

        ' Ignore arguments [0, 1 if DbQueryObject], [Length-1]
        Dim prefixArg As Integer = If(newTable.IsDbTable, 2, 1)
        ' Strings holds the table name first, then the query object for database tables, and the
        ' column last; the rest form the row key. For a web table {"T","A","B","Price"}: prefixArg
        ' is 1, 4-1-1 = 2 arguments "A","B" are copied, the row prefix is "A.B" and the column is
        ' "Price".
        Dim topicArgs As Array = Array.CreateInstance(GetType(String),
                                                        Strings.Length - 1 - prefixArg)
        Array.Copy(Strings, prefixArg, topicArgs, 0, Strings.Length - 1 - prefixArg)
        Dim rowPrefix As String = String.Join(".", CType(topicArgs, String()))

        ' Gets the row object based on the given row prefix
        Dim newRow As RtdRow = Nothing
        newRow = newTable.GetRow(rowPrefix, topicArgs)
        If newRow Is Nothing Then Return Nothing

        Return newRow.CreateTopic(Col)
    End Function

    ''' <summary>
    ''' Gets the topics collection based on the given table name
    ''' </summary>
    Friend Function GetTable(ByRef Strings As System.Array) As RtdTable
        ' Initializes the result object
        Dim result As RtdTable = Nothing

        ' Gets the table object based on the given table name
        Dim tableName As String = Strings.GetValue(0)

        ' Web tables are stored under the table name, while database tables are stored under
        ' "tableName.qualifiedName". This lookup therefore finds web tables directly.
        If Tables.TryGetValue(tableName, result) Then
            Return result
        Else
            ' DbProviders remembers each database table name already seen. A Nothing entry marks a
            ' name that failed, so it is rejected without loading its configuration again.
            If DbProviders.TryGetValue(tableName, result) Then
                If result Is Nothing Then
                    Return Nothing
                End If
            Else
                ' Allocates memory for a new RtdTable object
                result = New RtdTable(tableName)
                RtdConfiguration.LoadTableConfiguration(result) ' may throw errors later

            End If

            ' Do not add the recordset to a new table. If the table is in the error array
            ' the number of rows is not increased by any means
            If result.IsErrorTable Then
                ' Storing Nothing makes later lookups for this name stop at the check above.
                DbProviders(tableName) = Nothing
                Return Nothing
            End If


            If result.IsWebTable Then
                ' All web tables share the one WebDataManager created in ServerStart, so
                ' ServerStart must run before the first topic is created.
                result.DataManager = WebDataManager ' 1 datamanager for all web tabels
                Tables(tableName) = result
                Return result
            End If

            Dim serverType As DbServerType = result.ServerType
            ' A zero or Unknown server type cannot be qualified below, so the name is marked
            ' failed in the same way as an error table.
            If serverType = 0 OrElse serverType = DbServerType.Unknown Then
                DbProviders(tableName) = Nothing
                Return Nothing
            End If

            If Not DbProviders.ContainsKey(tableName) Then
                DbProviders(tableName) = result
            End If

            'Parses the provided string as a object name to get the schema and table name
            Dim dbSchemaName As String = Nothing
            Dim dbTableName As String = Nothing
            ' Strings(1) is the database object name; only database tables reach this point.
            DbNameHelper.ParseQueryObject(Strings.GetValue(1), dbSchemaName, dbTableName)

            ' If the table name do not include owner, apply the default (DBO)
            If String.IsNullOrEmpty(dbSchemaName) Then
                dbSchemaName = result.DefaultSchema
            End If

            Dim databaseTableName As String = DbServer.GetServer(
                      serverType).QualifiedName(dbSchemaName, dbTableName)
            ' One configured table name can serve many database tables, each with its own RtdTable
            ' keyed by the configured name plus the qualified name.
            Dim datasheetName As String = tableName & "." & databaseTableName

            ' Checks if a dataTable already exists for the specified 
            If Tables.TryGetValue(datasheetName, result) Then ' table name exists...
                Return result
            Else ' It's the first time, Excel looks for this table name
                ' Allocates memory for a new RtdTable object
                result = New RtdTable(tableName)
                ' Each database RtdTable loads its own configuration rather than reusing the
                ' object used to validate the name.
                RtdConfiguration.LoadTableConfiguration(result)
                result.DatabaseTableName = databaseTableName
                Tables.Add(datasheetName, result)

                ' Gets the name of this server and database for keying the data server.
                Dim server As String = DbNameHelper.GetServer(result.ConnectionString)
                Dim database As String = DbNameHelper.GetDatabase(result.ConnectionString)
                ' Tables with the same server type, server and database share one DbDataManager
                ' under the key "type.server.database".
                Dim dataServerName As String = String.Format(
                            CultureInfo.InvariantCulture, "{0}.{1}.{2}",
                        serverType, server, database)

                ' Get data manager and add the new table with the new topic
                Dim dataManager As DbDataManager = Nothing
                If Not DatabaseDataManagers.TryGetValue(
                           dataServerName, dataManager) Then
                    dataManager = New DbDataManager(UpdateExcel)
                    DatabaseDataManagers.Add(dataServerName, dataManager)
                End If

                result.DataManager = dataManager
                Return result
            End If
        End If

    End Function

    Friend Sub ServerStart(ByVal UpdateExcel As UpdateExcelDelegate)
        Me.UpdateExcel = UpdateExcel
        ' On a restart the existing web manager is kept and only its delegate is swapped.
        If WebDataManager Is Nothing Then
            WebDataManager = New WebDataManager(Me.UpdateExcel)
        Else
            WebDataManager.UpdateExcel = Me.UpdateExcel
        End If
    End Sub

    Friend Sub ServerTerminate()

        ' Terminates the url and database data managers
        WebDataManager.ServerTerminate()
        ' ToArray copies the values before the loop, so the enumeration does not depend on the
        ' dictionary staying unchanged.
        For Each dataManager As DbDataManager In DatabaseDataManagers.Values.ToArray
            dataManager.ServerTerminate()
        Next
        ' Clearing DbProviders also forgets failed names, so they are tried again after the next
        ' start.
        Tables.Clear()
        DbProviders.Clear()
        DatabaseDataManagers.Clear()

    End Sub

    Friend Sub Refresh()
        For Each table As RtdTable In Tables.Values.ToArray
            ' Tables with a recorded error are not queued again.
            If table.LastError = 0 Then
                table.DataManager.Add(table)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loops through the types in the Tables dictionary. If the number of currently 
    ''' lisensed tables is less than the license count, a licensed table is allocated  
    ''' to a table that is not yet licensed. 
    ''' </summary>
    ''' <remarks>
    ''' Tables in use in excel worksheet are first in the (unordered) collection.
    ''' Any licensed tables no longer in use are removed first.
    ''' </remarks>
    Private Sub RecalcLicenses()

        ' Remove any table that is no longer in use from the licensed set
        Dim c As Integer = 0 ' licenses count

        ' The first pass frees licenses held by tables with no rows and counts those still in use.
        For Each table As RtdTable In Tables.Values
            If table.IsLicensed Then
                If table.RowCount = 0 Then
                    table.IsLicensed = False
                Else
                    c += 1
                End If
            End If
        Next

        ' Asign a new license to a table in use if possible
        If c < Me.LicensedTableCount Then
            ' The count restarts from zero in dictionary order. Unlicensed tables in use receive
            ' licenses until the count reaches LicensedTableCount.
            c = 0
            For Each table As RtdTable In Tables.Values
                If table.IsLicensed Then
                    c += 1
                Else
                    If table.RowCount <> 0 Then
                        If c >= Me.LicensedTableCount Then Exit For
                        table.IsLicensed = True
                        c += 1
                        For Each row As RtdRow In table.GetRows()
                            ' Every row of a newly licensed table is stamped with the time the
                            ' license was granted.
                            row.LastRowUpdate = DateTime.Now
                        Next
                    End If
                End If
            Next
            ' Excel is notified only when a free license existed; when all were in use nothing
            ' changes.
            UpdateExcel.Invoke()
        End If
    End Sub

    Private Sub CheckLicense(ByVal table As RtdTable)
        If table.IsLicensed Then Return ' already listed
        ' 5 is the starting value. CalculateTableCount always sets at least 7, so it runs only
        ' once per RtdManager.
        If LicensedTableCount = 5 Then
            CalculateTableCount()
        End If
        ' Tables.Count includes tables with no rows, so while it is within the limit every table
        ' can hold a license.
        If Tables.Count <= LicensedTableCount Then
            table.IsLicensed = True
            Return
        End If

        ' Recalc the licenses only
        Dim c As Integer = 0 ' licenses count
        For Each t As RtdTable In Tables.Values
            If t.IsLicensed Then
                If t.RowCount = 0 Then
                    t.IsLicensed = False
                Else
                    c += 1
                End If
            End If
        Next

        ' Only the given table can receive a license here; freed licenses are not passed on to
        ' other waiting tables.
        If c < Me.LicensedTableCount Then
            table.IsLicensed = True
        End If

    End Sub

    Private Sub CalculateTableCount()
        Dim productCode As Integer = 0
        If Not String.IsNullOrEmpty(DbRegRegistry.ProductCode) Then
            ' Any failure to read or verify the product code leaves productCode at 0.
            Try
                Dim doption As New PCode(DbRegRegistry.ProductCode)
                If doption.VerifyCode Then
                    productCode = doption.Product
                End If
            Catch ex As Exception
            End Try
        End If


        ' This is the limit whenever nothing below raises it.
        LicensedTableCount = 7 ' verion 4 only, needs product code

        If Not DbRegRegistry.IsCodeOK() Then
            ' Using pre-version 4 product code to activate
            Dim major As Integer = Assembly.GetExecutingAssembly.GetName.Version.Major
            ' Without a valid code, version 4 and later allow 10000 tables while trial days
            ' remain; otherwise the limit stays at 7.
            If major >= 4 AndAlso DbRegFunctions.GetDaysLeft > 0 Then
                ' unlimited tables during trial
                LicensedTableCount = 10000
            End If
        Else
            ' Product codes not listed here keep the limit of 7.
            If productCode = 145 Then ' 14.5
                LicensedTableCount = 7
            ElseIf productCode = 146 Then ' 14.6
                LicensedTableCount = 10
            ElseIf productCode = 147 Then ' 14.7
                LicensedTableCount = 15
            ElseIf productCode = 149 Then ' 14.9
                ' unlimited Tables
                LicensedTableCount = 10000
            End If
        End If

    End Sub

End Class
