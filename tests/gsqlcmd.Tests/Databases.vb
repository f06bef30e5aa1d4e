''' <summary>
''' The local servers that .ci/run starts: BACKEND_PG and BACKEND_MYSQL hold their connection
''' strings (see .ci/start-databases). Tests name their own tables gsql_... so that test projects
''' running at the same time do not meet.
''' </summary>
Friend Module Databases

    ''' <summary>
    ''' "pg" or "my" gives "ProviderName;connection string" as gsqlcmd takes it. A missing setting
    ''' fails the test with a message that names it.
    ''' </summary>
    Friend Function Connection(ByVal server As String) As String
        Dim variable = If(server = "pg", "BACKEND_PG", "BACKEND_MYSQL")
        Dim value = Environment.GetEnvironmentVariable(variable)
        If String.IsNullOrEmpty(value) Then
            Throw New InvalidOperationException(variable & " is not set: start the databases with .ci/start-databases and export " & variable & " as .ci/run does.")
        End If
        Return If(server = "pg", "Npgsql;", "MySql.Data.MySqlClient;") & value
    End Function

    Friend Function NewTableName() As String
        Return "gsql_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    ''' <summary>
    ''' Runs SQL through gsqlcmd's execute mode and returns the result as CSV text, failing on a
    ''' non-zero exit code.
    ''' </summary>
    Friend Function Query(ByVal folder As String, ByVal server As String, ByVal sql As String) As String
        Dim output As String = Nothing
        Dim code = Run(folder, output, "execute", Connection(server), sql, "/AsCsv", "/NoHeaders")
        Assert.True(code = 0, "gsqlcmd execute failed (" & code & "): " & output)
        Return output.Replace(vbCr, "").Trim()
    End Function

    ''' <summary>
    ''' Creates the test table: id primary key, name, price; two rows.
    ''' </summary>
    Friend Sub CreateTable(ByVal folder As String, ByVal server As String, ByVal table As String)
        Query(folder, server, "CREATE TABLE " & table & " (id int NOT NULL PRIMARY KEY, name varchar(50), price decimal(10,2));" & vbLf &
              "INSERT INTO " & table & " (id, name, price) VALUES (1, 'Apple', 1.50), (2, 'Pear', 2.25)")
    End Sub

    Friend Sub DropTable(ByVal folder As String, ByVal server As String, ByVal table As String)
        Dim output As String = Nothing
        Run(folder, output, "execute", Connection(server), "DROP TABLE IF EXISTS " & table)
    End Sub

End Module
