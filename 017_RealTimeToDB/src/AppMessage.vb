' Broadcasts application messages through a shared event. The format overload builds the text with
' the invariant culture and hands it to the plain overload, which writes it to the app trace when
' that is enabled and then raises AppMessageAdded.
Imports System.Globalization

Public Class AppMessageEventArgs
    Inherits EventArgs

    Public ReadOnly Property Message As String

    Public Sub New(message As String)
        Me.Message = message
    End Sub
End Class

Public NotInheritable Class AppMessage
    ''' <summary>
    ''' The private constructor leaves only the shared members to use.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Event AppMessageAdded As EventHandler(Of AppMessageEventArgs)

    Friend Shared Sub Add([sender] As Object, ByVal messageFormat As String, ByVal ParamArray args() As Object)
        Add([sender], String.Format(CultureInfo.InvariantCulture, messageFormat, args))
    End Sub
    Friend Shared Sub Add([sender] As Object, ByVal message As String)
        If rdTrace.TraceApp.Enabled Then
            rdTrace.TraceAppMessage(message)
        End If

        RaiseEvent AppMessageAdded([sender], New AppMessageEventArgs(message))
    End Sub
End Class
