''' <summary>
''' Reads a saved results page and turns its result list entries into rows. The path is file text →
''' a WebBrowser document → every &lt;ol&gt; element → each &lt;li&gt; inside it. Each &lt;li&gt;
''' that has both an anchor and a cite becomes a ResultItem. The first anchor supplies the link and
''' title, the first cite supplies the display URL, and div/span classes supply the description. A
''' position label comes from the list's parent id, then from an "st" span, then from the anchor id
''' prefix. The items are then either written as a semicolon CSV file or appended to a caller's
''' two-dimensional object array.
''' </summary>
Friend Class ResultItem
    Public Property AdWordsPosition As String
    Public Property Position As Integer
    Public Property Url As String
    Public Property DisplayUrl As String
    Public Property Title As String
    Public Property Description As String

    ''' <summary>
    ''' Position and AdWordsPosition are written unquoted, while the four text fields are always
    ''' wrapped in quotes with inner quotes doubled, so Title He said "hi" becomes "He said ""hi""".
    ''' A Nothing field becomes an empty "" pair. Only Description has CRLF pairs replaced by a
    ''' space.
    ''' </summary>
    Public Function ToCsv(separator As Char) As String
        Dim quote As Char = """"c

        Dim csv As New Text.StringBuilder

        csv.Append(Me.AdWordsPosition)
        csv.Append(separator)
        csv.Append(Me.Position)
        csv.Append(separator)

        csv.Append(quote)
        If Me.Title IsNot Nothing Then
            csv.Append(Me.Title.Replace("""", """"""))
        End If
        csv.Append(quote)

        csv.Append(separator)

        csv.Append(quote)
        If Me.Url IsNot Nothing Then
            csv.Append(Me.Url.Replace("""", """"""))
        End If
        csv.Append(quote)

        csv.Append(separator)

        csv.Append(quote)
        If Me.DisplayUrl IsNot Nothing Then
            csv.Append(Me.DisplayUrl.Replace("""", """"""))
        End If
        csv.Append(quote)

        csv.Append(separator)

        csv.Append(quote)
        If Me.Description IsNot Nothing Then
            csv.Append(Me.Description.Replace("""", """""").Replace(ControlChars.Cr & ControlChars.Lf, " "))
        End If
        csv.Append(quote)


        Return csv.ToString()
    End Function
End Class


''' <summary>
''' Format specialized on Google Search result items.
''' </summary>
Friend NotInheritable Class HtmlGoogleSearchParser

    Private Sub New()

    End Sub

    Friend Shared Sub ParseAndPrintPage(ByVal htmlFileName As String, _
                                         ByVal inputEncoding As System.Text.Encoding, _
                                         ByVal outputFileName As String, _
                                         ByVal outputEncoding As System.Text.Encoding)


        ' A Nothing inputEncoding falls back to Encoding.Default.
        Dim html As String = IO.File.ReadAllText(htmlFileName, If(inputEncoding Is Nothing, System.Text.Encoding.Default, inputEncoding))

        Dim results As New List(Of ResultItem)

        HtmlGoogleSearchParser.ParsePage(html, results)

        PrintFile(outputFileName, outputEncoding, results)

    End Sub

#Region "Result to CSV"

    Friend Shared Sub PrintFile(ByVal outputFileName As String, _
                                ByVal outputEncoding As System.Text.Encoding, _
                                ByVal data As List(Of ResultItem))

        Dim trw As IO.StreamWriter = Nothing
        Try

            ' The append argument is False, so an existing output file is overwritten. The Finally
            ' block closes the writer even if a row fails to format.
            trw = New IO.StreamWriter(outputFileName, False, outputEncoding)

            ' The header column order must match the order ToCsv appends fields.
            trw.WriteLine("AdWordsPosition;Position;Title;Url;DisplayUrl;Description")

            For Each item In data
                trw.WriteLine(item.ToCsv(";"c))
            Next

        Finally
            If trw IsNot Nothing Then
                trw.Close()
            End If
        End Try

    End Sub

#End Region

