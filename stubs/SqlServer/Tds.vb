' TDS 7.4 encoding for the SQL Server stand-in: token writer, request reader, value codecs.
Imports System.IO
Imports System.Numerics
Imports System.Text

Public Enum ColKind
    Int
    Bit
    Dec
    Flt
    Guid
    DateTime
    DateTime2
    [Date]
    NVarChar
    VarBinary
End Enum

Public Class ColInfo
    Public Name As String
    Public Kind As ColKind
    Public Size As Integer          ' bytes for Int/Flt; characters (-1 = max) for NVarChar; bytes (-1 = max) for VarBinary
    Public Precision As Byte
    Public Scale As Byte
    Public Sub New(name As String, kind As ColKind, Optional size As Integer = 0, Optional precision As Integer = 0, Optional scale As Integer = 0)
        Me.Name = name : Me.Kind = kind : Me.Size = size : Me.Precision = CByte(precision) : Me.Scale = CByte(scale)
    End Sub
End Class

''' <summary>TYPE_INFO of a parameter or bulk-load column as the client sent it.</summary>
Public Class TypeInfo
    Public Type As Byte
    Public Len As Integer
    Public Precision As Byte
    Public Scale As Byte
End Class

Public Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public LastDonePos As Long = -1

    Public Sub B(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Buf.Write(BitConverter.GetBytes(v), 0, 4)
    End Sub
    Public Sub I64(v As Long)
        Buf.Write(BitConverter.GetBytes(v), 0, 8)
    End Sub
    Public Sub Bytes(v As Byte())
        Buf.Write(v, 0, v.Length)
    End Sub
    Public Sub BVarChar(s As String)
        B(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        If token <> &HFE Then LastDonePos = Buf.Position
        B(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    ''' <summary>Clears the MORE bit of the last DONE/DONEINPROC written.</summary>
    Public Sub EndBatch()
        If LastDonePos < 0 Then Done(&HFD, 0, 0, 0) : Return
        Dim a = Buf.GetBuffer()
        a(CInt(LastDonePos) + 1) = CByte(a(CInt(LastDonePos) + 1) And &HFE)
    End Sub

    Public Sub EnvBytes(type As Integer, newV As Byte(), oldV As Byte())
        B(&HE3) : U16(3 + newV.Length + oldV.Length) : B(type)
        B(newV.Length) : Bytes(newV) : B(oldV.Length) : Bytes(oldV)
    End Sub
    Public Sub EnvStr(type As Integer, newV As String, oldV As String)
        B(&HE3) : U16(3 + 2 * (newV.Length + oldV.Length)) : B(type)
        BVarChar(newV) : BVarChar(oldV)
    End Sub

    Public Sub [Error](number As Integer, cls As Integer, msg As String)
        Dim m = Encoding.Unicode.GetBytes(msg), srv = Encoding.Unicode.GetBytes("STANDIN")
        B(&HAA) : U16(4 + 1 + 1 + 2 + m.Length + 1 + srv.Length + 1 + 4)
        I32(number) : B(1) : B(cls) : U16(msg.Length) : Bytes(m) : B(7) : Bytes(srv) : B(0) : I32(1)
    End Sub

    Public Sub ColMetadata(cols As IList(Of ColInfo))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0) : U16(&H9)
            Select Case c.Kind
                Case ColKind.Int : B(&H26) : B(c.Size)
                Case ColKind.Bit : B(&H68) : B(1)
                ' Decimal columns always go out with length 17 whatever their precision, while SQL
                ' Server sizes them by precision at 5, 9, 13 or 17 bytes.
                Case ColKind.Dec : B(&H6A) : B(17) : B(c.Precision) : B(c.Scale)
                Case ColKind.Flt : B(&H6D) : B(c.Size)
                Case ColKind.Guid : B(&H24) : B(16)
                Case ColKind.DateTime : B(&H6F) : B(8)
                ' datetime2 is always described with scale 7, where SQL Server sends the column's
                ' declared scale.
                Case ColKind.DateTime2 : B(&H2A) : B(7)
                Case ColKind.Date : B(&H28)
                Case ColKind.NVarChar : B(&HE7) : U16(If(c.Size < 0 OrElse c.Size > 4000, &HFFFF, c.Size * 2)) : Bytes(Collation)
                Case ColKind.VarBinary : B(&HA5) : U16(If(c.Size < 0 OrElse c.Size > 8000, &HFFFF, c.Size))
            End Select
            BVarChar(If(c.Name, ""))
        Next
    End Sub

    Public Sub Row(cols As IList(Of ColInfo), vals As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Value(cols(i), vals(i))
        Next
    End Sub

    Private Sub Plp(data As Byte())
        If data Is Nothing Then I64(-1) : Return
        I64(data.Length)
        If data.Length > 0 Then I32(data.Length) : Bytes(data)
        I32(0)
    End Sub

    Public Sub Value(c As ColInfo, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case ColKind.Int
                If isNull Then B(0) : Return
                B(c.Size)
                Dim l = Convert.ToInt64(v)
                For k = 0 To c.Size - 1 : B(CInt((l >> (8 * k)) And &HFF)) : Next
            Case ColKind.Bit
                If isNull Then B(0) Else B(1) : B(If(Convert.ToBoolean(v), 1, 0))
            Case ColKind.Dec
                If isNull Then B(0) : Return
                Dim d = Math.Round(Convert.ToDecimal(v), c.Scale)
                Dim bits = Decimal.GetBits(d), sc = (bits(3) >> 16) And &HFF
                Dim mag = (New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64) + (New BigInteger(CUInt(bits(1) And &HFFFFFFFFL)) << 32) + New BigInteger(CUInt(bits(0) And &HFFFFFFFFL))
                mag *= BigInteger.Pow(10, c.Scale - sc)
                Dim mb = mag.ToByteArray()
                B(17) : B(If(bits(3) < 0, 0, 1))
                For k = 0 To 15 : B(If(k < mb.Length, mb(k), 0)) : Next
            Case ColKind.Flt
                If isNull Then B(0) : Return
                B(c.Size)
                If c.Size = 4 Then Bytes(BitConverter.GetBytes(Convert.ToSingle(v))) Else Bytes(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case ColKind.Guid
                If isNull Then B(0) Else B(16) : Bytes(CType(v, Guid).ToByteArray())
            Case ColKind.DateTime
                If isNull Then B(0) : Return
                Dim dt = ToDate(v)
                Dim days = CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                B(8) : I32(days) : I32(CInt(ticks))
            Case ColKind.DateTime2
                If isNull Then B(0) : Return
                Dim dt = ToDate(v)
                B(8)
                Dim t = dt.TimeOfDay.Ticks
                For k = 0 To 4 : B(CInt((t >> (8 * k)) And &HFF)) : Next
                Days3(dt)
            Case ColKind.Date
                If isNull Then B(0) Else B(3) : Days3(ToDate(v))
            Case ColKind.NVarChar
                Dim data = If(isNull, Nothing, Encoding.Unicode.GetBytes(If(TypeOf v Is String, CStr(v), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))
                If c.Size < 0 OrElse c.Size > 4000 Then Plp(data) : Return
                If data Is Nothing Then U16(&HFFFF) Else U16(data.Length) : Bytes(data)
            Case ColKind.VarBinary
                Dim data = If(isNull, Nothing, CType(v, Byte()))
                If c.Size < 0 OrElse c.Size > 8000 Then Plp(data) : Return
                If data Is Nothing Then U16(&HFFFF) Else U16(data.Length) : Bytes(data)
        End Select
    End Sub

    Private Sub Days3(dt As DateTime)
        Dim d = CInt((dt.Date - DateTime.MinValue).TotalDays)
        B(d) : B(d >> 8) : B(d >> 16)
    End Sub

    Private Shared Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTimeOffset Then Return CType(v, DateTimeOffset).LocalDateTime
        If TypeOf v Is DateOnly Then Return CType(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        Return CDate(v)
    End Function
End Class

Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte(), Optional pos As Integer = 0)
        Me.Data = data : Me.Pos = pos
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function U8() As Integer
        Pos += 1 : Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8 : Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(Data, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Function Ucs(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(Data, Pos - chars * 2, chars * 2)
    End Function

    Public Sub SkipAllHeaders()
        Dim n = I32()
        Pos += n - 4
    End Sub

    Public Function ReadTypeInfo(inBulk As Boolean) As TypeInfo
        Dim ti As New TypeInfo With {.Type = CByte(U8())}
        Select Case ti.Type
            Case &H30 : ti.Len = 1
            Case &H34 : ti.Len = 2
            Case &H38, &H3B, &H7A, &H3A : ti.Len = 4
            Case &H7F, &H3E, &H3C, &H3D : ti.Len = 8
            Case &H32 : ti.Len = 1
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : ti.Len = U8()
            Case &H6A, &H6C : ti.Len = U8() : ti.Precision = CByte(U8()) : ti.Scale = CByte(U8())
            Case &H28
            Case &H29, &H2A, &H2B : ti.Scale = CByte(U8())
            ' The collation sent with character types is skipped, and ReadValue then decodes
            ' non-Unicode text as Latin-1, whereas SQL Server uses the code page of that
            ' collation.
            Case &HA7, &HAF, &HE7, &HEF : ti.Len = U16() : Pos += 5
            Case &HA5, &HAD : ti.Len = U16()
            Case &H23, &H63, &H22
                ti.Len = I32()
                If ti.Type <> &H22 Then Pos += 5
                If inBulk Then
                    Dim parts = U8()
                    For k = 1 To parts : Ucs(U16()) : Next
                End If
            ' Types not listed, such as xml or sql_variant, are rejected here, though SQL Server
            ' accepts them.
            Case Else : Throw New NotSupportedException("TDS type 0x" & ti.Type.ToString("X2"))
        End Select
        Return ti
    End Function

    Private Function PlpBytes() As Byte()
        Dim total = I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Data, Pos, n) : Pos += n
        Loop
        Return ms.ToArray()
    End Function

    Public Function ReadValue(ti As TypeInfo, inBulk As Boolean) As Object
        Dim len As Integer
        Select Case ti.Type
            Case &H30, &H34, &H38, &H7F, &H3B, &H3E, &H7A, &H3C, &H3D, &H3A, &H32 : len = ti.Len
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim raw As Byte()
                If ti.Len = &HFFFF Then
                    raw = PlpBytes()
                Else
                    len = U16()
                    raw = If(len = &HFFFF, Nothing, Bytes(len))
                End If
                If raw Is Nothing Then Return DBNull.Value
                If ti.Type = &HA5 OrElse ti.Type = &HAD Then Return raw
                Return If(ti.Type = &HE7 OrElse ti.Type = &HEF, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case &H23, &H63, &H22
                If inBulk Then
                    Dim p = U8()
                    If p = 0 Then Return DBNull.Value
                    Pos += p + 8
                End If
                len = I32()
                If len = -1 Then Return DBNull.Value
                Dim raw = Bytes(len)
                If ti.Type = &H22 Then Return raw
                Return If(ti.Type = &H63, Encoding.Unicode.GetString(raw), Encoding.Latin1.GetString(raw))
            Case Else
                len = U8()
        End Select
        If len = 0 AndAlso ti.Type <> &H28 Then Return DBNull.Value
        If ti.Type = &H28 AndAlso len = 0 Then Return DBNull.Value
        Select Case ti.Type
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case len
                    Case 1 : Return CShort(U8())
                    Case 2 : Pos += 2 : Return BitConverter.ToInt16(Data, Pos - 2)
                    Case 4 : Return I32()
                    Case Else : Return I64()
                End Select
            Case &H32, &H68 : Return U8() <> 0
            Case &H3B, &H3E, &H6D
                If len = 4 Then Pos += 4 : Return CDbl(BitConverter.ToSingle(Data, Pos - 4))
                Pos += 8 : Return BitConverter.ToDouble(Data, Pos - 8)
            Case &H3C, &H7A, &H6E
                If len = 4 Then Return I32() / 10000D
                Dim hi = CLng(I32()), lo = CLng(CUInt(I32()))
                Return ((hi << 32) Or lo) / 10000D
            Case &H6A, &H6C
                Dim neg = U8() = 0
                Dim mb = Bytes(len - 1)
                Dim ints(2) As Integer
                For k = 0 To Math.Min(11, mb.Length - 1) : ints(k \ 4) = ints(k \ 4) Or (CInt(mb(k)) << (8 * (k Mod 4))) : Next
                Return New Decimal(ints(0), ints(1), ints(2), neg, ti.Scale)
            Case &H24 : Return New Guid(Bytes(16))
            Case &H3D, &H3A, &H6F
                If len = 4 Then
                    Dim dd = U16(), mins = U16()
                    Return New DateTime(1900, 1, 1).AddDays(dd).AddMinutes(mins)
                End If
                Dim days = I32(), ticks = CLng(CUInt(I32()))
                Return New DateTime(1900, 1, 1).AddDays(days).AddTicks(ticks * 100000L \ 3)
            Case &H28 : Return DateTime.MinValue.AddDays(Days3())
            Case &H29 : Return New DateTime(TimeTicks(len, ti.Scale))
            Case &H2A
                Dim t = TimeTicks(len - 3, ti.Scale)
                Return DateTime.MinValue.AddDays(Days3()).AddTicks(t)
            Case &H2B
                Dim t = TimeTicks(len - 5, ti.Scale)
                Dim dt = DateTime.MinValue.AddDays(Days3()).AddTicks(t)
                Dim off = U16()
                Return New DateTimeOffset(dt, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(CShort(off))).DateTime
        End Select
        Throw New NotSupportedException("TDS type 0x" & ti.Type.ToString("X2"))
    End Function

    Private Function Days3() As Integer
        Return U8() Or (U8() << 8) Or (U8() << 16)
    End Function
    Private Function TimeTicks(n As Integer, scale As Integer) As Long
        Dim t As Long = 0
        For k = 0 To n - 1 : t = t Or (CLng(U8()) << (8 * k)) : Next
        For k = scale To 6 : t *= 10 : Next
        Return t
    End Function
End Class
