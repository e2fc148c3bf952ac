' Plain stand-in for SQL Server for the Servis tool's tests and start, not a general T-SQL engine.
' This file: the TDS 7.4 side (packets, PRELOGIN/LOGIN7, token writer, RPC and bulk-load parsing).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>Column of a result set or of a bulk load: TDS type, max length, precision, scale.</summary>
Public Class Col
    Public Name As String, T As Integer, L As Integer, P As Integer, S As Integer, Ident As Boolean
End Class

''' <summary>Builds a TDS token stream.</summary>
Public Class W
    Public M As New MemoryStream, LastDone As Long = -1, Errors As New List(Of String)
    Public Shared ReadOnly Coll As Byte() = {9, 4, &HD0, 0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    Sub B(x As Integer)
        M.WriteByte(CByte(x And 255))
    End Sub
    Sub U16(x As Integer)
        B(x) : B(x >> 8)
    End Sub
    Sub I32(x As Integer)
        Raw(BitConverter.GetBytes(x))
    End Sub
    Sub I64(x As Long)
        Raw(BitConverter.GetBytes(x))
    End Sub
    Sub Raw(a As Byte())
        M.Write(a, 0, a.Length)
    End Sub
    Sub BStr(s As String)
        B(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Shared Function Bv(s As String) As Byte()
        Dim a = Encoding.Unicode.GetBytes(s), r(a.Length) As Byte
        r(0) = CByte(s.Length) : a.CopyTo(r, 1) : Return r
    End Function
    Sub Done(tok As Integer, st As Integer, cmd As Integer, n As Long)
        B(tok) : LastDone = M.Position : U16(st Or 1) : U16(cmd) : I64(n)
    End Sub
    ''' <summary>Clears DONE_MORE on the last DONE so the client sees the end of the reply.</summary>
    Sub Finish()
        If LastDone < 0 Then Done(&HFD, 0, 0, 0)
        Dim a = M.GetBuffer() : a(CInt(LastDone)) = CByte(a(CInt(LastDone)) And &HFE)
    End Sub
    Sub Msg(info As Boolean, num As Integer, cls As Integer, text As String)
        Dim w As New W : w.I32(num) : w.B(1) : w.B(cls) : w.U16(text.Length) : w.Raw(Encoding.Unicode.GetBytes(text))
        w.BStr("SQLSTUB") : w.BStr("") : w.I32(1)
        B(If(info, &HAB, &HAA)) : U16(CInt(w.M.Length)) : Raw(w.M.ToArray())
        If Not info Then Errors.Add(num & ": " & text)
    End Sub
    Sub Env(t As Integer, nw As Byte(), old As Byte())
        B(&HE3) : U16(1 + nw.Length + old.Length) : B(t) : Raw(nw) : Raw(old)
    End Sub
    Sub Meta(cols As List(Of Col))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0) : U16(If(c.Ident, &H11, 9)) : B(c.T)
            Select Case c.T
                Case &HE7 : U16(c.L) : Raw(Coll)
                Case &HA5 : U16(c.L)
                Case &H6A : B(c.L) : B(c.P) : B(c.S)
                Case Else : B(c.L)
            End Select
            BStr(c.Name)
        Next
    End Sub
    Sub Row(cols As List(Of Col), v As Object())
        B(&HD1)
        For i = 0 To cols.Count - 1
            Value(cols(i), v(i))
        Next
    End Sub
    Sub Value(c As Col, v As Object)
        Dim nul = Engine.Nul(v), a As Byte() = Nothing
        If c.T = &HE7 OrElse c.T = &HA5 Then
            If Not nul Then a = If(c.T = &HA5, If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(Engine.Str(v))), Encoding.Unicode.GetBytes(Engine.Str(v)))
            If c.L = &HFFFF Then
                If nul Then I64(-1) : Return
                I64(a.Length)
                If a.Length > 0 Then I32(a.Length) : Raw(a)
                I32(0)
            ElseIf nul Then
                U16(&HFFFF)
            Else
                U16(a.Length) : Raw(a)
            End If
            Return
        End If
        Try
            If nul Then Throw New InvalidCastException()
            Dim o As New W
            Select Case c.T
                Case &H26 ' INTN
                    Dim n = Engine.ToLong(v) : o.Raw(BitConverter.GetBytes(n)) : o.M.SetLength(c.L)
                Case &H68 : o.B(If(Engine.ToLong(v) <> 0, 1, 0))
                Case &H6D : If c.L = 4 Then o.Raw(BitConverter.GetBytes(CSng(Engine.ToDbl(v)))) Else o.Raw(BitConverter.GetBytes(Engine.ToDbl(v)))
                Case &H6A
                    Dim d = Math.Round(CDec(Engine.ToDbl(v)), c.S), neg = d < 0
                    d = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.S)))
                    Dim bits = Decimal.GetBits(d)
                    o.B(If(neg, 0, 1))
                    For k = 0 To (c.L - 1) \ 4 - 1
                        o.I32(If(k < 3, bits(k), 0))
                    Next
                Case &H6F
                    Dim t = Engine.ToDate(v), days = (t.Date - New DateTime(1900, 1, 1)).Days
                    Dim ticks = CInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))
                    o.I32(days) : o.I32(Math.Min(ticks, 25919999))
            End Select
            B(CInt(o.M.Length)) : Raw(o.M.ToArray())
        Catch
            B(0)
        End Try
    End Sub
