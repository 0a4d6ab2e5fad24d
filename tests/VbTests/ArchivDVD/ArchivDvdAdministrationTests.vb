' Runs the Archiv-DVD administration form against a throw-away working folder and checks a full
' load-and-save round trip. The constructor makes that folder the current directory, so the form
' finds Config there. It also backs up the user's real paths file, because the test overwrites it.
' The test writes every input file before the form is created. It then checks the loaded controls
' and the admin-only locks, changes one combo and saves. Finally it decodes the written files line
' by line. Dispose restores the current directory and the paths file, and removes the folder.
Imports System.Text
Imports System.Windows.Forms
Imports ArchivAdminForm = TelroVo.Toolbox.ArchivDVDKonverter.Administration.Form1

''' <summary>
''' The Archiv-DVD administration form loads Lizenz.tko, EinstellungenArchivDVDKonverter.ini
''' (Base64 lines) and skr.ini from &lt;cwd&gt;\Config and PfadangabenArchivDVDKonverter.ini from
''' Documents\DesktopToolbox, and Speichern writes them back. No Config\Administration.ini: the
''' admin parts stay locked.
''' </summary>
Public Class ArchivDvdAdministrationTests
    Implements IDisposable

    ''' <summary>
    ''' Captured before the constructor changes the current directory, so Dispose can go back to it.
    ''' </summary>
    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' A GUID in "N" format gives each test run its own folder under the temp path.
    ''' </summary>
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "ArchivDvdAdministration_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    ''' <summary>
    ''' This file lies in the real Documents folder, outside the working folder, so its old content
    ''' is kept in PfadDateiAlt.
    ''' </summary>
    Private ReadOnly PfadDatei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox", "PfadangabenArchivDVDKonverter.ini")
    ''' <summary>
    ''' Stays Nothing when no paths file existed; Dispose then deletes the file the test created.
    ''' </summary>
    Private ReadOnly PfadDateiAlt As Byte()

    Public Sub New()
        Directory.CreateDirectory(Config)
        ' Config is created first, so that the form finds Config relative to the current directory
        ' as soon as it loads.
        Directory.SetCurrentDirectory(Arbeit)
        Directory.CreateDirectory(Path.GetDirectoryName(PfadDatei))
        If File.Exists(PfadDatei) Then PfadDateiAlt = File.ReadAllBytes(PfadDatei)
    End Sub

    ''' <summary>
    ''' Inverse of Klar; both use Encoding.Default, so text survives the round trip byte for byte.
    ''' </summary>
    Private Shared Function B64(s As String) As String
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    Private Shared Function Klar(s As String) As String
        Return Encoding.Default.GetString(Convert.FromBase64String(s))
    End Function

    <Fact>
    Public Sub Speichern_SchreibtGeladeneEinstellungenZurueck()
        ' Five Base64 lines; index 3 ("Hauptstr. 1") is read back after saving.
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64))
        ' 49 values; 13 = verschlüsselt speichern, 15 = encoding index, 16-18 = client and fiscal year.
        Dim werte = Enumerable.Repeat("0", 49).ToArray()
        ' 40, 44 and 45 = Aufbereitung, OP-Verwaltung and Speichern (combo indexes).
        For Each i In {0, 6, 9, 12, 13, 29, 31, 34, 37, 40, 44, 45}
            ' Slot 13 = "1" selects encrypted saving, which keeps the written settings in Base64.
            werte(i) = "1"
        Next
        ' Slot 15 = "6" should show as SelectedIndex 6 of CbxFormatEncoding, and slot 16 should
        ' fill TxtMandant.
        werte(15) = "6" : werte(16) = "10001" : werte(17) = "01.01.2024" : werte(18) = "31.12.2024"
        ' Base64 is pure ASCII, so writing in the default encoding and reading back with
        ' Encoding.Default give the same text.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"), werte.Select(AddressOf B64))
        ' A header plus one data row; the array is kept so the file can be compared line for line
        ' after saving.
        Dim skr = {
            "Skr;FordLL;VerbLL;SvSach;SvDeb;SvKred;Verrechkto;DiffSachkto;DiffDebkto;DiffKredkto;AltSvSach1;AltSvDeb1;AltSvKred1;SachktoVon;SachktoBis;DebitorVon;DebitorBis;KreditorVon;KreditorBis;OpDebitoren;OpKreditoren;OpSachkonten;AltSvSach2;AltSvDeb2;AltSvKred2;Sachkto 4;Sachkto 5;Sachkto 6;Sachkto 7;Sachkto 8;Sachkto 9;Sachkto 10",
            "4;1200;3300;9000;9008;9009;1460;9990;9991;9992;9000;9008;9009;0001;9999;10000;69999;70000;99999;1210;3310;1590;9001;9002;9003;1;10;100;1000;10000;100000;1000000"}.Select(AddressOf B64).ToArray()
        File.WriteAllLines(Path.Combine(Config, "skr.ini"), skr)
        ' The paths file is plain text: import path first, export path second.
        File.WriteAllLines(PfadDatei, {Path.Combine(Arbeit, "DVD"), Path.Combine(Arbeit, "Export")}, Encoding.Default)

        ' Using disposes the form before m, after the save has run inside the block.
        Using m As New Meldungen, f As New ArchivAdminForm
            f.Show()
            ' Lets the form's load and show handlers finish before the controls are read.
            Application.DoEvents()
            Assert.Empty(m.Texte)
            Assert.Equal("Muster GmbH", Meldungen.Feld(Of TextBox)(f, "TxtName1").Text)
            Assert.Equal("10001", Meldungen.Feld(Of TextBox)(f, "TxtMandant").Text)
            Assert.Equal(6, Meldungen.Feld(Of ComboBox)(f, "CbxFormatEncoding").SelectedIndex)
            Assert.Equal(Path.Combine(Arbeit, "DVD"), Meldungen.Feld(Of TextBox)(f, "TxtPathImport").Text)
            ' The empty new-row of the grid is excluded, so the single data row of skr.ini counts
            ' as 1.
            Assert.Equal(1, Meldungen.Feld(Of DataGridView)(f, "DgvSkr").Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' Without Config\Administration.ini: licence holder, paths and SKR locked, no helper page.
            Assert.False(Meldungen.Feld(Of GroupBox)(f, "GroupBoxLizenz").Enabled)
            Assert.False(Meldungen.Feld(Of TextBox)(f, "TxtPathExport").Enabled)
            Assert.True(Meldungen.Feld(Of DataGridView)(f, "DgvSkr").ReadOnly)
            Assert.DoesNotContain(Meldungen.Feld(Of TabPage)(f, "TabPageHilfs"), Meldungen.Feld(Of TabControl)(f, "TabControl1").TabPages.Cast(Of TabPage))

            Meldungen.Feld(Of ComboBox)(f, "CbxDokumentenAblage").SelectedIndex = 1
            Meldungen.Feld(Of ToolStripButton)(f, "SpeichernToolStripButton").PerformClick()

            Assert.Contains(m.Texte, Function(t) t.Contains("Neustart"))
        End Using

        ' Index 3 of the licence file is decoded to prove it was written back unchanged.
        Assert.Equal("Hauptstr. 1", Klar(File.ReadAllLines(Path.Combine(Config, "Lizenz.tko"), Encoding.Default)(3)))
        Dim einstellungen = File.ReadAllLines(Path.Combine(Config, "EinstellungenArchivDVDKonverter.ini"), Encoding.Default).Select(AddressOf Klar).ToArray()
        ' All 49 slots must survive; a shorter file would shift every later index.
        Assert.Equal(49, einstellungen.Length)
        Assert.Equal("1", einstellungen(13))
        Assert.Equal({"6", "10001", "01.01.2024", "1"}, {einstellungen(15), einstellungen(16), einstellungen(17), einstellungen(43)})
        Assert.Equal({"1", "1", "1"}, {einstellungen(40), einstellungen(44), einstellungen(45)})
        ' skr.ini is only written in admin mode.
        Assert.Equal(skr, File.ReadAllLines(Path.Combine(Config, "skr.ini"), Encoding.Default))
        ' The export path is locked without admin mode, yet it is still written back as loaded.
        Assert.Equal({Path.Combine(Arbeit, "DVD"), Path.Combine(Arbeit, "Export")}, File.ReadAllLines(PfadDatei, Encoding.Default))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        If PfadDateiAlt IsNot Nothing Then File.WriteAllBytes(PfadDatei, PfadDateiAlt) Else File.Delete(PfadDatei)
        ' Runs after the current directory has moved back, because the process's own current
        ' folder cannot be removed while it is in use.
        Directory.Delete(Arbeit, True)
    End Sub
End Class
