' Plain stand-in for SQL Server for the Servis tool's tests and start, not a general T-SQL engine.
' This file: runs T-SQL batches on SQLite by regex translation of the statement shapes the tool and
' its sample databases use, and emulates the catalog (sys.*, INFORMATION_SCHEMA, foreign keys, procedures).
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlErr
    Inherits Exception
    Public Num As Integer
    Sub New(n As Integer, m As String)
        MyBase.New(m) : Num = n
    End Sub
End Class

''' <summary>Ends the whole batch after an error that SQL Server treats as batch-aborting.</summary>
Public Class StopEx
    Inherits Exception
End Class

''' <summary>A running statement list: session, its string literals, variables and DONE token.</summary>
Public Class Ctx
    Public S As Session, L As List(Of String), P As Dictionary(Of String, Object), Tok As Integer
End Class

Public Module Engine
    Const IC As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline, DF = "yyyy-MM-dd HH:mm:ss.fff"
    ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    ReadOnly Soft As Integer() = {2627, 2601, 547, 515}
    Const OB = "[\w\[\]\.""#$]+"   ' a (multi-part) object name

    Function Rg(p As String) As Regex
        Return New Regex(p, IC)
    End Function
    Function M1(s As String, p As String) As Match
        Return Regex.Match(s, p, IC)
    End Function
    Function Rx(s As String, p As String) As Boolean
        Return Regex.IsMatch(s, p, IC)
    End Function
    Function Rep(s As String, p As String, r As String) As String
        Return Regex.Replace(s, p, r, IC)
    End Function
    Function G(m As Match, i As Integer) As String
        Return m.Groups(i).Value
    End Function

    ' ---------- values ----------
    Function Nul(v As Object) As Boolean
        Return v Is Nothing OrElse TypeOf v Is DBNull
    End Function
    Function Str(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString(DF, Inv)
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
        Return Convert.ToString(v, Inv)
    End Function
    Function ToDbl(v As Object) As Double
        If TypeOf v Is String Then Return Double.Parse(CStr(v), NumberStyles.Float, Inv)
        Return Convert.ToDouble(v, Inv)
    End Function
    Function ToLong(v As Object) As Long
        Return If(TypeOf v Is Long, CLng(v), CLng(Math.Truncate(ToDbl(v))))
    End Function
    Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        If TypeOf v Is String Then Return DateTime.Parse(CStr(v), Inv)
        Return New DateTime(1900, 1, 1).AddDays(ToDbl(v))
    End Function
    ''' <summary>A value as bound to SQLite: dates as sortable text, decimals as REAL.</summary>
    Function ToDb(v As Object) As Object
        If Nul(v) Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return Str(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is Guid OrElse TypeOf v Is TimeSpan Then Return v.ToString()
        Return v
    End Function
    Function NewVars() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function
    Function Var(x As Ctx, k As String) As Object
        Dim v As Object = Nothing
        x.P.TryGetValue(k, v) : Return v
    End Function
    ''' <summary>Last part of a name, without brackets or quotes: [dbo].[X] -> X.</summary>
    Function Nm(s As String) As String
        Dim m = Regex.Match(s.Trim(), "(?:\[((?:[^\]]|\]\])*)\]|""([^""]*)""|([^.\s\[\]""]+))\s*$")
        Return If(m.Success, (G(m, 1) & G(m, 2) & G(m, 3)).Replace("]]", "]"), s.Trim())
    End Function

    ' ---------- direct SQLite access ----------
    Function Cmd(c As SqliteConnection, sql As String, a As Object()) As SqliteCommand
        Dim k = c.CreateCommand()
        k.CommandText = sql
        For i = 0 To a.Length - 1
            k.Parameters.AddWithValue("@p" & i, If(a(i), DBNull.Value))
        Next
        Return k
    End Function
    Function Q(c As SqliteConnection, sql As String, ParamArray a As Object()) As Object
        Using k = Cmd(c, sql, a)
            Dim v = k.ExecuteScalar()
            Return If(Nul(v), Nothing, v)
        End Using
    End Function
    Function Col0(c As SqliteConnection, sql As String, ParamArray a As Object()) As List(Of String)
        Dim r As New List(Of String)
        Using k = Cmd(c, sql, a), rd = k.ExecuteReader()
            While rd.Read()
                r.Add(Str(rd.GetValue(0)))
            End While
        End Using
        Return r
    End Function
    Function TableExists(c As SqliteConnection, n As String) As Boolean
        Return CLng(Q(c, "SELECT count(*) FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", n)) > 0
    End Function

    ''' <summary>Per-connection setup: T-SQL functions, catalog tables and the sys.* / INFORMATION_SCHEMA views.</summary>
    Sub Setup(d As Db, ms As String)
        Dim c = d.Conn
        c.CreateFunction("GETDATE", Function() DateTime.Now.ToString(DF, Inv))
        c.CreateFunction("NEWID", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        c.CreateFunction("DB_NAME", Function() d.Name)
        c.CreateFunction(Of Object, Object)("DT", Function(v) If(Nul(v), Nothing, Str(ToDate(v))))
        c.CreateFunction(Of Object, Object)("DTD", Function(v) If(Nul(v), Nothing, Str(ToDate(v).Date)))
        c.CreateFunction(Of Object, Object)("LEN", Function(v) If(Nul(v), Nothing, CObj(CLng(Str(v).TrimEnd().Length))))
        c.CreateFunction(Of Object, Object)("OBJNAME", Function(v) If(Nul(v), Nothing, Nm(Str(v))))
        c.CreateFunction(Of Object, Object)("SCHEMA_NAME", Function(v) "dbo")
        c.CreateFunction(Of Object, Object)("TNAME", Function(v) TName(Str(v)))
        c.CreateFunction(Of Object, Object)("TLEN", Function(v) TLen(Str(v)))
        For Each p In {"YEAR", "MONTH", "DAY"}
            c.CreateFunction(Of Object, Object)(p, Function(v) If(Nul(v), Nothing, CObj(DPart(p, ToDate(v)))))
        Next
        c.CreateFunction(Of Object, Object, Object)("DATEPART_", Function(p, v) If(Nul(v), Nothing, CObj(DPart(Str(p), ToDate(v)))))
        c.CreateFunction(Of Object, Object, Object, Object)("DATEADD_", Function(p, n, v) If(Nul(v) OrElse Nul(n), Nothing, Str(DAdd(Str(p), ToDbl(n), ToDate(v)))))
        c.CreateFunction(Of Object, Object, Object, Object)("DATEDIFF_", Function(p, a, b) If(Nul(a) OrElse Nul(b), Nothing, CObj(DDiff(Str(p), ToDate(a), ToDate(b)))))
        Using k = c.CreateCommand()
            k.CommandText = "CREATE TABLE IF NOT EXISTS __fk(name TEXT COLLATE NOCASE PRIMARY KEY, parent_table TEXT COLLATE NOCASE, parent_column TEXT, referenced_table TEXT COLLATE NOCASE, referenced_column TEXT, is_not_trusted bit);
CREATE TABLE IF NOT EXISTS __proc(name TEXT COLLATE NOCASE PRIMARY KEY, def TEXT);
CREATE TEMP VIEW sys_databases AS SELECT * FROM " & ms & ".databases;
CREATE TEMP VIEW sys_objects AS SELECT name, rowid AS object_id, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'TR' END AS type, CASE type WHEN 'table' THEN 'USER_TABLE' WHEN 'view' THEN 'VIEW' ELSE 'SQL_TRIGGER' END AS type_desc, 1 AS schema_id, 0 AS parent_object_id FROM main.sqlite_master WHERE type IN ('table','view','trigger') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_%' ESCAPE '\'
 UNION ALL SELECT name, 100000+rowid, 'P', 'SQL_STORED_PROCEDURE', 1, 0 FROM main.__proc
 UNION ALL SELECT f.name, 200000+f.rowid, 'F', 'FOREIGN_KEY_CONSTRAINT', 1, t.rowid FROM main.__fk f LEFT JOIN main.sqlite_master t ON t.type='table' AND t.name=f.parent_table;
CREATE TEMP VIEW sys_tables AS SELECT * FROM sys_objects WHERE type='U';
CREATE TEMP VIEW sys_views AS SELECT * FROM sys_objects WHERE type='V';
CREATE TEMP VIEW sys_procedures AS SELECT * FROM sys_objects WHERE type='P';
CREATE TEMP VIEW sys_foreign_keys AS SELECT o.*, f.parent_table, f.parent_column, f.referenced_table, f.referenced_column, f.is_not_trusted, 0 AS is_disabled, (SELECT rowid FROM main.sqlite_master t WHERE t.type='table' AND t.name=f.referenced_table) AS referenced_object_id FROM main.__fk f JOIN sys_objects o ON o.object_id=200000+f.rowid;
CREATE TEMP VIEW sys_indexes AS SELECT substr(i.name, instr(i.name,'$')+1) AS name, t.rowid AS object_id, i.tbl_name AS table_name, i.sql LIKE 'CREATE UNIQUE%' AS is_unique, i.name LIKE 'PK%' AS is_primary_key, 2 AS type, 'NONCLUSTERED' AS type_desc FROM main.sqlite_master i JOIN main.sqlite_master t ON t.type='table' AND t.name=i.tbl_name WHERE i.type='index' AND i.sql IS NOT NULL;
CREATE TEMP VIEW sys_stats AS SELECT name, object_id, 0 AS stats_id, 0 AS user_created, 1 AS auto_created FROM sys_indexes WHERE 0;
CREATE TEMP VIEW sys_columns AS SELECT p.name, t.object_id, p.cid+1 AS column_id, TNAME(p.type) AS type_name, TLEN(p.type) AS max_length, NOT p.""notnull"" AS is_nullable FROM sys_objects t JOIN pragma_table_info(t.name) p WHERE t.type IN ('U','V');
CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT DB_NAME() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, CASE type WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM sys_objects WHERE type IN ('U','V');
CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT DB_NAME() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, t.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid+1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, TNAME(p.type) AS DATA_TYPE, TLEN(p.type) AS CHARACTER_MAXIMUM_LENGTH FROM sys_objects t JOIN pragma_table_info(t.name) p WHERE t.type IN ('U','V');"
            k.ExecuteNonQuery()
        End Using
    End Sub

    Function TName(t As String) As String
        Dim b = Regex.Replace(t, "\(.*", "").Trim().ToLowerInvariant()
        Return If(b = "integer", "bigint", If(b = "", "nvarchar", b))
    End Function
    Function TLen(t As String) As Object
        Dim b = TName(t), m = Regex.Match(t, "\(\s*(\d+)")
        If Not Rx(b, "char|text|binary|image") Then Return Nothing
        Return If(m.Success AndAlso Not Rx(b, "text|image"), CLng(G(m, 1)), -1L)
    End Function

    ' ---------- date functions ----------
    Function Unit(p As String) As String
        Select Case p.Trim("'"c, " "c).ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "y"
            Case "quarter", "qq", "q" : Return "q"
            Case "month", "mm", "m" : Return "m"
            Case "week", "wk", "ww" : Return "w"
            Case "hour", "hh" : Return "h"
            Case "minute", "mi", "n" : Return "n"
            Case "second", "ss", "s" : Return "s"
            Case "millisecond", "ms" : Return "ms"
            Case "weekday", "dw" : Return "dw"
            Case Else : Return "d"
        End Select
    End Function
    Function DAdd(p As String, n As Double, d As DateTime) As DateTime
        Select Case Unit(p)
            Case "y" : Return d.AddYears(CInt(n))
            Case "q" : Return d.AddMonths(CInt(n) * 3)
            Case "m" : Return d.AddMonths(CInt(n))
            Case "w" : Return d.AddDays(7 * n)
            Case "h" : Return d.AddHours(n)
            Case "n" : Return d.AddMinutes(n)
            Case "s" : Return d.AddSeconds(n)
            Case "ms" : Return d.AddMilliseconds(n)
            Case Else : Return d.AddDays(n)
        End Select
    End Function
    Function DDiff(p As String, a As DateTime, b As DateTime) As Long
        Select Case Unit(p)
            Case "y" : Return b.Year - a.Year
            Case "q" : Return (b.Year - a.Year) * 4 + (b.Month - 1) \ 3 - (a.Month - 1) \ 3
            Case "m" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
            Case "w" : Return (b.Date - a.Date).Days \ 7
            Case "h" : Return CLng(Math.Floor((b - a).TotalHours))
            Case "n" : Return CLng(Math.Floor((b - a).TotalMinutes))
            Case "s" : Return CLng(Math.Floor((b - a).TotalSeconds))
            Case "ms" : Return CLng((b - a).TotalMilliseconds)
            Case Else : Return (b.Date - a.Date).Days
        End Select
    End Function
    Function DPart(p As String, d As DateTime) As Long
        Select Case Unit(p)
            Case "y" : Return d.Year
            Case "q" : Return (d.Month + 2) \ 3
            Case "m" : Return d.Month
            Case "h" : Return d.Hour
            Case "n" : Return d.Minute
            Case "s" : Return d.Second
            Case "ms" : Return d.Millisecond
            Case "dw" : Return d.DayOfWeek + 1
            Case "w" : Return d.DayOfYear \ 7 + 1
            Case Else : Return d.Day
        End Select
    End Function

    ' ---------- text: literals, statements ----------
    ''' <summary>Drops comments and replaces each 'literal' by a \x01n\x02 marker, so regexes never touch literals.</summary>
    Function Protect(sql As String, lits As List(Of String)) As String
        Dim sb As New StringBuilder, i = 0
        While i < sql.Length
            Dim c = sql(i), nx = If(i + 1 < sql.Length, sql(i + 1), " "c)
            If c = "'"c Then
                Dim v As New StringBuilder, j = i + 1
                While j < sql.Length AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= sql.Length OrElse sql(j + 1) <> "'"c))
                    v.Append(sql(j)) : j += If(sql(j) = "'"c, 2, 1)
                End While
                Dim n = sb.Length
                If n > 0 AndAlso Char.ToUpperInvariant(sb(n - 1)) = "N"c AndAlso (n = 1 OrElse Not (Char.IsLetterOrDigit(sb(n - 2)) OrElse sb(n - 2) = "_"c)) Then sb.Length -= 1
                sb.Append(ChrW(1)).Append(lits.Count).Append(ChrW(2))
                lits.Add(v.ToString()) : i = j + 1
            ElseIf c = "-"c AndAlso nx = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2) : sb.Append(" "c)
            ElseIf c = "["c Then
                Dim e = sql.IndexOf("]"c, i)
                If e < 0 Then e = sql.Length - 1
                sb.Append(sql, i, e - i + 1) : i = e + 1
            Else
                sb.Append(c) : i += 1
            End If
        End While
        Return sb.ToString()
    End Function
    Function Restore(c As String, lits As List(Of String)) As String
        Return Regex.Replace(c, "\x01(\d+)\x02", Function(m) "'" & lits(CInt(G(m, 1))).Replace("'", "''") & "'")
    End Function

    ''' <summary>Splits on top-level commas.</summary>
    Function Args(s As String) As List(Of String)
        Dim r As New List(Of String), d = 0, st = 0
        For i = 0 To s.Length - 1
            Select Case s(i)
                Case "("c : d += 1
                Case ")"c : d -= 1
                Case ","c : If d = 0 Then r.Add(s.Substring(st, i - st).Trim()) : st = i + 1
            End Select
        Next
        r.Add(s.Substring(st).Trim())
        r.RemoveAll(Function(k) k = "")
        Return r
    End Function

    ReadOnly KwSplit As New Regex("\G[ \t\r]*(?:(?:INSERT|UPDATE|DELETE|CREATE|DROP|ALTER|EXEC|EXECUTE|TRUNCATE|PRINT|DECLARE|DBCC|USE|GRANT|IF|RETURN|COMMIT|ROLLBACK|WHILE|RAISERROR)\b|BEGIN\s+TRAN|SET\s+(?:@|\w+\s+(?:ON|OFF)\b)|(?:BEGIN|END)[ \t\r]*(?=\n|$)|(SELECT\b|WITH\s+\w+\s+AS\b))", RegexOptions.IgnoreCase)
    ReadOnly BodyKw As New Regex("\G(?:INSERT|UPDATE|DELETE|DROP|CREATE|ALTER|EXEC|EXECUTE|PRINT|SET|RETURN|TRUNCATE|SELECT|BEGIN|DECLARE|RAISERROR|IF)\b", RegexOptions.IgnoreCase)

    ''' <summary>Splits a batch into statements: on ';' and before a line that starts a new statement.</summary>
    Function SplitStmts(code As String) As List(Of String)
        Dim res As New List(Of String)
        If Rx(code, "^\s*(CREATE|ALTER)\s+(OR\s+ALTER\s+)?(PROC|PROCEDURE|VIEW|TRIGGER|FUNCTION)\b") Then res.Add(code) : Return res
        code = Rep(code, "\bSET\s+FMTONLY\s+(ON|OFF)\b", ";SET FMTONLY $1;")
        Dim depth = 0, st = 0, br = False
        For i = 0 To code.Length - 1
            Dim c = code(i)
            If br Then
                br = c <> "]"c
            ElseIf c = "["c Then
                br = True
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf depth <= 0 AndAlso (c = ";"c OrElse (c = vbLf AndAlso Cut(code, i + 1, code.Substring(st, i - st)))) Then
                res.Add(code.Substring(st, i - st)) : st = i + 1
            End If
        Next
        res.Add(code.Substring(st))
        res.RemoveAll(Function(k) k.Trim() = "")
        For k = 0 To res.Count - 1
            While k + 1 < res.Count AndAlso Rx(res(k), "^\s*IF\b") AndAlso Not IfDone(res(k))
                res(k) &= vbLf & res(k + 1) : res.RemoveAt(k + 1)
            End While
            If k + 1 >= res.Count Then Exit For
        Next
        Return res
    End Function
    Function Cut(code As String, pos As Integer, cur As String) As Boolean
        If cur.Trim() = "" Then Return False
        Dim m = KwSplit.Match(code, pos)
        If Not m.Success Then Return False
        Return Not m.Groups(1).Success OrElse Not Rx(cur.Trim(), "^(INSERT\b(?!.*\b(VALUES|SELECT)\b)|WITH\b|IF\b)|\b(UNION|ALL|EXCEPT|INTERSECT|AS)$")
    End Function
    ''' <summary>Where the statement governed by an IF starts (-1 if not in the text yet).</summary>
    Function IfBody(t As String) As Integer
        Dim depth = 0, i = t.IndexOf("IF", StringComparison.OrdinalIgnoreCase) + 2
        While i < t.Length
            Dim c = t(i), p = t(i - 1)
            If c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf depth = 0 AndAlso Not (Char.IsLetterOrDigit(p) OrElse p = "_"c OrElse p = "@"c) AndAlso BodyKw.IsMatch(t, i) Then
                Return i
            End If
            i += 1
        End While
        Return -1
    End Function
    Function IfDone(t As String) As Boolean
        Dim b = IfBody(t)
        If b < 0 Then Return False
        If Not Rx(t.Substring(b), "^BEGIN\b(?!\s+TRAN)") Then Return True
        Return Regex.Matches(t, "\bBEGIN\b(?!\s+TRAN)", RegexOptions.IgnoreCase).Count <= Regex.Matches(t, "^\s*END\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Count
    End Function

    ' ---------- translation ----------
    ReadOnly Rules As (Regex, String)() = {
        (Rg("(?:\[dbo\]|\bdbo)\s*\.\s*"), ""), (Rg("\bmaster\s*\.\s*\.?\s*(?=\[?sys)"), ""), (Rg("\bsysdatabases\b"), "sys_databases"),
        (Rg("(?:\[sys\]|\bsys)\s*\.\s*\[?(\w+)\]?"), "sys_$1"),
        (Rg("(?:\[INFORMATION_SCHEMA\]|\bINFORMATION_SCHEMA)\s*\.\s*\[?(\w+)\]?"), "INFORMATION_SCHEMA_$1"),
        (Rg("@@trancount\b|@@ERROR\b"), "0"), (Rg("@@VERSION\b"), "'Microsoft SQL Server 2019 (SQLite stand-in)'"),
        (Rg("@@ROWCOUNT\b"), "changes()"), (Rg("@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)"), "last_insert_rowid()"),
        (Rg("@@SPID\b"), "51"), (Rg("@@SERVERNAME\b"), "'SQLSTUB'"), (Rg("\bISNULL\s*\("), "IFNULL("),
        (Rg("\bCOLLATE\s+\w+"), ""), (Rg("\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)"), ""),
        (Rg("\b(GETUTCDATE|SYSDATETIME|CURRENT_TIMESTAMP)\b(\s*\(\s*\))?"), "GETDATE()"),
        (Rg("^\s*TRUNCATE\s+TABLE\b"), "DELETE FROM"), (Rg("^\s*INSERT\s+(?!INTO\b)"), "INSERT INTO "),
        (Rg("(\x01\d+\x02)\s*\+(?!=)"), "$1 ||"), (Rg("\+\s*(?=\x01)"), "|| ")}

    ''' <summary>Rewrites each call NAME(args) with f(args).</summary>
    Function Fn(c As String, name As String, f As Func(Of List(Of String), String)) As String
        Dim rx As New Regex("\b" & name & "\s*\(", RegexOptions.IgnoreCase), start = 0
        Do
            Dim m = rx.Match(c, start)
            If Not m.Success Then Return c
            Dim d = 0, i = m.Index + m.Length
            While i < c.Length AndAlso Not (c(i) = ")"c AndAlso d = 0)
                If c(i) = "("c Then d += 1
                If c(i) = ")"c Then d -= 1
                i += 1
            End While
            If i >= c.Length Then Return c
            Dim inner = c.Substring(m.Index + m.Length, i - m.Index - m.Length)
            c = c.Substring(0, m.Index) & f(Args(inner)) & c.Substring(i + 1)
            start = m.Index + 1
        Loop
    End Function
    Function Conv(e As String, t As String) As String
        Dim b = Regex.Replace(t, "[\[\]\s]|\(.*", "").ToLowerInvariant(), sc = Regex.Match(t, ",\s*(\d+)")
        If b = "date" Then Return $"DTD({e})"
        If b.Contains("date") Then Return $"DT({e})"
        If Rx(b, "char|text|uniqueidentifier") Then Return $"CAST({e} AS TEXT)"
        If Rx(b, "int|^bit$") Then Return $"CAST({e} AS INTEGER)"
        If b.Contains("binary") Then Return $"CAST({e} AS BLOB)"
        If sc.Success OrElse b.Contains("money") Then Return $"ROUND(CAST({e} AS REAL),{If(sc.Success, G(sc, 1), "4")})"
        Return $"CAST({e} AS REAL)"
    End Function
    ''' <summary>SELECT TOP n ... becomes ... LIMIT n at the end of that SELECT.</summary>
    Function FixTop(c As String) As String
        Do
            Dim m = M1(c, "\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*([^()]+?)\s*\)|(\d+))(\s+PERCENT)?(\s+WITH\s+TIES)?")
            If Not m.Success Then Return c
            Dim d = 0, e = m.Index + m.Length
            While e < c.Length AndAlso Not (c(e) = ")"c AndAlso d = 0)
                If c(e) = "("c Then d += 1
                If c(e) = ")"c Then d -= 1
                e += 1
            End While
            Dim lim = If(m.Groups(4).Success, "", " LIMIT " & G(m, 2) & G(m, 3))
            c = c.Substring(0, m.Index) & "SELECT " & G(m, 1) & c.Substring(m.Index + m.Length, e - m.Index - m.Length) & lim & c.Substring(e)
        Loop
    End Function

    ''' <summary>T-SQL statement (literals protected) to SQLite.</summary>
    Function Tr(c As String) As String
        For Each r In Rules
            c = r.Item1.Replace(c, r.Item2)
        Next
        c = Fn(c, "CONVERT", Function(a) Conv(a(1), a(0)))
        c = Fn(c, "CAST", Function(a)
                              Dim k = M1(a(0), "^(.*)\s+AS\s+(.+)$")
                              Return If(k.Success, Conv(G(k, 1), G(k, 2)), "CAST(" & a(0) & ")")
                          End Function)
        c = Fn(c, "CHARINDEX", Function(a) $"instr({a(1)},{a(0)})")
        c = Fn(c, "LEFT", Function(a) $"substr({a(0)},1,{a(1)})")
        c = Fn(c, "RIGHT", Function(a) $"substr({a(0)},-({a(1)}))")
        c = Fn(c, "OBJECT_ID", Function(a) $"(SELECT object_id FROM sys_objects WHERE name=OBJNAME({a(0)}) COLLATE NOCASE)")
        c = Fn(c, "OBJECT_NAME", Function(a) $"(SELECT name FROM sys_objects WHERE object_id=({a(0)}))")
        For Each f In {"DATEADD", "DATEDIFF", "DATEPART"}
            c = Fn(c, f, Function(a) $"{f}_('{a(0)}',{String.Join(",", a.Skip(1))})")
        Next
        ' DELETE [TOP(n)] alias FROM table alias JOIN ... -> delete by rowid
        Dim m = M1(c, "^\s*DELETE\s+(?:TOP\s*\(?\s*(\w+)\s*\)?\s+)?(?:FROM\s+)?(" & OB & ")\s+FROM\s+(.+)$")
        If m.Success Then
            Dim al = Nm(G(m, 2)), tm = M1(G(m, 3), "(?:^|JOIN\s+|,\s*)(" & OB & ")\s+(?:AS\s+)?\[?" & Regex.Escape(al) & "\]?(?=\s|,|$)")
            Return $"DELETE FROM [{If(tm.Success, Nm(G(tm, 1)), al)}] WHERE rowid IN (SELECT [{al}].rowid FROM {G(m, 3)}{If(m.Groups(1).Success, " LIMIT " & G(m, 1), "")})"
        End If
        m = M1(c, "^\s*DELETE\s+TOP\s*\(?\s*(\w+)\s*\)?\s+(?:FROM\s+)?(" & OB & ")(.*)$")
        If m.Success Then Return $"DELETE FROM {G(m, 2)} WHERE rowid IN (SELECT rowid FROM {G(m, 2)}{G(m, 3)} LIMIT {G(m, 1)})"
        c = Rep(c, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ")
        ' UPDATE t SET ... FROM t AS a [INNER JOIN s ON cond] [WHERE w] -> UPDATE t AS a SET ... FROM s WHERE cond AND w
        m = M1(c, "^\s*UPDATE\s+(" & OB & ")\s+SET\s+(.+?)\s+FROM\s+(" & OB & ")(?:\s+(?:AS\s+)?(?!(?:INNER|LEFT|JOIN|WHERE)\b)([\w\[\]]+))?(?:\s+(?:INNER\s+)?JOIN\s+(.+?)\s+ON\s+(.+?))?(?:\s+WHERE\s+(.+))?\s*$")
        If m.Success AndAlso (Nm(G(m, 1)).Equals(Nm(G(m, 3)), StringComparison.OrdinalIgnoreCase) OrElse Nm(G(m, 1)).Equals(Nm(G(m, 4)), StringComparison.OrdinalIgnoreCase)) Then
            Dim w = {G(m, 6), G(m, 7)}.Where(Function(k) k <> "").Select(Function(k) "(" & k & ")")
            c = $"UPDATE {G(m, 3)}{If(G(m, 4) <> "", " AS " & G(m, 4), "")} SET {Rep(G(m, 2), "(^|,)\s*[\w\[\]]+\.([\w\[\]]+)\s*=", "$1 $2 =")}{If(G(m, 5) <> "", " FROM " & G(m, 5), "")}{If(w.Any(), " WHERE " & String.Join(" AND ", w), "")}"
        End If
        m = M1(c, "^\s*SELECT\s+(.+?)\s+INTO\s+(" & OB & ")\s+FROM\s+(.+)$")
        If m.Success Then c = $"CREATE TABLE {G(m, 2)} AS SELECT {G(m, 1)} FROM {G(m, 3)}"
        Return FixTop(c)
    End Function

    ''' <summary>DDL details: no CLUSTERED / WITH (...) / ON [PRIMARY], plain type names, case-insensitive text.</summary>
    Function Ddl(c As String) As String
        c = Rep(c, "\b(NON)?CLUSTERED\b|\bNOT\s+FOR\s+REPLICATION\b|\bROWGUIDCOL\b|\b(TEXTIMAGE_)?ON\s+\[?PRIMARY\]?|\bWITH\s*\((?:[^()]|\([^()]*\))*\)", "")
        c = Rep(c, "(?<=[\]\w""]\s+)\[(bigint|int|smallint|tinyint|bit|decimal|numeric|money|smallmoney|float|real|datetime|datetime2|date|time|smalldatetime|nvarchar|varchar|nchar|char|ntext|text|varbinary|binary|image|uniqueidentifier|xml|timestamp)\]", "$1")
        c = Rep(c, "\(\s*max\s*\)", "(-1)")
        Return Rep(c, "(?<![\[\w])(n?(?:var)?char)\b(\s*\(\s*-?\d+\s*\))?(?![\]\w])", "$1$2 COLLATE NOCASE")
    End Function

    ' ---------- running ----------
    Sub Batch(s As Session, sql As String, prm As Dictionary(Of String, Object), Optional inProc As Boolean = False)
        Dim lits As New List(Of String), code = Protect(sql, lits)
        RunList(New Ctx With {.S = s, .L = lits, .P = If(prm, NewVars()), .Tok = If(inProc, &HFF, &HFD)}, SplitStmts(code))
    End Sub

    Function RunList(x As Ctx, list As List(Of String)) As Boolean
        For Each st In list
            Try
                If Not Stmt(x, st) Then Return False
            Catch e As StopEx
                Throw
            Catch e As Exception
                Dim er = If(TypeOf e Is SqlErr, DirectCast(e, SqlErr), MapErr(x, e))
                x.S.W.Msg(False, er.Num, 16, er.Message) : x.S.W.Done(x.Tok, 2, 0, 0)
                If Array.IndexOf(Soft, er.Num) < 0 Then Throw New StopEx()
            End Try
        Next
        Return True
    End Function

    Function Eval(x As Ctx, e As String) As Object
        e = e.Trim()
        Dim m = Regex.Match(e, "^\x01(\d+)\x02$")
        If m.Success Then Return x.L(CInt(G(m, 1)))
        If Regex.IsMatch(e, "^@\w+$") Then Return Var(x, e.Substring(1))
        Dim r = Run(x, Tr("SELECT " & e), False)
        Return If(r.Count = 0 OrElse Nul(r(0)(0)), Nothing, r(0)(0))
    End Function

    Sub Done(x As Ctx)
        x.S.W.Done(x.Tok, 0, 0, 0)
    End Sub

    ''' <summary>Runs one statement; False for RETURN.</summary>
    Function Stmt(x As Ctx, st As String) As Boolean
        Dim t = st.Trim().TrimEnd(";"c).Trim(), s = x.S, c = s.Db.Conn, m As Match
        If t = "" OrElse Rx(t, "^(BEGIN|END|GO|BEGIN\s+TRY|END\s+TRY)$") Then Return True
        If Rx(t, "^SET\s+(?!@)\w+") Then
            If Rx(t, "^SET\s+FMTONLY\s") Then s.FmtOnly = Rx(t, "ON$")
            Return True
        End If
        m = M1(t, "^USE\s+(\S+)$")
        If m.Success Then
            Dim d = Catalog.Get(Nm(G(m, 1)))
            If d Is Nothing Then Throw New SqlErr(911, $"Database '{Nm(G(m, 1))}' does not exist. Make sure that the name is entered correctly.")
            s.Db = d : s.W.Env(1, W.Bv(d.Name), W.Bv(d.Name)) : Done(x) : Return True
        End If
        If Rx(t, "^PRINT\s") Then s.W.Msg(True, 0, 0, Str(Eval(x, t.Substring(6)))) : Return True
        If Rx(t, "^RETURN\b") Then Return False
        m = M1(t, "^(?:RAISERROR\s*\(\s*(.+?)\s*,\s*(\d+)|THROW\s+\d+\s*,\s*(.+?)\s*,)")
        If m.Success Then
            Dim msg = Str(Eval(x, G(m, 1) & G(m, 3)))
            If m.Groups(2).Success AndAlso CInt(G(m, 2)) <= 10 Then s.W.Msg(True, 50000, 0, msg) : Return True
            Throw New SqlErr(50000, msg)
        End If
        m = M1(t, "^DECLARE\s+(.*)$")
        If m.Success Then
            For Each p In Args(G(m, 1))
                Dim pm = M1(p, "^@(\w+)\s+(?:AS\s+)?[\w\[\]]+(?:\s*\([^)]*\))?(?:\s*=\s*(.+))?$")
                If pm.Success Then x.P(G(pm, 1)) = If(pm.Groups(2).Success, Eval(x, G(pm, 2)), Nothing)
            Next
            Return True
        End If
        m = M1(t, "^SET\s+@(\w+)\s*=\s*(.+)$")
        If m.Success Then x.P(G(m, 1)) = Eval(x, G(m, 2)) : Return True
        If Rx(t, "^SELECT\s+@\w+\s*=(?!=)") Then
            Dim names As New List(Of String)
            Dim qq = Regex.Replace(t, "(?<=^SELECT\s+|,\s*)@(\w+)\s*=(?!=)", Function(k)
                                                                              names.Add(G(k, 1)) : Return ""
                                                                          End Function, IC)
            Dim rows = Run(x, Tr(qq), False)
            If rows.Count > 0 Then
                For i = 0 To names.Count - 1 : x.P(names(i)) = rows(rows.Count - 1)(i) : Next
            End If
            Return True
        End If
        If Rx(t, "^IF\b") Then
            Dim b = IfBody(t)
            If b < 0 Then Throw New SqlErr(102, "Incorrect syntax near the end of the IF statement.")
            If ToLong(Eval(x, "CASE WHEN " & t.Substring(2, b - 2) & " THEN 1 ELSE 0 END")) = 0 Then Return True
            m = M1(t.Substring(b), "^BEGIN\b(?!\s+TRAN)(.*)\bEND$")
            Return If(m.Success, RunList(x, SplitStmts(G(m, 1))), Stmt(x, t.Substring(b)))
        End If
        m = M1(t, "^(BEGIN|COMMIT|ROLLBACK)\b")
        If m.Success Then Tran(s, G(m, 1).ToUpperInvariant()) : Done(x) : Return True
        If Rx(t, "^(CREATE|ALTER)\s+(OR\s+ALTER\s+)?PROC") Then
            m = M1(t, "^(CREATE|ALTER)\s+(OR\s+ALTER\s+)?PROC(?:EDURE)?\s+(" & OB & ")")
            Dim name = Nm(G(m, 3))
            If G(m, 1).ToUpper() = "CREATE" AndAlso Not m.Groups(2).Success AndAlso Q(c, "SELECT 1 FROM __proc WHERE name=@p0", name) IsNot Nothing Then Throw New SqlErr(2714, $"There is already an object named '{name}' in the database.")
            Q(c, "INSERT OR REPLACE INTO __proc(name, def) VALUES(@p0, @p1)", name, Restore(t, x.L))
            Done(x) : Return True
        End If
        m = M1(t, "^DROP\s+PROC(?:EDURE)?\s+(IF\s+EXISTS\s+)?(.+)$")
        If m.Success Then
            For Each a In Args(G(m, 2))
                If Q(c, "SELECT 1 FROM __proc WHERE name=@p0", Nm(a)) Is Nothing AndAlso Not m.Groups(1).Success Then Throw New SqlErr(3701, $"Cannot drop the procedure '{Nm(a)}', because it does not exist or you do not have permission.")
                Q(c, "DELETE FROM __proc WHERE name=@p0", Nm(a))
            Next
            Done(x) : Return True
        End If
        If Rx(t, "^EXEC(UTE)?\b|^(?!(SELECT|WITH|VALUES|DELETE|UPDATE|INSERT)\b)[\w\[\]\.]+($|\s+(@\w+\s*=|\x01))") Then ExecStmt(x, t) : Return True
        m = M1(t, "^(CREATE|ALTER)\s+(?:OR\s+ALTER\s+)?VIEW\s+(" & OB & ")\s*(?:WITH\s+SCHEMABINDING\s+)?AS\s+(.*)$")
        If m.Success Then
            If G(m, 1).ToUpper() = "ALTER" OrElse Rx(t, "^CREATE\s+OR\s+ALTER") Then Q(c, $"DROP VIEW IF EXISTS [{Nm(G(m, 2))}]")
            Run(x, $"CREATE VIEW [{Nm(G(m, 2))}] AS " & Tr(G(m, 3))) : Return True
        End If
        If Rx(t, "^(CREATE|ALTER|DROP)\s+(TRIGGER|FUNCTION|TYPE|SCHEMA|USER|LOGIN|ROLE|STATISTICS|SYNONYM)\b|^(GRANT|DENY|REVOKE|ALTER\s+INDEX|CHECKPOINT|WAITFOR)\b") Then Done(x) : Return True
        m = M1(t, "^ALTER\s+DATABASE\s+(\[(?:[^\]]|\]\])+\]|\S+)\s+SET\s+(\w+)(?:\s+(ON|OFF)\b)?")
        If m.Success Then AlterDb(Nm(G(m, 1)), G(m, 2).ToUpperInvariant(), G(m, 3).ToUpperInvariant()) : Done(x) : Return True
        m = M1(t, "^DBCC\s+(\w+)\s*(?:\((.*)\))?")
        If m.Success Then Dbcc(x, G(m, 1).ToUpperInvariant(), Args(G(m, 2))) : Return True
        m = M1(t, "^UPDATE\s+STATISTICS\s+(" & OB & ")")
        If m.Success Then Run(x, $"ANALYZE [{Nm(G(m, 1))}]") : Return True
        m = M1(t, "^ALTER\s+TABLE\s+(" & OB & ")\s+(.*)$")
        If m.Success Then AlterTable(x, Nm(G(m, 1)), G(m, 2)) : Done(x) : Return True
        m = M1(t, "^DROP\s+TABLE\s+(IF\s+EXISTS\s+)?(.*)$")
        If m.Success Then DropTable(x, m.Groups(1).Success, G(m, 2)) : Done(x) : Return True
        m = M1(t, "^CREATE\s+TABLE\s+(" & OB & ")")
        If m.Success Then CreateTable(x, Nm(G(m, 1)), t) : Return True
        m = M1(t, "^CREATE\s+(UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\s+(\S+)\s+ON\s+(" & OB & ")\s*\(([^)]*)\)")
        If m.Success Then
            Dim tbl = Nm(G(m, 3)), ixn = Nm(G(m, 2)), other = Str(Q(c, "SELECT tbl_name FROM sqlite_master WHERE type='index' AND name=@p0 COLLATE NOCASE", ixn))
            If other <> "" AndAlso Not other.Equals(tbl, StringComparison.OrdinalIgnoreCase) Then ixn = tbl & "$" & ixn
            Run(x, $"CREATE {G(m, 1)}INDEX [{ixn}] ON [{tbl}] ({G(m, 4)})") : Return True
        End If
        m = M1(t, "^DROP\s+INDEX\s+(IF\s+EXISTS\s+)?(" & OB & ")(?:\s+ON\s+(" & OB & "))?")
        If m.Success Then DropIndex(x, m.Groups(1).Success, G(m, 2), G(m, 3)) : Done(x) : Return True
        m = M1(t, "^insert\s+bulk\s+(" & OB & ")")
        If m.Success Then s.BulkTable = Nm(G(m, 1)) : Done(x) : Return True
        Run(x, Tr(t))
        Return True
    End Function

    ''' <summary>Runs one SQLite statement and sends its result set, or its row count for INSERT/UPDATE/DELETE.</summary>
    Function Run(x As Ctx, code As String, Optional send As Boolean = True) As List(Of Object())
        Dim s = x.S, rows As New List(Of Object())
        Using k = s.Db.Conn.CreateCommand()
            k.CommandText = Restore(code, x.L)
            For Each pm As Match In Regex.Matches(code, "@\w+")
                If Not k.Parameters.Contains(pm.Value) Then k.Parameters.AddWithValue(pm.Value, ToDb(Var(x, pm.Value.Substring(1))))
            Next
            Try
                Using r = k.ExecuteReader()
                    If r.FieldCount = 0 Then
                        Dim dml = Rx(code, "^\s*(INSERT|UPDATE|DELETE|REPLACE)\b")
                        If send Then s.W.Done(x.Tok, If(dml, &H10, 0), If(dml, &HC3, 0), Math.Max(0, r.RecordsAffected))
                        Return rows
                    End If
                    Dim names(r.FieldCount - 1) As String, sch As DataTable = Nothing
                    For i = 0 To names.Length - 1 : names(i) = r.GetName(i) : Next
                    Dim has = Not (send AndAlso s.FmtOnly) AndAlso r.Read()
                    Try
                        sch = r.GetSchemaTable()
                    Catch
                    End Try
                    While has
                        Dim v(names.Length - 1) As Object
                        r.GetValues(v) : rows.Add(v) : has = r.Read()
                    End While
                    If send Then
                        Dim cols = MakeCols(x, names, sch, rows)
                        s.W.Meta(cols)
                        For Each v In rows : s.W.Row(cols, v) : Next
                        s.W.Done(x.Tok, &H10, &HC1, rows.Count)
                    End If
                End Using
            Catch e As SqliteException
                Throw MapErr(x, e, code)
            End Try
        End Using
        Return rows
    End Function

    ''' <summary>TDS column types: from the declared column type, else from the values.</summary>
    Function MakeCols(x As Ctx, names As String(), sch As DataTable, rows As List(Of Object())) As List(Of Col)
        Dim cols As New List(Of Col)
        For i = 0 To names.Length - 1
            Dim decl = "", c As New Col With {.Name = names(i)}, ci = i
            If sch IsNot Nothing Then
                Dim sr = sch.Rows(i), bt = Str(sr("BaseTableName"))
                If bt <> "" Then
                    Dim sn = Str(sr("BaseCatalogName"))
                    decl = Str(Q(x.S.Db.Conn, "SELECT type FROM pragma_table_info(@p0, @p2) WHERE name=@p1 COLLATE NOCASE", bt, Str(sr("BaseColumnName")), If(sn = "", "main", sn)))
                    c.Ident = decl = "INTEGER" AndAlso sr("IsAutoIncrement").Equals(True)
                End If
            End If
            Dim vals = rows.Select(Function(v) v(ci)).Where(Function(v) Not Nul(v)).ToList()
            Dim first = vals.FirstOrDefault(), longest = vals.Select(Function(v) If(TypeOf v Is Byte(), DirectCast(v, Byte()).Length, Str(v).Length)).DefaultIfEmpty(0).Max()
            Dim d = decl.ToLowerInvariant().Replace(" ", ""), lm = Regex.Match(d, "\((-?\d+|max)(?:,(\d+))?\)"), b = Regex.Replace(d, "\(.*", "")
            If b = "" Then b = If(TypeOf first Is Long, "bigint", If(TypeOf first Is Double, "float", If(TypeOf first Is Byte(), "varbinary", If(vals.Count > 0 AndAlso vals.All(Function(v) Regex.IsMatch(Str(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")), "datetime", "nvarchar"))))
            Dim n1 = If(lm.Success AndAlso G(lm, 1) <> "max", CInt(G(lm, 1)), -1)
            Select Case b
                Case "integer", "bigint", "int", "smallint", "tinyint"
                    c.T = &H26 : c.L = If(b = "int", 4, If(b = "smallint", 2, If(b = "tinyint", 1, 8)))
                Case "bit" : c.T = &H68 : c.L = 1
                Case "float", "double", "real" : c.T = &H6D : c.L = If(b = "real", 4, 8)
                Case "decimal", "numeric", "money", "smallmoney"
                    c.T = &H6A : c.P = If(b = "money", 19, If(b = "smallmoney", 10, If(n1 > 0, Math.Min(n1, 38), 18)))
                    c.S = If(b.EndsWith("money"), 4, If(lm.Groups(2).Success, CInt(G(lm, 2)), 0))
                    c.L = 17
                Case "datetime", "date", "smalldatetime", "datetime2" : c.T = &H6F : c.L = 8
                Case "varbinary", "binary", "image", "blob", "timestamp", "rowversion"
                    c.T = &HA5 : c.L = If(longest > 8000 OrElse lm.Success AndAlso n1 < 0 OrElse b = "image", &HFFFF, If(n1 > 0, n1, 8000))
                Case Else
                    c.T = &HE7 : c.L = If(longest > 4000 OrElse lm.Success AndAlso n1 < 0 OrElse b.Contains("text"), &HFFFF, If(n1 > 0, Math.Min(n1, 4000) * 2, 8000))
            End Select
            cols.Add(c)
        Next
        Return cols
    End Function

    ''' <summary>SQLite error to SQL Server's number and wording.</summary>
    Function MapErr(x As Ctx, e As Exception, Optional code As String = "", Optional vals As Dictionary(Of String, Object) = Nothing) As SqlErr
        Dim msg = e.Message, m = M1(msg, "^SQLite Error \d+: '(.*)'\.?$")
        If m.Success Then msg = G(m, 1)
        m = M1(msg, "#(\d+)#(.*)$")
        If m.Success Then Return New SqlErr(CInt(G(m, 1)), G(m, 2))
        m = M1(msg, "^no such table: (?:\w+\.)?(.+)$")
        If m.Success Then Return New SqlErr(208, $"Invalid object name '{G(m, 1)}'.")
        m = M1(msg, "^no such (view|index|trigger): (?:\w+\.)?(.+)$")
        If m.Success Then Return New SqlErr(3701, $"Cannot drop the {G(m, 1)} '{G(m, 2)}', because it does not exist or you do not have permission.")
        m = M1(msg, "^no such column: (?:.*\.)?(.+)$")
        If m.Success Then Return New SqlErr(207, $"Invalid column name '{G(m, 1)}'.")
        m = M1(msg, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If m.Success Then Return New SqlErr(515, $"Cannot insert the value NULL into column '{G(m, 2)}', table '{x.S.Db.Name}.dbo.{G(m, 1)}'; column does not allow nulls. INSERT fails.")
        m = M1(msg, "^(?:table|index|view|trigger) \[?(.+?)\]? already exists")
        If m.Success Then Return New SqlErr(2714, $"There is already an object named '{G(m, 1)}' in the database.")
        m = M1(msg, "near ""(.*?)"": syntax error")
        If m.Success Then Return New SqlErr(102, $"Incorrect syntax near '{G(m, 1)}'.")
        If Not Rx(msg, "^UNIQUE constraint failed: \w+\.") Then Return New SqlErr(50000, msg)
        ' duplicate key: primary key (2627) or unique index (2601), with the clashing values
        Dim ks = Regex.Matches(msg, "(\w+)\.(\w+)").Cast(Of Match)().ToList(), tbl = G(ks(0), 1), c = x.S.Db.Conn
        Dim cs = String.Join(",", ks.Select(Function(k) G(k, 2)))
        m = M1(code, "^\s*INSERT\s+INTO\s+\S+\s*\(([^)]*)\)\s*VALUES\s*\((.*)\)\s*$")
        If vals Is Nothing AndAlso m.Success AndAlso Args(G(m, 1)).Count = Args(G(m, 2)).Count Then
            vals = NewVars()
            Dim kn = Args(G(m, 1)), kv = Args(G(m, 2))
            For i = 0 To kn.Count - 1
                vals(Nm(kn(i))) = If(kv(i).StartsWith("@"), Var(x, kv(i).Substring(1)), Regex.Replace(kv(i), "\x01(\d+)\x02", Function(k) x.L(CInt(G(k, 1)))))
            Next
        End If
        Dim key = String.Join(", ", ks.Select(Function(k) If(vals IsNot Nothing AndAlso vals.ContainsKey(G(k, 2)), Str(vals(G(k, 2))), "?")))
        Dim pk = Str(Q(c, "SELECT group_concat(name) FROM (SELECT name FROM pragma_table_info(@p0) WHERE pk > 0 ORDER BY pk)", tbl))
        Dim ix = Str(Q(c, "SELECT l.name FROM pragma_index_list(@p0) l WHERE l.""unique"" AND (SELECT group_concat(name) FROM pragma_index_info(l.name)) = @p1 COLLATE NOCASE", tbl, cs))
        If pk.Equals(cs, StringComparison.OrdinalIgnoreCase) OrElse ix.StartsWith("PK", StringComparison.OrdinalIgnoreCase) Then
            Dim pn = M1(Str(Q(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name=@p0", tbl)), "CONSTRAINT\s+[\[""]?(\w+)[\]""]?\s+PRIMARY\s+KEY")
            Return New SqlErr(2627, $"Violation of PRIMARY KEY constraint '{If(ix.StartsWith("PK", StringComparison.OrdinalIgnoreCase), ix, If(pn.Success, G(pn, 1), "PK_" & tbl))}'. Cannot insert duplicate key in object 'dbo.{tbl}'. The duplicate key value is ({key}).")
        End If
        Return New SqlErr(2601, $"Cannot insert duplicate key row in object 'dbo.{tbl}' with unique index '{ix}'. The duplicate key value is ({key}).")
    End Function

    ' ---------- procedures ----------
    Sub ExecStmt(x As Ctx, t As String)
        Dim m = M1(t, "^EXEC(?:UTE)?\s*\((.*)\)$")
        If m.Success Then
            Batch(x.S, Str(Eval(x, G(m, 1))), x.P, True)
        Else
            m = M1(t, "^(?:EXEC(?:UTE)?\s+)?(?:@\w+\s*=\s*)?(" & OB & ")\s*(.*)$")
            Dim al As New List(Of KeyValuePair(Of String, Object))
            For Each a In Args(G(m, 2))
                Dim am = M1(Rep(a, "\s+(OUT|OUTPUT)$", ""), "^(?:@(\w+)\s*=\s*)?(.+)$"), e = G(am, 2).Trim()
                If Rx(e, "^DEFAULT$") Then Continue For
                al.Add(New KeyValuePair(Of String, Object)(G(am, 1), If(Rx(e, "^([a-z_][\w\-]*|\[.*\])$") AndAlso Not Rx(e, "^NULL$"), Nm(e), Eval(x, e))))
            Next
            CallProc(x.S, Nm(G(m, 1)), al)
        End If
        Done(x)
    End Sub

    Sub CallProc(s As Session, name As String, av As List(Of KeyValuePair(Of String, Object)))
        Dim a0 = If(av.Count > 0, av(0).Value, Nothing)
        Dim x As New Ctx With {.S = s, .L = New List(Of String), .P = NewVars(), .Tok = &HFF}
        Select Case name.ToLowerInvariant()
            Case "sp_executesql"
                For Each kv In av.Skip(2) : x.P(kv.Key) = kv.Value : Next
                Batch(s, Str(a0), x.P, True)
            Case "sp_resetstatus"
                Q(Catalog.Master().Conn, "UPDATE databases SET state=0, state_desc='ONLINE' WHERE name=@p0", Str(a0))
            Case "sp_tablecollations_100", "sp_tablecollations_90"
                x.L.Add(Nm(Str(a0)))
                Run(x, "SELECT cid+1 AS colid, name, NULL AS tds_collation_100, NULL AS collation_name FROM pragma_table_info(" & ChrW(1) & "0" & ChrW(2) & ")")
            Case "sp_updatestats", "sp_recompile", "sp_refreshview"
            Case Else
                Dim def = Str(Q(s.Db.Conn, "SELECT def FROM __proc WHERE name=@p0", name))
                If def = "" Then Throw New SqlErr(2812, $"Could not find stored procedure '{name}'.")
                Dim code = Protect(def, x.L), i = 0
                Dim m = M1(code, "^\s*(?:CREATE|ALTER)\s+(?:OR\s+ALTER\s+)?PROC(?:EDURE)?\s+" & OB & "\s*(.*?)\bAS\b(.*)$")
                Dim ps = G(m, 1).Trim()
                If ps.StartsWith("(") AndAlso ps.EndsWith(")") Then ps = ps.Substring(1, ps.Length - 2)
                For Each pd In Args(ps)
                    Dim pm = M1(pd, "^@(\w+)\s+(?:AS\s+)?[\w\[\]]+(?:\s*\([^)]*\))?(?:\s*=\s*(.+?))?(?:\s+(?:OUT|OUTPUT|READONLY))?$")
                    If Not pm.Success Then Continue For
                    Dim pn = G(pm, 1), kv = av.FirstOrDefault(Function(k) pn.Equals(k.Key, StringComparison.OrdinalIgnoreCase))
                    If kv.Key Is Nothing AndAlso i < av.Count AndAlso av(i).Key = "" Then kv = av(i)
                    x.P(pn) = If(kv.Key IsNot Nothing, kv.Value, If(pm.Groups(2).Success, Eval(x, G(pm, 2)), Nothing))
                    i += 1
                Next
                Dim bm = M1(G(m, 2), "^\s*BEGIN\b(?!\s+TRAN)(.*)\bEND\s*;?\s*$")
                RunList(x, SplitStmts(If(bm.Success, G(bm, 1), G(m, 2))))
        End Select
    End Sub

    ''' <summary>An RPC request: sp_executesql or a stored procedure with named parameters.</summary>
    Sub Rpc(s As Session, name As String, av As List(Of KeyValuePair(Of String, Object)))
        Dim st = 0
        Try
            CallProc(s, Nm(name), av)
        Catch e As StopEx
            st = 2
        Catch e As SqlErr
            s.W.Msg(False, e.Num, 16, e.Message) : st = 2
        End Try
        s.W.B(&H79) : s.W.I32(0) : s.W.Done(&HFE, st, 0, 0)
    End Sub

    Sub Tran(s As Session, cmd As String)
        Dim d = s.Db
        If cmd = "BEGIN" Then
            If d.TranOwner Is Nothing Then Q(d.Conn, "BEGIN") : d.TranOwner = s
        ElseIf d.TranOwner Is s Then
            d.TranOwner = Nothing
            Try
                Q(d.Conn, If(cmd = "COMMIT", "COMMIT", "ROLLBACK"))
            Catch
            End Try
        End If
    End Sub

    ' ---------- DDL and catalog ----------
    Sub CreateTable(x As Ctx, tbl As String, t As String)
        Dim fks As New List(Of Match)
        Dim c = Regex.Replace(Ddl(Tr(t)), ",\s*CONSTRAINT\s+(\S+)\s+FOREIGN\s+KEY\s*\(([^)]*)\)\s*REFERENCES\s+(" & OB & ")\s*\(([^)]*)\)(\s+ON\s+(DELETE|UPDATE)\s+(CASCADE|NO\s+ACTION|SET\s+NULL|SET\s+DEFAULT))*",
                              Function(k)
                                  fks.Add(k) : Return ""
                              End Function, IC)
        ' IDENTITY column -> INTEGER PRIMARY KEY AUTOINCREMENT (keeps the primary key's name)
        Dim id = M1(c, "(\[[^\]]+\]|""[^""]+""|\w+)\s+\w+(?:\s*\([^)]*\))?\s+IDENTITY(?:\s*\(\s*\d+\s*,\s*\d+\s*\))?")
        If id.Success Then
            Dim pk = M1(c, ",\s*(?:CONSTRAINT\s+(\S+)\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)"), col = Nm(G(id, 1))
            Dim rp = Rep(id.Value, "\s+IDENTITY.*$", "")
            If Not pk.Success OrElse Nm(Rep(G(pk, 2), "\s+(ASC|DESC)\s*$", "")).Equals(col, StringComparison.OrdinalIgnoreCase) Then
                rp = G(id, 1) & " INTEGER" & If(pk.Groups(1).Success, " CONSTRAINT " & G(pk, 1), "") & " PRIMARY KEY AUTOINCREMENT"
                If pk.Success AndAlso pk.Index > id.Index Then c = c.Remove(pk.Index, pk.Length)
            End If
            c = c.Substring(0, id.Index) & rp & c.Substring(id.Index + id.Length)
        End If
        Run(x, c)
        For Each k In fks
            AddFk(x, tbl, Nm(G(k, 1)), Args(G(k, 2)).Select(AddressOf Nm).ToList(), Nm(G(k, 3)), Args(G(k, 4)).Select(AddressOf Nm).ToList(), False)
        Next
    End Sub

    Sub AlterTable(x As Ctx, tbl As String, rest As String)
        Dim c = x.S.Db.Conn, chk = True, m = M1(rest, "^WITH\s+(CHECK|NOCHECK)\s+(.*)$")
        If m.Success Then chk = G(m, 1).ToUpper() = "CHECK" : rest = G(m, 2)
        If Rx(rest, "^(CHECK|NOCHECK|ENABLE|DISABLE)\s") Then Return
        m = M1(rest, "^ADD\s+CONSTRAINT\s+(\S+)\s+FOREIGN\s+KEY\s*\(([^)]*)\)\s*REFERENCES\s+(" & OB & ")\s*\(([^)]*)\)")
        If m.Success Then AddFk(x, tbl, Nm(G(m, 1)), Args(G(m, 2)).Select(AddressOf Nm).ToList(), Nm(G(m, 3)), Args(G(m, 4)).Select(AddressOf Nm).ToList(), chk) : Return
        m = M1(rest, "^ADD\s+CONSTRAINT\s+(\S+)\s+(?:PRIMARY\s+KEY|UNIQUE)\s*(?:(?:NON)?CLUSTERED\s*)?\(([^)]*)\)")
        If m.Success Then
            If CLng(Q(c, "SELECT count(*) FROM sys_objects WHERE name=@p0 COLLATE NOCASE", Nm(G(m, 1)))) > 0 Then Throw New SqlErr(2714, $"There is already an object named '{Nm(G(m, 1))}' in the database.")
            Q(c, $"CREATE UNIQUE INDEX [{Nm(G(m, 1))}] ON [{tbl}] ({G(m, 2)})") : Return
        End If
        If Rx(rest, "^ADD\s+CONSTRAINT\s") Then Return
        m = M1(rest, "^DROP\s+CONSTRAINT\s+(?:IF\s+EXISTS\s+)?(\S+)")
        If m.Success Then
            Dim n = Nm(G(m, 1))
            If Q(c, "SELECT 1 FROM __fk WHERE name=@p0", n) IsNot Nothing Then
                DropFk(c, n)
            ElseIf Q(c, "SELECT 1 FROM sqlite_master WHERE type='index' AND name=@p0 COLLATE NOCASE", n) IsNot Nothing Then
                Q(c, $"DROP INDEX [{n}]")
            ElseIf Not Rx(Str(Q(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", tbl)), "CONSTRAINT\s+[\[""]?" & Regex.Escape(n) & "\b") Then
                x.S.W.Msg(False, 3728, 16, $"'{n}' is not a constraint.")
                Throw New SqlErr(3727, "Could not drop constraint. See previous errors.")
            End If
            Return
        End If
        m = M1(rest, "^ALTER\s+COLUMN\s+(\S+)\s+\[?(\w+)\]?\s*(\(\s*(?:\d+|max)\s*(?:,\s*\d+\s*)?\))?")
        If m.Success Then AlterColumn(x, tbl, Nm(G(m, 1)), Ddl(G(m, 2) & G(m, 3))) : Return
        m = M1(rest, "^DROP\s+COLUMN\s+(.+)$")
        If m.Success Then
            For Each a In Args(G(m, 1)) : Q(c, $"ALTER TABLE [{tbl}] DROP COLUMN [{Nm(a)}]") : Next
            Return
        End If
        m = M1(rest, "^ADD\s+(.+)$")
        If Not m.Success Then Throw New SqlErr(50000, "ALTER TABLE form not supported by the stand-in: " & rest)
        For Each a In Args(Ddl(Tr(G(m, 1))))
            Q(c, Restore($"ALTER TABLE [{tbl}] ADD COLUMN " & Rep(a, "\s+IDENTITY\s*(\([^)]*\))?", ""), x.L))
        Next
    End Sub

    ''' <summary>Changes a column's declared type by rewriting the table's CREATE statement.</summary>
    Sub AlterColumn(x As Ctx, tbl As String, col As String, typ As String)
        Dim c = x.S.Db.Conn, sql = Str(Q(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", tbl))
        If sql = "" Then Throw New SqlErr(4902, $"Cannot find the object ""{tbl}"" because it does not exist or you do not have permissions.")
        Dim e = Regex.Escape(col), m = M1(sql, "[(,]\s*(?:\[" & e & "\]|""" & e & """|\b" & e & "\b)\s+(\w+(?:\s*\([^)]*\))?(?:\s+COLLATE\s+NOCASE)?)")
        If Not m.Success Then Throw New SqlErr(4924, $"ALTER TABLE ALTER COLUMN failed because column '{col}' does not exist in table '{tbl}'.")
        If G(m, 1).ToUpperInvariant() = "INTEGER" Then Return
        sql = sql.Substring(0, m.Groups(1).Index) & typ & sql.Substring(m.Groups(1).Index + m.Groups(1).Length)
        Dim v = CLng(Q(c, "PRAGMA schema_version"))
        Q(c, "PRAGMA writable_schema=ON")
        Try
            Q(c, "UPDATE sqlite_master SET sql=@p0 WHERE type='table' AND name=@p1 COLLATE NOCASE", sql, tbl)
            Q(c, "PRAGMA schema_version=" & (v + 1))
        Finally
            Q(c, "PRAGMA writable_schema=OFF")
        End Try
    End Sub

    Function Conflict(op As String, kind As String, name As String, db As String, t As String, col As String) As String
        Return $"The {op} statement conflicted with the {kind} constraint ""{name}"". The conflict occurred in database ""{db}"", table ""dbo.{t}"", column '{col}'."
    End Function

    ''' <summary>Foreign key kept in __fk (sys.foreign_keys) and enforced by triggers.</summary>
    Sub AddFk(x As Ctx, tbl As String, name As String, cs As List(Of String), rt As String, rcs As List(Of String), check As Boolean)
        Dim c = x.S.Db.Conn, db = x.S.Db.Name
        If CLng(Q(c, "SELECT count(*) FROM sys_objects WHERE name=@p0 COLLATE NOCASE", name)) > 0 Then Throw New SqlErr(2714, $"There is already an object named '{name}' in the database.")
        If Not TableExists(c, tbl) Then Throw New SqlErr(4902, $"Cannot find the object ""{tbl}"" because it does not exist or you do not have permissions.")
        If Not TableExists(c, rt) Then Throw New SqlErr(1767, $"Foreign key '{name}' references invalid table '{rt}'.")
        Dim cond = Function(a As String, b As String) String.Join(" AND ", cs.Select(Function(k, i) $"{b}[{rcs(i)}]={a}[{k}]"))
        Dim nn = Function(a As String) String.Join(" AND ", cs.Select(Function(k) $"{a}[{k}] IS NOT NULL"))
        If check AndAlso CLng(Q(c, $"SELECT count(*) FROM [{tbl}] c WHERE {nn("c.")} AND NOT EXISTS (SELECT 1 FROM [{rt}] p WHERE {cond("c.", "p.")})")) > 0 Then
            Throw New SqlErr(547, Conflict("ALTER TABLE", "FOREIGN KEY", name, db, rt, rcs(0)))
        End If
        Q(c, "INSERT INTO __fk VALUES(@p0,@p1,@p2,@p3,@p4,@p5)", name, tbl, String.Join(",", cs), rt, String.Join(",", rcs), If(check, 0, 1))
        For Each op In {"INSERT", "UPDATE"}
            Q(c, $"CREATE TRIGGER [__fk_{name}_{op(0)}] BEFORE {op}{If(op = "UPDATE", " OF " & String.Join(",", cs.Select(Function(k) $"[{k}]")), "")} ON [{tbl}] WHEN {nn("NEW.")} AND NOT EXISTS (SELECT 1 FROM [{rt}] p WHERE {cond("NEW.", "p.")}) BEGIN SELECT RAISE(ABORT, '#547#{Conflict(op, "FOREIGN KEY", name, db, rt, rcs(0)).Replace("'", "''")}'); END")
        Next
        Q(c, $"CREATE TRIGGER [__fk_{name}_D] BEFORE DELETE ON [{rt}] WHEN EXISTS (SELECT 1 FROM [{tbl}] c WHERE {cond("c.", "OLD.")}) BEGIN SELECT RAISE(ABORT, '#547#{Conflict("DELETE", "REFERENCE", name, db, tbl, cs(0)).Replace("'", "''")}'); END")
    End Sub
    Sub DropFk(c As SqliteConnection, name As String)
        Q(c, "DELETE FROM __fk WHERE name=@p0", name)
        For Each k In "IUD"
            Q(c, $"DROP TRIGGER IF EXISTS [__fk_{name}_{k}]")
        Next
    End Sub

    Sub DropTable(x As Ctx, ifEx As Boolean, list As String)
        Dim c = x.S.Db.Conn
        For Each a In Args(list)
            Dim n = Nm(a)
            If Not TableExists(c, n) Then
                If ifEx Then Continue For
                Throw New SqlErr(3701, $"Cannot drop the table '{n}', because it does not exist or you do not have permission.")
            End If
            If Q(c, "SELECT 1 FROM __fk WHERE referenced_table=@p0 AND parent_table<>@p0", n) IsNot Nothing Then Throw New SqlErr(3726, $"Could not drop object 'dbo.{n}' because it is referenced by a FOREIGN KEY constraint.")
            For Each f In Col0(c, "SELECT name FROM __fk WHERE parent_table=@p0", n) : DropFk(c, f) : Next
            Q(c, $"DROP TABLE [{n}]")
        Next
    End Sub

    Sub DropIndex(x As Ctx, ifEx As Boolean, a As String, tb As String)
        Dim p = a.LastIndexOf("."c)
        If tb = "" AndAlso p > 0 Then tb = a.Substring(0, p)
        Dim ixn = Nm(a), tbl = Nm(tb), c = x.S.Db.Conn
        For Each k In {tbl & "$" & ixn, ixn}
            If Q(c, "SELECT 1 FROM sqlite_master WHERE type='index' AND name=@p0 COLLATE NOCASE", k) IsNot Nothing Then Q(c, $"DROP INDEX [{k}]") : Return
        Next
        If Not ifEx Then Throw New SqlErr(3701, $"Cannot drop the index '{If(tbl <> "", "dbo." & tbl & ".", "")}{ixn}', because it does not exist or you do not have permission.")
    End Sub

    Sub AlterDb(name As String, opt As String, onoff As String)
        If Catalog.Get(name) Is Nothing Then Throw New SqlErr(5011, $"User does not have permission to alter database '{name}', the database does not exist, or the database is not in a state that allows access checks.")
        Dim setc = ""
        Select Case opt
            Case "READ_COMMITTED_SNAPSHOT" : setc = "is_read_committed_snapshot_on=" & If(onoff = "ON", 1, 0)
            Case "EMERGENCY" : setc = "state=5, state_desc='EMERGENCY'"
            Case "ONLINE" : setc = "state=0, state_desc='ONLINE'"
            Case "OFFLINE" : setc = "state=6, state_desc='OFFLINE'"
            Case "SINGLE_USER" : setc = "user_access=1, user_access_desc='SINGLE_USER'"
            Case "RESTRICTED_USER" : setc = "user_access=2, user_access_desc='RESTRICTED_USER'"
            Case "MULTI_USER" : setc = "user_access=0, user_access_desc='MULTI_USER'"
        End Select
        If setc <> "" Then Q(Catalog.Master().Conn, $"UPDATE databases SET {setc} WHERE name=@p0", name)
    End Sub

    Sub Dbcc(x As Ctx, cmd As String, a As List(Of String))
        Dim w = x.S.W
        If cmd = "CHECKDB" Then
            Dim name = If(a.Count > 0 AndAlso a(0) <> "0", Nm(Restore(a(0), x.L).Trim("'"c)), x.S.Db.Name), d = Catalog.Get(name)
            If d Is Nothing Then Throw New SqlErr(2520, $"Could not find database '{name}'. The database either does not exist, or was dropped before a statement tried to use it. Verify if the database exists by querying the sys.databases catalog view.")
            Dim repair = a.Skip(1).Any(Function(k) Rx(k, "^REPAIR"))
            If repair AndAlso CLng(Q(Catalog.Master().Conn, "SELECT user_access FROM databases WHERE name=@p0", d.Name)) <> 1 Then Throw New SqlErr(7919, "Repair statement not processed. Database needs to be in single user mode.")
            Dim bad = Col0(d.Conn, "PRAGMA integrity_check").Where(Function(k) k <> "ok").Count()
            If repair Then Q(d.Conn, "REINDEX") : Q(Catalog.Master().Conn, "UPDATE databases SET state=0, state_desc='ONLINE' WHERE name=@p0", d.Name)
            w.Msg(True, 8989, 0, $"CHECKDB found 0 allocation errors and {bad} consistency errors in database '{d.Name}'.")
        End If
        w.Msg(True, 2528, 0, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
        Done(x)
    End Sub

    ''' <summary>SqlBulkCopy's rows, inserted in one savepoint: any error refuses the whole load.</summary>
    Sub BulkInsert(s As Session, tbl As String, cols As List(Of Col), rows As List(Of Object()))
        Dim c = s.Db.Conn, x As New Ctx With {.S = s, .L = New List(Of String), .P = NewVars(), .Tok = &HFD}
        Dim vals = NewVars()
        Q(c, "SAVEPOINT bulk")
        Try
            Using k = c.CreateCommand()
                k.CommandText = $"INSERT INTO [{tbl}] ({String.Join(",", cols.Select(Function(o) $"[{o.Name}]"))}) VALUES ({String.Join(",", cols.Select(Function(o, i) "@p" & i))})"
                For i = 0 To cols.Count - 1 : k.Parameters.AddWithValue("@p" & i, DBNull.Value) : Next
                For Each r In rows
                    For i = 0 To cols.Count - 1
                        k.Parameters(i).Value = ToDb(r(i)) : vals(cols(i).Name) = r(i)
                    Next
                    k.ExecuteNonQuery()
                Next
            End Using
            Q(c, "RELEASE bulk")
            s.W.Done(&HFD, &H10, &HC3, rows.Count)
        Catch e As Exception
            Q(c, "ROLLBACK TO bulk") : Q(c, "RELEASE bulk")
            Dim er = MapErr(x, e, "", vals)
            s.W.Msg(False, er.Num, 16, er.Message) : s.W.Done(&HFD, 2, 0, 0)
        End Try
    End Sub
End Module
