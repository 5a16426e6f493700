Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.ComboBox_Rejestr = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button_Filtruj_Pozycje = New System.Windows.Forms.Button()
        Me.DGV_Lista_Wyciagow = New System.Windows.Forms.DataGridView()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.DGV_Pozycje = New System.Windows.Forms.DataGridView()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.NumericUpDown_IleCofnacMiesiecy = New System.Windows.Forms.NumericUpDown()
        Me.Button_Usun_Rozliczenia = New System.Windows.Forms.Button()
        Me.Button_SzukajRozliczen = New System.Windows.Forms.Button()
        Me.CheckBox_Pokaz_All = New System.Windows.Forms.CheckBox()
        Me.TextBox_Kontrahent = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button_Rozlicz = New System.Windows.Forms.Button()
        Me.DGV_Dokumenty = New System.Windows.Forms.DataGridView()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.ComboBox_Bazy_Wielofirmowosc = New System.Windows.Forms.ComboBox()
        Me.CheckBox_Automatycznie_szukaj = New System.Windows.Forms.CheckBox()
        Me.GroupBox1.SuspendLayout()
        CType(Me.DGV_Lista_Wyciagow, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.DGV_Pozycje, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.NumericUpDown_IleCofnacMiesiecy, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DGV_Dokumenty, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        '_Form_Opcje
        '
        Me._Form_Opcje.Location = New System.Drawing.Point(220, 220)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "*.xls"
        Me.OpenFileDialog1.Filter = "Excel 2007|*.xlsx|Excel 97-2003|*.xls"
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Wczytaj.BackgroundImage = CType(resources.GetObject("Button_Wczytaj.BackgroundImage"), System.Drawing.Image)
        Me.Button_Wczytaj.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Wczytaj.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Button_Wczytaj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Wczytaj.Image = CType(resources.GetObject("Button_Wczytaj.Image"), System.Drawing.Image)
        Me.Button_Wczytaj.Location = New System.Drawing.Point(626, 37)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(194, 58)
        Me.Button_Wczytaj.TabIndex = 79
        Me.Button_Wczytaj.Text = "Otwórz plik"
        Me.Button_Wczytaj.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Wczytaj.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Wczytaj.UseVisualStyleBackColor = True
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Zapisz.BackgroundImage = CType(resources.GetObject("Button_Zapisz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Zapisz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Button_Zapisz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Zapisz.Image = CType(resources.GetObject("Button_Zapisz.Image"), System.Drawing.Image)
        Me.Button_Zapisz.Location = New System.Drawing.Point(827, 37)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(303, 58)
        Me.Button_Zapisz.TabIndex = 78
        Me.Button_Zapisz.Text = "Rozpocznij import"
        Me.Button_Zapisz.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Button_Zapisz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Zapisz.UseVisualStyleBackColor = True
        '
        'ComboBox_Rejestr
        '
        Me.ComboBox_Rejestr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_Rejestr.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_Rejestr.FormattingEnabled = True
        Me.ComboBox_Rejestr.Items.AddRange(New Object() {"Pekao SA (PROFFICE MT940)", "mBank (MT940)", "mBank (wyciąg z kart)", "ING (MT940)", "iPKO (MT940)"})
        Me.ComboBox_Rejestr.Location = New System.Drawing.Point(101, 86)
        Me.ComboBox_Rejestr.Name = "ComboBox_Rejestr"
        Me.ComboBox_Rejestr.Size = New System.Drawing.Size(303, 21)
        Me.ComboBox_Rejestr.TabIndex = 92
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(22, 89)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 91
        Me.Label2.Text = "Bank (format)"
        '
        'CheckBox1
        '
        Me.CheckBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox1.Location = New System.Drawing.Point(638, 98)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(172, 17)
        Me.CheckBox1.TabIndex = 93
        Me.CheckBox1.Text = "Importuj wszystkie pliki z folderu"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox1.Controls.Add(Me.Button_Filtruj_Pozycje)
        Me.GroupBox1.Controls.Add(Me.DGV_Lista_Wyciagow)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1118, 80)
        Me.GroupBox1.TabIndex = 125
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Wczytane wyciągi"
        '
        'Button_Filtruj_Pozycje
        '
        Me.Button_Filtruj_Pozycje.Enabled = False
        Me.Button_Filtruj_Pozycje.Location = New System.Drawing.Point(29, 33)
        Me.Button_Filtruj_Pozycje.Name = "Button_Filtruj_Pozycje"
        Me.Button_Filtruj_Pozycje.Size = New System.Drawing.Size(75, 23)
        Me.Button_Filtruj_Pozycje.TabIndex = 124
        Me.Button_Filtruj_Pozycje.Text = "Button1"
        Me.Button_Filtruj_Pozycje.UseVisualStyleBackColor = True
        Me.Button_Filtruj_Pozycje.Visible = False
        '
        'DGV_Lista_Wyciagow
        '
        Me.DGV_Lista_Wyciagow.AllowUserToAddRows = False
        Me.DGV_Lista_Wyciagow.AllowUserToDeleteRows = False
        Me.DGV_Lista_Wyciagow.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Lista_Wyciagow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Lista_Wyciagow.Location = New System.Drawing.Point(3, 16)
        Me.DGV_Lista_Wyciagow.Name = "DGV_Lista_Wyciagow"
        Me.DGV_Lista_Wyciagow.ReadOnly = True
        Me.DGV_Lista_Wyciagow.RowHeadersVisible = False
        Me.DGV_Lista_Wyciagow.RowTemplate.Height = 16
        Me.DGV_Lista_Wyciagow.Size = New System.Drawing.Size(1112, 61)
        Me.DGV_Lista_Wyciagow.TabIndex = 123
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox2.Controls.Add(Me.DGV_Pozycje)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(632, 227)
        Me.GroupBox2.TabIndex = 126
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Pozycje wyciągu"
        '
        'DGV_Pozycje
        '
        Me.DGV_Pozycje.AllowUserToAddRows = False
        Me.DGV_Pozycje.AllowUserToDeleteRows = False
        Me.DGV_Pozycje.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Pozycje.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV_Pozycje.Location = New System.Drawing.Point(3, 16)
        Me.DGV_Pozycje.Name = "DGV_Pozycje"
        Me.DGV_Pozycje.ReadOnly = True
        Me.DGV_Pozycje.RowHeadersVisible = False
        Me.DGV_Pozycje.RowTemplate.Height = 16
        Me.DGV_Pozycje.Size = New System.Drawing.Size(626, 208)
        Me.DGV_Pozycje.TabIndex = 123
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.NumericUpDown_IleCofnacMiesiecy)
        Me.GroupBox3.Controls.Add(Me.Button_Usun_Rozliczenia)
        Me.GroupBox3.Controls.Add(Me.Button_SzukajRozliczen)
        Me.GroupBox3.Controls.Add(Me.CheckBox_Pokaz_All)
        Me.GroupBox3.Controls.Add(Me.TextBox_Kontrahent)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.Button_Rozlicz)
        Me.GroupBox3.Controls.Add(Me.DGV_Dokumenty)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(482, 227)
        Me.GroupBox3.TabIndex = 126
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Dokumenty do rozliczenia"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(6, 207)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(121, 13)
        Me.Label1.TabIndex = 137
        Me.Label1.Text = "Szukaj miesięcy wstecz:"
        '
        'NumericUpDown_IleCofnacMiesiecy
        '
        Me.NumericUpDown_IleCofnacMiesiecy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.NumericUpDown_IleCofnacMiesiecy.Location = New System.Drawing.Point(133, 204)
        Me.NumericUpDown_IleCofnacMiesiecy.Name = "NumericUpDown_IleCofnacMiesiecy"
        Me.NumericUpDown_IleCofnacMiesiecy.Size = New System.Drawing.Size(39, 20)
        Me.NumericUpDown_IleCofnacMiesiecy.TabIndex = 136
        Me.NumericUpDown_IleCofnacMiesiecy.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.NumericUpDown_IleCofnacMiesiecy.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Button_Usun_Rozliczenia
        '
        Me.Button_Usun_Rozliczenia.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Usun_Rozliczenia.BackgroundImage = CType(resources.GetObject("Button_Usun_Rozliczenia.BackgroundImage"), System.Drawing.Image)
        Me.Button_Usun_Rozliczenia.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Usun_Rozliczenia.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Button_Usun_Rozliczenia.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Usun_Rozliczenia.Location = New System.Drawing.Point(370, 166)
        Me.Button_Usun_Rozliczenia.Name = "Button_Usun_Rozliczenia"
        Me.Button_Usun_Rozliczenia.Size = New System.Drawing.Size(106, 58)
        Me.Button_Usun_Rozliczenia.TabIndex = 135
        Me.Button_Usun_Rozliczenia.Text = "Usuń zaplanowane rozliczenia"
        Me.Button_Usun_Rozliczenia.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Usun_Rozliczenia.UseVisualStyleBackColor = True
        '
        'Button_SzukajRozliczen
        '
        Me.Button_SzukajRozliczen.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Button_SzukajRozliczen.BackgroundImage = CType(resources.GetObject("Button_SzukajRozliczen.BackgroundImage"), System.Drawing.Image)
        Me.Button_SzukajRozliczen.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_SzukajRozliczen.Enabled = False
        Me.Button_SzukajRozliczen.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Button_SzukajRozliczen.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_SzukajRozliczen.Location = New System.Drawing.Point(198, 166)
        Me.Button_SzukajRozliczen.Name = "Button_SzukajRozliczen"
        Me.Button_SzukajRozliczen.Size = New System.Drawing.Size(80, 58)
        Me.Button_SzukajRozliczen.TabIndex = 134
        Me.Button_SzukajRozliczen.Text = "Szukaj możliwych rozliczeń"
        Me.Button_SzukajRozliczen.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_SzukajRozliczen.UseVisualStyleBackColor = True
        '
        'CheckBox_Pokaz_All
        '
        Me.CheckBox_Pokaz_All.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CheckBox_Pokaz_All.AutoSize = True
        Me.CheckBox_Pokaz_All.Location = New System.Drawing.Point(6, 181)
        Me.CheckBox_Pokaz_All.Name = "CheckBox_Pokaz_All"
        Me.CheckBox_Pokaz_All.Size = New System.Drawing.Size(138, 17)
        Me.CheckBox_Pokaz_All.TabIndex = 133
        Me.CheckBox_Pokaz_All.Text = "Wszystkie nierozliczone"
        Me.CheckBox_Pokaz_All.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.CheckBox_Pokaz_All, "Pokaż wszystkie nierozliczone.")
        Me.CheckBox_Pokaz_All.UseVisualStyleBackColor = True
        '
        'TextBox_Kontrahent
        '
        Me.TextBox_Kontrahent.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextBox_Kontrahent.Location = New System.Drawing.Point(74, 13)
        Me.TextBox_Kontrahent.Name = "TextBox_Kontrahent"
        Me.TextBox_Kontrahent.ReadOnly = True
        Me.TextBox_Kontrahent.Size = New System.Drawing.Size(402, 20)
        Me.TextBox_Kontrahent.TabIndex = 132
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(6, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(62, 13)
        Me.Label3.TabIndex = 131
        Me.Label3.Text = "Kontrahent:"
        '
        'Button_Rozlicz
        '
        Me.Button_Rozlicz.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Button_Rozlicz.BackgroundImage = CType(resources.GetObject("Button_Rozlicz.BackgroundImage"), System.Drawing.Image)
        Me.Button_Rozlicz.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button_Rozlicz.Enabled = False
        Me.Button_Rozlicz.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Button_Rozlicz.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button_Rozlicz.Location = New System.Drawing.Point(284, 166)
        Me.Button_Rozlicz.Name = "Button_Rozlicz"
        Me.Button_Rozlicz.Size = New System.Drawing.Size(80, 58)
        Me.Button_Rozlicz.TabIndex = 129
        Me.Button_Rozlicz.Text = "Rozlicz"
        Me.Button_Rozlicz.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Button_Rozlicz.UseVisualStyleBackColor = True
        '
        'DGV_Dokumenty
        '
        Me.DGV_Dokumenty.AllowUserToAddRows = False
        Me.DGV_Dokumenty.AllowUserToDeleteRows = False
        Me.DGV_Dokumenty.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_Dokumenty.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_Dokumenty.Location = New System.Drawing.Point(6, 39)
        Me.DGV_Dokumenty.Name = "DGV_Dokumenty"
        Me.DGV_Dokumenty.ReadOnly = True
        Me.DGV_Dokumenty.RowHeadersVisible = False
        Me.DGV_Dokumenty.RowTemplate.Height = 16
        Me.DGV_Dokumenty.Size = New System.Drawing.Size(470, 121)
        Me.DGV_Dokumenty.TabIndex = 123
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 114)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2MinSize = 200
        Me.SplitContainer1.Size = New System.Drawing.Size(1118, 311)
        Me.SplitContainer1.SplitterDistance = 80
        Me.SplitContainer1.TabIndex = 127
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.GroupBox2)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBox3)
        Me.SplitContainer2.Panel2MinSize = 450
        Me.SplitContainer2.Size = New System.Drawing.Size(1118, 227)
        Me.SplitContainer2.SplitterDistance = 632
        Me.SplitContainer2.TabIndex = 0
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox4.Controls.Add(Me.ComboBox_Bazy_Wielofirmowosc)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 32)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(590, 45)
        Me.GroupBox4.TabIndex = 128
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Importuj do firmy"
        '
        'ComboBox_Bazy_Wielofirmowosc
        '
        Me.ComboBox_Bazy_Wielofirmowosc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox_Bazy_Wielofirmowosc.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_Bazy_Wielofirmowosc.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ComboBox_Bazy_Wielofirmowosc.FormattingEnabled = True
        Me.ComboBox_Bazy_Wielofirmowosc.Location = New System.Drawing.Point(6, 17)
        Me.ComboBox_Bazy_Wielofirmowosc.Name = "ComboBox_Bazy_Wielofirmowosc"
        Me.ComboBox_Bazy_Wielofirmowosc.Size = New System.Drawing.Size(578, 21)
        Me.ComboBox_Bazy_Wielofirmowosc.TabIndex = 90
        '
        'CheckBox_Automatycznie_szukaj
        '
        Me.CheckBox_Automatycznie_szukaj.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckBox_Automatycznie_szukaj.AutoSize = True
        Me.CheckBox_Automatycznie_szukaj.BackColor = System.Drawing.Color.Transparent
        Me.CheckBox_Automatycznie_szukaj.Checked = True
        Me.CheckBox_Automatycznie_szukaj.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_Automatycznie_szukaj.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CheckBox_Automatycznie_szukaj.Location = New System.Drawing.Point(427, 89)
        Me.CheckBox_Automatycznie_szukaj.Name = "CheckBox_Automatycznie_szukaj"
        Me.CheckBox_Automatycznie_szukaj.Size = New System.Drawing.Size(169, 17)
        Me.CheckBox_Automatycznie_szukaj.TabIndex = 129
        Me.CheckBox_Automatycznie_szukaj.Text = "Automatycznie szukaj rozliczeń"
        Me.CheckBox_Automatycznie_szukaj.UseVisualStyleBackColor = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1142, 472)
        Me.Controls.Add(Me.CheckBox_Automatycznie_szukaj)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ComboBox_Rejestr)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1156, 486)
        Me.Name = "Form1"
        Me.Text = "Import Import wyciągów"
        Me.Controls.SetChildIndex(Me.Button_Zapisz, 0)
        Me.Controls.SetChildIndex(Me.Button_Wczytaj, 0)
        Me.Controls.SetChildIndex(Me.Label2, 0)
        Me.Controls.SetChildIndex(Me.ComboBox_Rejestr, 0)
        Me.Controls.SetChildIndex(Me.SplitContainer1, 0)
        Me.Controls.SetChildIndex(Me.CheckBox1, 0)
        Me.Controls.SetChildIndex(Me.GroupBox4, 0)
        Me.Controls.SetChildIndex(Me.CheckBox_Automatycznie_szukaj, 0)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.DGV_Lista_Wyciagow, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.DGV_Pozycje, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.NumericUpDown_IleCofnacMiesiecy, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DGV_Dokumenty, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
