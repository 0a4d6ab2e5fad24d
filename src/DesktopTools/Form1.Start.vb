' Sets up the export form at startup. It reads the configuration through ParameterImport and turns
' each licence and preset flag into an enabled, visible or checked state of the form's controls.
' It then either waits for a manual client choice or exports every configured client without user
' input. Form1_Load runs Lizensierung first, creates Mybom, resets labels and group boxes, and
' then branches on LizenzArt. In automatic mode Automatik walks the client table and ticks the
' same checkboxes a user would tick as the selection before each retrieval run, and the
' application exits afterwards. In manual mode CbxMandantNr_SelectedIndexChanged splits the chosen
' combo entry into client number and name.
Imports System.Data.SqlClient
Imports addisonbasics.BN
Imports System.IO
Imports System.Reflection
Imports TelroVo.Toolbox.DesktopTools.Parameter
Imports TelroVo.Toolbox.DesktopTools.AdExport
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Resolved against the process working directory, not the executable's folder, so starting the
    ''' tool from another directory makes this point at a different Config folder.
    ''' </summary>
    Dim PathConfig As String = Path.Combine(Directory.GetCurrentDirectory(), "Config")
    ''' <summary>
    ''' Registry.GetValue returns Nothing when the key is missing, and the given default when only
    ''' the value is missing. The If operator turns Nothing into an empty string, so later code sees
    ''' an empty string in both cases instead of Nothing.
    ''' </summary>
    Dim PathZmis As Object = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMISDATA", ""), "")
    ''' <summary>
    ''' Field initializers run in declaration order, so PathZmis already holds the registry value
    ''' here. Form1_Load rebuilds this path when that value turns out to be empty.
    ''' </summary>
    Dim PathExportStandard As String = System.IO.Path.Combine(PathZmis, "Daten", "DesktopToolbox", "Exporttoolbox")

    ''' <summary>
    ''' Holds every configuration and licence flag. Lizensierung fills it through
    ''' ImportKonfigurationen, and Form1_Load and Automatik read its values afterwards, so nothing
    ''' may read it before Lizensierung has run.
    ''' </summary>
    Dim parameterImport As New ParameterImport()
    Dim adExportAuslesen As New AdexportAuslesen()
    ''' <summary>
    ''' Starts at 0; Automatik sets it to 1 before its client loop and tests it again after the
    ''' loop.
    ''' </summary>
    Dim Abrufart As Long = 0

    Dim ListeMandantenstamm2 As New List(Of String)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs once when the form loads. Lizensierung must run first because the resets further down
    ''' deliberately override some of the Enabled states it sets, and the LizenzArt branch at the
    ''' end depends on the imported values.
    ''' </summary>
    Private Sub Form1_Load() Handles MyBase.Load

        ' ZMISDATA is missing or empty, so the ZMIS value is used instead. In this case the export
        ' path gets an extra "0" folder that the initializer path lacks: for a ZMIS value of C:\Z
        ' the result is C:\Z\Daten\DesktopToolbox\Exporttoolbox\0. If ZMIS is empty too,
        ' Path.Combine skips the empty segment and the path becomes relative to the working
        ' directory.
        If String.IsNullOrEmpty(PathZmis) Then
            PathZmis = If(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", ""), "")
            PathExportStandard = System.IO.Path.Combine(PathZmis, "Daten", "DesktopToolbox", "Exporttoolbox", "0")
        End If

        'Lesen der Lizenzen
        Call Lizensierung()
        Me.Text = "Export-Toolbox"

        ' Created after Lizensierung and before Anmelden in both licence modes. In automatic mode
        ' it is closed again just before the application exits.
        Mybom = New addisonbasics.AddBOManager


        ' Client, fiscal year and period labels and the New menu entry start empty, hidden or
        ' disabled, whatever the licence says.
        NeuToolStripMenuItem.Enabled = False
        LblWj.Text = ""                                                         'Leermachen des Wirtschaftsjahres
        LblPeriode.Text = ""
        LblWj.Visible = False
        LblPeriode.Visible = False

        LblIndWj.Text = ""
        LblIndPeriodeVon.Text = ""
        LblIndPeriodeBis.Text = ""

        LblIndWj.Visible = False
        LblIndPeriodeVon.Visible = False
        LblIndPeriodeBis.Visible = False

        LblMandantNr.Visible = False
        LblMandantName.Visible = False

        ' These resets run after Lizensierung. Program group boxes that it enabled for licensed
        ' programs are therefore disabled again here, while the licensed checkboxes inside them
        ' keep the Enabled state Lizensierung gave them.
        GroupBoxProgramme.Enabled = False                                       'Daten-GroupBox Programme
        GroupBoxFinanzbuchhaltung.Enabled = False                               'Daten-GroupBox Finanzbuchhaltung
        GroupBoxVerdichtungExpand.Enabled = False
        GroupBoxSemikolon.Enabled = False
        GroupBoxSkipkonten.Enabled = False
        GroupBoxKost.Enabled = False                                            'Daten-GroupBox Kostenrechnung
        GroupBoxLohn.Enabled = False                                            'Daten-GroupBox Lohnbuchhaltung
        GroupBoxAnlag.Enabled = False                                           'Daten-GroupBox Anlagenverwaltung

        GroupBoxIndividual.Enabled = False
        GroupBoxStatistiken.Visible = False

        GroupBoxFormate.Enabled = False
        GrpAusgeziffertKontoVonBis.Visible = False
        ' Default account range for the cleared-items filter, filled in even though its group box
        ' starts hidden.
        TxtAusgeziffertKontoVon.Text = "10000"
        TxtAusgeziffertKontoBis.Text = "99999"
        GrpAusgeziffertDatum.Visible = False

        grpKostAufteilung.Enabled = False
        ' One cost split option must be checked at start, and the first one is the default.
        optKostAuftKost1.Checked = True

        chkExportSQL.Enabled = False
        BtnAktionen.Enabled = False

        ChkBoxBuchungen.Visible = False
        NeuToolStripButton.Enabled = False

        TabControl1.Visible = False
        TsProgressBar1.Visible = False


        ' Removing the pages only detaches them from TabControl1. The page objects remain members
        ' of the form and can be inserted into the tab control again later.
        TabControl1.TabPages.Remove(TabPageMandantStamm)
        TabControl1.TabPages.Remove(TabPageIndiv1)
        TabControl1.TabPages.Remove(TabPageIndiv2)
        TabControl1.TabPages.Remove(TabPageIndiv3)
        TabControl1.TabPages.Remove(TabPageIndiv4)
        TabControl1.TabPages.Remove(TabPageIndiv5)
        TabControl1.TabPages.Remove(TabPageIndiv6)
        TabControl1.TabPages.Remove(TabPageIndiv7)
        TabControl1.TabPages.Remove(TabPageIndiv8)

        ' LizenzArt selects the run mode: 0 logs in and waits for user input, and 1 logs in,
        ' exports unattended and quits. Any other value runs neither branch, so no login happens
        ' and the form stays with the disabled controls set above.
        If parameterImport.LizenzArt = 0 Then
            'manuelles Exportieren
            Call Anmelden()
            ' Today is converted to text implicitly, giving the current culture's short date
            ' format.
            TsLabel1.Text = Today
            TsLabel4.Text = ""
        ElseIf parameterImport.LizenzArt = 1 Then
            'alle zugelassenen Mandanten automatisch exportieren
            Call Anmelden()
            ' The whole unattended export runs inside the Load handler, before the user can
            ' interact with the form. Mybom is closed only after the last client has been
            ' processed.
            Call Automatik()
            Call Mybom.Close()
            Call System.Windows.Forms.Application.Exit()
        End If
    End Sub

    ''' <summary>
    ''' Reads the configuration and maps each numeric flag onto the form. Every flag is tested only
    ''' for 0 and 1, so any other value leaves the affected control as the designer created it. Any
    ''' exception, whether from the import or from applying a flag, shows an error box and calls
    ''' Application.Exit.
    ''' </summary>
    Public Sub Lizensierung()
        Try
            Call parameterImport.ImportKonfigurationen()

            ' EncodingFormat 0 to 7 picks both a display name and an Encoding object. For example,
            ' 6 sets "UTF8" and Encoding.UTF8, and 0 sets "ANSI" with code page 1252. A value
            ' outside 0 to 7 leaves Enc and EncodingFormatParameter unchanged.
            If parameterImport.EncodingFormat = 0 Then
                EncodingFormatParameter = "ANSI"
                Enc = System.Text.Encoding.GetEncoding(1252)
            ElseIf parameterImport.EncodingFormat = 1 Then
                EncodingFormatParameter = "ASCII"
                Enc = System.Text.Encoding.ASCII
            ElseIf parameterImport.EncodingFormat = 2 Then
                EncodingFormatParameter = "Default"
                Enc = System.Text.Encoding.Default
            ElseIf parameterImport.EncodingFormat = 3 Then
                EncodingFormatParameter = "Mac"
                Enc = System.Text.Encoding.GetEncoding(10000)
            ElseIf parameterImport.EncodingFormat = 4 Then
                EncodingFormatParameter = "Unicode"
                Enc = System.Text.Encoding.Unicode
            ElseIf parameterImport.EncodingFormat = 5 Then
                EncodingFormatParameter = "UTF7"
                Enc = System.Text.Encoding.UTF7
            ElseIf parameterImport.EncodingFormat = 6 Then
                EncodingFormatParameter = "UTF8"
                Enc = System.Text.Encoding.UTF8
            ElseIf parameterImport.EncodingFormat = 7 Then
                EncodingFormatParameter = "UTF32"
                Enc = System.Text.Encoding.UTF32
            End If

            ' These are presets, not licence gates. They set only the starting selection of the
            ' expand option and the semicolon and skip checkboxes, which the user can still
            ' change.
            If parameterImport.Expandieren = 0 Then
                OptVerdNein.Checked = True
            ElseIf parameterImport.Expandieren = 1 Then
                OptVerdJa.Checked = True
            End If

            If parameterImport.SemikolonBuchungstext = 0 Then
                ChkBoxSemikolonBuchungstext.Checked = False
            ElseIf parameterImport.SemikolonBuchungstext = 1 Then
                ChkBoxSemikolonBuchungstext.Checked = True
            End If

            If parameterImport.SemikolonKurzbezeichnungen = 0 Then
                ChkBoxSemikolonKurzBez.Checked = False
            ElseIf parameterImport.SemikolonKurzbezeichnungen = 1 Then
                ChkBoxSemikolonKurzBez.Checked = True
            End If

            If parameterImport.SkipStammdaten = 0 Then
                ChkBoxSkipStammdaten.Checked = False
            ElseIf parameterImport.SkipStammdaten = 1 Then
                ChkBoxSkipStammdaten.Checked = True
            End If

            If parameterImport.SkipKontenblaetter = 0 Then
                ChkBoxSkipKblatt.Checked = False
            ElseIf parameterImport.SkipKontenblaetter = 1 Then
                ChkBoxSkipKblatt.Checked = True
            End If

            If parameterImport.SkipSaldenlisten = 0 Then
                ChkBoxSkipSaldenlisten.Checked = False
            ElseIf parameterImport.SkipSaldenlisten = 1 Then
                ChkBoxSkipSaldenlisten.Checked = True
            End If

            If parameterImport.SkipOpListen = 0 Then
                ChkBoxSkipOpListen.Checked = False
            ElseIf parameterImport.SkipOpListen = 1 Then
                ChkBoxSkipOpListen.Checked = True
            End If

            'Finanzbuchhaltung
            If parameterImport.LizenzProgrammFibu = 0 Then
                ' A program licence of 0 disables both the program checkbox and its data group
                ' box, and 1 enables both. Form1_Load disables the group boxes again right after
                ' this method returns.
                ChkBoxFibu.Enabled = False
                GroupBoxFinanzbuchhaltung.Enabled = False
            ElseIf parameterImport.LizenzProgrammFibu = 1 Then
                ChkBoxFibu.Enabled = True                       'Checkbox für Finanzbuchhaltung

                GroupBoxFinanzbuchhaltung.Enabled = True        'Daten-GroupBox Finanzbuchhaltung

            End If

            'Kostenrechnung
            If parameterImport.LizenzProgrammKost = 0 Then
                ChkBoxKost.Enabled = False
                GroupBoxKost.Enabled = False
            ElseIf parameterImport.LizenzProgrammKost = 1 Then
                ChkBoxKost.Enabled = True                       'Checkbox für Kostenrechnung
                GroupBoxKost.Enabled = True                     'Daten-GroupBox Kostenrechnung
            End If

            'Lohnbuchhaltung
            If parameterImport.LizenzProgrammLohn = 0 Then
                ChkBoxLohn.Enabled = False
                GroupBoxLohn.Enabled = False
            ElseIf parameterImport.LizenzProgrammLohn = 1 Then
                ChkBoxLohn.Enabled = True                       'Checkbox für Lohnbuchhaltung
                GroupBoxLohn.Enabled = True                     'Daten-GroupBox Lohnbuchhaltung
            End If

            'Anlagenverwaltung
            If parameterImport.LizenzProgrammAnlag = 0 Then
                ChkBoxAnl.Enabled = True
                ChkBoxAnl.Enabled = False
                GroupBoxAnlag.Enabled = True
                GroupBoxAnlag.Enabled = False
            ElseIf parameterImport.LizenzProgrammAnlag = 1 Then
                ChkBoxAnl.Enabled = True
                ChkBoxAnl.Enabled = True
                GroupBoxAnlag.Enabled = True
                GroupBoxAnlag.Enabled = True
            End If

            'MANDANTENSTAMM
            If parameterImport.LizenzMandantenstamm = 0 Then
                ChkBoxMandantenStammDaten.Enabled = False
            ElseIf parameterImport.LizenzMandantenstamm = 1 Then
                ChkBoxMandantenStammDaten.Enabled = True
            End If

            'Individual
            If parameterImport.LizenzProgrammIndividual = 0 Then
                ' The individual section stays visible in both cases; the licence decides only
                ' whether its checkbox can be ticked.
                ChkBoxIndividual.Visible = True
                ChkBoxIndividual.Enabled = False
                GroupBoxIndividual.Visible = True
            ElseIf parameterImport.LizenzProgrammIndividual = 1 Then
                ChkBoxIndividual.Visible = True
                ChkBoxIndividual.Enabled = True
                GroupBoxIndividual.Visible = True
            End If

            'STAMMDATEN SELEKTION
            'Sachkontenstammdaten
            If parameterImport.LizenzSachkontenstamm = 0 Then
                ' For data selections, a licence of 0 disables the checkbox and also hides its
                ' caption label and count label. A licence of 1 only enables the checkbox and
                ' leaves the labels at their designer visibility. The blocks below for the other
                ' master data, account sheets and balance lists follow this pattern.
                ChkBoxSachkonten.Enabled = False
                Label3.Visible = False
                LblCountSachkontenStamm.Visible = False
            ElseIf parameterImport.LizenzSachkontenstamm = 1 Then
                ChkBoxSachkonten.Enabled = True
            End If

            'Unterkontenstammdaten
            If parameterImport.LizenzUnterkontenstamm = 0 Then
                ChkBoxUnterkonten.Enabled = False
                LblUeUnterkonten.Visible = False
                LblCountUnterkontenStamm.Visible = False
            ElseIf parameterImport.LizenzUnterkontenstamm = 1 Then
                ChkBoxUnterkonten.Enabled = True
            End If

            'Debitorenstammdaten
            If parameterImport.LizenzDebitorenstamm = 0 Then
                ChkBoxDebitoren.Enabled = False
                Label1.Visible = False
                LblCountDebitorenStamm.Visible = False
            ElseIf parameterImport.LizenzDebitorenstamm = 1 Then
                ChkBoxDebitoren.Enabled = True
            End If

            'Kreditorenstammdaten
            If parameterImport.LizenzKreditorenstamm = 0 Then
                ChkBoxKreditoren.Enabled = False
                Label2.Visible = False
                LblCountkreditorenStamm.Visible = False
            ElseIf parameterImport.LizenzKreditorenstamm = 1 Then
                ChkBoxKreditoren.Enabled = True
            End If

            'Kontenblätter Sachkonten
            If parameterImport.LizenzKontenSachkonten = 0 Then
                ChkBoxKontenblaetterSach.Enabled = False
                Label7.Visible = False
                LblCountKontenblattSachkonten.Visible = False
            ElseIf parameterImport.LizenzKontenSachkonten = 1 Then
                ChkBoxKontenblaetterSach.Enabled = True
            End If

            'Kontenblätter Debitoren
            If parameterImport.LizenzKontenDebitoren = 0 Then
                ChkBoxKontenblaetterDebitoren.Enabled = False
                Label14.Visible = False
                LblCountKontenblattDebitoren.Visible = False
            ElseIf parameterImport.LizenzKontenDebitoren = 1 Then
                ChkBoxKontenblaetterDebitoren.Enabled = True
            End If

            'Kontenblätter Kreditoren
            If parameterImport.LizenzKontenKreditoren = 0 Then
                ChkBoxKontenblaetterKreditoren.Enabled = False
                Label18.Visible = False
                LblCountKontenblattKreditoren.Visible = False
            ElseIf parameterImport.LizenzKontenKreditoren = 1 Then
                ChkBoxKontenblaetterKreditoren.Enabled = True
            End If

            'Lizenz Suchbuchungen
            If parameterImport.LizenzBelegeManuell = 0 Then
                ' Unlike its neighbours, this checkbox is hidden rather than disabled when
                ' unlicensed. The licensed branch sets Enabled but leaves Visible as it was.
                ChkBelegeSBA.Visible = False
            ElseIf parameterImport.LizenzBelegeManuell = 1 Then
                ChkBelegeSBA.Enabled = True
            End If

            'Saldenlisten Sachkonten
            If parameterImport.LizenzSaldenlisteSachkonten = 0 Then
                ChkBoxSaldenlistenSach.Enabled = False
                Label11.Visible = False
                LblCountSusaSachkonten.Visible = False
            ElseIf parameterImport.LizenzSaldenlisteSachkonten = 1 Then
                ChkBoxSaldenlistenSach.Enabled = True
            End If

            'Saldenlisten Debitoren
            If parameterImport.LizenzSaldenlisteDebitoren = 0 Then
                ChkBoxSaldenlistenDeb.Enabled = False
                Label10.Visible = False
                LblCountSusaDebitoren.Visible = False
            ElseIf parameterImport.LizenzSaldenlisteDebitoren = 1 Then
                ChkBoxSaldenlistenDeb.Enabled = True
            End If

            'Saldenlisten Kreditoren
            If parameterImport.LizenzSaldenlisteKreditoren = 0 Then
                ChkBoxSaldenlistenKred.Enabled = False
                Label9.Visible = False
                LblCountSusaKreditoren.Visible = False
            ElseIf parameterImport.LizenzSaldenlisteKreditoren = 1 Then
                ChkBoxSaldenlistenKred.Enabled = True
            End If

            'Offene Posten
            If parameterImport.LizenzOffenePosten = 0 Then
                ' Open items use a single checkbox for debtors and creditors, so one licence value
                ' hides both caption labels and both count labels.
                ChkBoxOP.Enabled = False
                Label5.Visible = False
                Label6.Visible = False
                LblCountOpDebitoren.Visible = False
                LblCountOpKreditoren.Visible = False
            ElseIf parameterImport.LizenzOffenePosten = 1 Then
                ChkBoxOP.Enabled = True
            End If

            'Ausgeziffete Posten
            If parameterImport.LizenzAusgeziffertePosten = 0 Then
                ChkBoxAusgezifferteOp.Enabled = False
            ElseIf parameterImport.LizenzAusgeziffertePosten = 1 Then
                ChkBoxAusgezifferteOp.Enabled = True
            End If

            '----Kostenstellen
            'Kostenstellen Stammdaten
            If parameterImport.LizenzKost1Stamm = 0 Then
                ChkBoxKost1Stamm.Enabled = False
                Label13.Visible = False
                LblCountKostenstellen.Visible = False
            ElseIf parameterImport.LizenzKost1Stamm = 1 Then
                ChkBoxKost1Stamm.Enabled = True
            End If

            'Kostenträgerstammdaten
            If parameterImport.LizenzKost2Stamm = 0 Then
                ChkBoxKost2Stamm.Enabled = False
                Label15.Visible = False
                LblCountKostentraeger.Visible = False
            ElseIf parameterImport.LizenzKost2Stamm = 1 Then
                ChkBoxKost2Stamm.Enabled = True
            End If

            'Kostenstellenbuchungen
            If parameterImport.LizenzKost1Bewegungen = 0 Then
                ' Cost centre and cost object postings are switched by visibility, not by Enabled,
                ' so an unlicensed box disappears from its group instead of being greyed out. The
                ' payroll accounts box below works the same way.
                ChkBoxKost1Bewegungen.Visible = False
            ElseIf parameterImport.LizenzKost1Bewegungen = 1 Then
                ChkBoxKost1Bewegungen.Visible = True
            End If

            'Kostenträgerbuchungen
            If parameterImport.LizenzKost2Bewegungen = 0 Then
                ChkBoxKost2Bewegungen.Visible = False
            ElseIf parameterImport.LizenzKost2Bewegungen = 1 Then
                ChkBoxKost2Bewegungen.Visible = True
            End If

            '----Lohnbuchhaltung
            'Personalstammdaten
            If parameterImport.LizenzPersonalstamm = 0 Then
                ChkBoxPersStamm.Enabled = False
                Label17.Visible = False
                LblCountPersonalstamm.Visible = False
            ElseIf parameterImport.LizenzPersonalstamm = 1 Then
                ChkBoxPersStamm.Enabled = True
            End If

            ' Lohnkonten
            If parameterImport.LizenzLohnkonten = 0 Then
                ChkBoxLohnKonten.Visible = False
            ElseIf parameterImport.LizenzLohnkonten = 1 Then
                ChkBoxLohnKonten.Visible = True
            End If

            'Exportieren
            'Ausgabeformat CSV
            If parameterImport.ExportCsv = 0 Then
                ' The output format flags preset the Checked state only. CSV and TXT are
                ' independent, so both, one or neither may be selected.
                ChkExportCsv.Checked = False
            ElseIf parameterImport.ExportCsv = 1 Then
                ChkExportCsv.Checked = True
            End If

            'Ausgabeformat TXT
            If parameterImport.ExportTxt = 0 Then
                ChkExportTxt.Checked = False
            ElseIf parameterImport.ExportTxt = 1 Then
                ChkExportTxt.Checked = True
            End If


            ' The captions of the eight custom reports come from the configuration in both
            ' branches, so a disabled entry still shows its configured text.
            If parameterImport.LizenzIndividual1 = 0 Then
                ChkBoxIndAusw1.Enabled = False
                ChkBoxIndAusw1.Text = parameterImport.LizenzIndividualText1
            ElseIf parameterImport.LizenzIndividual1 = 1 Then
                ChkBoxIndAusw1.Enabled = True
                ChkBoxIndAusw1.Text = parameterImport.LizenzIndividualText1
            End If

            If parameterImport.LizenzIndividual2 = 0 Then
                ChkBoxIndAusw2.Enabled = False
                ChkBoxIndAusw2.Text = parameterImport.LizenzIndividualText2
            ElseIf parameterImport.LizenzIndividual2 = 1 Then
                ChkBoxIndAusw2.Enabled = True
                ChkBoxIndAusw2.Text = parameterImport.LizenzIndividualText2
            End If

            If parameterImport.LizenzIndividual3 = 0 Then
                ChkBoxIndAusw3.Enabled = False
                ChkBoxIndAusw3.Text = parameterImport.LizenzIndividualText3
            ElseIf parameterImport.LizenzIndividual3 = 1 Then
                ChkBoxIndAusw3.Enabled = True
                ChkBoxIndAusw3.Text = parameterImport.LizenzIndividualText3
            End If

            If parameterImport.LizenzIndividual4 = 0 Then
                ChkBoxIndAusw4.Enabled = False
                ChkBoxIndAusw4.Text = parameterImport.LizenzIndividualText4
            ElseIf parameterImport.LizenzIndividual4 = 1 Then
                ChkBoxIndAusw4.Enabled = True
                ChkBoxIndAusw4.Text = parameterImport.LizenzIndividualText4
            End If

            If parameterImport.LizenzIndividual5 = 0 Then
                ChkBoxIndAusw5.Enabled = False
                ChkBoxIndAusw5.Text = parameterImport.LizenzIndividualText5
            ElseIf parameterImport.LizenzIndividual5 = 1 Then
                ChkBoxIndAusw5.Enabled = True
                ChkBoxIndAusw5.Text = parameterImport.LizenzIndividualText5
            End If

            If parameterImport.LizenzIndividual6 = 0 Then
                ChkBoxIndAusw6.Enabled = False
                ChkBoxIndAusw6.Text = parameterImport.LizenzIndividualText6
            ElseIf parameterImport.LizenzIndividual6 = 1 Then
                ChkBoxIndAusw6.Enabled = True
                ChkBoxIndAusw6.Text = parameterImport.LizenzIndividualText6
            End If

            If parameterImport.LizenzIndividual7 = 0 Then
                ChkBoxIndAusw7.Enabled = False
                ChkBoxIndAusw7.Text = parameterImport.LizenzIndividualText7

            ElseIf parameterImport.LizenzIndividual7 = 1 Then
                ChkBoxIndAusw7.Enabled = True
                ChkBoxIndAusw7.Text = parameterImport.LizenzIndividualText7
            End If

            If parameterImport.LizenzIndividual8 = 0 Then
                ChkBoxIndAusw8.Enabled = False
                ChkBoxIndAusw8.Text = parameterImport.LizenzIndividualText8
            ElseIf parameterImport.LizenzIndividual8 = 1 Then
                ChkBoxIndAusw8.Enabled = True
                ChkBoxIndAusw8.Text = parameterImport.LizenzIndividualText8
            End If
        Catch ex As Exception


            ' Shown for any failure in this method; the exception details are not displayed.
            MessageBox.Show("Fehler beim Einlesen der Konfigurationen" & Environment.NewLine & Environment.NewLine & "Bitte wenden Sie sich an Ihren Addison Support.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the unattended export. For each row of DtlMandantenAutomatik it sets the client number,
    ''' calls WirtschaftsjahreHolen, ticks the program boxes and the data boxes chosen by the
    ''' Automatik flags, runs the retrieval and then calls NeuerMandant before the next row. The
    ''' retrieval method is called without arguments, so the checkbox states set here are the only
    ''' selection this method hands on.
    ''' </summary>
    Private Sub Automatik()

        Dim count As Integer = 0
        Dim Anzahl As Long = 0

        ' An empty client table makes Anzahl 0. The loop body then never runs, and only the status
        ' label is cleared at the end.
        Anzahl = parameterImport.DtlMandantenAutomatik.Rows.Count
        Abrufart = 1

        For count = 0 To Anzahl - 1
            GroupBoxProgramme.Enabled = True
            ' Column 0 of each row holds the client number. CStr throws if that cell is DBNull.
            LblMandantNr.Text = CStr(parameterImport.DtlMandantenAutomatik.Rows(count)(0))
            ' Called after the label holds the current client number and before any data checkbox
            ' is ticked for this client.
            Call WirtschaftsjahreHolen(LblMandantNr)
            TsLabel4.Text = "Mandant: " & LblMandantNr.Text
            ' The loop keeps the UI thread busy, so DoEvents is needed for the status strip to
            ' repaint with the current client.
            Application.DoEvents()

            ' The four program boxes are ticked for every client regardless of licence. Setting
            ' Checked from code works even on a checkbox that Lizensierung disabled.
            ChkBoxFibu.Checked = True
            ChkBoxKost.Checked = True
            ChkBoxLohn.Checked = True
            ChkBoxIndividual.Checked = True

            ' Each Automatik flag sets one data checkbox: 0 clears it and 1 ticks it. Any other
            ' value leaves the box in its current state, which for the second and later clients is
            ' the state left after the previous pass.
            If parameterImport.LizenzMandantenstammAutomatik = 0 Then
                ChkBoxMandantenStammDaten.Checked = False
            ElseIf parameterImport.LizenzMandantenstammAutomatik = 1 Then
                ChkBoxMandantenStammDaten.Checked = True
            End If

            If parameterImport.LizenzDebitorenstammAutomatik = 0 Then
                ChkBoxDebitoren.Checked = False
            ElseIf parameterImport.LizenzDebitorenstammAutomatik = 1 Then
                ChkBoxDebitoren.Checked = True
            End If

            If parameterImport.LizenzKreditorenstammAutomatik = 0 Then
                ChkBoxKreditoren.Checked = False
            ElseIf parameterImport.LizenzKreditorenstammAutomatik = 1 Then
                ChkBoxKreditoren.Checked = True
            End If

            If parameterImport.LizenzSachkontenstammAutomatik = 0 Then
                ChkBoxSachkonten.Checked = False
            ElseIf parameterImport.LizenzSachkontenstammAutomatik = 1 Then
                ChkBoxSachkonten.Checked = True
            End If

            If parameterImport.LizenzKontenUnterkontenAutomatik = 0 Then
                ChkBoxUnterkonten.Checked = False
            ElseIf parameterImport.LizenzKontenUnterkontenAutomatik = 1 Then
                ChkBoxUnterkonten.Checked = True
            End If

            If parameterImport.LizenzKontenSachkontenAutomatik = 0 Then
                ChkBoxKontenblaetterSach.Checked = False
            ElseIf parameterImport.LizenzKontenSachkontenAutomatik = 1 Then
                ChkBoxKontenblaetterSach.Checked = True
            End If

            If parameterImport.LizenzKontenDebitorenAutomatik = 0 Then
                ChkBoxKontenblaetterDebitoren.Checked = False
            ElseIf parameterImport.LizenzKontenDebitorenAutomatik = 1 Then
                ChkBoxKontenblaetterDebitoren.Checked = True
            End If

            If parameterImport.LizenzKontenKreditorenAutomatik = 0 Then
                ChkBoxKontenblaetterKreditoren.Checked = False
            ElseIf parameterImport.LizenzKontenKreditorenAutomatik = 1 Then
                ChkBoxKontenblaetterKreditoren.Checked = True
            End If

            If parameterImport.LizenzBelegeAutomatik = 0 Then
                ChkBelegeSBA.Checked = False
            ElseIf parameterImport.LizenzBelegeAutomatik = 1 Then
                ChkBelegeSBA.Checked = True
            End If

            If parameterImport.LizenzSaldenlisteSachkontenAutomatik = 0 Then
                ChkBoxSaldenlistenSach.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteSachkontenAutomatik = 1 Then
                ChkBoxSaldenlistenSach.Checked = True
            End If

            If parameterImport.LizenzSaldenlisteDebitorenAutomatik = 0 Then
                ChkBoxSaldenlistenDeb.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteDebitorenAutomatik = 1 Then
                ChkBoxSaldenlistenDeb.Checked = True
            End If

            If parameterImport.LizenzSaldenlisteKreditorenAutomatik = 0 Then
                ChkBoxSaldenlistenKred.Checked = False
            ElseIf parameterImport.LizenzSaldenlisteKreditorenAutomatik = 1 Then
                ChkBoxSaldenlistenKred.Checked = True
            End If

            If parameterImport.LizenzOffenePostenAutomatik = 0 Then
                ChkBoxOP.Checked = False
            ElseIf parameterImport.LizenzOffenePostenAutomatik = 1 Then
                ChkBoxOP.Checked = True
            End If

            If parameterImport.LizenzAusgeziffertePostenAutomatik = 0 Then
                ChkBoxAusgezifferteOp.Checked = False
            ElseIf parameterImport.LizenzAusgeziffertePostenAutomatik = 1 Then
                ChkBoxAusgezifferteOp.Checked = True
            End If

            If parameterImport.LizenzKost1StammAutomatik = 0 Then
                ChkBoxKost1Stamm.Checked = False
            ElseIf parameterImport.LizenzKost1StammAutomatik = 1 Then
                ChkBoxKost1Stamm.Checked = True
            End If

            If parameterImport.LizenzKost2StammAutomatik = 0 Then
                ChkBoxKost2Stamm.Checked = False
            ElseIf parameterImport.LizenzKost2StammAutomatik = 1 Then
                ChkBoxKost2Stamm.Checked = True
            End If

            If parameterImport.LizenzKost1BewegungenAutomatik = 0 Then
                ChkBoxKost1Bewegungen.Checked = False
            ElseIf parameterImport.LizenzKost1BewegungenAutomatik = 1 Then
                ChkBoxKost1Bewegungen.Checked = True
            End If

            If parameterImport.LizenzKost2BewegungenAutomatik = 0 Then
                ChkBoxKost2Bewegungen.Checked = False
            ElseIf parameterImport.LizenzKost2BewegungenAutomatik = 1 Then
                ChkBoxKost2Bewegungen.Checked = True
            End If

            If parameterImport.LizenzPersonalstammAutomatik = 0 Then
                ChkBoxPersStamm.Checked = False
            ElseIf parameterImport.LizenzPersonalstammAutomatik = 1 Then
                ChkBoxPersStamm.Checked = True
            End If

            If parameterImport.LizenzLohnkontenAutomatik = 0 Then
                ChkBoxLohnKonten.Checked = False
            ElseIf parameterImport.LizenzLohnkontenAutomatik = 1 Then
                ChkBoxLohnKonten.Checked = True
            End If

            ' Custom reports 1 to 8 follow the same 0/1 pattern with their own Automatik flags.
            If parameterImport.LizenzIndividualAutomatik1 = 0 Then
                ChkBoxIndAusw1.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik1 = 1 Then
                ChkBoxIndAusw1.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik2 = 0 Then
                ChkBoxIndAusw2.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik2 = 1 Then
                ChkBoxIndAusw2.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik3 = 0 Then
                ChkBoxIndAusw3.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik3 = 1 Then
                ChkBoxIndAusw3.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik4 = 0 Then
                ChkBoxIndAusw4.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik4 = 1 Then
                ChkBoxIndAusw4.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik5 = 0 Then
                ChkBoxIndAusw5.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik5 = 1 Then
                ChkBoxIndAusw5.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik6 = 0 Then
                ChkBoxIndAusw6.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik6 = 1 Then
                ChkBoxIndAusw6.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik7 = 0 Then
                ChkBoxIndAusw7.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik7 = 1 Then
                ChkBoxIndAusw7.Checked = True
            End If

            If parameterImport.LizenzIndividualAutomatik8 = 0 Then
                ChkBoxIndAusw8.Checked = False
            ElseIf parameterImport.LizenzIndividualAutomatik8 = 1 Then
                ChkBoxIndAusw8.Checked = True
            End If

            ' Runs the retrieval for the current client with the selection set above. The status
            ' text is then cleared, and NeuerMandant is called before the next row is read.
            DatenabrufeAddison()
            TsLabel4.Text = ""
            Application.DoEvents()
            NeuerMandant()

        Next

        If Abrufart = 1 Then

            If ChkExportCsv.Checked = True Then
                'Kontakte
                If parameterImport.LizenzIndividualAutomatik1 = 1 Then
                End If

                'E-mail-Adresse
                If parameterImport.LizenzIndividualAutomatik2 = 1 Then
                End If

                'Kontakte mit E-Mail
                If parameterImport.LizenzIndividualAutomatik3 = 1 Then
                End If

                'Workflow
                If parameterImport.LizenzIndividualAutomatik5 = 1 Then
                End If

                'Durchnummeriert
                If parameterImport.LizenzIndividualAutomatik6 = 1 Then
                End If

                'Makros/Module
                If parameterImport.LizenzIndividualAutomatik7 = 1 Then
                End If
            End If

            If ChkExportTxt.Checked = True Then
                'Kontakte
                If parameterImport.LizenzIndividualAutomatik1 = 1 Then
                End If

                'E-mail-Adresse
                If parameterImport.LizenzIndividualAutomatik2 = 1 Then
                End If

                'Kontakte mit E-Mail
                If parameterImport.LizenzIndividualAutomatik3 = 1 Then
                End If

                'Workflow
                If parameterImport.LizenzIndividualAutomatik5 = 1 Then
                End If

                'Durchnummeriert
                If parameterImport.LizenzIndividualAutomatik6 = 1 Then
                End If

                'Makros/Module
                If parameterImport.LizenzIndividualAutomatik7 = 1 Then
                End If

            End If

        End If

        ' Clears the client status once all rows are done. DoEvents shows the cleared text before
        ' the caller closes Mybom and exits.
        TsLabel4.Text = ""
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Handles a manual client pick. Items are expected as "number|name": the number part is
    ''' trimmed, and the name part is used as it stands. For the item "12345 | Example" the labels
    ''' become "12345" and " Example".
    ''' </summary>
    Private Sub CbxMandantNr_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CbxMandantNr.SelectedIndexChanged

        ' SelectedIndex is -1 when the selection is cleared, and there is then no item to parse.
        If CbxMandantNr.SelectedIndex = -1 Then Exit Sub
        Dim array() As String
        LblMandantNr.Text = CStr(CbxMandantNr.SelectedItem)
        ' An item without "|" yields a one-element array, and reading array(1) below then throws
        ' IndexOutOfRangeException.
        array = LblMandantNr.Text.Split("|"c)

        LblMandantNr.Text = ""
        LblMandantNr.Text = Trim(array(0))

        LblMandantName.Text = array(1)
        ' Enabling the program group also enables the New menu entry, because the check below
        ' reads the state that was just set.
        GroupBoxProgramme.Enabled = True

        If GroupBoxProgramme.Enabled = True Then
            NeuToolStripMenuItem.Enabled = True
        ElseIf GroupBoxProgramme.Enabled = False Then
            NeuToolStripMenuItem.Enabled = False
        End If

        ' WirtschaftsjahreHolen receives the label only after it holds the trimmed number alone.
        Call WirtschaftsjahreHolen(LblMandantNr)
        ' The automatic button stays usable only while no client number is set. An item starting
        ' with "|" trims to an empty number and so enables it.
        If LblMandantNr.Text <> "" Then
            BtnAutomatik.Enabled = False
        ElseIf LblMandantNr.Text = "" Then
            BtnAutomatik.Enabled = True
        End If
    End Sub
End Class
