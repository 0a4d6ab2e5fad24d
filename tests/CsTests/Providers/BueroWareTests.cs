/*
 * Converts the BueroWare sample with the BüroWare provider. It then checks the client name, three
 * accounts in Addisonimport.csv and four postings, but no balances.
 */
using Xunit;

/// <summary>BüroWare: debitorenstamm, kreditorenstamm, kontenplan and journal_mit* .csv (index.xml names the columns); opening balances are marked X.</summary>
public class BueroWareTests : ProviderLauf
{
    [Fact]
    public void BueroWare_NachAddison()
    {
        Lauf("BüroWare", "BueroWare");

        Assert.Equal("BüroWare Handel", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        // The opening balance of 1200, with receipt EB1 and amount 1000, goes against 9000.
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
    }
}
