' Part of the SQL Server stand-in: TDS 7.4 types, how their values are read and written,
' and the writer that builds a response (tokens) and sends it in packets.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

''' <summary>A TDS TYPE_INFO: the type tag plus its length, precision, scale and collation.</summary>
Public Class TdsType
    Public Tag As Byte, Len As Integer, Prec As Byte, Scale As Byte
    Public Sub New(tag As Byte, Optional len As Integer = 0, Optional prec As Byte = 0, Optional scale As Byte = 0)
        Me.Tag = tag : Me.Len = len : Me.Prec = prec : Me.Scale = scale
    End Sub
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}  ' Latin1_General, CP1252
    Public Shared ReadOnly Ansi As Encoding = GetAnsi()
    Private Shared Function GetAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    ' Types with a fixed length and nothing after the tag (tinyint, bit, smallint, int, bigint, ...).
    Private Shared Function FixedLen(tag As Byte) As Integer
        Select Case tag
            Case &H1F : Return 0
            Case &H30, &H32 : Return 1
            Case &H34 : Return 2
            Case &H38, &H3B, &H3A, &H7A : Return 4
            Case &H7F, &H3E, &H3D, &H3C : Return 8
            Case Else : Return -1
        End Select
    End Function
    Private ReadOnly Property IsUShortLen As Boolean
        Get
            Return Tag = &HA5 OrElse Tag = &HAD OrElse Tag = &HA7 OrElse Tag = &HAF OrElse Tag = &HE7 OrElse Tag = &HEF
        End Get
    End Property
    Private ReadOnly Property IsChar As Boolean
        Get
            Return Tag = &HA7 OrElse Tag = &HAF OrElse Tag = &HE7 OrElse Tag = &HEF OrElse Tag = &H23 OrElse Tag = &H63
        End Get
    End Property
    Private ReadOnly Property IsUnicode As Boolean
        Get
            Return Tag = &HE7 OrElse Tag = &HEF OrElse Tag = &H63 OrElse Tag = &HF1
        End Get
    End Property

    ''' <summary>Reads a TYPE_INFO (as in an RPC parameter or a TVP column).</summary>
    Public Shared Function Read(r As BinaryReader) As TdsType
        Dim t As New TdsType(r.ReadByte())
        Dim f = FixedLen(t.Tag)
        If f >= 0 Then t.Len = f : Return t
        Select Case t.Tag
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : t.Len = r.ReadByte()
            Case &H6A, &H6C : t.Len = r.ReadByte() : t.Prec = r.ReadByte() : t.Scale = r.ReadByte()
            Case &H28
            Case &H29, &H2A, &H2B : t.Scale = r.ReadByte()
            Case &HA5, &HAD : t.Len = r.ReadUInt16()
            Case &HA7, &HAF, &HE7, &HEF : t.Len = r.ReadUInt16() : r.ReadBytes(5)
            Case &H23, &H63 : t.Len = r.ReadInt32() : r.ReadBytes(5)
            Case &H22 : t.Len = r.ReadInt32()
            Case &HF1 : If r.ReadByte() <> 0 Then BVarChar(r) : BVarChar(r) : Chars(r, r.ReadUInt16())
            Case &HF3 : BVarChar(r) : BVarChar(r) : BVarChar(r)
            Case Else : Throw New NotSupportedException($"TDS type 0x{t.Tag:X2} is not supported")
        End Select
        Return t
    End Function

    Public Shared Function Chars(r As BinaryReader, n As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(n * 2))
    End Function
    Public Shared Function BVarChar(r As BinaryReader) As String
        Return Chars(r, r.ReadByte())
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ''' <summary>Reads a value of this type; DBNull for NULL. A TVP gives its rows as a JSON array.</summary>
    Public Function ReadValue(r As BinaryReader) As Object
        Dim b As Byte()
        If Tag = &HF3 Then Return ReadTvp(r)
        If FixedLen(Tag) >= 0 Then
            b = r.ReadBytes(Len)
        ElseIf Tag = &HF1 OrElse (IsUShortLen AndAlso Len = &HFFFF) Then
            b = ReadPlp(r)
        ElseIf IsUShortLen Then
            Dim n = r.ReadUInt16()
            b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
        ElseIf Tag = &H22 OrElse Tag = &H23 OrElse Tag = &H63 Then
            Dim n = r.ReadInt32()
            b = If(n = -1, Nothing, r.ReadBytes(n))
        Else
            Dim n = r.ReadByte()
            b = If(n = 0, Nothing, r.ReadBytes(n))
        End If
        If b Is Nothing OrElse Tag = &H1F Then Return DBNull.Value
        If IsChar OrElse Tag = &HF1 Then Return If(IsUnicode, Encoding.Unicode, Ansi).GetString(b)
        Select Case Tag
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case b.Length
                    Case 1 : Return CShort(b(0))
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68, &H32 : Return b(0) <> 0
            Case &H6D, &H3B, &H3E : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E, &H3C, &H7A
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H6F, &H3D, &H3A
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4)) * 100000 \ 3)
            Case &H24 : Return New Guid(b)
            Case &H6A, &H6C
                Dim m(11) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, Scale)
            Case &H28 : Return DateTime.MinValue.AddDays(Int3(b, 0))
            Case &H29 : Return New TimeSpan(TimeTicks(b, 0, b.Length))
            Case &H2A : Return DateTime.MinValue.AddDays(Int3(b, b.Length - 3)).AddTicks(TimeTicks(b, 0, b.Length - 3))
            Case &H2B
                Dim off = TimeSpan.FromMinutes(BitConverter.ToInt16(b, b.Length - 2))
                Dim utc = DateTime.MinValue.AddDays(Int3(b, b.Length - 5)).AddTicks(TimeTicks(b, 0, b.Length - 5))
                Return New DateTimeOffset(utc + off, off)
            Case Else : Return b   ' binary types
        End Select
    End Function

    Private Shared Function Int3(b As Byte(), i As Integer) As Integer
        Return b(i) Or (CInt(b(i + 1)) << 8) Or (CInt(b(i + 2)) << 16)
    End Function
    Private Function TimeTicks(b As Byte(), i As Integer, n As Integer) As Long
        Dim v As Long = 0
        For k = n - 1 To 0 Step -1 : v = (v << 8) Or b(i + k) : Next
        Return v * CLng(Math.Pow(10, 7 - Scale))
    End Function

    ' A table-valued parameter: column metadata, optional ordering tokens, then rows.
    ' The rows become a JSON array of objects keyed by column name (c0, c1, ... when unnamed).
    Private Shared Function ReadTvp(r As BinaryReader) As Object
        Dim n = r.ReadUInt16()
        If n = &HFFFF Then r.ReadByte() : r.ReadByte() : Return DBNull.Value
        Dim cols As New List(Of (Name As String, T As TdsType, Dflt As Boolean))
        For i = 0 To n - 1
            r.ReadUInt32()
            Dim flags = r.ReadUInt16()
            Dim t = Read(r)
            Dim name = BVarChar(r)
            cols.Add((If(name = "", "c" & i, name), t, (flags And &H200) <> 0))
        Next
        Do
            Dim tok = r.ReadByte()
            If tok = 0 Then Exit Do
            Dim k = r.ReadUInt16()
            r.ReadBytes(k * If(tok = &H10, 2, 3))
        Loop
        Dim rows As New List(Of Dictionary(Of String, Object))
        Do While r.ReadByte() = 1
            Dim row As New Dictionary(Of String, Object)
            For Each c In cols
                If c.Dflt Then Continue For
                Dim v = c.T.ReadValue(r)
                row(c.Name) = If(TypeOf v Is DBNull, Nothing, v)
            Next
            rows.Add(row)
        Loop
        Return JsonSerializer.Serialize(rows)
    End Function

    ' ---- writing (result columns and output parameters) ----

    ''' <summary>The type a result column or output value is sent as, for a declared type.</summary>
    Public Function ForOutput() As TdsType
        Select Case Tag
            Case &H26, &H30, &H34, &H38, &H7F : Return New TdsType(&H26, If(Len = 0, 4, Len))
            Case &H68, &H32 : Return New TdsType(&H68, 1)
            Case &H6A, &H6C : Return New TdsType(&H6A, 17, Prec, Scale)
            ' Money and smallmoney are sent back as decimal(19,4) here, while SQL Server returns
            ' them as money. Real is widened to an 8-byte float, and smalldatetime to an 8-byte
            ' datetime, where SQL Server keeps the declared type.
            Case &H6E, &H3C, &H7A : Return New TdsType(&H6A, 17, 19, 4)
            Case &H6D, &H3B, &H3E : Return New TdsType(&H6D, 8)
            Case &H6F, &H3D, &H3A : Return New TdsType(&H6F, 8)
            Case &H28 : Return New TdsType(&H28)
            ' Datetimeoffset goes out as datetime2, so its offset is dropped. Time, datetime2 and
            ' datetimeoffset are all given scale 7 whatever scale was declared, whereas SQL Server
            ' keeps the declared type and scale.
            Case &H29, &H2A, &H2B : Return New TdsType(If(Tag = &H29, CByte(&H29), CByte(&H2A)), 0, 0, 7)
            Case &H24 : Return New TdsType(&H24, 16)
            ' Binary and image values go back as varbinary(max), and every other type, including
            ' varchar and char, goes back as nvarchar(max). SQL Server returns the declared type
            ' and length.
            Case &HA5, &HAD, &H22 : Return New TdsType(&HA5, &HFFFF)
            Case Else : Return New TdsType(&HE7, &HFFFF)
        End Select
    End Function

    Public Sub WriteInfo(w As BinaryWriter)
        w.Write(Tag)
        Select Case Tag
            Case &H26, &H68, &H6D, &H6F, &H24 : w.Write(CByte(Len))
            Case &H6A : w.Write(CByte(17)) : w.Write(Prec) : w.Write(Scale)
            Case &H29, &H2A : w.Write(Scale)
            Case &HA5 : w.Write(CUShort(Len))
            Case &HE7 : w.Write(CUShort(Len)) : w.Write(Collation)
        End Select
    End Sub

    Private Shared Function AsDate(v As Object) As DateTime
        If TypeOf v Is DateTimeOffset Then Return DirectCast(v, DateTimeOffset).LocalDateTime
        If TypeOf v Is DateOnly Then Return DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function
    Private Shared Sub WriteN(w As BinaryWriter, v As Long, n As Integer)
        For i = 0 To n - 1 : w.Write(CByte((v >> (8 * i)) And &HFF)) : Next
    End Sub
    Private Shared Sub WritePlp(w As BinaryWriter, b As Byte())
        w.Write(CULng(b.Length))
        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
        w.Write(0)
    End Sub

    ''' <summary>Writes a value (converted as needed) in this type's form; Nothing/DBNull for NULL.</summary>
    Public Sub WriteValue(w As BinaryWriter, v As Object)
        Dim inv = CultureInfo.InvariantCulture
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If Len = &HFFFF Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case Tag
            Case &H26 : w.Write(CByte(Len)) : WriteN(w, Convert.ToInt64(v, inv), Len)
            Case &H68 : w.Write(CByte(1)) : w.Write(Convert.ToBoolean(v, inv))
            Case &H6D : w.Write(CByte(8)) : w.Write(Convert.ToDouble(v, inv))
            Case &H24 : w.Write(CByte(16)) : w.Write(If(TypeOf v Is Guid, DirectCast(v, Guid), Guid.Parse(v.ToString())).ToByteArray())
            Case &H6A
                Dim d = Decimal.Round(Convert.ToDecimal(v, inv), Scale)
                Dim mag = Numerics.BigInteger.Parse(Math.Abs(d).ToString("F" & Scale, inv).Replace(".", ""))
                Dim m(15) As Byte, bytes = mag.ToByteArray()
                Array.Copy(bytes, m, Math.Min(16, bytes.Length))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(m)
            Case &H6F
                Dim d = AsDate(v)
                w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Min(25919999, Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))))
            Case &H28 : w.Write(CByte(3)) : WriteN(w, (AsDate(v) - DateTime.MinValue).Days, 3)
            Case &H29
                Dim t = If(TypeOf v Is TimeSpan, DirectCast(v, TimeSpan), If(TypeOf v Is TimeOnly, DirectCast(v, TimeOnly).ToTimeSpan(), AsDate(v).TimeOfDay))
                w.Write(CByte(5)) : WriteN(w, t.Ticks, 5)
            Case &H2A
                Dim d = AsDate(v)
                w.Write(CByte(8)) : WriteN(w, d.TimeOfDay.Ticks, 5) : WriteN(w, (d.Date - DateTime.MinValue).Days, 3)
            Case &HA5 : WritePlp(w, If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(v.ToString())))
            Case Else : WritePlp(w, Encoding.Unicode.GetBytes(Convert.ToString(v, inv)))
        End Select
    End Sub
End Class

''' <summary>Builds one response message out of tokens and sends it as TDS packets.</summary>
Public Class TdsWriter
    Public ReadOnly Buf As New MemoryStream()
    Public ReadOnly W As New BinaryWriter(Buf, Encoding.Unicode)
    Public Const DoneMore As UShort = 1, DoneError As UShort = 2, DoneCount As UShort = &H10, DoneAttn As UShort = &H20

    Public Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        If s.Length > 4000 Then s = s.Substring(0, 4000)
        W.Write(CUShort(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' Writes token tag, then a USHORT length, then the body that fill writes.
    Private Sub Token(tag As Byte, fill As Action(Of TdsWriter))
        Dim t As New TdsWriter()
        fill(t)
        W.Write(tag) : W.Write(CUShort(t.Buf.Length)) : W.Write(t.Buf.ToArray())
    End Sub

    Public Sub EnvChange(type As Byte, newV As String, oldV As String)
        Token(&HE3, Sub(t)
                        t.W.Write(type) : t.BVarChar(newV) : t.BVarChar(oldV)
                    End Sub)
    End Sub
    Public Sub EnvChangeBytes(type As Byte, newV As Byte(), oldV As Byte())
        Token(&HE3, Sub(t)
                        t.W.Write(type) : t.W.Write(CByte(newV.Length)) : t.W.Write(newV)
                        t.W.Write(CByte(oldV.Length)) : t.W.Write(oldV)
                    End Sub)
    End Sub
    Public Sub LoginAck(prog As String)
        Token(&HAD, Sub(t)
                        ' Every login is acknowledged with the same fixed TDS version and program
                        ' version bytes, whatever version the client asked for. SQL Server answers
                        ' with the version it agreed on and its own build.
                        t.W.Write(CByte(1)) : t.W.Write(New Byte() {&H74, 0, 0, 4})
                        t.BVarChar(prog) : t.W.Write(New Byte() {16, 0, 0, 1})
                    End Sub)
    End Sub
    Public Sub Message(isError As Boolean, text As String, proc As String)
        Token(If(isError, CByte(&HAA), CByte(&HAB)), Sub(t)
                                           ' Every error is sent as number 50000 with state 1 and
                                           ' class 16, and every informational message as number
                                           ' 5701 with class 0. The server name and line number
                                           ' are also fixed. SQL Server instead sends the real
                                           ' number, state, severity, server name and line of each
                                           ' event.
                                           t.W.Write(If(isError, 50000, 5701)) : t.W.Write(CByte(1)) : t.W.Write(CByte(If(isError, 16, 0)))
                                           t.UsVarChar(text) : t.BVarChar("STANDIN") : t.BVarChar(proc) : t.W.Write(1)
                                       End Sub)
    End Sub
    Public Sub Done(tag As Byte, status As UShort, Optional curCmd As UShort = 0, Optional count As Long = 0)
        W.Write(tag) : W.Write(status) : W.Write(curCmd) : W.Write(count)
    End Sub
    Public Sub ReturnStatus(v As Integer)
        W.Write(CByte(&H79)) : W.Write(v)
    End Sub
    Public Sub ReturnValue(ordinal As Integer, name As String, t As TdsType, v As Object)
        W.Write(CByte(&HAC)) : W.Write(CUShort(ordinal)) : BVarChar(name) : W.Write(CByte(1))
        W.Write(0UI) : W.Write(CUShort(1)) : t.WriteInfo(W) : t.WriteValue(W, v)
    End Sub
    Public Sub ResultSet(rs As ResultSet)
        W.Write(CByte(&H81)) : W.Write(CUShort(rs.Types.Count))
        For i = 0 To rs.Types.Count - 1
            W.Write(0UI) : W.Write(CUShort(&H9)) : rs.Types(i).WriteInfo(W) : BVarChar(rs.Names(i))
        Next
        For Each row In rs.Rows
            W.Write(CByte(&HD1))
            For i = 0 To row.Length - 1 : rs.Types(i).WriteValue(W, row(i)) : Next
        Next
    End Sub

    ''' <summary>Sends what was written as one message of packets (type 4 = tabular result).</summary>
    Public Sub Send(s As NetworkStream, Optional type As Byte = 4, Optional packetSize As Integer = 4096)
        W.Flush()
        Dim data = Buf.ToArray(), pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = type : pkt(1) = CByte(If(last, 1, 0)) : pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            ' Header bytes 4 and 5 (the SPID) and the window byte 7 stay zero in every packet,
            ' while SQL Server puts the session's SPID in bytes 4 and 5.
            pkt(6) = CByte(id And &HFF) : id += 1
            Array.Copy(data, pos, pkt, 8, n)
            s.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit Do
        Loop
        Buf.SetLength(0)
    End Sub
End Class

''' <summary>One result set ready to send: column names, TDS types and rows.</summary>
Public Class ResultSet
    Public Names As New List(Of String), Types As New List(Of TdsType), Rows As New List(Of Object())
    Public Count As Long = -1   ' for a statement without rows: rows affected
End Class
