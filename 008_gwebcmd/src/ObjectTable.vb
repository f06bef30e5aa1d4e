''' <summary>
''' Two adapters expose a two-dimensional object array through IObjectTable. ObjectTable reads
''' dimension 0 as rows and dimension 1 as columns, and ObjectTableTransposed swaps them, which
''' suits the (column, row) arrays the parsers here build. The bounds come from LBound and UBound,
''' so an array with non-zero lower bounds keeps them, and every bound is -1 while the array is
''' Nothing.
''' </summary>
Public Class ObjectTable
	Implements IObjectTable

    Private _values As Object(,)

    Public ReadOnly Property FirstColumn As Integer Implements IObjectTable.FirstColumn
        Get
            If _values Is Nothing Then Return -1
            Return LBound(_values, 2)
        End Get
    End Property

    Public ReadOnly Property LastColumn As Integer Implements IObjectTable.LastColumn
        Get
            If _values Is Nothing Then Return -1
            Return UBound(_values, 2)
        End Get
    End Property

    Public ReadOnly Property FirstRow As Integer Implements IObjectTable.FirstRow
        Get
            If _values Is Nothing Then Return -1
            Return LBound(_values, 1)
        End Get
    End Property

    Public ReadOnly Property LastRow As Integer Implements IObjectTable.LastRow
        Get
            If _values Is Nothing Then Return -1
            Return UBound(_values, 1)
        End Get
    End Property

    ''' <summary>
    ''' The array must be set and row and column must lie within the First and Last bounds;
    ''' otherwise the array access throws.
    ''' </summary>
    Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
        Return _values(row, column)
    End Function

    Public Sub New(ByVal values As Object(,))
        _values = values
    End Sub

End Class

''' <summary>
''' For an array sized (2, 5), columns run 0..2 and rows 0..5, and GetValue(4, 1) reads values(1,
''' 4).
''' </summary>
Public Class ObjectTableTransposed
	Implements IObjectTable

    Private _values As Object(,)

    Public ReadOnly Property FirstColumn As Integer Implements IObjectTable.FirstColumn
        Get
            If _values Is Nothing Then Return -1
            Return LBound(_values, 1)
        End Get
    End Property

    Public ReadOnly Property LastColumn As Integer Implements IObjectTable.LastColumn
        Get
            If _values Is Nothing Then Return -1
            Return UBound(_values, 1)
        End Get
    End Property

    Public ReadOnly Property FirstRow As Integer Implements IObjectTable.FirstRow
        Get
            If _values Is Nothing Then Return -1
            Return LBound(_values, 2)
        End Get
    End Property

    Public ReadOnly Property LastRow As Integer Implements IObjectTable.LastRow
        Get
            If _values Is Nothing Then Return -1
            Return UBound(_values, 2)
        End Get
    End Property

    Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
        Return _values(column, row)
    End Function

    Public Sub New(ByVal values As Object(,))
        _values = values
    End Sub

End Class
