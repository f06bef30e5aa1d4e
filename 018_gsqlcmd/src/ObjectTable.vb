' Presents a caller's two-dimensional object array through IObjectTable in two ways. ObjectTable
' treats the first dimension as rows and the second as columns. ObjectTableTransposed swaps both
' the bounds and the GetValue indices, so one array can be read with rows and columns exchanged
' without copying it. Bounds come from LBound and UBound, so non-zero lower bounds are reported as
' they are, and a null array reports -1 for every bound.
Imports Microsoft.VisualBasic

''' <summary>
''' Represents one resultset
''' </summary>
Public Class ObjectTable
    Implements IObjectTable
    ''' <summary>
    ''' Holds the caller's array by reference, so later changes to it show through.
    ''' </summary>
    Private Values(,) As Object

    Public ReadOnly Property FirstColumn() As Integer Implements IObjectTable.FirstColumn
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return LBound(Me.Values, 2)
            End If
        End Get
    End Property


    Public ReadOnly Property LastColumn() As Integer Implements IObjectTable.LastColumn
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return UBound(Me.Values, 2)
            End If
        End Get
    End Property


    Public ReadOnly Property FirstRow() As Integer Implements IObjectTable.FirstRow
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return LBound(Me.Values, 1)
            End If
        End Get
    End Property


    Public ReadOnly Property LastRow() As Integer Implements IObjectTable.LastRow
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return UBound(Me.Values, 1)
            End If
        End Get
    End Property


    ''' <summary>
    ''' No range check: indices outside the bounds throw IndexOutOfRangeException.
    ''' </summary>
    Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
        Return Values(row, column)
    End Function

    Public Sub New(ByVal values(,) As Object)
        Me.Values = values
    End Sub
End Class


''' <summary>
''' Transposed resultset
''' </summary>
Public Class ObjectTableTransposed
    Implements IObjectTable
    ''' <summary>
    ''' Indexed (column, row), the same layout DataCleaner works on.
    ''' </summary>
    Private Values(,) As Object

    Public ReadOnly Property FirstColumn() As Integer Implements IObjectTable.FirstColumn
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return LBound(Me.Values, 1)
            End If
        End Get
    End Property


    Public ReadOnly Property LastColumn() As Integer Implements IObjectTable.LastColumn
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return UBound(Me.Values, 1)
            End If
        End Get
    End Property


    Public ReadOnly Property FirstRow() As Integer Implements IObjectTable.FirstRow
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return LBound(Me.Values, 2)
            End If
        End Get
    End Property


    Public ReadOnly Property LastRow() As Integer Implements IObjectTable.LastRow
        Get
            If Me.Values Is Nothing Then
                Return -1
            Else
                Return UBound(Me.Values, 2)
            End If
        End Get
    End Property


    Public Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object Implements IObjectTable.GetValue
        ' Row and column are swapped when indexing, matching the swapped bounds above.
        Return Values(column, row)
    End Function

    Public Sub New(ByVal values(,) As Object)
        Me.Values = values
    End Sub
End Class
