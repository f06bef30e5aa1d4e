 ' NOTE: This mapping is based only upon the mysql database (not the .net connector).
Public Class DbTypeHelperMySql
    Inherits DbTypeHelper

    ''' <summary>
    ''' Called by GetDbType only while its cached map is still Nothing, so this dictionary is built
    ''' once per helper instance and reused for every later lookup.
    ''' </summary>
    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        ' Keys are lower-case and the dictionary uses the default case-sensitive comparer, so
        ' "INT" misses and yields DbType.Object; the spatial types map to Object explicitly,
        ' giving the same result as an unknown name, and mediumint widens to Int64.
        Return New Dictionary(Of String, DbType)() From {{"int", DbType.Int32}, {"tinyint", DbType.[Byte]}, {"smallint", DbType.Int16}, {"mediumint", DbType.Int64}, {"bigint", DbType.Int64}, {"year", DbType.Int16}, {"bit", DbType.[Boolean]}, {"decimal", DbType.[Decimal]}, {"float", DbType.[Double]}, {"double", DbType.[Double]}, {"time", DbType.Time}, {"date", DbType.Date}, {"datetime", DbType.DateTime}, {"timestamp", DbType.DateTime}, {"varchar", DbType.[String]}, {"char", DbType.StringFixedLength}, {"tinytext", DbType.[String]}, {"text", DbType.[String]}, {"mediumtext", DbType.[String]}, {"longtext", DbType.[String]}, {"enum", DbType.[String]}, {"set", DbType.[String]}, {"blob", DbType.Binary}, {"tinyblob", DbType.Binary}, {"mediumblob", DbType.Binary}, {"longblob", DbType.Binary}, {"binary", DbType.Binary}, {"varbinary", DbType.Binary}, {"geometry", DbType.Object}, {"point", DbType.Object}, {"linestring", DbType.Object}, {"polygon", DbType.Object}, {"multipoint", DbType.Object}, {"multilinestring", DbType.Object}, {"multipolygon", DbType.Object}, {"geometrycollection", DbType.Object}}
    End Function
End Class
