using Xunit;

/// <summary>HSC-FinanzPlus: betrieb.csv, sachkonten, kunden, lieferanten and buchungen.csv (account sheets, each line against the clearing account; "EB" texts are opening balances); the fiscal year comes from the index.xml comment.</summary>
public class HscFinanzPlusTests : ProviderLauf
{
    [Fact]
    public void HscFinanzPlus_NachAddison()
    {
        Lauf("HSC-FinanzPlus", Daten("HscFinanzPlus"));

        Assert.Equal("Hsc Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[15] == "7");
        Assert.Equal(4, b.Length);
    }
}
