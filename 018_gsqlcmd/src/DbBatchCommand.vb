Option Explicit On

''' <summary>
''' Represents SQL DbCommand with parameters for batch command execution,
''' when command executes for all rows in DataTable.
''' </summary>
''' <remarks></remarks>
Public Class DbBatchCommand
	''' <summary>
	''' Database server for this batch command.
	''' </summary>
	''' <remarks></remarks>
	Public ReadOnly Property Server As DbServer
		Get
			Return _Server
		End Get
	End Property
	Private _Server As DbServer

	''' <summary>
	''' Gets template SQL command string with parameter placeholders;
	''' for example DbCommand.CommandText of this property will be "Update Tab1 Set Col1=@P0, Col2=@P1".
	''' </summary>
	''' <remarks></remarks>
	Public ReadOnly Property CommandTextFormat As String
		Get
			Return _CommandTextFormat
		End Get
	End Property
	Private _CommandTextFormat As String

	''' <summary>
	''' Gets or sets SQL command as string format with placesholders in format {0}, {1} etc.
	''' </summary>
	''' <remarks></remarks>
	Public Property SqlCommandFormat As String
		Get
			Return _SqlCommandFormat
		End Get
		Set(value As String)
			_SqlCommandFormat = value
			' CommandTextFormat is always derived from this value, so the two always match. For
			' example, "Col1={0}" becomes "Col1=@P0".
			_CommandTextFormat = GetCommandTextFromSqlCommand(value)
		End Set
	End Property
	Private _SqlCommandFormat As String

	''' <summary>
	''' DbCommand parameters.
	''' </summary>
	Friend ReadOnly Property Parameters As IList(Of BatchCommandParameter)
		Get
			Return _Parameters
		End Get
	End Property
	Private _Parameters As New List(Of BatchCommandParameter)

	Public Sub New(server As DbServer, capacity As Integer)
		Me._Server = server
		Me._Capacity = capacity
	End Sub

	''' <summary>
	''' Add one parameter for a command.
	''' </summary>
	''' <param name="parameterName"></param>
	''' <param name="dataTypeProperties"></param>
	''' <param name="tableColumn"></param>
	''' <remarks>Parameters must be added in exact order for the command execution
	''' when order of added sql command parameters are the same as order of
	''' parameters in command string.
	''' Command string is based on the other DbBatchCommand property SqlCommandFormat,
	''' in that property all parameters should be replaced with {n} format strings.
	''' </remarks>
	Public Sub AddParameter(parameterName As String, dataTypeProperties As DbDataTypeProperties, _
		tableColumn As Integer)
		Dim p = New BatchCommandParameter() With {
			.ParameterName = parameterName,
			.DataTypeProperties = dataTypeProperties,
			.TableColumn = tableColumn}
		' The position in this list is the n in {n} and @Pn. Parameters must be added before the
		' first AddData, because the data array width is fixed then.
		_Parameters.Add(p)
	End Sub

	''' <summary>
	''' Gets internal table of command call parameters.
	''' </summary>
	''' <remarks></remarks>
	Private _Data As Object(,)

	Private _Capacity As Integer = 0
	Private _RowCount As Integer = 0

	Public Sub AddData(tableData As Object(,), tableRow As Integer)
		If tableData Is Nothing Then Exit Sub
		' Data is stored as parameter by row because ReDim Preserve can only change the last
		' dimension. That lets rows grow while keeping earlier values.
		If _RowCount = 0 Then
			' Init data
			ReDim _Data(0 To _Parameters.Count - 1, 0 To _Capacity - 1)
		End If
		If _RowCount + 1 >= _Capacity Then
			' Growth happens one row before the array is full. For example, with capacity 10 it
			' grows to 110 when the row count reaches 9.
			_Capacity += 100
			' Redim array
			ReDim Preserve _Data(0 To _Parameters.Count - 1, 0 To _Capacity - 1)
		End If
		For col = 0 To _Parameters.Count - 1
			_Data(col, _RowCount) = tableData(tableRow, _Parameters(col).TableColumn)
		Next
		_RowCount += 1
	End Sub

	Public ReadOnly Property RowCount As Integer
		Get
			Return _RowCount
		End Get
	End Property

	Public Sub PrepareCommand(command As Common.DbCommand)
		If command Is Nothing Then Exit Sub
		' Parameters are created by position as @P0, @P1 and so on, not by ParameterName. This
		' matches the text derived from SqlCommandFormat.
		command.Parameters.Clear()
		command.CommandText = Me.CommandTextFormat
		For col = 0 To Me.Parameters.Count - 1
			' Prepare DbCommand for batch command,
			' define parameters
			Dim p = command.CreateParameter()
			p.ParameterName = String.Format(
				Globalization.CultureInfo.InvariantCulture,
				"@P{0}", col)
			p.DbType = Me.Parameters(col).DataTypeProperties.DbType
			p.Direction = Data.ParameterDirection.Input
			command.Parameters.Add(p)
		Next
	End Sub

	Public Sub SetValues(command As Common.DbCommand, row As Integer)
		If command Is Nothing Then Exit Sub
		' Rows outside the filled range are ignored, and the command keeps its previous values.
		If row < 0 OrElse row > _RowCount - 1 Then Exit Sub
		' Set batch command parameters
		For col = 0 To _Parameters.Count - 1
			' Values are set by index, so PrepareCommand must have been called on this same
			' command first.
			command.Parameters(col).Value = _Data(col, row)
		Next
	End Sub

	Public Function GetSqlCommand(row As Integer) As String
		If row < 0 OrElse row > _RowCount - 1 Then
			Return Nothing
		End If
		Dim valueParams As New List(Of String)
		For col = 0 To _Parameters.Count - 1
			Dim value As Object = _Data(col, row)
			Dim valueString As String = _Server.DataTypes.ExcelValueToSqlValue(
				value, _Parameters(col).DataTypeProperties, True)
			valueParams.Add(valueString)
		Next
		' Each stored value is turned into SQL text and placed into its {n}, which gives a script
		' line for a single row.
		Return String.Format(Globalization.CultureInfo.InvariantCulture, _SqlCommandFormat, valueParams.ToArray)
	End Function

	Friend Shared Function GetCommandTextFromSqlCommand(sqlCommand As String) As String
		If String.IsNullOrEmpty(sqlCommand) Then Return sqlCommand
		Return Text.RegularExpressions.Regex.Replace(
			sqlCommand, "{(\d+)}", "@P$1",
			Text.RegularExpressions.RegexOptions.Singleline)
	End Function

	Friend Shared Function GetSqlCommandFromCommandText(command As String) As String
		If String.IsNullOrEmpty(command) Then Return command
		' Every question mark is counted as a placeholder, wherever it appears. For example, "Set
		' A=?, B=?" becomes "Set A={0}, B={1}".
		Dim args() As String = command.Split("?"c)
		Dim sb As New Text.StringBuilder : sb.Append(args(0))
		For k = 1 To args.Length - 1
			sb.AppendFormat("{{{0}}}", k - 1)
			sb.Append(args(k))
		Next
		Return sb.ToString
	End Function

	Friend Class BatchCommandParameter
		Public Property ParameterName As String
		Public Property DataTypeProperties As DbDataTypeProperties
		Public Property TableColumn As Integer
	End Class

End Class
