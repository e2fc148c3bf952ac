' Stand-in for the ERP's update server, for the Servis tool's start and tests: a plain HTTP
' server on 127.0.0.1. A request for <name>.rar, under any path, is answered with a zip archive
' of <name>.txt from the given folder (the WinRAR stand-in extracts zip); anything else is 404.
' Usage: UpdateServer.dll <port> <folder>
Imports System.IO
Imports System.IO.Compression
Imports System.Net

Module UpdateServer
    Sub Main(args As String())
        Dim dinleyici As New HttpListener()
        dinleyici.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        dinleyici.Start()
        Console.WriteLine("READY " & args(0))
        Do
            Dim istek = dinleyici.GetContext()
            Dim ad = Path.GetFileName(istek.Request.Url.AbsolutePath)
            Dim metin = Path.Combine(args(1), Path.ChangeExtension(ad, ".txt"))
            If ad.EndsWith(".rar") AndAlso File.Exists(metin) Then
                Using bellek As New MemoryStream()
                    Using arsiv As New ZipArchive(bellek, ZipArchiveMode.Create, True)
                        arsiv.CreateEntryFromFile(metin, Path.GetFileName(metin))
                    End Using
                    istek.Response.ContentLength64 = bellek.Length
                    bellek.WriteTo(istek.Response.OutputStream)
                End Using
            Else
                istek.Response.StatusCode = 404
            End If
            istek.Response.Close()
        Loop
    End Sub
End Module
