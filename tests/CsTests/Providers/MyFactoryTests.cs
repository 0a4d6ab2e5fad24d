using Xunit;

/// <summary>myfactory (UTF-8): impersonalaccount (general ledger), addresses + customers/suppliers (D/K numbers, the letter replaced by the prefix 1/7), bookingdetails (account or personal account, contra account, debit/credit/tax, period); index.xml gives the fiscal year.</summary>
public class MyFactoryTests : ProviderLauf
{
    [Fact]
    public void MyFactory_NachAddison()
    {
        Lauf("MyFactory", Daten("MyFactory"));

        Assert.Equal("myfactory Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "4930");
        Assert.Equal(4, b.Length);
    }
}
