' Maps database type names and Excel-side value categories to DbDataTypeProperties records for one
' server, and renders values as SQL literal text. AddDataType fills two dictionaries: one keyed by
' type name, case-insensitive, and one keyed by DbExcelType, where the first registration for a
' category wins. Lookups by name, by name plus size, by value category, or with provider-specific
' overrides return either the shared registered record or a clone with altered select or Excel
' settings. ExcelValueToSqlValue formats a value according to the target type's ExcelType; when
' parsing fails it re-types the value from its runtime type, strictly.
' UnsupportedDbFeaturesException carries messages for unhandled server or provider types.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Registry owned by one DbServer; the server's ServerType drives the GUID fallbacks and the
''' literal formatting branches below.
''' </summary>
Public Class DbDataTypes
  Friend Sub New(server As DbServer)
    Me.Server = server
  End Sub
  Private Server As DbServer
  ''' <summary>
  ''' Normalization flags only affect registrations made after they are set; uppercase wins if both
  ''' are true. Lookups stay case-insensitive either way, but the stored DataType text takes the
  ''' normalized case.
  ''' </summary>
  Friend Property IsDataTypeInUppercase As Boolean = False
  Friend Property IsDataTypeInLowercase As Boolean = False
  ''' <summary>
  ''' Holds the first record registered for each Excel category; later registrations of the same
  ''' category never replace it, so registration order decides the default type per category.
  ''' </summary>
  Private ValueDataTypeDictionary As New Dictionary(Of DbExcelType, DbDataTypeProperties)
  ''' <summary>
  ''' OrdinalIgnoreCase lets "VARCHAR" and "varchar" hit the same entry.
  ''' </summary>
  Private _DataTypeDictionary As New Dictionary(Of String, DbDataTypeProperties)(StringComparer.OrdinalIgnoreCase)
  Friend ReadOnly Property DataTypeDictionary As Dictionary(Of String, DbDataTypeProperties)
    Get
      Return Me._DataTypeDictionary
    End Get
  End Property
  ''' <summary>
  ''' The shorter overloads fill the missing arguments with Nothing, False and 0; a maxSelectLength
  ''' of 0 disables the long-field switch in the four-argument GetDataTypeProperties.
  ''' </summary>
  Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String)
    Me.AddDataType(dataType, excelType, dbType, dataTypeNameFormat, Nothing, False, Nothing, Nothing, 0, Nothing)
  End Sub
  Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String)
    Me.AddDataType(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, Nothing, 0, Nothing)
  End Sub
  Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String)
    Me.AddDataType(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, 0, Nothing)
  End Sub
  Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String, isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String, maxSelectLength As Integer, maxSelectFieldFormat As String)
    If Me.IsDataTypeInUppercase Then
      dataType = dataType.ToUpperInvariant()
    ElseIf Me.IsDataTypeInLowercase Then
      dataType = dataType.ToLowerInvariant()
    End If
    Dim dataTypeProperties As New DbDataTypeProperties(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, maxSelectLength, maxSelectFieldFormat)
    ' Registering an existing name again replaces its name entry, but the category entry keeps
    ' whichever record came first.
    Me.DataTypeDictionary(dataType) = dataTypeProperties
    If Not Me.ValueDataTypeDictionary.ContainsKey(excelType) Then
      Me.ValueDataTypeDictionary(excelType) = dataTypeProperties
    End If
  End Sub

  ''' <summary>
  ''' An empty name is looked up as "variant". An unregistered name yields a new Unknown/Object
  ''' record with name format "{0}" and MaxSelectLength -1 that is not stored, so repeated calls
  ''' return distinct objects.
  ''' </summary>
  Public Function GetDataTypeProperties(dataType As String, maxLength As String, precision As String, scale As String) As DbDataTypeProperties
    If String.IsNullOrEmpty(dataType) Then
      dataType = "variant"
    End If
    Dim originalProperties As DbDataTypeProperties = Nothing
    If Not Me._DataTypeDictionary.TryGetValue(dataType, originalProperties) Then
      Return New DbDataTypeProperties(dataType, DbExcelType.Unknown, DbType.[Object], "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
    End If
    ' FormatDataType builds the sized name from the size arguments; if that differs from the base
    ' name and is itself registered, the more specific entry replaces the base one, otherwise the
    ' base entry is kept.
    Dim newDataType As String = originalProperties.FormatDataType(maxLength, precision, scale)
    If Not String.Equals(dataType, newDataType, StringComparison.OrdinalIgnoreCase) Then
      Dim newProperties As DbDataTypeProperties = Nothing
      If Me._DataTypeDictionary.TryGetValue(newDataType, newProperties) Then
        originalProperties = newProperties
      End If
    End If
    Dim intMaxLength As Int32
    ' Example: MaxSelectLength 4000 and maxLength "8000" give a clone using MaxSelectFieldFormat;
    ' a non-numeric maxLength fails TryParse and keeps the normal format. Cloning leaves the
    ' shared dictionary record untouched.
    If originalProperties.MaxSelectLength > 0 AndAlso Int32.TryParse(maxLength, intMaxLength) AndAlso intMaxLength > originalProperties.MaxSelectLength Then
      originalProperties = originalProperties.Clone()
      originalProperties.SelectFieldFormat = originalProperties.MaxSelectFieldFormat
    End If
    Return originalProperties
  End Function

  ''' <summary>
  ''' Unlike the four-argument overload, empty input returns Nothing here. A sized name falls back
  ''' to its base: "varchar(50)" is tried whole, then as "varchar". IndexOf &gt; 0 means a name
  ''' starting with "(" is not stripped.
  ''' </summary>
  Public Function GetDataTypeProperties(dataType As String) As DbDataTypeProperties
    If String.IsNullOrEmpty(dataType) Then
      Return Nothing
    End If
    Dim originalProperties As DbDataTypeProperties = Nothing
    If Me._DataTypeDictionary.TryGetValue(dataType, originalProperties) Then
      Return originalProperties
    ElseIf dataType.IndexOf("("c) > 0 AndAlso Me._DataTypeDictionary.TryGetValue(dataType.Substring(0, dataType.IndexOf("("c)).Trim(), originalProperties) Then
      Return originalProperties
    End If
    Return New DbDataTypeProperties(dataType, DbExcelType.Unknown, DbType.[Object], "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
  End Function

  ''' <summary>
  ''' Category lookup with fallbacks: the date and time categories reuse the DateTimeType entry, and
  ''' GuidType on three servers resolves through a sized name lookup, which itself may return an
  ''' unregistered Unknown record.
  ''' </summary>
  Public Function GetDataTypeProperties(valueType As DbExcelType) As DbDataTypeProperties
    Dim originalProperties As DbDataTypeProperties = Nothing
    If Me.ValueDataTypeDictionary.TryGetValue(valueType, originalProperties) Then
      Return originalProperties
    Else
      Select Case valueType
        Case DbExcelType.DateTimeType, DbExcelType.DateType, DbExcelType.TimeType, DbExcelType.DateTimeOffsetType
          If Me.ValueDataTypeDictionary.TryGetValue(DbExcelType.DateTimeType, originalProperties) Then
            Return originalProperties
          End If
        Case DbExcelType.GuidType
          ' GuidType on any other server falls through to the empty-named Unknown record below.
          Select Case Me.Server.ServerType
            Case DbServerType.Oracle
              Return Me.GetDataTypeProperties("RAW", "16", Nothing, Nothing)
            Case DbServerType.DB2
              Return Me.GetDataTypeProperties("CHARACTER", "36", Nothing, Nothing)
            Case DbServerType.MySql
              Return Me.GetDataTypeProperties("CHAR", "36", Nothing, Nothing)
          End Select
      End Select
      ' TryGetValue leaves originalProperties Nothing after a miss, so every unmatched case ends
      ' here with a new record whose DataType is empty.
      If originalProperties Is Nothing Then
        Return New DbDataTypeProperties("", DbExcelType.Unknown, DbType.[Object], "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
      Else
        Return originalProperties
      End If
    End If
  End Function

  ''' <summary>
  ''' Shared entry point that resolves through the provider's server registry and then applies
  ''' per-provider overrides, always on clones so the registry stays unchanged. A Nothing provider
  ''' returns Nothing; an empty dataType returns the "variant" result without overrides.
  ''' </summary>
  Public Shared Function GetDataTypeProperties(provider As DbProvider, dataType As String, maxLength As String, precision As String, scale As String) As DbDataTypeProperties
    If provider Is Nothing Then
      Return Nothing
    End If
    Dim originalProperties As DbDataTypeProperties = provider.Server.DataTypes.GetDataTypeProperties(dataType, maxLength, precision, scale)
    If String.IsNullOrEmpty(dataType) Then Return originalProperties
    Select Case provider.ProviderType
      ' For the SQL Server ODBC providers, long text and xml columns are read through a CASE that
      ' returns '<...>' for values over 32767 characters and casts the rest to TEXT or NTEXT. The
      ' comparisons on DataTypeNameFormat and DataType are exact and case-sensitive.
      Case DbProviderType.SqlServerOdbc10, DbProviderType.SqlServerOdbc11
        If originalProperties.DataTypeNameFormat = "varchar(max)" Then
          originalProperties = originalProperties.Clone()
          originalProperties.SelectFieldFormat = "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE CAST([{0}] AS TEXT) END AS [{0}]"
        ElseIf originalProperties.DataTypeNameFormat = "nvarchar(max)" Then
          originalProperties = originalProperties.Clone()
          originalProperties.SelectFieldFormat = "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE CAST([{0}] AS NTEXT) END AS [{0}]"
        ElseIf originalProperties.DataType = "xml" Then
          originalProperties = originalProperties.Clone()
          originalProperties.SelectFieldFormat = "CASE WHEN LEN(CAST([{0}] AS NVARCHAR(MAX))) > 32767 THEN '<...>' ELSE CAST(CAST([{0}] AS NVARCHAR(MAX)) AS NTEXT) END AS [{0}]"
        End If
      ' For DB2 via the listed OLE DB provider, the name is matched in uppercase: DECIMAL is read
      ' as DECFLOAT(16), and character and large-object types are marked NotSupported for the
      ' Excel side.
      Case DbProviderType.DB2OleDbMS
        Select Case dataType.ToUpperInvariant()
          Case "DECIMAL"
            originalProperties = originalProperties.Clone()
            originalProperties.SelectFieldFormat = "CAST(""{0}"" AS DECFLOAT(16)) AS ""{0}"""
          Case "CHARACTER", "VARCHAR", "GRAPHIC", "VARGRAPHIC"
            originalProperties = originalProperties.Clone()
            originalProperties.ExcelType = DbExcelType.NotSupported
          Case "CLOB"
            originalProperties = originalProperties.Clone()
            originalProperties.ExcelType = DbExcelType.NotSupported
            Dim intMaxLength As Int32
            ' Example: CLOB with maxLength "1000" selects CAST AS VARCHAR(1000); "0", unparsable
            ' text or 32672 and above select the CASE form that returns '<...>' past 32672 octets.
            If Int32.TryParse(maxLength, intMaxLength) AndAlso intMaxLength > 0 AndAlso intMaxLength < 32672 Then
              originalProperties.SelectFieldFormat = "CAST(""{0}"" AS VARCHAR(" & maxLength & ")) AS ""{0}"""
            Else
              originalProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", OCTETS) > 32672 THEN '<...>' ELSE CAST(""{0}"" AS VARCHAR(32672)) END AS ""{0}"""
            End If
          Case "DBCLOB"
            originalProperties = originalProperties.Clone()
            originalProperties.ExcelType = DbExcelType.NotSupported
            Dim intMaxLength As Int32
            ' Same pattern for DBCLOB, with a limit of 16336 counted in 16-bit code units and
            ' VARGRAPHIC as the target.
            If Int32.TryParse(maxLength, intMaxLength) AndAlso intMaxLength > 0 AndAlso intMaxLength < 16336 Then
              originalProperties.SelectFieldFormat = "CAST(""{0}"" AS VARGRAPHIC(" & maxLength & ")) AS ""{0}"""
            Else
              originalProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", CODEUNITS16) > 16336 THEN '<...>' ELSE CAST(""{0}"" AS VARGRAPHIC(16336)) END AS ""{0}"""
            End If
          ' Long types have no length to use, so they always take the CASE form with the fixed
          ' limit.
          Case "LONG VARCHAR"
            originalProperties = originalProperties.Clone()
            originalProperties.ExcelType = DbExcelType.NotSupported
            originalProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", OCTETS) > 32672 THEN '<...>' ELSE CAST(""{0}"" AS VARCHAR(32672)) END AS ""{0}"""
          Case "LONG VARGRAPHIC"
            originalProperties = originalProperties.Clone()
            originalProperties.ExcelType = DbExcelType.NotSupported
            originalProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", CODEUNITS16) > 16336 THEN '<...>' ELSE CAST(""{0}"" AS VARGRAPHIC(16336)) END AS ""{0}"""
        End Select
    End Select
    Return originalProperties
  End Function

  ''' <summary>
  ''' maxLength is compared as exact text, so "36" matches but "036" does not. Oracle accepts either
  ''' RAW of 16 or CHAR of 36; unlisted servers never report GUID suitability.
  ''' </summary>
  Public Function IsGuidSuitable(dataType As String, maxLength As String) As Boolean
    Select Case Me.Server.ServerType
      Case DbServerType.SqlServer, DbServerType.SqlServerCE
        Return String.Equals(dataType, "uniqueidentifier", StringComparison.OrdinalIgnoreCase)
      Case DbServerType.Oracle
        Return (String.Equals(dataType, "RAW", StringComparison.OrdinalIgnoreCase) AndAlso maxLength = "16") OrElse (String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength = "36")
      Case DbServerType.DB2
        Return String.Equals(dataType, "CHARACTER", StringComparison.OrdinalIgnoreCase) AndAlso maxLength = "36"
      Case DbServerType.MySql
        Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength = "36"
      Case DbServerType.NuoDB
        Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength = "36"
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Non-strong conversion: a value that fails to convert is re-typed from its runtime type instead
  ''' of throwing.
  ''' </summary>
  Public Function ExcelValueToSqlValue(excelValue As Object, dataTypeProperties As DbDataTypeProperties, isNullable As Boolean) As String
    Return Me.ExcelValueToSqlValue(excelValue, dataTypeProperties, isNullable, False)
  End Function
  ''' <summary>
  ''' Strips the leading apostrophe Excel uses to mark text. Examples: "'abc" has one quote and
  ''' becomes "abc"; "'abc'" has two quotes at both ends and is unchanged; "''x" becomes "'x";
  ''' "'a'b" has two quotes without a closing one and is unchanged.
  ''' </summary>
  Friend Shared Function GetExcelString(excelValue As String) As String
    If String.IsNullOrEmpty(excelValue) Then
      Return excelValue
    ElseIf Not excelValue.StartsWith("'", StringComparison.Ordinal) Then
      Return excelValue
    Else
      Dim count As Integer = excelValue.Length - excelValue.Replace("'", "").Length
      If count = 1 Then
        Return excelValue.Substring(1)
      ElseIf count = 2 AndAlso excelValue.EndsWith("'", StringComparison.Ordinal) Then
        Return excelValue
      ElseIf excelValue.StartsWith("''", StringComparison.Ordinal) Then
        Return excelValue.Substring(1)
      Else
        Return excelValue
      End If
    End If
  End Function
  ''' <summary>
  ''' Nothing becomes NULL, except that a non-nullable string column gets the empty-string literal
  ''' and SQL Server CE float columns get a typed NULL cast.
  ''' </summary>
  Public Function ExcelValueToSqlValue(excelValue As Object, dataTypeProperties As DbDataTypeProperties, isNullable As Boolean, strong As Boolean) As String
    If dataTypeProperties Is Nothing Then Throw New ArgumentNullException("dataTypeProperties")
    If excelValue Is Nothing Then
      If Not isNullable AndAlso dataTypeProperties.ExcelType = DbExcelType.StringType Then
        Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, "")
      ElseIf Me.Server.ServerType = DbServerType.SqlServerCE Then
        Select Case dataTypeProperties.DataType.ToLowerInvariant()
          Case "float" : Return "CAST(NULL AS float)"
          Case Else : Return "NULL"
        End Select
      Else
        Return "NULL"
      End If
    End If
    ' After the apostrophe strip, empty text is treated like a null, but string columns get an
    ' empty literal even when nullable.
    If TypeOf excelValue Is String Then
      excelValue = DbDataTypes.GetExcelString(DirectCast(excelValue, String))
      If String.IsNullOrEmpty(DirectCast(excelValue, String)) Then
        If dataTypeProperties.ExcelType = DbExcelType.StringType Then
          Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, "")
        ElseIf Me.Server.ServerType = DbServerType.SqlServerCE Then
          Select Case dataTypeProperties.DataType.ToLowerInvariant()
            Case "float" : Return "CAST(NULL AS float)"
            Case Else : Return "NULL"
          End Select
        Else
          Return "NULL"
        End If
      End If
    End If
    ' Each case returns on success; a parse miss falls out of the Select, and the four caught
    ' exception types also land in the fallback after End Try. Case Else returns NULL for Unknown,
    ' NotSupported and other categories without trying.
    Try
      Select Case dataTypeProperties.ExcelType
        Case DbExcelType.IntegerType
          Dim longValue As Int64
          If DbSqlHelper.TryParseInteger(excelValue, longValue) Then
            Return longValue.ToString("G", CultureInfo.InvariantCulture)
          ElseIf TypeOf excelValue Is String Then
            Dim stringValue As String = DirectCast(excelValue, String)
            ' Yes/no words map to 1 and 0. Text such as "12 - Apples" yields 12: index > 0
            ' requires digits before " - ", and only that prefix is parsed.
            Select Case stringValue.ToUpperInvariant()
              Case "TRUE", "YES", "Y"
                Return "1"
              Case "FALSE", "NO", "N"
                Return "0"
              Case Else
                Dim index As Integer = stringValue.IndexOf(" - ", StringComparison.Ordinal)
                If index > 0 AndAlso DbSqlHelper.TryParseInteger(stringValue.Substring(0, index), longValue) Then
                  Return longValue.ToString("G", CultureInfo.InvariantCulture)
                End If
            End Select
          End If
        Case DbExcelType.DoubleType
          Dim doubleValue As Double
          If DbSqlHelper.TryParseDouble(excelValue, doubleValue) Then
            Return doubleValue.ToString("G", CultureInfo.InvariantCulture)
          ElseIf TypeOf excelValue Is String Then
            Dim stringValue As String = DirectCast(excelValue, String)
            ' A trailing percent sign divides by 100: "15%" becomes 0.15. Length > 1 keeps a lone
            ' "%" out.
            If stringValue.Length > 1 AndAlso stringValue.EndsWith("%", StringComparison.Ordinal) AndAlso DbSqlHelper.TryParseDouble(stringValue.Substring(0, stringValue.Length - 1), doubleValue) Then
              Return (doubleValue / 100R).ToString("G", CultureInfo.InvariantCulture)
            End If
          End If
        Case DbExcelType.StringType
          ' A Guid is turned into text first; any other non-string value makes the DirectCast
          ' below throw InvalidCastException, which sends it to the fallback path.
          If TypeOf excelValue Is Guid Then
            excelValue = DirectCast(excelValue, Guid).ToString()
          End If
          Select Case Me.Server.ServerType
            Case DbServerType.Oracle, DbServerType.DB2
              ' Oracle and DB2 split long text into chunks of at most 4000 or 16336 characters,
              ' each formatted by SqlValueFormat and joined with " || ". Example on Oracle: 9000
              ' escaped characters give chunks of 4000, 4000 and 1000.
              Dim maxLength As Int32 = If(Me.Server.ServerType = DbServerType.Oracle, 4000, 16336)
              Dim str As String = DirectCast(excelValue, String).Replace("'", "''")
              Dim builder As New StringBuilder
              Dim index As Integer = 0
              While index < str.Length
                Dim length As Integer = str.Length - index
                If length > maxLength Then
                  length = maxLength
                End If
                ' If a chunk would end between CR and LF, it is shortened by one so the pair
                ' starts the next chunk together.
                If index + length < str.Length AndAlso str.Substring(index + length, 1) = vbLf AndAlso str.Substring(index + length - 1, 1) = vbCr Then
                  length -= 1
                End If
                If builder.Length > 0 Then builder.Append(" || ")
                builder.AppendFormat(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, str.Substring(index, length))
                index += length
              End While
              Return builder.ToString()
            Case DbServerType.MySql
              ' MySQL also doubles backslashes, on top of doubling single quotes.
              Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, DirectCast(excelValue, String).Replace("'", "''").Replace("\", "\\"))
            Case Else
              Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, DirectCast(excelValue, String).Replace("'", "''"))
          End Select
        Case DbExcelType.GuidType
          Select Case Me.Server.ServerType
            Case DbServerType.Oracle
              ' Oracle drops the hyphens, leaving 32 hex digits to match the RAW 16 form accepted
              ' by IsGuidSuitable.
              Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, excelValue.ToString().Replace("-", ""))
            Case Else
              Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, excelValue.ToString())
          End Select
        Case DbExcelType.DateTimeType, DbExcelType.DateType
          Dim dateTimeValue As DateTime = Nothing
          If DbSqlHelper.TryParseDateTime(excelValue, dateTimeValue) Then
            ' On MySQL, one fixed date value is written as the zero date literal, in date-only or
            ' date-time form depending on the column's category.
            If Me.Server.ServerType = DbServerType.MySql AndAlso dateTimeValue = New DateTime(1899, 12, 30) Then
              If dataTypeProperties.ExcelType = DbExcelType.DateType Then
                Return "'0000-00-00'"
              Else
                Return "'0000-00-00 00:00:00'"
              End If
            Else
              ' ToStringFormat from registration shapes the text; when it is Nothing, DateTime
              ' uses its general format.
              Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, dateTimeValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
            End If
          End If
        Case DbExcelType.TimeType
          ' Time values are parsed as DateTime too, so ToStringFormat alone decides which parts of
          ' the value are written.
          Dim timeSpanValue As DateTime = Nothing
          If DbSqlHelper.TryParseDateTime(excelValue, timeSpanValue) Then
            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, timeSpanValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
          End If
        Case DbExcelType.DateTimeOffsetType
          Dim dateTimeValue As DateTime = Nothing
          If DbSqlHelper.TryParseDateTime(excelValue, dateTimeValue) Then
            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, dateTimeValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
          End If
        Case DbExcelType.BooleanType
          Dim booleanValue As Boolean = Nothing
          If DbSqlHelper.TryParseBoolean(excelValue, booleanValue) Then
            ' Parsed booleans are emitted as 1 or 0 through the column's SqlValueFormat.
            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, If(booleanValue, "1", "0"))
          End If
        Case DbExcelType.VariantType
          ' Variant columns take no format of their own; the value's runtime type decides.
          Return Me.ExcelValueToSqlValueByType(excelValue)
        Case Else
          Return "NULL"
      End Select
    Catch ex As InvalidCastException
    Catch ex As FormatException
    Catch ex As OverflowException
    Catch ex As ArgumentOutOfRangeException
    End Try

    ' Strong mode reports the type name and value. ExcelValueToSqlValueByType always calls back in
    ' strong mode, so a second failure throws instead of recursing again.
    If strong Then
      Throw New InvalidCastException(String.Format(Globalization.CultureInfo.InvariantCulture, "Data type: {0} value: {1}", dataTypeProperties.DataType, excelValue))
    End If
    Return Me.ExcelValueToSqlValueByType(excelValue)
  End Function

  ''' <summary>
  ''' Chooses properties from the value's own category via GetValueExcelType and converts strictly,
  ''' so an unconvertible value raises InvalidCastException.
  ''' </summary>
  Public Function ExcelValueToSqlValueByType(excelValue As Object) As String
    If excelValue Is Nothing Then Return "NULL"
    Dim valueExcelType As DbExcelType = DbSqlHelper.GetValueExcelType(excelValue)
    Dim dataTypeProperties As DbDataTypeProperties = Me.GetDataTypeProperties(valueExcelType)
    Return Me.ExcelValueToSqlValue(excelValue, dataTypeProperties, True, True)
  End Function

  ''' <summary>
  ''' Like ExcelValueToSqlValueByType, but text in the string category is first tried as a date,
  ''' then as a number, and only otherwise quoted as text. Dates are tried first, so text accepted
  ''' by both parsers becomes a date literal.
  ''' </summary>
  Public Function ExcelValueToSqlValueByValue(excelValue As Object) As String
    If excelValue Is Nothing Then Return "NULL"
    Dim valueExcelType As DbExcelType = DbSqlHelper.GetValueExcelType(excelValue)
    Dim dataTypeProperties As DbDataTypeProperties = Me.GetDataTypeProperties(valueExcelType)
    Select Case dataTypeProperties.ExcelType
      Case DbExcelType.StringType
        Dim dateTimeValue As DateTime = Nothing
        Dim doubleValue As Double = 0
        If DbSqlHelper.TryParseDateTime(excelValue, dateTimeValue) Then
          Return Me.ExcelValueToSqlValueByType(dateTimeValue)
        ElseIf DbSqlHelper.TryParseDouble(excelValue, doubleValue) Then
          Return Me.ExcelValueToSqlValueByType(doubleValue)
        End If
    End Select
    Return Me.ExcelValueToSqlValue(excelValue, dataTypeProperties, True, True)
  End Function

End Class
''' <summary>
''' Serializable exception with the standard constructor set; the protected constructor restores it
''' during deserialization.
''' </summary>
<Serializable()>
Public Class UnsupportedDbFeaturesException
  Inherits Exception
  Public Sub New()
  End Sub
  Public Sub New(message As [String])
    MyBase.New(message)
  End Sub
  ''' <summary>
  ''' Message names the server type's enum member, for branches that have no handling for it.
  ''' </summary>
  Public Sub New(serverType As DbServerType)
    MyBase.New("Unknown server type: " & serverType.ToString())
  End Sub
  ''' <summary>
  ''' Same for provider types, naming the DbProviderType member.
  ''' </summary>
  Public Sub New(providerType As DbProviderType)
    MyBase.New("Unknown provider type: " & providerType.ToString())
  End Sub
  Public Sub New(message As [String], inner As Exception)
    MyBase.New(message, inner)
  End Sub

  Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub
End Class
