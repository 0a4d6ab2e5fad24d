Imports TelroVo.Toolbox.Common.Parameter

''' <summary>
''' AkteDALTETECImport (Datenkonverter.AkteDALTETEC), joined as provider "cs:Plus" of
''' ThirdPartyProviders: accounts and balances from *saldenliste*, postings from the
''' *Kontenliste.csv beside *buchungsliste*, open items from *opliste*; the documents below
''' Dokumente\&lt;client&gt; are copied into the export.
''' </summary>
Public Class AkteDaltetecImportTests
    <Fact>
    Public Sub AkteDaltetec_NachAddison_KontenBuchungenOpBelege()
        Using u As New VbImportUmwandlung("AkteDaltetec"), m As New Meldungen
            Dim faktoren As New Faktoren()
            Dim tpi = u.Umwandeln("cs:Plus", faktoren)
            Assert.Empty(m.Texte)

            ' The balance list sorts accounts by number: up to the last general ledger account,
            ' below the first creditor account (debtors), from it on (creditors).
            Assert.Equal({"1200", "8400"}, tpi.ListeStammSachkonten.Select(Function(k) k.KONTO))
            Assert.Equal({"10000"}, tpi.ListeStammDebitoren.Select(Function(k) k.KONTO))
            Assert.Equal({"70000"}, tpi.ListeStammKreditoren.Select(Function(k) k.KONTO))

            Dim import = u.Addisonimport(faktoren.Mandant_Nummer_Neu)
            Dim konten = import.Where(Function(z) z(0) = "K").ToDictionary(Function(z) z(3), Function(z) z(4))
            Assert.Equal("""Erlöse 19%""", konten("8400"))
            Assert.Equal("""Lieferant Beispiel""", konten("70000"))

            Dim buchungen = import.Where(Function(z) z(0) = "B" AndAlso z(1) = "99999").ToDictionary(Function(z) z(4))
            Assert.Equal({"01.03.2024", "RE1", "15.03.2024", "119", "1360", """Rechnung 1""", "4"}, {2, 6, 8, 9, 12, 14, 15}.Select(Function(i) buchungen("10000")(i)))
            Assert.Equal({"-50", "1360"}, {9, 12}.Select(Function(i) buchungen("70000")(i)))
            Assert.Equal({"1000", "9000", "7"}, {9, 12, 15}.Select(Function(i) buchungen("1200")(i)))

            Dim fibu As String = Path.Combine(u.Export, "99999", "Fibu", "01012024")
            Dim salden = File.ReadAllLines(Path.Combine(fibu, "Saldenliste.csv"), System.Text.Encoding.GetEncoding(1252))
            Assert.Contains("8400;""Erlöse 19%"";0;-119", salden)
            Assert.Contains("70000;""Lieferant Beispiel"";0;-50", salden)

            Dim op = File.ReadAllLines(Path.Combine(fibu, "OpListe.csv"), System.Text.Encoding.GetEncoding(1252)).Skip(1).Select(Function(z) z.Split(";"c)).Single()
            Assert.Equal({"10000", "15.03.2024", "RE1", "119", "1410"}, {3, 5, 6, 8, 18}.Select(Function(i) op(i)))

            Assert.True(File.Exists(Path.Combine(fibu, "RE1.pdf")))
        End Using
    End Sub

    ''' <summary>
    ''' With documents taken from the file system, the posting whose id has a link in *buchungsliste*
    ''' carries the link to the copied document below the ADDISON data folder; the others carry none.
    ''' </summary>
    <Fact>
    Public Sub AkteDaltetec_BeleglinkAnDerBuchung()
        Using u As New VbImportUmwandlung("AkteDaltetec"), m As New Meldungen
            Dim faktoren As New Faktoren() With {.Dokumente_Filesystem = 1, .PathAddisonDaten = "X:\Addison\"}
            Dim tpi = u.Umwandeln("cs:Plus", faktoren)
            Assert.Empty(m.Texte)

            Dim links = tpi.ListeBuchung.ToDictionary(Function(b) b.KONTO, Function(b) b.BELEGLINK)
            Assert.Equal({"file://X:\Addison\99999\Belege\RE1.pdf", "", ""}, {"10000", "70000", "1200"}.Select(Function(k) links(k)))
        End Using
    End Sub

    ''' <summary>
    ''' With a second journal folder below the import folder, the documents of both journals'
    ''' Dokumente\&lt;client&gt; folders are copied into the export.
    ''' </summary>
    <Fact>
    Public Sub AkteDaltetec_BelegeAllerBuchungslistenOrdnerKopiert()
        Using u As New VbImportUmwandlung("AkteDaltetec"), m As New Meldungen
            Dim ordner2 As String = Path.Combine(u.Import, "Teil2")
            Directory.CreateDirectory(Path.Combine(ordner2, "Dokumente", "99999"))
            File.WriteAllText(Path.Combine(ordner2, "y_buchungsliste.csv"), "")
            File.WriteAllText(Path.Combine(ordner2, "Dokumente", "99999", "ER7.pdf"), "ER7")
            u.Umwandeln("cs:Plus", New Faktoren())
            Assert.Empty(m.Texte)

            Dim fibu As String = Path.Combine(u.Export, "99999", "Fibu", "01012024")
            Assert.Equal({"ER7.pdf", "RE1.pdf"}, Directory.GetFiles(fibu, "*.pdf").Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))
        End Using
    End Sub
End Class
