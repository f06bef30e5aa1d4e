''' <summary>
''' Builds db queries from excel table rows. Uses stored procedures.
''' </summary>
''' <remarks>
''' Do not use with loaded data, update/delete/select queries only for 1 record using primary/unique key.
''' </remarks>
Public Class DbQueryBuilderProcedures : Inherits DbQueryBuilderBase : Implements IDbQueryBuilder
	''' <summary>
	''' The getter reads the flag from the first command that exists, checked in the order insert,
	''' update, delete, and returns False when none was given. The setter writes the same value to
	''' every command that exists, so all of them index the data array the same way.
	''' </summary>
	Public Property InverseArray As Boolean Implements IDbQueryBuilder.InverseArray
		Get
			If InsertCommand IsNot Nothing Then
				Return InsertCommand.InverseArray
			ElseIf UpdateCommand IsNot Nothing Then
				Return UpdateCommand.InverseArray
			ElseIf DeleteCommand IsNot Nothing Then
				Return DeleteCommand.InverseArray
			Else
				Return False
			End If
		End Get
		Set(value As Boolean)
			If InsertCommand IsNot Nothing Then
				InsertCommand.InverseArray = value
			End If
			If UpdateCommand IsNot Nothing Then
				UpdateCommand.InverseArray = value
			End If
			If DeleteCommand IsNot Nothing Then
				DeleteCommand.InverseArray = value
			End If
		End Set
	End Property

	''' <summary>
	''' Set only by the constructor, which accepts Nothing for any of the three; only InverseArray
	''' checks them for Nothing.
	''' </summary>
	Private InsertCommand As IDbQueryBuilderTableProcedure
	Private UpdateCommand As IDbQueryBuilderTableProcedure
	Private DeleteCommand As IDbQueryBuilderTableProcedure

	Public Sub New(server As DbServer, insertProcedure As IDbQueryBuilderTableProcedure, updateProcedure As IDbQueryBuilderTableProcedure, deleteProcedure As IDbQueryBuilderTableProcedure)
		MyBase.New(server)
		Me.InsertCommand = insertProcedure
		Me.UpdateCommand = updateProcedure
		Me.DeleteCommand = deleteProcedure
	End Sub


#Region "Add Command Query"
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

	''' <summary>
	''' The text comes from the base class's TotalQuery, which the insert, update and delete methods
	''' below append to.
	''' </summary>
	Public Overloads Function Query() As String Implements IDbQueryBuilder.Query
		Return MyBase.Query()
	End Function

	Public ReadOnly Property BatchCommands As System.Collections.Generic.IList(Of DbBatchCommand) Implements IDbQueryBuilder.BatchCommands
		Get
			' This builder produces only query text through Query, so it never exposes batch
			' commands.
			Return Nothing
		End Get
	End Property

	Public Overloads Function HasData() As Boolean Implements IDbQueryBuilder.HasData
		Return MyBase.HasData()
	End Function

	Public Sub InsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer) Implements IDbQueryBuilder.InsertQuery
		' The command is counted before its text is appended, and it is counted even when the
		' procedure returns an empty string.
		Call IncrementCommandCount()
		Me.TotalQuery.Append(Me.InsertCommand.Query(tableData, tableRow))
	End Sub

	Public Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer) Implements IDbQueryBuilder.UpdateQuery
		UpdateQuery(tableData, tableRow, Nothing, 0)
	End Sub

	''' <summary>
	''' loadedData and loadedRow are ignored, so the update procedure takes both its key and its new
	''' values from the tableData row.
	''' </summary>
	Public Sub UpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer) Implements IDbQueryBuilder.UpdateQuery
		Call IncrementCommandCount()
		Me.TotalQuery.Append(Me.UpdateCommand.Query(tableData, tableRow))
	End Sub

	Public Sub DeleteQuery(ByVal loadedData As Object(,), ByVal loadedRow As Integer) Implements IDbQueryBuilder.DeleteQuery
		Call IncrementCommandCount()
		' The delete procedure reads the loaded row with the column mapping it was built with.
		Me.TotalQuery.Append(Me.DeleteCommand.Query(loadedData, loadedRow))
	End Sub
#End Region
End Class
