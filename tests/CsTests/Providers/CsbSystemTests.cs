using Xunit;

/// <summary>CSB-System (only under IsVorabstand in the list, chosen here by name): one fb-daten table (index.xml names its columns) gives accounts and postings; opening balances are of type SV.</summary>
public class CsbSystemTests : ProviderLauf
{
    [Fact]
    public void CsbSystem_NachAddison()
    {
        Lauf("CSB-System", "CsbSystem");

        Assert.Equal("CSB Lebensmittel AG", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
    }
}
