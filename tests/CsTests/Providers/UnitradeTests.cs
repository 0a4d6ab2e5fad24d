using Xunit;

/// <summary>Unitrade (cp1252, GDPdU): *_kto.csv (accounts, customers and suppliers with their collective account, whose postings are skipped), *_buch.csv (one line per account side, US decimals, S/H), *_susa.csv (header line, balances).</summary>
public class UnitradeTests : ProviderLauf
{
    [Fact]
    public void Unitrade_NachAddison()
    {
        Lauf("Unitrade", Daten("Unitrade"));

        Assert.Equal("1001", mandant.Mandantennummer);
        Assert.Equal("Unitrade Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        Assert.DoesNotContain(b, z => z[4] == "1400");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
