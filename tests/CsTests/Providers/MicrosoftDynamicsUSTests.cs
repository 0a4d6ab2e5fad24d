using Xunit;

/// <summary>Microsoft Dynamics US (UTF-8, no header rows): gl_account, customer, vendor, gl_entry .txt; lines on the collective accounts go to the customer or supplier named as origin, the lines of one transaction are joined into postings.</summary>
public class MicrosoftDynamicsUSTests : ProviderLauf
{
    [Fact]
    public void MicrosoftDynamicsUS_NachAddison()
    {
        Lauf("MicrosoftDynamicsUS", Daten("MicrosoftDynamicsUS"));

        Assert.Equal("Dynamics US Muster Inc", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "10001");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
