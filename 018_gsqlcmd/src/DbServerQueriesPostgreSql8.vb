''' <summary>
''' Reuses all PostgreSQL queries except the eight Overridable object-list members, which it
''' replaces with PostgreSql8-prefixed resources. Interface calls on an instance of this class reach
''' these overrides. Every other member, including those returning Nothing, comes unchanged from
''' DbServerQueriesPostgreSql.
''' </summary>
Friend Class DbServerQueriesPostgreSql8
	Inherits DbServerQueriesPostgreSql

	Public Overrides Function GetObjectsDefault() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsDefault
	End Function

	Public Overrides Function GetObjectsDefaultTranslated() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsDefaultTranslated
	End Function

	Public Overrides Function GetObjectsUser50() As String
        Return My.Resources.ServerQueries.PostgreSql8GetObjectsUser50
    End Function

	Public Overrides Function GetObjectsUserTranslated50() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsUserTranslated50
	End Function

	Public Overrides Function GetObjectsWhereDefault() As String
        Return My.Resources.ServerQueries.PostgreSql8GetObjectsWhereDefault
    End Function

	Public Overrides Function GetObjectsWhereDefaultTranslated() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsWhereDefaultTranslated
	End Function

	Public Overrides Function GetObjectsWhereUser50() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsWhereUser50
	End Function

	Public Overrides Function GetObjectsWhereUserTranslated50() As String
		Return My.Resources.ServerQueries.PostgreSql8GetObjectsWhereUserTranslated50
	End Function

End Class
