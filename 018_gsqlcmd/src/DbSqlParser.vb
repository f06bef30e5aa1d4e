' Classifies SQL command text with keyword and substring tests and, from that class, extracts the
' object a command targets, its object kind, the values in its WHERE clause or argument list, and
' the expressions of a SELECT list. GetQueryType is the hub: GetQueryObjectFromCommandText,
' GetObjectTypeFromCommandText and ExtractQueryValues all call it first and branch on its result.
' Several syntaxes are recognised: bracketed, backtick or double-quoted identifiers, EXEC with
' @name = value, name => value and name := value arguments, ODBC {CALL} escapes and single-row
' DUAL or SYSIBM.SYSDUMMY1 tables. It also rewrites '= NULL' comparisons to 'IS NULL' and lines a
' command up with a parameterised format to recover each placeholder's value. The only shared
' state is a character table that is only read; results are returned or written into collections
' the caller supplies.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Globalization

Public NotInheritable Class DbSqlParser


#Region "Constructors"

    ''' <summary>
    ''' Private because every member is Shared, so code outside the class cannot create an instance.
    ''' </summary>
    Private Sub New()
        ' Should not called by the end-user
    End Sub

#End Region

#Region "Query type"

    ''' <summary>
    ''' Categories produced by GetQueryType; the Select members tell where a function or table name
    ''' sits relative to FROM, and SelectComplex marks queries for which no object name or values
    ''' are extracted below.
    ''' </summary>
    Friend Enum QueryTypes
        Empty = 0
        Unknown = 1
        NoSpaces = 2
        SelectComplex = 3
        SelectFrom = 4
        SelectFromFunction = 5
        SelectFunction = 6
        SelectFunctionFrom = 7
        SelectValue = 8
        Execute = 9
        BeginEnd = 10
        CallFunction = 11
        CallOdbc = 12
        Insert = 13
        Update = 14
        Delete = 15
    End Enum

    ''' <summary>
    ''' Decides by the first word once CR, LF and tab have become spaces and the text is trimmed;
    ''' text with no space at all, such as a bare object name, is NoSpaces. Upper-case copies are
    ''' compared ordinally, so keywords match in any case.
    ''' </summary>
    Friend Shared Function GetQueryType(commandText As String) As QueryTypes
        If String.IsNullOrEmpty(commandText) Then Return QueryTypes.Empty
        Dim b As String = commandText.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()
        Dim i As Integer = b.IndexOf(" ", StringComparison.Ordinal)
        If i < 0 Then Return QueryTypes.NoSpaces
        Dim a As String = b.Substring(0, i).ToUpperInvariant()
        Select Case a
            Case "SELECT"
                b = b.ToUpperInvariant()
                ' Grouping, unions, DISTINCT or PIVOT anywhere make the query SelectComplex before
                ' any other test; a JOIN then makes it SelectFrom even though several tables are
                ' named.
                If b.IndexOf(" GROUP BY ", StringComparison.Ordinal) > 0 OrElse b.IndexOf(" UNION ", StringComparison.Ordinal) > 0 OrElse b.IndexOf(" DISTINCT ", StringComparison.Ordinal) > 0 OrElse b.IndexOf(" PIVOT ", StringComparison.Ordinal) > 0 Then Return QueryTypes.SelectComplex
                If b.IndexOf(" JOIN ", StringComparison.Ordinal) > 0 Then Return QueryTypes.SelectFrom
                i = b.IndexOf(" FROM ", StringComparison.Ordinal)
                ' Without FROM the query selects a value or calls a function: 'SELECT (1+2)' is
                ' SelectValue, 'SELECT dbo.fn(1)' is SelectFunction, 'SELECT 1' is SelectValue.
                If i < 0 Then
                    If b.StartsWith("SELECT (", StringComparison.Ordinal) Then Return QueryTypes.SelectValue
                    If b.IndexOf("("c) > 0 Then Return QueryTypes.SelectFunction
                    Return QueryTypes.SelectValue
                End If
                ' CASE expressions make the query SelectFrom before the table part is looked at.
                If b.IndexOf(" THEN '<...>' ELSE ", StringComparison.Ordinal) > 0 OrElse b.IndexOf(" CASE ", StringComparison.Ordinal) > 0 Then Return QueryTypes.SelectFrom
                ' From here b holds only the text after the first FROM; 6 is the length of ' FROM
                ' '.
                b = b.Substring(i + 6).TrimStart()
                ' A single-row dummy table after FROM means the select list calls a function, as
                ' in 'SELECT fn(1) FROM DUAL'.
                If b.StartsWith("SYS.DUAL", StringComparison.Ordinal) OrElse b.StartsWith("DUAL", StringComparison.Ordinal) OrElse b.StartsWith("SYSIBM.SYSDUMMY1", StringComparison.Ordinal) Then Return QueryTypes.SelectFunctionFrom
                ' A further SELECT ... FROM after the first FROM indicates a subquery.
                If b.IndexOf("SELECT ", StringComparison.Ordinal) > 0 AndAlso b.IndexOf(" FROM ", StringComparison.Ordinal) > 0 Then Return QueryTypes.SelectComplex
                ' Halving runs of spaces lets ' IN (' match a list written with two spaces around
                ' IN.
                b = b.Replace("  ", " ")
                If b.IndexOf(" IN (", StringComparison.Ordinal) > 0 Then Return QueryTypes.SelectComplex
                ' Only the table part before WHERE, or else before ORDER BY, decides the remaining
                ' cases, so parentheses or commas in conditions do not count.
                If b.IndexOf(" WHERE ", StringComparison.Ordinal) > 0 Then
                    b = b.Substring(0, b.IndexOf(" WHERE ", StringComparison.Ordinal)).TrimEnd()
                ElseIf b.IndexOf(" ORDER BY ", StringComparison.Ordinal) > 0 Then
                    b = b.Substring(0, b.IndexOf(" ORDER BY ", StringComparison.Ordinal)).TrimEnd()
                End If
                ' Trace: 'SELECT * FROM dbo.T t WHERE a = 1' leaves 'DBO.T T', with no parenthesis
                ' or comma, so SelectFrom; 'FROM a, b' gives SelectComplex; 'FROM dbo.fn(1, 2)'
                ' gives SelectFromFunction because the parenthesis test comes before the comma
                ' test.
                If b.IndexOf("("c) < 0 Then
                    If b.IndexOf(","c) > 0 Then Return QueryTypes.SelectComplex
                    Return QueryTypes.SelectFrom
                Else
                    Return QueryTypes.SelectFromFunction
                End If
            Case "BEGIN"
                Return QueryTypes.BeginEnd
            Case "CALL"
                Return QueryTypes.CallFunction
            Case "{CALL"
                Return QueryTypes.CallOdbc
            Case "EXEC", "EXECUTE"
                Return QueryTypes.Execute
            Case "INSERT"
                Return QueryTypes.Insert
            Case "UPDATE"
                Return QueryTypes.Update
            Case "DELETE"
                Return QueryTypes.Delete
            Case Else
                Return QueryTypes.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Returns the name of the table, view, function or procedure a command targets, with brackets,
    ''' quotes and backticks removed, or Nothing when its kind has no single object; INSERT, UPDATE
    ''' and DELETE reach Case Else below and also give Nothing. Classification runs on the raw text,
    ''' the cases below on a copy with CR, LF and tab as spaces, trimmed.
    ''' </summary>
    Public Shared Function GetQueryObjectFromCommandText(commandText As String) As String
        If String.IsNullOrEmpty(commandText) Then Return Nothing

        Dim qt As QueryTypes = GetQueryType(commandText)
        Select Case qt
            Case QueryTypes.Empty, QueryTypes.Unknown, QueryTypes.SelectComplex, QueryTypes.SelectValue
                Return Nothing
            Case QueryTypes.NoSpaces
                ' Pure code
        End Select
        commandText = commandText.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()

        Select Case qt
            ' A bare name is cut at the first '/' when one follows the first character; without a
            ' slash it goes on unchanged to the dot and quote stripping at the end.
            Case QueryTypes.NoSpaces
                If commandText.IndexOf("/", StringComparison.Ordinal) > 0 Then
                    Return commandText.Substring(0, commandText.IndexOf("/", StringComparison.Ordinal))
                End If
            ' previousFrom starts at the first ' FROM ' and from at the next one; the loop moves
            ' on only while the candidate FROM sits inside a quoted identifier.
            Case QueryTypes.SelectFrom
                Dim previousFrom As Integer = commandText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                Dim from As Integer = commandText.IndexOf(" FROM ", previousFrom + 6, StringComparison.OrdinalIgnoreCase)
                While from > 0
                    Dim prefix As String = commandText.Substring(0, previousFrom)
                    Dim foundQuote As Boolean = False
                    ' Counts quote characters of the first kind present before the current FROM:
                    ' an odd count means that FROM lies inside quotes, so the next FROM is tried;
                    ' an even count settles on it. For '[' both '[' and ']' are counted, so a
                    ' closed pair adds two. Example: 'SELECT [a FROM b] FROM T' has one bracket
                    ' before the first FROM, so the second is used.
                    For Each quote As String In New String() {"`", "[", """"}
                        If prefix.IndexOf(quote, StringComparison.Ordinal) >= 0 Then
                            foundQuote = True
                            Dim prefix2 As String = prefix.Replace(quote, "")
                            If quote = "[" Then prefix2 = prefix2.Replace("]", "")
                            If (prefix.Length - prefix2.Length) Mod 2 = 0 Then
                                from = -1
                            Else
                                previousFrom = from
                                from = commandText.IndexOf(" FROM ", previousFrom + 6, StringComparison.OrdinalIgnoreCase)
                            End If
                            Exit For
                        End If
                    Next
                    ' With no quote characters before it, the current FROM is taken as the real
                    ' one.
                    If Not foundQuote Then Exit While
                End While
                ' Keeps the text after the chosen FROM and cuts it at AS, otherwise at WHERE,
                ' otherwise at ORDER BY.
                commandText = commandText.Substring(previousFrom + 6).TrimStart()
                If commandText.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase) > 0 Then
                    commandText = commandText.Substring(0, commandText.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                ElseIf commandText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0 Then
                    commandText = commandText.Substring(0, commandText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                ElseIf commandText.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
                    commandText = commandText.Substring(0, commandText.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                End If

                ' Drops trailing words such as an alias by cutting at the last space while that
                ' space comes before the first ']', backtick or double quote, or while there is
                ' none: 'dbo.Sales s' becomes 'dbo.Sales'.
                Dim spacePos As Integer = commandText.LastIndexOf(" "c)
                Dim otherQuote As Integer = commandText.IndexOfAny(New Char() {"]"c, "`"c, """"c})
                While spacePos > 0 AndAlso (spacePos < otherQuote OrElse otherQuote < 0)
                    commandText = commandText.Substring(0, spacePos)
                    spacePos = commandText.LastIndexOf(" "c)
                End While

                ' Exactly four backticks before the remaining last space mean two fully quoted
                ' parts such as `db`.`tbl`, so the word after that space is dropped as well.
                If spacePos > 0 Then
                    If commandText.Substring(0, spacePos).Replace("`", "").Length = spacePos - 4 Then
                        commandText = commandText.Substring(0, spacePos)
                    End If
                End If

            Case QueryTypes.SelectFromFunction
                ' The name is the text after FROM up to the opening parenthesis: 'SELECT * FROM
                ' dbo.fn(1)' gives 'dbo.fn'.
                commandText = commandText.Substring(commandText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) + 6).TrimStart()
                Dim selectParenthesis As Integer = commandText.IndexOf("("c)
                If selectParenthesis > 0 Then commandText = commandText.Substring(0, selectParenthesis).TrimEnd()
            Case QueryTypes.Execute
                ' Skips the EXEC keyword and stops at the first '(' or '@' after it, where
                ' arguments begin.
                Dim executePos As Integer = commandText.IndexOf(" "c)
                Dim executeParameters As Integer = commandText.IndexOfAny(New Char() {"("c, "@"c}, executePos + 1)
                If executeParameters > 0 Then
                    commandText = commandText.Substring(executePos + 1, executeParameters - executePos - 1).Trim()
                Else
                    commandText = commandText.Substring(executePos + 1).TrimStart()
                End If
                ' Cuts at the next space unless it lies inside a bracketed name whose first ']'
                ' comes after it: '[My Proc] 1' becomes '[My Proc]' and finally 'My Proc'.
                executePos = commandText.IndexOf(" "c)
                If commandText.IndexOf("["c) < executePos AndAlso commandText.IndexOf("]"c) > executePos Then
                    executePos = commandText.IndexOf(" "c, commandText.IndexOf("]"c))
                End If
                If executePos > 0 Then
                    commandText = commandText.Substring(0, executePos)
                End If
            Case QueryTypes.BeginEnd
                ' The name runs from after BEGIN to '(' or else to ' END': 'BEGIN pkg.proc(1);
                ' END' gives 'pkg.proc'.
                Dim beginPos As Integer = commandText.IndexOf(" "c)
                Dim beginParameters As Integer = commandText.IndexOfAny(New Char() {"("c}, beginPos + 1)
                If beginParameters < 0 Then beginParameters = commandText.IndexOf(" END", StringComparison.OrdinalIgnoreCase)
                If beginParameters > 0 Then
                    commandText = commandText.Substring(beginPos + 1, beginParameters - beginPos - 1).Trim()
                Else
                    commandText = commandText.Substring(beginPos + 1).TrimStart()
                End If
            Case QueryTypes.SelectFunction, QueryTypes.CallFunction
                ' Both 'SELECT dbo.fn(1)' and 'CALL proc;' put the name after the first word,
                ' ending at '(' or ';'.
                Dim callPos As Integer = commandText.IndexOf(" "c)
                Dim callParameters As Integer = commandText.IndexOfAny(New Char() {"("c, ";"c}, callPos + 1)
                If callParameters > 0 Then
                    commandText = commandText.Substring(callPos + 1, callParameters - callPos - 1).Trim()
                Else
                    commandText = commandText.Substring(callPos + 1).TrimStart()
                End If
            Case QueryTypes.SelectFunctionFrom
                ' The name follows SELECT and ends at '(' or else at FROM, as in 'SELECT pkg.fn(1)
                ' FROM DUAL'.
                Dim selectFunctionFromPos As Integer = commandText.IndexOf(" "c)
                Dim selectFunctionFromParameters As Integer = commandText.IndexOfAny(New Char() {"("c}, selectFunctionFromPos + 1)
                If selectFunctionFromParameters < 0 Then
                    selectFunctionFromParameters = commandText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                End If
                If selectFunctionFromParameters > 0 Then
                    commandText = commandText.Substring(selectFunctionFromPos + 1, selectFunctionFromParameters - selectFunctionFromPos - 1).Trim()
                Else
                    commandText = commandText.Substring(selectFunctionFromPos + 1).TrimStart()
                End If
            Case QueryTypes.CallOdbc
                ' Inside '{CALL proc(?)}' the name ends at '(' or at '}'.
                Dim openBracesPos As Integer = commandText.IndexOf(" "c)
                Dim openBracesClosePos As Integer = commandText.IndexOfAny(New Char() {"("c, "}"c}, openBracesPos + 1)
                If openBracesClosePos > 0 Then
                    commandText = commandText.Substring(openBracesPos + 1, openBracesClosePos - openBracesPos - 1).Trim()
                Else
                    commandText = commandText.Substring(openBracesPos + 1).TrimStart()
                End If
            Case Else
                Return Nothing
        End Select

        ' With two or more dots the part before the first dot is dropped, so 'db.dbo.T' becomes
        ' 'dbo.T' while 'dbo.T' stays as it is.
        If commandText.IndexOf("."c) <> commandText.LastIndexOf("."c) Then commandText = commandText.Substring(commandText.IndexOf("."c) + 1)

        ' Every bracket, double quote and backtick is removed, including any inside the name.
        Return commandText.Replace("[", "").Replace("]", "").Replace("""", "").Replace("`", "")
    End Function


    ''' <summary>
    ''' Maps the query kind to an object kind: VIEW for plain selects and bare names, FUNCTION for
    ''' functions called in a select, PROCEDURE for EXEC, BEGIN and CALL forms; INSERT, UPDATE,
    ''' DELETE, empty and unknown text give Nothing.
    ''' </summary>
    Public Shared Function GetObjectTypeFromCommandText(commandText As String) As String
        Select Case GetQueryType(commandText)
            Case QueryTypes.NoSpaces, QueryTypes.SelectComplex, QueryTypes.SelectFrom, QueryTypes.SelectValue
                Return "VIEW"
            Case QueryTypes.SelectFunction, QueryTypes.SelectFromFunction, QueryTypes.SelectFunctionFrom
                Return "FUNCTION"
            Case QueryTypes.Execute, QueryTypes.BeginEnd, QueryTypes.CallFunction, QueryTypes.CallOdbc
                Return "PROCEDURE"
            Case QueryTypes.Empty, QueryTypes.Unknown
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region "SQL code"

    ''' <summary>
    ''' Judges whether text is a SQL statement rather than an object name by looking for keyword
    ''' pairs. Padding with a space on both sides lets a keyword at the very start or end match the
    ''' space-delimited patterns; all tests run on an upper-case copy.
    ''' </summary>
    Public Shared Function IsSqlCode(commandText As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False
        Dim s As String = " " & commandText.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").ToUpperInvariant() & " "

        If s.IndexOf(" INSERT ", StringComparison.Ordinal) >= 0 AndAlso
           (s.IndexOf(" VALUES ", StringComparison.Ordinal) > 0 OrElse
            s.IndexOf(" VALUES(", StringComparison.Ordinal) > 0 OrElse
            s.IndexOf(" VALUES (", StringComparison.Ordinal) > 0 OrElse
            s.IndexOf(" FROM ", StringComparison.Ordinal) > 0) Then
            Return True
        End If

        ' UPDATE counts only with SET and WHERE, DELETE only with WHERE; INSERT above needs VALUES
        ' or FROM.
        If s.IndexOf(" UPDATE ", StringComparison.Ordinal) >= 0 AndAlso
           s.IndexOf(" SET ", StringComparison.Ordinal) > 0 AndAlso
           s.IndexOf(" WHERE ", StringComparison.Ordinal) > 0 Then
            Return True
        End If

        If s.IndexOf(" DELETE ", StringComparison.Ordinal) >= 0 AndAlso
           s.IndexOf(" WHERE ", StringComparison.Ordinal) > 0 Then
            Return True
        End If

        If s.IndexOf(" SELECT ", StringComparison.Ordinal) >= 0 AndAlso
           s.IndexOf(" FROM ", StringComparison.Ordinal) > 0 Then
            Return True
        End If

        ' Account statements: CREATE, ALTER or DROP, after a space or right after an apostrophe as
        ' in SQL built inside a string, together with LOGIN or USER.
        If (s.IndexOf(" CREATE ", StringComparison.Ordinal) >= 0 OrElse s.IndexOf("'CREATE ", StringComparison.Ordinal) >= 0 _
         OrElse s.IndexOf(" ALTER ", StringComparison.Ordinal) >= 0 OrElse s.IndexOf("'ALTER ", StringComparison.Ordinal) >= 0 _
         OrElse s.IndexOf(" DROP ", StringComparison.Ordinal) >= 0 OrElse s.IndexOf("'DROP ", StringComparison.Ordinal) >= 0) AndAlso
           (s.IndexOf(" LOGIN ", StringComparison.Ordinal) >= 0 OrElse s.IndexOf(" USER ", StringComparison.Ordinal) >= 0) Then
            Return True
        End If

        Return False
    End Function

#End Region

#Region "Replace SQL Errors"

    '''<summary>Replace a "WHERE field = NULL" statement by "WHERE field IS NULL".</summary>
    ''' <param name="command">Text containing the SQL code.</param>
    ''' <returns>The SQL code with the corrections of "= NULL".</returns>
    Friend Shared Function ReplaceSqlIsNull(command As String) As String
        If String.IsNullOrEmpty(command) Then Return command
        ' The rewrite starts at the earliest WHERE or FROM outside string literals, so an UPDATE's
        ' 'SET a = NULL' before it stays an assignment. Example: 'UPDATE t SET a = NULL WHERE b =
        ' NULL' keeps its prefix and ends in 'WHERE b IS NULL'.
        Dim code As Integer = command.Length
        For Each word As String In New String() {"WHERE", "where", "Where", "FROM", "from", "From"}
            Dim i As Integer = command.IndexOf(word, StringComparison.Ordinal)
            While i >= 0
                ' The number of apostrophes before i is i minus the length of the prefix without
                ' them; an odd count means i is inside a string literal and is skipped.
                If (i - command.Substring(0, i).Replace("'", "").Length) Mod 2 <> 1 _
                AndAlso i < code Then
                    code = i
                End If
                i = command.IndexOf(word, i + 1, StringComparison.OrdinalIgnoreCase)
            End While
        Next
        ' With no keyword outside literals the whole text is rewritten.
        If code = command.Length Then
            Return ReplaceSqlIsNull2(command)
        Else
            Return command.Substring(0, code) & ReplaceSqlIsNull2(command.Substring(code))
        End If
    End Function

    '''<summary>Replace a SQL "= NULL" statement by "IS NULL" if necessary.</summary>
    ''' <param name="command">Text containing the SQL code.</param>
    ''' <returns>The SQL code with the corrections of "NULL".</returns>
    ''' <remarks>To identify cases like "SET A=NULL WHERE B=NULL", parenthesis level should be taken in account.</remarks>
    Friend Shared Function ReplaceSqlIsNull2(command As String) As String
        If String.IsNullOrEmpty(command) Then Return command

        ' Only the exact spelling '= NULL' with one space is matched; text between matches is
        ' copied unchanged into the builder.
        Dim i As Integer = command.IndexOf("= NULL", StringComparison.Ordinal)
        If i < 0 Then Return command

        Dim p As Integer = 0
        Dim b As New StringBuilder
        While i >= 0
            b.Append(command.Substring(p, i - p))
            ' A match inside a string literal, judged by the apostrophe count before it, is kept.
            If (i - command.Substring(0, i).Replace("'", "").Length) Mod 2 = 1 Then
                b.Append("= NULL")
            Else
                ' Searching backwards from the match: a SET with no WHERE, FROM or SELECT after it
                ' means an assignment, which stays '= NULL'; otherwise it is a comparison and
                ' becomes 'IS NULL'. 'SET a = NULL' stays, while in 'SET a = 1 WHERE b = NULL' the
                ' match is changed.
                Dim j As Integer = command.LastIndexOf("SET", i, StringComparison.OrdinalIgnoreCase)
                Dim value As Boolean = (j >= 0)
                If value Then
                    For Each keyword As String In New String() {"WHERE", "FROM", "SELECT"}
                        If command.LastIndexOf(keyword, i, StringComparison.OrdinalIgnoreCase) > j Then
                            value = False
                            Exit For
                        End If
                    Next
                End If
                If value Then
                    b.Append("= NULL")
                Else
                    b.Append("IS NULL")
                End If
            End If
            ' Resumes after the six characters of '= NULL'.
            p = i + "= NULL".Length
            i = command.IndexOf("= NULL", p, StringComparison.Ordinal)
        End While
        If p < command.Length Then b.Append(command.Substring(p))

        Return b.ToString()
    End Function


    '''<summary>Replaces every whole occurrence of a parameter name by its SQL value.</summary>
    ''' <remarks>A name that begins another, such as :id in :id2, is not replaced inside it.</remarks>
    Friend Shared Function ReplaceParameterName(sql As String, name As String, value As String) As String
        ' The match evaluator makes value be inserted literally, so a '$' in it is not read as a
        ' substitution pattern; the lookahead rejects a match followed by a word character, '@',
        ' '$' or '#'.
        Return Regex.Replace(sql, Regex.Escape(name) & "(?![\w@$#])", Function(m As Match) value)
    End Function

