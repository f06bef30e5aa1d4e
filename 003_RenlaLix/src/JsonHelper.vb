' Scans JSON text character by character, with no separate tokenizer or validation, and produces
' one of three forms: a flat dictionary whose keys join nested member names and array indexes with
' underscores, the same dictionary with typed leaves, or a tree of nested Dictionary and List(Of
' Object) containers. Both scanners keep a stack of open containers. They push on an opening
' bracket or brace, pop on a closing one, and ignore structural characters inside double quotes.
' The typed overload runs the string overload, then passes each trimmed leaf through
' GetJsonTypedValue.
Option Strict On

Imports System.Globalization

Friend NotInheritable Class JsonHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Converts one trimmed raw token. Quoted text becomes a String, or a Date when it matches
    ''' yyyy-MM-dd. The bare word null becomes Nothing. A number without a point becomes Integer or
    ''' Long, and one with a point becomes Double. Anything that fails these parses, such as true or
    ''' 1e5, is returned as the original string.
    ''' </summary>
    Friend Shared Function GetJsonTypedValue(s As String) As Object
        Dim jsonValue As Object = s
        If String.IsNullOrEmpty(s) Then Return jsonValue
        If s.StartsWith(Chr(34), StringComparison.Ordinal) Then
            If String.Equals(s, Chr(34) & Chr(34), StringComparison.Ordinal) Then
                jsonValue = String.Empty
            Else
                ' Drops the first and last characters, taking the token to be a complete quoted
                ' string.
                s = s.Substring(1, s.Length - 2)
                jsonValue = s
                Dim ii As Integer = s.IndexOf("-"c)
                ' Pre-check before the exact date parse: it needs two or more hyphens, with the
                ' first not at position 0, so text like -5 or a single-hyphen word skips parsing.
                If ii > 0 AndAlso s.LastIndexOf("-"c) > ii Then
                    Dim dt As Date
                    If Date.TryParseExact(s, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                        jsonValue = dt
                    End If
                End If
            End If
        ElseIf String.Equals(s, "null", StringComparison.Ordinal) Then
            jsonValue = Nothing
        ElseIf s.IndexOf(".") < 0 Then
            Dim i As Integer
            If Integer.TryParse(s, Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, i) Then
                jsonValue = i
            Else
                Dim l As Long
                If Long.TryParse(s, Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, l) Then
                    jsonValue = l
                End If
            End If
        Else
            ' NumberStyles.Number allows a sign, thousands separators and a point but no exponent,
            ' so 1.5e3 stays a string while 1,234.5 becomes 1234.5.
            Dim d As Double
            If Double.TryParse(s, Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, d) Then
                jsonValue = d
            End If
        End If

        Return jsonValue
    End Function

    ''' <summary>
    ''' Collects raw strings into a private dictionary, then writes each trimmed, typed value into
    ''' values, overwriting any entry with the same key.
    ''' </summary>
    Friend Shared Sub ParseJsonToDictionary(json As String, values As IDictionary(Of String, Object), removePrefixes As IList(Of String))
        Dim rawValues As New Dictionary(Of String, String)
        ParseJsonToDictionary(json, rawValues, removePrefixes)
        For Each kvp As KeyValuePair(Of String, String) In rawValues
            values(kvp.Key) = GetJsonTypedValue(kvp.Value.Trim)
        Next
    End Sub

    ''' <summary>
    ''' One open container on the scanner's stack. Parent is the enclosing container's full name
    ''' plus an underscore, or empty at the root. Name is the member name seen before the last
    ''' colon, and Index counts the commas seen, which for an array is the current element's
    ''' position.
    ''' </summary>
    <DebuggerDisplay("{Name}")>
    Private Class JsonElementInfo
        Public Parent As String
        Public Name As String
        Public IsArray As Boolean
        Public Index As Integer = 0
        Public ReadOnly Property FullName As String
            Get
                If IsArray Then
                    Return Parent & Index.ToString("G", CultureInfo.InvariantCulture)
                End If
                Return Parent & Name
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Flattens JSON into key/raw-value pairs. For {"a":[1,2],"b":3}, the array is pushed with
    ''' Parent a_, its elements are written as a_0 and a_1, and then b gets 3. Raw values keep their
    ''' quotes and spaces.
    ''' </summary>
    Friend Shared Sub ParseJsonToDictionary(json As String, values As IDictionary(Of String, String), removePrefixes As IList(Of String))
        If String.IsNullOrEmpty(json) Then Return
        Dim items As New List(Of JsonElementInfo)
        Dim immerseQuotes As Boolean = False
        Dim elementInfo As JsonElementInfo = Nothing
        Dim valueStart As Integer = 0
        For ii As Integer = 0 To json.Length - 1
            Dim c As Char = json.Chars(ii)
            ' Every double-quote character flips this flag; colons, commas and brackets count as
            ' structure only while it is off.
            If c.Equals(Chr(34)) Then
                immerseQuotes = Not immerseQuotes
            ElseIf Not immerseQuotes Then
                Select Case json.Chars(ii)
                    Case ":"c
                        Dim name As String = json.Substring(valueStart, ii - valueStart).Trim
                        If name.StartsWith(Chr(34), StringComparison.Ordinal) Then name = name.Substring(1, name.Length - 2)
                        items(items.Count - 1).Name = name
                        valueStart = ii + 1
                    Case ","c, "]"c, "}"c
                        ' valueStart is -1 right after a container closes, so the separator that
                        ' follows does not write the closed container's text as a leaf.
                        If valueStart > 0 Then
                            Dim value As String = json.Substring(valueStart, ii - valueStart)
                            Dim fullName As String = items(items.Count - 1).FullName
                            If removePrefixes IsNot Nothing Then
                                ' Prefixes are applied in list order, each against the name left
                                ' by the previous one, so two matching prefixes can both be
                                ' stripped from one key.
                                For Each prefix As String In removePrefixes
                                    If Not String.IsNullOrEmpty(prefix) AndAlso fullName.StartsWith(prefix) Then fullName = fullName.Remove(0, prefix.Length)
                                Next
                            End If
                            values(fullName) = value
                        End If
                        ' A comma moves to the next element of the innermost container; a closing
                        ' bracket or brace pops it.
                        If c.Equals(","c) Then
                            valueStart = ii + 1
                            items(items.Count - 1).Index += 1
                        Else
                            items.RemoveAt(items.Count - 1)
                            valueStart = -1
                        End If
                    Case "["c, "{"c
                        elementInfo = New JsonElementInfo
                        ' A nested container inherits the enclosing full name, so members of an
                        ' object at index 2 of array a get keys like a_2_x.
                        elementInfo.Parent = If(items.Count = 0, "", items(items.Count - 1).FullName & "_")
                        If c.Equals("["c) Then elementInfo.IsArray = True
                        items.Add(elementInfo)
                        valueStart = ii + 1
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds nested Dictionary and List(Of Object) values. Leaves stay raw token strings,
    ''' including quotes, and are not typed.
    ''' </summary>
    Friend Shared Function ParseJson(json As String) As Object
        If String.IsNullOrEmpty(json) Then Return Nothing
        Dim rootObject As Object = Nothing
        ' Stack of open containers; rootObject keeps the first one created so it survives the
        ' pops.
        Dim items As New List(Of Object)
        Dim immerseQuotes As Boolean = False
        Dim values As Object = Nothing
        ' One key shared by all levels. It is set at each colon and used both for leaves and for
        ' attaching nested containers to a dictionary.
        Dim currentKey As String = Nothing
        Dim currentValue As String = Nothing
        Dim valueStart As Integer = 0
        For ii As Integer = 0 To json.Length - 1
            Dim c As Char = json.Chars(ii)
            If c.Equals(Chr(34)) Then
                immerseQuotes = Not immerseQuotes
            ElseIf Not immerseQuotes Then
                Select Case json.Chars(ii)
                    Case ":"c
                        currentKey = json.Substring(valueStart, ii - valueStart).Trim
                        If currentKey.StartsWith(Chr(34), StringComparison.Ordinal) Then currentKey = currentKey.Substring(1, currentKey.Length - 2)
                        valueStart = ii + 1
                    Case ","c, "]"c, "}"c
                        If valueStart > 0 Then
                            currentValue = json.Substring(valueStart, ii - valueStart).Trim
                            If TypeOf (items(items.Count - 1)) Is IDictionary(Of String, Object) Then
                                CType(items(items.Count - 1), IDictionary(Of String, Object))(currentKey) = currentValue
                            ElseIf TypeOf (items(items.Count - 1)) Is List(Of Object) Then
                                CType(items(items.Count - 1), IList(Of Object)).Add(currentValue)
                            End If
                        End If
                        If c.Equals(","c) Then
                            valueStart = ii + 1
                        Else
                            items.RemoveAt(items.Count - 1)
                            valueStart = -1
                        End If
                    Case "["c
                        values = New List(Of Object)
                        ' The first bracket or brace becomes the root; later ones are attached to
                        ' the innermost open container before being pushed.
                        If items.Count = 0 Then
                            rootObject = values
                        ElseIf TypeOf (items(items.Count - 1)) Is IDictionary(Of String, Object) Then
                            CType(items(items.Count - 1), IDictionary(Of String, Object))(currentKey) = values
                        ElseIf TypeOf (items(items.Count - 1)) Is List(Of Object) Then
                            CType(items(items.Count - 1), IList(Of Object)).Add(values)
                        End If
                        items.Add(values)
                        valueStart = ii + 1
                    Case "{"c
                        values = New Dictionary(Of String, Object)
                        If items.Count = 0 Then
                            rootObject = values
                        ElseIf TypeOf (items(items.Count - 1)) Is IDictionary(Of String, Object) Then
                            CType(items(items.Count - 1), IDictionary(Of String, Object))(currentKey) = values
                        ElseIf TypeOf (items(items.Count - 1)) Is List(Of Object) Then
                            CType(items(items.Count - 1), IList(Of Object)).Add(values)
                        End If
                        items.Add(values)
                        valueStart = ii + 1
                End Select
            End If
        Next
        ' Text with no bracket or brace, such as a bare number, comes back unchanged.
        If rootObject Is Nothing Then Return json
        Return rootObject
    End Function

    ''' <summary>
    ''' Prints the tree with two spaces of indentation per level. A container prints its name and
    ''' opening symbol, then its children, then the closing symbol, and a leaf prints name:value.
    ''' </summary>
    Friend Shared Sub PrintJsonObject(value As Object)
        PrintJsonObject(value, Nothing, "")
    End Sub
    Private Shared Sub PrintJsonObject(value As Object, name As String, offset As String)
        If value Is Nothing Then Return
        If TypeOf (value) Is IDictionary(Of String, Object) Then
            ' {{ is an escaped literal brace in the composite format; a space follows the name
            ' only when one is given.
            Console.WriteLine("{0}{1}{{", offset, name & If(String.IsNullOrEmpty(name), "", " "))
            For Each kvp As KeyValuePair(Of String, Object) In CType(value, IDictionary(Of String, Object))
                PrintJsonObject(kvp.Value, kvp.Key, offset & "  ")
            Next
            Console.WriteLine("{0}}}", offset)
            Return
        End If
        If TypeOf (value) Is List(Of Object) Then
            Console.WriteLine("{0}{1}[", offset, name & If(String.IsNullOrEmpty(name), "", " "))
            For Each o As Object In CType(value, List(Of Object))
                PrintJsonObject(o, Nothing, offset & "  ")
            Next
            Console.WriteLine("{0}]", offset)
            Return
        End If
        ' List elements have no name, so they print as :value.
        Console.WriteLine("{0}{1}:{2}", offset, name, value)
    End Sub

End Class
