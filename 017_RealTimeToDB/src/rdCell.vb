Imports System.Globalization
Imports System.Runtime.InteropServices

''' <summary>
''' A table cell bound to one DDE topic/item pair. It holds the raw received value, or takes it from
''' the column formula when the column is calculated.
''' </summary>
<DebuggerDisplay("topicID: {TopicID} topic: {Topic} item: {Item} value: {Value}")> _
Friend Class rdCell
    Implements IRDTopic

    Friend Property TopicID As Integer Implements IRDTopic.TopicID

    'hay una celda asignada: Row, Column
    Private _Row As Integer
    Private _Column As rdColumn
    Private _Value As Object

#Region " DB (profile) "

    'devuelve el valor a salvar en la DB (según el perfil y la marca de tiempo de la tabla)
    Friend Function DbValue(timeBase As Date) As Object
        ' The formula result is stored in _Value so that the conversion below and the null check
        ' work on the calculated value.
        If Column.IsCalculatedField Then
            _Value = Column.InternalFormula(Me)
        End If

        If _Value Is Nothing Then
            Return DBNull.Value
        End If

        Dim t As String = Value.GetType().ToString()

        ' The type is compared by its full name, so only exact String, DateTime and TimeSpan
        ' values take the conversion branches below.
        If "System.String" = t Then
            'cuando se recuperan datos de la base de datos, los valores nulo o
            'vacíos se recuperan como una cadena vacía y no como un DBNull
            'esto rompe la función de formulas del tipo: FORMULA(297)<>"" que evalúan usando la propiedad rdCell.Value
            'para evitar estos problemas, si el valor es una cadena vacía, devolvemos <null> (DBNull) como hacían en el pasado
            If String.IsNullOrEmpty(CType(_Value, String).Trim()) Then
                Return DBNull.Value
            End If
        End If

        Select Case _Column.DbType
            Case Data.DbType.Currency, Data.DbType.Double, Data.DbType.Decimal, Data.DbType.Single, Data.DbType.VarNumeric
                If "System.String" = t Then
                    Dim s As String = CType(_Value, String)

                    Dim formatProvider As IFormatProvider = Column.GetNumberFormat(s)

                    ' A trailing "%" is removed and the number is scaled, so "12.5 %" is stored as
                    ' 0.125.
                    Dim isPercent As Boolean = s.EndsWith("%", StringComparison.Ordinal)
                    If isPercent Then
                        s = s.Substring(0, s.Length - 1).TrimEnd()
                    End If

                    Dim num As Double
                    ' Text that cannot be parsed with the column's number format is stored as null
                    ' rather than raising an error.
                    If Double.TryParse(s, NumberStyles.Any, formatProvider, num) Then
                        If isPercent Then
                            num = num * 0.01
                        End If
                        Return num
                    Else
                        Return DBNull.Value
                    End If
                End If

            ' Integer columns also receive a Double here, for example "3 %" becomes 0.03.
            Case Data.DbType.Byte, Data.DbType.Int16, Data.DbType.Int32, Data.DbType.Int64, _
                Data.DbType.UInt16, Data.DbType.UInt32, Data.DbType.UInt64
                If "System.String" = t Then
                    Dim s As String = CType(_Value, String)

                    Dim formatProvider As IFormatProvider = Column.GetNumberFormat(s)

                    Dim isPercent As Boolean = s.EndsWith("%", StringComparison.Ordinal)
                    If isPercent Then
                        s = s.Substring(0, s.Length - 1).TrimEnd()
                    End If

                    Dim num As Double
                    If Double.TryParse(s, NumberStyles.Any, formatProvider, num) Then
                        If isPercent Then
                            num = num * 0.01
                        End If
                        Return num
                    Else
                        Return DBNull.Value
                    End If
                End If

            Case Data.DbType.Date, Data.DbType.DateTime, Data.DbType.DateTime2
                'si sólo tiene la hora (o no está completa?) entonces usar la fecha base.
                '(igual que para DbType.Time basado en TimeSpan)
                If "System.DateTime" = t Then
                    Dim DtValue As Date = CType(_Value, Date)
                    ' A date part equal to New Date(0) marks a time-only value. For example, 09:30
                    ' with a timeBase falling on day D gives D at 09:30.
                    If Date.Compare(DtValue.Date, New Date(0)) = 0 Then
                        'cogemos la fecha de test y las 'horas' del valor
                        Dim total As Date
                        total = timeBase.Date
                        total = total.Add(CType(_Value, Date).TimeOfDay)
                        Return total
                    Else
                        Return _Value
                    End If

                ElseIf "System.TimeSpan" = t Then
                    'cogemos la fecha de test y las 'horas' del valor
                    Dim total As Date
                    total = timeBase.Date
                    total = total.Add(CType(_Value, TimeSpan))
                    Return total

                ElseIf "System.String" = t Then
                    Dim dtValue As DateTime
                    ' Date text is parsed with the invariant culture, whatever the machine's
                    ' regional settings.
                    If DateTime.TryParse(CType(_Value, String), CultureInfo.InvariantCulture, Nothing, dtValue) Then
                        Return CType(dtValue, Date)
                    Else
                        Return DBNull.Value
                    End If

                End If

            Case Data.DbType.Time
                If "System.DateTime" = t Then
                    Dim DtValue As Date = CType(_Value, Date)

                    Return DtValue.TimeOfDay

                ElseIf "System.TimeSpan" = t Then
                    Return _Value

                ElseIf "System.String" = t Then
                    Dim tsValue As TimeSpan
                    If TimeSpan.TryParse(CType(_Value, String), CultureInfo.InvariantCulture, tsValue) Then
                        Return CType(tsValue, TimeSpan)
                    Else
                        Return DBNull.Value
                    End If
                Else
                    ' For a Time column, a value that is not a DateTime, TimeSpan or String is
                    ' stored as null.
                    Return DBNull.Value
                End If

        End Select

        ' Non-string numbers, and column types not listed above, are passed through unchanged.
        Return _Value
    End Function