End Class

''' <summary>Reads TDS values (RPC parameters, bulk rows).</summary>
Public Class Rd
    Public A As Byte(), P As Integer
    Sub New(a As Byte(), p As Integer)
        Me.A = a : Me.P = p
    End Sub
    Function B() As Integer
        P += 1 : Return A(P - 1)
    End Function
    Function U16() As Integer
        P += 2 : Return BitConverter.ToUInt16(A, P - 2)
    End Function
    Function I32() As Integer
        P += 4 : Return BitConverter.ToInt32(A, P - 4)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte : Array.Copy(A, P, r, 0, n) : P += n : Return r
    End Function
    Function Str(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function
    Function TypeInfo() As Col
        Dim c As New Col With {.T = B()}
        Select Case c.T
            Case &H30, &H32 : c.L = 1
            Case &H34 : c.L = 2
            Case &H38, &H3B, &H3A, &H7A : c.L = 4
            Case &H3E, &H3C, &H3D, &H7F : c.L = 8
            Case &H1F, &H28 : c.L = 0
            Case &H6A, &H6C : c.L = B() : c.P = B() : c.S = B()
            Case &H29, &H2A, &H2B : c.S = B()
            Case &HE7, &HA7, &HEF, &HAF : c.L = U16() : P += 5
            Case &HA5, &HAD : c.L = U16()
            Case &H23, &H63 : c.L = I32() : P += 5
            Case &H22 : c.L = I32()
            Case &HF1
                If B() <> 0 Then Str(B()) : Str(B()) : Str(U16())
            Case Else : c.L = B()
        End Select
        Return c
    End Function
    Function Plp() As Byte()
        Dim tot = BitConverter.ToInt64(A, P) : P += 8
        If tot = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(A, P, n) : P += n
        Loop
        Return ms.ToArray()
    End Function
    Function Value(c As Col) As Object
        Dim n As Integer, d As Byte()
        Select Case c.T
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD, &HF1, &H23, &H63, &H22
                If c.T = &H23 OrElse c.T = &H63 OrElse c.T = &H22 Then
                    n = I32() : d = If(n < 0, Nothing, Bytes(n))
                ElseIf c.L = &HFFFF OrElse c.T = &HF1 Then
                    d = Plp()
                Else
                    n = U16() : d = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If d Is Nothing Then Return Nothing
                Select Case c.T
                    Case &HA5, &HAD, &H22 : Return d
                    Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(d)
                    Case Else : Return Encoding.Unicode.GetString(d)
                End Select
            Case &H30, &H32, &H34, &H38, &H3B, &H3A, &H7A, &H3E, &H3C, &H3D, &H7F : n = c.L
            Case &H1F : Return Nothing
            Case Else : n = B()
        End Select
        If n = 0 Then Return Nothing
        Dim s = P : P += n
        Select Case c.T
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case n
                    Case 1 : Return CLng(A(s))
                    Case 2 : Return CLng(BitConverter.ToInt16(A, s))
                    Case 4 : Return CLng(BitConverter.ToInt32(A, s))
                    Case Else : Return BitConverter.ToInt64(A, s)
                End Select
            Case &H68, &H32 : Return CLng(A(s))
            Case &H6D, &H3B, &H3E : Return If(n = 4, CDbl(BitConverter.ToSingle(A, s)), BitConverter.ToDouble(A, s))
            Case &H6E, &H3C, &H7A
                Return If(n = 4, BitConverter.ToInt32(A, s), (CLng(BitConverter.ToInt32(A, s)) << 32) Or BitConverter.ToUInt32(A, s + 4)) / 10000.0
            Case &H6A, &H6C
                Dim w(3) As Integer
                For k = 0 To (n - 1) \ 4 - 1 : w(k) = BitConverter.ToInt32(A, s + 1 + 4 * k) : Next
                Return CDbl(New Decimal(w(0), w(1), w(2), A(s) = 0, CByte(c.S)))
            Case &H6F, &H3D, &H3A
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(A, s)).AddMinutes(BitConverter.ToUInt16(A, s + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(A, s)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(A, s + 4) / 0.3))
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(Int3(s))
            Case &H29, &H2A, &H2B
                Dim tl = If(c.T = &H29, n, n - If(c.T = &H2A, 3, 5)), t As Long = 0
                For k = tl - 1 To 0 Step -1 : t = (t << 8) Or A(s + k) : Next
                Dim tm = TimeSpan.FromTicks(t * CLng(Math.Pow(10, 7 - c.S)))
                If c.T = &H29 Then Return tm.ToString("hh\:mm\:ss")
                Dim dt = New DateTime(1, 1, 1).AddDays(Int3(s + tl)).Add(tm)
                If c.T = &H2B Then dt = dt.AddMinutes(BitConverter.ToInt16(A, s + tl + 3))
                Return dt
            Case &H24 : Return New Guid(Bytes2(s, 16)).ToString().ToUpperInvariant()
        End Select
        Return Nothing
    End Function
    Function Bytes2(s As Integer, n As Integer) As Byte()
        Dim r(n - 1) As Byte : Array.Copy(A, s, r, 0, n) : Return r
    End Function
    Function Int3(s As Integer) As Integer
        Return A(s) Or (CInt(A(s + 1)) << 8) Or (CInt(A(s + 2)) << 16)
    End Function
End Class

''' <summary>One client connection: reads requests, hands them to the Engine, sends the replies.</summary>
Public Class Session
    Public Db As Db, FmtOnly As Boolean, BulkTable As String, W As New W
    Private Cl As TcpClient, S As NetworkStream, PkSize As Integer = 4096
    Sub New(c As TcpClient)
        Cl = c : If c IsNot Nothing Then S = c.GetStream()
    End Sub

    Function ReadMsg(ByRef typ As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not Fill(h, 8) Then Return Nothing
            typ = h(0)
            Dim len = (CInt(h(2)) << 8) Or h(3), body(len - 9) As Byte
            If Not Fill(body, len - 8) Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function
    Function Fill(b As Byte(), n As Integer) As Boolean
        Dim o = 0
        While o < n
            Dim r = S.Read(b, o, n - o)
            If r <= 0 Then Return False
            o += r
        End While
        Return True
    End Function
    Sub Send(data As Byte())
        Dim o = 0, id = 1
        Do
            Dim n = Math.Min(PkSize - 8, data.Length - o)
            Dim h As Byte() = {4, CByte(If(o + n >= data.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id And 255), 0}
            S.Write(h, 0, 8) : S.Write(data, o, n) : If Environment.GetEnvironmentVariable("TDSDUMP") <> "" Then Console.Error.WriteLine(BitConverter.ToString(data, o, n))
            o += n : id += 1
        Loop While o < data.Length
        S.Flush()
    End Sub
    Function Hdr(m As Byte()) As Integer
        Return If(m.Length >= 4, BitConverter.ToInt32(m, 0), 0)
    End Function

    Sub Run()
        Try
            Dim typ = 0
            Do
                Dim m = ReadMsg(typ)
                If m Is Nothing Then Exit Do
                W = New W : FmtOnly = False
                Select Case typ
                    Case &H12
                        ' PRELOGIN: version, encryption not supported, instance ok, MARS off
                        W.Raw({0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Send(W.M.ToArray()) : Continue Do
                    Case &H10
                        If Not Login(m) Then Exit Do
                        Continue Do
                    Case 6
                        W.Done(&HFD, &H20, 0, 0)
                    Case Else
                        SyncLock Program.Gate
                            Try
                                Select Case typ
                                    Case 1 : Engine.Batch(Me, Encoding.Unicode.GetString(m, Hdr(m), m.Length - Hdr(m)), Nothing)
                                    Case 3 : Rpc(m)
                                    Case 7 : Bulk(m)
                                    Case 14 : Tm(m)
                                End Select
                            Catch ex As StopEx
                            Catch ex As Exception
                                W.Msg(False, 50000, 16, ex.Message) : W.Done(&HFD, 2, 0, 0)
                            End Try
                        End SyncLock
                End Select
                W.Finish() : Send(W.M.ToArray())
            Loop
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            SyncLock Program.Gate
                If Db IsNot Nothing AndAlso Db.TranOwner Is Me Then Engine.Tran(Me, "ROLLBACK")
            End SyncLock
            Cl.Close()
        End Try
    End Sub

    Function Login(m As Byte()) As Boolean
        Dim name = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        Dim d = Catalog.[Get](If(name = "", "master", name))
        If d Is Nothing Then
            W.Msg(False, 4060, 11, $"Cannot open database ""{name}"" requested by the login. The login failed.")
            W.Done(&HFD, 2, 0, 0) : W.Finish() : Send(W.M.ToArray()) : Return False
        End If
        Db = d
        Dim size = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)))
        Dim a As New W : a.B(1) : a.Raw({&H74, 0, 0, 4}) : a.BStr("Microsoft SQL Server") : a.Raw({15, 0, 7, &HD0})
        W.B(&HAD) : W.U16(CInt(a.M.Length)) : W.Raw(a.M.ToArray())
        W.Env(1, W.Bv(d.Name), W.Bv("master"))
        W.Env(7, {5, 9, 4, &HD0, 0, &H34}, {0})
        W.Env(4, W.Bv(size.ToString()), W.Bv("4096"))
        W.Done(&HFD, 0, 0, 0) : W.Finish() : Send(W.M.ToArray())
        PkSize = size
        Return True
    End Function

    Sub Rpc(m As Byte())
        Dim r As New Rd(m, Hdr(m))
        While r.P < m.Length
            Dim nl = r.U16(), name As String
            If nl = &HFFFF Then name = If(r.U16() = 10, "sp_executesql", "sp_unsupported") Else name = r.Str(nl)
            r.U16()
            Dim args As New List(Of KeyValuePair(Of String, Object))
            While r.P < m.Length AndAlso m(r.P) <> &H80 AndAlso m(r.P) <> &HFF
                Dim pn = r.Str(r.B()) : r.B()
                Dim c = r.TypeInfo()
                args.Add(New KeyValuePair(Of String, Object)(pn.TrimStart("@"c), r.Value(c)))
            End While
            If r.P < m.Length Then r.P += 1
            Engine.Rpc(Me, name, args)
        End While
    End Sub

    Sub Bulk(m As Byte())
        Dim r As New Rd(m, 1), cols As New List(Of Col), rows As New List(Of Object())
        If Environment.GetEnvironmentVariable("TDSDUMP") <> "" Then Console.Error.WriteLine("BULK " & BitConverter.ToString(m))
        Dim n = r.U16()
        For i = 1 To n
            r.I32() : r.U16()
            Dim c = r.TypeInfo()
            If c.T = &H23 OrElse c.T = &H63 OrElse c.T = &H22 Then r.Str(r.U16())
            c.Name = r.Str(r.B()) : cols.Add(c)
        Next
        While r.P < m.Length AndAlso m(r.P) = &HD1
            r.P += 1
            Dim v(n - 1) As Object
            For i = 0 To n - 1 : v(i) = r.Value(cols(i)) : Next
            rows.Add(v)
        End While
        Engine.BulkInsert(Me, BulkTable, cols, rows)
        BulkTable = Nothing
    End Sub

    ''' <summary>Transaction manager requests (SqlTransaction): begin, commit, rollback.</summary>
    Sub Tm(m As Byte())
        Dim t = BitConverter.ToUInt16(m, Hdr(m)), id As Byte() = {8, 1, 0, 0, 0, 0, 0, 0, 0}
        Select Case t
            Case 5 : Engine.Tran(Me, "BEGIN") : W.Env(8, id, {0})
            Case 7 : Engine.Tran(Me, "COMMIT") : W.Env(9, {0}, id)
            Case 8 : Engine.Tran(Me, "ROLLBACK") : W.Env(10, {0}, id)
        End Select
        W.Done(&HFD, 0, 0, 0)
    End Sub
End Class
