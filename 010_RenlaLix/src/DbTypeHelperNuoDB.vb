 ' NOTE: This isn't "complete", but just involves the common subset of base types.
Public Class DbTypeHelperNuoDB
    Inherits DbTypeHelper

    ''' <summary>
    ''' Built on the first GetDbType call and then cached by the base class, not rebuilt per lookup.
    ''' </summary>
    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        ' A lookup needs the exact lower-case name, including the two-word "binary varying";
        ' "number" and "numeric" become Double, whereas only "decimal" yields Decimal.
        Return New Dictionary(Of String, DbType)() From {{"integer", DbType.Int32}, {"smallint", DbType.Int16}, {"bigint", DbType.Int64}, {"boolean", DbType.[Boolean]}, {"float", DbType.[Double]}, {"double", DbType.[Double]}, {"number", DbType.[Double]}, {"numeric", DbType.[Double]}, {"decimal", DbType.[Decimal]}, {"time", DbType.Time}, {"date", DbType.Date}, {"timestamp", DbType.DateTime}, {"varchar", DbType.[String]}, {"nvarchar", DbType.[String]}, {"char", DbType.StringFixedLength}, {"nchar", DbType.StringFixedLength}, {"string", DbType.[String]}, {"text", DbType.[String]}, {"clob", DbType.[String]}, {"enum", DbType.[String]}, {"blob", DbType.Binary}, {"binary", DbType.Binary}, {"binary varying", DbType.Binary}, {"varbinary", DbType.Binary}}
    End Function
End Class
