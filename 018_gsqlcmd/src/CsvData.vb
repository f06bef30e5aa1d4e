' Loads a delimited text file into a two-dimensional array indexed as (column, row), with row 0
' holding the header names, and builds name-to-column maps over it. The constructor reads the
' text, detects whether a row-number column is present, settles the separator, parses, then fills
' FieldNames, FieldColumns and FieldSkipped from the header row or, when a format file is given,
' from its field list. CleanData is a separate call made after construction.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Friend Class CsvData

    Private _Data(,) As Object
    Public Property Data As Object(,)
        Get
            Return _Data
        End Get
        Set(value As Object(,))
            _Data = value
        End Set
    End Property

    Private _ColumnSeparator As String
    Public Property ColumnSeparator As String
        Get
            Return _ColumnSeparator
        End Get
        Set(value As String)
            _ColumnSeparator = value
        End Set
    End Property

    Private _FieldNames As New List(Of String)
    Public ReadOnly Property FieldNames As IList(Of String)
        Get
            Return _FieldNames
        End Get
    End Property

    ''' <summary>
    ''' Lookups here ignore case, unlike FieldSkipped; with duplicate names, FieldNames keeps every
    ''' entry while both maps keep the last column seen.
    ''' </summary>
    Private _FieldColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property FieldColumns As IDictionary(Of String, Integer)
        Get
            Return _FieldColumns
        End Get
    End Property

    Private _FieldSkipped As New Dictionary(Of String, Boolean)
    Public ReadOnly Property FieldSkipped As IDictionary(Of String, Boolean)
        Get
            Return _FieldSkipped
        End Get
    End Property

    Private _HasLessColumns As Boolean
    Public ReadOnly Property HasLessColumns As Boolean
        Get
            Return _HasLessColumns
        End Get
    End Property

    Private _HasRowNum As Boolean
    Public ReadOnly Property HasRowNum As Boolean
        Get
            Return _HasRowNum
        End Get
    End Property

    Public Sub New(csvFileName As String, fmtFileName As String, inputEncoding As Encoding, columnSeparator As String)
        Dim currSchemaIni As String = Nothing
        Dim currCsv As String = CommandLine.ReadAllText(csvFileName, inputEncoding)
        _HasRowNum = ParserCsv.HasRowNum(currCsv)

        Data = New Object(0, 0) {}
        ' An explicit separator wins, and only a null or empty one triggers detection from the
        ' text; it must be settled before the parser is built because it is passed as
        ' InputSeparator.
        If Not String.IsNullOrEmpty(columnSeparator) Then
            Me.ColumnSeparator = columnSeparator
        Else
            Me.ColumnSeparator = ParserCsv.GetColumnSeparator(currCsv)
        End If

        Dim parser As New ParserCsv(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"InputSeparator", Me.ColumnSeparator}})
        parser.ParseText(currCsv, Data, currSchemaIni)

        If String.IsNullOrEmpty(fmtFileName) Then
            For i As Integer = 0 To Data.GetLength(0) - 1
                Dim c As String = CStr(Data(i, 0))
                ' A header named _RowNum is left out of the maps only when the text was not
                ' detected as having a row-number column.
                If Not (String.Equals(c, "_RowNum", StringComparison.OrdinalIgnoreCase) AndAlso Not _HasRowNum) Then
                    _FieldNames.Add(c)
                    _FieldColumns(c) = i
                    _FieldSkipped(c) = False
                End If
            Next

        Else
            Dim fmtReader As New FmtReader(fmtFileName, inputEncoding)
            ' Fields with Size "0" take no column, and the counter is bumped before use, so the
            ' first sized field maps to column 0 when a row number is present and to column 1
            ' otherwise; Order "0" marks a field as skipped.
            Dim column As Integer = If(_HasRowNum, -1, 0)
            For Each field As FmtField In fmtReader.Fields
                If field.Size <> "0" Then
                    column += 1

                    Dim fieldName As String = FmtField.GetUnquotedValue(field.Name)
                    _FieldNames.Add(fieldName)
                    _FieldColumns(fieldName) = column
                    _FieldSkipped(fieldName) = field.Order = "0"
                End If
            Next

            ' Column now holds the last index assigned; e.g. without row numbers, three sized
            ' fields give columns 1 to 3, so Data needs at least four columns or the constructor
            ' throws.
            If Data.GetLength(0) <= column Then
                _HasLessColumns = True
            End If

            If HasLessColumns Then
                Throw New InvalidOperationException([String].Format(CultureInfo.InvariantCulture, "{0} has {1} columns while {2} has {3}", csvFileName, Data.GetLength(0) - If(HasRowNum, 0, 1), fmtFileName, _FieldColumns.Count))
            End If

        End If

    End Sub

    Public Sub CleanData()
        Call DataCleaner.CleanArray(Data)
    End Sub

End Class
