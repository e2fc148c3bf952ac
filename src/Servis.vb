Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors.Controls
Public Class Servis


    Dim _hst As New Hashtable
    Dim _sifre As String = "9002032077"
    ''' <summary>
    ''' Message fragments that silence error reporting in Guncelle: an exception whose message
    ''' contains any of them is dropped. Nothing shown adds to it, so as written every failure is
    ''' reported.
    ''' </summary>
    Dim _yokSayilanHatalar As New ArrayList
    ''' <summary>
    ''' Declared WithEvents so that I_Mesaj, I_Sayi and I_Sayim receive its progress events.
    ''' </summary>
    Private WithEvents I As New ISLEMLER
    ''' <summary>
    ''' Flipped on each I_Sayim call so the marker alternates between "|" and "-", showing movement
    ''' even when the count repeats.
    ''' </summary>
    Dim tire = False
    Private Sub Servis_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' A step of 1 lets PbValue advance the bar by one unit per finished step.
            PB.Properties.Step = 1
            PB.Properties.PercentView = True
            PB.Properties.Minimum = 0

            ' Captures the current culture's separators into shared fields before any numeric work
            ' is done.
            DecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            DecimalGrupSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
            ' The table is cleared first because Hashtable.Add throws on a key that is already
            ' present.
            _hst.Clear()
            ' Reset comes before Bind so that the next access to ConnectionStrings reads the Erp12
            ' config file and not the cached one.
            ResetConfiguration()
            BindConfiguration()
            For Each css As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If css.Name = "LocalSqlServer" Then
                    Continue For
                End If
                Dim s As New SqlClient.SqlConnectionStringBuilder(css.ToString)
                ' Appending "\" guarantees at least one token. For example, "SRV\SQLEXPRESS" gives
                ' tokens(0) = "SRV", and a plain "SRV" also gives "SRV".
                Dim tokens As String() = Split(s.DataSource & "\", "\")
                DATA.Properties.Items.Add(css.Name)
                _hst.Add(css.Name, tokens(0))
            Next
            If DATA.Properties.Items.Count > 0 Then
                DATA.SelectedIndex = 0
            End If
            I.Hst = _hst

            ' This is only a warning; loading continues either way.
            If Not Modul.IsConnectionNet() Then
                MsgBox("Internet bağlantısı yok. Lokal işlem yapabilirsiniz")
            End If
        Catch ex As Exception
            ' Only the exception's Source is shown here, not its Message.
            MsgBox(ex.Source)
        End Try
    End Sub
    ''' <summary>
    ''' Resolves the config file name in the same folder as the current config file and makes it the
    ''' domain's config path. For example, a current path of dir\Servis.exe.config becomes
    ''' dir\Erp12.exe.config. ConfigurationManager only picks this up after ResetConfiguration has
    ''' cleared its cache.
    ''' </summary>
    Public Shared Sub BindConfiguration(Optional ByVal configDosyasi As String = "Erp12.exe.config")
        Dim exePath = Path.GetDirectoryName(AppDomain.CurrentDomain.GetData("APP_CONFIG_FILE").ToString())
        Dim configYolu = Path.Combine(exePath, configDosyasi)
        AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", configYolu)
        ' Mono reads the file name from the domain's own setup, which SetData leaves unchanged.
        Dim kurulum = GetType(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' The property exists only on Mono. On .NET Framework the lookup returns Nothing, and the
        ' SetData call alone applies.
        If kurulum IsNot Nothing Then CType(kurulum.GetValue(AppDomain.CurrentDomain), AppDomainSetup).ConfigurationFile = configYolu
    End Sub
    ''' <summary>
    ''' Discards ConfigurationManager's cached state so the next access rebuilds it from
    ''' APP_CONFIG_FILE. Mono and .NET Framework keep this state in different private fields, so
    ''' each runtime gets its own branch.
    ''' </summary>
    Private Shared Sub ResetConfiguration()
        ' Mono keeps the loaded configuration in configSystem; a new one reads the file again.
        Dim monoConfig = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
        If monoConfig IsNot Nothing Then
            monoConfig.SetValue(Nothing, Activator.CreateInstance(monoConfig.GetValue(Nothing).GetType(), True))
            ' This returns early because the .NET Framework fields below do not exist on Mono.
            ' GetField would return Nothing, and SetValue would then throw.
            Return
        End If
        ' Resetting the init state and dropping the config system makes the next
        ' ConfigurationManager call initialise again.
        GetType(ConfigurationManager).GetField("s_initState", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 0)
        GetType(ConfigurationManager).GetField("s_configSystem", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)

        Dim configAssembly As Assembly = GetType(ConfigurationManager).Assembly
        Dim types As Type() = configAssembly.GetTypes()
        Dim clientConfigPathsType = (From x In types Where x.FullName = "System.Configuration.ClientConfigPaths").First()

        ' ClientConfigPaths caches the resolved config file paths. Clearing s_current makes the
        ' new APP_CONFIG_FILE take effect.
        clientConfigPathsType.GetField("s_current", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
   
    ''' <summary>
    ''' Runs one SQL statement on the named connection from the currently bound config. Failures are
    ''' not rethrown; they are written to hatalar, and the error counter is incremented.
    ''' </summary>
    Public Sub Guncelle(ByVal sql As String, ByVal firma As String)
        Using con As SqlConnection = New SqlConnection(ConfigurationManager.ConnectionStrings.Item(firma).ConnectionString)
            Try
                con.Open()
                Using com As SqlCommand = New SqlCommand(sql, con)
                    ' A timeout of 0 lets long schema scripts run without an ADO.NET time limit.
                    com.CommandTimeout = 0
                    com.ExecuteNonQuery()
                End Using
            Catch ex As System.Exception
                Dim raporla As Boolean = True
                For Each s As String In _yokSayilanHatalar
                    If InStr(ex.Message, s) > 0 Then
                        raporla = False
                        Exit For
                    End If
                Next
                If raporla Then
                    ' A failed foreign-key add is logged as an integrity problem and retried with
                    ' WITH NOCHECK, so existing rows are not validated. The retry text no longer
                    ' contains " WITH CHECK  ", so if it fails too it falls into the Else branch
                    ' and the recursion stops. The match needs the exact spacing, including the
                    ' double space.
                    If (InStr(sql, " FOREIGN KEY ") > 0) And (InStr(sql, " WITH CHECK  ADD CONSTRAINT ") > 0) Then
                        hatalar.Items.Add("BUTUNLUK SORUNU :" & sql)
                        ' The label text must parse as an integer, or CType throws out of the
                        ' Catch block.
                        HATA_SAYISI.Text = CType(HATA_SAYISI.Text, Integer) + 1
                        sql = sql.Replace(" WITH CHECK  ADD CONSTRAINT ", " WITH NOCHECK  ADD CONSTRAINT ")
                        Call Guncelle(sql, firma)
                    Else
                        hatalar.Items.Add(ex.Message)
                        HATA_SAYISI.Text = CType(HATA_SAYISI.Text, Integer) + 1
                    End If

                End If
            End Try
        End Using
    End Sub
    Private Sub Demo_datayi_bosalt_Click(sender As Object, e As EventArgs) Handles demo_datayi_bosalt.Click
        If DATA.Text.Trim = "" Then
            Exit Sub
        End If
        hatalar.Items.Clear()
        hatalar.Items.Add("*** Demo data boşaltılıyor ***")
        I.Data = DATA.Text.Trim
        I.DemoDatayiBosalt(PB)
        I.SequencesYenile()
        I.Indexle(PB)

    End Sub
    ''' <summary>
    ''' Checks the typed access code on every keystroke. The first code enables BUTTON_PANEL and
    ''' DATA. A second code, derived from today's day of the month and concatenated as text, enables
    ''' the destructive buttons, but only while BUTTON_PANEL is already enabled.
    ''' </summary>
    Private Sub Sifre_karsilik_TextChanged(sender As Object, e As EventArgs) Handles sifre_karsilik.TextChanged
        If sifre_karsilik.Text = "" Then
            Exit Sub
        End If
        If (sifre_karsilik.Text = _sifre) Or (sifre_karsilik.Text = "ERP12LSR".ToString) Then
            BUTTON_PANEL.Enabled = True
            DATA.Enabled = True
        Else
            If BUTTON_PANEL.Enabled Then
                If sifre_karsilik.Text = CStr(Date.Now.Day * 3) & CStr(Date.Now.Day + 2) Then
                    DEVIR_BTN.Enabled = True
                    FK_BUTUNLUK_KONTROLU.Enabled = True
                    demo_datayi_bosalt.Enabled = True
                    PosBosalt.Enabled = True
                    DEVIR_BTN.Enabled = True
                    efaturaKulanicilariniBosalt.Enabled = True
                End If
            End If
        End If
    End Sub
    Private Sub BARKODSUZ_URUNLERIN_Click(sender As Object, e As EventArgs) Handles BARKODSUZ_URUNLERIN.Click
        Dim veri As String = DATA.Text.Trim
        If (veri = "") Then
            Exit Sub
        End If
        hatalar.Items.Clear()
        hatalar.Items.Add("Barkodlar hareketlere isleniyor")
        ' Sets a single-step bar, so the one PbValue call after the procedure shows it as
        ' complete.
        PBValue_Maximum(1)
        Dim dl As DataLayer = New DataLayer()
        ' Runs the stored procedure through GetDataTable and discards the returned table.
        dl.GetDataTable("BOS_BARKODLARI_KONTROL_ET", DATA.Text)
        PbValue()
        hatalar.Items.Add("ISLEM SIRASI TAMAMLANDI")
    End Sub
    Private Sub DEVIR_BTN_Click(sender As Object, e As EventArgs) Handles DEVIR_BTN.Click
        ' DEVIR receives the same name-to-host table as I, so it sees only the currently listed
        ' connections.
        DEVIR.HasTable = _hst
        DEVIR.ShowDialog()
    End Sub

    Private Sub SequencesYenile_Click(sender As Object, e As EventArgs) Handles SequencesYenile.Click

        hatalar.Items.Clear()
        I.SequencesYenile()
    End Sub
    Private Sub PbValue()
        ' PerformStep adds Step (1), and Update repaints at once, because the UI thread is busy
        ' running the job.
        PB.PerformStep()
        PB.Update()

    End Sub
    ''' <summary>
    ''' Clears the bar and sets its range to g steps, starting at position 0.
    ''' </summary>
    Private Sub PBValue_Maximum(ByVal g As Integer)
        PB.Reset()
        PB.Properties.Maximum = g
        PB.Position = 0
    End Sub
    ''' <summary>
    ''' Runs six repair statements in a fixed order, with a progress tick before each one, so the
    ''' bar reads 6/6 at the end. The database is reset, put in EMERGENCY mode and checked. It is
    ''' then switched to SINGLE_USER, because REPAIR_ALLOW_DATA_LOSS requires single-user mode.
    ''' Finally MULTI_USER restores normal access.
    ''' </summary>
    Private Sub DATAONAR_Click(sender As Object, e As EventArgs) Handles DATAONAR.Click
        hatalar.Items.Clear()
        PBValue_Maximum(6)
        Dim _datalayer As DataLayer = New DataLayer()
        Dim _str As String = "EXEC SP_RESETSTATUS 'XX-XX-XX'"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        _str = "ALTER DATABASE XX-XX-XX Set EMERGENCY"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        _str = "DBCC CHECKDB('XX-XX-XX',NOINDEX)"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        _str = "ALTER DATABASE XX-XX-XX SET SINGLE_USER WITH ROLLBACK IMMEDIATE"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        _str = "DBCC CHECKDB('XX-XX-XX', REPAIR_ALLOW_DATA_LOSS)"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        _str = "ALTER DATABASE XX-XX-XX SET MULTI_USER"
        PbValue()
        _datalayer.KomutCalistirOnlar(_str, DATA.Text)
        hatalar.Items.Add("ISLEM SIRASI TAMAMLANDI")
        MsgBox("ISLEM SIRASI TAMAMLANDI")
    End Sub
    Private Sub PB_CustomDisplayText(sender As Object, e As CustomDisplayTextEventArgs) Handles PB.CustomDisplayText
        ' For example, at Position 3 with Maximum 6 the bar shows "3/6" followed by the value. A
        ' zero value shows no text.
        If e.Value > 0 Then
            e.DisplayText = PB.Position & "/" & PB.Properties.Maximum & "  " & e.Value
        Else
            e.DisplayText = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs every statement from SQLLER.SQLVER in order and shows the current one in drm. DoEvents
    ''' repaints the form between statements.
    ''' </summary>
    Private Sub FK_BUTUNLUK_KONTROLU_Click(sender As Object, e As EventArgs) Handles FK_BUTUNLUK_KONTROLU.Click

        Dim g As DataLayer = New DataLayer
        For Each s As String In SQLLER.SQLVER
            g.SaveRow(s, DATA.Text)
            drm.Text = s
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Reloads Erp12.exe.config but keeps only connections whose host equals this computer's name.
    ''' A DataSource such as "." or "(local)" does not match and is left out.
    ''' </summary>
    Private Sub erp12_Click(sender As Object, e As EventArgs) Handles erp12.Click
        Try
            DATA.Text = ""
            DATA.Properties.Items.Clear()
            ResetConfiguration()
            BindConfiguration()
            _hst.Clear()
            For Each css As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If css.Name = "LocalSqlServer" Then
                    Continue For
                End If
                Dim s As New SqlClient.SqlConnectionStringBuilder(css.ToString)
                Dim tokens As String() = Split(s.DataSource & "\", "\")
                If SystemInformation.ComputerName = tokens(0) Then
                    DATA.Properties.Items.Add(css.Name)
                    _hst.Add(css.Name, tokens(0))
                End If
            Next
            I.Hst = _hst
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads P_POS.exe.config and keeps only the entry named LOCAL, and only if its host is this
    ''' computer.
    ''' </summary>
    Private Sub GNC_POS_Click(sender As Object, e As EventArgs) Handles GNC_POS.Click
        Try
            DATA.Text = ""
            DATA.Properties.Items.Clear()
            ResetConfiguration()
            BindConfiguration("P_POS.exe.config")
            _hst.Clear()
            For Each css As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If css.Name = "LOCAL" Then
                    Dim s As New SqlClient.SqlConnectionStringBuilder(css.ToString)
                    Dim tokens As String() = Split(s.DataSource & "\", "\")
                    If SystemInformation.ComputerName = tokens(0) Then
                        DATA.Properties.Items.Add(css.Name)
                        _hst.Add(css.Name, tokens(0))
                    End If
                End If
            Next
            I.Hst = _hst
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub DATA_EditValueChanged(sender As Object, e As EventArgs) Handles DATA.EditValueChanged
        I.Data = DATA.Text
    End Sub

    Private Sub INDEXLE_Click(sender As Object, e As EventArgs) Handles INDEXLE.Click
        hatalar.Items.Clear()
        I.Indexle(PB)
    End Sub
    Private Sub I_Mesaj(ByVal d As String) Handles I.Mesaj
        hatalar.Items.Add(d)
        Application.DoEvents()
    End Sub
    Private Sub I_Sayi(ByVal d As Integer) Handles I.Sayi
        HATA_SAYISI.Text = CType(HATA_SAYISI.Text, Integer) + d
        Application.DoEvents()
    End Sub
    Private Sub I_Sayim(ByVal d As Integer) Handles I.IndexCount
        ' Assumes hatalar has at least one line. The text before the first colon is taken as the
        ' label for the running count.
        Dim str As String = hatalar.Items.Item(hatalar.Items.Count - 1).ToString.Split(":"c)(0).Trim
        If str.Length > 1 Then
            hatalar.Items.RemoveAt(hatalar.Items.Count - 1)
            Application.DoEvents()
            ' Replaces the last line instead of adding a new one. For example, "Indexing" with d =
            ' 5 becomes "Indexing ::: | 5", and the next call trims it back to "Indexing" and
            ' writes "- 6".
            hatalar.Items.Add(str & " ::: " & (If(tire, "- ", "| ")) & d.ToString)

            Application.DoEvents()
            tire = Not tire
            ' This 50 ms pause runs on the UI thread for every count event, so many events slow
            ' the whole job.
            Threading.Thread.Sleep(50)
        End If
    End Sub
    Private Sub RaporlariNettenAl_Click(sender As Object, e As EventArgs) Handles RaporlariNettenAl.Click
        Try
            Dim g As DataLayer = New DataLayer
            ' Dots and commas are removed to form file names. For example, version 1.2.3 leads to
            ' rapor123.txt and rapor123.rar.
            Dim v = g.GetString("SELECT VERSION FROM VERSION", DATA.Text).Replace(".", "").Replace(",", "")
            Me.Text = v
            hatalar.Items.Clear()
            Dim basarili As Boolean = True
            Dim fileName As String = Application.StartupPath & "/rapor" & v & ".txt"
            Dim rarName As String = "rapor" & v & ".rar"

            If Local.Checked Then
                hatalar.Items.Add("Dosya rardan cikariliyor")
                ' In local mode the script is extracted from the archive next to the program
                ' instead of being downloaded.
                basarili = DownloadFile.GetInstance.Unzip(rarName)
            Else
                hatalar.Items.Add("Raporlar netten alınıyor")
                If File.Exists(fileName) Then
                    ' A stale script is deleted before downloading, so an older file cannot be run
                    ' if the download fails.
                    File.Delete(fileName)
                End If
                If Not File.Exists(fileName) Then
                    basarili = DownloadFile.GetInstance.Download(rarName)
                End If
            End If

            ' Both the success flag and the extracted text file are required before anything is
            ' executed.
            If basarili AndAlso File.Exists(fileName) Then
                Try
                    hatalar.Items.Add("Raporlar dataya işleniyor")
                    Application.DoEvents()
                    ' GO is a batch separator for client tools, not T-SQL, so the script is split
                    ' on lines holding only GO. Multiline makes ^ and $ match at each line.
                    For Each FC In Regex.Split(File.ReadAllText(fileName), "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                        If FC.Trim <> "" Then
                            Try
                                ' Batches that drop the report tables are replaced with DELETEs.
                                ' These keep rows marked as not receiving updates, so customised
                                ' reports survive the import.
                                If InStr(FC, "ROP TABLE [dbo].[RAPOR_ALAN") > 0 Then
                                    FC = "DELETE FROM [dbo].[RAPOR_ALAN] WHERE RAPOR_LISTE NOT IN (SELECT ID FROM RAPOR_GUNCELEME_ALMAZ)"
                                End If

                                If InStr(FC, "ROP TABLE [dbo].[RAPOR_BELGE") > 0 Then
                                    FC = "DELETE FROM [dbo].[RAPOR_BELGE] WHERE RAPOR_ID NOT IN (SELECT ID FROM RAPOR_GUNCELEME_ALMAZ) AND RAPOR=1"
                                End If

                                If InStr(FC, "ROP TABLE [dbo].[RAPOR_LISTE") > 0 Then
                                    FC = "DELETE FROM [dbo].[RAPOR_LISTE] WHERE ISNULL(GUNCELEME_ALMAZ,0) =0"
                                End If
                                ' Each batch runs separately. Its errors are swallowed so the
                                ' remaining batches still run.
                                g.SaveRow(FC, DATA.Text)
                            Catch
                            End Try
                        End If
                    Next
                    hatalar.Items.Add("İ Ş L E M       T A M A M L A N D I")
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            Else
                hatalar.Items.Add("RAPORLAR NETTEN     A L I N A M A D I")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub EfaturaKulanicilariniBosalt_Click(sender As Object, e As EventArgs) Handles efaturaKulanicilariniBosalt.Click
        hatalar.Items.Clear()
        hatalar.Items.Add("E Fatura kullanici listesi siliniyor")
        Dim g As DataLayer = New DataLayer
        ' Removes every row of the e-invoice user list in one statement.
        g.SaveRow("DELETE FROM EFATURA_KULLANICI_LISTESI", DATA.Text)
        hatalar.Items.Add("İ Ş L E M       T A M A M L A N D I")
    End Sub
    ''' <summary>
    ''' Returns DELETE statements ordered so that child tables are emptied before the tables they
    ''' reference. For example, STOK_BARKOD_KOLI_ICI comes before STOK_BARKOD, and STOK comes before
    ''' CARI. The final two keep the default customer named in FIRMASABITLERI and its personnel
    ''' rows.
    ''' </summary>
    Public Function TumDataIcinBosaltilacakTablolar() As List(Of String)
        Return New List(Of String) From {
                "DELETE From [dbo].[STOK_STOK_BIRIM_DEGISIM]",
                "DELETE From [dbo].[STOK_KARKAS]",
                "DELETE From [dbo].[STOK_GRUP_LOKASYON]",
                "DELETE From [dbo].[STOK_CARI_KOD]",
                "DELETE From [dbo].[STOK_BEDEN_GRUBU_BEDEN]",
                "DELETE From [dbo].[CARI_PERSONEL_SORUMLUSU]",
                "DELETE From [dbo].[CARI_PERSONEL_STOK_GRUP_CIRO_HEDEFLERI]",
                "DELETE From [dbo].[STOK_SEVIYE]",
                "DELETE From [dbo].[STOK_RENK_RESIM]",
                "DELETE From [dbo].[STOK_LOKASYON_BULUNURLUK]",
                "DELETE From [dbo].[STOK_INSERT]",
                "DELETE From [dbo].[STOK_BIRLIKTE_SATILANLAR]",
                "DELETE From [dbo].[STOK_ALTERNATIF_STOK]",
                "DELETE From [dbo].[CARI_ANLASMA_DETAY]",
                "DELETE From [dbo].[CARI_ANLASMA]",
                "DELETE From [dbo].[BANKA_KREDI_TAKSIT]",
                "DELETE From [dbo].[BANKA_KREDI]",
                "DELETE From [dbo].[BANKA_TELEFON]",
                "DELETE From [dbo].[BANKA_POS]",
                "DELETE From [dbo].[BANKA_KART]",
                "DELETE From [dbo].[BANKA_HESAP]",
                "DELETE From [dbo].[BANKA]",
                "DELETE From [dbo].[STOK_KART_NOTLARI]",
                "DELETE From [dbo].[STOK_GRUP_NOTLARI]",
                "DELETE From [dbo].[STOK_NOTLARI]",
                "DELETE From [dbo].[CARI_PROTOKOL_EK]",
                "DELETE From [dbo].[CARI_TELEFON]",
                "DELETE From [dbo].[STOK_BARKOD_KOLI_ICI]",
                "DELETE From [dbo].[STOK_STOK_BIRIM_FIYAT]",
                "DELETE From [dbo].[STOK_BARKOD]",
                "DELETE From [dbo].[STOK_STOK_BIRIM]",
                "DELETE From [dbo].[CARI_ROOT_STOK_GRUP]",
                "DELETE From [dbo].[CARI_ROOT_STOK]",
                "DELETE From [dbo].[CARI_BANKA]",
                "DELETE From [dbo].[CARI_CIRO_HEDEFLERI]",
                "DELETE From [dbo].[CARI_DOKUMANLAR]",
                "DELETE From [dbo].[CARI_PERAKENDE]",
                "DELETE From [dbo].[CARI_PROTOKOL]",
                "DELETE From [dbo].[CARI_ROOT_CARI]",
                "DELETE From [dbo].[CARI_ADRES]",
                "DELETE From [dbo].[CARI_ROOT]",
                "DELETE From [dbo].[CARI_SATILAMAZ_GRUPLAR]",
                "DELETE From [dbo].[CARI_SATILAMAZ_URUNLER]",
                "DELETE From [dbo].[CARI_TEMINATLAR]",
                "DELETE From [dbo].[CARI_YETKILILER]",
                "DELETE From [dbo].[STOK_SATICI_KODU]",
                "DELETE From [dbo].[STOK]",
                "DELETE From [dbo].[CARI_PERSONEL] WHERE CARI NOT IN(SELECT VARSAYILANCARI FROM FIRMASABITLERI)",
                "DELETE From [dbo].[CARI] WHERE ID NOT IN(SELECT VARSAYILANCARI FROM FIRMASABITLERI)"}
    End Function
    Private Sub PosBosalt_Click(sender As Object, e As EventArgs) Handles PosBosalt.Click
        hatalar.Items.Clear()
        Dim g As DataLayer = New DataLayer
        ' The whole POS cleanup is done inside the stored procedure. Nothing here checks its
        ' result.
        g.SaveRow("EXEC POS_SERVIS_GECI_DATA_BOSALT", DATA.Text)
        hatalar.Items.Add("İ Ş L E M   T A M A M L A N D I")
    End Sub

    Private Sub hatalar_DoubleClick(sender As Object, e As EventArgs) Handles hatalar.DoubleClick
        Try
            ' The empty Catch covers a double-click with no selected item, where SelectedItem is
            ' Nothing.
            Clipboard.SetText(hatalar.SelectedItem.ToString())
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Hizlandirici_Click(sender As Object, e As EventArgs) Handles Hizlandirici.Click
        hatalar.Items.Clear()
        hatalar.Items.Add("Kaldırılıyor")
        ' Uninstalls first and then installs, so the native image of P_POS.exe is rebuilt from the
        ' current binary.
        Install(False)
        hatalar.Items.Add("Ekleniyor")
        Install(True)
        hatalar.Items.Add("T A M A N L A N D I")
    End Sub

    ''' <summary>
    ''' Runs ngen from the current runtime's directory through cmd /C, with a runas request for
    ''' elevation. WaitForExit blocks the UI until ngen finishes, and start failures are listed in
    ''' hatalar.
    ''' </summary>
    Public Sub Install(ByVal instal As Boolean)
        Dim args As String = Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "ngen.exe") + (If(instal, " install", " uninstall")) + " """ + Path.Combine(Application.StartupPath, "P_POS.exe") + """"
        Dim startInfo As New ProcessStartInfo With {
            .CreateNoWindow = True,
            .FileName = "cmd.exe",
            .Verb = "runas",
            .Arguments = "/C " + args
        }

        Try
            Dim ngenIslemi As New Process With {
                .StartInfo = startInfo
            }
            ngenIslemi.Start()
            ngenIslemi.WaitForExit()
        Catch ex As Exception
            hatalar.Items.Add(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only removes the native image, leaving P_POS.exe to run from IL.
    ''' </summary>
    Private Sub HizlandiriciyiKaldir_Click(sender As Object, e As EventArgs) Handles HizlandiriciyiKaldir.Click
        hatalar.Items.Clear()
        hatalar.Items.Add("Kaldırılıyor")
        Install(False)
        hatalar.Items.Add("T A M A N L A N D I")
    End Sub

End Class
