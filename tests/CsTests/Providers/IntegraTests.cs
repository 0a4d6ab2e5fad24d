using Xunit;

/// <summary>Integra (LF line ends, header rows): ssk100.csv general ledger, bfi100.csv postings whose account kind 1/2 turns a person number into a customer (1...) or supplier (7...) account; each line against the clearing account.</summary>
public class IntegraTests : ProviderLauf
{
    [Fact]
    public void Integra_NachAddison()
    {
        Lauf("Integra", Daten("Integra"));

        Assert.Equal("Integra Muster GmbH", mandant.Name1);
        Assert.Equal("3", mandant.SKR);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";1200;") && z.Contains("Bank"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", Verrechnung);
        EnthaeltBuchung(b, "8400", "RE1", "-119", Verrechnung);
        EnthaeltBuchung(b, "70001", "ER7", "-50", Verrechnung);
        EnthaeltBuchung(b, "4930", "ER7", "50", Verrechnung);
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[15] == "7");
    }
}
