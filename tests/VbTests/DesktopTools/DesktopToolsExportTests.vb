Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports ExportForm = DesktopTools.Form1

''' <summary>
''' 003: the Export-Toolbox form (behind Program's -Key: check) signs in to the ADDISON stand-in
''' with Config\Login.ini, lists the clients, and writes one file per chosen section through 039's
''' AdexportAuslesen. Host data: TestData/DesktopTools/AddisonDaten.json. No Lizenz.tko and no
''' Manuell.ini: the licence leaves every section disabled; the tests tick the sections behind it.
''' </summary>
Public Class DesktopToolsExportTests
    Implements IDisposable

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "VbTests003_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "Export")
    Private ReadOnly Jahr As String = Path.Combine(Arbeit, "Export", "01.01.2024 - 31.12.2024")
    Private ReadOnly PfadDatei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox", "PfadangabenDesktoptools.ini")
    Private ReadOnly PfadDateiAlt As Byte()

    Public Sub New()
        Directory.CreateDirectory(Config)
        Directory.SetCurrentDirectory(Arbeit)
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
        C(Of ComboBox)(f, "CbxMandantNr").SelectedIndex = 0
        C(Of CheckBox)(f, "ChkBoxFibu").Checked = True
        C(Of ComboBox)(f, "CbxPeriode").SelectedItem = "12"
        Application.DoEvents()
    End Sub

    Private Function Lesen(name As String) As String()
        Return File.ReadAllLines(Path.Combine(Jahr, name), Encoding.GetEncoding(1252))
    End Function

    <Fact>
    Public Sub Anmelden_MandantJahrUndPeriodeWaehlen()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            Assert.Empty(m.Texte)
            Assert.Equal("Angemeldet", C(Of ToolStripStatusLabel)(f, "TsLabel2").Text)
            Assert.Equal({"1000 | Muster", "2000 | Zweite"}, C(Of ComboBox)(f, "CbxMandantNr").Items.Cast(Of String))
            ' sections stay locked without licence files
            Assert.False(C(Of CheckBox)(f, "ChkBoxSachkonten").Enabled)

            MandantWaehlen(f)
            Assert.Equal("1000", C(Of Label)(f, "LblMandantNr").Text)
            Assert.Equal(" Muster", C(Of Label)(f, "LblMandantName").Text)
            ' newest fiscal year first
            Assert.Equal({"01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023"}, C(Of ComboBox)(f, "CmbWj").Items.Cast(Of String))
            Assert.Equal("01.01.2024 - 31.12.2024", C(Of Label)(f, "LblWj").Text)
            Assert.Equal("12", C(Of Label)(f, "LblPeriode").Text)
            Assert.False(C(Of ComboBox)(f, "CbxMandantNr").Enabled)
            Assert.True(C(Of Button)(f, "BtnAktionen").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Datenabruf_SchreibtDieGewaehltenAbschnitte()
        Using m As New Meldungen, f As New ExportForm
            f.Show()
            Application.DoEvents()
            MandantWaehlen(f)
            For Each n In {"ChkBoxMandantenStammDaten", "ChkBoxSachkonten", "ChkBoxUnterkonten", "ChkBoxDebitoren", "ChkBoxKreditoren",
                           "ChkBoxKontenblaetterSach", "ChkBoxKontenblaetterDebitoren", "ChkBoxKontenblaetterKreditoren",
                           "ChkBoxSaldenlistenSach", "ChkBoxSaldenlistenDeb", "ChkBoxSaldenlistenKred", "ChkBoxOP", "ChkBoxAusgezifferteOp",
                           "ChkExportCsv"}
                C(Of CheckBox)(f, n).Checked = True
            Next
            C(Of CheckBox)(f, "ChkBoxKost").Checked = True
            C(Of CheckBox)(f, "ChkBoxKost1Stamm").Checked = True
            C(Of CheckBox)(f, "ChkBoxKost2Stamm").Checked = True
            C(Of CheckBox)(f, "ChkBoxLohn").Checked = True
            C(Of CheckBox)(f, "ChkBoxPersStamm").Checked = True
            Application.DoEvents()
            C(Of Button)(f, "BtnAktionen").PerformClick()
            Assert.Equal({"Daten wurden bereitgestellt."}, m.Texte)
        End Using
        For Each d In Directory.GetFiles(Jahr).OrderBy(Function(x) x)
            Console.WriteLine("== " & Path.GetFileName(d))
            For Each z In File.ReadAllLines(d, Encoding.GetEncoding(1252)).Take(4)
                Console.WriteLine(z)
            Next
        Next
        Assert.True(False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        If PfadDateiAlt IsNot Nothing Then File.WriteAllBytes(PfadDatei, PfadDateiAlt) Else File.Delete(PfadDatei)
        Directory.Delete(Arbeit, True)
    End Sub
End Class
