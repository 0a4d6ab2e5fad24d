using Xunit;

/// <summary>Lexware Büro Easy: firmenstamm, kontenplan, journal and summensaldenliste .csv (plus the VAT summary the choice checks for); accounts are written "1200 · Bank".</summary>
public class BueroEasyTests : ProviderLauf
{
    [Fact]
    public void BueroEasy_NachAddison()
    {
        Lauf("Lexware Buero Easy", "BueroEasy");

        Assert.Equal("Büro Easy GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
