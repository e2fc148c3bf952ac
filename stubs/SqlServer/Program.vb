' Plain stand-in for SQL Server for the Servis tool's tests and start, not a general T-SQL engine.
' This file: command line, the catalog of databases (one SQLite file each, master holds sys.databases)
' and the listener. SqlServer.dll [--port 1433] [--bind 127.0.0.1] --data <folder> [--db NAME=a.sql,b.sql ...]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Class Db
  Public Name As String, Conn As SqliteConnection, TranOwner As Session
End Class

Public Module Catalog
  Public Dir As String, All As New Dictionary(Of String, Db)(StringComparer.OrdinalIgnoreCase), NextId As Integer = 5

  Function [Get](name As String) As Db
    Dim d As Db = Nothing
    All.TryGetValue(name, d) : Return d
  End Function
  Function Master() As SqliteConnection
    Return All("master").Conn
  End Function

  ' opens (fresh: recreates) NAME.db, prepares its connection and registers it in sys.databases
  Function Open(name As String, Optional fresh As Boolean = False) As Db
    Dim f = Path.Combine(Dir, name & ".db"), isM = name.Equals("master", StringComparison.OrdinalIgnoreCase)
    If fresh Then File.Delete(f) : File.Delete(f & "-journal")
    Dim d As New Db With {.Name = name, .Conn = New SqliteConnection("Data Source=" & f & ";Pooling=False")}
    d.Conn.Open()
    If isM Then
      Engine.Q(d.Conn, "CREATE TABLE IF NOT EXISTS databases(name nvarchar(128) COLLATE NOCASE PRIMARY KEY, database_id int, state tinyint, state_desc nvarchar(60), user_access tinyint, user_access_desc nvarchar(60), is_read_committed_snapshot_on bit)")
    Else
      Engine.Q(d.Conn, "ATTACH DATABASE @p0 AS master", Path.Combine(Dir, "master.db"))
    End If
    Engine.Setup(d, If(isM, "main", "master"))
    All(name) = d
    ' Each database gets a sys.databases row that always says ONLINE, MULTI_USER and
    ' read-committed snapshot off, whatever the database's real settings, unlike SQL Server, where
    ' these columns follow each database's state.
    Engine.Q(Master(), "INSERT OR REPLACE INTO databases VALUES(@p0, @p1, 0, 'ONLINE', 0, 'MULTI_USER', 0)", name, If(isM, 1, NextId))
    If Not isM Then NextId += 1
    Return d
  End Function
End Module

Public Module Program
  ''' <summary>
  ''' Every batch, RPC, bulk load and transaction request from any connection runs under this one
  ''' lock, so requests run one at a time, unlike SQL Server, which serves sessions concurrently.
  ''' </summary>
  Public Gate As New Object

  Sub Main(args As String())
    Dim port = 1433, data = "data", bind = "127.0.0.1", dbs As New List(Of String)
    For i = 0 To args.Length - 2
      Select Case args(i)
        Case "--port" : port = CInt(args(i + 1))
        Case "--bind" : bind = args(i + 1)
        Case "--data" : data = args(i + 1)
        Case "--db" : dbs.Add(args(i + 1))
      End Select
    Next
    Catalog.Dir = Path.GetFullPath(data)
    Directory.CreateDirectory(Catalog.Dir)
    Catalog.Open("master", True)
    For Each spec In dbs
      Dim p = (spec & "=").IndexOf("="c), d = Catalog.Open(spec.Substring(0, p), True)
      For Each f In (spec & "=").Substring(p + 1).Split({","c, "="c}, StringSplitOptions.RemoveEmptyEntries)
        RunScript(d, f)
      Next
    Next
    For Each f In Directory.GetFiles(Catalog.Dir, "*.db")
      If Catalog.Get(Path.GetFileNameWithoutExtension(f)) Is Nothing Then Catalog.Open(Path.GetFileNameWithoutExtension(f))
    Next
    Dim l As New TcpListener(IPAddress.Parse(bind), port)
    l.Start()
    Console.WriteLine("READY " & CType(l.LocalEndpoint, IPEndPoint).Port)
    Do
      Dim s As New Session(l.AcceptTcpClient())
      Dim t As New Thread(AddressOf s.Run) With {.IsBackground = True}
      t.Start()
    Loop
  End Sub

  ' runs a script into a database batch by batch (GO lines); errors go to stderr
  Sub RunScript(d As Db, f As String)
    Dim s As New Session(Nothing) With {.Db = d}
    For Each b In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
      s.W = New W
      Try
        Engine.Batch(s, b, Nothing)
      Catch ex As StopEx
      Catch ex As Exception
        s.W.Errors.Add(ex.Message)
      End Try
      For Each e In s.W.Errors
        Console.Error.WriteLine(Path.GetFileName(f) & ": " & e)
      Next
    Next
  End Sub
End Module
