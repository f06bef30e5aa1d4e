''' <summary>
''' Base of the loaders that read data and configuration metadata for a connection. A loader keeps
''' the connection, the factory that creates the info objects, the data language and the
''' translation and value queries that earlier loads found.
''' </summary>
Public MustInherit Class DataLoader

    Public Property Connection As DbObjectConnection
    Public Property Factory As IDbObjectFactory
    Public Property DataLanguage As String
    Public Property ObjectTranslationObject As String
    Public Property ColumnTranslationObject As String
    Public Property ValueQueryObject As String

    ''' <summary>
    ''' A loader for the connection. Factory defaults to DbObjectFactoryDefault.
    ''' </summary>
    Public Shared Function GetDataLoader(ByVal connection As DbObjectConnection, ByVal factory As IDbObjectFactory, ByVal dataLanguage As String) As DataLoader
        ' A missing connection fails here, before any loader is built; a Nothing factory, data
        ' language or Provider is accepted.
        If connection Is Nothing Then Throw New ArgumentNullException("connection")
        Dim loader As DataLoader
        ' A connection without a Provider, or with a class type other than Web or Text, gets a
        ' DatabaseLoader. Web and Text connections reach factory methods that throw
        ' NotSupportedException, so for them GetDataLoader never returns a loader and the caller
        ' sees the exception.
        If connection.Provider IsNot Nothing AndAlso connection.Provider.ProviderClassType = DbProviderClassType.Web Then
            loader = CreateHttpLoader()
        ElseIf connection.Provider IsNot Nothing AndAlso connection.Provider.ProviderClassType = DbProviderClassType.Text Then
            loader = CreateTextLoader()
        Else
            loader = New DatabaseLoader()
        End If
        ' The three properties are set only after the branch has chosen and built the loader, so
        ' no loader constructor can read them.
        loader.Connection = connection
        ' If returns factory when it is not Nothing and the default object factory otherwise, so
        ' Factory is set on each loader that is returned.
        loader.Factory = If(factory, DbObjectFactoryDefault.GetObjectFactory)
        ' The language is stored as given, including Nothing or an empty string.
        loader.DataLanguage = dataLanguage
        Return loader
    End Function

    ''' <summary>
    ''' Web data sources are read by gwebcmd, not by this program.
    ''' </summary>
    Public Shared Function CreateHttpLoader() As DataLoader
        ' The function always throws, so its declared DataLoader result is never produced; callers
        ' must handle the exception rather than test for Nothing.
        Throw New NotSupportedException("HTTP data sources are not supported")
    End Function

    ''' <summary>
    ''' Text data sources are read by gwebcmd, not by this program.
    ''' </summary>
    Public Shared Function CreateTextLoader() As DataLoader
        Throw New NotSupportedException("Text data sources are not supported")
    End Function

    ''' <summary>
    ''' Every function below except TestConnection returns a Boolean success flag. The loaded data
    ''' comes back through a ByRef argument, a collection or DataTable that the caller passes in, or
    ''' the action callback.
    ''' </summary>
    Public MustOverride Property KeepConnectionOpened() As Boolean
    Public MustOverride Function ExecuteNonQuery(ByVal commandText As String, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As Boolean
    Public MustOverride Function ExecuteBatchCommands(ByVal batchCommands As IList(Of DbBatchCommand)) As Boolean
    Public MustOverride Function LoadDataToArray(ByVal commandText As String, ByVal objectType As DbObjectType, ByRef dataArray As Object(,)) As Boolean
    Public MustOverride Function LoadDataToDataTable(ByVal commandText As String, ByVal objectType As DbObjectType, ByVal dt As DataTable) As Boolean
    Public MustOverride Function LoadDataByAction(ByVal commandText As String, ByVal objectType As DbObjectType, ByVal action As Action(Of IDataReader)) As Boolean
    Public MustOverride Function LoadQueryLists(Of T As IDbQueryListInfo)(ByVal queryList As ICollection(Of T)) As Boolean
    Public MustOverride Function LoadObjects(Of T As IDbObjectInfo)(ByVal queryList As String, ByVal objectList As ICollection(Of T)) As Boolean
    Public MustOverride Function LoadObjectInfo(ByVal queryList As String, ByVal schema As String, ByVal name As String, ByVal objectInfo As IDbObjectInfo) As Boolean
    Public MustOverride Function LoadObjectTranslation() As Boolean
    Public MustOverride Function LoadColumnTranslation() As Boolean
    Public MustOverride Function LoadValueQueryObject() As Boolean
    ''' <summary>
    ''' Each GetQueryFor function hands its text back through the ByRef query argument, next to the
    ''' Boolean result.
    ''' </summary>
    Public MustOverride Function GetQueryForObjectTranslation(ByRef query As String) As Boolean
    Public MustOverride Function GetQueryForColumnTranslation(ByRef query As String) As Boolean
    Public MustOverride Function GetQueryForEventHandlers(ByRef query As String) As Boolean
    Public MustOverride Function GetQueryForParameterValues(ByRef query As String) As Boolean
    Public MustOverride Function GetQueryForObjectFormats(ByRef query As String) As Boolean
    Public MustOverride Function GetQueryForObjectFormatUpdate(ByRef query As String) As Boolean
    Public MustOverride Function LoadFields(Of T As IDbFieldInfo)(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal objectType As DbObjectType, ByVal fields As ICollection(Of T)) As Boolean
    ''' <summary>
    ''' LoadParameters has two overloads: this one also takes code and object type, and the next one
    ''' takes only schema and name. MustOverride Overloads makes each subclass implement both.
    ''' </summary>
    Public MustOverride Overloads Function LoadParameters(Of T As IDbParameterInfo)(ByVal schema As String, ByVal name As String, ByVal code As String, ByVal objectType As DbObjectType, ByVal parameters As ICollection(Of T)) As Boolean
    Public MustOverride Overloads Function LoadParameters(Of T As IDbParameterInfo)(ByVal schema As String, ByVal name As String, ByVal parameters As ICollection(Of T)) As Boolean
    Public MustOverride Function LoadFieldValues(ByVal [field] As IDbFieldBaseInfo, ByVal commandText As String) As Boolean
    Public MustOverride Function LoadHandlers(Of T As IDbHandlerInfo)(ByVal schema As String, ByVal name As String, ByVal handlers As ICollection(Of T)) As Boolean
    Public MustOverride Function LoadObjectsWithTableFormats(ByVal objectList As ICollection(Of String)) As Boolean
    Public MustOverride Function LoadTableFormatLoadQuery() As Boolean
    Public MustOverride Function LoadTableFormatSaveQuery() As Boolean
    ''' <summary>
    ''' LoadTableFormat returns the stored format through ByRef format, and SaveTableFormat writes
    ''' one for the same schema and name.
    ''' </summary>
    Public MustOverride Function LoadTableFormat(ByVal schema As String, ByVal name As String, ByRef format As String) As Boolean
    Public MustOverride Function SaveTableFormat(ByVal schema As String, ByVal name As String, ByVal format As String) As Boolean
    ''' <summary>
    ''' Unlike the other functions, this one returns a DbExecuteStatus, so it can report more
    ''' outcomes than success or failure.
    ''' </summary>
    Public MustOverride Function TestConnection(ByVal force As Boolean, ByVal connectionTimeout As Integer) As DbExecuteStatus
    Public MustOverride Function LoadDatabases(ByVal databaseList As ICollection(Of String)) As Boolean
    Public MustOverride Function LoadSchemas(ByVal schemaList As ICollection(Of String)) As Boolean

End Class
