' Shared routines that drain an IDataReader into whatever container the generic context argument
' holds: a DataTable, a delegate, a fixed-width text grid, a list, a single value or a
' two-dimensional object array. Each routine casts context through Object to the concrete type it
' expects, so the caller must pair the method with a matching T or the cast throws. Except for the
' delegate form, each routine advances the reader itself, and DbDataReaderToObject reads only the
' first row. The array and single-value routines hand back their result by replacing context
' through ByRef, while the others fill the object passed in.
Imports System.Text
Imports System.Data
Imports System.Globalization

Public NotInheritable Class DbDataReaders

    ''' <summary>
    ''' A private constructor and only shared members mean the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to DataTable
    ''' </summary>
    ''' <typeparam name="T">DataTable</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToDataTable(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader Is Nothing Then
            Throw New ArgumentNullException("reader")
        End If
        If context Is Nothing Then
            Throw New ArgumentNullException("context")
        End If

        ' The double cast through Object turns an unconstrained T into a DataTable, so any other T
        ' fails here with InvalidCastException.
        Dim dt As DataTable = DirectCast(DirectCast(context, Object), DataTable)
        dt.Columns.Clear()

        For i As Integer = 0 To reader.FieldCount - 1

            Dim columnType As Type = reader.GetFieldType(i)
            Dim dtcolumn As DataColumn = Nothing
            Try
                ' When a provider reports no field type, the column falls back to the DataColumn
                ' default type of String.
                If columnType Is Nothing Then
                    dtcolumn = New DataColumn(reader.GetName(i))
                Else
                    dtcolumn = New DataColumn(reader.GetName(i), columnType)
                End If
                ' Readers can return repeated names, for example two columns both called id; the
                ' second becomes id1 and a third becomes id2, with suffixes tried from 1 to 10000.
                If dt.Columns.Contains(dtcolumn.ColumnName) Then
                    For v As Integer = 1 To 10000
                        If Not dt.Columns.Contains(dtcolumn.ColumnName & v.ToString("D", CultureInfo.InvariantCulture)) Then
                            dtcolumn.ColumnName = dtcolumn.ColumnName & v.ToString("D", CultureInfo.InvariantCulture)
                            Exit For
                        End If
                    Next
                    ' If every suffix is taken, the column is skipped and the Finally block
                    ' disposes the unused DataColumn.
                    If dt.Columns.Contains(dtcolumn.ColumnName) Then
                        Continue For
                    End If
                End If
                dt.Columns.Add(dtcolumn)
                ' Clearing the local marks the column as owned by the table, so Finally does not
                ' dispose it.
                dtcolumn = Nothing
            Finally
                If dtcolumn IsNot Nothing Then
                    dtcolumn.Dispose()
                End If
            End Try
        Next

        Dim lstatus As LoadOption = LoadOption.OverwriteChanges
        ' OverwriteChanges sets both current and original values, so rows load as unchanged; the
        ' handler lets Load continue after a fill error instead of throwing.
        dt.Load(reader, lstatus, AddressOf DbDataReaderLoadHandler)

    End Sub

    Private Shared Sub DbDataReaderLoadHandler(ByVal sender As Object, ByVal e As FillErrorEventArgs)
        e.Continue = True
    End Sub

    ''' <summary>
    ''' Pass line by line sql result to Action(Of DbDataReader) delegate
    ''' </summary>
    ''' <typeparam name="T">Action(Of DbDataReader)</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderByAction(Of T)(ByVal reader As IDataReader, ByRef context As T)
        ' No null check is made here; the action receives the reader as it is and does its own
        ' reading.
        Dim action As Action(Of IDataReader) = DirectCast(DirectCast(context, Object), Action(Of IDataReader))
        action.Invoke(reader)
    End Sub

    ''' <summary>
    ''' convert DbDataReader to string
    ''' </summary>
    ''' <typeparam name="T">StringBuilder</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToStringBuilder(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader IsNot Nothing Then
            Dim sBuilder As StringBuilder = DirectCast(DirectCast(context, Object), StringBuilder)
            Dim SchemaHeader As New StringBuilder()
            Dim FormatList As New List(Of String)
            ' The cap limits both column width and printed value length to 10 characters.
            Dim maxSize As Integer = 10
            Dim schema As DataTable
            schema = reader.GetSchemaTable()
            If schema IsNot Nothing Then
                For Each row As DataRow In schema.Rows
                    Dim colSize As Integer = CInt(row("ColumnSize"))
                    Dim colName As String = CStr(row("ColumnName"))
                    Dim colSqlAlias As String
                    Dim colSqlType As String
                    colSqlType = If(TypeOf row("DataType") Is Type, DirectCast(row("DataType"), Type).FullName, CStr(row("DataType")))
                    ' Width is the larger of ColumnSize and the name length, then capped at 10;
                    ' ColumnSize 50 with the name Description gives 10, and ColumnSize 4 with the
                    ' name id gives 4.
                    If colName.Length > colSize Then
                        colSize = colName.Length
                    End If
                    If colSize > maxSize Then
                        colSize = maxSize
                    End If
                    ' Text and binary columns get a left-aligned format and all others a
                    ' right-aligned one; every format ends with a space that separates the
                    ' columns.
                    If colSqlType = "System.String" OrElse colSqlType = "System.Byte[]" Then
                        colSqlAlias = "{0,-" & colSize.ToString(CultureInfo.InvariantCulture) & "} "
                    Else
                        colSqlAlias = "{0," & colSize.ToString(CultureInfo.InvariantCulture) & "} "
                    End If
                    ' FormatList is indexed by field ordinal when rows print, so it holds one
                    ' entry per schema row, in schema order.
                    FormatList.Add(colSqlAlias)

                    sBuilder.Append(String.Format(CultureInfo.InvariantCulture, colSqlAlias, colName))
                    ' Each dash run matches the column width so the header underline lines up with
                    ' the values.
                    SchemaHeader.Append("-"c, colSize)
                    SchemaHeader.Append(" ")
                Next
                sBuilder.AppendLine()
                sBuilder.AppendLine(SchemaHeader.ToString())
            End If
            Dim v As [Object]
            While reader.Read()
                For i As Integer = 0 To reader.FieldCount - 1
                    If reader.IsDBNull(i) Then
                        ' A null value prints as blank padding of the column width.
                        sBuilder.AppendFormat(FormatList(i), "")
                    Else
                        v = reader.GetValue(i)
                        Dim vType As String = v.GetType.ToString()
                        If vType = "System.Byte[]" Then

                            ' Binary values become hex first, so bytes 1, 2 and 255 give 0x0102FF.
                            v = "0x" & BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "")
                        End If

                        ' Mid keeps the first maxSize characters, so a 12-character 0x0102FF03A4
                        ' prints as 0x0102FF03.
                        sBuilder.AppendFormat(FormatList(i), Mid(v.ToString(), 1, maxSize))
                    End If
                Next
                sBuilder.AppendLine()
            End While
        End If
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to Object list
    ''' </summary>
    ''' <typeparam name="T">List(Of Object)</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToObjectList(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader IsNot Nothing Then
            ' Only the first column is read, and nulls are skipped, so the list can be shorter
            ' than the row count; items are appended after whatever the list already holds.
            Dim v As IList(Of Object) = DirectCast(DirectCast(context, Object), IList(Of Object))
            While reader.Read()
                If reader.IsDBNull(0) = False Then
                    v.Add(reader.GetValue(0))
                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to String list
    ''' </summary>
    ''' <typeparam name="T">List(Of String)</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToStringList(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader IsNot Nothing Then
            Dim v As IList(Of String) = DirectCast(DirectCast(context, Object), IList(Of String))
            While reader.Read()
                If reader.IsDBNull(0) = False Then
                    ' Each value is converted with its own ToString, so numbers and dates follow
                    ' the current culture.
                    v.Add(reader.GetValue(0).ToString())
                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to 1-record object
    ''' </summary>
    ''' <typeparam name="T">1-record object</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks>custom object can be used as T.</remarks>
    Public Shared Sub DbDataReaderToObject(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader Is Nothing Then
            ' A null reader resets context to Nothing, which is the default of T, such as zero for
            ' a numeric T.
            context = DirectCast(DirectCast(Nothing, Object), T)
            Return
        End If
        ' Only the first column of the first row is taken; if there are no rows, context keeps its
        ' incoming value.
        If reader.Read() Then
            context = CType(reader.GetValue(0), T)
        End If
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to Object array
    ''' </summary>
    ''' <typeparam name="T">Object(,)</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToArray(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader IsNot Nothing Then
            ' ld is the index of the last filled row; row 0 holds the column names, so data row k
            ' sits at index k.
            Dim ld As Integer = -1
            Dim cCols As Integer = reader.FieldCount
            Dim cRows As Integer = 1000
            ' The array is laid out fields by rows because ReDim Preserve can resize only the last
            ' dimension; capacity starts at 1000 rows.
            Dim newArr As [Object](,) = New [Object](cCols - 1, cRows - 1) {}

            ld += 1
            For i As Integer = 0 To cCols - 1
                newArr(i, ld) = reader.GetName(i)
            Next

            Dim v As [Object]
            Dim dt As DateTime
            Dim oaDate As DateTime = New DateTime(1899, 12, 30)
            Dim ts As TimeSpan

            While reader.Read()
                ld += 1
                ' Capacity grows in steps of 1000: with 2500 data rows it goes from 1000 to 2000
                ' to 3000, and the final trim leaves 2501 rows including the header.
                If ld = cRows Then
                    cRows += 1000
                    ReDim Preserve newArr(cCols - 1, cRows - 1)
                End If
                For i As Integer = 0 To cCols - 1
                    Try
                        v = reader.GetValue(i)
                        ' Null cells are left as Nothing in the array.
                        If System.DBNull.Value.Equals(v) OrElse v Is Nothing Then
                            Continue For
                        End If
                    Catch ex As Exception
                        Dim exType As String = ex.[GetType]().ToString()
                        ' Only these two conversion exception types, matched by their type name,
                        ' leave the cell empty; any other error is rethrown.
                        If exType = "MySql.Data.Types.MySqlConversionException" OrElse exType = "MySqlConnector.MySqlConversionException" Then
                            Continue For
                        End If
                        Throw

                    End Try
                    Dim value_string As String = v.GetType().ToString()
                    Select Case value_string
                        Case "System.DateTime"
                            dt = CType(v, DateTime)
                            ' A DateTime whose date is 1899-12-30, day zero of OLE Automation
                            ' dates, is stored as its OA double, which is just the fraction of a
                            ' day: 06:00 gives 0.25.
                            If dt.Date = oaDate Then
                                newArr(i, ld) = dt.ToOADate()
                            Else
                                newArr(i, ld) = dt
                            End If

                        Case "System.String"
                            newArr(i, ld) = v

                        Case "System.TimeSpan"
                            ts = DirectCast(v, TimeSpan)
                            ' This format drops the days, so 1.02:03:04 becomes 02:03:04.
                            newArr(i, ld) = ts.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
                            Exit Select
                        Case "System.Guid"
                            newArr(i, ld) = DirectCast(v, Guid).ToString()
                            Exit Select
                        Case Else
                            newArr(i, ld) = v

                    End Select
                Next
            End While
            ' The trim removes spare capacity; with no data rows, only the header row remains.
            ReDim Preserve newArr(cCols - 1, ld)
            context = DirectCast(DirectCast(newArr, Object), T)
        End If
    End Sub

    ''' <summary>
    ''' Convert DbDataReader to Object array with _RowNum column
    ''' </summary>
    ''' <typeparam name="T">object(,)</typeparam>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub DbDataReaderToArrayWithRowNumbers(Of T)(ByVal reader As IDataReader, ByRef context As T)
        If reader IsNot Nothing Then
            Dim ld As Integer = -1
            Dim cCols As Integer = reader.FieldCount
            Dim cRows As Integer = 1000
            ' The layout is the same as in DbDataReaderToArray plus a leading _RowNum column,
            ' which is why the upper bound is cCols and field i is stored at column i + 1.
            Dim newArr As [Object](,) = New [Object](cCols, cRows - 1) {}

            ld += 1
            newArr(0, ld) = "_RowNum"
            For i As Integer = 0 To cCols - 1
                newArr(i + 1, ld) = reader.GetName(i)
            Next

            Dim v As [Object]
            Dim dt As DateTime
            Dim oaDate As DateTime = New DateTime(1899, 12, 30)
            Dim ts As TimeSpan

            While reader.Read()
                ld += 1
                If ld = cRows Then
                    cRows += 1000
                    ReDim Preserve newArr(cCols, cRows - 1)
                End If
                ' ld is 1 for the first data row, so row numbers start at 0 and the third row gets
                ' 2.
                newArr(0, ld) = ld - 1

                For i As Integer = 0 To cCols - 1
                    Try
                        v = reader.GetValue(i)
                        If System.DBNull.Value.Equals(v) OrElse v Is Nothing Then
                            Continue For
                        End If
                    Catch ex As Exception
                        Dim exType As String = ex.[GetType]().ToString()
                        If exType = "MySql.Data.Types.MySqlConversionException" OrElse exType = "MySqlConnector.MySqlConversionException" Then
                            Continue For
                        End If
                        Throw

                    End Try
                    Dim value_string As String = v.GetType().ToString()
                    Select Case value_string
                        Case "System.DateTime"
                            dt = CType(v, DateTime)
                            If dt.Date = oaDate Then
                                newArr(i + 1, ld) = dt.ToOADate()
                            Else
                                newArr(i + 1, ld) = dt
                            End If
                        Case "System.String"
                            newArr(i + 1, ld) = v

                        Case "System.TimeSpan"
                            ts = DirectCast(v, TimeSpan)
                            newArr(i + 1, ld) = ts.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
                        Case "System.Guid"
                            newArr(i + 1, ld) = DirectCast(v, Guid).ToString()
                        ' These provider date types are reached through late binding by member
                        ' name, so no compile-time reference to them is needed; the DateTime from
                        ' GetDateTime is stored without the OA conversion used above.
                        Case "MySql.Data.Types.MySqlDateTime"
                            If CBool(CallByName(v, "IsNull", CallType.Get)) Then
                                Continue For
                            End If
                            newArr(i + 1, ld) = CallByName(v, "GetDateTime", CallType.Method)
                        Case "MySqlConnector.MySqlDateTime"
                            ' MySqlConnector names the check IsValidDateTime; a zero date is left empty.
                            If Not CBool(CallByName(v, "IsValidDateTime", CallType.Get)) Then
                                Continue For
                            End If
                            newArr(i + 1, ld) = CallByName(v, "GetDateTime", CallType.Method)
                        Case Else
                            newArr(i + 1, ld) = v
                    End Select
                Next
            End While
            ReDim Preserve newArr(cCols, ld)
            context = DirectCast(DirectCast(newArr, Object), T)
        End If
    End Sub

End Class
