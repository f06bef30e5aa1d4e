''' <summary>
''' Builds db queries from excel table rows.
''' </summary>
''' <remarks>
''' Do not use with loaded data, update/delete/select queries only for 1 record using primary/unique key.
''' </remarks>
Public Class DbQueryBuilderTable : Inherits DbQueryBuilderTableBase : Implements IDbQueryBuilder
	''' <summary>
	''' Each instance keeps its own copies of the server's row formats, so the constructor can strip
	''' " TOP(1)" from them without touching the server.
	''' </summary>
	Private InsertCommandFormat As String
	Private UpdateCommandFormat As String
	Private DeleteCommandFormat As String
	Public Property InverseArray As Boolean Implements IDbQueryBuilder.InverseArray
	Public Property InsertNulls As Boolean

	Private Fields As New List(Of DbQueryFieldBinding)
	''' <summary>
	''' True when loadedFieldColumns was supplied. DeleteQuery passes the negation of this flag to
	''' BuildDeleteQuery.
	''' </summary>
	Private HasLoadedData As Boolean

	Public Sub New(server As DbServer, queryObject As String, tableFields As IEnumerable(Of IDbQueryBuilderField), fieldColumns As IDictionary(Of String, Integer), loadedFieldColumns As IDictionary(Of String, Integer), values As IDictionary(Of String, Object), insertIdentity As Boolean)
		MyBase.New(server)
		If server Is Nothing Then Throw New ArgumentNullException("server")
		If tableFields Is Nothing Then Throw New ArgumentNullException("tableFields")
		If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")

		Me.QueryObject = server.GetCanonicObject(queryObject)
		Me.InsertCommandFormat = server.InsertRowFormat
		Me.UpdateCommandFormat = server.UpdateRowFormat
		Me.DeleteCommandFormat = server.DeleteRowFormat
		Me.HasLoadedData = (loadedFieldColumns IsNot Nothing)

		' InitializeFields fills Me.Fields from tableFields and the column maps. The key check
		' below depends on the IsPrimaryKey and IsIdentity flags set here.
		InitializeFields(server, tableFields, fieldColumns, loadedFieldColumns, values, insertIdentity, Me.Fields)

		' The first primary-key or identity field removes every " TOP(1)" from the update and
		' delete formats, and Exit For stops the search there because one key field is enough.
		' When no field is a key, the formats keep TOP(1).
		For Each field In Me.Fields
			If field.IsPrimaryKey OrElse field.IsIdentity Then
				' deleting/updating only 1 row
				Me.UpdateCommandFormat = Me.UpdateCommandFormat.Replace(" TOP(1)", "")
				Me.DeleteCommandFormat = Me.DeleteCommandFormat.Replace(" TOP(1)", "")
				Exit For
			End If
		Next
	End Sub

#Region "Add Command Query"
	''' <summary>
	''' Returns the base class's accumulated TotalQuery text.
	''' </summary>
	Public Overloads Function Query() As String Implements IDbQueryBuilder.Query
		Return MyBase.Query()
	End Function

	''' <summary>
	''' Gets or sets the count of table rows per single query (default = 0, no grouping).
	''' </summary>
	Public Overloads Property GroupSize As Integer Implements IDbQueryBuilder.GroupSize
		Get
			Return Me.BaseGroupSize
		End Get
		Set(ByVal value As Integer)
			Me.BaseGroupSize = value
		End Set
	End Property

	Public ReadOnly Property BatchCommands As System.Collections.Generic.IList(Of DbBatchCommand) Implements IDbQueryBuilder.BatchCommands
		Get
			' This builder produces only text through Query, so it never exposes batch commands.
			Return Nothing
		End Get
	End Property

	Public Overloads Function HasData() As Boolean Implements IDbQueryBuilder.HasData
		Return MyBase.HasData()
	End Function

	Public Sub InsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer) Implements IDbQueryBuilder.InsertQuery
		' Inverse orientation, InsertNulls and the fields all go to BuildInsertQuery. When the
		' result is Nothing or empty, the row adds no text and is not counted.
		Dim query As String = BuildInsertQuery(tableData, tableRow, Me.InverseArray, Me.Server, Me.QueryObject, Me.Fields, Me.InsertCommandFormat, Me.InsertNulls)
		If Not String.IsNullOrEmpty(query) Then
			Call IncrementCommandCount()
			Me.TotalQuery.Append(query)
		End If
	End Sub

	Public Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer) Implements IDbQueryBuilder.UpdateQuery
		UpdateQuery(tableData, tableRow, Nothing, 0)
	End Sub

	Public Sub UpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer) Implements IDbQueryBuilder.UpdateQuery
		If tableData Is Nothing Then Throw New ArgumentNullException("tableData")
		' loadedData may be Nothing: the two-argument overload passes it, and BuildUpdateQuery then
		' takes the key values from tableData.

		Dim query As String = BuildUpdateQuery(tableData, tableRow, loadedData, loadedRow, Me.InverseArray, Me.Server, Me.QueryObject, Me.Fields, Me.InsertCommandFormat, Me.UpdateCommandFormat, Me.InsertNulls)
		' Only non-empty statements raise the command count, so rows that produce no SQL do not
		' count toward grouping.
		If Not String.IsNullOrEmpty(query) Then
			Call IncrementCommandCount()
			Me.TotalQuery.Append(query)
		End If
	End Sub

	Public Sub DeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer) Implements IDbQueryBuilder.DeleteQuery
		If loadedData Is Nothing Then Throw New ArgumentNullException("loadedData")

		' A builder created without loadedFieldColumns passes True here, because the argument is
		' Not HasLoadedData.
		Dim query As String = BuildDeleteQuery(loadedData, loadedRow, Not HasLoadedData, Me.InverseArray, Me.Server, Me.QueryObject, Me.Fields, Me.DeleteCommandFormat)
		' As with insert and update, an empty result is neither counted nor appended.
		If Not String.IsNullOrEmpty(query) Then
			Call IncrementCommandCount()
			Me.TotalQuery.Append(query)
		End If
	End Sub
#End Region
End Class
