''' <summary>
''' Provides logic for helping to create valid database object (e.g. table or index) names.
''' </summary>
Friend NotInheritable Class DbNameHelper
    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gets the data source name from the connection string.
    ''' </summary>
    ''' <param name="connectionString">Address to a database server.</param>
    ''' <returns>Server name, or null.</returns>
    Friend Shared Function GetServer(ByVal connectionString As String) As String
        ' connectionString must not be null, because GetTerm calls IndexOf on it directly.
        Dim result As String = Nothing

        ' This list is for server names, which could span database types.

        ' For SQL Server:
        '  <http://www.connectionstrings.com/sql-server-2008>
        '  <http://www.connectionstrings.com/sql-server-2012>
        ' For Oracle:
        '  <http://www.connectionstrings.com/oracle-data-provider-for-net/>
        ' For NuoDB:
        '  <http://dev.nuodb.com/techblog/the-java-driver-connection-url>
        ' For MySQL:
        '  <http://dev.mysql.com/doc/refman/5.0/en/connecting.html>

        Dim serverKeywords As String() = New String() {"Data Source=", "Server=", "Hostname=", "Host="}
        ' Keywords are tried in this order and the first non-empty value wins, so Data Source
        ' takes precedence over Server and Hostname.
        For Each keyword As String In serverKeywords
            result = DbNameHelper.GetTerm(connectionString, keyword)
            If Not String.IsNullOrEmpty(result) Then
                Return result
            End If
        Next keyword

        ' Absent and empty values both give Nothing, never an empty string.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the catalog name from the connection string.
    ''' </summary>
    ''' <param name="connectionString">Address to a database server.</param>
    ''' <returns>Catalog or database name, or null.</returns>
    Friend Shared Function GetDatabase(ByVal connectionString As String) As String
        Dim result As String = Nothing

        ' This list is for database names, which could span database types.
        ' For SQL Server:
        '  <http://www.connectionstrings.com/sql-server-2008>
        '  <http://www.connectionstrings.com/sql-server-2012>
        ' For NuoDB:
        '  <http://dev.nuodb.com/techblog/the-java-driver-connection-url>
        ' For MySQL:
        '  <http://dev.mysql.com/doc/refman/5.0/en/connecting.html>
        Dim databaseKeywords As String() = New String() {"Initial Catalog=", "AttachDBFilename=", "Database="}
        ' Initial Catalog wins over AttachDBFilename, which wins over Database. An
        ' AttachDBFilename match returns the file path as written.
        For Each keyword As String In databaseKeywords
            result = DbNameHelper.GetTerm(connectionString, keyword)
            If Not String.IsNullOrEmpty(result) Then
                Return result
            End If
        Next keyword

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value for a term in a connection string.
    ''' </summary>
    ''' <param name="s">Connection string.</param>
    ''' <param name="name">Name of the term (e.g. "Database=").</param>
    ''' <returns>Value associated with the term, or empty string if the term wasn't found or is empty.</returns>
    <System.Diagnostics.DebuggerStepThrough> _
    Private Shared Function GetTerm(ByVal s As String, ByVal name As String) As String
        ' find name in s
        Dim x As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        ' The keyword is found by a case-insensitive substring search at its first occurrence,
        ' even if that lies inside another keyword or value.
        If x < 0 Then Return String.Empty

        ' everything after that name
        s = s.Substring(x + name.Length).Trim()

        ' if nothing left...
        If String.IsNullOrEmpty(s) Then Return String.Empty

        ' if starts with a quote, retrieve value
        If s.Substring(0, 1) = """" Then
            ' An opening quote with no closing quote yields empty rather than the rest of the
            ' string.
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                Return String.Empty
            End If
            ' Returns the trimmed text between the quotes, keeping any semicolons inside, e.g.
            ' "a;b" gives a;b.
            s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()

        ' same for curly braces
        ElseIf s.Substring(0, 1) = "{" Then
            ' Same rule for braces: {x;y} gives x;y.
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                Return String.Empty
            End If
            s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()

        ' truncate at semicolon
        ElseIf s.IndexOf(";"c) >= 0 Then
            ' Unquoted values end at the first semicolon, e.g. "db1; Database=Sales" gives db1.
            ' With no semicolon the whole remainder is the value.
            s = s.Substring(0, s.IndexOf(";"c)).Trim()
        End If

        ' remove trailing quote
        If s.EndsWith("""", StringComparison.Ordinal) Then
            ' A closing quote left on an unquoted value is dropped, e.g. abc" becomes abc.
            s = s.Substring(0, s.Length - 1).Trim()
        End If

        Return s
    End Function

    ''' <summary>
    ''' Returns schema and object name for a query object.
    ''' </summary>
    ''' <param name="queryObject">Database query object (e.g. table) reference. Should not be
    ''' fully escaped. Can be null.</param>
    ''' <param name="schema">Schema name, or null if reference doesn't include a schema.</param>
    ''' <param name="name">Object name, or null if reference doesn't include a name.</param>
    Friend Shared Sub SplitQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
        ' Initialize results
        schema = Nothing
        name = Nothing

        ' Verify that there is indeed a value.
        If String.IsNullOrEmpty(queryObject) Then Return

        ' The divider depends only on the first character: "[dbo].t" splits on "]." while
        ' "dbo.[t]" splits on ".".
        Dim divider As String
        ' In MS SQL Server and Sybase, so it will be escaped [schema].[object].
        If queryObject.StartsWith("[", StringComparison.Ordinal) Then
            divider = "]."
        ' Some other databases may use a double quote.
        ElseIf queryObject.StartsWith("""", StringComparison.Ordinal) Then
            divider = """."
        ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
            divider = "`."
        Else
            ' A lone dot leaves both outputs Nothing.
            If queryObject = "." Then
                Return
            End If
            ' Most do not use escape characters and instead use the dot (.) as a delimiter.
            divider = "."
        End If

        ' The search starts at divider.Length - 1, which skips the opening bracket or quote for
        ' two-character dividers. Only the first divider counts, so "a.b.c" gives schema a and
        ' name b.c.
        Dim pos As Integer = queryObject.IndexOf(divider, divider.Length - 1, _
         StringComparison.Ordinal)
        If pos < 0 Then
            ' No '.' inside the string
            name = queryObject
            Return
        End If

        ' Reachable only with the "." divider, since two-character searches start at index 1. ".t"
        ' gives name t and no schema.
        If pos = 0 Then
            ' Dot starts the name
            name = queryObject.Substring(divider.Length)
            Return
        End If

        ' e.g. "dbo." gives schema dbo and name Nothing, and "[dbo]." gives schema [dbo].
        If pos + divider.Length = queryObject.Length Then
            ' Dot ends the name (user's still typing)
            schema = queryObject.Substring(0, pos + divider.Length - 1)
            Return
        End If

        ' The -1 keeps the closing bracket or quote on the schema. "[a].[b]" has pos 2, so the
        ' schema is the first 3 characters, [a], and the name is [b]. With ".", pos + 1 - 1 = pos,
        ' so no dot is kept.
        schema = queryObject.Substring(0, pos + divider.Length - 1)
        name = queryObject.Substring(pos + divider.Length)
    End Sub

    ''' <summary>
    ''' Removes surrounding brackets from database object
    ''' </summary>
    ''' <param name="name">Name of SQL object.</param>
    ''' <returns>Name without brackets.</returns>
    Friend Shared Function RemoveNameBrackets(ByVal name As String) As String
        ' Length 0 or 1 is returned unchanged, because Substring(1, Length - 2) would get a
        ' negative length.
        If String.IsNullOrEmpty(name) OrElse name.Length = 1 Then Return name

        ' Only the first character is checked, and the last character is dropped whatever it is.
        ' "[dbo]" gives dbo and "[]" gives an empty string.
        If name.StartsWith("[", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("`", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        End If

        Return name
    End Function

    ''' <summary>
    ''' Returns the schema (if any) and the object name for an object reference,
    ''' which may also include a catalog.
    ''' </summary>
    ''' <param name="queryObject">Database query object (e.g. table) reference. Should not be
    ''' fully escaped. Can be null.</param>
    ''' <param name="schema">Schema name (unescaped), or null if reference doesn't include a schema.</param>
    ''' <param name="name">Object name (unescaped), or null if reference doesn't include a name.</param>
    Public Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)
        schema = Nothing
        name = Nothing

        ' Verify that there is indeed a value.
        If String.IsNullOrEmpty(queryObject) Then Return

        Dim objectSchema As String = Nothing
        Dim objectName As String = Nothing
        Dim innerName As String = Nothing

        SplitQueryObject(queryObject, objectSchema, objectName)
        ' For a one-part reference, RemoveNameBrackets passes Nothing through, so the missing part
        ' stays Nothing.
        If objectSchema Is Nothing OrElse objectName Is Nothing Then
            schema = DbNameHelper.RemoveNameBrackets(objectSchema)
            name = DbNameHelper.RemoveNameBrackets(objectName)
            Return
        End If

        ' objectName is both input and output. This works because queryObject is ByVal and is
        ' copied before SplitQueryObject resets its outputs. "cat.dbo.t" first yields name dbo.t,
        ' which then splits into dbo and t, and the catalog is dropped.
        SplitQueryObject(objectName, objectName, innerName)
        ' objectName becomes Nothing when the remainder had no divider, as with "dbo.t", and then
        ' the schema from the first split is kept.
        If String.IsNullOrEmpty(objectName) Then
            schema = DbNameHelper.RemoveNameBrackets(objectSchema)
        Else
            schema = DbNameHelper.RemoveNameBrackets(objectName)
        End If
        name = DbNameHelper.RemoveNameBrackets(innerName)
    End Sub

    ''' <summary>
    ''' Returns the schema for a query object.
    ''' </summary>
    ''' <param name="queryObject">Database query object (e.g. table) reference. Can be null.</param>
    ''' <returns>Schema name.</returns>
    Public Shared Function GetObjectSchema(ByVal queryObject As String) As String
        ' Parses the whole reference on every call, so when both parts are needed, calling
        ' ParseQueryObject once avoids parsing twice.
        If String.IsNullOrEmpty(queryObject) Then Return Nothing

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return schema
    End Function

    ''' <summary>
    ''' Returns the name for a query object.
    ''' </summary>
    ''' <param name="queryObject">Database query object (e.g. table) reference. Can be null.</param>
    ''' <returns>Object name.</returns>
    Public Shared Function GetObjectName(ByVal queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then Return Nothing

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return name
    End Function

End Class
