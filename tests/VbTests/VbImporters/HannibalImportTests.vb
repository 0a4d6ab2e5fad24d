Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' HannibalImport (Datenkonverter.Hannibal), joined as provider "Hannibal" of ThirdPartyProviders:
''' accounts (konten.csv, ANSI), persons (personen.csv, UTF-8) and postings (buchungen.csv) go to
''' Addisonimport.csv.
''' </summary>
Public Class HannibalImportTests
    <Fact>
    Public Sub Hannibal_NachAddison_KontenPersonenBuchungen()
        Using u As New VbImportUmwandlung("Hannibal"), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln("Hannibal", faktoren)
            Assert.Empty(m.Texte)

            Dim import = u.Addisonimport(faktoren.Mandant_Nummer_Neu)
            Dim konten = import.Where(Function(z) z(0) = "K").ToDictionary(Function(z) z(3), Function(z) z(4))
            Assert.Equal("""Bank""", konten("1200"))
            Assert.Equal("""Erlöse 19%""", konten("4400"))
            Assert.Equal("""Kunde Muster""", konten("10000"))
            Assert.Equal("""Lieferant Beispiel""", konten("70000"))
            Assert.Single(tpi.ListeStammDebitoren)
            Assert.Single(tpi.ListeStammKreditoren)

            ' B;MANDANT;BUCHUNGSDATUMTAG;BUCHUNGSKREIS;KONTO;UKONTO_KONTO;BELEGNR;BELEGNR2;BELEGDATUM;BETRAG;;;GEGENKONTO;...;KOST1 (22)
            Dim buchungen = import.Where(Function(z) z(0) = "B" AndAlso z(1) = "99999").ToArray()
            Assert.Equal(3, buchungen.Length)
            ' Single postings go against the old balance carry-forward account, "H" turns the sign.
            Assert.Equal({"15.03.2024", "10000", "RE1", "119", "9000", "100"}, {2, 4, 6, 9, 12, 22}.Select(Function(i) buchungen(0)(i)))
            Assert.Equal({"4400", "-119", "9000"}, {4, 9, 12}.Select(Function(i) buchungen(1)(i)))
            Assert.Equal("""Erlös Rechnung 1""", buchungen(1)(14))
            ' An empty first field is an opening balance row: sign and amount from columns 8/9,
            ' counter-account from column 6.
            Assert.Equal({"01.01.2024", "1200", "1000", "9000"}, {2, 4, 9, 12}.Select(Function(i) buchungen(2)(i)))
        End Using
    End Sub

    ''' <summary>
    ''' The chart change and skip accounts the form loads into the old chart reach the importer:
    ''' with KrWechselAktiv the redirect 4400 -> 8400 applies, postings on skip account 1200 are
    ''' left out.
    ''' </summary>
    <Fact>
    Public Sub Hannibal_Kontenumleitung_und_Skipkonten()
        Using u As New VbImportUmwandlung("Hannibal"), m As New Meldungen
            Dim faktoren As New Faktoren() With {.KrWechselAktiv = True}
            Dim kontenrahmen As New Kontenrahmen()
            kontenrahmen.dictKrUmleitung.Add("4400", "8400")
            kontenrahmen.dictSkipkonten.Add("1200", 0)
            u.Umwandeln("Hannibal", faktoren, kontenrahmen)
            Assert.Empty(m.Texte)

            Dim buchungen = u.Addisonimport(faktoren.Mandant_Nummer_Neu).Where(Function(z) z(0) = "B" AndAlso z(1) = "99999").ToArray()
            Assert.Equal({"10000", "8400"}, buchungen.Select(Function(z) z(4)))
        End Using
    End Sub
End Class