#End Region

    Friend ReadOnly Property Row As Integer
        Get
            Return _Row
        End Get
    End Property

    Friend ReadOnly Property Column As rdColumn
        Get
            Return _Column
        End Get
    End Property

#Region " Hoja (sheet) "

#Region " Calculo "

    'si la columna es calculada, ésta tiene su propia instance de la formula interna usando
    'la cuál podemos determinar el valor actual de la celda
    'en otro caso, guardamos internamente el valor de la celda en el acceso directo _Value
    Friend Property Value As Object Implements IRDTopic.Value
        Get
            If Column.IsCalculatedField Then
                Return Column.InternalFormula(Me)
            Else
                Return _Value
            End If
        End Get

        Set(ByVal value As Object)
            ' ErrorWrapper values are dropped, so the cell keeps its previous value.
            If value IsNot Nothing AndAlso TypeOf (value) Is ErrorWrapper Then
                Return
            End If

            ' The table is flagged only on a real change. Object.Equals compares boxed numbers and
            ' strings by value.
            If Not Object.Equals(_Value, value) Then
                _Value = value

                Column.Table.SetCellChanged(Row, Column)
            End If
        End Set
    End Property

#End Region

    Private _Connected As Boolean

    Friend Property Connected As Boolean Implements IRDTopic.Connected
        Get
            Return _Connected
        End Get
        Set(ByVal value As Boolean)
            _Connected = value
        End Set
    End Property

    Friend Sub New(row As Integer, column As rdColumn, value As Object)
        Me._Row = row
        Me._Column = column
        _Value = value
    End Sub

#End Region

#Region " DDE "

    Private _Topic As String
    Private _Item As String

    Friend Property Topic As String Implements IRDTopic.Topic
        Get
            Return _Topic
        End Get
        Set(ByVal value As String)
            _Topic = value
        End Set
    End Property

    Friend Property Item As String Implements IRDTopic.Item
        Get
            Return _Item
        End Get
        Set(value As String)
            _Item = value
        End Set
    End Property

    ' External DDE Value in string format
    'devuelve la cadena del text que realmente interpretamos como el valor de DDE
    Private Shared Function ClearDdeValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If

        value = value.Trim()

        If String.IsNullOrEmpty(value) Then
            Return Nothing

        ElseIf value.Equals("N/A", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing

        Else
            'si el último carácter es '?' es una marca que indica que hay un problema
            '(en los precios o las notas si muestra una o más '?' (pueden ser dos o tres) excepto la última)
            If value.IndexOf("?"c) < value.Length - 1 Then
                value = value.Replace("?", "")
            End If
            Return value

        End If
    End Function

    Friend Sub SetDdeValue(ByVal value As String) Implements IRDTopic.SetDdeValue
        value = ClearDdeValue(value)
        ' Before the first real value arrives, empty or "0" updates are ignored. After that, every
        ' update is applied, including clearing to Nothing.
        If _Value IsNot Nothing OrElse (Not String.IsNullOrEmpty(value) AndAlso value <> "0") Then
            Me.Value = value
        End If
    End Sub

    Friend Sub SetInitialDdeValue(ByVal value As String) Implements IRDTopic.SetInitialDdeValue
        value = ClearDdeValue(value)
        ' Unlike SetDdeValue, an initial empty or "0" value is always ignored.
        If Not String.IsNullOrEmpty(value) AndAlso value <> "0" Then
            Me.Value = value
        End If
    End Sub

    Friend Sub SetInitialValue(ByVal value As Object) Implements IRDTopic.SetInitialValue
        ' A Nothing initial value leaves the constructor value in place.
        If value Is Nothing Then Return
        Me.Value = value
    End Sub

#End Region

End Class
