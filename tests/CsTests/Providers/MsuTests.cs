using Xunit;

/// <summary>msu (UTF-8): mandant.txt (client; the fiscal year from the name of journal2024.txt), kontenrahmen.txt (general ledger by length, customers and suppliers by range), journal2024.txt (postings with debit and credit account).</summary>
public class MsuTests : ProviderLauf
{
    [Fact]
    public void Msu_NachAddison()
    {
        Lauf("msu", Daten("Msu"));

        Assert.Equal("msu Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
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
