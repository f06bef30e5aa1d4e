' Collects debug messages in one shared StringBuilder, appending only while the DebugWebDataClient
' switch is enabled, and reads them back through DebugText.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text

Friend NotInheritable Class WebDataDebug

    Private Shared _DebugStringBuilder As StringBuilder
    ''' <summary>
    ''' Off by default; the switch value can be set in the application configuration.
    ''' </summary>
    Friend Shared DebugWebDataClient As New BooleanSwitch("DebugWebDataClient", "Debug WebDataClient", "0")

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property DebugStringBuilder() As StringBuilder
        Get
            If _DebugStringBuilder Is Nothing Then
                _DebugStringBuilder = New StringBuilder()
            End If
            Return _DebugStringBuilder
        End Get
    End Property

    ''' <summary>
    ''' Calls to these Conditional methods are dropped from callers compiled without the DEBUG
    ''' symbol.
    ''' </summary>
    <Conditional("DEBUG")>
    Friend Shared Sub ResetDebugText()
        ' Avoids creating the builder when nothing has been logged yet.
        If _DebugStringBuilder IsNot Nothing Then
            _DebugStringBuilder.Clear()
        End If
    End Sub

    Friend Shared ReadOnly Property DebugText() As String
        Get
            Return DebugStringBuilder.ToString()
        End Get
    End Property

    <Conditional("DEBUG")>
    Friend Shared Sub PrintText(ByVal text As String)
        If DebugWebDataClient.Enabled Then
            DebugStringBuilder.AppendLine(text)
        End If
    End Sub

    <Conditional("DEBUG")>
    Friend Shared Sub PrintText(ByVal format As String, ByVal ParamArray args As Object())
        If DebugWebDataClient.Enabled Then
            DebugStringBuilder.AppendFormat(CultureInfo.InvariantCulture, format, args)
            DebugStringBuilder.AppendLine()
        End If
    End Sub
End Class
