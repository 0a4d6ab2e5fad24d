Imports System.Text
Imports System.Windows.Forms
Imports HauptForm = Datenkonverter.Form1

Partial Public Class DatenkonverterTests

    ''' <summary>
    ''' An Agenda export of two fiscal years converted at once: the extended client master file
    ''' written for ADDISON (mandantenErweitert.csv) and the combined mandantenAlle.csv hold the
    ''' client row of each year.
    ''' </summary>
    <Fact>
    Public Sub Einlesen_MehrereJahre_MandantenstammAllerJahre()
        Dim agenda = Kopie("Datenkonverter", "Agenda")
        Using m As New AlleJahreJa, f As New HauptForm
            f.Show()
            Application.DoEvents()
            Feld(Of ToolStripTextBox)(f, "tsTxtImportPath").Text = agenda
            Feld(Of ToolStripTextBox)(f, "tsTxtExportPath").Text = Export
            Feld(Of ComboBox)(f, "CbxThirdPartyProvider").SelectedItem = "Agenda"
            Feld(Of ToolStripButton)(f, "tsBtnQuickImport").PerformClick()
            Application.DoEvents()
        End Using
        Dim zeile = Function(jahr As String) "1001;" & jahr & ";""Muster GmbH"";""Zweigstelle"";"""";"""";""Muster GmbH"";"""";"""";"""";"""";""DE999999999"";""Hauptstr. 1"";12345;""Berlin"";"""";;"""";"""";"""";"""";"""";3;1;unbekannt;""01.01." & jahr & """;""31.12." & jahr & """;;;;;;;""EUR"";4;;11/222/33333;"
        For Each jahr In {"2023", "2024"}
            Assert.Equal({zeile("2023"), zeile("2024")}, File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "0101" & jahr, "mandantenErweitert.csv"), Encoding.Default))
        Next
        Assert.Equal({zeile("2023"), zeile("2024")}, File.ReadAllLines(Path.Combine(Export, "mandantenAlle.csv"), Encoding.Default))
    End Sub
End Class
