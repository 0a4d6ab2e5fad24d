' Checks that the administration form loads the Base64-encoded ini files and writes edits back to
' them. It also checks that older or broken files are handled, and that a client list can be saved
' to a group file and loaded back. The constructor builds a fresh temporary working folder, makes
' it the current directory and fills Config. It overwrites the per-user path file in Documents
' after keeping its old bytes. Each test opens the form inside a Meldungen scope so that modal
' message boxes are closed and their texts recorded. Dispose undoes the directory change, restores
' or removes the path file and deletes the working folder.
Imports System.Text
Imports System.Windows.Forms
Imports AdminForm = TelroVo.Toolbox.DesktopTools.Administration.Form1

''' <summary>
''' The DesktopTools administration form loads Manuell.ini, Automatik.ini,
''' EinstellungenDesktoptools.ini, Login.ini and Automatik_Mandanten.ini from &lt;cwd&gt;\Config and
''' PfadangabenDesktoptools.ini from Documents\DesktopToolbox; Speichern writes them back.
''' No Administration.ini: the admin parts stay locked.
''' </summary>
Public Class DesktopToolsAdministrationTests
    Implements IDisposable

    ''' <summary>
    ''' Kept so Dispose can switch back, because the constructor moves the whole process into Arbeit
    ''' so the form finds Config relative to the current directory.
    ''' </summary>
    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' The "N" GUID format gives 32 hex digits with no dashes, so every test instance gets its own
    ''' folder and leftovers cannot collide.
    ''' </summary>
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "DesktopToolsAdministration_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    ''' <summary>
    ''' This is the real file in the user's Documents folder, not a temporary one, so its previous
    ''' content must be saved and put back.
    ''' </summary>
    Private ReadOnly PfadDatei As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DesktopToolbox", "PfadangabenDesktoptools.ini")
    ''' <summary>
    ''' Stays Nothing when the file did not exist before the test, which tells Dispose to delete it
    ''' rather than restore it.
    ''' </summary>
    Private ReadOnly PfadDateiAlt As Byte()

    Public Sub New()
        ' Creating Config also creates Arbeit as its parent, so this must come before
        ' SetCurrentDirectory.
        Directory.CreateDirectory(Config)
        Directory.SetCurrentDirectory(Arbeit)
        Directory.CreateDirectory(Path.GetDirectoryName(PfadDatei))
        If File.Exists(PfadDatei) Then PfadDateiAlt = File.ReadAllBytes(PfadDatei)

        ' Manuell.ini: Sachkonten, Debitoren, Saldenliste Sach on; Indiv 1 "Bilanz" on; 38 lines.
        Dim manuell = Enumerable.Repeat("0", 38).ToArray()
        ' Index 29 is set before the blanking loop, which starts at 30, so the Indiv 1 text
        ' survives while the text slots 30 to 36 become empty.
        manuell(0) = "1" : manuell(2) = "1" : manuell(8) = "1" : manuell(21) = "1" : manuell(29) = "Bilanz"
        For i = 30 To 36 : manuell(i) = "" : Next
        Schreiben("Manuell.ini", manuell)
        ' Automatik.ini: Kreditoren on, fiscal year "current - 1", cleared OP on; 48 lines.
        Dim automatik = Enumerable.Repeat("0", 48).ToArray()
        ' Index 38 selects the second fiscal-year option, which the test expects to see as
        ' OptAdminWjAktuell1 checked.
        automatik(3) = "1" : automatik(38) = "1" : automatik(47) = "1"
        For i = 29 To 36 : automatik(i) = "" : Next
        ' Assigned after the loop, because the loop blanks 29 to 36 and would otherwise wipe the
        ' text.
        automatik(29) = "Bilanz"
        Schreiben("Automatik.ini", automatik)
        ' Einstellungen: Automatik start, Verdichtung Ja, Semikolon Buchung Ja "," , CSV, encoding 6 (UTF8), skip Kblatt, no timestamp.
        Schreiben("EinstellungenDesktoptools.ini", {"1", "1", "1", ",", "0", "", "1", "1", "0", "0", "0", "0", "1", "0", "0", "0", "0", "0", "6", "0", "1", "0", "0", "0"})
        ' In Login.ini only the user and password fields are each Base64-encoded; the line itself
        ' is plain and the third field stays raw.
        File.WriteAllLines(Path.Combine(Config, "Login.ini"), {B64("ADMIN") & ";" & B64("geheim") & ";x"}, Encoding.Default)
        File.WriteAllLines(Path.Combine(Config, "Automatik_Mandanten.ini"), {B64("1000"), B64("2000")}, Encoding.Default)
        ' The path file is plain text in the form client;folder, not Base64, unlike the Config
        ' files.
        File.WriteAllLines(PfadDatei, {"1000;" & Path.Combine(Arbeit, "Export1000")}, Encoding.Default)
    End Sub

    Private Sub Schreiben(name As String, werte As IEnumerable(Of String))
        ' Each line is encoded on its own, so the file has exactly as many lines as values.
        File.WriteAllLines(Path.Combine(Config, name), werte.Select(AddressOf B64), Encoding.Default)
    End Sub

    Private Shared Function B64(s As String) As String
        ' Uses the same encoding in both directions as Klar, so values round-trip byte for byte.
        Return Convert.ToBase64String(Encoding.Default.GetBytes(s))
    End Function

    Private Function Klar(name As String) As String()
        ' Inverse of Schreiben. Convert.FromBase64String throws on any line that is not Base64, so
        ' this helper only fits files the form wrote in that format.
        Return File.ReadAllLines(Path.Combine(Config, name), Encoding.Default).Select(Function(z) Encoding.Default.GetString(Convert.FromBase64String(z))).ToArray()
    End Function

    <Fact>
    Public Sub Speichern_SchreibtBearbeiteteConfigDateien()
        ' Meldungen is created first so its timer is already running when the form shows any
        ' message during Load.
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            ' Pumps the message loop once so Load finishes and the message timer gets a chance to
            ' tick.
            Application.DoEvents()
            Assert.Empty(m.Texte)
            ' loaded
            Assert.True(Meldungen.Feld(Of CheckBox)(f, "ChkBoxManDebitoren").Checked)
            Assert.False(Meldungen.Feld(Of CheckBox)(f, "ChkBoxManKreditoren").Checked)
            Assert.Equal("Bilanz", Meldungen.Feld(Of TextBox)(f, "TxtManIndiv1").Text)
            Assert.Equal("Bilanz", Meldungen.Feld(Of TextBox)(f, "TxtAutoIndiv1").Text)
            Assert.True(Meldungen.Feld(Of CheckBox)(f, "ChkBoxAutoKreditoren").Checked)
            Assert.True(Meldungen.Feld(Of RadioButton)(f, "OptAdminWjAktuell1").Checked)
            Assert.True(Meldungen.Feld(Of RadioButton)(f, "OptStartAutomatik").Checked)
            Assert.Equal(",", Meldungen.Feld(Of TextBox)(f, "TxtSemiBuchungReplace").Text)
            Assert.Equal(6, Meldungen.Feld(Of ComboBox)(f, "CbxFormatEncoding").SelectedIndex)
            Assert.True(Meldungen.Feld(Of CheckBox)(f, "ChkBoxAdminSkipKblatt").Checked)
            Assert.Equal("ADMIN", Meldungen.Feld(Of TextBox)(f, "TxtUser").Text)
            Assert.Equal(2, f.DtlMandantenAutomatik.Rows.Count)
            Dim pfade = Meldungen.Feld(Of DataGridView)(f, "DgvPfadeExport")
            ' IsNewRow filters out the grid's blank entry row, so only real path rows are counted.
            Assert.Equal(2, pfade.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' licence parts locked without Administration.ini
            Assert.Equal("Administration", f.Text)
            Assert.False(Meldungen.Feld(Of GroupBox)(f, "GrpLizenz").Enabled)
            Assert.False(Meldungen.Feld(Of TabControl)(f, "TabControl1").TabPages.Contains(Meldungen.Feld(Of TabPage)(f, "TabPageProgramme")))

            ' edit
            Meldungen.Feld(Of CheckBox)(f, "ChkBoxManKreditoren").Checked = True
            Meldungen.Feld(Of CheckBox)(f, "ChkBoxManIndiv2").Checked = True
            Meldungen.Feld(Of TextBox)(f, "TxtManIndiv2").Text = "GuV"
            Meldungen.Feld(Of RadioButton)(f, "OptAdminWjAktuell0").Checked = True
            Meldungen.Feld(Of RadioButton)(f, "OptStartManuell").Checked = True
            Meldungen.Feld(Of CheckBox)(f, "ChkExportTxt").Checked = True
            Meldungen.Feld(Of ComboBox)(f, "CbxFormatEncoding").SelectedIndex = 0
            Meldungen.Feld(Of TextBox)(f, "TxtUser").Text = "MEIER"
            ' This text goes into a field of the locked licence part; the final check that no
            ' Lizenz.tko appears shows that saving leaves it out.
            Meldungen.Feld(Of TextBox)(f, "TxtName1").Text = "Darf nicht gespeichert werden"
            ' A Long is added. After saving, the client list file holds "3000" as its third line.
            f.DtlMandantenAutomatik.Rows.Add(3000L)
            ' The paths tab is selected and the messages pumped before its search and replace
            ' boxes are used.
            Meldungen.Feld(Of TabControl)(f, "TabControl1").SelectedTab = Meldungen.Feld(Of TabPage)(f, "TabPagePfadeExport")
            Application.DoEvents()
            Meldungen.Feld(Of TextBox)(f, "TxtPfadeSuche").Text = "Export1000"
            Meldungen.Feld(Of TextBox)(f, "TxtPfadeErsetze").Text = "Ausgabe"
            ' Replace turns the Export1000 part of the 1000 row's folder into Ausgabe; the
            ' assertion on PfadDatei below checks the result.
            Meldungen.Feld(Of Button)(f, "BtnReplace").PerformClick()
            Meldungen.Feld(Of Button)(f, "BtnSpeichern").PerformClick()

            Assert.Contains(m.Texte, Function(t) t.Contains("Neustart"))
        End Using

        ' Read after the Using block, so the form has closed and everything Speichern wrote is on
        ' disk.
        Dim manuell = Klar("Manuell.ini")
        Assert.Equal(38, manuell.Length)
        ' Trace: indexes 0 and 2 were 1 from setup, and ticking ChkBoxManKreditoren set index 3
        ' from 0 to 1, giving 1,0,1,1.
        Assert.Equal({"1", "0", "1", "1"}, manuell.Take(4))
        Assert.Equal("1", manuell(22))
        Assert.Equal("GuV", manuell(30))
        Dim automatik = Klar("Automatik.ini")
        Assert.Equal(48, automatik.Length)
        Assert.Equal("1", automatik(37))
        ' Checking OptAdminWjAktuell0 moves the fiscal-year flag from index 38 to 37, so the radio
        ' pair is stored as two separate lines.
        Assert.Equal("0", automatik(38))
        Assert.Equal("GuV", automatik(30))
        Dim einstellungen = Klar("EinstellungenDesktoptools.ini")
        Assert.Equal(24, einstellungen.Length)
        ' Choosing OptStartManuell turns the start mode at index 0 from 1 to 0. Checking TXT
        ' clears CSV, so indexes 12 and 13 become 0 and 1.
        Assert.Equal("0", einstellungen(0))
        Assert.Equal({"0", "1"}, {einstellungen(12), einstellungen(13)})
        Assert.Equal("0", einstellungen(18))
        ' Login.ini is split by hand because only its fields, not whole lines, are Base64.
        Dim login = File.ReadAllLines(Path.Combine(Config, "Login.ini"), Encoding.Default)(0).Split(";"c)
        Assert.Equal("MEIER", Encoding.Default.GetString(Convert.FromBase64String(login(0))))
        Assert.Equal({"1000", "2000", "3000"}, Klar("Automatik_Mandanten.ini"))
        Assert.Contains("1000;" & Path.Combine(Arbeit, "Ausgabe"), File.ReadAllLines(PfadDatei, Encoding.Default))
        Assert.False(File.Exists(Path.Combine(Config, "Lizenz.tko")))
    End Sub

    ''' <summary>
    ''' Older Manuell.ini/Automatik.ini files lack the last line (cleared OP): Manuell then defaults
    ''' to on, Automatik to off, without an error message. A settings file that is not Base64 is
    ''' reported.
    ''' </summary>
    <Fact>
    Public Sub AlteUndFehlerhafteDateien()
        ' Dropping the last line leaves 37 of the 38 lines, just as an older file without the
        ' cleared OP line would.
        Dim manuell = Klar("Manuell.ini").Take(37)
        Schreiben("Manuell.ini", manuell)
        Schreiben("Automatik.ini", Klar("Automatik.ini").Take(47))
        ' Written raw rather than through Schreiben, so loading this file fails the Base64 decode
        ' and raises the one expected message.
        File.WriteAllLines(Path.Combine(Config, "EinstellungenDesktoptools.ini"), {"kein Base64!"})
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Application.DoEvents()
            ' Assert.Single also proves that the shortened Manuell.ini and Automatik.ini raised no
            ' message of their own.
            Dim meldung = Assert.Single(m.Texte)
            Assert.Contains("Keine gültige", meldung)
            Assert.True(Meldungen.Feld(Of CheckBox)(f, "ChkBoxManAusgezifferteOP").Checked)
            Assert.False(Meldungen.Feld(Of CheckBox)(f, "ChkBoxAutoAusgezifferteOP").Checked)
            Assert.True(Meldungen.Feld(Of CheckBox)(f, "ChkBoxAutoKreditoren").Checked)
        End Using
    End Sub

    ''' <summary>
    ''' Presses knopf and answers the file dialog it opens (Mono's DialogForm, in Config) with the
    ''' file name, typed into its name box and confirmed with its accept button.
    ''' </summary>
    Private Shared Sub DateiWaehlen(knopf As Button, name As String)
        ' The WinForms timer keeps ticking inside the modal loop of the dialog, which is the only
        ' way to reach the dialog while PerformClick blocks.
        Using uhr As New Timer With {.Interval = 200}
            AddHandler uhr.Tick, Sub()
                                     Dim dlg = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso x.GetType().Name = "DialogForm")
                                     If dlg Is Nothing Then Return
                                     ' Stopped before the dialog is handled, so a later tick
                                     ' cannot type into it or click it a second time.
                                     uhr.Stop()
                                     ' The name box is found as the first editable ComboBox
                                     ' anywhere in the dialog's control tree; DropDownList combos
                                     ' are skipped.
                                     Alle(dlg).OfType(Of ComboBox).First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = name
                                     CType(dlg.AcceptButton, Button).PerformClick()
                                 End Sub
            ' Started before the click, because the click does not return until the dialog closes.
            uhr.Start()
            knopf.PerformClick()
        End Using
    End Sub

    Private Shared Function Alle(c As Control) As IEnumerable(Of Control)
        ' Walks the tree depth-first, yielding each control before its children.
        Return c.Controls.Cast(Of Control).SelectMany(Function(k) {k}.Concat(Alle(k)))
    End Function

    ''' <summary>Mandanten speichern writes the client list to a group file; Laden reads it back.</summary>
    <Fact>
    Public Sub Mandanten_SpeichernUndLaden()
        Using m As New Meldungen, f As New AdminForm
            f.Show()
            Meldungen.Feld(Of TabControl)(f, "TabControl1").SelectedTab = Meldungen.Feld(Of TabPage)(f, "TabPageMandantenAutomatik")
            Application.DoEvents()
            ' The grid still holds only 1000 and 2000 here, so those are what the group file
            ' receives.
            DateiWaehlen(Meldungen.Feld(Of Button)(f, "BtnMandantSaveFile"), "MandGruppeB.ini")
            ' Added after saving, so the saved file lacks 3000. Seeing only 1000 and 2000 after
            ' loading shows that the load replaced the list from the file.
            f.DtlMandantenAutomatik.Rows.Add(3000L)
            DateiWaehlen(Meldungen.Feld(Of Button)(f, "BtnMandantLoadFile"), "MandGruppeB.ini")
            Assert.Empty(m.Texte)
            Dim liste = Meldungen.Feld(Of DataGridView)(f, "DgvMandantenExport").Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow)
            Assert.Equal({"1000", "2000"}, liste.Select(Function(r) CStr(r.Cells(0).Value)))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The current directory is moved out of Arbeit first, so the process no longer sits in the
        ' folder it is about to delete.
        Directory.SetCurrentDirectory(AltesVerzeichnis)
        If PfadDateiAlt IsNot Nothing Then File.WriteAllBytes(PfadDatei, PfadDateiAlt) Else File.Delete(PfadDatei)
        Directory.Delete(Arbeit, True)
    End Sub
End Class
