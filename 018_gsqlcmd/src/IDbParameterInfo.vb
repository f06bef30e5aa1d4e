''' <summary>
''' A routine parameter as DatabaseLoader reads it. The members come from IDbFieldBaseInfo;
''' ParameterMode holds IN, OUT or INOUT.
''' </summary>
Public Interface IDbParameterInfo
    Inherits IDbFieldBaseInfo

End Interface
