''' <summary>The main window's jobs on the sample database ERP, each from its button.</summary>
Public Class VeritabaniTest

    <Fact>
    Public Sub Sequences_yenilenir()
        TazeVeri()
        Calistir(Sub()
                     Dim f = YeniServis()
                     f.SequencesYenile.PerformClick()
                     ' RESIM holds IDX 9001 twice: the bulk load is refused and the rows go in one by one.
                     Assert.Contains("RESIM SEQUNCES TEK TEK ALINIYOR", Satirlar(f))
                     ' Despite the duplicate, ID 9001 ends up with a single SEQUNCES row, out of
                     ' 70 rows in all.
                     Assert.Equal(1L, Deger("SELECT count(*) FROM SEQUNCES WHERE ID=9001"))
                     Assert.Equal(70L, Deger("SELECT count(*) FROM SEQUNCES"))
                     Assert.Equal("FIRMASABITLERI", Deger("SELECT TABLO FROM SEQUNCES WHERE ID=1"))
                     ' Both directions are checked. No change row points at a missing SEQUNCES
                     ' row, and every SEQUNCES row has a change row with ISLEM=1.
                     Assert.Equal("", Liste("SELECT SD.SEQUNCES FROM SEQUNCES_DEGISIKLIK SD LEFT JOIN SEQUNCES S ON SD.SEQUNCES=S.ID WHERE S.ID IS NULL"))
                     Assert.Equal("", Liste("SELECT S.ID FROM SEQUNCES S LEFT JOIN SEQUNCES_DEGISIKLIK SD ON SD.SEQUNCES=S.ID AND SD.ISLEM=1 WHERE SD.ID IS NULL"))
                     Assert.Equal("FIRMASABITLERI", Liste("SELECT DISTINCT TABLO FROM SEQUNCES_DEGISIKLIK WHERE SEQUNCES=1"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Barkodsuz_hareketlere_barkod_islenir()
        TazeVeri()
        Calistir(Sub()
                     YeniServis().BARKODSUZ_URUNLERIN.PerformClick()
                     ' ISNULL treats a null barcode and an empty one alike, so both count as
                     ' barcodeless.
                     Assert.Equal(0L, Deger("SELECT count(*) FROM FIS_DETAY WHERE ISNULL(BARKOD,'')=''"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Pos_ve_efatura_bosaltilir()
        TazeVeri()
        Calistir(Sub()
                     ' The day's code is needed here, unlike the plain password used by other
                     ' jobs.
                     Dim f = YeniServis(gunKodu:=True)
                     f.PosBosalt.PerformClick()
                     f.efaturaKulanicilariniBosalt.PerformClick()
                     Assert.Equal(0L, Deger("SELECT count(*) FROM POS_GECICI"))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM POS_GECICI_DETAY"))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM EFATURA_KULLANICI_LISTESI"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Butunluk_kontrolu_gecerli_anahtarlari_ekler()
        TazeVeri()
        Calistir(Sub()
                     YeniServis(gunKodu:=True).FK_BUTUNLUK_KONTROLU.PerformClick()
                     ' STOK_BARKOD has a row of a missing STOK, so its key is refused.
                     Assert.Equal("FK_FINANS_DETAY_FINANS,FK_FIS_DETAY_FIS,FK_SERI_NO_FIS",
                                  Liste("SELECT name FROM sys.foreign_keys WHERE name IN ('FK_SERI_NO_FIS','FK_STOK_BARKOD_STOK','FK_FIS_DETAY_FIS','FK_FINANS_DETAY_FINANS') ORDER BY name"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Data_onar_veritabanini_acik_ve_cok_kullanicili_birakir()
        TazeVeri()
        ' ERP is put into EMERGENCY before the window opens, so DATAONAR must bring it back.
        Sorgu("ALTER DATABASE ERP SET EMERGENCY")
        Calistir(Sub()
                     YeniServis().DATAONAR.PerformClick()
                     ' Exactly one message box is expected, and its text must be this one.
                     Assert.Equal({"ISLEM SIRASI TAMAMLANDI"}, Mesajlar)
                 End Sub)
        ' The database state is read after Calistir returns, on the test thread.
        Dim satir = Sorgu("SELECT state_desc, user_access_desc FROM sys.databases WHERE name='ERP'").Rows(0)
        Assert.Equal({"ONLINE", "MULTI_USER"}, {satir(0), satir(1)})
    End Sub

    <Fact>
    Public Sub Guncelle_kontrollu_anahtari_denetimsiz_ekler_ve_hatalari_sayar()
        TazeVeri()
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' The statement from SQLVER(2) is reported as an integrity problem, but the
                     ' key is still added, marked not trusted.
                     f.Guncelle(servis.SQLLER.SQLVER(2), "ERP")
                     Assert.StartsWith("BUTUNLUK SORUNU :", f.hatalar.Items(0).ToString)
                     Assert.Equal(True, Deger("SELECT is_not_trusted FROM sys.foreign_keys WHERE name='FK_STOK_BARKOD_STOK'"))
                     ' A failing statement is logged on the next line with the table name.
                     ' HATA_SAYISI then counts both problems as 2.
                     f.Guncelle("DELETE FROM OLMAYAN_TABLO", "ERP")
                     Assert.Contains("OLMAYAN_TABLO", f.hatalar.Items(1).ToString)
                     Assert.Equal("2", f.HATA_SAYISI.Text)
                 End Sub)
    End Sub
End Class
