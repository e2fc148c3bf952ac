''' <summary>The DEVIR window: last year's ESKI carried into YENI.</summary>
Public Class DevirTest

    ''' <summary>Opens DEVIR from the main window; inside it, the transfer date is set
    ''' to 01.01.2026, ayarla sets the boxes and BASLA is clicked.</summary>
    Private Shared Function Devir(ByVal ayarla As Action(Of servis.DEVIR)) As servis.DEVIR
        ' d and hata are captured by the lambdas, so the window and any failure inside it can
        ' leave the UI thread.
        Dim d As servis.DEVIR = Nothing
        Dim hata As Exception = Nothing
        Calistir(Sub()
                     ' Clearing the default instance makes My.Forms build a new DEVIR, so no state
                     ' carries over from an earlier test.
                     servis.My.MyProject.Forms.DEVIR = Nothing
                     Dim f = YeniServis(gunKodu:=True)
                     ' This is queued before the click. It runs only once DEVIR_BTN's handler has
                     ' shown the window and the message loop pumps again.
                     Sonra(Sub()
                               d = servis.My.MyProject.Forms.DEVIR
                               Try
                                   d.TRH.EditValue = #1/1/2026#
                                   ayarla(d)
                                   ' BASLA is clicked only when it is enabled, so a test of the
                                   ' disabled state still reaches Close.
                                   If d.BASLA.Enabled Then d.BASLA.PerformClick()
                               Catch ex As Exception
                                   ' An exception raised on the UI thread is kept here and
                                   ' rethrown by the caller after Calistir returns. Close always
                                   ' runs, so the window ends and PerformClick can return.
                                   hata = ex
                               Finally
                                   d.Close()
                               End Try
                           End Sub)
                     f.DEVIR_BTN.PerformClick()
                 End Sub)
        ' The whole exception text, including its stack trace, becomes the message of the rethrown
        ' error.
        If hata IsNot Nothing Then Throw New InvalidOperationException(hata.ToString)
        Return d
    End Function

    Private Shared Function Say(ByVal sql As String) As Long
        ' Every count taken through Say reads from YENI, the target database.
        Return CLng(Deger(sql, "YENI"))
    End Function

    <Fact>
    Public Sub Devir_acik_belgeleri_bakiyeleri_ve_sayimlari_tasir()
        TazeVeri()
        ' YENI's widths are set beforehand. SIPARIS.ACIKLAMA becomes MAX, which INFORMATION_SCHEMA
        ' reports as -1, and SAYIM.ACIKLAMA becomes 300. The width check below then shows that
        ' these wider YENI columns are kept.
        Sorgu("ALTER TABLE SIPARIS ALTER COLUMN ACIKLAMA nvarchar(MAX)", "YENI")
        Sorgu("ALTER TABLE SAYIM ALTER COLUMN ACIKLAMA nvarchar(300)", "YENI")
        Dim d = Devir(Sub(f)
                          ' The project list offers two rows. Project 32 and location 22 are the
                          ' values that the carried FINANS headers must bear further down.
                          Assert.Equal(2, CType(f.PROJE.Properties.DataSource, DataTable).Rows.Count)
                          f.PROJE.EditValue = 32
                          f.LOKASYON.EditValue = 22
                          ' All four carry-over boxes are ticked, so cheques, notes, account
                          ' balances and current stock are all transferred.
                          For Each k In {f.CEKLERI_AL, f.SENETLERI_AL, f.CARI_BAKIYE_AL, f.STOK_BAKIYE_AL_SUAN}
                              k.EditValue = True
                          Next
                      End Sub)
        Assert.True(d.YAP.Items.Contains("***İşlem sırası tamamlandı ***index atılacak"))
        ' Columns widened to ESKI's widths, never narrowed.
        Assert.Equal("FINANS_DETAY:-1,FIS:250,FIS_DETAY:24,SAYIM:300,SAYIM_DETAY:24,SIPARIS:-1,STOK_BARKOD:24", Liste("SELECT TABLE_NAME || ':' || CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE (COLUMN_NAME='BARKOD' AND TABLE_NAME<>'POS_GECICI_DETAY') OR (COLUMN_NAME='ACIKLAMA' AND TABLE_NAME IN ('FIS','FINANS_DETAY','SAYIM','SIPARIS')) ORDER BY TABLE_NAME", "YENI"))
        ' Open cheques and notes only, each kind of each cash box under a FINANS header of its own.
        Assert.Equal("7001,7003", Liste("SELECT ID FROM FINANS_CEK ORDER BY ID", "YENI"))
        Assert.Equal("7101,7102", Liste("SELECT ID FROM FINANS_SENET ORDER BY ID", "YENI"))
        ' Three financial rows end up under three different FINANS headers, each tagged with
        ' project 32 and location 22.
        Assert.Equal(3L, Say("SELECT count(DISTINCT D.FINANS) FROM FINANS_DETAY D INNER JOIN FINANS F ON F.ID=D.FINANS WHERE D.ID IN (5103,5105,5113) AND F.PROJE=32 AND F.LOKASYON=22"))
        ' Documents dated after the transfer, not before.
        Assert.Equal("3004,3005", Liste("SELECT ID FROM FIS ORDER BY ID", "YENI"))
        Assert.Equal("3304", Liste("SELECT ID FROM SERI_NO ORDER BY ID", "YENI"))
        ' Opening balances net of the open cheques and notes; a zero balance gives no row, a rate of 0 becomes 1.
        Assert.Equal("2002:2009:62:4500:1,2009:2003:63:2800:1,2005:2009:62:1000:32.5,2005:2009:62:200:1,2006:2009:64:2000:1,2009:2007:113:1500:1",
                     Liste("SELECT KART_BORCLU || ':' || KART_ALACAKLI || ':' || FINANS_ISLEM_TURU || ':' || CAST(TUTAR AS INTEGER) || ':' || KUR FROM FINANS_DETAY WHERE ACIKLAMA='Devir' ORDER BY KART_BORCLU + KART_ALACAKLI, DOVIZ_AD", "YENI"))
        ' Count sheets for each physical location with stock, under new IDs.
        Assert.Equal("22:4,23:1", Liste("SELECT S.LOKASYON || ':' || count(*) FROM SAYIM S INNER JOIN SAYIM_DETAY D ON D.SAYIM=S.ID WHERE S.ID>9999 GROUP BY S.LOKASYON ORDER BY S.LOKASYON", "YENI"))
        ' Every FINANS row in YENI has a SEQUNCES row with the same ID.
        Assert.Equal(0L, Say("SELECT count(*) FROM FINANS F LEFT JOIN SEQUNCES S ON S.ID=F.ID WHERE S.ID IS NULL"))
        ' After the transfer, POS_SON_ALINAN holds the newest SEQUNCES_DEGISIKLIK ID.
        Assert.Equal(Say("SELECT MAX(ID) FROM SEQUNCES_DEGISIKLIK"), Say("SELECT ID FROM POS_SON_ALINAN"))
    End Sub

    <Fact>
    Public Sub Isaretsiz_kutular_atlanir()
        TazeVeri()
        ' With no box ticked, FINANS_CEK holds only 7003, against 7001 and 7003 above. No Devir
        ' balances or count sheets are written, and FIS still lists 3004 and 3005.
        Dim d = Devir(Sub(f) Assert.False(f.STOK_BAKIYE_AL_tarih.Enabled))
        Assert.Equal("7003", Liste("SELECT ID FROM FINANS_CEK ORDER BY ID", "YENI"))
        Assert.Equal(0L, Say("SELECT count(*) FROM FINANS_DETAY WHERE ACIKLAMA='Devir'"))
        Assert.Equal(0L, Say("SELECT count(*) FROM SAYIM"))
        Assert.Equal("3004,3005", Liste("SELECT ID FROM FIS ORDER BY ID", "YENI"))
    End Sub

    <Fact>
    Public Sub Baglanti_eksikse_basla_kapali_kalir()
        ' The YENI connection string is renamed, so the window cannot find it and BASLA stays
        ' disabled. The Finally block restores the name for later tests.
        AyarDegistir("name=""YENI""", "name=""YENI_YOK""")
        Try
            Dim d = Devir(Sub(f) Assert.False(f.BASLA.Enabled))
            Assert.False(d.BASLA.Enabled)
            Assert.Equal("YENI isimli con.str yok", d.YENI.Text)
        Finally
            AyarDegistir("name=""YENI_YOK""", "name=""YENI""")
        End Try
    End Sub
End Class
