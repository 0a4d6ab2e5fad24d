/*
 * Drives BuildMTA through its posting, supplier and fixed-asset constructors and checks the MTA
 * file it writes, reading the file back as ISO-8859-15 and matching its key=value and [section]
 * lines. Every test goes through Schreibe, which first calls BuildMTA.Init, then builds the writer
 * from the factory and runs SchreibeBuchungenMta, all inside a Meldungen so that a message box
 * fails the test. xUnit makes a new instance for each test, so each test gets its own folder and
 * its own faktoren.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder;
using TelroVo.Toolbox.MTABuilder.Daten;
using TelroVo.Toolbox.MTABuilder.Funktion;
using Xunit;
using InventarBewegung = TelroVo.Toolbox.Common.Parameter.InventarBewegung;

/// <summary>
/// BuildMTA writes the AKTE transfer file (MTA) for one client and fiscal year from the Daten
/// objects, as Common.Ausgabe's Akte.DoExport calls it; the file is ISO-8859-15.
/// </summary>
public class BuildMtaTests : IDisposable
{
    /// <summary>
    /// Guid format N gives 32 hex digits without hyphens, so each instance writes into its own
    /// folder and no file left by another test can satisfy an assertion.
    /// </summary>
    private readonly string Ausgabe = Path.Combine(Path.GetTempPath(), "MTABuilder_" + Guid.NewGuid().ToString("N"));
    private readonly Mandant mandant = new Mandant { MandNr = "10001", WjVon = "2024.01.01", WjBis = "2024.12.31" };
    private readonly Faktoren faktoren = new Faktoren { ProviderName = "addison" };

    public BuildMtaTests() => Directory.CreateDirectory(Ausgabe);

    /// <summary>
    /// Takes a factory rather than a built BuildMTA so that the constructor runs only after Init.
    /// Returns what SchreibeBuchungenMta reports.
    /// </summary>
    private bool Schreibe(Func<BuildMTA> neu)
    {
        using (var m = new Meldungen())
        {
            // Init first, as Akte.DoExport does: it also clears the static output path.
            BuildMTA.Init();
            // Both redirection objects are built from the same client number as the Mandant.
            bool ok = neu().SchreibeBuchungenMta("GDPdU-Konverter", faktoren, new BkUmleiten(mandant.MandNr), new KkUmleiten(mandant.MandNr), 1, false);
            // An empty list means no message box was shown while writing. This is checked before
            // the result, so a reported error shows up as its message text.
            Assert.Empty(m.Texte);
            return ok;
        }
    }

    [Fact]
    public void FibuBuchungen_ErgebenMtaDateiInIso885915()
    {
        // Two postings, in months 3 and 7. The first carries the euro sign that the encoding
        // checks need, and the second has a negative amount.
        var buchungen = new List<Buchung>
        {
            new Buchung { KONTO = "1200", GEGENKONTO = "8400", BETRAG = 119.5, BELEGDATUM = "15.03.2024", WjMonat = 3, BELEGNR = "R-17", BUCHUNGSTEXT = "Erlös 5 € Bonus", BUCHUNGSKREIS = 0 },
            new Buchung { KONTO = "1200", GEGENKONTO = "1590", BETRAG = -20, BELEGDATUM = "02.07.2024", WjMonat = 7, BELEGNR = "G-3", BUCHUNGSTEXT = "Gutschrift" },
        };
        var sachkonten = new List<Sachkonto> { new Sachkonto { KONTO = "8400", BEZEICHNUNG = "Erlöse 19 % USt" } };

        Assert.True(Schreibe(() => new BuildMTA(mandant, buchungen, sachkonten, Ausgabe, 0)));

        // The name is Buchung_Meta_, then the client number, then the fiscal year from WjVon and
        // WjBis without dots.
        string datei = Path.Combine(Ausgabe, "Buchung_Meta_10001_20240101-20241231.mta");
        Assert.True(File.Exists(datei));
        // No file of the same name ending in .tmp may remain after a successful write.
        Assert.False(File.Exists(Path.ChangeExtension(datei, ".tmp")));
        byte[] roh = File.ReadAllBytes(datei);
        Assert.Contains((byte)0xA4, roh);            // € in ISO-8859-15 (0x80 in Windows-1252)
        // 0x80 would appear only if the euro sign had been written as Windows-1252. ö is 0xF6 in
        // both encodings, so it cannot produce 0x80.
        Assert.DoesNotContain((byte)0x80, roh);
        // Splits on CRLF and on LF and keeps empty entries, which is why the final checks skip
        // zero-length lines.
        string[] zeilen = Encoding.GetEncoding("ISO-8859-15").GetString(roh).Split(new[] { "\r\n", "\n" }, StringSplitOptions.None);

        Assert.Equal("ExportedSystem=\"Akte\"", zeilen[0]);
        Assert.Equal("[Mandant]", zeilen.First(z => z.Trim().StartsWith("[")));
        // Compared untrimmed, so the two-space indent of keys inside a section is part of the
        // expectation.
        Assert.Contains("  plManNr=10001", zeilen);
        // One [FibBuchung] per month with postings, one [Buchungssatz] per posting.
        Assert.Equal(new[] { "3", "7" }, zeilen.Where(z => z.Trim().StartsWith("pbyMonat=")).Select(z => z.Split('=')[1]));
        Assert.Equal(2, zeilen.Count(z => z.Trim() == "[Buchungssatz]"));
        Assert.Contains(zeilen, z => z.Trim() == "psText=Erlös 5 € Bonus");
        Assert.Contains(zeilen, z => z.Trim() == "plSkNr_Soll=1200");
        // A negative amount is a credit posting: the accounts swap sides.
        Assert.Contains(zeilen, z => z.Trim() == "plSkNr_Soll=1590");
        Assert.Contains(zeilen, z => z.Trim() == "psBezeichnung=Erlöse 19 % USt");
        Assert.Equal("[END]", zeilen.Last(z => z.Length > 0));
        // Each section header other than [END] must be matched by one [END], so every section is
        // closed. [END] is left out of the left-hand count because it also starts with a bracket.
        Assert.Equal(zeilen.Count(z => z.Trim().StartsWith("[") && z.Trim() != "[END]"), zeilen.Count(z => z.Trim() == "[END]"));
    }

    [Fact]
    public void Lieferanten_PflichtfelderAuchLeerGeschrieben()
    {
        var lieferanten = new List<Personenkonto> { new Personenkonto { KONTO = "70001", BEZEICHNUNG = "Müller", KURZBEZ = "Müller" } };

        Assert.True(Schreibe(() => new BuildMTA(mandant, BuildMTA.DatenArt.LIE, lieferanten, Ausgabe)));

        string[] zeilen = File.ReadAllLines(Path.Combine(Ausgabe, "Lieferant_10001_20240101-20241231.mta"), Encoding.GetEncoding("ISO-8859-15"));
        Assert.Contains(zeilen, z => z.Trim() == "plLILiefNr=70001");
        // Required supplier fields are written even when empty; optional ones (plSammel) are not.
        Assert.Contains(zeilen, z => z.Trim() == "psZuHaenden=");
        Assert.DoesNotContain(zeilen, z => z.Trim().StartsWith("plSammel="));
        Assert.Contains(zeilen, z => z.Trim() == "psNachname=");
    }

    [Fact]
    public void Wirtschaftsgut_Neuzugang_BruttoAusEntwicklung_AbgangOhneAnfangswertEntfaellt()
    {
        faktoren.ProviderName = "bab";
        // An AKHKBeginnWj of 0 means the asset has no cost at year start, which is what makes the
        // 2100 disposal drop out.
        var stamm = new List<Wirtschaftsgut> { new Wirtschaftsgut { WgId = "7", Inventarnummer = "INV-7", InventarBezeichnung = "Stapler", FibuKonto = 420, Buchungskreis = 0, AKHKBeginnWj = 0 } };
        // Has the same Inventarnummer and FibuKonto as the asset. Its Akhk_Zugang of 1500 is what
        // the acquisition must carry instead of 999.
        var entwicklung = new List<Inventarentwicklung> { new Inventarentwicklung { Inventarnummer = "INV-7", FibuKonto = 420, Akhk_Zugang = 1500 } };
        var bewegungen = new List<InventarBewegung>
        {
            // New acquisition: AhkBetrag is replaced by the year's addition from the development record.
            new InventarBewegung { WgId = "7", KontoNrNeu = 420, BewegArtNr = "1300", KzIntExt = "E", AhkBetrag = "999", BewegDatum = "01.04.2024", BuchTxt = "Kauf" },
            // Disposal (2100) of an asset without cost at year start is not exported.
            new InventarBewegung { WgId = "7", KontoNrNeu = 420, BewegArtNr = "2100", KzIntExt = "E", AhkBetrag = "100", BewegDatum = "01.10.2024", BuchTxt = "Abgang" },
        };

        Assert.True(Schreibe(() => new BuildMTA("1", mandant, faktoren, stamm, entwicklung, bewegungen,
            new List<Investitionsabzugsbetrag>(), new List<InvestitionsabzugsbetragInvZuordnung>(), "", Ausgabe, Ausgabe)));

        string[] zeilen = File.ReadAllLines(Path.Combine(Ausgabe, "Wirtschaftsgut_10001_20240101-20241231.mta"), Encoding.GetEncoding("ISO-8859-15"));
        Assert.Equal(1, zeilen.Count(z => z.Trim() == "[Bewegung]"));
        Assert.Contains(zeilen, z => z.Trim() == "pbyBewegungsart=1");
        // The 1500 from the development record is written with a comma and two decimals, not the
        // 999 given in AhkBetrag.
        Assert.Contains(zeilen, z => z.Trim() == "pcBetragBrutto=1500,00");
        Assert.DoesNotContain(zeilen, z => z.Trim() == "psText=Abgang");
    }

    [Fact]
    public void Buchungen_NachJahresende_AbweichendesWj_LetzterWjMonat()
    {
        var juliJuni = new Mandant { MandNr = "10001", WjVon = "2024.07.01", WjBis = "2025.06.30" };
        var buchungen = new List<Buchung> { new Buchung { KONTO = "1200", GEGENKONTO = "8400", BETRAG = 10, BELEGDATUM = "30.06.2025", WjMonat = 13, BELEGNR = "A-1", BUCHUNGSTEXT = "Abschluss" } };

        Assert.True(Schreibe(() => new BuildMTA(juliJuni, buchungen, new List<Sachkonto>(), Ausgabe, 0)));

        string[] zeilen = File.ReadAllLines(Path.Combine(Ausgabe, "Buchung_Meta_10001_20240701-20250630.mta"), Encoding.GetEncoding("ISO-8859-15"));
        // Month 13 is kept as pbyMonat, while the booking period is the first of June 2025, the
        // last fiscal month. The order of the two lines is also checked.
        Assert.Equal(new[] { "pbyMonat=13", "pdtBuchzeitraum=01.06.2025" }, zeilen.Select(z => z.Trim()).Where(z => z.StartsWith("pbyMonat=") || z.StartsWith("pdtBuchzeitraum=")));
    }

    [Fact]
    public void Wirtschaftsgut_SonderAfaMitIab_SchreibtIabDatumUndBezeichnung()
    {
        faktoren.ProviderName = "bab";
        var stamm = new List<Wirtschaftsgut> { new Wirtschaftsgut { WgId = "7", Inventarnummer = "INV-7", InventarBezeichnung = "Stapler", FibuKonto = 420, Buchungskreis = 0, AKHKBeginnWj = 5000 } };
        var bewegungen = new List<InventarBewegung> { new InventarBewegung { WgId = "7", KontoNrNeu = 420, BewegKey = "1", BewegArtNr = "2300", KzIntExt = "E", AhkBetrag = "1000", BewegDatum = "01.04.2024", BuchTxt = "IAB-Hinzurechnung" } };
        var iab = new List<Investitionsabzugsbetrag> { new Investitionsabzugsbetrag { BereichsId = "0", InvestID = "55", FlagStatus = "1", InvestBez = "IAB Stapler", InvestAnfDat = "01.01.2022" } };
        var zuordnung = new List<InvestitionsabzugsbetragInvZuordnung> { new InvestitionsabzugsbetragInvZuordnung { BereichsId = "0", WgID = "7", InvestID = "55" } };

        Assert.True(Schreibe(() => new BuildMTA("1", mandant, faktoren, stamm, new List<Inventarentwicklung>(), bewegungen, iab, zuordnung, "", Ausgabe, Ausgabe)));

        string[] zeilen = File.ReadAllLines(Path.Combine(Ausgabe, "Wirtschaftsgut_10001_20240101-20241231.mta"), Encoding.GetEncoding("ISO-8859-15"));
        // Each value must appear exactly once: the date taken from InvestAnfDat and the name taken
        // from InvestBez.
        Assert.Equal(new[] { "pdtIABDatum=01.01.2022", "psIABBez=IAB Stapler" }, zeilen.Select(z => z.Trim()).Where(z => z.StartsWith("pdtIABDatum=") || z.StartsWith("psIABBez=")));
    }

    public void Dispose() => Directory.Delete(Ausgabe, true);
}
