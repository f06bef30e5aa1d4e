''' <summary>
''' Reads typed values from a data reader column by ordinal, turning a database null into a fixed
''' fallback for each type: Nothing for objects, strings and nullable dates, 0 for integers, False
''' for booleans. Strings are trimmed of surrounding whitespace. Booleans accept a native Boolean, a
''' string equal to TRUE, YES or 1 in any case, or any other value whose text is exactly "1", as
''' with a bit column. Every other value reads as False.
''' </summary>
Friend NotInheritable Class DataReaderHelper
    Private Sub New()
    End Sub

    Friend Shared Function GetObject(ByVal reader As IDataReader, ByVal ordinal As Integer) As Object
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return reader.GetValue(ordinal)
    End Function

    Friend Shared Function GetString(ByVal reader As IDataReader, ByVal ordinal As Integer) As String
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return reader.GetValue(ordinal).ToString().Trim()
    End Function

    Friend Shared Function GetInteger(ByVal reader As IDataReader, ByVal ordinal As Integer) As Integer
        If reader.IsDBNull(ordinal) Then Return 0
        Return CInt(reader.GetValue(ordinal))
    End Function

    Friend Shared Function GetNullableDateTime(ByVal reader As IDataReader, ByVal ordinal As Integer) As Date?
        If reader.IsDBNull(ordinal) Then Return Nothing
        Return CDate(reader.GetValue(ordinal))
    End Function

    Friend Shared Function GetBoolean(ByVal reader As IDataReader, ByVal ordinal As Integer) As Boolean
        If reader.IsDBNull(ordinal) Then Return False
        Dim o As Object = reader.GetValue(ordinal)
        If TypeOf o Is String Then
            Select Case CStr(o).ToUpperInvariant()
                Case "TRUE", "YES", "1"
                    Return True
            End Select
            Return False
        ElseIf TypeOf o Is Boolean Then
            Return CBool(o)
        Else
            Return (o.ToString() = "1") ' bit
        End If
    End Function
End Class
