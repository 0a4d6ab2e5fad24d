' Drives NavisionImport and NavisionExcelImport on small files written into a temporary folder.
' Each test creates the folder, writes the input files and hands one Faktoren to
' FaktorenImportieren. It then calls OrdnerAuslesen, sometimes DateienErstellen, and checks the
' importer's lists, its balance tables or the written Addisonimport.csv. Texte of the Meldungen
' opened around the import must stay empty, so any reported problem fails the test, and the folder
' is removed at the end.
Imports System.Data
Imports TelroVo.Toolbox.Common.Parameter
Imports TelroVo.Toolbox.Datenkonverter.Navision
Imports TelroVo.Toolbox.Datenkonverter.NavisionExcel

''' <summary>
''' NavisionImport (Datenkonverter.Navision, Navision TXT) and NavisionExcelImport
''' (Datenkonverter.NavisionExcel, Navision Excel saves), driven directly: nothing in the programs
''' calls them yet.
''' </summary>
Public Class NavisionImportTests
    ''' <summary>
    ''' A new GUID per instance gives each test its own folder, since xUnit builds a fresh class
    ''' instance for every test.
    ''' </summary>
    Private ReadOnly Ordner As String = Path.Combine(Path.GetTempPath(), "Navision_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Client 1000 and fiscal year 2024 decide the export path and the dates in the rows, and
    ''' multipliers of 1 keep account numbers as read. The clearing account 1360 and debtor
    ''' carry-forward 9008 reappear as columns of the debtor balance row. Only debtors, ledger
    ''' accounts and balance lists are switched on.
    ''' </summary>
    Private Function NeueFaktoren() As Faktoren
        Return New Faktoren With {.Path_Import = Ordner, .Path_Export_Konvertierung = Path.Combine(Ordner, "out"),
            .Mandant_Nummer_Neu = 1000, .Wj_Beginn = "01.01.2024", .Wj_Ende = "31.12.2024",
            .Multiplikator_Personenkonten = 1, .Multiplikator_Sachkonten = 1,
            .Neu_Skr_VerrechnungsKonto = 1360, .Neu_Skr_Sv_Deb = 9008,
            .Chk_Debitoren = True, .Chk_Sachkonten = True, .Chk_Saldenlisten = True}
    End Function

    ''' <summary>A blank line in debitor.txt is passed over; the customers after it are read.</summary>
    <Fact>
    Public Sub Navision_LeerzeileInDebitoren()
        Directory.CreateDirectory(Ordner)
        ' The folder holds sachposten.txt rather than the fibuposten.txt that marks the Swiss
        ' layout in the next test, so the 15-field debtor lines apply; the file itself contributes
        ' nothing.
        File.WriteAllText(Path.Combine(Ordner, "sachposten.txt"), "")
        File.WriteAllLines(Path.Combine(Ordner, "debitor.txt"), {
            "10001;Kunde Eins;Eins;;Weg 1;;Berlin;DE;;;;10115;100,00;0,00;",
            "",
            "10002;Kunde Zwei;Zwei;;Weg 2;;Hamburg;DE;;;;20095;50,00;0,00;"})
        Using m As New Meldungen
            Dim import As New NavisionImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {NeueFaktoren()})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal({"10001", "10002"}, import.ListeStammDebitoren.Select(Function(k) k.KONTO))
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' In a Swiss folder (fibuposten.txt) the customer and supplier accounts are taken from field 0
    ''' and written to Addisonimport.csv; the lines carry no balance.
    ''' </summary>
    <Fact>
    Public Sub Navision_SchweizPersonenkonten()
        Directory.CreateDirectory(Ordner)
        File.WriteAllText(Path.Combine(Ordner, "fibuposten.txt"), "")
        ' These are Swiss 7-field lines with the account in field 0. Chk_Saldenlisten is on from
        ' NeueFaktoren and the supplier line ends in -50,00, yet both balance lists below stay
        ' empty.
        File.WriteAllLines(Path.Combine(Ordner, "debitor.txt"), {
            "10001;Kunde Müller;;Hauptstr. 1;Zürich;8001;0,00",
            "10002;Kunde Zwei;;Weg 2;Basel;4001;0,00"})
        File.WriteAllLines(Path.Combine(Ordner, "kreditor.txt"), {"70001;Lieferant Beispiel;;Nebenweg 2;Bern;3001;-50,00"})
        Using m As New Meldungen
            Dim faktoren As Faktoren = NeueFaktoren()
            faktoren.Chk_Kreditoren = True
            faktoren.ZalvoVo = "Addison"
            faktoren.ProviderName = "Navision"
            Dim import As New NavisionImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {faktoren})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal({"10001", "10002"}, import.ListeStammDebitoren.Select(Function(k) k.KONTO))
            Assert.Equal({"70001"}, import.ListeStammKreditoren.Select(Function(k) k.KONTO))
            Assert.Empty(import.ListeSaldenDebitoren)
            Assert.Empty(import.ListeSaldenKreditoren)

            import.DateienErstellen()
            Assert.Empty(m.Texte)
            ' The written file opens with configuration lines up to ENDKONFIGURATION, and the
            ' account lines after it carry the number in field 3, debtors before the supplier. The
            ' path joins the export folder, client 1000, Fibu and the fiscal-year start without
            ' dots.
            Assert.Equal({"10001", "10002", "70001"}, File.ReadAllLines(Path.Combine(Ordner, "out", "1000", "Fibu", "01012024", "Addisonimport.csv")).SkipWhile(Function(z) z <> "ENDKONFIGURATION").Skip(1).Select(Function(z) z.Split(";"c)(3)))
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' Customer balances in the 13-field layout fill all 16 columns of the table, and a list with
    ''' a single record is written.
    ''' </summary>
    <Fact>
    Public Sub NavisionExcel_DebitorensaldenUndEinzelnesSachkonto()
        Directory.CreateDirectory(Ordner)
        ' In this 13-field layout, Soll sits in column 5, Jahr-Soll in 7, Jahr-Haben in 10 and
        ' Saldo in 11, which here hold 100, 100, 0 and 100.
        File.WriteAllLines(Path.Combine(Ordner, "deb-sal.csv"), {
            "Nr.;Name;a;b;c;Soll;d;Jahr-Soll;e;f;Jahr-Haben;Saldo;g",
            "10001;Kunde Eins;;;;100,00;;100,00;;;0,00;100,00;"})
        ' Ledger master data has an extra leading column, which puts number and name in fields 1
        ' and 2.
        File.WriteAllLines(Path.Combine(Ordner, "stammdatenliste sachkonten.csv"), {
            "x;Nr.;Name;a;Kontoart",
            "x;1200;Bank;;Konto"})
        Using m As New Meldungen
            Dim import As New NavisionExcelImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {NeueFaktoren()})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            ' The 16 values are record type B, client, fiscal-year end, the account as text and as
            ' number, and the name. Six amounts follow, then clearing account 1360, debtor
            ' carry-forward 9008, key SV and its text.
            Assert.Equal(New Object() {"B", "1000", "31.12.2024", "10001", 10001.0, "Kunde Eins", 100.0, 0.0, 0.0, 100.0, 0.0, 100.0,
                                       1360.0, 9008L, "SV", "Saldovortrag"}, import.DtlSaldenlisteDebitoren.Rows.Cast(Of DataRow).Single().ItemArray)

            import.DateienErstellen()
            ' Unlike the NavisionImport output, this file lies directly in Fibu without a date
            ' folder and has no configuration lines. Its account line repeats the name in the last
            ' field.
            Assert.Equal({"K;1000;01.01.2024;1200;Bank;Bank"}, File.ReadAllLines(Path.Combine(Ordner, "out", "1000", "Fibu", "Addisonimport.csv")))
        End Using
        Directory.Delete(Ordner, True)
    End Sub

    ''' <summary>
    ''' Ledger balances in the 20- and 19-field layouts take month debit from column 6, month credit
    ''' from 7 and year debit from 10, each into its own column of the table.
    ''' </summary>
    <Fact>
    Public Sub NavisionExcel_SachkontensaldenMonatsUndJahreswerteAusEigenenSpalten()
        Directory.CreateDirectory(Ordner)
        ' Row 1200 has 20 fields with Saldo 270,00 in column 13. Row 1400 has 19, one blank fewer,
        ' so its 27,00 sits in column 12 and must still reach the Saldo column.
        File.WriteAllLines(Path.Combine(Ordner, "sach-sal.csv"), {
            "Nr.;Name;;EB;;S/H;Soll-Monat;Haben-Monat;;;Jahr-Soll;Jahr-Haben;;Saldo;;;;S/H;;",
            "1200;Bank;;100,00;;S;30,00;20,00;;;250,00;80,00;;270,00;;;;S;;",
            "1400;Kasse;;10,00;;S;3,00;2,00;;;25,00;8,00;27,00;;;;S;;"})
        Using m As New Meldungen
            Dim import As New NavisionExcelImport()
            import.FaktorenImportieren(New List(Of Faktoren) From {NeueFaktoren()})
            import.OrdnerAuslesen(VbImportUmwandlung.Status())
            Assert.Empty(m.Texte)
            Assert.Equal(2, import.DtlSaldenlisteSach.Rows.Count)
            ' Traced for 1200: EB 100 comes from column 3, 30 and 20 from columns 6 and 7, 250 and
            ' 80 from 10 and 11, and 270 is the Saldo. The text account slot is DBNull, and the
            ' carry-forward column holds 0 where the debtor table held 9008.
            Assert.Equal(New Object() {"B", "1000", "31.12.2024", 1200.0, 1200.0, DBNull.Value, "Bank", 100.0, 30.0, 20.0, 250.0, 80.0, 270.0,
                                       1360.0, 0L, "SV", "Saldovortrag"}, import.DtlSaldenlisteSach.Rows(0).ItemArray)
            Assert.Equal(New Object() {"B", "1000", "31.12.2024", 1400.0, 1400.0, DBNull.Value, "Kasse", 10.0, 3.0, 2.0, 25.0, 8.0, 27.0,
                                       1360.0, 0L, "SV", "Saldovortrag"}, import.DtlSaldenlisteSach.Rows(1).ItemArray)
        End Using
        Directory.Delete(Ordner, True)
    End Sub
End Class
