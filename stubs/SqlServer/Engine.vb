' Plain stand-in for SQL Server for the Servis tool's tests and start, not a general T-SQL engine.
' This file: runs T-SQL batches on SQLite by regex translation of the statement shapes the tool and its
' sample databases use, and emulates the catalog (sys.*, INFORMATION_SCHEMA, foreign keys, procedures).
Imports System.Data
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports KV = System.Collections.Generic.KeyValuePair(Of String, Object)

Public Class SqlErr
  Inherits Exception
  Public Num As Integer
  Sub New(n As Integer, m As String)
    MyBase.New(m) : Num = n
  End Sub
End Class

' ends the whole batch after an error that is not statement-level in SQL Server
Public Class StopEx
  Inherits Exception
End Class

' a running statement list: session, its string literals, variables, DONE token
Public Class Ctx
  Public S As Session, L As New List(Of String), P As Dictionary(Of String, Object) = Engine.NewVars(), Tok As Integer
  Sub New(s As Session, tok As Integer)
    Me.S = s : Me.Tok = tok
  End Sub
End Class

Public Module Engine
  Const IC As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline, DF = "yyyy-MM-dd HH:mm:ss.fff", OB = "[\w\[\]\.""#$]+"
  ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture, Soft As Integer() = {2627, 2601, 547, 515}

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
  Function Eq(a As String, b As String) As Boolean
    Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
  End Function

  Function Nul(v As Object) As Boolean
    Return v Is Nothing OrElse TypeOf v Is DBNull
  End Function
  Function Str(v As Object) As String
    If TypeOf v Is DateTime Then Return CDate(v).ToString(DF, Inv)
    If TypeOf v Is Double Then Return CDbl(v).ToString("R", Inv)
    Return Convert.ToString(v, Inv)
  End Function
  Function ToDbl(v As Object) As Double
    Return If(TypeOf v Is String, Double.Parse(CStr(v), NumberStyles.Float, Inv), Convert.ToDouble(v, Inv))
  End Function
  Function ToLong(v As Object) As Long
    Return If(TypeOf v Is Long, CLng(v), CLng(Math.Truncate(ToDbl(v))))
  End Function
  Function ToDate(v As Object) As DateTime
    If TypeOf v Is DateTime Then Return CDate(v)
    Return If(TypeOf v Is String, DateTime.Parse(CStr(v), Inv), New DateTime(1900, 1, 1).AddDays(ToDbl(v)))
  End Function
  ' a value as bound to SQLite: dates as sortable text, decimals as REAL
  Function ToDb(v As Object) As Object
    If Nul(v) Then Return DBNull.Value
    If TypeOf v Is DateTime Then Return Str(v)
    If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
    ' Decimal and money values are stored as double, so digits beyond double precision are lost,
    ' unlike SQL Server's exact decimal type.
    If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
    If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
    Return If(TypeOf v Is Guid OrElse TypeOf v Is TimeSpan, v.ToString(), v)
  End Function
  Function NewVars() As Dictionary(Of String, Object)
    Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
  End Function
  Function Var(x As Ctx, k As String) As Object
    Dim v As Object = Nothing
    x.P.TryGetValue(k, v) : Return v
  End Function
  ' last part of a name without brackets or quotes: [dbo].[X] -> X
  Function Nm(s As String) As String
    Dim m = Regex.Match(s.Trim(), "(?:\[((?:[^\]]|\]\])*)\]|""([^""]*)""|([^.\s\[\]""]+))\s*$")
    Return If(m.Success, (G(m, 1) & G(m, 2) & G(m, 3)).Replace("]]", "]"), s.Trim())
  End Function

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
  Function Has(c As SqliteConnection, type As String, n As String) As Boolean
    Return Q(c, "SELECT 1 FROM sqlite_master WHERE type=@p0 AND name=@p1 COLLATE NOCASE", type, n) IsNot Nothing
  End Function
  Function TableSql(c As SqliteConnection, n As String) As String
    Return Str(Q(c, "SELECT sql FROM sqlite_master WHERE type='table' AND name=@p0 COLLATE NOCASE", n))
  End Function

  ' per connection: T-SQL functions, catalog tables, the sys.* and INFORMATION_SCHEMA views
  Sub Setup(d As Db, ms As String)
    Dim c = d.Conn
    c.CreateFunction("GETDATE", Function() DateTime.Now.ToString(DF, Inv))
    c.CreateFunction("NEWID", Function() Guid.NewGuid().ToString().ToUpperInvariant())
    c.CreateFunction("DB_NAME", Function() d.Name)
    c.CreateFunction(Of Object, Object)("DT", Function(v) If(Nul(v), Nothing, Str(ToDate(v))))
    c.CreateFunction(Of Object, Object)("DTD", Function(v) If(Nul(v), Nothing, Str(ToDate(v).Date)))
    c.CreateFunction(Of Object, Object)("LEN", Function(v) If(Nul(v), Nothing, CObj(CLng(Str(v).TrimEnd().Length))))
    c.CreateFunction(Of Object, Object)("OBJNAME", Function(v) If(Nul(v), Nothing, Nm(Str(v))))
    ' SCHEMA_NAME gives 'dbo' for any argument, NULL included, whereas SQL Server returns NULL for
    ' an id it does not know.
    c.CreateFunction(Of Object, Object)("SCHEMA_NAME", Function(v) "dbo")
    c.CreateFunction(Of Object, Object)("TNAME", Function(v) TName(Str(v)))
    c.CreateFunction(Of Object, Object)("TLEN", Function(v) TLen(Str(v)))
    Using k = c.CreateCommand()
      k.CommandText = "CREATE TABLE IF NOT EXISTS __fk(name TEXT COLLATE NOCASE PRIMARY KEY, parent_table TEXT COLLATE NOCASE, parent_column TEXT, referenced_table TEXT COLLATE NOCASE, referenced_column TEXT, is_not_trusted bit);
CREATE TABLE IF NOT EXISTS __proc(name TEXT COLLATE NOCASE PRIMARY KEY, def TEXT);
CREATE TEMP VIEW sys_databases AS SELECT * FROM " & ms & ".databases;
CREATE TEMP VIEW sys_objects AS SELECT name, rowid AS object_id, CASE type WHEN 'table' THEN 'U' WHEN 'view' THEN 'V' ELSE 'TR' END AS type, 1 AS schema_id, 0 AS parent_object_id FROM main.sqlite_master WHERE type IN ('table','view','trigger') AND name NOT LIKE 'sqlite%' AND name NOT LIKE '\_\_%' ESCAPE '\'
 UNION ALL SELECT name, 100000+rowid, 'P', 1, 0 FROM main.__proc UNION ALL SELECT f.name, 200000+f.rowid, 'F', 1, t.rowid FROM main.__fk f LEFT JOIN main.sqlite_master t ON t.type='table' AND t.name=f.parent_table;
