Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.BrzBau

''' <summary>
''' BrzImport (Datenkonverter.BrzBau), driven directly: nothing in the programs calls it yet.
''' </summary>
Public Class BrzImportTests
    Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "BrzBau_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' A posting account redirected to "main.sub" is booked on the main account with the
    ''' sub-account.
    ''' </summary>
    <Fact>
    Public Sub Brz_Buchung_UmleitungAufUnterkonto()
        Directory.CreateDirectory(Ordner)
        File.WriteAllLines(Path.Combine(Ordner, "buchungen.csv"), {
            "Gesellschaft;Beleg;Konto;SH;;;Kreis;Datum;Gegenkonto;Betrag;Kost1;;Text;Menge;;Bez;Belegnr;;;;;;Waehrung",
            "1;;4400;H;;;0;2024-03-15;10000;119,00;;;Rechnung 1;;;;RE1;;;;;;EUR"})
        Using m As New Meldungen
            Dim import As New BrzImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {New Faktoren With {.Path_Import = Ordner, .Wj_Beginn = "01.01.2024",
                .KrWechselAktiv = True, .Multiplikator_Personenkonten = 1, .Multiplikator_Sachkonten = 1, .Chk_Buchungen = True}})
            import.krUmleitungImport.dictUmleitung.Add("4400", "8400.1")
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)

            Dim buchung = import.ListeBuchung.Single()
            Assert.Equal({"8400", "1"}, {buchung.KONTO, buchung.UKONTO_KONTO})
        End Using
        Directory.Delete(Ordner, True)
    End Sub
End Class
