Imports RenlaLix
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel
<ComImport()> _
<Guid("A43788C1-D91B-11D3-8F39-00C04F3651B8")> _
Public Interface IRTDUpdateEvent

    ''' <summary>
    ''' Excel's callback. Calling it asks Excel to call RefreshData later rather than pushing values
    ''' directly.
    ''' </summary>
    <DispId(10)> _
    Sub UpdateNotify()

    ''' <summary>
    ''' Milliseconds between the host's Heartbeat calls.
    ''' </summary>
    <DispId(11)> _
    Property HeartbeatInterval() As Integer

    ''' <summary>
    ''' Called by the server when it stops on its own.
    ''' </summary>
    <DispId(12)> _
    Sub Disconnect()

End Interface
End Namespace
