' Holds the metadata for one configured column and loads the table and column configuration from
' the database. A column's formula is parsed once, when it is assigned, into one of three kinds:
' an RTD call (ProgID plus argument strings), a DDE link (ProgID plus topic and item), or a named
' internal formula bound to a delegate. The kind decides IsInsertable and IsUpdateable.
' rdDatabase.Load runs two phases for tables and then for fields. Each phase first lists the
' configuration objects into a StringBuilder as a FROM source, which may be a UNION ALL, and then
' runs a second query over that source to fill the caller's dictionaries.
Imports System.Text

<DebuggerDisplay("{Name} {Index} {OrdinalPosition} {DataType} {ColumnType} {DbType}")>
Friend Class rdColumn

    ''' <summary>
    ''' Shared by all columns; the ColumnType setter uses it to map the column type text to a
    ''' DbType.
    ''' </summary>
    Private Shared typeHelper As New DbTypeHelperSystem()

    Public Sub New()
        ' DbType stays Object until ColumnType is assigned and the helper resolves a better type.
        DbType = DbType.Object
    End Sub

    ''' <summary>
    ''' Copies the backing fields directly, so the Formula and ColumnType setters do not run: the
    ''' formula is not re-parsed and DbType is not recomputed. Table, Index, IsDisabled,
    ''' HasDefaultValue and the cached number format are not copied and start at their defaults in
    ''' the clone.
    ''' </summary>
    Friend Function Clone() As rdColumn
        Dim field As New rdColumn With {._Name = _Name, ._OrdinalPosition = _OrdinalPosition, ._DataType = _DataType, ._IsTableField = _IsTableField,
                                        ._IsPrimaryKey = _IsPrimaryKey, ._IsIdentity = _IsIdentity, ._IsNullable = _IsNullable,
                                        ._IsRtdField = _IsRtdField, ._IsDdeField = _IsDdeField, ._ColumnType = _ColumnType,
                                        ._DbType = _DbType, ._Formula = _Formula, ._ProgID = _ProgID,
                                        ._InternalFormula = _InternalFormula}
        ' The clone gets its own Strings array, so replacing an entry in one column does not
        ' affect the other; the elements themselves are the same references.
        If Strings IsNot Nothing Then
            ReDim field.Strings(Strings.Length - 1)
            System.Array.Copy(Strings, 0, field.Strings, 0, Strings.Length)
        End If

        Return field
    End Function

    Dim _Table As rdTable
    Friend Property Table() As rdTable
        Get
            Return _Table
        End Get
        Set(ByVal value As rdTable)
            _Table = value
        End Set
    End Property

    Dim _Name As String
    Friend Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Dim _OrdinalPosition As Integer
    Friend Property OrdinalPosition() As Integer
        Get
            Return _OrdinalPosition
        End Get
        Set(ByVal value As Integer)
            _OrdinalPosition = value
        End Set
    End Property

    Dim _DataType As String
    Friend Property DataType() As String
        Get
            Return _DataType
        End Get
        Set(ByVal value As String)
            _DataType = value
        End Set
    End Property

    Dim _Index As Integer
    Friend Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property

    Dim _IsTableField As Boolean
    Friend Property IsTableField() As Boolean
        Get
            Return _IsTableField
        End Get
        Set(ByVal value As Boolean)
            _IsTableField = value
        End Set
    End Property

    Dim _IsPrimaryKey As Boolean
    Friend Property IsPrimaryKey() As Boolean
        Get
            Return _IsPrimaryKey
        End Get
        Set(ByVal value As Boolean)
            _IsPrimaryKey = value
        End Set
    End Property

    Dim _IsIdentity As Boolean
    Friend Property IsIdentity() As Boolean
        Get
            Return _IsIdentity
        End Get
        Set(ByVal value As Boolean)
            _IsIdentity = value
        End Set
    End Property

    Dim _IsNullable As Boolean
    Friend Property IsNullable() As Boolean
        Get
            Return _IsNullable
        End Get
        Set(ByVal value As Boolean)
            _IsNullable = value
        End Set
    End Property

    Dim _IsDisabled As Boolean
    Friend Property IsDisabled() As Boolean
        Get
            Return _IsDisabled
        End Get
        Set(ByVal value As Boolean)
            _IsDisabled = value
        End Set
    End Property

    Dim _HasDefaultValue As Boolean
    Friend Property HasDefaultValue() As Boolean
        Get
            Return _HasDefaultValue
        End Get
        Set(ByVal value As Boolean)
            _HasDefaultValue = value
        End Set
    End Property

    Dim _InternalFormula As Func(Of rdCell, Object)
    Friend Property InternalFormula() As Func(Of rdCell, Object)
        Get
            Return _InternalFormula
        End Get
        Set(ByVal value As Func(Of rdCell, Object))
            _InternalFormula = value
        End Set
    End Property
    Friend ReadOnly Property IsCalculatedField() As Boolean
        Get
            ' A column counts as calculated only when ParseInternalFormula found a delegate for
            ' its formula.
            Return InternalFormula IsNot Nothing
        End Get
    End Property

    Dim _IsRtdField As Boolean
    Friend ReadOnly Property IsRtdField() As Boolean
        Get
            ' Only ParseFormula and Clone set this flag; no public setter exists.
            Return _IsRtdField
        End Get
    End Property

    Dim _IsDdeField As Boolean
    Friend ReadOnly Property IsDdeField() As Boolean
        Get
            Return _IsDdeField
        End Get
    End Property

    Friend ReadOnly Property IsInsertable() As Boolean
        Get
            ' True only for a table column that is not an identity and has at least one source of
            ' value: a key, a default, or an RTD, DDE or internal formula. For example, a plain
            ' nullable column with no formula, no key and no default gives False.
            If IsPrimaryKey OrElse HasDefaultValue OrElse IsDdeField OrElse IsRtdField OrElse IsCalculatedField Then
                If Not IsIdentity Then
                    Return IsTableField
                End If
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property IsUpdateable() As Boolean
        Get
            ' Key columns can be inserted but are never updated, because they identify the row
            ' being updated.
            Return IsInsertable AndAlso Not IsPrimaryKey
        End Get
    End Property

    Dim _ColumnType As String
    Friend Property ColumnType() As String
        Get
            Return _ColumnType
        End Get
        Set(ByVal value As String)
            _ColumnType = value
            ' DbType is recomputed on every assignment. The "time" fallback reads DataType, so
            ' DataType must be set before ColumnType for that fallback to apply.
            DbType = typeHelper.GetDbType(value)
            If DbType = DbType.Object AndAlso String.Equals(DataType, "time", StringComparison.OrdinalIgnoreCase) Then
                DbType = DbType.Time
            End If
        End Set
    End Property

    Dim _DbType As System.Data.DbType
    Friend Property DbType() As System.Data.DbType
        Get
            Return _DbType
        End Get
        Set(ByVal value As System.Data.DbType)
            _DbType = value
        End Set
    End Property

    Dim _Formula As String
    Friend Property Formula() As String
        Get
            Return _Formula
        End Get
        Set(ByVal value As String)
            ' Results from any earlier formula are cleared before parsing. A null or empty value
            ' skips parsing entirely.
            ProgID = Nothing
            Strings = Nothing
            InternalFormula = Nothing
            If Not String.IsNullOrEmpty(value) Then
                ' Trimming lets the "=" and "=RTD(" prefix checks and the exact-match lookup of
                ' internal formulas succeed despite surrounding spaces.
                _Formula = value.Trim()
                ParseFormula()
            End If
        End Set
    End Property

    Friend Sub ParseFormula()
        ' The parsers are tried in this order, so a formula that fits the RTD shape is never
        ' treated as DDE or internal. The properties are passed ByRef and written back. The
        ' parsers assign them only on success, so a failed attempt leaves them Nothing, as the
        ' Formula setter left them.
        If ParseRtdFormula(Formula, ProgID, Strings) Then
            _IsRtdField = True
        ElseIf ParseDdeFormula(Formula, ProgID, Strings) Then
            _IsDdeField = True
        ElseIf ParseInternalFormula(Formula, InternalFormula) Then
            'No action required
        Else
            AppMessage.Add(Me, "Unknown formula {1} in the column {0}", Name, Formula)
        End If
    End Sub

    Dim _ProgID As String
    Friend Property ProgID() As String
        Get
            Return _ProgID
        End Get
        Set(ByVal value As String)
            _ProgID = value
        End Set
    End Property

    Dim _Strings() As Object
    Friend Property Strings() As Object()
        Get
            Return _Strings
        End Get
        Set(ByVal value As Object())
            _Strings = value
        End Set
    End Property

    ''' <summary>
    ''' Expects =RTD(progID, &lt;empty&gt;, arg1, arg2, ...). For example, =RTD("prog",,"A","B")
    ''' splits into "prog", "", "A", "B", and yields progID "prog" and strings {A, B}. At least
    ''' three arguments are required, and the second one must be empty.
    ''' </summary>
    Friend Shared Function ParseRtdFormula(ByVal formula As String, ByRef progID As String, ByRef strings() As Object) As Boolean
        If String.IsNullOrEmpty(formula) Then
            Return False
        End If
        If Not formula.StartsWith("=RTD(", StringComparison.OrdinalIgnoreCase) OrElse Not formula.EndsWith(")", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim commaIdx As Integer = formula.IndexOf(","c)
        Dim semicolonIdx As Integer = formula.IndexOf(";"c)
        ' A comma is the separator only when one appears before any semicolon. For "=RTD(x;y;z)"
        ' there is no comma, so ";" is used. If neither appears, the split gives a single part and
        ' the check below rejects the formula.
        Dim separator As Char = If(commaIdx > 0 AndAlso (semicolonIdx < 0 OrElse commaIdx < semicolonIdx), ","c, ";"c)
        ' Drops the five characters of "=RTD(" and the closing ")", which is why Length - 6 is
        ' used.
        formula = formula.Substring(5, formula.Length - 6).Trim()
        Dim parts() As String = formula.Split(separator)
        If parts.Length < 3 Then
            Return False
        End If
        For c As Integer = 0 To parts.Length - 1
            If Not String.IsNullOrEmpty(parts(c)) Then
                parts(c) = parts(c).Trim()
                ' Surrounding double quotes are removed only when both ends carry one; inner text
                ' is kept as written.
                If parts(c).StartsWith("""", StringComparison.Ordinal) AndAlso parts(c).EndsWith("""", StringComparison.Ordinal) Then
                    parts(c) = parts(c).Substring(1, parts(c).Length - 2)
                End If
            End If
        Next
        If String.IsNullOrEmpty(parts(0)) Then
            Return False
        End If
        If Not String.IsNullOrEmpty(parts(1)) Then
            Return False
        End If
        progID = parts(0)
        ' There are parts.Length - 2 arguments after progID and the empty second part. With four
        ' parts, the array has indexes 0 and 1.
        ReDim strings(parts.Length - 2 - 1)
        Array.Copy(parts, 2, strings, 0, parts.Length - 2)
        Return True
    End Function

    ''' <summary>
    ''' Read from the app settings once, on the first DDE formula whose ProgID is "S". It is then
    ''' shared by all columns, with an empty default.
    ''' </summary>
    Private Shared TwsUserName As String

    ''' <summary>
    ''' Parses =App|Topic!Item. For example, =prog|'topic'!item finds "|" at 5 and "!" at 13, and
    ''' yields progID "prog" and strings {topic, item}. After the "|" and "!" check passes, this
    ''' always returns True.
    ''' </summary>
    Friend Shared Function ParseDdeFormula(ByVal formula As String, ByRef progID As String, ByRef strings() As Object) As Boolean
        If String.IsNullOrEmpty(formula) Then
            Return False
        End If
        If Not formula.StartsWith("=", StringComparison.Ordinal) Then
            Return False
        End If
        Dim btlIdx As Integer = formula.IndexOf("|"c)
        Dim excIdx As Integer = formula.IndexOf("!"c)
        ' Both separators must exist and "|" must come before "!". Index 0 is always "=", so "<=
        ' 0" only rejects a missing separator.
        If btlIdx <= 0 OrElse excIdx <= 0 OrElse btlIdx > excIdx Then
            Return False
        End If
        progID = formula.Substring(1, btlIdx - 1)
        ' The comparison is ordinal and case-sensitive: only exactly "S" gets the configured user
        ' name appended to the ProgID.
        If String.Equals(progID, "S") Then
            If TwsUserName Is Nothing Then
                TwsUserName = ConfigurationHelper.GetAppSettingsString("TwsUserName", String.Empty)
            End If
            progID += TwsUserName
        End If
        Dim dn As String = formula.Substring(btlIdx + 1, excIdx - btlIdx - 1)
        Dim item As String = formula.Substring(excIdx + 1)
        ' Single quotes are removed only when the value is at least two characters long and
        ' wrapped on both ends, as in 'topic'.
        If Not String.IsNullOrEmpty(dn) AndAlso dn.Length > 1 AndAlso dn.StartsWith("'", StringComparison.Ordinal) AndAlso dn.EndsWith("'", StringComparison.Ordinal) Then
            dn = dn.Substring(1, dn.Length - 2)
        End If
        If Not String.IsNullOrEmpty(item) AndAlso item.Length > 1 AndAlso item.StartsWith("'", StringComparison.Ordinal) AndAlso item.EndsWith("'", StringComparison.Ordinal) Then
            item = item.Substring(1, item.Length - 2)
        End If
        ReDim strings(1)
        strings(0) = dn
        strings(1) = item
        Return True
    End Function

    ''' <summary>
    ''' Built on the first call and shared by all columns afterwards. Keys compare
    ''' case-insensitively.
    ''' </summary>
    Friend Shared InternalFormulas As Dictionary(Of String, Func(Of rdCell, Object))

    Friend Shared Function ParseInternalFormula(ByVal formula As String, ByRef internalFormula As Func(Of rdCell, Object)) As Boolean
        If String.IsNullOrEmpty(formula) Then
            Return False
        End If
        If Not formula.StartsWith("=", StringComparison.Ordinal) Then
            Return False
        End If
        If InternalFormulas Is Nothing Then
            InternalFormulas = New Dictionary(Of String, Func(Of rdCell, Object))(StringComparer.OrdinalIgnoreCase)
            ' TIMESTAMP and UTCNOW are two names for the same delegate.
            InternalFormulas.Add("=TIMESTAMP()", AddressOf rdFormula.GetUtcNow)
            InternalFormulas.Add("=UTCNOW()", AddressOf rdFormula.GetUtcNow)
            InternalFormulas.Add("=NOW()", AddressOf rdFormula.GetNow)
            InternalFormulas.Add("=TABLENOW()", AddressOf rdFormula.GetTableNow)

            InternalFormulas.Add("=DATETIME()", AddressOf rdFormula.GetDateTime)
            InternalFormulas.Add("=DATETIME0()", AddressOf rdFormula.GetDateTime0)
            InternalFormulas.Add("=DATETIME1()", AddressOf rdFormula.GetDateTime1)
            InternalFormulas.Add("=DATETIME5()", AddressOf rdFormula.GetDateTime5)
            InternalFormulas.Add("=DATETIME10()", AddressOf rdFormula.GetDateTime10)
            InternalFormulas.Add("=DATETIME15()", AddressOf rdFormula.GetDateTime15)
            InternalFormulas.Add("=DATETIME20()", AddressOf rdFormula.GetDateTime20)
            InternalFormulas.Add("=DATETIME60()", AddressOf rdFormula.GetDateTime60)

            InternalFormulas.Add("=DATE()", AddressOf rdFormula.GetDate)

            InternalFormulas.Add("=TIME()", AddressOf rdFormula.GetTime)
            InternalFormulas.Add("=TIME0()", AddressOf rdFormula.GetTime0)
            InternalFormulas.Add("=TIME1()", AddressOf rdFormula.GetTime1)
            InternalFormulas.Add("=TIME5()", AddressOf rdFormula.GetTime5)
            InternalFormulas.Add("=TIME10()", AddressOf rdFormula.GetTime10)
            InternalFormulas.Add("=TIME15()", AddressOf rdFormula.GetTime15)
            InternalFormulas.Add("=TIME20()", AddressOf rdFormula.GetTime20)
            InternalFormulas.Add("=TIME60()", AddressOf rdFormula.GetTime60)
        End If

        ' The whole trimmed formula must match a key, so "=now()" matches but "=NOW( )" or
        ' "=NOW()+1" does not.
        If InternalFormulas.TryGetValue(formula, internalFormula) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Cached per column once a format has been chosen. The first value that contains a separator
    ''' therefore decides how all later values of this column are parsed.
    ''' </summary>
    Private NumberFormatProvider As IFormatProvider

    ''' <summary>
    ''' Guesses the decimal and group separators from a sample value. The order of checks matters:
    ''' the TOS server setting comes first, then a value with no separators, then values with both
    ''' separators, then a lone point, then a lone comma. Table and Table.Server must be set before
    ''' the first call.
    ''' </summary>
    Friend Function GetNumberFormat(ByVal value As String) As IFormatProvider
        If NumberFormatProvider IsNot Nothing Then
            Return NumberFormatProvider
        End If

        Dim fp As IFormatProvider = Nothing
        Dim iPointIdx As Integer = value.IndexOf("."c)
        Dim iCommaIdx As Integer = value.IndexOf(","c)

        If String.Equals(Table.Server.ProgID, "TOS", StringComparison.OrdinalIgnoreCase) Then
            If TosDecimalSeparator Is Nothing Then
                ' Loaded once and shared by all TOS columns. The defaults are "," for decimal and
                ' a space for grouping.
                TosDecimalSeparator = ConfigurationHelper.GetAppSettingsString("TosDecimalSeparator", ",")
                TosGroupSeparator = ConfigurationHelper.GetAppSettingsString("TosGroupSeparator", " ")
            End If
            fp = New System.Globalization.NumberFormatInfo() With {
                .NumberDecimalSeparator = TosDecimalSeparator,
                .NumberGroupSeparator = TosGroupSeparator}
        ElseIf iPointIdx < 0 AndAlso iCommaIdx < 0 Then
            ' Returned without caching, so a later value that contains a separator still gets its
            ' own analysis.
            Return System.Globalization.CultureInfo.InvariantCulture
        ElseIf iPointIdx > 0 AndAlso iCommaIdx > 0 Then
            ' When both separators appear, the later one is the decimal separator. For "1,234.5",
            ' the point is at 5 and the comma at 1, so "." is the decimal separator.
            If iPointIdx > iCommaIdx Then
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ".",
                    .NumberGroupSeparator = ","}
            Else
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ",",
                    .NumberGroupSeparator = "."}
            End If
        ElseIf iPointIdx > 0 Then
            ' A repeated point can only be grouping. For example, "1.234.567" uses "." to group
            ' and "," as the decimal separator.
            If iPointIdx <> value.LastIndexOf("."c) Then
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ",",
                    .NumberGroupSeparator = "."}
            ElseIf iPointIdx <> value.Length - 4 Then
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ".",
                    .NumberGroupSeparator = ","}
            Else
                ' "1.234" is ambiguous, because the point sits exactly three characters from the
                ' end. A DDE column trusts the current culture whenever it uses "." as either
                ' separator, and otherwise falls back to the invariant culture, as non-DDE columns
                ' always do.
                If _IsDdeField Then
                    Dim nf As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
                    If nf.NumberDecimalSeparator = "." Then
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    ElseIf nf.NumberGroupSeparator = "." Then
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    Else
                        nf = System.Globalization.CultureInfo.InvariantCulture.NumberFormat
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    End If
                Else
                    Dim nf As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.InvariantCulture.NumberFormat
                    fp = New System.Globalization.NumberFormatInfo() With {
                        .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                        .NumberGroupSeparator = nf.NumberGroupSeparator}
                End If
            End If
        Else
            ' Mirrors the point case: "1,234,567" groups with ",", "12,5" uses "," as the decimal
            ' separator, and "1,234" is resolved through the culture rules below.
            If iCommaIdx <> value.LastIndexOf(","c) Then
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ".",
                    .NumberGroupSeparator = ","}
            ElseIf iCommaIdx <> value.Length - 4 Then
                fp = New System.Globalization.NumberFormatInfo() With {
                    .NumberDecimalSeparator = ",",
                    .NumberGroupSeparator = "."}
            Else
                If _IsDdeField Then
                    Dim nf As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat
                    If nf.NumberDecimalSeparator = "," Then
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    ElseIf nf.NumberGroupSeparator = "," Then
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    Else
                        nf = System.Globalization.CultureInfo.InvariantCulture.NumberFormat
                        fp = New System.Globalization.NumberFormatInfo() With {
                            .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                            .NumberGroupSeparator = nf.NumberGroupSeparator}
                    End If
                Else
                    Dim nf As System.Globalization.NumberFormatInfo = System.Globalization.CultureInfo.InvariantCulture.NumberFormat
                    fp = New System.Globalization.NumberFormatInfo() With {
                        .NumberDecimalSeparator = nf.NumberDecimalSeparator,
                        .NumberGroupSeparator = nf.NumberGroupSeparator}
                End If
            End If
        End If

        ' The cast cannot fail, because each path that reaches here assigned a new
        ' NumberFormatInfo; the invariant case returned earlier. Currency parsing then uses the
        ' same separators.
        With DirectCast(fp, System.Globalization.NumberFormatInfo)
            .CurrencyDecimalSeparator = .NumberDecimalSeparator
            .CurrencyGroupSeparator = .NumberGroupSeparator
        End With
        NumberFormatProvider = fp

        Return NumberFormatProvider
    End Function
    Private Shared TosDecimalSeparator As String
    Private Shared TosGroupSeparator As String

    ''' <summary>
    ''' Adds every name written in square brackets inside the argument strings. For example,
    ''' "[Bid]-[Ask]" adds "Bid" and "Ask". The list is not cleared and duplicates are added again.
    ''' An unmatched "[" ends the scan of that string.
    ''' </summary>
    Friend Sub GetSourceColumns(ByVal list As ICollection(Of String))
        If Strings Is Nothing Then
            Return
        End If
        For Each s As String In Strings
            If Not String.IsNullOrEmpty(s) Then
                Dim pos0 As Integer = s.IndexOf("["c)
                Dim pos1 As Integer = s.IndexOf("]"c)
                While pos0 >= 0 AndAlso pos1 > pos0
                    list.Add(s.Substring(pos0 + 1, pos1 - pos0 - 1))
                    pos0 = s.IndexOf("["c, pos1 + 1)
                    ' Both searches start after the previous "]", so each pair is found left to
                    ' right without re-reading earlier text.
                    pos1 = s.IndexOf("]"c, pos1 + 1)
                End While
            End If
        Next
    End Sub
End Class

''' <summary>
''' Pairs a connection with the query set of one server type, and loads the RTD table and field
''' configuration through callbacks passed to ExecuteReader.
''' </summary>
Friend Class rdDatabase

    Dim _Connect As dbConnect
    Public Property Connect() As dbConnect
        Get
            Return _Connect
        End Get
        Set(ByVal value As dbConnect)
            _Connect = value
        End Set
    End Property

    Dim _ServerInfo As DbServer
    Public Property ServerInfo() As DbServer
        Get
            Return _ServerInfo
        End Get
        Set(ByVal value As DbServer)
            _ServerInfo = value
        End Set
    End Property

    Public Sub New(ByVal providerName As String, ByVal connectionString As String, ByVal serverType As DbServerType)
        ServerInfo = DbServer.GetServer(serverType)
        Connect = New dbConnect(providerName, connectionString)
    End Sub

    ''' <summary>
    ''' Returns False as soon as any query fails; the dictionaries may already be partly filled by
    ''' then. A phase that finds no configuration objects leaves its dictionary untouched.
    ''' </summary>
    Public Function Load(ByVal tables As Dictionary(Of String, rdTableConfiguration), ByVal tableColumns As Dictionary(Of String, List(Of rdColumn))) As Boolean
        Dim sql As String
        Dim qb As New System.Text.StringBuilder

        'Loading RTD tables
        sql = ServerInfo.Queries.GetQueryForRtdTables()
        If Not Connect.ExecuteReader(sql, False, AddressOf LoadConfigurationObjects, qb) Then
            Return False
        End If
        If qb.Length > 0 Then
            ' The builder holds either one qualified name or "(SELECT * FROM a UNION ALL SELECT *
            ' FROM b)". Only the union form contains "SELECT * FROM", so the narrowed column list
            ' is applied to each branch there, and a single name is used as is.
            qb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, LOAD_CODE, IS_HISTORY, TIME_ZONE, RTD_INSTANCE_NAME FROM")
            sql = String.Format(System.Globalization.CultureInfo.InvariantCulture, ServerInfo.Queries.GetRtdTables(), qb.ToString())
            If Not Connect.ExecuteReader(sql, False, AddressOf LoadTableConfigurations, tables) Then
                Return False
            End If
            ' Clearing is required before the fields phase. LoadConfigurationObjects only appends,
            ' and it inserts its prefix at index 0 on the second row, which assumes the builder
            ' starts empty.
            qb.Clear()
        End If

        'Loading RTD fields
        sql = ServerInfo.Queries.GetQueryForRtdFields()
        If Not Connect.ExecuteReader(sql, False, AddressOf LoadConfigurationObjects, qb) Then
            Return False
        End If
        If qb.Length > 0 Then
            qb.Replace("SELECT * FROM", "SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, RTD_FORMULA, IS_DISABLED FROM")
            sql = String.Format(System.Globalization.CultureInfo.InvariantCulture, ServerInfo.Queries.GetRtdFields(), qb.ToString())
            If Not Connect.ExecuteReader(sql, False, AddressOf LoadColumnConfigurations, tableColumns) Then
                Return False
            End If
            qb.Clear()
        End If

        Return True
    End Function

    Public ReadOnly Property DatabaseName() As String
        Get
            Dim server As String = DbNameHelper.GetServer(Connect.ConnectionString)
            Dim database As String = DbNameHelper.GetDatabase(Connect.ConnectionString)
            ' The dot is added only when both parts are present. For example, server "srv" with an
            ' empty database gives "srv".
            Return server & If(String.IsNullOrEmpty(server) OrElse String.IsNullOrEmpty(database), "", ".") & database
        End Get
    End Property

    ''' <summary>
    ''' Accepts a reader with one column (a name) or with two or more (schema, then name). Rows
    ''' whose name column is null are skipped. The first row is written as a bare qualified name.
    ''' The second row wraps the text in "(SELECT * FROM " and starts the union, and the closing
    ''' parenthesis is added only when more than one row was written.
    ''' </summary>
    Private Sub LoadConfigurationObjects(Of T)(ByVal dataReader As System.Data.Common.DbDataReader, ByRef context As T)
        ' T is unconstrained, so the context is cast through Object. Any context that is not a
        ' StringBuilder makes this cast throw.
        Dim qb As StringBuilder = CType(CType(context, Object), StringBuilder)
        Dim rows As Integer = 0
        Dim fields As Integer = dataReader.FieldCount
        While dataReader.Read()
            If fields <= 1 OrElse Not dataReader.IsDBNull(1) Then
                If fields <> 1 OrElse Not dataReader.IsDBNull(0) Then
                    rows += 1
                    If rows = 2 Then qb.Insert(0, "(SELECT * FROM ")
                    ' In a single-line If, both statements after the colon run only when rows > 1.
                    If rows > 1 Then qb.Append(vbCrLf) : qb.Append(" UNION ALL SELECT * FROM ")
                    If dataReader.IsDBNull(0) Then
                        ' A null schema with a non-null name is still accepted and qualified
                        ' without a schema.
                        qb.Append(ServerInfo.QualifiedName(Nothing, CType(dataReader.GetValue(1), String)))
                    ElseIf fields = 1 Then
                        qb.Append(ServerInfo.QualifiedName(Nothing, CType(dataReader.GetValue(0), String)))
                    Else
                        qb.Append(ServerInfo.QualifiedName(CType(dataReader.GetValue(0), String), CType(dataReader.GetValue(1), String)))
                    End If
                End If
            End If
        End While
        If rows > 1 Then
            qb.Append(")")
        End If
    End Sub

    ''' <summary>
    ''' Reads schema, name, load code, history flag, disabled flag, time zone and instance name at
    ''' fixed positions 0 to 6. Rows are keyed by qualified table name, so a later row for the same
    ''' table replaces an earlier one.
    ''' </summary>
    Friend Sub LoadTableConfigurations(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim dic As Dictionary(Of String, rdTableConfiguration) = CType(CType(context, Object), Dictionary(Of String, rdTableConfiguration))
        While reader.Read()
            Dim tblConfig As New rdTableConfiguration()
            tblConfig.TableName = ServerInfo.QualifiedName(DataReaderHelper.GetString(reader, 0), DataReaderHelper.GetString(reader, 1))
            tblConfig.LoadCode = DataReaderHelper.GetString(reader, 2)
            tblConfig.IsHistory = DataReaderHelper.GetBoolean(reader, 3)
            tblConfig.IsDisabled = DataReaderHelper.GetBoolean(reader, 4)
            tblConfig.TimeZone = DataReaderHelper.GetString(reader, 5)
            tblConfig.InstanceName = DataReaderHelper.GetString(reader, 6)
            dic(tblConfig.TableName) = tblConfig
        End While
    End Sub

    ''' <summary>
    ''' Groups columns by qualified table name and appends to any list that already exists in the
    ''' dictionary. Index is the 0-based position within that table's list in read order, which is
    ''' independent of OrdinalPosition.
    ''' </summary>
    Friend Sub LoadColumnConfigurations(Of T)(ByVal reader As IDataReader, ByRef context As T)
        Dim dic As Dictionary(Of String, List(Of rdColumn)) = CType(CType(context, Object), Dictionary(Of String, List(Of rdColumn)))
        Dim oColumns As List(Of rdColumn) = Nothing
        While reader.Read()
            Dim tblName As String = ServerInfo.QualifiedName(DataReaderHelper.GetString(reader, 0), DataReaderHelper.GetString(reader, 1))
            If Not dic.TryGetValue(tblName, oColumns) Then
                oColumns = New List(Of rdColumn)()
                dic.Add(tblName, oColumns)
            End If
            Dim column As New rdColumn()
            column.Name = DataReaderHelper.GetString(reader, 2)
            column.OrdinalPosition = DataReaderHelper.GetInteger(reader, 3)
            column.DataType = DataReaderHelper.GetString(reader, 4)
            ' A null data type marks the column as not being a table field, which in turn makes
            ' IsInsertable and IsUpdateable false.
            column.IsTableField = Not reader.IsDBNull(4)
            column.IsPrimaryKey = DataReaderHelper.GetBoolean(reader, 5)
            column.IsIdentity = DataReaderHelper.GetBoolean(reader, 6)
            column.IsNullable = DataReaderHelper.GetBoolean(reader, 7)
            ' Assigning Formula parses it immediately. Name is set earlier so that an
            ' unknown-formula message can name the column.
            column.Formula = DataReaderHelper.GetString(reader, 8)
            column.IsDisabled = DataReaderHelper.GetBoolean(reader, 9)
            column.Index = oColumns.Count
            oColumns.Add(column)
        End While
    End Sub
End Class
