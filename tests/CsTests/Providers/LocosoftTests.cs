using Xunit;

/// <summary>Loco-Soft (TAB, no header rows): d311 accounts, d111 persons (K = customer, L = supplier), d371 account sheets (cents, yyyyMMdd, 91xx statistics accounts left out), sachkontenwerte balances (opening balance with inverted sign); client and fiscal year from index.xml.</summary>
public class LocosoftTests : ProviderLauf
{
    [Fact]
    public void Locosoft_NachAddison()
    {
        Lauf("Loco-Soft", Daten("Locosoft"));

        Assert.Equal("Loco Muster GmbH", mandant.Name1);
        Assert.Equal("20095", mandant.Plz);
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
        Assert.DoesNotContain(b, z => z[6] == "AB1");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
