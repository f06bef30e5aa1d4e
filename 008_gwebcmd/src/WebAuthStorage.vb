' Saves and restores per-service authentication data as a text file of line pairs: the service
' URL, then its serialized data.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

NotInheritable Class WebAuthStorage

	Private Sub New()
	End Sub

#Region "Public"
	Friend Shared Sub SaveAuthData(fileName As String)
		Dim output As New StringBuilder()
		Dim saveAuthData As Boolean = False
		Dim authData As String
		For Each serviceUrl As String In ServiceUrlCache.GetServiceUrls()
			authData = WebAuthClient.GetServiceAuthData(serviceUrl)
			If Not String.IsNullOrEmpty(authData) Then
				output.AppendLine(serviceUrl)
				output.AppendLine(authData)
				If Not authData.StartsWith("AuthDataNone", StringComparison.OrdinalIgnoreCase) Then
					saveAuthData = True
				End If
			End If
		Next

		' The file is written only when some entry does not start with AuthDataNone; otherwise an
		' existing file is left untouched.
		If saveAuthData Then
			File.WriteAllText(fileName, output.ToString())
		End If
	End Sub

	Friend Shared Sub LoadAuthData(fileName As String)
		If File.Exists(fileName) Then
			Dim lines() As String = File.ReadAllLines(fileName)
			' Lines are read in pairs, and a trailing unpaired line is ignored.
			For index As Integer = 0 To lines.Length - 2 Step 2
				WebAuthClient.SetServiceAuthData(lines(index), lines(index + 1), False)
			Next
		End If
	End Sub
#End Region

End Class
