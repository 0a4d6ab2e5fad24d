using System.Linq;
using Xunit;

/// <summary>AS400-Schilling (cp1252): fixed-width records in sachstamm, debistamm, kredstamm, bubew, sachsusa/debisusa/kredsusa and debiop; the client from index.xml. The open item also goes to AKTE.</summary>
public class SchillingTests : Providers4Lauf
{
    [Fact]
    public void Schilling_NachAddisonUndAkte()
    {
        var tpi = Lauf("AS400-Schilling", Daten("Schilling"), 8, 8);

        Assert.Equal("42", mandant.Mandantennummer);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        // One line per account side, each against the clearing account (Aufbereitungsart "Verrechnungskonto").
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "1200", "BA1", "119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        Assert.Equal(238, tpi.ListeOffenePosten.Single().BETRAG);

        string[] opos = Akte(tpi, "OPOS");
        Assert.Contains("plSkNr_Soll=10001", opos);
        Assert.Contains("pcBetrag=238", opos);
        Assert.Contains("psBeleg1=RE2", opos);
        Assert.Contains("pdtDatum_Beleg_OP=31.03.2024", opos);
    }
}
