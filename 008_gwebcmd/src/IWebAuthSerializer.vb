''' <summary>
''' Converts authentication data between its string form and IAuthData objects.
''' </summary>
Friend Interface IWebAuthSerializer

    Function ReadObject(ByVal authData As String) As IAuthData

    Function WriteObject(ByVal authObject As Object) As String

End Interface
