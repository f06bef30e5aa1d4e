' Maps each IDbServerQueries member to a fixed text in the ServerQueries resources, with one class
' per database engine. Each member returns one resource string, whose key is the engine prefix
' (Sql, Sql2000, SqlCe, Ora, Db2) followed by the member's own name. No class has fields, so
' instances can be shared and members called in any order. The SQL Server 2000 class inherits the
' general SQL Server class and replaces only the members the base marks Overridable. Some members
' return Nothing instead of a resource string, so callers must test for Nothing before using the
' text.
Imports System.Data.Common

#Region "SqlServer: Versiones con soporte para grupos dinámicos"
#Region "SqlServer 2000"
''' <summary>
''' Inherits every member from DbServerQueriesSqlServer and replaces only the database list, the
''' field lists and the object lists, each with its Sql2000-prefixed resource. Members that the base
''' does not declare Overridable still come unchanged from the base. These include GetDatabaseName,
''' the handler, parameter and format members, and GetParamList. To give this engine its own text
''' for one of those, the base member must first be marked Overridable and then overridden here.
''' </summary>
Friend Class DbServerQueriesSqlServer2000
    Inherits DbServerQueriesSqlServer

    ''' <summary>
    ''' The base member both implements IDbServerQueries.GetDatabases and is Overridable. So a call
    ''' through the interface on an instance of this class lands here and returns
    ''' Sql2000GetDatabases rather than SqlGetDatabases.
    ''' </summary>
    Public Overrides Function GetDatabases() As String
        Return My.Resources.ServerQueries.Sql2000GetDatabases
    End Function 'GetDatabases

    ''' <summary>
    ''' The plain and Translated field members read separate resources, so editing the text behind
    ''' one leaves its partner unchanged.
    ''' </summary>
    Public Overrides Function GetFields() As String
        Return My.Resources.ServerQueries.Sql2000GetFields
    End Function 'GetFields
    Public Overrides Function GetFieldsTranslated() As String
        Return My.Resources.ServerQueries.Sql2000GetFieldsTranslated
    End Function 'GetFieldsTranslated
    ''' <summary>
    ''' Fields come only in 20 and 50 forms, unlike the handler members, which also have a 30 form.
    ''' Each form and its Translated partner has its own Sql2000 resource, giving four overrides
    ''' here.
    ''' </summary>
    Public Overrides Function GetFieldsWithValuesQuery20() As String
        Return My.Resources.ServerQueries.Sql2000GetFieldsWithValuesQuery20
    End Function 'GetFieldsWithValuesQuery20
    Public Overrides Function GetFieldsWithValuesQueryTranslated20() As String
        Return My.Resources.ServerQueries.Sql2000GetFieldsWithValuesQueryTranslated20
    End Function 'GetFieldsWithValuesQueryTranslated20
    Public Overrides Function GetFieldsWithValuesQuery50() As String
        Return My.Resources.ServerQueries.Sql2000GetFieldsWithValuesQuery50
    End Function 'GetFieldsWithValuesQuery50
    Public Overrides Function GetFieldsWithValuesQueryTranslated50() As String
        Return My.Resources.ServerQueries.Sql2000GetFieldsWithValuesQueryTranslated50
    End Function 'GetFieldsWithValuesQueryTranslated50

    ''' <summary>
    ''' Object lists come in four families: Default, WhereDefault, User and WhereUser. This class
    ''' overrides every member of every family, plain and Translated, so no SqlGetObjects resource
    ''' from the base is reached for this engine.
    ''' </summary>
    Public Overrides Function GetObjectsDefault() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsDefault
    End Function 'GetObjectsDefault
    Public Overrides Function GetObjectsDefaultTranslated() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsDefaultTranslated
    End Function 'GetObjectsDefaultTranslated
    ''' <summary>
    ''' The Where variants are stored apart from the plain lists, so the filtered and unfiltered
    ''' Sql2000 texts can be edited independently.
    ''' </summary>
    Public Overrides Function GetObjectsWhereDefault() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereDefault
    End Function 'GetObjectsWhereDefault
    Public Overrides Function GetObjectsWhereDefaultTranslated() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereDefaultTranslated
    End Function 'GetObjectsWhereDefaultTranslated

    ''' <summary>
    ''' User object lists exist at the 20 and 50 levels, each with a Translated partner, and all
    ''' four are overridden here.
    ''' </summary>
    Public Overrides Function GetObjectsUser20() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsUser20
    End Function 'GetObjectsUser20
    Public Overrides Function GetObjectsUserTranslated20() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsUserTranslated20
    End Function 'GetObjectsUserTranslated20
    Public Overrides Function GetObjectsUser50() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsUser50
    End Function 'GetObjectsUser50
    Public Overrides Function GetObjectsUserTranslated50() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsUserTranslated50
    End Function 'GetObjectsUserTranslated50

    ''' <summary>
    ''' The filtered user lists mirror the four members above, each backed by its own Sql2000
    ''' resource. This last block completes the twelve object-list overrides.
    ''' </summary>
    Public Overrides Function GetObjectsWhereUser20() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereUser20
    End Function 'GetObjectsWhereUser20
    Public Overrides Function GetObjectsWhereUserTranslated20() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereUserTranslated20
    End Function 'GetObjectsWhereUserTranslated20
    Public Overrides Function GetObjectsWhereUser50() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereUser50
    End Function 'GetObjectsWhereUser50
    Public Overrides Function GetObjectsWhereUserTranslated50() As String
        Return My.Resources.ServerQueries.Sql2000GetObjectsWhereUserTranslated50
    End Function 'GetObjectsWhereUserTranslated50

