using Xunit;

/// <summary>CAO: sales invoices from vk-rechnungen.csv become postings customer to revenue (revenue account by the VAT column that holds an amount) and the customer accounts; index.xml gives name and address.</summary>
public class CaoTests : ProviderLauf
{
    [Fact]
    public void Cao_NachAddison()
    {
        Lauf("CAO", "Cao");

        Assert.Equal("CAO Shop GmbH", mandant.Name1);
        Assert.Equal("Leipzig", mandant.Ort);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";10002;") && z.Contains("Kunde Schmidt"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "10002", "RE2", "50", "8100");
    }
}
