' Plain stand-in for SQL Server for the Servis tool's tests and start, not a general T-SQL engine.
' This file: the TDS 7.4 side (packets, PRELOGIN/LOGIN7, token writer, RPC and bulk-load parsing).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports KV = System.Collections.Generic.KeyValuePair(Of String, Object)

' A column of a result set or bulk load: TDS type, max length, precision, scale
Public Class Col
  Public Name As String, T As Integer, L As Integer, P As Integer, S As Integer, Ident As Boolean
End Class

' Builds a TDS token stream
Public Class W
  Public M As New MemoryStream, LastDone As Long = -1, Errors As New List(Of String)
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
    Dim w As New W : w.BStr(s) : Return w.M.ToArray()
  End Function
  Sub Done(tok As Integer, st As Integer, cmd As Integer, n As Long)
    B(tok) : LastDone = M.Position : U16(st Or 1) : U16(cmd) : I64(n)
  End Sub
  ' the last DONE loses DONE_MORE: the end of the reply
  Sub Finish()
    If LastDone < 0 Then Done(&HFD, 0, 0, 0)
    M.GetBuffer()(CInt(LastDone)) -= 1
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
      ' always nullable: Mono's client fails on a not-null INTN
      I32(0) : U16(If(c.Ident, &H11, 9)) : B(c.T)
      Select Case c.T
        Case &HE7 : U16(c.L) : Raw({9, 4, &HD0, 0, &H34})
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
      If Not nul Then a = If(c.T = &HE7, Encoding.Unicode.GetBytes(Engine.Str(v)), If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(Engine.Str(v))))
      If c.L < &HFFFF Then
        If nul Then U16(&HFFFF) Else U16(a.Length) : Raw(a)
      ElseIf nul Then
        I64(-1)
      Else
        I64(a.Length)
        If a.Length > 0 Then I32(a.Length) : Raw(a)
        I32(0)
      End If
      Return
    End If
    Try
      Dim o As New W
      Select Case c.T
        Case &H26 : o.I64(Engine.ToLong(v)) : o.M.SetLength(c.L)
        Case &H68 : o.B(If(Engine.ToLong(v) <> 0, 1, 0))
        Case &H6D : If c.L = 4 Then o.Raw(BitConverter.GetBytes(CSng(Engine.ToDbl(v)))) Else o.Raw(BitConverter.GetBytes(Engine.ToDbl(v)))
        Case &H6A
          Dim d = Math.Round(CDec(Engine.ToDbl(v)), c.S)
          Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.S))))
          o.B(If(d < 0, 0, 1)) : o.I32(bits(0)) : o.I32(bits(1)) : o.I32(bits(2)) : o.I32(0)
        Case &H6F
          Dim t = Engine.ToDate(v)
          o.I32((t.Date - New DateTime(1900, 1, 1)).Days) : o.I32(Math.Min(CInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3)), 25919999))
      End Select
      If nul Then Throw New InvalidCastException()
      B(CInt(o.M.Length)) : Raw(o.M.ToArray())
    Catch
      B(0)
    End Try
  End Sub
End Class

