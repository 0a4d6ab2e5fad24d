' Checks the Datenkonverter administration form's reading and writing of its Base64 settings,
' licence and paths files. Each test starts from a working folder that the constructor fills: the
' licence, 49 settings lines in the order of Namen, a plain-text skr.ini and the paths file. The
' save test checks values by their slot in Namen. The error test replaces the settings with text
' that is not Base64. The plain-text test turns encryption off and then opens a second form on the
' same folder. Dispose restores the current directory and the user's paths file, and removes the
' folder.
Imports System.Text
Imports System.Windows.Forms
Imports AdminForm = TelroVo.Toolbox.Datenkonverter.Administration.Form1

''' <summary>
''' The Datenkonverter administration form loads Lizenz.tko, EinstellungenDatenKonverter.ini
''' and skr.ini from &lt;cwd&gt;\Config and the paths file from Documents\DesktopToolbox, and
''' Speichern writes them back. No Config\Administration.ini: the admin parts stay locked.
''' </summary>
Public Class DatenkonverterAdministrationTests
    Implements IDisposable

    ''' <summary>
    ''' The 49 settings names in file order, so a name's index is its line number.
    ''' ExportFormatAddison is 0, VerschluesseltJa 13, VerschluesseltNein 14, EncodingFormat 15,
    ''' Speichern 45 and PruefMandantExport 47.
    ''' </summary>
    Private Shared ReadOnly Namen As String() = ("ExportFormatAddison ExportFormatAkte ExportFormatHannibal ExportFormatCsv ExportFormatTxt DokDocuware DokFilesystem DokSBA MergenTiff " &
        "AutoSpeichernJa AutoSpeichernNein BuchenAutomatisch BuchenManuell VerschluesseltJa VerschluesseltNein EncodingFormat MandantDefault WjVon WjBis SkipDebitoren SkipKreditoren " &
        "SkipSachkonten SkipBuchungen SkipSusaSach SkipSusaDeb SkipSusaKred SkipOpSach SkipOpDeb SkipOpKred OpJa OpNein SteuerSoll SteuerIst SteuerFrei SteuerMonatlich SteuerQuartal " &
        "SteuerJaehrlich AufbereitungBuchungssatz AufbereitungKontenblatt Ausgabeformat Aufbereitung Versteuerungsart Versteuerungszeitraum Dokumentenablage OpVerwaltung Speichern " &
        "PruefMandantImport PruefMandantExport DokumenteBewegen").Split(" "c)

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "DatenkonverterAdministration_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    ''' <summary>
    ''' SpecialFolder.Personal has the same value as MyDocuments, so this is the
    ''' Documents\DesktopToolbox file.
    ''' </summary>
    Private ReadOnly PfadDatei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox", "PfadangabenDatenKonverter.ini")
    Private ReadOnly PfadDateiAlt As Byte()

    Public Sub New()
        Directory.CreateDirectory(Config)
        Directory.SetCurrentDirectory(Arbeit)
        Directory.CreateDirectory(Path.GetDirectoryName(PfadDatei))
        If File.Exists(PfadDatei) Then PfadDateiAlt = File.ReadAllBytes(PfadDatei)

        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64))
        ' Every setting starts at "0"; only the options named next become "1".
        Dim werte = Namen.ToDictionary(Function(n) n, Function(n) "0")
        For Each n In {"ExportFormatAddison", "DokFilesystem", "AutoSpeichernJa", "BuchenManuell", "VerschluesseltJa", "OpJa", "SteuerSoll", "SteuerMonatlich", "AufbereitungBuchungssatz", "PruefMandantImport", "PruefMandantExport"}
            werte(n) = "1"
        Next
        werte("EncodingFormat") = "6"
        ' Writes the values in Namen order, so each dictionary key lands on its fixed line.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"), Namen.Select(Function(n) B64(werte(n))))
        ' skr.ini is written as plain lines here, unlike the Base64 licence and settings.
        File.WriteAllLines(Path.Combine(Config, "skr.ini"), {
            "Skr;FordLL;VerbLL;SvSach;SvDeb;SvKred;Verrechkto;DiffSachkto;DiffDebkto;DiffKredkto;AltSvSach1;AltSvDeb1;AltSvKred1;SachktoVon;SachktoBis;DebitorVon;DebitorBis;KreditorVon;KreditorBis;OpDebitoren;OpKreditoren;OpSachkonten;AltSvSach2;AltSvDeb2;AltSvKred2;Sachkto 4;Sachkto 5;Sachkto 6;Sachkto 7;Sachkto 8;Sachkto 9;Sachkto 10",
            "3;1400;1600;9000;9008;9009;1360;9990;9991;9992;9000;9008;9009;0001;9999;10000;69999;70000;99999;1410;1610;1590;9001;9002;9003;1;10;100;1000;10000;100000;1000000"})
        File.WriteAllLines(PfadDatei, {Path.Combine(Arbeit, "Import"), Path.Combine(Arbeit, "Export")}, Encoding.Default)
    End Sub

    Private Shared Function B64(s As String) As String
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    Private Shared Function Klar(s As String) As String
        Return Encoding.Default.GetString(Convert.FromBase64String(s))
    End Function

    <Fact>
    Public Sub Speichern_SchreibtEinstellungenUndPfade()
        ' Read before the form opens, to prove that saving outside admin mode leaves the file
        ' untouched.
        Dim skr = File.ReadAllLines(Path.Combine(Config, "skr.ini"), Encoding.Default)
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Application.DoEvents()
            Assert.Empty(m.Texte)
            Assert.Equal("4711", Meldungen.Feld(Of TextBox)(f, "TxtKundenNr").Text)
            ' The first line of the paths file becomes the import path.
            Assert.Equal(Path.Combine(Arbeit, "Import"), Meldungen.Feld(Of TextBox)(f, "TxtPathImport").Text)
            ' Only non-new rows are counted, so the one data row gives 1.
            Assert.Equal(1, Meldungen.Feld(Of DataGridView)(f, "DgvSkr").Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' Without Config\Administration.ini: licence holder, paths and SKR locked, no helper page.
            Assert.False(Meldungen.Feld(Of GroupBox)(f, "GroupBoxLizenz").Enabled)
            Assert.False(Meldungen.Feld(Of TextBox)(f, "TxtPathExport").Enabled)
            Assert.True(Meldungen.Feld(Of DataGridView)(f, "DgvSkr").ReadOnly)
            Assert.DoesNotContain(Meldungen.Feld(Of TabPage)(f, "TabPageHilfs"), Meldungen.Feld(Of TabControl)(f, "TabControl1").TabPages.Cast(Of TabPage))

            ' Changes slot 45 (Speichern) from "0" to "1".
            Meldungen.Feld(Of ComboBox)(f, "CbxSpeichern").SelectedIndex = 1
            ' Changes slot 47 (PruefMandantExport) from "1" to "0".
            Meldungen.Feld(Of CheckBox)(f, "ChkMeldungBeiExport").Checked = False
            Meldungen.Feld(Of ToolStripButton)(f, "SpeichernToolStripButton").PerformClick()

            Assert.Contains(m.Texte, Function(t) t.Contains("Neustart"))
        End Using

        ' Index 2 of the licence file is decoded to check that it was written back as loaded.
        Assert.Equal("Steuerberatung", Klar(File.ReadAllLines(Path.Combine(Config, "Lizenz.tko"), Encoding.Default)(2)))
        Dim einstellungen = File.ReadAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"), Encoding.Default).Select(AddressOf Klar).ToArray()
        Assert.Equal(49, einstellungen.Length)
        ' Slot 0 (ExportFormatAddison) and slot 15 (EncodingFormat) keep their loaded values, and
        ' slots 45 and 47 carry the two changes made above.
        Assert.Equal({"1", "6", "1", "0"}, {einstellungen(0), einstellungen(15), einstellungen(45), einstellungen(47)})
        ' skr.ini is only written in admin mode.
        Assert.Equal(skr, File.ReadAllLines(Path.Combine(Config, "skr.ini"), Encoding.Default))
        Assert.Equal({Path.Combine(Arbeit, "Import"), Path.Combine(Arbeit, "Export")}, File.ReadAllLines(PfadDatei, Encoding.Default))
    End Sub

    <Fact>
    Public Sub FehlerhafteEinstellungen_MeldetUngueltigeDatei()
        ' The first line cannot be Base64-decoded, so loading must fail on this file.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"), {"kein Base64!", "x"})
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Application.DoEvents()
            ' Assert.Single fails unless exactly one message came, and returns it.
            Dim meldung = Assert.Single(m.Texte)
            Assert.Contains("Ungültige Datei", meldung)
            Assert.Contains("EinstellungenDatenKonverter.ini", meldung)
        End Using
    End Sub

    <Fact>
    Public Sub Unverschluesselt_SchreibtKlartextNebenDieEinstellungen()
        ' Plain files as set in the settings (the boxes for it show only in admin mode).
        Dim ini = Path.Combine(Config, "EinstellungenDatenKonverter.ini")
        Dim zeilen = File.ReadAllLines(ini, Encoding.Default)
        ' Encryption off: VerschluesseltJa (13) becomes "0" and VerschluesseltNein (14) becomes
        ' "1".
        zeilen(13) = B64("0") : zeilen(14) = B64("1")
        File.WriteAllLines(ini, zeilen, Encoding.Default)
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Meldungen.Feld(Of ToolStripButton)(f, "SpeichernToolStripButton").PerformClick()
        End Using
        ' The plain copy holds slot 0 (ExportFormatAddison = "1") unencoded.
        Assert.Equal("1", File.ReadAllLines(Path.Combine(Config, "EinstellungenDatenKonverterFREI.ini"), Encoding.Default)(0))
        ' The plain licence copy starts with the customer number as clear text.
        Assert.Equal("4711", File.ReadAllLines(Path.Combine(Config, "Lizenz.txt"), Encoding.Default)(0))
        ' The Base64 settings the form reads stay readable for the next start.
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Application.DoEvents()
            ' No message on the second load shows that EinstellungenDatenKonverter.ini was still
            ' written as valid Base64.
            Assert.Empty(m.Texte)
            ' Slot 15 = "6" survived the save, so the encoding combo again shows index 6.
            Assert.Equal(6, Meldungen.Feld(Of ComboBox)(f, "CbxFormatEncoding").SelectedIndex)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        ' Puts back the user's old paths file byte for byte, or removes the one the test wrote.
        If PfadDateiAlt IsNot Nothing Then File.WriteAllBytes(PfadDatei, PfadDateiAlt) Else File.Delete(PfadDatei)
        Directory.Delete(Arbeit, True)
    End Sub
End Class
