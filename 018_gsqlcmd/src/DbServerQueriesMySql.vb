''' <summary>
''' Supplies the MySQL text for each query of the IDbServerQueries contract. Every member but two
''' returns the My.Resources.ServerQueries string named after the method with a MySql prefix, such
''' as MySqlGetFields for GetFields. GetHandlers20 and GetHandlersTranslated20 return Nothing
''' instead. The class keeps no state, so its members can be called in any order and any number of
''' times. Which variant is used (plain or Translated; 20, 30 or 50) depends only on which member
''' the caller invokes.
''' </summary>
Friend Class DbServerQueriesMySql
	Inherits System.Object
	Implements IDbServerQueries

    ''' <summary>
    ''' Returns the resource text as is, so changing a MySQL query means changing the resource.
    ''' Nothing is cached in this class, and each call reads the resource again.
    ''' </summary>
    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.MySqlGetFields
    End Function

    ''' <summary>
    ''' Plain and Translated members read separate resources, so editing one query text leaves its
    ''' Translated partner unchanged.
    ''' </summary>
    Public Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.MySqlGetFieldsTranslated
    End Function

    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.MySqlGetProcedureFieldsTranslated
    End Function

    ''' <summary>
    ''' The default object query has no 20 or 50 suffix, unlike the user object members that follow.
    ''' </summary>
    Public Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.MySqlGetObjectsDefault
    End Function

    Public Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.MySqlGetObjectsDefaultTranslated
    End Function

    ''' <summary>
    ''' The 20 and 50 variants are distinct resources. This class never chooses between them; the
    ''' caller does by choosing the member.
    ''' </summary>
    Public Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
        Return My.Resources.ServerQueries.MySqlGetObjectsUser20
    End Function

    Public Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
        Return My.Resources.ServerQueries.MySqlGetObjectsUserTranslated20
    End Function

    Public Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.MySqlGetObjectsUser50
    End Function

    Public Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.MySqlGetObjectsUserTranslated50
    End Function

    ''' <summary>
    ''' The Where members read their own resources and are not built from the matching GetObjects
    ''' text.
    ''' </summary>
    Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereDefault
    End Function

    Public Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereDefaultTranslated
    End Function

    Public Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereUser20
    End Function

    Public Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereUserTranslated20
    End Function

    Public Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereUser50
    End Function

    Public Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
        Return My.Resources.ServerQueries.MySqlGetObjectsWhereUserTranslated50
    End Function

    ''' <summary>
    ''' From here through GetParametersTranslated, each query is a single resource with no 20 or 50
    ''' variant.
    ''' </summary>
    Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.MySqlGetQueryForQueryList
    End Function

    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.MySqlGetQueryForQueryListTranslated
    End Function

    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
        Return My.Resources.ServerQueries.MySqlGetQueryForEventHandlers
    End Function

    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.MySqlGetQueryForParameterValues
    End Function

    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
        Return My.Resources.ServerQueries.MySqlGetQueryForColumnTranslation
    End Function

    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.MySqlGetQueryForObjectTranslation
    End Function

    Public Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return My.Resources.ServerQueries.MySqlGetSchemasCanCreateTable
    End Function

    Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.MySqlGetObjectFormatList
    End Function

    Public Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.ServerQueries.MySqlGetDatabases
    End Function

    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.MySqlGetFieldValues
    End Function

    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.ServerQueries.MySqlGetDatabaseName
    End Function

    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
        Return My.Resources.ServerQueries.MySqlGetObjectFormat
    End Function

    ''' <summary>
    ''' Despite the Save prefix, this member only returns query text and runs nothing itself.
    ''' </summary>
    Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
        Return My.Resources.ServerQueries.MySqlSaveObjectFormat
    End Function

    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.MySqlGetQueryForObjectFormats
    End Function

    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
        Return My.Resources.ServerQueries.MySqlGetQueryForObjectFormatUpdate
    End Function

    Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
        Return My.Resources.ServerQueries.MySqlGetParameters
    End Function

    Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
        Return My.Resources.ServerQueries.MySqlGetParametersTranslated
    End Function

    ''' <summary>
    ''' The fields-with-values and parameters-with-values queries each come in four forms: 20 and
    ''' 50, each plain and Translated.
    ''' </summary>
    Public Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
        Return My.Resources.ServerQueries.MySqlGetFieldsWithValuesQuery20
    End Function

    Public Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.MySqlGetFieldsWithValuesQueryTranslated20
    End Function

    Public Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.MySqlGetFieldsWithValuesQuery50
    End Function

    Public Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.MySqlGetFieldsWithValuesQueryTranslated50
    End Function

    Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
        Return My.Resources.ServerQueries.MySqlGetParametersWithValuesQuery20
    End Function

    Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.MySqlGetParametersWithValuesQueryTranslated20
    End Function

    Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
        Return My.Resources.ServerQueries.MySqlGetParametersWithValuesQuery50
    End Function

    Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.MySqlGetParametersWithValuesQueryTranslated50
    End Function

    ''' <summary>
    ''' Reads no resource and returns Nothing, unlike the 30 and 50 handler members, so a caller of
    ''' the interface receives Nothing for this case.
    ''' </summary>
    Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
        Return Nothing
    End Function

    ''' <summary>
    ''' The 30 and 50 handler members each read their own resource.
    ''' </summary>
    Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
        Return My.Resources.ServerQueries.MySqlGetHandlers30
    End Function

    Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
        Return My.Resources.ServerQueries.MySqlGetHandlers50
    End Function

    ''' <summary>
    ''' Returns Nothing, matching GetHandlers20, while the Translated 30 and 50 members read
    ''' resources.
    ''' </summary>
    Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
        Return Nothing
    End Function

    Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
        Return My.Resources.ServerQueries.MySqlGetHandlersTranslated30
    End Function

    Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
        Return My.Resources.ServerQueries.MySqlGetHandlersTranslated50
    End Function

    ''' <summary>
    ''' Among the query classes here, only this one returns text for GetParamList; the NuoDB and
    ''' PostgreSQL classes return Nothing.
    ''' </summary>
    Public Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return My.Resources.ServerQueries.MySqlGetParamList
    End Function
End Class