End Class
#End Region
''' <summary>
''' Holds the general SQL Server texts and is the base for DbServerQueriesSqlServer2000. Only the
''' database, field and object-list members are Overridable; every other member is fixed for any
''' subclass. The class is declared after its subclass in the file, but VB resolves the Inherits
''' clause regardless of declaration order.
''' </summary>
Friend Class DbServerQueriesSqlServer
    Implements IDbServerQueries

#Region "Propiedades"
    ''' <summary>
    ''' This member is not Overridable, so SQL Server 2000 instances also return SqlGetDatabaseName.
    ''' </summary>
    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.ServerQueries.SqlGetDatabaseName
    End Function 'GetDatabaseName
    ''' <summary>
    ''' Marked Overridable so that the 2000 subclass can substitute its own text. A call through the
    ''' interface runs the most derived override.
    ''' </summary>
    Public Overridable Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.ServerQueries.SqlGetDatabases
    End Function 'GetDatabases

    ''' <summary>
    ''' Each field member here is Overridable, and the 2000 subclass overrides all six of them.
    ''' </summary>
    Public Overridable Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.SqlGetFields
    End Function 'GetFields
    Public Overridable Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.SqlGetFieldsTranslated
    End Function 'GetFieldsTranslated
    ''' <summary>
    ''' The WithValuesQuery members read resources distinct from GetFields and GetFieldsTranslated,
    ''' so they can change without affecting the plain field lists.
    ''' </summary>
    Public Overridable Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
        Return My.Resources.ServerQueries.SqlGetFieldsWithValuesQuery20
    End Function 'GetFieldsWithValuesQuery20
    Public Overridable Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.SqlGetFieldsWithValuesQueryTranslated20
    End Function 'GetFieldsWithValuesQueryTranslated20
    Public Overridable Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.SqlGetFieldsWithValuesQuery50
    End Function 'GetFieldsWithValuesQuery50
    Public Overridable Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.SqlGetFieldsWithValuesQueryTranslated50
    End Function 'GetFieldsWithValuesQueryTranslated50

    ''' <summary>
    ''' This member is not Overridable and has no Translated partner. Every SQL Server class, the
    ''' 2000 subclass included, returns SqlGetFieldValues.
    ''' </summary>
    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.SqlGetFieldValues
    End Function 'GetFieldValues

    ''' <summary>
    ''' Handlers have three levels (20, 30, 50), where fields and objects have two. None of the six
    ''' handler members is Overridable, so the 2000 subclass inherits them all.
    ''' </summary>
    Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
        Return My.Resources.ServerQueries.SqlGetHandlers20
    End Function 'GetHandlers20
    Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
        Return My.Resources.ServerQueries.SqlGetHandlers30
    End Function 'GetHandlers30
    Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
        Return My.Resources.ServerQueries.SqlGetHandlers50
    End Function 'GetHandlers50
    ''' <summary>
    ''' The Translated handler members follow the same three levels, each reading its own resource.
    ''' </summary>
    Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
        Return My.Resources.ServerQueries.SqlGetHandlersTranslated20
    End Function 'GetHandlersTranslated20
    Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
        Return My.Resources.ServerQueries.SqlGetHandlersTranslated30
    End Function 'GetHandlersTranslated30
    Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
        Return My.Resources.ServerQueries.SqlGetHandlersTranslated50
    End Function 'GetHandlersTranslated50

    ''' <summary>
    ''' The three object-format members share one naming pattern. SaveObjectFormat is the one whose
    ''' resource key begins with Save rather than Get, and a key that does not exist fails at
    ''' compile time because each key is a generated property.
    ''' </summary>
    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
        Return My.Resources.ServerQueries.SqlGetObjectFormat
    End Function 'GetObjectFormat
    Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.SqlGetObjectFormatList
    End Function 'GetObjectFormatList
    Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
        Return My.Resources.ServerQueries.SqlSaveObjectFormat
    End Function 'SaveObjectFormat

    ''' <summary>
    ''' The Overridable object-list members begin here; the 2000 subclass overrides all twelve.
    ''' </summary>
    Public Overridable Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.SqlGetObjectsDefault
    End Function 'GetObjectsDefault
    Public Overridable Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.SqlGetObjectsDefaultTranslated
    End Function 'GetObjectsDefaultTranslated
    Public Overridable Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.SqlGetObjectsWhereDefault
    End Function 'GetObjectsWhereDefault
    Public Overridable Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.SqlGetObjectsWhereDefaultTranslated
    End Function 'GetObjectsWhereDefaultTranslated

    ''' <summary>
    ''' User object lists at the 20 and 50 levels, each with a Translated partner.
    ''' </summary>
    Public Overridable Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
        Return My.Resources.ServerQueries.SqlGetObjectsUser20
    End Function 'GetObjectsUser20
    Public Overridable Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
        Return My.Resources.ServerQueries.SqlGetObjectsUserTranslated20
    End Function 'GetObjectsUserTranslated20
    Public Overridable Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.SqlGetObjectsUser50
    End Function 'GetObjectsUser50
    Public Overridable Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.SqlGetObjectsUserTranslated50
    End Function 'GetObjectsUserTranslated50

    ''' <summary>
    ''' Filtered user lists at the 20 and 50 levels; like the unfiltered ones, all four are replaced
    ''' in the 2000 subclass.
    ''' </summary>
    Public Overridable Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
        Return My.Resources.ServerQueries.SqlGetObjectsWhereUser20
    End Function 'GetObjectsWhereUser20
    Public Overridable Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return My.Resources.ServerQueries.SqlGetObjectsWhereUserTranslated20
    End Function 'GetObjectsWhereUserTranslated20
    Public Overridable Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.SqlGetObjectsWhereUser50
    End Function 'GetObjectsWhereUser50
    Public Overridable Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
        Return My.Resources.ServerQueries.SqlGetObjectsWhereUserTranslated50
    End Function 'GetObjectsWhereUserTranslated50

    ''' <summary>
    ''' Parameter members are not Overridable, so SQL Server 2000 instances share these texts.
    ''' </summary>
    Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
        Return My.Resources.ServerQueries.SqlGetParameters
    End Function 'GetParameters
    Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
        Return My.Resources.ServerQueries.SqlGetParametersTranslated
    End Function 'GetParametersTranslated
    ''' <summary>
    ''' The parameter-with-values members use the same 20/50 pairing as the field-with-values
    ''' members.
    ''' </summary>
    Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
        Return My.Resources.ServerQueries.SqlGetParametersWithValuesQuery20
    End Function 'GetParametersWithValuesQuery20
    Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.SqlGetParametersWithValuesQueryTranslated20
    End Function 'GetParametersWithValuesQueryTranslated20
    Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
        Return My.Resources.ServerQueries.SqlGetParametersWithValuesQuery50
    End Function 'GetParametersWithValuesQuery50
    Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.SqlGetParametersWithValuesQueryTranslated50
    End Function 'GetParametersWithValuesQueryTranslated50

    ''' <summary>
    ''' This member exists only in a Translated form; no plain procedure-fields member is declared
    ''' alongside it.
    ''' </summary>
    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.SqlGetProcedureFieldsTranslated
    End Function 'GetProcedureFieldsTranslated

    ''' <summary>
    ''' The GetQueryFor members form a separate group of eight resources, none of them Overridable.
    ''' </summary>
    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
        Return My.Resources.ServerQueries.SqlGetQueryForColumnTranslation
    End Function 'GetQueryForColumnTranslation
    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
        Return My.Resources.ServerQueries.SqlGetQueryForEventHandlers
    End Function 'GetQueryForEventHandlers
    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.SqlGetQueryForObjectFormats
    End Function 'GetQueryForObjectFormats
    ''' <summary>
    ''' GetQueryForObjectFormatUpdate has its own resource, separate from SaveObjectFormat, so the
    ''' two texts can differ.
    ''' </summary>
    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
        Return My.Resources.ServerQueries.SqlGetQueryForObjectFormatUpdate
    End Function 'GetQueryForObjectFormatUpdate
    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.SqlGetQueryForObjectTranslation
    End Function 'GetQueryForObjectTranslation
    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.SqlGetQueryForParameterValues
    End Function 'GetQueryForParameterValues
    ''' <summary>
    ''' The plain and Translated query-list texts are separate resources.
    ''' </summary>
    Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.SqlGetQueryForQueryList
    End Function 'GetQueryForQueryList
    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.SqlGetQueryForQueryListTranslated
    End Function 'GetQueryForQueryListTranslated
    ''' <summary>
    ''' A class member declared without an access modifier is Public in VB, so this member is as
    ''' visible as those marked Public.
    ''' </summary>
    Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return My.Resources.ServerQueries.SqlGetSchemasCanCreateTable
    End Function 'GetSchemasCanCreateTable

    ''' <summary>
    ''' Every class in this file returns Nothing here, including the 2000 subclass, which inherits
    ''' this member. A caller therefore receives Nothing for GetParamList whatever the engine.
    ''' </summary>
    Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return Nothing
    End Function 'GetParamList


#End Region

End Class 'DbServerQueriesSqlServer
#End Region

#Region "SqlServerCE"
''' <summary>
''' Implements the interface directly rather than inheriting the SQL Server class, so every member
''' is declared here and none can be overridden. Five members return Nothing: the database list, the
''' 20-level handler pair, the schema list and the parameter list. Callers must check for Nothing
''' before using the text from any of these.
''' </summary>
Friend Class DbServerQueriesSqlServerCE
    Implements IDbServerQueries

#Region "Propiedades"
    ''' <summary>
    ''' The database name still comes from a resource even though GetDatabases below returns Nothing
    ''' for this engine.
    ''' </summary>
    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.ServerQueries.SqlCeGetDatabaseName
    End Function 'GetDatabaseName
    ''' <summary>
    ''' Returns Nothing where the other engines return a resource string, so code that lists
    ''' databases gets nothing to run for this engine.
    ''' </summary>
    Public Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return Nothing
    End Function 'GetDatabases

    ''' <summary>
    ''' The field members use the SqlCe prefix and, unlike the SQL Server pair, have no subclass
    ''' that overrides them.
    ''' </summary>
    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.SqlCeGetFields
    End Function 'GetFields
    Public Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.SqlCeGetFieldsTranslated
    End Function 'GetFieldsTranslated
    ''' <summary>
    ''' The with-values field texts follow the same 20/50 and Translated layout as the other
    ''' engines.
    ''' </summary>
    Public Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
        Return My.Resources.ServerQueries.SqlCeGetFieldsWithValuesQuery20
    End Function 'GetFieldsWithValuesQuery20
    Public Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.SqlCeGetFieldsWithValuesQueryTranslated20
    End Function 'GetFieldsWithValuesQueryTranslated20
    Public Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.SqlCeGetFieldsWithValuesQuery50
    End Function 'GetFieldsWithValuesQuery50
    Public Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.SqlCeGetFieldsWithValuesQueryTranslated50
    End Function 'GetFieldsWithValuesQueryTranslated50

    ''' <summary>
    ''' Has its own SqlCeGetFieldValues resource rather than sharing the SQL Server one.
    ''' </summary>
    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.SqlCeGetFieldValues
    End Function 'GetFieldValues

    ''' <summary>
    ''' The 20-level handler member returns Nothing on this engine, while the 30 and 50 levels below
    ''' return resources. A caller choosing a handler level must handle Nothing at 20.
    ''' </summary>
    Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
        Return Nothing
    End Function 'GetHandlers20
    ''' <summary>
    ''' The 30 and 50 levels are the handler texts this engine provides.
    ''' </summary>
    Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
        Return My.Resources.ServerQueries.SqlCeGetHandlers30
    End Function 'GetHandlers30
    Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
        Return My.Resources.ServerQueries.SqlCeGetHandlers50
    End Function 'GetHandlers50
    ''' <summary>
    ''' Matches GetHandlers20: the Translated 20-level handler is Nothing too, so both 20-level
    ''' handler members behave alike.
    ''' </summary>
    Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
        Return Nothing
    End Function 'GetHandlersTranslated20
    ''' <summary>
    ''' The Translated handler texts exist only at the 30 and 50 levels for this engine.
    ''' </summary>
    Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
        Return My.Resources.ServerQueries.SqlCeGetHandlersTranslated30
    End Function 'GetHandlersTranslated30
    Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
        Return My.Resources.ServerQueries.SqlCeGetHandlersTranslated50
    End Function 'GetHandlersTranslated50

    ''' <summary>
    ''' The object-format trio is fully backed by SqlCe resources, including the save text.
    ''' </summary>
    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
        Return My.Resources.ServerQueries.SqlCeGetObjectFormat
    End Function 'GetObjectFormat
    Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.SqlCeGetObjectFormatList
    End Function 'GetObjectFormatList
    Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
        Return My.Resources.ServerQueries.SqlCeSaveObjectFormat
    End Function 'SaveObjectFormat

    ''' <summary>
    ''' All twelve object-list members return resources here, which keeps the listing paths the same
    ''' shape as on the other engines.
    ''' </summary>
    Public Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.SqlCeGetObjectsDefault
    End Function 'GetObjectsDefault
    Public Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.SqlCeGetObjectsDefaultTranslated
    End Function 'GetObjectsDefaultTranslated
    Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereDefault
    End Function 'GetObjectsWhereDefault
    Public Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereDefaultTranslated
    End Function 'GetObjectsWhereDefaultTranslated

    ''' <summary>
    ''' User object lists at the 20 and 50 levels, each with a Translated partner.
    ''' </summary>
    Public Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
        Return My.Resources.ServerQueries.SqlCeGetObjectsUser20
    End Function 'GetObjectsUser20
    Public Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
        Return My.Resources.ServerQueries.SqlCeGetObjectsUserTranslated20
    End Function 'GetObjectsUserTranslated20
    Public Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.SqlCeGetObjectsUser50
    End Function 'GetObjectsUser50
    Public Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.SqlCeGetObjectsUserTranslated50
    End Function 'GetObjectsUserTranslated50

    ''' <summary>
    ''' Filtered user lists, mirroring the four members above.
    ''' </summary>
    Public Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereUser20
    End Function 'GetObjectsWhereUser20
    Public Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereUserTranslated20
    End Function 'GetObjectsWhereUserTranslated20
    Public Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereUser50
    End Function 'GetObjectsWhereUser50
    Public Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
        Return My.Resources.ServerQueries.SqlCeGetObjectsWhereUserTranslated50
    End Function 'GetObjectsWhereUserTranslated50

    ''' <summary>
    ''' Parameter texts exist for this engine, even though GetParamList below returns Nothing.
    ''' </summary>
    Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
        Return My.Resources.ServerQueries.SqlCeGetParameters
    End Function 'GetParameters
    Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
        Return My.Resources.ServerQueries.SqlCeGetParametersTranslated
    End Function 'GetParametersTranslated
    ''' <summary>
    ''' The with-values parameter texts keep the 20/50 and Translated layout used by every engine
    ''' here.
    ''' </summary>
    Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
        Return My.Resources.ServerQueries.SqlCeGetParametersWithValuesQuery20
    End Function 'GetParametersWithValuesQuery20
    Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.SqlCeGetParametersWithValuesQueryTranslated20
    End Function 'GetParametersWithValuesQueryTranslated20
    Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
        Return My.Resources.ServerQueries.SqlCeGetParametersWithValuesQuery50
    End Function 'GetParametersWithValuesQuery50
    Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.SqlCeGetParametersWithValuesQueryTranslated50
    End Function 'GetParametersWithValuesQueryTranslated50

    ''' <summary>
    ''' Like the other engines, this one provides the procedure-fields text only in Translated form.
    ''' </summary>
    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.SqlCeGetProcedureFieldsTranslated
    End Function 'GetProcedureFieldsTranslated

    ''' <summary>
    ''' All eight GetQueryFor members have SqlCe resources; none returns Nothing.
    ''' </summary>
    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
        Return My.Resources.ServerQueries.SqlCeGetQueryForColumnTranslation
    End Function 'GetQueryForColumnTranslation
    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
        Return My.Resources.ServerQueries.SqlCeGetQueryForEventHandlers
    End Function 'GetQueryForEventHandlers
    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.SqlCeGetQueryForObjectFormats
    End Function 'GetQueryForObjectFormats
    ''' <summary>
    ''' The update text for object formats is separate from SqlCeSaveObjectFormat.
    ''' </summary>
    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
        Return My.Resources.ServerQueries.SqlCeGetQueryForObjectFormatUpdate
    End Function 'GetQueryForObjectFormatUpdate
    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.SqlCeGetQueryForObjectTranslation
    End Function 'GetQueryForObjectTranslation
    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.SqlCeGetQueryForParameterValues
    End Function 'GetQueryForParameterValues
    ''' <summary>
    ''' The plain and Translated query-list texts are separate resources, as on the other engines.
    ''' </summary>
    Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.SqlCeGetQueryForQueryList
    End Function 'GetQueryForQueryList
    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.SqlCeGetQueryForQueryListTranslated
    End Function 'GetQueryForQueryListTranslated

    ''' <summary>
    ''' Returns Nothing, while SQL Server, Oracle and DB2 each return a resource here. A caller
    ''' listing schemas that allow table creation gets no text for this engine.
    ''' </summary>
    Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return Nothing
    End Function 'GetSchemasCanCreateTable
    ''' <summary>
    ''' Returns Nothing, the same as every other class in this file.
    ''' </summary>
    Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return Nothing
    End Function 'GetParamList

#End Region

End Class
#End Region

#Region "Oracle"
''' <summary>
''' Implements the full interface with Ora-prefixed resources. Every member except GetParamList
''' returns a resource string, including GetDatabases and GetSchemasCanCreateTable, which the
''' compact edition leaves as Nothing. No member is Overridable, and nothing inherits from this
''' class.
''' </summary>
Friend Class DbServerQueriesOracle
    Implements IDbServerQueries
#Region "Propiedades"
    ''' <summary>
    ''' The database name and the database list read separate Ora resources.
    ''' </summary>
    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.ServerQueries.OraGetDatabaseName
    End Function 'GetDatabaseName
    ''' <summary>
    ''' Unlike the compact edition, this engine returns a real text for the database list.
    ''' </summary>
    Public Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.ServerQueries.OraGetDatabases
    End Function 'GetDatabases

    ''' <summary>
    ''' The field members follow the shared layout: a plain and a Translated list, then with-values
    ''' texts at the 20 and 50 levels.
    ''' </summary>
    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.OraGetFields
    End Function 'GetFields
    Public Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.OraGetFieldsTranslated
    End Function 'GetFieldsTranslated
    ''' <summary>
    ''' Each with-values level has a plain and a Translated text, giving four Ora resources.
    ''' </summary>
    Public Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
        Return My.Resources.ServerQueries.OraGetFieldsWithValuesQuery20
    End Function 'GetFieldsWithValuesQuery20
    Public Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.OraGetFieldsWithValuesQueryTranslated20
    End Function 'GetFieldsWithValuesQueryTranslated20
    Public Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.OraGetFieldsWithValuesQuery50
    End Function 'GetFieldsWithValuesQuery50
    Public Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.OraGetFieldsWithValuesQueryTranslated50
    End Function 'GetFieldsWithValuesQueryTranslated50

    ''' <summary>
    ''' Field values have one text with no Translated partner, as on every engine here.
    ''' </summary>
    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.OraGetFieldValues
    End Function 'GetFieldValues

    ''' <summary>
    ''' All three handler levels are present here, unlike the compact edition, which returns Nothing
    ''' at level 20.
    ''' </summary>
    Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
        Return My.Resources.ServerQueries.OraGetHandlers20
    End Function 'GetHandlers20
    Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
        Return My.Resources.ServerQueries.OraGetHandlers30
    End Function 'GetHandlers30
    Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
        Return My.Resources.ServerQueries.OraGetHandlers50
    End Function 'GetHandlers50
    ''' <summary>
    ''' The Translated handlers also cover all three levels.
    ''' </summary>
    Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
        Return My.Resources.ServerQueries.OraGetHandlersTranslated20
    End Function 'GetHandlersTranslated20
    Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
        Return My.Resources.ServerQueries.OraGetHandlersTranslated30
    End Function 'GetHandlersTranslated30
    Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
        Return My.Resources.ServerQueries.OraGetHandlersTranslated50
    End Function 'GetHandlersTranslated50

    ''' <summary>
    ''' Reading, listing and saving object formats each use their own Ora resource.
    ''' </summary>
    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
        Return My.Resources.ServerQueries.OraGetObjectFormat
    End Function 'GetObjectFormat
    Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.OraGetObjectFormatList
    End Function 'GetObjectFormatList
    ''' <summary>
    ''' The save text keys on OraSaveObjectFormat, the one key that starts with Save.
    ''' </summary>
    Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
        Return My.Resources.ServerQueries.OraSaveObjectFormat
    End Function 'SaveObjectFormat

    ''' <summary>
    ''' The four object-list families, plain and Translated, map one-to-one onto Ora resources.
    ''' </summary>
    Public Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.OraGetObjectsDefault
    End Function 'GetObjectsDefault
    Public Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.OraGetObjectsDefaultTranslated
    End Function 'GetObjectsDefaultTranslated
    Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.OraGetObjectsWhereDefault
    End Function 'GetObjectsWhereDefault
    Public Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.OraGetObjectsWhereDefaultTranslated
    End Function 'GetObjectsWhereDefaultTranslated

    ''' <summary>
    ''' User object lists at the 20 and 50 levels.
    ''' </summary>
    Public Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
        Return My.Resources.ServerQueries.OraGetObjectsUser20
    End Function 'GetObjectsUser20
    Public Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
        Return My.Resources.ServerQueries.OraGetObjectsUserTranslated20
    End Function 'GetObjectsUserTranslated20
    Public Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.OraGetObjectsUser50
    End Function 'GetObjectsUser50
    Public Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.OraGetObjectsUserTranslated50
    End Function 'GetObjectsUserTranslated50

    ''' <summary>
    ''' Filtered user lists at the 20 and 50 levels, each with a Translated partner.
    ''' </summary>
    Public Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
        Return My.Resources.ServerQueries.OraGetObjectsWhereUser20
    End Function 'GetObjectsWhereUser20
    Public Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return My.Resources.ServerQueries.OraGetObjectsWhereUserTranslated20
    End Function 'GetObjectsWhereUserTranslated20
    Public Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.OraGetObjectsWhereUser50
    End Function 'GetObjectsWhereUser50
    Public Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
        Return My.Resources.ServerQueries.OraGetObjectsWhereUserTranslated50
    End Function 'GetObjectsWhereUserTranslated50

    ''' <summary>
    ''' Parameter lists and their with-values variants follow the same pairing as fields.
    ''' </summary>
    Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
        Return My.Resources.ServerQueries.OraGetParameters
    End Function 'GetParameters
    Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
        Return My.Resources.ServerQueries.OraGetParametersTranslated
    End Function 'GetParametersTranslated
    ''' <summary>
    ''' The with-values parameter texts at the 20 and 50 levels, plain and Translated.
    ''' </summary>
    Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
        Return My.Resources.ServerQueries.OraGetParametersWithValuesQuery20
    End Function 'GetParametersWithValuesQuery20
    Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.OraGetParametersWithValuesQueryTranslated20
    End Function 'GetParametersWithValuesQueryTranslated20
    Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
        Return My.Resources.ServerQueries.OraGetParametersWithValuesQuery50
    End Function 'GetParametersWithValuesQuery50
    Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.OraGetParametersWithValuesQueryTranslated50
    End Function 'GetParametersWithValuesQueryTranslated50

    ''' <summary>
    ''' Only the Translated procedure-fields text exists, as with every engine in this file.
    ''' </summary>
    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.OraGetProcedureFieldsTranslated
    End Function 'GetProcedureFieldsTranslated

    ''' <summary>
    ''' The eight GetQueryFor members each read one Ora resource.
    ''' </summary>
    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
        Return My.Resources.ServerQueries.OraGetQueryForColumnTranslation
    End Function 'GetQueryForColumnTranslation
    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
        Return My.Resources.ServerQueries.OraGetQueryForEventHandlers
    End Function 'GetQueryForEventHandlers
    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.OraGetQueryForObjectFormats
    End Function 'GetQueryForObjectFormats
    ''' <summary>
    ''' The object-format update text is separate from OraSaveObjectFormat, so the two can be edited
    ''' independently.
    ''' </summary>
    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
        Return My.Resources.ServerQueries.OraGetQueryForObjectFormatUpdate
    End Function 'GetQueryForObjectFormatUpdate
    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.OraGetQueryForObjectTranslation
    End Function 'GetQueryForObjectTranslation
    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.OraGetQueryForParameterValues
    End Function 'GetQueryForParameterValues
    ''' <summary>
    ''' The plain and Translated query-list texts.
    ''' </summary>
    Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.OraGetQueryForQueryList
    End Function 'GetQueryForQueryList
    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.OraGetQueryForQueryListTranslated
    End Function 'GetQueryForQueryListTranslated
    ''' <summary>
    ''' Returns a resource, so the schema list is available on this engine.
    ''' </summary>
    Public Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return My.Resources.ServerQueries.OraGetSchemasCanCreateTable
    End Function 'GetSchemasCanCreateTable

    ''' <summary>
    ''' Returns Nothing, like every other class in this file.
    ''' </summary>
    Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return Nothing
    End Function 'GetParamList

