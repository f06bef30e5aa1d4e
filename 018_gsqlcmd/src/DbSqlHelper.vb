' Converts values and names between SQL text, .NET objects and the typed values shown in a ribbon
' or Excel cell, through shared functions on a class that cannot be instantiated. Object names are
' cut into schema and name by SplitQueryObject, which ParseQueryObject calls twice before
' stripping the quotes from each part. Typed conversions run through GetValueExcelType, which maps
' a runtime type onto a DbExcelType, and for a DateTime also looks at its date and time parts; the
' TryParse functions and the ribbon conversions branch on that result. Date strings are tried
' under the current culture, AppCultureInfo and the invariant culture, and number strings under
' the invariant culture and then AppCultureInfo, so reassigning that public property changes how
' text is read everywhere.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Globalization.CultureInfo
Imports System.Globalization.DateTimeStyles
Imports System.Linq

Imports System.Data.Sql
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal


''' <summary>
''' Static Class helper 
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class DbSqlHelper

#Region "FIELDS"

    ''' <summary>
    ''' CultureInfor for parsing values 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property AppCultureInfo As CultureInfo = New CultureInfo("en-US")

    ''' <summary>
    ''' Dictionary of .NET types and Excel types
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ExcelTypeDictionary As New Dictionary(Of String, DbExcelType)(StringComparer.OrdinalIgnoreCase) From _
     {
            {GetType(Byte).ToString, DbExcelType.IntegerType},
            {GetType(SByte).ToString, DbExcelType.IntegerType},
            {GetType(Short).ToString, DbExcelType.IntegerType},
            {GetType(Int32).ToString, DbExcelType.IntegerType},
            {GetType(Int64).ToString, DbExcelType.IntegerType},
            {GetType(UShort).ToString, DbExcelType.IntegerType},
            {GetType(UInt32).ToString, DbExcelType.IntegerType},
            {GetType(UInt64).ToString, DbExcelType.IntegerType},
            {GetType(Single).ToString, DbExcelType.DoubleType},
            {GetType(Double).ToString, DbExcelType.DoubleType},
            {GetType(Decimal).ToString, DbExcelType.DoubleType},
            {GetType(DateTime).ToString, DbExcelType.DateTimeType},
            {GetType(TimeSpan).ToString, DbExcelType.TimeType},
            {GetType(Boolean).ToString, DbExcelType.BooleanType},
            {GetType(Char).ToString, DbExcelType.StringType},
            {GetType(String).ToString, DbExcelType.StringType},
            {GetType(Guid).ToString, DbExcelType.GuidType}
         }

    ''' <summary>
    ''' Midnight of the OLE Automation base date, the day that serial value 0 maps to.
    ''' GetValueExcelType and the TimeType check in TryRibbonValueToExcelValue accept a DateTime on
    ''' this day, like one on Date.MinValue's day, as carrying only a time of day.
    ''' </summary>
    Private Shared OleMinDate As Date = DateTime.FromOADate(0)

#End Region

#Region "PROPERTIES"
#End Region

#Region "COMMANDS"

    ''' <summary>
    ''' Private constructor, so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
        MyBase.New()

    End Sub

#End Region

#Region "QUERY OBJECTS"


    ''' <summary>
    ''' (New function, replace version of 3.2) Split SQL schema object in components schema and objects name
    ''' Schema object is compound schema and name separated by dot and brackets or quotes, ex: [schema].[object]
    ''' Exemples:
    ''' [schema].[object]
    ''' ["schema"."object"]
    ''' [schema].object
    ''' schema.object
    ''' table
    ''' </summary>
    ''' <param name="queryObject"></param>
    ''' <param name="schema"></param>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Friend Shared Sub SplitQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)

        ' Both outputs are reset first, so on any early return the caller gets Nothing for each
        ' part not found. Only one split is made and the schema keeps its quotes, which is why
        ' ParseQueryObject calls this again on the remainder.
        schema = Nothing
        name = Nothing

        If String.IsNullOrEmpty(queryObject) Then
            Return
        End If

        Dim cSeparator As String

        ' The opening character picks the separator: a closing quote followed by a dot. Dots
        ' inside a quoted part are therefore skipped, so for [a.b] no ]. exists and the whole text
        ' becomes the name. Unquoted text uses a bare dot and splits at its first dot.
        If queryObject.StartsWith("[", StringComparison.Ordinal) Then
            cSeparator = "]."
        ElseIf queryObject.StartsWith("""", StringComparison.Ordinal) Then
            cSeparator = """."
        ElseIf queryObject.StartsWith("`", StringComparison.Ordinal) Then
            cSeparator = "`."
        ElseIf queryObject = "." Then
            Return
        Else
            cSeparator = "."
        End If

        ' The search starts at the separator length minus one, which is 1 for the two-character
        ' separators, so index 0 can only occur with a bare dot. Trace [dbo].[Orders]: ]. is found
        ' at 4, the schema becomes the first 5 characters, [dbo], with its bracket kept, and the
        ' name becomes [Orders] from position 6.
        Dim index As Integer = queryObject.IndexOf(cSeparator, cSeparator.Length - 1, StringComparison.Ordinal)
        If index < 0 Then
            name = queryObject
        ElseIf index = 0 Then
            ' A leading dot, as in .Orders, leaves the schema Nothing and makes the name Orders.
            name = queryObject.Substring(cSeparator.Length)
        ElseIf index + cSeparator.Length = queryObject.Length Then
            ' A trailing separator gives a schema and no name. dbo. yields dbo, and [dbo]. yields
            ' [dbo], because the length minus one keeps the closing quote and drops only the dot.
            schema = queryObject.Substring(0, index + cSeparator.Length - 1)
        Else
            schema = queryObject.Substring(0, index + cSeparator.Length - 1)
            name = queryObject.Substring(index + cSeparator.Length)
        End If

    End Sub

    ''' <summary>
    ''' Strips an opening quote character together with whatever the last character is, so [Orders]
    ''' and "Orders" both become Orders; the last character is taken to be the matching closer.
    ''' Empty and one-character inputs are returned unchanged, which also keeps Substring from
    ''' getting a negative length. Names that are not quoted pass through as they are.
    ''' </summary>
    Friend Shared Function RemoveNameBrackets(ByVal name As String) As String

        If String.IsNullOrEmpty(name) Then
            Return name
        ElseIf name.Length = 1 Then
            Return name
        End If

        If name.StartsWith("[", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("`", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        Else
            Return name
        End If

    End Function

    ''' <summary>
    ''' (New function, replace version of 3.2)Split SQL schema object in components schema and objects name
    ''' Schema object is compound schema and name separated by dot and brackets or quotes, ex: [schema].[object]
    ''' Exemples:
    ''' [schema].[object]
    ''' ["schema"."object"]
    ''' [schema].object
    ''' schema.object
    ''' table
    ''' </summary>
    ''' <param name="queryObject"></param>
    ''' <param name="schema"></param>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseQueryObject(ByVal queryObject As String, ByRef schema As String, ByRef name As String)

        ' Handles up to three dotted parts. The first split separates the leading part from the
        ' rest, and the second split divides the rest again. With a.b.c the first split gives a
        ' and b.c, and the second gives b and c, so the schema is b, the name is c, and a is
        ' dropped. With dbo.Orders the second split finds no dot and leaves its schema Nothing, so
        ' the first part, dbo, becomes the schema.
        schema = Nothing
        name = Nothing

        If String.IsNullOrEmpty(queryObject) Then
            Return
        End If

        Dim ob1 As String = Nothing
        Dim ob2 As String = Nothing
        Dim ob3 As String = Nothing

        SplitQueryObject(queryObject, ob1, ob2)

        ' With one part only, as for Orders, the schema is Nothing and the name is Orders. A
        ' trailing dot, as in dbo., gives the schema dbo and the name Nothing.
        If ob1 Is Nothing OrElse ob2 Is Nothing Then
            schema = RemoveNameBrackets(ob1) : name = RemoveNameBrackets(ob2)
        Else
            ' Passing ob2 both as input and as output works because the ByVal input keeps its
            ' value when SplitQueryObject resets the ByRef outputs.
            SplitQueryObject(ob2, ob2, ob3)
            ' A remainder that ends in a dot, as in a.b., leaves ob2 as b and ob3 as Nothing, so
            ' the schema is b and no name is returned.
            If String.IsNullOrEmpty(ob2) Then
                schema = RemoveNameBrackets(ob1)
            Else
                schema = RemoveNameBrackets(ob2)
            End If
            name = RemoveNameBrackets(ob3)
        End If

    End Sub

    ''' <summary>
    ''' (New function, replace version of 3.2)Split SQL schema object in components schema and objects name
    ''' Schema object is compound schema and name separated by dot and brackets or quotes, ex: [schema].[object]
    ''' Exemples:
    ''' [schema].[object]
    ''' ["schema"."object"]
    ''' [schema].object
    ''' schema.object
    ''' table
    ''' </summary>
    ''' <param name="queryObject"></param>
    ''' <remarks></remarks>
    Public Shared Function GetObjectSchema(ByVal queryObject As String) As String

        If String.IsNullOrEmpty(queryObject) Then
            Return Nothing
        End If

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' Returns the unquoted schema that ParseQueryObject chose, or Nothing when the text holds
        ' only one part, as in Orders.
        ParseQueryObject(queryObject, schema, name)
        Return schema

    End Function

    ''' <summary>
    ''' (New function, replace version of 3.2) Split SQL schema object in components schema and objects name and return object name
    ''' Schema object is compound schema and name separated by dot and brackets or quotes, ex: [schema].[object]
    ''' Exemples:
    ''' [schema].[object]
    ''' ["schema"."object"]
    ''' [schema].object
    ''' schema.object
    ''' table
    ''' </summary>
    ''' <param name="queryObject"></param>
    ''' <remarks></remarks>
    Public Shared Function GetObjectName(ByVal queryObject As String) As String

        If String.IsNullOrEmpty(queryObject) Then
            Return Nothing
        End If

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' Returns the unquoted last part. For a text that ends in a dot, such as dbo., this is
        ' Nothing.
        ParseQueryObject(queryObject, schema, name)
        Return name

    End Function

#End Region

#Region "COMMAND TEXT FORMAT"

    ''' <summary>
    ''' Format Excel SQL command for sending. Replace go by ; and remove last ;. Don't alter the string.
    ''' </summary>
    ''' <param name="command"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatExcelSqlCommandEnd(ByVal command As String) As String

        ' Trailing whitespace is removed first so the suffix tests see the last real character. A
        ' trailing GO, in any case, is removed before a trailing semicolon. So SELECT 1; followed
        ' by a GO line becomes SELECT 1, while SELECT 1 GO; loses only its semicolon.
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        command = command.TrimEnd()

        If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) Then
            command = command.Substring(0, command.Length - 2).TrimEnd
        End If

        If command.EndsWith(";", StringComparison.Ordinal) Then
            command = command.Substring(0, command.Length - 1).TrimEnd
        End If

        Return command

    End Function

    ''' <summary>
    ''' Ensure that SQL Statement ends with ; or GO (required to by sent to SQL Server). Don't alter the string.
    ''' </summary>
    ''' <param name="command"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatSqlCommandEnd(ByVal command As String) As String

        ' An empty or Nothing command is returned untouched rather than becoming a lone semicolon.
        ' A command that already ends in a semicolon, or in GO in any case, is returned trimmed.
        ' Otherwise a semicolon is appended, so UPDATE t SET a=1 followed by spaces becomes UPDATE
        ' t SET a=1;.
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        command = command.TrimEnd()

        If command.EndsWith(";", StringComparison.Ordinal) Then
            Return command
        ElseIf command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) Then
            Return command
        Else
            Return command & ";"
        End If

    End Function

    ''' <summary>
    ''' Ensure that SQL Statement ends with ; or GO and a line feed (required to by sent to SQL Server). Don't alter the string.
    ''' </summary>
    ''' <param name="command"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatSqlLineEnd(ByVal command As String) As String

        ' Applies the same terminator rule as FormatSqlCommandEnd and adds a CRLF after it, so
        ' concatenated results put each statement on its own line.
        If String.IsNullOrEmpty(command) Then
            Return command
        End If

        command = command.TrimEnd()

        If command.EndsWith(";", StringComparison.Ordinal) Then
            Return command & vbCrLf
        ElseIf command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) Then
            Return command & vbCrLf
        Else
            Return command & ";" & vbCrLf
        End If

    End Function

#End Region

#Region "EXCEL TYPE & FORMAT"

    ''' <summary>
    ''' The (ampty) long string value displayed "&lt;...&gt;"
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsLongTextValue(ByVal value As Object) As Boolean

        ' Only a String equal to the exact marker matches, with case and spacing included; Nothing
        ' and values that are not strings give False.
        If value Is Nothing Then
            Return False
        ElseIf TypeOf value Is String Then
            Return CStr(value) = "<...>"
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Convert .NET type to Excel type
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetValueExcelType(ByVal value As Object) As DbExcelType

        ' Nothing maps to NullType. Any other value is looked up by its full runtime type name, as
        ' Type.ToString produces it, so a type absent from the dictionary, such as DateTimeOffset
        ' or a byte array, gives Unknown.
        If value Is Nothing Then
            Return DbExcelType.NullType
        End If

        Dim ExcelType As DbExcelType = DbExcelType.Unknown

        If Not ExcelTypeDictionary.TryGetValue(value.GetType.ToString, ExcelType) Then
            Return DbExcelType.Unknown
        ElseIf ExcelType = DbExcelType.DateTimeType Then
            Dim DateValue As Date = CDate(value)
            If DateValue = Date.MinValue Then
                Return ExcelType
            ElseIf DateValue.Date = DateValue Then
                Return DbExcelType.DateType
            ElseIf DateValue.Date = Date.MinValue Then
                Return DbExcelType.TimeType
            ElseIf DateValue.Date = OleMinDate Then
                Return DbExcelType.TimeType
            Else
                Return ExcelType
            End If
        Else
            Return ExcelType
        End If

    End Function

#End Region

#Region "BOOLEAN"

    ''' <summary>
    ''' A lenient reading with no failure result. YES, TRUE, 1 and Y in any case give True;
    ''' everything else, including NO, unknown words, Nothing and the empty string, gives False.
    ''' TryParseBoolean is the form that reports unrecognized text.
    ''' </summary>
    Public Shared Function GetBooleanValue(ByVal value As String) As Boolean

        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Select Case UCase(value)
            Case "YES", "TRUE", "1", "Y"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Nothing throws instead of returning False. The branch is chosen by the exact runtime type
    ''' name. A DateTime is returned as it is, and a Double is read as an OLE Automation serial, so
    ''' 1.5 is noon on the day after the base date. A TimeSpan is added to Date.MinValue, so
    ''' GetValueExcelType later reports TimeType. Any other value is converted with ToString and
    ''' parsed as text.
    ''' </summary>
    Public Shared Function TryParseDateTime(ByVal excelValue As Object, ByRef dt As DateTime) As Boolean

        If excelValue Is Nothing Then
            Throw New ArgumentNullException("excelValue")
        End If

        Select Case excelValue.GetType.ToString
            Case GetType(DateTime).ToString
                dt = CDate(excelValue)
                Return True
            Case GetType(Double).ToString
                dt = DateTime.FromOADate(CDbl(excelValue))
                Return True
            Case GetType(TimeSpan).ToString
                dt = Date.MinValue.Add(CType(excelValue, TimeSpan))
                Return True
            Case Else
                Dim value As String = excelValue.ToString
                ' The current culture comes first, so text written by ExcelValueToRibbonValue,
                ' which formats dates with the current culture, reads back on the first try.
                ' AppCultureInfo, the invariant culture and the fixed patterns follow.
                ' NoCurrentDateDefault makes a time-only string such as 08:30 land on
                ' Date.MinValue's day instead of today, which keeps it classed as TimeType.
                If DateTime.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                    Return True
                ElseIf DateTime.TryParse(value, AppCultureInfo, DateTimeStyles.NoCurrentDateDefault, dt) Then
                    Return True
                ElseIf DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                    Return True
                ElseIf DateTime.TryParseExact(value, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", _
                                                        "yyyy-MM-dd HH:mm:ss.fffffff", "yyyyMMdd HH:mm:ss", _
                                                        "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd HH:mm:ss.fffffff", _
                                                        "yyyy-MM-dd", "yyyyMMdd", _
                                                        "HH:mm:ss", "HH:mm:ss.fff", "HH:mm:ss.fffffff"}, _
                                                        CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function

    ''' <summary>
    ''' Branches on GetValueExcelType, so Nothing (NullType), dates, GUIDs and unknown types give
    ''' False. A floating value is accepted only when it is whole: 3.0 gives 3 and True, while 3.5
    ''' rounds to 4 and returns False with int still set to 4. Booleans map to 1 and 0.
    ''' </summary>
    Public Shared Function TryParseInteger(ByVal excelValue As Object, ByRef int As Long) As Boolean

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.IntegerType
                int = CLng(excelValue)
                Return True
            Case DbExcelType.DoubleType
                Dim dbl As Double = CDbl(excelValue)
                int = CLng(Math.Round(dbl, 0))
                If int = dbl Then
                    Return True
                Else
                    Return False
                End If
            Case DbExcelType.StringType
                Dim str As String = CStr(excelValue)
                ' Text is tried with the invariant culture first and AppCultureInfo second.
                ' NumberStyles.Number admits a sign, surrounding whitespace and group separators,
                ' so 1,000 reads as 1000. The second attempt matters mainly when AppCultureInfo
                ' has been set to another culture.
                If Long.TryParse(str, NumberStyles.Number, CultureInfo.InvariantCulture, int) Then
                    Return True
                End If
                If Long.TryParse(str, NumberStyles.Number, AppCultureInfo, int) Then
                    Return True
                End If
                Return False
            Case DbExcelType.BooleanType
                int = If(CBool(excelValue), 1, 0)
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Uses the same dispatch as TryParseInteger without the wholeness check. Integer and floating
    ''' values widen to Double, booleans give 1 or 0, and strings go through the invariant culture
    ''' and then AppCultureInfo. Other types, Nothing included, return False.
    ''' </summary>
    Public Shared Function TryParseDouble(ByVal excelValue As Object, ByRef value As Double) As Boolean

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.IntegerType
                value = CDbl(excelValue)
                Return True
            Case DbExcelType.DoubleType
                value = CDbl(excelValue)
                Return True
            Case DbExcelType.StringType
                Dim str As String = CStr(excelValue)
                If Double.TryParse(str, NumberStyles.Number, CultureInfo.InvariantCulture, value) Then
                    Return True
                ElseIf Double.TryParse(str, NumberStyles.Number, AppCultureInfo, value) Then
                    Return True
                Else
                    Return False
                End If
            Case DbExcelType.BooleanType
                value = If(CBool(excelValue), 1, 0)
                Return True
            Case Else
                Return False
        End Select

    End Function


    ''' <summary>
    ''' Stricter than GetBooleanValue. Only 0 and 1 are accepted as numbers, and only YES/NO,
    ''' TRUE/FALSE, 1/0 and Y/N as text, in any case through invariant upper-casing, so 2, 0.5 or
    ''' maybe return False. Each accepting branch falls through to the shared Return True at the
    ''' end; each rejecting branch returns early and leaves bool unchanged.
    ''' </summary>
    Public Shared Function TryParseBoolean(ByVal excelValue As Object, ByRef bool As Boolean) As Boolean

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.BooleanType
                bool = CBool(excelValue)
            Case DbExcelType.IntegerType
                Select Case CInt(excelValue)
                    Case 0
                        bool = False
                    Case 1
                        bool = True
                    Case Else
                        Return False
                End Select
            Case DbExcelType.DoubleType
                Select Case CDbl(excelValue)
                    Case 1
                        bool = True
                    Case 0
                        bool = False
                    Case Else
                        Return False
                End Select
            Case DbExcelType.StringType
                Select Case CStr(excelValue).ToUpperInvariant
                    Case "YES", "TRUE", "1", "Y"
                        bool = True
                    Case "NO", "FALSE", "0", "N"
                        bool = False
                    Case Else
                        Return False
                End Select
            Case Else
                Return False
        End Select

        Return True

    End Function

#End Region

#Region "VALUES CONVERSION"


    ''' <summary>
    ''' Turns text typed by the user into a value of the requested type. Empty or Nothing input
    ''' succeeds with excelValue Nothing, so a blank entry means null rather than an error. When a
    ''' parse fails, errorMessage is set to a prompt naming the expected kind of value.
    ''' </summary>
    Friend Shared Function TryRibbonValueToExcelValue(ByVal ribbonValue As String,
                                                      ByVal excelType As DbExcelType,
                                                      ByRef excelValue As Object,
                                                      ByRef errorMessage As String) As Boolean

        excelValue = Nothing
        errorMessage = Nothing

        If String.IsNullOrEmpty(ribbonValue) Then
            Return True
        End If

        Select Case excelType

            Case DbExcelType.StringType
                excelValue = ribbonValue
                Return True

            Case DbExcelType.DoubleType
                Dim dbl As Double
                If TryParseDouble(ribbonValue, dbl) Then
                    excelValue = dbl
                    Return True
                Else
                    errorMessage = "Enter a double value"
                    Return False
                End If

            Case DbExcelType.IntegerType
                Dim int As Long
                If TryParseInteger(ribbonValue, int) Then
                    excelValue = int
                    Return True
                Else
                    errorMessage = "Enter an integer value"
                    Return False
                End If

            Case DbExcelType.DateTimeType, DbExcelType.DateTimeOffsetType
                Dim dt As DateTime = Date.MinValue
                If TryParseDateTime(ribbonValue, dt) Then
                    excelValue = dt
                    Return True
                Else
                    errorMessage = "Enter a datetime value"
                    Return False
                End If

            Case DbExcelType.DateType
                Dim dt As DateTime = Date.MinValue
                If Not TryParseDateTime(ribbonValue, dt) Then
                    errorMessage = "Enter a date value"
                    Return False
                ElseIf dt.Date <> dt Then
                    Return False
                Else
                    excelValue = dt
                    Return True
                End If

            Case DbExcelType.TimeType
                Dim dt As DateTime = Date.MinValue
                If Not TryParseDateTime(ribbonValue, dt) Then
                    errorMessage = "Enter a time value"
                    Return False
                ElseIf dt.Date <> Date.MinValue AndAlso dt.Date <> OleMinDate Then
                    Return False
                Else
                    excelValue = dt
                    Return True
                End If

            Case DbExcelType.BooleanType
                Dim bool As Boolean = False
                If TryParseBoolean(ribbonValue, bool) Then
                    excelValue = bool
                    Return True
                Else
                    errorMessage = "Enter a boolean value (0/1, Y/N, Yes/No, True/False)"
                    Return False
                End If

            Case DbExcelType.GuidType
                Dim guidValue As New Guid
                If Guid.TryParse(ribbonValue, guidValue) Then
                    excelValue = guidValue
                    Return True
                Else
                    errorMessage = "Enter a GUID value"
                    Return False
                End If

            ' Infers the type from the text. A string that parses as a date or time recurses with
            ' the type GetValueExcelType gives for the parsed value: DateType, TimeType or
            ' DateTimeType. Otherwise a number recurses as DoubleType, and anything else stays
            ' text. The recursion ends after one step because GetValueExcelType never returns
            ' VariantType for a DateTime or a Double. Dates are tried first, so text that can be
            ' read both ways becomes a date.
            Case DbExcelType.VariantType
                Dim dt As New DateTime
                If TryParseDateTime(ribbonValue, dt) Then
                    Return TryRibbonValueToExcelValue(ribbonValue, GetValueExcelType(dt), excelValue, errorMessage)
                End If
                Dim dbl As Double
                If TryParseDouble(ribbonValue, dbl) Then
                    Return TryRibbonValueToExcelValue(ribbonValue, GetValueExcelType(dbl), excelValue, errorMessage)
                End If
                excelValue = ribbonValue
                Return True

            ' NullType accepts any input and yields Nothing. RefCursor, ImageType, Unknown,
            ' NotSupported and any other type are refused with a message.
            Case DbExcelType.NullType
                Return True
            Case DbExcelType.RefCursor
                errorMessage = "Datatype not supported"
                Return False
            Case DbExcelType.ImageType
                errorMessage = "Datatype not supported"
                Return False
            Case DbExcelType.Unknown
                errorMessage = "Datatype is unknown"
                Return False
            Case DbExcelType.NotSupported
                errorMessage = "Datatype not supported"
                Return False
            Case Else
                errorMessage = "Invalid value for datatype"
                Return False
        End Select

    End Function

    ''' <summary>
    ''' The throwing form of TryRibbonValueToExcelValue. It gives the same value on success and
    ''' Nothing for blank input, and on failure it throws an InvalidCastException carrying
    ''' errorMessage.
    ''' </summary>
    Public Shared Function RibbonValueToExcelValue(ByVal ribbonValue As String, ByVal excelType As DbExcelType) As Object

        If String.IsNullOrEmpty(ribbonValue) Then
            Return Nothing
        End If

        Dim errorMessage As String = Nothing
        Dim excelValue As Object = Nothing
        If TryRibbonValueToExcelValue(ribbonValue, excelType, excelValue, errorMessage) Then
            Return excelValue
        Else
            Throw New InvalidCastException(errorMessage)
        End If

    End Function

    ''' <summary>
    ''' Formats a value for display as the counterpart of RibbonValueToExcelValue. Nothing gives an
    ''' empty string, and numbers and booleans use their own ToString. Date and time values use the
    ''' current culture: date-only values as a short date, time-only values as a short time. GUIDs
    ''' use their default format.
    ''' </summary>
    Public Shared Function ExcelValueToRibbonValue(ByVal excelValue As Object) As String

        If excelValue Is Nothing Then
            Return String.Empty
        End If

        Dim excelType As DbExcelType = GetValueExcelType(excelValue)
        Select Case excelType

            Case DbExcelType.StringType
                Return CStr(excelValue)

            Case DbExcelType.IntegerType
                Return excelValue.ToString

            Case DbExcelType.DoubleType
                Return excelValue.ToString

            Case DbExcelType.DateTimeOffsetType
                Return CDate(excelValue).ToString(CultureInfo.CurrentCulture)

            Case DbExcelType.DateTimeType
                Return CDate(excelValue).ToString(CultureInfo.CurrentCulture)

            Case DbExcelType.DateType
                Return CDate(excelValue).ToShortDateString

            Case DbExcelType.TimeType
                Dim dt As DateTime
                ' A TimeType value is either a DateTime or a TimeSpan. TryParseDateTime moves a
                ' TimeSpan onto Date.MinValue, so both kinds can be shown with ToShortTimeString;
                ' a TimeSpan of 8.5 hours displays as the current culture's short form of 08:30.
                If TryParseDateTime(excelValue, dt) Then
                    Return dt.ToShortTimeString
                End If

            Case DbExcelType.BooleanType
                Return excelValue.ToString

            Case DbExcelType.GuidType
                Return CType(excelValue, Guid).ToString

            Case DbExcelType.NullType
                Return String.Empty

        End Select

        ' Reached for values GetValueExcelType reports as Unknown, such as a byte array.
        Throw New InvalidCastException(String.Format(InvariantCulture, "Data type {0} not supported", excelValue.GetType.ToString))

    End Function

    ''' <summary>
    ''' Converts the SQL literal first and applies the requested type afterwards, and only
    ''' BooleanType changes the result. For that type the converted value goes through
    ''' TryParseBoolean, and anything unreadable, NULL included, becomes False. So '1' gives True,
    ''' while '2' or NULL gives False. Every other type returns the converted value as it is.
    ''' </summary>
    Public Shared Function SqlValueToExcelValue(ByVal sqlValue As String, ByVal excelType As DbExcelType) As Object

        Dim ExcelValue As Object = SqlValueToExcelValue(sqlValue)

        Select Case excelType
            Case DbExcelType.BooleanType
                Dim Bool As Boolean
                If TryParseBoolean(ExcelValue, Bool) Then
                    Return Bool
                Else
                    Return False
                End If

            Case Else
                Return ExcelValue
        End Select

    End Function

    ''' <summary>
    ''' Parse the Transact-SQL value and if possible return a .NET value
    ''' </summary>
    ''' <param name="sqlValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SqlValueToExcelValue(ByVal sqlValue As String) As Object

        ' Reads a T-SQL literal after trimming it. NULL in any case gives Nothing. Unquoted text
        ' becomes a Double when TryParseDouble accepts it, so 12.5 gives 12.5; otherwise it stays
        ' as the trimmed text. N'...' gives the unescaped string and is never read as a date. A
        ' plain '...' is unescaped and then tried as a date-time, a date and a time before being
        ' returned as text.
        If String.IsNullOrEmpty(sqlValue) Then
            Return Nothing
        End If

        sqlValue = sqlValue.Trim
        If String.Equals(sqlValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        ElseIf Not sqlValue.StartsWith("'", StringComparison.Ordinal) AndAlso Not sqlValue.StartsWith("N'", StringComparison.Ordinal) Then
            Dim dbl As Double
            If TryParseDouble(sqlValue, dbl) Then
                Return dbl
            Else
                Return sqlValue
            End If
        ElseIf sqlValue.StartsWith("N'", StringComparison.Ordinal) Then
            ' Drops the N' prefix and the final character, then turns each doubled quote back into
            ' one, so N'it''s' gives it's.
            Return sqlValue.Substring(2, sqlValue.Length - 3).Replace("''", "'")
        Else
            sqlValue = sqlValue.Substring(1, sqlValue.Length - 2).Replace("''", "'")
            Dim dt As DateTime
            ' Only the listed patterns count, in the invariant culture. Quoted text is never
            ' turned into a number, so '12' stays the string 12.
            If DateTime.TryParseExact(sqlValue, {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            ElseIf DateTime.TryParseExact(sqlValue, {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            ElseIf DateTime.TryParseExact(sqlValue, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            Else
                Return sqlValue
            End If
        End If


    End Function

    ''' <summary>
    ''' Convert SQL string node (<value> </value>) to Excel Value (string or number etx..)
    ''' </summary>
    ''' <param name="cmdValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CmdValueToObject(ByVal cmdValue As String) As Object

        ' Reads one value from command text, with broader rules than SqlValueToExcelValue.
        ' Single-quoted SQL literals are handed to it, and double-quoted text is unquoted with
        ' doubled quotes collapsed. Bare text is tried as a number, first with a dot and then with
        ' a comma as decimal separator, and then as a date-time, a date and a time of day.
        If String.IsNullOrEmpty(cmdValue) Then
            Return Nothing
        End If

        cmdValue = cmdValue.Trim
        If String.Equals(cmdValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        ElseIf cmdValue.StartsWith("'", StringComparison.Ordinal) OrElse cmdValue.StartsWith("N'", StringComparison.Ordinal) Then
            Return SqlValueToExcelValue(cmdValue)
        ElseIf cmdValue.StartsWith("""", StringComparison.Ordinal) Then
            If cmdValue.EndsWith("""", StringComparison.Ordinal) Then
                ' Only a value closed by a double quote is unwrapped, so "say ""hi""" becomes say
                ' "hi"; an unterminated value keeps its quote.
                Return cmdValue.Substring(1, cmdValue.Length - 2).Replace("""""", """")
            Else
                Return cmdValue
            End If
        Else
            Dim dbl As Double
            ' NumberStyles.Float allows a sign, whitespace, a decimal point and an exponent but no
            ' group separator, so 1.5e3 gives 1500, and on the second try 1,5 gives 1.5. A new
            ' NumberFormatInfo is built so the parse does not depend on the current culture.
            ' Because numbers are tried first, text made only of digits comes back as a Double
            ' before any date pattern sees it.
            If Double.TryParse(cmdValue, NumberStyles.Float, New System.Globalization.NumberFormatInfo With {.NumberDecimalSeparator = "."}, dbl) Then
                Return dbl
            ElseIf Double.TryParse(cmdValue, NumberStyles.Float, New System.Globalization.NumberFormatInfo With {.NumberDecimalSeparator = ","}, dbl) Then
                Return dbl
            Else
                Dim dt As DateTime
                If DateTime.TryParseExact(cmdValue, {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    Return dt
                ElseIf DateTime.TryParseExact(cmdValue, {"yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    Return dt
                ElseIf DateTime.TryParseExact(cmdValue, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                    ' A time of day is returned as its TimeSpan, which GetValueExcelType classes
                    ' as TimeType. SqlValueToExcelValue returns a DateTime for a quoted time
                    ' instead.
                    Return dt.TimeOfDay
                Else
                    Return cmdValue
                End If
            End If
        End If

    End Function

#End Region

End Class