#Region "Helper functions for recurrent tasks inside a LinkTime Compilation"

    ''' <summary>
    ''' Not exactly easy to use. You must likely make a simple page wrapper for this function.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ParsePage(ByVal text As String, ByRef data(,) As Object)

        ' easy part: parse the page

        Dim results As New List(Of ResultItem)
        ParsePage(text, results)

        ' hard part: add items to an existing result array

        Dim x As Integer

        ' The array is indexed (column, row), and row 0 holds headers. A missing array, or one
        ' whose first dimension has length 1, is rebuilt with 7 columns and results.Count + 1
        ' rows.
        If data Is Nothing OrElse data.GetLength(0) = 1 Then

            ReDim data(6, results.Count)

            x = 0
            data(0, x) = "_RowNum"
            data(1, x) = "AdWordsPosition"
            data(2, x) = "Position"
            data(3, x) = "Title"
            data(4, x) = "Url"
            data(5, x) = "DisplayUrl"
            data(6, x) = "Description"
        Else

            ' ReDim Preserve can only grow the last dimension, which is why rows are the second
            ' index. For example, an existing 7×4 array plus 2 results gives x = 3, the array
            ' grows to (6, 5), and rows 4 and 5 are filled.
            x = data.GetLength(1) - 1

            ReDim Preserve data(data.GetLength(0) - 1, (data.GetLength(1) - 1 + results.Count))

        End If

        For Each item In results

            x = x + 1

            ' _RowNum is the row index itself, so numbering continues across repeated calls on the
            ' same array.
            data(0, x) = x

            data(1, x) = item.AdWordsPosition
            data(2, x) = item.Position
            data(3, x) = CleanDisplayText(item.Title)
            data(4, x) = item.Url
            data(5, x) = CleanDisplayText(item.DisplayUrl)
            data(6, x) = item.Description

        Next

    End Sub

    ''' <summary>
    ''' Used only on the array path; the CSV path writes Title and DisplayUrl unchanged.
    ''' </summary>
    Private Shared Function CleanDisplayText(ByVal value As String) As String

        If String.IsNullOrEmpty(value) Then
            Return value
        End If


        ' Take care of the 2 most annoying faults:

        ' some "not displayed" char at the end of the section
        value = value.Replace(ChrW(&H200E), "")
        ' trailing question mark
        If value.EndsWith("?", StringComparison.Ordinal) Then
            Return value.Substring(0, value.Length - 1)
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Easy to use, parses the page text inside a browser document.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Friend Shared Sub ParsePage(ByVal text As String, ByVal data As List(Of ResultItem))

        Using br As New WebBrowser

            ' Assigning DocumentText creates a document so that br.Document is not Nothing for
            ' OpenNew. Suppressing script errors keeps the page's scripts from raising dialogs
            ' while the text is written.
            br.DocumentText = ""
            br.ScriptErrorsSuppressed = True

            Dim doc As HtmlDocument = br.Document.OpenNew(True)
            doc.Write(text)
            ParsePage(doc, data)
        End Using


    End Sub

#End Region

#Region "Utils"
    ''' <summary>
    ''' Returns False only for a Nothing document, a Nothing list or a Nothing tag collection. It
    ''' returns True even when no items are found, and the per-list results of ParseResultsOL are
    ''' ignored.
    ''' </summary>
    Friend Shared Function ParsePage(ByVal doc As HtmlDocument, ByVal data As List(Of ResultItem)) As Boolean

        If doc Is Nothing Then
            Return False
        End If

        If data Is Nothing Then
            Return False
        End If

        Dim olItems As HtmlElementCollection = doc.GetElementsByTagName("ol")

        If olItems Is Nothing Then
            Return False
        End If

        For Each element As HtmlElement In olItems
            ParseResultsOL(element, data)
        Next

        Return True
    End Function

    Private Shared Function ParseResultsOL(ByVal ol As HtmlElement, _
                                    ByVal data As List(Of ResultItem)) As Boolean

        Dim adWordsPosition As String = Nothing

        ' Different layouts for the result blocks

        ' Check the parent id only once for each <ol> element
        Select Case ol.Parent.GetAttribute("id")

            Case "ires"
                ' only natural results
                adWordsPosition = "natural"
            Case "tads"
                ' AdWords on top
                adWordsPosition = "top"
            Case "tadsb"
                ' AdWords on bottom of page
                adWordsPosition = "bottom"
            Case "_dOd"
                ' AdWords on the right side
                adWordsPosition = "right"
        End Select

        ' pos counts only accepted items, starting at 1 within each <ol>. Skipped <li> elements do
        ' not consume a number.
        Dim pos As Integer = 0

        For Each li As HtmlElement In ol.GetElementsByTagName("li")

            Dim anchors As HtmlElementCollection = li.GetElementsByTagName("a")
            Dim cites As HtmlElementCollection = li.GetElementsByTagName("cite")

            If anchors Is Nothing OrElse anchors.Count = 0 Then
                Continue For
            End If

            If cites Is Nothing OrElse cites.Count = 0 Then
                Continue For
            End If

            Dim item As New ResultItem
            item.Url = ExtractURL(anchors(0).GetAttribute("href"))
            item.Title = anchors(0).InnerText
            item.DisplayUrl = cites(0).InnerText

            ' Matching uses the "className" attribute name. Because the span loop runs after the
            ' div loop, a matching span description overwrites an "ads-creative" div description.
            For Each div As HtmlElement In li.GetElementsByTagName("div")
                Select Case div.GetAttribute("className")
                    Case "ads-creative"
                        ' ads-creative - AdWords description
                        item.Description = FormatDescription(div.InnerText)
                End Select
            Next

            For Each span As HtmlElement In li.GetElementsByTagName("span")
                Select Case span.GetAttribute("className")
                    Case "ac"
                        ' ac - AdWords description
                        item.Description = FormatDescription(span.InnerText)

                    Case "st"
                        ' st - Natural search result description
                        item.Description = FormatDescription(span.InnerText)

                        ' A result with a natural description is never
                        ' assigned an AdWords position.
                        If String.IsNullOrEmpty(adWordsPosition) Then
                            adWordsPosition = "natural"
                        End If


                End Select
            Next

            If String.IsNullOrEmpty(adWordsPosition) Then

                ' If all prior checks failed, use the id of the
                ' first anchor to find the AdWordsPosition.

                Dim anchorId As String = anchors(0).GetAttribute("id")

                If anchorId IsNot Nothing Then
                    ' Prefixes are tested in this order, and the first match wins. An id matching
                    ' none of them leaves the label as Nothing, which ToCsv writes as an empty
                    ' field.
                    If anchorId.StartsWith("s0", StringComparison.Ordinal) Then
                        adWordsPosition = "top"

                    ElseIf anchorId.StartsWith("s1", StringComparison.Ordinal) Then
                        adWordsPosition = "right"

                    ElseIf anchorId.StartsWith("s3", StringComparison.Ordinal) Then
                        adWordsPosition = "bottom"

                        ' Adsense anchor 
                    ElseIf anchorId.StartsWith("pa", StringComparison.Ordinal) Then
                        adWordsPosition = "top"

                    ElseIf anchorId.StartsWith("an", StringComparison.Ordinal) Then
                        adWordsPosition = "right"
                    End If
                End If
            End If

            pos = pos + 1

            item.Position = pos
            item.AdWordsPosition = adWordsPosition

            data.Add(item)
        Next

        ' True when at least one item was added for this list.
        Return pos > 0

    End Function

    Private Shared Function FormatDescription(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        Else
            ' A single Replace of double spaces halves each run rather than collapsing it. For
            ' example, "a\r\nb" becomes "a  b" and then "a b", but four spaces still become two.
            Return value.Replace(ControlChars.Lf, " "c).Replace(ControlChars.Cr, " "c).Replace("  ", " ")
        End If

    End Function

    Private Shared Function ExtractURL(ByVal url As String) As String

        If String.IsNullOrEmpty(url) Then
            Return url
        End If

        Dim pos As Integer


        For Each s1 As String In New String() {"/url?q=http", "&adurl=http"}

            pos = url.IndexOf(s1, StringComparison.Ordinal)

            If pos >= 0 Then
                url = Uri.UnescapeDataString(url.Substring(pos + s1.Length - 4))
                Exit For
            End If

        Next

        For Each s2 As String In New String() {"&sa=", "&ved="}
            pos = url.IndexOf(s2, StringComparison.Ordinal)

            If pos >= 0 Then
                url = url.Substring(0, pos)
            End If
        Next

        Return url
    End Function
#End Region

End Class
