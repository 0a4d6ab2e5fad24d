using Xunit;

/// <summary>abas: kontenstamm_h (accounts, customers, suppliers), buchungen_r (one line per side against the clearing account), sachkontensalden_r.</summary>
public class AbasTests : ProviderLauf
{
    [Fact]
    public void Abas_NachAddison()
    {
        var tpi = Lauf("abas", "Abas");

        Assert.Equal("Abas Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";1200;") && z.Contains("Bank"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Muster"));
        Assert.Contains(import, z => z.Contains(";70002;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        EnthaeltSaldo("1200", "1119");
    }
}
