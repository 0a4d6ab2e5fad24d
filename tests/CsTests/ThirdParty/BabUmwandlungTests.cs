/*
 * Copies a small BAB export into a per-test temp folder, runs ThirdPartyProvidersImport on it and
 * checks the files it writes. Einlesen is the shared driver: it reads the export's only client and
 * fills Faktoren with that client's data and fixed chart settings. It then lets a test override
 * settings, and finally reads and writes, in that order. Each test wraps the run in Meldungen and
 * requires that no message text was produced. Dispose removes the whole temp folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>
/// ThirdPartyProvidersImport driven as the Datenkonverter form drives it: MandantenDaten (provider
/// chosen by name) reads the client from the export, Ordnerauslesen reads accounts, postings and
/// balances, Dateien_Erstellen_NEU writes them through Common.Ausgabe (ADDISON files or the AKTE
/// MTA file). The export is a small BAB one (fib_prisum.unl, bil_bk.unl, index.xml).
/// </summary>
public class BabUmwandlungTests : IDisposable
{
    /// <summary>
    /// A new GUID per instance gives every test its own folder, since xUnit creates one instance
    /// per test. Tests that modify their input copy therefore cannot affect each other.
    /// </summary>
    private readonly string Arbeit = Path.Combine(Path.GetTempPath(), "BabUmwandlung_" + Guid.NewGuid().ToString("N"));
    private readonly string Import;
    private readonly string Export;

    public BabUmwandlungTests()
    {
        // The year folder keeps the name of the test data folder it copies.
        Import = Path.Combine(Arbeit, "in", "20241001");
        Export = Path.Combine(Arbeit, "out");
        Directory.CreateDirectory(Import);
        Directory.CreateDirectory(Export);
        // PrepareData writes *-konvertiert copies beside the input, so the export is copied first.
        foreach (string datei in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "ThirdParty", "BAB", "20241001")))
        {
            File.Copy(datei, Path.Combine(Import, Path.GetFileName(datei)));
        }
    }

    public void Dispose()
    {
        // A file still held open must not fail the test at clean-up, so IOException is ignored and
        // the folder may remain behind.
        try { Directory.Delete(Arbeit, true); } catch (IOException) { }
    }

    /// <summary>
    /// What the form takes over from the chosen client and its settings (SKR 03, four-digit
    /// general ledger and five-digit person accounts, no chart change).
    /// </summary>
    private ThirdPartyProvidersImport Einlesen(string zalvoVo, Faktoren faktoren, Action<Faktoren> einstellen = null)
    {
        var tpi = new ThirdPartyProvidersImport();
        tpi.MandantenDaten("BAB", Import, faktoren);
        // Single() fails the test unless the export yields exactly one client.
        Mandantenstamm mandant = tpi.ListeStammMandanten.Single();

        faktoren.ProviderName = "BAB";
        faktoren.ZalvoVo = zalvoVo;
        faktoren.Path_Import = mandant.PathOriginalFibu;
        faktoren.Path_Export_Konvertierung = Export;
        faktoren.Mandant_Nummer_Alt = mandant.Mandantennummer;
        // The client number as read is kept as the old number and converted to long for the new
        // one; the tests expect 1001.
        faktoren.Mandant_Nummer_Neu = Convert.ToInt64(mandant.Mandantennummer);
        faktoren.Mandant_Name = mandant.Name1;
        faktoren.Wj_Beginn = mandant.WjBeginn;
        faktoren.Wj_Ende = mandant.WjEnde;
        faktoren.Alt_Skr_Laenge_Sachkonten = Convert.ToInt64(mandant.LaengeSachkonten);
        faktoren.Alt_Skr_Laenge_Personenkonten = Convert.ToInt64(mandant.LaengePersonenkonten);
        // The new chart has four-digit general ledger accounts (1–9999), debtors 10000–69999 and
        // creditors 70000–99999. The old lengths are taken from the export.
        faktoren.Neu_Skr_Laenge_Sachkonten = 4;
        faktoren.Neu_Skr_Laenge_Personenkonten = 5;
        faktoren.Multiplikator_Sachkonten = 1;
        faktoren.Multiplikator_Personenkonten = 1;
        faktoren.Multiplikator_Personenkonten_VorPraefix = 1;
        faktoren.Neu_Skr_Von_Sachkonten = 1;
        faktoren.Neu_Skr_Bis_Sachkonten = 9999;
        faktoren.Neu_Skr_Von_Debitoren = 10000;
        faktoren.Neu_Skr_Bis_Debitoren = 69999;
        faktoren.Neu_Skr_Von_Kreditoren = 70000;
        faktoren.Neu_Skr_Bis_Kreditoren = 99999;
        faktoren.Neu_Skr_VerrechnungsKonto = 9000;
        faktoren.Neu_Skr_Sv_Sach = 9000;
        faktoren.Neu_Skr_Sv_Deb = 9008;
        faktoren.Neu_Skr_Sv_Kred = 9009;
        faktoren.Skr_Alt = "3";
        faktoren.Skr_Neu = "3";
        faktoren.Skr_TdConv = 3;
        faktoren.Chk_Finanzbuchhaltung = true;
        faktoren.Chk_Sachkonten = true;
        faktoren.Chk_Debitoren = true;
        faktoren.Chk_Kreditoren = true;
        faktoren.Chk_Buchungen = true;
        faktoren.Chk_Saldenlisten = true;
        faktoren.Aufbereitung_Buchungssatz = 0;
        // The override runs after the defaults and before reading, so it can replace any value set
        // above.
        einstellen?.Invoke(faktoren);

        // The same chart object serves as both old and new chart, because nothing is converted
        // between charts.
        var kontenrahmen = new Kontenrahmen();
        // Reading must come before writing: the write step uses the accounts, postings and
        // balances that the read step stored in tpi.
        tpi.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen);
        tpi.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen);
        return tpi;
    }

    [Fact]
    public void Bab_NachAddison_KontenBuchungenSalden()
    {
        var faktoren = new Faktoren();
        ThirdPartyProvidersImport tpi;
        using (var m = new Meldungen())
        {
            tpi = Einlesen("addison", faktoren);
            Assert.Empty(m.Texte);
        }

        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        Assert.Equal("31.12.2024", faktoren.Wj_Ende);
        Assert.Equal(1001, faktoren.Mandant_Nummer_Neu);
        Assert.Equal("Muster GmbH", faktoren.Mandant_Name);

        // Output goes to <export>/<client number>/Fibu/<fiscal-year start as ddMMyyyy>.
        string fibu = Path.Combine(Export, "1001", "Fibu", "01012024");
        string[] import = File.ReadAllLines(Path.Combine(fibu, "Addisonimport.csv"), Encoding.GetEncoding(1252));
        // Accounts: general ledger 1200, 4930, 8400; customer 10000; supplier 70000.
        Assert.Contains(import, z => z.Contains("1200") && z.Contains("Bank"));
        Assert.Contains(import, z => z.Contains("8400") && z.Contains("Erloese 19%"));
        Assert.Contains(import, z => z.Contains("10000") && z.Contains("Kunde Muster"));
        Assert.Contains(import, z => z.Contains("70000") && z.Contains("Lieferant Beispiel"));
        // Postings (layout B;MANDANT;BUCHUNGSDATUMTAG;BUCHUNGSKREIS;KONTO;UKONTO_KONTO;BELEGNR;
        // BELEGNR2;BELEGDATUM;BETRAG;;;GEGENKONTO;UKONTO_GKONTO;BUCHUNGSTEXT;BUCHUNGSSL...).
        string[][] buchungen = import.Where(z => z.StartsWith("B;1001;")).Select(z => z.Split(';')).ToArray();
        Assert.Equal(3, buchungen.Length);
        // The first posting is customer 10000 against revenue 8400: 119 with document RE1 dated
        // 15.03.2024, quoted text and BUCHUNGSSL 4.
        Assert.Equal(new[] { "10000", "RE1", "15.03.2024", "119", "8400", "\"Rechnung 1\"", "4" }, new[] { 4, 6, 8, 9, 12, 14, 15 }.Select(i => buchungen[0][i]));
        Assert.Equal(new[] { "1200", "BA1", "119", "10000" }, new[] { 4, 6, 9, 12 }.Select(i => buchungen[1][i]));
        Assert.Equal(new[] { "4930", "ER7", "50", "70000" }, new[] { 4, 6, 9, 12 }.Select(i => buchungen[2][i]));

        // Balances from bil_bk.unl: 1200 opens with 1000 and ends with 1119.
        string[] salden = File.ReadAllLines(Path.Combine(fibu, "Saldenliste.csv"), Encoding.GetEncoding(1252));
        // Splitting the row matches 1200 only as a whole field, not inside a longer number.
        Assert.Contains(salden, z => z.Split(';').Contains("1200") && z.Contains("1119"));
        Assert.Contains(salden, z => z.Split(';').Contains("8400") && z.Contains("-119"));
        // Four general ledger balances are read from bil_bk.unl.
        Assert.Equal(4, tpi.ListeSaldenSachkonten.Count);
    }

    /// <summary>
    /// A posting between two general ledger accounts (4650 against 1000) gives an account record
    /// for each; the statistics count five general ledger accounts.
    /// </summary>
    [Fact]
    public void Bab_BuchungZwischenZweiSachkonten()
    {
        // Appends one posting of 30,00 from 4650 against 1000 in the export's pipe-separated
        // layout. It uses the same CRLF ending and code page 1252 as the other rows.
        File.AppendAllText(Path.Combine(Import, "fib_prisum.unl"),
            "1|1001|0|6|0|2024|0|10.06.2024|0|KA3||4650|Kfz-Kosten|30,00|S|Tanken|1000|Kasse|0,00||0||0|0||0||0||0|||||N||30,00|0\r\n", Encoding.GetEncoding(1252));
        var faktoren = new Faktoren();
        using (var m = new Meldungen())
        {
            Einlesen("addison", faktoren);
            Assert.Empty(m.Texte);
        }

        string[] import = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "01012024", "Addisonimport.csv"), Encoding.GetEncoding(1252));
        Assert.Contains("K;1001;01.01.2024;4650;\"Kfz-Kosten\";\"Kfz-Kosten\"", import);
        Assert.Contains("K;1001;01.01.2024;1000;\"Kasse\";\"Kasse\"", import);
        // The three general ledger accounts of the base export (1200, 4930, 8400) plus 4650 and
        // 1000 give five.
        Assert.Equal(5, faktoren.Anzahl_Sachkonten);
    }

    /// <summary>
    /// tdconv.cfg is written in the client's folder beside Fibu and takes the fiscal year from
    /// the name of the year folder (01012024) that holds dtb_wirtschaftsjahr.txt.
    /// </summary>
    [Fact]
    public void Bab_NachAddison_TdconvCfg()
    {
        using (var m = new Meldungen())
        {
            Einlesen("addison", new Faktoren());
            Assert.Empty(m.Texte);
        }

        string datei = Path.Combine(Export, "1001", "tdconv.cfg");
        Assert.True(File.Exists(datei), string.Join(", ", Directory.GetFiles(Export, "*", SearchOption.AllDirectories)));
        string[] wirtschaftsjahr = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "01012024", "dtb_wirtschaftsjahr.txt"), Encoding.GetEncoding(1252));
        // The lines of tdconv.cfg that start with "1 WJ " must equal dtb_wirtschaftsjahr.txt line
        // for line, in order.
        Assert.Equal(wirtschaftsjahr, File.ReadAllLines(datei, Encoding.GetEncoding(1252)).Where(z => z.StartsWith("1 WJ ")));
    }

    /// <summary>The comment of index.xml may give the fiscal year in month/year form.</summary>
    [Fact]
    public void Bab_IndexXml_ZeitraumMitSchraegstrich()
    {
        string datei = Path.Combine(Import, "index.xml");
        // Only the separator in the period changes; the expected client name and fiscal-year dates
        // stay those of the dotted form.
        File.WriteAllText(datei, File.ReadAllText(datei).Replace("(Fibu 01.2024 - 12.2024)", "(Fibu 01/2024 - 12/2024)"));
        var faktoren = new Faktoren();
        using (var m = new Meldungen())
        {
            Einlesen("addison", faktoren);
            Assert.Empty(m.Texte);
        }

        Assert.Equal(new[] { "Muster GmbH", "01.01.2024", "31.12.2024" }, new[] { faktoren.Mandant_Name, faktoren.Wj_Beginn, faktoren.Wj_Ende });
    }

    [Fact]
    public void Bab_NachAkte_MtaDatei()
    {
        var faktoren = new Faktoren();
        using (var m = new Meldungen())
        {
            Einlesen("akte", faktoren);
            Assert.Empty(m.Texte);
        }

        // The file name carries the client number and the fiscal-year start and end as yyyyMMdd.
        string datei = Path.Combine(Export, "1001", "Fibu", "01012024", "Buchung_Meta_1001_20240101-20241231.mta");
        Assert.True(File.Exists(datei), string.Join(", ", Directory.GetFiles(Export, "*", SearchOption.AllDirectories)));
        string[] zeilen = File.ReadAllLines(datei, Encoding.GetEncoding("ISO-8859-15"));
        // This line is matched with its two leading spaces; the checks below compare trimmed
        // lines.
        Assert.Contains("  plManNr=1001", zeilen);
        // There is one [Buchungssatz] section per posting, matching the export's three postings.
        Assert.Equal(3, zeilen.Count(z => z.Trim() == "[Buchungssatz]"));
        Assert.Contains(zeilen, z => z.Trim() == "psText=Rechnung 1");
        Assert.Contains(zeilen, z => z.Trim() == "plSkNr_Soll=10000");
        Assert.Contains(zeilen, z => z.Trim() == "plSkNr_Haben=8400");
        Assert.Contains(zeilen, z => z.Trim() == "pcBetrag=119");
        Assert.Contains(zeilen, z => z.Trim() == "psText=Papier");
    }

    /// <summary>
    /// A new chart one digit longer (multiplier 10, ranges widened): the supplier 70000, met only
    /// as offset account, becomes creditor 700000 like an account in the first field.
    /// </summary>
    [Fact]
    public void Bab_Multiplikator_GegenkontoKreditor()
    {
        using (var m = new Meldungen())
        {
            // Multiplier 10, with all ranges widened by one digit: 70000 × 10 = 700000, which lies
            // in the creditor range 700000–999999.
            Einlesen("addison", new Faktoren(), f =>
            {
                f.Neu_Skr_Laenge_Sachkonten = 5;
                f.Neu_Skr_Laenge_Personenkonten = 6;
                f.Multiplikator_Sachkonten = 10;
                f.Multiplikator_Personenkonten = 10;
                f.Neu_Skr_Bis_Sachkonten = 99999;
                f.Neu_Skr_Von_Debitoren = 100000;
                f.Neu_Skr_Bis_Debitoren = 699999;
                f.Neu_Skr_Von_Kreditoren = 700000;
                f.Neu_Skr_Bis_Kreditoren = 999999;
            });
            Assert.Empty(m.Texte);
        }

        string[] import = File.ReadAllLines(Path.Combine(Export, "1001", "Fibu", "01012024", "Addisonimport.csv"), Encoding.GetEncoding(1252));
        // The whole account record is compared, including its empty trailing fields.
        Assert.Contains("K;1001;01.01.2024;700000;\"Lieferant Beispiel\";\"Lieferant Beispiel\";\"\";\"\";\"\";;\"\";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;", import);
    }
}
