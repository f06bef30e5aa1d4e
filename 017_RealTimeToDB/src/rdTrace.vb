' Writes diagnostic lines through System.Diagnostics.Trace. Each line is stamped with the local
' time of day and the managed thread id, and the trace is flushed after every line. Six
' BooleanSwitch instances, exposed through settable shared properties, let other code decide
' whether to trace an area; none of the helpers here checks a switch. The App, Manager and DDE
' helpers build fixed-width column layouts behind a short prefix and all pass through the
' format-and-arguments WriteLine. That overload formats with the invariant culture and hands the
' text to the String overload. One shared lock serializes each write and flush so lines from
' different threads do not interleave.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Diagnostics
Imports System.Globalization
Imports System.Threading

''' <summary>Token to write compiler symbols that can be used as switches when compiling the project to trace parts of the code.</summary>
''' <remarks>These tokens are written inside code delimiters like Trace.WriteLine
''' Then, the execution of such methods depend on the switches properties.
''' </remarks>
Public NotInheritable Class rdTrace
  ''' <summary>
  ''' The first argument is the name BooleanSwitch looks up in the application's configured
  ''' switches, so the switch stays disabled unless configuration enables it.
  ''' </summary>
  Private Shared _TraceApp As New BooleanSwitch("TraceApp", "Trace application messages")
  Private Shared _TraceManager As New BooleanSwitch("TraceManager", "Trace Manager")
  Private Shared _TraceDDE As New BooleanSwitch("TraceDDE", "Trace DDE")
  Private Shared _TraceRTD As New BooleanSwitch("TraceRTD", "Trace RTD")
  Private Shared _TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL")
  Private Shared _TraceSaving As New BooleanSwitch("TraceSaving", "Trace Saving Data")
  ''' <summary>
  ''' A plain shared flag: this class only stores and returns it and never reads it itself.
  ''' </summary>
  Private Shared _SavingStopped As Boolean = False

  ''' <summary>
  ''' The private constructor keeps the class from being instantiated, since every member is shared.
  ''' </summary>
  Private Sub New()
  End Sub

