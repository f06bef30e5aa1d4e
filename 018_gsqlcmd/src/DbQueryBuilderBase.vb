' Collects generated SQL in TotalQuery for one DbServer and turns it into a single script.
' IncrementCommandCount appends the server's group terminator at group boundaries, so calling it
' before appending each command's text closes the previous group. Query wraps the text in identity
' on and off statements for QueryObject when HasInsertIdentity is set, adds a final terminator and
' prefixes the preamble.
Imports System.Text
Imports System.Globalization

Public Class DbQueryBuilderBase

#Region "Properties"
    Protected Property Server As DbServer

    Protected Property QueryObject As String

    Protected Property TotalCount As Integer

    Protected Property TotalQuery As New StringBuilder()

    Protected Property HasInsertIdentity As Boolean
#End Region

    Public Sub New(ByVal server As DbServer)
        If server Is Nothing Then
            Throw New ArgumentNullException("server")
        End If
        Me.Server = server
    End Sub

    ''' <summary>
    ''' Return query string based on commands added.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Query() As String
        ' An empty builder returns an empty string, with no preamble or terminator.
        If TotalQuery.Length = 0 Then
            Return String.Empty
        End If
        Dim script As New StringBuilder(TotalQuery.ToString())
        If HasInsertIdentity AndAlso String.IsNullOrEmpty(QueryObject) = False Then
            script.Insert(0, String.Format(CultureInfo.InvariantCulture, Server.InsertIdentityOnFormat, QueryObject))
            script.Append(String.Format(CultureInfo.InvariantCulture, Server.InsertIdentityOffFormat, QueryObject))
        End If
        ' This edits a copy, so TotalQuery stays as it is between calls.
        script.Append(Server.ScriptGroupTerminator)
        Return Server.QueryPreamble & script.ToString()
    End Function

    ''' <summary>
    ''' Returns a value that represents whether Current DbQueryBuilderBase has data.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasData() As Boolean
        Return TotalQuery.Length > 0
    End Function


#Region "Group"
    Protected Friend Property BaseGroupSize As Integer = 1000
    Public Sub IncrementCommandCount()
        TotalCount += 1
        ' With a size of 1, Mod always gives 0, so this branch separates every command after the
        ' first; with 1000, terminators precede commands 1001, 2001 and so on.
        If BaseGroupSize = 1 AndAlso TotalCount > 1 Then
            TotalQuery.Append(Server.ScriptGroupTerminator)
            Return
        End If
        If BaseGroupSize > 0 AndAlso TotalCount Mod BaseGroupSize = 1 AndAlso TotalCount > 1 Then
            TotalQuery.Append(Server.ScriptGroupTerminator)
        End If
    End Sub
#End Region

End Class
