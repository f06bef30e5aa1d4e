Imports System.Data.Common

''' <summary>
''' One database: its connection, its server type and the tables, columns and indexes that the
''' server's field query lists. Tables are keyed by their quoted qualified name.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Connect.ProviderName}")> _
Friend Class dbDatabase

#Region " Constructor "
    Friend Sub New(providerName As String, connectionString As String, defaultSchema As String)
        Me.Connect = New dbConnect(providerName, connectionString)
        Me.ServerInfo = DbServer.GetServer(DbServerFinder.GetServerType(providerName, connectionString))
        Me.DefaultSchema = defaultSchema
    End Sub
#End Region

#Region " Properties "
    Friend Property Connect() As dbConnect
    Friend Property ServerInfo() As DbServer
    Friend Property DefaultSchema() As String
    ''' <summary>
    ''' Keys ignore case, like the column and index keys of dbTable.
    ''' </summary>
    Friend Property TableByNames() As New Dictionary(Of String, dbTable)(StringComparer.OrdinalIgnoreCase)
#End Region

#Region " Loading "
    ''' <summary>
    ''' Runs the field query of the server. False means the query failed; Connect.LastMessage says
    ''' why.
    ''' </summary>
    Friend Shared Function LoadDatabase(database As dbDatabase) As Boolean
        database.TableByNames.Clear()
        Return database.Connect.ExecuteReader(Of dbDatabase)(database.ServerInfo.Queries.GetFields(), False, AddressOf ReadFields, database)
    End Function

    ''' <summary>
    ''' The field query returns schema, table, column, data type, index name, index order and
    ''' position. Column rows (no index name) come first for each table, in column order; then one
    ''' row per index column: primary key first, then unique indexes, then the others, each in key
    ''' order.
    ''' </summary>
    Private Shared Sub ReadFields(reader As DbDataReader, ByRef database As dbDatabase)
        Dim table As dbTable = Nothing
        While reader.Read()
            Dim schema As String = DataReaderHelper.GetString(reader, 0)
            Dim tableName As String = DataReaderHelper.GetString(reader, 1)
            Dim columnName As String = DataReaderHelper.GetString(reader, 2)
            Dim indexName As String = DataReaderHelper.GetString(reader, 4)

            Dim name As String = database.ServerInfo.QualifiedName(schema, tableName)
            If table Is Nothing OrElse Not String.Equals(table.Name, name, StringComparison.Ordinal) Then
                If Not database.TableByNames.TryGetValue(name, table) Then
                    table = New dbTable(database, name)
                    database.TableByNames.Add(name, table)
                    ' Tables of the default schema (of any schema when none is set) are also found
                    ' by the bare name; the first table seen keeps it.
                    If String.IsNullOrEmpty(database.DefaultSchema) OrElse String.Equals(schema, database.DefaultSchema, StringComparison.OrdinalIgnoreCase) Then
                        Dim shortName As String = database.ServerInfo.QualifiedName(Nothing, tableName)
                        If Not database.TableByNames.ContainsKey(shortName) Then
                            database.TableByNames.Add(shortName, table)
                        End If
                    End If
                End If
            End If

            Dim column As dbColumn = Nothing
            If String.IsNullOrEmpty(indexName) Then
                If Not table.ColumnByNames.ContainsKey(columnName) Then
                    column = New dbColumn(columnName, database.ServerInfo.TypeHelper.GetDbType(DataReaderHelper.GetString(reader, 3)))
                    table.Columns.Add(column)
                    table.ColumnByNames.Add(columnName, column)
                End If
            ElseIf table.ColumnByNames.TryGetValue(columnName, column) Then
                Dim index As dbIndex = Nothing
                If Not table.IndexByNames.TryGetValue(indexName, index) Then
                    index = New dbIndex(table, indexName)
                    table.IndexByNames.Add(indexName, index)
                End If
                index.Columns.Add(column)
            End If
        End While
    End Sub
#End Region

#Region " Lookup "
    ''' <summary>
    ''' Finds a table by its qualified name, or by that name without underscores.
    ''' </summary>
    Friend Function FindDatabaseTable(qualifiedName As String) As dbTable
        Dim table As dbTable = Nothing
        If TableByNames.TryGetValue(qualifiedName, table) Then
            Return table
        End If
        If TableByNames.TryGetValue(qualifiedName.Replace("_", ""), table) Then
            Return table
        End If
        Return Nothing
    End Function
#End Region

End Class