' Reads TDS values (RPC parameters, bulk rows)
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
      Case &H38, &H3B, &H3A : c.L = 4
      Case &H3E, &H3D, &H7F : c.L = 8
      Case &H1F, &H28
      Case &H6A, &H6C : c.L = B() : c.P = B() : c.S = B()
      Case &H2A : c.S = B()
      Case &HE7, &HA7, &HEF, &HAF : c.L = U16() : P += 5
      Case &HA5, &HAD : c.L = U16()
      Case Else : c.L = B()
    End Select
    Return c
  End Function
  Function Plp() As Byte()
    Dim tot = BitConverter.ToInt64(A, P), ms As New MemoryStream
    P += 8
    If tot = -1 Then Return Nothing
    Do
      Dim n = I32()
      If n = 0 Then Return ms.ToArray()
      ms.Write(A, P, n) : P += n
    Loop
  End Function
  Function Value(c As Col) As Object
    Dim n As Integer, d As Byte()
    Select Case c.T
      Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
        If c.L = &HFFFF Then d = Plp() Else n = U16() : d = If(n = &HFFFF, Nothing, Bytes(n))
        If d Is Nothing Then Return Nothing
        If c.T = &HA5 OrElse c.T = &HAD Then Return d
        Return If(c.T = &HA7 OrElse c.T = &HAF, Encoding.Latin1.GetString(d), Encoding.Unicode.GetString(d))
      Case &H30, &H32, &H34, &H38, &H3B, &H3A, &H3E, &H3D, &H7F : n = c.L
      Case &H1F : Return Nothing
      Case Else : n = B()
    End Select
    If n = 0 Then Return Nothing
    Dim s = P, g(16) As Byte
    P += n : Array.Copy(A, s, g, 0, n)
    Select Case c.T
      Case &H26, &H30, &H34, &H38, &H7F
        Return If(n = 1, CLng(g(0)), If(n = 2, BitConverter.ToInt16(g, 0), BitConverter.ToInt64(g, 0) << (64 - 8 * n) >> (64 - 8 * n)))
      Case &H68, &H32 : Return CLng(g(0))
      Case &H6D, &H3B, &H3E : Return If(n = 4, CDbl(BitConverter.ToSingle(g, 0)), BitConverter.ToDouble(g, 0))
      Case &H6A, &H6C : Return CDbl(New Decimal(BitConverter.ToInt32(g, 1), BitConverter.ToInt32(g, 5), BitConverter.ToInt32(g, 9), g(0) = 0, CByte(c.S)))
      Case &H6F, &H3D, &H3A
        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(g, 0)).AddMinutes(BitConverter.ToUInt16(g, 2))
        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(g, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(g, 4) / 0.3))
      Case &H28 : Return New DateTime(1, 1, 1).AddDays(BitConverter.ToInt32(g, 0) And &HFFFFFF)
      Case &H2A
        Dim t = BitConverter.ToInt64(g, 0) And ((1L << (8 * n - 24)) - 1)
        Return New DateTime(1, 1, 1).AddDays(BitConverter.ToInt32(g, n - 3) And &HFFFFFF).AddTicks(t * CLng(Math.Pow(10, 7 - c.S)))
      Case &H24 : Return New Guid(g.Take(16).ToArray()).ToString().ToUpperInvariant()
    End Select
    Return Nothing
  End Function
End Class

