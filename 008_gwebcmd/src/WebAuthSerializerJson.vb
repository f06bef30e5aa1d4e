' Turns authentication data objects into one line of text, the type name followed by JSON, and
' back again using DataContractJsonSerializer. Reading resolves the leading name as a type in the
' namespace of AuthDataNone before deserializing, and returns Nothing on load or parse failures.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.Reflection

Public Class WebAuthSerializerJson
	Implements IWebAuthSerializer

#Region "IWebAuthSerializer"
	Friend Function ReadAuthObject(authData As String) As IAuthData
		If String.IsNullOrEmpty(authData) Then Return Nothing

		Dim index As Integer = authData.IndexOf("{"c)
		' A missing brace, or a brace at index 0, leaves no type name.
		If index < 1 Then Return Nothing

		Dim typeName As String = (New AuthDataNone()).GetType().Namespace() & "." & authData.Substring(0, index)
		Dim type As System.Type
		Try
			' An unknown name gives a null type. The serializer constructor then throws an
			' ArgumentException, which is caught below, so the result is Nothing.
			type = System.Type.GetType(typeName)
			Return DirectCast(ReadObject(authData.Substring(index), type), IAuthData)
		Catch ex As TargetInvocationException
			Return Nothing
		Catch ex As TypeLoadException
			Return Nothing
		Catch ex As FileLoadException
			Return Nothing
		Catch ex As BadImageFormatException
			Return Nothing
		Catch ex As ArgumentException
			Return Nothing
		Catch ex As SerializationException
			Return Nothing
		End Try
	End Function

	Private Function IWebAuthSerializer_ReadObject(authData As String) As IAuthData Implements IWebAuthSerializer.ReadObject
		Return ReadAuthObject(authData)
	End Function

	Friend Function WriteAuthObject(authObject As Object) As String
		' Line breaks are removed so each entry fits on one line, as the two-lines-per-service
		' storage file needs.
		Return authObject.GetType.Name() & WriteObject(authObject).Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
	End Function

	Private Function IWebAuthSerializer_WriteObject(authObject As Object) As String Implements IWebAuthSerializer.WriteObject
		Return WriteAuthObject(authObject)
	End Function
#End Region

#Region "ReadWrite Object"
	Public Shared Function ReadObject(data As String, objectType As Type) As Object
		If String.IsNullOrEmpty(data) Then Return Nothing
		If Not data.Contains("{") Then Return Nothing

		Try
			Dim js As New DataContractJsonSerializer(objectType)
			Dim ms As MemoryStream = Nothing
			Dim sw As StreamWriter = Nothing
			Try
				ms = New MemoryStream()
				sw = New StreamWriter(ms)
				sw.Write(data)
				sw.Flush()
				ms.Position = 0
				Return js.ReadObject(ms)
			Finally
				' Dispose streams
				If sw IsNot Nothing Then
					' Closing the writer also closes the memory stream, so the stream is closed
					' directly only when the writer was never created.
					sw.Close()
				ElseIf ms IsNot Nothing Then
					ms.Close()
				End If
			End Try
		Catch ex As TypeLoadException
			Return Nothing
		Catch ex As ArgumentException
			Return Nothing
		Catch ex As SerializationException
			Return Nothing
		End Try
	End Function

	Public Shared Function WriteObject(obj As Object) As String
		If obj Is Nothing Then Return Nothing

		Dim objectType As Type = obj.GetType
		Try
			Dim js As New DataContractJsonSerializer(objectType)
			Dim ms As MemoryStream = Nothing
			Dim sr As StreamReader = Nothing
			Try
				ms = New MemoryStream()
				' Serializes into the memory stream, rewinds it and reads it back as text.
				js.WriteObject(ms, obj)
				ms.Position = 0
				sr = New StreamReader(ms)
				Return sr.ReadToEnd()
			Finally
				' Dispose streams
				If sr IsNot Nothing Then
					sr.Close()
				ElseIf ms IsNot Nothing Then
					ms.Close()
				End If
			End Try
		Catch ex As SerializationException
			Return Nothing
		End Try
	End Function
#End Region

End Class
