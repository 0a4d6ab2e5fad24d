Partial Class Form1
    Inherits System.Windows.Forms.Form

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.NeuToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.FolderExportToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.HilfeToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NeuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.BeendenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EinstellungenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBoxFinanzbuchhaltung = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAusgezifferteOp = New System.Windows.Forms.CheckBox()
        Me.ChkBoxUnterkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKontenblaetterKreditoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKontenblaetterDebitoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSaldenlistenKred = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSaldenlistenDeb = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKontenblaetterSach = New System.Windows.Forms.CheckBox()
        Me.ChkBoxOP = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSaldenlistenSach = New System.Windows.Forms.CheckBox()
        Me.LblUePeriode = New System.Windows.Forms.Label()
        Me.LblUeWj = New System.Windows.Forms.Label()
        Me.LblPeriode = New System.Windows.Forms.Label()
        Me.ChkBoxSachkonten = New System.Windows.Forms.CheckBox()
        Me.LblWj = New System.Windows.Forms.Label()
        Me.ChkBoxKreditoren = New System.Windows.Forms.CheckBox()
        Me.CbxPeriode = New System.Windows.Forms.ComboBox()
        Me.ChkBoxDebitoren = New System.Windows.Forms.CheckBox()
        Me.CmbWj = New System.Windows.Forms.ComboBox()
        Me.ChkBoxBuchungen = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAnlag = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAnlSpiegel = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAnlWg = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKost2Bewegungen = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKost1Bewegungen = New System.Windows.Forms.CheckBox()
        Me.OptVerdJa = New System.Windows.Forms.RadioButton()
        Me.OptVerdNein = New System.Windows.Forms.RadioButton()
        Me.LblMandatAuswahl = New System.Windows.Forms.Label()
        Me.CbxMandantNr = New System.Windows.Forms.ComboBox()
        Me.ChkBoxFibu = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageMain = New System.Windows.Forms.TabPage()
        Me.grpKostAufteilung = New System.Windows.Forms.GroupBox()
        Me.optKostAuftKost2 = New System.Windows.Forms.RadioButton()
        Me.optKostAuftKost1 = New System.Windows.Forms.RadioButton()
        Me.GrpAusgeziffertDatum = New System.Windows.Forms.GroupBox()
        Me.TxtAusgeziffertDatumBis = New System.Windows.Forms.TextBox()
        Me.TxtAusgeziffertDatumVon = New System.Windows.Forms.TextBox()
        Me.GrpAusgeziffertKontoVonBis = New System.Windows.Forms.GroupBox()
        Me.TxtAusgeziffertKontoBis = New System.Windows.Forms.TextBox()
        Me.TxtAusgeziffertKontoVon = New System.Windows.Forms.TextBox()
        Me.GroupBoxIndividual = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CbxIndPeriodeBis = New System.Windows.Forms.ComboBox()
        Me.CbxIndPeriodeVon = New System.Windows.Forms.ComboBox()
        Me.CbxIndWj = New System.Windows.Forms.ComboBox()
        Me.ChkBoxIndAusw8 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw7 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw6 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw5 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw4 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw3 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw2 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxIndAusw1 = New System.Windows.Forms.CheckBox()
        Me.GroupBoxSkipkonten = New System.Windows.Forms.GroupBox()
        Me.ChkBoxSkipOpListen = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSkipSaldenlisten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSkipKblatt = New System.Windows.Forms.CheckBox()
        Me.LblIndPeriodeBis = New System.Windows.Forms.Label()
        Me.ChkBoxSkipStammdaten = New System.Windows.Forms.CheckBox()
        Me.LblIndWj = New System.Windows.Forms.Label()
        Me.LblIndPeriodeVon = New System.Windows.Forms.Label()
        Me.GroupBoxFormate = New System.Windows.Forms.GroupBox()
        Me.chkExportSQL = New System.Windows.Forms.CheckBox()
        Me.ChkExportTxt = New System.Windows.Forms.CheckBox()
        Me.ChkExportCsv = New System.Windows.Forms.CheckBox()
        Me.GroupBoxSemikolon = New System.Windows.Forms.GroupBox()
        Me.ChkBoxSemikolonKurzBez = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSemikolonBuchungstext = New System.Windows.Forms.CheckBox()
        Me.GroupBoxVerdichtungExpand = New System.Windows.Forms.GroupBox()
        Me.GroupBoxStatistiken = New System.Windows.Forms.GroupBox()
        Me.ChkBoxLohnKonten = New System.Windows.Forms.CheckBox()
        Me.LblCountPersonalstamm = New System.Windows.Forms.Label()
        Me.LblCountKontenblattKreditoren = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.LblCountKontenblattDebitoren = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.LblCountKostentraeger = New System.Windows.Forms.Label()
        Me.LblCountSusaKreditoren = New System.Windows.Forms.Label()
        Me.LblCountSusaDebitoren = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.LblUeUnterkonten = New System.Windows.Forms.Label()
        Me.LblCountUnterkontenStamm = New System.Windows.Forms.Label()
        Me.LblCountSusaSachkonten = New System.Windows.Forms.Label()
        Me.LblCountOpKreditoren = New System.Windows.Forms.Label()
        Me.LblCountKostenstellen = New System.Windows.Forms.Label()
        Me.LblCountOpDebitoren = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.LblCountKontenblattSachkonten = New System.Windows.Forms.Label()
        Me.LblCountSachkontenStamm = New System.Windows.Forms.Label()
        Me.LblCountkreditorenStamm = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LblCountDebitorenStamm = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBoxLohn = New System.Windows.Forms.GroupBox()
        Me.ChkBoxPersStamm = New System.Windows.Forms.CheckBox()
        Me.GroupBoxKost = New System.Windows.Forms.GroupBox()
        Me.ChkBelegeSBA = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKost2Stamm = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKost1Stamm = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAktionen = New System.Windows.Forms.GroupBox()
        Me.BtnAutomatik = New System.Windows.Forms.Button()
        Me.BtnAktionen = New System.Windows.Forms.Button()
        Me.GroupBoxProgramme = New System.Windows.Forms.GroupBox()
        Me.ChkBoxIndividual = New System.Windows.Forms.CheckBox()
        Me.ChkBoxMandantenStammDaten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxLohn = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAnl = New System.Windows.Forms.CheckBox()
        Me.ChkBoxKost = New System.Windows.Forms.CheckBox()
        Me.GroupBoxMandant = New System.Windows.Forms.GroupBox()
        Me.LblMandantName = New System.Windows.Forms.Label()
        Me.LblMandantNr = New System.Windows.Forms.Label()
        Me.TabPageMandantStamm = New System.Windows.Forms.TabPage()
        Me.DgvMandant = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv1 = New System.Windows.Forms.TabPage()
        Me.DgvInd1 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv2 = New System.Windows.Forms.TabPage()
        Me.DgvInd2 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv3 = New System.Windows.Forms.TabPage()
        Me.DgvInd3 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv4 = New System.Windows.Forms.TabPage()
        Me.DgvInd4 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv5 = New System.Windows.Forms.TabPage()
        Me.DgvInd5 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv6 = New System.Windows.Forms.TabPage()
        Me.DgvInd6 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv7 = New System.Windows.Forms.TabPage()
        Me.DgvInd7 = New System.Windows.Forms.DataGridView()
        Me.TabPageIndiv8 = New System.Windows.Forms.TabPage()
        Me.DgvInd8 = New System.Windows.Forms.DataGridView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TsLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.TsLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.GroupBoxFinanzbuchhaltung.SuspendLayout()
        Me.GroupBoxAnlag.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPageMain.SuspendLayout()
        Me.grpKostAufteilung.SuspendLayout()
        Me.GrpAusgeziffertDatum.SuspendLayout()
        Me.GrpAusgeziffertKontoVonBis.SuspendLayout()
        Me.GroupBoxIndividual.SuspendLayout()
        Me.GroupBoxSkipkonten.SuspendLayout()
        Me.GroupBoxFormate.SuspendLayout()
        Me.GroupBoxSemikolon.SuspendLayout()
        Me.GroupBoxVerdichtungExpand.SuspendLayout()
        Me.GroupBoxStatistiken.SuspendLayout()
        Me.GroupBoxLohn.SuspendLayout()
        Me.GroupBoxKost.SuspendLayout()
        Me.GroupBoxAktionen.SuspendLayout()
        Me.GroupBoxProgramme.SuspendLayout()
        Me.GroupBoxMandant.SuspendLayout()
        Me.TabPageMandantStamm.SuspendLayout()
        CType(Me.DgvMandant, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv1.SuspendLayout()
        CType(Me.DgvInd1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv2.SuspendLayout()
        CType(Me.DgvInd2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv3.SuspendLayout()
        CType(Me.DgvInd3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv4.SuspendLayout()
        CType(Me.DgvInd4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv5.SuspendLayout()
        CType(Me.DgvInd5, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv6.SuspendLayout()
        CType(Me.DgvInd6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv7.SuspendLayout()
        CType(Me.DgvInd7, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageIndiv8.SuspendLayout()
        CType(Me.DgvInd8, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripButton, Me.FolderExportToolStripButton, Me.toolStripSeparator, Me.HilfeToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(809, 25)
        Me.ToolStrip1.TabIndex = 21
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'NeuToolStripButton
        '
        Me.NeuToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NeuToolStripButton.Image = CType(resources.GetObject("NeuToolStripButton.Image"), System.Drawing.Image)
        Me.NeuToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NeuToolStripButton.Name = "NeuToolStripButton"
        Me.NeuToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.NeuToolStripButton.Text = "&Neu"
        '
        'FolderExportToolStripButton
        '
        Me.FolderExportToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FolderExportToolStripButton.Image = CType(resources.GetObject("FolderExportToolStripButton.Image"), System.Drawing.Image)
        Me.FolderExportToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FolderExportToolStripButton.Name = "FolderExportToolStripButton"
        Me.FolderExportToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.FolderExportToolStripButton.Text = "Export-Ordner Standard"
        '
        'toolStripSeparator
        '
        Me.toolStripSeparator.Name = "toolStripSeparator"
        Me.toolStripSeparator.Size = New System.Drawing.Size(6, 25)
        '
        'HilfeToolStripButton
        '
        Me.HilfeToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.HilfeToolStripButton.Image = CType(resources.GetObject("HilfeToolStripButton.Image"), System.Drawing.Image)
        Me.HilfeToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HilfeToolStripButton.Name = "HilfeToolStripButton"
        Me.HilfeToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.HilfeToolStripButton.Text = "Hi&lfe"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DateiToolStripMenuItem, Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(809, 24)
        Me.MenuStrip1.TabIndex = 22
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'DateiToolStripMenuItem
        '
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripMenuItem, Me.ToolStripSeparator2, Me.BeendenToolStripMenuItem})
        Me.DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        Me.DateiToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.DateiToolStripMenuItem.Text = "&Datei"
        '
        'NeuToolStripMenuItem
        '
        Me.NeuToolStripMenuItem.Name = "NeuToolStripMenuItem"
        Me.NeuToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.NeuToolStripMenuItem.Text = "Neu"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(117, 6)
        '
        'BeendenToolStripMenuItem
        '
        Me.BeendenToolStripMenuItem.Name = "BeendenToolStripMenuItem"
        Me.BeendenToolStripMenuItem.Size = New System.Drawing.Size(120, 22)
        Me.BeendenToolStripMenuItem.Text = "&Beenden"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EinstellungenToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(50, 20)
        Me.ToolStripMenuItem1.Text = "Extras"
        '
        'EinstellungenToolStripMenuItem
        '
        Me.EinstellungenToolStripMenuItem.Name = "EinstellungenToolStripMenuItem"
        Me.EinstellungenToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.EinstellungenToolStripMenuItem.Text = "Einstellungen"
        '
        'GroupBoxFinanzbuchhaltung
        '
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxAusgezifferteOp)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxUnterkonten)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxKontenblaetterKreditoren)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxKontenblaetterDebitoren)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxSaldenlistenKred)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxSaldenlistenDeb)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxKontenblaetterSach)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxOP)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxSaldenlistenSach)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.LblUePeriode)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.LblUeWj)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.LblPeriode)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxSachkonten)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.LblWj)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxKreditoren)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.CbxPeriode)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.ChkBoxDebitoren)
        Me.GroupBoxFinanzbuchhaltung.Controls.Add(Me.CmbWj)
        Me.GroupBoxFinanzbuchhaltung.Location = New System.Drawing.Point(15, 101)
        Me.GroupBoxFinanzbuchhaltung.Name = "GroupBoxFinanzbuchhaltung"
        Me.GroupBoxFinanzbuchhaltung.Size = New System.Drawing.Size(375, 168)
        Me.GroupBoxFinanzbuchhaltung.TabIndex = 3
        Me.GroupBoxFinanzbuchhaltung.TabStop = False
        Me.GroupBoxFinanzbuchhaltung.Text = "Finanzbuchhaltung"
        '
        'ChkBoxAusgezifferteOp
        '
        Me.ChkBoxAusgezifferteOp.AutoSize = True
        Me.ChkBoxAusgezifferteOp.Location = New System.Drawing.Point(224, 142)
        Me.ChkBoxAusgezifferteOp.Name = "ChkBoxAusgezifferteOp"
        Me.ChkBoxAusgezifferteOp.Size = New System.Drawing.Size(112, 17)
        Me.ChkBoxAusgezifferteOp.TabIndex = 14
        Me.ChkBoxAusgezifferteOp.Text = "Ausgezifferte OP's"
        Me.ChkBoxAusgezifferteOp.UseVisualStyleBackColor = True
        '
        'ChkBoxUnterkonten
        '
        Me.ChkBoxUnterkonten.AutoSize = True
        Me.ChkBoxUnterkonten.Location = New System.Drawing.Point(9, 96)
        Me.ChkBoxUnterkonten.Name = "ChkBoxUnterkonten"
        Me.ChkBoxUnterkonten.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxUnterkonten.TabIndex = 4
        Me.ChkBoxUnterkonten.Text = "Unterkonten"
        Me.ChkBoxUnterkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxKontenblaetterKreditoren
        '
        Me.ChkBoxKontenblaetterKreditoren.AutoSize = True
        Me.ChkBoxKontenblaetterKreditoren.Location = New System.Drawing.Point(97, 119)
        Me.ChkBoxKontenblaetterKreditoren.Name = "ChkBoxKontenblaetterKreditoren"
        Me.ChkBoxKontenblaetterKreditoren.Size = New System.Drawing.Size(111, 17)
        Me.ChkBoxKontenblaetterKreditoren.TabIndex = 9
        Me.ChkBoxKontenblaetterKreditoren.Text = "Konten Kreditoren"
        Me.ChkBoxKontenblaetterKreditoren.UseVisualStyleBackColor = True
        '
        'ChkBoxKontenblaetterDebitoren
        '
        Me.ChkBoxKontenblaetterDebitoren.AutoSize = True
        Me.ChkBoxKontenblaetterDebitoren.Location = New System.Drawing.Point(97, 96)
        Me.ChkBoxKontenblaetterDebitoren.Name = "ChkBoxKontenblaetterDebitoren"
        Me.ChkBoxKontenblaetterDebitoren.Size = New System.Drawing.Size(109, 17)
        Me.ChkBoxKontenblaetterDebitoren.TabIndex = 8
        Me.ChkBoxKontenblaetterDebitoren.Text = "Konten Debitoren"
        Me.ChkBoxKontenblaetterDebitoren.UseVisualStyleBackColor = True
        '
        'ChkBoxSaldenlistenKred
        '
        Me.ChkBoxSaldenlistenKred.AutoSize = True
        Me.ChkBoxSaldenlistenKred.Location = New System.Drawing.Point(224, 119)
        Me.ChkBoxSaldenlistenKred.Name = "ChkBoxSaldenlistenKred"
        Me.ChkBoxSaldenlistenKred.Size = New System.Drawing.Size(134, 17)
        Me.ChkBoxSaldenlistenKred.TabIndex = 13
        Me.ChkBoxSaldenlistenKred.Text = "Saldenlisten Kreditoren"
        Me.ChkBoxSaldenlistenKred.UseVisualStyleBackColor = True
        '
        'ChkBoxSaldenlistenDeb
        '
        Me.ChkBoxSaldenlistenDeb.AutoSize = True
        Me.ChkBoxSaldenlistenDeb.Location = New System.Drawing.Point(224, 96)
        Me.ChkBoxSaldenlistenDeb.Name = "ChkBoxSaldenlistenDeb"
        Me.ChkBoxSaldenlistenDeb.Size = New System.Drawing.Size(132, 17)
        Me.ChkBoxSaldenlistenDeb.TabIndex = 12
        Me.ChkBoxSaldenlistenDeb.Text = "Saldenlisten Debitoren"
        Me.ChkBoxSaldenlistenDeb.UseVisualStyleBackColor = True
        '
        'ChkBoxKontenblaetterSach
        '
        Me.ChkBoxKontenblaetterSach.AutoSize = True
        Me.ChkBoxKontenblaetterSach.Location = New System.Drawing.Point(97, 73)
        Me.ChkBoxKontenblaetterSach.Name = "ChkBoxKontenblaetterSach"
        Me.ChkBoxKontenblaetterSach.Size = New System.Drawing.Size(121, 17)
        Me.ChkBoxKontenblaetterSach.TabIndex = 7
        Me.ChkBoxKontenblaetterSach.Text = "Konten Sachkonten"
        Me.ChkBoxKontenblaetterSach.UseVisualStyleBackColor = True
        '
        'ChkBoxOP
        '
        Me.ChkBoxOP.AutoSize = True
        Me.ChkBoxOP.Location = New System.Drawing.Point(97, 142)
        Me.ChkBoxOP.Name = "ChkBoxOP"
        Me.ChkBoxOP.Size = New System.Drawing.Size(94, 17)
        Me.ChkBoxOP.TabIndex = 10
        Me.ChkBoxOP.Text = "Offene Posten"
        Me.ChkBoxOP.UseVisualStyleBackColor = True
        '
        'ChkBoxSaldenlistenSach
        '
        Me.ChkBoxSaldenlistenSach.AutoSize = True
        Me.ChkBoxSaldenlistenSach.Location = New System.Drawing.Point(224, 73)
        Me.ChkBoxSaldenlistenSach.Name = "ChkBoxSaldenlistenSach"
        Me.ChkBoxSaldenlistenSach.Size = New System.Drawing.Size(144, 17)
        Me.ChkBoxSaldenlistenSach.TabIndex = 11
        Me.ChkBoxSaldenlistenSach.Text = "Saldenlisten Sachkonten"
        Me.ChkBoxSaldenlistenSach.UseVisualStyleBackColor = True
        '
        'LblUePeriode
        '
        Me.LblUePeriode.AutoSize = True
        Me.LblUePeriode.Location = New System.Drawing.Point(221, 20)
        Me.LblUePeriode.Name = "LblUePeriode"
        Me.LblUePeriode.Size = New System.Drawing.Size(120, 13)
        Me.LblUePeriode.TabIndex = 33
        Me.LblUePeriode.Text = "Periode Saldenlisten Bis"
        '
        'LblUeWj
        '
        Me.LblUeWj.AutoSize = True
        Me.LblUeWj.Location = New System.Drawing.Point(6, 20)
        Me.LblUeWj.Name = "LblUeWj"
        Me.LblUeWj.Size = New System.Drawing.Size(77, 13)
        Me.LblUeWj.TabIndex = 32
        Me.LblUeWj.Text = "Wirtschaftsjahr"
        '
        'LblPeriode
        '
        Me.LblPeriode.AutoSize = True
        Me.LblPeriode.Location = New System.Drawing.Point(155, 20)
        Me.LblPeriode.Name = "LblPeriode"
        Me.LblPeriode.Size = New System.Drawing.Size(57, 13)
        Me.LblPeriode.TabIndex = 31
        Me.LblPeriode.Text = "LblPeriode"
        '
        'ChkBoxSachkonten
        '
        Me.ChkBoxSachkonten.AutoSize = True
        Me.ChkBoxSachkonten.Location = New System.Drawing.Point(9, 73)
        Me.ChkBoxSachkonten.Name = "ChkBoxSachkonten"
        Me.ChkBoxSachkonten.Size = New System.Drawing.Size(84, 17)
        Me.ChkBoxSachkonten.TabIndex = 3
        Me.ChkBoxSachkonten.Text = "Sachkonten"
        Me.ChkBoxSachkonten.UseVisualStyleBackColor = True
        '
        'LblWj
        '
        Me.LblWj.AutoSize = True
        Me.LblWj.Location = New System.Drawing.Point(96, 20)
        Me.LblWj.Name = "LblWj"
        Me.LblWj.Size = New System.Drawing.Size(34, 13)
        Me.LblWj.TabIndex = 30
        Me.LblWj.Text = "LblWj"
        '
        'ChkBoxKreditoren
        '
        Me.ChkBoxKreditoren.AutoSize = True
        Me.ChkBoxKreditoren.Location = New System.Drawing.Point(9, 142)
        Me.ChkBoxKreditoren.Name = "ChkBoxKreditoren"
        Me.ChkBoxKreditoren.Size = New System.Drawing.Size(74, 17)
        Me.ChkBoxKreditoren.TabIndex = 6
        Me.ChkBoxKreditoren.Text = "Kreditoren"
        Me.ChkBoxKreditoren.UseVisualStyleBackColor = True
        '
        'CbxPeriode
        '
        Me.CbxPeriode.FormattingEnabled = True
        Me.CbxPeriode.Location = New System.Drawing.Point(224, 40)
        Me.CbxPeriode.Name = "CbxPeriode"
        Me.CbxPeriode.Size = New System.Drawing.Size(134, 21)
        Me.CbxPeriode.TabIndex = 2
        '
        'ChkBoxDebitoren
        '
        Me.ChkBoxDebitoren.AutoSize = True
        Me.ChkBoxDebitoren.Location = New System.Drawing.Point(9, 119)
        Me.ChkBoxDebitoren.Name = "ChkBoxDebitoren"
        Me.ChkBoxDebitoren.Size = New System.Drawing.Size(72, 17)
        Me.ChkBoxDebitoren.TabIndex = 5
        Me.ChkBoxDebitoren.Text = "Debitoren"
        Me.ChkBoxDebitoren.UseVisualStyleBackColor = True
        '
        'CmbWj
        '
        Me.CmbWj.FormattingEnabled = True
        Me.CmbWj.Location = New System.Drawing.Point(9, 40)
        Me.CmbWj.Name = "CmbWj"
        Me.CmbWj.Size = New System.Drawing.Size(199, 21)
        Me.CmbWj.TabIndex = 1
        '
        'ChkBoxBuchungen
        '
        Me.ChkBoxBuchungen.AutoSize = True
        Me.ChkBoxBuchungen.Location = New System.Drawing.Point(15, 368)
        Me.ChkBoxBuchungen.Name = "ChkBoxBuchungen"
        Me.ChkBoxBuchungen.Size = New System.Drawing.Size(81, 17)
        Me.ChkBoxBuchungen.TabIndex = 19
        Me.ChkBoxBuchungen.Text = "Buchungen"
        Me.ChkBoxBuchungen.UseVisualStyleBackColor = True
        '
        'GroupBoxAnlag
        '
        Me.GroupBoxAnlag.Controls.Add(Me.ChkBoxAnlSpiegel)
        Me.GroupBoxAnlag.Controls.Add(Me.ChkBoxAnlWg)
        Me.GroupBoxAnlag.Location = New System.Drawing.Point(404, 401)
        Me.GroupBoxAnlag.Name = "GroupBoxAnlag"
        Me.GroupBoxAnlag.Size = New System.Drawing.Size(151, 50)
        Me.GroupBoxAnlag.TabIndex = 11
        Me.GroupBoxAnlag.TabStop = False
        Me.GroupBoxAnlag.Text = "Anlag"
        '
        'ChkBoxAnlSpiegel
        '
        Me.ChkBoxAnlSpiegel.AutoSize = True
        Me.ChkBoxAnlSpiegel.Location = New System.Drawing.Point(59, 19)
        Me.ChkBoxAnlSpiegel.Name = "ChkBoxAnlSpiegel"
        Me.ChkBoxAnlSpiegel.Size = New System.Drawing.Size(61, 17)
        Me.ChkBoxAnlSpiegel.TabIndex = 25
        Me.ChkBoxAnlSpiegel.Text = "Spiegel"
        Me.ChkBoxAnlSpiegel.UseVisualStyleBackColor = True
        '
        'ChkBoxAnlWg
        '
        Me.ChkBoxAnlWg.AutoSize = True
        Me.ChkBoxAnlWg.Location = New System.Drawing.Point(10, 19)
        Me.ChkBoxAnlWg.Name = "ChkBoxAnlWg"
        Me.ChkBoxAnlWg.Size = New System.Drawing.Size(45, 17)
        Me.ChkBoxAnlWg.TabIndex = 24
        Me.ChkBoxAnlWg.Text = "WG"
        Me.ChkBoxAnlWg.UseVisualStyleBackColor = True
        '
        'ChkBoxKost2Bewegungen
        '
        Me.ChkBoxKost2Bewegungen.AutoSize = True
        Me.ChkBoxKost2Bewegungen.Location = New System.Drawing.Point(15, 387)
        Me.ChkBoxKost2Bewegungen.Name = "ChkBoxKost2Bewegungen"
        Me.ChkBoxKost2Bewegungen.Size = New System.Drawing.Size(122, 17)
        Me.ChkBoxKost2Bewegungen.TabIndex = 23
        Me.ChkBoxKost2Bewegungen.Text = "Kost 2 Bewegungen"
        Me.ChkBoxKost2Bewegungen.UseVisualStyleBackColor = True
        '
        'ChkBoxKost1Bewegungen
        '
        Me.ChkBoxKost1Bewegungen.AutoSize = True
        Me.ChkBoxKost1Bewegungen.Location = New System.Drawing.Point(15, 404)
        Me.ChkBoxKost1Bewegungen.Name = "ChkBoxKost1Bewegungen"
        Me.ChkBoxKost1Bewegungen.Size = New System.Drawing.Size(122, 17)
        Me.ChkBoxKost1Bewegungen.TabIndex = 22
        Me.ChkBoxKost1Bewegungen.Text = "Kost 1 Bewegungen"
        Me.ChkBoxKost1Bewegungen.UseVisualStyleBackColor = True
        '
        'OptVerdJa
        '
        Me.OptVerdJa.AutoSize = True
        Me.OptVerdJa.Location = New System.Drawing.Point(97, 16)
        Me.OptVerdJa.Name = "OptVerdJa"
        Me.OptVerdJa.Size = New System.Drawing.Size(36, 17)
        Me.OptVerdJa.TabIndex = 8
        Me.OptVerdJa.TabStop = True
        Me.OptVerdJa.Text = "Ja"
        Me.OptVerdJa.UseVisualStyleBackColor = True
        '
        'OptVerdNein
        '
        Me.OptVerdNein.AutoSize = True
        Me.OptVerdNein.Location = New System.Drawing.Point(9, 16)
        Me.OptVerdNein.Name = "OptVerdNein"
        Me.OptVerdNein.Size = New System.Drawing.Size(47, 17)
        Me.OptVerdNein.TabIndex = 7
        Me.OptVerdNein.TabStop = True
        Me.OptVerdNein.Text = "Nein"
        Me.OptVerdNein.UseVisualStyleBackColor = True
        '
        'LblMandatAuswahl
        '
        Me.LblMandatAuswahl.AutoSize = True
        Me.LblMandatAuswahl.Location = New System.Drawing.Point(6, 25)
        Me.LblMandatAuswahl.Name = "LblMandatAuswahl"
        Me.LblMandatAuswahl.Size = New System.Drawing.Size(95, 13)
        Me.LblMandatAuswahl.TabIndex = 27
        Me.LblMandatAuswahl.Text = "Auswahl Mandant:"
        '
        'CbxMandantNr
        '
        Me.CbxMandantNr.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CbxMandantNr.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CbxMandantNr.FormattingEnabled = True
        Me.CbxMandantNr.Location = New System.Drawing.Point(119, 21)
        Me.CbxMandantNr.Name = "CbxMandantNr"
        Me.CbxMandantNr.Size = New System.Drawing.Size(239, 21)
        Me.CbxMandantNr.TabIndex = 1
        '
        'ChkBoxFibu
        '
        Me.ChkBoxFibu.AutoSize = True
        Me.ChkBoxFibu.Location = New System.Drawing.Point(6, 43)
        Me.ChkBoxFibu.Name = "ChkBoxFibu"
        Me.ChkBoxFibu.Size = New System.Drawing.Size(116, 17)
        Me.ChkBoxFibu.TabIndex = 2
        Me.ChkBoxFibu.Text = "Finanzbuchhaltung"
        Me.ChkBoxFibu.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageMain)
        Me.TabControl1.Controls.Add(Me.TabPageMandantStamm)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv1)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv2)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv3)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv4)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv5)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv6)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv7)
        Me.TabControl1.Controls.Add(Me.TabPageIndiv8)
        Me.TabControl1.Location = New System.Drawing.Point(0, 52)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(805, 543)
        Me.TabControl1.TabIndex = 28
        '
        'TabPageMain
        '
        Me.TabPageMain.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageMain.Controls.Add(Me.grpKostAufteilung)
        Me.TabPageMain.Controls.Add(Me.GrpAusgeziffertDatum)
        Me.TabPageMain.Controls.Add(Me.GrpAusgeziffertKontoVonBis)
        Me.TabPageMain.Controls.Add(Me.GroupBoxAnlag)
        Me.TabPageMain.Controls.Add(Me.GroupBoxIndividual)
        Me.TabPageMain.Controls.Add(Me.GroupBoxSkipkonten)
        Me.TabPageMain.Controls.Add(Me.GroupBoxFormate)
        Me.TabPageMain.Controls.Add(Me.GroupBoxSemikolon)
        Me.TabPageMain.Controls.Add(Me.GroupBoxVerdichtungExpand)
        Me.TabPageMain.Controls.Add(Me.GroupBoxStatistiken)
        Me.TabPageMain.Controls.Add(Me.GroupBoxLohn)
        Me.TabPageMain.Controls.Add(Me.GroupBoxKost)
        Me.TabPageMain.Controls.Add(Me.GroupBoxAktionen)
        Me.TabPageMain.Controls.Add(Me.GroupBoxProgramme)
        Me.TabPageMain.Controls.Add(Me.GroupBoxMandant)
        Me.TabPageMain.Controls.Add(Me.GroupBoxFinanzbuchhaltung)
        Me.TabPageMain.Location = New System.Drawing.Point(4, 22)
        Me.TabPageMain.Name = "TabPageMain"
        Me.TabPageMain.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageMain.Size = New System.Drawing.Size(797, 517)
        Me.TabPageMain.TabIndex = 0
        Me.TabPageMain.Text = "Auswahl"
        '
        'grpKostAufteilung
        '
        Me.grpKostAufteilung.Controls.Add(Me.optKostAuftKost2)
        Me.grpKostAufteilung.Controls.Add(Me.optKostAuftKost1)
        Me.grpKostAufteilung.Location = New System.Drawing.Point(404, 318)
        Me.grpKostAufteilung.Name = "grpKostAufteilung"
        Me.grpKostAufteilung.Size = New System.Drawing.Size(153, 37)
        Me.grpKostAufteilung.TabIndex = 9
        Me.grpKostAufteilung.TabStop = False
        Me.grpKostAufteilung.Text = "Kostaufteilung"
        '
        'optKostAuftKost2
        '
        Me.optKostAuftKost2.AutoSize = True
        Me.optKostAuftKost2.Location = New System.Drawing.Point(84, 17)
        Me.optKostAuftKost2.Name = "optKostAuftKost2"
        Me.optKostAuftKost2.Size = New System.Drawing.Size(52, 17)
        Me.optKostAuftKost2.TabIndex = 8
        Me.optKostAuftKost2.TabStop = True
        Me.optKostAuftKost2.Text = "Kost2"
        Me.optKostAuftKost2.UseVisualStyleBackColor = True
        '
        'optKostAuftKost1
        '
        Me.optKostAuftKost1.AutoSize = True
        Me.optKostAuftKost1.Location = New System.Drawing.Point(9, 16)
        Me.optKostAuftKost1.Name = "optKostAuftKost1"
        Me.optKostAuftKost1.Size = New System.Drawing.Size(52, 17)
        Me.optKostAuftKost1.TabIndex = 7
        Me.optKostAuftKost1.TabStop = True
        Me.optKostAuftKost1.Text = "Kost1"
        Me.optKostAuftKost1.UseVisualStyleBackColor = True
        '
        'GrpAusgeziffertDatum
        '
        Me.GrpAusgeziffertDatum.Controls.Add(Me.TxtAusgeziffertDatumBis)
        Me.GrpAusgeziffertDatum.Controls.Add(Me.TxtAusgeziffertDatumVon)
        Me.GrpAusgeziffertDatum.Location = New System.Drawing.Point(404, 275)
        Me.GrpAusgeziffertDatum.Name = "GrpAusgeziffertDatum"
        Me.GrpAusgeziffertDatum.Size = New System.Drawing.Size(151, 41)
        Me.GrpAusgeziffertDatum.TabIndex = 8
        Me.GrpAusgeziffertDatum.TabStop = False
        Me.GrpAusgeziffertDatum.Text = "Auszifferungsdatum"
        '
        'TxtAusgeziffertDatumBis
        '
        Me.TxtAusgeziffertDatumBis.Location = New System.Drawing.Point(84, 15)
        Me.TxtAusgeziffertDatumBis.Name = "TxtAusgeziffertDatumBis"
        Me.TxtAusgeziffertDatumBis.Size = New System.Drawing.Size(63, 20)
        Me.TxtAusgeziffertDatumBis.TabIndex = 31
        '
        'TxtAusgeziffertDatumVon
        '
        Me.TxtAusgeziffertDatumVon.Location = New System.Drawing.Point(10, 15)
        Me.TxtAusgeziffertDatumVon.Name = "TxtAusgeziffertDatumVon"
        Me.TxtAusgeziffertDatumVon.Size = New System.Drawing.Size(63, 20)
        Me.TxtAusgeziffertDatumVon.TabIndex = 30
        '
        'GrpAusgeziffertKontoVonBis
        '
        Me.GrpAusgeziffertKontoVonBis.Controls.Add(Me.TxtAusgeziffertKontoBis)
        Me.GrpAusgeziffertKontoVonBis.Controls.Add(Me.TxtAusgeziffertKontoVon)
        Me.GrpAusgeziffertKontoVonBis.Location = New System.Drawing.Point(173, 275)
        Me.GrpAusgeziffertKontoVonBis.Name = "GrpAusgeziffertKontoVonBis"
        Me.GrpAusgeziffertKontoVonBis.Size = New System.Drawing.Size(217, 41)
        Me.GrpAusgeziffertKontoVonBis.TabIndex = 7
        Me.GrpAusgeziffertKontoVonBis.TabStop = False
        Me.GrpAusgeziffertKontoVonBis.Text = "Ausgezifferte OP's: Konten von - bis"
        '
        'TxtAusgeziffertKontoBis
        '
        Me.TxtAusgeziffertKontoBis.Location = New System.Drawing.Point(108, 15)
        Me.TxtAusgeziffertKontoBis.Name = "TxtAusgeziffertKontoBis"
        Me.TxtAusgeziffertKontoBis.Size = New System.Drawing.Size(92, 20)
        Me.TxtAusgeziffertKontoBis.TabIndex = 31
        '
        'TxtAusgeziffertKontoVon
        '
        Me.TxtAusgeziffertKontoVon.Location = New System.Drawing.Point(10, 15)
        Me.TxtAusgeziffertKontoVon.Name = "TxtAusgeziffertKontoVon"
        Me.TxtAusgeziffertKontoVon.Size = New System.Drawing.Size(92, 20)
        Me.TxtAusgeziffertKontoVon.TabIndex = 30
        '
        'GroupBoxIndividual
        '
        Me.GroupBoxIndividual.Controls.Add(Me.Label16)
        Me.GroupBoxIndividual.Controls.Add(Me.Label12)
        Me.GroupBoxIndividual.Controls.Add(Me.Label4)
        Me.GroupBoxIndividual.Controls.Add(Me.CbxIndPeriodeBis)
        Me.GroupBoxIndividual.Controls.Add(Me.CbxIndPeriodeVon)
        Me.GroupBoxIndividual.Controls.Add(Me.CbxIndWj)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw8)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw7)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw6)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw5)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw4)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw3)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw2)
        Me.GroupBoxIndividual.Controls.Add(Me.ChkBoxIndAusw1)
        Me.GroupBoxIndividual.Location = New System.Drawing.Point(174, 318)
        Me.GroupBoxIndividual.Name = "GroupBoxIndividual"
        Me.GroupBoxIndividual.Size = New System.Drawing.Size(216, 192)
        Me.GroupBoxIndividual.TabIndex = 9
        Me.GroupBoxIndividual.TabStop = False
        Me.GroupBoxIndividual.Text = "Fibu-Individual-Auswertungen"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(111, 43)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(24, 13)
        Me.Label16.TabIndex = 35
        Me.Label16.Text = "Bis:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(6, 43)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(29, 13)
        Me.Label12.TabIndex = 48
        Me.Label12.Text = "Von:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(30, 13)
        Me.Label4.TabIndex = 47
        Me.Label4.Text = "Jahr:"
        '
        'CbxIndPeriodeBis
        '
        Me.CbxIndPeriodeBis.FormattingEnabled = True
        Me.CbxIndPeriodeBis.Location = New System.Drawing.Point(152, 40)
        Me.CbxIndPeriodeBis.Name = "CbxIndPeriodeBis"
        Me.CbxIndPeriodeBis.Size = New System.Drawing.Size(45, 21)
        Me.CbxIndPeriodeBis.TabIndex = 43
        '
        'CbxIndPeriodeVon
        '
        Me.CbxIndPeriodeVon.FormattingEnabled = True
        Me.CbxIndPeriodeVon.Location = New System.Drawing.Point(56, 40)
        Me.CbxIndPeriodeVon.Name = "CbxIndPeriodeVon"
        Me.CbxIndPeriodeVon.Size = New System.Drawing.Size(45, 21)
        Me.CbxIndPeriodeVon.TabIndex = 35
        '
        'CbxIndWj
        '
        Me.CbxIndWj.FormattingEnabled = True
        Me.CbxIndWj.Location = New System.Drawing.Point(56, 16)
        Me.CbxIndWj.Name = "CbxIndWj"
        Me.CbxIndWj.Size = New System.Drawing.Size(141, 21)
        Me.CbxIndWj.TabIndex = 35
        '
        'ChkBoxIndAusw8
        '
        Me.ChkBoxIndAusw8.AutoSize = True
        Me.ChkBoxIndAusw8.Location = New System.Drawing.Point(114, 136)
        Me.ChkBoxIndAusw8.Name = "ChkBoxIndAusw8"
        Me.ChkBoxIndAusw8.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw8.TabIndex = 42
        Me.ChkBoxIndAusw8.Text = "Ind. Ausw. 8"
        Me.ChkBoxIndAusw8.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw7
        '
        Me.ChkBoxIndAusw7.AutoSize = True
        Me.ChkBoxIndAusw7.Location = New System.Drawing.Point(114, 113)
        Me.ChkBoxIndAusw7.Name = "ChkBoxIndAusw7"
        Me.ChkBoxIndAusw7.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw7.TabIndex = 41
        Me.ChkBoxIndAusw7.Text = "Ind. Ausw. 7"
        Me.ChkBoxIndAusw7.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw6
        '
        Me.ChkBoxIndAusw6.AutoSize = True
        Me.ChkBoxIndAusw6.Location = New System.Drawing.Point(114, 90)
        Me.ChkBoxIndAusw6.Name = "ChkBoxIndAusw6"
        Me.ChkBoxIndAusw6.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw6.TabIndex = 40
        Me.ChkBoxIndAusw6.Text = "Ind. Ausw. 6"
        Me.ChkBoxIndAusw6.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw5
        '
        Me.ChkBoxIndAusw5.AutoSize = True
        Me.ChkBoxIndAusw5.Location = New System.Drawing.Point(114, 65)
        Me.ChkBoxIndAusw5.Name = "ChkBoxIndAusw5"
        Me.ChkBoxIndAusw5.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw5.TabIndex = 39
        Me.ChkBoxIndAusw5.Text = "Ind. Ausw. 5"
        Me.ChkBoxIndAusw5.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw4
        '
        Me.ChkBoxIndAusw4.AutoSize = True
        Me.ChkBoxIndAusw4.Location = New System.Drawing.Point(9, 136)
        Me.ChkBoxIndAusw4.Name = "ChkBoxIndAusw4"
        Me.ChkBoxIndAusw4.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw4.TabIndex = 38
        Me.ChkBoxIndAusw4.Text = "Ind. Ausw. 4"
        Me.ChkBoxIndAusw4.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw3
        '
        Me.ChkBoxIndAusw3.AutoSize = True
        Me.ChkBoxIndAusw3.Location = New System.Drawing.Point(9, 113)
        Me.ChkBoxIndAusw3.Name = "ChkBoxIndAusw3"
        Me.ChkBoxIndAusw3.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw3.TabIndex = 37
        Me.ChkBoxIndAusw3.Text = "Ind. Ausw. 3"
        Me.ChkBoxIndAusw3.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw2
        '
        Me.ChkBoxIndAusw2.AutoSize = True
        Me.ChkBoxIndAusw2.Location = New System.Drawing.Point(9, 90)
        Me.ChkBoxIndAusw2.Name = "ChkBoxIndAusw2"
        Me.ChkBoxIndAusw2.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw2.TabIndex = 36
        Me.ChkBoxIndAusw2.Text = "Ind. Ausw. 2"
        Me.ChkBoxIndAusw2.UseVisualStyleBackColor = True
        '
        'ChkBoxIndAusw1
        '
        Me.ChkBoxIndAusw1.AutoSize = True
        Me.ChkBoxIndAusw1.Location = New System.Drawing.Point(9, 65)
        Me.ChkBoxIndAusw1.Name = "ChkBoxIndAusw1"
        Me.ChkBoxIndAusw1.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxIndAusw1.TabIndex = 35
        Me.ChkBoxIndAusw1.Text = "Ind. Ausw. 1"
        Me.ChkBoxIndAusw1.UseVisualStyleBackColor = True
        '
        'GroupBoxSkipkonten
        '
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxSkipOpListen)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxSkipSaldenlisten)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxSkipKblatt)
        Me.GroupBoxSkipkonten.Controls.Add(Me.LblIndPeriodeBis)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxSkipStammdaten)
        Me.GroupBoxSkipkonten.Controls.Add(Me.LblIndWj)
        Me.GroupBoxSkipkonten.Controls.Add(Me.LblIndPeriodeVon)
        Me.GroupBoxSkipkonten.Location = New System.Drawing.Point(15, 398)
        Me.GroupBoxSkipkonten.Name = "GroupBoxSkipkonten"
        Me.GroupBoxSkipkonten.Size = New System.Drawing.Size(153, 111)
        Me.GroupBoxSkipkonten.TabIndex = 6
        Me.GroupBoxSkipkonten.TabStop = False
        Me.GroupBoxSkipkonten.Text = "Skipkonten"
        '
        'ChkBoxSkipOpListen
        '
        Me.ChkBoxSkipOpListen.AutoSize = True
        Me.ChkBoxSkipOpListen.Location = New System.Drawing.Point(9, 90)
        Me.ChkBoxSkipOpListen.Name = "ChkBoxSkipOpListen"
        Me.ChkBoxSkipOpListen.Size = New System.Drawing.Size(72, 17)
        Me.ChkBoxSkipOpListen.TabIndex = 38
        Me.ChkBoxSkipOpListen.Text = "OP-Listen"
        Me.ChkBoxSkipOpListen.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipSaldenlisten
        '
        Me.ChkBoxSkipSaldenlisten.AutoSize = True
        Me.ChkBoxSkipSaldenlisten.Location = New System.Drawing.Point(9, 67)
        Me.ChkBoxSkipSaldenlisten.Name = "ChkBoxSkipSaldenlisten"
        Me.ChkBoxSkipSaldenlisten.Size = New System.Drawing.Size(83, 17)
        Me.ChkBoxSkipSaldenlisten.TabIndex = 37
        Me.ChkBoxSkipSaldenlisten.Text = "Saldenlisten"
        Me.ChkBoxSkipSaldenlisten.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipKblatt
        '
        Me.ChkBoxSkipKblatt.AutoSize = True
        Me.ChkBoxSkipKblatt.Location = New System.Drawing.Point(9, 44)
        Me.ChkBoxSkipKblatt.Name = "ChkBoxSkipKblatt"
        Me.ChkBoxSkipKblatt.Size = New System.Drawing.Size(89, 17)
        Me.ChkBoxSkipKblatt.TabIndex = 36
        Me.ChkBoxSkipKblatt.Text = "Kontenblätter"
        Me.ChkBoxSkipKblatt.UseVisualStyleBackColor = True
        '
        'LblIndPeriodeBis
        '
        Me.LblIndPeriodeBis.AutoSize = True
        Me.LblIndPeriodeBis.Location = New System.Drawing.Point(104, 89)
        Me.LblIndPeriodeBis.Name = "LblIndPeriodeBis"
        Me.LblIndPeriodeBis.Size = New System.Drawing.Size(39, 13)
        Me.LblIndPeriodeBis.TabIndex = 46
        Me.LblIndPeriodeBis.Text = "Label4"
        '
        'ChkBoxSkipStammdaten
        '
        Me.ChkBoxSkipStammdaten.AutoSize = True
        Me.ChkBoxSkipStammdaten.Location = New System.Drawing.Point(9, 19)
        Me.ChkBoxSkipStammdaten.Name = "ChkBoxSkipStammdaten"
        Me.ChkBoxSkipStammdaten.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxSkipStammdaten.TabIndex = 35
        Me.ChkBoxSkipStammdaten.Text = "Stammdaten"
        Me.ChkBoxSkipStammdaten.UseVisualStyleBackColor = True
        '
        'LblIndWj
        '
        Me.LblIndWj.AutoSize = True
        Me.LblIndWj.Location = New System.Drawing.Point(104, 45)
        Me.LblIndWj.Name = "LblIndWj"
        Me.LblIndWj.Size = New System.Drawing.Size(39, 13)
        Me.LblIndWj.TabIndex = 44
        Me.LblIndWj.Text = "Label4"
        '
        'LblIndPeriodeVon
        '
        Me.LblIndPeriodeVon.AutoSize = True
        Me.LblIndPeriodeVon.Location = New System.Drawing.Point(104, 69)
        Me.LblIndPeriodeVon.Name = "LblIndPeriodeVon"
        Me.LblIndPeriodeVon.Size = New System.Drawing.Size(39, 13)
        Me.LblIndPeriodeVon.TabIndex = 45
        Me.LblIndPeriodeVon.Text = "Label4"
        '
        'GroupBoxFormate
        '
        Me.GroupBoxFormate.Controls.Add(Me.chkExportSQL)
        Me.GroupBoxFormate.Controls.Add(Me.ChkExportTxt)
        Me.GroupBoxFormate.Controls.Add(Me.ChkExportCsv)
        Me.GroupBoxFormate.Location = New System.Drawing.Point(404, 454)
        Me.GroupBoxFormate.Name = "GroupBoxFormate"
        Me.GroupBoxFormate.Size = New System.Drawing.Size(151, 55)
        Me.GroupBoxFormate.TabIndex = 12
        Me.GroupBoxFormate.TabStop = False
        Me.GroupBoxFormate.Text = "Formate Export"
        '
        'chkExportSQL
        '
        Me.chkExportSQL.AutoSize = True
        Me.chkExportSQL.Location = New System.Drawing.Point(98, 22)
        Me.chkExportSQL.Name = "chkExportSQL"
        Me.chkExportSQL.Size = New System.Drawing.Size(47, 17)
        Me.chkExportSQL.TabIndex = 32
        Me.chkExportSQL.Text = "SQL"
        Me.chkExportSQL.UseVisualStyleBackColor = True
        '
        'ChkExportTxt
        '
        Me.ChkExportTxt.AutoSize = True
        Me.ChkExportTxt.Location = New System.Drawing.Point(59, 22)
        Me.ChkExportTxt.Name = "ChkExportTxt"
        Me.ChkExportTxt.Size = New System.Drawing.Size(37, 17)
        Me.ChkExportTxt.TabIndex = 31
        Me.ChkExportTxt.Text = "txt"
        Me.ChkExportTxt.UseVisualStyleBackColor = True
        '
        'ChkExportCsv
        '
        Me.ChkExportCsv.AutoSize = True
        Me.ChkExportCsv.Location = New System.Drawing.Point(10, 22)
        Me.ChkExportCsv.Name = "ChkExportCsv"
        Me.ChkExportCsv.Size = New System.Drawing.Size(43, 17)
        Me.ChkExportCsv.TabIndex = 30
        Me.ChkExportCsv.Text = "csv"
        Me.ChkExportCsv.UseVisualStyleBackColor = True
        '
        'GroupBoxSemikolon
        '
        Me.GroupBoxSemikolon.Controls.Add(Me.ChkBoxSemikolonKurzBez)
        Me.GroupBoxSemikolon.Controls.Add(Me.ChkBoxSemikolonBuchungstext)
        Me.GroupBoxSemikolon.Location = New System.Drawing.Point(15, 318)
        Me.GroupBoxSemikolon.Name = "GroupBoxSemikolon"
        Me.GroupBoxSemikolon.Size = New System.Drawing.Size(153, 74)
        Me.GroupBoxSemikolon.TabIndex = 5
        Me.GroupBoxSemikolon.TabStop = False
        Me.GroupBoxSemikolon.Text = "Semikolon entfernen"
        '
        'ChkBoxSemikolonKurzBez
        '
        Me.ChkBoxSemikolonKurzBez.AutoSize = True
        Me.ChkBoxSemikolonKurzBez.Location = New System.Drawing.Point(9, 42)
        Me.ChkBoxSemikolonKurzBez.Name = "ChkBoxSemikolonKurzBez"
        Me.ChkBoxSemikolonKurzBez.Size = New System.Drawing.Size(85, 17)
        Me.ChkBoxSemikolonKurzBez.TabIndex = 32
        Me.ChkBoxSemikolonKurzBez.Text = "Stammdaten"
        Me.ChkBoxSemikolonKurzBez.UseVisualStyleBackColor = True
        '
        'ChkBoxSemikolonBuchungstext
        '
        Me.ChkBoxSemikolonBuchungstext.AutoSize = True
        Me.ChkBoxSemikolonBuchungstext.Location = New System.Drawing.Point(9, 20)
        Me.ChkBoxSemikolonBuchungstext.Name = "ChkBoxSemikolonBuchungstext"
        Me.ChkBoxSemikolonBuchungstext.Size = New System.Drawing.Size(91, 17)
        Me.ChkBoxSemikolonBuchungstext.TabIndex = 30
        Me.ChkBoxSemikolonBuchungstext.Text = "Buchungstext"
        Me.ChkBoxSemikolonBuchungstext.UseVisualStyleBackColor = True
        '
        'GroupBoxVerdichtungExpand
        '
        Me.GroupBoxVerdichtungExpand.Controls.Add(Me.OptVerdJa)
        Me.GroupBoxVerdichtungExpand.Controls.Add(Me.OptVerdNein)
        Me.GroupBoxVerdichtungExpand.Location = New System.Drawing.Point(15, 275)
        Me.GroupBoxVerdichtungExpand.Name = "GroupBoxVerdichtungExpand"
        Me.GroupBoxVerdichtungExpand.Size = New System.Drawing.Size(153, 41)
        Me.GroupBoxVerdichtungExpand.TabIndex = 4
        Me.GroupBoxVerdichtungExpand.TabStop = False
        Me.GroupBoxVerdichtungExpand.Text = "Verdichtungen expandieren"
        '
        'GroupBoxStatistiken
        '
        Me.GroupBoxStatistiken.Controls.Add(Me.ChkBoxLohnKonten)
        Me.GroupBoxStatistiken.Controls.Add(Me.ChkBoxKost2Bewegungen)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountPersonalstamm)
        Me.GroupBoxStatistiken.Controls.Add(Me.ChkBoxKost1Bewegungen)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountKontenblattKreditoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label18)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label17)
        Me.GroupBoxStatistiken.Controls.Add(Me.ChkBoxBuchungen)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountKontenblattDebitoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label14)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountKostentraeger)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountSusaKreditoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountSusaDebitoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label15)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblUeUnterkonten)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountUnterkontenStamm)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountSusaSachkonten)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountOpKreditoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountKostenstellen)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountOpDebitoren)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label13)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountKontenblattSachkonten)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountSachkontenStamm)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountkreditorenStamm)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label3)
        Me.GroupBoxStatistiken.Controls.Add(Me.LblCountDebitorenStamm)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label9)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label10)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label11)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label5)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label6)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label7)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label2)
        Me.GroupBoxStatistiken.Controls.Add(Me.Label1)
        Me.GroupBoxStatistiken.Location = New System.Drawing.Point(567, 75)
        Me.GroupBoxStatistiken.Name = "GroupBoxStatistiken"
        Me.GroupBoxStatistiken.Size = New System.Drawing.Size(220, 435)
        Me.GroupBoxStatistiken.TabIndex = 29
        Me.GroupBoxStatistiken.TabStop = False
        Me.GroupBoxStatistiken.Text = "Statistiken"
        '
        'ChkBoxLohnKonten
        '
        Me.ChkBoxLohnKonten.AutoSize = True
        Me.ChkBoxLohnKonten.Location = New System.Drawing.Point(15, 345)
        Me.ChkBoxLohnKonten.Name = "ChkBoxLohnKonten"
        Me.ChkBoxLohnKonten.Size = New System.Drawing.Size(83, 17)
        Me.ChkBoxLohnKonten.TabIndex = 25
        Me.ChkBoxLohnKonten.Text = "Lohnkonten"
        Me.ChkBoxLohnKonten.UseVisualStyleBackColor = True
        '
        'LblCountPersonalstamm
        '
        Me.LblCountPersonalstamm.Location = New System.Drawing.Point(122, 304)
        Me.LblCountPersonalstamm.Name = "LblCountPersonalstamm"
        Me.LblCountPersonalstamm.Size = New System.Drawing.Size(66, 13)
        Me.LblCountPersonalstamm.TabIndex = 55
        Me.LblCountPersonalstamm.Text = "Label12"
        Me.LblCountPersonalstamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountKontenblattKreditoren
        '
        Me.LblCountKontenblattKreditoren.Location = New System.Drawing.Point(122, 144)
        Me.LblCountKontenblattKreditoren.Name = "LblCountKontenblattKreditoren"
        Me.LblCountKontenblattKreditoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountKontenblattKreditoren.TabIndex = 53
        Me.LblCountKontenblattKreditoren.Text = "Label12"
        Me.LblCountKontenblattKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(6, 145)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(92, 13)
        Me.Label18.TabIndex = 52
        Me.Label18.Text = "K-Blatt Kreditoren:"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(6, 305)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(81, 13)
        Me.Label17.TabIndex = 54
        Me.Label17.Text = "Personalstamm:"
        '
        'LblCountKontenblattDebitoren
        '
        Me.LblCountKontenblattDebitoren.Location = New System.Drawing.Point(122, 124)
        Me.LblCountKontenblattDebitoren.Name = "LblCountKontenblattDebitoren"
        Me.LblCountKontenblattDebitoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountKontenblattDebitoren.TabIndex = 51
        Me.LblCountKontenblattDebitoren.Text = "Label12"
        Me.LblCountKontenblattDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, 125)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(90, 13)
        Me.Label14.TabIndex = 50
        Me.Label14.Text = "K-Blatt Debitoren:"
        '
        'LblCountKostentraeger
        '
        Me.LblCountKostentraeger.Location = New System.Drawing.Point(122, 284)
        Me.LblCountKostentraeger.Name = "LblCountKostentraeger"
        Me.LblCountKostentraeger.Size = New System.Drawing.Size(66, 13)
        Me.LblCountKostentraeger.TabIndex = 53
        Me.LblCountKostentraeger.Text = "Label12"
        Me.LblCountKostentraeger.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountSusaKreditoren
        '
        Me.LblCountSusaKreditoren.Location = New System.Drawing.Point(122, 244)
        Me.LblCountSusaKreditoren.Name = "LblCountSusaKreditoren"
        Me.LblCountSusaKreditoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountSusaKreditoren.TabIndex = 49
        Me.LblCountSusaKreditoren.Text = "Label12"
        Me.LblCountSusaKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountSusaDebitoren
        '
        Me.LblCountSusaDebitoren.Location = New System.Drawing.Point(122, 224)
        Me.LblCountSusaDebitoren.Name = "LblCountSusaDebitoren"
        Me.LblCountSusaDebitoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountSusaDebitoren.TabIndex = 48
        Me.LblCountSusaDebitoren.Text = "Label12"
        Me.LblCountSusaDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(6, 285)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 13)
        Me.Label15.TabIndex = 52
        Me.Label15.Text = "Kostenträger:"
        '
        'LblUeUnterkonten
        '
        Me.LblUeUnterkonten.AutoSize = True
        Me.LblUeUnterkonten.Location = New System.Drawing.Point(6, 45)
        Me.LblUeUnterkonten.Name = "LblUeUnterkonten"
        Me.LblUeUnterkonten.Size = New System.Drawing.Size(69, 13)
        Me.LblUeUnterkonten.TabIndex = 32
        Me.LblUeUnterkonten.Text = "Unterkonten:"
        '
        'LblCountUnterkontenStamm
        '
        Me.LblCountUnterkontenStamm.Location = New System.Drawing.Point(122, 44)
        Me.LblCountUnterkontenStamm.Name = "LblCountUnterkontenStamm"
        Me.LblCountUnterkontenStamm.Size = New System.Drawing.Size(66, 13)
        Me.LblCountUnterkontenStamm.TabIndex = 42
        Me.LblCountUnterkontenStamm.Text = "Label12"
        Me.LblCountUnterkontenStamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountSusaSachkonten
        '
        Me.LblCountSusaSachkonten.Location = New System.Drawing.Point(122, 204)
        Me.LblCountSusaSachkonten.Name = "LblCountSusaSachkonten"
        Me.LblCountSusaSachkonten.Size = New System.Drawing.Size(66, 13)
        Me.LblCountSusaSachkonten.TabIndex = 47
        Me.LblCountSusaSachkonten.Text = "Label15"
        Me.LblCountSusaSachkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountOpKreditoren
        '
        Me.LblCountOpKreditoren.Location = New System.Drawing.Point(122, 184)
        Me.LblCountOpKreditoren.Name = "LblCountOpKreditoren"
        Me.LblCountOpKreditoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountOpKreditoren.TabIndex = 46
        Me.LblCountOpKreditoren.Text = "Label12"
        Me.LblCountOpKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountKostenstellen
        '
        Me.LblCountKostenstellen.Location = New System.Drawing.Point(122, 264)
        Me.LblCountKostenstellen.Name = "LblCountKostenstellen"
        Me.LblCountKostenstellen.Size = New System.Drawing.Size(66, 13)
        Me.LblCountKostenstellen.TabIndex = 51
        Me.LblCountKostenstellen.Text = "Label12"
        Me.LblCountKostenstellen.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountOpDebitoren
        '
        Me.LblCountOpDebitoren.Location = New System.Drawing.Point(122, 164)
        Me.LblCountOpDebitoren.Name = "LblCountOpDebitoren"
        Me.LblCountOpDebitoren.Size = New System.Drawing.Size(66, 13)
        Me.LblCountOpDebitoren.TabIndex = 45
        Me.LblCountOpDebitoren.Text = "Label12"
        Me.LblCountOpDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(6, 265)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(73, 13)
        Me.Label13.TabIndex = 50
        Me.Label13.Text = "Kostenstellen:"
        '
        'LblCountKontenblattSachkonten
        '
        Me.LblCountKontenblattSachkonten.Location = New System.Drawing.Point(122, 104)
        Me.LblCountKontenblattSachkonten.Name = "LblCountKontenblattSachkonten"
        Me.LblCountKontenblattSachkonten.Size = New System.Drawing.Size(66, 13)
        Me.LblCountKontenblattSachkonten.TabIndex = 44
        Me.LblCountKontenblattSachkonten.Text = "Label12"
        Me.LblCountKontenblattSachkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountSachkontenStamm
        '
        Me.LblCountSachkontenStamm.Location = New System.Drawing.Point(122, 24)
        Me.LblCountSachkontenStamm.Name = "LblCountSachkontenStamm"
        Me.LblCountSachkontenStamm.Size = New System.Drawing.Size(66, 13)
        Me.LblCountSachkontenStamm.TabIndex = 41
        Me.LblCountSachkontenStamm.Text = "Label12"
        Me.LblCountSachkontenStamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblCountkreditorenStamm
        '
        Me.LblCountkreditorenStamm.Location = New System.Drawing.Point(122, 84)
        Me.LblCountkreditorenStamm.Name = "LblCountkreditorenStamm"
        Me.LblCountkreditorenStamm.Size = New System.Drawing.Size(66, 13)
        Me.LblCountkreditorenStamm.TabIndex = 40
        Me.LblCountkreditorenStamm.Text = "Label12"
        Me.LblCountkreditorenStamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(68, 13)
        Me.Label3.TabIndex = 31
        Me.Label3.Text = "Sachkonten:"
        '
        'LblCountDebitorenStamm
        '
        Me.LblCountDebitorenStamm.Location = New System.Drawing.Point(122, 64)
        Me.LblCountDebitorenStamm.Name = "LblCountDebitorenStamm"
        Me.LblCountDebitorenStamm.Size = New System.Drawing.Size(66, 13)
        Me.LblCountDebitorenStamm.TabIndex = 29
        Me.LblCountDebitorenStamm.Text = "Label12"
        Me.LblCountDebitorenStamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 245)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(85, 13)
        Me.Label9.TabIndex = 39
        Me.Label9.Text = "Susa Kreditoren:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 225)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(83, 13)
        Me.Label10.TabIndex = 38
        Me.Label10.Text = "Susa Debitoren:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(6, 205)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(95, 13)
        Me.Label11.TabIndex = 37
        Me.Label11.Text = "Susa Sachkonten:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 185)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(76, 13)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "OP Kreditoren:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 165)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(74, 13)
        Me.Label6.TabIndex = 35
        Me.Label6.Text = "OP Debitoren:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 105)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(102, 13)
        Me.Label7.TabIndex = 34
        Me.Label7.Text = "K-Blatt Sachkonten:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 85)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 30
        Me.Label2.Text = "Kreditoren:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 65)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 13)
        Me.Label1.TabIndex = 29
        Me.Label1.Text = "Debitoren:"
        '
        'GroupBoxLohn
        '
        Me.GroupBoxLohn.Controls.Add(Me.ChkBoxPersStamm)
        Me.GroupBoxLohn.Location = New System.Drawing.Point(404, 359)
        Me.GroupBoxLohn.Name = "GroupBoxLohn"
        Me.GroupBoxLohn.Size = New System.Drawing.Size(151, 41)
        Me.GroupBoxLohn.TabIndex = 10
        Me.GroupBoxLohn.TabStop = False
        Me.GroupBoxLohn.Text = "Lohnbuchhaltung"
        '
        'ChkBoxPersStamm
        '
        Me.ChkBoxPersStamm.AutoSize = True
        Me.ChkBoxPersStamm.Location = New System.Drawing.Point(10, 17)
        Me.ChkBoxPersStamm.Name = "ChkBoxPersStamm"
        Me.ChkBoxPersStamm.Size = New System.Drawing.Size(97, 17)
        Me.ChkBoxPersStamm.TabIndex = 24
        Me.ChkBoxPersStamm.Text = "Personalstamm"
        Me.ChkBoxPersStamm.UseVisualStyleBackColor = True
        '
        'GroupBoxKost
        '
        Me.GroupBoxKost.Controls.Add(Me.ChkBelegeSBA)
        Me.GroupBoxKost.Controls.Add(Me.ChkBoxKost2Stamm)
        Me.GroupBoxKost.Controls.Add(Me.ChkBoxKost1Stamm)
        Me.GroupBoxKost.Location = New System.Drawing.Point(404, 175)
        Me.GroupBoxKost.Name = "GroupBoxKost"
        Me.GroupBoxKost.Size = New System.Drawing.Size(151, 94)
        Me.GroupBoxKost.TabIndex = 8
        Me.GroupBoxKost.TabStop = False
        Me.GroupBoxKost.Text = "Kost / Controlling"
        '
        'ChkBelegeSBA
        '
        Me.ChkBelegeSBA.AutoSize = True
        Me.ChkBelegeSBA.Location = New System.Drawing.Point(6, 68)
        Me.ChkBelegeSBA.Name = "ChkBelegeSBA"
        Me.ChkBelegeSBA.Size = New System.Drawing.Size(83, 17)
        Me.ChkBelegeSBA.TabIndex = 34
        Me.ChkBelegeSBA.Text = "Belege SBA"
        Me.ChkBelegeSBA.UseVisualStyleBackColor = True
        '
        'ChkBoxKost2Stamm
        '
        Me.ChkBoxKost2Stamm.AutoSize = True
        Me.ChkBoxKost2Stamm.Location = New System.Drawing.Point(6, 45)
        Me.ChkBoxKost2Stamm.Name = "ChkBoxKost2Stamm"
        Me.ChkBoxKost2Stamm.Size = New System.Drawing.Size(86, 17)
        Me.ChkBoxKost2Stamm.TabIndex = 21
        Me.ChkBoxKost2Stamm.Text = "Kostenträger"
        Me.ChkBoxKost2Stamm.UseVisualStyleBackColor = True
        '
        'ChkBoxKost1Stamm
        '
        Me.ChkBoxKost1Stamm.AutoSize = True
        Me.ChkBoxKost1Stamm.Location = New System.Drawing.Point(6, 22)
        Me.ChkBoxKost1Stamm.Name = "ChkBoxKost1Stamm"
        Me.ChkBoxKost1Stamm.Size = New System.Drawing.Size(89, 17)
        Me.ChkBoxKost1Stamm.TabIndex = 20
        Me.ChkBoxKost1Stamm.Text = "Kostenstellen"
        Me.ChkBoxKost1Stamm.UseVisualStyleBackColor = True
        '
        'GroupBoxAktionen
        '
        Me.GroupBoxAktionen.Controls.Add(Me.BtnAutomatik)
        Me.GroupBoxAktionen.Controls.Add(Me.BtnAktionen)
        Me.GroupBoxAktionen.Location = New System.Drawing.Point(567, 16)
        Me.GroupBoxAktionen.Name = "GroupBoxAktionen"
        Me.GroupBoxAktionen.Size = New System.Drawing.Size(220, 53)
        Me.GroupBoxAktionen.TabIndex = 13
        Me.GroupBoxAktionen.TabStop = False
        Me.GroupBoxAktionen.Text = "Aktionen"
        '
        'BtnAutomatik
        '
        Me.BtnAutomatik.Location = New System.Drawing.Point(125, 18)
        Me.BtnAutomatik.Name = "BtnAutomatik"
        Me.BtnAutomatik.Size = New System.Drawing.Size(85, 23)
        Me.BtnAutomatik.TabIndex = 27
        Me.BtnAutomatik.Text = "Automatik"
        Me.BtnAutomatik.UseVisualStyleBackColor = True
        '
        'BtnAktionen
        '
        Me.BtnAktionen.Location = New System.Drawing.Point(6, 18)
        Me.BtnAktionen.Name = "BtnAktionen"
        Me.BtnAktionen.Size = New System.Drawing.Size(85, 23)
        Me.BtnAktionen.TabIndex = 26
        Me.BtnAktionen.Text = "Datenabruf"
        Me.BtnAktionen.UseVisualStyleBackColor = True
        '
        'GroupBoxProgramme
        '
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxIndividual)
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxMandantenStammDaten)
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxLohn)
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxAnl)
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxKost)
        Me.GroupBoxProgramme.Controls.Add(Me.ChkBoxFibu)
        Me.GroupBoxProgramme.Location = New System.Drawing.Point(404, 16)
        Me.GroupBoxProgramme.Name = "GroupBoxProgramme"
        Me.GroupBoxProgramme.Size = New System.Drawing.Size(153, 158)
        Me.GroupBoxProgramme.TabIndex = 2
        Me.GroupBoxProgramme.TabStop = False
        Me.GroupBoxProgramme.Text = "Programmauswahl"
        '
        'ChkBoxIndividual
        '
        Me.ChkBoxIndividual.AutoSize = True
        Me.ChkBoxIndividual.Location = New System.Drawing.Point(6, 131)
        Me.ChkBoxIndividual.Name = "ChkBoxIndividual"
        Me.ChkBoxIndividual.Size = New System.Drawing.Size(71, 17)
        Me.ChkBoxIndividual.TabIndex = 6
        Me.ChkBoxIndividual.Text = "Individual"
        Me.ChkBoxIndividual.UseVisualStyleBackColor = True
        '
        'ChkBoxMandantenStammDaten
        '
        Me.ChkBoxMandantenStammDaten.AutoSize = True
        Me.ChkBoxMandantenStammDaten.Location = New System.Drawing.Point(6, 21)
        Me.ChkBoxMandantenStammDaten.Name = "ChkBoxMandantenStammDaten"
        Me.ChkBoxMandantenStammDaten.Size = New System.Drawing.Size(110, 17)
        Me.ChkBoxMandantenStammDaten.TabIndex = 1
        Me.ChkBoxMandantenStammDaten.Text = "Mandantenstamm"
        Me.ChkBoxMandantenStammDaten.UseVisualStyleBackColor = True
        '
        'ChkBoxLohn
        '
        Me.ChkBoxLohn.AutoSize = True
        Me.ChkBoxLohn.Location = New System.Drawing.Point(6, 87)
        Me.ChkBoxLohn.Name = "ChkBoxLohn"
        Me.ChkBoxLohn.Size = New System.Drawing.Size(109, 17)
        Me.ChkBoxLohn.TabIndex = 4
        Me.ChkBoxLohn.Text = "Lohnbuchhaltung"
        Me.ChkBoxLohn.UseVisualStyleBackColor = True
        '
        'ChkBoxAnl
        '
        Me.ChkBoxAnl.AutoSize = True
        Me.ChkBoxAnl.Location = New System.Drawing.Point(6, 109)
        Me.ChkBoxAnl.Name = "ChkBoxAnl"
        Me.ChkBoxAnl.Size = New System.Drawing.Size(124, 17)
        Me.ChkBoxAnl.TabIndex = 5
        Me.ChkBoxAnl.Text = "Anlagenbuchhaltung"
        Me.ChkBoxAnl.UseVisualStyleBackColor = True
        '
        'ChkBoxKost
        '
        Me.ChkBoxKost.AutoSize = True
        Me.ChkBoxKost.Location = New System.Drawing.Point(6, 65)
        Me.ChkBoxKost.Name = "ChkBoxKost"
        Me.ChkBoxKost.Size = New System.Drawing.Size(104, 17)
        Me.ChkBoxKost.TabIndex = 3
        Me.ChkBoxKost.Text = "Kostenrechnung"
        Me.ChkBoxKost.UseVisualStyleBackColor = True
        '
        'GroupBoxMandant
        '
        Me.GroupBoxMandant.Controls.Add(Me.LblMandantName)
        Me.GroupBoxMandant.Controls.Add(Me.LblMandatAuswahl)
        Me.GroupBoxMandant.Controls.Add(Me.LblMandantNr)
        Me.GroupBoxMandant.Controls.Add(Me.CbxMandantNr)
        Me.GroupBoxMandant.Location = New System.Drawing.Point(15, 16)
        Me.GroupBoxMandant.Name = "GroupBoxMandant"
        Me.GroupBoxMandant.Size = New System.Drawing.Size(375, 78)
        Me.GroupBoxMandant.TabIndex = 1
        Me.GroupBoxMandant.TabStop = False
        Me.GroupBoxMandant.Text = "Mandant"
        '
        'LblMandantName
        '
        Me.LblMandantName.AutoSize = True
        Me.LblMandantName.Location = New System.Drawing.Point(96, 51)
        Me.LblMandantName.Name = "LblMandantName"
        Me.LblMandantName.Size = New System.Drawing.Size(91, 13)
        Me.LblMandantName.TabIndex = 35
        Me.LblMandantName.Text = "LblMandantName"
        '
        'LblMandantNr
        '
        Me.LblMandantNr.AutoSize = True
        Me.LblMandantNr.Location = New System.Drawing.Point(6, 51)
        Me.LblMandantNr.Name = "LblMandantNr"
        Me.LblMandantNr.Size = New System.Drawing.Size(74, 13)
        Me.LblMandantNr.TabIndex = 34
        Me.LblMandantNr.Text = "LblMandantNr"
        '
        'TabPageMandantStamm
        '
        Me.TabPageMandantStamm.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageMandantStamm.Controls.Add(Me.DgvMandant)
        Me.TabPageMandantStamm.Location = New System.Drawing.Point(4, 22)
        Me.TabPageMandantStamm.Name = "TabPageMandantStamm"
        Me.TabPageMandantStamm.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageMandantStamm.Size = New System.Drawing.Size(797, 517)
        Me.TabPageMandantStamm.TabIndex = 19
        Me.TabPageMandantStamm.Text = "Mandant"
        '
        'DgvMandant
        '
        Me.DgvMandant.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvMandant.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvMandant.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvMandant.Location = New System.Drawing.Point(3, 3)
        Me.DgvMandant.Name = "DgvMandant"
        Me.DgvMandant.Size = New System.Drawing.Size(791, 511)
        Me.DgvMandant.TabIndex = 0
        '
        'TabPageIndiv1
        '
        Me.TabPageIndiv1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv1.Controls.Add(Me.DgvInd1)
        Me.TabPageIndiv1.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv1.Name = "TabPageIndiv1"
        Me.TabPageIndiv1.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv1.TabIndex = 20
        Me.TabPageIndiv1.Text = "I1"
        '
        'DgvInd1
        '
        Me.DgvInd1.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd1.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd1.Name = "DgvInd1"
        Me.DgvInd1.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd1.TabIndex = 0
        '
        'TabPageIndiv2
        '
        Me.TabPageIndiv2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv2.Controls.Add(Me.DgvInd2)
        Me.TabPageIndiv2.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv2.Name = "TabPageIndiv2"
        Me.TabPageIndiv2.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv2.TabIndex = 21
        Me.TabPageIndiv2.Text = "I2"
        '
        'DgvInd2
        '
        Me.DgvInd2.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd2.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd2.Name = "DgvInd2"
        Me.DgvInd2.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd2.TabIndex = 0
        '
        'TabPageIndiv3
        '
        Me.TabPageIndiv3.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv3.Controls.Add(Me.DgvInd3)
        Me.TabPageIndiv3.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv3.Name = "TabPageIndiv3"
        Me.TabPageIndiv3.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv3.TabIndex = 22
        Me.TabPageIndiv3.Text = "I3"
        '
        'DgvInd3
        '
        Me.DgvInd3.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd3.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd3.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd3.Name = "DgvInd3"
        Me.DgvInd3.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd3.TabIndex = 0
        '
        'TabPageIndiv4
        '
        Me.TabPageIndiv4.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv4.Controls.Add(Me.DgvInd4)
        Me.TabPageIndiv4.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv4.Name = "TabPageIndiv4"
        Me.TabPageIndiv4.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv4.TabIndex = 23
        Me.TabPageIndiv4.Text = "I4"
        '
        'DgvInd4
        '
        Me.DgvInd4.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd4.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd4.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd4.Name = "DgvInd4"
        Me.DgvInd4.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd4.TabIndex = 0
        '
        'TabPageIndiv5
        '
        Me.TabPageIndiv5.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv5.Controls.Add(Me.DgvInd5)
        Me.TabPageIndiv5.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv5.Name = "TabPageIndiv5"
        Me.TabPageIndiv5.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv5.TabIndex = 24
        Me.TabPageIndiv5.Text = "I5"
        '
        'DgvInd5
        '
        Me.DgvInd5.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd5.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd5.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd5.Name = "DgvInd5"
        Me.DgvInd5.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd5.TabIndex = 0
        '
        'TabPageIndiv6
        '
        Me.TabPageIndiv6.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv6.Controls.Add(Me.DgvInd6)
        Me.TabPageIndiv6.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv6.Name = "TabPageIndiv6"
        Me.TabPageIndiv6.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv6.TabIndex = 25
        Me.TabPageIndiv6.Text = "I6"
        '
        'DgvInd6
        '
        Me.DgvInd6.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd6.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd6.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd6.Name = "DgvInd6"
        Me.DgvInd6.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd6.TabIndex = 0
        '
        'TabPageIndiv7
        '
        Me.TabPageIndiv7.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv7.Controls.Add(Me.DgvInd7)
        Me.TabPageIndiv7.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv7.Name = "TabPageIndiv7"
        Me.TabPageIndiv7.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv7.TabIndex = 26
        Me.TabPageIndiv7.Text = "I7"
        '
        'DgvInd7
        '
        Me.DgvInd7.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd7.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd7.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd7.Name = "DgvInd7"
        Me.DgvInd7.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd7.TabIndex = 0
        '
        'TabPageIndiv8
        '
        Me.TabPageIndiv8.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageIndiv8.Controls.Add(Me.DgvInd8)
        Me.TabPageIndiv8.Location = New System.Drawing.Point(4, 22)
        Me.TabPageIndiv8.Name = "TabPageIndiv8"
        Me.TabPageIndiv8.Size = New System.Drawing.Size(797, 517)
        Me.TabPageIndiv8.TabIndex = 27
        Me.TabPageIndiv8.Text = "I8"
        '
        'DgvInd8
        '
        Me.DgvInd8.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvInd8.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvInd8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvInd8.Location = New System.Drawing.Point(0, 0)
        Me.DgvInd8.Name = "DgvInd8"
        Me.DgvInd8.Size = New System.Drawing.Size(797, 517)
        Me.DgvInd8.TabIndex = 0
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TsLabel1, Me.TsProgressBar1, Me.TsLabel2, Me.TsLabel3, Me.TsLabel4})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 598)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(809, 22)
        Me.StatusStrip1.TabIndex = 29
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TsLabel1
        '
        Me.TsLabel1.AutoSize = False
        Me.TsLabel1.Name = "TsLabel1"
        Me.TsLabel1.Size = New System.Drawing.Size(170, 17)
        Me.TsLabel1.Text = "TsLabel1"
        Me.TsLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsProgressBar1
        '
        Me.TsProgressBar1.Name = "TsProgressBar1"
        Me.TsProgressBar1.Size = New System.Drawing.Size(130, 16)
        '
        'TsLabel2
        '
        Me.TsLabel2.AutoSize = False
        Me.TsLabel2.Name = "TsLabel2"
        Me.TsLabel2.Size = New System.Drawing.Size(119, 17)
        Me.TsLabel2.Text = "TsLabel2"
        Me.TsLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TsLabel3
        '
        Me.TsLabel3.AutoSize = False
        Me.TsLabel3.Margin = New System.Windows.Forms.Padding(40, 3, 0, 2)
        Me.TsLabel3.Name = "TsLabel3"
        Me.TsLabel3.Size = New System.Drawing.Size(100, 17)
        Me.TsLabel3.Text = "TsLabel3"
        Me.TsLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsLabel4
        '
        Me.TsLabel4.Margin = New System.Windows.Forms.Padding(40, 3, 0, 2)
        Me.TsLabel4.Name = "TsLabel4"
        Me.TsLabel4.Size = New System.Drawing.Size(51, 17)
        Me.TsLabel4.Text = "TsLabel4"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(809, 620)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.GroupBoxFinanzbuchhaltung.ResumeLayout(False)
        Me.GroupBoxFinanzbuchhaltung.PerformLayout()
        Me.GroupBoxAnlag.ResumeLayout(False)
        Me.GroupBoxAnlag.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageMain.ResumeLayout(False)
        Me.grpKostAufteilung.ResumeLayout(False)
        Me.grpKostAufteilung.PerformLayout()
        Me.GrpAusgeziffertDatum.ResumeLayout(False)
        Me.GrpAusgeziffertDatum.PerformLayout()
        Me.GrpAusgeziffertKontoVonBis.ResumeLayout(False)
        Me.GrpAusgeziffertKontoVonBis.PerformLayout()
        Me.GroupBoxIndividual.ResumeLayout(False)
        Me.GroupBoxIndividual.PerformLayout()
        Me.GroupBoxSkipkonten.ResumeLayout(False)
        Me.GroupBoxSkipkonten.PerformLayout()
        Me.GroupBoxFormate.ResumeLayout(False)
        Me.GroupBoxFormate.PerformLayout()
        Me.GroupBoxSemikolon.ResumeLayout(False)
        Me.GroupBoxSemikolon.PerformLayout()
        Me.GroupBoxVerdichtungExpand.ResumeLayout(False)
        Me.GroupBoxVerdichtungExpand.PerformLayout()
        Me.GroupBoxStatistiken.ResumeLayout(False)
        Me.GroupBoxStatistiken.PerformLayout()
        Me.GroupBoxLohn.ResumeLayout(False)
        Me.GroupBoxLohn.PerformLayout()
        Me.GroupBoxKost.ResumeLayout(False)
        Me.GroupBoxKost.PerformLayout()
        Me.GroupBoxAktionen.ResumeLayout(False)
        Me.GroupBoxProgramme.ResumeLayout(False)
        Me.GroupBoxProgramme.PerformLayout()
        Me.GroupBoxMandant.ResumeLayout(False)
        Me.GroupBoxMandant.PerformLayout()
        Me.TabPageMandantStamm.ResumeLayout(False)
        CType(Me.DgvMandant, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv1.ResumeLayout(False)
        CType(Me.DgvInd1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv2.ResumeLayout(False)
        CType(Me.DgvInd2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv3.ResumeLayout(False)
        CType(Me.DgvInd3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv4.ResumeLayout(False)
        CType(Me.DgvInd4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv5.ResumeLayout(False)
        CType(Me.DgvInd5, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv6.ResumeLayout(False)
        CType(Me.DgvInd6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv7.ResumeLayout(False)
        CType(Me.DgvInd7, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageIndiv8.ResumeLayout(False)
        CType(Me.DgvInd8, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
