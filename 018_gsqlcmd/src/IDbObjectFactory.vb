''' <summary>
''' Creates instances of each metadata interface, so callers can build these objects without
''' depending on their concrete classes.
''' </summary>
Public Interface IDbObjectFactory
    Function CreateQueryListInfo() As IDbQueryListInfo
    Function CreateObjectInfo() As IDbObjectInfo
    Function CreateFieldInfo() As IDbFieldInfo
    Function CreateParameterInfo() As IDbParameterInfo
    Function CreateHandlerInfo() As IDbHandlerInfo
End Interface
