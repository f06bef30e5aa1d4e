' The Excel real-time data server contract, with DispIds 10 to 15 fixed to match the COM
' interface. Excel calls ServerStart with a callback, then ConnectData once per topic ID with its
' strings. After the server signals UpdateNotify, Excel calls RefreshData, which returns a two-row
' array of topic IDs and values. DisconnectData releases a topic, Heartbeat reports liveness, and
' ServerTerminate ends the session.
Imports RenlaLix
Imports System.Runtime.InteropServices

Namespace Global.Microsoft.Office.Interop.Excel
<ComImport(), Guid("EC0E6191-DB51-11D3-8F3E-00C04F3651B8")> _
Public Interface IRtdServer

    <DispId(10)> _
    Function ServerStart(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal CallbackObject As IRTDUpdateEvent) As Integer

    <DispId(11)> _
    Function ConnectData(<[In]()> ByVal TopicID As Integer, <[In]()> ByRef Strings As System.Array, <[In](), Out()> ByRef GetNewValues As Boolean) As <MarshalAs(UnmanagedType.[Struct])> Object

    <DispId(12)> _
    Function RefreshData(<[In](), Out()> ByRef TopicCount As Integer) As System.Array

    <DispId(13)> _
    Sub DisconnectData(<[In]()> ByVal TopicID As Integer)

    <DispId(14)> _
    Function Heartbeat() As Integer

    <DispId(15)> _
    Sub ServerTerminate()

End Interface
End Namespace
