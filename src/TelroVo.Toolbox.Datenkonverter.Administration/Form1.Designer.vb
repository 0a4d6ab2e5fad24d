Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageLizenz = New System.Windows.Forms.TabPage()
        Me.GrpEinstellungen1 = New System.Windows.Forms.GroupBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.cbxDokumenteBewegen = New System.Windows.Forms.ComboBox()
        Me.CbxAufbereitung = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.CbxSpeichern = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.CbxOpverwaltung = New System.Windows.Forms.ComboBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.CbxDokumentenAblage = New System.Windows.Forms.ComboBox()
        Me.CbxVersteuerungsZeitraum = New System.Windows.Forms.ComboBox()
        Me.CbxVersteuerungsArt = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBoxLizenz = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtVersion = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TxtKundenNr = New System.Windows.Forms.TextBox()
        Me.TxtStand = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TxtPlzOrt = New System.Windows.Forms.TextBox()
        Me.TxtName1 = New System.Windows.Forms.TextBox()
        Me.TxtStrasse = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtName2 = New System.Windows.Forms.TextBox()
        Me.TabPageBasis1 = New System.Windows.Forms.TabPage()
        Me.GrpMeldungen = New System.Windows.Forms.GroupBox()
        Me.ChkMeldungBeiExport = New System.Windows.Forms.CheckBox()
        Me.ChkMeldungBeiImport = New System.Windows.Forms.CheckBox()
        Me.GroupBoxSkip = New System.Windows.Forms.GroupBox()
        Me.ChkSkipSusaSach = New System.Windows.Forms.CheckBox()
        Me.ChkSkipBuchungen = New System.Windows.Forms.CheckBox()
        Me.GrpDatenPfade = New System.Windows.Forms.GroupBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.TxtPathExport = New System.Windows.Forms.TextBox()
        Me.BtnPfadExport = New System.Windows.Forms.Button()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.TxtPathImport = New System.Windows.Forms.TextBox()
        Me.BtnPfadImport = New System.Windows.Forms.Button()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.BtnPfadAkte = New System.Windows.Forms.Button()
        Me.TxtPPathAkteDaten = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.BtnPfadAddison = New System.Windows.Forms.Button()
        Me.TxtPPathAddisonDaten = New System.Windows.Forms.TextBox()
        Me.GrpMandantWJ = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TxtWjBis = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TxtMandant = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TxtWjVon = New System.Windows.Forms.TextBox()
        Me.TabPageSkr = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.DgvSkr = New System.Windows.Forms.DataGridView()
        Me.TabPageHilfs = New System.Windows.Forms.TabPage()
        Me.ChkBoxSkipOpKred = New System.Windows.Forms.CheckBox()
        Me.CbxAusgabeformat = New System.Windows.Forms.ComboBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ChkBoxSkipOpDeb = New System.Windows.Forms.CheckBox()
        Me.GrpProgrammordner = New System.Windows.Forms.GroupBox()
        Me.ChkFolderKrUmleitung = New System.Windows.Forms.CheckBox()
        Me.ChkFolderSkip = New System.Windows.Forms.CheckBox()
        Me.BtnFolderCreate = New System.Windows.Forms.Button()
        Me.GrpAufbereitung = New System.Windows.Forms.GroupBox()
        Me.OptBuchungssatz = New System.Windows.Forms.RadioButton()
        Me.OptKontenblatt = New System.Windows.Forms.RadioButton()
        Me.ChkBoxSkipOpSach = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.OptDokDocuware = New System.Windows.Forms.RadioButton()
        Me.OptDokFilesystem = New System.Windows.Forms.RadioButton()
        Me.OptDokSBA = New System.Windows.Forms.RadioButton()
        Me.ChkBoxSkipSusaKred = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSkipDebitoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSkipSusaDeb = New System.Windows.Forms.CheckBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.OptSteuerJaehrlich = New System.Windows.Forms.RadioButton()
        Me.OptSteuerQuartal = New System.Windows.Forms.RadioButton()
        Me.OptSteuerMonatlich = New System.Windows.Forms.RadioButton()
        Me.ChkBoxSkipKreditoren = New System.Windows.Forms.CheckBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.OptSteuerFrei = New System.Windows.Forms.RadioButton()
        Me.OptSteuerIst = New System.Windows.Forms.RadioButton()
        Me.OptSteuerSoll = New System.Windows.Forms.RadioButton()
        Me.ChkAusgabeAkte = New System.Windows.Forms.CheckBox()
        Me.ChkBoxSkipSachkonten = New System.Windows.Forms.CheckBox()
        Me.ChkAusgabeAddison = New System.Windows.Forms.CheckBox()
        Me.CbxFormatEncoding = New System.Windows.Forms.ComboBox()
        Me.LblUebVerschluesselt = New System.Windows.Forms.Label()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.OptOpNein = New System.Windows.Forms.RadioButton()
        Me.OptOpJa = New System.Windows.Forms.RadioButton()
        Me.GroupBoxSpeichern = New System.Windows.Forms.GroupBox()
        Me.OptAutoSpeichernNein = New System.Windows.Forms.RadioButton()
        Me.OptAutoSpeichernJa = New System.Windows.Forms.RadioButton()
        Me.GrbGrundBuchen = New System.Windows.Forms.GroupBox()
        Me.OptBuchenManuell = New System.Windows.Forms.RadioButton()
        Me.OptBuchenAuto = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ChkVerschluesseltJa = New System.Windows.Forms.CheckBox()
        Me.ChkMergenTiff = New System.Windows.Forms.CheckBox()
        Me.LblHannibalDaten = New System.Windows.Forms.Label()
        Me.ChkVerschluesseltNein = New System.Windows.Forms.CheckBox()
        Me.TxtPathHannibalIDaten = New System.Windows.Forms.TextBox()
        Me.ChkAusgabeCsv = New System.Windows.Forms.CheckBox()
        Me.BtnPfadHannibal = New System.Windows.Forms.Button()
        Me.ChkAusgabeTxt = New System.Windows.Forms.CheckBox()
        Me.ChkAusgabeHannibal = New System.Windows.Forms.CheckBox()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.NeuToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ÖffnenToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.SpeichernToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.TabControl1.SuspendLayout()
        Me.TabPageLizenz.SuspendLayout()
        Me.GrpEinstellungen1.SuspendLayout()
        Me.GroupBoxLizenz.SuspendLayout()
        Me.TabPageBasis1.SuspendLayout()
        Me.GrpMeldungen.SuspendLayout()
        Me.GroupBoxSkip.SuspendLayout()
        Me.GrpDatenPfade.SuspendLayout()
        Me.GrpMandantWJ.SuspendLayout()
        Me.TabPageSkr.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DgvSkr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageHilfs.SuspendLayout()
        Me.GrpProgrammordner.SuspendLayout()
        Me.GrpAufbereitung.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBoxSpeichern.SuspendLayout()
        Me.GrbGrundBuchen.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageLizenz)
        Me.TabControl1.Controls.Add(Me.TabPageBasis1)
        Me.TabControl1.Controls.Add(Me.TabPageSkr)
        Me.TabControl1.Controls.Add(Me.TabPageHilfs)
        Me.TabControl1.Location = New System.Drawing.Point(12, 38)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(829, 325)
        Me.TabControl1.TabIndex = 0
        '
        'TabPageLizenz
        '
        Me.TabPageLizenz.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageLizenz.Controls.Add(Me.GrpEinstellungen1)
        Me.TabPageLizenz.Controls.Add(Me.GroupBoxLizenz)
        Me.TabPageLizenz.Location = New System.Drawing.Point(4, 22)
        Me.TabPageLizenz.Name = "TabPageLizenz"
        Me.TabPageLizenz.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageLizenz.Size = New System.Drawing.Size(821, 299)
        Me.TabPageLizenz.TabIndex = 0
        Me.TabPageLizenz.Text = "Einstellungen"
        '
        'GrpEinstellungen1
        '
        Me.GrpEinstellungen1.Controls.Add(Me.Label20)
        Me.GrpEinstellungen1.Controls.Add(Me.cbxDokumenteBewegen)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxAufbereitung)
        Me.GrpEinstellungen1.Controls.Add(Me.Label17)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxSpeichern)
        Me.GrpEinstellungen1.Controls.Add(Me.Label16)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxOpverwaltung)
        Me.GrpEinstellungen1.Controls.Add(Me.Label15)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxDokumentenAblage)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxVersteuerungsZeitraum)
        Me.GrpEinstellungen1.Controls.Add(Me.CbxVersteuerungsArt)
        Me.GrpEinstellungen1.Controls.Add(Me.Label4)
        Me.GrpEinstellungen1.Controls.Add(Me.Label3)
        Me.GrpEinstellungen1.Controls.Add(Me.Label2)
        Me.GrpEinstellungen1.Location = New System.Drawing.Point(377, 21)
        Me.GrpEinstellungen1.Name = "GrpEinstellungen1"
        Me.GrpEinstellungen1.Size = New System.Drawing.Size(267, 210)
        Me.GrpEinstellungen1.TabIndex = 1
        Me.GrpEinstellungen1.TabStop = False
        Me.GrpEinstellungen1.Text = "Einstellungen Bevorzugt"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(6, 126)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(109, 13)
        Me.Label20.TabIndex = 23
        Me.Label20.Text = "Dokumente bewegen"
        '
        'cbxDokumenteBewegen
        '
        Me.cbxDokumenteBewegen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbxDokumenteBewegen.FormattingEnabled = True
        Me.cbxDokumenteBewegen.Location = New System.Drawing.Point(129, 122)
        Me.cbxDokumenteBewegen.Name = "cbxDokumenteBewegen"
        Me.cbxDokumenteBewegen.Size = New System.Drawing.Size(121, 21)
        Me.cbxDokumenteBewegen.TabIndex = 5
        '
        'CbxAufbereitung
        '
        Me.CbxAufbereitung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxAufbereitung.FormattingEnabled = True
        Me.CbxAufbereitung.Location = New System.Drawing.Point(129, 19)
        Me.CbxAufbereitung.Name = "CbxAufbereitung"
        Me.CbxAufbereitung.Size = New System.Drawing.Size(121, 21)
        Me.CbxAufbereitung.TabIndex = 1
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(6, 22)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(70, 13)
        Me.Label17.TabIndex = 21
        Me.Label17.Text = "Aufbereitung:"
        '
        'CbxSpeichern
        '
        Me.CbxSpeichern.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxSpeichern.FormattingEnabled = True
        Me.CbxSpeichern.Location = New System.Drawing.Point(129, 174)
        Me.CbxSpeichern.Name = "CbxSpeichern"
        Me.CbxSpeichern.Size = New System.Drawing.Size(121, 21)
        Me.CbxSpeichern.TabIndex = 7
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(6, 178)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(58, 13)
        Me.Label16.TabIndex = 19
        Me.Label16.Text = "Speichern:"
        '
        'CbxOpverwaltung
        '
        Me.CbxOpverwaltung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxOpverwaltung.FormattingEnabled = True
        Me.CbxOpverwaltung.Location = New System.Drawing.Point(129, 148)
        Me.CbxOpverwaltung.Name = "CbxOpverwaltung"
        Me.CbxOpverwaltung.Size = New System.Drawing.Size(121, 21)
        Me.CbxOpverwaltung.TabIndex = 6
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(6, 152)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(81, 13)
        Me.Label15.TabIndex = 17
        Me.Label15.Text = "OP-Verwaltung:"
        '
        'CbxDokumentenAblage
        '
        Me.CbxDokumentenAblage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxDokumentenAblage.FormattingEnabled = True
        Me.CbxDokumentenAblage.Location = New System.Drawing.Point(129, 97)
        Me.CbxDokumentenAblage.Name = "CbxDokumentenAblage"
        Me.CbxDokumentenAblage.Size = New System.Drawing.Size(121, 21)
        Me.CbxDokumentenAblage.TabIndex = 4
        '
        'CbxVersteuerungsZeitraum
        '
        Me.CbxVersteuerungsZeitraum.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxVersteuerungsZeitraum.FormattingEnabled = True
        Me.CbxVersteuerungsZeitraum.Location = New System.Drawing.Point(129, 72)
        Me.CbxVersteuerungsZeitraum.Name = "CbxVersteuerungsZeitraum"
        Me.CbxVersteuerungsZeitraum.Size = New System.Drawing.Size(121, 21)
        Me.CbxVersteuerungsZeitraum.TabIndex = 3
        '
        'CbxVersteuerungsArt
        '
        Me.CbxVersteuerungsArt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxVersteuerungsArt.FormattingEnabled = True
        Me.CbxVersteuerungsArt.Location = New System.Drawing.Point(129, 45)
        Me.CbxVersteuerungsArt.Name = "CbxVersteuerungsArt"
        Me.CbxVersteuerungsArt.Size = New System.Drawing.Size(121, 21)
        Me.CbxVersteuerungsArt.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 100)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(103, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Dokumentenablage:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 74)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(117, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Versteuerungszeitraum:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Versteuerungsart:"
        '
        'GroupBoxLizenz
        '
        Me.GroupBoxLizenz.Controls.Add(Me.Label9)
        Me.GroupBoxLizenz.Controls.Add(Me.Label5)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtVersion)
        Me.GroupBoxLizenz.Controls.Add(Me.Label10)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtKundenNr)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtStand)
        Me.GroupBoxLizenz.Controls.Add(Me.Label6)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtPlzOrt)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtName1)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtStrasse)
        Me.GroupBoxLizenz.Controls.Add(Me.Label7)
        Me.GroupBoxLizenz.Controls.Add(Me.Label8)
        Me.GroupBoxLizenz.Controls.Add(Me.TxtName2)
        Me.GroupBoxLizenz.Location = New System.Drawing.Point(21, 21)
        Me.GroupBoxLizenz.Name = "GroupBoxLizenz"
        Me.GroupBoxLizenz.Size = New System.Drawing.Size(292, 210)
        Me.GroupBoxLizenz.TabIndex = 0
        Me.GroupBoxLizenz.TabStop = False
        Me.GroupBoxLizenz.Text = "Lizenz"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 152)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(45, 13)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "Version:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(84, 13)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "Kundennummer:"
        '
        'TxtVersion
        '
        Me.TxtVersion.Location = New System.Drawing.Point(94, 149)
        Me.TxtVersion.Name = "TxtVersion"
        Me.TxtVersion.Size = New System.Drawing.Size(177, 20)
        Me.TxtVersion.TabIndex = 5
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 178)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(38, 13)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "Stand:"
        '
        'TxtKundenNr
        '
        Me.TxtKundenNr.Location = New System.Drawing.Point(94, 19)
        Me.TxtKundenNr.Name = "TxtKundenNr"
        Me.TxtKundenNr.Size = New System.Drawing.Size(177, 20)
        Me.TxtKundenNr.TabIndex = 0
        '
        'TxtStand
        '
        Me.TxtStand.Location = New System.Drawing.Point(94, 175)
        Me.TxtStand.Name = "TxtStand"
        Me.TxtStand.Size = New System.Drawing.Size(177, 20)
        Me.TxtStand.TabIndex = 6
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 126)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Plz / Ort:"
        '
        'TxtPlzOrt
        '
        Me.TxtPlzOrt.Location = New System.Drawing.Point(94, 123)
        Me.TxtPlzOrt.Name = "TxtPlzOrt"
        Me.TxtPlzOrt.Size = New System.Drawing.Size(177, 20)
        Me.TxtPlzOrt.TabIndex = 4
        '
        'TxtName1
        '
        Me.TxtName1.Location = New System.Drawing.Point(94, 45)
        Me.TxtName1.Name = "TxtName1"
        Me.TxtName1.Size = New System.Drawing.Size(177, 20)
        Me.TxtName1.TabIndex = 1
        '
        'TxtStrasse
        '
        Me.TxtStrasse.Location = New System.Drawing.Point(94, 97)
        Me.TxtStrasse.Name = "TxtStrasse"
        Me.TxtStrasse.Size = New System.Drawing.Size(177, 20)
        Me.TxtStrasse.TabIndex = 3
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 100)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(45, 13)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Strasse:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(41, 13)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Kunde:"
        '
        'TxtName2
        '
        Me.TxtName2.Location = New System.Drawing.Point(94, 71)
        Me.TxtName2.Name = "TxtName2"
        Me.TxtName2.Size = New System.Drawing.Size(177, 20)
        Me.TxtName2.TabIndex = 2
        '
        'TabPageBasis1
        '
        Me.TabPageBasis1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageBasis1.Controls.Add(Me.GrpMeldungen)
        Me.TabPageBasis1.Controls.Add(Me.GroupBoxSkip)
        Me.TabPageBasis1.Controls.Add(Me.GrpDatenPfade)
        Me.TabPageBasis1.Controls.Add(Me.GrpMandantWJ)
        Me.TabPageBasis1.Location = New System.Drawing.Point(4, 22)
        Me.TabPageBasis1.Name = "TabPageBasis1"
        Me.TabPageBasis1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageBasis1.Size = New System.Drawing.Size(821, 299)
        Me.TabPageBasis1.TabIndex = 1
        Me.TabPageBasis1.Text = "Erweiterte Einstellungen"
        '
        'GrpMeldungen
        '
        Me.GrpMeldungen.Controls.Add(Me.ChkMeldungBeiExport)
        Me.GrpMeldungen.Controls.Add(Me.ChkMeldungBeiImport)
        Me.GrpMeldungen.Location = New System.Drawing.Point(234, 155)
        Me.GrpMeldungen.Name = "GrpMeldungen"
        Me.GrpMeldungen.Size = New System.Drawing.Size(581, 98)
        Me.GrpMeldungen.TabIndex = 5
        Me.GrpMeldungen.TabStop = False
        Me.GrpMeldungen.Text = "Mandant und Jahr im Exportordner vorhanden"
        '
        'ChkMeldungBeiExport
        '
        Me.ChkMeldungBeiExport.AutoSize = True
        Me.ChkMeldungBeiExport.Location = New System.Drawing.Point(6, 57)
        Me.ChkMeldungBeiExport.Name = "ChkMeldungBeiExport"
        Me.ChkMeldungBeiExport.Size = New System.Drawing.Size(139, 17)
        Me.ChkMeldungBeiExport.TabIndex = 5
        Me.ChkMeldungBeiExport.Text = "Prüfen beim Aufbereiten"
        Me.ChkMeldungBeiExport.UseVisualStyleBackColor = True
        '
        'ChkMeldungBeiImport
        '
        Me.ChkMeldungBeiImport.AutoSize = True
        Me.ChkMeldungBeiImport.Location = New System.Drawing.Point(6, 30)
        Me.ChkMeldungBeiImport.Name = "ChkMeldungBeiImport"
        Me.ChkMeldungBeiImport.Size = New System.Drawing.Size(125, 17)
        Me.ChkMeldungBeiImport.TabIndex = 4
        Me.ChkMeldungBeiImport.Text = "Prüfen beim Einlesen"
        Me.ChkMeldungBeiImport.UseVisualStyleBackColor = True
        '
        'GroupBoxSkip
        '
        Me.GroupBoxSkip.Controls.Add(Me.ChkSkipSusaSach)
        Me.GroupBoxSkip.Controls.Add(Me.ChkSkipBuchungen)
        Me.GroupBoxSkip.Location = New System.Drawing.Point(17, 155)
        Me.GroupBoxSkip.Name = "GroupBoxSkip"
        Me.GroupBoxSkip.Size = New System.Drawing.Size(211, 98)
        Me.GroupBoxSkip.TabIndex = 4
        Me.GroupBoxSkip.TabStop = False
        Me.GroupBoxSkip.Text = "Skipkonten"
        '
        'ChkSkipSusaSach
        '
        Me.ChkSkipSusaSach.AutoSize = True
        Me.ChkSkipSusaSach.Location = New System.Drawing.Point(12, 57)
        Me.ChkSkipSusaSach.Name = "ChkSkipSusaSach"
        Me.ChkSkipSusaSach.Size = New System.Drawing.Size(138, 17)
        Me.ChkSkipSusaSach.TabIndex = 4
        Me.ChkSkipSusaSach.Text = "Saldenliste Sachkonten"
        Me.ChkSkipSusaSach.UseVisualStyleBackColor = True
        '
        'ChkSkipBuchungen
        '
        Me.ChkSkipBuchungen.AutoSize = True
        Me.ChkSkipBuchungen.Location = New System.Drawing.Point(12, 30)
        Me.ChkSkipBuchungen.Name = "ChkSkipBuchungen"
        Me.ChkSkipBuchungen.Size = New System.Drawing.Size(81, 17)
        Me.ChkSkipBuchungen.TabIndex = 3
        Me.ChkSkipBuchungen.Text = "Buchungen"
        Me.ChkSkipBuchungen.UseVisualStyleBackColor = True
        '
        'GrpDatenPfade
        '
        Me.GrpDatenPfade.Controls.Add(Me.Label23)
        Me.GrpDatenPfade.Controls.Add(Me.TxtPathExport)
        Me.GrpDatenPfade.Controls.Add(Me.BtnPfadExport)
        Me.GrpDatenPfade.Controls.Add(Me.Label22)
        Me.GrpDatenPfade.Controls.Add(Me.TxtPathImport)
        Me.GrpDatenPfade.Controls.Add(Me.BtnPfadImport)
        Me.GrpDatenPfade.Controls.Add(Me.Label18)
        Me.GrpDatenPfade.Controls.Add(Me.BtnPfadAkte)
        Me.GrpDatenPfade.Controls.Add(Me.TxtPPathAkteDaten)
        Me.GrpDatenPfade.Controls.Add(Me.Label14)
        Me.GrpDatenPfade.Controls.Add(Me.BtnPfadAddison)
        Me.GrpDatenPfade.Controls.Add(Me.TxtPPathAddisonDaten)
        Me.GrpDatenPfade.Location = New System.Drawing.Point(234, 13)
        Me.GrpDatenPfade.Name = "GrpDatenPfade"
        Me.GrpDatenPfade.Size = New System.Drawing.Size(581, 133)
        Me.GrpDatenPfade.TabIndex = 1
        Me.GrpDatenPfade.TabStop = False
        Me.GrpDatenPfade.Text = "Datenpfade"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(6, 49)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(61, 13)
        Me.Label23.TabIndex = 26
        Me.Label23.Text = "Exportpfad:"
        '
        'TxtPathExport
        '
        Me.TxtPathExport.Location = New System.Drawing.Point(109, 46)
        Me.TxtPathExport.Name = "TxtPathExport"
        Me.TxtPathExport.Size = New System.Drawing.Size(422, 20)
        Me.TxtPathExport.TabIndex = 2
        '
        'BtnPfadExport
        '
        Me.BtnPfadExport.Image = CType(resources.GetObject("BtnPfadExport.Image"), System.Drawing.Image)
        Me.BtnPfadExport.Location = New System.Drawing.Point(537, 44)
        Me.BtnPfadExport.Name = "BtnPfadExport"
        Me.BtnPfadExport.Size = New System.Drawing.Size(29, 23)
        Me.BtnPfadExport.TabIndex = 3
        Me.BtnPfadExport.UseVisualStyleBackColor = True
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(6, 22)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(60, 13)
        Me.Label22.TabIndex = 23
        Me.Label22.Text = "Importpfad:"
        '
        'TxtPathImport
        '
        Me.TxtPathImport.Location = New System.Drawing.Point(109, 19)
        Me.TxtPathImport.Name = "TxtPathImport"
        Me.TxtPathImport.Size = New System.Drawing.Size(422, 20)
        Me.TxtPathImport.TabIndex = 0
        '
        'BtnPfadImport
        '
        Me.BtnPfadImport.Image = CType(resources.GetObject("BtnPfadImport.Image"), System.Drawing.Image)
        Me.BtnPfadImport.Location = New System.Drawing.Point(537, 17)
        Me.BtnPfadImport.Name = "BtnPfadImport"
        Me.BtnPfadImport.Size = New System.Drawing.Size(29, 23)
        Me.BtnPfadImport.TabIndex = 1
        Me.BtnPfadImport.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(6, 103)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(70, 13)
        Me.Label18.TabIndex = 14
        Me.Label18.Text = "AKTE Daten:"
        '
        'BtnPfadAkte
        '
        Me.BtnPfadAkte.Image = CType(resources.GetObject("BtnPfadAkte.Image"), System.Drawing.Image)
        Me.BtnPfadAkte.Location = New System.Drawing.Point(537, 98)
        Me.BtnPfadAkte.Name = "BtnPfadAkte"
        Me.BtnPfadAkte.Size = New System.Drawing.Size(29, 23)
        Me.BtnPfadAkte.TabIndex = 11
        Me.BtnPfadAkte.UseVisualStyleBackColor = True
        '
        'TxtPPathAkteDaten
        '
        Me.TxtPPathAkteDaten.Location = New System.Drawing.Point(109, 100)
        Me.TxtPPathAkteDaten.Name = "TxtPPathAkteDaten"
        Me.TxtPPathAkteDaten.Size = New System.Drawing.Size(422, 20)
        Me.TxtPPathAkteDaten.TabIndex = 10
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(6, 76)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(91, 13)
        Me.Label14.TabIndex = 4
        Me.Label14.Text = "ADDISON Daten:"
        '
        'BtnPfadAddison
        '
        Me.BtnPfadAddison.Image = CType(resources.GetObject("BtnPfadAddison.Image"), System.Drawing.Image)
        Me.BtnPfadAddison.Location = New System.Drawing.Point(537, 71)
        Me.BtnPfadAddison.Name = "BtnPfadAddison"
        Me.BtnPfadAddison.Size = New System.Drawing.Size(29, 23)
        Me.BtnPfadAddison.TabIndex = 9
        Me.BtnPfadAddison.UseVisualStyleBackColor = True
        '
        'TxtPPathAddisonDaten
        '
        Me.TxtPPathAddisonDaten.Location = New System.Drawing.Point(109, 73)
        Me.TxtPPathAddisonDaten.Name = "TxtPPathAddisonDaten"
        Me.TxtPPathAddisonDaten.Size = New System.Drawing.Size(422, 20)
        Me.TxtPPathAddisonDaten.TabIndex = 8
        '
        'GrpMandantWJ
        '
        Me.GrpMandantWJ.Controls.Add(Me.Label13)
        Me.GrpMandantWJ.Controls.Add(Me.TxtWjBis)
        Me.GrpMandantWJ.Controls.Add(Me.Label11)
        Me.GrpMandantWJ.Controls.Add(Me.TxtMandant)
        Me.GrpMandantWJ.Controls.Add(Me.Label12)
        Me.GrpMandantWJ.Controls.Add(Me.TxtWjVon)
        Me.GrpMandantWJ.Location = New System.Drawing.Point(17, 13)
        Me.GrpMandantWJ.Name = "GrpMandantWJ"
        Me.GrpMandantWJ.Size = New System.Drawing.Size(211, 133)
        Me.GrpMandantWJ.TabIndex = 0
        Me.GrpMandantWJ.TabStop = False
        Me.GrpMandantWJ.Text = "Standard-Mandant und WJ"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(11, 77)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(96, 13)
        Me.Label13.TabIndex = 19
        Me.Label13.Text = "Wirtschaftsjahr bis:"
        '
        'TxtWjBis
        '
        Me.TxtWjBis.Location = New System.Drawing.Point(113, 74)
        Me.TxtWjBis.Name = "TxtWjBis"
        Me.TxtWjBis.Size = New System.Drawing.Size(89, 20)
        Me.TxtWjBis.TabIndex = 17
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(11, 23)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(52, 13)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "Mandant:"
        '
        'TxtMandant
        '
        Me.TxtMandant.Location = New System.Drawing.Point(113, 20)
        Me.TxtMandant.Name = "TxtMandant"
        Me.TxtMandant.Size = New System.Drawing.Size(89, 20)
        Me.TxtMandant.TabIndex = 13
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(11, 49)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(101, 13)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "Wirtschaftsjahr von:"
        '
        'TxtWjVon
        '
        Me.TxtWjVon.Location = New System.Drawing.Point(113, 46)
        Me.TxtWjVon.Name = "TxtWjVon"
        Me.TxtWjVon.Size = New System.Drawing.Size(89, 20)
        Me.TxtWjVon.TabIndex = 14
        '
        'TabPageSkr
        '
        Me.TabPageSkr.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageSkr.Controls.Add(Me.GroupBox3)
        Me.TabPageSkr.Location = New System.Drawing.Point(4, 22)
        Me.TabPageSkr.Name = "TabPageSkr"
        Me.TabPageSkr.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageSkr.Size = New System.Drawing.Size(821, 299)
        Me.TabPageSkr.TabIndex = 3
        Me.TabPageSkr.Text = "Kontenrahmen"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.DgvSkr)
        Me.GroupBox3.Location = New System.Drawing.Point(21, 21)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(781, 273)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Kontenrahmen"
        '
        'DgvSkr
        '
        Me.DgvSkr.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        Me.DgvSkr.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvSkr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DgvSkr.Location = New System.Drawing.Point(3, 16)
        Me.DgvSkr.Name = "DgvSkr"
        Me.DgvSkr.Size = New System.Drawing.Size(775, 254)
        Me.DgvSkr.TabIndex = 0
        '
        'TabPageHilfs
        '
        Me.TabPageHilfs.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipOpKred)
        Me.TabPageHilfs.Controls.Add(Me.CbxAusgabeformat)
        Me.TabPageHilfs.Controls.Add(Me.Label19)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipOpDeb)
        Me.TabPageHilfs.Controls.Add(Me.GrpProgrammordner)
        Me.TabPageHilfs.Controls.Add(Me.GrpAufbereitung)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipOpSach)
        Me.TabPageHilfs.Controls.Add(Me.GroupBox4)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipSusaKred)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipDebitoren)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipSusaDeb)
        Me.TabPageHilfs.Controls.Add(Me.GroupBox8)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipKreditoren)
        Me.TabPageHilfs.Controls.Add(Me.GroupBox7)
        Me.TabPageHilfs.Controls.Add(Me.ChkAusgabeAkte)
        Me.TabPageHilfs.Controls.Add(Me.ChkBoxSkipSachkonten)
        Me.TabPageHilfs.Controls.Add(Me.ChkAusgabeAddison)
        Me.TabPageHilfs.Controls.Add(Me.CbxFormatEncoding)
        Me.TabPageHilfs.Controls.Add(Me.LblUebVerschluesselt)
        Me.TabPageHilfs.Controls.Add(Me.GroupBox6)
        Me.TabPageHilfs.Controls.Add(Me.GroupBoxSpeichern)
        Me.TabPageHilfs.Controls.Add(Me.GrbGrundBuchen)
        Me.TabPageHilfs.Controls.Add(Me.Label1)
        Me.TabPageHilfs.Controls.Add(Me.ChkVerschluesseltJa)
        Me.TabPageHilfs.Controls.Add(Me.ChkMergenTiff)
        Me.TabPageHilfs.Controls.Add(Me.LblHannibalDaten)
        Me.TabPageHilfs.Controls.Add(Me.ChkVerschluesseltNein)
        Me.TabPageHilfs.Controls.Add(Me.TxtPathHannibalIDaten)
        Me.TabPageHilfs.Controls.Add(Me.ChkAusgabeCsv)
        Me.TabPageHilfs.Controls.Add(Me.BtnPfadHannibal)
        Me.TabPageHilfs.Controls.Add(Me.ChkAusgabeTxt)
        Me.TabPageHilfs.Controls.Add(Me.ChkAusgabeHannibal)
        Me.TabPageHilfs.Location = New System.Drawing.Point(4, 22)
        Me.TabPageHilfs.Name = "TabPageHilfs"
        Me.TabPageHilfs.Size = New System.Drawing.Size(821, 299)
        Me.TabPageHilfs.TabIndex = 4
        Me.TabPageHilfs.Text = "Hilfspage"
        '
        'ChkBoxSkipOpKred
        '
        Me.ChkBoxSkipOpKred.AutoSize = True
        Me.ChkBoxSkipOpKred.Location = New System.Drawing.Point(419, 136)
        Me.ChkBoxSkipOpKred.Name = "ChkBoxSkipOpKred"
        Me.ChkBoxSkipOpKred.Size = New System.Drawing.Size(91, 17)
        Me.ChkBoxSkipOpKred.TabIndex = 9
        Me.ChkBoxSkipOpKred.Text = "Op Kreditoren"
        Me.ChkBoxSkipOpKred.UseVisualStyleBackColor = True
        '
        'CbxAusgabeformat
        '
        Me.CbxAusgabeformat.FormattingEnabled = True
        Me.CbxAusgabeformat.Location = New System.Drawing.Point(419, 17)
        Me.CbxAusgabeformat.Name = "CbxAusgabeformat"
        Me.CbxAusgabeformat.Size = New System.Drawing.Size(121, 21)
        Me.CbxAusgabeformat.TabIndex = 0
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(296, 20)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(81, 13)
        Me.Label19.TabIndex = 23
        Me.Label19.Text = "Ausgabeformat:"
        '
        'ChkBoxSkipOpDeb
        '
        Me.ChkBoxSkipOpDeb.AutoSize = True
        Me.ChkBoxSkipOpDeb.Location = New System.Drawing.Point(419, 113)
        Me.ChkBoxSkipOpDeb.Name = "ChkBoxSkipOpDeb"
        Me.ChkBoxSkipOpDeb.Size = New System.Drawing.Size(89, 17)
        Me.ChkBoxSkipOpDeb.TabIndex = 8
        Me.ChkBoxSkipOpDeb.Text = "Op Debitoren"
        Me.ChkBoxSkipOpDeb.UseVisualStyleBackColor = True
        '
        'GrpProgrammordner
        '
        Me.GrpProgrammordner.Controls.Add(Me.ChkFolderKrUmleitung)
        Me.GrpProgrammordner.Controls.Add(Me.ChkFolderSkip)
        Me.GrpProgrammordner.Controls.Add(Me.BtnFolderCreate)
        Me.GrpProgrammordner.Location = New System.Drawing.Point(139, 14)
        Me.GrpProgrammordner.Name = "GrpProgrammordner"
        Me.GrpProgrammordner.Size = New System.Drawing.Size(130, 121)
        Me.GrpProgrammordner.TabIndex = 2
        Me.GrpProgrammordner.TabStop = False
        Me.GrpProgrammordner.Text = "Programmordner"
        '
        'ChkFolderKrUmleitung
        '
        Me.ChkFolderKrUmleitung.AutoSize = True
        Me.ChkFolderKrUmleitung.Location = New System.Drawing.Point(9, 47)
        Me.ChkFolderKrUmleitung.Name = "ChkFolderKrUmleitung"
        Me.ChkFolderKrUmleitung.Size = New System.Drawing.Size(83, 17)
        Me.ChkFolderKrUmleitung.TabIndex = 1
        Me.ChkFolderKrUmleitung.Text = "KrUmleitung"
        Me.ChkFolderKrUmleitung.UseVisualStyleBackColor = True
        '
        'ChkFolderSkip
        '
        Me.ChkFolderSkip.AutoSize = True
        Me.ChkFolderSkip.Location = New System.Drawing.Point(9, 22)
        Me.ChkFolderSkip.Name = "ChkFolderSkip"
        Me.ChkFolderSkip.Size = New System.Drawing.Size(80, 17)
        Me.ChkFolderSkip.TabIndex = 0
        Me.ChkFolderSkip.Text = "Skipkonten"
        Me.ChkFolderSkip.UseVisualStyleBackColor = True
        '
        'BtnFolderCreate
        '
        Me.BtnFolderCreate.Location = New System.Drawing.Point(9, 74)
        Me.BtnFolderCreate.Name = "BtnFolderCreate"
        Me.BtnFolderCreate.Size = New System.Drawing.Size(89, 23)
        Me.BtnFolderCreate.TabIndex = 2
        Me.BtnFolderCreate.Text = "Anlegen"
        Me.BtnFolderCreate.UseVisualStyleBackColor = True
        '
        'GrpAufbereitung
        '
        Me.GrpAufbereitung.Controls.Add(Me.OptBuchungssatz)
        Me.GrpAufbereitung.Controls.Add(Me.OptKontenblatt)
        Me.GrpAufbereitung.Location = New System.Drawing.Point(371, 233)
        Me.GrpAufbereitung.Name = "GrpAufbereitung"
        Me.GrpAufbereitung.Size = New System.Drawing.Size(204, 50)
        Me.GrpAufbereitung.TabIndex = 14
        Me.GrpAufbereitung.TabStop = False
        Me.GrpAufbereitung.Text = "Aufbereitung bevorzugt"
        '
        'OptBuchungssatz
        '
        Me.OptBuchungssatz.AutoSize = True
        Me.OptBuchungssatz.Location = New System.Drawing.Point(98, 21)
        Me.OptBuchungssatz.Name = "OptBuchungssatz"
        Me.OptBuchungssatz.Size = New System.Drawing.Size(92, 17)
        Me.OptBuchungssatz.TabIndex = 15
        Me.OptBuchungssatz.TabStop = True
        Me.OptBuchungssatz.Text = "Buchungssatz"
        Me.OptBuchungssatz.UseVisualStyleBackColor = True
        '
        'OptKontenblatt
        '
        Me.OptKontenblatt.AutoSize = True
        Me.OptKontenblatt.Location = New System.Drawing.Point(6, 21)
        Me.OptKontenblatt.Name = "OptKontenblatt"
        Me.OptKontenblatt.Size = New System.Drawing.Size(79, 17)
        Me.OptKontenblatt.TabIndex = 14
        Me.OptKontenblatt.TabStop = True
        Me.OptKontenblatt.Text = "Kontenblatt"
        Me.OptKontenblatt.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipOpSach
        '
        Me.ChkBoxSkipOpSach.AutoSize = True
        Me.ChkBoxSkipOpSach.Location = New System.Drawing.Point(419, 90)
        Me.ChkBoxSkipOpSach.Name = "ChkBoxSkipOpSach"
        Me.ChkBoxSkipOpSach.Size = New System.Drawing.Size(101, 17)
        Me.ChkBoxSkipOpSach.TabIndex = 7
        Me.ChkBoxSkipOpSach.Text = "Op Sachkonten"
        Me.ChkBoxSkipOpSach.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.OptDokDocuware)
        Me.GroupBox4.Controls.Add(Me.OptDokFilesystem)
        Me.GroupBox4.Controls.Add(Me.OptDokSBA)
        Me.GroupBox4.Location = New System.Drawing.Point(609, 186)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(120, 92)
        Me.GroupBox4.TabIndex = 2
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Dokumentenablage"
        '
        'OptDokDocuware
        '
        Me.OptDokDocuware.AutoSize = True
        Me.OptDokDocuware.Location = New System.Drawing.Point(11, 43)
        Me.OptDokDocuware.Name = "OptDokDocuware"
        Me.OptDokDocuware.Size = New System.Drawing.Size(77, 17)
        Me.OptDokDocuware.TabIndex = 1
        Me.OptDokDocuware.TabStop = True
        Me.OptDokDocuware.Text = "DocuWare"
        Me.OptDokDocuware.UseVisualStyleBackColor = True
        '
        'OptDokFilesystem
        '
        Me.OptDokFilesystem.AutoSize = True
        Me.OptDokFilesystem.Location = New System.Drawing.Point(11, 66)
        Me.OptDokFilesystem.Name = "OptDokFilesystem"
        Me.OptDokFilesystem.Size = New System.Drawing.Size(73, 17)
        Me.OptDokFilesystem.TabIndex = 2
        Me.OptDokFilesystem.TabStop = True
        Me.OptDokFilesystem.Text = "Filesystem"
        Me.OptDokFilesystem.UseVisualStyleBackColor = True
        '
        'OptDokSBA
        '
        Me.OptDokSBA.AutoSize = True
        Me.OptDokSBA.Location = New System.Drawing.Point(11, 20)
        Me.OptDokSBA.Name = "OptDokSBA"
        Me.OptDokSBA.Size = New System.Drawing.Size(46, 17)
        Me.OptDokSBA.TabIndex = 0
        Me.OptDokSBA.TabStop = True
        Me.OptDokSBA.Text = "SBA"
        Me.OptDokSBA.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipSusaKred
        '
        Me.ChkBoxSkipSusaKred.AutoSize = True
        Me.ChkBoxSkipSusaKred.Location = New System.Drawing.Point(419, 67)
        Me.ChkBoxSkipSusaKred.Name = "ChkBoxSkipSusaKred"
        Me.ChkBoxSkipSusaKred.Size = New System.Drawing.Size(128, 17)
        Me.ChkBoxSkipSusaKred.TabIndex = 6
        Me.ChkBoxSkipSusaKred.Text = "Saldenliste Kreditoren"
        Me.ChkBoxSkipSusaKred.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipDebitoren
        '
        Me.ChkBoxSkipDebitoren.AutoSize = True
        Me.ChkBoxSkipDebitoren.Location = New System.Drawing.Point(299, 39)
        Me.ChkBoxSkipDebitoren.Name = "ChkBoxSkipDebitoren"
        Me.ChkBoxSkipDebitoren.Size = New System.Drawing.Size(72, 17)
        Me.ChkBoxSkipDebitoren.TabIndex = 0
        Me.ChkBoxSkipDebitoren.Text = "Debitoren"
        Me.ChkBoxSkipDebitoren.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipSusaDeb
        '
        Me.ChkBoxSkipSusaDeb.AutoSize = True
        Me.ChkBoxSkipSusaDeb.Location = New System.Drawing.Point(419, 44)
        Me.ChkBoxSkipSusaDeb.Name = "ChkBoxSkipSusaDeb"
        Me.ChkBoxSkipSusaDeb.Size = New System.Drawing.Size(126, 17)
        Me.ChkBoxSkipSusaDeb.TabIndex = 5
        Me.ChkBoxSkipSusaDeb.Text = "Saldenliste Debitoren"
        Me.ChkBoxSkipSusaDeb.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.OptSteuerJaehrlich)
        Me.GroupBox8.Controls.Add(Me.OptSteuerQuartal)
        Me.GroupBox8.Controls.Add(Me.OptSteuerMonatlich)
        Me.GroupBox8.Location = New System.Drawing.Point(609, 92)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(120, 88)
        Me.GroupBox8.TabIndex = 3
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Versteuerungszeitraum"
        '
        'OptSteuerJaehrlich
        '
        Me.OptSteuerJaehrlich.AutoSize = True
        Me.OptSteuerJaehrlich.Location = New System.Drawing.Point(9, 61)
        Me.OptSteuerJaehrlich.Name = "OptSteuerJaehrlich"
        Me.OptSteuerJaehrlich.Size = New System.Drawing.Size(61, 17)
        Me.OptSteuerJaehrlich.TabIndex = 11
        Me.OptSteuerJaehrlich.TabStop = True
        Me.OptSteuerJaehrlich.Text = "Jährlich"
        Me.OptSteuerJaehrlich.UseVisualStyleBackColor = True
        '
        'OptSteuerQuartal
        '
        Me.OptSteuerQuartal.AutoSize = True
        Me.OptSteuerQuartal.Location = New System.Drawing.Point(9, 38)
        Me.OptSteuerQuartal.Name = "OptSteuerQuartal"
        Me.OptSteuerQuartal.Size = New System.Drawing.Size(59, 17)
        Me.OptSteuerQuartal.TabIndex = 10
        Me.OptSteuerQuartal.TabStop = True
        Me.OptSteuerQuartal.Text = "Quartal"
        Me.OptSteuerQuartal.UseVisualStyleBackColor = True
        '
        'OptSteuerMonatlich
        '
        Me.OptSteuerMonatlich.AutoSize = True
        Me.OptSteuerMonatlich.Location = New System.Drawing.Point(9, 15)
        Me.OptSteuerMonatlich.Name = "OptSteuerMonatlich"
        Me.OptSteuerMonatlich.Size = New System.Drawing.Size(71, 17)
        Me.OptSteuerMonatlich.TabIndex = 9
        Me.OptSteuerMonatlich.TabStop = True
        Me.OptSteuerMonatlich.Text = "Monatlich"
        Me.OptSteuerMonatlich.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipKreditoren
        '
        Me.ChkBoxSkipKreditoren.AutoSize = True
        Me.ChkBoxSkipKreditoren.Location = New System.Drawing.Point(299, 62)
        Me.ChkBoxSkipKreditoren.Name = "ChkBoxSkipKreditoren"
        Me.ChkBoxSkipKreditoren.Size = New System.Drawing.Size(74, 17)
        Me.ChkBoxSkipKreditoren.TabIndex = 1
        Me.ChkBoxSkipKreditoren.Text = "Kreditoren"
        Me.ChkBoxSkipKreditoren.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.OptSteuerFrei)
        Me.GroupBox7.Controls.Add(Me.OptSteuerIst)
        Me.GroupBox7.Controls.Add(Me.OptSteuerSoll)
        Me.GroupBox7.Location = New System.Drawing.Point(609, 17)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(120, 69)
        Me.GroupBox7.TabIndex = 2
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Versteuerungsart"
        '
        'OptSteuerFrei
        '
        Me.OptSteuerFrei.AutoSize = True
        Me.OptSteuerFrei.Location = New System.Drawing.Point(14, 42)
        Me.OptSteuerFrei.Name = "OptSteuerFrei"
        Me.OptSteuerFrei.Size = New System.Drawing.Size(42, 17)
        Me.OptSteuerFrei.TabIndex = 8
        Me.OptSteuerFrei.TabStop = True
        Me.OptSteuerFrei.Text = "Frei"
        Me.OptSteuerFrei.UseVisualStyleBackColor = True
        '
        'OptSteuerIst
        '
        Me.OptSteuerIst.AutoSize = True
        Me.OptSteuerIst.Location = New System.Drawing.Point(72, 19)
        Me.OptSteuerIst.Name = "OptSteuerIst"
        Me.OptSteuerIst.Size = New System.Drawing.Size(36, 17)
        Me.OptSteuerIst.TabIndex = 7
        Me.OptSteuerIst.TabStop = True
        Me.OptSteuerIst.Text = "Ist"
        Me.OptSteuerIst.UseVisualStyleBackColor = True
        '
        'OptSteuerSoll
        '
        Me.OptSteuerSoll.AutoSize = True
        Me.OptSteuerSoll.Location = New System.Drawing.Point(14, 19)
        Me.OptSteuerSoll.Name = "OptSteuerSoll"
        Me.OptSteuerSoll.Size = New System.Drawing.Size(42, 17)
        Me.OptSteuerSoll.TabIndex = 6
        Me.OptSteuerSoll.TabStop = True
        Me.OptSteuerSoll.Text = "Soll"
        Me.OptSteuerSoll.UseVisualStyleBackColor = True
        '
        'ChkAusgabeAkte
        '
        Me.ChkAusgabeAkte.AutoSize = True
        Me.ChkAusgabeAkte.Location = New System.Drawing.Point(245, 202)
        Me.ChkAusgabeAkte.Name = "ChkAusgabeAkte"
        Me.ChkAusgabeAkte.Size = New System.Drawing.Size(86, 17)
        Me.ChkAusgabeAkte.TabIndex = 2
        Me.ChkAusgabeAkte.Text = "AKTE / DALTETEC"
        Me.ChkAusgabeAkte.UseVisualStyleBackColor = True
        '
        'ChkBoxSkipSachkonten
        '
        Me.ChkBoxSkipSachkonten.AutoSize = True
        Me.ChkBoxSkipSachkonten.Location = New System.Drawing.Point(299, 85)
        Me.ChkBoxSkipSachkonten.Name = "ChkBoxSkipSachkonten"
        Me.ChkBoxSkipSachkonten.Size = New System.Drawing.Size(84, 17)
        Me.ChkBoxSkipSachkonten.TabIndex = 2
        Me.ChkBoxSkipSachkonten.Text = "Sachkonten"
        Me.ChkBoxSkipSachkonten.UseVisualStyleBackColor = True
        '
        'ChkAusgabeAddison
        '
        Me.ChkAusgabeAddison.AutoSize = True
        Me.ChkAusgabeAddison.Location = New System.Drawing.Point(245, 177)
        Me.ChkAusgabeAddison.Name = "ChkAusgabeAddison"
        Me.ChkAusgabeAddison.Size = New System.Drawing.Size(75, 17)
        Me.ChkAusgabeAddison.TabIndex = 1
        Me.ChkAusgabeAddison.Text = "ADDISON"
        Me.ChkAusgabeAddison.UseVisualStyleBackColor = True
        '
        'CbxFormatEncoding
        '
        Me.CbxFormatEncoding.FormattingEnabled = True
        Me.CbxFormatEncoding.Location = New System.Drawing.Point(101, 256)
        Me.CbxFormatEncoding.Name = "CbxFormatEncoding"
        Me.CbxFormatEncoding.Size = New System.Drawing.Size(67, 21)
        Me.CbxFormatEncoding.TabIndex = 6
        '
        'LblUebVerschluesselt
        '
        Me.LblUebVerschluesselt.AutoSize = True
        Me.LblUebVerschluesselt.Location = New System.Drawing.Point(3, 14)
        Me.LblUebVerschluesselt.Name = "LblUebVerschluesselt"
        Me.LblUebVerschluesselt.Size = New System.Drawing.Size(75, 13)
        Me.LblUebVerschluesselt.TabIndex = 13
        Me.LblUebVerschluesselt.Text = "Verschlüsselt?"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.OptOpNein)
        Me.GroupBox6.Controls.Add(Me.OptOpJa)
        Me.GroupBox6.Location = New System.Drawing.Point(245, 233)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(112, 50)
        Me.GroupBox6.TabIndex = 1
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Op-Verwaltung"
        '
        'OptOpNein
        '
        Me.OptOpNein.AutoSize = True
        Me.OptOpNein.Location = New System.Drawing.Point(56, 19)
        Me.OptOpNein.Name = "OptOpNein"
        Me.OptOpNein.Size = New System.Drawing.Size(47, 17)
        Me.OptOpNein.TabIndex = 5
        Me.OptOpNein.TabStop = True
        Me.OptOpNein.Text = "Nein"
        Me.OptOpNein.UseVisualStyleBackColor = True
        '
        'OptOpJa
        '
        Me.OptOpJa.AutoSize = True
        Me.OptOpJa.Location = New System.Drawing.Point(14, 19)
        Me.OptOpJa.Name = "OptOpJa"
        Me.OptOpJa.Size = New System.Drawing.Size(36, 17)
        Me.OptOpJa.TabIndex = 4
        Me.OptOpJa.TabStop = True
        Me.OptOpJa.Text = "Ja"
        Me.OptOpJa.UseVisualStyleBackColor = True
        '
        'GroupBoxSpeichern
        '
        Me.GroupBoxSpeichern.Controls.Add(Me.OptAutoSpeichernNein)
        Me.GroupBoxSpeichern.Controls.Add(Me.OptAutoSpeichernJa)
        Me.GroupBoxSpeichern.Location = New System.Drawing.Point(371, 177)
        Me.GroupBoxSpeichern.Name = "GroupBoxSpeichern"
        Me.GroupBoxSpeichern.Size = New System.Drawing.Size(204, 50)
        Me.GroupBoxSpeichern.TabIndex = 4
        Me.GroupBoxSpeichern.TabStop = False
        Me.GroupBoxSpeichern.Text = "Speichern"
        '
        'OptAutoSpeichernNein
        '
        Me.OptAutoSpeichernNein.AutoSize = True
        Me.OptAutoSpeichernNein.Location = New System.Drawing.Point(98, 21)
        Me.OptAutoSpeichernNein.Name = "OptAutoSpeichernNein"
        Me.OptAutoSpeichernNein.Size = New System.Drawing.Size(62, 17)
        Me.OptAutoSpeichernNein.TabIndex = 1
        Me.OptAutoSpeichernNein.TabStop = True
        Me.OptAutoSpeichernNein.Text = "Manuell"
        Me.OptAutoSpeichernNein.UseVisualStyleBackColor = True
        '
        'OptAutoSpeichernJa
        '
        Me.OptAutoSpeichernJa.AutoSize = True
        Me.OptAutoSpeichernJa.Location = New System.Drawing.Point(9, 21)
        Me.OptAutoSpeichernJa.Name = "OptAutoSpeichernJa"
        Me.OptAutoSpeichernJa.Size = New System.Drawing.Size(83, 17)
        Me.OptAutoSpeichernJa.TabIndex = 0
        Me.OptAutoSpeichernJa.TabStop = True
        Me.OptAutoSpeichernJa.Text = "Automatisch"
        Me.OptAutoSpeichernJa.UseVisualStyleBackColor = True
        '
        'GrbGrundBuchen
        '
        Me.GrbGrundBuchen.Controls.Add(Me.OptBuchenManuell)
        Me.GrbGrundBuchen.Controls.Add(Me.OptBuchenAuto)
        Me.GrbGrundBuchen.Location = New System.Drawing.Point(93, 141)
        Me.GrbGrundBuchen.Name = "GrbGrundBuchen"
        Me.GrbGrundBuchen.Size = New System.Drawing.Size(135, 48)
        Me.GrbGrundBuchen.TabIndex = 5
        Me.GrbGrundBuchen.TabStop = False
        Me.GrbGrundBuchen.Text = "Verbuchen"
        '
        'OptBuchenManuell
        '
        Me.OptBuchenManuell.AutoSize = True
        Me.OptBuchenManuell.Location = New System.Drawing.Point(63, 22)
        Me.OptBuchenManuell.Name = "OptBuchenManuell"
        Me.OptBuchenManuell.Size = New System.Drawing.Size(62, 17)
        Me.OptBuchenManuell.TabIndex = 4
        Me.OptBuchenManuell.TabStop = True
        Me.OptBuchenManuell.Text = "Manuell"
        Me.OptBuchenManuell.UseVisualStyleBackColor = True
        '
        'OptBuchenAuto
        '
        Me.OptBuchenAuto.AutoSize = True
        Me.OptBuchenAuto.Location = New System.Drawing.Point(10, 22)
        Me.OptBuchenAuto.Name = "OptBuchenAuto"
        Me.OptBuchenAuto.Size = New System.Drawing.Size(47, 17)
        Me.OptBuchenAuto.TabIndex = 3
        Me.OptBuchenAuto.TabStop = True
        Me.OptBuchenAuto.Text = "Auto"
        Me.OptBuchenAuto.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 261)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "Zeichensatz"
        '
        'ChkVerschluesseltJa
        '
        Me.ChkVerschluesseltJa.AutoSize = True
        Me.ChkVerschluesseltJa.Location = New System.Drawing.Point(6, 39)
        Me.ChkVerschluesseltJa.Name = "ChkVerschluesseltJa"
        Me.ChkVerschluesseltJa.Size = New System.Drawing.Size(37, 17)
        Me.ChkVerschluesseltJa.TabIndex = 14
        Me.ChkVerschluesseltJa.Text = "Ja"
        Me.ChkVerschluesseltJa.UseVisualStyleBackColor = True
        '
        'ChkMergenTiff
        '
        Me.ChkMergenTiff.AutoSize = True
        Me.ChkMergenTiff.Location = New System.Drawing.Point(6, 70)
        Me.ChkMergenTiff.Name = "ChkMergenTiff"
        Me.ChkMergenTiff.Size = New System.Drawing.Size(80, 17)
        Me.ChkMergenTiff.TabIndex = 4
        Me.ChkMergenTiff.Text = "Tiff Mergen"
        Me.ChkMergenTiff.UseVisualStyleBackColor = True
        '
        'LblHannibalDaten
        '
        Me.LblHannibalDaten.AutoSize = True
        Me.LblHannibalDaten.Location = New System.Drawing.Point(13, 228)
        Me.LblHannibalDaten.Name = "LblHannibalDaten"
        Me.LblHannibalDaten.Size = New System.Drawing.Size(84, 13)
        Me.LblHannibalDaten.TabIndex = 7
        Me.LblHannibalDaten.Text = "Hannibal Daten:"
        '
        'ChkVerschluesseltNein
        '
        Me.ChkVerschluesseltNein.AutoSize = True
        Me.ChkVerschluesseltNein.Location = New System.Drawing.Point(43, 38)
        Me.ChkVerschluesseltNein.Name = "ChkVerschluesseltNein"
        Me.ChkVerschluesseltNein.Size = New System.Drawing.Size(48, 17)
        Me.ChkVerschluesseltNein.TabIndex = 15
        Me.ChkVerschluesseltNein.Text = "Nein"
        Me.ChkVerschluesseltNein.UseVisualStyleBackColor = True
        '
        'TxtPathHannibalIDaten
        '
        Me.TxtPathHannibalIDaten.Location = New System.Drawing.Point(103, 224)
        Me.TxtPathHannibalIDaten.Name = "TxtPathHannibalIDaten"
        Me.TxtPathHannibalIDaten.Size = New System.Drawing.Size(60, 20)
        Me.TxtPathHannibalIDaten.TabIndex = 16
        '
        'ChkAusgabeCsv
        '
        Me.ChkAusgabeCsv.AutoSize = True
        Me.ChkAusgabeCsv.Location = New System.Drawing.Point(6, 130)
        Me.ChkAusgabeCsv.Name = "ChkAusgabeCsv"
        Me.ChkAusgabeCsv.Size = New System.Drawing.Size(43, 17)
        Me.ChkAusgabeCsv.TabIndex = 4
        Me.ChkAusgabeCsv.Text = "csv"
        Me.ChkAusgabeCsv.UseVisualStyleBackColor = True
        '
        'BtnPfadHannibal
        '
        Me.BtnPfadHannibal.Location = New System.Drawing.Point(178, 224)
        Me.BtnPfadHannibal.Name = "BtnPfadHannibal"
        Me.BtnPfadHannibal.Size = New System.Drawing.Size(29, 23)
        Me.BtnPfadHannibal.TabIndex = 17
        Me.BtnPfadHannibal.Text = "..."
        Me.BtnPfadHannibal.UseVisualStyleBackColor = True
        '
        'ChkAusgabeTxt
        '
        Me.ChkAusgabeTxt.AutoSize = True
        Me.ChkAusgabeTxt.Location = New System.Drawing.Point(6, 154)
        Me.ChkAusgabeTxt.Name = "ChkAusgabeTxt"
        Me.ChkAusgabeTxt.Size = New System.Drawing.Size(37, 17)
        Me.ChkAusgabeTxt.TabIndex = 5
        Me.ChkAusgabeTxt.Text = "txt"
        Me.ChkAusgabeTxt.UseVisualStyleBackColor = True
        '
        'ChkAusgabeHannibal
        '
        Me.ChkAusgabeHannibal.AutoSize = True
        Me.ChkAusgabeHannibal.Location = New System.Drawing.Point(6, 107)
        Me.ChkAusgabeHannibal.Name = "ChkAusgabeHannibal"
        Me.ChkAusgabeHannibal.Size = New System.Drawing.Size(68, 17)
        Me.ChkAusgabeHannibal.TabIndex = 3
        Me.ChkAusgabeHannibal.Text = "Hannibal"
        Me.ChkAusgabeHannibal.UseVisualStyleBackColor = True
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripButton, Me.ÖffnenToolStripButton, Me.SpeichernToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(847, 25)
        Me.ToolStrip1.TabIndex = 3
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
        'ÖffnenToolStripButton
        '
        Me.ÖffnenToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ÖffnenToolStripButton.Image = CType(resources.GetObject("ÖffnenToolStripButton.Image"), System.Drawing.Image)
        Me.ÖffnenToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ÖffnenToolStripButton.Name = "ÖffnenToolStripButton"
        Me.ÖffnenToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.ÖffnenToolStripButton.Text = "Ö&ffnen"
        '
        'SpeichernToolStripButton
        '
        Me.SpeichernToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SpeichernToolStripButton.Image = CType(resources.GetObject("SpeichernToolStripButton.Image"), System.Drawing.Image)
        Me.SpeichernToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SpeichernToolStripButton.Name = "SpeichernToolStripButton"
        Me.SpeichernToolStripButton.Size = New System.Drawing.Size(23, 22)
        Me.SpeichernToolStripButton.Text = "&Speichern"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(847, 371)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.TabControl1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"
        Me.TopMost = True
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageLizenz.ResumeLayout(False)
        Me.GrpEinstellungen1.ResumeLayout(False)
        Me.GrpEinstellungen1.PerformLayout()
        Me.GroupBoxLizenz.ResumeLayout(False)
        Me.GroupBoxLizenz.PerformLayout()
        Me.TabPageBasis1.ResumeLayout(False)
        Me.GrpMeldungen.ResumeLayout(False)
        Me.GrpMeldungen.PerformLayout()
        Me.GroupBoxSkip.ResumeLayout(False)
        Me.GroupBoxSkip.PerformLayout()
        Me.GrpDatenPfade.ResumeLayout(False)
        Me.GrpDatenPfade.PerformLayout()
        Me.GrpMandantWJ.ResumeLayout(False)
        Me.GrpMandantWJ.PerformLayout()
        Me.TabPageSkr.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.DgvSkr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageHilfs.ResumeLayout(False)
        Me.TabPageHilfs.PerformLayout()
        Me.GrpProgrammordner.ResumeLayout(False)
        Me.GrpProgrammordner.PerformLayout()
        Me.GrpAufbereitung.ResumeLayout(False)
        Me.GrpAufbereitung.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBoxSpeichern.ResumeLayout(False)
        Me.GroupBoxSpeichern.PerformLayout()
        Me.GrbGrundBuchen.ResumeLayout(False)
        Me.GrbGrundBuchen.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