' One client connection: reads requests, hands them to the Engine, sends the replies
Public Class Session
  Public Db As Db, FmtOnly As Boolean, BulkTable As String, W As New W
  Private Cl As TcpClient, S As NetworkStream, PkSize As Integer = 4096
  Sub New(c As TcpClient)
    Cl = c : If c IsNot Nothing Then S = c.GetStream()
  End Sub

  Function ReadMsg(ByRef typ As Integer) As Byte()
    Dim ms As New MemoryStream, h(7) As Byte
    Do
      If Not Fill(h) Then Return Nothing
      typ = h(0)
      Dim body((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
      If Not Fill(body) Then Return Nothing
      ms.Write(body, 0, body.Length)
      If (h(1) And 1) <> 0 Then Return ms.ToArray()
    Loop
  End Function
  Function Fill(b As Byte()) As Boolean
    Dim o = 0
    While o < b.Length
      Dim r = S.Read(b, o, b.Length - o)
      If r <= 0 Then Return False
      o += r
    End While
    Return True
  End Function
  Sub Send(data As Byte())
    Dim o = 0, id = 1
    Do
      Dim n = Math.Min(PkSize - 8, data.Length - o)
      S.Write({4, CByte(If(o + n >= data.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 51, CByte(id And 255), 0}, 0, 8)
      S.Write(data, o, n)
      o += n : id += 1
    Loop While o < data.Length
  End Sub
  Function Hdr(m As Byte()) As Integer
    Return BitConverter.ToInt32(m, 0)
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
            ' PRELOGIN: version 15.0, encryption not supported (no TLS), instance ok, MARS off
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
                ' Any failure is reported as error 50000 at severity 16 with the exception's text,
                ' where SQL Server would send the error's own number, state and severity.
                W.Msg(False, 50000, 16, ex.Message) : W.Done(&HFD, 2, 0, 0)
              End Try
            End SyncLock
        End Select
        W.Finish() : Send(W.M.ToArray())
      Loop
    Catch ex As Exception
      Console.Error.WriteLine(ex.Message)
    Finally
      SyncLock Program.Gate
        If Db IsNot Nothing AndAlso Db.TranOwner Is Me Then Engine.Tran(Me, "ROLLBACK")
      End SyncLock
      Cl.Close()
    End Try
  End Sub

  Function Login(m As Byte()) As Boolean
    ' Only the database name is read from LOGIN7; the user name and password are never looked at,
    ' so every login to an existing database succeeds, unlike SQL Server, which refuses a login it
    ' cannot authenticate.
    Dim name = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
    Db = Catalog.Get(If(name = "", "master", name))
    If Db Is Nothing Then
      W.Msg(False, 4060, 11, $"Cannot open database ""{name}"" requested by the login. The login failed.")
      W.Done(&HFD, 2, 0, 0)
    Else
      Dim a As New W : a.B(1) : a.Raw({&H74, 0, 0, 4}) : a.BStr("Microsoft SQL Server") : a.Raw({15, 0, 7, &HD0})
      W.B(&HAD) : W.U16(CInt(a.M.Length)) : W.Raw(a.M.ToArray())
      W.Env(1, W.Bv(Db.Name), W.Bv("master"))
      W.Env(7, {5, 9, 4, &HD0, 0, &H34}, {0})
      W.Env(4, W.Bv(BitConverter.ToInt32(m, 8).ToString()), W.Bv("4096"))
      W.Done(&HFD, 0, 0, 0)
    End If
    W.Finish() : Send(W.M.ToArray())
    PkSize = Math.Max(512, BitConverter.ToInt32(m, 8))
    Return Db IsNot Nothing
  End Function

  Sub Rpc(m As Byte())
    Dim r As New Rd(m, Hdr(m))
    While r.P < m.Length
      ' A procedure given by number is treated as sp_executesql only for id 10; every other
      ' numbered procedure is passed on as sp_unsupported, while SQL Server runs the whole set of
      ' numbered system procedures.
      Dim nl = r.U16(), name = If(nl = &HFFFF, If(r.U16() = 10, "sp_executesql", "sp_unsupported"), r.Str(nl)), args As New List(Of KV)
      r.U16()
      While r.P < m.Length AndAlso m(r.P) <> &H80 AndAlso m(r.P) <> &HFF
        Dim pn = r.Str(r.B())
        r.B()
        args.Add(New KV(pn.TrimStart("@"c), r.Value(r.TypeInfo())))
      End While
      r.P += 1
      Engine.Rpc(Me, name, args)
    End While
  End Sub

  ' SqlBulkCopy's data: COLMETADATA then ROW tokens
  Sub Bulk(m As Byte())
    Dim r As New Rd(m, 1), cols As New List(Of Col), rows As New List(Of Object())
    For i = 1 To r.U16()
      r.I32() : r.U16()
      Dim c = r.TypeInfo()
      c.Name = r.Str(r.B()) : cols.Add(c)
    Next
    While r.P < m.Length AndAlso m(r.P) = &HD1
      r.P += 1
      rows.Add(cols.Select(Function(c) r.Value(c)).ToArray())
    End While
    Engine.BulkInsert(Me, BulkTable, cols, rows)
  End Sub

  ' transaction manager requests (SqlTransaction): begin, commit, rollback
  Sub Tm(m As Byte())
    ' Every transaction gets this same fixed descriptor, and the isolation level and name in a
    ' begin request are not read, unlike SQL Server, which hands out a new descriptor for each
    ' transaction.
    Dim id As Byte() = {8, 1, 0, 0, 0, 0, 0, 0, 0}
    Select Case BitConverter.ToUInt16(m, Hdr(m))
      Case 5 : Engine.Tran(Me, "BEGIN") : W.Env(8, id, {0})
      Case 7 : Engine.Tran(Me, "COMMIT") : W.Env(9, {0}, id)
      Case 8 : Engine.Tran(Me, "ROLLBACK") : W.Env(10, {0}, id)
    End Select
    W.Done(&HFD, 0, 0, 0)
  End Sub
End Class
