using Xunit;

/// <summary>MonKey (cp1252, TAB): mandant.txt (client; the fiscal year from the name of buchungen2024.txt), kontenrahmen2024.txt (accounts, customers, suppliers), sachkonten/debitoren/kreditoren2024.txt (account sheets; "EB-Wert:" lines are opening balances).</summary>
public class MonKeyTests : ProviderLauf
{
    [Fact]
    public void MonKey_NachAddison()
    {
        Lauf("MonKey", Daten("MonKey"));

        Assert.Equal("MonKey Muster", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "Saldovortrag", "1000", "9000");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        Assert.Equal(7, b.Length);
    }
}
