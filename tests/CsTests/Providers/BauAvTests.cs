using Xunit;

/// <summary>bauAV: konto, debi, kredi, buch (journal) and ebuch (its single lines) .csv with header lines; index.xml names the columns and gives the fiscal year. A journal posting is taken when ebuch holds its number.</summary>
public class BauAvTests : ProviderLauf
{
    [Fact]
    public void BauAv_NachAddison()
    {
        Lauf("bauAV", "BauAv");

        Assert.Equal("Bau Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
    }
}
