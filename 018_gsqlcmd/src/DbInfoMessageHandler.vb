' Passes informational messages from any ADO.NET connection to one callback of type
' EventHandler(Of DbInfoMessageEventArgs). AddInfoMessageHandler wraps the callback in a new
' instance and subscribes that instance's InfoMessageHandler method. SqlClient, OleDb and Odbc
' connections are subscribed directly. Other connections are subscribed by reflection on an
' InfoMessage event, or failing that a Notice event. Each incoming event is turned into text by
' DbInfoMessageEventArgs before the callback runs. InternalInfoMessageHandler sends the program's
' own messages through the same callback, with the handler instance as sender.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.StringComparison
Imports System.Reflection
Imports System.Security

Public Class DbInfoMessageHandler

    ''' <summary>
    ''' Callback given by the caller; when it is Nothing, both relay methods return without doing
    ''' anything.
    ''' </summary>
    Private _InfoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)

    Public Sub New(ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs))
        _InfoMessageHandler = infoMessageHandler
    End Sub

    ''' <summary>
    ''' The loose (Object, EventArgs) signature lets the reflection attach methods bind this one
    ''' method to each provider's own event delegate type through Delegate.CreateDelegate.
    ''' </summary>
    Public Sub InfoMessageHandler(ByVal sender As Object, ByVal e As EventArgs)
        If _InfoMessageHandler IsNot Nothing Then
            _InfoMessageHandler(sender, New DbInfoMessageEventArgs(e))
        End If
    End Sub

    Public Sub InternalInfoMessageHandler(ByVal message As String)
        If _InfoMessageHandler IsNot Nothing Then
            _InfoMessageHandler(Me, New DbInfoMessageEventArgs(message))
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing and subscribes nothing when no callback is given. Otherwise it returns the
    ''' wrapper even when no event could be attached.
    ''' </summary>
    Friend Shared Function AddInfoMessageHandler(ByVal connection As DbConnection, ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As DbInfoMessageHandler
        If infoMessageHandler IsNot Nothing Then
            Dim Result As New DbInfoMessageHandler(infoMessageHandler)

            If TypeOf connection Is SqlConnection Then
                With DirectCast(connection, SqlConnection)
                    ' Removing before adding keeps this wrapper from being subscribed twice to the
                    ' same connection.
                    RemoveHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                    AddHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                End With
            ElseIf TypeOf connection Is OleDbConnection Then
                With DirectCast(connection, OleDbConnection)
                    RemoveHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                    AddHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                End With
            ElseIf TypeOf connection Is OdbcConnection Then
                With DirectCast(connection, OdbcConnection)
                    RemoveHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                    AddHandler .InfoMessage, AddressOf Result.InfoMessageHandler
                End With
            ElseIf Not AttachInfoMessageHandler(connection, Result) Then
                AttachPostgreSqlInfoMessageHandler(connection, Result)
            End If

            Return Result
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a public InfoMessage event on the runtime connection type and builds a delegate of
    ''' that event's own handler type, bound to dbHandler.InfoMessageHandler. It returns False when
    ''' the event or method is absent. It also returns False on any of the caught reflection errors,
    ''' such as the ArgumentException CreateDelegate raises when the signatures cannot bind.
    ''' </summary>
    Friend Shared Function AttachInfoMessageHandler(ByVal connection As DbConnection, ByVal dbHandler As DbInfoMessageHandler) As Boolean
        Try
            Dim connectionEvent As EventInfo = connection.GetType().GetEvent("InfoMessage")
            If connectionEvent Is Nothing Then Return False
            Dim handlerType As Type = connectionEvent.EventHandlerType

            Dim handler As MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
            If handler Is Nothing Then Return False
            Dim handlerDelegate As [Delegate] = [Delegate].CreateDelegate(handlerType, dbHandler, handler)

            connectionEvent.RemoveEventHandler(connection, handlerDelegate)
            connectionEvent.AddEventHandler(connection, handlerDelegate)

            Return True
        Catch ex As ArgumentException
        Catch ex As MemberAccessException
        Catch ex As AmbiguousMatchException
        Catch ex As SecurityException
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same steps as AttachInfoMessageHandler, but for an event named Notice.
    ''' DbInfoMessageEventArgs then reads Notice.MessageText when the arguments are Npgsql's
    ''' NpgsqlNoticeEventArgs.
    ''' </summary>
    Friend Shared Function AttachPostgreSqlInfoMessageHandler(ByVal connection As DbConnection, ByVal dbHandler As DbInfoMessageHandler) As Boolean
        Try
            Dim connectionEvent As EventInfo = connection.GetType().GetEvent("Notice")
            If connectionEvent Is Nothing Then Return False
            Dim handlerType As Type = connectionEvent.EventHandlerType

            Dim handler As MethodInfo = dbHandler.GetType().GetMethod("InfoMessageHandler")
            If handler Is Nothing Then Return False
            Dim handlerDelegate As [Delegate] = [Delegate].CreateDelegate(handlerType, dbHandler, handler)

            connectionEvent.RemoveEventHandler(connection, handlerDelegate)
            connectionEvent.AddEventHandler(connection, handlerDelegate)

            Return True
        Catch ex As ArgumentException
        Catch ex As MemberAccessException
        Catch ex As AmbiguousMatchException
        Catch ex As SecurityException
        End Try

        Return False
    End Function

End Class
