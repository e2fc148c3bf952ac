' Copies a company's books from the database named in ESKI into the one named in YENI, as of the
' date in TRH. BASLA_Click asks for confirmation and then calls DevirIsleminiBaslat, which runs
' the steps in a fixed order: barcode repair, emptying of demo data, column widening, open checks
' and notes, documents, card balances, sequences and stock count slips. Progress lines go to YAP
' and failure lines go to BILGI. Every step shares the single _dbl instance, and each step clears
' _dbl.HataDurumu after it reads the value, so the next step starts with an empty flag.
Imports Dapper
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports System.Configuration
Public Class DEVIR
    ''' <summary>
    ''' Every query and save goes through this single data layer. Its HataDurumu property is read as
    ''' an error flag when it equals "E". In FinansaEkleIdyiVer, the value it holds after a Save is
    ''' read as the new row ID.
    ''' </summary>
    Private ReadOnly _dbl As DataLayer = New DataLayer()
    ''' <summary>
    ''' This table is handed to I.Hst when the form loads.
    ''' </summary>
    Public HasTable As New Hashtable
    ''' <summary>
    ''' The field is declared WithEvents so that I_Mesaj receives the Mesaj events it raises.
    ''' </summary>
    Private WithEvents I As New ISLEMLER

    ''' <summary>
    ''' The whole transfer runs on the UI thread inside this handler. Answering No leaves both
    ''' databases untouched. Answering Yes always runs the POS_SON_ALINAN update and the I.Indexle
    ''' call afterwards. This happens even when DevirIsleminiBaslat returned early because the demo
    ''' data could not be emptied.
    ''' </summary>
    Private Sub BASLA_Click(sender As Object, e As EventArgs) Handles BASLA.Click
        ' The time part is stripped here, so the confirmation text, the "DEVIR-" document numbers
        ' and every TARIH parameter sent to the procedures carry midnight of the chosen day.
        TRH.EditValue = CDate(TRH.EditValue).Date
        If MsgBox(CDate(TRH.EditValue).ToShortDateString & " tarihinde devir işlemini  onaylıyor musunuz ?", vbYesNo) = vbYes Then
            DevirIsleminiBaslat()
            _dbl.SaveRow("UPDATE POS_SON_ALINAN SET ID =(SELECT MAX(ID) FROM SEQUNCES_DEGISIKLIK)", YENI.Text)
            I.Data = YENI.Text
            I.Indexle(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' The order of the steps matters. Columns are widened before any bulk insert. Open checks and
    ''' notes are written before the card balances, because CariBakiyeleriniAl subtracts what is
    ''' already in YENI's FINANS_DETAY_W. Sequences are refreshed only after all the copies that
    ''' keep their ESKI IDs.
    ''' </summary>
    Private Sub DevirIsleminiBaslat()

        BILGI.Items.Clear()
        YAP.Items.Clear()

        YAP.Items.Add("---Demo data boşaltılıyor")
        ' DoEvents lets the list boxes repaint between the long blocking steps. Without it, the
        ' progress would only show once the handler returns.
        Application.DoEvents()

        ' The barcode repair procedure runs on both databases before anything is read or copied.
        _dbl.SaveRow("EXEC DEVIR_BARKOD_DUZELT", ESKI.Text)
        _dbl.SaveRow("EXEC DEVIR_BARKOD_DUZELT", YENI.Text)

        ' When emptying fails, nothing further is copied and no balances are written.
        If Not DemoDatayiBosalt() Then
            MsgBox("Demo data boşaltılamadı ...")
            Return
        End If

        ' This step must come before the bulk inserts, so that values longer than YENI's current
        ' column sizes fit.
        AlanUzunlukKontrol()

        ' Both settings are read from YENI after its demo data has been emptied. They are used
        ' only by CariBakiyeleriniAl: the default card filters the balance list, and the expense
        ' card is the counter side of every balance row.
        Dim varsayilanCari = _dbl.GetLong("SELECT VARSAYILANCARI FROM dbo.FIRMASABITLERI", YENI.Text)
        Dim devirMasrafKarti = _dbl.GetLong("SELECT DEVIR_MASRAF_KARTI FROM dbo.FIRMASABITLERI", YENI.Text)

        YAP.Items.Add("+++Demo data boşaltıldı")
        Application.DoEvents()

        ' The cash box list comes from ESKI. It is shared by CekleriAl and SenetleriAl, and each
        ' of them writes one FINANS header per box.
        Dim kasalar As DataTable = _dbl.GetDataTable("SELECT ID,AD FROM KASA_AD", ESKI.Text)

        CekleriAl(kasalar)

        SenetleriAl(kasalar)

        DevirTarihiSonrasiDatayiAl()

        CariBakiyeleriniAl(varsayilanCari, devirMasrafKarti)

        ' This step runs after the document, check, note and balance copies, and before the stock
        ' count slips, which are saved with ID 0.
        SequenceYenile()

        StokBakiyeleriniAl()

        ' The indexing these lines announce is started by BASLA_Click once this method returns.
        YAP.Items.Add("***İşlem sırası tamamlandı ***index atılacak")
        YAP.Items.Add("***Indexler yenilenecek sağtaraftan izleyiniz")

    End Sub

    ''' <summary>
    ''' There are two passes. In the first, the longest barcode length is read from ESKI, and every
    ''' YENI table that DEVIR_BARKOD_UZUNLUGU_FARKLI_OLANLAR lists gets its BARKOD column set to
    ''' exactly that length. In the second, each table ESKI reports gets its ACIKLAMA column in YENI
    ''' compared with ESKI's length, and it is widened only where ESKI's column is longer or MAX.
    ''' </summary>
    Private Sub AlanUzunlukKontrol()
        '- BU ALANLARIN GE KOLON SAYISINI AKTAR
        Dim maksUzunluk As Integer = _dbl.GetInt("EXEC DEVIR_STOK_BAKOD_UZUNLUK", ESKI.Text)

        '- YENIDE Bu uzunlukta ALAN VARSA AKTAR
        Dim tablolarBarkod As DataTable = _dbl.GetDataTable("EXEC DEVIR_BARKOD_UZUNLUGU_FARKLI_OLANLAR @UZUNLUK=" & maksUzunluk, YENI.Text)
        If Not IsNothing(tablolarBarkod) AndAlso tablolarBarkod.Rows.Count > 0 Then
            For Each row As DataRow In tablolarBarkod.Rows
                Dim TABLE_NAME = row("TABLE_NAME")
                ' Doubling any closing bracket keeps the table name a single bracketed identifier.
                _dbl.SaveRow("ALTER TABLE dbo.[" & Replace(CStr(TABLE_NAME), "]", "]]") & "] ALTER COLUMN BARKOD nvarchar(" & maksUzunluk & ")", YENI.Text)
            Next
        End If

        Dim tablolarAciklama As DataTable = _dbl.GetDataTable("EXEC DEVIR_ACIKLMA_UZUNLUGU", ESKI.Text)
        If Not IsNothing(tablolarAciklama) AndAlso tablolarAciklama.Rows.Count > 0 Then
            For Each row As DataRow In tablolarAciklama.Rows
                Dim tableName = row("TABLE_NAME")
                Dim maxLen = row("CHARACTER_MAXIMUM_LENGTH")
                ' Doubling any single quote keeps the table name inside the string literal.
                Dim tableAciklamaUzunlugu As Integer = _dbl.GetInt("SELECT CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = '" & Replace(CStr(tableName), "'", "''") & "' AND COLUMN_NAME = 'ACIKLAMA'", YENI.Text)

                ' Equal lengths need no change. For example, 250 in both databases skips the
                ' table.
                If maxLen = tableAciklamaUzunlugu Then
                    Continue For
                End If

                ' In INFORMATION_SCHEMA, -1 means a MAX-length type. A value of 0 or less other
                ' than -1 leaves the column unchanged, as does a YENI column that is already
                ' MAX or longer: columns are only widened.
                If maxLen = -1 Then
                    _dbl.SaveRow("ALTER TABLE dbo.[" & Replace(CStr(tableName), "]", "]]") & "] ALTER COLUMN ACIKLAMA nvarchar(MAX)", YENI.Text)
                ElseIf maxLen > 0 AndAlso tableAciklamaUzunlugu <> -1 AndAlso maxLen > tableAciklamaUzunlugu Then
                    _dbl.SaveRow("ALTER TABLE dbo.[" & Replace(CStr(tableName), "]", "]]") & "] ALTER COLUMN ACIKLAMA nvarchar(" & maxLen & ")", YENI.Text)
                End If
            Next
        End If

    End Sub

#Region "STOK BAKIYELERINI AL . STOK SAYIM FISI OLUSTUR"
    ''' <summary>
    ''' Builds one stock count slip per physical location in YENI. Each slip is a SAYIM header
    ''' followed by one SAYIM_DETAY row per stock line that ESKI returns for that location. The
    ''' header goes into the list first, and the detail rows put FOREGEN_KEY in their SAYIM column.
    ''' This is the same shape CariBakiyeleriniAl uses for FINANS and FINANS_DETAY.
    ''' </summary>
    Private Sub StokBakiyeleriniAl()

        ' The two checkboxes exclude each other through their CheckedChanged handlers. When
        ' neither is checked, no slips are written.
        If STOK_BAKIYE_AL_tarih.EditValue OrElse STOK_BAKIYE_AL_SUAN.EditValue Then
            YAP.Items.Add("---Stok sayım fişleri oluşturuluyor")
            Application.DoEvents()

            ' The location IDs come from YENI but are used as parameters to procedures run on
            ' ESKI.
            Dim lokasyonlar As DataTable = _dbl.GetDataTable("Select ID FROM LOKASYON WHERE (FIZIKI_MI = 1)", YENI.Text)

            For lokasyonIndex As Integer = 0 To lokasyonlar.Rows.Count - 1

                Dim dtSorguParametreleri As Hashtable = New Hashtable() From {
                    {"LOKASYON", lokasyonlar.Rows(lokasyonIndex)!ID.ToString}
                }
                Dim Stoklar As DataTable

                ' With the date option, DEVIR_STOK_MIKTAR receives TRH as TARIH. Otherwise
                ' DEVIR_STOK_MIKTAR_TUMU is called with the location alone.
                If STOK_BAKIYE_AL_tarih.EditValue Then
                    dtSorguParametreleri.Add("TARIH", TRH.EditValue)
                    Stoklar = _dbl.GetDataTable("DEVIR_STOK_MIKTAR", dtSorguParametreleri, "ESKI")
                Else
                    Stoklar = _dbl.GetDataTable("DEVIR_STOK_MIKTAR_TUMU", dtSorguParametreleri, "ESKI")
                End If

                ' A location with no stock rows gets no slip at all, not even an empty header.
                If Not IsNothing(Stoklar) AndAlso Stoklar.Rows.Count > 0 Then
                    Dim sayimFisi As New Hashtable

                    Dim sayimSatirlari As New ArrayList

                    sayimFisi.Add("ID", 0)
                    sayimFisi.Add("LOKASYON", lokasyonlar.Rows(lokasyonIndex)!ID.ToString)
                    sayimFisi.Add("TARIH", TRH.EditValue)
                    sayimFisi.Add("ACIKLAMA", "Devir")
                    sayimFisi.Add("TABLO", "SAYIM")
                    sayimFisi.Add("IS", "S")

                    sayimSatirlari.Add(sayimFisi)

                    For stokIndex As Integer = 0 To Stoklar.Rows.Count - 1

                        Dim sayimDetay As New Hashtable
                        Dim kaynakRow As DataRow = Stoklar.Rows(stokIndex)

                        sayimDetay.Add("ID", 0)
                        sayimDetay.Add("SAYIM", "FOREGEN_KEY")
                        sayimDetay.Add("KOD", "")
                        sayimDetay.Add("STOK", kaynakRow!STOK)
                        sayimDetay.Add("BARKOD", kaynakRow!BARKOD)
                        sayimDetay.Add("ACIKLAMA", "")
                        sayimDetay.Add("KOLI_BARKODU", "")
                        sayimDetay.Add("STOK_BIRIM", kaynakRow!STOK_BIRIM)
                        sayimDetay.Add("CARPAN", kaynakRow!CARPAN)
                        sayimDetay.Add("KAB", "")
                        sayimDetay.Add("HK_MIKTAR_FIS", "")
                        sayimDetay.Add("MIKTAR", kaynakRow!MIKTAR)
                        sayimDetay.Add("SERINO_ZORUNLU", kaynakRow!SERINO_ZORUNLU)
                        sayimDetay.Add("SERI_NO", kaynakRow!SERINO)
                        sayimDetay.Add("PARTINO", kaynakRow!PARTINO)
                        sayimDetay.Add("PARTINO_ZORUNLU", kaynakRow!PARTINO_ZORUNLU)
                        sayimDetay.Add("TABLO", "SAYIM_DETAY")
                        sayimDetay.Add("IS", "S")

                        sayimSatirlari.Add(sayimDetay)
                    Next

                    ' Each location is saved on its own. HataDurumu is not checked here, so a
                    ' failed slip adds nothing to BILGI.
                    _dbl.Save(sayimSatirlari, "", YENI.Text)
                End If
            Next

            YAP.Items.Add("+++Stok sayım fişleri oluşturuldu")
            Application.DoEvents()
        End If

    End Sub
#End Region

    Private Sub SequenceYenile()

        YAP.Items.Add("---SEQUNCES alınıyor")
        Application.DoEvents()

        I.Data = YENI.Text
        I.SequencesYenile()

        YAP.Items.Add("+++SEQUNCES alındı")
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Writes one FINANS header with an empty KASA_AD, plus one FINANS_DETAY row for each card and
    ''' currency whose balance is not zero. Each row is booked between the card and
    ''' devirMasrafKarti. All rows are saved together in a single Save call.
    ''' </summary>
    Private Sub CariBakiyeleriniAl(varsayilanCari As Long, devirMasrafKarti As Long)

        If CARI_BAKIYE_AL.EditValue Then
            YAP.Items.Add("---KART bakiyeler alınıyor")
            Application.DoEvents()

            Dim dtSorguParametreleri As Hashtable = New Hashtable() From {
                                {"VARSAYILAN_CARI", varsayilanCari}
                            }

            ' The balance list is read from ESKI with VARSAYILAN_CARI as its parameter. Each row
            ' supplies the card ID, TIP, DOVIZ_AD and BAKIYE.
            Dim cariler As DataTable = _dbl.GetDataTable("DEVIR_KART_BAKIYE_LISTE_TUMU", dtSorguParametreleri, "ESKI")

            If Not IsNothing(cariler) AndAlso cariler.Rows.Count > 0 Then

                'FINANS
                Dim cariFinansHashTable As New Hashtable
                Dim cariFinansSatirlari As New ArrayList

                cariFinansHashTable.Add("ID", 0)
                cariFinansHashTable.Add("PROJE", PROJE.EditValue)
                cariFinansHashTable.Add("LOKASYON", LOKASYON.EditValue)
                cariFinansHashTable.Add("KASA_AD", "")
                ' The date is concatenated in its default string form, so the document number
                ' follows the current culture's date format.
                cariFinansHashTable.Add("BELGENO", "DEVIR-" & TRH.EditValue)
                cariFinansHashTable.Add("TARIH", TRH.EditValue)
                cariFinansHashTable.Add("ISLEM_TARIHI", TRH.EditValue)
                cariFinansHashTable.Add("FIS", 0)
                cariFinansHashTable.Add("BAGLI_FINANS", 0)
                cariFinansHashTable.Add("MOBIL_MI", 0)
                cariFinansHashTable.Add("IS", "S")
                cariFinansHashTable.Add("TABLO", "FINANS")

                cariFinansSatirlari.Add(cariFinansHashTable)

                'FINANS DETAY
                For cariIndex As Integer = 0 To cariler.Rows.Count - 1

                    Dim dovizAd As Long = cariler.Rows(cariIndex)!DOVIZ_AD
                    Dim Bakiye As Decimal = cariler.Rows(cariIndex)!BAKIYE

                    ' The subtracted amount is whatever YENI's FINANS_DETAY_W holds for this card
                    ' and currency at this point. This includes rows written by CekleriAl,
                    ' SenetleriAl and DevirTarihiSonrasiDatayiAl. For example, an ESKI balance of
                    ' 1000 with 300 of borc and 0 of alacak already in YENI leaves 700.
                    If CEKLERI_AL.EditValue OrElse SENETLERI_AL.EditValue Then 'CEK VE SENETLER SONRA ALINACAGI ICIN BAKIYEDEN INDIRILIR
                        Dim acikSenetKartBakiyesi As Decimal = _dbl.GetDecimal("SELECT SUM(FINANS_DETAY_W.BORC)-SUM(FINANS_DETAY_W.ALACAK) AS BAKIYE " &
                                                                               "FROM FINANS_DETAY_W " &
                                                                               "WHERE FINANS_DETAY_W.KART =" & cariler.Rows(cariIndex)!ID.ToString & " AND FINANS_DETAY_W.DOVIZ_AD  =" & dovizAd.ToString, YENI.Text)
                        Bakiye -= acikSenetKartBakiyesi
                    End If

                    ' Balances that net to zero are skipped. If every balance is zero, only the
                    ' header is saved.
                    If Bakiye <> 0 Then
                        Dim cCariFinansHashTable As New Hashtable
                        cCariFinansHashTable.Add("ID", 0)
                        cCariFinansHashTable.Add("FINANS", "FOREGEN_KEY")
                        cCariFinansHashTable.Add("DOVIZ_AD", dovizAd)

                        If dovizAd = 1 Then 'TL ISE
                            cCariFinansHashTable.Add("KUR", 1)
                        Else
                            Dim kur As Decimal = _dbl.GetDecimal("SELECT SATIS FROM DOVIZ_KUR_SON  WHERE (DOVIZ_AD = " & dovizAd & ")", ESKI.Text)
                            If kur = 0 Then 'NULL OLMAMAK ICIN
                                kur = 1
                            End If
                            cCariFinansHashTable.Add("KUR", kur)
                        End If

                        ' TIP picks a pair of operation codes. A positive balance puts the card on
                        ' the KART_BORCLU side, and a negative one on the KART_ALACAKLI side;
                        ' TUTAR is always the absolute value. For example, a TIP 1 card at -250
                        ' gets KART_BORCLU devirMasrafKarti, KART_ALACAKLI the card, code 63 and
                        ' TUTAR 250. A TIP other than 1, 2 or 3 adds no card fields, but the row
                        ' is still saved.
                        Select Case CInt(cariler.Rows(cariIndex)!TIP)
                            Case 1 'CARI
                                If Bakiye > 0 Then 'alacaklı
                                    cCariFinansHashTable.Add("KART_BORCLU", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", devirMasrafKarti)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 62) 'TIP
                                Else 'borclu
                                    cCariFinansHashTable.Add("KART_BORCLU", devirMasrafKarti)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 63) 'TIP
                                End If
                            Case 2 'PROJE 
                                If Bakiye > 0 Then 'alacaklı SATICIYA ÖDENMELİ
                                    cCariFinansHashTable.Add("KART_BORCLU", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", devirMasrafKarti)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 64) 'TIP
                                Else 'borclu MÜŞTERİ ALINMALI
                                    cCariFinansHashTable.Add("KART_BORCLU", devirMasrafKarti)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 107) 'TIP
                                End If
                            Case 3 'SUBE Lokasyona Transfer
                                If Bakiye > 0 Then
                                    cCariFinansHashTable.Add("KART_BORCLU", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", devirMasrafKarti)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 67) 'TIP
                                Else
                                    cCariFinansHashTable.Add("KART_BORCLU", devirMasrafKarti)
                                    cCariFinansHashTable.Add("KART_ALACAKLI", cariler.Rows(cariIndex)!ID)
                                    cCariFinansHashTable.Add("FINANS_ISLEM_TURU", 113) 'TIP
                                End If
                        End Select

                        cCariFinansHashTable.Add("TUTAR", Math.Abs(Bakiye))
                        cCariFinansHashTable.Add("SECIM", 0)
                        cCariFinansHashTable.Add("TAHSILID", 0)
                        cCariFinansHashTable.Add("FIS", 0)
                        cCariFinansHashTable.Add("VADE_TARIHI", TRH.EditValue)
                        cCariFinansHashTable.Add("FK_PERSONEL", 0)
                        cCariFinansHashTable.Add("ACIKLAMA", "Devir")
                        cCariFinansHashTable.Add("TAKSIT_SAYISI", 1)
                        cCariFinansHashTable.Add("ISLEM_TARIHI", TRH.EditValue)
                        cCariFinansHashTable.Add("IS", "S")
                        cCariFinansHashTable.Add("TABLO", "FINANS_DETAY")
                        cariFinansSatirlari.Add(cCariFinansHashTable)
                    End If
                Next

                _dbl.Save(cariFinansSatirlari, "", YENI.Text)

                ' A failure is reported once for the whole batch. The flag is then cleared so that
                ' it does not carry into SequenceYenile.
                If _dbl.HataDurumu = "E" Then
                    BILGI.Items.Add("Kart bakiyeler ALINAMADI")
                End If
                _dbl.HataDurumu = ""

                YAP.Items.Add("+++Kart bakiyeler alındı")
                Application.DoEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each name is a procedure run on ESKI with TRH as TARIH. Its rows are bulk inserted into the
    ''' YENI table whose name is the procedure name with "DEVIR_" removed. The entries run from top
    ''' to bottom, so a table is filled only after the tables listed above it.
    ''' </summary>
    Private Sub DevirTarihiSonrasiDatayiAl()
        Dim tables As New ArrayList From {"DEVIR_TAKSIT",
                                          "DEVIR_FIS",
                                          "DEVIR_FIS_DETAY",
                                          "DEVIR_FIS_DETAY_BELGE_DETAY",
                                          "DEVIR_FIS_DETAY_LOKASYON",
                                          "DEVIR_FIS_DETAY_SEVKIYATLAR",
                                          "DEVIR_FIS_DOKUMANLAR",
                                          "DEVIR_FIS_MASRAF",
                                          "DEVIR_FIS_POS",
                                          "DEVIR_FIS_POS_IPTAL",
                                          "DEVIR_FIS_POS_IPTAL_DETAY",
                                          "DEVIR_FIS_POS_YETKILI_ISLEMLERI",
                                          "DEVIR_FIS_RECETE",
                                          "DEVIR_FIS_ALTBELGELER",
                                          "DEVIR_FINANS",
                                          "DEVIR_FINANS_DETAY",
                                          "DEVIR_FINANS_DOKUMANLAR",
                                          "DEVIR_FINANS_TAKSIT",
                                          "DEVIR_SIPARIS",
                                          "DEVIR_SIPARIS_DETAY",
                                          "DEVIR_SIPARIS_DOKUMANLAR",
                                          "DEVIR_FINANS_CEK", 'altbelge olan fis bulunuyor ve FINANS_CEK triggeri calisirken fisi bulamiyor
                                          "DEVIR_FINANS_SENET",
                                          "DEVIR_SENET_PARCALI_TAHSILATLAR",
                                          "DEVIR_ONAYLANAN_LOKASYON_FISLERI",
                                          "DEVIR_CARI_ANLASMA",
                                          "DEVIR_CARI_ANLASMA_DETAY",
                                          "DEVIR_LOKASYONTALEP",
                                          "DEVIR_LOKASYONTALEP_DETAY",
                                          "DEVIR_RECETE",
                                          "DEVIR_RECETE_DETAY",
                                          "DEVIR_RECETE_URETIM_SUREC",
                                          "DEVIR_RECETE_URETIM_SUREC_DETAY",
                                          "DEVIR_POS_HEDIYE_CEKI",
                                          "DEVIR_CARI_PROTOKOL",
                                          "DEVIR_CARI_PROTOKOL_EK",
                                          "DEVIR_BANKA_KREDI",
                                          "DEVIR_BANKA_KREDI_TAKSIT",
                                          "DEVIR_E_FATURA",
                                          "DEVIR_SERI_NO",
                                          "DEVIR_PARTI_NOLAR",
                                          "DEVIR_STOK_INSERT",
                                          "DEVIR_HATIRLATICI",
                                          "DEVIR_HATIRLATICI_PAYLASILAN",
                                          "DEVIR_HATIRLATICI_KIMLER_GORDU",
                                          "DEVIR_POS_PROMASYON",
                                          "DEVIR_POS_PROMASYON_LOKASYON",
                                          "DEVIR_POS_PROMASYON_TOPLAM",
                                          "DEVIR_POS_PROMASYON_TOPLAM_LOKASYON",
                                          "DEVIR_FIS_POS_ADISYON",
                                          "DEVIR_FIS_POS_CEKMECE",
                                          "DEVIR_URETIM_PLAN",
                                          "DEVIR_URETIM_PLAN_DETAY",
                                          "DEVIR_ONAYLANANLAR",
                                          "DEVIR_E_IRSALIYE",
                                          "DEVIR_FIS_URUN_DEGISIM",
                                          "DEVIR_FIS_TAXFREE",
                                          "DEVIR_ISKONTOLAR", 'hem ubs'den geliyor hem personelden hem promosyondan
                                          "DEVIR_KASA_ICMAL"}

        YAP.Items.Add("---Belgeler alınıyor")
        Application.DoEvents()

        Dim dtSorguParametreleri As Hashtable = New Hashtable() From {
           {"TARIH", TRH.EditValue}
        }

        For Each kaynakTablo As String In tables
            ' For example, DEVIR_FINANS_CEK becomes FINANS_CEK. Replace removes every occurrence
            ' of "DEVIR_", not only the prefix.
            Dim hedefTablo As String = kaynakTablo.Replace("DEVIR_", "")

            YAP.Items.Add("......" & hedefTablo & " alınıyor")
            Application.DoEvents()

            Using kaynakTable As DataTable = _dbl.GetDataTable(kaynakTablo, dtSorguParametreleri, ESKI.Text)
                ' ID=-1 returns no rows, only the target table's column set.
                Dim kolonlar As DataTable = _dbl.GetDataTable("SELECT * FROM " & hedefTablo & " WHERE ID=-1", YENI.Text)

                ' The loop walks backwards so that RemoveAt does not shift columns that are not
                ' yet visited. Columns missing from the target are dropped before the bulk insert.
                For kolonIndex As Integer = kaynakTable.Columns.Count - 1 To 0 Step -1
                    Dim kolonAdi = kaynakTable.Columns(kolonIndex).ColumnName
                    If Not kolonlar.Columns.Contains(kolonAdi) Then
                        kaynakTable.Columns.RemoveAt(kolonIndex)
                    End If
                Next

                If Not IsNothing(kaynakTable) AndAlso kaynakTable.Rows.Count > 0 Then
                    ' Before the insert, any rows in YENI with the same IDs are deleted, such as
                    ' rows written earlier by CekleriAl and SenetleriAl. This way the copy from
                    ' ESKI takes their place.
                    If hedefTablo = "FINANS_DETAY" Or hedefTablo = "FINANS_CEK" Or hedefTablo = "FINANS_SENET" Then
                        Dim idler As New ArrayList()
                        For Each row As DataRow In kaynakTable.Rows
                            idler.Add(row("ID"))

                            ' IDs are deleted in batches of 100 to keep each IN list bounded. For
                            ' example, 250 rows give deletes of 100, 100 and 50.
                            If idler.Count >= 100 Then
                                Dim query As String = "DELETE FROM " & hedefTablo & " WHERE ID IN(" & String.Join(",", idler.ToArray()) & ")"
                                _dbl.SaveRow(query, YENI.Text)
                                idler.Clear()
                            End If
                        Next
                        If idler.Count > 0 Then
                            Dim sorgu As String = "DELETE FROM " & hedefTablo & " WHERE ID IN(" & String.Join(",", idler.ToArray()) & ")"
                            _dbl.SaveRow(sorgu, YENI.Text)
                        End If
                    ElseIf hedefTablo = "SERI_NO" Then
                        'PARTI NO'dan takip edilen urunı alinmiyor ve kendi constrainti kaldırılınca diger constraint yüksüzden dogruyor
                        _dbl.SaveRow("ALTER TABLE SERI_NO DROP CONSTRAINT FK_SERI_NO_FIS", YENI.Text)
                    End If

                    ' Here the result of BulkInsertDataTable itself decides the message, rather
                    ' than HataDurumu.
                    If Not _dbl.BulkInsertDataTable(hedefTablo, kaynakTable, YENI.Text) Then
                        BILGI.Items.Add("......" & hedefTablo & " ALINAMADI")
                    Else
                        YAP.Items.Add("......" & hedefTablo & " alındı")
                    End If
                End If

                Application.DoEvents()
                ' The flag is cleared after every table, so one failure does not mark the tables
                ' that follow.
                _dbl.HataDurumu = ""
                kolonlar.Dispose()
            End Using
        Next

        YAP.Items.Add("+++Belgeler alındı")
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' For each cash box, open notes of the listed types are copied from ESKI into YENI's
    ''' FINANS_SENET with their IDs. A new FINANS header is then created for that box.
    ''' DEVIR_FINANS_DETAY_SENET, given the header ID and the box ID, supplies the FINANS_DETAY
    ''' rows. The details are attempted only when the note insert left no "E" flag.
    ''' </summary>
    Private Sub SenetleriAl(kasalarDataTable As DataTable)
        If SENETLERI_AL.EditValue Then
            YAP.Items.Add("---Açık senetler alınıyor")

            For Each kasa As DataRow In kasalarDataTable.Rows
                YAP.Items.Add("---Kasa : " & kasa!AD)
                Application.DoEvents()

                Dim senetler As DataTable =
                _dbl.GetDataTable("SELECT ID,MUSTERI_EVRAGI,SAHIBI,ADRES,CIRO,TC,TARIH,DOVIZ_AD,TUTAR,FINANS_SENET_TURU,KASA_AD,CARI_ID,SENET_TANITIM_NO,MOBIL_MI,ACIKLAMA,GUN,SENET_NO 
                                       FROM FINANS_SENET WHERE KASA_AD =" & kasa!ID.ToString & " AND  FINANS_SENET_TURU IN(31,35,37,38,41,42,43)", ESKI.Text)
                If senetler.Rows.Count > 0 Then

                    ' The flag is cleared before each insert, because this method judges success
                    ' by HataDurumu and not by the return value of BulkInsertDataTable.
                    _dbl.HataDurumu = ""
                    _dbl.BulkInsertDataTable("FINANS_SENET", senetler, YENI.Text)
                    If _dbl.HataDurumu = "E" Then
                        BILGI.Items.Add("Senetler ALINAMADI")
                    Else
                        YAP.Items.Add("---Açık senet detayları alınıyor")
                        Application.DoEvents()

                        Dim finansId As Long = FinansaEkleIdyiVer(CLng(kasa!ID))
                        If finansId > 0 Then
                            ' The senetler variable is reused to hold the detail rows for the new
                            ' header.
                            senetler = _dbl.GetDataTable("EXEC DEVIR_FINANS_DETAY_SENET @FINANS=" & finansId & ",@KASA=" & kasa!ID.ToString, ESKI.Text)
                            If senetler.Rows.Count > 0 Then
                                _dbl.HataDurumu = ""
                                _dbl.BulkInsertDataTable("FINANS_DETAY", senetler, YENI.Text)
                                If _dbl.HataDurumu = "E" Then
                                    BILGI.Items.Add("Açık senet detayları ALINAMADI")
                                End If
                            End If
                        Else
                            BILGI.Items.Add("Açık senet detayları ALINAMADI FINANSID=0")
                        End If
                    End If
                End If

                ' The flag is cleared per box, so one failing box does not stop or mark the next.
                _dbl.HataDurumu = ""
            Next

            _dbl.HataDurumu = ""
            YAP.Items.Add("+++Açık senetler alındı")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors SenetleriAl for checks. Open FINANS_CEK rows of the listed types are copied per cash
    ''' box, then one FINANS header per box is created and the detail rows are filled by
    ''' DEVIR_FINANS_DETAY_CEK.
    ''' </summary>
    Private Sub CekleriAl(kasalarDataTable As DataTable)
        If CEKLERI_AL.EditValue Then
            YAP.Items.Add("---Açık çekler alınıyor")

            For Each kasa As DataRow In kasalarDataTable.Rows
                YAP.Items.Add("---Kasa : " & kasa!AD)
                Application.DoEvents()

                Dim acikCekler As DataTable =
                    _dbl.GetDataTable("SELECT ID,MUSTERI_EVRAGI,BANKA,SUBE,HESAPNO,SAHIBI,CIRO,CEK_NO,KESIDE_YERI,TARIH,DOVIZ_AD,TUTAR,FINANS_CEK_TURU,KASA_AD,CARI_ID,CEK_TANITIM_NO,VERGI_NUMARASI,MOBIL_MI,GUN
                                  FROM FINANS_CEK  WHERE KASA_AD =" & kasa!ID.ToString & " AND FINANS_CEK_TURU IN(17,21,23,24,27,28,29)", ESKI.Text)
                If acikCekler.Rows.Count > 0 Then

                    _dbl.HataDurumu = ""
                    _dbl.BulkInsertDataTable("FINANS_CEK", acikCekler, YENI.Text)

                    If _dbl.HataDurumu = "E" Then
                        BILGI.Items.Add("Açık Çekler ALINAMADI")
                    Else
                        YAP.Items.Add("---Açık Çek detayları alınıyor")

                        Dim finansId As Long = FinansaEkleIdyiVer(CLng(kasa!ID))
                        If finansId > 0 Then
                            ' The acikCekler variable is reused to hold the detail rows for the
                            ' new header.
                            acikCekler = _dbl.GetDataTable("EXEC DEVIR_FINANS_DETAY_CEK @FINANS=" & finansId & ",@KASA=" & kasa!ID.ToString, ESKI.Text)
                            If acikCekler.Rows.Count > 0 Then
                                _dbl.HataDurumu = ""
                                _dbl.BulkInsertDataTable("FINANS_DETAY", acikCekler, YENI.Text)

                                If _dbl.HataDurumu = "E" Then
                                    BILGI.Items.Add("Açık Çek detayları ALINAMADI")
                                End If
                            End If
                        Else
                            BILGI.Items.Add("Açık Çek detayları ALINAMADI FINANSID=0")
                        End If

                    End If
                End If

                _dbl.HataDurumu = ""
            Next

            YAP.Items.Add("+++Açık çekler alındı")
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Sets the date to today and checks the config for connection strings named ESKI and YENI,
    ''' comparing the names after Trim. A missing name replaces the text box content with a message
    ''' and disables BASLA. The PROJE and LOKASYON lookups are filled from YENI only when YENI
    ''' exists.
    ''' </summary>
    Private Sub DEVIR_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        I.Hst = HasTable
        Dim eskiVar = False
        Dim yeniVar = False

        TRH.EditValue = Date.Now.Date

        For Each C As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
            If C.Name.Trim = "ESKI" Then
                eskiVar = True
            End If
            If C.Name.Trim = "YENI" Then
                yeniVar = True
            End If
        Next

        If Not eskiVar Then
            ESKI.Text = "ESKI isimli con.str yok"
            BASLA.Enabled = False
        End If

        If Not yeniVar Then
            YENI.Text = "YENI isimli con.str yok"
            BASLA.Enabled = False
        Else
            _dbl.Doldur("Select ID , AD FROM PROJE", PROJE, "YENI")
            _dbl.Doldur("Select ID, USTID, AD FROM LOKASYON", LOKASYON, "YENI")
        End If

    End Sub

    ''' <summary>
    ''' Saves a single FINANS header for the given cash box and returns the value that Save leaves
    ''' in HataDurumu, converted to Long and read as the new ID. For example, "1234" returns 1234,
    ''' while "E" adds a BILGI line and returns 0. Callers treat 0 as failure and skip the detail
    ''' rows.
    ''' </summary>
    Private Function FinansaEkleIdyiVer(Optional kasaId As Long = 0) As Long
        Dim cariFinansHashTable As New Hashtable
        Dim cariFinansSatirlari As New ArrayList

        cariFinansHashTable.Add("ID", 0)
        cariFinansHashTable.Add("PROJE", PROJE.EditValue)
        cariFinansHashTable.Add("LOKASYON", LOKASYON.EditValue)
        cariFinansHashTable.Add("KASA_AD", kasaId)
        cariFinansHashTable.Add("BELGENO", "DEVIR-" & TRH.EditValue)
        cariFinansHashTable.Add("TARIH", TRH.EditValue)
        cariFinansHashTable.Add("ISLEM_TARIHI", TRH.EditValue)
        cariFinansHashTable.Add("FIS", 0)
        cariFinansHashTable.Add("BAGLI_FINANS", 0)
        cariFinansHashTable.Add("MOBIL_MI", 0)
        cariFinansHashTable.Add("IS", "S")
        cariFinansHashTable.Add("TABLO", "FINANS")

        cariFinansSatirlari.Add(cariFinansHashTable)

        _dbl.Save(cariFinansSatirlari, "", YENI.Text)

        If _dbl.HataDurumu = "E" Then
            BILGI.Items.Add("Kart bakiyeler ALINAMADI")
            Return 0
        Else
            Return CLng(_dbl.HataDurumu)
        End If

    End Function

    Public Function DemoDatayiBosalt() As Boolean
        I.Data = YENI.Text
        Return I.DemoDatayiBosalt(Nothing)

    End Function

    Private Sub I_Mesaj(mesaj As String) Handles I.Mesaj
        BILGI.Items.Add(mesaj)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Together with the handler below, this keeps at most one stock option checked. Both may still
    ''' be unchecked.
    ''' </summary>
    Private Sub STOK_BAKIYE_AL_tarih_CheckedChanged(sender As Object, e As EventArgs) Handles STOK_BAKIYE_AL_tarih.CheckedChanged
        If STOK_BAKIYE_AL_tarih.Checked Then
            STOK_BAKIYE_AL_SUAN.Checked = False
        End If
    End Sub

    Private Sub STOK_BAKIYE_AL_SUAN_CheckedChanged(sender As Object, e As EventArgs) Handles STOK_BAKIYE_AL_SUAN.CheckedChanged
        If STOK_BAKIYE_AL_SUAN.Checked Then
            STOK_BAKIYE_AL_tarih.Checked = False
        End If
    End Sub

End Class
