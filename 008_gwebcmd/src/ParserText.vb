''' <summary>
''' Turns fixed-width plain text into a two-dimensional Object array for the IParser interface, with
''' header names in row 0 and one row per following line. ReadData infers column boundaries from
''' character positions that are spaces in the header and in every data line, then cuts each line at
''' those boundaries and trims the pieces. ParseText and GetNextUrl both set nextUrl to Nothing, so
''' a result is never followed by another page.
''' </summary>
Public Class ParserText
    Implements IParser

    '''''
    ' Constructor
    '''''
    Friend Sub New(parserParameters As System.Collections.Generic.IDictionary(Of String, Object))

    End Sub

    ''' <summary>
    ''' Any non-null, non-empty string is accepted; its content is not inspected.
    ''' </summary>
    Friend Shared Function IsText(text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False

        Return True
    End Function ' IsText


    Friend Sub ParseText(text As String, ByRef arr(,) As Object, ByRef nextUrl As String) Implements IParser.ParseText
        ReadData(text, arr)
        nextUrl = Nothing

    End Sub ' ParseText

    '''''
    ' http://www.cer.nrel.gov/342/library/samples/data_files/clear.txt
    '
    Friend Shared Sub ReadData(text As String, ByRef arr(,) As Object)
        If String.IsNullOrEmpty(text) Then
            arr = Nothing
            Return
        End If

        ' CR and LF split separately, so a CRLF pair leaves an empty entry that RemoveEmptyEntries
        ' drops along with blank lines; text of only line breaks yields zero entries.
        Dim strs = text.Split(Environment.NewLine.ToCharArray(), System.StringSplitOptions.RemoveEmptyEntries)
        If strs.Length = 0 Then
            arr = Nothing
            Return
        End If
        Dim possibleSeparators As New HashSet(Of Integer)

        Dim strLine As String = strs(0)
        For pos = 0 To strLine.Length - 1
            If strLine(pos) = " " Then
                possibleSeparators.Add(pos)
            End If
        Next pos

        ' A position survives only while every line has a space there; a line too short to reach
        ' it keeps it, matching the padding of short lines below.
        For row = 1 To strs.Length - 1
            strLine = strs(row)
            For Each sep In possibleSeparators.ToArray()
                If sep < strLine.Length AndAlso strLine(sep) <> " " Then
                    possibleSeparators.Remove(sep)
                End If
            Next sep
        Next row

        Dim cols As New List(Of TextColumn)()

        Dim start = 0
        Dim l = New List(Of Integer)(possibleSeparators.ToArray())
        l.Sort()
        For i = l.Count - 1 To 0 Step -1
            If (l(i) > strs(0).Length) Then
                l.RemoveAt(i)
            End If
        Next i

        l.Add(strs(0).Length)

        ' Each stop ends a column and the next column starts one past it; a stop not beyond start,
        ' from adjacent spaces, is skipped. For header "A B" with position 1 kept, l is [1, 3],
        ' giving A at 0 length 1 and B at 2 length 1.
        For Each [stop] In l
            If [stop] > start Then
                Dim colName = strs(0).Substring(start, [stop] - start).Trim()
                Dim col As New TextColumn()
                col.Name = colName
                col.Start = start
                col.Length = [stop] - start

                cols.Add(col)

                start = [stop] + 1
            End If
        Next

        '////////////
        ' Join consecutive columns without a name - will handle spaces in column names
        Dim c2 As Integer = cols.Count - 1
        ' Walking right to left, a span with a blank header is folded into its left neighbour,
        ' which grows by the span plus its separator; the first column is never merged.
        Do While c2 >= 1
            Dim col As TextColumn = cols(c2)
            If String.IsNullOrEmpty(col.Name) Then
                cols(c2 - 1).Length += col.Length + 1
                cols.RemoveAt(c2)
            End If
            c2 -= 1
        Loop

        ' Last column goes to end of line
        cols(cols.Count - 1).Length = 0

        ' Is there a _RowNum column?
        Dim rs As Integer = If(String.Equals(cols(0).Name, "_RowNum", StringComparison.OrdinalIgnoreCase), 0, 1)
        Dim NumRows As Integer = strs.Count()

        ' The first dimension is columns, plus a leading row-number column unless the header
        ' already starts with _RowNum; the second is the header row plus data rows.
        ReDim arr(cols.Count + rs - 1, NumRows - 1)
        Dim R As Integer = 0
        Dim C As Integer = rs - 1

        If rs = 1 Then arr(0, 0) = "_RowNum" ' row names

        ' fill in headers
        For Each col In cols
            C += 1
            arr(C, R) = col.Name
        Next col

        ' fill in data
        For r2 = 1 To strs.Length - 1
            ' A line shorter than the header is padded with spaces, so its missing fields are empty.
            strLine = strs(r2).PadRight(strs(0).Length)

            R += 1
            C = rs - 1

            ' Generated row numbers start at 0 for the first data line.
            If rs = 1 Then arr(0, R) = R - 1 ' row names

            For Each col In cols
                C += 1
                arr(C, R) = If(col.Length = 0, strLine.Substring(col.Start), strLine.Substring(col.Start, col.Length)).Trim
            Next col
        Next r2

    End Sub ' ReadData

    Friend Sub GetNextUrl(text As String, ByRef nextUrl As String) Implements IParser.GetNextUrl
        nextUrl = Nothing

    End Sub


    Private Class TextColumn
        Public Property Name As String
        Public Property Start As Integer
        Public Property Length As Integer

    End Class ' TextColumn


End Class ' ParserText
