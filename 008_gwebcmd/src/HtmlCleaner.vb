Imports System.Text
Imports System.Globalization

Public NotInheritable Class HtmlCleaner

    ' Options ------------------------------------------------------

    Private Shared _SingleTags As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"meta", "link", "base", "br", "hr", "img", "input", "wbr", "col", "button"}
    ''' <summary>
    ''' Tags that may be left open; they are popped or replaced when the markup does not close them.
    ''' </summary>
    Private Shared _AutoCorrectedTags As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"li", "p", "a"}

    ''' <summary>
    ''' The text after '&lt;' is compared, so "/body" and "/html" match closing tags. A line feed is
    ''' inserted before matching tags.
    ''' </summary>
    Private Shared _NewLineTags As New Generic.HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"p", "div", "h1", "h2", "h3", "h4", _
                                             "h5", "h6", "hr", "table", "tr", "th", _
                                             "td", "ol", "ul", "li", "form", "head", _
                                             "meta", "title", "body", "/body", "/html"}


    Private Shared _CutComments As Boolean
    Private Shared _KeepContentTypeTag As Boolean

    Private Shared DefaultTagsToCut As String
    Private Shared DefaultIDsToCut As String
    Private Shared DefaultAttributesToCut As String

    Shared Sub New()
        CutComments = True
        KeepContentTypeTag = True

        DefaultTagsToCut = "script noscript style link meta iframe"
        DefaultIDsToCut = ""
        DefaultAttributesToCut = "style onload onmousedown bgcolor"
    End Sub

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Replaces the collection's content with the space-separated names. Null or empty leaves it
    ''' empty. Duplicates are ignored by a HashSet but kept in a List.
    ''' </summary>
    Private Shared Sub SetTags(ByVal tags As String, ByVal dic As Generic.ICollection(Of String))

        dic.Clear()

        If Not String.IsNullOrEmpty(tags) Then

            Dim s() As String = tags.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

            For Each item As String In s

                dic.Add(item)

            Next

        End If

    End Sub

    Public Shared Sub SetSingleTags(ByVal tags As String)

        SetTags(tags, _SingleTags)
    End Sub

    ''' <summary>
    ''' Returns the live set, so changes made through it affect every later parse.
    ''' </summary>
    Public Shared ReadOnly Property SingleTags() As Generic.ISet(Of String)
        Get
            Return _SingleTags
        End Get

    End Property

    Public Shared Sub SetAutoCorrectedTags(ByVal tags As String)

        SetTags(tags, _AutoCorrectedTags)
    End Sub

    Public Shared ReadOnly Property AutoCorrectedTags() As Generic.ISet(Of String)
        Get

            Return _AutoCorrectedTags

        End Get
    End Property

    Public Shared Sub SetNewLineTags(ByVal tags As String)
        SetTags(tags, _NewLineTags)
    End Sub

    Public Shared ReadOnly Property NewLineTags() As Generic.ISet(Of String)

        Get
            Return _NewLineTags
        End Get
    End Property

    Public Shared Property CutComments() As Boolean
        Get
            Return _CutComments
        End Get
        Set(ByVal value As Boolean)
            _CutComments = value
        End Set
    End Property

    Public Shared Property KeepContentTypeTag() As Boolean
        Get
            Return _KeepContentTypeTag
        End Get
        Set(ByVal value As Boolean)
            _KeepContentTypeTag = value
        End Set
    End Property

