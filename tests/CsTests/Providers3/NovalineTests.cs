using Xunit;

/// <summary>Novaline (cp1252, TAB): sachkonten, adressen + debitoren/kreditoren (collective accounts skipped), buchungen.csv (one line per side with S/H flag and period; the lines of one posting number are joined), staaten.csv; index.xml gives client and fiscal year.</summary>
public class NovalineTests : Providers3Lauf
{
    [Fact]
    public void Novaline_NachAddison()
    {
        Lauf("Novaline", Daten("Novaline"));

        Assert.Equal("Novaline Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
    }
}
