Imports System.Text

Friend NotInheritable Class DbConfigQuery
    ''' <summary>
    ''' Controls both reading and writing of QueryCache. It starts enabled.
    ''' </summary>
    Private Shared _CacheEnabled As Boolean = True
    ''' <summary>
    ''' Maps "connection string + space + method key" to the finished SQL. An empty string is a
    ''' valid stored result: it means the query list returned no usable rows.
    ''' </summary>
    Private Shared QueryCache As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    ''' <summary>
    ''' Maps "connection string + space + object name" to a query-list version; lookups only test
    ''' for 50 and fall back to 20. LoadQueryListVersions and its reader callback fill it, and
    ''' CacheEnabled does not gate those writes.
    ''' </summary>
    Private Shared QueryListVersions As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()

    ''' <summary>
    ''' The private constructor stops instances being created from outside; everything here is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Property CacheEnabled() As Boolean
        Get
            Return _CacheEnabled
        End Get
        Set(value As Boolean)
            _CacheEnabled = value
            ' Turning the cache off also empties both dictionaries, so turning it back on starts
            ' from nothing. Setting True only stores the flag.
            If _CacheEnabled = False Then ClearCache()
        End Set
    End Property

    ''' <summary>
    ''' Also clears the list versions. Until LoadQueryListVersions runs again, GetObjects and
    ''' GetObjectMetaInfo therefore pick the version 20 templates.
    ''' </summary>
    Friend Shared Sub ClearCache()
        QueryCache.Clear()
        QueryListVersions.Clear()
    End Sub

    ''' <summary>
    ''' On a hit it returns True with query filled. On a miss, or when caching is off, it returns
    ''' False, and the callers then set query to Nothing and build it themselves.
    ''' </summary>
    Private Shared Function GetCacheValue(connection As DbObjectConnection, queryName As String, ByRef query As String) As Boolean
        If _CacheEnabled = False Then
            Return False
        End If

        ' The key is the connection string, one space, then the caller's fixed name. The same
        ' method therefore has a separate entry for each database.
        If QueryCache.TryGetValue(connection.DatabaseConnectionString & " " & queryName, query) Then
            ' A hit sets the last status to Ok, so code that reads the last status after a
            ' GetQueryFor... call sees success even though no database call was made.
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok

            Return True
        End If

        Return False
    End Function

    Private Shared Sub SetCacheValue(connection As DbObjectConnection, queryName As String, query As String)
        If _CacheEnabled = False Then
            Return
        End If

        ' Overwrites any existing entry. Callers only reach this after the reader succeeded, so a
        ' failed read is retried on the next call.
        QueryCache(connection.DatabaseConnectionString & " " & queryName) = query
    End Sub

    ''' <summary>
    ''' Reader callback for DbSqlConnect.DbExecuteReader. Column 0 is an optional schema, column 1
    ''' the object name and column 2 a version number. Rows are split into three builders by
    ''' version, and only the highest non-empty group is written back into the StringBuilder passed
    ''' as context.
    ''' </summary>
    Private Shared Sub ExecuteConfigQueryDataReader(Of T)(dataReader As IDataReader, ByRef context As T)
        Dim queryList As New StringBuilder
        Dim query30 As New StringBuilder
        Dim query20 As New StringBuilder
        ' query50 is a pointer that moves to whichever of the three builders the current row
        ' belongs to, not a buffer of its own.
        Dim query50 As StringBuilder = query20
        ' Counts rows per builder, keyed by the builder instance, so each version group keeps its
        ' own count.
        Dim counts As New Dictionary(Of StringBuilder, Integer)

        While dataReader.Read
            ' Rows without a name or a version are skipped and do not change any count.
            If dataReader.IsDBNull(1) OrElse dataReader.IsDBNull(2) Then Continue While

            ' Version 50 goes to queryList, 30 goes to query30, and any other number goes to
            ' query20.
            Select Case CInt(dataReader.GetValue(2))
                Case 50
                    query50 = queryList
                Case 30
                    query50 = query30
                Case Else
                    query50 = query20
            End Select

            Dim count As Integer = 0
            counts.TryGetValue(query50, count)
            count += 1
            counts(query50) = count

            ' The first row of a group is appended as a bare name. Only when a second row arrives
            ' is "(SELECT * FROM " inserted in front, so a group with one object stays a plain
            ' name rather than a subquery.
            If count = 2 Then
                query50.Insert(0, "(SELECT * FROM ")
            End If

            ' Each row after the first is joined with a line break and UNION ALL. Example: rows
            ' dbo.a and dbo.b at version 50 give "(SELECT * FROM dbo.a", CRLF, " UNION ALL SELECT
            ' * FROM dbo.b".
            If count > 1 Then
                query50.Append(vbCrLf)
                query50.Append(" UNION ALL SELECT * FROM ")
            End If

            ' A null schema gives the bare name; otherwise the text is schema.name exactly as
            ' read, without added quoting.
            If dataReader.IsDBNull(0) Then
                query50.AppendFormat("{0}", dataReader.GetValue(1))
            Else
                query50.AppendFormat("{0}.{1}", dataReader.GetValue(0), dataReader.GetValue(1))
            End If
        End While

        ' The context must really be a StringBuilder boxed as the generic parameter. Every caller
        ' in this class passes CObj(sb).
        Dim sb As StringBuilder = DirectCast(CObj(context), StringBuilder)

        ' Cleared first so no earlier text survives. If no row qualified, the builder stays empty
        ' after the Return below.
        sb.Clear()

        ' Priority is 50 over 30 over 20, and lower groups are dropped when a higher one has rows.
        ' The result carries a three-character prefix "50 ", "30 " or "20 ", so callers read the
        ' version from characters 0-1 and the text from index 3.
        If queryList.Length > 0 Then
            sb.Append("50 ")
            sb.Append(queryList.ToString)
        ElseIf query30.Length > 0 Then
            sb.Append("30 ")
            sb.Append(query30.ToString)
        ElseIf query20.Length > 0 Then
            sb.Append("20 ")
            sb.Append(query20.ToString)
        Else
            Return
        End If

        ' Index 3 is the first character after the prefix. It is "(" only when the group had two
        ' or more rows, so only a UNION gets the closing parenthesis. Example: "50 (SELECT * FROM
        ' dbo.a ... dbo.b" becomes "...dbo.b)", while "50 dbo.a" is left alone.
        If sb.Length > 3 AndAlso sb(3) = "(" Then
            sb.Append(")")
        End If
    End Sub

    ''' <summary>
    ''' Builds the object-translation source. It returns True when query holds a result, including
    ''' Nothing or an empty string when nothing is configured, and returns False only when executing
    ''' the list query failed. The other GetQueryFor... methods below follow the same flow.
    ''' </summary>
    Friend Shared Function GetQueryForObjectTranslation(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForObjectTranslation", query) Then Return True

        ' Reset after the cache miss, so the early returns below hand back Nothing rather than the
        ' caller's value.
        query = Nothing

        ' This outcome is not cached, so a server with no query set is checked again on each call.
        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForObjectTranslation

        ' An empty list query also means there is no translation source, and that is reported as
        ' success.
        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        ' Runs the configured list query on the same connection. ExecuteConfigQueryDataReader
        ' receives sb and leaves the merged "NN text" string in it.
        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        ' Drops the "NN " prefix; the column list below is the same for every version. With an
        ' empty result nothing is removed, and the empty string is what gets cached.
        If sb.Length > 3 Then
            sb.Remove(0, 3)
        End If

        ' Every "SELECT * FROM" in the UNION, including the one inserted at the front, is
        ' rewritten to select fixed columns. A single-object result contains no such text and
        ' stays a bare table name.
        sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, LANGUAGE_NAME, " & _
                    "TRANSLATED_NAME, TRANSLATED_DESC, TRANSLATED_COMMENT FROM")

        query = sb.ToString

        ' Even an empty string is cached, so a list that returned no rows is not queried again
        ' until the cache is cleared.
        SetCacheValue(connection, "GetQueryForObjectTranslation", query)

        Return True
    End Function

    ''' <summary>
    ''' Same flow as GetQueryForObjectTranslation, with a column-level column list and its own cache
    ''' key.
    ''' </summary>
    Friend Shared Function GetQueryForColumnTranslation(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForColumnTranslation", query) Then Return True

        query = Nothing

        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForColumnTranslation

        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        If sb.Length > 3 Then
            sb.Remove(0, 3)
        End If

        sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, " & _
                    "LANGUAGE_NAME, TRANSLATED_NAME, TRANSLATED_DESC FROM")

        query = sb.ToString

        SetCacheValue(connection, "GetQueryForColumnTranslation", query)

        Return True
    End Function

    ''' <summary>
    ''' Unlike the translation methods, it keeps the "NN " prefix, which GetHandlers later reads as
    ''' version (characters 0-1) and object text (from index 3). Note that the cache key is
    ''' "GetQueryForEventHandlersSorted", not the method name.
    ''' </summary>
    Friend Shared Function GetQueryForEventHandlers(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForEventHandlersSorted", query) Then Return True

        query = Nothing

        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForEventHandlers

        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        ' Chooses the column list from the prefix. "30" omits HANDLER_CODE and "20" selects fewer
        ' columns still. Only these three prefixes can come from the reader callback.
        If sb.Length > 3 Then
            Select Case sb(0) & sb(1)
                Case "50"
                    sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, " & _
                                "COLUMN_NAME, EVENT_NAME, HANDLER_SCHEMA, HANDLER_NAME, HANDLER_TYPE, HANDLER_CODE, TARGET_WORKSHEET, " & _
                                "MENU_ORDER, EDIT_PARAMETERS FROM")
                Case "30"
                    ' removed HANDLER_CODE to improve performance when loading intit
                    sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, " & _
                                "COLUMN_NAME, EVENT_NAME, HANDLER_SCHEMA, HANDLER_NAME, HANDLER_TYPE, TARGET_WORKSHEET, " & _
                                "MENU_ORDER, EDIT_PARAMETERS FROM")
                Case "20"
                    sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, " & _
                                "COLUMN_NAME, EVENT_NAME, HANDLER_NAME, TARGET_WORKSHEET FROM")
            End Select
        End If

        query = sb.ToString

        SetCacheValue(connection, "GetQueryForEventHandlersSorted", query)

        Return True
    End Function

    ''' <summary>
    ''' Keeps the "NN " prefix, as GetQueryForEventHandlers does. Only 50 and 20 get a column list;
    ''' a "30 " result keeps "SELECT * FROM". The 20 list names SPECIFIC_SCHEMA and SPECIFIC_NAME
    ''' where 50 has TABLE_SCHEMA and TABLE_NAME.
    ''' </summary>
    Friend Shared Function GetQueryForParameterValues(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForParameterValues", query) Then Return True

        query = Nothing

        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForParameterValues

        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        If sb.Length > 3 Then
            Select Case sb(0) & sb(1)
                Case "50"
                    sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, " & _
                                "PARAMETER_NAME, SELECT_SCHEMA, " & _
                                "SELECT_NAME, SELECT_TYPE, SELECT_CODE FROM")
                Case "20"
                    sb.Replace("SELECT * FROM", "SELECT SPECIFIC_SCHEMA, SPECIFIC_NAME, " & _
                                "PARAMETER_NAME, SELECT_SCHEMA, " & _
                                "SELECT_NAME, SELECT_TYPE FROM")
            End Select
        End If

        query = sb.ToString

        SetCacheValue(connection, "GetQueryForParameterValues", query)

        Return True
    End Function

    ''' <summary>
    ''' Strips the prefix and selects the three format columns, following the translation methods'
    ''' pattern.
    ''' </summary>
    Friend Shared Function GetQueryForObjectFormats(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForObjectFormats", query) Then Return True

        query = Nothing

        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForObjectFormats

        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        If sb.Length > 3 Then
            sb.Remove(0, 3)
        End If

        sb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_EXCEL_FORMAT_XML FROM")

        query = sb.ToString

        SetCacheValue(connection, "GetQueryForObjectFormats", query)

        Return True
    End Function

    ''' <summary>
    ''' Strips the prefix but does no column replacement, so any "SELECT * FROM" in the UNION stays
    ''' as it is.
    ''' </summary>
    Friend Shared Function GetQueryForObjectFormatUpdate(connection As DbObjectConnection, ByRef query As String) As Boolean
        If GetCacheValue(connection, "GetQueryForObjectFormatUpdate", query) Then Return True

        query = Nothing

        If connection.Provider.Server.Queries Is Nothing Then
            Return True
        End If

        Dim queryList As String = _
            connection.Provider.Server.Queries.GetQueryForObjectFormatUpdate

        If String.IsNullOrEmpty(queryList) Then
            Return True
        End If

        Dim sb As New StringBuilder

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, queryList, _
            AddressOf ExecuteConfigQueryDataReader(Of Object), CObj(sb)) Then
            Return False
        End If

        If sb.Length > 3 Then
            sb.Remove(0, 3)
        End If

        query = sb.ToString

        SetCacheValue(connection, "GetQueryForObjectFormatUpdate", query)

        Return True
    End Function

    ''' <summary>
    ''' Reader callback for LoadQueryListVersions; the context is the connection string. Each row
    ''' with a name and a version stores that version under "connection string + space +
    ''' schema.name", or just the name when schema is null. It records every returned row, not only
    ''' the list being loaded, and a later row with the same name overwrites an earlier one.
    ''' </summary>
    Private Shared Sub ExecuteConfigQueryListDataReader(Of T)(dataReader As IDataReader, ByRef context As T)
        Dim caption As String = CStr(CObj(context))

        While dataReader.Read
            If dataReader.IsDBNull(1) OrElse dataReader.IsDBNull(2) Then Continue While
            Dim value As String

            If dataReader.IsDBNull(0) Then
                value = CStr(dataReader.GetValue(1))
            Else
                value = CStr(dataReader.GetValue(0)) & "." & CStr(dataReader.GetValue(1))
            End If

            QueryListVersions(caption & " " & value) = CInt(dataReader.GetValue(2))
        End While
    End Sub

    ''' <summary>
    ''' Empty, or "(Default)" in any letter case, means the built-in object list. No version lookup
    ''' is needed, and GetObjects and GetObjectMetaInfo take their default branches.
    ''' </summary>
    Private Shared Function IsDefaultQueryList(queryList As String) As Boolean
        Return String.IsNullOrEmpty(queryList) OrElse String.Equals(queryList, "(Default)", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Loads list versions once per connection string and list. It returns True for default lists,
    ''' already-loaded lists and when no list query is configured, and False only when the query
    ''' fails.
    ''' </summary>
    Friend Shared Function LoadQueryListVersions(connection As DbObjectConnection, queryList As String) As Boolean
        If IsDefaultQueryList(queryList) Then Return True

        If QueryListVersions.ContainsKey(connection.DatabaseConnectionString & " " & queryList) Then Return True

        ' The placeholder 20 is stored before the query runs. The list therefore counts as loaded
        ' even if the query fails or has no row for it, and later calls stop at the ContainsKey
        ' check. The reader replaces the 20 only for a row whose schema.name text equals queryList
        ' exactly.
        QueryListVersions(connection.DatabaseConnectionString & " " & queryList) = 20

        Dim query As String = connection.Provider.Server.Queries.GetQueryForQueryList

        If String.IsNullOrEmpty(query) Then Return True

        ' Typed as Object because DbExecuteReader passes the context ByRef to the callback
        ' instantiated for Object.
        Dim caption As Object = connection.DatabaseConnectionString

        If Not DbSqlConnect.DbExecuteReader(connection.DatabaseProvider, _
            connection.DatabaseConnectionString, query, _
            AddressOf ExecuteConfigQueryListDataReader(Of Object), caption) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the template unformatted, or Nothing when the server has no query set.
    ''' </summary>
    Friend Shared Function GetDatabaseName(connection As DbObjectConnection) As String
        If connection.Provider.Server.Queries Is Nothing Then
            Return Nothing
        End If

        Return connection.Provider.Server.Queries.GetDatabaseName
    End Function

    Friend Overloads Shared Function GetDatabases(connection As DbObjectConnection) As String
        If connection.Provider.Server.Queries Is Nothing Then
            Return Nothing
        End If

        ' Azure SQL gets its database query from the embedded resources instead of from the
        ' server's query set.
        If connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso connection.IsSqlAzure Then
            Return My.Resources.ServerQueries.SqlGetDatabasesAzure
        End If

        Return connection.Provider.Server.Queries.GetDatabases
    End Function

    ''' <summary>
    ''' Overload for callers that have only a query set and no connection. It makes no Azure check.
    ''' </summary>
    Friend Overloads Shared Function GetDatabases(queries As IDbServerQueries) As String
        If queries Is Nothing Then
            Return Nothing
        End If

        Return queries.GetDatabases
    End Function

    Friend Shared Function GetSchemasCanCreateTable(connection As DbObjectConnection) As String
        If connection.Provider.Server.Queries Is Nothing Then
            Return Nothing
        End If

        Return connection.Provider.Server.Queries.GetSchemasCanCreateTable
    End Function

    ''' <summary>
    ''' When both the translation object and the language are given, returns the translated list
    ''' query with {0} set to the translation object and {1} to the language. Otherwise returns the
    ''' untranslated template unformatted.
    ''' </summary>
    Friend Shared Function GetQueryForQueryList(connection As DbObjectConnection, _
            objectTranslationObject As String, languageName As String) As String
        If connection.Provider.Server.Queries Is Nothing Then
            Return Nothing
        End If

        If (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then
            Dim query As String = connection.Provider.Server.Queries.GetQueryForQueryListTranslated
            ' When translation is requested but no translated template exists, it returns Nothing
            ' instead of falling back to the untranslated query.
            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    objectTranslationObject, languageName)
            End If
        End If

        Return connection.Provider.Server.Queries.GetQueryForQueryList
    End Function

    ' This function should return the script that selects the objects
    Friend Overloads Shared Function GetObjects(connection As DbObjectConnection, _
        queryListObject As String, objectTranslationObject As String, languageName As String) As String
        ' Delegates using the connection's own server query set.
        Return GetObjects(connection, queryListObject, objectTranslationObject, languageName, connection.Provider.Server.Queries)
    End Function

    ' This function should return the script that selects the objects
    Friend Overloads Shared Function GetObjects(connection As DbObjectConnection, _
        queryListObject As String, objectTranslationObject As String, languageName As String, queries As IDbServerQueries) As String
        ' Branch order is: custom list with translation, translation only, custom list, then
        ' default. Each branch returns, so an empty template gives Nothing with no fallback to a
        ' later branch.
        Dim version As Integer = 20
        Dim query As String
        Dim isDefault As Boolean = IsDefaultQueryList(queryListObject)

        If (Not isDefault) And (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            ' The 50 template is used only when LoadQueryListVersions recorded 50 for exactly this
            ' connection string and list name. A missing entry leaves the 20 template.
            If QueryListVersions.TryGetValue(connection.DatabaseConnectionString & " " & queryListObject, version) AndAlso version = 50 Then
                query = queries.GetObjectsUserTranslated50
            Else
                query = queries.GetObjectsUserTranslated20
            End If

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                ' {0} is the server's canonical form of the list object, {1} the translation
                ' object and {2} the language.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    connection.Provider.Server.GetCanonicObject(queryListObject), _
                                    objectTranslationObject, languageName)
            End If
        End If

        ' With translation set, this branch is reached only when the list is default, because a
        ' non-default list with translation has already returned above.
        If (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            query = queries.GetObjectsDefaultTranslated

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    objectTranslationObject, languageName)
            End If
        End If

        If (Not isDefault) Then
            If QueryListVersions.TryGetValue(connection.DatabaseConnectionString & " " & queryListObject, version) AndAlso version = 50 Then
                query = queries.GetObjectsUser50
            Else
                query = queries.GetObjectsUser20
            End If

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    connection.Provider.Server.GetCanonicObject(queryListObject))
            End If
        End If

        query = queries.GetObjectsDefault

        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            ' Formatted with no arguments, so the template's literal braces must be doubled;
            ' String.Format turns each pair into one brace.
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query)
        End If
    End Function

    ' This function should return the script that gets back some info
    ' for specific object like object type, is editable etc.
    Friend Overloads Shared Function GetObjectMetaInfo(connection As DbObjectConnection, _
                                                       queryListObject As String, objectTranslationObject As String, _
                                                       languageName As String, schema As String, name As String) As String
        ' Delegates using the connection's own server query set.
        Return GetObjectMetaInfo(connection, queryListObject, objectTranslationObject, languageName, schema, name, connection.Provider.Server.Queries)
    End Function

    ' This function should return the script that gets back some info
    ' for specific object like object type, is editable etc.
    Friend Overloads Shared Function GetObjectMetaInfo(connection As DbObjectConnection, _
                                                       queryListObject As String, objectTranslationObject As String, _
                                                       languageName As String, schema As String, name As String, queries As IDbServerQueries) As String
        ' Same branch order and version choice as GetObjects, using the Where templates, with
        ' schema and name appended as the last placeholders.
        Dim version As Integer = 20
        Dim query As String
        Dim isDefault As Boolean = IsDefaultQueryList(queryListObject)

        If (Not isDefault) And (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            If QueryListVersions.TryGetValue(connection.DatabaseConnectionString & " " & queryListObject, version) AndAlso version = 50 Then
                query = queries.GetObjectsWhereUserTranslated50
            Else
                query = queries.GetObjectsWhereUserTranslated20
            End If

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                ' {0} list object, {1} translation object, {2} language, {3} schema, {4} name.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    connection.Provider.Server.GetCanonicObject(queryListObject), _
                                    objectTranslationObject, languageName, schema, name)
            End If
        End If

        If (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            query = queries.GetObjectsWhereDefaultTranslated

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    objectTranslationObject, languageName, schema, name)
            End If
        End If

        If (Not isDefault) Then
            If QueryListVersions.TryGetValue(connection.DatabaseConnectionString & " " & queryListObject, version) AndAlso version = 50 Then
                query = queries.GetObjectsWhereUser50
            Else
                query = queries.GetObjectsWhereUser20
            End If

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    connection.Provider.Server.GetCanonicObject(queryListObject), _
                                    schema, name)
            End If
        End If

        query = queries.GetObjectsWhereDefault

        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            ' The default template takes only {0} schema and {1} name.
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, schema, name)
        End If
    End Function

    ' This function should return the script that selects the fields
    ' To load information about fields in a table.
    Friend Overloads Shared Function GetFields(connection As DbObjectConnection, _
            schema As String, name As String, _
            columnTranslationObject As String, languageName As String, _
            valueQueryObject As String) As String
        ' Delegates using the connection's own server query set.
        Return GetFields(connection, schema, name, columnTranslationObject, languageName, valueQueryObject, connection.Provider.Server.Queries)
    End Function

    ' This function should return the script that selects the fields
    ' To load information about fields in a table.
    Friend Overloads Shared Function GetFields(connection As DbObjectConnection, _
            schema As String, name As String, _
            columnTranslationObject As String, languageName As String, _
            valueQueryObject As String, queries As IDbServerQueries) As String
        ' valueQueryObject is read in the "NN text" layout that ExecuteConfigQueryDataReader
        ' produces. Characters 0-1 pick the template version, and the text from index 3 fills the
        ' value-query placeholder. Example: "50 dbo.values" picks the 50 template with
        ' "dbo.values".
        If (Not String.IsNullOrEmpty(valueQueryObject)) And _
            (Not String.IsNullOrEmpty(columnTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then
            Dim query As String = Nothing

            ' Only 50 and 20 have templates. Any other prefix leaves query Nothing, and the method
            ' returns Nothing without trying the plainer branches.
            Select Case valueQueryObject.Substring(0, 2)
                Case "50"
                    query = queries.GetFieldsWithValuesQueryTranslated50
                Case "20"
                    query = queries.GetFieldsWithValuesQueryTranslated20
            End Select

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                ' {0} schema, {1} name, {2} column translation object, {3} language, {4}
                ' value-query object.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, columnTranslationObject, languageName, valueQueryObject.Substring(3))
            End If
        End If

        ' With translation set, this branch is reached only when valueQueryObject is empty.
        If (Not String.IsNullOrEmpty(columnTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            Dim query As String = queries.GetFieldsTranslated
            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, columnTranslationObject, languageName)
            End If
        End If

        If (Not String.IsNullOrEmpty(valueQueryObject)) Then
            Dim query As String = Nothing

            Select Case valueQueryObject.Substring(0, 2)
                Case "50"
                    query = queries.GetFieldsWithValuesQuery50
                Case "20"
                    query = queries.GetFieldsWithValuesQuery20
            End Select

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, valueQueryObject.Substring(3))
            End If
        End If

        ' The plain field list takes {0} schema and {1} name.
        Dim query2 As String = queries.GetFields
        If String.IsNullOrEmpty(query2) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query2, schema, name)
        End If
    End Function

    ' This function should return the script that selects the fields
    ' To load information about stored procedure fields.
    Friend Shared Function GetProcedureFields(connection As DbObjectConnection, _
            schema As String, name As String, _
            columnTranslationObject As String, languageName As String) As String
        ' Without translation it returns String.Empty, which is distinct from the Nothing returned
        ' when the translated template is missing.
        If (String.IsNullOrEmpty(columnTranslationObject)) Or _
            (String.IsNullOrEmpty(languageName)) Then
            Return String.Empty
        End If

        Dim query As String = connection.Provider.Server.Queries.GetProcedureFieldsTranslated
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                schema, name, columnTranslationObject, languageName)
        End If
    End Function

    ' This function should return the script that returns info about specific
    ' package's or procedure's parameters
    Friend Shared Function GetParameters(connection As DbObjectConnection, _
            schema As String, name As String, _
            columnTranslationObject As String, languageName As String, _
            valueQueryObject As String, informationSchemaObject As String) As String

        ' Same four-branch order as GetFields, with informationSchemaObject always passed as the
        ' last placeholder.
        Dim query As String = Nothing

        If (Not String.IsNullOrEmpty(valueQueryObject)) And _
            (Not String.IsNullOrEmpty(columnTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            ' Only prefixes 50 and 20 choose a template. For any other prefix query stays Nothing
            ' and the method returns Nothing.
            Select Case valueQueryObject.Substring(0, 2)
                Case "50"
                    query = connection.Provider.Server.Queries.GetParametersWithValuesQueryTranslated50
                Case "20"
                    query = connection.Provider.Server.Queries.GetParametersWithValuesQueryTranslated20
            End Select

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, columnTranslationObject, languageName, _
                                    valueQueryObject.Substring(3), informationSchemaObject)
            End If
        End If

        If (Not String.IsNullOrEmpty(columnTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then

            query = connection.Provider.Server.Queries.GetParametersTranslated
            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, columnTranslationObject, languageName, informationSchemaObject)
            End If
        End If

        If (Not String.IsNullOrEmpty(valueQueryObject)) Then

            Select Case valueQueryObject.Substring(0, 2)
                Case "50"
                    query = connection.Provider.Server.Queries.GetParametersWithValuesQuery50
                Case "20"
                    query = connection.Provider.Server.Queries.GetParametersWithValuesQuery20
            End Select

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                ' {0} schema, {1} name, {2} value-query object, {3} information-schema object.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    schema, name, valueQueryObject.Substring(3), informationSchemaObject)
            End If
        End If

        query = connection.Provider.Server.Queries.GetParameters
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            ' {0} schema, {1} name, {2} information-schema object.
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                 schema, name, informationSchemaObject)
        End If
    End Function

    ' This function gets a list of parameters of something executable.
    Friend Shared Function GetParamList(connection As DbObjectConnection, _
                                        schema As String, name As String) As String
        Dim query As String

        ' {0} schema and {1} name. The Queries set is read without a null check here.
        query = connection.Provider.Server.Queries.GetParamList
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                 schema, name)
        End If
    End Function

    ' This function should return the script that selects the fields
    ' To load information about event handlers. If eventHandlersObject
    ' is empty then Nothing is returned
    Friend Shared Function GetHandlers(connection As DbObjectConnection, _
            schema As String, name As String, _
            objectTranslationObject As String, languageName As String, _
            eventHandlersObject As String) As String
        ' eventHandlersObject uses the "NN text" layout kept by GetQueryForEventHandlers. An empty
        ' value means no handlers are configured.
        If String.IsNullOrEmpty(eventHandlersObject) Then Return Nothing

        If (Not String.IsNullOrEmpty(objectTranslationObject)) And _
            (Not String.IsNullOrEmpty(languageName)) Then
            Dim query As String = Nothing

            ' Versions 50, 30 and 20 each have a template. Any other prefix leaves query Nothing,
            ' so Nothing is returned.
            Select Case eventHandlersObject.Substring(0, 2)
                Case "50"
                    query = connection.Provider.Server.Queries.GetHandlersTranslated50
                Case "30"
                    query = connection.Provider.Server.Queries.GetHandlersTranslated30
                Case "20"
                    query = connection.Provider.Server.Queries.GetHandlersTranslated20
            End Select

            If String.IsNullOrEmpty(query) Then
                Return Nothing
            Else
                ' {0} handler source from index 3, {1} schema, {2} name, {3} translation object,
                ' {4} language.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                    eventHandlersObject.Substring(3), schema, name, _
                                    objectTranslationObject, languageName)
            End If
        End If

        Dim query2 As String = Nothing

        ' Without translation, the same version dispatch picks the untranslated templates, with
        ' {0} handler source, {1} schema and {2} name.
        Select Case eventHandlersObject.Substring(0, 2)
            Case "50"
                query2 = connection.Provider.Server.Queries.GetHandlers50
            Case "30"
                query2 = connection.Provider.Server.Queries.GetHandlers30
            Case "20"
                query2 = connection.Provider.Server.Queries.GetHandlers20
        End Select

        If String.IsNullOrEmpty(query2) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query2, _
                                eventHandlersObject.Substring(3), schema, name)
        End If
    End Function

    ' This function should return the script that selects list
    ' of predefined excel formats from the table
    Friend Shared Function GetObjectFormatList(connection As DbObjectConnection, _
                                               objectFormatsObject As String) As String
        Dim query As String

        ' The single placeholder {0} receives the formats object.
        query = connection.Provider.Server.Queries.GetObjectFormatList
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                 objectFormatsObject)
        End If
    End Function

    ' This function should return the script that returns XML of 
    ' the specific excel format
    Friend Shared Function GetObjectFormat(connection As DbObjectConnection, _
                                            objectFormatsObject As String, _
                                            schema As String, name As String) As String
        Dim query As String

        ' {0} formats object, {1} schema, {2} name.
        query = connection.Provider.Server.Queries.GetObjectFormat
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        Else
            Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                                 objectFormatsObject, schema, name)
        End If
    End Function

    ' This function should return the script that saves the specific 
    ' excel format
    Friend Shared Function SaveObjectFormat(connection As DbObjectConnection, _
                                            setFormatObject As String, _
                                            schema As String, name As String, _
                                            xml As String) As String
        If connection.Provider.Server.Queries Is Nothing Then
            Return Nothing
        End If

        Dim query As String = connection.Provider.Server.Queries.SaveObjectFormat
        If String.IsNullOrEmpty(query) Then
            Return Nothing
        End If

        ' The XML goes through the server's data-type conversion before being placed as {3}, after
        ' {0} target object, {1} schema and {2} name.
        Dim sXml As String = connection.Provider.Server.DataTypes.ExcelValueToSqlValueByType(xml)

        Return String.Format(Globalization.CultureInfo.InvariantCulture, query, _
                             setFormatObject, schema, name, sXml)
    End Function

    ' This function should return the script that gets available field values
    ' for filtering
    Friend Shared Function GetFieldValues(server As DbServer, queryObject As String, fieldName As String, limit As Integer) As String
        ' Takes a server rather than a connection. {0} is the query object, {1} the field name and
        ' {2} the limit, formatted with the invariant culture so the number has no
        ' culture-specific separators.
        Dim sql = server.Queries.GetFieldValues()
        If String.IsNullOrEmpty(sql) Then Return Nothing

        Return String.Format(Globalization.CultureInfo.InvariantCulture, sql, queryObject, fieldName, limit)
    End Function
End Class
