using Xunit;

/// <summary>eGECKO: sachkonto, personenkonto, fibukontierung and kontoblattgeschaeftsjahr .csv (index.xml names the columns and gives the fiscal year of FibuKontierung.csv); person accounts get the prefix digit of the form.</summary>
public class EgeckoTests : ProviderLauf
{
    [Fact]
    public void Egecko_NachAddison()
    {
        Lauf("eGECKO", "Egecko");

        Assert.Equal("eGECKO Maschinenbau GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";110001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";770001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "110001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "770001", "ER7", "-50", "1590");
        EnthaeltBuchung(b, "1200", "", "1000", "9000");
    }

    [Fact]
    public void Egecko_SollHabenAusDerSpalteDesIndex()
    {
        Lauf("eGECKO", "EgeckoSpalten");

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "770001", "ER7", "-50", "1590");
    }
}
