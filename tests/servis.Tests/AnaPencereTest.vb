''' <summary>The main window's jobs that need no database.</summary>
Public Class AnaPencereTest

    <Fact>
    Public Sub Acilista_baglantilar_listelenir_ve_ping_bu_makineye_gider()
        ' Assert.Equal on two sequences compares item by item, so the connection names must come
        ' in exactly this order, ERP must be the shown text, and Mesajlar must still be empty
        ' after the form opens.
        Calistir(Sub()
                     Dim f = YeniServis()
                     Assert.Equal({"ERP", "ESKI", "YENI"}, f.DATA.Properties.Items.Cast(Of Object).Select(Function(x) x.ToString))
                     Assert.Equal("ERP", f.DATA.Text)
                     Assert.Empty(Mesajlar)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Sifre_ve_gunun_kodu_dugmeleri_acar_yanlis_kod_hicbirini()
        Calistir(Sub()
                     Dim f = YeniServis("1234")
                     Assert.False(f.BUTTON_PANEL.Enabled)
                     Assert.False(f.DATA.Enabled)
                     f.sifre_karsilik.Text = "9002032077"
                     Assert.True(f.BUTTON_PANEL.Enabled)
                     Assert.True(f.DATA.Enabled)
                     ' The first code opens the panel and the list but must leave DEVIR_BTN off,
                     ' and the wrong code "999" must not turn it on either.
                     Assert.False(f.DEVIR_BTN.Enabled)
                     f.sifre_karsilik.Text = "999"
                     Assert.False(f.DEVIR_BTN.Enabled)
                     ' The code is built from today's day of month: day times three, then day plus
                     ' two, so on the 14th it is "42" & "16" = "4216"; because the test reads
                     ' Date.Now itself, a run crossing midnight between this line and the form's
                     ' check could build a stale code.
                     f.sifre_karsilik.Text = CStr(Date.Now.Day * 3) & CStr(Date.Now.Day + 2)
                     For Each d As Control In {f.DEVIR_BTN, f.FK_BUTUNLUK_KONTROLU, f.demo_datayi_bosalt, f.PosBosalt, f.efaturaKulanicilariniBosalt}
                         ' Passing d.Name as the message shows which of the five controls stayed
                         ' disabled.
                         Assert.True(d.Enabled, d.Name)
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub Erp12_ve_POS_dugmeleri_bu_bilgisayarin_baglantilarini_listeler()
        Calistir(Sub()
                     Dim f = YeniServis()
                     ' GNC_POS must narrow the list to LOCAL alone, and erp12 must bring back the
                     ' same three names in the same order.
                     f.GNC_POS.PerformClick()
                     Assert.Equal({"LOCAL"}, f.DATA.Properties.Items.Cast(Of Object).Select(Function(x) x.ToString))
                     f.erp12.PerformClick()
                     Assert.Equal({"ERP", "ESKI", "YENI"}, f.DATA.Properties.Items.Cast(Of Object).Select(Function(x) x.ToString))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Pos_hizlandirici_yerel_goruntuyu_kurar_ve_kaldirir()
        Dim goruntu = Path.Combine(Klasor, "P_POS.exe.so")
        Calistir(Sub()
                     Dim f = YeniServis()
                     f.Hizlandirici.PerformClick()
                     ' Satirlar(f) is only the failure message, shown when the image file is
                     ' missing after the click.
                     Assert.True(File.Exists(goruntu), Satirlar(f))
                     f.HizlandiriciyiKaldir.PerformClick()
                     Assert.False(File.Exists(goruntu))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Satira_cift_tiklamak_onu_panoya_kopyalar()
        Calistir(Sub()
                     Dim f = YeniServis()
                     f.hatalar.Items.Add("satir bir")
                     f.hatalar.SelectedIndex = 0
                     ' OnDoubleClick is a protected method, so it is reached by reflection with
                     ' NonPublic and Instance flags; the row is selected first because the
                     ' double-click copies the selected item.
                     f.hatalar.GetType().GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.hatalar, {EventArgs.Empty})
                     Assert.Equal("satir bir", Clipboard.GetText())
                 End Sub)
    End Sub
    <Fact>
    Public Sub Ilerleme_cubugu_konum_bolu_en_cok_ve_degeri_yazar()
        Calistir(Sub()
                     Dim f = YeniServis()
                     Dim yazi = ""
                     AddHandler f.PB.CustomDisplayText, Sub(s, e) yazi = e.DisplayText
                     f.PB.Properties.Maximum = 6
                     f.PB.PerformStep()
                     f.PB.PerformStep()
                     ' DrawToBitmap renders the bar so the handler gets a display text to record;
                     ' after two steps with maximum 6 the text must read "2/6  2", and after Reset
                     ' it must be empty.
                     f.PB.DrawToBitmap(New Bitmap(200, 20), New Rectangle(0, 0, 200, 20))
                     Assert.Equal("2/6  2", yazi)
                     f.PB.Reset()
                     f.PB.DrawToBitmap(New Bitmap(200, 20), New Rectangle(0, 0, 200, 20))
                     Assert.Equal("", yazi)
                 End Sub)
    End Sub
End Class
