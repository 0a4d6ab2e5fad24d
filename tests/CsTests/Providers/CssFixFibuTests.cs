using Xunit;

/// <summary>CssFixFibu (only under IsVorabstand in the list, chosen here by name): TAB-separated sachkonten, kunden-/lieferantenkonten and sach-/kunden-/lieferantenbuchungen .txt with header lines (index.xml names the columns); credit amounts are negative, opening balances stand in "vortrag".</summary>
public class CssFixFibuTests : ProviderLauf
{
    [Fact]
    public void CssFixFibu_NachAddison()
    {
        Lauf("CssFixFibu", "CssFixFibu");

        Assert.Equal("CSS Technik GmbH", mandant.Name1);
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
