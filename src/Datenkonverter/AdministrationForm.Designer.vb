<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdministrationForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AdministrationForm))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageLizenz = New System.Windows.Forms.TabPage()
        Me.GrpMeldungen = New System.Windows.Forms.GroupBox()
        Me.ChkMeldungBeiExport = New System.Windows.Forms.CheckBox()
        Me.ChkMeldungBeiImport = New System.Windows.Forms.CheckBox()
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
        Me.GroupBoxSkip = New System.Windows.Forms.GroupBox()
        Me.ChkSkipSusaSach = New System.Windows.Forms.CheckBox()
        Me.ChkSkipBuchungen = New System.Windows.Forms.CheckBox()
        Me.TabPageSkr = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.DgvSkr = New System.Windows.Forms.DataGridView()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.NeuToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.ÖffnenToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.SpeichernToolStripButton = New System.Windows.Forms.ToolStripButton()
        Me.TabControl1.SuspendLayout()
        Me.TabPageLizenz.SuspendLayout()
        Me.GrpMeldungen.SuspendLayout()
        Me.GrpEinstellungen1.SuspendLayout()
        Me.GroupBoxLizenz.SuspendLayout()
        Me.GroupBoxSkip.SuspendLayout()
        Me.TabPageSkr.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DgvSkr, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageLizenz)
        Me.TabControl1.Controls.Add(Me.TabPageSkr)
        Me.TabControl1.Location = New System.Drawing.Point(12, 35)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(829, 331)
        Me.TabControl1.TabIndex = 1
        '
        'TabPageLizenz
        '
        Me.TabPageLizenz.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageLizenz.Controls.Add(Me.GrpMeldungen)
        Me.TabPageLizenz.Controls.Add(Me.GrpEinstellungen1)
        Me.TabPageLizenz.Controls.Add(Me.GroupBoxLizenz)
        Me.TabPageLizenz.Controls.Add(Me.GroupBoxSkip)
        Me.TabPageLizenz.Location = New System.Drawing.Point(4, 22)
        Me.TabPageLizenz.Name = "TabPageLizenz"
        Me.TabPageLizenz.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageLizenz.Size = New System.Drawing.Size(821, 305)
        Me.TabPageLizenz.TabIndex = 0
        Me.TabPageLizenz.Text = "Einstellungen"
        '
        'GrpMeldungen
        '
        Me.GrpMeldungen.Controls.Add(Me.ChkMeldungBeiExport)
        Me.GrpMeldungen.Controls.Add(Me.ChkMeldungBeiImport)
        Me.GrpMeldungen.Location = New System.Drawing.Point(575, 133)
        Me.GrpMeldungen.Name = "GrpMeldungen"
        Me.GrpMeldungen.Size = New System.Drawing.Size(240, 98)
        Me.GrpMeldungen.TabIndex = 5
        Me.GrpMeldungen.TabStop = False
        Me.GrpMeldungen.Text = "Mandant und Jahr im Exportordner vorhanden"
        '
        'ChkMeldungBeiExport
        '
        Me.ChkMeldungBeiExport.AutoSize = True
        Me.ChkMeldungBeiExport.Location = New System.Drawing.Point(12, 57)
        Me.ChkMeldungBeiExport.Name = "ChkMeldungBeiExport"
        Me.ChkMeldungBeiExport.Size = New System.Drawing.Size(139, 17)
        Me.ChkMeldungBeiExport.TabIndex = 5
        Me.ChkMeldungBeiExport.Text = "Prüfen beim Aufbereiten"
        Me.ChkMeldungBeiExport.UseVisualStyleBackColor = True
        '
        'ChkMeldungBeiImport
        '
        Me.ChkMeldungBeiImport.AutoSize = True
        Me.ChkMeldungBeiImport.Location = New System.Drawing.Point(12, 28)
        Me.ChkMeldungBeiImport.Name = "ChkMeldungBeiImport"
        Me.ChkMeldungBeiImport.Size = New System.Drawing.Size(125, 17)
        Me.ChkMeldungBeiImport.TabIndex = 4
        Me.ChkMeldungBeiImport.Text = "Prüfen beim Einlesen"
        Me.ChkMeldungBeiImport.UseVisualStyleBackColor = True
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
        Me.GrpEinstellungen1.Location = New System.Drawing.Point(287, 21)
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
        Me.GroupBoxLizenz.Size = New System.Drawing.Size(241, 210)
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
        Me.TxtVersion.Size = New System.Drawing.Size(135, 20)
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
        Me.TxtKundenNr.Size = New System.Drawing.Size(135, 20)
        Me.TxtKundenNr.TabIndex = 0
        '
        'TxtStand
        '
        Me.TxtStand.Location = New System.Drawing.Point(94, 175)
        Me.TxtStand.Name = "TxtStand"
        Me.TxtStand.Size = New System.Drawing.Size(135, 20)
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
        Me.TxtPlzOrt.Size = New System.Drawing.Size(135, 20)
        Me.TxtPlzOrt.TabIndex = 4
        '
        'TxtName1
        '
        Me.TxtName1.Location = New System.Drawing.Point(94, 45)
        Me.TxtName1.Name = "TxtName1"
        Me.TxtName1.Size = New System.Drawing.Size(135, 20)
        Me.TxtName1.TabIndex = 1
        '
        'TxtStrasse
        '
        Me.TxtStrasse.Location = New System.Drawing.Point(94, 97)
        Me.TxtStrasse.Name = "TxtStrasse"
        Me.TxtStrasse.Size = New System.Drawing.Size(135, 20)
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
        Me.TxtName2.Size = New System.Drawing.Size(135, 20)
        Me.TxtName2.TabIndex = 2
        '
        'GroupBoxSkip
        '
        Me.GroupBoxSkip.Controls.Add(Me.ChkSkipSusaSach)
        Me.GroupBoxSkip.Controls.Add(Me.ChkSkipBuchungen)
        Me.GroupBoxSkip.Location = New System.Drawing.Point(575, 21)
        Me.GroupBoxSkip.Name = "GroupBoxSkip"
        Me.GroupBoxSkip.Size = New System.Drawing.Size(240, 98)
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
        'TabPageSkr
        '
        Me.TabPageSkr.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TabPageSkr.Controls.Add(Me.GroupBox3)
        Me.TabPageSkr.Location = New System.Drawing.Point(4, 22)
        Me.TabPageSkr.Name = "TabPageSkr"
        Me.TabPageSkr.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageSkr.Size = New System.Drawing.Size(821, 305)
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
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NeuToolStripButton, Me.ÖffnenToolStripButton, Me.SpeichernToolStripButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(850, 25)
        Me.ToolStrip1.TabIndex = 4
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
        'AdministrationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(850, 374)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.TabControl1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AdministrationForm"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Administration"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPageLizenz.ResumeLayout(False)
        Me.GrpMeldungen.ResumeLayout(False)
        Me.GrpMeldungen.PerformLayout()
        Me.GrpEinstellungen1.ResumeLayout(False)
        Me.GrpEinstellungen1.PerformLayout()
        Me.GroupBoxLizenz.ResumeLayout(False)
        Me.GroupBoxLizenz.PerformLayout()
        Me.GroupBoxSkip.ResumeLayout(False)
        Me.GroupBoxSkip.PerformLayout()
        Me.TabPageSkr.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.DgvSkr, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPageLizenz As System.Windows.Forms.TabPage
    Friend WithEvents GrpMeldungen As System.Windows.Forms.GroupBox
    Friend WithEvents ChkMeldungBeiExport As System.Windows.Forms.CheckBox
    Friend WithEvents ChkMeldungBeiImport As System.Windows.Forms.CheckBox
    Friend WithEvents GrpEinstellungen1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents cbxDokumenteBewegen As System.Windows.Forms.ComboBox
    Friend WithEvents CbxAufbereitung As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents CbxSpeichern As System.Windows.Forms.ComboBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents CbxOpverwaltung As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents CbxDokumentenAblage As System.Windows.Forms.ComboBox
    Friend WithEvents CbxVersteuerungsZeitraum As System.Windows.Forms.ComboBox
    Friend WithEvents CbxVersteuerungsArt As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxLizenz As System.Windows.Forms.GroupBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TxtVersion As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TxtKundenNr As System.Windows.Forms.TextBox
    Friend WithEvents TxtStand As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TxtPlzOrt As System.Windows.Forms.TextBox
    Friend WithEvents TxtName1 As System.Windows.Forms.TextBox
    Friend WithEvents TxtStrasse As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TxtName2 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBoxSkip As System.Windows.Forms.GroupBox
    Friend WithEvents ChkSkipSusaSach As System.Windows.Forms.CheckBox
    Friend WithEvents ChkSkipBuchungen As System.Windows.Forms.CheckBox
    Friend WithEvents TabPageSkr As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DgvSkr As System.Windows.Forms.DataGridView
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents NeuToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ÖffnenToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SpeichernToolStripButton As System.Windows.Forms.ToolStripButton
End Class
