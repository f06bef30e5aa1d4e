' Formats a stored procedure call for one data row. Each input parameter becomes a name followed
' by its SQL value, and the pairs are joined with commas. The constructor resolves every parameter
' once: bound to a data column through fieldColumns, or given a fixed value from values, the row
' number for rownum and rownum2, or NULL. Query converts the bound values of each row with the
' server's ExcelValueToSqlValue and skips output parameters. ExecuteFormat receives the canonical
' procedure name as {0} and the parameter list as {1}.
Imports System.Text
Imports System.Globalization
Imports System.Collections.Generic

Public Class DbQueryBuilderTableProcedure
    Implements IDbQueryBuilderTableProcedure

    Private Server As DbServer
    Private ObjectName As String
    Private Parameters As New List(Of ParameterBinding)
    Private ExecuteFormat As String
    Private IsOdbcFormat As Boolean

    ''' <summary>
    ''' When True, data is indexed (column, row) instead of (row, column).
    ''' </summary>
    Public Property InverseArray As Boolean Implements IDbQueryBuilderTableProcedure.InverseArray


    Public Sub New(ByVal server As DbServer, _
                   ByVal executeFormat As String, _
                   ByVal procedureName As String, _
                   ByVal procedureType As String, _
                   ByVal parameters As IEnumerable(Of IDbQueryBuilderField), _
                   ByVal fieldColumns As IDictionary(Of String, Integer), _
                   ByVal values As IDictionary(Of String, Object))
        If server Is Nothing Then Throw New ArgumentNullException("server")
        If executeFormat Is Nothing Then Throw New ArgumentNullException("executeFormat")
        If fieldColumns Is Nothing Then Throw New ArgumentNullException("fieldColumns")

        Me.Server = server
        Me.ObjectName = server.GetCanonicObject(procedureName)
        Me.ExecuteFormat = executeFormat
        Dim ParameterNameFormat As String = server.ParameterNameFormat
        Me.IsOdbcFormat = executeFormat.IndexOf("{CALL", StringComparison.OrdinalIgnoreCase) >= 0
        ' An ODBC {CALL ...} format takes values by position, so the empty name format makes every
        ' SqlName an empty string.
        If Me.IsOdbcFormat Then ParameterNameFormat = String.Empty

        If parameters IsNot Nothing Then
            Dim ColumnIndex As Integer = 0
            Dim FieldValue As Object = Nothing

            For Each Field As IDbQueryBuilderField In parameters
                Me.Parameters.Add(New ParameterBinding)
                With Me.Parameters(Me.Parameters.Count - 1)
                    .SqlName = String.Format(CultureInfo.InvariantCulture, ParameterNameFormat, Field.Name)
                    .DataTypeProperties = Field.DataTypeProperties
                    .IsOutputParameter = Field.IsOutputParameter
                    .TableColumn = -1

                    ' On PostgreSQL each value is cast to the parameter's declared type, for
                    ' example {0}::integer.
                    If server.ServerType = DbServerType.PostgreSQL Then
                        .ValueFormat = "{0}::" & Field.DataType
                    End If

                    If fieldColumns.TryGetValue(Field.Name, ColumnIndex) Then
                        ' La variable esta enlazada a una columna de los datos del buffer
                        .TableColumn = ColumnIndex
                    ElseIf values IsNot Nothing AndAlso values.TryGetValue(Field.Name, FieldValue) Then
                        ' La variable existe en el diccionario
                        .CommonSQLValue = server.DataTypes.ExcelValueToSqlValue(FieldValue, .DataTypeProperties, True)
                    Else
                        ' A rownum or rownum2 parameter found neither in the data nor in values is
                        ' marked -2, and Query fills it from the row index, so its NULL value is
                        ' never used.
                        If String.Equals(Field.Name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Field.Name, "rownum2", StringComparison.OrdinalIgnoreCase) Then
                            .TableColumn = -2
                        End If
                        ' La variable se inicializa con NULL
                        .CommonSQLValue = "NULL"
                    End If
                End With

            Next Field
        End If

    End Sub

    ''' <summary>
    ''' Builds the call text for one row; row indexes the data array directly.
    ''' </summary>
    Public Function Query(ByVal data As Object(,), _
                          ByVal row As Integer) As String Implements IDbQueryBuilderTableProcedure.Query
        If data Is Nothing Then Throw New ArgumentNullException("data")

        Dim ParameterList As New StringBuilder
        Dim SqlValue As String

        For Each Parameter As ParameterBinding In Me.Parameters
            If Not Parameter.IsOutputParameter Then
                If ParameterList.Length > 0 Then ParameterList.Append(", ")
                If Parameter.TableColumn < 0 Then
                    If Parameter.TableColumn = -2 Then
                        ' The row number given is row - 1, so row 1 yields 0.
                        SqlValue = Me.Server.DataTypes.ExcelValueToSqlValue(row - 1, Parameter.DataTypeProperties, True)

                    Else
                        SqlValue = Parameter.CommonSQLValue
                    End If
                Else
                    If Me.InverseArray Then
                        SqlValue = Me.Server.DataTypes.ExcelValueToSqlValue(data(Parameter.TableColumn, row), Parameter.DataTypeProperties, True)
                    Else
                        SqlValue = Me.Server.DataTypes.ExcelValueToSqlValue(data(row, Parameter.TableColumn), Parameter.DataTypeProperties, True)
                    End If
                End If
                ' The value follows SqlName directly, so any separator between name and value must
                ' come from ParameterNameFormat.
                ParameterList.Append(Parameter.SqlName)
                If Parameter.ValueFormat Is Nothing Then
                    ParameterList.Append(SqlValue)
                Else
                    ParameterList.AppendFormat(CultureInfo.InvariantCulture, Parameter.ValueFormat, SqlValue)
                End If
            End If
        Next Parameter

        Return String.Format(CultureInfo.InvariantCulture, Me.ExecuteFormat, Me.ObjectName, ParameterList.ToString())
    End Function


    ''' <summary>
    ''' Settings per parameter, resolved once in the constructor. TableColumn holds a data column
    ''' index, -1 for a fixed or NULL value, or -2 for the row number.
    ''' </summary>
    Private Class ParameterBinding
        Public Property SqlName As String
        Friend DataTypeProperties As DbDataTypeProperties
        Friend IsOutputParameter As Boolean
        Friend TableColumn As Integer
        Friend Property CommonSQLValue As String
        Friend ValueFormat As String
    End Class


End Class
