' Shares one lazily created factory instance, handed out through GetObjectFactory typed as
' IDbObjectFactory. Each Create method returns a new, unpopulated instance of the matching Db*Info
' class. Callers therefore share the factory, but every call yields a distinct object they can
' fill and keep.
Partial Friend Class DbObjectFactoryDefault
    Implements IDbObjectFactory

    Private Shared _ObjectFactory As DbObjectFactoryDefault = New DbObjectFactoryDefault()

    Friend Shared ReadOnly Property GetObjectFactory() As IDbObjectFactory
        Get
            Return _ObjectFactory
        End Get
    End Property

    Public Function CreateQueryListInfo() As IDbQueryListInfo Implements IDbObjectFactory.CreateQueryListInfo
        Return New DbQueryListInfo()
    End Function

    Public Function CreateObjectInfo() As IDbObjectInfo Implements IDbObjectFactory.CreateObjectInfo
        Return New DbObjectInfo()
    End Function

    Public Function CreateFieldInfo() As IDbFieldInfo Implements IDbObjectFactory.CreateFieldInfo
        Return New DbFieldInfo()
    End Function

    Public Function CreateParameterInfo() As IDbParameterInfo Implements IDbObjectFactory.CreateParameterInfo
        Return New DbParameterInfo()
    End Function

    Public Function CreateHandlerInfo() As IDbHandlerInfo Implements IDbObjectFactory.CreateHandlerInfo
        Return New DbHandlerInfo()
    End Function

End Class