#End Region

#Region "Extract query values"

    ''' <summary>
    ''' States shared by the argument parsers: reading a name, reading a value, just after a
    ''' separating comma, and just after a closing quote.
    ''' </summary>
    Private Enum ParseState
        Name = 1
        Value = 2
        Comma = 3
        EndValue = 4
    End Enum

    ''' <summary>
    ''' Splits a comma-separated argument list into values keyed '1', '2' and so on, in order.
    ''' Unquoted values are trimmed; quoted ones keep their quotes, a doubled apostrophe is an
    ''' escaped quote, and commas inside quotes do not split. Example: "1, 'a,b', x" gives 1 = 1, 2
    ''' = 'a,b', 3 = x. Add throws if a key is already in values.
    ''' </summary>
    Private Shared Sub ParsePositionParameters(s As String, values As IDictionary(Of String, String))
        Dim position As Integer = 1
        Dim p As Integer = 0
        Dim state As ParseState = ParseState.Comma
        Dim openQuote As Boolean = False
        ' The appended comma flushes the last value and guarantees a character after any closing
        ' quote, which the look-ahead below reads.
        s &= ","
        For i As Integer = 0 To s.Length - 1
            Select Case s.Chars(i)
                Case "'"c
                    If Not openQuote Then
                        openQuote = True
                        state = ParseState.Value
                    ElseIf s.Chars(i + 1) = "'"c Then
                        i += 1
                    Else
                        Dim value As String = s.Substring(p, i - p + 1).TrimStart()
                        values.Add(position.ToString("G", CultureInfo.InvariantCulture), value)
                        position += 1
                        state = ParseState.EndValue
                        openQuote = False
                    End If
                Case ","c
                    ' After a quoted value the comma only marks where the next value starts; in
                    ' Comma state it ends an unquoted value, while in Value state, inside quotes,
                    ' it is ignored.
                    If state = ParseState.EndValue Then
                        p = i + 1
                        state = ParseState.Comma
                    ElseIf state = ParseState.Comma Then
                        Dim value As String = s.Substring(p, i - p).Trim()
                        values.Add(position.ToString("G", CultureInfo.InvariantCulture), value)
                        position += 1
                        p = i + 1
                        state = ParseState.Comma
                        openQuote = False
                    End If
            End Select
        Next
    End Sub

    Private Shared Sub ParseSqlServerNamedParameters(s As String, values As IDictionary(Of String, String))
        Dim paramName As String = Nothing
        Dim p As Integer = 0
        Dim state As ParseState = ParseState.Name
        Dim openQuote As Boolean = False
        s = s & ","
        For i As Integer = 1 To s.Length - 1
            Select Case s.Chars(i)
                Case "'"c
                    If Not openQuote Then
                        openQuote = True
                    ElseIf s.Chars(i + 1) = "'"c Then
                        i += 1
                    Else
                        Dim value As String = s.Substring(p, i - p + 1).TrimStart()
                        values.Add(paramName, value)
                        state = ParseState.EndValue
                        openQuote = False
                    End If
                Case ","c
                    If state = ParseState.EndValue Then
                        state = ParseState.Name
                        p = i + 1
                    ElseIf Not openQuote AndAlso state = ParseState.Value Then
                        Dim value As String = s.Substring(p, i - p).Trim()
                        values.Add(paramName, value)
                        state = ParseState.Name
                        p = i + 1
                        openQuote = False
                    End If
                Case "="c
                    ' Only the first '=' after a name ends it; later ones are part of the value
                    ' because only the Name state reacts to '='.
                    If state = ParseState.Name Then
                        paramName = s.Substring(p, i - p).Trim().Replace("@", "")
                        state = ParseState.Value
                        openQuote = False
                        p = i + 1
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Handles 'EXEC proc args': drops a final ';', skips the keyword and then the procedure name,
    ''' treating a bracketed name with spaces as one word, and passes the rest to the named parser
    ''' when it starts with '@', else to the positional one. Nothing is added when no arguments
    ''' follow the name.
    ''' </summary>
    Private Shared Sub ParseSqlServerCommandText(s As String, values As IDictionary(Of String, String))
        If s.EndsWith(";", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).TrimEnd()

        Dim p As Integer = s.IndexOf(" "c)
        If p < 0 Then Exit Sub
        s = s.Substring(p + 1).TrimStart()

        p = s.IndexOf(" "c)
        If p < 0 Then Exit Sub

        If s.IndexOf("["c) < p AndAlso s.IndexOf("]"c) > p Then
            p = s.IndexOf(" "c, s.IndexOf("]"c))
        End If
        If p < 0 Then Exit Sub

        s = s.Substring(p + 1).TrimStart()
        If s.Length = 0 Then Exit Sub
        If s.Chars(0) = "@"c Then
            ParseSqlServerNamedParameters(s, values)
        Else
            ParsePositionParameters(s, values)
        End If
    End Sub

    ''' <summary>
    ''' Same scan as the '@' parser but for 'name =&gt; value' pairs; the name is kept as written,
    ''' and i skips the '&gt;' so the value starts after '=&gt;'. Example: "a =&gt; 1, b =&gt; 'x'"
    ''' gives a = 1 and b = 'x'.
    ''' </summary>
    Private Shared Sub ParseOracleNamedParameters(s As String, values As IDictionary(Of String, String))
        Dim paramName As String = Nothing
        Dim p As Integer = 0
        Dim state As ParseState = ParseState.Name
        Dim openQuote As Boolean = False
        s = s & ","
        For i As Integer = 1 To s.Length - 1
            Select Case s.Chars(i)
                Case "'"c
                    If Not openQuote Then
                        openQuote = True
                    ElseIf s.Chars(i + 1) = "'"c Then
                        i += 1
                    Else
                        Dim value As String = s.Substring(p, i - p + 1).TrimStart()
                        values.Add(paramName, value)
                        state = ParseState.EndValue
                        openQuote = False
                    End If
                Case ","c
                    If state = ParseState.EndValue Then
                        state = ParseState.Name
                        p = i + 1
                    ElseIf Not openQuote AndAlso state = ParseState.Value Then
                        Dim value As String = s.Substring(p, i - p).Trim()
                        values.Add(paramName, value)
                        state = ParseState.Name
                        p = i + 1
                        openQuote = False
                    End If
                Case "="c
                    If state = ParseState.Name AndAlso s.Chars(i + 1) = ">"c Then
                        paramName = s.Substring(p, i - p).Trim()
                        state = ParseState.Value
                        openQuote = False
                        i += 1
                        p = i + 1
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Parses the text between the first '(' and the last ')'. The list is read as named when
    ''' '=&gt;' occurs before any apostrophe, so a '=&gt;' inside a string literal does not switch
    ''' modes; without both parentheses nothing is added.
    ''' </summary>
    Private Shared Sub ParseOracleCommandText(s As String, values As IDictionary(Of String, String))
        Dim startBracket As Integer = s.IndexOf("("c)
        Dim endBracket As Integer = s.LastIndexOf(")"c)
        If startBracket >= 0 AndAlso endBracket >= 0 Then
            s = s.Substring(startBracket + 1, endBracket - startBracket - 1).Trim()
            Dim equalsQuote As Integer = s.IndexOf("=>", StringComparison.Ordinal)
            Dim quote As Integer = s.IndexOf("'"c)
            If equalsQuote > 0 AndAlso (quote < 0 OrElse equalsQuote < quote) Then
                ParseOracleNamedParameters(s, values)
            Else
                ParsePositionParameters(s, values)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads simple WHERE conditions into values keyed by column. The text after WHERE is cut at
    ''' GROUP BY or else ORDER BY, a BETWEEN anywhere abandons the whole clause, and conditions are
    ''' split on ' AND ' and ' OR ' exactly as written. The indexer assigns, so a repeated column
    ''' keeps its last value.
    ''' </summary>
    Private Shared Sub ParseSelectCommandText(s As String, values As IDictionary(Of String, String))
        Dim whereClause As Integer = s.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase)
        If whereClause < 0 Then Exit Sub

        s = s.Substring(whereClause + 7).TrimStart()
        If s.IndexOf(" BETWEEN ", StringComparison.OrdinalIgnoreCase) > 0 Then Exit Sub
        If s.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
            s = s.Substring(0, s.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase))
        ElseIf s.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
            s = s.Substring(0, s.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase))
        End If
        Dim parts() As String = s.Split(New String() {" AND ", " OR "}, StringSplitOptions.None)


        For i As Integer = 0 To parts.Length - 1
            Dim p As String = parts(i)
            ' Only an operator before the first apostrophe counts, so an '=' inside a string value
            ' is not taken for the operator; without an apostrophe the whole part is searched.
            Dim q As Integer = p.IndexOf("'"c)
            If q < 0 Then q = p.Length - 1
            Dim r As Integer = -1
            Dim rValue As Integer = 1
            Dim cmp As String = Nothing
            Dim r1 As Integer = p.IndexOfAny(New Char() {">"c, "<"c, "="c})
            ' For '=' the value is stored bare; for '>', '<', '>=' and '<=' the operator is put in
            ' front of it. Example: '[Qty] >= 10' has '>' at 6 followed by '=', so rValue 2 skips
            ' both and Qty is stored as '>=10'. An operator at position 0 is not used.
            If r1 > 0 AndAlso r1 < q Then
                r = r1
                rValue = 1
                If Not p.Chars(r1) = "="c Then
                    If p.Chars(r1) = ">"c AndAlso p.Chars(r1 + 1) = "="c Then
                        cmp = ">="
                        rValue = 2
                    ElseIf p.Chars(r1) = "<"c AndAlso p.Chars(r1 + 1) = "="c Then
                        cmp = "<="
                        rValue = 2
                    ElseIf p.Chars(r1) = ">"c Then
                        cmp = ">"
                    ElseIf p.Chars(r1) = "<"c Then
                        cmp = "<"
                    End If
                End If
            End If
            ' With no operator, ' IS ' splits the part and rValue 4 skips it: 'x IS NULL' stores x
            ' = NULL.
            If r < 0 Then
                r = p.IndexOf(" IS ", StringComparison.OrdinalIgnoreCase)
                rValue = 4
            End If
            If r > 0 Then
                Dim field As String = p.Substring(0, r).Trim()
                ' A leading bracket, double quote or backtick marks a quoted field, so its first
                ' and last characters are dropped.
                If field.StartsWith("[", StringComparison.Ordinal) OrElse field.StartsWith("""", StringComparison.Ordinal) OrElse field.StartsWith("`", StringComparison.Ordinal) Then
                    field = field.Substring(1, field.Length - 2)
                End If
                values(field) = cmp & p.Substring(r + rValue).Trim()
            End If
            p = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Rewrites values written as 'name := value' and strips a '::type' cast, looping over a copy
    ''' of the entries so keys can be removed and added meanwhile. Example: key 1 holding
    ''' 'a:=5::int' has ':=' at 1 and '::' at 4, so key 1 is removed and a = 5 added; ''x'::text'
    ''' becomes ''x''. When '::' comes before ':=' the entry is left alone.
    ''' </summary>
    Private Shared Sub ParsePostgreSqlValues(values As IDictionary(Of String, String))
        For Each value As KeyValuePair(Of String, String) In values.ToArray()
            If value.Value Is Nothing Then Continue For
            Dim p1 As Integer = value.Value.IndexOf(":=", StringComparison.Ordinal)
            Dim p2 As Integer = value.Value.IndexOf("::", StringComparison.Ordinal)
            If p1 >= 0 OrElse p2 >= 0 Then
                If p2 > 0 AndAlso p1 > p2 + 1 Then
                    Continue For
                End If
                Dim val As String = If(p2 > 0, value.Value.Substring(0, p2), value.Value)
                If p1 > 0 Then
                    values.Remove(value.Key)
                    values(value.Value.Substring(0, p1)) = val.Substring(p1 + 2).TrimStart()
                Else
                    values(value.Key) = val
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills values with the argument or condition values of a command, choosing the parser from
    ''' GetQueryType. values is not cleared first, and keys are names, columns or positions
    ''' depending on the kind; complex selects, plain values, INSERT, UPDATE and DELETE add nothing.
    ''' </summary>
    Public Shared Sub ExtractQueryValues(commandText As String, values As IDictionary(Of String, String))
        If values Is Nothing Then Throw New ArgumentNullException("values")
        If commandText Is Nothing Then Exit Sub
        commandText = commandText.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()

        Select Case GetQueryType(commandText)
            Case QueryTypes.Empty, QueryTypes.NoSpaces, QueryTypes.Unknown
                'Do nothing
            Case QueryTypes.SelectValue
                'Do nothing
            Case QueryTypes.SelectFrom
                ParseSelectCommandText(commandText, values)
            Case QueryTypes.SelectFromFunction
                ' SELECT * FROM owner.MY_FUNCTION(value1, value2)
                Dim p As Integer = commandText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)
                If p < 0 Then Exit Select
                ' Keeps the text from the space before the function name, so the parenthesised
                ' list after FROM is parsed rather than anything in the select list.
                commandText = commandText.Substring(p + 5)
                ParseOracleCommandText(commandText, values)
                ' The := and :: rewriting runs over every entry in values, including any the
                ' caller put there before.
                ParsePostgreSqlValues(values)
            Case QueryTypes.SelectFunction
                ParseOracleCommandText(commandText, values)
                ParsePostgreSqlValues(values)
            Case QueryTypes.SelectFunctionFrom
                ' SELECT MY_FUNCTION(value1, value2) FROM DUAL
                ParseOracleCommandText(commandText, values)
            Case QueryTypes.Execute
                ' EXEC MY_SP param1, @other = 'value2', @other_name = 'value3'
                ParseSqlServerCommandText(commandText, values)
            Case QueryTypes.BeginEnd
                ' BEGIN MY_SP(value1, value2); END
                ParseOracleCommandText(commandText, values)
            Case QueryTypes.CallFunction, QueryTypes.CallOdbc
                ' CALL MY_SP(value1, other => 'value3')
                ParseOracleCommandText(commandText, values)
        End Select
    End Sub

#End Region

#Region "Select field list"

    ''' <summary>
    ''' Characters CalculateBrackets looks for; ')' and ']' are included so nesting can be closed
    ''' again.
    ''' </summary>
    Private Shared BracketChars As Char() = New Char() {""""c, "'"c, "`"c, "("c, ")"c, "["c, "]"c}

    ''' <summary>
    ''' Adds each expression of a SELECT list to fields, in order. The list is the text between
    ''' SELECT, with an optional DISTINCT, and the first FROM; 'SELECT *' or text lacking either
    ''' keyword adds nothing, and empty text returns before fields is checked. Example: 'SELECT a,
    ''' COALESCE(b, 0) AS c FROM t' gives 'a' and 'COALESCE(b, 0) AS c'.
    ''' </summary>
    Public Shared Sub ParseSelectFields(commandText As String, fields As ICollection(Of String))
        If String.IsNullOrEmpty(commandText) Then Exit Sub
        If fields Is Nothing Then Throw New ArgumentNullException("fields")

        Dim s As String = commandText.Trim().Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(ControlChars.Tab, " "c)
        If Not (s.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) AndAlso s.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) >= 0) Then Exit Sub
        s = s.Substring(0, s.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
        s = s.Substring("SELECT ".Length).TrimStart()
        If s.StartsWith("DISTINCT ", StringComparison.OrdinalIgnoreCase) Then s = s.Substring("DISTINCT ".Length)
        If s = "*" Then Exit Sub
        Dim fieldList() As String = s.Split(","c)

        ' Open counts per kind persist across pieces, and bracketCount is the number of kinds
        ' currently open; a piece is appended to the current expression until that number drops to
        ' zero, so commas inside calls and literals do not split.
        Dim brackets As New Dictionary(Of Char, Integer) From {
         {""""c, 0},
         {"'"c, 0},
         {"`"c, 0},
         {"("c, 0},
         {"["c, 0}
        }
        Dim bracketCount As Integer = 0
        Dim field As String = String.Empty
        For Each f As String In fieldList
            If Not String.IsNullOrEmpty(field) Then
                field &= "," & f
            Else
                field = f
            End If
            CalculateBrackets(f, brackets, bracketCount)
            If bracketCount <= 0 Then
                fields.Add(field.Trim())
                field = String.Empty
            End If
        Next
        ' An expression still open at the end of the list is added untrimmed.
        If Not String.IsNullOrEmpty(field) Then fields.Add(field)
    End Sub

    ''' <summary>
    ''' Updates the open counts with the bracket characters of one piece. Inside a single- or
    ''' double-quoted span every character except that quote is ignored. Quotes and backticks toggle
    ''' open and closed; parentheses and square brackets nest, and bracketCount changes only when a
    ''' kind goes from closed to open or back. A closer with nothing open is ignored.
    ''' </summary>
    Private Shared Sub CalculateBrackets(s As String, brackets As IDictionary(Of Char, Integer), ByRef bracketCount As Integer)
        Dim p As Integer = s.IndexOfAny(BracketChars)
        Dim c As Char
        While p >= 0
            c = CChar(s.Substring(p, 1))
            ' The next position is found before the Continue While tests, so skipped characters
            ' still advance the loop.
            p = s.IndexOfAny(BracketChars, p + 1)
            If brackets("'"c) > 0 AndAlso Not c = "'"c Then Continue While
            If brackets(""""c) > 0 AndAlso Not c = """"c Then Continue While
            Select Case c
                Case """"c
                    If brackets(""""c) > 0 Then
                        brackets(""""c) -= 1
                        bracketCount -= 1
                    Else
                        brackets(""""c) += 1
                        bracketCount += 1
                    End If
                Case "'"c
                    If brackets("'"c) > 0 Then
                        brackets("'"c) -= 1
                        bracketCount -= 1
                    Else
                        brackets("'"c) += 1
                        bracketCount += 1
                    End If
                Case "`"c
                    If brackets("`"c) > 0 Then
                        brackets("`"c) -= 1
                        bracketCount -= 1
                    Else
                        brackets("`"c) += 1
                        bracketCount += 1
                    End If
                Case "("c
                    If brackets("("c) > 0 Then
                        brackets("("c) += 1
                    Else
                        brackets("("c) = 1
                        bracketCount += 1
                    End If
                Case ")"c
                    If brackets("("c) > 0 Then
                        brackets("("c) -= 1
                        If brackets("("c) = 0 Then bracketCount -= 1
                    End If
                Case "["c
                    If brackets("["c) > 0 Then
                        brackets("["c) += 1
                    Else
                        brackets("["c) = 1
                        bracketCount += 1
                    End If
                Case "]"c
                    If brackets("["c) > 0 Then
                        brackets("["c) -= 1
                        If brackets("["c) = 0 Then bracketCount -= 1
                    End If
            End Select
        End While
    End Sub

#End Region

#Region "Extract parameter names and values from the parameter format"

    Public Shared Sub ExtractParameterNames(commandFormat As String, parameterPattern As String, parameterNames As IList(Of String))
        ' Same as ExtractParameters without collecting default values.
        ExtractParameters(commandFormat, parameterPattern, parameterNames, Nothing)
    End Sub

    ''' <summary>
    ''' Lists each distinct parameter named in a command format, in order of first use. The caller's
    ''' pattern must capture the parameter in group 1; '@', ':', '{' and '}' are removed and names
    ''' compare without case. A name right after DECLARE is a local variable, skipped along with all
    ''' its later matches. 'name=value' yields name and, when defaultValues is given, records value
    ''' as its default; 'name=' yields name alone.
    ''' </summary>
    Public Shared Sub ExtractParameters(commandFormat As String, parameterPattern As String, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String))
        If commandFormat Is Nothing Then Throw New ArgumentNullException("commandFormat")
        If parameterPattern Is Nothing Then Throw New ArgumentNullException("parameterPattern")
        If parameterNames Is Nothing Then Throw New ArgumentNullException("parameterNames")

        Dim declaredParameters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim parameters As New Regex(parameterPattern)
        Dim usedParameters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim parameter, parameterName, parameterDefault As String
        ' The appended space lets a pattern that needs a following delimiter match a parameter at
        ' the very end.
        For Each p As Match In parameters.Matches(commandFormat & " ")
            parameter = p.Groups(1).Value.Replace("@", "").Replace(":", "").Replace("{", "").Replace("}", "")
            If declaredParameters.Contains(parameter) Then Continue For
            ' An index above 7 leaves room for 'DECLARE'; the text up to the character before the
            ' token, trimmed, must end with that word.
            If p.Groups(1).Index > 7 _
            AndAlso commandFormat.Substring(0, p.Groups(1).Index - 1).TrimEnd().EndsWith("DECLARE", StringComparison.OrdinalIgnoreCase) Then
                declaredParameters.Add(parameter)
                Continue For
            End If
            If usedParameters.Contains(parameter) Then Continue For
            usedParameters.Add(parameter)
            If parameter.IndexOf("="c) < 0 Then
                parameterName = parameter
            ElseIf parameter.IndexOf("="c) = parameter.Length - 1 Then
                parameterName = parameter.Substring(0, parameter.Length - 1)
            Else
                parameterName = parameter.Substring(0, parameter.IndexOf("="c))
                If defaultValues IsNot Nothing Then
                    parameterDefault = parameter.Substring(parameter.IndexOf("="c) + 1)
                    defaultValues(parameterName) = parameterDefault
                End If
            End If
            parameterNames.Add(parameterName)
        Next
    End Sub

    Public Shared Sub ExtractParameterValues(commandFormat As String, parameterPattern As String, commandText As String, values As IDictionary(Of String, String))
        If values Is Nothing Then Throw New ArgumentNullException("values")

        If commandFormat Is Nothing Then Exit Sub
        Dim parameterNamesInline As New List(Of String)

        ' Both texts get CR, LF and tab as spaces and a ' //' end marker, so the last literal
        ' piece is never empty and the final value has an end.
        commandFormat = commandFormat.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ") & " //"
        commandText = commandText.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ") & " //"
        ' Matching works on copies with runs of up to four spaces reduced to one; the original
        ' commandText is kept so values can be cut out with their own spacing.
        Dim fixedFormat As String = commandFormat.Replace("  ", " ").Replace("  ", " ")
        Dim fixedText As String = commandText.Replace("  ", " ").Replace("  ", " ")

        Dim parameters As New Regex(parameterPattern)
        Dim withNames As Integer = 0
        ' When the whole match differs from group 1 the pattern takes a delimiter on each side;
        ' withNames is then 1, each literal piece keeps one delimiter character at each end, and
        ' the name loses one character from each side.
        For Each p As Match In parameters.Matches(fixedFormat)
            If Not String.Equals(p.Groups(0).Value, p.Groups(1).Value) Then
                withNames = 1
            End If
            parameterNamesInline.Add(p.Groups(0).Value)
        Next
        If parameterNamesInline.Count = 0 Then Exit Sub

        Dim fixedFormatPieces As New List(Of String)
        For Each parameterName As String In parameterNamesInline
            ' IndexOf finds the current match because all format text before it has already been
            ' cut off.
            Dim p As Integer = fixedFormat.IndexOf(parameterName, StringComparison.Ordinal)
            fixedFormatPieces.Add(fixedFormat.Substring(0, p + withNames))
            fixedFormat = fixedFormat.Substring(p + parameterName.Length - withNames)
        Next
        fixedFormatPieces.Add(fixedFormat)

        ' A text that does not begin with the first literal piece gives no values.
        If Not fixedText.StartsWith(fixedFormatPieces(0), StringComparison.Ordinal) Then Exit Sub
        ' Fix the command for commandText
        Dim notFound As String = Nothing
        fixedText = fixedText.Substring(fixedFormatPieces(0).Length)
        ' Each call consumes from the original commandText the same span as from fixedText,
        ' keeping both in step; the consumed original text comes back in notFound.
        UncodeCommandTextFragment(commandText, fixedFormatPieces(0), notFound)

        For i As Integer = 1 To fixedFormatPieces.Count - 1
            Dim p As Integer = fixedText.IndexOf(fixedFormatPieces(i), StringComparison.Ordinal)
            ' Matching stops at the first piece not found; values found before it stay in the
            ' dictionary.
            If p < 0 Then Exit For
            ' The parameter name is the matched text without delimiters, '@', ':', '{', '}' and
            ' any '=default' part.
            Dim param As String = parameterNamesInline(i - 1).Substring(withNames, parameterNamesInline(i - 1).Length - 2 * withNames).Replace("@", "").Replace(":", "").Replace("{", "").Replace("}", "")
            If param.IndexOf("="c) > 0 Then param = param.Substring(0, param.IndexOf("="c))
            UncodeCommandTextFragment(commandText, fixedText.Substring(0, p), notFound)
            values(param) = notFound
            fixedText = fixedText.Substring(p + fixedFormatPieces(i).Length)
            UncodeCommandTextFragment(commandText, fixedFormatPieces(i), notFound)
        Next
    End Sub

    ''' <summary>
    ''' Cuts from the front of commandText the part matching a space-collapsed fragment: each
    ''' non-space character advances one position and each space consumes a whole run of spaces.
    ''' That part, with its original spacing, goes to fragment. Example: fragment 'a b' against 'a
    ''' b, c' takes 'a   b' and leaves ', c'.
    ''' </summary>
    Private Shared Sub UncodeCommandTextFragment(ByRef commandText As String, fragmentN As String, ByRef fragment As String)
        Dim j As Integer = 0
        For Each ch As Char In fragmentN.ToCharArray()
            If ch = " "c Then
                While j < commandText.Length AndAlso commandText.Substring(j, 1) = " "
                    j += 1
                End While
            Else
                j += 1
            End If
        Next
        fragment = commandText.Substring(0, j)
        commandText = commandText.Substring(j)
    End Sub

#End Region

End Class
