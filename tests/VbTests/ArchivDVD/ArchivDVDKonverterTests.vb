' Drives the converter's main form and its settings form through their named controls, as a user
' would, against a copy of a sample archive. Each test gets its own temp work folder: the
' constructor copies the archive there, creates out and Config, makes the folder the current
' directory, puts skr.ini beside the program and moves aside two per-user files in Documents.
' Dispose undoes all of this. A test opens a Meldungen scope together with a form, calls Show and
' DoEvents, and usually runs Analysieren before pressing BtnAktion. It then expects Fehler to
' return nothing and checks the files written under Export.
Imports System.Text
Imports System.Windows.Forms
Imports HauptForm = ArchivDVDKonverter.Form1

''' <summary>
''' The Archiv-DVD-Konverter main form (Form1) run as a user does on a small archive DVD: two
''' Torderel clients (one year each: mandantendaten.csv, index.xml, Sachkonten, Buchungen, MVZ,
''' a receipt), one Eurodata client (stammdaten.csv, susa, journal), one Agenda client (agc_man,
''' AGF_* files) and one Simba client (client list at the top; index.xml naming its *.ASC files, as
''' on the DVD; kontenplan.asc):
''' Analyse, new client numbers and Konvertieren into ADDISON files (and AKTE), the settings form,
''' Exit and About. The chart table skr.ini lies beside the program
''' (Application.StartupPath\DesktopToolbox\Config).
''' </summary>
Public Class ArchivDVDKonverterTests
    Implements IDisposable

    ''' <summary>
    ''' Kept so Dispose can restore the current directory that the constructor changes.
    ''' </summary>
    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' The GUID makes the folder unique, and xUnit creates a new class instance for each test, so
    ''' tests never share an archive or output folder.
    ''' </summary>
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "ArchivDVDKonverter_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Archiv As String = Path.Combine(Arbeit, "in", "Archiv")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "out")
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    ''' <summary>
    ''' Unlike the temp folders, this folder beside the executable outlives the test; the
    ''' constructor overwrites skr.ini in it on every run.
    ''' </summary>
    Private ReadOnly ProgrammConfig As String = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config")
    Private ReadOnly Dokumente As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox")
    ''' <summary>
    ''' Keyed by full path, it holds the original bytes of the per-user files the constructor
    ''' deletes, so Dispose can write them back.
    ''' </summary>
    Private ReadOnly Gesichert As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Field initializers run before the constructor body creates this folder, so the flag is true
    ''' only when the folder did not exist beforehand. Only then does Dispose delete the whole tree.
    ''' </summary>
    Private ReadOnly ProgrammOrdnerNeu As Boolean = Not Directory.Exists(Path.Combine(Application.StartupPath, "DesktopToolbox"))

    Public Sub New()
        Dim daten = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ArchivDVD")
        ' Length + 1 also drops the separator, so daten\Archiv\1000_100\2024\Belege\Beleg_1.pdf
        ' lands at Archiv\1000_100\2024\Belege\Beleg_1.pdf.
        For Each datei In Directory.GetFiles(Path.Combine(daten, "Archiv"), "*", SearchOption.AllDirectories)
            Dim ziel = Path.Combine(Archiv, datei.Substring(Path.Combine(daten, "Archiv").Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(ziel))
            File.Copy(datei, ziel)
        Next
        Directory.CreateDirectory(Export)
        Directory.CreateDirectory(Config)
        ' After this the Config folder written by the tests is the one under the work folder.
        Directory.SetCurrentDirectory(Arbeit)

        Directory.CreateDirectory(ProgrammConfig)
        ' Overwrite is on because the file remains from earlier runs.
        File.Copy(Path.Combine(daten, "skr.ini"), Path.Combine(ProgrammConfig, "skr.ini"), True)

        Directory.CreateDirectory(Dokumente)
        For Each name In {"konverter.json", "PfadangabenArchivDVDKonverter.ini"}
            Dim datei = Path.Combine(Dokumente, name)
            ' Saving first and then deleting means each test starts with no saved paths or
            ' converter settings; File.Delete does nothing when the file is missing.
            If File.Exists(datei) Then Gesichert(datei) = File.ReadAllBytes(datei)
            File.Delete(datei)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        For Each name In {"konverter.json", "PfadangabenArchivDVDKonverter.ini"}
            Dim datei = Path.Combine(Dokumente, name)
            ' A file a test created where none existed before is deleted rather than left behind.
            If Gesichert.ContainsKey(datei) Then File.WriteAllBytes(datei, Gesichert(datei)) Else File.Delete(datei)
        Next
        If ProgrammOrdnerNeu Then Directory.Delete(Path.Combine(Application.StartupPath, "DesktopToolbox"), True)
        ' An IOException, for example from a file still held open, is ignored and the temp folder
        ' is left in place.
        Try
            Directory.Delete(Arbeit, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' The messages the test machine gives on every start (no ADDISON registry entry, a host
    ''' that is not ArchivDVDKonverter.exe); any other message is a fault.
    ''' </summary>
    Private Shared Function Fehler(m As Meldungen) As String()
        ' Drops every text containing either substring; the tests expect what remains to be an
        ' empty array.
        Return m.Texte.Where(Function(t) Not t.Contains("Ausgabeverzeichnis") AndAlso Not t.Contains("Ermittlung der .exe")).ToArray()
    End Function

    Private Shared Function B64(s As String) As String
        ' Uses Encoding.Default, so expected licence lines match those written to Lizenz.tko with
        ' the same encoding.
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    ''' <summary>
    ''' Types the archive folder into the import box and presses Analyse.
    ''' </summary>
    Private Sub Analysieren(f As HauptForm)
        ' Both paths must be set before the click. DoEvents then lets queued UI work finish before
        ' the caller asserts.
        Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtImportPath").Text = Archiv
        Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtExportPath").Text = Export
        Meldungen.Feld(Of ToolStripButton)(f, "QuickImportToolStripButton").PerformClick()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub Analyse_FuelltMandantenlisteUndBearbeitung()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Analysieren(f)
            Assert.Equal(New String() {}, Fehler(m))

            Dim liste = Meldungen.Feld(Of DataGridView)(f, "dgvMandantenListe")
            ' One row per client: two from the first format plus one each from the other three
            ' providers.
            Assert.Equal(5, liste.Rows.Count)
            Assert.Equal({"Agenda Handel GmbH", "Beispiel KG", "Eurodata Bäckerei GmbH", "Muster GmbH", "Simba Muster GmbH"}, liste.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name1").Value)).OrderBy(Function(n) n).ToArray())

            Dim bearbeiten = Meldungen.Feld(Of DataGridView)(f, "dgvBearbeiten")
            Assert.Equal(5, bearbeiten.Rows.Count)
            ' Column 1 holds the old client number; sorted, the five are 42, 100, 200, 1001 and
            ' 3003.
            Assert.Equal({42L, 100L, 200L, 1001L, 3003L}, bearbeiten.Rows.Cast(Of DataGridViewRow).Select(Function(r) CLng(r.Cells(1).Value)).OrderBy(Function(n) n).ToArray())
            ' The new client number is the input column.
            Assert.Equal(Drawing.Color.LightYellow, bearbeiten.Columns(2).DefaultCellStyle.BackColor)
            Assert.Equal("5", Meldungen.Feld(Of Label)(f, "LblStatJahre").Text)
            Assert.True(Meldungen.Feld(Of Button)(f, "BtnAktion").Enabled)
            ' Once the analysis has run, the import path is locked.
            Assert.False(Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtImportPath").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Konvertieren_NachAddison()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Analysieren(f)
            Dim bearbeiten = Meldungen.Feld(Of DataGridView)(f, "dgvBearbeiten")
            For Each zeile As DataGridViewRow In bearbeiten.Rows
                ' The new number is the old one plus 5000: 100 becomes 5100, 200 becomes 5200,
                ' 1001 becomes 6001, 3003 becomes 8003 and 42 becomes 5042. These are the numbers
                ' checked in the files below.
                zeile.Cells(2).Value = CLng(zeile.Cells(1).Value) + 5000
            Next
            Meldungen.Feld(Of Button)(f, "BtnAktion").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using

        ' The two clients of the first format are written under the archive's 1000\100 and
        ' 1000\200 folders, while the other providers' clients are written under their new
        ' numbers.
        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        ' B lines are postings and K lines accounts; the account name stays quoted.
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5100;") AndAlso z.Contains(";1200;") AndAlso z.Contains(";8400;"))
        Assert.Contains(zeilen, Function(z) z.StartsWith("K;5100;") AndAlso z.Contains(";1200;""Bank"""))
        Assert.True(File.Exists(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Saldenliste.csv")))
        ' The receipt is linked and copied; the archive keeps it.
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5100;") AndAlso z.Contains(";Beleg_1.pdf;"))
        Assert.True(File.Exists(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Beleg_1.pdf")))
        Assert.True(File.Exists(Path.Combine(Archiv, "1000_100", "2024", "Belege", "Beleg_1.pdf")))
        zeilen = File.ReadAllLines(Path.Combine(Export, "1000", "200", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5200;") AndAlso z.Contains(";4930;"))
        ' The Eurodata, Agenda and Simba clients are read by their own providers and written under
        ' their new numbers.
        zeilen = File.ReadAllLines(Path.Combine(Export, "6001", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;6001;") AndAlso z.Contains(";8400;"))
        zeilen = File.ReadAllLines(Path.Combine(Export, "8003", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;8003;") AndAlso z.Contains(";10000;"))
        zeilen = File.ReadAllLines(Path.Combine(Export, "5042", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5042;") AndAlso z.Contains(";10001;"))
    End Sub

    <Fact>
    Public Sub Konvertieren_EingegebeneMandantennummer()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Analysieren(f)
            ' The user types the new number of client 100 into its yellow cell.
            Dim bearbeiten = Meldungen.Feld(Of DataGridView)(f, "dgvBearbeiten")
            ' Unlike setting Value directly, this goes through the cell editor: select the cell of
            ' old client 100, open the editor with its text selected, replace the text and commit.
            bearbeiten.CurrentCell = bearbeiten.Rows.Cast(Of DataGridViewRow).Single(Function(r) CLng(r.Cells(1).Value) = 100).Cells(2)
            Assert.True(bearbeiten.BeginEdit(True))
            bearbeiten.EditingControl.Text = "7100"
            Assert.True(bearbeiten.EndEdit())
            Meldungen.Feld(Of Button)(f, "BtnAktion").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        ' Below the header every posting carries the typed number.
        Assert.Equal({"MANDANT", "7100"}, zeilen.Where(Function(z) z.StartsWith("B;")).Select(Function(z) z.Split(";"c)(1)).Distinct().ToArray())
    End Sub

    <Fact>
    Public Sub Konvertieren_MitKontenrahmenwechselUndNachAkte()
        ' The client's own redirect table, named in its row of the list, lies in Config\KrUmleitung.
        Directory.CreateDirectory(Path.Combine(Config, "KrUmleitung"))
        ' Each line maps an old account to a new one, for example 1200 to 1800 and 8400 to 4400.
        File.WriteAllLines(Path.Combine(Config, "KrUmleitung", "umleitung100.csv"), {"1200;1800", "1400;1410", "8400;4400"}, Encoding.Default)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Analysieren(f)
            Dim bearbeiten = Meldungen.Feld(Of DataGridView)(f, "dgvBearbeiten")
            For Each zeile As DataGridViewRow In bearbeiten.Rows
                ' Only the row of old client 100 names the redirect file, so client 200 keeps its
                ' accounts.
                If CLng(zeile.Cells(1).Value) = 100 Then zeile.Cells("Path_Umleitung").Value = "umleitung100.csv"
            Next
            Meldungen.Feld(Of ComboBox)(f, "CbxAusgabeformat").SelectedIndex = 1
            ' With this output format selected, document storage cannot be chosen.
            Assert.False(Meldungen.Feld(Of ComboBox)(f, "CbxDokumentenAblage").Enabled)
            Meldungen.Feld(Of Button)(f, "BtnAktion").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using

        Dim mta = Directory.GetFiles(Path.Combine(Export, "1000", "100", "Fibu", "01012024"), "Buchung_Meta_*.mta").Single()
        ' The .mta file is read as ISO-8859-15 rather than Encoding.Default.
        Dim text = File.ReadAllText(mta, Encoding.GetEncoding("ISO-8859-15"))
        ' The redirect applies to client 100 only.
        Assert.Contains("1800", text)
        ' After the redirect, no 1200 is left in client 100's meta file.
        Assert.DoesNotContain("1200", text)
        Assert.Contains("4930", File.ReadAllText(Directory.GetFiles(Path.Combine(Export, "1000", "200", "Fibu", "01012024"), "Buchung_Meta_*.mta").Single(), Encoding.GetEncoding("ISO-8859-15")))
        ' With this output format no import CSV is written.
        Assert.False(File.Exists(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Addisonimport.csv")))
    End Sub

    <Fact>
    Public Sub Konvertieren_BelegeVerschieben()
        ' Saved setting "Dokumente bewegen" = Verschieben (line 5).
        File.WriteAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"),
                           {"[Einstellungen]", "0", "0", "0", "0", "1", "0", "0", "", "[Skipkonten]", "True", "False", "", "[Pruefen]", "False", "False"}, Encoding.Default)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            ' The saved "1" is read as the index of Verschieben as soon as the form opens, before
            ' any analysis.
            Assert.Equal("Verschieben", Meldungen.Feld(Of ComboBox)(f, "cbxDokumenteBewegen").SelectedItem)
            Analysieren(f)
            Meldungen.Feld(Of Button)(f, "BtnAktion").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        ' Moving, unlike the copy in Konvertieren_NachAddison, leaves the receipt in the output
        ' and removes it from the archive.
        Assert.True(File.Exists(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Beleg_1.pdf")))
        Assert.False(File.Exists(Path.Combine(Archiv, "1000_100", "2024", "Belege", "Beleg_1.pdf")))
    End Sub

    <Fact>
    Public Sub Einstellungen_LadenUndSpeichern()
        ' Each licence line is Base64 on its own: customer number, two name lines, street, then
        ' postcode and town.
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64), Encoding.Default)
        File.WriteAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"),
                           {"[Einstellungen]", "0", "0", "0", "1", "1", "0", "0", "", "[Skipkonten]", "True", "True", "", "[Pruefen]", "False", "False"}, Encoding.Default)

        Using m As New Meldungen, a As New ArchivDVDKonverter.AdministrationForm
            a.Show()
            Application.DoEvents()
            ' Opening with both files present raises no message at all.
            Assert.Empty(m.Texte)
            Assert.Equal("Steuerberatung", Meldungen.Feld(Of TextBox)(a, "TxtName2").Text)
            Assert.Equal("SBA", Meldungen.Feld(Of ComboBox)(a, "CbxDokumentenAblage").SelectedItem)
            Assert.Equal("Verschieben", Meldungen.Feld(Of ComboBox)(a, "cbxDokumenteBewegen").SelectedItem)
            Assert.True(Meldungen.Feld(Of CheckBox)(a, "ChkSkipSusaSach").Checked)
            ' The chart table from skr.ini fills 14 rows.
            Assert.Equal(14, Meldungen.Feld(Of DataGridView)(a, "DgvSkr").Rows.Count)
            ' Without Config\Administration.ini the licence holder stays locked.
            Assert.False(Meldungen.Feld(Of GroupBox)(a, "GroupBoxLizenz").Enabled)

            ' Three changes: moving back to index 0, the second skip flag off and a new second
            ' name line.
            Meldungen.Feld(Of ComboBox)(a, "cbxDokumenteBewegen").SelectedIndex = 0
            Meldungen.Feld(Of CheckBox)(a, "ChkSkipSusaSach").Checked = False
            Meldungen.Feld(Of TextBox)(a, "TxtName2").Text = "Steuerkanzlei Süd"
            Meldungen.Feld(Of ToolStripButton)(a, "SpeichernToolStripButton").PerformClick()
            Assert.Contains(m.Texte, Function(t) t.Contains("Neustart"))
        End Using

        Assert.Equal({"[Einstellungen]", "0", "0", "0", "1", "0", "0", "0", "", "[Skipkonten]", "True", "False", "", "[Pruefen]", "False", "False"},
                     File.ReadAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"), Encoding.Default))
        ' The licence file is only written where Config\Administration.ini exists.
        Assert.Equal(B64("Steuerberatung"), File.ReadAllLines(Path.Combine(Config, "Lizenz.tko"))(2))

        ' The main form takes its defaults from the saved settings.
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Assert.Equal(1, Meldungen.Feld(Of ComboBox)(f, "CbxDokumentenAblage").SelectedIndex)
            Assert.Equal(0, Meldungen.Feld(Of ComboBox)(f, "cbxDokumenteBewegen").SelectedIndex)
        End Using
    End Sub

    ''' <summary>
    ''' The first save, before Lizenz.tko or the settings file exist, writes the settings without
    ''' asking about write-protected files.
    ''' </summary>
    <Fact>
    Public Sub Einstellungen_ErstesSpeichern()
        Using m As New Meldungen, a As New ArchivDVDKonverter.AdministrationForm
            a.Show()
            Application.DoEvents()
            ' The messages raised while opening are cleared, so only those from the save are
            ' compared.
            m.Texte.Clear()
            Meldungen.Feld(Of ComboBox)(a, "CbxDokumentenAblage").SelectedIndex = 1
            Meldungen.Feld(Of ToolStripButton)(a, "SpeichernToolStripButton").PerformClick()
            Assert.Equal({"Die Änderungen werden erst nach einem Neustart wirksam."}, m.Texte)
        End Using

        ' Index 4 holds the storage choice just set to 1.
        Assert.Equal("1", File.ReadAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"), Encoding.Default)(4))
    End Sub

    <Fact>
    Public Sub Beenden_SpeichertPfade_Info()
        ' The licence file gives the About form its data.
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64), Encoding.Default)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtImportPath").Text = Archiv
            Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtExportPath").Text = Export

            Meldungen.Feld(Of ToolStripMenuItem)(f, "InfoÜberToolStripMenuItem").PerformClick()
            Application.DoEvents()
            ' The About form is found among the open forms by its type name.
            Dim info = Application.OpenForms.Cast(Of Form).Single(Function(x) x.GetType().Name = "AboutForm")
            Assert.Equal("4711", Meldungen.Feld(Of TextBox)(info, "TxtKundenNummer").Text)
            Assert.Equal("12345 Berlin", Meldungen.Feld(Of TextBox)(info, "TxtPlzOrt").Text)
            info.Close()

            ' Exit disposes the form and saves the import path, then the export path, one per
            ' line.
            Meldungen.Feld(Of ToolStripMenuItem)(f, "BeendenToolStripMenuItem").PerformClick()
            Application.DoEvents()
            Assert.True(f.IsDisposed)
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Assert.Equal({Archiv, Export}, File.ReadAllLines(Path.Combine(Dokumente, "PfadangabenArchivDVDKonverter.ini"), Encoding.Default))
        ' A new start shows the paths chosen before.
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Assert.Equal(Archiv, Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtImportPath").Text)
            Assert.Equal(Export, Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtExportPath").Text)
            Assert.Equal(New String() {}, Fehler(m))
        End Using
    End Sub

    <Fact>
    Public Sub Umgebung_AkteWaehltAkteAusgabe()
        ' -Env:akte: the AKTE data folder from the registry (WACDATEN) gives the output format AKTE.
        Const schluessel As String = "HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations"
        ' The old value is kept so the finally block can restore it; writing under HKLM needs
        ' administrator rights.
        Dim alt = Microsoft.Win32.Registry.GetValue(schluessel, "WACDATEN", Nothing)
        Dim akte = Path.Combine(Arbeit, "Akte")
        Directory.CreateDirectory(akte)
        Microsoft.Win32.Registry.SetValue(schluessel, "WACDATEN", akte)
        ' SBA saved as document storage, which AKTE does not take.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"),
                           {"[Einstellungen]", "0", "0", "0", "1", "0", "0", "0", "", "[Skipkonten]", "False", "False", "", "[Pruefen]", "False", "False"}, Encoding.Default)
        Try
            ' Umgebung is set before Show, so it takes effect while the form starts.
            Using m As New Meldungen, f As New HauptForm With {.Umgebung = "akte"}
                f.Show()
                Application.DoEvents()
                Assert.Equal(New String() {}, Fehler(m))
                ' The export folder is taken from the registry folder, so no message about the
                ' output directory appears.
                Assert.Empty(m.Texte.Where(Function(t) t.Contains("Ausgabeverzeichnis")))
                Assert.Equal("AKTE - DALTETEC", Meldungen.Feld(Of ComboBox)(f, "CbxAusgabeformat").SelectedItem)
                Assert.False(Meldungen.Feld(Of ComboBox)(f, "CbxDokumentenAblage").Enabled)
                Assert.Equal("Filesystem", Meldungen.Feld(Of ComboBox)(f, "CbxDokumentenAblage").SelectedItem)
                ' The export path is built as the registry folder plus
                ' Daten\DesktopToolbox\ArchivKonverter.
                Assert.Equal(Path.Combine(akte, "Daten", "DesktopToolbox", "ArchivKonverter"), Meldungen.Feld(Of ToolStripTextBox)(f, "TsTxtExportPath").Text)
            End Using
        Finally
            If alt IsNot Nothing Then
                Microsoft.Win32.Registry.SetValue(schluessel, "WACDATEN", alt)
            Else
                ' If there was no old value, the one the test wrote is deleted; the
                ' null-conditional call and the False argument mean a missing key or value raises
                ' no error.
                Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", True)
                    key?.DeleteValue("WACDATEN", False)
                End Using
            End If
        End Try
    End Sub

End Class
