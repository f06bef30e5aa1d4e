''' <summary>
''' Parses a text file into a two-dimensional object array through WebDataClient.GetTextData and
''' exposes it as a table addressed by data row and column. The array is indexed (column, row) with
''' headers in row 0, so every accessor shifts the caller's zero-based row by one. Columns maps
''' header text, ignoring case, to its column index.
''' </summary>
Public Class TaskFile
    Private Data(,) As Object = New Object(0, 0) {}
    Private _Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal fileName As String, ByVal inputEncoding As System.Text.Encoding)
        ReDim Data(0, 0)
        ' This placeholder stays when the file is missing or no parser accepts the text; otherwise
        ' GetTextData replaces the whole array by reference.
        Data(0, 0) = "No data"
        _FileName = fileName
        If System.IO.File.Exists(fileName) Then
            Dim text = System.IO.File.ReadAllText(fileName, _
                If(inputEncoding Is Nothing, System.Text.Encoding.Default, inputEncoding))
            Dim status As Integer = WebDataClient.GetTextData(text, Nothing, Data)
            If status = 200 Then
                For i = 1 To Data.GetLength(0) - 1
                    ' Header row 0 supplies the keys, and a repeated header keeps the last column
                    ' index.
                    _Columns(Data(i, 0)) = i
                Next
            End If
        End If
    End Sub

    Public ReadOnly Property FileName As String

    Public ReadOnly Property Columns() As Dictionary(Of String, Integer)
        Get
            Return _Columns
        End Get
    End Property

    Public ReadOnly Property RowCount() As Integer
        Get
            Return Data.GetLength(1) - 1
        End Get
    End Property

    Default Public ReadOnly Property Value(row As Integer, columnName As String) As Object
        Get
            Dim col As Integer
            If Not _Columns.TryGetValue(columnName, col) Then
                Return Nothing
            End If
            Return Data(col, row + 1)
        End Get
    End Property

    Default Public ReadOnly Property Value(row As Integer, col As Integer) As Object
        Get
            Return Data(col, row + 1)
        End Get
    End Property

    Public ReadOnly Property StringValue(row As Integer, col As Integer) As String
        Get
            Return Data(col, row + 1)
        End Get
    End Property

    Public ReadOnly Property IntegerValue(row As Integer, col As Integer) As Integer
        Get
            Dim nrow = row + 1
            If Data(col, nrow) Is Nothing Then
                Return 0
            ElseIf TypeOf Data(col, nrow) Is Double OrElse TypeOf Data(col, nrow) Is Integer Then
                ' Object-to-Integer conversion rounds a Double to the nearest even integer, so 2.5
                ' gives 2 and 3.5 gives 4; text and other types read as 0.
                Return Data(col, nrow)
            Else
                Return 0
            End If
        End Get
    End Property
End Class
