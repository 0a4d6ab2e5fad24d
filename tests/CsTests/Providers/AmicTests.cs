using Xunit;

/// <summary>Amic (only under IsVorabstand in the list, chosen here by name): accounts from positionen*.csv (index.xml names its columns); the postings are built from the balances of susa*.csv (opening balance and the year's movement per account).</summary>
public class AmicTests : ProviderLauf
{
    [Fact]
    public void Amic_NachAddison()
    {
        Lauf("Amic", "Amic");

        Assert.Equal("Amic Autohaus", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        EnthaeltBuchung(b, "1200", "Saldenvortrag", "119", "1590");
        EnthaeltBuchung(b, "8400", "Saldenvortrag", "-119", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
