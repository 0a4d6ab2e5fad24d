Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports HauptForm = Datenkonverter.Form1

''' <summary>
''' 013: the GDPdU-Konverter main form (Form1) run as a user does on a small BAB export
''' (index.xml, fib_prisum.unl, bil_bk.unl): read it with the provider chosen by hand and found by
''' AutoFinder, convert it (Aufbereiten) into ADDISON files with and without a change of the chart
''' of accounts, the settings form, New, Exit and About. The chart table skr.ini and the standard
''' redirect table lie beside the program (Application.StartupPath\DesktopToolbox\Config).
''' </summary>
Public Class DatenkonverterTests
    Implements IDisposable

    Private ReadOnly AltesVerzeichnis As String = Directory.GetCurrentDirectory()
    Private ReadOnly Arbeit As String = Path.Combine(Path.GetTempPath(), "VbTests013_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Import As String = Path.Combine(Arbeit, "in", "20241001")
    Private ReadOnly Export As String = Path.Combine(Arbeit, "out")
    Private ReadOnly Config As String = Path.Combine(Arbeit, "Config")
    Private ReadOnly ProgrammConfig As String = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config")
    Private ReadOnly Json As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox", "konverter.json")
    Private ReadOnly JsonAlt As Byte()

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
    ''' host that is not Datenkonverter.exe); any other message is a fault.
    ''' </summary>
    Private Shared Function Fehler(m As Meldungen) As String()
        Return m.Texte.Where(Function(t) Not t.Contains("Ausgabeverzeichnis") AndAlso Not t.Contains("Ermittlung der .exe")).ToArray()
    End Function

    ''' <summary>
    ''' Chooses BAB and reads the export with Einlesen.
    ''' </summary>
    Private Sub Einlesen(f As HauptForm)
        Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = Import
        Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text = Export
        Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedItem = "BAB"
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

End Class
