''' <summary>
''' Maps SQL Server CE column type names to DbType values, built once and cached by the base class's
''' GetDbType.
''' </summary>
Public Class DbTypeHelperSqlServerCE
    Inherits DbTypeHelper

    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        ' Only the n-prefixed character types are listed, so "varchar" falls back to Object;
        ' timestamp and rowversion become Binary, and money becomes Currency.
        Return New Dictionary(Of String, DbType)() From {{"int", DbType.Int32}, {"tinyint", DbType.[Byte]}, {"smallint", DbType.Int16}, {"bigint", DbType.Int64}, {"bit", DbType.[Boolean]}, {"float", DbType.[Double]}, {"numeric", DbType.Decimal}, {"real", DbType.[Single]}, {"money", DbType.Currency}, {"datetime", DbType.DateTime}, {"nvarchar", DbType.[String]}, {"nchar", DbType.StringFixedLength}, {"ntext", DbType.[String]}, {"uniqueidentifier", DbType.Guid}, {"timestamp", DbType.Binary}, {"rowversion", DbType.Binary}, {"binary", DbType.Binary}, {"varbinary", DbType.Binary}, {"image", DbType.Binary}}
    End Function
End Class
