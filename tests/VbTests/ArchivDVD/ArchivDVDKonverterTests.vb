Imports System.Text
Imports System.Windows.Forms
Imports HauptForm = ArchivDVDKonverter.Form1

''' <summary>
''' 009: the Archiv-DVD-Konverter main form (Form1) run as a user does on a small Torderel archive
''' DVD (two clients, one year each: mandantendaten.csv, index.xml, Sachkonten, Buchungen, MVZ):
''' Analyse, new client numbers and Konvertieren into ADDISON files (and AKTE), the settings form,
''' Exit and About. The chart table skr.ini lies beside the program
''' (Application.StartupPath\DesktopToolbox\Config).
''' </summary>
Public Class ArchivDVDKonverterTests
    Implements IDisposable

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "VbTests009_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Archiv As String = Path.Combine(Arbeit, "in", "Archiv")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "out")
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    Private ReadOnly ProgrammConfig As String = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config")
    Private ReadOnly Dokumente As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox")
    Private ReadOnly Gesichert As New Dictionary(Of String, Byte())
    Private ReadOnly ProgrammOrdnerNeu As Boolean = Not Directory.Exists(Path.Combine(Application.StartupPath, "DesktopToolbox"))

    Public Sub New()
        Dim daten = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ArchivDVD")
        For Each datei In Directory.GetFiles(Path.Combine(daten, "Archiv"), "*", SearchOption.AllDirectories)
            Dim ziel = Path.Combine(Archiv, datei.Substring(Path.Combine(daten, "Archiv").Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(ziel))
            File.Copy(datei, ziel)
        Next
        Directory.CreateDirectory(Export)
        Directory.CreateDirectory(Config)
        Directory.SetCurrentDirectory(Arbeit)

        Directory.CreateDirectory(Path.Combine(ProgrammConfig, "KrUmleitung", "Standard"))
        File.Copy(Path.Combine(daten, "skr.ini"), Path.Combine(ProgrammConfig, "skr.ini"), True)

        Directory.CreateDirectory(Dokumente)
        For Each name In {"konverter.json", "PfadangabenArchivDVDKonverter.ini"}
            Dim datei = Path.Combine(Dokumente, name)
            If File.Exists(datei) Then Gesichert(datei) = File.ReadAllBytes(datei)
            File.Delete(datei)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        For Each name In {"konverter.json", "PfadangabenArchivDVDKonverter.ini"}
            Dim datei = Path.Combine(Dokumente, name)
            If Gesichert.ContainsKey(datei) Then File.WriteAllBytes(datei, Gesichert(datei)) Else File.Delete(datei)
        Next
        If ProgrammOrdnerNeu Then Directory.Delete(Path.Combine(Application.StartupPath, "DesktopToolbox"), True)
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
        Return m.Texte.Where(Function(t) Not t.Contains("Ausgabeverzeichnis") AndAlso Not t.Contains("Ermittlung der .exe")).ToArray()
    End Function

    Private Shared Function B64(s As String) As String
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    ''' <summary>
    ''' Types the archive folder into the import box and presses Analyse.
    ''' </summary>
    Private Sub Analysieren(f As HauptForm)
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
            Assert.Equal(2, liste.Rows.Count)
            Assert.Equal({"Muster GmbH", "Beispiel KG"}, liste.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Name1").Value)).OrderByDescending(Function(n) n).ToArray())

            Dim bearbeiten = Meldungen.Feld(Of DataGridView)(f, "dgvBearbeiten")
            Assert.Equal(2, bearbeiten.Rows.Count)
            Assert.Equal({100L, 200L}, bearbeiten.Rows.Cast(Of DataGridViewRow).Select(Function(r) CLng(r.Cells(1).Value)).OrderBy(Function(n) n).ToArray())
            ' The new client number is the input column.
            Assert.Equal(Drawing.Color.LightYellow, bearbeiten.Columns(2).DefaultCellStyle.BackColor)
            Assert.Equal("2", Meldungen.Feld(Of Label)(f, "LblStatJahre").Text)
            Assert.True(Meldungen.Feld(Of Button)(f, "BtnAktion").Enabled)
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
                zeile.Cells(2).Value = CLng(zeile.Cells(1).Value) + 5000
            Next
            Meldungen.Feld(Of Button)(f, "BtnAktion").PerformClick()
            Application.DoEvents()
            File.WriteAllLines("/tmp/009_meld.txt", Fehler(m))
            Assert.Equal(New String() {}, Fehler(m))
        End Using

        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        File.WriteAllLines("/tmp/009_out.txt", Directory.GetFiles(Export, "*", SearchOption.AllDirectories).Concat(zeilen))
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5100;") AndAlso z.Contains(";1200;") AndAlso z.Contains(";8400;"))
        Assert.Contains(zeilen, Function(z) z.StartsWith("K;5100;") AndAlso z.Contains(";1200;""Bank"""))
        Assert.True(File.Exists(Path.Combine(Export, "1000", "100", "Fibu", "01012024", "Saldenliste.csv")))
        zeilen = File.ReadAllLines(Path.Combine(Export, "1000", "200", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;5200;") AndAlso z.Contains(";4930;"))
    End Sub

End Class
