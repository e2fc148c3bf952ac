<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DEVIR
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DEVIR))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.BASLA = New System.Windows.Forms.Button()
        Me.PROJE = New DevExpress.XtraEditors.LookUpEdit()
        Me.LOKASYON = New DevExpress.XtraEditors.TreeListLookUpEdit()
        Me.TreeListLookUpEdit1TreeList = New DevExpress.XtraTreeList.TreeList()
        Me.ESKI = New System.Windows.Forms.Label()
        Me.YENI = New System.Windows.Forms.Label()
        Me.TRH = New DevExpress.XtraEditors.DateEdit()
        Me.CEKLERI_AL = New DevExpress.XtraEditors.CheckEdit()
        Me.SENETLERI_AL = New DevExpress.XtraEditors.CheckEdit()
        Me.CARI_BAKIYE_AL = New DevExpress.XtraEditors.CheckEdit()
        Me.YAP = New System.Windows.Forms.ListBox()
        Me.BILGI = New System.Windows.Forms.ListBox()
        Me.STOK_BAKIYE_AL_tarih = New DevExpress.XtraEditors.CheckEdit()
        Me.STOK_BAKIYE_AL_SUAN = New DevExpress.XtraEditors.CheckEdit()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.PROJE.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LOKASYON.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TreeListLookUpEdit1TreeList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TRH.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TRH.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CEKLERI_AL.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SENETLERI_AL.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CARI_BAKIYE_AL.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.STOK_BAKIYE_AL_tarih.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.STOK_BAKIYE_AL_SUAN.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 267.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 253.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.BASLA, 0, 11)
        Me.TableLayoutPanel1.Controls.Add(Me.PROJE, 0, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.LOKASYON, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.ESKI, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.YENI, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.TRH, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.CEKLERI_AL, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.SENETLERI_AL, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.CARI_BAKIYE_AL, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.YAP, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BILGI, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.STOK_BAKIYE_AL_tarih, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.STOK_BAKIYE_AL_SUAN, 0, 6)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 13
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1217, 422)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'BASLA
        '
        Me.BASLA.Dock = System.Windows.Forms.DockStyle.Left
        Me.BASLA.Location = New System.Drawing.Point(0, 264)
        Me.BASLA.Margin = New System.Windows.Forms.Padding(0)
        Me.BASLA.Name = "BASLA"
        Me.BASLA.Size = New System.Drawing.Size(264, 24)
        Me.BASLA.TabIndex = 7
        Me.BASLA.Text = "Başla"
        Me.BASLA.UseVisualStyleBackColor = True
        '
        'PROJE
        '
        Me.PROJE.Location = New System.Drawing.Point(3, 243)
        Me.PROJE.Name = "PROJE"
        Me.PROJE.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.PROJE.Size = New System.Drawing.Size(261, 20)
        Me.PROJE.TabIndex = 9
        '
        'LOKASYON
        '
        Me.LOKASYON.Location = New System.Drawing.Point(3, 219)
        Me.LOKASYON.Name = "LOKASYON"
        Me.LOKASYON.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.LOKASYON.Properties.TreeList = Me.TreeListLookUpEdit1TreeList
        Me.LOKASYON.Size = New System.Drawing.Size(261, 20)
        Me.LOKASYON.TabIndex = 10
        '
        'TreeListLookUpEdit1TreeList
        '
        Me.TreeListLookUpEdit1TreeList.Location = New System.Drawing.Point(0, 0)
        Me.TreeListLookUpEdit1TreeList.Name = "TreeListLookUpEdit1TreeList"
        Me.TreeListLookUpEdit1TreeList.OptionsBehavior.EnableFiltering = True
        Me.TreeListLookUpEdit1TreeList.OptionsView.ShowIndentAsRowStyle = True
        Me.TreeListLookUpEdit1TreeList.Size = New System.Drawing.Size(400, 200)
        Me.TreeListLookUpEdit1TreeList.TabIndex = 0
        '
        'ESKI
        '
        Me.ESKI.AutoSize = True
        Me.ESKI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ESKI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.ESKI.Location = New System.Drawing.Point(3, 24)
        Me.ESKI.Name = "ESKI"
        Me.ESKI.Size = New System.Drawing.Size(261, 24)
        Me.ESKI.TabIndex = 17
        Me.ESKI.Text = "ESKI"
        Me.ESKI.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'YENI
        '
        Me.YENI.AutoSize = True
        Me.YENI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.YENI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.YENI.Location = New System.Drawing.Point(3, 48)
        Me.YENI.Name = "YENI"
        Me.YENI.Size = New System.Drawing.Size(261, 24)
        Me.YENI.TabIndex = 18
        Me.YENI.Text = "YENI"
        Me.YENI.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TRH
        '
        Me.TRH.EditValue = Nothing
        Me.TRH.Location = New System.Drawing.Point(3, 3)
        Me.TRH.Name = "TRH"
        Me.TRH.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TRH.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TRH.Size = New System.Drawing.Size(261, 20)
        Me.TRH.TabIndex = 20
        '
        'CEKLERI_AL
        '
        Me.CEKLERI_AL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CEKLERI_AL.Location = New System.Drawing.Point(3, 75)
        Me.CEKLERI_AL.Name = "CEKLERI_AL"
        Me.CEKLERI_AL.Properties.Caption = "Çekleri al"
        Me.CEKLERI_AL.Size = New System.Drawing.Size(261, 18)
        Me.CEKLERI_AL.TabIndex = 12
        '
        'SENETLERI_AL
        '
        Me.SENETLERI_AL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SENETLERI_AL.Location = New System.Drawing.Point(3, 99)
        Me.SENETLERI_AL.Name = "SENETLERI_AL"
        Me.SENETLERI_AL.Properties.Caption = "Senetleri al"
        Me.SENETLERI_AL.Size = New System.Drawing.Size(261, 18)
        Me.SENETLERI_AL.TabIndex = 13
        '
        'CARI_BAKIYE_AL
        '
        Me.CARI_BAKIYE_AL.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CARI_BAKIYE_AL.Location = New System.Drawing.Point(3, 123)
        Me.CARI_BAKIYE_AL.Name = "CARI_BAKIYE_AL"
        Me.CARI_BAKIYE_AL.Properties.Caption = "Cari bakiye al"
        Me.CARI_BAKIYE_AL.Size = New System.Drawing.Size(261, 18)
        Me.CARI_BAKIYE_AL.TabIndex = 14
        '
        'YAP
        '
        Me.YAP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.YAP.FormattingEnabled = True
        Me.YAP.Location = New System.Drawing.Point(270, 3)
        Me.YAP.Name = "YAP"
        Me.TableLayoutPanel1.SetRowSpan(Me.YAP, 13)
        Me.YAP.Size = New System.Drawing.Size(247, 416)
        Me.YAP.TabIndex = 19
        '
        'BILGI
        '
        Me.BILGI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BILGI.FormattingEnabled = True
        Me.BILGI.Location = New System.Drawing.Point(523, 3)
        Me.BILGI.Name = "BILGI"
        Me.TableLayoutPanel1.SetRowSpan(Me.BILGI, 13)
        Me.BILGI.Size = New System.Drawing.Size(691, 416)
        Me.BILGI.TabIndex = 16
        '
        'STOK_BAKIYE_AL_tarih
        '
        Me.STOK_BAKIYE_AL_tarih.Dock = System.Windows.Forms.DockStyle.Fill
        Me.STOK_BAKIYE_AL_tarih.Enabled = False
        Me.STOK_BAKIYE_AL_tarih.Location = New System.Drawing.Point(3, 171)
        Me.STOK_BAKIYE_AL_tarih.Name = "STOK_BAKIYE_AL_tarih"
        Me.STOK_BAKIYE_AL_tarih.Properties.Appearance.ForeColor = System.Drawing.SystemColors.AppWorkspace
        Me.STOK_BAKIYE_AL_tarih.Properties.Appearance.Options.UseForeColor = True
        Me.STOK_BAKIYE_AL_tarih.Properties.Caption = "Stok bakiye al DEVİR Tarihindeki"
        Me.STOK_BAKIYE_AL_tarih.Size = New System.Drawing.Size(261, 18)
        Me.STOK_BAKIYE_AL_tarih.TabIndex = 15
        '
        'STOK_BAKIYE_AL_SUAN
        '
        Me.STOK_BAKIYE_AL_SUAN.Dock = System.Windows.Forms.DockStyle.Fill
        Me.STOK_BAKIYE_AL_SUAN.Location = New System.Drawing.Point(3, 147)
        Me.STOK_BAKIYE_AL_SUAN.Name = "STOK_BAKIYE_AL_SUAN"
        Me.STOK_BAKIYE_AL_SUAN.Properties.Caption = "Stok bakiye al SON duruma göre"
        Me.STOK_BAKIYE_AL_SUAN.Size = New System.Drawing.Size(261, 18)
        Me.STOK_BAKIYE_AL_SUAN.TabIndex = 21
        '
        'DEVIR
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1217, 422)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DEVIR"
        Me.Text = "DEVIR"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.PROJE.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LOKASYON.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TreeListLookUpEdit1TreeList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TRH.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TRH.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CEKLERI_AL.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SENETLERI_AL.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CARI_BAKIYE_AL.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.STOK_BAKIYE_AL_tarih.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.STOK_BAKIYE_AL_SUAN.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents BASLA As Button
    Friend WithEvents PROJE As DevExpress.XtraEditors.LookUpEdit
    Friend WithEvents LOKASYON As DevExpress.XtraEditors.TreeListLookUpEdit
    Friend WithEvents TreeListLookUpEdit1TreeList As DevExpress.XtraTreeList.TreeList
    Friend WithEvents CEKLERI_AL As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents SENETLERI_AL As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents CARI_BAKIYE_AL As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents STOK_BAKIYE_AL_tarih As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents BILGI As ListBox
    Friend WithEvents ESKI As Label
    Friend WithEvents YENI As Label
    Friend WithEvents YAP As ListBox
    Friend WithEvents TRH As DevExpress.XtraEditors.DateEdit
    Friend WithEvents STOK_BAKIYE_AL_SUAN As DevExpress.XtraEditors.CheckEdit
End Class
