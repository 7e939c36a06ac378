' Stands in for Microsoft SQL Server's side of the TDS wire protocol (packets, tokens, data types)
' as Mono's System.Data.SqlClient speaks it; the data itself lives in PostgreSQL.
Imports System.IO
Imports System.Text

''' <summary>Reads and writes TDS messages (one or more packets) on a stream.</summary>
Friend Class TdsStream
    Private ReadOnly s As Stream
    Public PacketSize As Integer = 4096

    Public Sub New(st As Stream)
        s = st
    End Sub

    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, hdr(7) As Byte, first = True
        Do
            If Not ReadFull(hdr, 8) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim n = hdr(2) * 256 + hdr(3) - 8
            Dim buf(n - 1) As Byte
            If Not ReadFull(buf, n) Then Return Nothing
            ms.Write(buf, 0, n)
            If (hdr(1) And 1) = 1 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    Private Function ReadFull(buf() As Byte, n As Integer) As Boolean
        Dim o = 0
        While o < n
            Dim r = s.Read(buf, o, n - o)
            If r <= 0 Then Return False
            o += r
        End While
        Return True
    End Function

    Public Sub WriteMessage(type As Byte, data() As Byte)
        Dim o = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - o)
            Dim last = o + n >= data.Length
            Dim hdr() As Byte = {type, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0}
            s.Write(hdr, 0, 8)
            s.Write(data, o, n)
            o += n : id += 1
        Loop Until o >= data.Length
        s.Flush()
    End Sub
End Class

''' <summary>TYPE_INFO of a column or parameter and the coding of its values.</summary>
Friend Class ColType
    Public Type As Byte, Len As Integer, Prec As Byte, Scale As Byte
    Public Name As String = "", Flags As Integer = 1

    Public ReadOnly Property Plp As Boolean
        Get
            Return Len = &HFFFF AndAlso (Type = &HE7 OrElse Type = &HA5 OrElse Type = &HF0)
        End Get
    End Property

    Public Shared Function Read(r As BinaryReader) As ColType
        Dim c As New ColType With {.Type = r.ReadByte()}
        Select Case c.Type
            Case &H28
            Case &H26, &H68, &H6D, &H6F, &H24 : c.Len = r.ReadByte()
            Case &H6A, &H6C : c.Len = r.ReadByte() : c.Prec = r.ReadByte() : c.Scale = r.ReadByte()
            Case &H2A : c.Scale = r.ReadByte()
            Case &HE7 : c.Len = r.ReadUInt16() : r.ReadBytes(5)
            Case &HA5 : c.Len = r.ReadUInt16()
            Case &H63 : c.Len = r.ReadInt32() : r.ReadBytes(5) ' ntext: SqlClient sends statements over 4000 characters so
            Case Else : Throw New NotSupportedException("TDS type 0x" & Hex(c.Type))
        End Select
        Return c
    End Function

    Public Sub Write(w As BinaryWriter)
        w.Write(Type)
        Select Case Type
            Case &H26, &H68, &H6D, &H24 : w.Write(CByte(Len))
            Case &H6A : w.Write(CByte(17)) : w.Write(Prec) : w.Write(Scale)
            Case &H2A : w.Write(Scale)
            Case &HE7 : w.Write(CUShort(Len)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            Case &HA5 : w.Write(CUShort(Len))
            Case &HF0
                w.Write(CUShort(Len))
                For Each n In {"", "sys", "geometry"}
                    w.Write(CByte(n.Length)) : w.Write(Encoding.Unicode.GetBytes(n))
                Next
                Dim aqn = "Microsoft.SqlServer.Types.SqlGeometry, Microsoft.SqlServer.Types, Version=11.0.0.0, Culture=neutral, PublicKeyToken=89845dcd8080cc91"
                w.Write(CUShort(aqn.Length)) : w.Write(Encoding.Unicode.GetBytes(aqn))
        End Select
    End Sub

    ''' <summary>Chooses the TDS type for a column of the given .NET type (as Npgsql reports it).</summary>
    Public Shared Function ForClr(t As Type, pgType As String, size As Integer, scale As Integer) As ColType
        Dim c As New ColType
        Select Case t
            Case GetType(Short) : c.Type = &H26 : c.Len = 2
            Case GetType(Integer) : c.Type = &H26 : c.Len = 4
            Case GetType(Long) : c.Type = &H26 : c.Len = 8
            Case GetType(Boolean) : c.Type = &H68 : c.Len = 1
            Case GetType(Single) : c.Type = &H6D : c.Len = 4
            Case GetType(Double) : c.Type = &H6D : c.Len = 8
            Case GetType(Decimal)
                If scale >= 0 Then c.Type = &H6A : c.Prec = 38 : c.Scale = CByte(scale) Else c.Type = &H6D : c.Len = 8
            Case GetType(DateTime), GetType(DateTimeOffset)
                If pgType = "date" Then c.Type = &H28 Else c.Type = &H2A : c.Scale = 7
            Case GetType(Guid) : c.Type = &H24 : c.Len = 16
            Case GetType(Byte()) : c.Type = If(pgType = "geometry", CByte(&HF0), CByte(&HA5)) : c.Len = &HFFFF
            Case Else : c.Type = &HE7 : c.Len = If(size > 0 AndAlso size <= 4000, size * 2, &HFFFF)
        End Select
        Return c
    End Function

    Public Function ReadValue(r As BinaryReader) As Object
        If Plp Then
            Dim total = r.ReadUInt64()
            If total = UInt64.MaxValue Then Return DBNull.Value
            Dim ms As New MemoryStream
            Do
                Dim n = r.ReadInt32()
                If n = 0 Then Exit Do
                ms.Write(r.ReadBytes(n), 0, n)
            Loop
            Return FromBytes(ms.ToArray())
        End If
        Dim l As Integer
        If Type = &H63 Then
            l = r.ReadInt32()
            If l = -1 Then Return DBNull.Value
            Return Encoding.Unicode.GetString(r.ReadBytes(l))
        ElseIf Type = &HE7 OrElse Type = &HA5 Then
            l = r.ReadUInt16()
            If l = &HFFFF Then Return DBNull.Value
        Else
            l = r.ReadByte()
            If l = 0 Then Return DBNull.Value
        End If
        Return FromBytes(r.ReadBytes(l))
    End Function

    Private Function FromBytes(b() As Byte) As Object
        Select Case Type
            Case &HE7 : Return Encoding.Unicode.GetString(b)
            Case &HA5 : Return b
            Case &H26
                Select Case b.Length
                    Case 1 : Return b(0)
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68 : Return b(0) <> 0
            Case &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4)) * 100000 \ 3)
            Case &H24 : Return New Guid(b)
            Case &H6A, &H6C
                Dim v As Decimal = 0
                For i = b.Length - 1 To 1 Step -1
                    v = v * 256 + b(i)
                Next
                v /= CDec(Math.Pow(10, Scale))
                Return If(b(0) = 1, v, -v)
            Case &H28 : Return New DateTime(0).AddDays(UInt(b, 0, 3))
            Case &H2A
                Dim tl = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                Return New DateTime(0).AddDays(UInt(b, tl, 3)).AddTicks(UInt(b, 0, tl) * CLng(Math.Pow(10, 7 - Scale)))
        End Select
        Throw New NotSupportedException("TDS type 0x" & Hex(Type))
    End Function

    Private Shared Function UInt(b() As Byte, o As Integer, n As Integer) As Long
        Dim v As Long = 0
        For i = o + n - 1 To o Step -1
            v = v * 256 + b(i)
        Next
        Return v
    End Function

    ''' <summary>Writes a value of this type; only the types ForClr chooses are written.</summary>
    Public Sub WriteValue(w As BinaryWriter, v As Object)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        If Plp Then
            If isNull Then w.Write(UInt64.MaxValue) : Return
            Dim b = If(Type <> &HE7, DirectCast(v, Byte()), Encoding.Unicode.GetBytes(Text(v)))
            w.Write(CULng(b.Length))
            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
            w.Write(0)
            Return
        End If
        Select Case Type
            Case &HE7
                If isNull Then w.Write(UShort.MaxValue) : Return
                Dim b = Encoding.Unicode.GetBytes(Text(v))
                w.Write(CUShort(b.Length)) : w.Write(b)
                Return
            Case &HA5
                If isNull Then w.Write(UShort.MaxValue) : Return
                Dim b = DirectCast(v, Byte())
                w.Write(CUShort(b.Length)) : w.Write(b)
                Return
        End Select
        If isNull Then w.Write(CByte(0)) : Return
        Select Case Type
            Case &H26
                w.Write(CByte(Len))
                Select Case Len
                    Case 2 : w.Write(CShort(v))
                    Case 4 : w.Write(CInt(v))
                    Case Else : w.Write(CLng(v))
                End Select
            Case &H68 : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case &H6D
                w.Write(CByte(Len))
                If Len = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
            Case &H24 : w.Write(CByte(16)) : w.Write(DirectCast(v, Guid).ToByteArray())
            Case &H6A
                Dim d = Math.Round(CDec(v), Scale)
                Dim m As Decimal = Math.Abs(d) * CDec(Math.Pow(10, Scale))
                Dim mb = Decimal.GetBits(Decimal.Truncate(m))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(mb(0)) : w.Write(mb(1)) : w.Write(mb(2)) : w.Write(0)
            Case &H28
                w.Write(CByte(3)) : WriteUInt(w, CDate(v).Ticks \ TimeSpan.TicksPerDay, 3)
            Case &H2A
                Dim d = If(TypeOf v Is DateTimeOffset, DirectCast(v, DateTimeOffset).DateTime, CDate(v))
                w.Write(CByte(8))
                WriteUInt(w, d.TimeOfDay.Ticks, 5) : WriteUInt(w, d.Ticks \ TimeSpan.TicksPerDay, 3)
        End Select
    End Sub

    Private Shared Function Text(v As Object) As String
        If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    Private Shared Sub WriteUInt(w As BinaryWriter, v As Long, n As Integer)
        For i = 1 To n
            w.Write(CByte(v And 255)) : v >>= 8
        Next
    End Sub
End Class

''' <summary>Builds the tokens of one response message.</summary>
Friend Class TokenWriter
    Public ReadOnly Ms As New MemoryStream
    Public ReadOnly W As BinaryWriter

    Public Sub New()
        W = New BinaryWriter(Ms, Encoding.Unicode)
    End Sub

    Public Sub BVar(s As String)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub USVar(s As String)
        W.Write(CUShort(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose body is preceded by its 2-byte length.</summary>
    Public Sub Sized(token As Byte, body As Action(Of TokenWriter))
        Dim t As New TokenWriter
        body(t)
        W.Write(token) : W.Write(CUShort(t.Ms.Length)) : W.Write(t.Ms.ToArray())
    End Sub

    Public Sub EnvChange(kind As Byte, newVal As String, oldVal As String)
        Sized(&HE3, Sub(t)
                        t.W.Write(kind) : t.BVar(newVal) : t.BVar(oldVal)
                    End Sub)
    End Sub

    Public Sub EnvChangeBytes(kind As Byte, newVal() As Byte, oldVal() As Byte)
        Sized(&HE3, Sub(t)
                        t.W.Write(kind)
                        t.W.Write(CByte(newVal.Length)) : t.W.Write(newVal)
                        t.W.Write(CByte(oldVal.Length)) : t.W.Write(oldVal)
                    End Sub)
    End Sub

    Public Sub [Error](number As Integer, cls As Byte, msg As String, proc As String)
        Sized(&HAA, Sub(t)
                        t.W.Write(number) : t.W.Write(CByte(1)) : t.W.Write(cls)
                        t.USVar(If(msg.Length > 4000, msg.Substring(0, 4000), msg)) : t.BVar("standin") : t.BVar(proc) : t.W.Write(1)
                    End Sub)
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF); status 1 more, 2 error, 0x10 count.</summary>
    Public Sub Done(token As Byte, status As Integer, count As Long)
        W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(0)) : W.Write(count)
    End Sub

    Public Sub ColMetadata(cols As IList(Of ColType))
        W.Write(CByte(&H81)) : W.Write(CUShort(cols.Count))
        For Each c In cols
            W.Write(0) : W.Write(CUShort(c.Flags)) : c.Write(W) : BVar(c.Name)
        Next
    End Sub

    Public Sub Row(cols As IList(Of ColType), vals() As Object)
        W.Write(CByte(&HD1))
        For i = 0 To cols.Count - 1
            cols(i).WriteValue(W, vals(i))
        Next
    End Sub

    Public Function ToArray() As Byte()
        Return Ms.ToArray()
    End Function
End Class
