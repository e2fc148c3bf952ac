Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program's forms on one UI thread, answers their message boxes (keeping the text),
''' and restarts the SQL Server stand-in on fresh sample databases.
''' </summary>
Public Module Ortam
    ''' <summary>
    ''' This holds the texts of the message boxes answered since the last YeniServis, in the order
    ''' they were answered.
    ''' </summary>
    Public ReadOnly Mesajlar As New List(Of String)
    ''' <summary>
    ''' The folder the tests run from, which serves as the program's folder for archives and for the
    ''' config file.
    ''' </summary>
    Public ReadOnly Klasor As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Kontrol lives on the UI thread, and Invoke or BeginInvoke on it runs work there. Sunucu is
    ''' the database server process.
    ''' </summary>
    Private Kontrol As Control
    Private Sunucu As Process

    Sub New()
        ' At process exit the server is killed and the UI thread's loop is ended, so neither
        ' outlives the run.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                            If Sunucu IsNot Nothing AndAlso Not Sunucu.HasExited Then Sunucu.Kill()
                                                            If Kontrol IsNot Nothing Then Kontrol.Invoke(New Action(AddressOf Application.ExitThread))
                                                        End Sub
    End Sub

    Public Sub Calistir(ByVal islem As Action)
        ' The first call starts the UI thread and later calls reuse it, so every test shares one
        ' thread and its forms.
        If Kontrol Is Nothing Then
            Dim hazir As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    Kontrol = New Control()
                                    ' Reading Handle forces the handle to be created, and Invoke
                                    ' and BeginInvoke need that handle. Calls made before
                                    ' Application.Run wait in the queue.
                                    Dim h = Kontrol.Handle
                                    ' This WinForms timer ticks every 100 ms on this thread, so
                                    ' message boxes are answered even inside a modal loop.
                                    Dim zaman As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
                                    AddHandler zaman.Tick, AddressOf KutulariYanitla
                                    hazir.Set()
                                    Application.Run()
                                End Sub)
            ' As a background thread it ends with the process, and as an STA thread it can host
            ' WinForms.
            t.IsBackground = True
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            hazir.WaitOne()
        End If
        ' Invoke blocks until islem finishes and rethrows any exception it raised on this calling
        ' thread.
        Kontrol.Invoke(islem)
    End Sub

    ''' <summary>Runs the action once the UI thread is free again, e.g. inside a modal window.</summary>
    Public Sub Sonra(ByVal islem As Action)
        Kontrol.BeginInvoke(islem)
    End Sub

    Private Sub KutulariYanitla(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            ' Only boxes still waiting for an answer are taken, so no box is recorded twice across
            ' ticks. The text is read from a private field by reflection, and the box is answered
            ' Yes.
            If f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None Then
                Mesajlar.Add(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f).ToString)
                f.DialogResult = DialogResult.Yes
            End If
        Next
    End Sub

    ''' <summary>A new main window, loaded, with the password (and the day's code) typed.</summary>
    Public Function YeniServis(Optional ByVal sifre As String = "9002032077", Optional ByVal gunKodu As Boolean = False) As servis.Servis
        Dim formlar = servis.My.MyProject.Forms
        ' Setting the default instance to Nothing makes the next access build a new Servis, so
        ' each test starts from a fresh window.
        formlar.Servis = Nothing
        Mesajlar.Clear()
        Dim f = formlar.Servis
        f.Show()
        f.sifre_karsilik.Text = sifre
        ' The day's code is the day times 3 followed by the day plus 2. On the 14th, for example,
        ' this gives 42 and 16, typed as 4216.
        If gunKodu Then f.sifre_karsilik.Text = CStr(Date.Now.Day * 3) & CStr(Date.Now.Day + 2)
        Return f
    End Function

    ''' <summary>The lines of the main window's list.</summary>
    Public Function Satirlar(ByVal f As servis.Servis) As String
        ' The lines are joined with " | ", so Contains can match text inside a single line.
        Return String.Join(" | ", f.hatalar.Items.Cast(Of Object))
    End Function

    Public Sub TazeVeri()
        ' The old server is waited for before the new one starts, so two servers never run at
        ' once.
        If Sunucu IsNot Nothing AndAlso Not Sunucu.HasExited Then
            Sunucu.Kill()
            Sunucu.WaitForExit()
        End If
        ' The command line comes from SERVIS_SQLSERVER, with its line breaks turned into spaces.
        Dim bilgi As New ProcessStartInfo("dotnet", Environment.GetEnvironmentVariable("SERVIS_SQLSERVER").Replace(vbLf, " "))
        bilgi.UseShellExecute = False
        bilgi.RedirectStandardOutput = True
        Sunucu = Process.Start(bilgi)
        ' Startup output is read until a line starts with READY. Only then do the tests connect.
        Do Until Sunucu.StandardOutput.ReadLine().StartsWith("READY")
        Loop
        ' Pooled connections to the killed server are dropped, so the next query opens a fresh
        ' one.
        SqlConnection.ClearAllPools()
    End Sub

    Public Function Sorgu(ByVal sql As String, Optional ByVal db As String = "ERP") As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, "Data Source=127.0.0.1;Initial Catalog=" & db & ";User ID=sa;Password=servis")
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function Deger(ByVal sql As String, Optional ByVal db As String = "ERP") As Object
        ' This returns the first column of the first row, and an empty result throws.
        Return Sorgu(sql, db).Rows(0)(0)
    End Function

    Public Function Liste(ByVal sql As String, Optional ByVal db As String = "ERP") As String
        ' This returns the first column's values joined by commas, and no rows gives an empty
        ' string.
        Return String.Join(",", Sorgu(sql, db).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
    End Function

    ''' <summary>Rewrites the ERP config file beside the program; the caller reloads it.</summary>
    Public Sub AyarDegistir(ByVal eski As String, ByVal yeni As String)
        Dim dosya = Path.Combine(Klasor, "Erp12.exe.config")
        ' The edit is a plain text replacement, so eski must appear in the file exactly as it is
        ' written.
        File.WriteAllText(dosya, File.ReadAllText(dosya).Replace(eski, yeni))
    End Sub
End Module
