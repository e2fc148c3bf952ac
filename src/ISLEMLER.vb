' Runs maintenance scripts against the SQL Server database whose connection-string name is held in
' Data: it applies a versioned index script, empties demo or all data, and rebuilds the SEQUNCES
' table. Each script archive comes through DosyayiNettenIndir, which uses a local copy or
' downloads one from the server. The script text is then split into statements, and each statement
' runs through DatadaYap on its own connection. DatadaYap counts errors that mention a
' MecburiTablolar name as success, and it retries a failed foreign-key add once WITH NOCHECK.
' Progress goes out through the Mesaj and IndexCount events and an optional progress bar, and Data
' must be set before any public method runs.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports DevExpress.XtraEditors
Imports DevExpress.Data
Imports DevExpress.XtraTreeList

Public Class ISLEMLER
    Public Hst As Hashtable
    ''' <summary>
    ''' Table names that DatadaYap looks for inside an exception message, as plain substrings; a
    ''' match makes the failed statement count as succeeded. The list is filled once here and read
    ''' on every failed statement.
    ''' </summary>
    Public MecburiTablolar As ArrayList
    Public Event Mesaj(ByVal d As String)
    Public Event Sayi(ByVal d As Integer)
    Public Event IndexCount(ByVal d As Integer)
    Public Sub New()
        MecburiTablolar = New ArrayList
        MecburiTablolar.Add("MARKET_KASA_TERAZI_MARKALARI")
        MecburiTablolar.Add("POS_ALINACAK_TABLOLAR")
        MecburiTablolar.Add("STOK_KDV_SIRA")
        MecburiTablolar.Add("FIS_DETAY_SATIR_TURU")
        MecburiTablolar.Add("E_FATURA_TIPI")
        MecburiTablolar.Add("E_FATURA_KABUL_DURUMU")
        MecburiTablolar.Add("STOK_SEVIYE_UYARISI")
        MecburiTablolar.Add("SEQUNCES")
        MecburiTablolar.Add("RAPOR_BELGE")
        MecburiTablolar.Add("FINANS_ISLEM_TURU")
        MecburiTablolar.Add("POS_SIPARIS_TIPI")
        MecburiTablolar.Add("LOKASYON_TALEP_TIP")
        MecburiTablolar.Add("FIS_BASIM_TIPI")
        MecburiTablolar.Add("INTERNET_ODEME_SEKLI")
        MecburiTablolar.Add("CARI_PROTOKOL_TANIM")
        MecburiTablolar.Add("PC_AD")
        MecburiTablolar.Add("RECETE_TIPI")
        MecburiTablolar.Add("FIS_TURU")
        MecburiTablolar.Add("POS_PAKET_DURUMU")
        MecburiTablolar.Add("_EKTABLOLAR")

    End Sub
    ''' <summary>
    ''' All status text is sent to listeners through here; none of it is thrown or returned to the
    ''' caller.
    ''' </summary>
    Private Sub DegistiEvent(ByVal drm As String)
        RaiseEvent Mesaj(drm)
    End Sub
    ''' <summary>
    ''' TekTekAl raises this with the 1-based count of rows it has tried to insert so far.
    ''' </summary>
    Private Sub DegistiIndex(ByVal d As Integer)
        RaiseEvent IndexCount(d)
    End Sub
    Private _Data As String
    ''' <summary>
    ''' Holds the configuration connection-string name, not a connection string. It goes to every
    ''' DataLayer and DataDapper call and to DatadaYap, and Indexle matches it against
    ''' ConfigurationManager.ConnectionStrings to find the catalog name.
    ''' </summary>
    Property Data() As String
        Get
            Return _Data
        End Get
        Set(ByVal value As String)
            _Data = value
        End Set
    End Property

    ''' <summary>
    ''' The order of steps matters. The stripped version names the archive, IndexleriSil runs the
    ''' drop statements, read-committed snapshot is turned on if it is off, and only then is the
    ''' index script applied. For example, version "1.2.3" gives SurumNo "123", archive INDEX123.rar
    ''' and script INDEX123.txt. If the archive cannot be obtained, nothing is dropped or applied.
    ''' </summary>
    Public Sub Indexle(Optional ByVal p As ProgressBarControl = Nothing)
        Dim dbl As New DataLayer
        Dim SurumNo = dbl.GetString("SELECT VERSION FROM VERSION", Data).Replace(".", "").Replace(",", "")
        Servis.Text = SurumNo
        Dim f = "INDEX" + SurumNo + ".rar"
        If DosyayiNettenIndir(f) Then
            If Not IsNothing(p) Then
                p.Reset()
                p.Position = 0
            End If
            DegistiEvent("İndexler alınıyor")
            IndexleriSil(dbl)
            DegistiEvent("Kontroller yapılıyor")
            Dim veritabaniAdi As String = String.Empty
            ' If several entries share the name, the last one wins. If none matches, veritabaniAdi
            ' stays empty and the snapshot check is skipped.
            For Each connection As ConnectionStringSettings In System.Configuration.ConfigurationManager.ConnectionStrings
                If connection.Name = Data Then
                    Dim connectionString = connection.ToString
                    Dim builder = New SqlClient.SqlConnectionStringBuilder(connectionString)
                    veritabaniAdi = builder.InitialCatalog
                End If
            Next
            If veritabaniAdi <> "" Then
                ' Single quotes are doubled so a name that contains an apostrophe stays one string
                ' literal.
                Dim snapshotAcik = dbl.GetBoolen("SELECT is_read_committed_snapshot_on FROM sys.databases WHERE name= '" + veritabaniAdi.Replace("'", "''") + "'", Data)

                If Not snapshotAcik Then
                    DegistiEvent("Set READ_COMMITTED_SNAPSHOT ON")
                    ' Closing brackets are doubled so the name stays a single bracketed
                    ' identifier.
                    Dim READ_COMMITTED_SNAPSHOT_ON As String = "ALTER DATABASE [" + veritabaniAdi.Replace("]", "]]") + "] Set READ_COMMITTED_SNAPSHOT On"
                    dbl.SaveRow(READ_COMMITTED_SNAPSHOT_ON, Data)
                End If
            End If
            If Data <> "" Then
                f = "INDEX" + SurumNo + ".txt"
                DegistiEvent("İndexler yeniden oluşturuluyor")
                ' Statements in this file are separated by the literal text GO-GO, not by GO lines
                ' as in the demo script.
                Index_Uygula(f, "GO-GO", p) 'indexleri yeniden olustur
            End If
        End If
    End Sub
    ''' <summary>
    ''' GetDataTable is given the bare name ALL_KONTROL. Each returned row carries one statement in
    ''' its ST column, and these run in row order; a failed one is echoed through Mesaj. EXEC
    ''' ALL_DELETE_STATISTIK runs at the end even when the list is Nothing or empty.
    ''' </summary>
    Private Sub IndexleriSil(Optional ByVal dbl As DataLayer = Nothing)
        If IsNothing(dbl) Then dbl = New DataLayer
        DegistiEvent("İndexler alınıyor")
        Dim sorgu As String = "ALL_KONTROL"
        Dim dt = dbl.GetDataTable(sorgu, Data)
        DegistiEvent("İndexler siliniyor")
        If IsNothing(dt) Then DegistiEvent("!!!!!! " + sorgu + "  : Calismadi !!!!! ")
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                sorgu = dt.Rows(i)("ST").ToString()
                If (Not dbl.SaveRow(sorgu, Data)) Then DegistiEvent(dt.Rows(i)("ST").ToString())
            Next
        End If
        dbl.SaveRow("EXEC ALL_DELETE_STATISTIK", Data)
    End Sub
    'dosya Indexler
    Private Sub Index_Uygula(ByVal dosya As String, Optional ByVal splt As String = "GO-GO", Optional ByVal p As ProgressBarControl = Nothing)
        ' snc turns False only when reading the file or splitting it throws. Errors on single
        ' statements are swallowed by the inner Try, and DatadaYap failures only raise sayi, so
        ' the COMPLATE message also appears when statements failed.
        Dim snc As Boolean = True
        Try
            Dim strSQL As String = File.ReadAllText(Application.StartupPath + "/" + dosya)
            Dim strArray As String() = Split(strSQL, splt) 'aralık
            If Not IsNothing(p) Then
                p.Reset()
                ' Maximum counts every piece, including blank ones that are skipped without a
                ' step. For example, "A GO-GO  GO-GO B" gives 3 pieces but only 2 steps.
                p.Properties.Maximum = strArray.Count
                p.Position = 0
            End If
            Dim sayi = 0
            For Each sqlstr In strArray
                If sqlstr.Trim <> "" Then
                    Try
                        If Not DatadaYap(sqlstr, Data, sayi) Then
                            sayi = sayi + 1
                        End If
                        If Not IsNothing(p) Then
                            p.PerformStep()
                            p.Update()
                        End If
                    Catch
                    End Try
                End If

            Next
        Catch ex As Exception
            snc = False
        End Try
        If snc Then
            DegistiEvent("****** C O M P L A T E ******")
        Else
            DegistiEvent("?????? E R R O R ??????")
        End If
    End Sub

    ''' <summary>
    ''' Works like IndexleriSil, but with ALL_CONSTRAIT and with no message when the table comes
    ''' back Nothing. SaveRow failures are reported and the loop carries on.
    ''' </summary>
    Private Sub ConstraitSil(Optional ByVal dbl As DataLayer = Nothing)
        If IsNothing(dbl) Then dbl = New DataLayer
        DegistiEvent("Constrait alınıyor")
        Dim sorgu As String = "ALL_CONSTRAIT"
        Dim dt = dbl.GetDataTable(sorgu, Data)
        DegistiEvent("Constrait siliniyor")
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                sorgu = dt.Rows(i)("ST").ToString()
                If (Not dbl.SaveRow(sorgu, Data)) Then DegistiEvent(dt.Rows(i)("ST").ToString())
            Next
        End If
    End Sub
    ''' <summary>
    ''' Makes two full passes. Each pass drops constraints through ConstraitSil, runs every
    ''' statement of demo_bosalt.txt, and then replays the saved ALL_CONSTRAIT_ADD statements. This
    ''' way the delete statements run while no constraint can block them.
    ''' </summary>
    Public Function DemoDatayiBosalt(Optional ByVal p As ProgressBarControl = Nothing) As Boolean
        Dim dosyaYolu As String = Path.Combine(Application.StartupPath, "demo_bosalt.txt")
        If DosyayiNettenIndir("demo_bosalt.rar") Then
            If File.Exists(dosyaYolu) Then
                Dim dbl = New DataLayer
                Dim sorgu As String = "ALL_CONSTRAIT_ADD"
                ' Read once, before the first ConstraitSil, and replayed after each pass to put
                ' the constraints back. Unread, no constraint is dropped.
                Dim dt = dbl.GetDataTable(sorgu, Data)
                If IsNothing(dt) Then Return False
                ' i takes the values 0 and 1, so the whole drop, run and re-add cycle happens
                ' twice.
                For i = 0 To 1
                    ConstraitSil(dbl)
                    Dim sayi As Integer
                    Try
                        Dim strArray() As String
                        ' A line counts as a separator only when GO stands alone on it, in any
                        ' case and with optional surrounding whitespace. Multiline lets ^ and $
                        ' match at each line, and \s* takes up a trailing carriage return. For
                        ' example, "DELETE A\r\nGO\r\nDELETE B" splits into two statements.
                        strArray = Regex.Split(File.ReadAllText(dosyaYolu), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        If Not IsNothing(p) Then
                            p.Reset()
                            p.Properties.Maximum = strArray.Count
                            p.Position = 0
                        End If
                        For Each sqlstr In strArray
                            If Not String.IsNullOrWhiteSpace(sqlstr) Then
                                Try
                                    If Not DatadaYap(sqlstr, Data, sayi) Then
                                        sayi = sayi + 1
                                    End If
                                    If Not IsNothing(p) Then
                                        p.PerformStep()
                                        p.Update()
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                        DegistiEvent("*** Demo data boşaltıldı ***")
                    Catch ex As Exception
                        DegistiEvent(ex.Message)
                    End Try
                    ' Constraints are re-added after every pass, even when the script threw.
                    ' SaveRow results are not checked here.
                    If dt.Rows.Count > 0 Then
                        For Each dtrw As DataRow In dt.Rows
                            sorgu = dtrw("ST").ToString()
                            dbl.SaveRow(sorgu, Data)
                        Next
                    End If
                Next
                ' Returns True once both passes end, even if statements failed. False only means
                ' the archive, the script file or the constraint list was not available.
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Follows the same two-pass cycle as DemoDatayiBosalt. After the demo script, it also runs
    ''' each string in bosaltilacakTablolar. These strings go straight to DatadaYap, so they must be
    ''' complete SQL statements, not table names.
    ''' </summary>
    Public Function TumDatayiBosalt(ByVal bosaltilacakTablolar As List(Of String), Optional ByVal p As ProgressBarControl = Nothing) As Boolean
        Dim dosyaYolu As String = Path.Combine(Application.StartupPath, "demo_bosalt.txt")
        If DosyayiNettenIndir("demo_bosalt.rar") Then
            If File.Exists(dosyaYolu) Then
                Dim dbl = New DataLayer
                Dim sorgu As String = "ALL_CONSTRAIT_ADD"
                Dim dt = dbl.GetDataTable(sorgu, Data)
                If IsNothing(dt) Then Return False
                For i = 0 To 1
                    ConstraitSil(dbl)
                    Dim sayi As Integer
                    Try
                        Dim strArray() As String = Regex.Split(File.ReadAllText(dosyaYolu), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        If Not IsNothing(p) Then
                            p.Reset()
                            ' The bar spans both loops: the script pieces plus the caller's
                            ' statements.
                            p.Properties.Maximum = strArray.Count + bosaltilacakTablolar.Count
                            p.Position = 0
                        End If
                        For Each sqlstr In strArray
                            If sqlstr.Trim <> "" Then
                                Try
                                    If Not DatadaYap(sqlstr, Data, sayi) Then
                                        sayi = sayi + 1
                                    End If
                                    If Not IsNothing(p) Then
                                        p.PerformStep()
                                        p.Update()
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                        DegistiEvent("*** Demo data boşaltıldı ***")
                        ' The failure count restarts for the caller's statements.
                        sayi = 0
                        For Each sqlstr In bosaltilacakTablolar
                            If sqlstr.Trim <> "" Then
                                Try
                                    If Not DatadaYap(sqlstr, Data, sayi) Then
                                        sayi = sayi + 1
                                    End If
                                    If Not IsNothing(p) Then
                                        p.PerformStep()
                                        p.Update()
                                    End If
                                Catch
                                End Try
                            End If
                        Next
                        DegistiEvent("*** Tüm data boşaltıldı ***")
                    Catch ex As Exception
                        DegistiEvent(ex.Message)
                    End Try
                    If dt.Rows.Count > 0 Then
                        For Each dtrw As DataRow In dt.Rows
                            sorgu = dtrw("ST").ToString()
                            dbl.SaveRow(sorgu, Data)
                        Next
                    End If
                Next
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Opens a fresh connection for each statement. CommandTimeout 0 lets a long statement run
    ''' without a time limit. The method returns True on success or when the error text names a
    ''' MecburiTablolar entry. Otherwise it returns the result of the NOCHECK retry or False, so a
    ''' caller only sees a Boolean.
    ''' </summary>
    Private Function DatadaYap(ByVal sql As String, ByVal firma As String, Optional ByVal sayi As Integer = 0) As Boolean
        Using connection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings(firma).ConnectionString)
            Try
                connection.Open()
                Using command As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, connection)
                    command.CommandTimeout = 0
                    command.ExecuteNonQuery()
                End Using
                Return True
            Catch exc As Exception
                Dim snc As Boolean = True
                ' The check is a substring test on the message. For example, an error that
                ' mentions FIS_TURU is treated as success, and so is any error that mentions a
                ' longer name containing PC_AD.
                For Each t As String In MecburiTablolar
                    If InStr(exc.Message, t) > 0 Then
                        snc = False
                        Exit For
                    End If
                Next
                If snc Then
                    ' Both fragments must match exactly, including the double space before ADD.
                    ' And evaluates both InStr calls.
                    If InStr(sql, " FOREIGN KEY ") > 0 And InStr(sql, " WITH CHECK  ADD CONSTRAINT ") > 0 Then
                        DegistiEvent("BUTUNLUK SORUNU :" + sql)
                        ' The constraint is recreated WITH NOCHECK so that existing rows breaking
                        ' the key do not block it. The rewritten text no longer contains WITH
                        ' CHECK, so the recursive call cannot retry a second time.
                        sql = sql.Replace(" WITH CHECK  ADD CONSTRAINT ", " WITH NOCHECK  ADD CONSTRAINT ")
                        Return DatadaYap(sql, firma)
                    End If
                    ' Errors about dropping a constraint return False without a message; every
                    ' other error is reported together with its statement.
                    If (InStr(exc.Message, "Could not drop constraint") = 0) Then DegistiEvent(sql + "   /   " + exc.Message)
                    Return False
                Else
                    Return True
                End If
            End Try
        End Using
    End Function
    ''' <summary>
    ''' When Local is checked and the archive is present, the result of Unzip is returned. When
    ''' Local is checked but the file is missing, the method reports it and falls through to the
    ''' server download, as it does when Local is unchecked.
    ''' </summary>
    Private Function DosyayiNettenIndir(ByVal dosya As String) As Boolean
        If Servis.Local.Checked Then
            If File.Exists(Path.Combine(Application.StartupPath, dosya)) Then
                Return DownloadFile.GetInstance.Unzip(dosya)
            Else
                DegistiEvent(dosya + " Bulunamadi")
            End If
        End If
        Return ServerdanAl(dosya)
    End Function
    ''' <summary>
    ''' Any existing copy is deleted first, so an old archive is never reused. The "Dosya
    ''' silinemedi" branch is reached only if the file is still there after File.Delete.
    ''' </summary>
    Private Function ServerdanAl(ByVal dosya As String) As Boolean
        If IsConnectionNet() Then
            Dim dosyayol As String = Path.Combine(Application.StartupPath, dosya)
            If File.Exists(dosyayol) Then File.Delete(dosyayol)
            If Not File.Exists(dosyayol) Then
                Try
                    DegistiEvent("Dosya indiriliyor")
                    Return DownloadFile.GetInstance.Download(dosya)
                Catch ex As Exception
                    DegistiEvent("??? Dosya indirilemedi")
                    Return False
                End Try
            Else
                DegistiEvent("??? Dosya silinemedi")
                Return False
            End If
        Else
            DegistiEvent("??? Bu işlem İnternet bağlantısı gerektirir")
            Return False
        End If
    End Function
    ''' <summary>
    ''' SequencesSil drops and recreates SEQUNCES empty. The table is then refilled with one row per
    ''' ID found in each listed table, with the table name and KOD_PC 0. After that, orphaned rows
    ''' in SEQUNCES_DEGISIKLIK are trimmed and missing ISLEM=1 rows are added. If SequencesSil
    ''' fails, none of the later steps run.
    ''' </summary>
    Public Sub SequencesYenile()
        DegistiEvent(DateTime.Now.ToString)
        Dim sabitTablolar As New List(Of String) From {
            "STOK_GRUP",
            "STOK",
            "STOK_STOK_BIRIM",
            "STOK_STOK_BIRIM_FIYAT",
            "STOK_BARKOD",
            "STOK_BARKOD_GRUP",
            "STOK_BIRIM",
            "STOK_VERGI",
            "CARI",
            "CARI_ADRES",
            "CARI_PERSONEL",
            "FIS",
            "FIS_DETAY",
            "FINANS",
            "FINANS_DETAY",
            "BANKA",
            "BANKA_HESAP",
            "BANKA_KART",
            "BANKA_POS",
            "FIS_DETAY_BELGE_DETAY"
        }
        Dim DBL As New DataLayer
        If SequencesSil(DBL) Then
            DegistiEvent("SEQUNCES alınıyor")

            ' The configured list is read from SEQUNCES_YENILEME_TABLOLARI. Names already in
            ' sabitTablolar are removed from it, and then the fixed names are put in front. For
            ' example, {CARI, KASA} becomes the 20 fixed names followed by KASA, with CARI
            ' appearing once.
            Dim yenilenecekTablolar As List(Of String) = DataDapper.GetList(Of String)("SELECT name FROM SEQUNCES_YENILEME_TABLOLARI", Data)
            For Each str As String In sabitTablolar
                If yenilenecekTablolar.Contains(str) Then
                    yenilenecekTablolar.Remove(str)
                End If
            Next
            yenilenecekTablolar.InsertRange(0, sabitTablolar)
            For Each tablo As String In yenilenecekTablolar
                Dim sorgu As String
                ' RESIM is keyed by its IDX column; every other table uses ID.
                If tablo = "RESIM" Then
                    sorgu = GetNoSequensecResim(tablo)
                Else
                    sorgu = GetNoSequensec(tablo)
                End If
                Dim T = DBL.GetDataTable(sorgu, Data)
                If Not IsNothing(T) Then
                    If T.Rows.Count > 0 Then
                        ' When the bulk insert fails, every row is inserted one by one, and each
                        ' insert's SaveRow result is ignored.
                        If Not DBL.BulkInsertDataTable("SEQUNCES", T, Data) Then
                            DegistiEvent(tablo + " SEQUNCES DE OLMAYANLAR ALINIYOR " + T.Rows.Count.ToString + " :::")
                            Application.DoEvents()
                            TekTekAl(DBL, tablo, T)
                        End If
                    End If
                End If
            Next
            DegistiEvent("SEQUNCES_DEGISIKLIK Kontrol ediliyor")
            ' D is the orphan count divided by 50000 with integer division, plus 1, and the loop
            ' runs D+1 times. For example, 120000 orphans give D = 3 and four DELETE TOP(50000)
            ' calls.
            Dim D As Integer = DBL.GetInt("SELECT count(*) SAYI FROM SEQUNCES_DEGISIKLIK SD LEFT JOIN SEQUNCES AS S ON SD.SEQUNCES =S.ID WHERE S.ID IS NULL", Data) \ 50000 + 1
            For i = 0 To D
                If Not DBL.SaveRow("DELETE TOP(50000) FROM SD FROM SEQUNCES_DEGISIKLIK SD LEFT JOIN SEQUNCES AS S ON SD.SEQUNCES =S.ID WHERE S.ID IS NULL", Data) Then
                    DegistiEvent("??? SEQUNCES_DEGISIKLIK KONTROL EDILEMEDI ???")
                End If
            Next
            ' Each SEQUNCES row that has no ISLEM=1 change row gets one, with KULLANICI 0 and the
            ' current server time.
            Dim Ts = DBL.GetDataTable("SELECT S.KOD_PC,S.ID AS SEQUNCES,0 AS KULLANICI,1 AS ISLEM,GETDATE() AS TARIH,S.TABLO,ALAN
                                  FROM SEQUNCES AS S LEFT JOIN  SEQUNCES_DEGISIKLIK AS SD ON S.ID =SD.SEQUNCES AND SD.ISLEM =1 
                                  WHERE SD.ID IS NULL ", Data)
            If Not IsNothing(Ts) Then
                If Ts.Rows.Count > 0 Then
                    DBL.BulkInsertDataTable("SEQUNCES_DEGISIKLIK", Ts, Data)
                End If
            End If
            ' Change rows for ID 1 keep only FIRMASABITLERI, and the SEQUNCES row with ID 1 is
            ' then relabelled to match.
            DBL.SaveRow("DELETE FROM SEQUNCES_DEGISIKLIK WHERE TABLO<>'FIRMASABITLERI' AND SEQUNCES =1", Data)
            DBL.SaveRow("UPDATE SEQUNCES SET TABLO ='FIRMASABITLERI' WHERE ID=1", Data)
            DegistiEvent("*** SEQUNCES alındı İşlem tamamlandı ***")
        Else
            DegistiEvent("??? SEQUNCES yenileme işlemi tamamlanamadı ???")
        End If

        DegistiEvent(DateTime.Now.ToString)
    End Sub
    ''' <summary>
    ''' Lists the IDX values of the table that are missing from SEQUNCES and are greater than zero.
    ''' Nulls are excluded through ISNULL(...,0). The ID, TABLO and KOD_PC columns match the
    ''' SEQUNCES layout, so the result can be bulk inserted directly.
    ''' </summary>
    Private Function GetNoSequensecResim(ByVal tablo As String) As String
        Return "SELECT " + tablo + ".IDX AS ID,'" + tablo + "' AS TABLO,CONVERT(BIGINT,0) AS KOD_PC " +
            "FROM " + tablo + " LEFT JOIN SEQUNCES ON SEQUNCES.ID = " + tablo + ".IDX " +
            "WHERE SEQUNCES.ID IS NULL  AND ISNULL(" + tablo + ".IDX,0)>0"
    End Function
    ''' <summary>
    ''' Same as GetNoSequensecResim, but keyed on the table's ID column.
    ''' </summary>
    Private Function GetNoSequensec(ByVal tablo As String) As String
        Return "SELECT " + tablo + ".ID,'" + tablo + "' AS TABLO,CONVERT(BIGINT,0) AS KOD_PC " +
            "FROM " + tablo + " LEFT JOIN SEQUNCES ON SEQUNCES.ID = " + tablo + ".ID " +
            "WHERE SEQUNCES.ID IS NULL AND ISNULL(" + tablo + ".ID,0)>0"
    End Function
    ''' <summary>
    ''' The fallback for when a bulk insert fails. It builds one INSERT per row, reading ID as Long
    ''' and doubling quotes in TABLO, and reports progress through IndexCount.
    ''' </summary>
    Private Sub TekTekAl(ByVal dbl As DataLayer, ByVal tablo As String, ByVal T As DataTable)
        DegistiEvent(tablo + " SEQUNCES TEK TEK ALINIYOR " + T.Rows.Count.ToString + " :::")
        For i = 0 To T.Rows.Count - 1
            Dim id As Long = T.Rows(i)("ID")
            Dim tblo As String = T.Rows(i)("TABLO").ToString
            Dim sorgu As String = "INSERT INTO SEQUNCES (ID, TABLO,KOD_PC) VALUES(" + id.ToString + ", '" + tblo.Replace("'", "''") + "',0)"
            dbl.SaveRow(sorgu, Data)
            DegistiIndex(i + 1)
        Next
    End Sub
    ''' <summary>
    ''' TABLO on the existing ISLEM=1 change rows is refreshed from SEQUNCES before the drop,
    ''' because that mapping is lost once the table is gone. The method returns False when DROP
    ''' fails, and otherwise returns the result of CREATE. The new table has a nonclustered primary
    ''' key on ID, so any duplicate IDs in a later insert are rejected.
    ''' </summary>
    Private Function SequencesSil(Optional ByVal dbl As DataLayer = Nothing) As Boolean
        If IsNothing(dbl) Then dbl = New DataLayer
        DegistiEvent("Tablo adları güncelleniyor")
        dbl.SaveRow("UPDATE SEQUNCES_DEGISIKLIK SET TABLO=S.TABLO  FROM SEQUNCES_DEGISIKLIK AS SD INNER JOIN SEQUNCES AS S ON SD.SEQUNCES =S.ID AND SD.ISLEM =1 AND ISNULL(S.TABLO,'')<>''", Data)
        DegistiEvent("SEQUNCES Tablosu yeniden oluşturuluyor")
        Dim sorgu As String = "DROP TABLE SEQUNCES"
        If dbl.SaveRow(sorgu, Data) Then
            sorgu = "CREATE TABLE [dbo].[SEQUNCES](
	                        [ID] [bigint] NOT NULL,
	                        [TABLO] [nvarchar](50) NULL,
	                        [KOD_PC] [bigint] NULL,
                         CONSTRAINT [PK_SEQUNCES] PRIMARY KEY NONCLUSTERED 
                        (
	                        [ID] ASC
                        )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]
                        ) ON [PRIMARY]"
            Return dbl.SaveRow(sorgu, Data)
        Else
            Return False
        End If
    End Function

End Class
