Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton_Nieokreslony = New System.Windows.Forms.RadioButton()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBox_ImportDoRejestru = New System.Windows.Forms.ComboBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button_Plik_XLS_Platnosci = New System.Windows.Forms.Button()
        Me.DGV_Nag = New System.Windows.Forms.DataGridView()
        Me.DGV_Poz = New System.Windows.Forms.DataGridView()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.StatusStrip3 = New System.Windows.Forms.StatusStrip()
        Me.TSSL_Szczegoly_Dokumentu_Elem = New System.Windows.Forms.ToolStripStatusLabel()
        CType(Me.DGV_Nag, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DGV_Poz, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.StatusStrip3.SuspendLayout()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(132, 132)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.xls"
        Me.OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.AccessibleName = "IMPORTUJ"
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Wczytaj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 78)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(281, 58)
        Me.Button_Wczytaj.TabIndex = 79
        Me.Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.AccessibleName = "PIORUN"
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Zapisz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(12, 382)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(281, 58)
        Me.Button_Zapisz.TabIndex = 78
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton1.Checked = True
        Me.RadioButton1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton1.Location = New System.Drawing.Point(46, 315)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(196, 17)
        Me.RadioButton1.TabIndex = 86
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Zakładaj brakujących kontrahentów"
        Me.RadioButton1.UseVisualStyleBackColor = False
        '
        'RadioButton_Nieokreslony
        '
        Me.RadioButton_Nieokreslony.BackColor = System.Drawing.Color.Transparent
        Me.RadioButton_Nieokreslony.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.RadioButton_Nieokreslony.Location = New System.Drawing.Point(46, 338)
        Me.RadioButton_Nieokreslony.Name = "RadioButton_Nieokreslony"
        Me.RadioButton_Nieokreslony.Size = New System.Drawing.Size(237, 38)
        Me.RadioButton_Nieokreslony.TabIndex = 87
        Me.RadioButton_Nieokreslony.Text = "Dla brakujących kontrahentów użyj kontrahenta !NIEOKREŚLONY!"
        Me.RadioButton_Nieokreslony.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.Checked = True
        Me.CheckBox1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.Location = New System.Drawing.Point(46, 283)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(182, 17)
        Me.CheckBox1.TabIndex = 88
        Me.CheckBox1.Text = "Odszukuj kontrahentów po NIP-ie"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(5, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 13)
        Me.Label2.TabIndex = 91
        Me.Label2.Text = "Importuj do rejestru"
        '
        'ComboBox_ImportDoRejestru
        '
        Me.ComboBox_ImportDoRejestru.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_ImportDoRejestru.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_ImportDoRejestru.FormattingEnabled = True
        Me.ComboBox_ImportDoRejestru.Items.AddRange(New Object() {"Sprzedaży", "Zakupu"})
        Me.ComboBox_ImportDoRejestru.Location = New System.Drawing.Point(107, 39)
        Me.ComboBox_ImportDoRejestru.Name = "ComboBox_ImportDoRejestru"
        Me.ComboBox_ImportDoRejestru.Size = New System.Drawing.Size(186, 21)
        Me.ComboBox_ImportDoRejestru.TabIndex = 92
        '
        'Button1
        '
        Me.Button1.AccessibleName = "IMPORTUJ"
        Me.Button1.BackgroundImage = CType(resources.GetObject("Button1.BackgroundImage"), System.Drawing.Image)
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Image = CType(resources.GetObject("Button1.Image"), System.Drawing.Image)
        Me.Button1.Location = New System.Drawing.Point(12, 142)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(281, 58)
        Me.Button1.TabIndex = 93
        Me.Button1.Text = "Otwórz plik JPK V7 XML  (opcjonalnie)"
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button_Plik_XLS_Platnosci
        '
        Me.Button_Plik_XLS_Platnosci.AccessibleName = "IMPORTUJ"
        Me.Button_Plik_XLS_Platnosci.BackgroundImage = CType(resources.GetObject("Button_Plik_XLS_Platnosci.BackgroundImage"), System.Drawing.Image)
        Me.Button_Plik_XLS_Platnosci.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Plik_XLS_Platnosci.FlatAppearance.BorderColor = System.Drawing.Color.Blue
        Me.Button_Plik_XLS_Platnosci.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Plik_XLS_Platnosci.Image = CType(resources.GetObject("Button_Plik_XLS_Platnosci.Image"), System.Drawing.Image)
        Me.Button_Plik_XLS_Platnosci.Location = New System.Drawing.Point(12, 206)
        Me.Button_Plik_XLS_Platnosci.Name = "Button_Plik_XLS_Platnosci"
        Me.Button_Plik_XLS_Platnosci.Size = New System.Drawing.Size(281, 58)
        Me.Button_Plik_XLS_Platnosci.TabIndex = 94
        Me.Button_Plik_XLS_Platnosci.Text = "Otwórz plik XLS z płatnościami (opcjonalnie)"
        Me.Button_Plik_XLS_Platnosci.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Plik_XLS_Platnosci.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Plik_XLS_Platnosci.UseVisualStyleBackColor = True
        '
        'DGV_Nag
        '
        Me.DGV_Nag.AllowUserToAddRows = False
        Me.DGV_Nag.AllowUserToDeleteRows = False
        Me.DGV_Nag.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Nag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Nag.Location = New System.Drawing.Point(0, 0)
        Me.DGV_Nag.Name = "DGV_Nag"
        Me.DGV_Nag.ReadOnly = True
        Me.DGV_Nag.RowHeadersVisible = False
        Me.DGV_Nag.RowTemplate.Height = 16
        Me.DGV_Nag.Size = New System.Drawing.Size(929, 229)
        Me.DGV_Nag.TabIndex = 121
        '
        'DGV_Poz
        '
        Me.DGV_Poz.AllowUserToAddRows = False
        Me.DGV_Poz.AllowUserToDeleteRows = False
        Me.DGV_Poz.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_Poz.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Poz.Location = New System.Drawing.Point(0, 25)
        Me.DGV_Poz.Name = "DGV_Poz"
        Me.DGV_Poz.ReadOnly = True
        Me.DGV_Poz.RowHeadersVisible = False
        Me.DGV_Poz.RowTemplate.Height = 16
        Me.DGV_Poz.Size = New System.Drawing.Size(929, 143)
        Me.DGV_Poz.TabIndex = 122
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer1.Location = New System.Drawing.Point(299, 39)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.DGV_Nag)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.StatusStrip3)
        Me.SplitContainer1.Panel2.Controls.Add(Me.DGV_Poz)
        Me.SplitContainer1.Size = New System.Drawing.Size(929, 401)
        Me.SplitContainer1.SplitterDistance = 229
        Me.SplitContainer1.TabIndex = 123
        '
        'StatusStrip3
        '
        Me.StatusStrip3.Dock = System.Windows.Forms.DockStyle.Top
        Me.StatusStrip3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.StatusStrip3.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSSL_Szczegoly_Dokumentu_Elem})
        Me.StatusStrip3.Location = New System.Drawing.Point(0, 0)
        Me.StatusStrip3.Name = "StatusStrip3"
        Me.StatusStrip3.RenderMode = System.Windows.Forms.ToolStripRenderMode.ManagerRenderMode
        Me.StatusStrip3.Size = New System.Drawing.Size(929, 22)
        Me.StatusStrip3.SizingGrip = False
        Me.StatusStrip3.TabIndex = 138
        Me.StatusStrip3.Text = "StatusStrip3"
        Me.StatusStrip3.TextDirection = System.Windows.Forms.ToolStripTextDirection.Vertical270
        '
        'TSSL_Szczegoly_Dokumentu_Elem
        '
        Me.TSSL_Szczegoly_Dokumentu_Elem.AutoToolTip = True
        Me.TSSL_Szczegoly_Dokumentu_Elem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.TSSL_Szczegoly_Dokumentu_Elem.Image = CType(resources.GetObject("TSSL_Szczegoly_Dokumentu_Elem.Image"), System.Drawing.Image)
        Me.TSSL_Szczegoly_Dokumentu_Elem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.TSSL_Szczegoly_Dokumentu_Elem.Name = "TSSL_Szczegoly_Dokumentu_Elem"
        Me.TSSL_Szczegoly_Dokumentu_Elem.Size = New System.Drawing.Size(883, 17)
        Me.TSSL_Szczegoly_Dokumentu_Elem.Spring = True
        Me.TSSL_Szczegoly_Dokumentu_Elem.Text = "Pozycje dokumentu"
        Me.TSSL_Szczegoly_Dokumentu_Elem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.TSSL_Szczegoly_Dokumentu_Elem.TextDirection = System.Windows.Forms.ToolStripTextDirection.Horizontal
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1240, 487)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ComboBox_ImportDoRejestru)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.RadioButton_Nieokreslony)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.Button_Plik_XLS_Platnosci)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(519, 503)
        Me.Name = "Form1"
        Me.Text = "Import VAT z JPK"
        Me.Controls.SetChildIndex(Me.Button_Plik_XLS_Platnosci, 0)
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.RadioButton1, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.RadioButton_Nieokreslony, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.ComboBox_ImportDoRejestru, 0)
        Me.Controls.SetChildIndex(Me.Button1, 0)
        Me.Controls.SetChildIndex(Me.SplitContainer1, 0)
        CType(Me.DGV_Nag, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DGV_Poz, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.StatusStrip3.ResumeLayout(False)
        Me.StatusStrip3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Public WithEvents Button_Wczytaj As Button
    Public WithEvents Button_Zapisz As Button
    Friend WithEvents RadioButton1 As RadioButton
    Friend WithEvents RadioButton_Nieokreslony As RadioButton
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Label2 As Label
    Public WithEvents ComboBox_ImportDoRejestru As ComboBox
    Public WithEvents Button1 As Button
    Public WithEvents Button_Plik_XLS_Platnosci As Button
    Friend WithEvents DGV_Nag As DataGridView
    Friend WithEvents DGV_Poz As DataGridView
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents StatusStrip3 As StatusStrip
    Friend WithEvents TSSL_Szczegoly_Dokumentu_Elem As ToolStripStatusLabel
End Class
