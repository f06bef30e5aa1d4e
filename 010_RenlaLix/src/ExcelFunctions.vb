Imports System.Runtime.InteropServices

''' <summary>
''' Excel error values for cells. A value returned as an ErrorWrapper reaches the cell as an Excel
''' error, e.g. #N/A.
''' </summary>
Friend NotInheritable Class ExcelFunctions
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Excel's error numbers, as the worksheet function CVErr takes them.
    ''' </summary>
    Friend Enum CVErrEnum As Integer
        ErrNA = 2042
    End Enum

    ''' <summary>
    ''' Excel reads a COM error code of &amp;H800A0000 plus the error number as that cell error.
    ''' </summary>
    Friend Shared Function CVErr(ByVal whichError As CVErrEnum) As Object
        Return New ErrorWrapper(&H800A0000 Or CInt(whichError))
    End Function
End Class
