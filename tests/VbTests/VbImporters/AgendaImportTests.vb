Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders

''' <summary>
''' AgendaImport (Datenkonverter.Agenda), joined as provider "Agenda" of ThirdPartyProviders: the
''' client (number, fiscal year, name) comes from agc_man.csv; accounts, persons, postings (AGF_KBU
''' details to the AGF_SDK rows) and yearly totals go to Addisonimport.csv and Saldenliste.csv.
''' </summary>
Public Class AgendaImportTests
    <Fact>
    Public Sub Agenda_NachAddison_MandantKontenBuchungenSalden()
        Using u As New VbImportUmwandlung("Agenda"), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln("Agenda", faktoren)
            Assert.Empty(m.Texte)

            Assert.Equal(1001, faktoren.Mandant_Nummer_Neu)
            Assert.Equal("Muster GmbH", faktoren.Mandant_Name)
            Assert.Equal("5", tpi.ListeStammMandanten.Single().LaengePersonenkonten)

            Dim import = u.Addisonimport(1001)
            Dim konten = import.Where(Function(z) z(0) = "K" AndAlso z(1) = "1001").ToDictionary(Function(z) z(3))
            ' Accounts marked 0 in column 2 (4999) are left out.
            Assert.Equal({"1200", "8400", "10000", "70000"}, konten.Keys)
            Assert.Equal("""Erlöse 19%""", konten("8400")(5))
            Assert.Equal({"""Kunde Muster""", "DE123456789", "K-1"}, {4, 18, 25}.Select(Function(i) konten("10000")(i)))

            ' Receipt date, receipt number 2 and text come from the AGF_KBU row with the same key.
            Dim buchungen = import.Where(Function(z) z(0) = "B" AndAlso z(1) = "1001").ToDictionary(Function(z) z(4))
            Assert.Equal({"01.03.2024", "RE1", "1", "15.03.2024", "119", "1360", "4"}, {2, 6, 7, 8, 9, 12, 15}.Select(Function(i) buchungen("10000")(i)))
            Assert.Equal("""Rechnung 1""", buchungen("10000")(14))
            Assert.Equal({"01.01.2024", "1000", "9000", "7"}, {2, 9, 12, 15}.Select(Function(i) buchungen("1200")(i)))
            ' Period 10 is the tenth month of the fiscal year; only period 0 counts as month 1.
            Assert.Equal({"01.10.2024", "-50"}, {2, 9}.Select(Function(i) buchungen("70000")(i)))

            Dim salden = File.ReadAllLines(Path.Combine(u.Export, "1001", "Fibu", "01012024", "Saldenliste.csv"), System.Text.Encoding.GetEncoding(1252))
            Assert.Equal({"1200;"""";1000;1000", "8400;"""";0;-119", "10000;"""";0;119"}, salden.Skip(1))
        End Using
    End Sub

    ''' <summary>
    ''' The archive analysis (Analyse_Archiv, as the archive converter runs it) lists every Agenda
    ''' client of the folder with its redirect record: ADDISON chart from the chart table for the
    ''' client's chart and account length, person accounts one digit longer.
    ''' </summary>
    <Fact>
    Public Sub Agenda_AnalyseArchiv_MandantMitUmleitung()
        Using u As New VbImportUmwandlung("Agenda"), m As New Meldungen
            Dim parameterImport As New ParameterImport()
            For Each laenge4 In {1300, 1301, 1401}
                parameterImport.ListeKontenrahmen.Add(New Kontenrahmen() With {.SkrLaenge4 = laenge4})
            Next
            Dim tpi As New ThirdPartyProvidersImport()
            tpi.Analyse_Archiv(parameterImport, New Faktoren(), u.Import)
            Assert.Empty(m.Texte)

            Dim mandant As Mandantenstamm = tpi.ListeMandantenAlle.Single()
            Assert.Equal({"1001", "2024", "Agenda", u.Import}, {mandant.Mandantennummer, mandant.Jahr, mandant.Provider, mandant.PathOriginalFibu})
            Dim umleitung As ArchivDVD = tpi.ListeMandantenAlleBearbeiten.Single()
            Assert.Equal(1001, umleitung.Mandant_Nr_Alt)
            Assert.Equal("1301", umleitung.Skr_Neu_Addison)
            Assert.Equal(5, umleitung.Laenge_Personenkonten_Alt)
        End Using
    End Sub
End Class
