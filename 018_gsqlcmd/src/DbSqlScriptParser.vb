Imports System.Text

''' <summary>
''' Splits a script into the commands that DbSqlConnect runs one by one.
''' <list type="bullet">
''' <item>A terminator that is a word (GO) ends a batch when it stands alone on its line; any other
''' terminator (";") ends a command where it stands outside strings, quoted names and comments.</item>
''' <item>A line that starts with the print command ("-- print", "prompt", "echo") between commands
''' becomes an internal command holding the rest of the line, without a trailing ";".</item>
''' <item>PostgreSQL $$ and $tag$ bodies, and Oracle PL/SQL blocks ended by a "/" line, stay
''' whole.</item>
''' </list>
''' Commands holding only white space are dropped.
''' </summary>
Public NotInheritable Class DbSqlScriptParser

    Private Sub New()
    End Sub

    Public Shared Function ParseStandardScriptToCommands(ByVal script As String, ByVal batchTerminator As String, ByVal printCommand As String) As IList(Of DbExecuteCommand)
        Return ParseScript(script, batchTerminator, printCommand, False, False)
    End Function

    Public Shared Function ParsePostgreSqlScriptToCommands(ByVal script As String, ByVal batchTerminator As String, ByVal printCommand As String) As IList(Of DbExecuteCommand)
        Return ParseScript(script, batchTerminator, printCommand, True, False)
    End Function

    Public Shared Function ParseOracleScriptToCommands(ByVal script As String) As IList(Of DbExecuteCommand)
        Return ParseScript(script, ";", "prompt", False, True)
    End Function

    Private Shared Function ParseScript(ByVal script As String, ByVal batchTerminator As String, ByVal printCommand As String, ByVal isPostgreSql As Boolean, ByVal isOracle As Boolean) As IList(Of DbExecuteCommand)
        Dim commands As New List(Of DbExecuteCommand)
        If String.IsNullOrEmpty(script) Then Return commands
        If String.IsNullOrEmpty(batchTerminator) Then batchTerminator = ";"

        Dim isWordTerminator As Boolean = Char.IsLetter(batchTerminator(0))
        Dim current As New StringBuilder()
        Dim isPlSqlBlock As Boolean = False
        Dim i As Integer = 0
        Dim n As Integer = script.Length

        While i < n
            ' At the start of a line: print lines, "GO" lines and Oracle "/" lines.
            If i = 0 OrElse script(i - 1) = vbLf(0) Then
                Dim lineEnd As Integer = script.IndexOf(vbLf(0), i)
                If lineEnd < 0 Then lineEnd = n
                Dim line As String = script.Substring(i, lineEnd - i).Trim()
                Dim nextLine As Integer = Math.Min(lineEnd + 1, n)

                If Not String.IsNullOrEmpty(printCommand) AndAlso current.ToString().Trim().Length = 0 AndAlso IsPrintLine(line, printCommand) Then
                    Dim text As String = line.Substring(printCommand.Length).Trim()
                    If Not isWordTerminator AndAlso text.EndsWith(batchTerminator, StringComparison.Ordinal) Then text = text.Substring(0, text.Length - batchTerminator.Length).TrimEnd()
                    current.Length = 0
                    commands.Add(New DbExecuteCommand(text, True, False))
                    i = nextLine
                    Continue While
                End If

                If isWordTerminator AndAlso String.Equals(line, batchTerminator, StringComparison.OrdinalIgnoreCase) Then
                    AddCommand(commands, current)
                    i = nextLine
                    Continue While
                End If

                If isOracle AndAlso line = "/" Then
                    AddCommand(commands, current)
                    isPlSqlBlock = False
                    i = nextLine
                    Continue While
                End If

                If isOracle AndAlso Not isPlSqlBlock AndAlso current.ToString().Trim().Length = 0 AndAlso IsPlSqlBlockStart(line) Then
                    isPlSqlBlock = True
                End If
            End If

            Dim c As Char = script(i)

            ' Line comment
            If c = "-"c AndAlso i + 1 < n AndAlso script(i + 1) = "-"c Then
                Dim lineEnd As Integer = script.IndexOf(vbLf(0), i)
                If lineEnd < 0 Then lineEnd = n
                current.Append(script, i, lineEnd - i)
                i = lineEnd
                Continue While
            End If

            ' Block comment
            If c = "/"c AndAlso i + 1 < n AndAlso script(i + 1) = "*"c Then
                Dim commentEnd As Integer = script.IndexOf("*/", i + 2, StringComparison.Ordinal)
                commentEnd = If(commentEnd < 0, n, commentEnd + 2)
                current.Append(script, i, commentEnd - i)
                i = commentEnd
                Continue While
            End If

            ' Strings and quoted names; a doubled quote stays inside.
            If c = "'"c OrElse c = """"c OrElse c = "`"c OrElse (c = "["c AndAlso isWordTerminator) Then
                Dim closing As Char = If(c = "["c, "]"c, c)
                Dim j As Integer = i + 1
                While j < n
                    If script(j) = closing Then
                        If j + 1 < n AndAlso script(j + 1) = closing AndAlso closing <> "]"c Then
                            j += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    j += 1
                End While
                j = Math.Min(j + 1, n)
                current.Append(script, i, j - i)
                i = j
                Continue While
            End If

            ' PostgreSQL dollar-quoted body: $$ ... $$ or $tag$ ... $tag$
            If isPostgreSql AndAlso c = "$"c Then
                Dim tag As String = GetDollarTag(script, i)
                If tag IsNot Nothing Then
                    Dim bodyEnd As Integer = script.IndexOf(tag, i + tag.Length, StringComparison.Ordinal)
                    bodyEnd = If(bodyEnd < 0, n, bodyEnd + tag.Length)
                    current.Append(script, i, bodyEnd - i)
                    i = bodyEnd
                    Continue While
                End If
            End If

            ' Terminator
            If Not isWordTerminator AndAlso Not isPlSqlBlock AndAlso String.CompareOrdinal(script, i, batchTerminator, 0, batchTerminator.Length) = 0 Then
                AddCommand(commands, current)
                i += batchTerminator.Length
                Continue While
            End If

            current.Append(c)
            i += 1
        End While

        AddCommand(commands, current)
        Return commands
    End Function

    Private Shared Sub AddCommand(ByVal commands As IList(Of DbExecuteCommand), ByVal current As StringBuilder)
        Dim text As String = current.ToString().Trim()
        current.Length = 0
        If text.Length = 0 Then Return
        commands.Add(New DbExecuteCommand(text, False, False))
    End Sub

    Private Shared Function IsPrintLine(ByVal line As String, ByVal printCommand As String) As Boolean
        If Not line.StartsWith(printCommand, StringComparison.OrdinalIgnoreCase) Then Return False
        Return line.Length = printCommand.Length OrElse Char.IsWhiteSpace(line(printCommand.Length))
    End Function

    ''' <summary>
    ''' DECLARE, BEGIN and CREATE [OR REPLACE] of a function, procedure, package, trigger or type
    ''' run to the "/" line.
    ''' </summary>
    Private Shared Function IsPlSqlBlockStart(ByVal line As String) As Boolean
        Dim words As String() = line.ToUpperInvariant().Split(New Char() {" "c, vbTab(0), "("c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return False
        If words(0) = "DECLARE" OrElse words(0) = "BEGIN" Then Return True
        If words(0) <> "CREATE" Then Return False
        Dim k As Integer = 1
        If words.Length > k + 1 AndAlso words(k) = "OR" AndAlso words(k + 1) = "REPLACE" Then k += 2
        If words.Length > k AndAlso (words(k) = "EDITIONABLE" OrElse words(k) = "NONEDITIONABLE") Then k += 1
        If words.Length <= k Then Return False
        Select Case words(k)
            Case "FUNCTION", "PROCEDURE", "PACKAGE", "TRIGGER", "TYPE"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' "$$" or "$tag$" at position; Nothing for a parameter such as $1.
    ''' </summary>
    Private Shared Function GetDollarTag(ByVal script As String, ByVal position As Integer) As String
        Dim j As Integer = position + 1
        While j < script.Length AndAlso (Char.IsLetterOrDigit(script(j)) OrElse script(j) = "_"c)
            j += 1
        End While
        If j >= script.Length OrElse script(j) <> "$"c Then Return Nothing
        If j > position + 1 AndAlso Char.IsDigit(script(position + 1)) Then Return Nothing
        Return script.Substring(position, j - position + 1)
    End Function

End Class
