Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports HauptForm = Datenkonverter.Form1

''' <summary>
''' The GDPdU-Konverter main form (Form1) run as a user does on a small BAB export
''' (index.xml, fib_prisum.unl, bil_bk.unl): read it with the provider chosen by hand and found by
''' AutoFinder, convert it (Aufbereiten) into ADDISON files with and without a change of the chart
''' of accounts, the settings form, New, Exit and About. The chart table skr.ini and the standard
''' redirect table lie beside the program (Application.StartupPath\DesktopToolbox\Config). Also:
''' AKTE output, saving by hand, the client template, an
''' Agenda export of two years converted year by year, and Extras, Saldenabgleich manuell.
''' </summary>
Public Class DatenkonverterTests
    Implements IDisposable

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "Datenkonverter_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Import As String = Path.Combine(Arbeit, "in", "20241001")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "out")
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    Private ReadOnly ProgrammConfig As String = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config")
    Private ReadOnly Json As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox", "konverter.json")
    Private ReadOnly JsonAlt As Byte()
    Private ReadOnly ProgrammOrdnerNeu As Boolean = Not Directory.Exists(Path.Combine(Application.StartupPath, "DesktopToolbox"))

    Public Sub New()
        Directory.CreateDirectory(Import)
        Directory.CreateDirectory(Export)
        Directory.CreateDirectory(Config)
        For Each datei In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Datenkonverter", "BAB", "20241001"))
            File.Copy(datei, Path.Combine(Import, Path.GetFileName(datei)))
        Next
        Directory.SetCurrentDirectory(Arbeit)

        Directory.CreateDirectory(Path.Combine(ProgrammConfig, "KrUmleitung", "Standard"))
        File.WriteAllLines(Path.Combine(ProgrammConfig, "skr.ini"), SkrIni(), Encoding.Default)
        File.WriteAllLines(Path.Combine(ProgrammConfig, "KrUmleitung", "Standard", "KR03KR04.csv"), {"1200;1800", "8400;4400", "4930;6815"}, Encoding.Default)

        Directory.CreateDirectory(Path.GetDirectoryName(Json))
        If File.Exists(Json) Then JsonAlt = File.ReadAllBytes(Json)
        File.Delete(Json)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        If JsonAlt IsNot Nothing Then File.WriteAllBytes(Json, JsonAlt) Else File.Delete(Json)
        If ProgrammOrdnerNeu Then Directory.Delete(Path.Combine(Application.StartupPath, "DesktopToolbox"), True)
        Try
            Directory.Delete(Arbeit, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' skr.ini as Kontenrahmen.Kontenrahmenimport reads it: a header and one row of 66 columns per
    ''' chart in the order Frei, 3, 4, ... 586.
    ''' </summary>
    Private Shared Function SkrIni() As String()
        Dim zeilen As New List(Of String) From {"Skr;Werte"}
        For Each skr In {"Frei", "3", "4", "13", "42", "45", "49", "51", "520", "521", "580", "581", "585", "586"}
            Dim werte As New List(Of String) From {skr, "1", "9999", "10000", "69999", "70000", "99999"}
            werte.AddRange({"1400", "0", "0", "0", "0", "0", "1600", "0", "0", "0", "0", "0"})
            werte.AddRange({"9000", "9008", "9009", "1360", "9990", "9991", "9992"})
            werte.AddRange({"9000", "9001", "0", "0", "0", "0", "0", "0", "9008", "9002", "9009", "9003"})
            werte.AddRange({"1410", "1610", "1590", "4"})
            For laenge = 4 To 15
                werte.Add(If(skr = "Frei", "0", skr))
                werte.Add(CStr(CLng(10 ^ (laenge - 4))))
            Next
            zeilen.Add(String.Join(";", werte))
        Next
        Return zeilen.ToArray()
    End Function

    Private Shared Function Feld(Of T)(form As Object, name As String) As T
        Dim p = form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
        If p IsNot Nothing Then Return CType(p.GetValue(form), T)
        Return CType(form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function

    Private Shared Sub Aufrufen(form As Object, name As String, ParamArray argumente As Object())
        form.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, argumente)
    End Sub

    ''' <summary>
    ''' Messages the environment of the test gives on every start (no ADDISON registry entry, a
    ''' host that is not Datenkonverter.exe) and the notices for the taxation that a BAB export
    ''' leaves open ("unbekannt"); any other message is a fault.
    ''' </summary>
    Private Shared Function Fehler(m As Meldungen) As String()
        Return Fehler(m.Texte)
    End Function

    Private Shared Function Fehler(texte As List(Of String)) As String()
        Return texte.Where(Function(t) Not t.Contains("Ausgabeverzeichnis") AndAlso Not t.Contains("Ermittlung der .exe") AndAlso Not t.StartsWith("Versteuerung")).ToArray()
    End Function

    ''' <summary>
    ''' Chooses BAB (or the provider given) and reads the export (or the folder given) with Einlesen.
    ''' </summary>
    Private Sub Einlesen(f As HauptForm, Optional anbieter As String = "BAB", Optional ordner As String = Nothing)
        Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = If(ordner, Import)
        Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text = Export
        Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedItem = anbieter
        Feld(Of ToolStripButton)(f, "tsBtnQuickImport").PerformClick()
        Application.DoEvents()
    End Sub

    Private Sub PruefeMandant(f As HauptForm)
        Assert.Equal("1001", Feld(Of TextBox)(f, "TxtMandantNummer").Text)
        Assert.Equal("Muster GmbH", Feld(Of Label)(f, "LblMandantBezeichnung").Text)
        Assert.Equal(New Date(2024, 1, 1), Feld(Of DateTimePicker)(f, "dtpWjVon").Value.Date)
        Assert.Equal(New Date(2024, 12, 31), Feld(Of DateTimePicker)(f, "dtpWjBis").Value.Date)
    End Sub

    <Fact>
    Public Sub Einlesen_ManuellUndAutoFinder()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Assert.Contains("BAB", Feld(Of ComboBox)(f, "CbxThirdPartyProvider").Items.Cast(Of String))

            Einlesen(f)
            Assert.Empty(Fehler(m))
            PruefeMandant(f)

            Feld(Of ToolStripButton)(f, "tsBtnNeu").PerformClick()
            Assert.Equal("", Feld(Of TextBox)(f, "TxtMandantNummer").Text)
            Assert.Equal(-1, Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedIndex)

            Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = Import
            Feld(Of ToolStripButton)(f, "tsBtnAutoFind").PerformClick()
            Application.DoEvents()
            Assert.Empty(Fehler(m))
            Assert.Equal("BAB", Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedItem)
            PruefeMandant(f)
        End Using
    End Sub

    <Fact>
    Public Sub Aufbereiten_NachAddison()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f)
            Assert.Equal("3", Feld(Of ComboBox)(f, "CbxSkrAlt").SelectedItem)
            Assert.Equal(0, Feld(Of ComboBox)(f, "CbxSpeichern").SelectedIndex)
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
            Dim fibu = Path.Combine(Export, "1001", "Fibu", "01012024")
            Dim zeilen = File.ReadAllLines(Path.Combine(fibu, "Addisonimport.csv"), Encoding.Default)
            Assert.Contains("B;1001;01.3.2024;0;10000;;RE1;;15.03.2024;119;;;8400;;""Rechnung 1"";4;;;;;;;;;;", zeilen)
            Assert.Contains(zeilen, Function(z) z.StartsWith("K;1001;01.01.2024;1200;""Bank"""))
            Assert.True(File.Exists(Path.Combine(fibu, "Saldenliste.csv")))
            Assert.True(File.Exists(Path.Combine(Export, "mandantenAlle.csv")))
            ' Statistics and review grids show what was converted.
            Assert.Equal("3", Feld(Of Label)(f, "LblStatistikBuchungen").Text)
            Assert.Equal("3", Feld(Of Label)(f, "LblStatistikSachkonten").Text)
            Assert.Equal("4", Feld(Of Label)(f, "LblStatistikSaldenlisteSachkonten").Text)
            Assert.Equal(3, Feld(Of DataGridView)(f, "DgvBuchungen").Rows.Count)
            Assert.False(Feld(Of Button)(f, "BtnAufbereiten").Parent.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Kontenrahmenwechsel_StandardIndividuellSkipkonten()
        File.WriteAllLines(Path.Combine(Import, "dtb_skipkonten.csv"), {"4930"}, Encoding.Default)
        File.WriteAllLines(Path.Combine(Import, "dtb_umleitung.csv"), {"1200;1890"}, Encoding.Default)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f)
            Dim kr = Feld(Of TelroVo.Toolbox.Common.Parameter.Kontenrahmen)(f, "kontenrahmen")
            Assert.Equal("Datei", Feld(Of TextBox)(f, "txtSkipKontenHerkunft").Text)
            Assert.Equal({"4930"}, kr.dictSkipkonten.Keys.ToArray())

            ' SKR 03 -> 04: the standard table beside the program.
            Feld(Of ComboBox)(f, "CbxSkrNeu").SelectedItem = "4"
            Application.DoEvents()
            kr = Feld(Of TelroVo.Toolbox.Common.Parameter.Kontenrahmen)(f, "kontenrahmen")
            Assert.Equal("Standard", Feld(Of TextBox)(f, "txtSkrUmleitungHerkunft").Text)
            Assert.Equal("1800", kr.dictKrUmleitung("1200"))
            Assert.Equal(3, Feld(Of DataGridView)(f, "DgvKrUmleitung").Rows.Count)

            ' "Umleitung einlesen" with the client's own file replaces the standard table.
            Aufrufen(f, "KrUmleitungEinlesen", Import, "dtb_umleitung.csv", True)
            Assert.Equal("Datei", Feld(Of TextBox)(f, "txtSkrUmleitungHerkunft").Text)
            Assert.Equal(1, Feld(Of DataGridView)(f, "DgvKrUmleitung").Rows.Count)

            Feld(Of CheckBox)(f, "ChkSkipBuchungen").Checked = True
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Contains("B;1001;01.4.2024;0;1890;;BA1;;02.04.2024;119;;;10000;;""Zahlung RE1"";4;;;;;;;;;;", zeilen)
        Assert.Contains(zeilen, Function(z) z.StartsWith("B;1001;01.3.2024;0;10000;;RE1;"))
        ' The posting on the skip account 4930 is left out.
        Assert.DoesNotContain(zeilen, Function(z) z.StartsWith("B;") AndAlso z.Contains(";4930;"))
    End Sub

    Private Shared Function B64(s As String) As String
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    <Fact>
    Public Sub Einstellungen_LadenUndSpeichern()
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64), Encoding.Default)
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"),
                           {"[Einstellungen]", "1", "0", "2", "1", "0", "0", "1", "", "[Skipkonten]", "True", "False", "", "[Pruefen]", "True", "False"}, Encoding.Default)

        Using m As New Meldungen, a As New Datenkonverter.AdministrationForm
            a.Show()
            Application.DoEvents()
            Assert.Empty(m.Texte)
            Assert.Equal("Steuerberatung", Feld(Of TextBox)(a, "TxtName2").Text)
            Assert.Equal("Verrechnungskonto", Feld(Of ComboBox)(a, "CbxAufbereitung").SelectedItem)
            Assert.Equal("Jährlich", Feld(Of ComboBox)(a, "CbxVersteuerungsZeitraum").SelectedItem)
            Assert.Equal("Manuell", Feld(Of ComboBox)(a, "CbxSpeichern").SelectedItem)
            Assert.True(Feld(Of CheckBox)(a, "ChkMeldungBeiImport").Checked)
            Assert.Equal(14, Feld(Of DataGridView)(a, "DgvSkr").Rows.Count)
            ' Without Config\Administration.ini the licence holder stays locked.
            Assert.False(Feld(Of GroupBox)(a, "GroupBoxLizenz").Enabled)

            Feld(Of ComboBox)(a, "CbxSpeichern").SelectedIndex = 0
            Feld(Of CheckBox)(a, "ChkMeldungBeiExport").Checked = True
            Feld(Of TextBox)(a, "TxtName2").Text = "Steuerkanzlei Süd"
            Feld(Of ToolStripButton)(a, "SpeichernToolStripButton").PerformClick()
            Assert.Contains(m.Texte, Function(t) t.Contains("Neustart"))
        End Using

        Dim einstellungen = File.ReadAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"), Encoding.Default)
        Assert.Equal({"[Einstellungen]", "1", "0", "2", "1", "0", "0", "0", "", "[Skipkonten]", "True", "False", "", "[Pruefen]", "True", "True"}, einstellungen)
        ' The licence file is only written in admin mode.
        Assert.Equal(B64("Steuerberatung"), File.ReadAllLines(Path.Combine(Config, "Lizenz.tko"))(2))

        ' The main form takes its defaults from the saved settings.
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Assert.Equal(1, Feld(Of ComboBox)(f, "CbxAufbereitung").SelectedIndex)
            Assert.Equal(1, Feld(Of ComboBox)(f, "CbxDokumentenAblage").SelectedIndex)
            Assert.Equal(0, Feld(Of ComboBox)(f, "CbxSpeichern").SelectedIndex)
            Assert.True(Feld(Of CheckBox)(f, "ChkSkipBuchungen").Checked)
        End Using
    End Sub

    ''' <summary>
    ''' The first save, before EinstellungenDatenKonverter.ini exists, writes it without asking
    ''' whether to overwrite a write-protected file.
    ''' </summary>
    <Fact>
    Public Sub Einstellungen_ErstesSpeichern_OhneRueckfrage()
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64), Encoding.Default)
        Using m As New Meldungen, a As New Datenkonverter.AdministrationForm
            a.Show()
            Application.DoEvents()
            m.Texte.Clear()
            Feld(Of ToolStripButton)(a, "SpeichernToolStripButton").PerformClick()
            Assert.Equal({"Die Änderungen werden erst nach einem Neustart wirksam."}, m.Texte)
        End Using
        ' No setting was chosen, so every list stands at -1.
        Assert.Equal({"[Einstellungen]", "-1", "-1", "-1", "-1", "-1", "-1", "-1", "", "[Skipkonten]", "False", "False", "", "[Pruefen]", "False", "False"},
                     File.ReadAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"), Encoding.Default))
    End Sub

    <Fact>
    Public Sub Beenden_SpeichertPfade_Info()
        File.WriteAllLines(Path.Combine(Config, "Lizenz.tko"), {"4711", "Muster GmbH", "Steuerberatung", "Hauptstr. 1", "12345 Berlin"}.Select(AddressOf B64), Encoding.Default)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = Import
            Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text = Export

            Feld(Of ToolStripMenuItem)(f, "InfoÜberToolStripMenuItem").PerformClick()
            Application.DoEvents()
            Dim info = Application.OpenForms.Cast(Of Form).Single(Function(x) x.GetType().Name = "AboutForm")
            Assert.Equal("4711", Feld(Of TextBox)(info, "TxtKundenNummer").Text)
            Assert.Equal("Muster GmbH", Feld(Of TextBox)(info, "TxtName1").Text)
            info.Close()

            Feld(Of ToolStripMenuItem)(f, "BeendenToolStripMenuItem").PerformClick()
            Application.DoEvents()
            Assert.True(f.IsDisposed)
            Assert.Empty(Fehler(m))
        End Using
        Assert.Contains("""GdpduKonverter_PathImport"":""" & Import & """", File.ReadAllText(Json))

        ' The next start shows the saved paths.
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Assert.Equal(Import, Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text)
            Assert.Equal(Export, Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Mandantenvorlage_ErstellenUndEinlesen()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f)
            Feld(Of CheckBox)(f, "ChkMandantNeuNr").Checked = True
            Feld(Of TextBox)(f, "TxtMandantNummerNeu").Text = "2002"
            Feld(Of ComboBox)(f, "CbxVersteuerungsArt").SelectedIndex = 1
            Feld(Of ToolStripMenuItem)(f, "MandantenvorlageErstellenToolStripMenuItem").PerformClick()
            Assert.True(File.Exists(Path.Combine(Import, "mandanteninfo.csv")))

            ' Read again: the template's client number and taxation replace the export's.
            Feld(Of ToolStripButton)(f, "tsBtnNeu").PerformClick()
            Einlesen(f)
            Assert.Empty(Fehler(m))
            Assert.Equal("2002", Feld(Of TextBox)(f, "TxtMandantNummer").Text)
            Assert.False(Feld(Of CheckBox)(f, "ChkMandantNeuNr").Checked)
            Assert.Equal(1, Feld(Of ComboBox)(f, "CbxVersteuerungsArt").SelectedIndex)
            Assert.Equal("01.01.2024-31.12.2024", Feld(Of Label)(f, "LblWjMandanteninfoCsv").Text)
            Assert.Equal("3", Feld(Of ComboBox)(f, "CbxSkrAlt").SelectedItem)
        End Using
    End Sub

    <Fact>
    Public Sub Aufbereiten_NachAkte()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f)
            Feld(Of ComboBox)(f, "CbxAusgabeformat").SelectedIndex = 1
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Dim datei = Path.Combine(Export, "1001", "Fibu", "01012024", "Buchung_Meta_1001_20240101-20241231.mta")
        Assert.True(File.Exists(datei), String.Join(", ", Directory.GetFiles(Export, "*", SearchOption.AllDirectories)))
        Assert.Equal(3, File.ReadAllLines(datei, Encoding.GetEncoding("ISO-8859-15")).Count(Function(z) z.Trim() = "[Buchungssatz]"))
    End Sub

    <Fact>
    Public Sub SpeichernManuell_FragtVorDemUeberschreiben()
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDatenKonverter.ini"),
                           {"[Einstellungen]", "0", "0", "0", "0", "0", "0", "1", "", "[Skipkonten]", "False", "False", "", "[Pruefen]", "False", "True"}, Encoding.Default)
        Dim fibu = Path.Combine(Export, "1001", "Fibu", "01012024")
        Directory.CreateDirectory(fibu)
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f)
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            ' Manual saving: nothing is written until Speichern.
            Assert.Empty(Directory.GetFiles(fibu))
            Assert.True(Feld(Of ToolStripButton)(f, "tsBtnSpeichern").Enabled)

            ' The year folder exists: the prompt is closed without OK, so nothing is written.
            Feld(Of ToolStripButton)(f, "tsBtnSpeichern").PerformClick()
            Assert.Contains(m.Texte, Function(t) t.Contains("OK = Daten werden überschrieben"))
            Assert.Empty(Directory.GetFiles(fibu))

            Directory.Delete(fibu)
            Feld(Of ToolStripButton)(f, "tsBtnSpeichern").PerformClick()
            Assert.True(File.Exists(Path.Combine(fibu, "Addisonimport.csv")))
        End Using
    End Sub

    ''' <summary>
    ''' Like Meldungen, but answers the question whether to convert all years of an export with
    ''' Yes (closing a box gives neither Yes nor No).
    ''' </summary>
    Private NotInheritable Class AlleJahreJa
        Implements IDisposable

        Public ReadOnly Texte As New List(Of String)
        Private ReadOnly Uhr As New Timer With {.Interval = 200}
        Private Shared ReadOnly BoxTyp As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)

        Public Sub New()
            AddHandler Uhr.Tick, AddressOf Antworten
            Uhr.Start()
        End Sub

        Private Sub Antworten(sender As Object, e As EventArgs)
            For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType() Is BoxTyp).ToList()
                Dim text = CStr(BoxTyp.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                Texte.Add(text)
                If text.Contains("alle Jahre auf einmal") Then f.DialogResult = DialogResult.Yes Else f.Close()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Uhr.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' An Agenda export holding two fiscal years (one folder each with its agc_man.csv): Einlesen
    ''' finds both, and after Yes to "alle Jahre auf einmal konvertieren" each year is converted
    ''' from its own folder into its own year folder.
    ''' </summary>
    <Fact>
    Public Sub Einlesen_MehrereJahre_AlleKonvertiert()
        Dim agenda = Path.Combine(Arbeit, "Agenda")
        For Each jahr In {"2023", "2024"}
            Directory.CreateDirectory(Path.Combine(agenda, jahr))
            For Each datei In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Datenkonverter", "Agenda", jahr))
                File.Copy(datei, Path.Combine(agenda, jahr, Path.GetFileName(datei)))
            Next
        Next
        Using m As New AlleJahreJa, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = agenda
            Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text = Export
            Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedItem = "Agenda"
            Feld(Of ToolStripButton)(f, "tsBtnQuickImport").PerformClick()
            Application.DoEvents()
            Assert.Contains(m.Texte, Function(t) t.Contains("Es wurden 2 Jahre ermittelt"))
            Assert.Equal(New String() {}, Fehler(m.Texte).Where(Function(t) Not t.Contains("Jahre ermittelt")).ToArray())
        End Using
        For Each jahr In {"2023", "2024"}
            Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "0101" & jahr, "Addisonimport.csv"), Encoding.Default)
            Dim betrag = If(jahr = "2023", "238", "119")
            Assert.Contains(zeilen, Function(z) z.StartsWith("B;1001;01.03." & jahr & ";0;10000;;RE1;1;15.03." & jahr & ";" & betrag & ";"))
            ' Each year holds only its own postings.
            Assert.Equal(2, zeilen.Count(Function(z) z.StartsWith("B;1001;")))
            Assert.DoesNotContain(zeilen, Function(z) z.StartsWith("B;1001;") AndAlso Not z.Contains("." & jahr & ";"))
        Next
    End Sub

    ''' <summary>
    ''' Copies a folder of TestData, with its subfolders, into the work folder.
    ''' </summary>
    Private Function Kopie(ParamArray teile As String()) As String
        Dim ziel = Path.Combine(Arbeit, teile.Last())
        Directory.CreateDirectory(ziel)
        Dim quelle = Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "TestData"}.Concat(teile).ToArray())
        For Each datei In Directory.GetFiles(quelle, "*", SearchOption.AllDirectories)
            Dim kopieDatei = Path.Combine(ziel, datei.Substring(quelle.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(kopieDatei))
            File.Copy(datei, kopieDatei)
        Next
        Return ziel
    End Function

    ''' <summary>
    ''' An Agenda export (read by the older VB importer) converted to ADDISON: the posting text
    ''' stands in one pair of quotes, as with every other provider.
    ''' </summary>
    <Fact>
    Public Sub Aufbereiten_Agenda_BuchungstextEinmalInAnfuehrungszeichen()
        Dim agenda = Kopie("Datenkonverter", "Agenda", "2024")
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f, "Agenda", agenda)
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Equal("""Rechnung 1""", zeilen.Single(Function(z) z.StartsWith("B;1001;01.03.2024;0;10000;")).Split(";"c)(14))
    End Sub

    ''' <summary>
    ''' "Ziffer voranstellen" on a Navision export: checking it makes the new person accounts one
    ''' digit longer, and that digit is the prefix, so debtor 10001 becomes 110001 and creditor
    ''' 70001 becomes 770001 without a further factor.
    ''' </summary>
    <Fact>
    Public Sub Aufbereiten_Navision_ZifferVoranstellen()
        Dim navision = Kopie("Providers", "MicrosoftDynamicsDE")
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f, "Navision", navision)
            Feld(Of CheckBox)(f, "ChkPraefixJN").Checked = True
            Assert.Equal("Ziffer voranstellen", Feld(Of CheckBox)(f, "ChkPraefixJN").Text)
            Assert.Equal({"5", "6"}, {"CbxSkrAltLaengePersonenkonten", "CbxSkrNeuLaengePersonenkonten"}.Select(Function(n) Feld(Of ComboBox)(f, n).SelectedItem))
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
        End Using
        Dim zeilen = File.ReadAllLines(Path.Combine(Export, "99999", "Fibu", "01012024", "Addisonimport.csv"), Encoding.Default)
        Assert.Equal({"1200", "1400", "1600", "4930", "8400", "110001", "770001"}, zeilen.Where(Function(z) z.StartsWith("K;99999;")).Select(Function(z) z.Split(";"c)(3)))
    End Sub

    ''' <summary>
    ''' A provider chosen by another of the names it offers (Form1 hands the chosen name on as
    ''' faktoren.ProviderName) is read, converted and shown as under its first name: the same
    ''' Addisonimport.csv, or AKTE's posting file, and the same names of the free fields.
    ''' </summary>
    <Theory>
    <InlineData("MicrosoftDynamicsDE", "Navision", "MicrosoftDynamicsDE", True, 0)>
    <InlineData("Diamant", "Candis", "Diamant", False, 0)>
    <InlineData("Vectron Kassensystem", "bluepos", "VectronKasse", False, 0)>
    <InlineData("Vectron Kassensystem", "bluepos", "VectronKasse", False, 1)>
    <InlineData("Eurodata", "edRewe-bwa", "Eurodata", False, 0)>
    <InlineData("eGECKO", "pds", "Egecko", False, 0)>
    <InlineData("MicrosoftDynamicsCHE", "MicrosoftDynamicsLI", "MicrosoftDynamicsCHE", False, 0)>
    Public Sub Aufbereiten_AndererName_WieErsterName(erster As String, anderer As String, ordner As String, praefix As Boolean, ausgabe As Integer)
        Assert.Equal(Aufbereiten(erster, ordner, praefix, ausgabe), Aufbereiten(anderer, ordner, praefix, ausgabe))
    End Sub

    ''' <summary>
    ''' Reads a copy of TestData\Providers\ordner with the provider name given, chooses SKR 03 (the
    ''' Diamant, eGECKO and Vectron exports name no chart), ticks "Ziffer voranstellen" if asked
    ''' and converts to ADDISON (ausgabe 0) or AKTE (1); returns the lines of Addisonimport.csv or
    ''' of the AKTE posting file (without its creation time) and the names of the free fields.
    ''' </summary>
    Private Function Aufbereiten(anbieter As String, ordner As String, praefix As Boolean, ausgabe As Integer) As String()
        Dim daten = Kopie("Providers", ordner)
        Dim felder As String()
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f, anbieter, daten)
            Feld(Of ComboBox)(f, "CbxSkrAlt").SelectedItem = "3"
            If praefix Then Feld(Of CheckBox)(f, "ChkPraefixJN").Checked = True
            Feld(Of ComboBox)(f, "CbxFreieFelderJN").SelectedIndex = 0
            Feld(Of ComboBox)(f, "CbxAusgabeformat").SelectedIndex = ausgabe
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
            felder = {"LblFF1", "LblFF2", "LblFF3", "LblFF4", "LblFF5"}.Select(Function(n) Feld(Of Label)(f, n).Text).ToArray()
        End Using
        Dim zeilen = File.ReadAllLines(Directory.GetFiles(Export, If(ausgabe = 0, "Addisonimport.csv", "Buchung_Meta_*.mta"), SearchOption.AllDirectories).Single(), Encoding.Default)
        Directory.Delete(daten, True)
        Directory.Delete(Export, True)
        Directory.CreateDirectory(Export)
        Return zeilen.Where(Function(z) Not z.Trim().StartsWith("Created=")).Concat(felder).ToArray()
    End Function

    ''' <summary>
    ''' "Freie Felder übernehmen" on an Adata export converted to ADDISON: with "Ja" the settings
    ''' page "Freie Felder" is added with the provider's names of the fields and tdconv.cfg carries
    ''' them; with "Nein" the page is not added and the free-field lines stay empty.
    ''' </summary>
    <Theory>
    <InlineData(0, "Ggkto Alt", "Ggkto Neu")>
    <InlineData(1, "", "")>
    Public Sub Aufbereiten_Adata_FreieFelder(jaNein As Integer, feld1 As String, feld2 As String)
        Dim adata = Kopie("Providers", "Adata")
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Einlesen(f, "Adata", adata)
            ' The export names neither the chart nor the fiscal year; they are chosen by hand.
            Feld(Of ComboBox)(f, "CbxSkrAlt").SelectedItem = "3"
            Feld(Of DateTimePicker)(f, "dtpWjVon").Value = New Date(2024, 1, 1)
            Feld(Of DateTimePicker)(f, "dtpWjBis").Value = New Date(2024, 12, 31)
            Feld(Of ComboBox)(f, "CbxFreieFelderJN").SelectedIndex = jaNein
            Feld(Of Button)(f, "BtnAufbereiten").PerformClick()
            Application.DoEvents()
            Assert.Equal(New String() {}, Fehler(m))
            Dim seite = Feld(Of TabPage)(f, "TabPageSkrFF")
            Assert.Equal(jaNein = 0, Feld(Of TabControl)(f, "TabControlSKR").TabPages.Contains(seite))
            If jaNein = 0 Then Assert.Equal({"Freie Felder", feld1, feld2, "", "", ""}, {seite.Text}.Concat({"LblFF1", "LblFF2", "LblFF3", "LblFF4", "LblFF5"}.Select(Function(n) Feld(Of Label)(f, n).Text)))
        End Using
        Dim zeilen = File.ReadAllLines(Directory.GetFiles(Export, "tdconv.cfg", SearchOption.AllDirectories).Single(), Encoding.Default)
        Assert.Equal({"FreiesFeld1=" & feld1, "FreiesFeld2=" & feld2, "FreiesFeld3=", "FreiesFeld4=", "FreiesFeld5="}, zeilen.Where(Function(z) z.StartsWith("FreiesFeld")))
    End Sub

    ''' <summary>
    ''' Extras, Saldenabgleich manuell starts the reconciliation exe from the current folder; without
    ''' -Key: it waits at its notice and is ended here.
    ''' </summary>
    <Fact>
    Public Sub SaldenabgleichManuell_StartetDasProgramm()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TelroVo.Toolbox.Saldenabgleich.exe")
        Dim gestartet As Integer = 0
        Using m As New Meldungen, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
            Feld(Of ToolStripMenuItem)(f, "SaldenabgleichManuellToolStripMenuItem").PerformClick()
            Dim bis = Date.Now.AddSeconds(20)
            Do While gestartet = 0 AndAlso Date.Now < bis
                Threading.Thread.Sleep(200)
                Application.DoEvents()
                gestartet = Prozess(exe)
            Loop
            Assert.Empty(Fehler(m))
        End Using
        Assert.NotEqual(0, gestartet)
        Process.GetProcessById(gestartet).Kill()
    End Sub

    ''' <summary>Id of the process whose command line names exe (Linux /proc), else 0.</summary>
    Private Shared Function Prozess(exe As String) As Integer
        For Each d In Directory.GetDirectories("/proc")
            Dim id As Integer
            If Not Integer.TryParse(Path.GetFileName(d), id) Then Continue For
            Try
                If File.ReadAllText(Path.Combine(d, "cmdline")).Replace(vbNullChar, " ").Contains(exe) Then Return id
            Catch ex As Exception
            End Try
        Next
        Return 0
    End Function

End Class