CREATE TEMP VIEW sys_tables AS SELECT * FROM sys_objects WHERE type='U';
CREATE TEMP VIEW sys_foreign_keys AS SELECT o.*, f.parent_table, f.parent_column, f.referenced_table, f.referenced_column, f.is_not_trusted, 0 AS is_disabled, (SELECT rowid FROM main.sqlite_master t WHERE t.type='table' AND t.name=f.referenced_table) AS referenced_object_id FROM main.__fk f JOIN sys_objects o ON o.object_id=200000+f.rowid;
CREATE TEMP VIEW sys_indexes AS SELECT substr(i.name, instr(i.name,'$')+1) AS name, t.rowid AS object_id, i.tbl_name AS table_name, i.sql LIKE 'CREATE UNIQUE%' AS is_unique, i.name LIKE 'PK%' AS is_primary_key FROM main.sqlite_master i JOIN main.sqlite_master t ON t.type='table' AND t.name=i.tbl_name WHERE i.type='index' AND i.sql IS NOT NULL;
CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT DB_NAME() AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, CASE type WHEN 'U' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE, object_id FROM sys_objects WHERE type IN ('U','V');
CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME, p.name AS COLUMN_NAME, p.cid+1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, TNAME(p.type) AS DATA_TYPE, TLEN(p.type) AS CHARACTER_MAXIMUM_LENGTH, object_id FROM INFORMATION_SCHEMA_TABLES JOIN pragma_table_info(TABLE_NAME) p;
CREATE TEMP VIEW sys_columns AS SELECT COLUMN_NAME AS name, object_id, ORDINAL_POSITION AS column_id, IS_NULLABLE='YES' AS is_nullable FROM INFORMATION_SCHEMA_COLUMNS;"
      k.ExecuteNonQuery()
    End Using
  End Sub

  Function TName(t As String) As String
    Dim b = Regex.Replace(t, "\(.*", "").Trim().ToLowerInvariant()
    Return If(b = "integer", "bigint", If(b = "", "nvarchar", b))
  End Function
  ' INFORMATION_SCHEMA's CHARACTER_MAXIMUM_LENGTH: -1 for MAX, NULL for non-character types
  Function TLen(t As String) As Object
    Dim b = TName(t), m = Regex.Match(t, "\(\s*(\d+)")
    If Not Rx(b, "char|text|binary|image") Then Return Nothing
    Return If(m.Success AndAlso Not Rx(b, "text|image"), CLng(G(m, 1)), -1L)
  End Function
  ' drops comments and replaces each 'literal' by a \x01n\x02 marker, so no regex touches literals
  Function Protect(sql As String, lits As List(Of String)) As String
    Dim sb As New StringBuilder, i = 0
    While i < sql.Length
      Dim c = sql(i), nx = If(i + 1 < sql.Length, sql(i + 1), " "c), e = 0
      If c = "'"c Then
        Dim v As New StringBuilder, j = i + 1
        While j < sql.Length AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= sql.Length OrElse sql(j + 1) <> "'"c))
          v.Append(sql(j)) : j += If(sql(j) = "'"c, 2, 1)
        End While
        e = sb.Length
        If e > 0 AndAlso Char.ToUpperInvariant(sb(e - 1)) = "N"c AndAlso (e = 1 OrElse Not (Char.IsLetterOrDigit(sb(e - 2)) OrElse sb(e - 2) = "_"c)) Then sb.Length -= 1
        sb.Append(ChrW(1)).Append(lits.Count).Append(ChrW(2))
        lits.Add(v.ToString()) : i = j + 1
      ElseIf c = "-"c AndAlso nx = "-"c Then
        e = sql.IndexOf(vbLf, i)
        i = If(e < 0, sql.Length, e)
      ElseIf c = "/"c AndAlso nx = "*"c Then
        e = sql.IndexOf("*/", i + 2)
        i = If(e < 0, sql.Length, e + 2) : sb.Append(" "c)
      ElseIf c = "["c Then
        e = sql.IndexOf("]"c, i)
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
  ' splits on top-level commas
  Function Args(s As String) As List(Of String)
    Dim r As New List(Of String), d = 0, st = 0
    For i = 0 To s.Length - 1
      If s(i) = "("c Then d += 1
      If s(i) = ")"c Then d -= 1
      If s(i) = ","c AndAlso d = 0 Then r.Add(s.Substring(st, i - st).Trim()) : st = i + 1
    Next
    r.Add(s.Substring(st).Trim())
    r.RemoveAll(Function(k) k = "")
    Return r
  End Function

  ReadOnly KwSplit As New Regex("\G[ \t\r]*(?:(?:INSERT|UPDATE|DELETE|CREATE|DROP|ALTER|EXEC|EXECUTE|TRUNCATE|PRINT|DECLARE|DBCC|USE|GRANT|IF|RETURN|COMMIT|ROLLBACK)\b|BEGIN\s+TRAN|SET\s+(?:@|\w+\s+(?:ON|OFF)\b)|(?:BEGIN|END)[ \t\r]*(?=\n|$)|(SELECT\b|WITH\s+\w+\s+AS\b))", RegexOptions.IgnoreCase)
  ReadOnly BodyKw As New Regex("\G(?:INSERT|UPDATE|DELETE|DROP|CREATE|ALTER|EXEC|EXECUTE|PRINT|SET|RETURN|TRUNCATE|SELECT|BEGIN|DECLARE|IF)\b", RegexOptions.IgnoreCase)

  ' splits a batch into statements: on ';' and before a line that starts a new statement
  Function SplitStmts(code As String) As List(Of String)
    Dim res As New List(Of String), depth = 0, st = 0, br = False
    If Rx(code, "^\s*(CREATE|ALTER)\s+(OR\s+ALTER\s+)?(PROC|PROCEDURE|VIEW|TRIGGER|FUNCTION)\b") Then res.Add(code) : Return res
    code = Rep(code, "\bSET\s+FMTONLY\s+(ON|OFF)\b", ";SET FMTONLY $1;")
    For i = 0 To code.Length - 1
      Dim c = code(i)
      If br Then
        br = c <> "]"c
      ElseIf c = "["c Then
        br = True
      ElseIf c = "("c OrElse c = ")"c Then
        depth += If(c = "("c, 1, -1)
      ElseIf depth <= 0 AndAlso (c = ";"c OrElse (c = vbLf AndAlso Cut(code, i + 1, code.Substring(st, i - st).Trim()))) Then
        res.Add(code.Substring(st, i - st)) : st = i + 1
      End If
    Next
    res.Add(code.Substring(st))
    res.RemoveAll(Function(k) k.Trim() = "")
    ' an IF whose statement or BEGIN ... END block is on the next lines gets them back
    For k = 0 To res.Count - 2
      While k + 1 < res.Count AndAlso Rx(res(k), "^\s*IF\b") AndAlso Not IfDone(res(k))
        res(k) &= vbLf & res(k + 1) : res.RemoveAt(k + 1)
      End While
    Next
    Return res
  End Function
  Function Cut(code As String, pos As Integer, cur As String) As Boolean
    Dim m = KwSplit.Match(code, pos)
    Return cur <> "" AndAlso m.Success AndAlso (Not m.Groups(1).Success OrElse Not Rx(cur, "^(INSERT\b(?!.*\b(VALUES|SELECT)\b)|WITH\b|IF\b)|\b(UNION|ALL|EXCEPT|INTERSECT|AS)$"))
  End Function
  ' where the statement governed by an IF starts (-1: not in the text yet)
  Function IfBody(t As String) As Integer
    Dim depth = 0, i = t.IndexOf("IF", StringComparison.OrdinalIgnoreCase) + 2
    While i < t.Length
      Dim c = t(i), p = t(i - 1)
      If c = "("c OrElse c = ")"c Then
        depth += If(c = "("c, 1, -1)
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
    Return Not Rx(t.Substring(b), "^BEGIN\b(?!\s+TRAN)") OrElse Regex.Matches(t, "\bBEGIN\b(?!\s+TRAN)", RegexOptions.IgnoreCase).Count <= Regex.Matches(t, "^\s*END\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Count
  End Function

  ReadOnly Rules As (Regex, String)() = {
    (Rg("(?:\[dbo\]|\bdbo)\s*\.\s*"), ""), (Rg("\bmaster\s*\.\s*\.?\s*(?=\[?sys)"), ""), (Rg("\bsysdatabases\b"), "sys_databases"),
    (Rg("(?:\[sys\]|\bsys)\s*\.\s*\[?(\w+)\]?"), "sys_$1"), (Rg("(?:\[INFORMATION_SCHEMA\]|\bINFORMATION_SCHEMA)\s*\.\s*\[?(\w+)\]?"), "INFORMATION_SCHEMA_$1"),
    (Rg("@@trancount\b|@@ERROR\b"), "0"), (Rg("@@VERSION\b"), "'Microsoft SQL Server 2019 (SQLite stand-in)'"),
    (Rg("@@ROWCOUNT\b"), "changes()"), (Rg("@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)"), "last_insert_rowid()"),
    (Rg("\bISNULL\s*\("), "IFNULL("),
    (Rg("\bCOLLATE\s+\w+"), ""), (Rg("\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)"), ""),
    (Rg("\b(GETUTCDATE|SYSDATETIME|CURRENT_TIMESTAMP)\b(\s*\(\s*\))?"), "GETDATE()"),
    (Rg("^\s*TRUNCATE\s+TABLE\b"), "DELETE FROM"), (Rg("^\s*INSERT\s+(?!INTO\b)"), "INSERT INTO "),
    (Rg("(\x01\d+\x02)\s*\+(?!=)"), "$1 ||"), (Rg("\+\s*(?=\x01)"), "|| ")}

  ' rewrites each call NAME(args) as f(args)
  Function Fn(c As String, name As String, f As Func(Of List(Of String), String)) As String
    Dim rx As New Regex("\b" & name & "\s*\(", RegexOptions.IgnoreCase), start = 0
    Do
      Dim m = rx.Match(c, start), i = CloseAt(c, m.Index + m.Length)
      If Not m.Success OrElse i >= c.Length Then Return c
      c = c.Substring(0, m.Index) & f(Args(c.Substring(m.Index + m.Length, i - m.Index - m.Length))) & c.Substring(i + 1)
      start = m.Index + 1
    Loop
  End Function
  ' index of the ')' closing the group that position i is in (or the end)
  Function CloseAt(c As String, i As Integer) As Integer
    Dim d = 0
    While i < c.Length AndAlso Not (c(i) = ")"c AndAlso d = 0)
      If c(i) = "("c Then d += 1
      If c(i) = ")"c Then d -= 1
      i += 1
    End While
    Return i
  End Function
  Function Conv(e As String, t As String) As String
    Dim b = Regex.Replace(t, "[\[\]\s]|\(.*", "").ToLowerInvariant(), sc = Regex.Match(t, ",\s*(\d+)")
    If b = "date" Then Return $"DTD({e})"
    If b.Contains("date") Then Return $"DT({e})"
    If Rx(b, "char|text|uniqueidentifier") Then Return $"CAST({e} AS TEXT)"
    If Rx(b, "int|^bit$") Then Return $"CAST({e} AS INTEGER)"
    If sc.Success OrElse b.Contains("money") Then Return $"ROUND(CAST({e} AS REAL),{If(sc.Success, G(sc, 1), "4")})"
    Return $"CAST({e} AS {If(b.Contains("binary"), "BLOB", "REAL")})"
  End Function

  ' T-SQL statement (literals protected) to SQLite
  Function Tr(c As String) As String
    For Each r In Rules
      c = r.Item1.Replace(c, r.Item2)
    Next
    ' Only the type and the expression are kept, and a third style argument is dropped, so SQL
    ' Server's date and number formatting styles have no effect.
    c = Fn(c, "CONVERT", Function(a) Conv(a(1), a(0)))
    c = Fn(c, "CAST", Function(a)
                        Dim k = M1(a(0), "^(.*)\s+AS\s+(.+)$")
                        Return If(k.Success, Conv(G(k, 1), G(k, 2)), "CAST(" & a(0) & ")")
                      End Function)
    ' A third CHARINDEX argument, the start position in SQL Server, is dropped, so the search
    ' always starts at the first character.
    c = Fn(c, "CHARINDEX", Function(a) $"instr({a(1)},{a(0)})")
    c = Fn(c, "LEFT", Function(a) $"substr({a(0)},1,{a(1)})")
    c = Fn(c, "RIGHT", Function(a) $"substr({a(0)},-({a(1)}))")
    c = Fn(c, "OBJECT_ID", Function(a) $"(SELECT object_id FROM sys_objects WHERE name=OBJNAME({a(0)}) COLLATE NOCASE)")
    c = Fn(c, "OBJECT_NAME", Function(a) $"(SELECT name FROM sys_objects WHERE object_id=({a(0)}))")
    ' SELECT TOP n ... -> ... LIMIT n at the end of that SELECT
    Dim m = M1(c, "\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*([^()]+?)\s*\)|(\d+))(\s+PERCENT)?")
    While m.Success
      Dim e = CloseAt(c, m.Index + m.Length)
      ' With PERCENT no LIMIT is added, so TOP n PERCENT returns every row, not that share of
      ' them.
      c = c.Substring(0, m.Index) & "SELECT " & G(m, 1) & c.Substring(m.Index + m.Length, e - m.Index - m.Length) & If(m.Groups(4).Success, "", " LIMIT " & G(m, 2) & G(m, 3)) & c.Substring(e)
      m = M1(c, "\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*([^()]+?)\s*\)|(\d+))(\s+PERCENT)?")
    End While
    ' DELETE [TOP(n)] alias FROM table alias JOIN ... -> delete by rowid
    m = M1(c, "^\s*DELETE\s+(?:TOP\s*\(?\s*(\w+)\s*\)?\s+)?(?:FROM\s+)?(" & OB & ")\s+FROM\s+(.+)$")
    If m.Success Then
      Dim al = Nm(G(m, 2)), tm = M1(G(m, 3), "(?:^|JOIN\s+|,\s*)(" & OB & ")\s+(?:AS\s+)?\[?" & Regex.Escape(al) & "\]?(?=\s|,|$)")
      Return $"DELETE FROM [{If(tm.Success, Nm(G(tm, 1)), al)}] WHERE rowid IN (SELECT [{al}].rowid FROM {G(m, 3)}{If(m.Groups(1).Success, " LIMIT " & G(m, 1), "")})"
    End If
    m = M1(c, "^\s*DELETE\s+TOP\s*\(?\s*(\w+)\s*\)?\s+(?:FROM\s+)?(" & OB & ")(.*)$")
    If m.Success Then Return $"DELETE FROM {G(m, 2)} WHERE rowid IN (SELECT rowid FROM {G(m, 2)}{G(m, 3)} LIMIT {G(m, 1)})"
    c = Rep(c, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ")
    ' UPDATE t SET ... FROM t AS a [INNER JOIN s ON cond] [WHERE w] -> UPDATE t AS a SET ... FROM s WHERE cond AND w
    m = M1(c, "^\s*UPDATE\s+(" & OB & ")\s+SET\s+(.+?)\s+FROM\s+(" & OB & ")(?:\s+(?:AS\s+)?(?!(?:INNER|LEFT|JOIN|WHERE)\b)([\w\[\]]+))?(?:\s+(?:INNER\s+)?JOIN\s+(.+?)\s+ON\s+(.+?))?(?:\s+WHERE\s+(.+))?\s*$")
    If m.Success AndAlso (Eq(Nm(G(m, 1)), Nm(G(m, 3))) OrElse Eq(Nm(G(m, 1)), Nm(G(m, 4)))) Then
      Dim w = {G(m, 6), G(m, 7)}.Where(Function(k) k <> "").Select(Function(k) "(" & k & ")")
      c = $"UPDATE {G(m, 3)}{If(G(m, 4) <> "", " AS " & G(m, 4), "")} SET {Rep(G(m, 2), "(^|,)\s*[\w\[\]]+\.([\w\[\]]+)\s*=", "$1 $2 =")}{If(G(m, 5) <> "", " FROM " & G(m, 5), "")}{If(w.Any(), " WHERE " & String.Join(" AND ", w), "")}"
    End If
    m = M1(c, "^\s*SELECT\s+(.+?)\s+INTO\s+(" & OB & ")\s+FROM\s+(.+)$")
    Return If(m.Success, $"CREATE TABLE {G(m, 2)} AS SELECT {G(m, 1)} FROM {G(m, 3)}", c)
  End Function

  ' DDL details: no CLUSTERED / WITH (...) / ON [PRIMARY], plain type names, (MAX) as (-1), case-insensitive text
  Function Ddl(c As String) As String
    c = Rep(c, "\b(NON)?CLUSTERED\b|\bNOT\s+FOR\s+REPLICATION\b|\bROWGUIDCOL\b|\b(TEXTIMAGE_)?ON\s+\[?PRIMARY\]?|\bWITH\s*\((?:[^()]|\([^()]*\))*\)", "")
    c = Rep(Rep(c, "(?<=[\]\w""]\s+)\[(bigint|int|smallint|tinyint|bit|decimal|numeric|money|float|real|datetime|datetime2|date|time|smalldatetime|nvarchar|varchar|nchar|char|ntext|text|varbinary|binary|image|uniqueidentifier|xml)\]", "$1"), "\(\s*max\s*\)", "(-1)")
    Return Rep(c, "(?<![\[\w])(n?(?:var)?char)\b(\s*\(\s*-?\d+\s*\))?(?![\]\w])", "$1$2 COLLATE NOCASE")
  End Function

  Sub Batch(s As Session, sql As String, prm As Dictionary(Of String, Object), Optional inProc As Boolean = False)
    Dim x As New Ctx(s, If(inProc, &HFF, &HFD))
    If prm IsNot Nothing Then x.P = prm
    RunList(x, SplitStmts(Protect(sql, x.L)))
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
    Dim m = Regex.Match(e.Trim(), "^\x01(\d+)\x02$|^@(\w+)$")
    If m.Success Then Return If(m.Groups(1).Success, x.L(CInt(G(m, 1))), Var(x, G(m, 2)))
    Dim r = Run(x, Tr("SELECT " & e), False)
    Return If(r.Count = 0 OrElse Nul(r(0)(0)), Nothing, r(0)(0))
  End Function

  Function Done(x As Ctx) As Boolean
    x.S.W.Done(x.Tok, 0, 0, 0) : Return True
  End Function

  ' runs one statement; False for RETURN
  Function Stmt(x As Ctx, st As String) As Boolean
    Dim t = st.Trim().TrimEnd(";"c).Trim(), s = x.S, c = s.Db.Conn, m As Match
    ' BEGIN TRY and END TRY lines are dropped, so an error inside a TRY block is reported as if
    ' there were no TRY, instead of passing to a CATCH block as in SQL Server.
    If t = "" OrElse Rx(t, "^(BEGIN|END|BEGIN\s+TRY|END\s+TRY)$") Then Return True
    ' SET options, USE and PRINT are ignored (SET FMTONLY is kept for SqlBulkCopy's metadata query)
    If Rx(t, "^(SET\s+(?!@)\w+|USE\s|PRINT\s)") Then
      If Rx(t, "^SET\s+FMTONLY\s") Then s.FmtOnly = Rx(t, "ON$")
      Return True
    End If
    ' A value after RETURN is neither evaluated nor passed back, unlike SQL Server, which hands it
    ' to the caller as the return status.
    If Rx(t, "^RETURN\b") Then Return False
    If Rx(t, "^IF\b") Then
      Dim b = IfBody(t)
      If b < 0 Then Throw New SqlErr(102, "Incorrect syntax near the end of the IF statement.")
      If ToLong(Eval(x, "CASE WHEN " & t.Substring(2, b - 2) & " THEN 1 ELSE 0 END")) = 0 Then Return True
      m = M1(t.Substring(b), "^BEGIN\b(?!\s+TRAN)(.*)\bEND$")
      Return If(m.Success, RunList(x, SplitStmts(G(m, 1))), Stmt(x, t.Substring(b)))
    End If
    m = M1(t, "^(BEGIN(?=\s+TRAN)|COMMIT|ROLLBACK)\b")
    If m.Success Then Tran(s, G(m, 1).ToUpperInvariant()) : Return Done(x)
    m = M1(t, "^(CREATE|ALTER)\s+(OR\s+ALTER\s+)?PROC(?:EDURE)?\s+(" & OB & ")")
    If m.Success Then
      If Eq(G(m, 1), "CREATE") AndAlso Not m.Groups(2).Success AndAlso Q(c, "SELECT 1 FROM __proc WHERE name=@p0", Nm(G(m, 3))) IsNot Nothing Then Throw New SqlErr(2714, $"There is already an object named '{Nm(G(m, 3))}' in the database.")
      Q(c, "INSERT OR REPLACE INTO __proc(name, def) VALUES(@p0, @p1)", Nm(G(m, 3)), Restore(t, x.L))
      Return Done(x)
    End If
    m = M1(t, "^DROP\s+PROC(?:EDURE)?\s+(IF\s+EXISTS\s+)?(.+)$")
    If m.Success Then
      For Each a In Args(G(m, 2))
        If Q(c, "SELECT 1 FROM __proc WHERE name=@p0", Nm(a)) Is Nothing AndAlso Not m.Groups(1).Success Then Throw New SqlErr(3701, $"Cannot drop the procedure '{Nm(a)}', because it does not exist or you do not have permission.")
        Q(c, "DELETE FROM __proc WHERE name=@p0", Nm(a))
      Next
      Return Done(x)
    End If
    If Rx(t, "^EXEC(UTE)?\b|^(?!(SELECT|WITH|VALUES|DELETE|UPDATE|INSERT)\b)[\w\[\]\.]+($|\s+(@\w+\s*=|\x01))") Then Return ExecStmt(x, t)
    m = M1(t, "^(CREATE|ALTER)\s+(OR\s+ALTER\s+)?VIEW\s+(" & OB & ")\s*(?:WITH\s+SCHEMABINDING\s+)?AS\s+(.*)$")
    If m.Success Then
      If Eq(G(m, 1), "ALTER") OrElse m.Groups(2).Success Then Q(c, $"DROP VIEW IF EXISTS [{Nm(G(m, 3))}]")
      Run(x, $"CREATE VIEW [{Nm(G(m, 3))}] AS " & Tr(G(m, 4))) : Return True
    End If
    ' These statements report success and change nothing, so a trigger or function created this
    ' way never exists, permissions stay as they were, and WAITFOR does not wait.
    If Rx(t, "^(CREATE|ALTER|DROP)\s+(TRIGGER|FUNCTION|TYPE|SCHEMA|USER|LOGIN|ROLE|STATISTICS|SYNONYM)\b|^(GRANT|DENY|REVOKE|ALTER\s+INDEX|CHECKPOINT|WAITFOR)\b") Then Return Done(x)
    m = M1(t, "^ALTER\s+DATABASE\s+(\[(?:[^\]]|\]\])+\]|\S+)\s+SET\s+(\w+)(?:\s+(ON|OFF)\b)?")
    If m.Success Then AlterDb(Nm(G(m, 1)), G(m, 2).ToUpperInvariant(), G(m, 3).ToUpperInvariant()) : Return Done(x)
    m = M1(t, "^DBCC\s+(\w+)\s*(?:\((.*)\))?")
    If m.Success Then Dbcc(x, G(m, 1).ToUpperInvariant(), Args(G(m, 2))) : Return Done(x)
    m = M1(t, "^UPDATE\s+STATISTICS\s+(" & OB & ")")
    If m.Success Then Run(x, $"ANALYZE [{Nm(G(m, 1))}]") : Return True
    m = M1(t, "^ALTER\s+TABLE\s+(" & OB & ")\s+(.*)$")
    If m.Success Then AlterTable(x, Nm(G(m, 1)), G(m, 2)) : Return Done(x)
    m = M1(t, "^DROP\s+TABLE\s+(IF\s+EXISTS\s+)?(.*)$")
    If m.Success Then DropTable(x, m.Groups(1).Success, G(m, 2)) : Return Done(x)
    m = M1(t, "^CREATE\s+TABLE\s+(" & OB & ")")
    If m.Success Then CreateTable(x, Nm(G(m, 1)), t) : Return True
    m = M1(t, "^CREATE\s+(UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\s+(\S+)\s+ON\s+(" & OB & ")\s*\(([^)]*)\)")
    If m.Success Then
      ' SQLite index names are per database: a name already used on another table gets the table as prefix
      Dim tbl = Nm(G(m, 3)), ixn = Nm(G(m, 2)), other = Str(Q(c, "SELECT tbl_name FROM sqlite_master WHERE type='index' AND name=@p0 COLLATE NOCASE", ixn))
      If other <> "" AndAlso Not Eq(other, tbl) Then ixn = tbl & "$" & ixn
      Run(x, $"CREATE {G(m, 1)}INDEX [{ixn}] ON [{tbl}] ({G(m, 4)})") : Return True
    End If
    m = M1(t, "^DROP\s+INDEX\s+(IF\s+EXISTS\s+)?(" & OB & ")(?:\s+ON\s+(" & OB & "))?")
    If m.Success Then
      Dim a = G(m, 2), p = a.LastIndexOf("."c), tb = If(G(m, 3) = "" AndAlso p > 0, a.Substring(0, p), G(m, 3))
      For Each k In {Nm(tb) & "$" & Nm(a), Nm(a)}
        If Has(c, "index", k) Then Q(c, $"DROP INDEX [{k}]") : Return Done(x)
      Next
      If m.Groups(1).Success Then Return Done(x)
      Throw New SqlErr(3701, $"Cannot drop the index '{If(tb <> "", "dbo." & Nm(tb) & ".", "")}{Nm(a)}', because it does not exist or you do not have permission.")
    End If
    m = M1(t, "^insert\s+bulk\s+(" & OB & ")")
    If m.Success Then s.BulkTable = Nm(G(m, 1)) : Return Done(x)
    Run(x, Tr(t))
    Return True
  End Function

  ' runs one SQLite statement and sends its result set, or its row count for INSERT/UPDATE/DELETE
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
          Dim names = Enumerable.Range(0, r.FieldCount).Select(Function(i) r.GetName(i)).ToArray(), sch As DataTable = Nothing
          Dim more = Not (send AndAlso s.FmtOnly) AndAlso r.Read()
          Try
            sch = r.GetSchemaTable()
          Catch
          End Try
          While more
            Dim v(names.Length - 1) As Object
            r.GetValues(v) : rows.Add(v) : more = r.Read()
          End While
          If send Then
            Dim cols = names.Select(Function(n, i) MakeCol(x, n, If(sch Is Nothing, Nothing, sch.Rows(i)), rows.Select(Function(v) v(i)).Where(Function(v) Not Nul(v)).ToList())).ToList()
            s.W.Meta(cols)
            For Each v In rows : s.W.Row(cols, v) : Next
            s.W.Done(x.Tok, &H10, &HC1, rows.Count)
          End If
        End Using
      Catch e As SqliteException
        Throw MapErr(x, e, Nothing, code)
      End Try
    End Using
    Return rows
  End Function

  ' the TDS type of a result column: from its declared type, else from its values
  Function MakeCol(x As Ctx, name As String, sr As DataRow, vals As List(Of Object)) As Col
    Dim decl = "", c As New Col With {.Name = name}
    If sr IsNot Nothing AndAlso Str(sr("BaseTableName")) <> "" Then
      decl = Str(Q(x.S.Db.Conn, "SELECT type FROM pragma_table_info(@p0, @p2) WHERE name=@p1 COLLATE NOCASE", sr("BaseTableName"), sr("BaseColumnName"), If(Str(sr("BaseCatalogName")) = "", "main", sr("BaseCatalogName"))))
      c.Ident = decl = "INTEGER" AndAlso sr("IsAutoIncrement").Equals(True)
    End If
    Dim first = vals.FirstOrDefault(), longest = vals.Select(Function(v) If(TypeOf v Is Byte(), DirectCast(v, Byte()).Length, Str(v).Length)).DefaultIfEmpty(0).Max()
    Dim d = decl.ToLowerInvariant().Replace(" ", ""), lm = Regex.Match(d, "\((-?\d+|max)(?:,(\d+))?\)"), b = Regex.Replace(d, "\(.*", "")
    If b = "" Then b = If(TypeOf first Is Long, "bigint", If(TypeOf first Is Double, "float", If(TypeOf first Is Byte(), "varbinary",
                      If(vals.Count > 0 AndAlso vals.All(Function(v) Regex.IsMatch(Str(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")), "datetime", "nvarchar"))))
    Dim n1 = If(lm.Success AndAlso G(lm, 1) <> "max", CInt(G(lm, 1)), -1), big = lm.Success AndAlso n1 < 0
    Select Case b
      Case "integer", "bigint", "int", "smallint", "tinyint"
        c.T = &H26 : c.L = If(b = "int", 4, If(b = "smallint", 2, If(b = "tinyint", 1, 8)))
      Case "bit" : c.T = &H68 : c.L = 1
      Case "float", "double", "real" : c.T = &H6D : c.L = If(b = "real", 4, 8)
      Case "decimal", "numeric", "money", "smallmoney"
        c.T = &H6A : c.L = 17 : c.P = If(b = "money", 19, If(b = "smallmoney", 10, If(n1 > 0, Math.Min(n1, 38), 18)))
        c.S = If(b.EndsWith("money"), 4, If(lm.Groups(2).Success, CInt(G(lm, 2)), 0))
      Case "datetime", "date", "smalldatetime", "datetime2" : c.T = &H6F : c.L = 8
      Case "varbinary", "binary", "image", "blob", "timestamp", "rowversion"
        c.T = &HA5 : c.L = If(longest > 8000 OrElse big OrElse b = "image", &HFFFF, If(n1 > 0, n1, 8000))
      Case Else
        c.T = &HE7 : c.L = If(longest > 4000 OrElse big OrElse b.Contains("text"), &HFFFF, If(n1 > 0, Math.Min(n1, 4000) * 2, 8000))
    End Select
    Return c
  End Function

  ' SQLite's error to SQL Server's number and wording
  Function MapErr(x As Ctx, e As Exception, Optional vals As Dictionary(Of String, Object) = Nothing, Optional code As String = "") As SqlErr
    Dim msg = Rep(e.Message, "^SQLite Error \d+: '(.*)'\.?$", "$1"), db = x.S.Db.Name
    For Each r In {"#(\d+)#(.*)$~{1}~{2}", "^no such table: (?:\w+\.)?(.+)$~208~Invalid object name '{1}'.",
        "^no such (view|index|trigger): (?:\w+\.)?(.+)$~3701~Cannot drop the {1} '{2}', because it does not exist or you do not have permission.",
        "^no such column: (?:.*\.)?(.+)$~207~Invalid column name '{1}'.",
        "^NOT NULL constraint failed: (\w+)\.(\w+)~515~Cannot insert the value NULL into column '{2}', table '" & db & ".dbo.{1}'; column does not allow nulls. INSERT fails.",
        "^(?:table|index|view|trigger) \[?(.+?)\]? already exists~2714~There is already an object named '{1}' in the database.",
        "near ""(.*?)"": syntax error~102~Incorrect syntax near '{1}'."}
      Dim p = r.Split("~"c), m = M1(msg, p(0))
      If m.Success Then Return New SqlErr(CInt(String.Format(p(1), "", G(m, 1))), String.Format(p(2), "", G(m, 1), G(m, 2)))
    Next
    If Not Rx(msg, "^UNIQUE constraint failed: \w+\.") Then Return New SqlErr(50000, msg)
    ' duplicate key: primary key (2627) or unique index (2601), with the clashing values
    Dim ks = Regex.Matches(msg, "(\w+)\.(\w+)").Cast(Of Match)().ToList(), tbl = G(ks(0), 1), c = x.S.Db.Conn
    Dim im = M1(code, "^\s*INSERT\s+INTO\s+\S+\s*\(([^)]*)\)\s*VALUES\s*\((.*)\)\s*$")
    Try
      If vals Is Nothing AndAlso im.Success Then vals = Args(G(im, 1)).Zip(Args(G(im, 2)), Function(k, v) New KV(Nm(k), Eval(x, v))).ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
    Catch
    End Try
    Dim key = String.Join(", ", ks.Select(Function(k) If(vals IsNot Nothing AndAlso vals.ContainsKey(G(k, 2)), Str(vals(G(k, 2))), "?")))
    Dim cs = String.Join(",", ks.Select(Function(k) G(k, 2)))
    Dim ix = Str(Q(c, "SELECT l.name FROM pragma_index_list(@p0) l WHERE l.""unique"" AND (SELECT group_concat(name) FROM pragma_index_info(l.name)) = @p1 COLLATE NOCASE", tbl, cs))
    If Rx(ix, "^(sqlite_|$)") Then
      Dim pn = M1(TableSql(c, tbl), "CONSTRAINT\s+[\[""]?(\w+)[\]""]?\s+PRIMARY\s+KEY")
      ix = If(pn.Success, G(pn, 1), "PK_" & tbl)
    ElseIf Not Rx(ix, "^PK") Then
      Return New SqlErr(2601, $"Cannot insert duplicate key row in object 'dbo.{tbl}' with unique index '{ix}'. The duplicate key value is ({key}).")
    End If
    Return New SqlErr(2627, $"Violation of PRIMARY KEY constraint '{ix}'. Cannot insert duplicate key in object 'dbo.{tbl}'. The duplicate key value is ({key}).")
  End Function

  Function ExecStmt(x As Ctx, t As String) As Boolean
    Dim m = M1(t, "^EXEC(?:UTE)?\s*\((.*)\)$")
    If m.Success Then
      ' The dynamic SQL runs with the caller's variable dictionary, so it can read and change the
      ' caller's variables, unlike SQL Server, where EXEC of a string runs in its own scope.
      Batch(x.S, Str(Eval(x, G(m, 1))), x.P, True)
    Else
      m = M1(t, "^(?:EXEC(?:UTE)?\s+)?(?:@\w+\s*=\s*)?(" & OB & ")\s*(.*)$")
      Dim al As New List(Of KV)
      For Each a In Args(G(m, 2))
        ' OUT and OUTPUT are stripped and nothing is copied back, so an output parameter never
        ' returns a value to the caller.
        Dim am = M1(Rep(a, "\s+(OUT|OUTPUT)$", ""), "^(?:@(\w+)\s*=\s*)?(.+)$"), e = G(am, 2).Trim()
        ' a bare name is a string (EXEC sp_resetstatus ERP)
        If Not Rx(e, "^DEFAULT$") Then al.Add(New KV(G(am, 1), If(Rx(e, "^([a-z_][\w\-]*|\[.*\])$") AndAlso Not Rx(e, "^NULL$"), Nm(e), Eval(x, e))))
      Next
      CallProc(x.S, Nm(G(m, 1)), al)
    End If
    Return Done(x)
  End Function

  Sub CallProc(s As Session, name As String, av As List(Of KV))
    Dim a0 = If(av.Count > 0, av(0).Value, Nothing), x As New Ctx(s, &HFF)
    Select Case name.ToLowerInvariant()
      Case "sp_executesql"
        For Each a In av.Skip(2) : x.P(a.Key) = a.Value : Next
        Batch(s, Str(a0), x.P, True)
      Case "sp_resetstatus"
        Q(Catalog.Master(), "UPDATE databases SET state=0, state_desc='ONLINE' WHERE name=@p0", Str(a0))
      Case "sp_tablecollations_100", "sp_tablecollations_90"
        x.L.Add(Nm(Str(a0)))
        Run(x, "SELECT cid+1 AS colid, name, NULL AS tds_collation_100, NULL AS collation_name FROM pragma_table_info(" & ChrW(1) & "0" & ChrW(2) & ")")
      Case "sp_updatestats", "sp_recompile", "sp_refreshview"
      Case Else
        Dim def = Str(Q(s.Db.Conn, "SELECT def FROM __proc WHERE name=@p0", name)), i = 0
        If def = "" Then Throw New SqlErr(2812, $"Could not find stored procedure '{name}'.")
        Dim m = M1(Protect(def, x.L), "^\s*(?:CREATE|ALTER)\s+(?:OR\s+ALTER\s+)?PROC(?:EDURE)?\s+" & OB & "\s*(.*?)\bAS\b(.*)$")
        ' parameters: named or positional arguments, else the declared default, else NULL
        For Each pd In Args(Regex.Replace(G(m, 1).Trim(), "^\((.*)\)$", "$1"))
          Dim pm = M1(pd, "^@(\w+)\s+(?:AS\s+)?[\w\[\]]+(?:\s*\([^)]*\))?(?:\s*=\s*(.+?))?(?:\s+(?:OUT|OUTPUT|READONLY))?$")
          If Not pm.Success Then Continue For
          Dim hit = av.FirstOrDefault(Function(k) Eq(G(pm, 1), k.Key))
          If hit.Key Is Nothing AndAlso i < av.Count AndAlso av(i).Key = "" Then hit = av(i)
          ' A declared parameter with no argument and no default gets NULL, where SQL Server fails
          ' the call with error 201.
          x.P(G(pm, 1)) = If(hit.Key IsNot Nothing, hit.Value, If(pm.Groups(2).Success, Eval(x, G(pm, 2)), Nothing))
          i += 1
        Next
        RunList(x, SplitStmts(Rep(G(m, 2), "^\s*BEGIN\b(?!\s+TRAN)(.*)\bEND\s*;?\s*$", "$1")))
    End Select
  End Sub

  ' an RPC request: sp_executesql or a stored procedure with named parameters
  Sub Rpc(s As Session, name As String, av As List(Of KV))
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

  ' one transaction per database at a time, owned by the session that began it
  Sub Tran(s As Session, cmd As String)
    Dim d = s.Db
    ' A BEGIN while the database already has a transaction does nothing, and the owner's first
    ' COMMIT or ROLLBACK ends it. In SQL Server a nested BEGIN TRAN raises @@TRANCOUNT, and only
    ' the outermost COMMIT commits. A COMMIT or ROLLBACK from a session that owns no transaction
    ' is ignored, where SQL Server raises error 3902 or 3903.
    If cmd = "BEGIN" AndAlso d.TranOwner Is Nothing Then
      Q(d.Conn, "BEGIN") : d.TranOwner = s
    ElseIf cmd <> "BEGIN" AndAlso d.TranOwner Is s Then
      d.TranOwner = Nothing
      Try
        Q(d.Conn, cmd)
      Catch
      End Try
    End If
  End Sub

  Sub CreateTable(x As Ctx, tbl As String, t As String)
    Dim fks As New List(Of Match)
    ' ON DELETE and ON UPDATE actions are matched only so they can be removed. The key's delete
    ' trigger then refuses any delete of a referenced row, so CASCADE, SET NULL and SET DEFAULT
    ' never act as they do in SQL Server.
    Dim c = Regex.Replace(Ddl(Tr(t)), ",\s*CONSTRAINT\s+(\S+)\s+FOREIGN\s+KEY\s*\(([^)]*)\)\s*REFERENCES\s+(" & OB & ")\s*\(([^)]*)\)(\s+ON\s+(DELETE|UPDATE)\s+(CASCADE|NO\s+ACTION|SET\s+NULL|SET\s+DEFAULT))*",
                          Function(k)
                            fks.Add(k) : Return ""
                          End Function, IC)
    ' an IDENTITY column becomes INTEGER PRIMARY KEY AUTOINCREMENT, keeping the primary key's name
    Dim id = M1(c, "(\[[^\]]+\]|""[^""]+""|\w+)\s+\w+(?:\s*\([^)]*\))?\s+IDENTITY(?:\s*\(\s*\d+\s*,\s*\d+\s*\))?(?:\s+(?:NOT\s+)?NULL)?(\s+(?:CONSTRAINT\s+(\S+)\s+)?PRIMARY\s+KEY)?")
    If id.Success Then
      Dim pk = M1(c, ",\s*(?:CONSTRAINT\s+(\S+)\s+)?PRIMARY\s+KEY\s*\(([^)]*)\)")
      Dim own = id.Groups(2).Success OrElse Not pk.Success OrElse Eq(Nm(Rep(G(pk, 2), "\s+(ASC|DESC)\s*$", "")), Nm(G(id, 1))), pn = G(id, 3) & G(pk, 1)
      Dim rp = If(own, G(id, 1) & " INTEGER" & If(pn <> "", " CONSTRAINT " & pn, "") & " PRIMARY KEY AUTOINCREMENT", Rep(id.Value, "\s+IDENTITY.*$", ""))
      If own AndAlso pk.Success AndAlso pk.Index > id.Index Then c = c.Remove(pk.Index, pk.Length)
      c = c.Substring(0, id.Index) & rp & c.Substring(id.Index + id.Length)
    End If
    Run(x, c)
    For Each k In fks
      AddFk(x, tbl, Nm(G(k, 1)), Args(G(k, 2)).Select(AddressOf Nm).ToList(), Nm(G(k, 3)), Args(G(k, 4)).Select(AddressOf Nm).ToList(), False)
    Next
  End Sub

  Sub AlterTable(x As Ctx, tbl As String, rest As String)
    Dim c = x.S.Db.Conn, chk = Not Rx(rest, "^WITH\s+NOCHECK\s"), m As Match
    rest = Rep(rest, "^WITH\s+(NO)?CHECK\s+", "")
    ' These forms return with no effect. NOCHECK CONSTRAINT leaves the foreign key's triggers
    ' enforcing, and WITH CHECK CHECK CONSTRAINT neither checks existing rows nor clears
    ' is_not_trusted, unlike SQL Server.
    If Rx(rest, "^(CHECK|NOCHECK|ENABLE|DISABLE)\s") Then Return
    m = M1(rest, "^ADD\s+CONSTRAINT\s+(\S+)\s+FOREIGN\s+KEY\s*\(([^)]*)\)\s*REFERENCES\s+(" & OB & ")\s*\(([^)]*)\)")
    If m.Success Then AddFk(x, tbl, Nm(G(m, 1)), Args(G(m, 2)).Select(AddressOf Nm).ToList(), Nm(G(m, 3)), Args(G(m, 4)).Select(AddressOf Nm).ToList(), chk) : Return
    m = M1(rest, "^ADD\s+CONSTRAINT\s+(\S+)\s+(?:PRIMARY\s+KEY|UNIQUE)\s*(?:(?:NON)?CLUSTERED\s*)?\(([^)]*)\)")
    If m.Success Then
      If Q(c, "SELECT 1 FROM sys_objects WHERE name=@p0 COLLATE NOCASE", Nm(G(m, 1))) IsNot Nothing Then Throw New SqlErr(2714, $"There is already an object named '{Nm(G(m, 1))}' in the database.")
      Q(c, $"CREATE UNIQUE INDEX [{Nm(G(m, 1))}] ON [{tbl}] ({G(m, 2)})") : Return
    End If
    ' Other ADD CONSTRAINT forms, such as CHECK or DEFAULT, are accepted and dropped, so their
    ' rules are not enforced.
    If Rx(rest, "^ADD\s+CONSTRAINT\s") Then Return
    m = M1(rest, "^DROP\s+CONSTRAINT\s+(?:IF\s+EXISTS\s+)?(\S+)")
    If m.Success Then
      Dim n = Nm(G(m, 1))
      If Q(c, "SELECT 1 FROM __fk WHERE name=@p0", n) IsNot Nothing Then
        DropFk(c, n)
      ElseIf Has(c, "index", n) Then
        Q(c, $"DROP INDEX [{n}]")
      ElseIf Not Rx(TableSql(c, tbl), "CONSTRAINT\s+[\[""]?" & Regex.Escape(n) & "\b") Then
        x.S.W.Msg(False, 3728, 16, $"'{n}' is not a constraint.")
        Throw New SqlErr(3727, "Could not drop constraint. See previous errors.")
      End If
      Return
    End If
    m = M1(rest, "^ALTER\s+COLUMN\s+(\S+)\s+\[?(\w+)\]?\s*(\(\s*(?:\d+|max)\s*(?:,\s*\d+\s*)?\))?")
    If m.Success Then AlterColumn(x, tbl, Nm(G(m, 1)), Ddl(G(m, 2) & G(m, 3))) : Return
    m = M1(rest, "^(ADD|DROP\s+COLUMN)\s+(.+)$")
    If Not m.Success Then Throw New SqlErr(50000, "ALTER TABLE form not supported by the stand-in: " & rest)
    For Each a In Args(Ddl(Tr(G(m, 2))))
      Q(c, Restore($"ALTER TABLE [{tbl}] {If(Rx(G(m, 1), "DROP"), "DROP COLUMN [" & Nm(a) & "]", "ADD COLUMN " & Rep(a, "\s+IDENTITY\s*(\([^)]*\))?", ""))}", x.L))
    Next
  End Sub

  ' changes a column's declared type by rewriting the table's CREATE statement in sqlite_master
  Sub AlterColumn(x As Ctx, tbl As String, col As String, typ As String)
    Dim c = x.S.Db.Conn, sql = TableSql(c, tbl), e = Regex.Escape(col)
    If sql = "" Then Throw New SqlErr(4902, $"Cannot find the object ""{tbl}"" because it does not exist or you do not have permissions.")
    Dim m = M1(sql, "[(,]\s*(?:\[" & e & "\]|""" & e & """|\b" & e & "\b)\s+(\w+(?:\s*\([^)]*\))?(?:\s+COLLATE\s+NOCASE)?)")
    If Not m.Success Then Throw New SqlErr(4924, $"ALTER TABLE ALTER COLUMN failed because column '{col}' does not exist in table '{tbl}'.")
    ' A column declared INTEGER, which is what an IDENTITY column becomes, keeps its type and the
    ' ALTER is ignored.
    If Eq(G(m, 1), "INTEGER") Then Return
    Dim v = CLng(Q(c, "PRAGMA schema_version"))
    Q(c, "PRAGMA writable_schema=ON")
    Try
      ' Only the declared type text changes. Stored values are not converted or checked, whereas
      ' SQL Server converts each value and fails the ALTER when one does not fit.
      Q(c, "UPDATE sqlite_master SET sql=@p0 WHERE type='table' AND name=@p1 COLLATE NOCASE", sql.Substring(0, m.Groups(1).Index) & typ & sql.Substring(m.Groups(1).Index + m.Groups(1).Length), tbl)
      Q(c, "PRAGMA schema_version=" & (v + 1))
    Finally
      Q(c, "PRAGMA writable_schema=OFF")
    End Try
  End Sub

  Function Conflict(op As String, kind As String, name As String, db As String, t As String, col As String) As String
    Return $"The {op} statement conflicted with the {kind} constraint ""{name}"". The conflict occurred in database ""{db}"", table ""dbo.{t}"", column '{col}'."
  End Function

  ' a foreign key: kept in __fk (sys.foreign_keys), enforced by triggers
  Sub AddFk(x As Ctx, tbl As String, name As String, cs As List(Of String), rt As String, rcs As List(Of String), check As Boolean)
    Dim c = x.S.Db.Conn, db = x.S.Db.Name
    If Q(c, "SELECT 1 FROM sys_objects WHERE name=@p0 COLLATE NOCASE", name) IsNot Nothing Then Throw New SqlErr(2714, $"There is already an object named '{name}' in the database.")
    If Not Has(c, "table", tbl) Then Throw New SqlErr(4902, $"Cannot find the object ""{tbl}"" because it does not exist or you do not have permissions.")
    If Not Has(c, "table", rt) Then Throw New SqlErr(1767, $"Foreign key '{name}' references invalid table '{rt}'.")
    Dim cond = Function(a As String, b As String) String.Join(" AND ", cs.Select(Function(k, i) $"{b}[{rcs(i)}]={a}[{k}]"))
    Dim nn = Function(a As String) String.Join(" AND ", cs.Select(Function(k) $"{a}[{k}] IS NOT NULL"))
    If check AndAlso Q(c, $"SELECT 1 FROM [{tbl}] c WHERE {nn("c.")} AND NOT EXISTS (SELECT 1 FROM [{rt}] p WHERE {cond("c.", "p.")})") IsNot Nothing Then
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
    For Each a In Args(list).Select(AddressOf Nm)
      If Not Has(c, "table", a) Then
        If ifEx Then Continue For
        Throw New SqlErr(3701, $"Cannot drop the table '{a}', because it does not exist or you do not have permission.")
      End If
      If Q(c, "SELECT 1 FROM __fk WHERE referenced_table=@p0 AND parent_table<>@p0", a) IsNot Nothing Then Throw New SqlErr(3726, $"Could not drop object 'dbo.{a}' because it is referenced by a FOREIGN KEY constraint.")
      For Each f In Col0(c, "SELECT name FROM __fk WHERE parent_table=@p0", a) : DropFk(c, f) : Next
      Q(c, $"DROP TABLE [{a}]")
    Next
  End Sub

  Sub AlterDb(name As String, opt As String, onoff As String)
    If Catalog.Get(name) Is Nothing Then Throw New SqlErr(5011, $"User does not have permission to alter database '{name}', the database does not exist, or the database is not in a state that allows access checks.")
    Dim setc = ""
    ' Any option not listed here is accepted with no effect.
    Select Case opt
      Case "READ_COMMITTED_SNAPSHOT" : setc = "is_read_committed_snapshot_on=" & If(onoff = "ON", 1, 0)
      Case "EMERGENCY" : setc = "state=5, state_desc='EMERGENCY'"
      Case "ONLINE" : setc = "state=0, state_desc='ONLINE'"
      Case "OFFLINE" : setc = "state=6, state_desc='OFFLINE'"
      Case "SINGLE_USER" : setc = "user_access=1, user_access_desc='SINGLE_USER'"
      Case "RESTRICTED_USER" : setc = "user_access=2, user_access_desc='RESTRICTED_USER'"
      Case "MULTI_USER" : setc = "user_access=0, user_access_desc='MULTI_USER'"
    End Select
    If setc <> "" Then Q(Catalog.Master(), $"UPDATE databases SET {setc} WHERE name=@p0", name)
  End Sub

  ' DBCC CHECKDB: PRAGMA integrity_check; a repair needs SINGLE_USER and brings the database ONLINE
  Sub Dbcc(x As Ctx, cmd As String, a As List(Of String))
    If cmd = "CHECKDB" Then
      Dim name = If(a.Count > 0 AndAlso a(0) <> "0", Nm(Restore(a(0), x.L).Trim("'"c)), x.S.Db.Name), d = Catalog.Get(name)
      If d Is Nothing Then Throw New SqlErr(2520, $"Could not find database '{name}'. The database either does not exist, or was dropped before a statement tried to use it. Verify if the database exists by querying the sys.databases catalog view.")
      Dim repair = a.Skip(1).Any(Function(k) Rx(k, "^REPAIR"))
      If repair AndAlso CLng(Q(Catalog.Master(), "SELECT user_access FROM databases WHERE name=@p0", d.Name)) <> 1 Then Throw New SqlErr(7919, "Repair statement not processed. Database needs to be in single user mode.")
      Dim bad = Col0(d.Conn, "PRAGMA integrity_check").Where(Function(k) k <> "ok").Count()
      If repair Then Q(d.Conn, "REINDEX") : Q(Catalog.Master(), "UPDATE databases SET state=0, state_desc='ONLINE' WHERE name=@p0", d.Name)
      ' The allocation error count is always 0, and the consistency count is the number of
      ' integrity_check lines other than ok. A REPAIR option only runs REINDEX and marks the
      ' database ONLINE.
      x.S.W.Msg(True, 8989, 0, $"CHECKDB found 0 allocation errors and {bad} consistency errors in database '{d.Name}'.")
    End If
    x.S.W.Msg(True, 2528, 0, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
  End Sub

  ' SqlBulkCopy's rows, inserted under one savepoint: any error refuses the whole load
  Sub BulkInsert(s As Session, tbl As String, cols As List(Of Col), rows As List(Of Object()))
    Dim c = s.Db.Conn, vals = NewVars()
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
      Dim er = MapErr(New Ctx(s, &HFD), e, vals)
      s.W.Msg(False, er.Num, 16, er.Message) : s.W.Done(&HFD, 2, 0, 0)
    End Try
  End Sub
End Module
