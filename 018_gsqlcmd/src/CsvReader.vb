' Reads delimited text from one in-memory string, step by step. ParseNext scans with IndexOfAny
' for the separator's first character, the string delimiter, CR and LF, and ignores separators and
' breaks inside quotes. It records the field bounds in ColumnStart and ColumnEnd and the state it
' reached in CurrentState. ReadNext hands states to the caller one at a time through OutputState,
' and GetValue or GetUnquotedValue return the field only while that state is ColumnEnd. Callers
' loop ReadNext until FileEnd and read values at ColumnEnd, as ConvertColumnSeparator does;
' GetRowCount counts lines on its own.
Imports System.Text

''' <summary>
''' Simple CSV reader
''' </summary>
Public Class CsvReader

    Private Text As String
    Private ColumnSeparator As String
    Private ColumnSeparatorFirstChar As Char
    Private StringDelimiter As Char
    Private SearchChars() As Char
    Private Current As Integer = 0
    Private QuotedDelimiter As String
    ''' <summary>
    ''' OutputState is the state last returned by ReadNext and CurrentState is the one ParseNext
    ''' reached; ReadNext only parses again once the first has caught up with the second.
    ''' </summary>
    Private OutputState As CsvReaderState
    Private CurrentState As CsvReaderState
    Private ColumnStart As Integer = 0
    ''' <summary>
    ''' Starting at -1 makes the first field begin at 0, because ParseNext sets ColumnStart to
    ''' ColumnEnd + 1.
    ''' </summary>
    Private ColumnEnd As Integer = -1

    ''' <summary>
    ''' Replaces column separator
    ''' </summary>
    Public Shared Function ConvertColumnSeparator(ByVal text As String, ByVal columnSeparator As Char, ByVal stringDelimiter As Char, ByVal newColumnSeparator As Char) As String

        ' Each value read at ColumnEnd is appended raw, with quotes and doubled delimiters kept,
        ' followed by the new separator. At RowEnd that trailing separator is removed and
        ' AppendLine adds Environment.NewLine, so the output's line breaks are normalized and
        ' blank input lines drop out.
        Dim csv As New CsvReader(text, columnSeparator, stringDelimiter)
        Dim sb As New StringBuilder()

        Dim state As CsvReaderState = csv.ReadNext()
        Dim value As String = Nothing
        Do While state <> CsvReaderState.FileEnd
            Select Case state
                Case CsvReaderState.ColumnEnd
                    csv.GetValue(value)
                    sb.Append(value)
                    sb.Append(newColumnSeparator)
                Case CsvReaderState.RowEnd
                    sb.Remove(sb.Length - 1, 1)
                    sb.AppendLine()
            End Select
            state = csv.ReadNext()
        Loop

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Round-trips the text with its own separator and compares ordinally, so any change the parse
    ''' makes gives False, such as LF-only breaks where Environment.NewLine is CRLF, or blank lines.
    ''' </summary>
    Public Shared Function IsParsedTextTheSame(ByVal text As String, ByVal columnSeparator As Char, ByVal stringDelimiter As Char) As Boolean

        Return String.Equals(text, ConvertColumnSeparator(text, columnSeparator, stringDelimiter, columnSeparator), StringComparison.Ordinal)
    End Function


    ''' <summary>
    ''' Counts lines outside quotes without splitting fields: each delimiter flips inQuote, and a CR
    ''' or LF outside quotes adds a row only when text lies between it and the previous break, so
    ''' CRLF pairs and blank lines add nothing. Example: "a", CR, LF, "b" counts 1 at the CR, skips
    ''' the LF that follows it, then adds 1 for the trailing b, giving 2.
    ''' </summary>
    Public Shared Function GetRowCount(ByVal text As String, ByVal stringDelimiter As Char) As Integer

        If String.IsNullOrEmpty(text) Then Return 0
        Dim chars() As Char = {stringDelimiter, CChar(vbCr), CChar(vbLf)}
        Dim result As Integer = 0
        Dim oldindex As Integer = 0
        Dim inQuote As Boolean = False
        Dim index As Integer = text.IndexOfAny(chars)

        Do While index >= 0

            Dim ch As String = text.Substring(index, 1)
            If ch = stringDelimiter Then

                inQuote = Not inQuote
            ElseIf ch = vbCr OrElse ch = vbLf Then

                If Not inQuote Then

                    If oldindex = index Then
                        oldindex = index + 1
                    Else
                        result += 1
                        oldindex = index + 1
                    End If
                End If
            End If
            index = text.IndexOfAny(chars, index + 1)
        Loop

        If oldindex < text.Length Then
            result += 1
        End If
        Return result
    End Function


    ''' <summary>
    ''' An empty separator is left out of SearchChars, so each line is read as one column; empty
    ''' text makes FileEnd the initial state.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal columnSeparator As String, ByVal stringDelimiter As Char)

        Me.Text = text
        Me.ColumnSeparator = If(String.IsNullOrEmpty(columnSeparator), String.Empty, columnSeparator)
        Me.StringDelimiter = stringDelimiter
        Me.QuotedDelimiter = CStr(stringDelimiter) &
            CStr(stringDelimiter)
        Me.ColumnSeparatorFirstChar = If(String.IsNullOrEmpty(columnSeparator), Nothing, columnSeparator(0))

        If String.IsNullOrEmpty(columnSeparator) Then

            Me.SearchChars = {stringDelimiter, CChar(vbCr), CChar(vbLf)}
        Else

            Me.SearchChars = {Me.ColumnSeparatorFirstChar, stringDelimiter, CChar(vbCr), CChar(vbLf)}
        End If

        If String.IsNullOrEmpty(text) Then
            Me.OutputState = CsvReaderState.FileEnd
        Else
            Me.OutputState = CsvReaderState.FileStart
        End If
        Me.CurrentState = Me.OutputState
    End Sub

    ''' <summary>
    ''' While OutputState is below CurrentState, it only moves up one CsvReaderState value per call,
    ''' walking the caller through the intermediate states in enum order without scanning. Once
    ''' caught up, it parses the next field and restarts at ColumnStart if the last reported state
    ''' was ColumnEnd. It returns FileEnd at once if no characters remain, and otherwise restarts at
    ''' RowStart.
    ''' </summary>
    Public Function ReadNext() As CsvReaderState

        If Me.OutputState < Me.CurrentState Then
            Me.OutputState += 1
        Else

            Me.ParseNext()
            If Me.OutputState = CsvReaderState.ColumnEnd Then
                Me.OutputState = CsvReaderState.ColumnStart
            ElseIf Me.CurrentState = CsvReaderState.FileEnd AndAlso Me.ColumnStart >= Me.ColumnEnd Then

                Me.OutputState = CsvReaderState.FileEnd
            ElseIf OutputState = CsvReaderState.RowEnd Then
                Me.OutputState = CsvReaderState.RowStart
            Else
                Me.OutputState = CsvReaderState.RowStart
            End If
        End If

        Return Me.OutputState
    End Function

    ''' <summary>
    ''' Trims the value, maps empty text or a bare delimiter pair to Nothing, strips one enclosing
    ''' pair of delimiters and collapses doubled ones; with a double quote as delimiter, "a ""b"""
    ''' becomes a "b". The Length &gt; 1 test keeps a lone delimiter from being stripped.
    ''' </summary>
    Public Sub GetUnquotedValue(ByRef value As String)

        GetValue(value)

        If value IsNot Nothing Then
            Dim v As String = value.Trim()
            If v = "" OrElse v = QuotedDelimiter Then
                v = Nothing
            ElseIf v.Length > 1 AndAlso v.StartsWith(CStr(StringDelimiter), StringComparison.Ordinal) AndAlso
                v.EndsWith(CStr(StringDelimiter), StringComparison.Ordinal) Then
                v = v.Substring(1, v.Length - 2)
                v = v.Replace(QuotedDelimiter, CStr(StringDelimiter))
            Else
                v = v.Replace(QuotedDelimiter, CStr(StringDelimiter))
            End If
            value = v
        End If
    End Sub

    ''' <summary>
    ''' Yields Nothing unless the reported state is ColumnEnd, and also for a zero-length field such
    ''' as the middle one of a,,b, so empty and absent fields look alike.
    ''' </summary>
    Public Sub GetValue(ByRef value As String)

        If Me.OutputState = CsvReaderState.ColumnEnd Then
            If Me.ColumnStart >= Me.ColumnEnd Then
                value = Nothing
            Else
                value = Me.Text.Substring(Me.ColumnStart, Me.ColumnEnd - Me.ColumnStart)
            End If
        Else
            value = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Moves ColumnStart past the previous terminator (the whole separator after a column when it
    ''' is longer than one character, else one character), then scans from Current. inQuote is
    ''' local, so quoting is tracked per field, and a multi-character separator counts only where
    ''' the full string matches. With no special characters left, ColumnEnd becomes Text.Length and
    ''' the state FileEnd, so ReadNext can tell whether an unterminated last field remains.
    ''' </summary>
    Private Sub ParseNext()

        If CurrentState = CsvReaderState.ColumnEnd AndAlso Not Me.ColumnSeparator.Length <= 1 Then
            Me.ColumnStart = Me.ColumnEnd + Me.ColumnSeparator.Length
        Else
            Me.ColumnStart = Me.ColumnEnd + 1
        End If

        Dim index As Integer = Me.Text.IndexOfAny(Me.SearchChars, Me.Current)
        Dim inQuote As Boolean = False
        Do While index >= 0

            Me.Current = index + 1
            Select Case Me.Text(index)
                Case Me.ColumnSeparatorFirstChar
                    If Not inQuote AndAlso (
                        Me.ColumnSeparator.Length <= 1 OrElse
                        index <= Me.Text.Length - Me.ColumnSeparator.Length AndAlso
                        Me.Text.Substring(index, Me.ColumnSeparator.Length) = Me.ColumnSeparator) Then
                        Me.CurrentState = CsvReaderState.ColumnEnd
                        Me.ColumnEnd = index
                        Exit Sub
                    End If

                Case Me.StringDelimiter
                    inQuote = Not inQuote

                Case ControlChars.Cr
                    If Not inQuote Then

                        ' A break right after another only moves the field start, so CRLF and
                        ' blank lines give no empty row; a row of one column ends at its break.
                        If Me.CurrentState <> CsvReaderState.RowEnd OrElse index > Me.ColumnStart Then
                            Me.CurrentState = CsvReaderState.RowEnd
                            Me.ColumnEnd = index
                            Exit Sub
                        Else
                            Me.ColumnStart = index + 1
                        End If
                    End If

                Case ControlChars.Lf
                    If Not inQuote Then

                        If Me.CurrentState <> CsvReaderState.RowEnd OrElse index > Me.ColumnStart Then
                            Me.CurrentState = CsvReaderState.RowEnd
                            Me.ColumnEnd = index
                            Exit Sub
                        Else
                            Me.ColumnStart = index + 1
                        End If
                    End If
            End Select
            index = Me.Text.IndexOfAny(Me.SearchChars, Me.Current)
        Loop
        Me.ColumnEnd = Me.Text.Length
        Me.CurrentState = CsvReaderState.FileEnd
    End Sub
End Class
