Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' BeosImport (Datenkonverter.Beos), joined as provider "AS400-Beos" of ThirdPartyProviders: the
''' pipe-separated c_ideaf*.txt files (master data, postings, totals, open items) go to
''' Addisonimport.csv, Saldenliste.csv and OpListe.csv.
''' </summary>
Public Class BeosImportTests
    <Fact>
    Public Sub Beos_NachAddison_KontenBuchungenSaldenOp()
        Using u As New VbImportUmwandlung("Beos"), m As New Meldungen
            Dim faktoren As New Faktoren()
            u.Umwandeln("AS400-Beos", faktoren)
            Assert.Empty(m.Texte)

            Dim import = u.Addisonimport(faktoren.Mandant_Nummer_Neu)
            Dim konten = import.Where(Function(z) z(0) = "K").ToDictionary(Function(z) z(3))
            Assert.Equal("""Erlöse 19%""", konten("8400")(4))
            ' Debtor: name, postcode, town, country, tax number, VAT ID = country + number.
            Assert.Equal({"""Kunde Muster""", "12345", """Berlin""", "DE", "11/222/33333", "DE123456789"}, {4, 9, 10, 11, 17, 18}.Select(Function(i) konten("10000")(i)))
            Assert.True(konten.ContainsKey("70000"))

            ' Posting date is the first day of the period in field 5; the receipt date comes from
            ' yyyyMMdd; counter-accounts other than the carry-forward ones go to the clearing
            ' account (key 4), the carry-forward account 9000 keeps key 7.
            Dim buchungen = import.Where(Function(z) z(0) = "B" AndAlso z(1) = "99999").ToDictionary(Function(z) z(4))
            Assert.Equal({"01.03.2024", "RE1", "15.03.2024", "119", "1360", "4"}, {2, 6, 8, 9, 12, 15}.Select(Function(i) buchungen("10000")(i)))
            Assert.Equal({"01.04.2024", "-50", "1360"}, {2, 9, 12}.Select(Function(i) buchungen("70000")(i)))
            Assert.Equal({"1000", "9000", "7"}, {9, 12, 15}.Select(Function(i) buchungen("1200")(i)))

            Dim fibu As String = Path.Combine(u.Export, "99999", "Fibu", "01012024")
            Dim salden = File.ReadAllLines(Path.Combine(fibu, "Saldenliste.csv"), System.Text.Encoding.GetEncoding(1252))
            Assert.Contains("8400;""Erlöse 19%"";0;-119", salden)
            Assert.Contains("70000;""Lieferant Beispiel"";0;-50", salden)

            ' Open items: B;MANDANT;BUCHUNGSDATUMTAG;KONTO;KURZBEZ;BELEGDATUM;BELEGNR;BELEGNR2;BETRAG;...;GEGENKONTO (18)
            Dim op = File.ReadAllLines(Path.Combine(fibu, "OpListe.csv"), System.Text.Encoding.GetEncoding(1252)).Skip(1).Select(Function(z) z.Split(";"c)).ToDictionary(Function(z) z(3))
            Assert.Equal({"31.12.2024", "15.03.2024", "RE1", "119", "1410"}, {2, 5, 6, 8, 18}.Select(Function(i) op("10000")(i)))
            Assert.Equal({"-50", "1610"}, {8, 18}.Select(Function(i) op("70000")(i)))
        End Using
    End Sub
End Class
