using Xunit;

/// <summary>BMD (UTF-8): sachkonten, personenkonten_debitoren/_kreditoren and the account ledger kontoblatt.csv (index.xml names the columns; journal.csv is what the choice checks for). Opening balances carry the symbol EB.</summary>
public class BmdTests : ProviderLauf
{
    [Fact]
    public void Bmd_NachAddison()
    {
        Lauf("BMD", "Bmd");

        Assert.Equal("BMD Handel GmbH", mandant.Name1);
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
