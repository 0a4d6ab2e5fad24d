using Xunit;

/// <summary>Micos (only under IsVorabstand in the list, chosen here by name): fibu_sachkonten, fibu_personenkonten, fibu_buchungskopf (voucher, dates, opening-balance kind) and fibu_buchungen (lines with S/H sign) .txt; index.xml names the columns.</summary>
public class MicosTests : ProviderLauf
{
    [Fact]
    public void Micos_NachAddison()
    {
        Lauf("Micos", Daten("Micos"));

        Assert.Equal("Micos Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        Assert.Equal(5, b.Length);
    }

    [Fact]
    public void Micos_BuchIdNichtInErsterSpalte()
    {
        Lauf("Micos", Daten("MicosBuchIdHinten"));

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        Assert.Equal(5, b.Length);
    }
}
