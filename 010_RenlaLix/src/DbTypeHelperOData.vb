''' <summary>
''' Maps OData Edm type names to DbType values for the base class's lazily cached lookup, where any
''' unlisted name returns Object.
''' </summary>
Public Class DbTypeHelperOData
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        ' Names keep the "Edm." prefix and match case-sensitively, so a bare "Int32" returns
        ' DbType.Object; Edm.Float becomes Double while Edm.Single becomes Single.
        Return New Dictionary(Of String, DbType)() From {{"Edm.Int32", DbType.Int32}, {"Edm.Int16", DbType.Int16}, {"Edm.Int64", DbType.Int64}, {"Edm.SByte", DbType.SByte}, {"Edm.Byte", DbType.Byte}, {"Edm.Boolean", DbType.Boolean}, {"Edm.Double", DbType.Double}, {"Edm.Float", DbType.Double}, {"Edm.Single", DbType.[Single]}, {"Edm.Decimal", DbType.Decimal}, {"Edm.Guid", DbType.Guid}, {"Edm.Date", DbType.Date}, {"Edm.DateTime", DbType.DateTime}, {"Edm.DateTimeOffset", DbType.DateTimeOffset}, {"Edm.Time", DbType.Time}, {"Edm.TimeOfDay", DbType.Time}, {"Edm.String", DbType.String}, {"Edm.Binary", DbType.Binary}}
    End Function
End Class
