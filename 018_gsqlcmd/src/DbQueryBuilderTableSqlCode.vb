Option Explicit On
Option Strict On

Imports System.Text.RegularExpressions

''' <summary>
''' Builds query from stored procedure code and db table row values.
''' </summary>
Public Class DbQueryBuilderTableSqlCode : Implements IDbQueryBuilderTableProcedure
	Private Server As DbServer
	Private CommandText As String
	''' <summary>
	''' Holds only the parameters filled per row: table columns and rownum/rownum2. All other
	''' parameters are written into CommandText once, in the constructor.
	''' </summary>
	Private Parameters As New List(Of ParameterBinding)
	Public Property InverseArray As Boolean Implements IDbQueryBuilderTableProcedure.InverseArray

	Private Class ParameterBinding
		Public Property Name As String
		Friend TableColumn As Integer
	End Class

	''' <summary>
	''' Create query builder from stored procedure code for db table row values.
	''' </summary>
	Public Sub New(server As DbServer, commandText As String, fieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object))
		If server Is Nothing Then Throw New ArgumentNullException("server")
		If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")

		Me.Server = server
		' With empty command text, CommandText stays Nothing and no parameters are bound.
		If String.IsNullOrEmpty(commandText) Then Return

		' The trailing newline keeps each generated statement on its own line when queries are
		' appended one after another.
		Me.CommandText = DbSqlHelper.FormatSqlCommandEnd(commandText).TrimEnd(Nothing) & vbNewLine
		Dim paramRegex As New Regex(server.SqlParameterPattern)
		Dim declares As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim parameterNames As New List(Of String)
		Dim usedParameters As New HashSet(Of String)(StringComparer.Ordinal)
		Dim parameterName As String

		For Each match As Match In paramRegex.Matches(commandText & " ")
			parameterName = match.Groups(1).Value

			If Not declares.Contains(parameterName) AndAlso Not usedParameters.Contains(parameterName) Then
				'check if parameter is declared as variable inside command text and has alphanumeric name and is not system parameter
				If match.Groups(1).Index > 7 AndAlso commandText.Substring(0, match.Groups(1).Index - 1).TrimEnd(Nothing).EndsWith("DECLARE", StringComparison.OrdinalIgnoreCase) Then
					declares.Add(parameterName)
				Else
					parameterNames.Add(parameterName)
					usedParameters.Add(parameterName)
				End If
			End If
		Next

		' Walking the sorted list backwards replaces longer names before their prefixes. For
		' example, @id2 is replaced before @id, so replacing @id cannot corrupt @id2.
		parameterNames.Sort() ' to allow query buildar skip optional parameters and rely on last ones

		Dim valueColumn As Integer = 0
		Dim value As Object = Nothing
		Dim sqlValue As String = Nothing
		Dim canonicName As String

		' add parameters and remove constant (extra) parameters from command text
		For i As Integer = parameterNames.Count - 1 To 0 Step -1
			canonicName = parameterNames(i).Replace("@", "").Replace(":", "")

			' Lookup order is table column, then named value, then rownum/rownum2, else NULL.
			' A column with the same name wins over a value.
			If fieldColumns.TryGetValue(canonicName, valueColumn) Then
				Parameters.Add(New ParameterBinding)
				With Parameters(Parameters.Count - 1)
					.Name = parameterNames(i)
					.TableColumn = valueColumn
				End With
			Else
				If values IsNot Nothing AndAlso values.TryGetValue(canonicName, value) Then
					sqlValue = server.DataTypes.ExcelValueToSqlValueByType(value)
				ElseIf String.Equals(canonicName, "rownum", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(canonicName, "rownum2", StringComparison.OrdinalIgnoreCase) Then
					Parameters.Add(New ParameterBinding)
					With Parameters(Parameters.Count - 1)
						.Name = parameterNames(i)
						' -2 marks a row-number parameter. Query fills it with row - 1, so row
						' 5 gives 4, and rownum and rownum2 get the same number.
						.TableColumn = -2
					End With
					Continue For
				Else
					sqlValue = "NULL"
				End If

				' remove unused constant parameters
				Me.CommandText = DbSqlParser.ReplaceParameterName(Me.CommandText, parameterNames(i), sqlValue)
			End If
		Next
	End Sub

	''' <summary>
	''' Builds query by replacing paramerets with values.
	''' </summary>
	Public Function Query(data As Object(,), row As Integer) As String Implements IDbQueryBuilderTableProcedure.Query
		If data Is Nothing Then Throw New ArgumentNullException("data")

		Dim sql As String = Me.CommandText
		Dim value As String = Nothing

		For i As Integer = 0 To Parameters.Count - 1
			With Parameters(i)
				If .TableColumn = -2 Then
					value = Me.Server.DataTypes.ExcelValueToSqlValueByType(row - 1)
				Else
					' InverseArray switches indexing to data(column, row) for arrays whose
					' first dimension holds the fields.
					If InverseArray Then
						value = Me.Server.DataTypes.ExcelValueToSqlValueByType(data(.TableColumn, row))
					Else
						value = Me.Server.DataTypes.ExcelValueToSqlValueByType(data(row, .TableColumn))
					End If
				End If
				sql = DbSqlParser.ReplaceParameterName(sql, .Name, value)
			End With
		Next

		' replace isnull(null, val) right after null parameters
		sql = DbSqlParser.ReplaceSqlIsNull(sql)
		Return sql
	End Function
End Class
