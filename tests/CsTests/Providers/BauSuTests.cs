using Xunit;

/// <summary>BauSu (only under IsVorabstand in the list, chosen here by name): kto.asc and buchsa.asc (index.xml names the columns), mowert.asc monthly values with the opening balance in period 00.</summary>
public class BauSuTests : ProviderLauf
{
    [Fact]
    public void BauSu_NachAddison()
    {
        Lauf("BauSu", "BauSu");

        Assert.Equal("BauSu Hochbau KG", mandant.Name1);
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
