''' <summary>
''' Supplies the PostgreSQL text for the IDbServerQueries contract from PostgreSql-prefixed
''' resources, and serves as the base of DbServerQueriesPostgreSql8. Thirteen members return
''' Nothing: every 20 variant, both 30 handler variants and GetParamList. The eight object-list
''' members (default and user 50, with their Where and Translated forms) are Overridable. This lets
''' the derived class replace their text while inheriting the rest, and because they implement the
''' interface, calls through IDbServerQueries reach the override. No state is kept between calls.
''' </summary>
Friend Class DbServerQueriesPostgreSql
	Inherits System.Object
	Implements IDbServerQueries

	''' <summary>
	''' Each resource is read unchanged on every call, and its name carries the PostgreSql prefix.
	''' </summary>
	Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.PostgreSqlGetFields
    End Function

    Public Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.PostgreSqlGetFieldsTranslated
    End Function

    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.PostgreSqlGetProcedureFieldsTranslated
    End Function

    ''' <summary>
    ''' Overridable so that DbServerQueriesPostgreSql8 can supply other text. Because this member
    ''' implements the interface, a call through IDbServerQueries on a derived instance reaches the
    ''' override.
    ''' </summary>
    Public Overridable Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsDefault
    End Function

    Public Overridable Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsDefaultTranslated
    End Function

    ''' <summary>
    ''' Returns Nothing; only the 50 form of the user object query reads a resource.
    ''' </summary>
    Public Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
		Return Nothing
	End Function

    Public Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
		Return Nothing
	End Function

	''' <summary>
	''' The 50 forms are Overridable, and DbServerQueriesPostgreSql8 replaces them.
	''' </summary>
	Public Overridable Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsUser50
    End Function

	Public Overridable Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsUserTranslated50
    End Function

	Public Overridable Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsWhereDefault
    End Function

	Public Overridable Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsWhereDefaultTranslated
    End Function

	''' <summary>
	''' The 20 Where forms return Nothing like the other 20 members, so they are not Overridable.
	''' </summary>
	Public Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
		Return Nothing
	End Function

	Public Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return Nothing
	End Function

	''' <summary>
	''' The Where 50 forms are Overridable so the derived class can replace them together with the
	''' plain 50 forms.
	''' </summary>
	Public Overridable Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.PostgreSqlGetObjectsWhereUser50
    End Function

	Public Overridable Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
		Return My.Resources.ServerQueries.PostgreSqlGetObjectsWhereUserTranslated50
	End Function

	''' <summary>
	''' Members from here through GetParametersTranslated are not Overridable, so a derived class
	''' cannot replace them without changing this declaration.
	''' </summary>
	Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.PostgreSqlGetQueryForQueryList
    End Function

    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.PostgreSqlGetQueryForQueryListTranslated
    End Function

    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
		Return My.Resources.ServerQueries.PostgreSqlGetQueryForEventHandlers
	End Function

    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.PostgreSqlGetQueryForParameterValues
    End Function

    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
		Return My.Resources.ServerQueries.PostgreSqlGetQueryForColumnTranslation
	End Function

    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.PostgreSqlGetQueryForObjectTranslation
    End Function

	Public Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return My.Resources.ServerQueries.PostgreSqlGetSchemasCanCreateTable
    End Function

	Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.PostgreSqlGetObjectFormatList
    End Function

    Public Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
		Return My.Resources.ServerQueries.PostgreSqlGetDatabases
	End Function

    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.PostgreSqlGetFieldValues
    End Function

    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
		Return My.Resources.ServerQueries.PostgreSqlGetDatabaseName
	End Function

    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
		Return My.Resources.ServerQueries.PostgreSqlGetObjectFormat
	End Function

	Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
		Return My.Resources.ServerQueries.PostgreSqlSaveObjectFormat
	End Function

    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.PostgreSqlGetQueryForObjectFormats
    End Function

    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
		Return My.Resources.ServerQueries.PostgreSqlGetQueryForObjectFormatUpdate
	End Function

	''' <summary>
	''' The parameter queries have plain and Translated forms only, both read from resources.
	''' </summary>
	Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
		Return My.Resources.ServerQueries.PostgreSqlGetParameters
	End Function

	Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
		Return My.Resources.ServerQueries.PostgreSqlGetParametersTranslated
	End Function

	''' <summary>
	''' Both 20 forms of the fields-with-values query return Nothing, and only the 50 forms read
	''' resources.
	''' </summary>
	Public Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
		Return Nothing
	End Function

	Public Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return Nothing
	End Function

	Public Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.PostgreSqlGetFieldsWithValuesQuery50
    End Function

	Public Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
		Return My.Resources.ServerQueries.PostgreSqlGetFieldsWithValuesQueryTranslated50
	End Function

	''' <summary>
	''' The parameters-with-values query follows the same rule: Nothing for the 20 forms, resources
	''' for the 50 forms.
	''' </summary>
	Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
		Return Nothing
	End Function

	Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
		Return Nothing
	End Function

	Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
		Return My.Resources.ServerQueries.PostgreSqlGetParametersWithValuesQuery50
	End Function

	Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
		Return My.Resources.ServerQueries.PostgreSqlGetParametersWithValuesQueryTranslated50
	End Function

	''' <summary>
	''' The 20 and 30 handler forms return Nothing here, whereas the MySQL and NuoDB classes read a
	''' resource for 30. Only the 50 forms have PostgreSQL text.
	''' </summary>
	Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
		Return Nothing
	End Function

	Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
		Return Nothing
	End Function

	''' <summary>
	''' The 50 handler form is the only handler member here that reads a resource, apart from its
	''' Translated partner.
	''' </summary>
	Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
		Return My.Resources.ServerQueries.PostgreSqlGetHandlers50
	End Function

	Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
		Return Nothing
	End Function

	Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
		Return Nothing
	End Function

	Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
		Return My.Resources.ServerQueries.PostgreSqlGetHandlersTranslated50
    End Function

    ''' <summary>
    ''' Returns Nothing, and DbServerQueriesPostgreSql8 inherits this unchanged.
    ''' </summary>
    Public Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return Nothing
    End Function

End Class