#Region "Switches"
  ''' <summary>
  ''' Assigning a new switch replaces the instance that every later reader of this property gets.
  ''' </summary>
  Friend Shared Property TraceApp() As BooleanSwitch
    Get
      Return _TraceApp
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceApp = value
    End Set
  End Property
  Friend Shared Property TraceManager() As BooleanSwitch
    Get
      Return _TraceManager
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceManager = value
    End Set
  End Property
  Friend Shared Property TraceDDE() As BooleanSwitch
    Get
      Return _TraceDDE
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceDDE = value
    End Set
  End Property
  Friend Shared Property TraceRTD() As BooleanSwitch
    Get
      Return _TraceRTD
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceRTD = value
    End Set
  End Property
  Friend Shared Property TraceSQL() As BooleanSwitch
    Get
      Return _TraceSQL
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceSQL = value
    End Set
  End Property
  Friend Shared Property TraceSaving() As BooleanSwitch
    Get
      Return _TraceSaving
    End Get
    Set(ByVal value As BooleanSwitch)
      _TraceSaving = value
    End Set
  End Property
  Friend Shared Property SavingStopped() As Boolean
    Get
      Return _SavingStopped
    End Get
    Set(ByVal value As Boolean)
      _SavingStopped = value
    End Set
  End Property
#End Region

#Region "Utilities"
  ''' <summary>
  ''' The one lock shared by both single-message overloads, so the write and its flush happen as a
  ''' unit for each line.
  ''' </summary>
  Private Shared WriteLock As New Object
  ''' <summary>
  ''' {1,3} right-aligns the thread id in three characters and HH gives a 24-hour clock; for
  ''' example, message "x" on thread 9 at 14:03:07.250 becomes "14:03:07.250   9 x", and a null
  ''' message leaves the last column empty.
  ''' </summary>
  Friend Shared Sub WriteLine(ByVal message As Object)
    SyncLock WriteLock
      Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message))
      ' Flushing after every line pushes the text to the listeners at once, at the cost of one
      ' flush per call.
      Trace.Flush()
    End SyncLock
  End Sub
  Friend Shared Sub WriteLine(ByVal message As String)
    SyncLock WriteLock
      Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:HH:mm:ss.fff} {1,3} {2}", DateTime.Now, Thread.CurrentThread.ManagedThreadId, message))
      Trace.Flush()
    End SyncLock
  End Sub
  ''' <summary>
  ''' String.Format returns a String, so the next call binds to the String overload instead of
  ''' recursing; the message itself is not formatted again, so braces inside it are written as they
  ''' are.
  ''' </summary>
  Friend Shared Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
    WriteLine(String.Format(CultureInfo.InvariantCulture, format, args))
  End Sub
#End Region

#Region "App"
  Friend Shared Sub TraceAppMessage(ByVal message As String)
    WriteLine("App {0}", message)
  End Sub
#End Region

#Region "Manager"
  Friend Shared Sub TraceManagerEvent(ByVal message As String)
    WriteLine("MGR {0}", message)
  End Sub
  ''' <summary>
  ''' Negative alignments left-align and pad to 25 and 30 characters; with a null server both
  ''' columns stay blank, so the row keeps its shape.
  ''' </summary>
  Friend Shared Sub TraceManagerServerEvent(ByVal action As String, ByVal server As IRDServer)
    If server Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2}", action, Nothing, Nothing)
    Else
      WriteLine("MGR {0,-25} {1,-30} {2}", action, server.ProgID, If(server.IsOperational, "Operational", "NotOperational"))
    End If
  End Sub
  Friend Shared Sub TraceManagerServerEvent(ByVal action As String, ByVal server As IRDServer, ByVal message As String)
    If server Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, Nothing, Nothing, message)
    Else
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, server.ProgID, If(server.IsOperational, "Operational", "NotOperational"), message)
    End If
  End Sub
  ''' <summary>
  ''' The caller's format and arguments are expanded with the invariant culture and become the
  ''' fourth column, after a state column padded to 15.
  ''' </summary>
  Friend Shared Sub TraceManagerServerEvent(ByVal action As String, ByVal server As IRDServer, ByVal format As String, ByVal ParamArray args() As Object)
    If server Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, Nothing, Nothing, String.Format(CultureInfo.InvariantCulture, format, args))
    Else
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, server.ProgID, If(server.IsOperational, "Operational", "NotOperational"), String.Format(CultureInfo.InvariantCulture, format, args))
    End If
  End Sub
  ''' <summary>
  ''' These mirror the server overloads but show the table name and the text of its State value.
  ''' </summary>
  Friend Shared Sub TraceManagerTableEvent(ByVal action As String, ByVal table As rdTable)
    If table Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2}", action, Nothing, Nothing)
    Else
      WriteLine("MGR {0,-25} {1,-30} {2}", action, table.TableName, table.State.ToString)
    End If
  End Sub
  Friend Shared Sub TraceManagerTableEvent(ByVal action As String, ByVal table As rdTable, ByVal message As String)
    If table Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, Nothing, Nothing, message)
    Else
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, table.TableName, table.State.ToString, message)
    End If
  End Sub
  Friend Shared Sub TraceManagerTableEvent(ByVal action As String, ByVal table As rdTable, ByVal format As String, ByVal ParamArray args() As Object)
    If table Is Nothing Then
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, Nothing, Nothing, String.Format(CultureInfo.InvariantCulture, format, args))
    Else
      WriteLine("MGR {0,-25} {1,-30} {2,-15} {3}", action, table.TableName, table.State.ToString, String.Format(CultureInfo.InvariantCulture, format, args))
    End If
  End Sub
#End Region

