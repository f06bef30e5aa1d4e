''' <summary>
''' Maps DB2 column type names to ADO.NET DbType values by overriding the type-map hook of
''' DbTypeHelper.
''' </summary>
Public Class DbTypeHelperDB2
    Inherits DbTypeHelper

    ''' <summary>
    ''' Each call builds a new dictionary with the default case-sensitive comparer, so "integer" or
    ''' "TIMESTAMP( 6 )" has no entry. For example, "TIMESTAMP(6)" yields DateTime2 and bare
    ''' "TIMESTAMP" yields DateTime. Fixed-length CHARACTER and GRAPHIC give StringFixedLength,
    ''' while their varying and long forms give String. Every key must stay distinct, because a
    ''' repeated key makes the initializer throw when the dictionary is built.
    ''' </summary>
    Protected Overrides Function GetTypeMap() As Dictionary(Of String, DbType)
        ' Uppercase keys, exact match. TIMESTAMP precisions 0 to 3 give DateTime and 4 to 12 give
        ' DateTime2. BOOLEAN maps to Byte rather than Boolean, and XML and DATALINK give Object.
        Return New Dictionary(Of String, DbType)() From {{"INTEGER", DbType.Int32}, {"TINYINT", DbType.Byte}, {"SMALLINT", DbType.Int16}, {"BIGINT", DbType.Int64}, {"BOOLEAN", DbType.Byte}, {"DOUBLE", DbType.Double}, {"DECIMAL", DbType.Decimal}, {"DECFLOAT", DbType.Decimal}, {"REAL", DbType.[Single]}, {"VARCHAR", DbType.[String]}, {"CHARACTER", DbType.StringFixedLength}, {"VARGRAPHIC", DbType.[String]}, {"GRAPHIC", DbType.StringFixedLength}, {"CLOB", DbType.[String]}, {"DBCLOB", DbType.[String]}, {"LONG VARCHAR", DbType.[String]}, {"LONG VARGRAPHIC", DbType.[String]}, {"TIME", DbType.Time}, {"DATE", DbType.Date}, {"TIMESTAMP", DbType.DateTime}, {"TIMESTAMP(0)", DbType.DateTime}, {"TIMESTAMP(1)", DbType.DateTime}, {"TIMESTAMP(2)", DbType.DateTime}, {"TIMESTAMP(3)", DbType.DateTime}, {"TIMESTAMP(4)", DbType.DateTime2}, {"TIMESTAMP(5)", DbType.DateTime2}, {"TIMESTAMP(6)", DbType.DateTime2}, {"TIMESTAMP(7)", DbType.DateTime2}, {"TIMESTAMP(8)", DbType.DateTime2}, {"TIMESTAMP(9)", DbType.DateTime2}, {"TIMESTAMP(10)", DbType.DateTime2}, {"TIMESTAMP(11)", DbType.DateTime2}, {"TIMESTAMP(12)", DbType.DateTime2}, {"XML", DbType.Object}, {"BLOB", DbType.Binary}, {"DATALINK", DbType.Object}}
    End Function
End Class
