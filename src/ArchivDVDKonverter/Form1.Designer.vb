<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.TabPageBearbeiten = New System.Windows.Forms.TabPage()
        Me.dgvBearbeiten = New System.Windows.Forms.DataGridView()
        Me.TabPageMandantDetailiert = New System.Windows.Forms.TabPage()
        Me.GrpNeuMandanten = New System.Windows.Forms.GroupBox()
        Me.dgvMandantenListe = New System.Windows.Forms.DataGridView()
        Me.GrpEinstellungen = New System.Windows.Forms.GroupBox()
        Me.LblEinstellungFFJN = New System.Windows.Forms.Label()
        Me.CbxFreieFelderJN = New System.Windows.Forms.ComboBox()
        Me.ChkSaldenlisten = New System.Windows.Forms.CheckBox()
        Me.ChkAnlag = New System.Windows.Forms.CheckBox()
        Me.ChkFibu = New System.Windows.Forms.CheckBox()
        Me.LblEinstellungDokumente = New System.Windows.Forms.Label()
        Me.CbxDokumentenAblage = New System.Windows.Forms.ComboBox()
        Me.LblEinstellungDokumenteBewegen = New System.Windows.Forms.Label()
        Me.cbxDokumenteBewegen = New System.Windows.Forms.ComboBox()
        Me.LblEinstellungAusgabe = New System.Windows.Forms.Label()
        Me.LblEinstellungAufbereitung = New System.Windows.Forms.Label()
        Me.CbxAufbereitung = New System.Windows.Forms.ComboBox()
        Me.CbxAusgabeformat = New System.Windows.Forms.ComboBox()
        Me.GrpAktionen = New System.Windows.Forms.GroupBox()
        Me.lblUebStatitikAnzahlMandanten = New System.Windows.Forms.Label()
        Me.LblStatMandanten = New System.Windows.Forms.Label()
        Me.BtnAktion = New System.Windows.Forms.Button()
        Me.lblUebStatitikAnzahlJahre = New System.Windows.Forms.Label()
        Me.LblStatJahre = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NeuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.BeendenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OrdnerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KontenrahmenwechselToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.ImportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EinstellungenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HilfeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.InfoÜberToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.NeuToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.UmleitungsFolderToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TsLabelImportPath = New System.Windows.Forms.ToolStripLabel()
        Me.FolderImportToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.TsTxtImportPath = New System.Windows.Forms.ToolStripTextBox()
        Me.TsOpenImportButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuickImportToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.TsLabelExportPath = New System.Windows.Forms.ToolStripLabel()
        Me.FolderExportToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.TsTxtExportPath = New System.Windows.Forms.ToolStripTextBox()
        Me.TsOpenExportButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.HilfeToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TsLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TsProgressBar2 = New System.Windows.Forms.ToolStripProgressBar()
        Me.TabControlMain.SuspendLayout()
        Me.TabPageBearbeiten.SuspendLayout()
        CType(Me.dgvBearbeiten, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageMandantDetailiert.SuspendLayout()
        Me.GrpNeuMandanten.SuspendLayout()
        CType(Me.dgvMandantenListe, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpEinstellungen.SuspendLayout()
        Me.GrpAktionen.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControlMain
        '
        Me.TabControlMain.Controls.Add(Me.TabPageBearbeiten)
        Me.TabControlMain.Controls.Add(Me.TabPageMandantDetailiert)
        Me.TabControlMain.Location = New System.Drawing.Point(12, 170)
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(1096, 440)
        Me.TabControlMain.TabIndex = 0
        '
        'TabPageBearbeiten
        '
        Me.TabPageBearbeiten.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageBearbeiten.Controls.Add(Me.dgvBearbeiten)
        Me.TabPageBearbeiten.Location = New System.Drawing.Point(4, 22)
        Me.TabPageBearbeiten.Name = "TabPageBearbeiten"
        Me.TabPageBearbeiten.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageBearbeiten.Size = New System.Drawing.Size(1088, 414)
        Me.TabPageBearbeiten.TabIndex = 11
        Me.TabPageBearbeiten.Text = "Mandanten Bearbeiten"
        '
        'dgvBearbeiten
        '
        Me.dgvBearbeiten.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.dgvBearbeiten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvBearbeiten.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvBearbeiten.Location = New System.Drawing.Point(3, 3)
        Me.dgvBearbeiten.Name = "dgvBearbeiten"
        Me.dgvBearbeiten.Size = New System.Drawing.Size(1082, 408)
        Me.dgvBearbeiten.TabIndex = 4
        '
        'TabPageMandantDetailiert
        '
        Me.TabPageMandantDetailiert.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageMandantDetailiert.Controls.Add(Me.GrpNeuMandanten)
        Me.TabPageMandantDetailiert.Location = New System.Drawing.Point(4, 22)
        Me.TabPageMandantDetailiert.Name = "TabPageMandantDetailiert"
        Me.TabPageMandantDetailiert.Size = New System.Drawing.Size(1088, 414)
        Me.TabPageMandantDetailiert.TabIndex = 10
        Me.TabPageMandantDetailiert.Text = "Mandantenliste detailiert"
        '
        'GrpNeuMandanten
        '
        Me.GrpNeuMandanten.Controls.Add(Me.dgvMandantenListe)
        Me.GrpNeuMandanten.Location = New System.Drawing.Point(6, 3)
        Me.GrpNeuMandanten.Name = "GrpNeuMandanten"
        Me.GrpNeuMandanten.Size = New System.Drawing.Size(1078, 375)
        Me.GrpNeuMandanten.TabIndex = 4
        Me.GrpNeuMandanten.TabStop = False
        Me.GrpNeuMandanten.Text = "Mandanten"
        '
        'dgvMandantenListe
        '
        Me.dgvMandantenListe.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.dgvMandantenListe.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgvMandantenListe.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvMandantenListe.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvMandantenListe.Location = New System.Drawing.Point(3, 16)
        Me.dgvMandantenListe.Name = "dgvMandantenListe"
        Me.dgvMandantenListe.Size = New System.Drawing.Size(1072, 356)
        Me.dgvMandantenListe.TabIndex = 0
        '
        'GrpEinstellungen
        '
        Me.GrpEinstellungen.Controls.Add(Me.LblEinstellungFFJN)
        Me.GrpEinstellungen.Controls.Add(Me.CbxFreieFelderJN)
        Me.GrpEinstellungen.Controls.Add(Me.ChkSaldenlisten)
        Me.GrpEinstellungen.Controls.Add(Me.ChkAnlag)
        Me.GrpEinstellungen.Controls.Add(Me.ChkFibu)
        Me.GrpEinstellungen.Controls.Add(Me.LblEinstellungDokumente)
        Me.GrpEinstellungen.Controls.Add(Me.CbxDokumentenAblage)
        Me.GrpEinstellungen.Controls.Add(Me.LblEinstellungDokumenteBewegen)
        Me.GrpEinstellungen.Controls.Add(Me.cbxDokumenteBewegen)
        Me.GrpEinstellungen.Controls.Add(Me.LblEinstellungAusgabe)
        Me.GrpEinstellungen.Controls.Add(Me.LblEinstellungAufbereitung)
        Me.GrpEinstellungen.Controls.Add(Me.CbxAufbereitung)
        Me.GrpEinstellungen.Controls.Add(Me.CbxAusgabeformat)
        Me.GrpEinstellungen.Location = New System.Drawing.Point(12, 70)
        Me.GrpEinstellungen.Name = "GrpEinstellungen"
        Me.GrpEinstellungen.Size = New System.Drawing.Size(895, 94)
        Me.GrpEinstellungen.TabIndex = 0
        Me.GrpEinstellungen.TabStop = False
        Me.GrpEinstellungen.Text = "Einstellungen"
        '
        'LblEinstellungFFJN
        '
        Me.LblEinstellungFFJN.AutoSize = True
        Me.LblEinstellungFFJN.Location = New System.Drawing.Point(618, 57)
        Me.LblEinstellungFFJN.Name = "LblEinstellungFFJN"
        Me.LblEinstellungFFJN.Size = New System.Drawing.Size(130, 13)
        Me.LblEinstellungFFJN.TabIndex = 67
        Me.LblEinstellungFFJN.Text = "Freie Felder übernehmen?"
        '
        'CbxFreieFelderJN
        '
        Me.CbxFreieFelderJN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxFreieFelderJN.FormattingEnabled = True
        Me.CbxFreieFelderJN.Location = New System.Drawing.Point(764, 52)
        Me.CbxFreieFelderJN.Name = "CbxFreieFelderJN"
        Me.CbxFreieFelderJN.Size = New System.Drawing.Size(59, 21)
        Me.CbxFreieFelderJN.TabIndex = 66
        '
        'ChkSaldenlisten
        '
        Me.ChkSaldenlisten.AutoSize = True
        Me.ChkSaldenlisten.Location = New System.Drawing.Point(622, 21)
        Me.ChkSaldenlisten.Name = "ChkSaldenlisten"
        Me.ChkSaldenlisten.Size = New System.Drawing.Size(103, 17)
        Me.ChkSaldenlisten.TabIndex = 7
        Me.ChkSaldenlisten.Text = "Nur Saldenlisten"
        Me.ChkSaldenlisten.UseVisualStyleBackColor = True
        '
        'ChkAnlag
        '
        Me.ChkAnlag.AutoSize = True
        Me.ChkAnlag.Location = New System.Drawing.Point(488, 56)
        Me.ChkAnlag.Name = "ChkAnlag"
        Me.ChkAnlag.Size = New System.Drawing.Size(124, 17)
        Me.ChkAnlag.TabIndex = 6
        Me.ChkAnlag.Text = "Anlagenbuchhaltung"
        Me.ChkAnlag.UseVisualStyleBackColor = True
        '
        'ChkFibu
        '
        Me.ChkFibu.AutoSize = True
        Me.ChkFibu.Location = New System.Drawing.Point(488, 21)
        Me.ChkFibu.Name = "ChkFibu"
        Me.ChkFibu.Size = New System.Drawing.Size(116, 17)
        Me.ChkFibu.TabIndex = 5
        Me.ChkFibu.Text = "Finanzbuchhaltung"
        Me.ChkFibu.UseVisualStyleBackColor = True
        '
        'LblEinstellungDokumente
        '
        Me.LblEinstellungDokumente.AutoSize = True
        Me.LblEinstellungDokumente.Location = New System.Drawing.Point(229, 22)
        Me.LblEinstellungDokumente.Name = "LblEinstellungDokumente"
        Me.LblEinstellungDokumente.Size = New System.Drawing.Size(62, 13)
        Me.LblEinstellungDokumente.TabIndex = 22
        Me.LblEinstellungDokumente.Text = "Dokumente"
        '
        'CbxDokumentenAblage
        '
        Me.CbxDokumentenAblage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxDokumentenAblage.FormattingEnabled = True
        Me.CbxDokumentenAblage.Location = New System.Drawing.Point(349, 19)
        Me.CbxDokumentenAblage.Name = "CbxDokumentenAblage"
        Me.CbxDokumentenAblage.Size = New System.Drawing.Size(124, 21)
        Me.CbxDokumentenAblage.TabIndex = 3
        '
        'LblEinstellungDokumenteBewegen
        '
        Me.LblEinstellungDokumenteBewegen.AutoSize = True
        Me.LblEinstellungDokumenteBewegen.Location = New System.Drawing.Point(229, 57)
        Me.LblEinstellungDokumenteBewegen.Name = "LblEinstellungDokumenteBewegen"
        Me.LblEinstellungDokumenteBewegen.Size = New System.Drawing.Size(109, 13)
        Me.LblEinstellungDokumenteBewegen.TabIndex = 19
        Me.LblEinstellungDokumenteBewegen.Text = "Dokumente bewegen"
        '
        'cbxDokumenteBewegen
        '
        Me.cbxDokumenteBewegen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDokumenteBewegen.FormattingEnabled = True
        Me.cbxDokumenteBewegen.Location = New System.Drawing.Point(349, 52)
        Me.cbxDokumenteBewegen.Name = "cbxDokumenteBewegen"
        Me.cbxDokumenteBewegen.Size = New System.Drawing.Size(124, 21)
        Me.cbxDokumenteBewegen.TabIndex = 4
        '
        'LblEinstellungAusgabe
        '
        Me.LblEinstellungAusgabe.AutoSize = True
        Me.LblEinstellungAusgabe.Location = New System.Drawing.Point(7, 22)
        Me.LblEinstellungAusgabe.Name = "LblEinstellungAusgabe"
        Me.LblEinstellungAusgabe.Size = New System.Drawing.Size(49, 13)
        Me.LblEinstellungAusgabe.TabIndex = 18
        Me.LblEinstellungAusgabe.Text = "Ausgabe"
        '
        'LblEinstellungAufbereitung
        '
        Me.LblEinstellungAufbereitung.AutoSize = True
        Me.LblEinstellungAufbereitung.Location = New System.Drawing.Point(7, 57)
        Me.LblEinstellungAufbereitung.Name = "LblEinstellungAufbereitung"
        Me.LblEinstellungAufbereitung.Size = New System.Drawing.Size(67, 13)
        Me.LblEinstellungAufbereitung.TabIndex = 17
        Me.LblEinstellungAufbereitung.Text = "Aufbereitung"
        '
        'CbxAufbereitung
        '
        Me.CbxAufbereitung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxAufbereitung.FormattingEnabled = True
        Me.CbxAufbereitung.Location = New System.Drawing.Point(91, 52)
        Me.CbxAufbereitung.Name = "CbxAufbereitung"
        Me.CbxAufbereitung.Size = New System.Drawing.Size(124, 21)
        Me.CbxAufbereitung.TabIndex = 2
        '
        'CbxAusgabeformat
        '
        Me.CbxAusgabeformat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxAusgabeformat.FormattingEnabled = True
        Me.CbxAusgabeformat.Location = New System.Drawing.Point(91, 19)
        Me.CbxAusgabeformat.Name = "CbxAusgabeformat"
        Me.CbxAusgabeformat.Size = New System.Drawing.Size(124, 21)
        Me.CbxAusgabeformat.TabIndex = 1
        '
        'GrpAktionen
        '
        Me.GrpAktionen.Controls.Add(Me.lblUebStatitikAnzahlMandanten)
        Me.GrpAktionen.Controls.Add(Me.LblStatMandanten)
        Me.GrpAktionen.Controls.Add(Me.BtnAktion)
        Me.GrpAktionen.Controls.Add(Me.lblUebStatitikAnzahlJahre)
        Me.GrpAktionen.Controls.Add(Me.LblStatJahre)
        Me.GrpAktionen.Location = New System.Drawing.Point(913, 70)
        Me.GrpAktionen.Name = "GrpAktionen"
        Me.GrpAktionen.Size = New System.Drawing.Size(191, 94)
        Me.GrpAktionen.TabIndex = 1
        Me.GrpAktionen.TabStop = False
        Me.GrpAktionen.Text = "Aktionen"
        '
        'lblUebStatitikAnzahlMandanten
        '
        Me.lblUebStatitikAnzahlMandanten.AutoSize = True
        Me.lblUebStatitikAnzahlMandanten.Location = New System.Drawing.Point(13, 22)
        Me.lblUebStatitikAnzahlMandanten.Name = "lblUebStatitikAnzahlMandanten"
        Me.lblUebStatitikAnzahlMandanten.Size = New System.Drawing.Size(64, 13)
        Me.lblUebStatitikAnzahlMandanten.TabIndex = 15
        Me.lblUebStatitikAnzahlMandanten.Text = "Mandanten:"
        '
        'LblStatMandanten
        '
        Me.LblStatMandanten.Location = New System.Drawing.Point(100, 22)
        Me.LblStatMandanten.Name = "LblStatMandanten"
        Me.LblStatMandanten.Size = New System.Drawing.Size(45, 13)
        Me.LblStatMandanten.TabIndex = 16
        Me.LblStatMandanten.Text = "Label13"
        Me.LblStatMandanten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'BtnAktion
        '
        Me.BtnAktion.Location = New System.Drawing.Point(16, 61)
        Me.BtnAktion.Name = "BtnAktion"
        Me.BtnAktion.Size = New System.Drawing.Size(129, 23)
        Me.BtnAktion.TabIndex = 1
        Me.BtnAktion.Text = "Konvertieren"
        Me.BtnAktion.UseVisualStyleBackColor = True
        '
        'lblUebStatitikAnzahlJahre
        '
        Me.lblUebStatitikAnzahlJahre.AutoSize = True
        Me.lblUebStatitikAnzahlJahre.Location = New System.Drawing.Point(13, 42)
        Me.lblUebStatitikAnzahlJahre.Name = "lblUebStatitikAnzahlJahre"
        Me.lblUebStatitikAnzahlJahre.Size = New System.Drawing.Size(36, 13)
        Me.lblUebStatitikAnzahlJahre.TabIndex = 5
        Me.lblUebStatitikAnzahlJahre.Text = "Jahre:"
        '
        'LblStatJahre
        '
        Me.LblStatJahre.Location = New System.Drawing.Point(100, 41)
        Me.LblStatJahre.Name = "LblStatJahre"
        Me.LblStatJahre.Size = New System.Drawing.Size(45, 13)
        Me.LblStatJahre.TabIndex = 14
        Me.LblStatJahre.Text = "Label13"
        Me.LblStatJahre.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DateiToolStripMenuItem, Me.OrdnerToolStripMenuItem, Me.ExtrasToolStripMenuItem, Me.InfoToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1115, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'DateiToolStripMenuItem
        '
        Me.DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripMenuItem, Me.toolStripSeparator2, Me.BeendenToolStripMenuItem})
        Me.DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        Me.DateiToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        Me.DateiToolStripMenuItem.Text = "&Datei"
        '
        'NeuToolStripMenuItem
        '
        Me.NeuToolStripMenuItem.Image = CType(resources.GetObject("NeuToolStripMenuItem.Image"), System.Drawing.Image)
        Me.NeuToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.NeuToolStripMenuItem.Name = "NeuToolStripMenuItem"
        Me.NeuToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.NeuToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.NeuToolStripMenuItem.Text = "&Neu"
        '
        'toolStripSeparator2
        '
        Me.toolStripSeparator2.Name = "toolStripSeparator2"
        Me.toolStripSeparator2.Size = New System.Drawing.Size(138, 6)
        '
        'BeendenToolStripMenuItem
        '
        Me.BeendenToolStripMenuItem.Name = "BeendenToolStripMenuItem"
        Me.BeendenToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.BeendenToolStripMenuItem.Text = "&Beenden"
        '
        'OrdnerToolStripMenuItem
        '
        Me.OrdnerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KontenrahmenwechselToolStripMenuItem, Me.ToolStripSeparator4, Me.ImportToolStripMenuItem, Me.ExportToolStripMenuItem})
        Me.OrdnerToolStripMenuItem.Name = "OrdnerToolStripMenuItem"
        Me.OrdnerToolStripMenuItem.Size = New System.Drawing.Size(56, 20)
        Me.OrdnerToolStripMenuItem.Text = "Ordner"
        '
        'KontenrahmenwechselToolStripMenuItem
        '
        Me.KontenrahmenwechselToolStripMenuItem.Image = CType(resources.GetObject("KontenrahmenwechselToolStripMenuItem.Image"), System.Drawing.Image)
        Me.KontenrahmenwechselToolStripMenuItem.Name = "KontenrahmenwechselToolStripMenuItem"
        Me.KontenrahmenwechselToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.KontenrahmenwechselToolStripMenuItem.Text = "Kontenrahmenwechsel"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(192, 6)
        '
        'ImportToolStripMenuItem
        '
        Me.ImportToolStripMenuItem.Image = CType(resources.GetObject("ImportToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ImportToolStripMenuItem.Name = "ImportToolStripMenuItem"
        Me.ImportToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ImportToolStripMenuItem.Text = "Import"
        '
        'ExportToolStripMenuItem
        '
        Me.ExportToolStripMenuItem.Image = CType(resources.GetObject("ExportToolStripMenuItem.Image"), System.Drawing.Image)
        Me.ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        Me.ExportToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ExportToolStripMenuItem.Text = "Export"
        '
        'ExtrasToolStripMenuItem
        '
        Me.ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EinstellungenToolStripMenuItem})
        Me.ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        Me.ExtrasToolStripMenuItem.Size = New System.Drawing.Size(50, 20)
        Me.ExtrasToolStripMenuItem.Text = "Extras"
        '
        'EinstellungenToolStripMenuItem
        '
        Me.EinstellungenToolStripMenuItem.Name = "EinstellungenToolStripMenuItem"
        Me.EinstellungenToolStripMenuItem.Size = New System.Drawing.Size(145, 22)
        Me.EinstellungenToolStripMenuItem.Text = "Einstellungen"
        '
        'InfoToolStripMenuItem
        '
        Me.InfoToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HilfeToolStripMenuItem, Me.ToolStripSeparator11, Me.InfoÜberToolStripMenuItem})
        Me.InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        Me.InfoToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        Me.InfoToolStripMenuItem.Text = "Info"
        '
        'HilfeToolStripMenuItem
        '
        Me.HilfeToolStripMenuItem.Image = CType(resources.GetObject("HilfeToolStripMenuItem.Image"), System.Drawing.Image)
        Me.HilfeToolStripMenuItem.Name = "HilfeToolStripMenuItem"
        Me.HilfeToolStripMenuItem.ShowShortcutKeys = False
        Me.HilfeToolStripMenuItem.Size = New System.Drawing.Size(122, 22)
        Me.HilfeToolStripMenuItem.Text = "Hilfe"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(119, 6)
        '
        'InfoÜberToolStripMenuItem
        '
        Me.InfoÜberToolStripMenuItem.Name = "InfoÜberToolStripMenuItem"
        Me.InfoÜberToolStripMenuItem.Size = New System.Drawing.Size(122, 22)
        Me.InfoÜberToolStripMenuItem.Text = "Info über"
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripButton, Me.toolStripSeparator6, Me.UmleitungsFolderToolStripButton, Me.ToolStripSeparator1, Me.TsLabelImportPath, Me.FolderImportToolStripButton, Me.ToolStripSeparator5, Me.TsTxtImportPath, Me.TsOpenImportButton, Me.ToolStripSeparator3, Me.QuickImportToolStripButton, Me.ToolStripSeparator9, Me.TsLabelExportPath, Me.FolderExportToolStripButton, Me.ToolStripSeparator8, Me.TsTxtExportPath, Me.TsOpenExportButton, Me.ToolStripSeparator7, Me.HilfeToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 24)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1115, 25)
        Me.ToolStrip1.TabIndex = 2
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
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'UmleitungsFolderToolStripButton
        '
        Me.UmleitungsFolderToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.UmleitungsFolderToolStripButton.Image = CType(resources.GetObject("UmleitungsFolderToolStripButton.Image"), System.Drawing.Image)
        Me.UmleitungsFolderToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.UmleitungsFolderToolStripButton.Name = "UmleitungsFolderToolStripButton"
        Me.UmleitungsFolderToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.UmleitungsFolderToolStripButton.Text = "KrUmleitung"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'TsLabelImportPath
        '
        Me.TsLabelImportPath.Name = "TsLabelImportPath"
        Me.TsLabelImportPath.Size = New System.Drawing.Size(70, 22)
        Me.TsLabelImportPath.Text = "Importpfad:"
        '
        'FolderImportToolStripButton
        '
        Me.FolderImportToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FolderImportToolStripButton.Image = CType(resources.GetObject("FolderImportToolStripButton.Image"), System.Drawing.Image)
        Me.FolderImportToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FolderImportToolStripButton.Name = "FolderImportToolStripButton"
        Me.FolderImportToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.FolderImportToolStripButton.Text = "Importordner öffnen"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(6, 25)
        '
        'TsTxtImportPath
        '
        Me.TsTxtImportPath.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TsTxtImportPath.Name = "TsTxtImportPath"
        Me.TsTxtImportPath.Size = New System.Drawing.Size(360, 25)
        '
        'TsOpenImportButton
        '
        Me.TsOpenImportButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsOpenImportButton.Image = CType(resources.GetObject("TsOpenImportButton.Image"), System.Drawing.Image)
        Me.TsOpenImportButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsOpenImportButton.Name = "TsOpenImportButton"
        Me.TsOpenImportButton.Size = New System.Drawing.Size(23, 22)
        Me.TsOpenImportButton.Text = "Importpfad wählen"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'QuickImportToolStripButton
        '
        Me.QuickImportToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.QuickImportToolStripButton.Image = CType(resources.GetObject("QuickImportToolStripButton.Image"), System.Drawing.Image)
        Me.QuickImportToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.QuickImportToolStripButton.Name = "QuickImportToolStripButton"
        Me.QuickImportToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.QuickImportToolStripButton.Text = "Analyse"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'TsLabelExportPath
        '
        Me.TsLabelExportPath.Name = "TsLabelExportPath"
        Me.TsLabelExportPath.Size = New System.Drawing.Size(68, 22)
        Me.TsLabelExportPath.Text = "Exportpfad:"
        '
        'FolderExportToolStripButton
        '
        Me.FolderExportToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.FolderExportToolStripButton.Image = CType(resources.GetObject("FolderExportToolStripButton.Image"), System.Drawing.Image)
        Me.FolderExportToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FolderExportToolStripButton.Name = "FolderExportToolStripButton"
        Me.FolderExportToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.FolderExportToolStripButton.Text = "Exportordner öffnen"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'TsTxtExportPath
        '
        Me.TsTxtExportPath.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TsTxtExportPath.Name = "TsTxtExportPath"
        Me.TsTxtExportPath.Size = New System.Drawing.Size(360, 25)
        '
        'TsOpenExportButton
        '
        Me.TsOpenExportButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.TsOpenExportButton.Image = CType(resources.GetObject("TsOpenExportButton.Image"), System.Drawing.Image)
        Me.TsOpenExportButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TsOpenExportButton.Name = "TsOpenExportButton"
        Me.TsOpenExportButton.Size = New System.Drawing.Size(23, 22)
        Me.TsOpenExportButton.Text = "Exportpfad wählen"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 25)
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
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TsLabel1, Me.TsLabel2, Me.TsLabel3, Me.TsProgressBar2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 616)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1115, 23)
        Me.StatusStrip1.TabIndex = 3
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'TsLabel1
        '
        Me.TsLabel1.AutoSize = False
        Me.TsLabel1.Name = "TsLabel1"
        Me.TsLabel1.Size = New System.Drawing.Size(150, 18)
        Me.TsLabel1.Text = "TsLabel1"
        Me.TsLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsLabel2
        '
        Me.TsLabel2.AutoSize = False
        Me.TsLabel2.Name = "TsLabel2"
        Me.TsLabel2.Size = New System.Drawing.Size(150, 18)
        Me.TsLabel2.Text = "TsLabel2"
        Me.TsLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsLabel3
        '
        Me.TsLabel3.AutoSize = False
        Me.TsLabel3.Margin = New System.Windows.Forms.Padding(30, 3, 0, 2)
        Me.TsLabel3.Name = "TsLabel3"
        Me.TsLabel3.Size = New System.Drawing.Size(150, 18)
        Me.TsLabel3.Text = "TsLabel3"
        Me.TsLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsProgressBar2
        '
        Me.TsProgressBar2.Margin = New System.Windows.Forms.Padding(30, 3, 1, 3)
        Me.TsProgressBar2.Name = "TsProgressBar2"
        Me.TsProgressBar2.Size = New System.Drawing.Size(150, 17)
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1115, 639)
        Me.Controls.Add(Me.GrpEinstellungen)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.GrpAktionen)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.TabControlMain.ResumeLayout(False)
        Me.TabPageBearbeiten.ResumeLayout(False)
        CType(Me.dgvBearbeiten, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageMandantDetailiert.ResumeLayout(False)
        Me.GrpNeuMandanten.ResumeLayout(False)
        CType(Me.dgvMandantenListe, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpEinstellungen.ResumeLayout(False)
        Me.GrpEinstellungen.PerformLayout()
        Me.GrpAktionen.ResumeLayout(False)
        Me.GrpAktionen.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControlMain As System.Windows.Forms.TabControl
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents DateiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NeuToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents BeendenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents NeuToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HilfeToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TsLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GrpAktionen As System.Windows.Forms.GroupBox
    Friend WithEvents BtnAktion As System.Windows.Forms.Button
    Friend WithEvents TsLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TsLabel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents LblStatJahre As System.Windows.Forms.Label
    Friend WithEvents lblUebStatitikAnzahlJahre As System.Windows.Forms.Label
    Friend WithEvents ExtrasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EinstellungenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UmleitungsFolderToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents OrdnerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents KontenrahmenwechselToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ImportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FolderImportToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents FolderExportToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TabPageMandantDetailiert As System.Windows.Forms.TabPage
    Friend WithEvents GrpNeuMandanten As System.Windows.Forms.GroupBox
    Friend WithEvents dgvMandantenListe As System.Windows.Forms.DataGridView
    Friend WithEvents TsLabelImportPath As System.Windows.Forms.ToolStripLabel
    Friend WithEvents TsTxtImportPath As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents TsOpenImportButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuickImportToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TsLabelExportPath As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TsTxtExportPath As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents TsOpenExportButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents GrpEinstellungen As System.Windows.Forms.GroupBox
    Friend WithEvents ChkSaldenlisten As System.Windows.Forms.CheckBox
    Friend WithEvents ChkAnlag As System.Windows.Forms.CheckBox
    Friend WithEvents ChkFibu As System.Windows.Forms.CheckBox
    Friend WithEvents LblEinstellungDokumente As System.Windows.Forms.Label
    Friend WithEvents CbxDokumentenAblage As System.Windows.Forms.ComboBox
    Friend WithEvents LblEinstellungDokumenteBewegen As System.Windows.Forms.Label
    Friend WithEvents cbxDokumenteBewegen As System.Windows.Forms.ComboBox
    Friend WithEvents LblEinstellungAusgabe As System.Windows.Forms.Label
    Friend WithEvents LblEinstellungAufbereitung As System.Windows.Forms.Label
    Friend WithEvents CbxAufbereitung As System.Windows.Forms.ComboBox
    Friend WithEvents CbxAusgabeformat As System.Windows.Forms.ComboBox
    Friend WithEvents TsProgressBar2 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents TabPageBearbeiten As System.Windows.Forms.TabPage
    Friend WithEvents dgvBearbeiten As System.Windows.Forms.DataGridView
    Friend WithEvents InfoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HilfeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InfoÜberToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LblEinstellungFFJN As System.Windows.Forms.Label
    Friend WithEvents CbxFreieFelderJN As System.Windows.Forms.ComboBox
    Friend WithEvents lblUebStatitikAnzahlMandanten As System.Windows.Forms.Label
    Friend WithEvents LblStatMandanten As System.Windows.Forms.Label

End Class
