''' <summary>
''' Describes one database column type: how its name is written, how a column of that type is
''' selected, whether it suits a WHERE clause, and how it maps to a DbExcelType and a DbType.
''' Instances come from the Friend constructor, from Clone, or from GetNotSupported as a marker for
''' unmapped types. FormatDataType and FormatSelectField fill the stored composite format strings
''' using the invariant culture. IsReadOnly is derived from ExcelType and SqlValueFormat.
''' </summary>
Public Class DbDataTypeProperties
    Public Property DataType As String
    Public Property ExcelType As DbExcelType = DbExcelType.Unknown
    Public Property DbType As System.Data.DbType = DbType.Object
    Public Property DataTypeNameFormat As String
    Public Property SelectFieldFormat As String
    Public Property IsWhereSuitable As Boolean
    Public Property SqlValueFormat As String
    Public Property ToStringFormat As String
    Public Property MaxSelectLength As Int32
    Public Property MaxSelectFieldFormat As String

    ''' <summary>
    ''' The type is read-only when its Excel type is NotSupported, zero or ImageType, or when no
    ''' SqlValueFormat is set, so the GetNotSupported instance is always read-only.
    ''' </summary>
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return (Me.ExcelType = DbExcelType.NotSupported OrElse
                   Me.ExcelType = 0 OrElse
                   Me.ExcelType = DbExcelType.ImageType OrElse
                   String.IsNullOrEmpty(Me.SqlValueFormat))
        End Get
    End Property

    Private Sub New()
    End Sub
    Friend Sub New(ByVal dataType As String, _
                    ByVal excelType As DbExcelType, _
                    ByVal dbType As System.Data.DbType, _
                    ByVal dataTypeNameFormat As String, _
                    ByVal selectFieldFormat As String, _
                    ByVal isWhereSuitable As Boolean, _
                    ByVal sqlValueFormat As String, _
                    ByVal toStringFormat As String, _
                    ByVal maxSelectLength As Int32, _
                    ByVal maxSelectFieldFormat As String)
        Me.DataType = dataType
        Me.ExcelType = excelType
        Me.DbType = dbType
        Me.DataTypeNameFormat = dataTypeNameFormat
        Me.SelectFieldFormat = selectFieldFormat
        Me.IsWhereSuitable = isWhereSuitable
        Me.SqlValueFormat = sqlValueFormat
        Me.ToStringFormat = toStringFormat
        Me.MaxSelectLength = maxSelectLength
        Me.MaxSelectFieldFormat = maxSelectFieldFormat
    End Sub
    ''' <summary>
    ''' Copies all ten settable properties through the Friend constructor.
    ''' </summary>
    Friend Function Clone() As DbDataTypeProperties
        Return New DbDataTypeProperties(Me.DataType, _
                                        Me.ExcelType, _
                                        Me.DbType, _
                                        Me.DataTypeNameFormat, _
                                        Me.SelectFieldFormat, _
                                        Me.IsWhereSuitable, _
                                        Me.SqlValueFormat, _
                                        Me.ToStringFormat, _
                                        Me.MaxSelectLength, _
                                        Me.MaxSelectFieldFormat)
    End Function
    ''' <summary>
    ''' Uses the private parameterless constructor, so only ExcelType is set: the strings stay
    ''' Nothing, and DbType keeps its Object initializer. FormatDataType therefore returns Nothing
    ''' for this instance, and FormatSelectField returns an empty string.
    ''' </summary>
    Friend Shared Function GetNotSupported() As DbDataTypeProperties
        Return New DbDataTypeProperties() With {.ExcelType = DbExcelType.NotSupported}
    End Function

    ''' <summary>
    ''' Placeholders {0} to {3} of DataTypeNameFormat receive the type name, maxLength, precision
    ''' and scale.
    ''' </summary>
    Public Function FormatDataType(ByVal maxLength As String, ByVal precision As String, ByVal scale As String) As String
        If String.IsNullOrEmpty(Me.DataType) OrElse String.IsNullOrEmpty(Me.DataTypeNameFormat) Then Return Nothing
        ' DECFLOAT ignores the format: precision "8" gives DECFLOAT(16), and any other value gives
        ' DECFLOAT(34).
        If String.Equals(Me.DataType, "DECFLOAT", StringComparison.OrdinalIgnoreCase) Then
            If precision = "8" Then
                Return "DECFLOAT(16)"
            Else
                Return "DECFLOAT(34)"
            End If
        End If
        ' Empty arguments leave "(,)" or "()", which are removed; for example, the format
        ' "{0}({2},{3})" with empty precision and scale yields just the type name. The
        ' case-sensitive varbinary replacement turns a length of -1 into max.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.DataTypeNameFormat, Me.DataType, maxLength, precision, scale).Replace("(,)", "").Replace("()", "").Replace("varbinary(-1)", "varbinary(max)")
    End Function
    Public Function FormatSelectField(ByVal fieldName As String) As String
        ' Passes Nothing for the ByRef flag, so the cast result is discarded.
        Return FormatSelectField(fieldName, Nothing)
    End Function
    Public Function FormatSelectField(ByVal fieldName As String, ByRef isCasted As Boolean) As String
        If String.IsNullOrEmpty(fieldName) Then Return String.Empty
        If String.IsNullOrEmpty(Me.SelectFieldFormat) Then Return String.Empty
        ' A parenthesis in the format counts as a cast. With an empty field name or format, the
        ' method returns earlier and leaves isCasted unchanged.
        isCasted = Me.SelectFieldFormat.Contains("(")
        Return String.Format(Globalization.CultureInfo.InvariantCulture, Me.SelectFieldFormat, fieldName)
    End Function

End Class
