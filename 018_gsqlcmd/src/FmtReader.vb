' Loads a field-description file into a list of FmtField records, one per non-blank line after the
' first two. The constructor reads all lines, and ReadLine splits each one with ReadField into up
' to eight space-separated tokens in a fixed order. Quoted tokens keep their quotes, which
' GetUnquotedValue can strip later.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Text

Friend Class FmtField
    Public Number As String
    Public DataType As String
    Public F As String
    Public Size As String
    Public Separator As String
    Public Order As String
    Public Name As String
    Public Collation As String

    ''' <summary>
    ''' Strips one pair of enclosing double quotes: '"a"' gives 'a', while '""' has length 2 and is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function GetUnquotedValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value

        ElseIf value.Length > 2 AndAlso value.StartsWith("""", StringComparison.Ordinal) AndAlso value.EndsWith("""", StringComparison.Ordinal) Then
            Return value.Substring(1, value.Length - 2)
        Else
            Return value
        End If
    End Function
End Class

Friend Class FmtReader
    Public ReadOnly Property Fields As IList(Of FmtField)
        Get
            Return _Fields
        End Get
    End Property
    Private _Fields As New List(Of FmtField)

    ''' <summary>
    ''' Reads one token at position and moves position past it and any spaces that follow. A token
    ''' starting with a quote runs to the next quote not preceded by a backslash and keeps both
    ''' quotes; otherwise it ends at the next space. Past the end of s, value keeps what it had.
    ''' </summary>
    Private Shared Sub ReadField(ByVal s As String, ByRef position As Integer, ByRef value As String)
        If position < s.Length Then
            Dim p As Integer
            If s(position) = """"c Then
                p = s.IndexOf(""""c, position + 1)
                Do While p > 0 AndAlso s(p - 1) = "\"c
                    p = s.IndexOf(""""c, p + 1)
                Loop
                p += 1
            Else
                p = s.IndexOf(" "c, position + 1)
                If p < 0 Then p = s.Length
            End If
            value = s.Substring(position, p - position)
            position = p + 1
            Do While position < s.Length AndAlso s(position) = " "c
                position += 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Fields missing at the end of a line stay Nothing. For example, '1 SQLCHAR 0 12 "," 1 Id'
    ''' fills seven fields, with Separator holding '","' including its quotes, and leaves Collation
    ''' Nothing.
    ''' </summary>
    Private Sub ReadLine(ByVal s As String)
        Dim position As Integer = 0
        Dim field As New FmtField

        ReadField(s, position, field.Number)
        ReadField(s, position, field.DataType)
        ReadField(s, position, field.F)
        ReadField(s, position, field.Size)
        ReadField(s, position, field.Separator)
        ReadField(s, position, field.Order)
        ReadField(s, position, field.Name)
        ReadField(s, position, field.Collation)

        _Fields.Add(field)
    End Sub

    Public Sub New(ByVal fileName As String, ByVal inputEncoding As Encoding)
        If Not String.IsNullOrEmpty(fileName) Then
            If Not File.Exists(fileName) Then Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, "File {0} not exists", fileName))

            Dim lines As String() = CommandLine.ReadAllLines(fileName, inputEncoding)
            ' Starts at index 2, so the first two lines are never parsed as fields; an empty file
            ' name yields an empty Fields list.
            For i As Integer = 2 To lines.Length - 1
                If Not String.IsNullOrEmpty(lines(i).Trim) Then ReadLine(lines(i).Trim)
            Next
        End If
    End Sub

End Class
