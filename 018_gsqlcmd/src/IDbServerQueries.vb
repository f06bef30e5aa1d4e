''' <summary>
''' Every member returns SQL text, not results, and SaveObjectFormat does too. The numbered
''' variants (20, 30, 50) and the Translated variants are separate queries, so each one must be
''' implemented on its own. Adding a member here means adding it to every implementing class.
''' </summary>
Interface IDbServerQueries
    ''' <summary>
    ''' Members take no arguments, so nothing a caller holds can shape the returned SQL through
    ''' these signatures; each text comes only from the implementing class.
    ''' </summary>
    Function GetDatabaseName() As String
    Function GetDatabases() As String
    Function GetFields() As String
    Function GetFieldsTranslated() As String
    ''' <summary>
    ''' The 20 and 50 groups pair each plain member with a Translated twin, which gives four
    ''' separate queries per group.
    ''' </summary>
    Function GetFieldsWithValuesQuery20() As String
    Function GetFieldsWithValuesQueryTranslated20() As String
    Function GetFieldsWithValuesQuery50() As String
    Function GetFieldsWithValuesQueryTranslated50() As String
    ''' <summary>
    ''' GetFieldValues has no Translated twin, unlike the members around it.
    ''' </summary>
    Function GetFieldValues() As String
    ''' <summary>
    ''' Handlers is the only group with a 30 variant, so it has six members: three numbered queries,
    ''' each in plain and Translated form.
    ''' </summary>
    Function GetHandlers20() As String
    Function GetHandlers30() As String
    Function GetHandlers50() As String
    Function GetHandlersTranslated20() As String
    Function GetHandlersTranslated30() As String
    Function GetHandlersTranslated50() As String
    Function GetObjectFormat() As String
    Function GetObjectFormatList() As String
    Function GetObjectsDefault() As String
    Function GetObjectsDefaultTranslated() As String
    Function GetObjectsUser20() As String
    Function GetObjectsUserTranslated20() As String
    Function GetObjectsUser50() As String
    Function GetObjectsUserTranslated50() As String
    Function GetObjectsWhereDefault() As String
    Function GetObjectsWhereDefaultTranslated() As String
    Function GetObjectsWhereUser20() As String
    Function GetObjectsWhereUserTranslated20() As String
    Function GetObjectsWhereUser50() As String
    Function GetObjectsWhereUserTranslated50() As String
    Function GetParameters() As String
    Function GetParametersTranslated() As String
    Function GetParametersWithValuesQuery20() As String
    Function GetParametersWithValuesQueryTranslated20() As String
    Function GetParametersWithValuesQuery50() As String
    Function GetParametersWithValuesQueryTranslated50() As String
    ''' <summary>
    ''' GetProcedureFieldsTranslated has no plain counterpart in this interface.
    ''' </summary>
    Function GetProcedureFieldsTranslated() As String
    Function GetQueryForColumnTranslation() As String
    Function GetQueryForEventHandlers() As String
    Function GetQueryForObjectFormats() As String
    Function GetQueryForObjectFormatUpdate() As String
    Function GetQueryForObjectTranslation() As String
    Function GetQueryForParameterValues() As String
    Function GetQueryForQueryList() As String
    Function GetQueryForQueryListTranslated() As String
    Function GetSchemasCanCreateTable() As String
    ''' <summary>
    ''' SaveObjectFormat and GetParamList break the alphabetical order of the other members.
    ''' </summary>
    Function SaveObjectFormat() As String
    Function GetParamList() As String
End Interface
