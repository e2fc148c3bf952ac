<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Servis
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Servis))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.connectString = New System.Windows.Forms.Label()
        Me.BUTTON_PANEL = New System.Windows.Forms.TableLayoutPanel()
        Me.BARKODSUZ_URUNLERIN = New DevExpress.XtraEditors.SimpleButton()
        Me.DEVIR_BTN = New DevExpress.XtraEditors.SimpleButton()
        Me.SequencesYenile = New DevExpress.XtraEditors.SimpleButton()
        Me.FK_BUTUNLUK_KONTROLU = New DevExpress.XtraEditors.SimpleButton()
        Me.PosBosalt = New DevExpress.XtraEditors.SimpleButton()
        Me.hatalar = New System.Windows.Forms.ListBox()
        Me.Local = New System.Windows.Forms.CheckBox()
        Me.INDEXLE = New DevExpress.XtraEditors.SimpleButton()
        Me.demo_datayi_bosalt = New DevExpress.XtraEditors.SimpleButton()
        Me.RaporlariNettenAl = New DevExpress.XtraEditors.SimpleButton()
        Me.efaturaKulanicilariniBosalt = New DevExpress.XtraEditors.SimpleButton()
        Me.DATAONAR = New DevExpress.XtraEditors.SimpleButton()
        Me.Hizlandirici = New System.Windows.Forms.Button()
        Me.HizlandiriciyiKaldir = New System.Windows.Forms.Button()
        Me.HATA_SAYISI = New System.Windows.Forms.Label()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.DATA = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.sifre_karsilik = New DevExpress.XtraEditors.TextEdit()
        Me.PB = New DevExpress.XtraEditors.ProgressBarControl()
        Me.drm = New System.Windows.Forms.Label()
        Me.erp12 = New DevExpress.XtraEditors.SimpleButton()
        Me.GNC_POS = New DevExpress.XtraEditors.SimpleButton()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.BUTTON_PANEL.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        CType(Me.DATA.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.sifre_karsilik.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PB.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 367.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.connectString, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BUTTON_PANEL, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.HATA_SAYISI, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.PB, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.drm, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.erp12, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.GNC_POS, 0, 4)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(7, 7, 7, 7)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 6
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 46.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 94.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 151.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 46.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 46.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1872, 1082)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'connectString
        '
        Me.connectString.AutoSize = True
        Me.connectString.Dock = System.Windows.Forms.DockStyle.Fill
        Me.connectString.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.connectString.Location = New System.Drawing.Point(7, 0)
        Me.connectString.Margin = New System.Windows.Forms.Padding(7, 0, 7, 0)
        Me.connectString.Name = "connectString"
        Me.connectString.Size = New System.Drawing.Size(353, 46)
        Me.connectString.TabIndex = 1
        Me.connectString.Text = "ConnectString"
        Me.connectString.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BUTTON_PANEL
        '
        Me.BUTTON_PANEL.ColumnCount = 10
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.BUTTON_PANEL.Controls.Add(Me.BARKODSUZ_URUNLERIN, 3, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.DEVIR_BTN, 4, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.SequencesYenile, 1, 1)
        Me.BUTTON_PANEL.Controls.Add(Me.FK_BUTUNLUK_KONTROLU, 0, 1)
        Me.BUTTON_PANEL.Controls.Add(Me.PosBosalt, 3, 1)
        Me.BUTTON_PANEL.Controls.Add(Me.hatalar, 0, 2)
        Me.BUTTON_PANEL.Controls.Add(Me.Local, 6, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.INDEXLE, 0, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.demo_datayi_bosalt, 4, 1)
        Me.BUTTON_PANEL.Controls.Add(Me.RaporlariNettenAl, 1, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.efaturaKulanicilariniBosalt, 2, 1)
        Me.BUTTON_PANEL.Controls.Add(Me.DATAONAR, 2, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.Hizlandirici, 5, 0)
        Me.BUTTON_PANEL.Controls.Add(Me.HizlandiriciyiKaldir, 5, 1)
        Me.BUTTON_PANEL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BUTTON_PANEL.Enabled = False
        Me.BUTTON_PANEL.Location = New System.Drawing.Point(367, 140)
        Me.BUTTON_PANEL.Margin = New System.Windows.Forms.Padding(0)
        Me.BUTTON_PANEL.Name = "BUTTON_PANEL"
        Me.BUTTON_PANEL.RowCount = 6
        Me.TableLayoutPanel1.SetRowSpan(Me.BUTTON_PANEL, 4)
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 111.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 111.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 111.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.BUTTON_PANEL.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.BUTTON_PANEL.Size = New System.Drawing.Size(1505, 942)
        Me.BUTTON_PANEL.TabIndex = 2
        '
        'BARKODSUZ_URUNLERIN
        '
        Me.BARKODSUZ_URUNLERIN.Appearance.Options.UseTextOptions = True
        Me.BARKODSUZ_URUNLERIN.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.BARKODSUZ_URUNLERIN.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BARKODSUZ_URUNLERIN.Location = New System.Drawing.Point(456, 6)
        Me.BARKODSUZ_URUNLERIN.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.BARKODSUZ_URUNLERIN.Name = "BARKODSUZ_URUNLERIN"
        Me.BARKODSUZ_URUNLERIN.Size = New System.Drawing.Size(138, 99)
        Me.BARKODSUZ_URUNLERIN.TabIndex = 3
        Me.BARKODSUZ_URUNLERIN.Text = "Barkodları hareketlere işle"
        '
        'DEVIR_BTN
        '
        Me.DEVIR_BTN.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DEVIR_BTN.Enabled = False
        Me.DEVIR_BTN.Location = New System.Drawing.Point(606, 6)
        Me.DEVIR_BTN.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.DEVIR_BTN.Name = "DEVIR_BTN"
        Me.DEVIR_BTN.Size = New System.Drawing.Size(138, 99)
        Me.DEVIR_BTN.TabIndex = 4
        Me.DEVIR_BTN.Text = "Devir"
        '
        'SequencesYenile
        '
        Me.SequencesYenile.Appearance.Options.UseTextOptions = True
        Me.SequencesYenile.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.SequencesYenile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SequencesYenile.Location = New System.Drawing.Point(156, 117)
        Me.SequencesYenile.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.SequencesYenile.Name = "SequencesYenile"
        Me.SequencesYenile.Size = New System.Drawing.Size(138, 99)
        Me.SequencesYenile.TabIndex = 6
        Me.SequencesYenile.Text = "Sequences yenile"
        '
        'FK_BUTUNLUK_KONTROLU
        '
        Me.FK_BUTUNLUK_KONTROLU.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FK_BUTUNLUK_KONTROLU.Enabled = False
        Me.FK_BUTUNLUK_KONTROLU.Location = New System.Drawing.Point(6, 117)
        Me.FK_BUTUNLUK_KONTROLU.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.FK_BUTUNLUK_KONTROLU.Name = "FK_BUTUNLUK_KONTROLU"
        Me.FK_BUTUNLUK_KONTROLU.Size = New System.Drawing.Size(138, 99)
        Me.FK_BUTUNLUK_KONTROLU.TabIndex = 10
        Me.FK_BUTUNLUK_KONTROLU.Text = "Bütünlük kontrolu"
        '
        'PosBosalt
        '
        Me.PosBosalt.Appearance.Options.UseTextOptions = True
        Me.PosBosalt.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.PosBosalt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PosBosalt.Enabled = False
        Me.PosBosalt.Location = New System.Drawing.Point(456, 117)
        Me.PosBosalt.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.PosBosalt.Name = "PosBosalt"
        Me.PosBosalt.Size = New System.Drawing.Size(138, 99)
        Me.PosBosalt.TabIndex = 13
        Me.PosBosalt.Text = "Pos geçici datayı boşalt"
        '
        'hatalar
        '
        Me.BUTTON_PANEL.SetColumnSpan(Me.hatalar, 10)
        Me.hatalar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.hatalar.FormattingEnabled = True
        Me.hatalar.ItemHeight = 24
        Me.hatalar.Location = New System.Drawing.Point(6, 228)
        Me.hatalar.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.hatalar.Name = "hatalar"
        Me.BUTTON_PANEL.SetRowSpan(Me.hatalar, 4)
        Me.hatalar.Size = New System.Drawing.Size(1493, 708)
        Me.hatalar.TabIndex = 14
        '
        'Local
        '
        Me.Local.AutoSize = True
        Me.BUTTON_PANEL.SetColumnSpan(Me.Local, 4)
        Me.Local.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Local.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.Local.Location = New System.Drawing.Point(906, 6)
        Me.Local.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Local.Name = "Local"
        Me.BUTTON_PANEL.SetRowSpan(Me.Local, 2)
        Me.Local.Size = New System.Drawing.Size(593, 210)
        Me.Local.TabIndex = 15
        Me.Local.Text = "Islemi local olarak yap"
        Me.Local.UseVisualStyleBackColor = True
        '
        'INDEXLE
        '
        Me.INDEXLE.Dock = System.Windows.Forms.DockStyle.Fill
        Me.INDEXLE.Location = New System.Drawing.Point(6, 6)
        Me.INDEXLE.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.INDEXLE.Name = "INDEXLE"
        Me.INDEXLE.Size = New System.Drawing.Size(138, 99)
        Me.INDEXLE.TabIndex = 2
        Me.INDEXLE.Text = "İndexle"
        '
        'demo_datayi_bosalt
        '
        Me.demo_datayi_bosalt.Appearance.Options.UseTextOptions = True
        Me.demo_datayi_bosalt.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.demo_datayi_bosalt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.demo_datayi_bosalt.Enabled = False
        Me.demo_datayi_bosalt.Location = New System.Drawing.Point(606, 117)
        Me.demo_datayi_bosalt.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.demo_datayi_bosalt.Name = "demo_datayi_bosalt"
        Me.demo_datayi_bosalt.Size = New System.Drawing.Size(138, 99)
        Me.demo_datayi_bosalt.TabIndex = 1
        Me.demo_datayi_bosalt.Text = "Demo datayı bosalt"
        '
        'RaporlariNettenAl
        '
        Me.RaporlariNettenAl.Appearance.Options.UseTextOptions = True
        Me.RaporlariNettenAl.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.RaporlariNettenAl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RaporlariNettenAl.Location = New System.Drawing.Point(156, 6)
        Me.RaporlariNettenAl.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.RaporlariNettenAl.Name = "RaporlariNettenAl"
        Me.RaporlariNettenAl.Size = New System.Drawing.Size(138, 99)
        Me.RaporlariNettenAl.TabIndex = 11
        Me.RaporlariNettenAl.Text = "Raporlari netten al"
        '
        'efaturaKulanicilariniBosalt
        '
        Me.efaturaKulanicilariniBosalt.Appearance.Options.UseTextOptions = True
        Me.efaturaKulanicilariniBosalt.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.efaturaKulanicilariniBosalt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.efaturaKulanicilariniBosalt.Enabled = False
        Me.efaturaKulanicilariniBosalt.Location = New System.Drawing.Point(306, 117)
        Me.efaturaKulanicilariniBosalt.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.efaturaKulanicilariniBosalt.Name = "efaturaKulanicilariniBosalt"
        Me.efaturaKulanicilariniBosalt.Size = New System.Drawing.Size(138, 99)
        Me.efaturaKulanicilariniBosalt.TabIndex = 12
        Me.efaturaKulanicilariniBosalt.Text = "Efatura kullanıcı listesini bosalt"
        '
        'DATAONAR
        '
        Me.DATAONAR.Appearance.Options.UseTextOptions = True
        Me.DATAONAR.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.DATAONAR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DATAONAR.Location = New System.Drawing.Point(306, 6)
        Me.DATAONAR.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.DATAONAR.Name = "DATAONAR"
        Me.DATAONAR.Size = New System.Drawing.Size(138, 99)
        Me.DATAONAR.TabIndex = 7
        Me.DATAONAR.Text = "Data onar"
        '
        'Hizlandirici
        '
        Me.Hizlandirici.Location = New System.Drawing.Point(756, 6)
        Me.Hizlandirici.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Hizlandirici.Name = "Hizlandirici"
        Me.Hizlandirici.Size = New System.Drawing.Size(138, 99)
        Me.Hizlandirici.TabIndex = 16
        Me.Hizlandirici.Text = "+Pos"
        Me.Hizlandirici.UseVisualStyleBackColor = True
        '
        'HizlandiriciyiKaldir
        '
        Me.HizlandiriciyiKaldir.Location = New System.Drawing.Point(756, 117)
        Me.HizlandiriciyiKaldir.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.HizlandiriciyiKaldir.Name = "HizlandiriciyiKaldir"
        Me.HizlandiriciyiKaldir.Size = New System.Drawing.Size(138, 99)
        Me.HizlandiriciyiKaldir.TabIndex = 17
        Me.HizlandiriciyiKaldir.Text = "-Pos"
        Me.HizlandiriciyiKaldir.UseVisualStyleBackColor = True
        '
        'HATA_SAYISI
        '
        Me.HATA_SAYISI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HATA_SAYISI.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.HATA_SAYISI.Location = New System.Drawing.Point(6, 46)
        Me.HATA_SAYISI.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.HATA_SAYISI.Name = "HATA_SAYISI"
        Me.HATA_SAYISI.Size = New System.Drawing.Size(355, 94)
        Me.HATA_SAYISI.TabIndex = 5
        Me.HATA_SAYISI.Text = "0"
        Me.HATA_SAYISI.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 367.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.DATA, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.sifre_karsilik, 1, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(367, 0)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(1505, 46)
        Me.TableLayoutPanel2.TabIndex = 6
        '
        'DATA
        '
        Me.DATA.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DATA.Enabled = False
        Me.DATA.Location = New System.Drawing.Point(6, 6)
        Me.DATA.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.DATA.Name = "DATA"
        Me.DATA.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.DATA.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.DATA.Size = New System.Drawing.Size(355, 30)
        Me.DATA.TabIndex = 4
        '
        'sifre_karsilik
        '
        Me.sifre_karsilik.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sifre_karsilik.Location = New System.Drawing.Point(373, 6)
        Me.sifre_karsilik.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.sifre_karsilik.Name = "sifre_karsilik"
        Me.sifre_karsilik.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.sifre_karsilik.Size = New System.Drawing.Size(1126, 30)
        Me.sifre_karsilik.TabIndex = 7
        '
        'PB
        '
        Me.PB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PB.Location = New System.Drawing.Point(373, 52)
        Me.PB.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.PB.Name = "PB"
        Me.PB.Properties.ShowTitle = True
        Me.PB.Properties.Step = 1
        Me.PB.Size = New System.Drawing.Size(1493, 82)
        Me.PB.TabIndex = 7
        '
        'drm
        '
        Me.drm.AutoSize = True
        Me.drm.Location = New System.Drawing.Point(6, 140)
        Me.drm.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.drm.Name = "drm"
        Me.drm.Size = New System.Drawing.Size(0, 25)
        Me.drm.TabIndex = 8
        '
        'erp12
        '
        Me.erp12.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.erp12.Appearance.Options.UseFont = True
        Me.erp12.Location = New System.Drawing.Point(18, 1040)
        Me.erp12.Margin = New System.Windows.Forms.Padding(18, 4, 18, 4)
        Me.erp12.Name = "erp12"
        Me.erp12.Size = New System.Drawing.Size(330, 38)
        Me.erp12.TabIndex = 9
        Me.erp12.Text = "12"
        '
        'GNC_POS
        '
        Me.GNC_POS.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.GNC_POS.Appearance.Options.UseFont = True
        Me.GNC_POS.Location = New System.Drawing.Point(18, 994)
        Me.GNC_POS.Margin = New System.Windows.Forms.Padding(18, 4, 18, 4)
        Me.GNC_POS.Name = "GNC_POS"
        Me.GNC_POS.Size = New System.Drawing.Size(330, 38)
        Me.GNC_POS.TabIndex = 10
        Me.GNC_POS.Text = "P_POS"
        '
        'Servis
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1872, 1082)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Name = "Servis"
        Me.Text = "Servis"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.BUTTON_PANEL.ResumeLayout(False)
        Me.BUTTON_PANEL.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        CType(Me.DATA.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.sifre_karsilik.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PB.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents connectString As Label
    Friend WithEvents BUTTON_PANEL As TableLayoutPanel
    Friend WithEvents DATA As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents HATA_SAYISI As Label
    Friend WithEvents demo_datayi_bosalt As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents sifre_karsilik As DevExpress.XtraEditors.TextEdit
    Friend WithEvents INDEXLE As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BARKODSUZ_URUNLERIN As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents DEVIR_BTN As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents SequencesYenile As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents DATAONAR As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PB As DevExpress.XtraEditors.ProgressBarControl
    Friend WithEvents drm As Label
    Friend WithEvents FK_BUTUNLUK_KONTROLU As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents erp12 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents GNC_POS As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents RaporlariNettenAl As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents efaturaKulanicilariniBosalt As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents PosBosalt As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents hatalar As ListBox
    Friend WithEvents Local As CheckBox
    Friend WithEvents Hizlandirici As Button
    Friend WithEvents HizlandiriciyiKaldir As Button
End Class
