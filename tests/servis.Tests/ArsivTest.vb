''' <summary>The jobs that fetch an archive from the update server (or the program's folder) and apply it.</summary>
Public Class ArsivTest

    ''' <summary>
    ''' In LIKE the underscore matches any single character, so this counts indexes whose names
    ''' begin with IX and have at least three characters.
    ''' </summary>
    Private Const Indeksler = "SELECT count(*) FROM sqlite_master WHERE type='index' AND name LIKE 'IX_%'"

    <Fact>
    Public Sub Indexle_indeksleri_yeniler_istatistikleri_siler_snapshot_acar()
        TazeVeri()
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' An older script beside the program gives way to the archive's.
                     File.WriteAllText(Path.Combine(Klasor, "INDEX107.txt"), "")
                     f.INDEXLE.PerformClick()
                     Assert.Contains("****** C O M P L A T E ******", Satirlar(f))
                     ' After the job runs, the IX index count is 7 and sqlite_stat1 is empty. The
                     ' next test shows that the same table holds 8 rows when the job does not
                     ' complete.
                     Assert.Equal(7L, Deger(Indeksler))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM sqlite_stat1"))
                     ' The job also turns read committed snapshot on for ERP.
                     Assert.Equal(True, Deger("SELECT is_read_committed_snapshot_on FROM sys.databases WHERE name='ERP'"))
                     ' The window title ends up as the number of the archive that was applied.
                     Assert.Equal("107", f.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Indexle_arsiv_yoksa_hicbir_seyi_silmez()
        TazeVeri()
        ' VERSION is set to 9.9.9, so the job must not complete. The index count and the
        ' statistics count then keep their fresh-data values of 7 and 8.
        Sorgu("UPDATE VERSION SET VERSION='9.9.9'")
        Calistir(Sub()
                     Dim f = YeniServis()
                     f.INDEXLE.PerformClick()
                     Assert.DoesNotContain("C O M P L A T E", Satirlar(f))
                     Assert.Equal(7L, Deger(Indeksler))
                     Assert.Equal(8L, Deger("SELECT count(*) FROM sqlite_stat1"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Yerel_kipte_klasordeki_arsiv_kullanilir_eksigi_bildirilir()
        TazeVeri()
        Dim arsiv = Path.Combine(Klasor, "INDEX107.rar")
        ' The archive is deleted first, so the first local-mode run finds nothing beside the
        ' program.
        File.Delete(arsiv)
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' Checking Local makes the job look for the archive in the program's folder
                     ' before it downloads.
                     f.Local.Checked = True
                     f.INDEXLE.PerformClick()
                     ' Missing here, so it is reported and fetched from the server after all.
                     Assert.Contains("INDEX107.rar Bulunamadi", Satirlar(f))
                     Assert.Contains("C O M P L A T E", Satirlar(f))
                     ' The extracted script is removed, so the second run is judged by whether the
                     ' archive produces the script again.
                     File.Delete(Path.Combine(Klasor, "INDEX107.txt"))
                     ' The archive is placed in the folder by hand, from the same server the job
                     ' uses, so the second run finds it locally.
                     Call New Net.WebClient().DownloadFile("http://127.0.0.1:8070/INDEX107.rar", arsiv)
                     f.INDEXLE.PerformClick()
                     ' A local hit neither reports a missing file nor downloads. The archive is
                     ' deleted after extraction, and only its script remains.
                     Assert.DoesNotContain("Bulunamadi", Satirlar(f))
                     Assert.DoesNotContain("Dosya indiriliyor", Satirlar(f))
                     Assert.Contains("C O M P L A T E", Satirlar(f))
                     Assert.False(File.Exists(arsiv))
                     Assert.True(File.Exists(Path.Combine(Klasor, "INDEX107.txt")))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Raporlar_korunanlar_disinda_yenilenir()
        TazeVeri()
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' Started from another folder, the archive still lands beside the program.
                     Environment.CurrentDirectory = Path.GetTempPath()
                     Try
                         f.RaporlariNettenAl.PerformClick()
                     Finally
                         Environment.CurrentDirectory = Klasor
                     End Try
                     Assert.Contains("İ Ş L E M       T A M A M L A N D I", Satirlar(f))
                     ' The expected lists are exact. Any row that is removed or left behind beyond
                     ' these IDs changes the comma-joined string.
                     Assert.Equal("3,101,102,103", Liste("SELECT ID FROM RAPOR_LISTE ORDER BY ID"))
                     Assert.Equal("14,15,111,112,113,114,115,116", Liste("SELECT ID FROM RAPOR_ALAN ORDER BY ID"))
                     Assert.Equal("22,24,121,122,123", Liste("SELECT ID FROM RAPOR_BELGE ORDER BY ID"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Ilk_adres_olmazsa_yedek_adresten_indirilir()
        ' The text file is deleted first, so its presence afterwards shows that the download and
        ' extraction happened.
        Dim metin = Path.Combine(Klasor, "rapor107.txt")
        File.Delete(metin)
        ' The first address in the config is moved to another port, so Download has to succeed
        ' through the second address. The Finally block restores the config for later tests.
        AyarDegistir("127.0.0.1:8070/Erp12", "127.0.0.1:8079/Erp12")
        Try
            Calistir(Sub()
                         YeniServis()
                         Assert.True(servis.DownloadFile.GetInstance.Download("rapor107.rar"))
                         Assert.True(File.Exists(metin))
                     End Sub)
        Finally
            AyarDegistir("127.0.0.1:8079/Erp12", "127.0.0.1:8070/Erp12")
        End Try
    End Sub

    <Fact>
    Public Sub Demo_data_bosaltilir_kisitlar_geri_konur()
        TazeVeri()
        Calistir(Sub()
                     ' gunKodu types the day's code instead of the password.
                     Dim f = YeniServis(gunKodu:=True)
                     f.demo_datayi_bosalt.PerformClick()
                     Assert.Contains("*** Demo data boşaltıldı ***", Satirlar(f))
                     ' FIS and FINANS_DETAY are emptied, while STOK keeps 4 rows, 4 foreign keys
                     ' end up trusted, and SEQUNCES keeps 50 rows.
                     Assert.Equal(0L, Deger("SELECT count(*) FROM FIS"))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM FINANS_DETAY"))
                     Assert.Equal(4L, Deger("SELECT count(*) FROM STOK"))
                     Assert.Equal(4L, Deger("SELECT count(*) FROM sys.foreign_keys WHERE is_not_trusted=0"))
                     Assert.Equal(50L, Deger("SELECT count(*) FROM SEQUNCES"))
                     Assert.Contains("C O M P L A T E", Satirlar(f))
                     ' With the list to restore them unreadable, no constraint is dropped.
                     Sorgu("DROP PROCEDURE ALL_CONSTRAIT_ADD")
                     f.demo_datayi_bosalt.PerformClick()
                     Assert.Equal(4L, Deger("SELECT count(*) FROM sys.foreign_keys WHERE is_not_trusted=0"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Tum_data_bosaltilir_varsayilan_cari_kalir()
        TazeVeri()
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' ISLEMLER is called directly, with Data naming the database, and
                     ' TumDatayiBosalt reports success as a Boolean.
                     Dim islem As New servis.ISLEMLER With {.Data = "ERP"}
                     Assert.True(islem.TumDatayiBosalt(f.TumDataIcinBosaltilacakTablolar()))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM STOK"))
                     Assert.Equal(0L, Deger("SELECT count(*) FROM FIS"))
                     ' Deger reads only the first row, so this compares the FIRMASABITLERI default
                     ' account with the first CARI ID left.
                     Assert.Equal(Deger("SELECT VARSAYILANCARI FROM FIRMASABITLERI"), Deger("SELECT ID FROM CARI"))
                     Sorgu("DROP PROCEDURE ALL_CONSTRAIT_ADD")
                     ' Once ALL_CONSTRAIT_ADD is dropped, the call returns False and all 4 foreign
                     ' keys stay in place.
                     Assert.False(islem.TumDatayiBosalt(f.TumDataIcinBosaltilacakTablolar()))
                     Assert.Equal(4L, Deger("SELECT count(*) FROM sys.foreign_keys"))
                 End Sub)
    End Sub
End Class
