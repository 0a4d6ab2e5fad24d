Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPageLizenz = New System.Windows.Forms.TabPage()
        Me.TabPageUser = New System.Windows.Forms.TabPage()
        Me.TabPageManuell = New System.Windows.Forms.TabPage()
        Me.TabPageAutomatik = New System.Windows.Forms.TabPage()
        Me.TabPageMandantenAutomatik = New System.Windows.Forms.TabPage()
        Me.TabPagePfadeExport = New System.Windows.Forms.TabPage()
        Me.TabPageProgramme = New System.Windows.Forms.TabPage()
        Me.BtnSpeichern = New System.Windows.Forms.Button()
        Me.BtnAbbruch = New System.Windows.Forms.Button()
        Me.GrpLizenz = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxtKundenNr = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TxtName1 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TxtName2 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxtStrasse = New System.Windows.Forms.TextBox()
        Me.TxtPlzOrt = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtPasswort = New System.Windows.Forms.TextBox()
        Me.BtnKlartextUser = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TxtVersion = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxtStand = New System.Windows.Forms.TextBox()
        Me.grpStartArt = New System.Windows.Forms.GroupBox()
        Me.OptStartManuell = New System.Windows.Forms.RadioButton()
        Me.OptStartAutomatik = New System.Windows.Forms.RadioButton()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.OptVerdichtJa = New System.Windows.Forms.RadioButton()
        Me.OptVerdichtNein = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.OptTimestampJa = New System.Windows.Forms.RadioButton()
        Me.OptTimestampNein = New System.Windows.Forms.RadioButton()
        Me.grpKostAufteilung = New System.Windows.Forms.GroupBox()
        Me.optKostauftKost1 = New System.Windows.Forms.RadioButton()
        Me.optKostauftKost2 = New System.Windows.Forms.RadioButton()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.OptSemiBuchungJa = New System.Windows.Forms.RadioButton()
        Me.OptSemiBuchungNein = New System.Windows.Forms.RadioButton()
        Me.TxtSemiBuchungReplace = New System.Windows.Forms.TextBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.OptSemiStammdatenJa = New System.Windows.Forms.RadioButton()
        Me.OptSemiStammdatenNein = New System.Windows.Forms.RadioButton()
        Me.TxtSemiStammReplace = New System.Windows.Forms.TextBox()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.ChkExportCsv = New System.Windows.Forms.CheckBox()
        Me.ChkExportTxt = New System.Windows.Forms.CheckBox()
        Me.ChkExportJson = New System.Windows.Forms.CheckBox()
        Me.ChkExportSap = New System.Windows.Forms.CheckBox()
        Me.ChkExportSql = New System.Windows.Forms.CheckBox()
        Me.ChkExportXml = New System.Windows.Forms.CheckBox()
        Me.CbxFormatEncoding = New System.Windows.Forms.ComboBox()
        Me.GroupBoxSkipkonten = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAdminSkipStamm = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAdminSkipKblatt = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAdminSkipSusa = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAdminSkipOpListe = New System.Windows.Forms.CheckBox()
        Me.GroupBoxManMandant = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManMandant = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManSachkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManUnterkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManDebitoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManKreditoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManKblattSachkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManKblattDebitoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManKblattKreditoren = New System.Windows.Forms.CheckBox()
        Me.ChkManBelege = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManSusaSach = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManSusaDeb = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManSusaKred = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManOpListe = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManAusgezifferteOP = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManKost1 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManKost2 = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManPersonal = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManLkto = New System.Windows.Forms.CheckBox()
        Me.GroupBoxManAnlag = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManAnlWG = New System.Windows.Forms.CheckBox()
        Me.ChkBoxManAnlSpiegel = New System.Windows.Forms.CheckBox()
        Me.GrpIndivManuell = New System.Windows.Forms.GroupBox()
        Me.ChkBoxManIndiv1 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv1 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv2 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv2 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv3 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv3 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv4 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv4 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv5 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv5 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv6 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv6 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv7 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv7 = New System.Windows.Forms.TextBox()
        Me.ChkBoxManIndiv8 = New System.Windows.Forms.CheckBox()
        Me.TxtManIndiv8 = New System.Windows.Forms.TextBox()
        Me.GroupBoxAutoMandant = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoMandant = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAutoFibu = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoSachkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoUnterkonten = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoDebitoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoKreditoren = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoKblattSach = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoKblattDeb = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoKblattKred = New System.Windows.Forms.CheckBox()
        Me.ChkAutoBelege = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoSusaSach = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoSusaDeb = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoSusaKred = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoOpListe = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoAusgezifferteOP = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAutoKost = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoKost1 = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoKost2 = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAutoLohn = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoPersonal = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoLkto = New System.Windows.Forms.CheckBox()
        Me.GroupBoxAutoAnlag = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoAnlWG = New System.Windows.Forms.CheckBox()
        Me.ChkBoxAutoAnlSpiegel = New System.Windows.Forms.CheckBox()
        Me.GrpIndivAutomatik = New System.Windows.Forms.GroupBox()
        Me.ChkBoxAutoIndiv1 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv1 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv2 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv2 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv3 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv3 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv4 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv4 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv5 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv5 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv6 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv6 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv7 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv7 = New System.Windows.Forms.TextBox()
        Me.ChkBoxAutoIndiv8 = New System.Windows.Forms.CheckBox()
        Me.TxtAutoIndiv8 = New System.Windows.Forms.TextBox()
        Me.GroupBoxAutoJahre = New System.Windows.Forms.GroupBox()
        Me.OptAdminWjAktuell0 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell1 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell2 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell3 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell4 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell5 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell6 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell7 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell8 = New System.Windows.Forms.RadioButton()
        Me.OptAdminWjAktuell9 = New System.Windows.Forms.RadioButton()
        Me.GroupBoxMandantenAutomatik = New System.Windows.Forms.GroupBox()
        Me.LblUebMandantLoadFile = New System.Windows.Forms.Label()
        Me.TxtMandantLoadFile = New System.Windows.Forms.TextBox()
        Me.BtnMandantLoadFile = New System.Windows.Forms.Button()
        Me.BtnMandantSaveFile = New System.Windows.Forms.Button()
        Me.DgvMandantenExport = New System.Windows.Forms.DataGridView()
        Me.GrpExportStandard = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TxtExportMandantStandard = New System.Windows.Forms.TextBox()
        Me.TxtPathExportStandard = New System.Windows.Forms.TextBox()
        Me.GroupBoxPfade = New System.Windows.Forms.GroupBox()
        Me.DgvPfadeExport = New System.Windows.Forms.DataGridView()
        Me.GroupBoxPfadeReplace = New System.Windows.Forms.GroupBox()
        Me.Label163 = New System.Windows.Forms.Label()
        Me.TxtPfadeSuche = New System.Windows.Forms.TextBox()
        Me.Label164 = New System.Windows.Forms.Label()
        Me.TxtPfadeErsetze = New System.Windows.Forms.TextBox()
        Me.BtnReplace = New System.Windows.Forms.Button()
        Me.GroupBoxAdminProgramme = New System.Windows.Forms.GroupBox()
        Me.ChkBoxProgrammMandant = New System.Windows.Forms.CheckBox()
        Me.ChkBoxProgrammFibu = New System.Windows.Forms.CheckBox()
        Me.ChkBoxProgrammKost = New System.Windows.Forms.CheckBox()
        Me.ChkBoxProgrammLohn = New System.Windows.Forms.CheckBox()
        Me.ChkBoxProgrammAnlag = New System.Windows.Forms.CheckBox()
        Me.ChkBoxProgrammIndividual = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPageLizenz.SuspendLayout()
        Me.TabPageUser.SuspendLayout()
        Me.TabPageManuell.SuspendLayout()
        Me.TabPageAutomatik.SuspendLayout()
        Me.TabPageMandantenAutomatik.SuspendLayout()
        Me.TabPagePfadeExport.SuspendLayout()
        Me.TabPageProgramme.SuspendLayout()
        Me.GrpLizenz.SuspendLayout()
        Me.grpStartArt.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.grpKostAufteilung.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBoxSkipkonten.SuspendLayout()
        Me.GroupBoxManMandant.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBoxManAnlag.SuspendLayout()
        Me.GrpIndivManuell.SuspendLayout()
        Me.GroupBoxAutoMandant.SuspendLayout()
        Me.GroupBoxAutoFibu.SuspendLayout()
        Me.GroupBoxAutoKost.SuspendLayout()
        Me.GroupBoxAutoLohn.SuspendLayout()
        Me.GroupBoxAutoAnlag.SuspendLayout()
        Me.GrpIndivAutomatik.SuspendLayout()
        Me.GroupBoxAutoJahre.SuspendLayout()
        Me.GroupBoxMandantenAutomatik.SuspendLayout()
        Me.GrpExportStandard.SuspendLayout()
        Me.GroupBoxPfade.SuspendLayout()
        Me.GroupBoxPfadeReplace.SuspendLayout()
        Me.GroupBoxAdminProgramme.SuspendLayout()
        CType(Me.DgvMandantenExport, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvPfadeExport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPageLizenz)
        Me.TabControl1.Controls.Add(Me.TabPageUser)
        Me.TabControl1.Controls.Add(Me.TabPageManuell)
        Me.TabControl1.Controls.Add(Me.TabPageAutomatik)
        Me.TabControl1.Controls.Add(Me.TabPageMandantenAutomatik)
        Me.TabControl1.Controls.Add(Me.TabPagePfadeExport)
        Me.TabControl1.Controls.Add(Me.TabPageProgramme)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(780, 520)
        Me.TabControl1.TabIndex = 0
        '
        'TabPageLizenz
        '
        Me.TabPageLizenz.Controls.Add(Me.GrpLizenz)
        Me.TabPageLizenz.Controls.Add(Me.Label1)
        Me.TabPageLizenz.Controls.Add(Me.TxtUser)
        Me.TabPageLizenz.Controls.Add(Me.Label2)
        Me.TabPageLizenz.Controls.Add(Me.TxtPasswort)
        Me.TabPageLizenz.Controls.Add(Me.BtnKlartextUser)
        Me.TabPageLizenz.Controls.Add(Me.Label7)
        Me.TabPageLizenz.Controls.Add(Me.TxtVersion)
        Me.TabPageLizenz.Controls.Add(Me.Label8)
        Me.TabPageLizenz.Controls.Add(Me.TxtStand)
        Me.TabPageLizenz.Location = New System.Drawing.Point(4, 22)
        Me.TabPageLizenz.Name = "TabPageLizenz"
        Me.TabPageLizenz.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageLizenz.Size = New System.Drawing.Size(772, 494)
        Me.TabPageLizenz.TabIndex = 0
        Me.TabPageLizenz.Text = "Lizenz"
        Me.TabPageLizenz.UseVisualStyleBackColor = True
        '
        'TabPageUser
        '
        Me.TabPageUser.Controls.Add(Me.grpStartArt)
        Me.TabPageUser.Controls.Add(Me.GroupBox6)
        Me.TabPageUser.Controls.Add(Me.GroupBox1)
        Me.TabPageUser.Controls.Add(Me.grpKostAufteilung)
        Me.TabPageUser.Controls.Add(Me.GroupBox7)
        Me.TabPageUser.Controls.Add(Me.GroupBox8)
        Me.TabPageUser.Controls.Add(Me.GroupBox10)
        Me.TabPageUser.Controls.Add(Me.GroupBoxSkipkonten)
        Me.TabPageUser.Location = New System.Drawing.Point(4, 22)
        Me.TabPageUser.Name = "TabPageUser"
        Me.TabPageUser.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageUser.Size = New System.Drawing.Size(772, 494)
        Me.TabPageUser.TabIndex = 1
        Me.TabPageUser.Text = "Einstellungen"
        Me.TabPageUser.UseVisualStyleBackColor = True
        '
        'TabPageManuell
        '
        Me.TabPageManuell.Controls.Add(Me.GroupBoxManMandant)
        Me.TabPageManuell.Controls.Add(Me.GroupBox4)
        Me.TabPageManuell.Controls.Add(Me.GroupBox3)
        Me.TabPageManuell.Controls.Add(Me.GroupBox2)
        Me.TabPageManuell.Controls.Add(Me.GroupBoxManAnlag)
        Me.TabPageManuell.Controls.Add(Me.GrpIndivManuell)
        Me.TabPageManuell.Location = New System.Drawing.Point(4, 22)
        Me.TabPageManuell.Name = "TabPageManuell"
        Me.TabPageManuell.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageManuell.Size = New System.Drawing.Size(772, 494)
        Me.TabPageManuell.TabIndex = 2
        Me.TabPageManuell.Text = "Manueller Start"
        Me.TabPageManuell.UseVisualStyleBackColor = True
        '
        'TabPageAutomatik
        '
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoMandant)
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoFibu)
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoKost)
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoLohn)
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoAnlag)
        Me.TabPageAutomatik.Controls.Add(Me.GrpIndivAutomatik)
        Me.TabPageAutomatik.Controls.Add(Me.GroupBoxAutoJahre)
        Me.TabPageAutomatik.Location = New System.Drawing.Point(4, 22)
        Me.TabPageAutomatik.Name = "TabPageAutomatik"
        Me.TabPageAutomatik.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageAutomatik.Size = New System.Drawing.Size(772, 494)
        Me.TabPageAutomatik.TabIndex = 3
        Me.TabPageAutomatik.Text = "Automatischer Start"
        Me.TabPageAutomatik.UseVisualStyleBackColor = True
        '
        'TabPageMandantenAutomatik
        '
        Me.TabPageMandantenAutomatik.Controls.Add(Me.GroupBoxMandantenAutomatik)
        Me.TabPageMandantenAutomatik.Location = New System.Drawing.Point(4, 22)
        Me.TabPageMandantenAutomatik.Name = "TabPageMandantenAutomatik"
        Me.TabPageMandantenAutomatik.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageMandantenAutomatik.Size = New System.Drawing.Size(772, 494)
        Me.TabPageMandantenAutomatik.TabIndex = 4
        Me.TabPageMandantenAutomatik.Text = "Mandanten Automatik"
        Me.TabPageMandantenAutomatik.UseVisualStyleBackColor = True
        '
        'TabPagePfadeExport
        '
        Me.TabPagePfadeExport.Controls.Add(Me.GrpExportStandard)
        Me.TabPagePfadeExport.Controls.Add(Me.GroupBoxPfade)
        Me.TabPagePfadeExport.Controls.Add(Me.GroupBoxPfadeReplace)
        Me.TabPagePfadeExport.Location = New System.Drawing.Point(4, 22)
        Me.TabPagePfadeExport.Name = "TabPagePfadeExport"
        Me.TabPagePfadeExport.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPagePfadeExport.Size = New System.Drawing.Size(772, 494)
        Me.TabPagePfadeExport.TabIndex = 5
        Me.TabPagePfadeExport.Text = "Pfade Export"
        Me.TabPagePfadeExport.UseVisualStyleBackColor = True
        '
        'TabPageProgramme
        '
        Me.TabPageProgramme.Controls.Add(Me.GroupBoxAdminProgramme)
        Me.TabPageProgramme.Location = New System.Drawing.Point(4, 22)
        Me.TabPageProgramme.Name = "TabPageProgramme"
        Me.TabPageProgramme.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageProgramme.Size = New System.Drawing.Size(772, 494)
        Me.TabPageProgramme.TabIndex = 6
        Me.TabPageProgramme.Text = "Programme"
        Me.TabPageProgramme.UseVisualStyleBackColor = True
        '
        'BtnSpeichern
        '
        Me.BtnSpeichern.Location = New System.Drawing.Point(586, 540)
        Me.BtnSpeichern.Name = "BtnSpeichern"
        Me.BtnSpeichern.Size = New System.Drawing.Size(100, 25)
        Me.BtnSpeichern.TabIndex = 1
        Me.BtnSpeichern.Text = "Speichern"
        '
        'BtnAbbruch
        '
        Me.BtnAbbruch.Location = New System.Drawing.Point(692, 540)
        Me.BtnAbbruch.Name = "BtnAbbruch"
        Me.BtnAbbruch.Size = New System.Drawing.Size(100, 25)
        Me.BtnAbbruch.TabIndex = 2
        Me.BtnAbbruch.Text = "Abbrechen"
        '
        'GrpLizenz
        '
        Me.GrpLizenz.Controls.Add(Me.Label3)
        Me.GrpLizenz.Controls.Add(Me.TxtKundenNr)
        Me.GrpLizenz.Controls.Add(Me.Label6)
        Me.GrpLizenz.Controls.Add(Me.TxtName1)
        Me.GrpLizenz.Controls.Add(Me.Label5)
        Me.GrpLizenz.Controls.Add(Me.TxtName2)
        Me.GrpLizenz.Controls.Add(Me.Label4)
        Me.GrpLizenz.Controls.Add(Me.TxtStrasse)
        Me.GrpLizenz.Controls.Add(Me.TxtPlzOrt)
        Me.GrpLizenz.Location = New System.Drawing.Point(10, 10)
        Me.GrpLizenz.Name = "GrpLizenz"
        Me.GrpLizenz.Size = New System.Drawing.Size(450, 170)
        Me.GrpLizenz.TabIndex = 0
        Me.GrpLizenz.Text = "Lizenznehmer"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Kundennummer"
        '
        'TxtKundenNr
        '
        Me.TxtKundenNr.Enabled = False
        Me.TxtKundenNr.Location = New System.Drawing.Point(130, 22)
        Me.TxtKundenNr.Name = "TxtKundenNr"
        Me.TxtKundenNr.Size = New System.Drawing.Size(300, 20)
        Me.TxtKundenNr.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(15, 53)
        Me.Label6.Name = "Label6"
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Name 1"
        '
        'TxtName1
        '
        Me.TxtName1.Enabled = False
        Me.TxtName1.Location = New System.Drawing.Point(130, 50)
        Me.TxtName1.Name = "TxtName1"
        Me.TxtName1.Size = New System.Drawing.Size(300, 20)
        Me.TxtName1.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(15, 81)
        Me.Label5.Name = "Label5"
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Name 2"
        '
        'TxtName2
        '
        Me.TxtName2.Enabled = False
        Me.TxtName2.Location = New System.Drawing.Point(130, 78)
        Me.TxtName2.Name = "TxtName2"
        Me.TxtName2.Size = New System.Drawing.Size(300, 20)
        Me.TxtName2.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 109)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Straße / PLZ Ort"
        '
        'TxtStrasse
        '
        Me.TxtStrasse.Enabled = False
        Me.TxtStrasse.Location = New System.Drawing.Point(130, 106)
        Me.TxtStrasse.Name = "TxtStrasse"
        Me.TxtStrasse.Size = New System.Drawing.Size(300, 20)
        Me.TxtStrasse.TabIndex = 7
        '
        'TxtPlzOrt
        '
        Me.TxtPlzOrt.Enabled = False
        Me.TxtPlzOrt.Location = New System.Drawing.Point(130, 134)
        Me.TxtPlzOrt.Name = "TxtPlzOrt"
        Me.TxtPlzOrt.Size = New System.Drawing.Size(300, 20)
        Me.TxtPlzOrt.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 200)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Benutzer"
        '
        'TxtUser
        '
        Me.TxtUser.Location = New System.Drawing.Point(140, 197)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtUser.Size = New System.Drawing.Size(200, 20)
        Me.TxtUser.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(25, 228)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Passwort"
        '
        'TxtPasswort
        '
        Me.TxtPasswort.Location = New System.Drawing.Point(140, 225)
        Me.TxtPasswort.Name = "TxtPasswort"
        Me.TxtPasswort.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxtPasswort.Size = New System.Drawing.Size(200, 20)
        Me.TxtPasswort.TabIndex = 4
        '
        'BtnKlartextUser
        '
        Me.BtnKlartextUser.Location = New System.Drawing.Point(350, 224)
        Me.BtnKlartextUser.Name = "BtnKlartextUser"
        Me.BtnKlartextUser.Size = New System.Drawing.Size(100, 23)
        Me.BtnKlartextUser.TabIndex = 5
        Me.BtnKlartextUser.Text = "Klartext"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(25, 270)
        Me.Label7.Name = "Label7"
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Version"
        '
        'TxtVersion
        '
        Me.TxtVersion.Location = New System.Drawing.Point(140, 267)
        Me.TxtVersion.Name = "TxtVersion"
        Me.TxtVersion.ReadOnly = True
        Me.TxtVersion.Size = New System.Drawing.Size(200, 20)
        Me.TxtVersion.TabIndex = 7
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(25, 298)
        Me.Label8.Name = "Label8"
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "Stand"
        '
        'TxtStand
        '
        Me.TxtStand.Location = New System.Drawing.Point(140, 295)
        Me.TxtStand.Name = "TxtStand"
        Me.TxtStand.ReadOnly = True
        Me.TxtStand.Size = New System.Drawing.Size(200, 20)
        Me.TxtStand.TabIndex = 9
        '
        'grpStartArt
        '
        Me.grpStartArt.Controls.Add(Me.OptStartManuell)
        Me.grpStartArt.Controls.Add(Me.OptStartAutomatik)
        Me.grpStartArt.Location = New System.Drawing.Point(10, 10)
        Me.grpStartArt.Name = "grpStartArt"
        Me.grpStartArt.Size = New System.Drawing.Size(220, 75)
        Me.grpStartArt.TabIndex = 0
        Me.grpStartArt.Text = "Startart"
        '
        'OptStartManuell
        '
        Me.OptStartManuell.AutoSize = True
        Me.OptStartManuell.Location = New System.Drawing.Point(15, 22)
        Me.OptStartManuell.Name = "OptStartManuell"
        Me.OptStartManuell.TabIndex = 0
        Me.OptStartManuell.Text = "Manuell"
        Me.OptStartManuell.UseVisualStyleBackColor = True
        '
        'OptStartAutomatik
        '
        Me.OptStartAutomatik.AutoSize = True
        Me.OptStartAutomatik.Location = New System.Drawing.Point(15, 45)
        Me.OptStartAutomatik.Name = "OptStartAutomatik"
        Me.OptStartAutomatik.TabIndex = 1
        Me.OptStartAutomatik.Text = "Automatik"
        Me.OptStartAutomatik.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.OptVerdichtJa)
        Me.GroupBox6.Controls.Add(Me.OptVerdichtNein)
        Me.GroupBox6.Location = New System.Drawing.Point(10, 95)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(220, 75)
        Me.GroupBox6.TabIndex = 1
        Me.GroupBox6.Text = "Verdichtung"
        '
        'OptVerdichtJa
        '
        Me.OptVerdichtJa.AutoSize = True
        Me.OptVerdichtJa.Location = New System.Drawing.Point(15, 22)
        Me.OptVerdichtJa.Name = "OptVerdichtJa"
        Me.OptVerdichtJa.TabIndex = 0
        Me.OptVerdichtJa.Text = "Ja"
        Me.OptVerdichtJa.UseVisualStyleBackColor = True
        '
        'OptVerdichtNein
        '
        Me.OptVerdichtNein.AutoSize = True
        Me.OptVerdichtNein.Location = New System.Drawing.Point(15, 45)
        Me.OptVerdichtNein.Name = "OptVerdichtNein"
        Me.OptVerdichtNein.TabIndex = 1
        Me.OptVerdichtNein.Text = "Nein"
        Me.OptVerdichtNein.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.OptTimestampJa)
        Me.GroupBox1.Controls.Add(Me.OptTimestampNein)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 180)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(220, 75)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.Text = "Zeitstempel im Dateinamen"
        '
        'OptTimestampJa
        '
        Me.OptTimestampJa.AutoSize = True
        Me.OptTimestampJa.Location = New System.Drawing.Point(15, 22)
        Me.OptTimestampJa.Name = "OptTimestampJa"
        Me.OptTimestampJa.TabIndex = 0
        Me.OptTimestampJa.Text = "Ja"
        Me.OptTimestampJa.UseVisualStyleBackColor = True
        '
        'OptTimestampNein
        '
        Me.OptTimestampNein.AutoSize = True
        Me.OptTimestampNein.Location = New System.Drawing.Point(15, 45)
        Me.OptTimestampNein.Name = "OptTimestampNein"
        Me.OptTimestampNein.TabIndex = 1
        Me.OptTimestampNein.Text = "Nein"
        Me.OptTimestampNein.UseVisualStyleBackColor = True
        '
        'grpKostAufteilung
        '
        Me.grpKostAufteilung.Controls.Add(Me.optKostauftKost1)
        Me.grpKostAufteilung.Controls.Add(Me.optKostauftKost2)
        Me.grpKostAufteilung.Location = New System.Drawing.Point(10, 265)
        Me.grpKostAufteilung.Name = "grpKostAufteilung"
        Me.grpKostAufteilung.Size = New System.Drawing.Size(220, 75)
        Me.grpKostAufteilung.TabIndex = 3
        Me.grpKostAufteilung.Text = "Kostenaufteilung"
        '
        'optKostauftKost1
        '
        Me.optKostauftKost1.AutoSize = True
        Me.optKostauftKost1.Location = New System.Drawing.Point(15, 22)
        Me.optKostauftKost1.Name = "optKostauftKost1"
        Me.optKostauftKost1.TabIndex = 0
        Me.optKostauftKost1.Text = "Kost1"
        Me.optKostauftKost1.UseVisualStyleBackColor = True
        '
        'optKostauftKost2
        '
        Me.optKostauftKost2.AutoSize = True
        Me.optKostauftKost2.Location = New System.Drawing.Point(15, 45)
        Me.optKostauftKost2.Name = "optKostauftKost2"
        Me.optKostauftKost2.TabIndex = 1
        Me.optKostauftKost2.Text = "Kost2"
        Me.optKostauftKost2.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.OptSemiBuchungJa)
        Me.GroupBox7.Controls.Add(Me.OptSemiBuchungNein)
        Me.GroupBox7.Controls.Add(Me.TxtSemiBuchungReplace)
        Me.GroupBox7.Location = New System.Drawing.Point(245, 10)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(250, 75)
        Me.GroupBox7.TabIndex = 4
        Me.GroupBox7.Text = "Semikolon in Buchungen ersetzen"
        '
        'OptSemiBuchungJa
        '
        Me.OptSemiBuchungJa.AutoSize = True
        Me.OptSemiBuchungJa.Location = New System.Drawing.Point(15, 22)
        Me.OptSemiBuchungJa.Name = "OptSemiBuchungJa"
        Me.OptSemiBuchungJa.TabIndex = 0
        Me.OptSemiBuchungJa.Text = "Ja"
        Me.OptSemiBuchungJa.UseVisualStyleBackColor = True
        '
        'OptSemiBuchungNein
        '
        Me.OptSemiBuchungNein.AutoSize = True
        Me.OptSemiBuchungNein.Location = New System.Drawing.Point(15, 45)
        Me.OptSemiBuchungNein.Name = "OptSemiBuchungNein"
        Me.OptSemiBuchungNein.TabIndex = 1
        Me.OptSemiBuchungNein.Text = "Nein"
        Me.OptSemiBuchungNein.UseVisualStyleBackColor = True
        '
        'TxtSemiBuchungReplace
        '
        Me.TxtSemiBuchungReplace.Location = New System.Drawing.Point(90, 20)
        Me.TxtSemiBuchungReplace.Name = "TxtSemiBuchungReplace"
        Me.TxtSemiBuchungReplace.Size = New System.Drawing.Size(60, 20)
        Me.TxtSemiBuchungReplace.TabIndex = 2
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.OptSemiStammdatenJa)
        Me.GroupBox8.Controls.Add(Me.OptSemiStammdatenNein)
        Me.GroupBox8.Controls.Add(Me.TxtSemiStammReplace)
        Me.GroupBox8.Location = New System.Drawing.Point(245, 95)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(250, 75)
        Me.GroupBox8.TabIndex = 5
        Me.GroupBox8.Text = "Semikolon in Stammdaten ersetzen"
        '
        'OptSemiStammdatenJa
        '
        Me.OptSemiStammdatenJa.AutoSize = True
        Me.OptSemiStammdatenJa.Location = New System.Drawing.Point(15, 22)
        Me.OptSemiStammdatenJa.Name = "OptSemiStammdatenJa"
        Me.OptSemiStammdatenJa.TabIndex = 0
        Me.OptSemiStammdatenJa.Text = "Ja"
        Me.OptSemiStammdatenJa.UseVisualStyleBackColor = True
        '
        'OptSemiStammdatenNein
        '
        Me.OptSemiStammdatenNein.AutoSize = True
        Me.OptSemiStammdatenNein.Location = New System.Drawing.Point(15, 45)
        Me.OptSemiStammdatenNein.Name = "OptSemiStammdatenNein"
        Me.OptSemiStammdatenNein.TabIndex = 1
        Me.OptSemiStammdatenNein.Text = "Nein"
        Me.OptSemiStammdatenNein.UseVisualStyleBackColor = True
        '
        'TxtSemiStammReplace
        '
        Me.TxtSemiStammReplace.Location = New System.Drawing.Point(90, 20)
        Me.TxtSemiStammReplace.Name = "TxtSemiStammReplace"
        Me.TxtSemiStammReplace.Size = New System.Drawing.Size(60, 20)
        Me.TxtSemiStammReplace.TabIndex = 2
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.ChkExportCsv)
        Me.GroupBox10.Controls.Add(Me.ChkExportTxt)
        Me.GroupBox10.Controls.Add(Me.ChkExportJson)
        Me.GroupBox10.Controls.Add(Me.ChkExportSap)
        Me.GroupBox10.Controls.Add(Me.ChkExportSql)
        Me.GroupBox10.Controls.Add(Me.ChkExportXml)
        Me.GroupBox10.Controls.Add(Me.CbxFormatEncoding)
        Me.GroupBox10.Location = New System.Drawing.Point(245, 180)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(250, 200)
        Me.GroupBox10.TabIndex = 6
        Me.GroupBox10.Text = "Exportformat"
        '
        'ChkExportCsv
        '
        Me.ChkExportCsv.AutoSize = True
        Me.ChkExportCsv.Location = New System.Drawing.Point(15, 22)
        Me.ChkExportCsv.Name = "ChkExportCsv"
        Me.ChkExportCsv.TabIndex = 0
        Me.ChkExportCsv.Text = "CSV"
        Me.ChkExportCsv.UseVisualStyleBackColor = True
        '
        'ChkExportTxt
        '
        Me.ChkExportTxt.AutoSize = True
        Me.ChkExportTxt.Location = New System.Drawing.Point(15, 45)
        Me.ChkExportTxt.Name = "ChkExportTxt"
        Me.ChkExportTxt.TabIndex = 1
        Me.ChkExportTxt.Text = "TXT"
        Me.ChkExportTxt.UseVisualStyleBackColor = True
        '
        'ChkExportJson
        '
        Me.ChkExportJson.AutoSize = True
        Me.ChkExportJson.Location = New System.Drawing.Point(15, 68)
        Me.ChkExportJson.Name = "ChkExportJson"
        Me.ChkExportJson.TabIndex = 2
        Me.ChkExportJson.Text = "JSON"
        Me.ChkExportJson.UseVisualStyleBackColor = True
        '
        'ChkExportSap
        '
        Me.ChkExportSap.AutoSize = True
        Me.ChkExportSap.Location = New System.Drawing.Point(15, 91)
        Me.ChkExportSap.Name = "ChkExportSap"
        Me.ChkExportSap.TabIndex = 3
        Me.ChkExportSap.Text = "SAP"
        Me.ChkExportSap.UseVisualStyleBackColor = True
        '
        'ChkExportSql
        '
        Me.ChkExportSql.AutoSize = True
        Me.ChkExportSql.Location = New System.Drawing.Point(15, 114)
        Me.ChkExportSql.Name = "ChkExportSql"
        Me.ChkExportSql.TabIndex = 4
        Me.ChkExportSql.Text = "SQL"
        Me.ChkExportSql.UseVisualStyleBackColor = True
        '
        'ChkExportXml
        '
        Me.ChkExportXml.AutoSize = True
        Me.ChkExportXml.Location = New System.Drawing.Point(15, 137)
        Me.ChkExportXml.Name = "ChkExportXml"
        Me.ChkExportXml.TabIndex = 5
        Me.ChkExportXml.Text = "XML"
        Me.ChkExportXml.UseVisualStyleBackColor = True
        '
        'CbxFormatEncoding
        '
        Me.CbxFormatEncoding.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CbxFormatEncoding.FormattingEnabled = True
        Me.CbxFormatEncoding.Location = New System.Drawing.Point(15, 163)
        Me.CbxFormatEncoding.Name = "CbxFormatEncoding"
        Me.CbxFormatEncoding.Size = New System.Drawing.Size(150, 21)
        Me.CbxFormatEncoding.TabIndex = 6
        '
        'GroupBoxSkipkonten
        '
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxAdminSkipStamm)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxAdminSkipKblatt)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxAdminSkipSusa)
        Me.GroupBoxSkipkonten.Controls.Add(Me.ChkBoxAdminSkipOpListe)
        Me.GroupBoxSkipkonten.Location = New System.Drawing.Point(510, 10)
        Me.GroupBoxSkipkonten.Name = "GroupBoxSkipkonten"
        Me.GroupBoxSkipkonten.Size = New System.Drawing.Size(240, 125)
        Me.GroupBoxSkipkonten.TabIndex = 7
        Me.GroupBoxSkipkonten.Text = "Skipkonten"
        '
        'ChkBoxAdminSkipStamm
        '
        Me.ChkBoxAdminSkipStamm.AutoSize = True
        Me.ChkBoxAdminSkipStamm.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAdminSkipStamm.Name = "ChkBoxAdminSkipStamm"
        Me.ChkBoxAdminSkipStamm.TabIndex = 0
        Me.ChkBoxAdminSkipStamm.Text = "Stammdaten"
        Me.ChkBoxAdminSkipStamm.UseVisualStyleBackColor = True
        '
        'ChkBoxAdminSkipKblatt
        '
        Me.ChkBoxAdminSkipKblatt.AutoSize = True
        Me.ChkBoxAdminSkipKblatt.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAdminSkipKblatt.Name = "ChkBoxAdminSkipKblatt"
        Me.ChkBoxAdminSkipKblatt.TabIndex = 1
        Me.ChkBoxAdminSkipKblatt.Text = "Kontenblätter"
        Me.ChkBoxAdminSkipKblatt.UseVisualStyleBackColor = True
        '
        'ChkBoxAdminSkipSusa
        '
        Me.ChkBoxAdminSkipSusa.AutoSize = True
        Me.ChkBoxAdminSkipSusa.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxAdminSkipSusa.Name = "ChkBoxAdminSkipSusa"
        Me.ChkBoxAdminSkipSusa.TabIndex = 2
        Me.ChkBoxAdminSkipSusa.Text = "Saldenlisten"
        Me.ChkBoxAdminSkipSusa.UseVisualStyleBackColor = True
        '
        'ChkBoxAdminSkipOpListe
        '
        Me.ChkBoxAdminSkipOpListe.AutoSize = True
        Me.ChkBoxAdminSkipOpListe.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxAdminSkipOpListe.Name = "ChkBoxAdminSkipOpListe"
        Me.ChkBoxAdminSkipOpListe.TabIndex = 3
        Me.ChkBoxAdminSkipOpListe.Text = "OP-Liste"
        Me.ChkBoxAdminSkipOpListe.UseVisualStyleBackColor = True
        '
        'GroupBoxManMandant
        '
        Me.GroupBoxManMandant.Controls.Add(Me.ChkBoxManMandant)
        Me.GroupBoxManMandant.Location = New System.Drawing.Point(10, 10)
        Me.GroupBoxManMandant.Name = "GroupBoxManMandant"
        Me.GroupBoxManMandant.Size = New System.Drawing.Size(220, 50)
        Me.GroupBoxManMandant.TabIndex = 0
        Me.GroupBoxManMandant.Text = "Mandant"
        '
        'ChkBoxManMandant
        '
        Me.ChkBoxManMandant.AutoSize = True
        Me.ChkBoxManMandant.Location = New System.Drawing.Point(15, 20)
        Me.ChkBoxManMandant.Name = "ChkBoxManMandant"
        Me.ChkBoxManMandant.TabIndex = 0
        Me.ChkBoxManMandant.Text = "Mandantenstamm"
        Me.ChkBoxManMandant.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.ChkBoxManSachkonten)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManUnterkonten)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManDebitoren)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManKreditoren)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManKblattSachkonten)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManKblattDebitoren)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManKblattKreditoren)
        Me.GroupBox4.Controls.Add(Me.ChkManBelege)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManSusaSach)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManSusaDeb)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManSusaKred)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManOpListe)
        Me.GroupBox4.Controls.Add(Me.ChkBoxManAusgezifferteOP)
        Me.GroupBox4.Location = New System.Drawing.Point(10, 65)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(220, 330)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.Text = "Finanzbuchhaltung"
        '
        'ChkBoxManSachkonten
        '
        Me.ChkBoxManSachkonten.AutoSize = True
        Me.ChkBoxManSachkonten.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxManSachkonten.Name = "ChkBoxManSachkonten"
        Me.ChkBoxManSachkonten.TabIndex = 0
        Me.ChkBoxManSachkonten.Text = "Sachkonten"
        Me.ChkBoxManSachkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxManUnterkonten
        '
        Me.ChkBoxManUnterkonten.AutoSize = True
        Me.ChkBoxManUnterkonten.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxManUnterkonten.Name = "ChkBoxManUnterkonten"
        Me.ChkBoxManUnterkonten.TabIndex = 1
        Me.ChkBoxManUnterkonten.Text = "Unterkonten"
        Me.ChkBoxManUnterkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxManDebitoren
        '
        Me.ChkBoxManDebitoren.AutoSize = True
        Me.ChkBoxManDebitoren.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxManDebitoren.Name = "ChkBoxManDebitoren"
        Me.ChkBoxManDebitoren.TabIndex = 2
        Me.ChkBoxManDebitoren.Text = "Debitoren"
        Me.ChkBoxManDebitoren.UseVisualStyleBackColor = True
        '
        'ChkBoxManKreditoren
        '
        Me.ChkBoxManKreditoren.AutoSize = True
        Me.ChkBoxManKreditoren.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxManKreditoren.Name = "ChkBoxManKreditoren"
        Me.ChkBoxManKreditoren.TabIndex = 3
        Me.ChkBoxManKreditoren.Text = "Kreditoren"
        Me.ChkBoxManKreditoren.UseVisualStyleBackColor = True
        '
        'ChkBoxManKblattSachkonten
        '
        Me.ChkBoxManKblattSachkonten.AutoSize = True
        Me.ChkBoxManKblattSachkonten.Location = New System.Drawing.Point(15, 114)
        Me.ChkBoxManKblattSachkonten.Name = "ChkBoxManKblattSachkonten"
        Me.ChkBoxManKblattSachkonten.TabIndex = 4
        Me.ChkBoxManKblattSachkonten.Text = "Kontenblätter Sachkonten"
        Me.ChkBoxManKblattSachkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxManKblattDebitoren
        '
        Me.ChkBoxManKblattDebitoren.AutoSize = True
        Me.ChkBoxManKblattDebitoren.Location = New System.Drawing.Point(15, 137)
        Me.ChkBoxManKblattDebitoren.Name = "ChkBoxManKblattDebitoren"
        Me.ChkBoxManKblattDebitoren.TabIndex = 5
        Me.ChkBoxManKblattDebitoren.Text = "Kontenblätter Debitoren"
        Me.ChkBoxManKblattDebitoren.UseVisualStyleBackColor = True
        '
        'ChkBoxManKblattKreditoren
        '
        Me.ChkBoxManKblattKreditoren.AutoSize = True
        Me.ChkBoxManKblattKreditoren.Location = New System.Drawing.Point(15, 160)
        Me.ChkBoxManKblattKreditoren.Name = "ChkBoxManKblattKreditoren"
        Me.ChkBoxManKblattKreditoren.TabIndex = 6
        Me.ChkBoxManKblattKreditoren.Text = "Kontenblätter Kreditoren"
        Me.ChkBoxManKblattKreditoren.UseVisualStyleBackColor = True
        '
        'ChkManBelege
        '
        Me.ChkManBelege.AutoSize = True
        Me.ChkManBelege.Location = New System.Drawing.Point(15, 183)
        Me.ChkManBelege.Name = "ChkManBelege"
        Me.ChkManBelege.TabIndex = 7
        Me.ChkManBelege.Text = "Belege"
        Me.ChkManBelege.UseVisualStyleBackColor = True
        '
        'ChkBoxManSusaSach
        '
        Me.ChkBoxManSusaSach.AutoSize = True
        Me.ChkBoxManSusaSach.Location = New System.Drawing.Point(15, 206)
        Me.ChkBoxManSusaSach.Name = "ChkBoxManSusaSach"
        Me.ChkBoxManSusaSach.TabIndex = 8
        Me.ChkBoxManSusaSach.Text = "Saldenliste Sachkonten"
        Me.ChkBoxManSusaSach.UseVisualStyleBackColor = True
        '
        'ChkBoxManSusaDeb
        '
        Me.ChkBoxManSusaDeb.AutoSize = True
        Me.ChkBoxManSusaDeb.Location = New System.Drawing.Point(15, 229)
        Me.ChkBoxManSusaDeb.Name = "ChkBoxManSusaDeb"
        Me.ChkBoxManSusaDeb.TabIndex = 9
        Me.ChkBoxManSusaDeb.Text = "Saldenliste Debitoren"
        Me.ChkBoxManSusaDeb.UseVisualStyleBackColor = True
        '
        'ChkBoxManSusaKred
        '
        Me.ChkBoxManSusaKred.AutoSize = True
        Me.ChkBoxManSusaKred.Location = New System.Drawing.Point(15, 252)
        Me.ChkBoxManSusaKred.Name = "ChkBoxManSusaKred"
        Me.ChkBoxManSusaKred.TabIndex = 10
        Me.ChkBoxManSusaKred.Text = "Saldenliste Kreditoren"
        Me.ChkBoxManSusaKred.UseVisualStyleBackColor = True
        '
        'ChkBoxManOpListe
        '
        Me.ChkBoxManOpListe.AutoSize = True
        Me.ChkBoxManOpListe.Location = New System.Drawing.Point(15, 275)
        Me.ChkBoxManOpListe.Name = "ChkBoxManOpListe"
        Me.ChkBoxManOpListe.TabIndex = 11
        Me.ChkBoxManOpListe.Text = "OP-Liste"
        Me.ChkBoxManOpListe.UseVisualStyleBackColor = True
        '
        'ChkBoxManAusgezifferteOP
        '
        Me.ChkBoxManAusgezifferteOP.AutoSize = True
        Me.ChkBoxManAusgezifferteOP.Location = New System.Drawing.Point(15, 298)
        Me.ChkBoxManAusgezifferteOP.Name = "ChkBoxManAusgezifferteOP"
        Me.ChkBoxManAusgezifferteOP.TabIndex = 12
        Me.ChkBoxManAusgezifferteOP.Text = "Ausgezifferte OP"
        Me.ChkBoxManAusgezifferteOP.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ChkBoxManKost1)
        Me.GroupBox3.Controls.Add(Me.ChkBoxManKost2)
        Me.GroupBox3.Location = New System.Drawing.Point(245, 10)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(220, 75)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.Text = "Kostenrechnung"
        '
        'ChkBoxManKost1
        '
        Me.ChkBoxManKost1.AutoSize = True
        Me.ChkBoxManKost1.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxManKost1.Name = "ChkBoxManKost1"
        Me.ChkBoxManKost1.TabIndex = 0
        Me.ChkBoxManKost1.Text = "Kostenstellen"
        Me.ChkBoxManKost1.UseVisualStyleBackColor = True
        '
        'ChkBoxManKost2
        '
        Me.ChkBoxManKost2.AutoSize = True
        Me.ChkBoxManKost2.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxManKost2.Name = "ChkBoxManKost2"
        Me.ChkBoxManKost2.TabIndex = 1
        Me.ChkBoxManKost2.Text = "Kostenträger"
        Me.ChkBoxManKost2.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ChkBoxManPersonal)
        Me.GroupBox2.Controls.Add(Me.ChkBoxManLkto)
        Me.GroupBox2.Location = New System.Drawing.Point(245, 95)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(220, 75)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.Text = "Lohn"
        '
        'ChkBoxManPersonal
        '
        Me.ChkBoxManPersonal.AutoSize = True
        Me.ChkBoxManPersonal.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxManPersonal.Name = "ChkBoxManPersonal"
        Me.ChkBoxManPersonal.TabIndex = 0
        Me.ChkBoxManPersonal.Text = "Personal"
        Me.ChkBoxManPersonal.UseVisualStyleBackColor = True
        '
        'ChkBoxManLkto
        '
        Me.ChkBoxManLkto.AutoSize = True
        Me.ChkBoxManLkto.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxManLkto.Name = "ChkBoxManLkto"
        Me.ChkBoxManLkto.TabIndex = 1
        Me.ChkBoxManLkto.Text = "Lohnkonten"
        Me.ChkBoxManLkto.UseVisualStyleBackColor = True
        '
        'GroupBoxManAnlag
        '
        Me.GroupBoxManAnlag.Controls.Add(Me.ChkBoxManAnlWG)
        Me.GroupBoxManAnlag.Controls.Add(Me.ChkBoxManAnlSpiegel)
        Me.GroupBoxManAnlag.Location = New System.Drawing.Point(245, 180)
        Me.GroupBoxManAnlag.Name = "GroupBoxManAnlag"
        Me.GroupBoxManAnlag.Size = New System.Drawing.Size(220, 75)
        Me.GroupBoxManAnlag.TabIndex = 4
        Me.GroupBoxManAnlag.Text = "Anlagenbuchhaltung"
        '
        'ChkBoxManAnlWG
        '
        Me.ChkBoxManAnlWG.AutoSize = True
        Me.ChkBoxManAnlWG.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxManAnlWG.Name = "ChkBoxManAnlWG"
        Me.ChkBoxManAnlWG.TabIndex = 0
        Me.ChkBoxManAnlWG.Text = "Wirtschaftsgüter"
        Me.ChkBoxManAnlWG.UseVisualStyleBackColor = True
        '
        'ChkBoxManAnlSpiegel
        '
        Me.ChkBoxManAnlSpiegel.AutoSize = True
        Me.ChkBoxManAnlSpiegel.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxManAnlSpiegel.Name = "ChkBoxManAnlSpiegel"
        Me.ChkBoxManAnlSpiegel.TabIndex = 1
        Me.ChkBoxManAnlSpiegel.Text = "Anlagenspiegel"
        Me.ChkBoxManAnlSpiegel.UseVisualStyleBackColor = True
        '
        'GrpIndivManuell
        '
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv1)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv1)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv2)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv2)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv3)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv3)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv4)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv4)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv5)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv5)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv6)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv6)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv7)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv7)
        Me.GrpIndivManuell.Controls.Add(Me.ChkBoxManIndiv8)
        Me.GrpIndivManuell.Controls.Add(Me.TxtManIndiv8)
        Me.GrpIndivManuell.Location = New System.Drawing.Point(480, 10)
        Me.GrpIndivManuell.Name = "GrpIndivManuell"
        Me.GrpIndivManuell.Size = New System.Drawing.Size(280, 215)
        Me.GrpIndivManuell.TabIndex = 5
        Me.GrpIndivManuell.Text = "Individuell"
        '
        'ChkBoxManIndiv1
        '
        Me.ChkBoxManIndiv1.AutoSize = True
        Me.ChkBoxManIndiv1.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxManIndiv1.Name = "ChkBoxManIndiv1"
        Me.ChkBoxManIndiv1.TabIndex = 0
        Me.ChkBoxManIndiv1.Text = "Indiv. 1"
        Me.ChkBoxManIndiv1.UseVisualStyleBackColor = True
        '
        'TxtManIndiv1
        '
        Me.TxtManIndiv1.Enabled = False
        Me.TxtManIndiv1.Location = New System.Drawing.Point(100, 20)
        Me.TxtManIndiv1.Name = "TxtManIndiv1"
        Me.TxtManIndiv1.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv1.TabIndex = 1
        '
        'ChkBoxManIndiv2
        '
        Me.ChkBoxManIndiv2.AutoSize = True
        Me.ChkBoxManIndiv2.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxManIndiv2.Name = "ChkBoxManIndiv2"
        Me.ChkBoxManIndiv2.TabIndex = 2
        Me.ChkBoxManIndiv2.Text = "Indiv. 2"
        Me.ChkBoxManIndiv2.UseVisualStyleBackColor = True
        '
        'TxtManIndiv2
        '
        Me.TxtManIndiv2.Enabled = False
        Me.TxtManIndiv2.Location = New System.Drawing.Point(100, 43)
        Me.TxtManIndiv2.Name = "TxtManIndiv2"
        Me.TxtManIndiv2.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv2.TabIndex = 3
        '
        'ChkBoxManIndiv3
        '
        Me.ChkBoxManIndiv3.AutoSize = True
        Me.ChkBoxManIndiv3.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxManIndiv3.Name = "ChkBoxManIndiv3"
        Me.ChkBoxManIndiv3.TabIndex = 4
        Me.ChkBoxManIndiv3.Text = "Indiv. 3"
        Me.ChkBoxManIndiv3.UseVisualStyleBackColor = True
        '
        'TxtManIndiv3
        '
        Me.TxtManIndiv3.Enabled = False
        Me.TxtManIndiv3.Location = New System.Drawing.Point(100, 66)
        Me.TxtManIndiv3.Name = "TxtManIndiv3"
        Me.TxtManIndiv3.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv3.TabIndex = 5
        '
        'ChkBoxManIndiv4
        '
        Me.ChkBoxManIndiv4.AutoSize = True
        Me.ChkBoxManIndiv4.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxManIndiv4.Name = "ChkBoxManIndiv4"
        Me.ChkBoxManIndiv4.TabIndex = 6
        Me.ChkBoxManIndiv4.Text = "Indiv. 4"
        Me.ChkBoxManIndiv4.UseVisualStyleBackColor = True
        '
        'TxtManIndiv4
        '
        Me.TxtManIndiv4.Enabled = False
        Me.TxtManIndiv4.Location = New System.Drawing.Point(100, 89)
        Me.TxtManIndiv4.Name = "TxtManIndiv4"
        Me.TxtManIndiv4.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv4.TabIndex = 7
        '
        'ChkBoxManIndiv5
        '
        Me.ChkBoxManIndiv5.AutoSize = True
        Me.ChkBoxManIndiv5.Location = New System.Drawing.Point(15, 114)
        Me.ChkBoxManIndiv5.Name = "ChkBoxManIndiv5"
        Me.ChkBoxManIndiv5.TabIndex = 8
        Me.ChkBoxManIndiv5.Text = "Indiv. 5"
        Me.ChkBoxManIndiv5.UseVisualStyleBackColor = True
        '
        'TxtManIndiv5
        '
        Me.TxtManIndiv5.Enabled = False
        Me.TxtManIndiv5.Location = New System.Drawing.Point(100, 112)
        Me.TxtManIndiv5.Name = "TxtManIndiv5"
        Me.TxtManIndiv5.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv5.TabIndex = 9
        '
        'ChkBoxManIndiv6
        '
        Me.ChkBoxManIndiv6.AutoSize = True
        Me.ChkBoxManIndiv6.Location = New System.Drawing.Point(15, 137)
        Me.ChkBoxManIndiv6.Name = "ChkBoxManIndiv6"
        Me.ChkBoxManIndiv6.TabIndex = 10
        Me.ChkBoxManIndiv6.Text = "Indiv. 6"
        Me.ChkBoxManIndiv6.UseVisualStyleBackColor = True
        '
        'TxtManIndiv6
        '
        Me.TxtManIndiv6.Enabled = False
        Me.TxtManIndiv6.Location = New System.Drawing.Point(100, 135)
        Me.TxtManIndiv6.Name = "TxtManIndiv6"
        Me.TxtManIndiv6.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv6.TabIndex = 11
        '
        'ChkBoxManIndiv7
        '
        Me.ChkBoxManIndiv7.AutoSize = True
        Me.ChkBoxManIndiv7.Location = New System.Drawing.Point(15, 160)
        Me.ChkBoxManIndiv7.Name = "ChkBoxManIndiv7"
        Me.ChkBoxManIndiv7.TabIndex = 12
        Me.ChkBoxManIndiv7.Text = "Indiv. 7"
        Me.ChkBoxManIndiv7.UseVisualStyleBackColor = True
        '
        'TxtManIndiv7
        '
        Me.TxtManIndiv7.Enabled = False
        Me.TxtManIndiv7.Location = New System.Drawing.Point(100, 158)
        Me.TxtManIndiv7.Name = "TxtManIndiv7"
        Me.TxtManIndiv7.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv7.TabIndex = 13
        '
        'ChkBoxManIndiv8
        '
        Me.ChkBoxManIndiv8.AutoSize = True
        Me.ChkBoxManIndiv8.Location = New System.Drawing.Point(15, 183)
        Me.ChkBoxManIndiv8.Name = "ChkBoxManIndiv8"
        Me.ChkBoxManIndiv8.TabIndex = 14
        Me.ChkBoxManIndiv8.Text = "Indiv. 8"
        Me.ChkBoxManIndiv8.UseVisualStyleBackColor = True
        '
        'TxtManIndiv8
        '
        Me.TxtManIndiv8.Enabled = False
        Me.TxtManIndiv8.Location = New System.Drawing.Point(100, 181)
        Me.TxtManIndiv8.Name = "TxtManIndiv8"
        Me.TxtManIndiv8.Size = New System.Drawing.Size(165, 20)
        Me.TxtManIndiv8.TabIndex = 15
        '
        'GroupBoxAutoMandant
        '
        Me.GroupBoxAutoMandant.Controls.Add(Me.ChkBoxAutoMandant)
        Me.GroupBoxAutoMandant.Location = New System.Drawing.Point(10, 10)
        Me.GroupBoxAutoMandant.Name = "GroupBoxAutoMandant"
        Me.GroupBoxAutoMandant.Size = New System.Drawing.Size(220, 50)
        Me.GroupBoxAutoMandant.TabIndex = 0
        Me.GroupBoxAutoMandant.Text = "Mandant"
        '
        'ChkBoxAutoMandant
        '
        Me.ChkBoxAutoMandant.AutoSize = True
        Me.ChkBoxAutoMandant.Location = New System.Drawing.Point(15, 20)
        Me.ChkBoxAutoMandant.Name = "ChkBoxAutoMandant"
        Me.ChkBoxAutoMandant.TabIndex = 0
        Me.ChkBoxAutoMandant.Text = "Mandantenstamm"
        Me.ChkBoxAutoMandant.UseVisualStyleBackColor = True
        '
        'GroupBoxAutoFibu
        '
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoSachkonten)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoUnterkonten)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoDebitoren)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoKreditoren)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoKblattSach)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoKblattDeb)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoKblattKred)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkAutoBelege)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoSusaSach)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoSusaDeb)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoSusaKred)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoOpListe)
        Me.GroupBoxAutoFibu.Controls.Add(Me.ChkBoxAutoAusgezifferteOP)
        Me.GroupBoxAutoFibu.Location = New System.Drawing.Point(10, 65)
        Me.GroupBoxAutoFibu.Name = "GroupBoxAutoFibu"
        Me.GroupBoxAutoFibu.Size = New System.Drawing.Size(220, 330)
        Me.GroupBoxAutoFibu.TabIndex = 1
        Me.GroupBoxAutoFibu.Text = "Finanzbuchhaltung"
        '
        'ChkBoxAutoSachkonten
        '
        Me.ChkBoxAutoSachkonten.AutoSize = True
        Me.ChkBoxAutoSachkonten.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAutoSachkonten.Name = "ChkBoxAutoSachkonten"
        Me.ChkBoxAutoSachkonten.TabIndex = 0
        Me.ChkBoxAutoSachkonten.Text = "Sachkonten"
        Me.ChkBoxAutoSachkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoUnterkonten
        '
        Me.ChkBoxAutoUnterkonten.AutoSize = True
        Me.ChkBoxAutoUnterkonten.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAutoUnterkonten.Name = "ChkBoxAutoUnterkonten"
        Me.ChkBoxAutoUnterkonten.TabIndex = 1
        Me.ChkBoxAutoUnterkonten.Text = "Unterkonten"
        Me.ChkBoxAutoUnterkonten.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoDebitoren
        '
        Me.ChkBoxAutoDebitoren.AutoSize = True
        Me.ChkBoxAutoDebitoren.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxAutoDebitoren.Name = "ChkBoxAutoDebitoren"
        Me.ChkBoxAutoDebitoren.TabIndex = 2
        Me.ChkBoxAutoDebitoren.Text = "Debitoren"
        Me.ChkBoxAutoDebitoren.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoKreditoren
        '
        Me.ChkBoxAutoKreditoren.AutoSize = True
        Me.ChkBoxAutoKreditoren.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxAutoKreditoren.Name = "ChkBoxAutoKreditoren"
        Me.ChkBoxAutoKreditoren.TabIndex = 3
        Me.ChkBoxAutoKreditoren.Text = "Kreditoren"
        Me.ChkBoxAutoKreditoren.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoKblattSach
        '
        Me.ChkBoxAutoKblattSach.AutoSize = True
        Me.ChkBoxAutoKblattSach.Location = New System.Drawing.Point(15, 114)
        Me.ChkBoxAutoKblattSach.Name = "ChkBoxAutoKblattSach"
        Me.ChkBoxAutoKblattSach.TabIndex = 4
        Me.ChkBoxAutoKblattSach.Text = "Kontenblätter Sachkonten"
        Me.ChkBoxAutoKblattSach.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoKblattDeb
        '
        Me.ChkBoxAutoKblattDeb.AutoSize = True
        Me.ChkBoxAutoKblattDeb.Location = New System.Drawing.Point(15, 137)
        Me.ChkBoxAutoKblattDeb.Name = "ChkBoxAutoKblattDeb"
        Me.ChkBoxAutoKblattDeb.TabIndex = 5
        Me.ChkBoxAutoKblattDeb.Text = "Kontenblätter Debitoren"
        Me.ChkBoxAutoKblattDeb.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoKblattKred
        '
        Me.ChkBoxAutoKblattKred.AutoSize = True
        Me.ChkBoxAutoKblattKred.Location = New System.Drawing.Point(15, 160)
        Me.ChkBoxAutoKblattKred.Name = "ChkBoxAutoKblattKred"
        Me.ChkBoxAutoKblattKred.TabIndex = 6
        Me.ChkBoxAutoKblattKred.Text = "Kontenblätter Kreditoren"
        Me.ChkBoxAutoKblattKred.UseVisualStyleBackColor = True
        '
        'ChkAutoBelege
        '
        Me.ChkAutoBelege.AutoSize = True
        Me.ChkAutoBelege.Location = New System.Drawing.Point(15, 183)
        Me.ChkAutoBelege.Name = "ChkAutoBelege"
        Me.ChkAutoBelege.TabIndex = 7
        Me.ChkAutoBelege.Text = "Belege"
        Me.ChkAutoBelege.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoSusaSach
        '
        Me.ChkBoxAutoSusaSach.AutoSize = True
        Me.ChkBoxAutoSusaSach.Location = New System.Drawing.Point(15, 206)
        Me.ChkBoxAutoSusaSach.Name = "ChkBoxAutoSusaSach"
        Me.ChkBoxAutoSusaSach.TabIndex = 8
        Me.ChkBoxAutoSusaSach.Text = "Saldenliste Sachkonten"
        Me.ChkBoxAutoSusaSach.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoSusaDeb
        '
        Me.ChkBoxAutoSusaDeb.AutoSize = True
        Me.ChkBoxAutoSusaDeb.Location = New System.Drawing.Point(15, 229)
        Me.ChkBoxAutoSusaDeb.Name = "ChkBoxAutoSusaDeb"
        Me.ChkBoxAutoSusaDeb.TabIndex = 9
        Me.ChkBoxAutoSusaDeb.Text = "Saldenliste Debitoren"
        Me.ChkBoxAutoSusaDeb.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoSusaKred
        '
        Me.ChkBoxAutoSusaKred.AutoSize = True
        Me.ChkBoxAutoSusaKred.Location = New System.Drawing.Point(15, 252)
        Me.ChkBoxAutoSusaKred.Name = "ChkBoxAutoSusaKred"
        Me.ChkBoxAutoSusaKred.TabIndex = 10
        Me.ChkBoxAutoSusaKred.Text = "Saldenliste Kreditoren"
        Me.ChkBoxAutoSusaKred.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoOpListe
        '
        Me.ChkBoxAutoOpListe.AutoSize = True
        Me.ChkBoxAutoOpListe.Location = New System.Drawing.Point(15, 275)
        Me.ChkBoxAutoOpListe.Name = "ChkBoxAutoOpListe"
        Me.ChkBoxAutoOpListe.TabIndex = 11
        Me.ChkBoxAutoOpListe.Text = "OP-Liste"
        Me.ChkBoxAutoOpListe.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoAusgezifferteOP
        '
        Me.ChkBoxAutoAusgezifferteOP.AutoSize = True
        Me.ChkBoxAutoAusgezifferteOP.Location = New System.Drawing.Point(15, 298)
        Me.ChkBoxAutoAusgezifferteOP.Name = "ChkBoxAutoAusgezifferteOP"
        Me.ChkBoxAutoAusgezifferteOP.TabIndex = 12
        Me.ChkBoxAutoAusgezifferteOP.Text = "Ausgezifferte OP"
        Me.ChkBoxAutoAusgezifferteOP.UseVisualStyleBackColor = True
        '
        'GroupBoxAutoKost
        '
        Me.GroupBoxAutoKost.Controls.Add(Me.ChkBoxAutoKost1)
        Me.GroupBoxAutoKost.Controls.Add(Me.ChkBoxAutoKost2)
        Me.GroupBoxAutoKost.Location = New System.Drawing.Point(245, 10)
        Me.GroupBoxAutoKost.Name = "GroupBoxAutoKost"
        Me.GroupBoxAutoKost.Size = New System.Drawing.Size(220, 75)
        Me.GroupBoxAutoKost.TabIndex = 2
        Me.GroupBoxAutoKost.Text = "Kostenrechnung"
        '
        'ChkBoxAutoKost1
        '
        Me.ChkBoxAutoKost1.AutoSize = True
        Me.ChkBoxAutoKost1.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAutoKost1.Name = "ChkBoxAutoKost1"
        Me.ChkBoxAutoKost1.TabIndex = 0
        Me.ChkBoxAutoKost1.Text = "Kostenstellen"
        Me.ChkBoxAutoKost1.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoKost2
        '
        Me.ChkBoxAutoKost2.AutoSize = True
        Me.ChkBoxAutoKost2.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAutoKost2.Name = "ChkBoxAutoKost2"
        Me.ChkBoxAutoKost2.TabIndex = 1
        Me.ChkBoxAutoKost2.Text = "Kostenträger"
        Me.ChkBoxAutoKost2.UseVisualStyleBackColor = True
        '
        'GroupBoxAutoLohn
        '
        Me.GroupBoxAutoLohn.Controls.Add(Me.ChkBoxAutoPersonal)
        Me.GroupBoxAutoLohn.Controls.Add(Me.ChkBoxAutoLkto)
        Me.GroupBoxAutoLohn.Location = New System.Drawing.Point(245, 95)
        Me.GroupBoxAutoLohn.Name = "GroupBoxAutoLohn"
        Me.GroupBoxAutoLohn.Size = New System.Drawing.Size(220, 75)
        Me.GroupBoxAutoLohn.TabIndex = 3
        Me.GroupBoxAutoLohn.Text = "Lohn"
        '
        'ChkBoxAutoPersonal
        '
        Me.ChkBoxAutoPersonal.AutoSize = True
        Me.ChkBoxAutoPersonal.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAutoPersonal.Name = "ChkBoxAutoPersonal"
        Me.ChkBoxAutoPersonal.TabIndex = 0
        Me.ChkBoxAutoPersonal.Text = "Personal"
        Me.ChkBoxAutoPersonal.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoLkto
        '
        Me.ChkBoxAutoLkto.AutoSize = True
        Me.ChkBoxAutoLkto.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAutoLkto.Name = "ChkBoxAutoLkto"
        Me.ChkBoxAutoLkto.TabIndex = 1
        Me.ChkBoxAutoLkto.Text = "Lohnkonten"
        Me.ChkBoxAutoLkto.UseVisualStyleBackColor = True
        '
        'GroupBoxAutoAnlag
        '
        Me.GroupBoxAutoAnlag.Controls.Add(Me.ChkBoxAutoAnlWG)
        Me.GroupBoxAutoAnlag.Controls.Add(Me.ChkBoxAutoAnlSpiegel)
        Me.GroupBoxAutoAnlag.Location = New System.Drawing.Point(245, 180)
        Me.GroupBoxAutoAnlag.Name = "GroupBoxAutoAnlag"
        Me.GroupBoxAutoAnlag.Size = New System.Drawing.Size(220, 75)
        Me.GroupBoxAutoAnlag.TabIndex = 4
        Me.GroupBoxAutoAnlag.Text = "Anlagenbuchhaltung"
        '
        'ChkBoxAutoAnlWG
        '
        Me.ChkBoxAutoAnlWG.AutoSize = True
        Me.ChkBoxAutoAnlWG.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAutoAnlWG.Name = "ChkBoxAutoAnlWG"
        Me.ChkBoxAutoAnlWG.TabIndex = 0
        Me.ChkBoxAutoAnlWG.Text = "Wirtschaftsgüter"
        Me.ChkBoxAutoAnlWG.UseVisualStyleBackColor = True
        '
        'ChkBoxAutoAnlSpiegel
        '
        Me.ChkBoxAutoAnlSpiegel.AutoSize = True
        Me.ChkBoxAutoAnlSpiegel.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAutoAnlSpiegel.Name = "ChkBoxAutoAnlSpiegel"
        Me.ChkBoxAutoAnlSpiegel.TabIndex = 1
        Me.ChkBoxAutoAnlSpiegel.Text = "Anlagenspiegel"
        Me.ChkBoxAutoAnlSpiegel.UseVisualStyleBackColor = True
        '
        'GrpIndivAutomatik
        '
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv1)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv1)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv2)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv2)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv3)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv3)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv4)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv4)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv5)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv5)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv6)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv6)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv7)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv7)
        Me.GrpIndivAutomatik.Controls.Add(Me.ChkBoxAutoIndiv8)
        Me.GrpIndivAutomatik.Controls.Add(Me.TxtAutoIndiv8)
        Me.GrpIndivAutomatik.Location = New System.Drawing.Point(480, 10)
        Me.GrpIndivAutomatik.Name = "GrpIndivAutomatik"
        Me.GrpIndivAutomatik.Size = New System.Drawing.Size(280, 215)
        Me.GrpIndivAutomatik.TabIndex = 5
        Me.GrpIndivAutomatik.Text = "Individuell"
        '
        'ChkBoxAutoIndiv1
        '
        Me.ChkBoxAutoIndiv1.AutoSize = True
        Me.ChkBoxAutoIndiv1.Enabled = False
        Me.ChkBoxAutoIndiv1.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxAutoIndiv1.Name = "ChkBoxAutoIndiv1"
        Me.ChkBoxAutoIndiv1.TabIndex = 0
        Me.ChkBoxAutoIndiv1.Text = "Indiv. 1"
        Me.ChkBoxAutoIndiv1.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv1
        '
        Me.TxtAutoIndiv1.Location = New System.Drawing.Point(100, 20)
        Me.TxtAutoIndiv1.Name = "TxtAutoIndiv1"
        Me.TxtAutoIndiv1.ReadOnly = True
        Me.TxtAutoIndiv1.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv1.TabIndex = 1
        '
        'ChkBoxAutoIndiv2
        '
        Me.ChkBoxAutoIndiv2.AutoSize = True
        Me.ChkBoxAutoIndiv2.Enabled = False
        Me.ChkBoxAutoIndiv2.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxAutoIndiv2.Name = "ChkBoxAutoIndiv2"
        Me.ChkBoxAutoIndiv2.TabIndex = 2
        Me.ChkBoxAutoIndiv2.Text = "Indiv. 2"
        Me.ChkBoxAutoIndiv2.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv2
        '
        Me.TxtAutoIndiv2.Location = New System.Drawing.Point(100, 43)
        Me.TxtAutoIndiv2.Name = "TxtAutoIndiv2"
        Me.TxtAutoIndiv2.ReadOnly = True
        Me.TxtAutoIndiv2.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv2.TabIndex = 3
        '
        'ChkBoxAutoIndiv3
        '
        Me.ChkBoxAutoIndiv3.AutoSize = True
        Me.ChkBoxAutoIndiv3.Enabled = False
        Me.ChkBoxAutoIndiv3.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxAutoIndiv3.Name = "ChkBoxAutoIndiv3"
        Me.ChkBoxAutoIndiv3.TabIndex = 4
        Me.ChkBoxAutoIndiv3.Text = "Indiv. 3"
        Me.ChkBoxAutoIndiv3.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv3
        '
        Me.TxtAutoIndiv3.Location = New System.Drawing.Point(100, 66)
        Me.TxtAutoIndiv3.Name = "TxtAutoIndiv3"
        Me.TxtAutoIndiv3.ReadOnly = True
        Me.TxtAutoIndiv3.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv3.TabIndex = 5
        '
        'ChkBoxAutoIndiv4
        '
        Me.ChkBoxAutoIndiv4.AutoSize = True
        Me.ChkBoxAutoIndiv4.Enabled = False
        Me.ChkBoxAutoIndiv4.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxAutoIndiv4.Name = "ChkBoxAutoIndiv4"
        Me.ChkBoxAutoIndiv4.TabIndex = 6
        Me.ChkBoxAutoIndiv4.Text = "Indiv. 4"
        Me.ChkBoxAutoIndiv4.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv4
        '
        Me.TxtAutoIndiv4.Location = New System.Drawing.Point(100, 89)
        Me.TxtAutoIndiv4.Name = "TxtAutoIndiv4"
        Me.TxtAutoIndiv4.ReadOnly = True
        Me.TxtAutoIndiv4.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv4.TabIndex = 7
        '
        'ChkBoxAutoIndiv5
        '
        Me.ChkBoxAutoIndiv5.AutoSize = True
        Me.ChkBoxAutoIndiv5.Enabled = False
        Me.ChkBoxAutoIndiv5.Location = New System.Drawing.Point(15, 114)
        Me.ChkBoxAutoIndiv5.Name = "ChkBoxAutoIndiv5"
        Me.ChkBoxAutoIndiv5.TabIndex = 8
        Me.ChkBoxAutoIndiv5.Text = "Indiv. 5"
        Me.ChkBoxAutoIndiv5.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv5
        '
        Me.TxtAutoIndiv5.Location = New System.Drawing.Point(100, 112)
        Me.TxtAutoIndiv5.Name = "TxtAutoIndiv5"
        Me.TxtAutoIndiv5.ReadOnly = True
        Me.TxtAutoIndiv5.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv5.TabIndex = 9
        '
        'ChkBoxAutoIndiv6
        '
        Me.ChkBoxAutoIndiv6.AutoSize = True
        Me.ChkBoxAutoIndiv6.Enabled = False
        Me.ChkBoxAutoIndiv6.Location = New System.Drawing.Point(15, 137)
        Me.ChkBoxAutoIndiv6.Name = "ChkBoxAutoIndiv6"
        Me.ChkBoxAutoIndiv6.TabIndex = 10
        Me.ChkBoxAutoIndiv6.Text = "Indiv. 6"
        Me.ChkBoxAutoIndiv6.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv6
        '
        Me.TxtAutoIndiv6.Location = New System.Drawing.Point(100, 135)
        Me.TxtAutoIndiv6.Name = "TxtAutoIndiv6"
        Me.TxtAutoIndiv6.ReadOnly = True
        Me.TxtAutoIndiv6.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv6.TabIndex = 11
        '
        'ChkBoxAutoIndiv7
        '
        Me.ChkBoxAutoIndiv7.AutoSize = True
        Me.ChkBoxAutoIndiv7.Enabled = False
        Me.ChkBoxAutoIndiv7.Location = New System.Drawing.Point(15, 160)
        Me.ChkBoxAutoIndiv7.Name = "ChkBoxAutoIndiv7"
        Me.ChkBoxAutoIndiv7.TabIndex = 12
        Me.ChkBoxAutoIndiv7.Text = "Indiv. 7"
        Me.ChkBoxAutoIndiv7.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv7
        '
        Me.TxtAutoIndiv7.Location = New System.Drawing.Point(100, 158)
        Me.TxtAutoIndiv7.Name = "TxtAutoIndiv7"
        Me.TxtAutoIndiv7.ReadOnly = True
        Me.TxtAutoIndiv7.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv7.TabIndex = 13
        '
        'ChkBoxAutoIndiv8
        '
        Me.ChkBoxAutoIndiv8.AutoSize = True
        Me.ChkBoxAutoIndiv8.Enabled = False
        Me.ChkBoxAutoIndiv8.Location = New System.Drawing.Point(15, 183)
        Me.ChkBoxAutoIndiv8.Name = "ChkBoxAutoIndiv8"
        Me.ChkBoxAutoIndiv8.TabIndex = 14
        Me.ChkBoxAutoIndiv8.Text = "Indiv. 8"
        Me.ChkBoxAutoIndiv8.UseVisualStyleBackColor = True
        '
        'TxtAutoIndiv8
        '
        Me.TxtAutoIndiv8.Location = New System.Drawing.Point(100, 181)
        Me.TxtAutoIndiv8.Name = "TxtAutoIndiv8"
        Me.TxtAutoIndiv8.ReadOnly = True
        Me.TxtAutoIndiv8.Size = New System.Drawing.Size(165, 20)
        Me.TxtAutoIndiv8.TabIndex = 15
        '
        'GroupBoxAutoJahre
        '
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell0)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell1)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell2)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell3)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell4)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell5)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell6)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell7)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell8)
        Me.GroupBoxAutoJahre.Controls.Add(Me.OptAdminWjAktuell9)
        Me.GroupBoxAutoJahre.Location = New System.Drawing.Point(480, 235)
        Me.GroupBoxAutoJahre.Name = "GroupBoxAutoJahre"
        Me.GroupBoxAutoJahre.Size = New System.Drawing.Size(280, 250)
        Me.GroupBoxAutoJahre.TabIndex = 6
        Me.GroupBoxAutoJahre.Text = "Wirtschaftsjahr"
        '
        'OptAdminWjAktuell0
        '
        Me.OptAdminWjAktuell0.AutoSize = True
        Me.OptAdminWjAktuell0.Location = New System.Drawing.Point(15, 22)
        Me.OptAdminWjAktuell0.Name = "OptAdminWjAktuell0"
        Me.OptAdminWjAktuell0.TabIndex = 0
        Me.OptAdminWjAktuell0.Text = "Aktuelles WJ"
        Me.OptAdminWjAktuell0.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell1
        '
        Me.OptAdminWjAktuell1.AutoSize = True
        Me.OptAdminWjAktuell1.Location = New System.Drawing.Point(15, 45)
        Me.OptAdminWjAktuell1.Name = "OptAdminWjAktuell1"
        Me.OptAdminWjAktuell1.TabIndex = 1
        Me.OptAdminWjAktuell1.Text = "Aktuelles WJ - 1"
        Me.OptAdminWjAktuell1.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell2
        '
        Me.OptAdminWjAktuell2.AutoSize = True
        Me.OptAdminWjAktuell2.Location = New System.Drawing.Point(15, 68)
        Me.OptAdminWjAktuell2.Name = "OptAdminWjAktuell2"
        Me.OptAdminWjAktuell2.TabIndex = 2
        Me.OptAdminWjAktuell2.Text = "Aktuelles WJ - 2"
        Me.OptAdminWjAktuell2.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell3
        '
        Me.OptAdminWjAktuell3.AutoSize = True
        Me.OptAdminWjAktuell3.Location = New System.Drawing.Point(15, 91)
        Me.OptAdminWjAktuell3.Name = "OptAdminWjAktuell3"
        Me.OptAdminWjAktuell3.TabIndex = 3
        Me.OptAdminWjAktuell3.Text = "Aktuelles WJ - 3"
        Me.OptAdminWjAktuell3.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell4
        '
        Me.OptAdminWjAktuell4.AutoSize = True
        Me.OptAdminWjAktuell4.Location = New System.Drawing.Point(15, 114)
        Me.OptAdminWjAktuell4.Name = "OptAdminWjAktuell4"
        Me.OptAdminWjAktuell4.TabIndex = 4
        Me.OptAdminWjAktuell4.Text = "Aktuelles WJ - 4"
        Me.OptAdminWjAktuell4.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell5
        '
        Me.OptAdminWjAktuell5.AutoSize = True
        Me.OptAdminWjAktuell5.Location = New System.Drawing.Point(15, 137)
        Me.OptAdminWjAktuell5.Name = "OptAdminWjAktuell5"
        Me.OptAdminWjAktuell5.TabIndex = 5
        Me.OptAdminWjAktuell5.Text = "Aktuelles WJ - 5"
        Me.OptAdminWjAktuell5.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell6
        '
        Me.OptAdminWjAktuell6.AutoSize = True
        Me.OptAdminWjAktuell6.Location = New System.Drawing.Point(15, 160)
        Me.OptAdminWjAktuell6.Name = "OptAdminWjAktuell6"
        Me.OptAdminWjAktuell6.TabIndex = 6
        Me.OptAdminWjAktuell6.Text = "Aktuelles WJ - 6"
        Me.OptAdminWjAktuell6.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell7
        '
        Me.OptAdminWjAktuell7.AutoSize = True
        Me.OptAdminWjAktuell7.Location = New System.Drawing.Point(15, 183)
        Me.OptAdminWjAktuell7.Name = "OptAdminWjAktuell7"
        Me.OptAdminWjAktuell7.TabIndex = 7
        Me.OptAdminWjAktuell7.Text = "Aktuelles WJ - 7"
        Me.OptAdminWjAktuell7.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell8
        '
        Me.OptAdminWjAktuell8.AutoSize = True
        Me.OptAdminWjAktuell8.Location = New System.Drawing.Point(15, 206)
        Me.OptAdminWjAktuell8.Name = "OptAdminWjAktuell8"
        Me.OptAdminWjAktuell8.TabIndex = 8
        Me.OptAdminWjAktuell8.Text = "Aktuelles WJ - 8"
        Me.OptAdminWjAktuell8.UseVisualStyleBackColor = True
        '
        'OptAdminWjAktuell9
        '
        Me.OptAdminWjAktuell9.AutoSize = True
        Me.OptAdminWjAktuell9.Location = New System.Drawing.Point(15, 229)
        Me.OptAdminWjAktuell9.Name = "OptAdminWjAktuell9"
        Me.OptAdminWjAktuell9.TabIndex = 9
        Me.OptAdminWjAktuell9.Text = "Aktuelles WJ - 9"
        Me.OptAdminWjAktuell9.UseVisualStyleBackColor = True
        '
        'GroupBoxMandantenAutomatik
        '
        Me.GroupBoxMandantenAutomatik.Controls.Add(Me.LblUebMandantLoadFile)
        Me.GroupBoxMandantenAutomatik.Controls.Add(Me.TxtMandantLoadFile)
        Me.GroupBoxMandantenAutomatik.Controls.Add(Me.BtnMandantLoadFile)
        Me.GroupBoxMandantenAutomatik.Controls.Add(Me.BtnMandantSaveFile)
        Me.GroupBoxMandantenAutomatik.Controls.Add(Me.DgvMandantenExport)
        Me.GroupBoxMandantenAutomatik.Location = New System.Drawing.Point(10, 10)
        Me.GroupBoxMandantenAutomatik.Name = "GroupBoxMandantenAutomatik"
        Me.GroupBoxMandantenAutomatik.Size = New System.Drawing.Size(750, 470)
        Me.GroupBoxMandantenAutomatik.TabIndex = 0
        Me.GroupBoxMandantenAutomatik.Text = "Mandanten für den automatischen Export"
        '
        'LblUebMandantLoadFile
        '
        Me.LblUebMandantLoadFile.AutoSize = True
        Me.LblUebMandantLoadFile.Location = New System.Drawing.Point(15, 25)
        Me.LblUebMandantLoadFile.Name = "LblUebMandantLoadFile"
        Me.LblUebMandantLoadFile.TabIndex = 0
        Me.LblUebMandantLoadFile.Text = "Mandantendatei"
        '
        'TxtMandantLoadFile
        '
        Me.TxtMandantLoadFile.Location = New System.Drawing.Point(110, 22)
        Me.TxtMandantLoadFile.Name = "TxtMandantLoadFile"
        Me.TxtMandantLoadFile.Size = New System.Drawing.Size(400, 20)
        Me.TxtMandantLoadFile.TabIndex = 1
        '
        'BtnMandantLoadFile
        '
        Me.BtnMandantLoadFile.Location = New System.Drawing.Point(520, 20)
        Me.BtnMandantLoadFile.Name = "BtnMandantLoadFile"
        Me.BtnMandantLoadFile.Size = New System.Drawing.Size(100, 23)
        Me.BtnMandantLoadFile.TabIndex = 2
        Me.BtnMandantLoadFile.Text = "Laden"
        '
        'BtnMandantSaveFile
        '
        Me.BtnMandantSaveFile.Location = New System.Drawing.Point(630, 20)
        Me.BtnMandantSaveFile.Name = "BtnMandantSaveFile"
        Me.BtnMandantSaveFile.Size = New System.Drawing.Size(100, 23)
        Me.BtnMandantSaveFile.TabIndex = 3
        Me.BtnMandantSaveFile.Text = "Speichern"
        '
        'DgvMandantenExport
        '
        Me.DgvMandantenExport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvMandantenExport.Location = New System.Drawing.Point(15, 55)
        Me.DgvMandantenExport.Name = "DgvMandantenExport"
        Me.DgvMandantenExport.Size = New System.Drawing.Size(715, 400)
        Me.DgvMandantenExport.TabIndex = 4
        '
        'GrpExportStandard
        '
        Me.GrpExportStandard.Controls.Add(Me.Label9)
        Me.GrpExportStandard.Controls.Add(Me.TxtExportMandantStandard)
        Me.GrpExportStandard.Controls.Add(Me.TxtPathExportStandard)
        Me.GrpExportStandard.Location = New System.Drawing.Point(10, 10)
        Me.GrpExportStandard.Name = "GrpExportStandard"
        Me.GrpExportStandard.Size = New System.Drawing.Size(750, 55)
        Me.GrpExportStandard.TabIndex = 0
        Me.GrpExportStandard.Text = "Standard-Exportpfad"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 25)
        Me.Label9.Name = "Label9"
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Mandant / Pfad"
        '
        'TxtExportMandantStandard
        '
        Me.TxtExportMandantStandard.Location = New System.Drawing.Point(110, 22)
        Me.TxtExportMandantStandard.Name = "TxtExportMandantStandard"
        Me.TxtExportMandantStandard.ReadOnly = True
        Me.TxtExportMandantStandard.Size = New System.Drawing.Size(60, 20)
        Me.TxtExportMandantStandard.TabIndex = 1
        '
        'TxtPathExportStandard
        '
        Me.TxtPathExportStandard.Location = New System.Drawing.Point(180, 22)
        Me.TxtPathExportStandard.Name = "TxtPathExportStandard"
        Me.TxtPathExportStandard.ReadOnly = True
        Me.TxtPathExportStandard.Size = New System.Drawing.Size(550, 20)
        Me.TxtPathExportStandard.TabIndex = 2
        '
        'GroupBoxPfade
        '
        Me.GroupBoxPfade.Controls.Add(Me.DgvPfadeExport)
        Me.GroupBoxPfade.Location = New System.Drawing.Point(10, 70)
        Me.GroupBoxPfade.Name = "GroupBoxPfade"
        Me.GroupBoxPfade.Size = New System.Drawing.Size(750, 330)
        Me.GroupBoxPfade.TabIndex = 1
        Me.GroupBoxPfade.Text = "Exportpfade je Mandant"
        '
        'DgvPfadeExport
        '
        Me.DgvPfadeExport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DgvPfadeExport.Location = New System.Drawing.Point(15, 20)
        Me.DgvPfadeExport.Name = "DgvPfadeExport"
        Me.DgvPfadeExport.Size = New System.Drawing.Size(715, 295)
        Me.DgvPfadeExport.TabIndex = 0
        '
        'GroupBoxPfadeReplace
        '
        Me.GroupBoxPfadeReplace.Controls.Add(Me.Label163)
        Me.GroupBoxPfadeReplace.Controls.Add(Me.TxtPfadeSuche)
        Me.GroupBoxPfadeReplace.Controls.Add(Me.Label164)
        Me.GroupBoxPfadeReplace.Controls.Add(Me.TxtPfadeErsetze)
        Me.GroupBoxPfadeReplace.Controls.Add(Me.BtnReplace)
        Me.GroupBoxPfadeReplace.Location = New System.Drawing.Point(10, 405)
        Me.GroupBoxPfadeReplace.Name = "GroupBoxPfadeReplace"
        Me.GroupBoxPfadeReplace.Size = New System.Drawing.Size(750, 75)
        Me.GroupBoxPfadeReplace.TabIndex = 2
        Me.GroupBoxPfadeReplace.Text = "Pfade ersetzen"
        '
        'Label163
        '
        Me.Label163.AutoSize = True
        Me.Label163.Location = New System.Drawing.Point(15, 25)
        Me.Label163.Name = "Label163"
        Me.Label163.TabIndex = 0
        Me.Label163.Text = "Suchen"
        '
        'TxtPfadeSuche
        '
        Me.TxtPfadeSuche.Location = New System.Drawing.Point(80, 22)
        Me.TxtPfadeSuche.Name = "TxtPfadeSuche"
        Me.TxtPfadeSuche.Size = New System.Drawing.Size(250, 20)
        Me.TxtPfadeSuche.TabIndex = 1
        '
        'Label164
        '
        Me.Label164.AutoSize = True
        Me.Label164.Location = New System.Drawing.Point(345, 25)
        Me.Label164.Name = "Label164"
        Me.Label164.TabIndex = 2
        Me.Label164.Text = "Ersetzen"
        '
        'TxtPfadeErsetze
        '
        Me.TxtPfadeErsetze.Location = New System.Drawing.Point(410, 22)
        Me.TxtPfadeErsetze.Name = "TxtPfadeErsetze"
        Me.TxtPfadeErsetze.Size = New System.Drawing.Size(210, 20)
        Me.TxtPfadeErsetze.TabIndex = 3
        '
        'BtnReplace
        '
        Me.BtnReplace.Location = New System.Drawing.Point(630, 20)
        Me.BtnReplace.Name = "BtnReplace"
        Me.BtnReplace.Size = New System.Drawing.Size(100, 23)
        Me.BtnReplace.TabIndex = 4
        Me.BtnReplace.Text = "Ersetzen"
        '
        'GroupBoxAdminProgramme
        '
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammMandant)
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammFibu)
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammKost)
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammLohn)
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammAnlag)
        Me.GroupBoxAdminProgramme.Controls.Add(Me.ChkBoxProgrammIndividual)
        Me.GroupBoxAdminProgramme.Location = New System.Drawing.Point(10, 10)
        Me.GroupBoxAdminProgramme.Name = "GroupBoxAdminProgramme"
        Me.GroupBoxAdminProgramme.Size = New System.Drawing.Size(300, 170)
        Me.GroupBoxAdminProgramme.TabIndex = 0
        Me.GroupBoxAdminProgramme.Text = "Freigeschaltete Programme"
        '
        'ChkBoxProgrammMandant
        '
        Me.ChkBoxProgrammMandant.AutoSize = True
        Me.ChkBoxProgrammMandant.Location = New System.Drawing.Point(15, 22)
        Me.ChkBoxProgrammMandant.Name = "ChkBoxProgrammMandant"
        Me.ChkBoxProgrammMandant.TabIndex = 0
        Me.ChkBoxProgrammMandant.Text = "Mandant"
        Me.ChkBoxProgrammMandant.UseVisualStyleBackColor = True
        '
        'ChkBoxProgrammFibu
        '
        Me.ChkBoxProgrammFibu.AutoSize = True
        Me.ChkBoxProgrammFibu.Location = New System.Drawing.Point(15, 45)
        Me.ChkBoxProgrammFibu.Name = "ChkBoxProgrammFibu"
        Me.ChkBoxProgrammFibu.TabIndex = 1
        Me.ChkBoxProgrammFibu.Text = "Finanzbuchhaltung"
        Me.ChkBoxProgrammFibu.UseVisualStyleBackColor = True
        '
        'ChkBoxProgrammKost
        '
        Me.ChkBoxProgrammKost.AutoSize = True
        Me.ChkBoxProgrammKost.Location = New System.Drawing.Point(15, 68)
        Me.ChkBoxProgrammKost.Name = "ChkBoxProgrammKost"
        Me.ChkBoxProgrammKost.TabIndex = 2
        Me.ChkBoxProgrammKost.Text = "Kostenrechnung"
        Me.ChkBoxProgrammKost.UseVisualStyleBackColor = True
        '
        'ChkBoxProgrammLohn
        '
        Me.ChkBoxProgrammLohn.AutoSize = True
        Me.ChkBoxProgrammLohn.Location = New System.Drawing.Point(15, 91)
        Me.ChkBoxProgrammLohn.Name = "ChkBoxProgrammLohn"
        Me.ChkBoxProgrammLohn.TabIndex = 3
        Me.ChkBoxProgrammLohn.Text = "Lohn"
        Me.ChkBoxProgrammLohn.UseVisualStyleBackColor = True
        '
        'ChkBoxProgrammAnlag
        '
        Me.ChkBoxProgrammAnlag.AutoSize = True
        Me.ChkBoxProgrammAnlag.Location = New System.Drawing.Point(15, 114)
        Me.ChkBoxProgrammAnlag.Name = "ChkBoxProgrammAnlag"
        Me.ChkBoxProgrammAnlag.TabIndex = 4
        Me.ChkBoxProgrammAnlag.Text = "Anlagenbuchhaltung"
        Me.ChkBoxProgrammAnlag.UseVisualStyleBackColor = True
        '
        'ChkBoxProgrammIndividual
        '
        Me.ChkBoxProgrammIndividual.AutoSize = True
        Me.ChkBoxProgrammIndividual.Location = New System.Drawing.Point(15, 137)
        Me.ChkBoxProgrammIndividual.Name = "ChkBoxProgrammIndividual"
        Me.ChkBoxProgrammIndividual.TabIndex = 5
        Me.ChkBoxProgrammIndividual.Text = "Individuell"
        Me.ChkBoxProgrammIndividual.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(804, 577)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.BtnSpeichern)
        Me.Controls.Add(Me.BtnAbbruch)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Administration"
        CType(Me.DgvMandantenExport, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvPfadeExport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxAdminProgramme.ResumeLayout(False)
        Me.GroupBoxAdminProgramme.PerformLayout()
        Me.GroupBoxPfadeReplace.ResumeLayout(False)
        Me.GroupBoxPfadeReplace.PerformLayout()
        Me.GroupBoxPfade.ResumeLayout(False)
        Me.GroupBoxPfade.PerformLayout()
        Me.GrpExportStandard.ResumeLayout(False)
        Me.GrpExportStandard.PerformLayout()
        Me.GroupBoxMandantenAutomatik.ResumeLayout(False)
        Me.GroupBoxMandantenAutomatik.PerformLayout()
        Me.GroupBoxAutoJahre.ResumeLayout(False)
        Me.GroupBoxAutoJahre.PerformLayout()
        Me.GrpIndivAutomatik.ResumeLayout(False)
        Me.GrpIndivAutomatik.PerformLayout()
        Me.GroupBoxAutoAnlag.ResumeLayout(False)
        Me.GroupBoxAutoAnlag.PerformLayout()
        Me.GroupBoxAutoLohn.ResumeLayout(False)
        Me.GroupBoxAutoLohn.PerformLayout()
        Me.GroupBoxAutoKost.ResumeLayout(False)
        Me.GroupBoxAutoKost.PerformLayout()
        Me.GroupBoxAutoFibu.ResumeLayout(False)
        Me.GroupBoxAutoFibu.PerformLayout()
        Me.GroupBoxAutoMandant.ResumeLayout(False)
        Me.GroupBoxAutoMandant.PerformLayout()
        Me.GrpIndivManuell.ResumeLayout(False)
        Me.GrpIndivManuell.PerformLayout()
        Me.GroupBoxManAnlag.ResumeLayout(False)
        Me.GroupBoxManAnlag.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBoxManMandant.ResumeLayout(False)
        Me.GroupBoxManMandant.PerformLayout()
        Me.GroupBoxSkipkonten.ResumeLayout(False)
        Me.GroupBoxSkipkonten.PerformLayout()
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox10.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.grpKostAufteilung.ResumeLayout(False)
        Me.grpKostAufteilung.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.grpStartArt.ResumeLayout(False)
        Me.grpStartArt.PerformLayout()
        Me.GrpLizenz.ResumeLayout(False)
        Me.GrpLizenz.PerformLayout()
        Me.TabPageProgramme.ResumeLayout(False)
        Me.TabPageProgramme.PerformLayout()
        Me.TabPagePfadeExport.ResumeLayout(False)
        Me.TabPagePfadeExport.PerformLayout()
        Me.TabPageMandantenAutomatik.ResumeLayout(False)
        Me.TabPageMandantenAutomatik.PerformLayout()
        Me.TabPageAutomatik.ResumeLayout(False)
        Me.TabPageAutomatik.PerformLayout()
        Me.TabPageManuell.ResumeLayout(False)
        Me.TabPageManuell.PerformLayout()
        Me.TabPageUser.ResumeLayout(False)
        Me.TabPageUser.PerformLayout()
        Me.TabPageLizenz.ResumeLayout(False)
        Me.TabPageLizenz.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
