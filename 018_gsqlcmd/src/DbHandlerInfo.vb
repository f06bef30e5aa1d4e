''' <summary>
''' An event handler row as DatabaseLoader reads it.
''' </summary>
Public Class DbHandlerInfo
    Implements IDbHandlerInfo

    ''' <summary>
    ''' Every member is plain text taken from a handler row; nothing here converts or checks it.
    ''' </summary>
    Public Property ObjectSchema As String Implements IDbHandlerInfo.ObjectSchema
    Public Property ObjectName As String Implements IDbHandlerInfo.ObjectName
    Public Property ColumnName As String Implements IDbHandlerInfo.ColumnName
    Public Property EventName As String Implements IDbHandlerInfo.EventName
    Public Property HandlerSchema As String Implements IDbHandlerInfo.HandlerSchema
    Public Property HandlerName As String Implements IDbHandlerInfo.HandlerName
    Public Property HandlerCode As String Implements IDbHandlerInfo.HandlerCode

    ''' <summary>
    ''' Created once per instance and never reassigned, so HandlerType always returns the same
    ''' object.
    ''' </summary>
    Private ReadOnly _HandlerType As New DbObjectType()
    Public ReadOnly Property HandlerType As DbObjectType Implements IDbHandlerInfo.HandlerType
        Get
            Return _HandlerType
        End Get
    End Property

    Public Property TargetSheet As String Implements IDbHandlerInfo.TargetSheet
    Public Property TranslatedHandlerName As String Implements IDbHandlerInfo.TranslatedHandlerName
    Public Property TranslatedHandlerDescription As String Implements IDbHandlerInfo.TranslatedHandlerDescription
    Public Property TranslatedHandlerComment As String Implements IDbHandlerInfo.TranslatedHandlerComment
    ''' <summary>
    ''' MenuOrder is held as text, not a number. Two values compared as strings put "10" before "9".
    ''' </summary>
    Public Property MenuOrder As String Implements IDbHandlerInfo.MenuOrder
    Public Property EditParameters As String Implements IDbHandlerInfo.EditParameters

End Class
