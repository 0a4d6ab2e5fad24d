using System.Linq;
using Xunit;

/// <summary>Eurodata: stammdaten.csv (client, advisor and client number) and index.xml (fiscal year in the name of the first table) beside susa_0 (accounts and balances) and journal2_0 (postings) in the export's subfolder.</summary>
public class EurodataTests : ProviderLauf
{
    [Fact]
    public void Eurodata_NachAddison()
    {
        Lauf("Eurodata", "Eurodata");

        Assert.Equal("Eurodata Bäckerei GmbH", mandant.Name1);
        Assert.Equal(1001, faktoren.Mandant_Nummer_Neu);
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "10001", "BA1", "-119", "1200");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    /// <summary>Fiscal year July to June; RE2 is one invoice to a customer split over two revenue accounts.</summary>
    [Fact]
    public void Eurodata_SplitrechnungGegenDebitor()
    {
        Lauf("Eurodata", "EurodataWjJuli");

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE2", "200", "");
        EnthaeltBuchung(b, "8300", "RE2", "-100", "10001");
    }

    [Fact]
    public void Eurodata_WjMonatAbWirtschaftsjahresbeginn()
    {
        var tpi = Lauf("Eurodata", "EurodataWjJuli");

        Assert.Equal(9, tpi.ListeBuchung.First(x => x.BELEGNR == "RE1").WjMonat);
    }
}