#Region "DDE"
  ''' <summary>
  ''' DDE rows pad the action to 25, the topic to 6 and the item to 30; alignment only pads and
  ''' never truncates, so a topic longer than 6 characters pushes the later columns right.
  ''' </summary>
  Friend Shared Sub TraceDdeConnectData(ByVal topic As String, ByVal item As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30}", "Connect", topic, item)
  End Sub
  Friend Shared Sub TraceDdeDisconnectData(ByVal topic As String, ByVal item As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30}", "Disconnect", topic, item)
  End Sub

  Friend Shared Sub TraceDdeCreateClient(ByVal topic As String)
    WriteLine("DDE {0,-25} {1,-6}", "CreateClient", topic)
  End Sub

  Friend Shared Sub TraceDdeRequest(ByVal topic As String, ByVal item As String, ByVal value As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} {3}", "Request", topic, item, value)
  End Sub
  Friend Shared Sub TraceDdeStartAdvise(ByVal topic As String, ByVal item As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30}", "StartAdvise", topic, item)
  End Sub
  Friend Shared Sub TraceDdeAdvise(ByVal topic As String, ByVal item As String, ByVal value As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} {3}", "Advise", topic, item, value)
  End Sub
  Friend Shared Sub TraceDdeStopAdvise(ByVal topic As String, ByVal item As String)
    WriteLine("DDE {0,-25} {1,-6} {2,-30}", "StopAdvise", topic, item)
  End Sub
  ''' <summary>
  ''' This row uses the same "Disconnect" label as TraceDdeDisconnectData but has no item column,
  ''' which is how the two entries differ in the trace.
  ''' </summary>
  Friend Shared Sub TraceDdeDisconnectClient(ByVal topic As String)
    WriteLine("DDE {0,-25} {1,-6}", "Disconnect", topic)
  End Sub
  Friend Shared Sub TraceDdeDisconnected(ByVal topic As String)
    WriteLine("DDE {0,-25} {1,-6}", "Disconnected", topic)
  End Sub

  ''' <summary>
  ''' Index order puts the retry count ({5}) before the code and message ({3} {4}), and Nothing
  ''' leaves the item column blank; for example, retry 2 with code 5 ends with "Retry: 2 Exception:
  ''' 5 " followed by the message.
  ''' </summary>
  Friend Shared Sub TraceDdeCreateClientException(ByVal topic As String, ByVal code As Integer, ByVal message As String, _
                                                  ByVal retryCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Retry: {5} Exception: {3} {4}", "CreateClient", topic, Nothing, code, message, _
              retryCount)
  End Sub
  ''' <summary>
  ''' The same exception layout as above, with the item filled in; the action column shows the fixed
  ''' label passed here.
  ''' </summary>
  Friend Shared Sub TraceDdeRequestException(ByVal topic As String, ByVal item As String, ByVal code As Integer, ByVal message As String, _
                                               ByVal retryCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Retry: {5} Exception: {3} {4}", "Connect", topic, item, code, message, retryCount)
  End Sub
  Friend Shared Sub TraceDdeStartAdviseException(ByVal topic As String, ByVal item As String, ByVal code As Integer, ByVal message As String, _
                                                 ByVal retryCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Retry: {5} Exception: {3} {4}", "StartAdvise", topic, item, code, message, retryCount)
  End Sub
  Friend Shared Sub TraceDdeStopAdviseException(ByVal topic As String, ByVal item As String, ByVal code As Integer, ByVal message As String, _
                                                ByVal retryCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Retry: {5} Exception: {3} {4}", "StoptAdvise", topic, item, code, message, retryCount)
  End Sub

  ''' <summary>
  ''' The topic count follows a blank item column so it lines up with the other DDE rows.
  ''' </summary>
  Friend Shared Sub TraceDdeAddTopic(ByVal topic As String, ByVal topicCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Topic count: {3}", "AddTopic", topic, Nothing, topicCount)
  End Sub
  Friend Shared Sub TraceDdeRemoveTopic(ByVal topic As String, ByVal topicCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Topic count: {3}", "RemoveTopic", topic, Nothing, topicCount)
  End Sub

  ''' <summary>
  ''' The item count is labelled "Cell count" in the output, after the topic and item columns.
  ''' </summary>
  Friend Shared Sub TraceDdeAddItem(ByVal topic As String, ByVal item As String, ByVal itemCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Cell count: {3}", "AddItem", topic, item, itemCount)
  End Sub
  Friend Shared Sub TraceDdeRemoveItem(ByVal topic As String, ByVal item As String, ByVal itemCount As Integer)
    WriteLine("DDE {0,-25} {1,-6} {2,-30} Cell count: {3}", "RemoveItem", topic, item, itemCount)
  End Sub

#End Region

End Class
