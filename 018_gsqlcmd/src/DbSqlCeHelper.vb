' Runs SQL Server Compact engine operations without a compile-time reference: the engine type
' comes from the named provider's assembly, is built with the connection string and gets its
' method called by late binding. Failures return False with the text in message, which success
' leaves unchanged.
Imports System.Reflection
Imports System.Configuration
Imports System.Data.Common

Public NotInheritable Class DbSqlCeHelper
    Private Sub New()

    End Sub

    Public Shared Function CreateDatabase(ByVal providerName As String, ByVal connectionString As String, ByRef message As String) As Boolean
        Return ExecuteEngineCommand(providerName, connectionString, "CreateDatabase", message)
    End Function

    Public Shared Function ExecuteEngineCommand(ByVal providerName As String, ByVal connectionString As String, ByVal command As String, ByRef message As String) As Boolean
        Dim objType As System.Type = Nothing
        Dim objSqlCeEngine As Object = Nothing
        Dim objDbProviderFactory As DbProviderFactory = Nothing
        Try
            objDbProviderFactory = DbProviderFactories.GetFactory(providerName)
            ' The registered provider's assembly decides which engine version is loaded.
            objType = Reflection.Assembly.Load(objDbProviderFactory.GetType().Assembly.FullName).GetType("System.Data.SqlServerCe.SqlCeEngine")
        Catch ex As DbException
            message = ex.Message
            Return False
        Catch ex As ArgumentException
            message = ex.Message
            Return False
        Catch ex As System.IO.IOException
            message = ex.Message
            Return False
        Catch ex As ConfigurationException
            message = ex.Message
            Return False
        Finally
            If objDbProviderFactory IsNot Nothing Then objDbProviderFactory = Nothing
        End Try

        ' If the type was not found, objType is Nothing and CreateInstance throws
        ' ArgumentNullException, a SystemException, so the caller still gets False.
        Try
            objSqlCeEngine = Activator.CreateInstance(objType, connectionString)
            ' Only Compact and Repair get arguments; an unknown command name fails in the catch
            ' below.
            Select Case command
                Case "Compact"
                    CallByName(objSqlCeEngine, command, CallType.Method, String.Empty)
                Case "Repair"
                    CallByName(objSqlCeEngine, command, CallType.Method, String.Empty, 2)
                Case Else
                    CallByName(objSqlCeEngine, command, CallType.Method)
            End Select
            Return True
        Catch ex As System.SystemException
            message = ex.Message
            Return False
        Finally
            ' Dispose runs on both success and failure once an engine exists.
            If objSqlCeEngine IsNot Nothing Then CallByName(objSqlCeEngine, "Dispose", CallType.Method)
        End Try
    End Function
End Class
