' Sorts object type names into kinds by comparing them, ignoring case, either with the keyword
' constants or with fixed lists of catalog type names. DbObjectType passes its stored type name to
' these checks and combines the results into its wider tests, such as IsDbObject, IsOData and
' IsWeb. The keyword checks use ordinal ignore-case String.Equals, while the catalog checks
' upper-case the name with UCase before matching a Select Case list.
Imports Microsoft.VisualBasic.Strings
''' <summary>
''' Helper class to find known database objects from the description of the system catalog
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class DbObjectTypeHelper

    ''' <summary>
    ''' DbObjectInfo assigns this keyword as the type name when the type is still unknown and the
    ''' object name carries an http query.
    ''' </summary>
    Public Const KeywordHttp As String = "HTTP"
    Public Const KeywordText As String = "TEXT"
    Public Const KeywordDbCode As String = "CODE"
    Public Const KeywordDbCustomCode As String = "CUSTOMCODE"

    Public Const KeywordDbQuery As String = "QUERY"
    Public Const KeywordMenuSeparator As String = "MENUSEPARATOR"
    Public Const KeywordRunRefresh As String = "REFRESH"
    Public Const KeywordRunMacro As String = "MACRO"
    Public Const KeywordRunCmd As String = "CMD"

    ''' <summary>
    ''' The private constructor stops instances from being created, since every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing type name gives False here, because String.Equals with one null and one non-null
    ''' string is false.
    ''' </summary>
    Friend Shared Function IsHttp(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordHttp, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsText(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordText, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsDbCode(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordDbCode, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsDbCustomCode(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordDbCustomCode, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' The QUERY keyword is what DbObjectType reports as a complex select.
    ''' </summary>
    Friend Shared Function IsDbComplexQuery(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordDbQuery, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsMenuSeparator(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordMenuSeparator, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsRunRefresh(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordRunRefresh, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsRunMacro(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordRunMacro, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsRunCmd(ByVal objectType As String) As Boolean
        Return String.Equals(objectType, KeywordRunCmd, StringComparison.OrdinalIgnoreCase)
    End Function
    Friend Shared Function IsDbTable(ByVal objectType As String) As Boolean
        ' Both catalog spellings count as a table; for example, "base table" upper-cases to "BASE
        ' TABLE" and matches.
        Select Case UCase(objectType)
            Case "TABLE", "BASE TABLE"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Friend Shared Function IsDbView(ByVal objectType As String) As Boolean
        Select Case UCase(objectType)
            Case "VIEW"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' These three names also appear in the IsDbRoutine list, so any function is also a routine.
    ''' </summary>
    Friend Shared Function IsDbFunction(ByVal objectType As String) As Boolean
        Select Case UCase(objectType)
            Case "FUNCTION", "FUNCTION_SCALAR", "FUNCTION_TABLE"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A type such as "function_table" matches here, which makes DbObjectType report IsDbObject and
    ''' IsParametersSupported.
    ''' </summary>
    Friend Shared Function IsDbRoutine(ByVal objectType As String) As Boolean
        Select Case UCase(objectType)
            Case "PROCEDURE", "FUNCTION", "FUNCTION_SCALAR", "FUNCTION_TABLE"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' "EntitySet" upper-cases to "ENTITYSET" and matches; this check and the FunctionImport check
    ''' together make up IsOData.
    ''' </summary>
    Friend Shared Function IsODataEntitySet(ByVal objectType As String) As Boolean
        Select Case UCase(objectType)
            Case "ENTITYSET"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Friend Shared Function IsODataFunctionImport(ByVal objectType As String) As Boolean
        Select Case UCase(objectType)
            Case "FUNCTIONIMPORT"
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
