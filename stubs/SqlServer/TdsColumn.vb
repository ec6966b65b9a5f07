' Stand-in for Microsoft SQL Server (TDS) used for development and tests; it is not the real server.
' TDS data types: how a result column is described and its values written (COLMETADATA / ROW),
' and how RPC parameter values are read.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public Enum ColumnKind
    None
    Int4
    Int8
    Bit
    Float
    Money
    DecimalN
    DateTime
    Text
End Enum

Public Class TdsColumn
    ' Latin1_General CI_AS: LCID 0x0409, case-insensitive flags, sort id 0x34.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Public Name As String
    Public Kind As ColumnKind
    Public IsMax As Boolean ' text longer than 4000 characters goes as NVARCHAR(MAX)
    Public Precision As Byte = 18
    Public Scale As Byte = 0

    ''' <summary>Picks the type from SQLite's declared type, or else from the values of the column.</summary>
    Public Sub New(columnName As String, declared As String, rows As List(Of Object()), index As Integer)
        ' An unaliased expression column keeps the expression text, cut to 128 characters, as its
        ' name here, whereas SQL Server sends such a column with an empty name.
        Name = If(columnName.Length > 128, columnName.Substring(0, 128), columnName) ' SQLite names expressions by their text
        Dim typeName As String = If(declared, "").ToLowerInvariant().Trim()
        Dim size As String() = {}
        Dim open As Integer = typeName.IndexOf("("c)
        If open >= 0 Then
            size = typeName.Substring(open + 1).TrimEnd(")"c, " "c).Split(","c)
            typeName = typeName.Substring(0, open).Trim()
        End If
        ' Types come from SQLite's declared type, so smallint and tinyint go out as 4-byte int,
        ' and date and smalldatetime go out as datetime, unlike SQL Server, which describes each
        ' column with its own type.
        Select Case typeName
            Case "int", "integer", "smallint", "tinyint" : Kind = ColumnKind.Int4
            Case "bigint" : Kind = ColumnKind.Int8
            Case "bit" : Kind = ColumnKind.Bit
            Case "float", "real", "double" : Kind = ColumnKind.Float
            Case "money", "smallmoney" : Kind = ColumnKind.Money
            Case "datetime", "date", "smalldatetime" : Kind = ColumnKind.DateTime
            Case "decimal", "numeric"
                Kind = ColumnKind.DecimalN
                If size.Length > 0 Then Precision = CByte(Math.Max(1, Math.Min(38, CInt(size(0)))))
                If size.Length > 1 Then Scale = CByte(Math.Min(Precision, CInt(size(1))))
            Case ""
                ' The first non-NULL value decides; integers widen to bigint or float when later values need it.
                For Each row As Object() In rows
                    If row(index) Is DBNull.Value Then Continue For
                    Dim k As ColumnKind = KindOfValue(row(index))
                    If Kind = ColumnKind.None OrElse (Kind = ColumnKind.Int4 AndAlso (k = ColumnKind.Int8 OrElse k = ColumnKind.Float)) _
                        OrElse (Kind = ColumnKind.Int8 AndAlso k = ColumnKind.Float) Then Kind = k
                Next
                If Kind = ColumnKind.None Then Kind = ColumnKind.Text
            Case Else : Kind = ColumnKind.Text
        End Select
        If Kind = ColumnKind.Text Then
            IsMax = rows.Exists(Function(row) row(index) IsNot DBNull.Value AndAlso TextOf(row(index)).Length > 4000)
        End If
    End Sub

    Private Shared Function KindOfValue(value As Object) As ColumnKind
        If TypeOf value Is Long OrElse TypeOf value Is Integer Then
            Return If(CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue, ColumnKind.Int4, ColumnKind.Int8)
        End If
        If TypeOf value Is Double Then Return ColumnKind.Float
        Return ColumnKind.Text
    End Function

    Private Shared Function TextOf(value As Object) As String
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Inv)
        ' Blob values go out as UTF-8 decoded text in an nvarchar column, where SQL Server would
        ' send varbinary.
        If TypeOf value Is Byte() Then Return Encoding.UTF8.GetString(CType(value, Byte()))
        Return Convert.ToString(value, Inv)
    End Function

    ''' <summary>One column of COLMETADATA: user type, flags (nullable), TYPE_INFO, name.</summary>
    Public Sub WriteMetadata(w As BinaryWriter)
        w.Write(0)
        w.Write(CUShort(1))
        Select Case Kind
            Case ColumnKind.Int4 : w.Write(New Byte() {&H26, 4})
            Case ColumnKind.Int8 : w.Write(New Byte() {&H26, 8})
            Case ColumnKind.Bit : w.Write(New Byte() {&H68, 1})
            Case ColumnKind.Float : w.Write(New Byte() {&H6D, 8})
            Case ColumnKind.Money : w.Write(New Byte() {&H6E, 8})
            Case ColumnKind.DateTime : w.Write(New Byte() {&H6F, 8})
            Case ColumnKind.DecimalN : w.Write(New Byte() {&H6A, 17, Precision, Scale})
            Case Else
                w.Write(CByte(&HE7))
                ' Every short text column is described as nvarchar(4000) whatever its declared
                ' length, while SQL Server sends the column's own maximum length.
                w.Write(CUShort(If(IsMax, &HFFFF, 8000)))
                w.Write(Collation)
        End Select
        w.Write(CByte(Name.Length))
        w.Write(Encoding.Unicode.GetBytes(Name))
    End Sub

    ''' <summary>One value of a ROW, NULL written as the type's NULL.</summary>
    Public Sub WriteValue(w As BinaryWriter, value As Object)
        If value Is Nothing OrElse value Is DBNull.Value Then
            If Kind <> ColumnKind.Text Then
                w.Write(CByte(0))
            ElseIf IsMax Then
                w.Write(-1L)
            Else
                w.Write(CUShort(&HFFFF))
            End If
            Return
        End If
        Select Case Kind
            Case ColumnKind.Int4
                w.Write(CByte(4))
                w.Write(Convert.ToInt32(value, Inv))
            Case ColumnKind.Int8
                w.Write(CByte(8))
                w.Write(Convert.ToInt64(value, Inv))
            Case ColumnKind.Bit
                w.Write(CByte(1))
                w.Write(CByte(If(Convert.ToBoolean(value, Inv), 1, 0)))
            Case ColumnKind.Float
                w.Write(CByte(8))
                w.Write(Convert.ToDouble(value, Inv))
            Case ColumnKind.Money ' value * 10000 as a 64-bit integer, high half first
                Dim units As Long = CLng(Decimal.Round(Convert.ToDecimal(value, Inv) * 10000D))
                w.Write(CByte(8))
                w.Write(CInt(units >> 32))
                w.Write(CUInt(units And &HFFFFFFFFL))
            Case ColumnKind.DecimalN ' sign byte, then the unscaled integer in 16 bytes
                Dim d As Decimal = Decimal.Round(Convert.ToDecimal(value, Inv), Scale)
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ Scale)))
                w.Write(CByte(17))
                w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0))
                w.Write(bits(1))
                w.Write(bits(2))
                w.Write(0)
            Case ColumnKind.DateTime ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim dt As Date = If(TypeOf value Is Date, CDate(value), Date.Parse(TextOf(value), Inv))
                Dim days As Integer = (dt.Date - BaseDate).Days
                Dim ticks As Long = CLng(Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
                If ticks >= 300L * 86400 Then
                    days += 1
                    ticks = 0
                End If
                w.Write(CByte(8))
                w.Write(days)
                w.Write(CInt(ticks))
            Case Else
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(TextOf(value))
                If IsMax Then ' PLP: total length, one chunk, terminator
                    w.Write(CLng(bytes.Length))
                    If bytes.Length > 0 Then
                        w.Write(bytes.Length)
                        w.Write(bytes)
                    End If
                    w.Write(0)
                Else
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter value (TYPE_INFO then data) at pos and moves pos past it. The value
    ''' comes back ready for SQLite: dates as 'yyyy-MM-dd HH:mm:ss' text, bits as 0/1, decimals as Double.
    ''' </summary>
    Public Shared Function ReadParameter(data As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = data(pos)
        pos += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F ' INTN, BITN, FLTN, MONEYN, DATETIMEN
                Dim n As Integer = data(pos + 1)
                Dim at As Integer = pos + 2
                pos = at + n
                If n = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        If n = 1 Then Return CLng(data(at))
                        If n = 2 Then Return CLng(BitConverter.ToInt16(data, at))
                        If n = 4 Then Return CLng(BitConverter.ToInt32(data, at))
                        Return BitConverter.ToInt64(data, at)
                    Case &H68
                        Return If(data(at) <> 0, 1L, 0L)
                    Case &H6D
                        Return If(n = 4, CDbl(BitConverter.ToSingle(data, at)), BitConverter.ToDouble(data, at))
                    Case &H6E
                        If n = 4 Then Return BitConverter.ToInt32(data, at) / 10000.0
                        Return CDbl((CLng(BitConverter.ToInt32(data, at)) << 32 Or BitConverter.ToUInt32(data, at + 4)) / 10000D)
                    Case Else
                        Dim dt As Date
                        If n = 4 Then
                            dt = BaseDate.AddDays(BitConverter.ToUInt16(data, at)).AddMinutes(BitConverter.ToUInt16(data, at + 2))
                        Else
                            dt = BaseDate.AddDays(BitConverter.ToInt32(data, at)).AddMilliseconds(Math.Round(BitConverter.ToInt32(data, at + 4) / 0.3))
                        End If
                        ' Datetime parameters reach SQLite as text to the whole second, dropping
                        ' the fraction of a second that SQL Server keeps.
                        Return dt.ToString("yyyy-MM-dd HH:mm:ss", Inv)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN: max length, precision, scale; then length, sign, integer
                Dim scale As Byte = data(pos + 2)
                Dim n As Integer = data(pos + 3)
                Dim at As Integer = pos + 4
                pos = at + n
                If n = 0 Then Return DBNull.Value
                Dim part As Func(Of Integer, Integer) = Function(k) If(1 + 4 * k < n, BitConverter.ToInt32(data, at + 1 + 4 * k), 0)
                ' Decimal and numeric parameters become Double, so digits beyond Double's
                ' precision are lost, unlike SQL Server, which keeps them exact.
                Return CDbl(New Decimal(part(0), part(1), part(2), data(at) = 0, scale))
            Case &HE7 ' NVARCHAR: max length, collation; (MAX) values come as PLP chunks
                Dim max As Integer = BitConverter.ToUInt16(data, pos)
                pos += 7
                If max = &HFFFF Then
                    Dim total As Long = BitConverter.ToInt64(data, pos)
                    pos += 8
                    If total = -1 Then Return DBNull.Value
                    Dim text As New MemoryStream()
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(data, pos)
                        pos += 4
                        If chunk = 0 Then Exit Do
                        text.Write(data, pos, chunk)
                        pos += chunk
                    Loop
                    Return Encoding.Unicode.GetString(text.ToArray())
                End If
                Dim length As Integer = BitConverter.ToUInt16(data, pos)
                pos += 2
                If length = &HFFFF Then Return DBNull.Value
                pos += length
                Return Encoding.Unicode.GetString(data, pos - length, length)
            Case &H63 ' NTEXT: max length, collation, length, text
                Dim length As Integer = BitConverter.ToInt32(data, pos + 9)
                pos += 13
                If length = -1 Then Return DBNull.Value
                pos += length
                Return Encoding.Unicode.GetString(data, pos - length, length)
            Case Else
                ' Other parameter types, such as varchar, varbinary or uniqueidentifier, are
                ' refused here, though SQL Server accepts them.
                Throw New NotSupportedException(String.Format("Parameter type 0x{0:X2} is not supported.", type))
        End Select
    End Function
End Class
