Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        ToolStrip1 = New System.Windows.Forms.ToolStrip()
        tsBtnNeu = New System.Windows.Forms.ToolStripButton()
        ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        tsBtnSpeichern = New System.Windows.Forms.ToolStripButton()
        toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        tsBtnFolderUmleitung = New System.Windows.Forms.ToolStripButton()
        ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        TsLabelImportPath = New System.Windows.Forms.ToolStripLabel()
        tsBtnFolderImport = New System.Windows.Forms.ToolStripButton()
        tsTxtImportPath = New System.Windows.Forms.ToolStripTextBox()
        tsBtnOpenImport = New System.Windows.Forms.ToolStripButton()
        tsBtnAutoFind = New System.Windows.Forms.ToolStripButton()
        ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        tsBtnQuickImport = New System.Windows.Forms.ToolStripButton()
        ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        TsLabelExportPath = New System.Windows.Forms.ToolStripLabel()
        tsBtnFolderExport = New System.Windows.Forms.ToolStripButton()
        tsTxtExportPath = New System.Windows.Forms.ToolStripTextBox()
        tsBtnOpenExport = New System.Windows.Forms.ToolStripButton()
        ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        tsBtnHelp = New System.Windows.Forms.ToolStripButton()
        MenuStrip1 = New System.Windows.Forms.MenuStrip()
        DateiToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        NeuToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ÖffnenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        toolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        SpeichernToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        toolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        BeendenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        OrdnerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        KontenrahmenwechselToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        ImportToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        ExportToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ExtrasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        EinstellungenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        MandantenvorlageErstellenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        SaldenabgleichManuellToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        InfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        HilfeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        InfoÜberToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        StatusStrip1 = New System.Windows.Forms.StatusStrip()
        TsLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        TsLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        TsLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        GrpSkrSkipBereiche = New System.Windows.Forms.GroupBox()
        ChkSkipSusaSach = New System.Windows.Forms.CheckBox()
        ChkSkipBuchungen = New System.Windows.Forms.CheckBox()
        DgvKrUmleitung = New System.Windows.Forms.DataGridView()
        TabPageOpDebitoren = New System.Windows.Forms.TabPage()
        GroupBoxOPDeb = New System.Windows.Forms.GroupBox()
        DgvOpDebitoren = New System.Windows.Forms.DataGridView()
        TabPageSaldenlisteKred = New System.Windows.Forms.TabPage()
        GroupBox2 = New System.Windows.Forms.GroupBox()
        DgvSaldenlisteKreditoren = New System.Windows.Forms.DataGridView()
        TabPageSaldenlisteDeb = New System.Windows.Forms.TabPage()
        GroupBox1 = New System.Windows.Forms.GroupBox()
        DgvSaldenlisteDebitoren = New System.Windows.Forms.DataGridView()
        TabPageSaldenlisteSachkonten = New System.Windows.Forms.TabPage()
        GroupBoxSaldenListe = New System.Windows.Forms.GroupBox()
        DgvSaldenlisteSach = New System.Windows.Forms.DataGridView()
        TabPageBuchungen = New System.Windows.Forms.TabPage()
        GroupBoxBuchungen = New System.Windows.Forms.GroupBox()
        DgvBuchungen = New System.Windows.Forms.DataGridView()
        TabPageKreditoren = New System.Windows.Forms.TabPage()
        GroupBoxKreditoren = New System.Windows.Forms.GroupBox()
        DgvKreditoren = New System.Windows.Forms.DataGridView()
        TabPageDebitoren = New System.Windows.Forms.TabPage()
        GroupBoxDebitoren = New System.Windows.Forms.GroupBox()
        DgvDebitoren = New System.Windows.Forms.DataGridView()
        TabPageSachkonten = New System.Windows.Forms.TabPage()
        GroupBoxUnterkonten = New System.Windows.Forms.GroupBox()
        DgvUnterkonten = New System.Windows.Forms.DataGridView()
        GroupBoxSachkonten = New System.Windows.Forms.GroupBox()
        DgvSachkonten = New System.Windows.Forms.DataGridView()
        TabPageMandant = New System.Windows.Forms.TabPage()
        DgvMandant = New System.Windows.Forms.DataGridView()
        tbPageMain = New System.Windows.Forms.TabPage()
        TabControlGDPdU = New System.Windows.Forms.TabControl()
        TabPageGdpduName = New System.Windows.Forms.TabPage()
        GrpMandantAlt = New System.Windows.Forms.GroupBox()
        LblMandantBezeichnung = New System.Windows.Forms.Label()
        LblOrt = New System.Windows.Forms.Label()
        GrpAktionen = New System.Windows.Forms.GroupBox()
        BtnAufbereiten = New System.Windows.Forms.Button()
        TabPageGdpduJahr = New System.Windows.Forms.TabPage()
        GrpWirtschaftsJahr = New System.Windows.Forms.GroupBox()
        Label11 = New System.Windows.Forms.Label()
        Label10 = New System.Windows.Forms.Label()
        LblWjMandanteninfoCsv = New System.Windows.Forms.Label()
        LblWjGdpdu = New System.Windows.Forms.Label()
        TabControlStatistik = New System.Windows.Forms.TabControl()
        tpStatistikMain = New System.Windows.Forms.TabPage()
        GrpStatistikSaldenlisten = New System.Windows.Forms.GroupBox()
        LblUebStatSusaSach = New System.Windows.Forms.Label()
        LblStatistikSaldenlisteSachkonten = New System.Windows.Forms.Label()
        LblUebStatSusaKred = New System.Windows.Forms.Label()
        LblStatistikSaldenlisteKreditoren = New System.Windows.Forms.Label()
        LblStatistikSaldenlisteDebitoren = New System.Windows.Forms.Label()
        LblUebStatSusaDeb = New System.Windows.Forms.Label()
        GrpStatistikOp = New System.Windows.Forms.GroupBox()
        LblUebStatOpDeb = New System.Windows.Forms.Label()
        LblStatistikOpListeSachkonten = New System.Windows.Forms.Label()
        LblStatistikOpListeDebitoren = New System.Windows.Forms.Label()
        LblUebStatOpKred = New System.Windows.Forms.Label()
        LblStatistikOpListeKreditoren = New System.Windows.Forms.Label()
        LblUebStatOpSach = New System.Windows.Forms.Label()
        GrpStatistikStammdaten = New System.Windows.Forms.GroupBox()
        Label13 = New System.Windows.Forms.Label()
        LblStatistikBuKr = New System.Windows.Forms.Label()
        LblUebStatSachkonten = New System.Windows.Forms.Label()
        LblUebStatKreditoren = New System.Windows.Forms.Label()
        LblStatistikKreditoren = New System.Windows.Forms.Label()
        LblStatistikUnterkonten = New System.Windows.Forms.Label()
        LblUebStatDebitoren = New System.Windows.Forms.Label()
        LblStatistikSachkonten = New System.Windows.Forms.Label()
        LblStatistikDebitoren = New System.Windows.Forms.Label()
        LabLblUebStatUkto = New System.Windows.Forms.Label()
        GrpStatistikBewegungen = New System.Windows.Forms.GroupBox()
        LblUebStatSV = New System.Windows.Forms.Label()
        LblStatistikBuchungenSV = New System.Windows.Forms.Label()
        LblUebStatKost2 = New System.Windows.Forms.Label()
        LblStatistikBuchungenKost2 = New System.Windows.Forms.Label()
        LblUebStatKost1 = New System.Windows.Forms.Label()
        LblStatistikBuchungenKost1 = New System.Windows.Forms.Label()
        LblUebStatBuchungenBelege = New System.Windows.Forms.Label()
        LblStatistikBuchungenBelege = New System.Windows.Forms.Label()
        LblUebStatBuchungen = New System.Windows.Forms.Label()
        LblStatistikBuchungen = New System.Windows.Forms.Label()
        tpStatistikBelege = New System.Windows.Forms.TabPage()
        grpStatistikAufbereitet = New System.Windows.Forms.GroupBox()
        lblStatAufbereitetAnzahlMehrseitig = New System.Windows.Forms.Label()
        Label23 = New System.Windows.Forms.Label()
        grpStatistikOriginale = New System.Windows.Forms.GroupBox()
        lblStatOrgAnzahlFormateAndere = New System.Windows.Forms.Label()
        LblStatistikBelegeOriginal = New System.Windows.Forms.Label()
        lblStatOrgAnzahlAndere = New System.Windows.Forms.Label()
        Label14 = New System.Windows.Forms.Label()
        lblStatOrgAnzahlJpg = New System.Windows.Forms.Label()
        lblStatOrgAnzahlPdf = New System.Windows.Forms.Label()
        lblStatOrgAnzahlFormateArchivDvd = New System.Windows.Forms.Label()
        lblStatOrgAnzahlTif = New System.Windows.Forms.Label()
        Label17 = New System.Windows.Forms.Label()
        Label18 = New System.Windows.Forms.Label()
        Label19 = New System.Windows.Forms.Label()
        Label20 = New System.Windows.Forms.Label()
        Label21 = New System.Windows.Forms.Label()
        Label22 = New System.Windows.Forms.Label()
        tpStatistikInventar = New System.Windows.Forms.TabPage()
        grpStatistikInventar = New System.Windows.Forms.GroupBox()
        Label9 = New System.Windows.Forms.Label()
        lblStatInventarAbgang = New System.Windows.Forms.Label()
        lblStatInventarStamm = New System.Windows.Forms.Label()
        Label25 = New System.Windows.Forms.Label()
        lblStatInventarZugang = New System.Windows.Forms.Label()
        Label27 = New System.Windows.Forms.Label()
        TabControlSKR = New System.Windows.Forms.TabControl()
        TabPageSkrMain = New System.Windows.Forms.TabPage()
        GrpPraefixPerskto = New System.Windows.Forms.GroupBox()
        Label16 = New System.Windows.Forms.Label()
        Label15 = New System.Windows.Forms.Label()
        ChkPraefixJN = New System.Windows.Forms.CheckBox()
        TxtPraefixKreditoren = New System.Windows.Forms.TextBox()
        TxtPraefixDebitoren = New System.Windows.Forms.TextBox()
        GrpSkrNeu = New System.Windows.Forms.GroupBox()
        txtMultiplikatorPersonen = New System.Windows.Forms.TextBox()
        LblFreieFelderJN = New System.Windows.Forms.Label()
        txtMultiplikatorSachkonten = New System.Windows.Forms.TextBox()
        CbxFreieFelderJN = New System.Windows.Forms.ComboBox()
        LblOpVerwaltung = New System.Windows.Forms.Label()
        CbxOpVerwaltung = New System.Windows.Forms.ComboBox()
        LblSkrNeuAddison = New System.Windows.Forms.Label()
        LblVerrechnung = New System.Windows.Forms.Label()
        LblMultiplizierenPersonen = New System.Windows.Forms.Label()
        LblSkrNeuBasis = New System.Windows.Forms.Label()
        CbxSkrNeu = New System.Windows.Forms.ComboBox()
        CbxSkrNeuLaengePersonenkonten = New System.Windows.Forms.ComboBox()
        LblVersteuerungsZeitraum = New System.Windows.Forms.Label()
        TxtSkrNeuAddison = New System.Windows.Forms.TextBox()
        LblNeuLaengeKonten = New System.Windows.Forms.Label()
        CbxVersteuerungsZeitraum = New System.Windows.Forms.ComboBox()
        LblMultiplizierenSachkonten = New System.Windows.Forms.Label()
        CbxSkrNeuLaengeSachkonten = New System.Windows.Forms.ComboBox()
        TxtVerrechnung = New System.Windows.Forms.TextBox()
        LblVersteuerungsArt = New System.Windows.Forms.Label()
        CbxVersteuerungsArt = New System.Windows.Forms.ComboBox()
        GrpSkrAlt = New System.Windows.Forms.GroupBox()
        CbxSkrAlt = New System.Windows.Forms.ComboBox()
        LblSkrAlt = New System.Windows.Forms.Label()
        CbxSkrAltLaengePersonenkonten = New System.Windows.Forms.ComboBox()
        CbxSkrAltLaengeSachkonten = New System.Windows.Forms.ComboBox()
        LblAltLaengeKonten = New System.Windows.Forms.Label()
        TabPageSkrDetails = New System.Windows.Forms.TabPage()
        GrpSkrDetailAlt = New System.Windows.Forms.GroupBox()
        Label4 = New System.Windows.Forms.Label()
        Label1 = New System.Windows.Forms.Label()
        Label5 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label3 = New System.Windows.Forms.Label()
        TxtAltSvSach2 = New System.Windows.Forms.TextBox()
        TxtAltSvSach1 = New System.Windows.Forms.TextBox()
        TxtAltSvKreditor1 = New System.Windows.Forms.TextBox()
        TxtAltSvKreditor2 = New System.Windows.Forms.TextBox()
        TxtAltSvDebitor1 = New System.Windows.Forms.TextBox()
        TxtAltSvDebitor2 = New System.Windows.Forms.TextBox()
        GrpSkrDetailNeu = New System.Windows.Forms.GroupBox()
        Label6 = New System.Windows.Forms.Label()
        Label7 = New System.Windows.Forms.Label()
        TxtSvDebitor = New System.Windows.Forms.TextBox()
        LblBereichOpVerrechnung = New System.Windows.Forms.Label()
        Label8 = New System.Windows.Forms.Label()
        LblBereichSachVonBis = New System.Windows.Forms.Label()
        TxtSvKreditor = New System.Windows.Forms.TextBox()
        TxtVerrechnungOpSachkonten = New System.Windows.Forms.TextBox()
        TxtVonDebitor = New System.Windows.Forms.TextBox()
        TxtDiffDebitoren = New System.Windows.Forms.TextBox()
        TxtDiffKreditoren = New System.Windows.Forms.TextBox()
        TxtDiffSach = New System.Windows.Forms.TextBox()
        LblBereichSvSach = New System.Windows.Forms.Label()
        TxtVerrechnungOpKreditoren = New System.Windows.Forms.TextBox()
        TxtBisSach = New System.Windows.Forms.TextBox()
        TxtBisDebitor = New System.Windows.Forms.TextBox()
        TxtVonSach = New System.Windows.Forms.TextBox()
        TxtVonKreditor = New System.Windows.Forms.TextBox()
        TxtBisKreditor = New System.Windows.Forms.TextBox()
        TxtVerrechnungOpDebitoren = New System.Windows.Forms.TextBox()
        LblBereichVon = New System.Windows.Forms.Label()
        TxtSvSach = New System.Windows.Forms.TextBox()
        LblBereichBis = New System.Windows.Forms.Label()
        LblBereichKreditorenVonBis = New System.Windows.Forms.Label()
        LblBereichDifferenz = New System.Windows.Forms.Label()
        LblBereichDebitorenVonBis = New System.Windows.Forms.Label()
        TabPageSkrKrWechsel = New System.Windows.Forms.TabPage()
        GrpSkrKrUmleitungDateien = New System.Windows.Forms.GroupBox()
        txtSkrUmleitungHerkunft = New System.Windows.Forms.TextBox()
        GrpSkrKrUmleitungOptionen = New System.Windows.Forms.GroupBox()
        BtnSkrKrWechselBearbeiten = New System.Windows.Forms.Button()
        BtnSkrKrWechselUmleitunImport = New System.Windows.Forms.Button()
        BtnSkrKrWechselMandant = New System.Windows.Forms.Button()
        GrpSkrKrUmleitung = New System.Windows.Forms.GroupBox()
        TabPageSkrSkipkonten = New System.Windows.Forms.TabPage()
        GrpSkrSkipOptionen = New System.Windows.Forms.GroupBox()
        BtnSafeSkipMandanten = New System.Windows.Forms.Button()
        BtnSkrSkipDateiImport = New System.Windows.Forms.Button()
        GrpSkrSkipkonten = New System.Windows.Forms.GroupBox()
        DgvSkipkonten = New System.Windows.Forms.DataGridView()
        GrpSkrSkipkontenDateien = New System.Windows.Forms.GroupBox()
        txtSkipKontenHerkunft = New System.Windows.Forms.TextBox()
        TabPageSkrFF = New System.Windows.Forms.TabPage()
        GrpSkrFF = New System.Windows.Forms.GroupBox()
        LblFF5 = New System.Windows.Forms.Label()
        LblFF1 = New System.Windows.Forms.Label()
        LblFF4 = New System.Windows.Forms.Label()
        LblFF2 = New System.Windows.Forms.Label()
        LblFF3 = New System.Windows.Forms.Label()
        GrpMandantNeu = New System.Windows.Forms.GroupBox()
        dtpWjBis = New System.Windows.Forms.DateTimePicker()
        dtpWjVon = New System.Windows.Forms.DateTimePicker()
        LblBereichPeriode = New System.Windows.Forms.Label()
        CbxPeriodeBis = New System.Windows.Forms.ComboBox()
        CbxPeriodeVon = New System.Windows.Forms.ComboBox()
        TxtMandantNummer = New System.Windows.Forms.TextBox()
        LblBereichWjVon = New System.Windows.Forms.Label()
        LblEinstellungDokumente = New System.Windows.Forms.Label()
        ChkMandantNeuNr = New System.Windows.Forms.CheckBox()
        CbxDokumentenAblage = New System.Windows.Forms.ComboBox()
        LblBereichWjBis = New System.Windows.Forms.Label()
        TxtMandantNummerNeu = New System.Windows.Forms.TextBox()
        LblBereichMandantenNummer = New System.Windows.Forms.Label()
        GrpEinstellungen = New System.Windows.Forms.GroupBox()
        LblEinstellungSpeichern = New System.Windows.Forms.Label()
        CbxSpeichern = New System.Windows.Forms.ComboBox()
        LblEinstellungAusgabe = New System.Windows.Forms.Label()
        LblEinstellungAufbereitung = New System.Windows.Forms.Label()
        CbxAufbereitung = New System.Windows.Forms.ComboBox()
        CbxAusgabeformat = New System.Windows.Forms.ComboBox()
        GrpThirdPartyProvider = New System.Windows.Forms.GroupBox()
        CbxThirdPartyProvider = New System.Windows.Forms.ComboBox()
        GrpBereich = New System.Windows.Forms.GroupBox()
        ChkLohnDLS = New System.Windows.Forms.CheckBox()
        ChkAnlag = New System.Windows.Forms.CheckBox()
        ChkOpListen = New System.Windows.Forms.CheckBox()
        ChkSaldenlisten = New System.Windows.Forms.CheckBox()
        ChkBuchungen = New System.Windows.Forms.CheckBox()
        ChkSachkonten = New System.Windows.Forms.CheckBox()
        ChkKreditoren = New System.Windows.Forms.CheckBox()
        ChkDebitoren = New System.Windows.Forms.CheckBox()
        ChkFibu = New System.Windows.Forms.CheckBox()
        ChkMandant = New System.Windows.Forms.CheckBox()
        TabControlHauptseite = New System.Windows.Forms.TabControl()
        TabPageOpKreditoren = New System.Windows.Forms.TabPage()
        GroupBox4 = New System.Windows.Forms.GroupBox()
        DgvOpKreditoren = New System.Windows.Forms.DataGridView()
        TabPageOpSachkonten = New System.Windows.Forms.TabPage()
        GroupBox5 = New System.Windows.Forms.GroupBox()
        DgvOpSachkonten = New System.Windows.Forms.DataGridView()
        ToolTip1 = New System.Windows.Forms.ToolTip(components)
        ToolStrip1.SuspendLayout()
        MenuStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        GrpSkrSkipBereiche.SuspendLayout()
        CType(DgvKrUmleitung, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageOpDebitoren.SuspendLayout()
        GroupBoxOPDeb.SuspendLayout()
        CType(DgvOpDebitoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageSaldenlisteKred.SuspendLayout()
        GroupBox2.SuspendLayout()
        CType(DgvSaldenlisteKreditoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageSaldenlisteDeb.SuspendLayout()
        GroupBox1.SuspendLayout()
        CType(DgvSaldenlisteDebitoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageSaldenlisteSachkonten.SuspendLayout()
        GroupBoxSaldenListe.SuspendLayout()
        CType(DgvSaldenlisteSach, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageBuchungen.SuspendLayout()
        GroupBoxBuchungen.SuspendLayout()
        CType(DgvBuchungen, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageKreditoren.SuspendLayout()
        GroupBoxKreditoren.SuspendLayout()
        CType(DgvKreditoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageDebitoren.SuspendLayout()
        GroupBoxDebitoren.SuspendLayout()
        CType(DgvDebitoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageSachkonten.SuspendLayout()
        GroupBoxUnterkonten.SuspendLayout()
        CType(DgvUnterkonten, System.ComponentModel.ISupportInitialize).BeginInit()
        GroupBoxSachkonten.SuspendLayout()
        CType(DgvSachkonten, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageMandant.SuspendLayout()
        CType(DgvMandant, System.ComponentModel.ISupportInitialize).BeginInit()
        tbPageMain.SuspendLayout()
        TabControlGDPdU.SuspendLayout()
        TabPageGdpduName.SuspendLayout()
        GrpMandantAlt.SuspendLayout()
        GrpAktionen.SuspendLayout()
        TabPageGdpduJahr.SuspendLayout()
        GrpWirtschaftsJahr.SuspendLayout()
        TabControlStatistik.SuspendLayout()
        tpStatistikMain.SuspendLayout()
        GrpStatistikSaldenlisten.SuspendLayout()
        GrpStatistikOp.SuspendLayout()
        GrpStatistikStammdaten.SuspendLayout()
        GrpStatistikBewegungen.SuspendLayout()
        tpStatistikBelege.SuspendLayout()
        grpStatistikAufbereitet.SuspendLayout()
        grpStatistikOriginale.SuspendLayout()
        tpStatistikInventar.SuspendLayout()
        grpStatistikInventar.SuspendLayout()
        TabControlSKR.SuspendLayout()
        TabPageSkrMain.SuspendLayout()
        GrpPraefixPerskto.SuspendLayout()
        GrpSkrNeu.SuspendLayout()
        GrpSkrAlt.SuspendLayout()
        TabPageSkrDetails.SuspendLayout()
        GrpSkrDetailAlt.SuspendLayout()
        GrpSkrDetailNeu.SuspendLayout()
        TabPageSkrKrWechsel.SuspendLayout()
        GrpSkrKrUmleitungDateien.SuspendLayout()
        GrpSkrKrUmleitungOptionen.SuspendLayout()
        GrpSkrKrUmleitung.SuspendLayout()
        TabPageSkrSkipkonten.SuspendLayout()
        GrpSkrSkipOptionen.SuspendLayout()
        GrpSkrSkipkonten.SuspendLayout()
        CType(DgvSkipkonten, System.ComponentModel.ISupportInitialize).BeginInit()
        GrpSkrSkipkontenDateien.SuspendLayout()
        TabPageSkrFF.SuspendLayout()
        GrpSkrFF.SuspendLayout()
        GrpMandantNeu.SuspendLayout()
        GrpEinstellungen.SuspendLayout()
        GrpThirdPartyProvider.SuspendLayout()
        GrpBereich.SuspendLayout()
        TabControlHauptseite.SuspendLayout()
        TabPageOpKreditoren.SuspendLayout()
        GroupBox4.SuspendLayout()
        CType(DgvOpKreditoren, System.ComponentModel.ISupportInitialize).BeginInit()
        TabPageOpSachkonten.SuspendLayout()
        GroupBox5.SuspendLayout()
        CType(DgvOpSachkonten, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {tsBtnNeu, ToolStripSeparator3, tsBtnSpeichern, toolStripSeparator6, tsBtnFolderUmleitung, ToolStripSeparator4, TsLabelImportPath, tsBtnFolderImport, tsTxtImportPath, tsBtnOpenImport, tsBtnAutoFind, ToolStripSeparator10, tsBtnQuickImport, ToolStripSeparator8, TsLabelExportPath, tsBtnFolderExport, tsTxtExportPath, tsBtnOpenExport, ToolStripSeparator9, tsBtnHelp})
        ToolStrip1.Location = New System.Drawing.Point(0, 24)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Size = New System.Drawing.Size(1190, 25)
        ToolStrip1.TabIndex = 7
        ToolStrip1.Text = "ToolStrip1"
        '
        'tsBtnNeu
        '
        tsBtnNeu.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnNeu.Image = CType(resources.GetObject("tsBtnNeu.Image"), System.Drawing.Image)
        tsBtnNeu.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnNeu.Name = "tsBtnNeu"
        tsBtnNeu.Size = New System.Drawing.Size(23, 22)
        tsBtnNeu.Text = "&Neu"
        '
        'ToolStripSeparator3
        '
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'tsBtnSpeichern
        '
        tsBtnSpeichern.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnSpeichern.Image = CType(resources.GetObject("tsBtnSpeichern.Image"), System.Drawing.Image)
        tsBtnSpeichern.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnSpeichern.Name = "tsBtnSpeichern"
        tsBtnSpeichern.Size = New System.Drawing.Size(23, 22)
        tsBtnSpeichern.Text = "&Speichern"
        '
        'toolStripSeparator6
        '
        toolStripSeparator6.Name = "toolStripSeparator6"
        toolStripSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'tsBtnFolderUmleitung
        '
        tsBtnFolderUmleitung.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnFolderUmleitung.Image = CType(resources.GetObject("tsBtnFolderUmleitung.Image"), System.Drawing.Image)
        tsBtnFolderUmleitung.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnFolderUmleitung.Name = "tsBtnFolderUmleitung"
        tsBtnFolderUmleitung.Size = New System.Drawing.Size(23, 22)
        tsBtnFolderUmleitung.Text = "KrUmleitung"
        '
        'ToolStripSeparator4
        '
        ToolStripSeparator4.Name = "ToolStripSeparator4"
        ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'TsLabelImportPath
        '
        TsLabelImportPath.AutoSize = False
        TsLabelImportPath.Name = "TsLabelImportPath"
        TsLabelImportPath.Size = New System.Drawing.Size(70, 22)
        TsLabelImportPath.Text = "Importpfad:"
        '
        'tsBtnFolderImport
        '
        tsBtnFolderImport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnFolderImport.Image = CType(resources.GetObject("tsBtnFolderImport.Image"), System.Drawing.Image)
        tsBtnFolderImport.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnFolderImport.Name = "tsBtnFolderImport"
        tsBtnFolderImport.Size = New System.Drawing.Size(23, 22)
        tsBtnFolderImport.Text = "Importordner öffnen"
        '
        'tsTxtImportPath
        '
        tsTxtImportPath.AutoSize = False
        tsTxtImportPath.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        tsTxtImportPath.Name = "tsTxtImportPath"
        tsTxtImportPath.Size = New System.Drawing.Size(380, 20)
        '
        'tsBtnOpenImport
        '
        tsBtnOpenImport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnOpenImport.Image = CType(resources.GetObject("tsBtnOpenImport.Image"), System.Drawing.Image)
        tsBtnOpenImport.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnOpenImport.Name = "tsBtnOpenImport"
        tsBtnOpenImport.Size = New System.Drawing.Size(23, 22)
        tsBtnOpenImport.Text = "Importpfad wählen"
        '
        'tsBtnAutoFind
        '
        tsBtnAutoFind.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnAutoFind.Image = CType(resources.GetObject("tsBtnAutoFind.Image"), System.Drawing.Image)
        tsBtnAutoFind.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnAutoFind.Name = "tsBtnAutoFind"
        tsBtnAutoFind.Size = New System.Drawing.Size(23, 22)
        tsBtnAutoFind.Text = "Automatische Erkennung"
        '
        'ToolStripSeparator10
        '
        ToolStripSeparator10.Name = "ToolStripSeparator10"
        ToolStripSeparator10.Size = New System.Drawing.Size(6, 25)
        '
        'tsBtnQuickImport
        '
        tsBtnQuickImport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnQuickImport.Image = CType(resources.GetObject("tsBtnQuickImport.Image"), System.Drawing.Image)
        tsBtnQuickImport.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnQuickImport.Name = "tsBtnQuickImport"
        tsBtnQuickImport.Size = New System.Drawing.Size(23, 22)
        tsBtnQuickImport.Text = "Einlesen"
        '
        'ToolStripSeparator8
        '
        ToolStripSeparator8.Name = "ToolStripSeparator8"
        ToolStripSeparator8.Size = New System.Drawing.Size(6, 25)
        '
        'TsLabelExportPath
        '
        TsLabelExportPath.Name = "TsLabelExportPath"
        TsLabelExportPath.Size = New System.Drawing.Size(68, 22)
        TsLabelExportPath.Text = "Exportpfad:"
        '
        'tsBtnFolderExport
        '
        tsBtnFolderExport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnFolderExport.Image = CType(resources.GetObject("tsBtnFolderExport.Image"), System.Drawing.Image)
        tsBtnFolderExport.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnFolderExport.Name = "tsBtnFolderExport"
        tsBtnFolderExport.Size = New System.Drawing.Size(23, 22)
        tsBtnFolderExport.Text = "Exportordner öffnen"
        '
        'tsTxtExportPath
        '
        tsTxtExportPath.AutoSize = False
        tsTxtExportPath.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        tsTxtExportPath.Name = "tsTxtExportPath"
        tsTxtExportPath.Size = New System.Drawing.Size(380, 20)
        '
        'tsBtnOpenExport
        '
        tsBtnOpenExport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnOpenExport.Image = CType(resources.GetObject("tsBtnOpenExport.Image"), System.Drawing.Image)
        tsBtnOpenExport.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnOpenExport.Name = "tsBtnOpenExport"
        tsBtnOpenExport.Size = New System.Drawing.Size(23, 22)
        tsBtnOpenExport.Text = "Exportpfad wählen"
        '
        'ToolStripSeparator9
        '
        ToolStripSeparator9.Name = "ToolStripSeparator9"
        ToolStripSeparator9.Size = New System.Drawing.Size(6, 25)
        '
        'tsBtnHelp
        '
        tsBtnHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        tsBtnHelp.Image = CType(resources.GetObject("tsBtnHelp.Image"), System.Drawing.Image)
        tsBtnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        tsBtnHelp.Name = "tsBtnHelp"
        tsBtnHelp.Size = New System.Drawing.Size(23, 22)
        tsBtnHelp.Text = "Hi&lfe"
        '
        'MenuStrip1
        '
        MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {DateiToolStripMenuItem, OrdnerToolStripMenuItem, ExtrasToolStripMenuItem, InfoToolStripMenuItem})
        MenuStrip1.Location = New System.Drawing.Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New System.Drawing.Size(1190, 24)
        MenuStrip1.TabIndex = 6
        MenuStrip1.Text = "MenuStrip1"
        '
        'DateiToolStripMenuItem
        '
        DateiToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {NeuToolStripMenuItem, ÖffnenToolStripMenuItem, toolStripSeparator, SpeichernToolStripMenuItem, toolStripSeparator1, BeendenToolStripMenuItem})
        DateiToolStripMenuItem.Name = "DateiToolStripMenuItem"
        DateiToolStripMenuItem.Size = New System.Drawing.Size(46, 20)
        DateiToolStripMenuItem.Text = "&Datei"
        '
        'NeuToolStripMenuItem
        '
        NeuToolStripMenuItem.Image = CType(resources.GetObject("NeuToolStripMenuItem.Image"), System.Drawing.Image)
        NeuToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        NeuToolStripMenuItem.Name = "NeuToolStripMenuItem"
        NeuToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        NeuToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        NeuToolStripMenuItem.Text = "&Neu"
        '
        'ÖffnenToolStripMenuItem
        '
        ÖffnenToolStripMenuItem.Image = CType(resources.GetObject("ÖffnenToolStripMenuItem.Image"), System.Drawing.Image)
        ÖffnenToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        ÖffnenToolStripMenuItem.Name = "ÖffnenToolStripMenuItem"
        ÖffnenToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        ÖffnenToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        ÖffnenToolStripMenuItem.Text = "Ö&ffnen"
        '
        'toolStripSeparator
        '
        toolStripSeparator.Name = "toolStripSeparator"
        toolStripSeparator.Size = New System.Drawing.Size(165, 6)
        '
        'SpeichernToolStripMenuItem
        '
        SpeichernToolStripMenuItem.Image = CType(resources.GetObject("SpeichernToolStripMenuItem.Image"), System.Drawing.Image)
        SpeichernToolStripMenuItem.ImageTransparentColor = System.Drawing.Color.Magenta
        SpeichernToolStripMenuItem.Name = "SpeichernToolStripMenuItem"
        SpeichernToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        SpeichernToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        SpeichernToolStripMenuItem.Text = "&Speichern"
        '
        'toolStripSeparator1
        '
        toolStripSeparator1.Name = "toolStripSeparator1"
        toolStripSeparator1.Size = New System.Drawing.Size(165, 6)
        '
        'BeendenToolStripMenuItem
        '
        BeendenToolStripMenuItem.Name = "BeendenToolStripMenuItem"
        BeendenToolStripMenuItem.Size = New System.Drawing.Size(168, 22)
        BeendenToolStripMenuItem.Text = "&Beenden"
        '
        'OrdnerToolStripMenuItem
        '
        OrdnerToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {KontenrahmenwechselToolStripMenuItem, ToolStripSeparator7, ImportToolStripMenuItem1, ExportToolStripMenuItem})
        OrdnerToolStripMenuItem.Name = "OrdnerToolStripMenuItem"
        OrdnerToolStripMenuItem.Size = New System.Drawing.Size(56, 20)
        OrdnerToolStripMenuItem.Text = "Ordner"
        '
        'KontenrahmenwechselToolStripMenuItem
        '
        KontenrahmenwechselToolStripMenuItem.Image = CType(resources.GetObject("KontenrahmenwechselToolStripMenuItem.Image"), System.Drawing.Image)
        KontenrahmenwechselToolStripMenuItem.Name = "KontenrahmenwechselToolStripMenuItem"
        KontenrahmenwechselToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        KontenrahmenwechselToolStripMenuItem.Text = "Kontenrahmenwechsel"
        '
        'ToolStripSeparator7
        '
        ToolStripSeparator7.Name = "ToolStripSeparator7"
        ToolStripSeparator7.Size = New System.Drawing.Size(192, 6)
        '
        'ImportToolStripMenuItem1
        '
        ImportToolStripMenuItem1.Image = CType(resources.GetObject("ImportToolStripMenuItem1.Image"), System.Drawing.Image)
        ImportToolStripMenuItem1.Name = "ImportToolStripMenuItem1"
        ImportToolStripMenuItem1.Size = New System.Drawing.Size(195, 22)
        ImportToolStripMenuItem1.Text = "Import"
        '
        'ExportToolStripMenuItem
        '
        ExportToolStripMenuItem.Image = CType(resources.GetObject("ExportToolStripMenuItem.Image"), System.Drawing.Image)
        ExportToolStripMenuItem.Name = "ExportToolStripMenuItem"
        ExportToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        ExportToolStripMenuItem.Text = "Export"
        '
        'ExtrasToolStripMenuItem
        '
        ExtrasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {EinstellungenToolStripMenuItem, ToolStripSeparator11, MandantenvorlageErstellenToolStripMenuItem, ToolStripSeparator13, SaldenabgleichManuellToolStripMenuItem})
        ExtrasToolStripMenuItem.Name = "ExtrasToolStripMenuItem"
        ExtrasToolStripMenuItem.Size = New System.Drawing.Size(50, 20)
        ExtrasToolStripMenuItem.Text = "E&xtras"
        '
        'EinstellungenToolStripMenuItem
        '
        EinstellungenToolStripMenuItem.Name = "EinstellungenToolStripMenuItem"
        EinstellungenToolStripMenuItem.Size = New System.Drawing.Size(221, 22)
        EinstellungenToolStripMenuItem.Text = "&Einstellungen"
        '
        'ToolStripSeparator11
        '
        ToolStripSeparator11.Name = "ToolStripSeparator11"
        ToolStripSeparator11.Size = New System.Drawing.Size(218, 6)
        '
        'MandantenvorlageErstellenToolStripMenuItem
        '
        MandantenvorlageErstellenToolStripMenuItem.Name = "MandantenvorlageErstellenToolStripMenuItem"
        MandantenvorlageErstellenToolStripMenuItem.Size = New System.Drawing.Size(221, 22)
        MandantenvorlageErstellenToolStripMenuItem.Text = "Mandantenvorlage erstellen"
        '
        'ToolStripSeparator13
        '
        ToolStripSeparator13.Name = "ToolStripSeparator13"
        ToolStripSeparator13.Size = New System.Drawing.Size(218, 6)
        '
        'SaldenabgleichManuellToolStripMenuItem
        '
        SaldenabgleichManuellToolStripMenuItem.Name = "SaldenabgleichManuellToolStripMenuItem"
        SaldenabgleichManuellToolStripMenuItem.Size = New System.Drawing.Size(221, 22)
        SaldenabgleichManuellToolStripMenuItem.Text = "Saldenabgleich manuell"
        '
        'InfoToolStripMenuItem
        '
        InfoToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {HilfeToolStripMenuItem, ToolStripSeparator12, InfoÜberToolStripMenuItem})
        InfoToolStripMenuItem.Name = "InfoToolStripMenuItem"
        InfoToolStripMenuItem.Size = New System.Drawing.Size(40, 20)
        InfoToolStripMenuItem.Text = "Info"
        '
        'HilfeToolStripMenuItem
        '
        HilfeToolStripMenuItem.Image = CType(resources.GetObject("HilfeToolStripMenuItem.Image"), System.Drawing.Image)
        HilfeToolStripMenuItem.Name = "HilfeToolStripMenuItem"
        HilfeToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        HilfeToolStripMenuItem.Text = "Hilfe"
        '
        'ToolStripSeparator12
        '
        ToolStripSeparator12.Name = "ToolStripSeparator12"
        ToolStripSeparator12.Size = New System.Drawing.Size(128, 6)
        '
        'InfoÜberToolStripMenuItem
        '
        InfoÜberToolStripMenuItem.Name = "InfoÜberToolStripMenuItem"
        InfoÜberToolStripMenuItem.Size = New System.Drawing.Size(131, 22)
        InfoÜberToolStripMenuItem.Text = "Info über..."
        '
        'StatusStrip1
        '
        StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {TsLabel1, TsLabel2, TsLabel3})
        StatusStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        StatusStrip1.Location = New System.Drawing.Point(0, 520)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New System.Drawing.Size(1190, 22)
        StatusStrip1.TabIndex = 8
        StatusStrip1.Text = "StatusStrip1"
        '
        'TsLabel1
        '
        TsLabel1.AutoSize = False
        TsLabel1.Margin = New System.Windows.Forms.Padding(10, 3, 0, 2)
        TsLabel1.Name = "TsLabel1"
        TsLabel1.Size = New System.Drawing.Size(140, 17)
        TsLabel1.Text = "TsLabel1"
        TsLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsLabel2
        '
        TsLabel2.AutoSize = False
        TsLabel2.Margin = New System.Windows.Forms.Padding(25, 3, 0, 2)
        TsLabel2.Name = "TsLabel2"
        TsLabel2.Size = New System.Drawing.Size(150, 17)
        TsLabel2.Text = "TsLabel2"
        TsLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TsLabel3
        '
        TsLabel3.Margin = New System.Windows.Forms.Padding(10, 3, 0, 2)
        TsLabel3.Name = "TsLabel3"
        TsLabel3.Size = New System.Drawing.Size(51, 15)
        TsLabel3.Text = "TsLabel3"
        '
        'GrpSkrSkipBereiche
        '
        GrpSkrSkipBereiche.Controls.Add(ChkSkipSusaSach)
        GrpSkrSkipBereiche.Controls.Add(ChkSkipBuchungen)
        GrpSkrSkipBereiche.Location = New System.Drawing.Point(246, 239)
        GrpSkrSkipBereiche.Name = "GrpSkrSkipBereiche"
        GrpSkrSkipBereiche.Size = New System.Drawing.Size(153, 40)
        GrpSkrSkipBereiche.TabIndex = 4
        GrpSkrSkipBereiche.TabStop = False
        GrpSkrSkipBereiche.Text = "Skipkonten-Bereiche"
        '
        'ChkSkipSusaSach
        '
        ChkSkipSusaSach.AutoSize = True
        ChkSkipSusaSach.Location = New System.Drawing.Point(92, 16)
        ChkSkipSusaSach.Name = "ChkSkipSusaSach"
        ChkSkipSusaSach.Size = New System.Drawing.Size(50, 17)
        ChkSkipSusaSach.TabIndex = 2
        ChkSkipSusaSach.Text = "Susa"
        ChkSkipSusaSach.UseVisualStyleBackColor = True
        '
        'ChkSkipBuchungen
        '
        ChkSkipBuchungen.AutoSize = True
        ChkSkipBuchungen.Location = New System.Drawing.Point(5, 16)
        ChkSkipBuchungen.Name = "ChkSkipBuchungen"
        ChkSkipBuchungen.Size = New System.Drawing.Size(81, 17)
        ChkSkipBuchungen.TabIndex = 1
        ChkSkipBuchungen.Text = "Buchungen"
        ChkSkipBuchungen.UseVisualStyleBackColor = True
        '
        'DgvKrUmleitung
        '
        DgvKrUmleitung.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvKrUmleitung.BorderStyle = System.Windows.Forms.BorderStyle.None
        DgvKrUmleitung.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvKrUmleitung.Dock = System.Windows.Forms.DockStyle.Fill
        DgvKrUmleitung.Location = New System.Drawing.Point(3, 16)
        DgvKrUmleitung.Name = "DgvKrUmleitung"
        DgvKrUmleitung.Size = New System.Drawing.Size(182, 253)
        DgvKrUmleitung.TabIndex = 1
        DgvKrUmleitung.TabStop = False
        '
        'TabPageOpDebitoren
        '
        TabPageOpDebitoren.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageOpDebitoren.Controls.Add(GroupBoxOPDeb)
        TabPageOpDebitoren.Location = New System.Drawing.Point(4, 22)
        TabPageOpDebitoren.Name = "TabPageOpDebitoren"
        TabPageOpDebitoren.Padding = New System.Windows.Forms.Padding(3)
        TabPageOpDebitoren.Size = New System.Drawing.Size(1165, 433)
        TabPageOpDebitoren.TabIndex = 7
        TabPageOpDebitoren.Text = "OP Debitoren"
        '
        'GroupBoxOPDeb
        '
        GroupBoxOPDeb.Controls.Add(DgvOpDebitoren)
        GroupBoxOPDeb.Location = New System.Drawing.Point(6, 20)
        GroupBoxOPDeb.Name = "GroupBoxOPDeb"
        GroupBoxOPDeb.Size = New System.Drawing.Size(1154, 406)
        GroupBoxOPDeb.TabIndex = 2
        GroupBoxOPDeb.TabStop = False
        GroupBoxOPDeb.Text = "Offene Posten Debitoren"
        '
        'DgvOpDebitoren
        '
        DgvOpDebitoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvOpDebitoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvOpDebitoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvOpDebitoren.Location = New System.Drawing.Point(3, 16)
        DgvOpDebitoren.Name = "DgvOpDebitoren"
        DgvOpDebitoren.Size = New System.Drawing.Size(1148, 387)
        DgvOpDebitoren.TabIndex = 0
        '
        'TabPageSaldenlisteKred
        '
        TabPageSaldenlisteKred.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSaldenlisteKred.Controls.Add(GroupBox2)
        TabPageSaldenlisteKred.Location = New System.Drawing.Point(4, 22)
        TabPageSaldenlisteKred.Name = "TabPageSaldenlisteKred"
        TabPageSaldenlisteKred.Padding = New System.Windows.Forms.Padding(3)
        TabPageSaldenlisteKred.Size = New System.Drawing.Size(1165, 433)
        TabPageSaldenlisteKred.TabIndex = 12
        TabPageSaldenlisteKred.Text = "Salden Kreditoren"
        '
        'GroupBox2
        '
        GroupBox2.Controls.Add(DgvSaldenlisteKreditoren)
        GroupBox2.Location = New System.Drawing.Point(6, 20)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New System.Drawing.Size(1154, 406)
        GroupBox2.TabIndex = 4
        GroupBox2.TabStop = False
        GroupBox2.Text = "Saldenliste Kreditoren"
        '
        'DgvSaldenlisteKreditoren
        '
        DgvSaldenlisteKreditoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvSaldenlisteKreditoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSaldenlisteKreditoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvSaldenlisteKreditoren.Location = New System.Drawing.Point(3, 16)
        DgvSaldenlisteKreditoren.Name = "DgvSaldenlisteKreditoren"
        DgvSaldenlisteKreditoren.Size = New System.Drawing.Size(1148, 387)
        DgvSaldenlisteKreditoren.TabIndex = 0
        '
        'TabPageSaldenlisteDeb
        '
        TabPageSaldenlisteDeb.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSaldenlisteDeb.Controls.Add(GroupBox1)
        TabPageSaldenlisteDeb.Location = New System.Drawing.Point(4, 22)
        TabPageSaldenlisteDeb.Name = "TabPageSaldenlisteDeb"
        TabPageSaldenlisteDeb.Padding = New System.Windows.Forms.Padding(3)
        TabPageSaldenlisteDeb.Size = New System.Drawing.Size(1165, 433)
        TabPageSaldenlisteDeb.TabIndex = 11
        TabPageSaldenlisteDeb.Text = "Salden Debitoren"
        '
        'GroupBox1
        '
        GroupBox1.Controls.Add(DgvSaldenlisteDebitoren)
        GroupBox1.Location = New System.Drawing.Point(6, 20)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New System.Drawing.Size(1154, 406)
        GroupBox1.TabIndex = 3
        GroupBox1.TabStop = False
        GroupBox1.Text = "Saldenliste Debitoren"
        '
        'DgvSaldenlisteDebitoren
        '
        DgvSaldenlisteDebitoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvSaldenlisteDebitoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSaldenlisteDebitoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvSaldenlisteDebitoren.Location = New System.Drawing.Point(3, 16)
        DgvSaldenlisteDebitoren.Name = "DgvSaldenlisteDebitoren"
        DgvSaldenlisteDebitoren.Size = New System.Drawing.Size(1148, 387)
        DgvSaldenlisteDebitoren.TabIndex = 0
        '
        'TabPageSaldenlisteSachkonten
        '
        TabPageSaldenlisteSachkonten.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSaldenlisteSachkonten.Controls.Add(GroupBoxSaldenListe)
        TabPageSaldenlisteSachkonten.Location = New System.Drawing.Point(4, 22)
        TabPageSaldenlisteSachkonten.Name = "TabPageSaldenlisteSachkonten"
        TabPageSaldenlisteSachkonten.Padding = New System.Windows.Forms.Padding(3)
        TabPageSaldenlisteSachkonten.Size = New System.Drawing.Size(1165, 433)
        TabPageSaldenlisteSachkonten.TabIndex = 6
        TabPageSaldenlisteSachkonten.Text = "Salden Sachkonten"
        '
        'GroupBoxSaldenListe
        '
        GroupBoxSaldenListe.Controls.Add(DgvSaldenlisteSach)
        GroupBoxSaldenListe.Location = New System.Drawing.Point(6, 20)
        GroupBoxSaldenListe.Name = "GroupBoxSaldenListe"
        GroupBoxSaldenListe.Size = New System.Drawing.Size(1154, 406)
        GroupBoxSaldenListe.TabIndex = 2
        GroupBoxSaldenListe.TabStop = False
        GroupBoxSaldenListe.Text = "Saldenliste Sachkonten"
        '
        'DgvSaldenlisteSach
        '
        DgvSaldenlisteSach.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvSaldenlisteSach.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSaldenlisteSach.Dock = System.Windows.Forms.DockStyle.Fill
        DgvSaldenlisteSach.Location = New System.Drawing.Point(3, 16)
        DgvSaldenlisteSach.Name = "DgvSaldenlisteSach"
        DgvSaldenlisteSach.Size = New System.Drawing.Size(1148, 387)
        DgvSaldenlisteSach.TabIndex = 0
        '
        'TabPageBuchungen
        '
        TabPageBuchungen.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageBuchungen.Controls.Add(GroupBoxBuchungen)
        TabPageBuchungen.Location = New System.Drawing.Point(4, 22)
        TabPageBuchungen.Name = "TabPageBuchungen"
        TabPageBuchungen.Padding = New System.Windows.Forms.Padding(3)
        TabPageBuchungen.Size = New System.Drawing.Size(1165, 433)
        TabPageBuchungen.TabIndex = 1
        TabPageBuchungen.Text = "Buchungen"
        '
        'GroupBoxBuchungen
        '
        GroupBoxBuchungen.Controls.Add(DgvBuchungen)
        GroupBoxBuchungen.Location = New System.Drawing.Point(6, 20)
        GroupBoxBuchungen.Name = "GroupBoxBuchungen"
        GroupBoxBuchungen.Size = New System.Drawing.Size(1154, 406)
        GroupBoxBuchungen.TabIndex = 0
        GroupBoxBuchungen.TabStop = False
        GroupBoxBuchungen.Text = "Buchungen"
        '
        'DgvBuchungen
        '
        DgvBuchungen.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvBuchungen.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvBuchungen.Dock = System.Windows.Forms.DockStyle.Fill
        DgvBuchungen.Location = New System.Drawing.Point(3, 16)
        DgvBuchungen.Name = "DgvBuchungen"
        DgvBuchungen.Size = New System.Drawing.Size(1148, 387)
        DgvBuchungen.TabIndex = 0
        '
        'TabPageKreditoren
        '
        TabPageKreditoren.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageKreditoren.Controls.Add(GroupBoxKreditoren)
        TabPageKreditoren.Location = New System.Drawing.Point(4, 22)
        TabPageKreditoren.Name = "TabPageKreditoren"
        TabPageKreditoren.Padding = New System.Windows.Forms.Padding(3)
        TabPageKreditoren.Size = New System.Drawing.Size(1165, 433)
        TabPageKreditoren.TabIndex = 5
        TabPageKreditoren.Text = "Kreditoren"
        '
        'GroupBoxKreditoren
        '
        GroupBoxKreditoren.Controls.Add(DgvKreditoren)
        GroupBoxKreditoren.Location = New System.Drawing.Point(6, 20)
        GroupBoxKreditoren.Name = "GroupBoxKreditoren"
        GroupBoxKreditoren.Size = New System.Drawing.Size(1154, 406)
        GroupBoxKreditoren.TabIndex = 1
        GroupBoxKreditoren.TabStop = False
        GroupBoxKreditoren.Text = "Kreditoren"
        '
        'DgvKreditoren
        '
        DgvKreditoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvKreditoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvKreditoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvKreditoren.Location = New System.Drawing.Point(3, 16)
        DgvKreditoren.Name = "DgvKreditoren"
        DgvKreditoren.Size = New System.Drawing.Size(1148, 387)
        DgvKreditoren.TabIndex = 0
        '
        'TabPageDebitoren
        '
        TabPageDebitoren.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageDebitoren.Controls.Add(GroupBoxDebitoren)
        TabPageDebitoren.Location = New System.Drawing.Point(4, 22)
        TabPageDebitoren.Name = "TabPageDebitoren"
        TabPageDebitoren.Padding = New System.Windows.Forms.Padding(3)
        TabPageDebitoren.Size = New System.Drawing.Size(1165, 433)
        TabPageDebitoren.TabIndex = 3
        TabPageDebitoren.Text = "Debitoren"
        '
        'GroupBoxDebitoren
        '
        GroupBoxDebitoren.Controls.Add(DgvDebitoren)
        GroupBoxDebitoren.Location = New System.Drawing.Point(6, 20)
        GroupBoxDebitoren.Name = "GroupBoxDebitoren"
        GroupBoxDebitoren.Size = New System.Drawing.Size(1154, 406)
        GroupBoxDebitoren.TabIndex = 1
        GroupBoxDebitoren.TabStop = False
        GroupBoxDebitoren.Text = "Debitoren"
        '
        'DgvDebitoren
        '
        DgvDebitoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvDebitoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvDebitoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvDebitoren.Location = New System.Drawing.Point(3, 16)
        DgvDebitoren.Name = "DgvDebitoren"
        DgvDebitoren.Size = New System.Drawing.Size(1148, 387)
        DgvDebitoren.TabIndex = 0
        '
        'TabPageSachkonten
        '
        TabPageSachkonten.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSachkonten.Controls.Add(GroupBoxUnterkonten)
        TabPageSachkonten.Controls.Add(GroupBoxSachkonten)
        TabPageSachkonten.Location = New System.Drawing.Point(4, 22)
        TabPageSachkonten.Name = "TabPageSachkonten"
        TabPageSachkonten.Padding = New System.Windows.Forms.Padding(3)
        TabPageSachkonten.Size = New System.Drawing.Size(1165, 433)
        TabPageSachkonten.TabIndex = 2
        TabPageSachkonten.Text = "Sachkonten"
        '
        'GroupBoxUnterkonten
        '
        GroupBoxUnterkonten.Controls.Add(DgvUnterkonten)
        GroupBoxUnterkonten.Location = New System.Drawing.Point(620, 20)
        GroupBoxUnterkonten.Name = "GroupBoxUnterkonten"
        GroupBoxUnterkonten.Size = New System.Drawing.Size(540, 406)
        GroupBoxUnterkonten.TabIndex = 2
        GroupBoxUnterkonten.TabStop = False
        GroupBoxUnterkonten.Text = "Unterkonten"
        '
        'DgvUnterkonten
        '
        DgvUnterkonten.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvUnterkonten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvUnterkonten.Dock = System.Windows.Forms.DockStyle.Fill
        DgvUnterkonten.Location = New System.Drawing.Point(3, 16)
        DgvUnterkonten.Name = "DgvUnterkonten"
        DgvUnterkonten.Size = New System.Drawing.Size(534, 387)
        DgvUnterkonten.TabIndex = 0
        '
        'GroupBoxSachkonten
        '
        GroupBoxSachkonten.Controls.Add(DgvSachkonten)
        GroupBoxSachkonten.Location = New System.Drawing.Point(6, 20)
        GroupBoxSachkonten.Name = "GroupBoxSachkonten"
        GroupBoxSachkonten.Size = New System.Drawing.Size(611, 406)
        GroupBoxSachkonten.TabIndex = 1
        GroupBoxSachkonten.TabStop = False
        GroupBoxSachkonten.Text = "Sachkonten"
        '
        'DgvSachkonten
        '
        DgvSachkonten.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvSachkonten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSachkonten.Dock = System.Windows.Forms.DockStyle.Fill
        DgvSachkonten.Location = New System.Drawing.Point(3, 16)
        DgvSachkonten.Name = "DgvSachkonten"
        DgvSachkonten.Size = New System.Drawing.Size(605, 387)
        DgvSachkonten.TabIndex = 0
        '
        'TabPageMandant
        '
        TabPageMandant.Controls.Add(DgvMandant)
        TabPageMandant.Location = New System.Drawing.Point(4, 22)
        TabPageMandant.Name = "TabPageMandant"
        TabPageMandant.Padding = New System.Windows.Forms.Padding(3)
        TabPageMandant.Size = New System.Drawing.Size(1165, 433)
        TabPageMandant.TabIndex = 13
        TabPageMandant.Text = "Mandant"
        TabPageMandant.UseVisualStyleBackColor = True
        '
        'DgvMandant
        '
        DgvMandant.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvMandant.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvMandant.Dock = System.Windows.Forms.DockStyle.Fill
        DgvMandant.Location = New System.Drawing.Point(3, 3)
        DgvMandant.Name = "DgvMandant"
        DgvMandant.Size = New System.Drawing.Size(1159, 427)
        DgvMandant.TabIndex = 0
        '
        'tbPageMain
        '
        tbPageMain.BackColor = System.Drawing.SystemColors.ButtonFace
        tbPageMain.Controls.Add(TabControlGDPdU)
        tbPageMain.Controls.Add(TabControlStatistik)
        tbPageMain.Controls.Add(TabControlSKR)
        tbPageMain.Controls.Add(GrpMandantNeu)
        tbPageMain.Controls.Add(GrpEinstellungen)
        tbPageMain.Controls.Add(GrpThirdPartyProvider)
        tbPageMain.Controls.Add(GrpBereich)
        tbPageMain.Location = New System.Drawing.Point(4, 22)
        tbPageMain.Name = "tbPageMain"
        tbPageMain.Padding = New System.Windows.Forms.Padding(3)
        tbPageMain.Size = New System.Drawing.Size(1165, 433)
        tbPageMain.TabIndex = 0
        tbPageMain.Text = "Start"
        '
        'TabControlGDPdU
        '
        TabControlGDPdU.Controls.Add(TabPageGdpduName)
        TabControlGDPdU.Controls.Add(TabPageGdpduJahr)
        TabControlGDPdU.Location = New System.Drawing.Point(779, 6)
        TabControlGDPdU.Name = "TabControlGDPdU"
        TabControlGDPdU.SelectedIndex = 0
        TabControlGDPdU.Size = New System.Drawing.Size(379, 173)
        TabControlGDPdU.TabIndex = 9
        '
        'TabPageGdpduName
        '
        TabPageGdpduName.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageGdpduName.Controls.Add(GrpMandantAlt)
        TabPageGdpduName.Controls.Add(GrpAktionen)
        TabPageGdpduName.Location = New System.Drawing.Point(4, 22)
        TabPageGdpduName.Name = "TabPageGdpduName"
        TabPageGdpduName.Padding = New System.Windows.Forms.Padding(3)
        TabPageGdpduName.Size = New System.Drawing.Size(371, 147)
        TabPageGdpduName.TabIndex = 0
        TabPageGdpduName.Text = "Mandant / Anbieter"
        '
        'GrpMandantAlt
        '
        GrpMandantAlt.Controls.Add(LblMandantBezeichnung)
        GrpMandantAlt.Controls.Add(LblOrt)
        GrpMandantAlt.Location = New System.Drawing.Point(6, 3)
        GrpMandantAlt.Name = "GrpMandantAlt"
        GrpMandantAlt.Size = New System.Drawing.Size(363, 76)
        GrpMandantAlt.TabIndex = 11
        GrpMandantAlt.TabStop = False
        '
        'LblMandantBezeichnung
        '
        LblMandantBezeichnung.AutoSize = True
        LblMandantBezeichnung.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LblMandantBezeichnung.Location = New System.Drawing.Point(6, 13)
        LblMandantBezeichnung.Name = "LblMandantBezeichnung"
        LblMandantBezeichnung.Size = New System.Drawing.Size(63, 20)
        LblMandantBezeichnung.TabIndex = 3
        LblMandantBezeichnung.Text = "Label1"
        '
        'LblOrt
        '
        LblOrt.AutoSize = True
        LblOrt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        LblOrt.Location = New System.Drawing.Point(6, 49)
        LblOrt.Name = "LblOrt"
        LblOrt.Size = New System.Drawing.Size(39, 13)
        LblOrt.TabIndex = 5
        LblOrt.Text = "Label2"
        '
        'GrpAktionen
        '
        GrpAktionen.Controls.Add(BtnAufbereiten)
        GrpAktionen.Location = New System.Drawing.Point(6, 85)
        GrpAktionen.Name = "GrpAktionen"
        GrpAktionen.Size = New System.Drawing.Size(363, 49)
        GrpAktionen.TabIndex = 5
        GrpAktionen.TabStop = False
        GrpAktionen.Text = "Aktionen"
        '
        'BtnAufbereiten
        '
        BtnAufbereiten.Location = New System.Drawing.Point(42, 18)
        BtnAufbereiten.Name = "BtnAufbereiten"
        BtnAufbereiten.Size = New System.Drawing.Size(263, 23)
        BtnAufbereiten.TabIndex = 56
        BtnAufbereiten.Text = "Aufbereiten"
        BtnAufbereiten.UseVisualStyleBackColor = True
        '
        'TabPageGdpduJahr
        '
        TabPageGdpduJahr.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageGdpduJahr.Controls.Add(GrpWirtschaftsJahr)
        TabPageGdpduJahr.Location = New System.Drawing.Point(4, 22)
        TabPageGdpduJahr.Name = "TabPageGdpduJahr"
        TabPageGdpduJahr.Padding = New System.Windows.Forms.Padding(3)
        TabPageGdpduJahr.Size = New System.Drawing.Size(371, 147)
        TabPageGdpduJahr.TabIndex = 1
        TabPageGdpduJahr.Text = "Wirtschaftsjahr"
        '
        'GrpWirtschaftsJahr
        '
        GrpWirtschaftsJahr.Controls.Add(Label11)
        GrpWirtschaftsJahr.Controls.Add(Label10)
        GrpWirtschaftsJahr.Controls.Add(LblWjMandanteninfoCsv)
        GrpWirtschaftsJahr.Controls.Add(LblWjGdpdu)
        GrpWirtschaftsJahr.Location = New System.Drawing.Point(6, 3)
        GrpWirtschaftsJahr.Name = "GrpWirtschaftsJahr"
        GrpWirtschaftsJahr.Size = New System.Drawing.Size(356, 138)
        GrpWirtschaftsJahr.TabIndex = 12
        GrpWirtschaftsJahr.TabStop = False
        '
        'Label11
        '
        Label11.AutoSize = True
        Label11.Location = New System.Drawing.Point(6, 50)
        Label11.Name = "Label11"
        Label11.Size = New System.Drawing.Size(78, 13)
        Label11.TabIndex = 8
        Label11.Text = "Mandanteninfo"
        '
        'Label10
        '
        Label10.AutoSize = True
        Label10.Location = New System.Drawing.Point(6, 23)
        Label10.Name = "Label10"
        Label10.Size = New System.Drawing.Size(44, 13)
        Label10.TabIndex = 7
        Label10.Text = "GDPdU"
        '
        'LblWjMandanteninfoCsv
        '
        LblWjMandanteninfoCsv.AutoSize = True
        LblWjMandanteninfoCsv.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LblWjMandanteninfoCsv.Location = New System.Drawing.Point(124, 50)
        LblWjMandanteninfoCsv.Name = "LblWjMandanteninfoCsv"
        LblWjMandanteninfoCsv.Size = New System.Drawing.Size(39, 13)
        LblWjMandanteninfoCsv.TabIndex = 5
        LblWjMandanteninfoCsv.Text = "Label1"
        '
        'LblWjGdpdu
        '
        LblWjGdpdu.AutoSize = True
        LblWjGdpdu.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        LblWjGdpdu.Location = New System.Drawing.Point(124, 23)
        LblWjGdpdu.Name = "LblWjGdpdu"
        LblWjGdpdu.Size = New System.Drawing.Size(39, 13)
        LblWjGdpdu.TabIndex = 4
        LblWjGdpdu.Text = "Label1"
        '
        'TabControlStatistik
        '
        TabControlStatistik.Controls.Add(tpStatistikMain)
        TabControlStatistik.Controls.Add(tpStatistikBelege)
        TabControlStatistik.Controls.Add(tpStatistikInventar)
        TabControlStatistik.Location = New System.Drawing.Point(779, 183)
        TabControlStatistik.Name = "TabControlStatistik"
        TabControlStatistik.SelectedIndex = 0
        TabControlStatistik.Size = New System.Drawing.Size(383, 240)
        TabControlStatistik.TabIndex = 9
        '
        'tpStatistikMain
        '
        tpStatistikMain.BackColor = System.Drawing.SystemColors.ButtonFace
        tpStatistikMain.Controls.Add(GrpStatistikSaldenlisten)
        tpStatistikMain.Controls.Add(GrpStatistikOp)
        tpStatistikMain.Controls.Add(GrpStatistikStammdaten)
        tpStatistikMain.Controls.Add(GrpStatistikBewegungen)
        tpStatistikMain.Location = New System.Drawing.Point(4, 22)
        tpStatistikMain.Name = "tpStatistikMain"
        tpStatistikMain.Padding = New System.Windows.Forms.Padding(3)
        tpStatistikMain.Size = New System.Drawing.Size(375, 214)
        tpStatistikMain.TabIndex = 0
        tpStatistikMain.Text = "Fibu"
        '
        'GrpStatistikSaldenlisten
        '
        GrpStatistikSaldenlisten.Controls.Add(LblUebStatSusaSach)
        GrpStatistikSaldenlisten.Controls.Add(LblStatistikSaldenlisteSachkonten)
        GrpStatistikSaldenlisten.Controls.Add(LblUebStatSusaKred)
        GrpStatistikSaldenlisten.Controls.Add(LblStatistikSaldenlisteKreditoren)
        GrpStatistikSaldenlisten.Controls.Add(LblStatistikSaldenlisteDebitoren)
        GrpStatistikSaldenlisten.Controls.Add(LblUebStatSusaDeb)
        GrpStatistikSaldenlisten.Location = New System.Drawing.Point(6, 130)
        GrpStatistikSaldenlisten.Name = "GrpStatistikSaldenlisten"
        GrpStatistikSaldenlisten.Size = New System.Drawing.Size(185, 80)
        GrpStatistikSaldenlisten.TabIndex = 19
        GrpStatistikSaldenlisten.TabStop = False
        GrpStatistikSaldenlisten.Text = "Saldenlisten"
        '
        'LblUebStatSusaSach
        '
        LblUebStatSusaSach.AutoSize = True
        LblUebStatSusaSach.Location = New System.Drawing.Point(7, 63)
        LblUebStatSusaSach.Name = "LblUebStatSusaSach"
        LblUebStatSusaSach.Size = New System.Drawing.Size(65, 13)
        LblUebStatSusaSach.TabIndex = 14
        LblUebStatSusaSach.Text = "Sachkonten"
        '
        'LblStatistikSaldenlisteSachkonten
        '
        LblStatistikSaldenlisteSachkonten.Location = New System.Drawing.Point(93, 63)
        LblStatistikSaldenlisteSachkonten.Name = "LblStatistikSaldenlisteSachkonten"
        LblStatistikSaldenlisteSachkonten.Size = New System.Drawing.Size(78, 13)
        LblStatistikSaldenlisteSachkonten.TabIndex = 15
        LblStatistikSaldenlisteSachkonten.Text = "Label1"
        LblStatistikSaldenlisteSachkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatSusaKred
        '
        LblUebStatSusaKred.AutoSize = True
        LblUebStatSusaKred.Location = New System.Drawing.Point(7, 40)
        LblUebStatSusaKred.Name = "LblUebStatSusaKred"
        LblUebStatSusaKred.Size = New System.Drawing.Size(55, 13)
        LblUebStatSusaKred.TabIndex = 18
        LblUebStatSusaKred.Text = "Kreditoren"
        '
        'LblStatistikSaldenlisteKreditoren
        '
        LblStatistikSaldenlisteKreditoren.Location = New System.Drawing.Point(93, 40)
        LblStatistikSaldenlisteKreditoren.Name = "LblStatistikSaldenlisteKreditoren"
        LblStatistikSaldenlisteKreditoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikSaldenlisteKreditoren.TabIndex = 19
        LblStatistikSaldenlisteKreditoren.Text = "Label1"
        LblStatistikSaldenlisteKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblStatistikSaldenlisteDebitoren
        '
        LblStatistikSaldenlisteDebitoren.Location = New System.Drawing.Point(93, 17)
        LblStatistikSaldenlisteDebitoren.Name = "LblStatistikSaldenlisteDebitoren"
        LblStatistikSaldenlisteDebitoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikSaldenlisteDebitoren.TabIndex = 17
        LblStatistikSaldenlisteDebitoren.Text = "Label1"
        LblStatistikSaldenlisteDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatSusaDeb
        '
        LblUebStatSusaDeb.AutoSize = True
        LblUebStatSusaDeb.Location = New System.Drawing.Point(7, 17)
        LblUebStatSusaDeb.Name = "LblUebStatSusaDeb"
        LblUebStatSusaDeb.Size = New System.Drawing.Size(53, 13)
        LblUebStatSusaDeb.TabIndex = 16
        LblUebStatSusaDeb.Text = "Debitoren"
        '
        'GrpStatistikOp
        '
        GrpStatistikOp.Controls.Add(LblUebStatOpDeb)
        GrpStatistikOp.Controls.Add(LblStatistikOpListeSachkonten)
        GrpStatistikOp.Controls.Add(LblStatistikOpListeDebitoren)
        GrpStatistikOp.Controls.Add(LblUebStatOpKred)
        GrpStatistikOp.Controls.Add(LblStatistikOpListeKreditoren)
        GrpStatistikOp.Controls.Add(LblUebStatOpSach)
        GrpStatistikOp.Location = New System.Drawing.Point(194, 130)
        GrpStatistikOp.Name = "GrpStatistikOp"
        GrpStatistikOp.Size = New System.Drawing.Size(175, 80)
        GrpStatistikOp.TabIndex = 20
        GrpStatistikOp.TabStop = False
        GrpStatistikOp.Text = "Offene Posten"
        '
        'LblUebStatOpDeb
        '
        LblUebStatOpDeb.AutoSize = True
        LblUebStatOpDeb.Location = New System.Drawing.Point(6, 17)
        LblUebStatOpDeb.Name = "LblUebStatOpDeb"
        LblUebStatOpDeb.Size = New System.Drawing.Size(56, 13)
        LblUebStatOpDeb.TabIndex = 20
        LblUebStatOpDeb.Text = "Debitoren:"
        '
        'LblStatistikOpListeSachkonten
        '
        LblStatistikOpListeSachkonten.Location = New System.Drawing.Point(91, 63)
        LblStatistikOpListeSachkonten.Name = "LblStatistikOpListeSachkonten"
        LblStatistikOpListeSachkonten.Size = New System.Drawing.Size(78, 13)
        LblStatistikOpListeSachkonten.TabIndex = 25
        LblStatistikOpListeSachkonten.Text = "Label1"
        LblStatistikOpListeSachkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblStatistikOpListeDebitoren
        '
        LblStatistikOpListeDebitoren.Location = New System.Drawing.Point(91, 17)
        LblStatistikOpListeDebitoren.Name = "LblStatistikOpListeDebitoren"
        LblStatistikOpListeDebitoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikOpListeDebitoren.TabIndex = 21
        LblStatistikOpListeDebitoren.Text = "Label1"
        LblStatistikOpListeDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatOpKred
        '
        LblUebStatOpKred.AutoSize = True
        LblUebStatOpKred.Location = New System.Drawing.Point(7, 40)
        LblUebStatOpKred.Name = "LblUebStatOpKred"
        LblUebStatOpKred.Size = New System.Drawing.Size(58, 13)
        LblUebStatOpKred.TabIndex = 22
        LblUebStatOpKred.Text = "Kreditoren:"
        '
        'LblStatistikOpListeKreditoren
        '
        LblStatistikOpListeKreditoren.Location = New System.Drawing.Point(91, 40)
        LblStatistikOpListeKreditoren.Name = "LblStatistikOpListeKreditoren"
        LblStatistikOpListeKreditoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikOpListeKreditoren.TabIndex = 23
        LblStatistikOpListeKreditoren.Text = "Label1"
        LblStatistikOpListeKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatOpSach
        '
        LblUebStatOpSach.AutoSize = True
        LblUebStatOpSach.Location = New System.Drawing.Point(6, 63)
        LblUebStatOpSach.Name = "LblUebStatOpSach"
        LblUebStatOpSach.Size = New System.Drawing.Size(68, 13)
        LblUebStatOpSach.TabIndex = 24
        LblUebStatOpSach.Text = "Sachkonten:"
        '
        'GrpStatistikStammdaten
        '
        GrpStatistikStammdaten.Controls.Add(Label13)
        GrpStatistikStammdaten.Controls.Add(LblStatistikBuKr)
        GrpStatistikStammdaten.Controls.Add(LblUebStatSachkonten)
        GrpStatistikStammdaten.Controls.Add(LblUebStatKreditoren)
        GrpStatistikStammdaten.Controls.Add(LblStatistikKreditoren)
        GrpStatistikStammdaten.Controls.Add(LblStatistikUnterkonten)
        GrpStatistikStammdaten.Controls.Add(LblUebStatDebitoren)
        GrpStatistikStammdaten.Controls.Add(LblStatistikSachkonten)
        GrpStatistikStammdaten.Controls.Add(LblStatistikDebitoren)
        GrpStatistikStammdaten.Controls.Add(LabLblUebStatUkto)
        GrpStatistikStammdaten.Location = New System.Drawing.Point(6, 4)
        GrpStatistikStammdaten.Name = "GrpStatistikStammdaten"
        GrpStatistikStammdaten.Size = New System.Drawing.Size(185, 125)
        GrpStatistikStammdaten.TabIndex = 9
        GrpStatistikStammdaten.TabStop = False
        '
        'Label13
        '
        Label13.AutoSize = True
        Label13.Location = New System.Drawing.Point(7, 102)
        Label13.Name = "Label13"
        Label13.Size = New System.Drawing.Size(86, 13)
        Label13.TabIndex = 28
        Label13.Text = "Buchungskreise:"
        '
        'LblStatistikBuKr
        '
        LblStatistikBuKr.Location = New System.Drawing.Point(93, 102)
        LblStatistikBuKr.Name = "LblStatistikBuKr"
        LblStatistikBuKr.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuKr.TabIndex = 29
        LblStatistikBuKr.Text = "Label1"
        LblStatistikBuKr.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatSachkonten
        '
        LblUebStatSachkonten.AutoSize = True
        LblUebStatSachkonten.Location = New System.Drawing.Point(7, 58)
        LblUebStatSachkonten.Name = "LblUebStatSachkonten"
        LblUebStatSachkonten.Size = New System.Drawing.Size(68, 13)
        LblUebStatSachkonten.TabIndex = 10
        LblUebStatSachkonten.Text = "Sachkonten:"
        '
        'LblUebStatKreditoren
        '
        LblUebStatKreditoren.AutoSize = True
        LblUebStatKreditoren.Location = New System.Drawing.Point(7, 36)
        LblUebStatKreditoren.Name = "LblUebStatKreditoren"
        LblUebStatKreditoren.Size = New System.Drawing.Size(58, 13)
        LblUebStatKreditoren.TabIndex = 1
        LblUebStatKreditoren.Text = "Kreditoren:"
        '
        'LblStatistikKreditoren
        '
        LblStatistikKreditoren.Location = New System.Drawing.Point(93, 36)
        LblStatistikKreditoren.Name = "LblStatistikKreditoren"
        LblStatistikKreditoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikKreditoren.TabIndex = 9
        LblStatistikKreditoren.Text = "Label1"
        LblStatistikKreditoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblStatistikUnterkonten
        '
        LblStatistikUnterkonten.Location = New System.Drawing.Point(94, 80)
        LblStatistikUnterkonten.Name = "LblStatistikUnterkonten"
        LblStatistikUnterkonten.Size = New System.Drawing.Size(78, 13)
        LblStatistikUnterkonten.TabIndex = 15
        LblStatistikUnterkonten.Text = "Label1"
        LblStatistikUnterkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatDebitoren
        '
        LblUebStatDebitoren.AutoSize = True
        LblUebStatDebitoren.Location = New System.Drawing.Point(7, 14)
        LblUebStatDebitoren.Name = "LblUebStatDebitoren"
        LblUebStatDebitoren.Size = New System.Drawing.Size(56, 13)
        LblUebStatDebitoren.TabIndex = 11
        LblUebStatDebitoren.Text = "Debitoren:"
        '
        'LblStatistikSachkonten
        '
        LblStatistikSachkonten.Location = New System.Drawing.Point(94, 58)
        LblStatistikSachkonten.Name = "LblStatistikSachkonten"
        LblStatistikSachkonten.Size = New System.Drawing.Size(78, 13)
        LblStatistikSachkonten.TabIndex = 12
        LblStatistikSachkonten.Text = "Label1"
        LblStatistikSachkonten.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblStatistikDebitoren
        '
        LblStatistikDebitoren.Location = New System.Drawing.Point(93, 14)
        LblStatistikDebitoren.Name = "LblStatistikDebitoren"
        LblStatistikDebitoren.Size = New System.Drawing.Size(78, 13)
        LblStatistikDebitoren.TabIndex = 13
        LblStatistikDebitoren.Text = "Label1"
        LblStatistikDebitoren.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabLblUebStatUkto
        '
        LabLblUebStatUkto.AutoSize = True
        LabLblUebStatUkto.Location = New System.Drawing.Point(7, 80)
        LabLblUebStatUkto.Name = "LabLblUebStatUkto"
        LabLblUebStatUkto.Size = New System.Drawing.Size(69, 13)
        LabLblUebStatUkto.TabIndex = 14
        LabLblUebStatUkto.Text = "Unterkonten:"
        '
        'GrpStatistikBewegungen
        '
        GrpStatistikBewegungen.Controls.Add(LblUebStatSV)
        GrpStatistikBewegungen.Controls.Add(LblStatistikBuchungenSV)
        GrpStatistikBewegungen.Controls.Add(LblUebStatKost2)
        GrpStatistikBewegungen.Controls.Add(LblStatistikBuchungenKost2)
        GrpStatistikBewegungen.Controls.Add(LblUebStatKost1)
        GrpStatistikBewegungen.Controls.Add(LblStatistikBuchungenKost1)
        GrpStatistikBewegungen.Controls.Add(LblUebStatBuchungenBelege)
        GrpStatistikBewegungen.Controls.Add(LblStatistikBuchungenBelege)
        GrpStatistikBewegungen.Controls.Add(LblUebStatBuchungen)
        GrpStatistikBewegungen.Controls.Add(LblStatistikBuchungen)
        GrpStatistikBewegungen.Location = New System.Drawing.Point(194, 4)
        GrpStatistikBewegungen.Name = "GrpStatistikBewegungen"
        GrpStatistikBewegungen.Size = New System.Drawing.Size(175, 125)
        GrpStatistikBewegungen.TabIndex = 16
        GrpStatistikBewegungen.TabStop = False
        '
        'LblUebStatSV
        '
        LblUebStatSV.AutoSize = True
        LblUebStatSV.Location = New System.Drawing.Point(6, 102)
        LblUebStatSV.Name = "LblUebStatSV"
        LblUebStatSV.Size = New System.Drawing.Size(79, 13)
        LblUebStatSV.TabIndex = 15
        LblUebStatSV.Text = "- Saldovorträge"
        '
        'LblStatistikBuchungenSV
        '
        LblStatistikBuchungenSV.Location = New System.Drawing.Point(91, 102)
        LblStatistikBuchungenSV.Name = "LblStatistikBuchungenSV"
        LblStatistikBuchungenSV.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuchungenSV.TabIndex = 16
        LblStatistikBuchungenSV.Text = "Label1"
        LblStatistikBuchungenSV.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatKost2
        '
        LblUebStatKost2.AutoSize = True
        LblUebStatKost2.Location = New System.Drawing.Point(7, 80)
        LblUebStatKost2.Name = "LblUebStatKost2"
        LblUebStatKost2.Size = New System.Drawing.Size(43, 13)
        LblUebStatKost2.TabIndex = 13
        LblUebStatKost2.Text = "- Kost2:"
        '
        'LblStatistikBuchungenKost2
        '
        LblStatistikBuchungenKost2.Location = New System.Drawing.Point(91, 80)
        LblStatistikBuchungenKost2.Name = "LblStatistikBuchungenKost2"
        LblStatistikBuchungenKost2.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuchungenKost2.TabIndex = 14
        LblStatistikBuchungenKost2.Text = "Label1"
        LblStatistikBuchungenKost2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatKost1
        '
        LblUebStatKost1.AutoSize = True
        LblUebStatKost1.Location = New System.Drawing.Point(6, 58)
        LblUebStatKost1.Name = "LblUebStatKost1"
        LblUebStatKost1.Size = New System.Drawing.Size(43, 13)
        LblUebStatKost1.TabIndex = 11
        LblUebStatKost1.Text = "- Kost1:"
        '
        'LblStatistikBuchungenKost1
        '
        LblStatistikBuchungenKost1.Location = New System.Drawing.Point(91, 58)
        LblStatistikBuchungenKost1.Name = "LblStatistikBuchungenKost1"
        LblStatistikBuchungenKost1.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuchungenKost1.TabIndex = 12
        LblStatistikBuchungenKost1.Text = "Label1"
        LblStatistikBuchungenKost1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatBuchungenBelege
        '
        LblUebStatBuchungenBelege.AutoSize = True
        LblUebStatBuchungenBelege.Location = New System.Drawing.Point(6, 36)
        LblUebStatBuchungenBelege.Name = "LblUebStatBuchungenBelege"
        LblUebStatBuchungenBelege.Size = New System.Drawing.Size(80, 13)
        LblUebStatBuchungenBelege.TabIndex = 9
        LblUebStatBuchungenBelege.Text = "- mit Beleglinks:"
        '
        'LblStatistikBuchungenBelege
        '
        LblStatistikBuchungenBelege.Location = New System.Drawing.Point(91, 36)
        LblStatistikBuchungenBelege.Name = "LblStatistikBuchungenBelege"
        LblStatistikBuchungenBelege.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuchungenBelege.TabIndex = 10
        LblStatistikBuchungenBelege.Text = "Label1"
        LblStatistikBuchungenBelege.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblUebStatBuchungen
        '
        LblUebStatBuchungen.AutoSize = True
        LblUebStatBuchungen.Location = New System.Drawing.Point(6, 14)
        LblUebStatBuchungen.Name = "LblUebStatBuchungen"
        LblUebStatBuchungen.Size = New System.Drawing.Size(65, 13)
        LblUebStatBuchungen.TabIndex = 0
        LblUebStatBuchungen.Text = "Buchungen:"
        '
        'LblStatistikBuchungen
        '
        LblStatistikBuchungen.Location = New System.Drawing.Point(91, 14)
        LblStatistikBuchungen.Name = "LblStatistikBuchungen"
        LblStatistikBuchungen.Size = New System.Drawing.Size(78, 13)
        LblStatistikBuchungen.TabIndex = 8
        LblStatistikBuchungen.Text = "Label1"
        LblStatistikBuchungen.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tpStatistikBelege
        '
        tpStatistikBelege.BackColor = System.Drawing.SystemColors.ButtonFace
        tpStatistikBelege.Controls.Add(grpStatistikAufbereitet)
        tpStatistikBelege.Controls.Add(grpStatistikOriginale)
        tpStatistikBelege.Location = New System.Drawing.Point(4, 22)
        tpStatistikBelege.Name = "tpStatistikBelege"
        tpStatistikBelege.Padding = New System.Windows.Forms.Padding(3)
        tpStatistikBelege.Size = New System.Drawing.Size(375, 214)
        tpStatistikBelege.TabIndex = 1
        tpStatistikBelege.Text = "Belege"
        '
        'grpStatistikAufbereitet
        '
        grpStatistikAufbereitet.Controls.Add(lblStatAufbereitetAnzahlMehrseitig)
        grpStatistikAufbereitet.Controls.Add(Label23)
        grpStatistikAufbereitet.Location = New System.Drawing.Point(209, 4)
        grpStatistikAufbereitet.Name = "grpStatistikAufbereitet"
        grpStatistikAufbereitet.Size = New System.Drawing.Size(150, 186)
        grpStatistikAufbereitet.TabIndex = 12
        grpStatistikAufbereitet.TabStop = False
        grpStatistikAufbereitet.Text = "Aufbereitet"
        '
        'lblStatAufbereitetAnzahlMehrseitig
        '
        lblStatAufbereitetAnzahlMehrseitig.Location = New System.Drawing.Point(79, 27)
        lblStatAufbereitetAnzahlMehrseitig.Name = "lblStatAufbereitetAnzahlMehrseitig"
        lblStatAufbereitetAnzahlMehrseitig.Size = New System.Drawing.Size(65, 13)
        lblStatAufbereitetAnzahlMehrseitig.TabIndex = 6
        lblStatAufbereitetAnzahlMehrseitig.Text = "label8"
        lblStatAufbereitetAnzahlMehrseitig.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label23
        '
        Label23.AutoSize = True
        Label23.Location = New System.Drawing.Point(6, 27)
        Label23.Name = "Label23"
        Label23.Size = New System.Drawing.Size(64, 13)
        Label23.TabIndex = 1
        Label23.Text = "Mehrseitige:"
        '
        'grpStatistikOriginale
        '
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlFormateAndere)
        grpStatistikOriginale.Controls.Add(LblStatistikBelegeOriginal)
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlAndere)
        grpStatistikOriginale.Controls.Add(Label14)
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlJpg)
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlPdf)
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlFormateArchivDvd)
        grpStatistikOriginale.Controls.Add(lblStatOrgAnzahlTif)
        grpStatistikOriginale.Controls.Add(Label17)
        grpStatistikOriginale.Controls.Add(Label18)
        grpStatistikOriginale.Controls.Add(Label19)
        grpStatistikOriginale.Controls.Add(Label20)
        grpStatistikOriginale.Controls.Add(Label21)
        grpStatistikOriginale.Controls.Add(Label22)
        grpStatistikOriginale.Location = New System.Drawing.Point(6, 4)
        grpStatistikOriginale.Name = "grpStatistikOriginale"
        grpStatistikOriginale.Size = New System.Drawing.Size(195, 187)
        grpStatistikOriginale.TabIndex = 10
        grpStatistikOriginale.TabStop = False
        grpStatistikOriginale.Text = "Originale"
        '
        'lblStatOrgAnzahlFormateAndere
        '
        lblStatOrgAnzahlFormateAndere.Location = New System.Drawing.Point(123, 73)
        lblStatOrgAnzahlFormateAndere.Name = "lblStatOrgAnzahlFormateAndere"
        lblStatOrgAnzahlFormateAndere.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlFormateAndere.TabIndex = 16
        lblStatOrgAnzahlFormateAndere.Text = "label11"
        lblStatOrgAnzahlFormateAndere.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LblStatistikBelegeOriginal
        '
        LblStatistikBelegeOriginal.Location = New System.Drawing.Point(110, 29)
        LblStatistikBelegeOriginal.Name = "LblStatistikBelegeOriginal"
        LblStatistikBelegeOriginal.Size = New System.Drawing.Size(78, 13)
        LblStatistikBelegeOriginal.TabIndex = 27
        LblStatistikBelegeOriginal.Text = "Label1"
        LblStatistikBelegeOriginal.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatOrgAnzahlAndere
        '
        lblStatOrgAnzahlAndere.Location = New System.Drawing.Point(123, 161)
        lblStatOrgAnzahlAndere.Name = "lblStatOrgAnzahlAndere"
        lblStatOrgAnzahlAndere.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlAndere.TabIndex = 9
        lblStatOrgAnzahlAndere.Text = "label11"
        lblStatOrgAnzahlAndere.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label14
        '
        Label14.AutoSize = True
        Label14.Location = New System.Drawing.Point(7, 73)
        Label14.Name = "Label14"
        Label14.Size = New System.Drawing.Size(91, 13)
        Label14.TabIndex = 15
        Label14.Text = "- Andere Formate:"
        '
        'lblStatOrgAnzahlJpg
        '
        lblStatOrgAnzahlJpg.Location = New System.Drawing.Point(123, 139)
        lblStatOrgAnzahlJpg.Name = "lblStatOrgAnzahlJpg"
        lblStatOrgAnzahlJpg.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlJpg.TabIndex = 8
        lblStatOrgAnzahlJpg.Text = "label12"
        lblStatOrgAnzahlJpg.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatOrgAnzahlPdf
        '
        lblStatOrgAnzahlPdf.Location = New System.Drawing.Point(123, 117)
        lblStatOrgAnzahlPdf.Name = "lblStatOrgAnzahlPdf"
        lblStatOrgAnzahlPdf.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlPdf.TabIndex = 7
        lblStatOrgAnzahlPdf.Text = "label9"
        lblStatOrgAnzahlPdf.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatOrgAnzahlFormateArchivDvd
        '
        lblStatOrgAnzahlFormateArchivDvd.Location = New System.Drawing.Point(123, 51)
        lblStatOrgAnzahlFormateArchivDvd.Name = "lblStatOrgAnzahlFormateArchivDvd"
        lblStatOrgAnzahlFormateArchivDvd.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlFormateArchivDvd.TabIndex = 14
        lblStatOrgAnzahlFormateArchivDvd.Text = "label11"
        lblStatOrgAnzahlFormateArchivDvd.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatOrgAnzahlTif
        '
        lblStatOrgAnzahlTif.Location = New System.Drawing.Point(123, 95)
        lblStatOrgAnzahlTif.Name = "lblStatOrgAnzahlTif"
        lblStatOrgAnzahlTif.Size = New System.Drawing.Size(65, 13)
        lblStatOrgAnzahlTif.TabIndex = 6
        lblStatOrgAnzahlTif.Text = "label8"
        lblStatOrgAnzahlTif.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label17
        '
        Label17.AutoSize = True
        Label17.Location = New System.Drawing.Point(7, 51)
        Label17.Name = "Label17"
        Label17.Size = New System.Drawing.Size(107, 13)
        Label17.TabIndex = 13
        Label17.Text = "- Archiv-DVD-Format:"
        '
        'Label18
        '
        Label18.AutoSize = True
        Label18.Location = New System.Drawing.Point(7, 161)
        Label18.Name = "Label18"
        Label18.Size = New System.Drawing.Size(82, 13)
        Label18.TabIndex = 4
        Label18.Text = "- davon andere:"
        '
        'Label19
        '
        Label19.AutoSize = True
        Label19.Location = New System.Drawing.Point(7, 139)
        Label19.Name = "Label19"
        Label19.Size = New System.Drawing.Size(63, 13)
        Label19.TabIndex = 3
        Label19.Text = "- davon jpg:"
        '
        'Label20
        '
        Label20.AutoSize = True
        Label20.Location = New System.Drawing.Point(7, 117)
        Label20.Name = "Label20"
        Label20.Size = New System.Drawing.Size(70, 13)
        Label20.TabIndex = 2
        Label20.Text = "- davon PDF:"
        '
        'Label21
        '
        Label21.AutoSize = True
        Label21.Location = New System.Drawing.Point(7, 95)
        Label21.Name = "Label21"
        Label21.Size = New System.Drawing.Size(65, 13)
        Label21.TabIndex = 1
        Label21.Text = "- davon TIF:"
        '
        'Label22
        '
        Label22.AutoSize = True
        Label22.Location = New System.Drawing.Point(7, 29)
        Label22.Name = "Label22"
        Label22.Size = New System.Drawing.Size(77, 13)
        Label22.TabIndex = 0
        Label22.Text = "Originalbelege:"
        '
        'tpStatistikInventar
        '
        tpStatistikInventar.BackColor = System.Drawing.SystemColors.ButtonFace
        tpStatistikInventar.Controls.Add(grpStatistikInventar)
        tpStatistikInventar.Location = New System.Drawing.Point(4, 22)
        tpStatistikInventar.Name = "tpStatistikInventar"
        tpStatistikInventar.Size = New System.Drawing.Size(375, 214)
        tpStatistikInventar.TabIndex = 2
        tpStatistikInventar.Text = "Inventar"
        '
        'grpStatistikInventar
        '
        grpStatistikInventar.Controls.Add(Label9)
        grpStatistikInventar.Controls.Add(lblStatInventarAbgang)
        grpStatistikInventar.Controls.Add(lblStatInventarStamm)
        grpStatistikInventar.Controls.Add(Label25)
        grpStatistikInventar.Controls.Add(lblStatInventarZugang)
        grpStatistikInventar.Controls.Add(Label27)
        grpStatistikInventar.Location = New System.Drawing.Point(6, 4)
        grpStatistikInventar.Name = "grpStatistikInventar"
        grpStatistikInventar.Size = New System.Drawing.Size(363, 88)
        grpStatistikInventar.TabIndex = 21
        grpStatistikInventar.TabStop = False
        '
        'Label9
        '
        Label9.AutoSize = True
        Label9.Location = New System.Drawing.Point(6, 17)
        Label9.Name = "Label9"
        Label9.Size = New System.Drawing.Size(79, 13)
        Label9.TabIndex = 20
        Label9.Text = "Inventarstamm:"
        '
        'lblStatInventarAbgang
        '
        lblStatInventarAbgang.Location = New System.Drawing.Point(91, 63)
        lblStatInventarAbgang.Name = "lblStatInventarAbgang"
        lblStatInventarAbgang.Size = New System.Drawing.Size(78, 13)
        lblStatInventarAbgang.TabIndex = 25
        lblStatInventarAbgang.Text = "Label1"
        lblStatInventarAbgang.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblStatInventarStamm
        '
        lblStatInventarStamm.Location = New System.Drawing.Point(91, 17)
        lblStatInventarStamm.Name = "lblStatInventarStamm"
        lblStatInventarStamm.Size = New System.Drawing.Size(78, 13)
        lblStatInventarStamm.TabIndex = 21
        lblStatInventarStamm.Text = "Label1"
        lblStatInventarStamm.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label25
        '
        Label25.AutoSize = True
        Label25.Location = New System.Drawing.Point(7, 40)
        Label25.Name = "Label25"
        Label25.Size = New System.Drawing.Size(53, 13)
        Label25.TabIndex = 22
        Label25.Text = "Zugänge:"
        '
        'lblStatInventarZugang
        '
        lblStatInventarZugang.Location = New System.Drawing.Point(91, 40)
        lblStatInventarZugang.Name = "lblStatInventarZugang"
        lblStatInventarZugang.Size = New System.Drawing.Size(78, 13)
        lblStatInventarZugang.TabIndex = 23
        lblStatInventarZugang.Text = "Label1"
        lblStatInventarZugang.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label27
        '
        Label27.AutoSize = True
        Label27.Location = New System.Drawing.Point(6, 63)
        Label27.Name = "Label27"
        Label27.Size = New System.Drawing.Size(53, 13)
        Label27.TabIndex = 24
        Label27.Text = "Abgänge:"
        '
        'TabControlSKR
        '
        TabControlSKR.Controls.Add(TabPageSkrMain)
        TabControlSKR.Controls.Add(TabPageSkrDetails)
        TabControlSKR.Controls.Add(TabPageSkrKrWechsel)
        TabControlSKR.Controls.Add(TabPageSkrSkipkonten)
        TabControlSKR.Controls.Add(TabPageSkrFF)
        TabControlSKR.Location = New System.Drawing.Point(360, 113)
        TabControlSKR.Multiline = True
        TabControlSKR.Name = "TabControlSKR"
        TabControlSKR.SelectedIndex = 0
        TabControlSKR.Size = New System.Drawing.Size(413, 310)
        TabControlSKR.TabIndex = 4
        '
        'TabPageSkrMain
        '
        TabPageSkrMain.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSkrMain.Controls.Add(GrpSkrSkipBereiche)
        TabPageSkrMain.Controls.Add(GrpPraefixPerskto)
        TabPageSkrMain.Controls.Add(GrpSkrNeu)
        TabPageSkrMain.Controls.Add(GrpSkrAlt)
        TabPageSkrMain.Location = New System.Drawing.Point(4, 22)
        TabPageSkrMain.Name = "TabPageSkrMain"
        TabPageSkrMain.Padding = New System.Windows.Forms.Padding(3)
        TabPageSkrMain.Size = New System.Drawing.Size(405, 284)
        TabPageSkrMain.TabIndex = 0
        TabPageSkrMain.Text = "SKR"
        '
        'GrpPraefixPerskto
        '
        GrpPraefixPerskto.Controls.Add(Label16)
        GrpPraefixPerskto.Controls.Add(Label15)
        GrpPraefixPerskto.Controls.Add(ChkPraefixJN)
        GrpPraefixPerskto.Controls.Add(TxtPraefixKreditoren)
        GrpPraefixPerskto.Controls.Add(TxtPraefixDebitoren)
        GrpPraefixPerskto.Location = New System.Drawing.Point(6, 239)
        GrpPraefixPerskto.Name = "GrpPraefixPerskto"
        GrpPraefixPerskto.Size = New System.Drawing.Size(239, 40)
        GrpPraefixPerskto.TabIndex = 3
        GrpPraefixPerskto.TabStop = False
        GrpPraefixPerskto.Text = "Personenkonten"
        '
        'Label16
        '
        Label16.AutoSize = True
        Label16.Location = New System.Drawing.Point(190, 17)
        Label16.Name = "Label16"
        Label16.Size = New System.Drawing.Size(20, 13)
        Label16.TabIndex = 32
        Label16.Text = "K="
        ToolTip1.SetToolTip(Label16, "Kreditoren")
        '
        'Label15
        '
        Label15.AutoSize = True
        Label15.Location = New System.Drawing.Point(141, 17)
        Label15.Name = "Label15"
        Label15.Size = New System.Drawing.Size(21, 13)
        Label15.TabIndex = 31
        Label15.Text = "D="
        ToolTip1.SetToolTip(Label15, "Debitoren")
        '
        'ChkPraefixJN
        '
        ChkPraefixJN.AutoSize = True
        ChkPraefixJN.Location = New System.Drawing.Point(9, 16)
        ChkPraefixJN.Name = "ChkPraefixJN"
        ChkPraefixJN.Size = New System.Drawing.Size(79, 17)
        ChkPraefixJN.TabIndex = 12
        ChkPraefixJN.Text = "Erste Stelle"
        ChkPraefixJN.UseVisualStyleBackColor = True
        '
        'TxtPraefixKreditoren
        '
        TxtPraefixKreditoren.Location = New System.Drawing.Point(213, 14)
        TxtPraefixKreditoren.MaxLength = 1
        TxtPraefixKreditoren.Name = "TxtPraefixKreditoren"
        TxtPraefixKreditoren.Size = New System.Drawing.Size(16, 20)
        TxtPraefixKreditoren.TabIndex = 14
        '
        'TxtPraefixDebitoren
        '
        TxtPraefixDebitoren.Location = New System.Drawing.Point(166, 14)
        TxtPraefixDebitoren.MaxLength = 1
        TxtPraefixDebitoren.Name = "TxtPraefixDebitoren"
        TxtPraefixDebitoren.Size = New System.Drawing.Size(16, 20)
        TxtPraefixDebitoren.TabIndex = 13
        '
        'GrpSkrNeu
        '
        GrpSkrNeu.Controls.Add(txtMultiplikatorPersonen)
        GrpSkrNeu.Controls.Add(LblFreieFelderJN)
        GrpSkrNeu.Controls.Add(txtMultiplikatorSachkonten)
        GrpSkrNeu.Controls.Add(CbxFreieFelderJN)
        GrpSkrNeu.Controls.Add(LblOpVerwaltung)
        GrpSkrNeu.Controls.Add(CbxOpVerwaltung)
        GrpSkrNeu.Controls.Add(LblSkrNeuAddison)
        GrpSkrNeu.Controls.Add(LblVerrechnung)
        GrpSkrNeu.Controls.Add(LblMultiplizierenPersonen)
        GrpSkrNeu.Controls.Add(LblSkrNeuBasis)
        GrpSkrNeu.Controls.Add(CbxSkrNeu)
        GrpSkrNeu.Controls.Add(CbxSkrNeuLaengePersonenkonten)
        GrpSkrNeu.Controls.Add(LblVersteuerungsZeitraum)
        GrpSkrNeu.Controls.Add(TxtSkrNeuAddison)
        GrpSkrNeu.Controls.Add(LblNeuLaengeKonten)
        GrpSkrNeu.Controls.Add(CbxVersteuerungsZeitraum)
        GrpSkrNeu.Controls.Add(LblMultiplizierenSachkonten)
        GrpSkrNeu.Controls.Add(CbxSkrNeuLaengeSachkonten)
        GrpSkrNeu.Controls.Add(TxtVerrechnung)
        GrpSkrNeu.Controls.Add(LblVersteuerungsArt)
        GrpSkrNeu.Controls.Add(CbxVersteuerungsArt)
        GrpSkrNeu.Location = New System.Drawing.Point(6, 68)
        GrpSkrNeu.Name = "GrpSkrNeu"
        GrpSkrNeu.Size = New System.Drawing.Size(393, 168)
        GrpSkrNeu.TabIndex = 2
        GrpSkrNeu.TabStop = False
        GrpSkrNeu.Text = "Neuer SKR"
        '
        'txtMultiplikatorPersonen
        '
        txtMultiplikatorPersonen.Location = New System.Drawing.Point(288, 71)
        txtMultiplikatorPersonen.Name = "txtMultiplikatorPersonen"
        txtMultiplikatorPersonen.Size = New System.Drawing.Size(92, 20)
        txtMultiplikatorPersonen.TabIndex = 67
        '
        'LblFreieFelderJN
        '
        LblFreieFelderJN.AutoSize = True
        LblFreieFelderJN.Location = New System.Drawing.Point(177, 129)
        LblFreieFelderJN.Name = "LblFreieFelderJN"
        LblFreieFelderJN.Size = New System.Drawing.Size(130, 13)
        LblFreieFelderJN.TabIndex = 65
        LblFreieFelderJN.Text = "Freie Felder übernehmen?"
        '
        'txtMultiplikatorSachkonten
        '
        txtMultiplikatorSachkonten.Location = New System.Drawing.Point(288, 45)
        txtMultiplikatorSachkonten.Name = "txtMultiplikatorSachkonten"
        txtMultiplikatorSachkonten.Size = New System.Drawing.Size(92, 20)
        txtMultiplikatorSachkonten.TabIndex = 66
        '
        'CbxFreieFelderJN
        '
        CbxFreieFelderJN.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxFreieFelderJN.FormattingEnabled = True
        CbxFreieFelderJN.Location = New System.Drawing.Point(323, 126)
        CbxFreieFelderJN.Name = "CbxFreieFelderJN"
        CbxFreieFelderJN.Size = New System.Drawing.Size(57, 21)
        CbxFreieFelderJN.TabIndex = 11
        '
        'LblOpVerwaltung
        '
        LblOpVerwaltung.AutoSize = True
        LblOpVerwaltung.Location = New System.Drawing.Point(6, 129)
        LblOpVerwaltung.Name = "LblOpVerwaltung"
        LblOpVerwaltung.Size = New System.Drawing.Size(78, 13)
        LblOpVerwaltung.TabIndex = 21
        LblOpVerwaltung.Text = "OP-Verwaltung"
        '
        'CbxOpVerwaltung
        '
        CbxOpVerwaltung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxOpVerwaltung.FormattingEnabled = True
        CbxOpVerwaltung.Location = New System.Drawing.Point(89, 126)
        CbxOpVerwaltung.Name = "CbxOpVerwaltung"
        CbxOpVerwaltung.Size = New System.Drawing.Size(80, 21)
        CbxOpVerwaltung.TabIndex = 7
        '
        'LblSkrNeuAddison
        '
        LblSkrNeuAddison.AutoSize = True
        LblSkrNeuAddison.Location = New System.Drawing.Point(6, 48)
        LblSkrNeuAddison.Name = "LblSkrNeuAddison"
        LblSkrNeuAddison.Size = New System.Drawing.Size(64, 13)
        LblSkrNeuAddison.TabIndex = 63
        LblSkrNeuAddison.Text = "KR-Nummer"
        ToolTip1.SetToolTip(LblSkrNeuAddison, "Kontenrahmenwechsel hier möglich")
        '
        'LblVerrechnung
        '
        LblVerrechnung.AutoSize = True
        LblVerrechnung.Location = New System.Drawing.Point(177, 101)
        LblVerrechnung.Name = "LblVerrechnung"
        LblVerrechnung.Size = New System.Drawing.Size(100, 13)
        LblVerrechnung.TabIndex = 24
        LblVerrechnung.Text = "Verrechnungskonto"
        '
        'LblMultiplizierenPersonen
        '
        LblMultiplizierenPersonen.AutoSize = True
        LblMultiplizierenPersonen.Location = New System.Drawing.Point(177, 74)
        LblMultiplizierenPersonen.Name = "LblMultiplizierenPersonen"
        LblMultiplizierenPersonen.Size = New System.Drawing.Size(98, 13)
        LblMultiplizierenPersonen.TabIndex = 62
        LblMultiplizierenPersonen.Text = "Personen erweitern"
        '
        'LblSkrNeuBasis
        '
        LblSkrNeuBasis.AutoSize = True
        LblSkrNeuBasis.Location = New System.Drawing.Point(6, 22)
        LblSkrNeuBasis.Name = "LblSkrNeuBasis"
        LblSkrNeuBasis.Size = New System.Drawing.Size(50, 13)
        LblSkrNeuBasis.TabIndex = 59
        LblSkrNeuBasis.Text = "KR-Basis"
        ToolTip1.SetToolTip(LblSkrNeuBasis, "Kontenrahmenwechsel hier möglich")
        '
        'CbxSkrNeu
        '
        CbxSkrNeu.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrNeu.FormattingEnabled = True
        CbxSkrNeu.Location = New System.Drawing.Point(89, 19)
        CbxSkrNeu.Name = "CbxSkrNeu"
        CbxSkrNeu.Size = New System.Drawing.Size(47, 21)
        CbxSkrNeu.TabIndex = 1
        '
        'CbxSkrNeuLaengePersonenkonten
        '
        CbxSkrNeuLaengePersonenkonten.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrNeuLaengePersonenkonten.FormattingEnabled = True
        CbxSkrNeuLaengePersonenkonten.Location = New System.Drawing.Point(337, 18)
        CbxSkrNeuLaengePersonenkonten.Name = "CbxSkrNeuLaengePersonenkonten"
        CbxSkrNeuLaengePersonenkonten.Size = New System.Drawing.Size(43, 21)
        CbxSkrNeuLaengePersonenkonten.TabIndex = 3
        '
        'LblVersteuerungsZeitraum
        '
        LblVersteuerungsZeitraum.AutoSize = True
        LblVersteuerungsZeitraum.Location = New System.Drawing.Point(6, 101)
        LblVersteuerungsZeitraum.Name = "LblVersteuerungsZeitraum"
        LblVersteuerungsZeitraum.Size = New System.Drawing.Size(77, 13)
        LblVersteuerungsZeitraum.TabIndex = 19
        LblVersteuerungsZeitraum.Text = "Steuerzeitraum"
        '
        'TxtSkrNeuAddison
        '
        TxtSkrNeuAddison.Location = New System.Drawing.Point(89, 45)
        TxtSkrNeuAddison.Name = "TxtSkrNeuAddison"
        TxtSkrNeuAddison.Size = New System.Drawing.Size(47, 20)
        TxtSkrNeuAddison.TabIndex = 4
        '
        'LblNeuLaengeKonten
        '
        LblNeuLaengeKonten.AutoSize = True
        LblNeuLaengeKonten.Location = New System.Drawing.Point(177, 22)
        LblNeuLaengeKonten.Name = "LblNeuLaengeKonten"
        LblNeuLaengeKonten.Size = New System.Drawing.Size(104, 13)
        LblNeuLaengeKonten.TabIndex = 60
        LblNeuLaengeKonten.Text = "Länge Sach-Perskto"
        '
        'CbxVersteuerungsZeitraum
        '
        CbxVersteuerungsZeitraum.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxVersteuerungsZeitraum.FormattingEnabled = True
        CbxVersteuerungsZeitraum.Location = New System.Drawing.Point(89, 98)
        CbxVersteuerungsZeitraum.Name = "CbxVersteuerungsZeitraum"
        CbxVersteuerungsZeitraum.Size = New System.Drawing.Size(80, 21)
        CbxVersteuerungsZeitraum.TabIndex = 6
        '
        'LblMultiplizierenSachkonten
        '
        LblMultiplizierenSachkonten.AutoSize = True
        LblMultiplizierenSachkonten.Location = New System.Drawing.Point(177, 50)
        LblMultiplizierenSachkonten.Name = "LblMultiplizierenSachkonten"
        LblMultiplizierenSachkonten.Size = New System.Drawing.Size(105, 13)
        LblMultiplizierenSachkonten.TabIndex = 9
        LblMultiplizierenSachkonten.Text = "Sachkonto erweitern"
        '
        'CbxSkrNeuLaengeSachkonten
        '
        CbxSkrNeuLaengeSachkonten.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrNeuLaengeSachkonten.FormattingEnabled = True
        CbxSkrNeuLaengeSachkonten.Location = New System.Drawing.Point(288, 18)
        CbxSkrNeuLaengeSachkonten.Name = "CbxSkrNeuLaengeSachkonten"
        CbxSkrNeuLaengeSachkonten.Size = New System.Drawing.Size(43, 21)
        CbxSkrNeuLaengeSachkonten.TabIndex = 2
        '
        'TxtVerrechnung
        '
        TxtVerrechnung.Location = New System.Drawing.Point(288, 98)
        TxtVerrechnung.Name = "TxtVerrechnung"
        TxtVerrechnung.Size = New System.Drawing.Size(92, 20)
        TxtVerrechnung.TabIndex = 10
        '
        'LblVersteuerungsArt
        '
        LblVersteuerungsArt.AutoSize = True
        LblVersteuerungsArt.Location = New System.Drawing.Point(6, 74)
        LblVersteuerungsArt.Name = "LblVersteuerungsArt"
        LblVersteuerungsArt.Size = New System.Drawing.Size(80, 13)
        LblVersteuerungsArt.TabIndex = 12
        LblVersteuerungsArt.Text = "Steuerart          "
        '
        'CbxVersteuerungsArt
        '
        CbxVersteuerungsArt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxVersteuerungsArt.FormattingEnabled = True
        CbxVersteuerungsArt.Location = New System.Drawing.Point(89, 71)
        CbxVersteuerungsArt.Name = "CbxVersteuerungsArt"
        CbxVersteuerungsArt.Size = New System.Drawing.Size(80, 21)
        CbxVersteuerungsArt.TabIndex = 5
        '
        'GrpSkrAlt
        '
        GrpSkrAlt.Controls.Add(CbxSkrAlt)
        GrpSkrAlt.Controls.Add(LblSkrAlt)
        GrpSkrAlt.Controls.Add(CbxSkrAltLaengePersonenkonten)
        GrpSkrAlt.Controls.Add(CbxSkrAltLaengeSachkonten)
        GrpSkrAlt.Controls.Add(LblAltLaengeKonten)
        GrpSkrAlt.Location = New System.Drawing.Point(6, 6)
        GrpSkrAlt.Name = "GrpSkrAlt"
        GrpSkrAlt.Size = New System.Drawing.Size(393, 56)
        GrpSkrAlt.TabIndex = 1
        GrpSkrAlt.TabStop = False
        GrpSkrAlt.Text = "Abgebender SKR"
        '
        'CbxSkrAlt
        '
        CbxSkrAlt.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrAlt.FormattingEnabled = True
        CbxSkrAlt.Location = New System.Drawing.Point(89, 19)
        CbxSkrAlt.Name = "CbxSkrAlt"
        CbxSkrAlt.Size = New System.Drawing.Size(47, 21)
        CbxSkrAlt.TabIndex = 1
        '
        'LblSkrAlt
        '
        LblSkrAlt.AutoSize = True
        LblSkrAlt.Location = New System.Drawing.Point(6, 22)
        LblSkrAlt.Name = "LblSkrAlt"
        LblSkrAlt.Size = New System.Drawing.Size(29, 13)
        LblSkrAlt.TabIndex = 26
        LblSkrAlt.Text = "SKR"
        '
        'CbxSkrAltLaengePersonenkonten
        '
        CbxSkrAltLaengePersonenkonten.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrAltLaengePersonenkonten.FormattingEnabled = True
        CbxSkrAltLaengePersonenkonten.Location = New System.Drawing.Point(337, 18)
        CbxSkrAltLaengePersonenkonten.Name = "CbxSkrAltLaengePersonenkonten"
        CbxSkrAltLaengePersonenkonten.Size = New System.Drawing.Size(43, 21)
        CbxSkrAltLaengePersonenkonten.TabIndex = 3
        '
        'CbxSkrAltLaengeSachkonten
        '
        CbxSkrAltLaengeSachkonten.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSkrAltLaengeSachkonten.FormattingEnabled = True
        CbxSkrAltLaengeSachkonten.Location = New System.Drawing.Point(288, 18)
        CbxSkrAltLaengeSachkonten.Name = "CbxSkrAltLaengeSachkonten"
        CbxSkrAltLaengeSachkonten.Size = New System.Drawing.Size(43, 21)
        CbxSkrAltLaengeSachkonten.TabIndex = 2
        '
        'LblAltLaengeKonten
        '
        LblAltLaengeKonten.AutoSize = True
        LblAltLaengeKonten.Location = New System.Drawing.Point(177, 23)
        LblAltLaengeKonten.Name = "LblAltLaengeKonten"
        LblAltLaengeKonten.Size = New System.Drawing.Size(104, 13)
        LblAltLaengeKonten.TabIndex = 39
        LblAltLaengeKonten.Text = "Länge Sach-Perskto"
        '
        'TabPageSkrDetails
        '
        TabPageSkrDetails.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSkrDetails.Controls.Add(GrpSkrDetailAlt)
        TabPageSkrDetails.Controls.Add(GrpSkrDetailNeu)
        TabPageSkrDetails.Location = New System.Drawing.Point(4, 22)
        TabPageSkrDetails.Name = "TabPageSkrDetails"
        TabPageSkrDetails.Padding = New System.Windows.Forms.Padding(3)
        TabPageSkrDetails.Size = New System.Drawing.Size(405, 284)
        TabPageSkrDetails.TabIndex = 1
        TabPageSkrDetails.Text = "Details"
        '
        'GrpSkrDetailAlt
        '
        GrpSkrDetailAlt.Controls.Add(Label4)
        GrpSkrDetailAlt.Controls.Add(Label1)
        GrpSkrDetailAlt.Controls.Add(Label5)
        GrpSkrDetailAlt.Controls.Add(Label2)
        GrpSkrDetailAlt.Controls.Add(Label3)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvSach2)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvSach1)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvKreditor1)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvKreditor2)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvDebitor1)
        GrpSkrDetailAlt.Controls.Add(TxtAltSvDebitor2)
        GrpSkrDetailAlt.Location = New System.Drawing.Point(6, 188)
        GrpSkrDetailAlt.Name = "GrpSkrDetailAlt"
        GrpSkrDetailAlt.Size = New System.Drawing.Size(387, 91)
        GrpSkrDetailAlt.TabIndex = 2
        GrpSkrDetailAlt.TabStop = False
        GrpSkrDetailAlt.Text = "Alter SKR"
        '
        'Label4
        '
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(6, 33)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(44, 13)
        Label4.TabIndex = 51
        Label4.Text = "Konto 1"
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(297, 13)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(72, 13)
        Label1.TabIndex = 36
        Label1.Text = "SV Kreditoren"
        '
        'Label5
        '
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(6, 57)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(44, 13)
        Label5.TabIndex = 52
        Label5.Text = "Konto 2"
        '
        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(197, 13)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(70, 13)
        Label2.TabIndex = 35
        Label2.Text = "SV Debitoren"
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(103, 13)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(64, 13)
        Label3.TabIndex = 34
        Label3.Text = "SV Sachkto"
        '
        'TxtAltSvSach2
        '
        TxtAltSvSach2.Location = New System.Drawing.Point(89, 54)
        TxtAltSvSach2.Name = "TxtAltSvSach2"
        TxtAltSvSach2.Size = New System.Drawing.Size(90, 20)
        TxtAltSvSach2.TabIndex = 4
        '
        'TxtAltSvSach1
        '
        TxtAltSvSach1.Location = New System.Drawing.Point(89, 30)
        TxtAltSvSach1.Name = "TxtAltSvSach1"
        TxtAltSvSach1.Size = New System.Drawing.Size(90, 20)
        TxtAltSvSach1.TabIndex = 1
        '
        'TxtAltSvKreditor1
        '
        TxtAltSvKreditor1.Location = New System.Drawing.Point(288, 30)
        TxtAltSvKreditor1.Name = "TxtAltSvKreditor1"
        TxtAltSvKreditor1.Size = New System.Drawing.Size(92, 20)
        TxtAltSvKreditor1.TabIndex = 3
        '
        'TxtAltSvKreditor2
        '
        TxtAltSvKreditor2.Location = New System.Drawing.Point(288, 54)
        TxtAltSvKreditor2.Name = "TxtAltSvKreditor2"
        TxtAltSvKreditor2.Size = New System.Drawing.Size(92, 20)
        TxtAltSvKreditor2.TabIndex = 6
        '
        'TxtAltSvDebitor1
        '
        TxtAltSvDebitor1.Location = New System.Drawing.Point(189, 30)
        TxtAltSvDebitor1.Name = "TxtAltSvDebitor1"
        TxtAltSvDebitor1.Size = New System.Drawing.Size(90, 20)
        TxtAltSvDebitor1.TabIndex = 2
        '
        'TxtAltSvDebitor2
        '
        TxtAltSvDebitor2.Location = New System.Drawing.Point(189, 54)
        TxtAltSvDebitor2.Name = "TxtAltSvDebitor2"
        TxtAltSvDebitor2.Size = New System.Drawing.Size(90, 20)
        TxtAltSvDebitor2.TabIndex = 5
        '
        'GrpSkrDetailNeu
        '
        GrpSkrDetailNeu.Controls.Add(Label6)
        GrpSkrDetailNeu.Controls.Add(Label7)
        GrpSkrDetailNeu.Controls.Add(TxtSvDebitor)
        GrpSkrDetailNeu.Controls.Add(LblBereichOpVerrechnung)
        GrpSkrDetailNeu.Controls.Add(Label8)
        GrpSkrDetailNeu.Controls.Add(LblBereichSachVonBis)
        GrpSkrDetailNeu.Controls.Add(TxtSvKreditor)
        GrpSkrDetailNeu.Controls.Add(TxtVerrechnungOpSachkonten)
        GrpSkrDetailNeu.Controls.Add(TxtVonDebitor)
        GrpSkrDetailNeu.Controls.Add(TxtDiffDebitoren)
        GrpSkrDetailNeu.Controls.Add(TxtDiffKreditoren)
        GrpSkrDetailNeu.Controls.Add(TxtDiffSach)
        GrpSkrDetailNeu.Controls.Add(LblBereichSvSach)
        GrpSkrDetailNeu.Controls.Add(TxtVerrechnungOpKreditoren)
        GrpSkrDetailNeu.Controls.Add(TxtBisSach)
        GrpSkrDetailNeu.Controls.Add(TxtBisDebitor)
        GrpSkrDetailNeu.Controls.Add(TxtVonSach)
        GrpSkrDetailNeu.Controls.Add(TxtVonKreditor)
        GrpSkrDetailNeu.Controls.Add(TxtBisKreditor)
        GrpSkrDetailNeu.Controls.Add(TxtVerrechnungOpDebitoren)
        GrpSkrDetailNeu.Controls.Add(LblBereichVon)
        GrpSkrDetailNeu.Controls.Add(TxtSvSach)
        GrpSkrDetailNeu.Controls.Add(LblBereichBis)
        GrpSkrDetailNeu.Controls.Add(LblBereichKreditorenVonBis)
        GrpSkrDetailNeu.Controls.Add(LblBereichDifferenz)
        GrpSkrDetailNeu.Controls.Add(LblBereichDebitorenVonBis)
        GrpSkrDetailNeu.Location = New System.Drawing.Point(6, 11)
        GrpSkrDetailNeu.Name = "GrpSkrDetailNeu"
        GrpSkrDetailNeu.Size = New System.Drawing.Size(387, 173)
        GrpSkrDetailNeu.TabIndex = 1
        GrpSkrDetailNeu.TabStop = False
        GrpSkrDetailNeu.Text = "Neuer SKR"
        '
        'Label6
        '
        Label6.AutoSize = True
        Label6.Location = New System.Drawing.Point(103, 94)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(65, 13)
        Label6.TabIndex = 51
        Label6.Text = "Sachkonten"
        '
        'Label7
        '
        Label7.AutoSize = True
        Label7.Location = New System.Drawing.Point(206, 94)
        Label7.Name = "Label7"
        Label7.Size = New System.Drawing.Size(53, 13)
        Label7.TabIndex = 52
        Label7.Text = "Debitoren"
        '
        'TxtSvDebitor
        '
        TxtSvDebitor.Location = New System.Drawing.Point(189, 112)
        TxtSvDebitor.Name = "TxtSvDebitor"
        TxtSvDebitor.Size = New System.Drawing.Size(90, 20)
        TxtSvDebitor.TabIndex = 11
        '
        'LblBereichOpVerrechnung
        '
        LblBereichOpVerrechnung.AutoSize = True
        LblBereichOpVerrechnung.Location = New System.Drawing.Point(6, 138)
        LblBereichOpVerrechnung.Name = "LblBereichOpVerrechnung"
        LblBereichOpVerrechnung.Size = New System.Drawing.Size(71, 13)
        LblBereichOpVerrechnung.TabIndex = 54
        LblBereichOpVerrechnung.Text = "OP-Ausziffern"
        ToolTip1.SetToolTip(LblBereichOpVerrechnung, "Gegenkonto für das Einbuchen der offenen Posten")
        '
        'Label8
        '
        Label8.AutoSize = True
        Label8.Location = New System.Drawing.Point(305, 93)
        Label8.Name = "Label8"
        Label8.Size = New System.Drawing.Size(55, 13)
        Label8.TabIndex = 53
        Label8.Text = "Kreditoren"
        '
        'LblBereichSachVonBis
        '
        LblBereichSachVonBis.AutoSize = True
        LblBereichSachVonBis.Location = New System.Drawing.Point(6, 31)
        LblBereichSachVonBis.Name = "LblBereichSachVonBis"
        LblBereichSachVonBis.Size = New System.Drawing.Size(65, 13)
        LblBereichSachVonBis.TabIndex = 27
        LblBereichSachVonBis.Text = "Sachkonten"
        '
        'TxtSvKreditor
        '
        TxtSvKreditor.Location = New System.Drawing.Point(288, 111)
        TxtSvKreditor.Name = "TxtSvKreditor"
        TxtSvKreditor.Size = New System.Drawing.Size(92, 20)
        TxtSvKreditor.TabIndex = 12
        '
        'TxtVerrechnungOpSachkonten
        '
        TxtVerrechnungOpSachkonten.Location = New System.Drawing.Point(89, 135)
        TxtVerrechnungOpSachkonten.Name = "TxtVerrechnungOpSachkonten"
        TxtVerrechnungOpSachkonten.Size = New System.Drawing.Size(90, 20)
        TxtVerrechnungOpSachkonten.TabIndex = 13
        '
        'TxtVonDebitor
        '
        TxtVonDebitor.Location = New System.Drawing.Point(89, 49)
        TxtVonDebitor.Name = "TxtVonDebitor"
        TxtVonDebitor.Size = New System.Drawing.Size(90, 20)
        TxtVonDebitor.TabIndex = 4
        '
        'TxtDiffDebitoren
        '
        TxtDiffDebitoren.Location = New System.Drawing.Point(288, 49)
        TxtDiffDebitoren.Name = "TxtDiffDebitoren"
        TxtDiffDebitoren.Size = New System.Drawing.Size(92, 20)
        TxtDiffDebitoren.TabIndex = 6
        '
        'TxtDiffKreditoren
        '
        TxtDiffKreditoren.Location = New System.Drawing.Point(288, 70)
        TxtDiffKreditoren.Name = "TxtDiffKreditoren"
        TxtDiffKreditoren.Size = New System.Drawing.Size(92, 20)
        TxtDiffKreditoren.TabIndex = 9
        '
        'TxtDiffSach
        '
        TxtDiffSach.Location = New System.Drawing.Point(288, 28)
        TxtDiffSach.Name = "TxtDiffSach"
        TxtDiffSach.Size = New System.Drawing.Size(92, 20)
        TxtDiffSach.TabIndex = 3
        '
        'LblBereichSvSach
        '
        LblBereichSvSach.AutoSize = True
        LblBereichSvSach.Location = New System.Drawing.Point(6, 115)
        LblBereichSvSach.Name = "LblBereichSvSach"
        LblBereichSvSach.Size = New System.Drawing.Size(67, 13)
        LblBereichSvSach.TabIndex = 18
        LblBereichSvSach.Text = "Saldovortrag"
        '
        'TxtVerrechnungOpKreditoren
        '
        TxtVerrechnungOpKreditoren.Location = New System.Drawing.Point(288, 134)
        TxtVerrechnungOpKreditoren.Name = "TxtVerrechnungOpKreditoren"
        TxtVerrechnungOpKreditoren.Size = New System.Drawing.Size(92, 20)
        TxtVerrechnungOpKreditoren.TabIndex = 15
        '
        'TxtBisSach
        '
        TxtBisSach.Location = New System.Drawing.Point(189, 28)
        TxtBisSach.Name = "TxtBisSach"
        TxtBisSach.Size = New System.Drawing.Size(90, 20)
        TxtBisSach.TabIndex = 2
        '
        'TxtBisDebitor
        '
        TxtBisDebitor.Location = New System.Drawing.Point(189, 49)
        TxtBisDebitor.Name = "TxtBisDebitor"
        TxtBisDebitor.Size = New System.Drawing.Size(90, 20)
        TxtBisDebitor.TabIndex = 5
        '
        'TxtVonSach
        '
        TxtVonSach.Location = New System.Drawing.Point(89, 28)
        TxtVonSach.Name = "TxtVonSach"
        TxtVonSach.Size = New System.Drawing.Size(90, 20)
        TxtVonSach.TabIndex = 1
        '
        'TxtVonKreditor
        '
        TxtVonKreditor.Location = New System.Drawing.Point(89, 70)
        TxtVonKreditor.Name = "TxtVonKreditor"
        TxtVonKreditor.Size = New System.Drawing.Size(90, 20)
        TxtVonKreditor.TabIndex = 7
        '
        'TxtBisKreditor
        '
        TxtBisKreditor.Location = New System.Drawing.Point(189, 70)
        TxtBisKreditor.Name = "TxtBisKreditor"
        TxtBisKreditor.Size = New System.Drawing.Size(90, 20)
        TxtBisKreditor.TabIndex = 8
        '
        'TxtVerrechnungOpDebitoren
        '
        TxtVerrechnungOpDebitoren.Location = New System.Drawing.Point(189, 135)
        TxtVerrechnungOpDebitoren.Name = "TxtVerrechnungOpDebitoren"
        TxtVerrechnungOpDebitoren.Size = New System.Drawing.Size(90, 20)
        TxtVerrechnungOpDebitoren.TabIndex = 14
        '
        'LblBereichVon
        '
        LblBereichVon.AutoSize = True
        LblBereichVon.Location = New System.Drawing.Point(106, 11)
        LblBereichVon.Name = "LblBereichVon"
        LblBereichVon.Size = New System.Drawing.Size(26, 13)
        LblBereichVon.TabIndex = 9
        LblBereichVon.Text = "Von"
        '
        'TxtSvSach
        '
        TxtSvSach.Location = New System.Drawing.Point(89, 112)
        TxtSvSach.Name = "TxtSvSach"
        TxtSvSach.Size = New System.Drawing.Size(90, 20)
        TxtSvSach.TabIndex = 10
        '
        'LblBereichBis
        '
        LblBereichBis.AutoSize = True
        LblBereichBis.Location = New System.Drawing.Point(220, 11)
        LblBereichBis.Name = "LblBereichBis"
        LblBereichBis.Size = New System.Drawing.Size(21, 13)
        LblBereichBis.TabIndex = 49
        LblBereichBis.Text = "Bis"
        '
        'LblBereichKreditorenVonBis
        '
        LblBereichKreditorenVonBis.AutoSize = True
        LblBereichKreditorenVonBis.Location = New System.Drawing.Point(6, 73)
        LblBereichKreditorenVonBis.Name = "LblBereichKreditorenVonBis"
        LblBereichKreditorenVonBis.Size = New System.Drawing.Size(55, 13)
        LblBereichKreditorenVonBis.TabIndex = 31
        LblBereichKreditorenVonBis.Text = "Kreditoren"
        '
        'LblBereichDifferenz
        '
        LblBereichDifferenz.AutoSize = True
        LblBereichDifferenz.Location = New System.Drawing.Point(305, 11)
        LblBereichDifferenz.Name = "LblBereichDifferenz"
        LblBereichDifferenz.Size = New System.Drawing.Size(64, 13)
        LblBereichDifferenz.TabIndex = 50
        LblBereichDifferenz.Text = "Differenzkto"
        '
        'LblBereichDebitorenVonBis
        '
        LblBereichDebitorenVonBis.AutoSize = True
        LblBereichDebitorenVonBis.Location = New System.Drawing.Point(6, 52)
        LblBereichDebitorenVonBis.Name = "LblBereichDebitorenVonBis"
        LblBereichDebitorenVonBis.Size = New System.Drawing.Size(53, 13)
        LblBereichDebitorenVonBis.TabIndex = 29
        LblBereichDebitorenVonBis.Text = "Debitoren"
        '
        'TabPageSkrKrWechsel
        '
        TabPageSkrKrWechsel.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSkrKrWechsel.Controls.Add(GrpSkrKrUmleitungDateien)
        TabPageSkrKrWechsel.Controls.Add(GrpSkrKrUmleitungOptionen)
        TabPageSkrKrWechsel.Controls.Add(GrpSkrKrUmleitung)
        TabPageSkrKrWechsel.ForeColor = System.Drawing.SystemColors.ControlText
        TabPageSkrKrWechsel.Location = New System.Drawing.Point(4, 22)
        TabPageSkrKrWechsel.Name = "TabPageSkrKrWechsel"
        TabPageSkrKrWechsel.Size = New System.Drawing.Size(405, 284)
        TabPageSkrKrWechsel.TabIndex = 2
        TabPageSkrKrWechsel.Text = "Kr-Wechsel"
        '
        'GrpSkrKrUmleitungDateien
        '
        GrpSkrKrUmleitungDateien.Controls.Add(txtSkrUmleitungHerkunft)
        GrpSkrKrUmleitungDateien.Location = New System.Drawing.Point(199, 3)
        GrpSkrKrUmleitungDateien.Name = "GrpSkrKrUmleitungDateien"
        GrpSkrKrUmleitungDateien.Size = New System.Drawing.Size(200, 129)
        GrpSkrKrUmleitungDateien.TabIndex = 2
        GrpSkrKrUmleitungDateien.TabStop = False
        GrpSkrKrUmleitungDateien.Text = "Herkunft"
        '
        'txtSkrUmleitungHerkunft
        '
        txtSkrUmleitungHerkunft.Enabled = False
        txtSkrUmleitungHerkunft.Location = New System.Drawing.Point(6, 21)
        txtSkrUmleitungHerkunft.Name = "txtSkrUmleitungHerkunft"
        txtSkrUmleitungHerkunft.Size = New System.Drawing.Size(181, 20)
        txtSkrUmleitungHerkunft.TabIndex = 15
        '
        'GrpSkrKrUmleitungOptionen
        '
        GrpSkrKrUmleitungOptionen.Controls.Add(BtnSkrKrWechselBearbeiten)
        GrpSkrKrUmleitungOptionen.Controls.Add(BtnSkrKrWechselUmleitunImport)
        GrpSkrKrUmleitungOptionen.Controls.Add(BtnSkrKrWechselMandant)
        GrpSkrKrUmleitungOptionen.Location = New System.Drawing.Point(199, 138)
        GrpSkrKrUmleitungOptionen.Name = "GrpSkrKrUmleitungOptionen"
        GrpSkrKrUmleitungOptionen.Size = New System.Drawing.Size(200, 137)
        GrpSkrKrUmleitungOptionen.TabIndex = 3
        GrpSkrKrUmleitungOptionen.TabStop = False
        GrpSkrKrUmleitungOptionen.Text = "Optionen"
        '
        'BtnSkrKrWechselBearbeiten
        '
        BtnSkrKrWechselBearbeiten.Location = New System.Drawing.Point(6, 89)
        BtnSkrKrWechselBearbeiten.Name = "BtnSkrKrWechselBearbeiten"
        BtnSkrKrWechselBearbeiten.Size = New System.Drawing.Size(181, 23)
        BtnSkrKrWechselBearbeiten.TabIndex = 3
        BtnSkrKrWechselBearbeiten.Text = "Bearbeiten"
        BtnSkrKrWechselBearbeiten.UseVisualStyleBackColor = True
        '
        'BtnSkrKrWechselUmleitunImport
        '
        BtnSkrKrWechselUmleitunImport.Location = New System.Drawing.Point(6, 53)
        BtnSkrKrWechselUmleitunImport.Name = "BtnSkrKrWechselUmleitunImport"
        BtnSkrKrWechselUmleitunImport.Size = New System.Drawing.Size(181, 23)
        BtnSkrKrWechselUmleitunImport.TabIndex = 2
        BtnSkrKrWechselUmleitunImport.Text = "Umleitung einlesen"
        BtnSkrKrWechselUmleitunImport.UseVisualStyleBackColor = True
        '
        'BtnSkrKrWechselMandant
        '
        BtnSkrKrWechselMandant.Location = New System.Drawing.Point(6, 19)
        BtnSkrKrWechselMandant.Name = "BtnSkrKrWechselMandant"
        BtnSkrKrWechselMandant.Size = New System.Drawing.Size(181, 23)
        BtnSkrKrWechselMandant.TabIndex = 1
        BtnSkrKrWechselMandant.Text = "Speichern unter..."
        BtnSkrKrWechselMandant.UseVisualStyleBackColor = True
        '
        'GrpSkrKrUmleitung
        '
        GrpSkrKrUmleitung.Controls.Add(DgvKrUmleitung)
        GrpSkrKrUmleitung.Location = New System.Drawing.Point(5, 3)
        GrpSkrKrUmleitung.Name = "GrpSkrKrUmleitung"
        GrpSkrKrUmleitung.Size = New System.Drawing.Size(188, 272)
        GrpSkrKrUmleitung.TabIndex = 6
        GrpSkrKrUmleitung.TabStop = False
        GrpSkrKrUmleitung.Text = "Umleitungskonten"
        '
        'TabPageSkrSkipkonten
        '
        TabPageSkrSkipkonten.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSkrSkipkonten.Controls.Add(GrpSkrSkipOptionen)
        TabPageSkrSkipkonten.Controls.Add(GrpSkrSkipkonten)
        TabPageSkrSkipkonten.Controls.Add(GrpSkrSkipkontenDateien)
        TabPageSkrSkipkonten.Location = New System.Drawing.Point(4, 22)
        TabPageSkrSkipkonten.Name = "TabPageSkrSkipkonten"
        TabPageSkrSkipkonten.Size = New System.Drawing.Size(405, 284)
        TabPageSkrSkipkonten.TabIndex = 3
        TabPageSkrSkipkonten.Text = "Skipkonten"
        '
        'GrpSkrSkipOptionen
        '
        GrpSkrSkipOptionen.Controls.Add(BtnSafeSkipMandanten)
        GrpSkrSkipOptionen.Controls.Add(BtnSkrSkipDateiImport)
        GrpSkrSkipOptionen.Location = New System.Drawing.Point(199, 138)
        GrpSkrSkipOptionen.Name = "GrpSkrSkipOptionen"
        GrpSkrSkipOptionen.Size = New System.Drawing.Size(200, 82)
        GrpSkrSkipOptionen.TabIndex = 3
        GrpSkrSkipOptionen.TabStop = False
        GrpSkrSkipOptionen.Text = "Optionen"
        '
        'BtnSafeSkipMandanten
        '
        BtnSafeSkipMandanten.Location = New System.Drawing.Point(6, 19)
        BtnSafeSkipMandanten.Name = "BtnSafeSkipMandanten"
        BtnSafeSkipMandanten.Size = New System.Drawing.Size(181, 23)
        BtnSafeSkipMandanten.TabIndex = 1
        BtnSafeSkipMandanten.Text = "Speichern unter..."
        BtnSafeSkipMandanten.UseVisualStyleBackColor = True
        '
        'BtnSkrSkipDateiImport
        '
        BtnSkrSkipDateiImport.Location = New System.Drawing.Point(6, 47)
        BtnSkrSkipDateiImport.Name = "BtnSkrSkipDateiImport"
        BtnSkrSkipDateiImport.Size = New System.Drawing.Size(181, 23)
        BtnSkrSkipDateiImport.TabIndex = 2
        BtnSkrSkipDateiImport.Text = "Skipkonten einlesen"
        BtnSkrSkipDateiImport.UseVisualStyleBackColor = True
        '
        'GrpSkrSkipkonten
        '
        GrpSkrSkipkonten.Controls.Add(DgvSkipkonten)
        GrpSkrSkipkonten.Location = New System.Drawing.Point(5, 3)
        GrpSkrSkipkonten.Name = "GrpSkrSkipkonten"
        GrpSkrSkipkonten.Size = New System.Drawing.Size(188, 272)
        GrpSkrSkipkonten.TabIndex = 1
        GrpSkrSkipkonten.TabStop = False
        GrpSkrSkipkonten.Text = "Skipkonten alter SKR"
        '
        'DgvSkipkonten
        '
        DgvSkipkonten.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvSkipkonten.BorderStyle = System.Windows.Forms.BorderStyle.None
        DgvSkipkonten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvSkipkonten.Dock = System.Windows.Forms.DockStyle.Fill
        DgvSkipkonten.Location = New System.Drawing.Point(3, 16)
        DgvSkipkonten.Name = "DgvSkipkonten"
        DgvSkipkonten.Size = New System.Drawing.Size(182, 253)
        DgvSkipkonten.TabIndex = 5
        DgvSkipkonten.TabStop = False
        '
        'GrpSkrSkipkontenDateien
        '
        GrpSkrSkipkontenDateien.Controls.Add(txtSkipKontenHerkunft)
        GrpSkrSkipkontenDateien.Location = New System.Drawing.Point(199, 3)
        GrpSkrSkipkontenDateien.Name = "GrpSkrSkipkontenDateien"
        GrpSkrSkipkontenDateien.Size = New System.Drawing.Size(200, 129)
        GrpSkrSkipkontenDateien.TabIndex = 2
        GrpSkrSkipkontenDateien.TabStop = False
        GrpSkrSkipkontenDateien.Text = "Herkunft"
        '
        'txtSkipKontenHerkunft
        '
        txtSkipKontenHerkunft.Enabled = False
        txtSkipKontenHerkunft.Location = New System.Drawing.Point(6, 21)
        txtSkipKontenHerkunft.Name = "txtSkipKontenHerkunft"
        txtSkipKontenHerkunft.Size = New System.Drawing.Size(181, 20)
        txtSkipKontenHerkunft.TabIndex = 3
        '
        'TabPageSkrFF
        '
        TabPageSkrFF.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageSkrFF.Controls.Add(GrpSkrFF)
        TabPageSkrFF.Location = New System.Drawing.Point(4, 22)
        TabPageSkrFF.Name = "TabPageSkrFF"
        TabPageSkrFF.Size = New System.Drawing.Size(405, 284)
        TabPageSkrFF.TabIndex = 4
        TabPageSkrFF.Text = "Freie Felder"
        '
        'GrpSkrFF
        '
        GrpSkrFF.Controls.Add(LblFF5)
        GrpSkrFF.Controls.Add(LblFF1)
        GrpSkrFF.Controls.Add(LblFF4)
        GrpSkrFF.Controls.Add(LblFF2)
        GrpSkrFF.Controls.Add(LblFF3)
        GrpSkrFF.Location = New System.Drawing.Point(5, 10)
        GrpSkrFF.Name = "GrpSkrFF"
        GrpSkrFF.Size = New System.Drawing.Size(188, 269)
        GrpSkrFF.TabIndex = 0
        GrpSkrFF.TabStop = False
        '
        'LblFF5
        '
        LblFF5.AutoSize = True
        LblFF5.Location = New System.Drawing.Point(8, 139)
        LblFF5.Name = "LblFF5"
        LblFF5.Size = New System.Drawing.Size(45, 13)
        LblFF5.TabIndex = 13
        LblFF5.Text = "Label15"
        '
        'LblFF1
        '
        LblFF1.AutoSize = True
        LblFF1.Location = New System.Drawing.Point(8, 23)
        LblFF1.Name = "LblFF1"
        LblFF1.Size = New System.Drawing.Size(39, 13)
        LblFF1.TabIndex = 9
        LblFF1.Text = "Label9"
        '
        'LblFF4
        '
        LblFF4.AutoSize = True
        LblFF4.Location = New System.Drawing.Point(8, 110)
        LblFF4.Name = "LblFF4"
        LblFF4.Size = New System.Drawing.Size(45, 13)
        LblFF4.TabIndex = 12
        LblFF4.Text = "Label15"
        '
        'LblFF2
        '
        LblFF2.AutoSize = True
        LblFF2.Location = New System.Drawing.Point(8, 52)
        LblFF2.Name = "LblFF2"
        LblFF2.Size = New System.Drawing.Size(45, 13)
        LblFF2.TabIndex = 10
        LblFF2.Text = "Label13"
        '
        'LblFF3
        '
        LblFF3.AutoSize = True
        LblFF3.Location = New System.Drawing.Point(8, 81)
        LblFF3.Name = "LblFF3"
        LblFF3.Size = New System.Drawing.Size(45, 13)
        LblFF3.TabIndex = 11
        LblFF3.Text = "Label14"
        '
        'GrpMandantNeu
        '
        GrpMandantNeu.Controls.Add(dtpWjBis)
        GrpMandantNeu.Controls.Add(dtpWjVon)
        GrpMandantNeu.Controls.Add(LblBereichPeriode)
        GrpMandantNeu.Controls.Add(CbxPeriodeBis)
        GrpMandantNeu.Controls.Add(CbxPeriodeVon)
        GrpMandantNeu.Controls.Add(TxtMandantNummer)
        GrpMandantNeu.Controls.Add(LblBereichWjVon)
        GrpMandantNeu.Controls.Add(LblEinstellungDokumente)
        GrpMandantNeu.Controls.Add(ChkMandantNeuNr)
        GrpMandantNeu.Controls.Add(CbxDokumentenAblage)
        GrpMandantNeu.Controls.Add(LblBereichWjBis)
        GrpMandantNeu.Controls.Add(TxtMandantNummerNeu)
        GrpMandantNeu.Controls.Add(LblBereichMandantenNummer)
        GrpMandantNeu.Location = New System.Drawing.Point(360, 6)
        GrpMandantNeu.Name = "GrpMandantNeu"
        GrpMandantNeu.Size = New System.Drawing.Size(409, 101)
        GrpMandantNeu.TabIndex = 3
        GrpMandantNeu.TabStop = False
        GrpMandantNeu.Text = "Mandant"
        '
        'dtpWjBis
        '
        dtpWjBis.Location = New System.Drawing.Point(297, 43)
        dtpWjBis.Name = "dtpWjBis"
        dtpWjBis.Size = New System.Drawing.Size(93, 20)
        dtpWjBis.TabIndex = 4
        '
        'dtpWjVon
        '
        dtpWjVon.Location = New System.Drawing.Point(297, 18)
        dtpWjVon.Name = "dtpWjVon"
        dtpWjVon.Size = New System.Drawing.Size(93, 20)
        dtpWjVon.TabIndex = 3
        '
        'LblBereichPeriode
        '
        LblBereichPeriode.AutoSize = True
        LblBereichPeriode.Location = New System.Drawing.Point(204, 74)
        LblBereichPeriode.Name = "LblBereichPeriode"
        LblBereichPeriode.Size = New System.Drawing.Size(82, 13)
        LblBereichPeriode.TabIndex = 22
        LblBereichPeriode.Text = "Periode Von-Bis"
        '
        'CbxPeriodeBis
        '
        CbxPeriodeBis.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxPeriodeBis.FormattingEnabled = True
        CbxPeriodeBis.Location = New System.Drawing.Point(349, 71)
        CbxPeriodeBis.Name = "CbxPeriodeBis"
        CbxPeriodeBis.Size = New System.Drawing.Size(41, 21)
        CbxPeriodeBis.TabIndex = 6
        '
        'CbxPeriodeVon
        '
        CbxPeriodeVon.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxPeriodeVon.FormattingEnabled = True
        CbxPeriodeVon.Location = New System.Drawing.Point(298, 71)
        CbxPeriodeVon.Name = "CbxPeriodeVon"
        CbxPeriodeVon.Size = New System.Drawing.Size(43, 21)
        CbxPeriodeVon.TabIndex = 5
        '
        'TxtMandantNummer
        '
        TxtMandantNummer.Location = New System.Drawing.Point(99, 19)
        TxtMandantNummer.Name = "TxtMandantNummer"
        TxtMandantNummer.Size = New System.Drawing.Size(90, 20)
        TxtMandantNummer.TabIndex = 0
        '
        'LblBereichWjVon
        '
        LblBereichWjVon.AutoSize = True
        LblBereichWjVon.Location = New System.Drawing.Point(204, 22)
        LblBereichWjVon.Name = "LblBereichWjVon"
        LblBereichWjVon.Size = New System.Drawing.Size(45, 13)
        LblBereichWjVon.TabIndex = 14
        LblBereichWjVon.Text = "WJ Von"
        '
        'LblEinstellungDokumente
        '
        LblEinstellungDokumente.AutoSize = True
        LblEinstellungDokumente.Location = New System.Drawing.Point(16, 74)
        LblEinstellungDokumente.Name = "LblEinstellungDokumente"
        LblEinstellungDokumente.Size = New System.Drawing.Size(62, 13)
        LblEinstellungDokumente.TabIndex = 20
        LblEinstellungDokumente.Text = "Dokumente"
        '
        'ChkMandantNeuNr
        '
        ChkMandantNeuNr.AutoSize = True
        ChkMandantNeuNr.Location = New System.Drawing.Point(19, 48)
        ChkMandantNeuNr.Name = "ChkMandantNeuNr"
        ChkMandantNeuNr.Size = New System.Drawing.Size(69, 17)
        ChkMandantNeuNr.TabIndex = 2
        ChkMandantNeuNr.Text = "Neue Nr."
        ChkMandantNeuNr.UseVisualStyleBackColor = True
        '
        'CbxDokumentenAblage
        '
        CbxDokumentenAblage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxDokumentenAblage.FormattingEnabled = True
        CbxDokumentenAblage.Location = New System.Drawing.Point(99, 71)
        CbxDokumentenAblage.Name = "CbxDokumentenAblage"
        CbxDokumentenAblage.Size = New System.Drawing.Size(90, 21)
        CbxDokumentenAblage.TabIndex = 2
        '
        'LblBereichWjBis
        '
        LblBereichWjBis.AutoSize = True
        LblBereichWjBis.Location = New System.Drawing.Point(204, 49)
        LblBereichWjBis.Name = "LblBereichWjBis"
        LblBereichWjBis.Size = New System.Drawing.Size(40, 13)
        LblBereichWjBis.TabIndex = 16
        LblBereichWjBis.Text = "WJ Bis"
        '
        'TxtMandantNummerNeu
        '
        TxtMandantNummerNeu.Location = New System.Drawing.Point(99, 45)
        TxtMandantNummerNeu.MaxLength = 7
        TxtMandantNummerNeu.Name = "TxtMandantNummerNeu"
        TxtMandantNummerNeu.Size = New System.Drawing.Size(90, 20)
        TxtMandantNummerNeu.TabIndex = 1
        '
        'LblBereichMandantenNummer
        '
        LblBereichMandantenNummer.AutoSize = True
        LblBereichMandantenNummer.Location = New System.Drawing.Point(16, 22)
        LblBereichMandantenNummer.Name = "LblBereichMandantenNummer"
        LblBereichMandantenNummer.Size = New System.Drawing.Size(66, 13)
        LblBereichMandantenNummer.TabIndex = 9
        LblBereichMandantenNummer.Text = "Mandant-Nr."
        '
        'GrpEinstellungen
        '
        GrpEinstellungen.Controls.Add(LblEinstellungSpeichern)
        GrpEinstellungen.Controls.Add(CbxSpeichern)
        GrpEinstellungen.Controls.Add(LblEinstellungAusgabe)
        GrpEinstellungen.Controls.Add(LblEinstellungAufbereitung)
        GrpEinstellungen.Controls.Add(CbxAufbereitung)
        GrpEinstellungen.Controls.Add(CbxAusgabeformat)
        GrpEinstellungen.Location = New System.Drawing.Point(212, 249)
        GrpEinstellungen.Name = "GrpEinstellungen"
        GrpEinstellungen.Size = New System.Drawing.Size(145, 174)
        GrpEinstellungen.TabIndex = 2
        GrpEinstellungen.TabStop = False
        GrpEinstellungen.Text = "Einstellungen"
        '
        'LblEinstellungSpeichern
        '
        LblEinstellungSpeichern.AutoSize = True
        LblEinstellungSpeichern.Location = New System.Drawing.Point(3, 109)
        LblEinstellungSpeichern.Name = "LblEinstellungSpeichern"
        LblEinstellungSpeichern.Size = New System.Drawing.Size(55, 13)
        LblEinstellungSpeichern.TabIndex = 10
        LblEinstellungSpeichern.Text = "Speichern"
        '
        'CbxSpeichern
        '
        CbxSpeichern.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxSpeichern.FormattingEnabled = True
        CbxSpeichern.Location = New System.Drawing.Point(6, 129)
        CbxSpeichern.Name = "CbxSpeichern"
        CbxSpeichern.Size = New System.Drawing.Size(124, 21)
        CbxSpeichern.TabIndex = 4
        '
        'LblEinstellungAusgabe
        '
        LblEinstellungAusgabe.AutoSize = True
        LblEinstellungAusgabe.Location = New System.Drawing.Point(6, 18)
        LblEinstellungAusgabe.Name = "LblEinstellungAusgabe"
        LblEinstellungAusgabe.Size = New System.Drawing.Size(49, 13)
        LblEinstellungAusgabe.TabIndex = 11
        LblEinstellungAusgabe.Text = "Ausgabe"
        '
        'LblEinstellungAufbereitung
        '
        LblEinstellungAufbereitung.AutoSize = True
        LblEinstellungAufbereitung.Location = New System.Drawing.Point(6, 64)
        LblEinstellungAufbereitung.Name = "LblEinstellungAufbereitung"
        LblEinstellungAufbereitung.Size = New System.Drawing.Size(67, 13)
        LblEinstellungAufbereitung.TabIndex = 9
        LblEinstellungAufbereitung.Text = "Aufbereitung"
        '
        'CbxAufbereitung
        '
        CbxAufbereitung.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxAufbereitung.FormattingEnabled = True
        CbxAufbereitung.Location = New System.Drawing.Point(6, 82)
        CbxAufbereitung.Name = "CbxAufbereitung"
        CbxAufbereitung.Size = New System.Drawing.Size(124, 21)
        CbxAufbereitung.TabIndex = 2
        '
        'CbxAusgabeformat
        '
        CbxAusgabeformat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        CbxAusgabeformat.FormattingEnabled = True
        CbxAusgabeformat.Location = New System.Drawing.Point(6, 36)
        CbxAusgabeformat.Name = "CbxAusgabeformat"
        CbxAusgabeformat.Size = New System.Drawing.Size(124, 21)
        CbxAusgabeformat.TabIndex = 1
        '
        'GrpThirdPartyProvider
        '
        GrpThirdPartyProvider.Controls.Add(CbxThirdPartyProvider)
        GrpThirdPartyProvider.Location = New System.Drawing.Point(6, 6)
        GrpThirdPartyProvider.Name = "GrpThirdPartyProvider"
        GrpThirdPartyProvider.Size = New System.Drawing.Size(200, 417)
        GrpThirdPartyProvider.TabIndex = 0
        GrpThirdPartyProvider.TabStop = False
        GrpThirdPartyProvider.Text = "Manuelle Auswahl"
        '
        'CbxThirdPartyProvider
        '
        CbxThirdPartyProvider.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append
        CbxThirdPartyProvider.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        CbxThirdPartyProvider.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple
        CbxThirdPartyProvider.FormattingEnabled = True
        CbxThirdPartyProvider.Location = New System.Drawing.Point(6, 19)
        CbxThirdPartyProvider.Name = "CbxThirdPartyProvider"
        CbxThirdPartyProvider.Size = New System.Drawing.Size(188, 390)
        CbxThirdPartyProvider.TabIndex = 0
        '
        'GrpBereich
        '
        GrpBereich.Controls.Add(ChkLohnDLS)
        GrpBereich.Controls.Add(ChkAnlag)
        GrpBereich.Controls.Add(ChkOpListen)
        GrpBereich.Controls.Add(ChkSaldenlisten)
        GrpBereich.Controls.Add(ChkBuchungen)
        GrpBereich.Controls.Add(ChkSachkonten)
        GrpBereich.Controls.Add(ChkKreditoren)
        GrpBereich.Controls.Add(ChkDebitoren)
        GrpBereich.Controls.Add(ChkFibu)
        GrpBereich.Controls.Add(ChkMandant)
        GrpBereich.Location = New System.Drawing.Point(212, 6)
        GrpBereich.Name = "GrpBereich"
        GrpBereich.Size = New System.Drawing.Size(145, 237)
        GrpBereich.TabIndex = 1
        GrpBereich.TabStop = False
        GrpBereich.Text = "Bereich"
        '
        'ChkLohnDLS
        '
        ChkLohnDLS.AutoSize = True
        ChkLohnDLS.Location = New System.Drawing.Point(6, 212)
        ChkLohnDLS.Name = "ChkLohnDLS"
        ChkLohnDLS.Size = New System.Drawing.Size(133, 17)
        ChkLohnDLS.TabIndex = 10
        ChkLohnDLS.Text = "Lohnbuchhaltung DLS"
        ChkLohnDLS.UseVisualStyleBackColor = True
        '
        'ChkAnlag
        '
        ChkAnlag.AutoSize = True
        ChkAnlag.Location = New System.Drawing.Point(6, 189)
        ChkAnlag.Name = "ChkAnlag"
        ChkAnlag.Size = New System.Drawing.Size(124, 17)
        ChkAnlag.TabIndex = 9
        ChkAnlag.Text = "Anlagenbuchhaltung"
        ChkAnlag.UseVisualStyleBackColor = True
        '
        'ChkOpListen
        '
        ChkOpListen.AutoSize = True
        ChkOpListen.Location = New System.Drawing.Point(26, 168)
        ChkOpListen.Name = "ChkOpListen"
        ChkOpListen.Size = New System.Drawing.Size(72, 17)
        ChkOpListen.TabIndex = 8
        ChkOpListen.Text = "OP-Listen"
        ChkOpListen.UseVisualStyleBackColor = True
        '
        'ChkSaldenlisten
        '
        ChkSaldenlisten.AutoSize = True
        ChkSaldenlisten.Location = New System.Drawing.Point(26, 147)
        ChkSaldenlisten.Name = "ChkSaldenlisten"
        ChkSaldenlisten.Size = New System.Drawing.Size(83, 17)
        ChkSaldenlisten.TabIndex = 7
        ChkSaldenlisten.Text = "Saldenlisten"
        ChkSaldenlisten.UseVisualStyleBackColor = True
        '
        'ChkBuchungen
        '
        ChkBuchungen.AutoSize = True
        ChkBuchungen.Location = New System.Drawing.Point(26, 126)
        ChkBuchungen.Name = "ChkBuchungen"
        ChkBuchungen.Size = New System.Drawing.Size(81, 17)
        ChkBuchungen.TabIndex = 6
        ChkBuchungen.Text = "Buchungen"
        ChkBuchungen.UseVisualStyleBackColor = True
        '
        'ChkSachkonten
        '
        ChkSachkonten.AutoSize = True
        ChkSachkonten.Location = New System.Drawing.Point(26, 105)
        ChkSachkonten.Name = "ChkSachkonten"
        ChkSachkonten.Size = New System.Drawing.Size(84, 17)
        ChkSachkonten.TabIndex = 5
        ChkSachkonten.Text = "Sachkonten"
        ChkSachkonten.UseVisualStyleBackColor = True
        '
        'ChkKreditoren
        '
        ChkKreditoren.AutoSize = True
        ChkKreditoren.Location = New System.Drawing.Point(26, 84)
        ChkKreditoren.Name = "ChkKreditoren"
        ChkKreditoren.Size = New System.Drawing.Size(74, 17)
        ChkKreditoren.TabIndex = 4
        ChkKreditoren.Text = "Kreditoren"
        ChkKreditoren.UseVisualStyleBackColor = True
        '
        'ChkDebitoren
        '
        ChkDebitoren.AutoSize = True
        ChkDebitoren.Location = New System.Drawing.Point(26, 63)
        ChkDebitoren.Name = "ChkDebitoren"
        ChkDebitoren.Size = New System.Drawing.Size(72, 17)
        ChkDebitoren.TabIndex = 3
        ChkDebitoren.Text = "Debitoren"
        ChkDebitoren.UseVisualStyleBackColor = True
        '
        'ChkFibu
        '
        ChkFibu.AutoSize = True
        ChkFibu.Location = New System.Drawing.Point(6, 42)
        ChkFibu.Name = "ChkFibu"
        ChkFibu.Size = New System.Drawing.Size(116, 17)
        ChkFibu.TabIndex = 2
        ChkFibu.Text = "Finanzbuchhaltung"
        ChkFibu.UseVisualStyleBackColor = True
        '
        'ChkMandant
        '
        ChkMandant.AutoSize = True
        ChkMandant.Location = New System.Drawing.Point(6, 21)
        ChkMandant.Name = "ChkMandant"
        ChkMandant.Size = New System.Drawing.Size(110, 17)
        ChkMandant.TabIndex = 1
        ChkMandant.Text = "Mandantenstamm"
        ChkMandant.UseVisualStyleBackColor = True
        '
        'TabControlHauptseite
        '
        TabControlHauptseite.Controls.Add(tbPageMain)
        TabControlHauptseite.Controls.Add(TabPageMandant)
        TabControlHauptseite.Controls.Add(TabPageSachkonten)
        TabControlHauptseite.Controls.Add(TabPageDebitoren)
        TabControlHauptseite.Controls.Add(TabPageKreditoren)
        TabControlHauptseite.Controls.Add(TabPageBuchungen)
        TabControlHauptseite.Controls.Add(TabPageSaldenlisteSachkonten)
        TabControlHauptseite.Controls.Add(TabPageSaldenlisteDeb)
        TabControlHauptseite.Controls.Add(TabPageSaldenlisteKred)
        TabControlHauptseite.Controls.Add(TabPageOpDebitoren)
        TabControlHauptseite.Controls.Add(TabPageOpKreditoren)
        TabControlHauptseite.Controls.Add(TabPageOpSachkonten)
        TabControlHauptseite.Location = New System.Drawing.Point(12, 55)
        TabControlHauptseite.Name = "TabControlHauptseite"
        TabControlHauptseite.SelectedIndex = 0
        TabControlHauptseite.Size = New System.Drawing.Size(1173, 459)
        TabControlHauptseite.TabIndex = 5
        '
        'TabPageOpKreditoren
        '
        TabPageOpKreditoren.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageOpKreditoren.Controls.Add(GroupBox4)
        TabPageOpKreditoren.Location = New System.Drawing.Point(4, 22)
        TabPageOpKreditoren.Name = "TabPageOpKreditoren"
        TabPageOpKreditoren.Padding = New System.Windows.Forms.Padding(3)
        TabPageOpKreditoren.Size = New System.Drawing.Size(1165, 433)
        TabPageOpKreditoren.TabIndex = 14
        TabPageOpKreditoren.Text = "OP Kreditoren"
        '
        'GroupBox4
        '
        GroupBox4.Controls.Add(DgvOpKreditoren)
        GroupBox4.Location = New System.Drawing.Point(6, 20)
        GroupBox4.Name = "GroupBox4"
        GroupBox4.Size = New System.Drawing.Size(1154, 406)
        GroupBox4.TabIndex = 3
        GroupBox4.TabStop = False
        GroupBox4.Text = "Offene Posten Kreditoren"
        '
        'DgvOpKreditoren
        '
        DgvOpKreditoren.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvOpKreditoren.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvOpKreditoren.Dock = System.Windows.Forms.DockStyle.Fill
        DgvOpKreditoren.Location = New System.Drawing.Point(3, 16)
        DgvOpKreditoren.Name = "DgvOpKreditoren"
        DgvOpKreditoren.Size = New System.Drawing.Size(1148, 387)
        DgvOpKreditoren.TabIndex = 0
        '
        'TabPageOpSachkonten
        '
        TabPageOpSachkonten.BackColor = System.Drawing.SystemColors.ButtonFace
        TabPageOpSachkonten.Controls.Add(GroupBox5)
        TabPageOpSachkonten.Location = New System.Drawing.Point(4, 22)
        TabPageOpSachkonten.Name = "TabPageOpSachkonten"
        TabPageOpSachkonten.Padding = New System.Windows.Forms.Padding(3)
        TabPageOpSachkonten.Size = New System.Drawing.Size(1165, 433)
        TabPageOpSachkonten.TabIndex = 15
        TabPageOpSachkonten.Text = "OP Sachkonten"
        '
        'GroupBox5
        '
        GroupBox5.Controls.Add(DgvOpSachkonten)
        GroupBox5.Location = New System.Drawing.Point(6, 20)
        GroupBox5.Name = "GroupBox5"
        GroupBox5.Size = New System.Drawing.Size(1154, 406)
        GroupBox5.TabIndex = 3
        GroupBox5.TabStop = False
        GroupBox5.Text = "Offene Posten Sachkonten"
        '
        'DgvOpSachkonten
        '
        DgvOpSachkonten.BackgroundColor = System.Drawing.SystemColors.ButtonFace
        DgvOpSachkonten.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DgvOpSachkonten.Dock = System.Windows.Forms.DockStyle.Fill
        DgvOpSachkonten.Location = New System.Drawing.Point(3, 16)
        DgvOpSachkonten.Name = "DgvOpSachkonten"
        DgvOpSachkonten.Size = New System.Drawing.Size(1148, 387)
        DgvOpSachkonten.TabIndex = 0
        '
        'Form1
        '
        AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New System.Drawing.Size(1190, 542)
        Controls.Add(StatusStrip1)
        Controls.Add(ToolStrip1)
        Controls.Add(TabControlHauptseite)
        Controls.Add(MenuStrip1)
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MaximizeBox = False
        Name = "Form1"
        StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Text = "Form1"
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        GrpSkrSkipBereiche.ResumeLayout(False)
        GrpSkrSkipBereiche.PerformLayout()
        CType(DgvKrUmleitung, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageOpDebitoren.ResumeLayout(False)
        GroupBoxOPDeb.ResumeLayout(False)
        CType(DgvOpDebitoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageSaldenlisteKred.ResumeLayout(False)
        GroupBox2.ResumeLayout(False)
        CType(DgvSaldenlisteKreditoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageSaldenlisteDeb.ResumeLayout(False)
        GroupBox1.ResumeLayout(False)
        CType(DgvSaldenlisteDebitoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageSaldenlisteSachkonten.ResumeLayout(False)
        GroupBoxSaldenListe.ResumeLayout(False)
        CType(DgvSaldenlisteSach, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageBuchungen.ResumeLayout(False)
        GroupBoxBuchungen.ResumeLayout(False)
        CType(DgvBuchungen, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageKreditoren.ResumeLayout(False)
        GroupBoxKreditoren.ResumeLayout(False)
        CType(DgvKreditoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageDebitoren.ResumeLayout(False)
        GroupBoxDebitoren.ResumeLayout(False)
        CType(DgvDebitoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageSachkonten.ResumeLayout(False)
        GroupBoxUnterkonten.ResumeLayout(False)
        CType(DgvUnterkonten, System.ComponentModel.ISupportInitialize).EndInit()
        GroupBoxSachkonten.ResumeLayout(False)
        CType(DgvSachkonten, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageMandant.ResumeLayout(False)
        CType(DgvMandant, System.ComponentModel.ISupportInitialize).EndInit()
        tbPageMain.ResumeLayout(False)
        TabControlGDPdU.ResumeLayout(False)
        TabPageGdpduName.ResumeLayout(False)
        GrpMandantAlt.ResumeLayout(False)
        GrpMandantAlt.PerformLayout()
        GrpAktionen.ResumeLayout(False)
        TabPageGdpduJahr.ResumeLayout(False)
        GrpWirtschaftsJahr.ResumeLayout(False)
        GrpWirtschaftsJahr.PerformLayout()
        TabControlStatistik.ResumeLayout(False)
        tpStatistikMain.ResumeLayout(False)
        GrpStatistikSaldenlisten.ResumeLayout(False)
        GrpStatistikSaldenlisten.PerformLayout()
        GrpStatistikOp.ResumeLayout(False)
        GrpStatistikOp.PerformLayout()
        GrpStatistikStammdaten.ResumeLayout(False)
        GrpStatistikStammdaten.PerformLayout()
        GrpStatistikBewegungen.ResumeLayout(False)
        GrpStatistikBewegungen.PerformLayout()
        tpStatistikBelege.ResumeLayout(False)
        grpStatistikAufbereitet.ResumeLayout(False)
        grpStatistikAufbereitet.PerformLayout()
        grpStatistikOriginale.ResumeLayout(False)
        grpStatistikOriginale.PerformLayout()
        tpStatistikInventar.ResumeLayout(False)
        grpStatistikInventar.ResumeLayout(False)
        grpStatistikInventar.PerformLayout()
        TabControlSKR.ResumeLayout(False)
        TabPageSkrMain.ResumeLayout(False)
        GrpPraefixPerskto.ResumeLayout(False)
        GrpPraefixPerskto.PerformLayout()
        GrpSkrNeu.ResumeLayout(False)
        GrpSkrNeu.PerformLayout()
        GrpSkrAlt.ResumeLayout(False)
        GrpSkrAlt.PerformLayout()
        TabPageSkrDetails.ResumeLayout(False)
        GrpSkrDetailAlt.ResumeLayout(False)
        GrpSkrDetailAlt.PerformLayout()
        GrpSkrDetailNeu.ResumeLayout(False)
        GrpSkrDetailNeu.PerformLayout()
        TabPageSkrKrWechsel.ResumeLayout(False)
        GrpSkrKrUmleitungDateien.ResumeLayout(False)
        GrpSkrKrUmleitungDateien.PerformLayout()
        GrpSkrKrUmleitungOptionen.ResumeLayout(False)
        GrpSkrKrUmleitung.ResumeLayout(False)
        TabPageSkrSkipkonten.ResumeLayout(False)
        GrpSkrSkipOptionen.ResumeLayout(False)
        GrpSkrSkipkonten.ResumeLayout(False)
        CType(DgvSkipkonten, System.ComponentModel.ISupportInitialize).EndInit()
        GrpSkrSkipkontenDateien.ResumeLayout(False)
        GrpSkrSkipkontenDateien.PerformLayout()
        TabPageSkrFF.ResumeLayout(False)
        GrpSkrFF.ResumeLayout(False)
        GrpSkrFF.PerformLayout()
        GrpMandantNeu.ResumeLayout(False)
        GrpMandantNeu.PerformLayout()
        GrpEinstellungen.ResumeLayout(False)
        GrpEinstellungen.PerformLayout()
        GrpThirdPartyProvider.ResumeLayout(False)
        GrpBereich.ResumeLayout(False)
        GrpBereich.PerformLayout()
        TabControlHauptseite.ResumeLayout(False)
        TabPageOpKreditoren.ResumeLayout(False)
        GroupBox4.ResumeLayout(False)
        CType(DgvOpKreditoren, System.ComponentModel.ISupportInitialize).EndInit()
        TabPageOpSachkonten.ResumeLayout(False)
        GroupBox5.ResumeLayout(False)
        CType(DgvOpSachkonten, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()

    End Sub

End Class
