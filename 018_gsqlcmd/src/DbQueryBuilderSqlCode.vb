Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

''' <summary>
''' Builds select/stored procedure query from SQL code and excel parameters.
''' </summary>
Public NotInheritable Class DbQueryBuilderSqlCode : Implements IDbQueryBuilderProcedure
	Private Server As DbServer
	Private CommandText As String

	''' <summary>
	''' Creates query builder for select/stored procedure.
	''' </summary>
	Public Sub New(server As DbServer, commandText As String)
		If server Is Nothing Then Throw New ArgumentNullException("server")
		If commandText Is Nothing Then Throw New ArgumentNullException("commandText")

		Me.Server = server
		Me.CommandText = DbSqlHelper.FormatSqlLineEnd(commandText)
	End Sub

	''' <summary>
	''' Builds query by replacing paramerets with values.
	''' </summary>
	Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderProcedure.Query
		If values Is Nothing Then Throw New ArgumentNullException("values")

		Return ExpandDbCodeQuery(Me.Server, Me.CommandText, values)
	End Function


	''' <summary>
	''' Replaces @parameters within sql command with values based on parameter names.
	''' </summary>
	Public Shared Function ExpandDbCodeQuery(server As DbServer, commandText As String, values As IDictionary(Of String, Object)) As String
		If String.IsNullOrEmpty(commandText) Then Return commandText
		If server Is Nothing Then Throw New ArgumentNullException("server")
		If values Is Nothing Then Throw New ArgumentNullException("values")

		' Group 1 of the server pattern holds the parameter name with its prefix. The prefix
		' is stripped later to look up the value.
		Dim paramRegex As New Regex(server.SqlParameterPattern)
		Dim declares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim parameters As New List(Of String)
		Dim usedParameters As New HashSet(Of String)(StringComparer.Ordinal)
		Dim parameterName As String

		' The added space lets a pattern that needs a character after the name still match a
		' parameter at the very end of the text.
		For Each match As Match In paramRegex.Matches(commandText & " ")
			parameterName = match.Groups(1).Value

			' Only the first occurrence of a name decides its kind. A name that first appears
			' right after DECLARE is a local variable and is never replaced. Index > 7 leaves
			' room for the seven letters of DECLARE before the prefix.
			If Not declares.Contains(parameterName) AndAlso Not usedParameters.Contains(parameterName) Then
				'check if parameter is declared as variable inside command text and has alphanumeric name and is not system parameter
				If match.Groups(1).Index > 7 AndAlso commandText.Substring(0, match.Groups(1).Index - 1).TrimEnd(Nothing).EndsWith("DECLARE", StringComparison.OrdinalIgnoreCase) Then
					declares.Add(parameterName)
				Else
					parameters.Add(parameterName)
					usedParameters.Add(parameterName)
				End If
			End If
		Next

		' With no parameters the text is returned unchanged, and ReplaceSqlIsNull is not
		' applied.
		If parameters.Count = 0 Then Return commandText

		Dim query As String = commandText
		Dim value As Object = Nothing
		Dim sqlValue As String
		Dim canonicName As String

		For Each parameterFull As String In parameters
			canonicName = parameterFull.Replace("@", "").Replace(":", "")

			' A missing key and a Nothing value both become the literal NULL.
			If values.TryGetValue(canonicName, value) AndAlso value IsNot Nothing Then
				sqlValue = server.DataTypes.ExcelValueToSqlValueByType(value)
			Else
				sqlValue = "NULL"
			End If
			query = DbSqlParser.ReplaceParameterName(query, parameterFull, sqlValue)
		Next

		' replace isnull(null, val) right after null parameters
		query = DbSqlParser.ReplaceSqlIsNull(query)
		Return query
	End Function
End Class
