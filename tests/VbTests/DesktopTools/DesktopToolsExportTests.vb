' Drives the export form end to end against the host data named by ADDISON_DATEN. It signs in,
' picks client 1000 and ticks sections, then checks the files written for the fiscal year. The
' constructor sets up a temporary working folder as the current directory, the Login.ini file and
' a path table that sends only client 1000 to Arbeit\Export. It keeps the user's old path file so
' Dispose can restore it. Tests that need settings write EinstellungenDesktoptools.ini through
' Einstellungen before creating the form, because the form reads it when it opens. Meldungen
' closes the message boxes and records their texts.
Imports System.Text
Imports System.Windows.Forms
Imports ExportForm = DesktopTools.Form1

''' <summary>
''' The Export-Toolbox form (behind Program's -Key: check) signs in to the ADDISON stand-in with
''' Config\Login.ini, lists the clients, and writes one file per chosen section through
''' DesktopTools.AdExport's AdexportAuslesen. Host data: TestData/DesktopTools/AddisonDaten.json. No
''' Lizenz.tko and no Manuell.ini: the licence leaves every section disabled; the tests tick the
''' sections behind it.
''' </summary>
Public Class DesktopToolsExportTests
    Implements IDisposable

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "DesktopToolsExport_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "Export")
    ''' <summary>
    ''' The export writes into a subfolder named after the chosen fiscal year, so every file check
    ''' reads from here.
    ''' </summary>
    Private ReadOnly Jahr As String = Path.Combine(Arbeit, "Export", "01.01.2024 - 31.12.2024")
    Private ReadOnly PfadDatei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox", "PfadangabenDesktoptools.ini")
    Private ReadOnly PfadDateiAlt As Byte()

    Public Sub New()
        Directory.CreateDirectory(Config)
        Directory.SetCurrentDirectory(Arbeit)
        ' An environment variable is process-wide and is set before any form is created, so the
        ' form reads the JSON host data next to the test binaries.
        Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DesktopTools", "AddisonDaten.json"))
        Directory.CreateDirectory(Path.GetDirectoryName(PfadDatei))
        If File.Exists(PfadDatei) Then PfadDateiAlt = File.ReadAllBytes(PfadDatei)
        ' Client 1000 exports into Arbeit\Export; other clients use the first row (standard path).
        File.WriteAllLines(PfadDatei, {"1000;" & Export}, Encoding.Default)
        File.WriteAllLines(Path.Combine(Config, "Login.ini"), {B64("ADMIN") & ";" & B64("geheim") & ";x"}, Encoding.Default)
    End Sub

    Private Shared Function B64(s As String) As String
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    Private Shared Function C(Of T)(f As ExportForm, name As String) As T
        Return Meldungen.Feld(Of T)(f, name)
    End Function

    ''' <summary>The user picks client 1000, ticks Finanzbuchhaltung (newest year, period 14) and period 12.</summary>
    Private Shared Sub MandantWaehlen(f As ExportForm)
        ' Index 0 is the "1000 | Muster" entry, as the item list asserted in the first test shows.
        C(Of ComboBox)(f, "CbxMandantNr").SelectedIndex = 0
        C(Of CheckBox)(f, "ChkBoxFibu").Checked = True
        ' SelectedItem is matched as a string, so the value must be "12" and not the number 12.
        C(Of ComboBox)(f, "CbxPeriode").SelectedItem = "12"
        Application.DoEvents()
    End Sub

    Private Function Lesen(name As String) As String()
        ' Read as code page 1252 so umlauts such as "Süd" compare correctly in files written with
        ' the default encoding setting.
        Return File.ReadAllLines(Path.Combine(Jahr, name), Encoding.GetEncoding(1252))
    End Function

    <Fact>
    Public Sub Anmelden_MandantJahrUndPeriodeWaehlen()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            Assert.Empty(m.Texte)
            Assert.Equal("Angemeldet", C(Of ToolStripStatusLabel)(f, "TsLabel2").Text)
            ' The list is filled while the form opens, so its items are checked before any client
            ' is picked.
            Assert.Equal({"1000 | Muster", "2000 | Zweite"}, C(Of ComboBox)(f, "CbxMandantNr").Items.Cast(Of String))
            ' sections stay locked without licence files
            Assert.False(C(Of CheckBox)(f, "ChkBoxSachkonten").Enabled)

            MandantWaehlen(f)
            Assert.Equal("1000", C(Of Label)(f, "LblMandantNr").Text)
            ' The leading space is part of the expected label text and must be kept.
            Assert.Equal(" Muster", C(Of Label)(f, "LblMandantName").Text)
            ' newest fiscal year first
            Assert.Equal({"01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023"}, C(Of ComboBox)(f, "CmbWj").Items.Cast(Of String))
            Assert.Equal("01.01.2024 - 31.12.2024", C(Of Label)(f, "LblWj").Text)
            Assert.Equal("12", C(Of Label)(f, "LblPeriode").Text)
            ' Once a client is picked its combo locks and the action button unlocks; Neu reverses
            ' both.
            Assert.False(C(Of ComboBox)(f, "CbxMandantNr").Enabled)
            Assert.True(C(Of Button)(f, "BtnAktionen").Enabled)
        End Using
    End Sub

    ''' <summary>Settings as DesktopTools.Administration writes them; the program flags (the licence) stay 0.</summary>
    Private Sub Einstellungen(csv As String, txt As String, encoding As String, semikolon As String, skipSusa As String, zeitstempel As String)
        ' Positions 2 and 4 take the semicolon flag, 3 and 5 the replacement character, and 12,
        ' 13, 18, 21 and 23 take CSV, TXT, encoding, skip list and time stamp. Positions 0 and 1
        ' are 0.
        Dim werte = {"0", "0", semikolon, ",", semikolon, ",", "0", "0", "0", "0", "0", "0", csv, txt, "0", "0", "0", "0", encoding, "0", "0", skipSusa, "0", zeitstempel}
        ' Written as Text.Encoding because VB is case-insensitive: the parameter named encoding
        ' hides the Encoding type in this method.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDesktoptools.ini"), werte.Select(AddressOf B64), Text.Encoding.Default)
    End Sub

    Private Shared Sub Ankreuzen(f As ExportForm, ParamArray namen As String())
        For Each n In namen
            C(Of CheckBox)(f, n).Checked = True
        Next
        ' One message pump after all the ticks lets the form react to every Checked change before
        ' the caller goes on.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub Datenabruf_SchreibtDieGewaehltenAbschnitte()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            MandantWaehlen(f)
            ' ChkExportCsv is ticked by hand because this test writes no settings file.
            Ankreuzen(f, "ChkBoxMandantenStammDaten", "ChkBoxSachkonten", "ChkBoxUnterkonten", "ChkBoxDebitoren", "ChkBoxKreditoren",
                      "ChkBoxKontenblaetterSach", "ChkBoxKontenblaetterDebitoren", "ChkBoxKontenblaetterKreditoren",
                      "ChkBoxSaldenlistenSach", "ChkBoxSaldenlistenDeb", "ChkBoxSaldenlistenKred", "ChkBoxOP", "ChkBoxAusgezifferteOp",
                      "ChkBoxKost", "ChkBoxKost1Stamm", "ChkBoxKost2Stamm", "ChkBoxLohn", "ChkBoxPersStamm", "ChkExportCsv")
            C(Of Button)(f, "BtnAktionen").PerformClick()
            Assert.Equal({"Daten wurden bereitgestellt."}, m.Texte)
        End Using

        Dim abschnitte = {"Stamm_Mandant", "Stamm_Sachkonten", "Stamm_Unterkonten", "Stamm_Debitoren", "Stamm_Kreditoren",
                          "Kontenblaetter_Sachkonten", "Kontenblaetter_Debitoren", "Kontenblaetter_Kreditoren", "Saldenliste_Sachkonten",
                          "Saldenliste_Debitoren", "Saldenliste_Kreditoren", "Op_Debitoren", "Op_Kreditoren", "Op_Debitoren_Ausgeglichene",
                          "Op_Kreditoren_Ausgeglichene", "Stamm_Personal", "Stamm_Kostenstellen", "Stamm_Kostentraeger"}
        ' Both lists are sorted, so the comparison ignores file order and fails on any extra or
        ' missing file.
        Assert.Equal(abschnitte.Select(Function(a) "1000_" & a & ".csv").OrderBy(Function(x) x), Directory.GetFiles(Jahr).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x))

        ' Text fields are quoted and numbers are not, so the check pins the quoting as well as the
        ' values.
        Assert.StartsWith("1000;""Muster GmbH"";"""";""Muster"";""Hauptstr. 1"";""10115"";""Berlin""", Lesen("1000_Stamm_Mandant.csv")(0))
        Assert.Equal({"1200", "8400"}, Lesen("1000_Stamm_Sachkonten.csv").Skip(1).Select(Function(z) z.Split(";"c)(1)))
        Assert.Equal("""Erlöse 19%""", Lesen("1000_Stamm_Sachkonten.csv")(2).Split(";"c)(2))
        Assert.StartsWith("1000;10000;""Kunde Süd"";""Kunde Süd AG"";"""";"""";""Weg 2"";80331;""München""", Lesen("1000_Stamm_Debitoren.csv")(1))
        ' balances up to period 12: AB, debit, credit, balance
        Assert.StartsWith("1000;1200;""Bank"";1000;119;30;1089;", Lesen("1000_Saldenliste_Sachkonten.csv")(1))
        ' Trace: −200 plus 30 minus 300 gives −470.
        Assert.StartsWith("1000;70000;""Lieferant A"";-200;30;300;-470;", Lesen("1000_Saldenliste_Kreditoren.csv")(1))
        ' Only columns 4, 7, 8 and 36 of each posting row are compared, joined with "|" so that
        ' each row reads as one string.
        Assert.Equal({"20.01.2024|8400|238|21", "10.02.2024|1200|-119|22"},
                     Lesen("1000_Kontenblaetter_Debitoren.csv").Skip(1).Select(Function(z) z.Split(";"c)).Select(Function(x) String.Join("|", x(4), x(7), x(8), x(36))))
        ' open items: only the open one; cleared items: only the cleared one, with its clearing date
        Assert.Equal({"""A1""|119"}, Lesen("1000_Op_Debitoren.csv").Skip(1).Select(Function(z) z.Split(";"c)).Select(Function(x) x(4) & "|" & x(8)))
        Dim ausgeglichen = Lesen("1000_Op_Debitoren_Ausgeglichene.csv")
        Assert.Equal(2, ausgeglichen.Length)
        ' In this file text fields such as the name are written without quotes, unlike the master
        ' data files.
        Assert.StartsWith("1000;10000;Kunde Süd;05.01.2024;A0;", ausgeglichen(1))
        Assert.EndsWith(";10.02.2024", ausgeglichen(1))
        ' Assert.Single means the file holds only its header line.
        Assert.Single(Lesen("1000_Op_Kreditoren_Ausgeglichene.csv"))
        Assert.StartsWith("1000;1;Meier;Anna;w;04.03.1985;Ring 3;10117;Berlin;", Lesen("1000_Stamm_Personal.csv")(1))
        ' An empty text field still appears as a pair of quotes.
        Assert.Equal("1000;100;""Vertrieb"";""Vt"";""""", Lesen("1000_Stamm_Kostenstellen.csv")(1))
        Assert.Equal("1000;500;""Produkt X"";""PX"";""""", Lesen("1000_Stamm_Kostentraeger.csv")(1))
    End Sub

    ''' <summary>
    ''' TXT (tab), UTF-8, time stamp in the file name, ';' in texts replaced, and the client's skip
    ''' list leaving account 8400 out of the balance list.
    ''' </summary>
    <Fact>
    Public Sub Optionen_TxtUtf8ZeitstempelSemikolonUndSkipliste()
        Einstellungen(csv:="0", txt:="1", encoding:="6", semikolon:="1", skipSusa:="1", zeitstempel:="1")
        ' The skip list belongs to a client and lives in the client-number folder under
        ' Config\Exporttoolbox.
        Directory.CreateDirectory(Path.Combine(Config, "Exporttoolbox", "1000"))
        File.WriteAllLines(Path.Combine(Config, "Exporttoolbox", "1000", "SkipSachkonten.csv"), {"8400"})
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            ' These boxes are checked straight after opening, which shows the form takes the TXT
            ' and skip-list flags from the settings file.
            Assert.True(C(Of CheckBox)(f, "ChkExportTxt").Checked)
            Assert.True(C(Of CheckBox)(f, "ChkBoxSkipSaldenlisten").Checked)
            MandantWaehlen(f)
            Ankreuzen(f, "ChkBoxSachkonten", "ChkBoxKontenblaetterSach", "ChkBoxSaldenlistenSach")
            C(Of Button)(f, "BtnAktionen").PerformClick()
            Assert.Equal({"Daten wurden bereitgestellt."}, m.Texte)
        End Using

        Dim dateien = Directory.GetFiles(Jahr).Select(AddressOf Path.GetFileName).ToList()
        Assert.Equal(3, dateien.Count)
        ' The pattern needs a date and time stamp, zero-padded, between the section name and the
        ' .txt extension on every one of the three files.
        Assert.All(dateien, Sub(d) Assert.Matches("^1000_(Stamm_Sachkonten|Kontenblaetter_Sachkonten|Saldenliste_Sachkonten)_\d{4}-\d\d-\d\d_\d\d-\d\d-\d\d\.txt$", d))
        Dim stamm = Path.Combine(Jahr, dateien.First(Function(d) d.Contains("Stamm")))
        ' The first three bytes must be the UTF-8 byte order mark written by the encoding setting.
        Assert.Equal({&HEF, &HBB, &HBF}, File.ReadAllBytes(stamm).Take(3).Select(Function(b) CInt(b)))
        Dim sachkonten = File.ReadAllLines(stamm, Text.Encoding.UTF8)
        Assert.Equal({"Mandant", "Konto", "Kurzbezeichnung"}, sachkonten(0).Split(CChar(vbTab)).Take(3))
        Assert.Equal("""Erlöse 19%""", sachkonten(2).Split(CChar(vbTab))(2))
        Dim kontenblatt = File.ReadAllLines(Path.Combine(Jahr, dateien.First(Function(d) d.Contains("Kontenblaetter"))), Text.Encoding.UTF8)
        ' With the semicolon flag on, this posting text carries the ',' that the settings give as
        ' the replacement.
        Assert.Equal("""Verkauf, bar""", kontenblatt(1).Split(CChar(vbTab))(9))
        Dim salden = File.ReadAllLines(Path.Combine(Jahr, dateien.First(Function(d) d.Contains("Saldenliste"))), Text.Encoding.UTF8)
        ' Only 1200 is left because the skip list for client 1000 drops 8400 from the balance
        ' list.
        Assert.Equal({"1200"}, salden.Skip(1).Select(Function(z) z.Split(CChar(vbTab))(1)))
    End Sub

    ''' <summary>
    ''' Automatik: every client of Automatik_Mandanten.ini in turn, with the sections and the fiscal
    ''' year of Automatik.ini; a client without a row in the path table uses the standard path.
    ''' </summary>
    <Fact>
    Public Sub Automatik_ExportiertDieHinterlegtenMandanten()
        Einstellungen(csv:="1", txt:="0", encoding:="0", semikolon:="0", skipSusa:="0", zeitstempel:="0")
        File.WriteAllLines(Path.Combine(Config, "Automatik_Mandanten.ini"), {B64("1000"), B64("2000")}, Text.Encoding.Default)
        Dim automatik = Enumerable.Repeat("0", 48).ToArray()
        automatik(0) = "1" : automatik(8) = "1" : automatik(37) = "1"   ' Sachkonten, Saldenliste Sachkonten, newest year
        File.WriteAllLines(Path.Combine(Config, "Automatik.ini"), automatik.Select(AddressOf B64), Text.Encoding.Default)
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            ' BtnAutomatik runs without picking a client: the clients come from
            ' Automatik_Mandanten.ini and the sections from Automatik.ini.
            C(Of Button)(f, "BtnAutomatik").PerformClick()
            Assert.Equal({"Daten wurden bereitgestellt."}, m.Texte)
        End Using

        Assert.Equal({"1000_Saldenliste_Sachkonten.csv", "1000_Stamm_Sachkonten.csv"}, Directory.GetFiles(Jahr).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x))
        ' Client 2000 has no row in the path table, so its files go into the standard folder under
        ' the working directory, under its single fiscal year.
        Dim standard = Path.Combine(Arbeit, "Daten", "DesktopToolbox", "Exporttoolbox", "0", "01.07.2024 - 30.06.2025")
        Assert.Equal({"2000_Saldenliste_Sachkonten.csv", "2000_Stamm_Sachkonten.csv"}, Directory.GetFiles(standard).Select(AddressOf Path.GetFileName).OrderBy(Function(x) x))
        ' Trace: 5 plus 1 minus 0 gives the balance 6.
        Assert.StartsWith("2000;1800;""Bank 2"";5;1;0;6;", File.ReadAllLines(Path.Combine(standard, "2000_Saldenliste_Sachkonten.csv"))(1))
    End Sub

    <Fact>
    Public Sub Neu_SetztDieAuswahlZurueck()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            MandantWaehlen(f)
            Ankreuzen(f, "ChkBoxSachkonten")
            C(Of ToolStripButton)(f, "NeuToolStripButton").PerformClick()
            Assert.False(C(Of CheckBox)(f, "ChkBoxFibu").Checked)
            Assert.False(C(Of CheckBox)(f, "ChkBoxSachkonten").Checked)
            Assert.Empty(C(Of ComboBox)(f, "CmbWj").Items)
            Assert.True(C(Of ComboBox)(f, "CbxMandantNr").Enabled)
            Assert.False(C(Of Button)(f, "BtnAktionen").Enabled)
            ' the next client can be picked
            C(Of ComboBox)(f, "CbxMandantNr").SelectedIndex = 1
            Assert.Equal("2000", C(Of Label)(f, "LblMandantNr").Text)
            Assert.Equal({"01.07.2024 - 30.06.2025"}, C(Of ComboBox)(f, "CmbWj").Items.Cast(Of String))
            Assert.Empty(m.Texte)
        End Using
    End Sub

    ''' <summary>After Neu the same client again: its fiscal years are listed and it exports.</summary>
    <Fact>
    Public Sub Neu_DerselbeMandantWieder()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            MandantWaehlen(f)
            C(Of ToolStripButton)(f, "NeuToolStripButton").PerformClick()
            MandantWaehlen(f)
            ' Picking the same client again must fill the year list again; an empty list would
            ' leave nothing to export.
            Assert.Equal({"01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023"}, C(Of ComboBox)(f, "CmbWj").Items.Cast(Of String))
            Ankreuzen(f, "ChkBoxSachkonten", "ChkExportCsv")
            C(Of Button)(f, "BtnAktionen").PerformClick()
            Assert.Equal({"Daten wurden bereitgestellt."}, m.Texte)
        End Using
        Assert.Equal({"1000_Stamm_Sachkonten.csv"}, Directory.GetFiles(Jahr).Select(AddressOf Path.GetFileName))
        Assert.Equal({"1200", "8400"}, Lesen("1000_Stamm_Sachkonten.csv").Skip(1).Select(Function(z) z.Split(";"c)(1)))
    End Sub

    ''' <summary>Extras, Einstellungen starts the administration exe from the current folder.</summary>
    <Fact>
    Public Sub Einstellungen_StartetDieAdministration()
        ' Both files are copied because the menu entry starts the exe from the current folder,
        ' which is Arbeit.
        For Each d In {"TelroVo.Toolbox.DesktopTools.Administration.exe", "TelroVo.Toolbox.DesktopTools.Parameter.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, d), Path.Combine(Arbeit, d))
        Next
        Dim exe = Path.Combine(Arbeit, "TelroVo.Toolbox.DesktopTools.Administration.exe")
        Dim gestartet As Integer = 0
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            C(Of ToolStripMenuItem)(f, "EinstellungenToolStripMenuItem").PerformClick()
            ' Polls for up to 20 seconds. DoEvents keeps the Meldungen timer running, so an error
            ' box would be caught rather than block the loop.
            Dim bis = Date.Now.AddSeconds(20)
            Do While gestartet = 0 AndAlso Date.Now < bis
                Threading.Thread.Sleep(200)
                Application.DoEvents()
                gestartet = Prozess(exe)
            Loop
            Assert.Empty(m.Texte)
        End Using
        Assert.NotEqual(0, gestartet)
        ' still running (the form is up) two seconds later
        Threading.Thread.Sleep(2000)
        ' The same process id two seconds later shows the started program stayed open.
        Assert.Equal(gestartet, Prozess(exe))
        Process.GetProcessById(gestartet).Kill()
    End Sub

    ''' <summary>Id of the process whose command line names exe (Linux /proc), else 0.</summary>
    Private Shared Function Prozess(exe As String) As Integer
        ' Each numeric folder in /proc is a process id. Its cmdline file holds the arguments
        ' separated by NUL characters, which become spaces so the path can be matched.
        For Each d In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Not Integer.TryParse(Path.GetFileName(d), id) Then Continue For
            Try
                ' A process can end between listing and reading, so read errors are caught and
                ' that folder is skipped.
                If File.ReadAllText(Path.Combine(d, "cmdline")).Replace(vbNullChar, " ").Contains(exe) Then Return id
            Catch ex As Exception
            End Try
        Next
        Return 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The current directory is moved out of Arbeit before the folder is deleted, and the
        ' user's path file is restored or removed.
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        If PfadDateiAlt IsNot Nothing Then File.WriteAllBytes(PfadDatei, PfadDateiAlt) Else File.Delete(PfadDatei)
        Directory.Delete(Arbeit, True)
    End Sub
End Class