#Region "Quick Get PageHtml Tool"

    ''' <summary>
    ''' Stored raw and split at each GetPageHtml call.
    ''' </summary>
    Public Shared Sub SetCutTags(ByVal tags As String)
        DefaultTagsToCut = tags
    End Sub

    Public Shared Sub SetCutIDs(ByVal ids As String)
        DefaultIDsToCut = ids
    End Sub

    Public Shared Sub SetCutAttributes(ByVal attributes As String)
        DefaultAttributesToCut = attributes
    End Sub

    Public Shared Function GetPageHtml(ByVal html As String) As String

        Return GetPageHtml(html, DefaultTagsToCut, DefaultAttributesToCut, DefaultIDsToCut)

    End Function
#End Region

    ' ------------------------------------------------------

    Private Enum ParserState
        IsValue
        IsTag
        IsScript
        IsComment
        IsTagString
    End Enum

    ''' <summary>
    ''' Edits a copy of the text in place in a single pass; every insert or remove must adjust
    ''' position and tagstart. Returns Nothing for null or empty input. Throws
    ''' InvalidOperationException on an unmatched closing tag that self-healing cannot fix, or on
    ''' nesting of 2000 levels.
    ''' </summary>
    Public Shared Function GetPageHtml(ByVal html As String, ByVal cutTags As String, ByVal cutAttributes As String, ByVal cutIDs As String) As String

        If String.IsNullOrEmpty(html) Then Return Nothing


        '===========================================================
        ' INITIALIZATION
        '===========================================================

        ' actual readonly options
        Dim _cutTagsFound As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim _cutAttributesFound As New List(Of String)
        Dim _cutIDsFound As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        SetTags(cutTags, _cutTagsFound)
        SetTags(cutAttributes, _cutAttributesFound)
        SetTags(cutIDs, _cutIDsFound)

        ' A leading space makes each name match only after whitespace. Then "style" is not found
        ' inside a name such as "data-style".
        For index As Integer = 0 To _cutAttributesFound.Count - 1
            _cutAttributesFound(index) = " " & _cutAttributesFound(index)
        Next

        Dim sb As New StringBuilder(html)

        ' ------- Init Parser
        Dim MAXLEVEL As Integer = 2000
        ' -1 means the stack is empty.
        Dim level As Integer = -1
        Dim tagstack(MAXLEVEL) As String
        Dim attributesstack(MAXLEVEL) As String
        Dim tagstartstack(MAXLEVEL) As Integer

        ' current tag
        Dim tagstart As Integer = 0
        ' tagend < tagstart means the end of the current tag name is not yet known.
        Dim tagend As Integer = -1
        Dim commentstart As Integer = 0
        Dim idstart As Integer = -1
        Dim valuestart As Integer = -1


        ' Holds the quoted id value of the current tag, or Nothing.
        Dim attributes As String = Nothing

        ' Only the same quote character closes the value.
        Dim stringstart As Char = """"c


        Dim state As ParserState = ParserState.IsValue
        Dim futureState As ParserState = ParserState.IsValue

        Dim position As Integer = 0

        '===========================================================
        ' PARSING
        '===========================================================

        While position < sb.Length


            Dim c As Char = sb(position)

            Select Case c

                Case " "c

                    ' --------------------------------
                    ' White space

                    If state = ParserState.IsTag AndAlso tagend < tagstart Then
                        ' The first space in a tag ends the tag name.
                        tagend = position - 1
                    End If

                    ' collapse repeated whitespaces outside of scripts and comments

                    Select Case state
                        ' The space is removed without advancing, so the next character is
                        ' examined at the same position. Script and comment text keeps its
                        ' spacing.
                        Case ParserState.IsValue, ParserState.IsTag, ParserState.IsTagString

                            If position > 0 AndAlso sb(position - 1) = " " Then

                                sb.Remove(position, 1)
                                Continue While

                            End If

                    End Select


                Case """"c, "'"c

                    ' --------------------------------
                    ' Single or double quote 

                    Select Case state
                        Case ParserState.IsTag
                            ' A quote opens a value only right after '=' or after '= '. Repeated
                            ' spaces are already collapsed, so at most one space can lie between.
                            ' Quotes elsewhere in a tag are plain characters.
                            If valuestart = position - 1 OrElse _
                               (valuestart = position - 2 AndAlso sb(position - 1) = " "c) Then
                                state = ParserState.IsTagString
                                stringstart = sb(position)
                            End If
                        Case ParserState.IsTagString
                            If stringstart = sb(position) Then
                                state = ParserState.IsTag
                                If idstart > 0 Then attributes = sb.ToString(idstart + 1, position - idstart - 1)
                            End If
                    End Select

                Case "<"c

                    ' --------------------------------
                    ' Begin a tag

                    If sb(position + 1) = "!"c AndAlso sb(position + 2) = "-"c AndAlso sb(position + 3) = "-"c Then
                        ' --------------------------------
                        ' Begin a comment

                        commentstart = position
                        position = position + 3
                        ' Inside a script or comment, "<!--" does not change state, so script text
                        ' is not treated as a comment.
                        If state = ParserState.IsScript OrElse state = ParserState.IsComment Then
                        Else
                            ' Restored when "-->" is found.
                            futureState = state
                            state = ParserState.IsComment
                        End If

                    Else

                        Select Case state

                            Case ParserState.IsValue

                                ' a new element starts
                                state = ParserState.IsTag

                                tagstart = position
                                attributes = Nothing

                            Case ParserState.IsScript

                                ' script end tag?
                                If String.Equals(sb.ToString(position, 8), "</script", StringComparison.OrdinalIgnoreCase) Then
                                    ' yes - set state to is tag and go on
                                    state = ParserState.IsTag
                                    tagstart = position
                                    attributes = Nothing

                                End If

                            Case ParserState.IsTag

                                ' a tag start char found inside tag

                                ' maybe the closing tag symbol is missing
                                ' or attribute values are used without quotes e. g. <img src=/workspace/foo.gif>       
                                ' convert to html entity for correct layout

                                sb.Insert(tagstart + 1, "&lt;")
                                sb.Remove(tagstart, 1)
                                ' The '<' became "&lt;", a net growth of 3 characters, so position
                                ' + 3 still points at the current '<'. For example "<a <b>"
                                ' becomes "&lt;a <b>" and the current '<' moves from 3 to 6.
                                position = position + 3
                                tagstart = position
                                attributes = Nothing

                        End Select

                    End If

                Case ">"c

                    ' --------------------------------
                    ' End a tag

                    Select Case state

                        Case ParserState.IsTag

                            ' === For a real tag: ===================================
                            ' -----------------------------------------------------

                            If tagend < tagstart Then

                                ' if singletag?
                                ' tagend = index of the whitespace before the ending / if found         
                                tagend = position - If(sb(position - 1) = "/"c, 2, 1)

                            End If

                            ' we are at the closing char: >
                            Dim currentTag As String

                            If sb(tagstart + 1) = "/"c Then
                                ' Name lengths count up to tagend inclusive. For "</p>", tagend is
                                ' 2 and the name is "p"; for "<br/>", tagend is 2 and the name is
                                ' "br".
                                currentTag = sb.ToString(tagstart + 2, tagend - tagstart - 1).Trim
                            Else
                                currentTag = sb.ToString(tagstart + 1, tagend - tagstart).Trim
                            End If


                            ' extra new lines
                            If tagstart > 1 AndAlso NewLineTags.Contains(sb.ToString(tagstart + 1, tagend - tagstart).Trim) AndAlso _
                               sb(tagstart - 1) <> ControlChars.Lf Then

                                ' Both indexes shift by one so they keep pointing at the same
                                ' characters. The lookup above uses the text after '<', so closing
                                ' tags match only entries written with '/', such as "/body".
                                sb.Insert(tagstart, ControlChars.Lf)
                                tagstart = tagstart + 1
                                position = position + 1
                            End If

                            ' cut the attributes
                            CleanAttributes(_cutAttributesFound, sb, tagstart, position)


                            ' operation complete - set state to isvalue
                            state = ParserState.IsValue


                            ' ================================================================
                            ' Update the stack: add new tag or remove the tag from stack
                            ' ================================================================

                            Dim stacktag As Boolean = True
                            ' Self-closed ("/>") and single tags never touch the stack. stacktag
                            ' stays True so they can still be cut below.
                            If sb(position - 1) <> "/"c AndAlso Not SingleTags.Contains(currentTag) Then

                                If sb(tagstart + 1) = "/"c Then

                                    ' ------ closing tag

                                    If level < 0 Then
                                        Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, "HtmlCleaner: closing tag without open tag: {0}", currentTag))
                                    End If

                                    If Not String.Equals(tagstack(level), currentTag, StringComparison.OrdinalIgnoreCase) Then

                                        ' =========================================================
                                        ' Trying self-healing for bad written tags
                                        '
                                        ' Tags that may be left open (like <p> or <li>)
                                        ' are dropped from the stack until the closing tag matches.
                                        ' =========================================================

                                        ' debug info
                                        Dim msg As New StringBuilder

                                        ' print debug info
                                        msg.AppendFormat(CultureInfo.InvariantCulture, "{0,-10} {1}", "Tag stack:", "Start")
                                        msg.AppendLine()

                                        ' analyse tag stack
                                        For i As Integer = 0 To level
                                            msg.AppendFormat(CultureInfo.InvariantCulture, "{0,-10} {1}", tagstack(i), tagstartstack(i))
                                            msg.AppendLine()
                                        Next

                                        msg.AppendFormat(CultureInfo.InvariantCulture, "Current closing tag: {0}", currentTag)
                                        msg.AppendLine()

                                        ' give some context
                                        msg.AppendLine("Bug text:")
                                        ' Context runs from the start of the open tag at the top
                                        ' of the stack to the current '>'.
                                        msg.AppendLine(sb.ToString(tagstartstack(level), position - tagstartstack(level) + 1))


                                        ' Pops open auto-corrected tags until the closing tag
                                        ' matches. For example, with html, body, ul, li on the
                                        ' stack, "</ul>" drops li. Entries at levels 0 and 1 are
                                        ' never popped.
                                        While level > 1 AndAlso AutoCorrectedTags.Contains(tagstack(level))

                                            level = level - 1

                                            If String.Equals(tagstack(level), currentTag, StringComparison.OrdinalIgnoreCase) Then
                                                Exit While
                                            End If

                                        End While

                                        ' are the critical tags equal again?
                                        If Not String.Equals(tagstack(level), currentTag, StringComparison.OrdinalIgnoreCase) Then

                                            msg.AppendFormat(CultureInfo.InvariantCulture, "HtmlCleaner level tags are not equal: {0} {1}", tagstack(level), currentTag)
                                            msg.AppendLine()

                                            Throw New InvalidOperationException(msg.ToString)

                                        End If

                                    End If


                                    ' remove last tag from the stack

                                    tagstart = tagstartstack(level)
                                    ' Together with the line above, this makes tagstart and the id
                                    ' those of the matching start tag. A cut below then spans the
                                    ' whole element, from its start tag through this closing '>',
                                    ' content included.
                                    attributes = attributesstack(level)
                                    level = level - 1

                                Else

                                    ' -------- add start tag
                                    stacktag = False

                                    ' A start tag is never cut here because stacktag is False; its
                                    ' cut happens when the matching closing tag arrives. After a
                                    ' script start tag, content is not parsed as markup until
                                    ' "</script".
                                    If String.Equals(currentTag, "script", StringComparison.OrdinalIgnoreCase) Then
                                        ' activate script mode
                                        state = ParserState.IsScript
                                    End If

                                    ' A repeated auto-corrected tag replaces the open entry
                                    ' instead of nesting; this applies only above level 1.
                                    If level > 1 AndAlso String.Equals(currentTag, tagstack(level), StringComparison.OrdinalIgnoreCase) AndAlso _
                                       AutoCorrectedTags.Contains(currentTag) Then
                                        ' Some tags like <p> and <li> can be repeated even if there
                                        ' is no closing </p> or </li> tag. In this case the open entry
                                        ' on the stack is replaced instead of nesting a new one.
                                    Else
                                        level = level + 1
                                    End If

                                    ' The arrays have 2001 slots, but this limit allows at most
                                    ' 2000 open entries (indexes 0 to 1999).
                                    If level >= MAXLEVEL Then
                                        ' Too deeply nested - probably missing closing tags.

                                        Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture, "HtmlCleaner: tag level > {0}", MAXLEVEL))

                                    End If

                                    tagstack(level) = currentTag
                                    attributesstack(level) = attributes
                                    tagstartstack(level) = tagstart
                                End If

                            End If


                            ' cut the tags and its content (if exists)
                            ' Keep the content type meta tag if enabled.
                            If stacktag Then
                                ' Cut when the name is in the cut list, unless it is a meta tag
                                ' with http-equiv="content-type" and KeepContentTypeTag is on.
                                ' Also cut when the element's id is in the id list. AndAlso binds
                                ' tighter than OrElse, so the id test stands alone.
                                If _cutTagsFound.Contains(currentTag) AndAlso _
                                  (Not KeepContentTypeTag OrElse _
                                    Not String.Equals(currentTag, "meta", StringComparison.OrdinalIgnoreCase) OrElse _
                                     Not sb.ToString(tagstart, position - tagstart + 1).IndexOf("http-equiv=""content-type", StringComparison.OrdinalIgnoreCase) > 0) OrElse _
                                   (Not String.IsNullOrEmpty(attributes) AndAlso _cutIDsFound.Contains(attributes)) Then
                                    ' CutText also removes line feeds right after the range.
                                    ' Resetting position to tagstart - 1 lets the loop's increment
                                    ' resume at the character now sitting where the element began.
                                    CutText(sb, tagstart, position)

                                    ' cause the attributes and indexes are obsolete since the content was cut
                                    ' we set the position to before the start of the current tag
                                    position = tagstart - 1
                                End If
                            End If

                            ' Forces the next tag's name end to be found again.
                            tagend = -1

                        Case ParserState.IsComment

                            ' A comment ends at the first "-->".
                            If sb(position - 1) = "-"c AndAlso sb(position - 2) = "-"c Then

                                If CutComments Then
                                    CutText(sb, commentstart, position)
                                    ' Resume at the character that now sits where the comment
                                    ' began.
                                    position = commentstart - 1
                                End If

                                ' Returns to the state saved when the comment began, whether or
                                ' not it was cut.
                                state = futureState

                            End If

                    End Select


                Case "="c

                    ' - saves the position of the last equals sign
                    ' - saves the start of an id value if found
                    valuestart = position

                    If state = ParserState.IsTag Then

                        ' Only the two characters before '=' are checked. Any attribute name
                        ' ending in "id" counts, and "id =" with a space does not. idstart is the
                        ' index of the opening quote, and the value is read when the quote closes.
                        If sb(position - 2) = "i"c AndAlso sb(position - 1) = "d"c Then
                            idstart = position + 1
                        Else
                            idstart = -1
                        End If

                    End If


                ' Line breaks in text are removed without a replacement space, so words on
                ' adjacent lines join. In tags they become a space. Scripts, comments and quoted
                ' values keep them.
                Case ControlChars.Lf, ControlChars.Cr

                    Select Case state
                        Case ParserState.IsValue
                            sb.Remove(position, 1)
                            Continue While
                        Case ParserState.IsTag
                            sb(position) = " "c
                            Continue While
                    End Select

            End Select

            position = position + 1

        End While
        Return sb.ToString

    End Function


    ''' <summary> 
    ''' Cleanup the attributes found between tagstart and position - Considering index changes. 
    ''' </summary>
    ''' <param name="attributes">Index of attributes to cut inside a tag text</param>
    ''' <param name="sb">Original and updated string builder</param>
    ''' <param name="tagstart">Start index of the tag</param>
    ''' <param name="position">Current position</param>
    ''' <remarks>Position will be updated while operation</remarks>
    Private Shared Sub CleanAttributes(ByVal attributes As IList(Of String), ByVal sb As StringBuilder, ByVal tagstart As Integer, ByRef position As Integer)

        ' Tag text from '<' to '>'; indexes in it are relative to tagstart.
        Dim strTag As String = sb.ToString.Substring(tagstart, position - tagstart + 1)
        Dim startPos, endPos As Integer

        Dim c As Char

        If strTag.IndexOf(" "c) >= 0 Then

            For Each item As String In attributes

                ' Only the first, case-sensitive occurrence is removed, so "STYLE=" stays.
                startPos = strTag.IndexOf(item, StringComparison.Ordinal)

                If startPos >= 0 Then

                    ' We attempt to cut the attribute and its value allowing
                    ' whitespaces between attribute name, equals sign, 
                    ' value start quote, value and value end quote

                    ' Look for the first single or double quote after.
                    endPos = strTag.IndexOfAny(New Char() {""""c, "'"c}, startPos)

                    ' Quoted value: only whitespace and '=' lie between name and quote. For `<p
                    ' style="x">`, characters 2 to 11 are cut, leaving `<p>`, and position drops
                    ' from 12 to 2.
                    If endPos > 0 AndAlso strTag.Substring(startPos + item.Length, endPos - startPos - item.Length).Trim = "=" Then

                        ' quoted value: find the matching closing quote
                        c = strTag(endPos)
                        ' Without a closing quote this gives -1 and nothing is cut.
                        endPos = strTag.IndexOf(c, endPos + 1)

                    ElseIf endPos < 0 OrElse endPos > startPos + item.Length + 4 Then

                        ' No single or double quote found
                        endPos = strTag.IndexOfAny(New Char() {" "c, ">"c}, startPos + item.Length + 1) - 1
                    Else
                        ' A quote within four characters of the name, but not preceded by only
                        ' '=': the attribute is left alone.
                        endPos = -1
                    End If

                    If endPos >= 0 Then
                        CutText(sb, tagstart + startPos, tagstart + endPos)
                        position = position - (endPos - startPos) - 1

                        ' Re-read so later searches use the shifted indexes.
                        strTag = sb.ToString.Substring(tagstart, position - tagstart + 1)
                    End If

                End If

            Next

        End If

    End Sub


    ''' <summary>
    ''' endIndex is inclusive; line feeds directly after the range are removed too.
    ''' </summary>
    Private Shared Sub CutText(ByVal sb As StringBuilder, ByVal startIndex As Integer, ByVal endIndex As Integer)

        ' cut the content and the last linebreak

        While (endIndex < sb.Length - 1 AndAlso sb(endIndex + 1) = ControlChars.Lf)
            endIndex = endIndex + 1
        End While

        sb.Remove(startIndex, endIndex - startIndex + 1)

    End Sub

End Class