#End Region

End Class
#End Region

#Region "Db2"
''' <summary>
''' Implements the full interface with Db2-prefixed resources and has the same shape as the Oracle
''' class. Every member except GetParamList returns a resource string, and no member is Overridable.
''' Adding a member to IDbServerQueries means adding it here and in the other three implementing
''' classes, with a matching resource for each prefix.
''' </summary>
Friend Class DbServerQueriesDB2
    Implements IDbServerQueries

#Region "Propiedades"
    ''' <summary>
    ''' Database name and database list come from separate Db2 resources.
    ''' </summary>
    Public Function GetDatabaseName() As String Implements IDbServerQueries.GetDatabaseName
        Return My.Resources.ServerQueries.Db2GetDatabaseName
    End Function 'GetDatabaseName
    ''' <summary>
    ''' Returns a real text, unlike the compact edition's Nothing.
    ''' </summary>
    Public Function GetDatabases() As String Implements IDbServerQueries.GetDatabases
        Return My.Resources.ServerQueries.Db2GetDatabases
    End Function 'GetDatabases

    ''' <summary>
    ''' The plain and Translated field lists.
    ''' </summary>
    Public Function GetFields() As String Implements IDbServerQueries.GetFields
        Return My.Resources.ServerQueries.Db2GetFields
    End Function 'GetFields
    Public Function GetFieldsTranslated() As String Implements IDbServerQueries.GetFieldsTranslated
        Return My.Resources.ServerQueries.Db2GetFieldsTranslated
    End Function 'GetFieldsTranslated
    ''' <summary>
    ''' The with-values field texts at the 20 and 50 levels, each with a Translated partner.
    ''' </summary>
    Public Function GetFieldsWithValuesQuery20() As String Implements IDbServerQueries.GetFieldsWithValuesQuery20
        Return My.Resources.ServerQueries.Db2GetFieldsWithValuesQuery20
    End Function 'GetFieldsWithValuesQuery20
    Public Function GetFieldsWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.Db2GetFieldsWithValuesQueryTranslated20
    End Function 'GetFieldsWithValuesQueryTranslated20
    Public Function GetFieldsWithValuesQuery50() As String Implements IDbServerQueries.GetFieldsWithValuesQuery50
        Return My.Resources.ServerQueries.Db2GetFieldsWithValuesQuery50
    End Function 'GetFieldsWithValuesQuery50
    Public Function GetFieldsWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetFieldsWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.Db2GetFieldsWithValuesQueryTranslated50
    End Function 'GetFieldsWithValuesQueryTranslated50

    ''' <summary>
    ''' One field-values text with no Translated partner.
    ''' </summary>
    Public Function GetFieldValues() As String Implements IDbServerQueries.GetFieldValues
        Return My.Resources.ServerQueries.Db2GetFieldValues
    End Function 'GetFieldValues

    ''' <summary>
    ''' Handler texts are present at all three levels here.
    ''' </summary>
    Public Function GetHandlers20() As String Implements IDbServerQueries.GetHandlers20
        Return My.Resources.ServerQueries.Db2GetHandlers20
    End Function 'GetHandlers20
    Public Function GetHandlers30() As String Implements IDbServerQueries.GetHandlers30
        Return My.Resources.ServerQueries.Db2GetHandlers30
    End Function 'GetHandlers30
    Public Function GetHandlers50() As String Implements IDbServerQueries.GetHandlers50
        Return My.Resources.ServerQueries.Db2GetHandlers50
    End Function 'GetHandlers50
    ''' <summary>
    ''' The Translated handler texts at the 20, 30 and 50 levels.
    ''' </summary>
    Public Function GetHandlersTranslated20() As String Implements IDbServerQueries.GetHandlersTranslated20
        Return My.Resources.ServerQueries.Db2GetHandlersTranslated20
    End Function 'GetHandlersTranslated20
    Public Function GetHandlersTranslated30() As String Implements IDbServerQueries.GetHandlersTranslated30
        Return My.Resources.ServerQueries.Db2GetHandlersTranslated30
    End Function 'GetHandlersTranslated30
    Public Function GetHandlersTranslated50() As String Implements IDbServerQueries.GetHandlersTranslated50
        Return My.Resources.ServerQueries.Db2GetHandlersTranslated50
    End Function 'GetHandlersTranslated50

    ''' <summary>
    ''' The object-format read, list and save texts each have their own Db2 resource.
    ''' </summary>
    Public Function GetObjectFormat() As String Implements IDbServerQueries.GetObjectFormat
        Return My.Resources.ServerQueries.Db2GetObjectFormat
    End Function 'GetObjectFormat
    Public Function GetObjectFormatList() As String Implements IDbServerQueries.GetObjectFormatList
        Return My.Resources.ServerQueries.Db2GetObjectFormatList
    End Function 'GetObjectFormatList
    ''' <summary>
    ''' The save text uses the Db2SaveObjectFormat key, the only key here that starts with Save.
    ''' </summary>
    Public Function SaveObjectFormat() As String Implements IDbServerQueries.SaveObjectFormat
        Return My.Resources.ServerQueries.Db2SaveObjectFormat
    End Function 'SaveObjectFormat

    ''' <summary>
    ''' The four object-list families, plain and Translated, each map onto one Db2 resource.
    ''' </summary>
    Public Function GetObjectsDefault() As String Implements IDbServerQueries.GetObjectsDefault
        Return My.Resources.ServerQueries.Db2GetObjectsDefault
    End Function 'GetObjectsDefault
    Public Function GetObjectsDefaultTranslated() As String Implements IDbServerQueries.GetObjectsDefaultTranslated
        Return My.Resources.ServerQueries.Db2GetObjectsDefaultTranslated
    End Function 'GetObjectsDefaultTranslated
    Public Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
        Return My.Resources.ServerQueries.Db2GetObjectsWhereDefault
    End Function 'GetObjectsWhereDefault
    Public Function GetObjectsWhereDefaultTranslated() As String Implements IDbServerQueries.GetObjectsWhereDefaultTranslated
        Return My.Resources.ServerQueries.Db2GetObjectsWhereDefaultTranslated
    End Function 'GetObjectsWhereDefaultTranslated

    ''' <summary>
    ''' User object lists at the 20 and 50 levels.
    ''' </summary>
    Public Function GetObjectsUser20() As String Implements IDbServerQueries.GetObjectsUser20
        Return My.Resources.ServerQueries.Db2GetObjectsUser20
    End Function 'GetObjectsUser20
    Public Function GetObjectsUserTranslated20() As String Implements IDbServerQueries.GetObjectsUserTranslated20
        Return My.Resources.ServerQueries.Db2GetObjectsUserTranslated20
    End Function 'GetObjectsUserTranslated20
    Public Function GetObjectsUser50() As String Implements IDbServerQueries.GetObjectsUser50
        Return My.Resources.ServerQueries.Db2GetObjectsUser50
    End Function 'GetObjectsUser50
    Public Function GetObjectsUserTranslated50() As String Implements IDbServerQueries.GetObjectsUserTranslated50
        Return My.Resources.ServerQueries.Db2GetObjectsUserTranslated50
    End Function 'GetObjectsUserTranslated50

    ''' <summary>
    ''' Filtered user lists, mirroring the four members above.
    ''' </summary>
    Public Function GetObjectsWhereUser20() As String Implements IDbServerQueries.GetObjectsWhereUser20
        Return My.Resources.ServerQueries.Db2GetObjectsWhereUser20
    End Function 'GetObjectsWhereUser20
    Public Function GetObjectsWhereUserTranslated20() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated20
        Return My.Resources.ServerQueries.Db2GetObjectsWhereUserTranslated20
    End Function 'GetObjectsWhereUserTranslated20
    Public Function GetObjectsWhereUser50() As String Implements IDbServerQueries.GetObjectsWhereUser50
        Return My.Resources.ServerQueries.Db2GetObjectsWhereUser50
    End Function 'GetObjectsWhereUser50
    Public Function GetObjectsWhereUserTranslated50() As String Implements IDbServerQueries.GetObjectsWhereUserTranslated50
        Return My.Resources.ServerQueries.Db2GetObjectsWhereUserTranslated50
    End Function 'GetObjectsWhereUserTranslated50

    ''' <summary>
    ''' Parameter lists, plain and Translated.
    ''' </summary>
    Public Function GetParameters() As String Implements IDbServerQueries.GetParameters
        Return My.Resources.ServerQueries.Db2GetParameters
    End Function 'GetParameters
    Public Function GetParametersTranslated() As String Implements IDbServerQueries.GetParametersTranslated
        Return My.Resources.ServerQueries.Db2GetParametersTranslated
    End Function 'GetParametersTranslated
    ''' <summary>
    ''' The with-values parameter texts at the 20 and 50 levels.
    ''' </summary>
    Public Function GetParametersWithValuesQuery20() As String Implements IDbServerQueries.GetParametersWithValuesQuery20
        Return My.Resources.ServerQueries.Db2GetParametersWithValuesQuery20
    End Function 'GetParametersWithValuesQuery20
    Public Function GetParametersWithValuesQueryTranslated20() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated20
        Return My.Resources.ServerQueries.Db2GetParametersWithValuesQueryTranslated20
    End Function 'GetParametersWithValuesQueryTranslated20
    Public Function GetParametersWithValuesQuery50() As String Implements IDbServerQueries.GetParametersWithValuesQuery50
        Return My.Resources.ServerQueries.Db2GetParametersWithValuesQuery50
    End Function 'GetParametersWithValuesQuery50
    Public Function GetParametersWithValuesQueryTranslated50() As String Implements IDbServerQueries.GetParametersWithValuesQueryTranslated50
        Return My.Resources.ServerQueries.Db2GetParametersWithValuesQueryTranslated50
    End Function 'GetParametersWithValuesQueryTranslated50

    ''' <summary>
    ''' Only the Translated procedure-fields text exists.
    ''' </summary>
    Public Function GetProcedureFieldsTranslated() As String Implements IDbServerQueries.GetProcedureFieldsTranslated
        Return My.Resources.ServerQueries.Db2GetProcedureFieldsTranslated
    End Function 'GetProcedureFieldsTranslated

    ''' <summary>
    ''' The eight GetQueryFor members each read one Db2 resource.
    ''' </summary>
    Public Function GetQueryForColumnTranslation() As String Implements IDbServerQueries.GetQueryForColumnTranslation
        Return My.Resources.ServerQueries.Db2GetQueryForColumnTranslation
    End Function 'GetQueryForColumnTranslation
    Public Function GetQueryForEventHandlers() As String Implements IDbServerQueries.GetQueryForEventHandlers
        Return My.Resources.ServerQueries.Db2GetQueryForEventHandlers
    End Function 'GetQueryForEventHandlers
    Public Function GetQueryForObjectFormats() As String Implements IDbServerQueries.GetQueryForObjectFormats
        Return My.Resources.ServerQueries.Db2GetQueryForObjectFormats
    End Function 'GetQueryForObjectFormats
    Public Function GetQueryForObjectFormatUpdate() As String Implements IDbServerQueries.GetQueryForObjectFormatUpdate
        Return My.Resources.ServerQueries.Db2GetQueryForObjectFormatUpdate
    End Function 'GetQueryForObjectFormatUpdate
    ''' <summary>
    ''' The object translation text is separate from the column translation text above.
    ''' </summary>
    Public Function GetQueryForObjectTranslation() As String Implements IDbServerQueries.GetQueryForObjectTranslation
        Return My.Resources.ServerQueries.Db2GetQueryForObjectTranslation
    End Function 'GetQueryForObjectTranslation
    Public Function GetQueryForParameterValues() As String Implements IDbServerQueries.GetQueryForParameterValues
        Return My.Resources.ServerQueries.Db2GetQueryForParameterValues
    End Function 'GetQueryForParameterValues
    ''' <summary>
    ''' The plain and Translated query-list texts.
    ''' </summary>
    Public Function GetQueryForQueryList() As String Implements IDbServerQueries.GetQueryForQueryList
        Return My.Resources.ServerQueries.Db2GetQueryForQueryList
    End Function 'GetQueryForQueryList
    Public Function GetQueryForQueryListTranslated() As String Implements IDbServerQueries.GetQueryForQueryListTranslated
        Return My.Resources.ServerQueries.Db2GetQueryForQueryListTranslated
    End Function 'GetQueryForQueryListTranslated

    ''' <summary>
    ''' Returns a resource, so the schema list is available on DB2 as on SQL Server and Oracle.
    ''' </summary>
    Public Function GetSchemasCanCreateTable() As String Implements IDbServerQueries.GetSchemasCanCreateTable
        Return My.Resources.ServerQueries.Db2GetSchemasCanCreateTable
    End Function 'GetSchemasCanCreateTable

    ''' <summary>
    ''' Returns Nothing, so no engine in this file supplies a text for GetParamList.
    ''' </summary>
    Function GetParamList() As String Implements IDbServerQueries.GetParamList
        Return Nothing
    End Function 'GetParamList
#End Region

End Class
#End Region
