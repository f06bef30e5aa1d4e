' Implements DataLoader operations against a relational database. Queries are built through
' DbConfigQuery and run with DbSqlConnect, and a reader callback passed by AddressOf turns each
' result set into info objects or lists. Several metadata loaders share a recovery pattern: after
' a failed read they inspect DbLastExecuteStatus and its message, then retry with another server
' query set or without translation and language inputs. Translation, value-query and table-format
' queries are stored in ObjectTranslationObject, ColumnTranslationObject, ValueQueryObject and the
' Connection's format query properties, so the Load*Translation and LoadTableFormat*Query methods
' feed later calls. HTTP and text object types are handed to separate loaders that share this
' Connection.
Imports System.IO

Public Class DatabaseLoader
    Inherits DataLoader

    ''' <summary>
    ''' Friend constructor, so only code in the same assembly can create this loader.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Forwards to DbSqlConnect.KeepConnectionOpened in both directions, and the loader keeps no
    ''' copy of its own, so reading it always reflects the DbSqlConnect value.
    ''' </summary>
    Public Overrides Property KeepConnectionOpened() As Boolean
        Get
            Return DbSqlConnect.KeepConnectionOpened
        End Get
        Set(ByVal value As Boolean)
            DbSqlConnect.KeepConnectionOpened = value
        End Set
    End Property

    Public Overrides Function ExecuteNonQuery(ByVal commandText As String, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As Boolean
        Return DbSqlConnect.DbExecuteNonQuery(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, commandText, infoMessageHandler)
    End Function

    Public Overrides Function ExecuteBatchCommands(ByVal batchCommands As IList(Of DbBatchCommand)) As Boolean
        Return DbSqlConnect.DbExecuteBatchCommands(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, batchCommands)
    End Function

    ''' <summary>
    ''' HTTP and text object types go to a freshly created loader that shares this Connection. Every
    ''' other type is read through the database into a two-dimensional array, and dataArray is
    ''' assigned only when the read succeeds; on failure the caller's array is left as it was.
    ''' </summary>
    Public Overrides Function LoadDataToArray(ByVal commandText As String, ByVal objectType As DbObjectType, ByRef dataArray As Object(,)) As Boolean
        If commandText Is Nothing Then Throw New ArgumentNullException("commandText")
        If objectType Is Nothing Then Throw New ArgumentNullException("objectType")

        If objectType.IsHttp Then
            Dim loader As DataLoader = DataLoader.CreateHttpLoader
            loader.Connection = Connection
            Return loader.LoadDataToArray(commandText, objectType, dataArray)
        ElseIf objectType.IsText Then
            Dim loader As DataLoader = DataLoader.CreateTextLoader
            loader.Connection = Connection
            Return loader.LoadDataToArray(commandText, objectType, dataArray)
        Else
            ' The reader callback fills queryResult as an Object, which is then cast to the
            ' Object(,) it is expected to hold.
            Dim queryResult As Object = Nothing
            If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                    Connection.DatabaseConnectionString, commandText, AddressOf DbDataReaders.DbDataReaderToArrayWithRowNumbers, queryResult) Then Return False
            dataArray = CType(queryResult, Object(,))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Routing matches LoadDataToArray. The database branch fills the caller's DataTable directly
    ''' and returns the execution result unchanged.
    ''' </summary>
    Public Overrides Function LoadDataToDataTable(ByVal commandText As String, ByVal objectType As DbObjectType, ByVal dt As DataTable) As Boolean
        If commandText Is Nothing Then Throw New ArgumentNullException("commandText")
        If objectType Is Nothing Then Throw New ArgumentNullException("objectType")
        If dt Is Nothing Then Throw New ArgumentNullException("dt")

        If objectType.IsHttp Then
            Dim loader As DataLoader = DataLoader.CreateHttpLoader
            loader.Connection = Connection
            Return loader.LoadDataToDataTable(commandText, objectType, dt)
        ElseIf objectType.IsText Then
            Dim loader As DataLoader = DataLoader.CreateTextLoader
            loader.Connection = Connection
            Return loader.LoadDataToDataTable(commandText, objectType, dt)
        Else
            Return DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, commandText, AddressOf DbDataReaders.DbDataReaderToDataTable, dt)
        End If
    End Function

    ''' <summary>
    ''' Unlike the other load methods, objectType is only null-checked and never used for HTTP or
    ''' text routing, so every call goes to the database reader.
    ''' </summary>
    Public Overrides Function LoadDataByAction(ByVal commandText As String, ByVal objectType As DbObjectType, _
            ByVal action As Action(Of IDataReader)) As Boolean
        If commandText Is Nothing Then Throw New ArgumentNullException("commandText")
        If objectType Is Nothing Then Throw New ArgumentNullException("objectType")
        If action Is Nothing Then Throw New ArgumentNullException("action")

        Return DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
            Connection.DatabaseConnectionString, commandText, AddressOf DbDataReaders.DbDataReaderByAction, action)
    End Function

    ''' <summary>
    ''' Builds the path from the executing assembly's CodeBase URI, whose LocalPath gives the file
    ''' path, then the Resources subfolder, then baseFileName, which may hold its own subfolder. A
    ''' missing file or any exception while reading yields Nothing. The Uri constructor sits outside
    ''' the Try, so its exceptions propagate.
    ''' </summary>
    Private Shared Function GetResourceFileContent(ByVal baseFileName As String) As String
        Dim executeAssemblyUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Try
            Dim path As String = IO.Path.GetDirectoryName(executeAssemblyUri.LocalPath) & _
                            "\Resources\" & baseFileName
            If IO.File.Exists(path) Then
                Return IO.File.ReadAllText(path)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the Azure variant of the master query list when the connection reports SQL Azure.
    ''' The file is read again on every call, with no caching.
    ''' </summary>
    Private Shared Function GetMasterQueryListContent(ByVal dbConnection As DbObjectConnection) As String
        If dbConnection.IsSqlAzure Then
            Return GetResourceFileContent("SqlServer\master-query-list-azure.sql")
        Else
            Return GetResourceFileContent("SqlServer\master-query-list.sql")
        End If
    End Function

    ''' <summary>
    ''' ObjectTranslationObject is loaded first because the query-list query is built with it and
    ''' with DataLanguage. An empty query means nothing to list, so the method returns True and
    ''' leaves queryList untouched.
    ''' </summary>
    Public Overrides Function LoadQueryLists(Of T As IDbQueryListInfo)(ByVal queryList As ICollection(Of T)) As Boolean
        If Not LoadObjectTranslation() Then Return False
        Dim queryForQueryList As String = DbConfigQuery.GetQueryForQueryList(Connection, ObjectTranslationObject, DataLanguage)
        If String.IsNullOrEmpty(queryForQueryList) Then Return True

        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                    Connection.DatabaseConnectionString, queryForQueryList, _
                    AddressOf Me.ExecuteDataReaderQueryList, queryList) Then
            ' Only SqlError and NoPermission are recoverable here; any other failure status
            ' returns False at once.
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError OrElse _
                    DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then
                ' On NoPermission both translation queries are dropped, so later calls on this
                ' loader also stop building queries that use them.
                If DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then
                    ObjectTranslationObject = Nothing
                    ColumnTranslationObject = Nothing
                End If
                ' Retries without translation and language. A retry that fails with SqlError is
                ' still reported as success, while any other failure status returns False.
                queryForQueryList = DbConfigQuery.GetQueryForQueryList(Connection, Nothing, Nothing)
                If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryForQueryList, _
                            AddressOf Me.ExecuteDataReaderQueryList, queryList) AndAlso _
                        DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then
                    Return False
                End If
            Else
                Return False
            End If
        End If
        ' On SQL Server with the database named master (case-insensitive), and with a non-empty
        ' master resource file, one entry is appended: schema "savetodb", name "query_list",
        ' version "50". LoadObjects and LoadObjectInfo recognise this entry.
        If Connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso _
                String.Equals(Connection.Database, "master", StringComparison.OrdinalIgnoreCase) AndAlso _
                Not String.IsNullOrEmpty(GetMasterQueryListContent(Connection)) Then
            Dim queryListInfoMaaster As IDbQueryListInfo = Factory.CreateQueryListInfo()
            queryListInfoMaaster.ObjectSchema = "savetodb"
            queryListInfoMaaster.ObjectName = "query_list"
            queryListInfoMaaster.Version = "50"
            queryListInfoMaaster.TranslatedName = "query_list"
            queryList.Add(CType(queryListInfoMaaster, T))
        End If
        Return True
    End Function

    Public Overrides Function LoadObjects(Of T As IDbObjectInfo)(ByVal queryList As String, ByVal objectList As ICollection(Of T)) As Boolean
        ' Handles the entry appended by LoadQueryLists. Its objects come from the master resource
        ' query rather than from DbConfigQuery. If the resource is empty or missing, control falls
        ' through to the normal path below.
        If Connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso _
                queryList = "savetodb.query_list" AndAlso _
                String.Equals(Connection.Database, "master", StringComparison.OrdinalIgnoreCase) Then
            Dim queryMasterQueryList As String = GetMasterQueryListContent(Connection)
            If Not String.IsNullOrEmpty(queryMasterQueryList) Then
                If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryMasterQueryList, _
                            AddressOf Me.ExecuteDataReaderObjects, objectList) AndAlso _
                        DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then
                    Return False
                End If
                Return True
            End If
        End If
        ' The translation query goes into a local variable here, not into ObjectTranslationObject.
        ' A failure with SqlError or NoPermission still continues, with objectTranslation left as
        ' DbConfigQuery set it.
        Dim objectTranslation As String = Nothing
        If Not DbConfigQuery.GetQueryForObjectTranslation(Connection, objectTranslation) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.NoPermission Then Return False

        ' Query-list versions must load before GetObjects builds its query, and any failure stops
        ' the method.
        If Not DbConfigQuery.LoadQueryListVersions(Connection, queryList) Then Return False

        Dim queryObjects As String = DbConfigQuery.GetObjects(Connection, _
                queryList, objectTranslation, DataLanguage)
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, queryObjects, _
                AddressOf Me.ExecuteDataReaderObjects, objectList) Then
            ' The fallbacks run in order and the first success returns True. A PostgreSQL message
            ' containing "is_trigger_updatable" retries with the DbServerQueriesPostgreSql8 query
            ' set. A SQL Server message containing "'SCHEMA_NAME'" retries with
            ' DbServerQueriesSqlServer2000. Finally the default query runs without translation and
            ' language.
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError OrElse _
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then
                If Connection.DatabaseProvider.Server.ServerType = DbServerType.PostgreSQL AndAlso _
                        DbLastExecuteStatus.LastMessage.IndexOf("is_trigger_updatable", StringComparison.OrdinalIgnoreCase) > 0 Then
                    Dim objectServerQueries As New DbServerQueriesPostgreSql8()
                    queryObjects = DbConfigQuery.GetObjects(Connection, queryList, _
                            objectTranslation, DataLanguage, objectServerQueries)
                    If DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryObjects, _
                            AddressOf Me.ExecuteDataReaderObjects, objectList) Then Return True
                End If
                If Connection.DatabaseProvider.Server.ServerType = DbServerType.SqlServer AndAlso _
                            DbLastExecuteStatus.LastMessage.IndexOf("'SCHEMA_NAME'", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim objectServerQueries As New DbServerQueriesSqlServer2000()
                    queryObjects = DbConfigQuery.GetObjects(Connection, queryList, _
                            objectTranslation, DataLanguage, objectServerQueries)
                    If DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryObjects, _
                            AddressOf Me.ExecuteDataReaderObjects, objectList) Then Return True
                End If
                queryObjects = DbConfigQuery.GetObjects(Connection, queryList, _
                        Nothing, Nothing)
                If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryObjects, _
                            AddressOf Me.ExecuteDataReaderObjects, objectList) Then
                    ' After the last retry, SqlError counts as success with whatever objectList
                    ' holds, and any other failure status returns False.
                    Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

    Public Overrides Function LoadObjectInfo(ByVal queryList As String, ByVal schema As String, ByVal name As String, _
            ByVal objectInfo As IDbObjectInfo) As Boolean
        ' For the master query_list entry, the GetObjectsWhereUser50 template is formatted with
        ' the master resource query wrapped in parentheses as {0}. {1} and {2} take the schema and
        ' name already stored in objectInfo, not the schema and name arguments.
        If Connection.Provider.Server.ServerType = DbServerType.SqlServer AndAlso _
                queryList = "savetodb.query_list" AndAlso _
                String.Equals(Connection.Database, "master", StringComparison.OrdinalIgnoreCase) Then
            Dim queryObject As String = Connection.Provider.Server.Queries.GetObjectsWhereUser50()
            Dim queryMasterQueryList As String = GetMasterQueryListContent(Connection)
            queryObject = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                    queryObject, "(" & queryMasterQueryList & ")", objectInfo.ObjectSchema, objectInfo.ObjectName)

            If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                        Connection.DatabaseConnectionString, queryObject, _
                        AddressOf Me.ExecuteDataReaderObjectMetaInfo, objectInfo) AndAlso _
                    DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
            Return True
        End If
        ' Normal path: versions are loaded, then a single-object metadata query is built with the
        ' cached object translation and DataLanguage. ExecuteDataReaderObjectMetaInfo reads only
        ' its first row.
        If Not DbConfigQuery.LoadQueryListVersions(Connection, queryList) Then Return False

        Dim queryObjects As String = DbConfigQuery.GetObjectMetaInfo(Connection, _
                queryList, ObjectTranslationObject, _
                DataLanguage, schema, name)
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, queryObjects, _
                AddressOf Me.ExecuteDataReaderObjectMetaInfo, objectInfo) Then
            ' Fallbacks follow the same order as LoadObjects, except there is no SQL Server retry.
            ' The final attempt drops translation and language, and a final SqlError is reported
            ' as success.
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError OrElse _
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then
                If Connection.DatabaseProvider.Server.ServerType = DbServerType.PostgreSQL AndAlso _
                        DbLastExecuteStatus.LastMessage.IndexOf("is_trigger_updatable", StringComparison.OrdinalIgnoreCase) > 0 Then
                    Dim objectServerQueries As New DbServerQueriesPostgreSql8()
                    queryObjects = DbConfigQuery.GetObjects(Connection, queryList, _
                            ObjectTranslationObject, DataLanguage, objectServerQueries)
                    If DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryObjects, _
                            AddressOf Me.ExecuteDataReaderObjectMetaInfo, objectInfo) Then Return True
                End If

                queryObjects = DbConfigQuery.GetObjectMetaInfo(Connection, _
                        queryList, Nothing, _
                        Nothing, schema, name)
                If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                            Connection.DatabaseConnectionString, queryObjects, _
                            AddressOf Me.ExecuteDataReaderObjectMetaInfo, objectInfo) Then
                    Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError
                End If
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The query is written into ObjectTranslationObject through the ByRef parameter; Visual Basic
    ''' copies it back even if that member is a property.
    ''' </summary>
    Public Overrides Function LoadObjectTranslation() As Boolean
        Return GetQueryForObjectTranslation(ObjectTranslationObject)
    End Function

    Public Overrides Function LoadColumnTranslation() As Boolean
        Return GetQueryForColumnTranslation(ColumnTranslationObject)
    End Function

    Public Overrides Function LoadValueQueryObject() As Boolean
        Return GetQueryForParameterValues(ValueQueryObject)
    End Function

    ''' <summary>
    ''' Returns False only when DbConfigQuery fails with a status other than SqlError. An SqlError
    ''' failure is reported as success with query left as DbConfigQuery set it. The five methods
    ''' below follow the same rule.
    ''' </summary>
    Public Overrides Function GetQueryForObjectTranslation(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForObjectTranslation(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    Public Overrides Function GetQueryForColumnTranslation(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForColumnTranslation(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    Public Overrides Function GetQueryForEventHandlers(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForEventHandlers(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    Public Overrides Function GetQueryForParameterValues(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForParameterValues(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    Public Overrides Function GetQueryForObjectFormats(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForObjectFormats(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    Public Overrides Function GetQueryForObjectFormatUpdate(ByRef query As String) As Boolean
        If Not DbConfigQuery.GetQueryForObjectFormatUpdate(Connection, query) AndAlso _
                DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The code argument is ignored. The cached column translation, data language and value query
    ''' are passed to the private overload, which steps down through simpler queries on failure.
    ''' </summary>
    Public Overrides Function LoadFields(Of T As IDbFieldInfo)(ByVal schema As String, ByVal name As String, _
                    ByVal code As String, ByVal objectType As DbObjectType, ByVal fields As ICollection(Of T)) As Boolean
        Return LoadFields(schema, name, objectType, fields, ColumnTranslationObject, DataLanguage, ValueQueryObject)
    End Function

    ''' <summary>
    ''' Tables and views use the field query, which includes the value query. Other object types use
    ''' the procedure-field query. When that comes back empty, the method returns True without
    ''' clearing fields, so the caller's list keeps its old contents.
    ''' </summary>
    Private Overloads Function LoadFields(Of T As IDbFieldInfo)(ByVal schema As String, ByVal name As String, _
                    ByVal objectType As DbObjectType, ByVal fields As ICollection(Of T), _
                    ByVal columnTranslation As String, ByVal language As String, ByVal valueQuery As String) As Boolean

        Dim queryFields As String
        If objectType.IsDbTableOrView Then
            queryFields = DbConfigQuery.GetFields(Connection, _
                    schema, name, columnTranslation, language, valueQuery)
        Else
            queryFields = DbConfigQuery.GetProcedureFields(Connection, _
                    schema, name, columnTranslation, language)
            If String.IsNullOrEmpty(queryFields) Then Return True
        End If
        ' The list is cleared only after a query exists, so every attempt and retry below appends
        ' into an empty collection.
        fields.Clear()

        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                    Connection.DatabaseConnectionString, queryFields, _
                    AddressOf Me.ExecuteDataReaderFields, fields) Then
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError OrElse _
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then

                ' For a SQL Server table or view whose error message contains "sys.columns" or
                ' "OUTER" at a position after the start, one retry uses the
                ' DbServerQueriesSqlServer2000 query set before the generic fallback.
                If objectType.IsDbTableOrView AndAlso _
                        Connection.DatabaseProvider.Server.ServerType = DbServerType.SqlServer AndAlso _
                        (DbLastExecuteStatus.LastMessage.IndexOf("sys.columns", StringComparison.OrdinalIgnoreCase) > 0 OrElse _
                        DbLastExecuteStatus.LastMessage.IndexOf("OUTER", StringComparison.OrdinalIgnoreCase) > 0) Then

                    Dim expectedDescriptions As New DbServerQueriesSqlServer2000()
                    queryFields = DbConfigQuery.GetFields(Connection, _
                            schema, name, columnTranslation, language, valueQuery, expectedDescriptions)
                    If DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                                Connection.DatabaseConnectionString, queryFields, _
                                AddressOf Me.ExecuteDataReaderFields, fields) Then Return True
                End If

                ' Each recursive call removes at least one non-empty input, so recursion ends.
                ' Example: translation "t" with value query "v" fails; the retry uses Nothing,
                ' Nothing, "v". If that fails, only the value query is set, so the Else branch
                ' retries with all three Nothing. If that fails too, both are empty and the method
                ' returns False.
                If Not String.IsNullOrEmpty(columnTranslation) AndAlso _
                            Not String.IsNullOrEmpty(valueQuery) Then
                    Return LoadFields(schema, name, objectType, fields, _
                            Nothing, Nothing, valueQuery)
                ElseIf String.IsNullOrEmpty(columnTranslation) AndAlso _
                            String.IsNullOrEmpty(valueQuery) Then
                    Return False
                Else
                    Return LoadFields(schema, name, objectType, fields, _
                            Nothing, Nothing, Nothing)
                End If
            End If
            Return False
        End If
        Return True
    End Function

    Public Overrides Function LoadParameters(Of T As IDbParameterInfo)(ByVal schema As String, ByVal name As String, _
                    ByVal code As String, ByVal objectType As DbObjectType, ByVal parameters As ICollection(Of T)) As Boolean
        ' For code objects the parameters come from the code text. A name containing a comma,
        ' double quote or single quote is cleared to Nothing before the information-schema object
        ' is built. Other object types go to the schema-and-name overload.
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
        If objectType Is Nothing Then Throw New ArgumentNullException("objectType")

        Dim informationSchemaObject As String
        If objectType.IsDbCode OrElse objectType.IsDbCustomCode Then
            If Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(New Char() {",", """", "'"}) >= 0 Then
                name = Nothing
            End If
            informationSchemaObject = GetInformationSchemaObjectCodeParameters(schema, name, code)
        Else
            Return LoadParameters(schema, name, parameters)
        End If
        ' An empty information-schema object means no parameters can be queried, so the list is
        ' emptied and the call counts as success.
        If String.IsNullOrEmpty(informationSchemaObject) Then
            parameters.Clear()
            Return True
        End If

        Return LoadParameters(schema, name, parameters, _
                ColumnTranslationObject, DataLanguage, ValueQueryObject, informationSchemaObject)
    End Function

    ''' <summary>
    ''' Parameter names are pulled from the code using the server's SqlParameterPattern. The server
    ''' then turns schema, name and those names into the information-schema object that
    ''' LoadParameters queries.
    ''' </summary>
    Friend Function GetInformationSchemaObjectCodeParameters(ByVal schema As String, ByVal name As String, ByVal code As String) As String
        Dim params As New List(Of String)
        DbSqlParser.ExtractParameterNames(code, Connection.Provider.Server.SqlParameterPattern, params)
        Return Connection.Provider.Server.GetInformationSchemaObjectParameters(schema, name, params)
    End Function

    Friend Function GetInformationSchemaObjectHttpParameters(ByVal schema As String, ByVal name As String, ByVal code As String) As String
        Throw New NotImplementedException("HttpParser not implemented")
    End Function

    Friend Function GetInformationSchemaObjectTextParameters(ByVal schema As String, ByVal name As String, ByVal code As String) As String
        Throw New NotImplementedException("TextParser not implemented")
    End Function

    ''' <summary>
    ''' Resolves the information-schema object first. If the object has no parameters or no object
    ''' was produced, the list is cleared and True is returned without running the parameter query.
    ''' </summary>
    Public Overrides Function LoadParameters(Of T As IDbParameterInfo)(ByVal schema As String, ByVal name As String, ByVal parameters As ICollection(Of T)) As Boolean
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")

        Dim informationSchemaObject As String = Nothing
        ' Starts as True so that a provider-defined information-schema object, which returns early
        ' below, is treated as having parameters.
        Dim hasParameters As Boolean = True
        If Not LoadParameterInformationSchemaObject(schema, name, informationSchemaObject, hasParameters) Then
            Return False
        End If
        If Not hasParameters OrElse String.IsNullOrEmpty(informationSchemaObject) Then
            parameters.Clear()
            Return True
        End If

        Return LoadParameters(schema, name, parameters, _
                ColumnTranslationObject, DataLanguage, ValueQueryObject, informationSchemaObject)
    End Function

    ''' <summary>
    ''' The provider's fixed InformationSchemaObjectParameters wins whenever it is non-empty.
    ''' Otherwise a parameter-list query is run when one exists, and its single scalar result is
    ''' handed to the server's ParamListParser. A failed read returns False; an empty query returns
    ''' True with informationSchemaObject still empty.
    ''' </summary>
    Private Function LoadParameterInformationSchemaObject(ByVal schema As String, ByVal name As String, _
                ByRef informationSchemaObject As String, ByRef hasParameters As Boolean) As Boolean
        informationSchemaObject = Connection.Provider.Server.InformationSchemaObjectParameters
        If Not String.IsNullOrEmpty(informationSchemaObject) Then Return True

        Dim queryParamList As String = DbConfigQuery.GetParamList(Connection, schema, name)
        If String.IsNullOrEmpty(queryParamList) Then Return True

        Dim queryResultStatus As Object = Nothing
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, queryParamList, _
                AddressOf DbDataReaders.DbDataReaderToObject, queryResultStatus) Then Return False

        ' A Nothing result is read as an object with no parameters. A parsed result that comes out
        ' empty also sets hasParameters to False.
        If queryResultStatus Is Nothing Then
            hasParameters = False
        Else
            informationSchemaObject = Connection.Provider.Server.ParamListParser(schema, name, queryResultStatus.ToString())
            hasParameters = Not String.IsNullOrEmpty(informationSchemaObject)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the parameter query and steps down on SqlError or NoPermission the same way the private
    ''' LoadFields does. informationSchemaObject is kept in every retry and only translation,
    ''' language and value query are dropped. There is no server-specific retry here.
    ''' </summary>
    Private Overloads Function LoadParameters(Of T As IDbParameterInfo)(ByVal schema As String, ByVal name As String, ByVal parameters As ICollection(Of T), _
                    ByVal columnTranslation As String, ByVal language As String, ByVal valueQuery As String, ByVal informationSchemaObject As String) As Boolean
        Dim queryParameters As String = DbConfigQuery.GetParameters(Connection, _
                schema, name, columnTranslation, language, valueQuery, informationSchemaObject)
        parameters.Clear()

        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                    Connection.DatabaseConnectionString, queryParameters, _
                    AddressOf Me.ExecuteDataReaderParameters, parameters) Then
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.SqlError OrElse _
                        DbLastExecuteStatus.LastStatus = DbExecuteStatus.NoPermission Then
                If Not String.IsNullOrEmpty(columnTranslation) AndAlso _
                            Not String.IsNullOrEmpty(valueQuery) Then
                    Return LoadParameters(schema, name, parameters, _
                            Nothing, Nothing, valueQuery, informationSchemaObject)
                ElseIf String.IsNullOrEmpty(columnTranslation) AndAlso _
                            String.IsNullOrEmpty(valueQuery) Then
                    Return False
                Else
                    Return LoadParameters(schema, name, parameters, _
                            Nothing, Nothing, Nothing, informationSchemaObject)
                End If
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs caller-supplied SQL and hands the rows to ExecuteDataReaderValues, which replaces the
    ''' field's value list.
    ''' </summary>
    Public Overrides Function LoadFieldValues(ByVal [field] As IDbFieldBaseInfo, ByVal commandText As String) As Boolean
        Return DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, commandText, _
                AddressOf Me.ExecuteDataReaderValues, field)
    End Function

    ''' <summary>
    ''' The handler list is cleared first. A failure to get the event-handler condition query
    ''' returns False for any status, unlike GetQueryForEventHandlers, which tolerates SqlError. A
    ''' failed handler read with SqlError or NoPermission still returns True with whatever rows were
    ''' added.
    ''' </summary>
    Public Overrides Function LoadHandlers(Of T As IDbHandlerInfo)(ByVal schema As String, ByVal name As String, ByVal handlers As ICollection(Of T)) As Boolean
        If handlers Is Nothing Then Throw New ArgumentNullException("handlers")

        handlers.Clear()
        Dim queryCondition As String = Nothing
        If Not DbConfigQuery.GetQueryForEventHandlers(Connection, queryCondition) Then Return False

        Dim queryHandlers As String = DbConfigQuery.GetHandlers(Connection, _
                schema, name, ObjectTranslationObject, DataLanguage, queryCondition)

        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, queryHandlers, _
                AddressOf Me.ExecuteDataReaderHandlers, handlers) Then
            If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.SqlError AndAlso _
                    DbLastExecuteStatus.LastStatus <> DbExecuteStatus.NoPermission Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the object list from Connection.DbFormatLoadQuery as it currently stands; this method
    ''' does not fill it. LoadTableFormatLoadQuery is the method that fills it when it is empty.
    ''' </summary>
    Public Overrides Function LoadObjectsWithTableFormats(ByVal objectList As ICollection(Of String)) As Boolean
        Dim query As String = DbConfigQuery.GetObjectFormatList(Connection, Connection.DbFormatLoadQuery)
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, query, _
                AddressOf ExecuteDataReaderQueryObjectList, objectList) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Looks up the format load query only while the connection's copy is empty. The result is
    ''' stored on Connection through ByRef, so later calls reuse it without another lookup.
    ''' </summary>
    Public Overrides Function LoadTableFormatLoadQuery() As Boolean
        If String.IsNullOrEmpty(Connection.DbFormatLoadQuery) Then
            If Not DbConfigQuery.GetQueryForObjectFormats(Connection, Connection.DbFormatLoadQuery) Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Overrides Function LoadTableFormatSaveQuery() As Boolean
        If String.IsNullOrEmpty(Connection.DbFormatSaveQuery) Then
            If Not DbConfigQuery.GetQueryForObjectFormatUpdate(Connection, Connection.DbFormatSaveQuery) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Also fails when the lookup succeeds but still leaves the load query empty. format is ByRef
    ''' and is changed only when the scalar result is not Nothing, so the caller's value survives an
    ''' empty result.
    ''' </summary>
    Public Overrides Function LoadTableFormat(ByVal schema As String, ByVal name As String, ByRef format As String) As Boolean
        If String.IsNullOrEmpty(Connection.DbFormatLoadQuery) Then
            If Not DbConfigQuery.GetQueryForObjectFormats(Connection, Connection.DbFormatLoadQuery) OrElse _
                        String.IsNullOrEmpty(Connection.DbFormatLoadQuery) Then
                Return False
            End If
        End If
        Dim query As String = DbConfigQuery.GetObjectFormat(Connection, Connection.DbFormatLoadQuery, schema, name)
        Dim queryResultStatus As Object = Nothing
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, query, _
                AddressOf DbDataReaders.DbDataReaderToObject, queryResultStatus) Then
            Return False
        End If
        If queryResultStatus IsNot Nothing Then
            format = queryResultStatus.ToString()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the save query lazily, just as LoadTableFormat fills the load query, then runs the
    ''' formatted save statement as a non-query.
    ''' </summary>
    Public Overrides Function SaveTableFormat(ByVal schema As String, ByVal name As String, ByVal format As String) As Boolean
        If String.IsNullOrEmpty(Connection.DbFormatSaveQuery) Then
            If Not DbConfigQuery.GetQueryForObjectFormatUpdate(Connection, Connection.DbFormatSaveQuery) OrElse _
                        String.IsNullOrEmpty(Connection.DbFormatSaveQuery) Then
                Return False
            End If
        End If
        If String.IsNullOrEmpty(Connection.DbFormatSaveQuery) Then
            Return False
        End If
        Dim query As String = DbConfigQuery.SaveObjectFormat(Connection, Connection.DbFormatSaveQuery, _
                schema, name, format)
        If Not DbSqlConnect.DbExecuteNonQuery(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, query) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The database name comes from DbConfigQuery. It is passed with the connection's Encrypt and
    ''' Trust flags, the force flag and the timeout, and the status from DbSqlConnect is returned
    ''' unchanged.
    ''' </summary>
    Public Overrides Function TestConnection(ByVal force As Boolean, ByVal connectionTimeout As Integer) As DbExecuteStatus
        Dim databaseName As String = DbConfigQuery.GetDatabaseName(Connection)
        Return DbSqlConnect.TestConnection(Connection.DatabaseProvider, Connection.DatabaseConnectionString, _
            Connection.Encrypt, Connection.Trust, force, connectionTimeout, databaseName)
    End Function

    Public Overrides Function LoadDatabases(ByVal databaseList As ICollection(Of String)) As Boolean
        Dim query As String = DbConfigQuery.GetDatabases(Connection)
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, query, _
                AddressOf DbDataReaders.DbDataReaderToStringList, databaseList) Then
            ' When the failure message mentions "sys.databases" after its first character, the
            ' list is reloaded with the DbServerQueriesSqlServer2000 database query and that
            ' result is returned.
            If DbLastExecuteStatus.LastMessage.IndexOf("sys.databases", StringComparison.OrdinalIgnoreCase) > 0 Then
                query = DbConfigQuery.GetDatabases(New DbServerQueriesSqlServer2000())
                Return DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                        Connection.DatabaseConnectionString, query, _
                        AddressOf DbDataReaders.DbDataReaderToStringList, databaseList)
            End If
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The list is cleared before anything else, so an empty query yields an empty list and True.
    ''' </summary>
    Public Overrides Function LoadSchemas(ByVal schemaList As ICollection(Of String)) As Boolean
        If schemaList Is Nothing Then Throw New ArgumentNullException("schemaList")
        Dim query As String = DbConfigQuery.GetSchemasCanCreateTable(Connection)
        schemaList.Clear()
        If String.IsNullOrEmpty(query) Then
            Return True
        End If
        If Not DbSqlConnect.DbExecuteReader(Connection.DatabaseProvider, _
                Connection.DatabaseConnectionString, query, _
                AddressOf DbDataReaders.DbDataReaderToStringList, schemaList) Then
            ' When the query fails on a message mentioning HAS_PERMS_BY_NAME, a single "dbo" entry
            ' is returned as the only schema and the call counts as success.
            If DbLastExecuteStatus.LastMessage.IndexOf("HAS_PERMS_BY_NAME", StringComparison.OrdinalIgnoreCase) > 0 Then
                schemaList.Add("dbo")
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any exception from GetValue, such as an ordinal beyond the row's columns, yields Nothing, so
    ''' a query with fewer columns still loads. DBNull and Nothing also give Nothing. Other values
    ''' are converted to text and trimmed of leading and trailing spaces.
    ''' </summary>
    Private Shared Function GetConfigString(ByVal reader As IDataReader, ByVal ordinal As Integer) As String
        Dim valueAsObject As Object
        Try
            valueAsObject = reader.GetValue(ordinal)
        Catch ex As Exception
            Return Nothing
        End Try
        If DBNull.Value.Equals(valueAsObject) OrElse valueAsObject Is Nothing Then Return Nothing
        Return Trim(valueAsObject.ToString())
    End Function

    ''' <summary>
    ''' Keeps the text exactly as stored, without trimming and without the exception guard. It is
    ''' used for field names, so " Amount " keeps its spaces and is told apart from "Amount" during
    ''' deduplication.
    ''' </summary>
    Private Shared Function GetConfigStringAsIs(ByVal reader As IDataReader, ByVal ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return reader.GetValue(ordinal).ToString()
    End Function

    ''' <summary>
    ''' The context is cast to a non-generic IList. Columns 0 to 3 map to schema, name, version and
    ''' translated name, and every row is added with no deduplication.
    ''' </summary>
    Private Sub ExecuteDataReaderQueryList(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim queryListList As IList = CType(context, IList)
        While reader.Read()
            Dim queryList As IDbQueryListInfo = Factory.CreateQueryListInfo()
            queryList.ObjectSchema = DatabaseLoader.GetConfigString(reader, 0)
            queryList.ObjectName = DatabaseLoader.GetConfigString(reader, 1)
            queryList.Version = DatabaseLoader.GetConfigString(reader, 2)
            queryList.TranslatedName = DatabaseLoader.GetConfigString(reader, 3)
            queryListList.Add(queryList)
        End While
    End Sub

    ''' <summary>
    ''' Columns 0 to 10 are read as schema, name, type, code, insert, update, delete, edit type and
    ''' three translations. The edit type is normalised below, then the DbCustomCode branch decides
    ''' whether the object's own identity columns are copied into info.
    ''' </summary>
    Private Sub ReadObjectMetaInfo(ByVal reader As IDataReader, ByVal info As IDbObjectInfo)
        Dim objectCode As String = DatabaseLoader.GetConfigString(reader, 3)
        Dim insertProcedure As String = DatabaseLoader.GetConfigString(reader, 4)
        Dim updateProcedure As String = DatabaseLoader.GetConfigString(reader, 5)
        Dim deleteProcedure As String = DatabaseLoader.GetConfigString(reader, 6)
        Dim editProcedureType As String = DatabaseLoader.GetConfigString(reader, 7)
        ' A view without an insert procedure becomes table-editable when a query object can be
        ' parsed from its code. Then all three procedures become that object and the type becomes
        ' TABLE. The code is cleared whenever it was non-empty, even if parsing found nothing.
        If String.IsNullOrEmpty(insertProcedure) AndAlso _
                (String.Equals(editProcedureType, "UPDATABLE VIEW", StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(editProcedureType, "TRIGGERED VIEW", StringComparison.OrdinalIgnoreCase)) Then
            If Not String.IsNullOrEmpty(objectCode) Then
                Dim queryObject As String = DbSqlParser.GetQueryObjectFromCommandText(objectCode)
                If Not String.IsNullOrEmpty(queryObject) Then
                    insertProcedure = queryObject
                    updateProcedure = queryObject
                    deleteProcedure = queryObject
                    editProcedureType = "TABLE"
                End If
                objectCode = Nothing
            End If
        ElseIf String.IsNullOrEmpty(insertProcedure) Then
            editProcedureType = Nothing
        Else
            ' The comparison ignores case. Example: insert, update and delete of "dbo.t", "DBO.T"
            ' and "dbo.t" give TABLE; making delete "dbo.usp_del" gives PROCEDURE.
            If String.Equals(insertProcedure, updateProcedure, StringComparison.OrdinalIgnoreCase) AndAlso _
                    String.Equals(insertProcedure, deleteProcedure, StringComparison.OrdinalIgnoreCase) Then
                editProcedureType = "TABLE"
            Else
                editProcedureType = "PROCEDURE"
            End If
        End If

        Dim typeName As String = DatabaseLoader.GetConfigString(reader, 2)
        ' A DbCustomCode object keeps its own type, code, schema and name. Only the procedures and
        ' edit type are taken from the row, and a table or view row with no procedures becomes a
        ' TABLE edit on the object built from columns 0 and 1.
        If info.ObjectType.IsDbCustomCode Then
            If String.IsNullOrEmpty(insertProcedure) Then
                ' insertProcedure is query object for DbCustomCode typed objects.
                If DbObjectTypeHelper.IsDbTable(typeName) Then
                    insertProcedure = Connection.Provider.Server.GetQueryObject(DatabaseLoader.GetConfigString(reader, 0), _
                            DatabaseLoader.GetConfigString(reader, 1))
                    updateProcedure = insertProcedure
                    deleteProcedure = insertProcedure
                    editProcedureType = "TABLE"
                ElseIf String.Equals(editProcedureType, "UPDATABLE VIEW", StringComparison.OrdinalIgnoreCase) OrElse _
                            String.Equals(editProcedureType, "TRIGGERED VIEW", StringComparison.OrdinalIgnoreCase) Then
                    insertProcedure = Connection.Provider.Server.GetQueryObject(DatabaseLoader.GetConfigString(reader, 0), _
                            DatabaseLoader.GetConfigString(reader, 1))
                    updateProcedure = insertProcedure
                    deleteProcedure = insertProcedure
                    editProcedureType = "TABLE"
                End If
            End If
        Else
            ' Other objects take their type name, code, schema and name from the row. The code has
            ' already been cleared when a view was turned into a TABLE edit above.
            info.ObjectType.TypeName = typeName
            info.ObjectCode = objectCode
            info.ObjectSchema = DatabaseLoader.GetConfigString(reader, 0)
            info.ObjectName = DatabaseLoader.GetConfigString(reader, 1)
        End If
        info.InsertProcedure = insertProcedure
        info.UpdateProcedure = updateProcedure
        info.DeleteProcedure = deleteProcedure
        info.EditProcedureType = editProcedureType

        info.TranslatedName = DatabaseLoader.GetConfigString(reader, 8)
        info.TranslatedDescription = DatabaseLoader.GetConfigString(reader, 9)
        info.TranslatedComment = DatabaseLoader.GetConfigString(reader, 10)
    End Sub

    ''' <summary>
    ''' Rows are deduplicated by "schema.name", or by name alone when the server has no schemas. The
    ''' comparison is case-sensitive and the first row wins, so "dbo.A" twice gives one entry while
    ''' "dbo.A" and "DBO.A" give two. The set is new on each call, so retries do not see earlier
    ''' rows.
    ''' </summary>
    Private Sub ExecuteDataReaderObjects(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim objectInfoList As IList = CType(context, IList)
        Dim objectNameSet As New HashSet(Of String)(StringComparer.Ordinal)
        Dim hasSchemaSupport As Boolean = Connection.Provider.Server.IsSchemaSupported
        While reader.Read()
            Dim info As IDbObjectInfo = Factory.CreateObjectInfo()
            ReadObjectMetaInfo(reader, info)
            Dim objectName As String
            If hasSchemaSupport Then
                objectName = info.ObjectSchema & "." & info.ObjectName
            Else
                objectName = info.ObjectName
            End If
            If Not objectNameSet.Contains(objectName) Then
                objectNameSet.Add(objectName)
                objectInfoList.Add(info)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Only the first row is read. With no rows, info is left exactly as passed in.
    ''' </summary>
    Private Sub ExecuteDataReaderObjectMetaInfo(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim info As IDbObjectInfo = CType(context, IDbObjectInfo)
        If reader.Read() Then
            ReadObjectMetaInfo(reader, info)
        End If
    End Sub

    ''' <summary>
    ''' Columns 2 to 18 are read, and 0 and 1 are ignored. The name is taken untrimmed. Columns 15
    ''' to 18 hold the value query's schema, name, type and code. Duplicate names within one result
    ''' keep their first row, with a case-sensitive comparison.
    ''' </summary>
    Private Sub ExecuteDataReaderFields(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim fieldList As IList = CType(context, IList)
        Dim fieldNameSet As New HashSet(Of String)(StringComparer.Ordinal)
        While reader.Read()
            Dim fieldInfo As IDbFieldInfo = Factory.CreateFieldInfo()
            fieldInfo.Name = DatabaseLoader.GetConfigStringAsIs(reader, 2)
            fieldInfo.OrdinalPosition = DatabaseLoader.GetConfigString(reader, 3)
            fieldInfo.ColumnDefault = DatabaseLoader.GetConfigString(reader, 4)
            fieldInfo.IsNullable = DatabaseLoader.GetConfigString(reader, 5)
            fieldInfo.IsIdentity = DatabaseLoader.GetConfigString(reader, 6)
            fieldInfo.IsComputed = DatabaseLoader.GetConfigString(reader, 7)
            fieldInfo.DataType = DatabaseLoader.GetConfigString(reader, 8)
            fieldInfo.MaxLength = DatabaseLoader.GetConfigString(reader, 9)
            fieldInfo.Precision = DatabaseLoader.GetConfigString(reader, 10)
            fieldInfo.Scale = DatabaseLoader.GetConfigString(reader, 11)
            fieldInfo.IsPrimaryKey = DatabaseLoader.GetConfigString(reader, 12)
            fieldInfo.TranslatedName = DatabaseLoader.GetConfigString(reader, 13)
            fieldInfo.TranslatedDescription = DatabaseLoader.GetConfigString(reader, 14)
            With fieldInfo
                .ValueQueryType.TypeName = DatabaseLoader.GetConfigString(reader, 17)
                .ValueQueryCode = DatabaseLoader.GetConfigString(reader, 18)
                .ValueQuerySchema = DatabaseLoader.GetConfigString(reader, 15)
                .ValueQueryName = DatabaseLoader.GetConfigString(reader, 16)
            End With
            If Not fieldNameSet.Contains(fieldInfo.Name) Then
                fieldNameSet.Add(fieldInfo.Name)
                fieldList.Add(fieldInfo)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same layout as fields but shifted: columns 2 to 14, with the value query in 11 to 14. Unlike
    ''' field names, parameter names are trimmed before the case-sensitive duplicate check.
    ''' </summary>
    Private Sub ExecuteDataReaderParameters(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim parameterList As IList = CType(context, IList)
        Dim parameterNameSet As New HashSet(Of String)(StringComparer.Ordinal)
        While reader.Read()
            Dim parameterInfo As IDbParameterInfo = Factory.CreateParameterInfo()
            parameterInfo.OrdinalPosition = DatabaseLoader.GetConfigString(reader, 2)
            parameterInfo.ParameterMode = DatabaseLoader.GetConfigString(reader, 3)
            parameterInfo.Name = DatabaseLoader.GetConfigString(reader, 4)
            parameterInfo.DataType = DatabaseLoader.GetConfigString(reader, 5)
            parameterInfo.MaxLength = DatabaseLoader.GetConfigString(reader, 6)
            parameterInfo.Precision = DatabaseLoader.GetConfigString(reader, 7)
            parameterInfo.Scale = DatabaseLoader.GetConfigString(reader, 8)
            parameterInfo.TranslatedName = DatabaseLoader.GetConfigString(reader, 9)
            parameterInfo.TranslatedDescription = DatabaseLoader.GetConfigString(reader, 10)
            With parameterInfo
                .ValueQueryType.TypeName = DatabaseLoader.GetConfigString(reader, 13)
                .ValueQueryCode = DatabaseLoader.GetConfigString(reader, 14)
                .ValueQuerySchema = DatabaseLoader.GetConfigString(reader, 11)
                .ValueQueryName = DatabaseLoader.GetConfigString(reader, 12)
            End With
            If Not parameterNameSet.Contains(parameterInfo.Name) Then
                parameterNameSet.Add(parameterInfo.Name)
                parameterList.Add(parameterInfo)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Column 0 is the value. A second column, when present, is its display label. The collected
    ''' pairs replace the holder's values through SetValues.
    ''' </summary>
    Private Shared Sub ExecuteDataReaderValues(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim valueHolder As IDbFieldBaseInfo = CType(context, IDbFieldBaseInfo)
        valueHolder.HasValueNames = reader.FieldCount > 1

        Dim valuesList As New List(Of KeyValuePair(Of String, Object))
        Dim hasEmptyValue As Boolean = False
        Dim dataValue As Object = Nothing
        Dim ribbonValue As String = Nothing
        Dim hasIntegerWithDescriptionList As Boolean = False
        Dim intValue As Long
        ' Only integer-typed holders try to split "number - text" strings into a number and a
        ' label.
        If valueHolder.DataTypeProperties.ExcelType = DbExcelType.IntegerType Then
            hasIntegerWithDescriptionList = True
        End If
        While reader.Read()
            If reader.IsDBNull(0) Then
                dataValue = Nothing
            Else
                dataValue = reader.GetValue(0)
                If TypeOf dataValue Is TimeSpan Then
                    ' A TimeSpan becomes a Date on the first day of year 1 plus the span, so 08:30
                    ' becomes 0001-01-01 08:30.
                    dataValue = (New Date()).Add(CType(dataValue, TimeSpan))
                End If
            End If
            ribbonValue = Nothing
            ' A non-null label column wins. When it is null or absent, the label is derived from
            ' the value itself.
            If valueHolder.HasValueNames AndAlso Not reader.IsDBNull(1) Then
                ribbonValue = DbSqlHelper.ExcelValueToRibbonValue(reader.GetValue(1))
            ElseIf Not dataValue Is Nothing Then
                If hasIntegerWithDescriptionList AndAlso TypeOf dataValue Is String Then
                    Dim strDataValue As String = CStr(dataValue)
                    Dim dashPosition As Integer = strDataValue.IndexOf(" - ", StringComparison.Ordinal)
                    ' The dash must follow at least one character. Example: "12 - Twelve" has " -
                    ' " at index 2 and the prefix "12" parses, so the label is "12 - Twelve" and
                    ' the stored value is 12 as a Long.
                    If dashPosition > 0 AndAlso DbSqlHelper.TryParseInteger(strDataValue.Substring(0, dashPosition), intValue) Then
                        ribbonValue = strDataValue
                        dataValue = intValue
                    End If
                End If
                If ribbonValue Is Nothing Then
                    ribbonValue = DbSqlHelper.ExcelValueToRibbonValue(dataValue)
                End If
            End If
            ' A row with no value and an empty label is not added directly. Instead it marks that
            ' one blank entry is needed. A row with a value but a null label is dropped.
            If dataValue Is Nothing AndAlso String.IsNullOrEmpty(ribbonValue) Then
                hasEmptyValue = True
            ElseIf Not ribbonValue Is Nothing Then
                valuesList.Add(New KeyValuePair(Of String, Object)(ribbonValue, dataValue))
            End If
        End While
        ' However many empty rows were seen, exactly one blank pair is placed first in the list.
        If hasEmptyValue Then
            valuesList.Insert(0, New KeyValuePair(Of String, Object)(String.Empty, Nothing))
        End If
        valueHolder.SetValues(valuesList)
    End Sub

    ''' <summary>
    ''' Columns 0 to 13 are read, with handler schema and name in 4 and 5 and handler type and code
    ''' in 6 and 7. Rows are deduplicated by a composite key of object, column, event and handler,
    ''' compared case-sensitively.
    ''' </summary>
    Private Sub ExecuteDataReaderHandlers(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim handlerList As IList = CType(context, IList)
        Dim handlerNameSet As New HashSet(Of String)(StringComparer.Ordinal)
        While reader.Read()
            Dim handler As IDbHandlerInfo = Factory.CreateHandlerInfo()
            handler.ObjectSchema = DatabaseLoader.GetConfigString(reader, 0)
            handler.ObjectName = DatabaseLoader.GetConfigString(reader, 1)
            handler.ColumnName = DatabaseLoader.GetConfigString(reader, 2)
            handler.EventName = DatabaseLoader.GetConfigString(reader, 3)
            With handler
                .HandlerType.TypeName = DatabaseLoader.GetConfigString(reader, 6)
                .HandlerCode = DatabaseLoader.GetConfigString(reader, 7)
                .HandlerSchema = DatabaseLoader.GetConfigString(reader, 4)
                .HandlerName = DatabaseLoader.GetConfigString(reader, 5)
                .TargetSheet = DatabaseLoader.GetConfigString(reader, 8)
                .TranslatedHandlerName = DatabaseLoader.GetConfigString(reader, 9)
                .TranslatedHandlerDescription = DatabaseLoader.GetConfigString(reader, 10)
                .TranslatedHandlerComment = DatabaseLoader.GetConfigString(reader, 11)
                .MenuOrder = DatabaseLoader.GetConfigString(reader, 12)
                .EditParameters = DatabaseLoader.GetConfigString(reader, 13)
            End With

            Dim handlerUniqueId As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, _
                        "{0}.{1}-{2}.{3}-{4}.{5}", _
                        handler.ObjectSchema, handler.ObjectName, handler.ColumnName, handler.EventName, _
                        handler.HandlerSchema, handler.HandlerName)
            ' Menu separators bypass the duplicate check, so two separators with the same key are
            ' both kept, while any other repeated key keeps only its first row.
            If Not handlerNameSet.Contains(handlerUniqueId) OrElse handler.HandlerType.IsMenuSeparator Then
                handlerNameSet.Add(handlerUniqueId)
                handlerList.Add(handler)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Produces "schema.name" strings from columns 0 and 1. A null schema gives a leading dot, so
    ''' name "T" without schema becomes ".T". Both parts are trimmed.
    ''' </summary>
    Private Shared Sub ExecuteDataReaderQueryObjectList(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim objectNameList As IList(Of String) = CType(context, IList(Of String))
        While reader.Read()
            If reader.IsDBNull(0) Then
                objectNameList.Add("." & GetConfigString(reader, 1))
            Else
                objectNameList.Add(GetConfigString(reader, 0) & "." & GetConfigString(reader, 1))
            End If
        End While
    End Sub

End Class
