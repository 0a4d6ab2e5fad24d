using Xunit;

/// <summary>Wiso Mein Büro-Plus / Orgamax (cp1252, header lines): gobdmandant, gobdkontenplan, gobdbuchungssaetze (the collective account 10000 is replaced by the customer or supplier number the posting names, which also creates that person account).</summary>
public class WisoMeinBueroPlusTests : ProviderLauf
{
    [Fact]
    public void WisoMeinBueroPlus_NachAddison()
    {
        Lauf("Wiso Mein Büro-Plus", Daten("WisoMeinBueroPlus"));

        Assert.Equal("Büro Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(3, b.Length);
    }
}
