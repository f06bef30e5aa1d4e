''' <summary>
''' Turns the text of a routine's parameter list into SQL that lists those parameters as rows.
''' ParseParamList cuts the list at commas outside brackets and numbers each piece from 1.
''' ParseDeclaration splits each piece into mode, name, type and size. ParamListParser passes the
''' resulting ParameterData values in order to AppendParameter, which joins one-row SELECTs of
''' literals with UNION inside one pair of brackets. GetParameterSectionFromDeclaration separately
''' pulls out the text inside a declaration's first bracket pair, nested brackets included. The
''' module holds no state, so everything travels through arguments and return values.
''' </summary>
Friend Module DbMySQL
	''' <summary>
	''' Returns True only when the first "(" has a matching ")" with brackets balanced. For "f(a
	''' DECIMAL(10,2))" the depth goes 1, 2, 1, 0 and the section is "a DECIMAL(10,2)". For "f(()"
	''' it returns False but still leaves "(" in parameterSection.
	''' </summary>
	Friend Function GetParameterSectionFromDeclaration(ByVal s As String, ByRef parameterSection As String) As Boolean
        parameterSection = Nothing

		Dim openBracket As Integer = s.IndexOf("("c)
		Dim closeBracket As Integer = s.IndexOf(")"c)

		If (openBracket < 0) OrElse (closeBracket < 0) OrElse (closeBracket < openBracket) Then
            Return False
		End If

		Dim openIndex As Integer = openBracket
		Dim closeIndex As Integer = -1
		Dim nestedBracketCount As Integer = 1
        ' The scan starts after the first opening bracket, which is already counted in
        ' nestedBracketCount.
        openBracket = s.IndexOf("("c, openBracket + 1)

        ' Each pass consumes whichever bracket comes first. An opening one raises the depth; a
        ' closing one lowers it and becomes the candidate end.
        While (nestedBracketCount > 0) AndAlso (closeBracket >= 0)
            If (openBracket < 0) AndAlso (closeBracket < 0) Then
                Exit While

            ElseIf openBracket < 0 Then
                'No more opening brackets
                nestedBracketCount -= 1
                closeIndex = closeBracket
                closeBracket = s.IndexOf(")"c, closeBracket + 1)

            ElseIf closeBracket < 0 Then
                Exit While

            ElseIf closeBracket < openBracket Then
                nestedBracketCount -= 1
                closeIndex = closeBracket
                closeBracket = s.IndexOf(")"c, closeBracket + 1)

            Else
                nestedBracketCount += 1
                openBracket = s.IndexOf("("c, openBracket + 1)

            End If
        End While

        If closeIndex < 0 Then
            Return False
        End If

        ' This is assigned before the balance check, so parameterSection is filled even when False
        ' is returned.
        parameterSection = s.Substring(openIndex + 1, closeIndex - openIndex - 1)

        If nestedBracketCount > 0 Then
            Return False
        End If
		Return True
	End Function

	''' <summary>
	''' Splits "INOUT `qty` DECIMAL(10,2)" into mode "INOUT", name "qty", type "DECIMAL", precision
	''' "10" and scale "2". "n VARCHAR(50)" gives mode "IN" and length "50". The text must hold at
	''' least a name and a type separated by a space.
	''' </summary>
	Private Function ParseDeclaration(ByVal s As String,
                                      ByVal ordinalPosition As Integer
                                      ) As ParameterData
		' Fields left unset stay Nothing, which AppendParameter writes as NULL.
		Dim result As ParameterData
        result.ORDINAL_POSITION = ordinalPosition

		Dim pos As Integer = s.IndexOf("("c)
		If pos > 0 Then
            result.CHARACTER_MAXIMUM_LENGTH = s.Substring(pos + 1, s.IndexOf(")"c) - pos - 1)
            s = s.Substring(0, pos).Trim()

            ' A comma inside the brackets means precision and scale rather than a length, so the
            ' length is cleared.
            If result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) > 0 Then
                result.NUMERIC_SCALE = result.CHARACTER_MAXIMUM_LENGTH.Substring(result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) + 1)
                result.NUMERIC_PRECISION = result.CHARACTER_MAXIMUM_LENGTH.Substring(0, result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c))
                result.CHARACTER_MAXIMUM_LENGTH = Nothing

            End If
        End If

		' The type is the last word before the brackets, and whatever precedes it is the mode and
		' name.
		pos = s.LastIndexOf(" "c)
        result.DATA_TYPE = s.Substring(pos + 1)
        s = s.Substring(0, pos).Trim()

        pos = s.IndexOf(" "c)
        If pos >= 0 Then
            result.PARAMETER_NAME = s.Substring(pos + 1).Trim()
            result.PARAMETER_MODE = s.Substring(0, pos)

        Else
            ' A single remaining word is taken as the name, and the mode defaults to IN.
            result.PARAMETER_NAME = s
            result.PARAMETER_MODE = "IN"

        End If

        ' Backtick-quoted names are stored bare.
        result.PARAMETER_NAME = result.PARAMETER_NAME.Replace("`", "")

		Return result
	End Function

    ''' <summary>
    ''' Doubles single quotes so the value fits inside a quoted SQL literal. Nothing passes through,
    ''' and String.Format renders it as empty, giving ''.
    ''' </summary>
    Private Function EscapeLiteral(ByVal value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Writes one row as a SELECT of literals. Ordinal 1 opens with "(SELECT" and every later row
    ''' starts with UNION SELECT, so rows must arrive in order starting at 1. Length, precision and
    ''' scale are written unquoted, and empty values become NULL.
    ''' </summary>
    Private Sub AppendParameter(ByVal sb As System.Text.StringBuilder, _
                                ByVal schema As String, ByVal name As String, _
                                ByVal parameter As ParameterData)
        sb.Append(If(parameter.ORDINAL_POSITION = 1, "(SELECT" & vbCrLf, "UNION SELECT"))
        sb.AppendFormat(" '{0}' AS SPECIFIC_SCHEMA", EscapeLiteral(schema))
        sb.AppendFormat(", '{0}' AS SPECIFIC_NAME", EscapeLiteral(name))
        sb.AppendFormat(", {0} AS ORDINAL_POSITION", parameter.ORDINAL_POSITION)
        sb.AppendFormat(", '{0}' AS PARAMETER_MODE", EscapeLiteral(parameter.PARAMETER_MODE))
        sb.AppendFormat(", '{0}' AS PARAMETER_NAME", EscapeLiteral(parameter.PARAMETER_NAME))
        sb.AppendFormat(", '{0}' AS DATA_TYPE", EscapeLiteral(parameter.DATA_TYPE))
        sb.AppendFormat(", {0} AS CHARACTER_MAXIMUM_LENGTH", If(String.IsNullOrEmpty(parameter.CHARACTER_MAXIMUM_LENGTH), "NULL", parameter.CHARACTER_MAXIMUM_LENGTH))
        sb.AppendFormat(", {0} AS NUMERIC_PRECISION", If(String.IsNullOrEmpty(parameter.NUMERIC_PRECISION), "NULL", parameter.NUMERIC_PRECISION))
        sb.AppendFormat(", {0} AS NUMERIC_SCALE", If(String.IsNullOrEmpty(parameter.NUMERIC_SCALE), "NULL", parameter.NUMERIC_SCALE))
        sb.AppendLine()
    End Sub

    ''' <summary>
    ''' Returns the bracketed union built from paramList. It returns an empty string when no
    ''' declarations are found, because the closing bracket is added only after at least one row.
    ''' </summary>
    Friend Function ParamListParser(ByVal schema As String, ByVal name As String, ByVal paramList As String) As String
        Dim pd As IList(Of ParameterData) = ParseParamList(paramList)
        Dim result As New System.Text.StringBuilder
        For Each parameter As ParameterData In pd
            AppendParameter(result, schema, name, parameter)
        Next
        If result.Length > 0 Then
            result.Append(")")
        End If
        Return result.ToString
    End Function

	''' <summary>
	''' Splits at commas outside brackets and numbers the pieces from 1. For "a INT, b
	''' DECIMAL(10,2), c INT" the first comma splits off "a INT". The comma in (10,2) is skipped by
	''' jumping past ")", the next comma splits off "b DECIMAL(10,2)", and the rest becomes "c INT"
	''' as number 3.
	''' </summary>
	Friend Function ParseParamList(ByVal paramList As String) As IList(Of ParameterData)
		Dim result As New List(Of ParameterData)

		' paramList must not be Nothing. Tabs and line breaks become spaces because
		' ParseDeclaration splits on spaces.
		Dim tmp As String = paramList.Trim().Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
        Dim pos As Integer = 0
        Dim openBracket As Integer = tmp.IndexOf("("c)
        Dim closeBracket As Integer = tmp.IndexOf(")"c)
		Dim comma As Integer = tmp.IndexOf(","c)
		While comma > 0
            ' The comma lies after the current bracket pair, or no brackets lie ahead. The code
            ' splits here and then looks for the next pair from the new start.
            If comma > openBracket AndAlso comma > closeBracket Then
                result.Add(ParseDeclaration(tmp.Substring(pos, comma - pos).Trim(), result.Count + 1))
                pos = comma + 1
                comma = tmp.IndexOf(","c, comma + 1)
                openBracket = tmp.IndexOf("("c, pos)
                closeBracket = tmp.IndexOf(")"c, pos)

            ElseIf comma > openBracket AndAlso comma < closeBracket Then
                ' The comma lies inside the brackets, so it moves to the first comma after the
                ' closing bracket without splitting.
                comma = tmp.IndexOf(","c, closeBracket + 1)

            Else
                ' The comma lies before the next bracket pair. The code splits and keeps that
                ' pair's positions for later commas.
                result.Add(ParseDeclaration(tmp.Substring(pos, comma - pos).Trim(), result.Count + 1))
                pos = comma + 1
                comma = tmp.IndexOf(","c, comma + 1)

            End If
		End While

        ' Adds the text after the last split. A trailing comma puts pos at the end, so no empty
        ' entry is added.
        If pos < tmp.Length Then
            result.Add(ParseDeclaration(tmp.Substring(pos).Trim(), result.Count + 1))
		End If

		Return result
	End Function

    ''' <summary>
    ''' Holds one parsed parameter. The size fields stay as text and are written into the SQL
    ''' unquoted, so they must hold numbers or be empty.
    ''' </summary>
    Friend Structure ParameterData
        Friend PARAMETER_NAME As String
        Friend ORDINAL_POSITION As Integer
        Friend PARAMETER_MODE As String
        Friend DATA_TYPE As String
        Friend CHARACTER_MAXIMUM_LENGTH As String
        Friend NUMERIC_PRECISION As String
        Friend NUMERIC_SCALE As String
    End Structure

End Module
