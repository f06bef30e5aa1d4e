' Finds the URL of the next page of a paged HTML listing. Page text, or a file's text, is written
' into a hidden WebBrowser document. Its anchors become PageLink records holding the href, the
' visible text and rel, and ParseNextLink picks the next page from those records. GetIeNextLink
' builds the same records from a late-bound document object. A rel="next" link wins; otherwise the
' numbered pager links decide.
Imports System.IO

Friend NotInheritable Class HtmlNextPage
Private Sub New()
End Sub
<System.Diagnostics.Conditional("DEBUG")> _
Friend Shared Sub PrintNextLink(ByVal fileName As String, ByVal inputEncoding As System.Text.Encoding, ByVal url As String)
	Dim nextUrl As String = Nothing
	Console.WriteLine("{0} - {1}", Path.GetFileName(fileName), nextUrl)
End Sub

<System.Diagnostics.Conditional("DEBUG")> _
Friend Shared Sub GetNextLink(ByVal fileName As String, ByVal inputEncoding As System.Text.Encoding, ByVal url As String, ByRef nextUrl As String)
	GetNextLink(System.IO.File.ReadAllText(fileName, If(inputEncoding Is Nothing, System.Text.Encoding.Default, inputEncoding)), url, nextUrl)
End Sub

Friend Shared Sub GetNextLink(ByVal text As String, ByVal url As String, ByRef nextUrl As String)
	Using browser As New System.Windows.Forms.WebBrowser
		' Assigning DocumentText first gives the control a Document to call OpenNew on. Script
		' errors are suppressed so that scripts in the written page don't raise error dialogs.
		browser.DocumentText = ""
		browser.ScriptErrorsSuppressed = True
		Dim doc As System.Windows.Forms.HtmlDocument = browser.Document.OpenNew(True)
		doc.Write(text)
		GetNextLink(doc, url, nextUrl)
	End Using
End Sub

Friend Shared Sub GetNextLink(ByVal doc As System.Windows.Forms.HtmlDocument, ByVal url As String, ByRef nextUrl As String)
	Dim links As New List(Of PageLink)

	For Each link As System.Windows.Forms.HtmlElement In doc.Links
		' The VB Trim function returns an empty string for a missing attribute (Nothing), so the
		' .Trim after it and the emptiness test never meet Nothing.
		Dim href As String = Trim(link.GetAttribute("href")).Trim
		Dim rel As String = Trim(link.GetAttribute("rel")).Trim
		Dim value As String = Trim(link.InnerText).Trim
		If Not String.IsNullOrEmpty(href) AndAlso Not String.IsNullOrEmpty(value) Then
			links.Add(New PageLink With {.Href = href, .Rel = rel, .Value = value})
		End If
	Next

	nextUrl = ParseNextLink(url, links)
End Sub

''' <summary>
''' Rel is never filled here, so the rel="next" shortcut in ParseNextLink can't match these links
''' and only the numbered-pager rules apply.
''' </summary>
Friend Shared Sub GetIeNextLink(ByVal doc As Object, ByVal url As String, ByRef nextUrl As String)
	Dim links As New List(Of PageLink)

	For Each link As Object In CType(CallByName(doc, "anchors", CallType.Get), System.Collections.IEnumerable)
		Dim href As String = GetAttributeText(link, "href")
		Dim value As String = Trim(CStr(CallByName(link, "innerText", CallType.Get)))
		If Not String.IsNullOrEmpty(href) AndAlso Not String.IsNullOrEmpty(value) Then links.Add(New PageLink With {.Href = href, .Value = value})
	Next

	nextUrl = ParseNextLink(url, links)
End Sub

Private Shared Function GetAttributeText(ByVal element As Object, ByVal name As String) As String
	Dim value As Object = CallByName(element, "getAttribute", CallType.Get, name)
	Console.WriteLine(value)
	If Not TypeOf value Is String Then Return Nothing
	Return CType(value, String).Trim
End Function

''' <summary>
''' Returns Nothing when no next page can be inferred. host is the scheme and authority of url plus
''' "/", or just "/" when url is empty or not absolute. It replaces any "about:/" prefix in the href
''' that is returned.
''' </summary>
Private Shared Function ParseNextLink(ByVal url As String, ByVal links As List(Of PageLink)) As String
	Dim host As String = "/"
	If Not String.IsNullOrEmpty(url) Then
		Try
			Dim u As New Uri(url)
			host = u.GetLeftPart(UriPartial.Authority) & "/"
		Catch ex As Exception
		End Try
	End If

	For Each link As PageLink In links
		If String.Equals(link.Rel, "next", StringComparison.OrdinalIgnoreCase) Then
			Return link.Href.Replace("about:/", host)
		End If
	Next

	Dim lastPageLink As PageLink = Nothing
	Dim firstPageLink As PageLink = Nothing
	Dim firstPage As Integer = -1
	Dim pageNumber As Integer = -1
	Dim previousPage As Integer = -1
	Dim firstPageText As Integer = 0
	Dim pageLinkText As Integer = 0
	' Only links whose href has a query string and whose text is a whole number count here. The
	' first break in the run is taken as the page after the current one. For example, with links 1
	' 2 4 5 around current page 3, link 4 is returned because previousPage 2 isn't 3. A repeated
	' number also counts as a break.
	For Each link As PageLink In links
		If link.Href.Contains("?") Then
			Dim number As Integer
			If Integer.TryParse(link.Value, number) Then

				pageNumber = number
				lastPageLink = link
				If firstPage = -1 Then
					firstPage = pageNumber
					firstPageLink = link
				ElseIf previousPage <> pageNumber - 1 Then
					Return link.Href.Replace("about:/", host)
				End If
				previousPage = pageNumber
			End If
		End If
	Next

	' No break was found. With no numbers, or a run ending at 1, there is no next page. A single
	' link "2" is read as being on page 1, and a run starting at 1 as being on the last page.
	If lastPageLink Is Nothing Then Return Nothing
	If pageNumber = 1 Then Return Nothing
	If firstPage = pageNumber AndAlso pageNumber = 2 Then Return firstPageLink.Href.Replace("about:/", host)
	If firstPage = 1 Then Return Nothing
	If firstPage <> pageNumber Then
		' Counts text links, such as "Next" or "Last", that share the href of the first or the
		' last numbered link. A text link on the last link's href ends paging. A text link on the
		' first link's href alone returns that link only when it is page 2.
		For Each link As PageLink In links
			Dim number As Integer
			If String.Equals(link.Href, firstPageLink.Href, StringComparison.Ordinal) AndAlso Not Integer.TryParse(link.Value, number) Then firstPageText += 1
			If String.Equals(link.Href, lastPageLink.Href, StringComparison.Ordinal) AndAlso Not Integer.TryParse(link.Value, number) Then pageLinkText += 1
		Next

		If firstPageText > 0 AndAlso pageLinkText > 0 Then
			Return Nothing
		ElseIf firstPageText = 0 AndAlso pageLinkText > 0 Then
			Return Nothing
		ElseIf firstPageText > 0 AndAlso pageLinkText = 0 Then
			If firstPage = 2 Then
				Return firstPageLink.Href.Replace("about:/", host)
			End If
			Return Nothing
		End If
	End If

	' Covers a run like 2 3 4 while on page 1 with no matching text links, which returns the page
	' 2 link.
	If firstPage = 2 Then Return firstPageLink.Href.Replace("about:/", host)
	Return Nothing
End Function

<System.Diagnostics.DebuggerDisplay("{Href}={Value}")> _
Private Class PageLink
	Property Href As String
	Property Value As String
	Property Rel As String
End Class

End Class
