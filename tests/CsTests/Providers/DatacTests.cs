using Xunit;

/// <summary>Datac (only under IsVorabstand in the list, chosen here by name): mandantinfo (client, fiscal year, lengths), sachkto, debitor, kreditor and buchungen .csv (index.xml names the columns); amounts in cents, opening balances with the text "EB Wert".</summary>
public class DatacTests : ProviderLauf
{
    [Fact]
    public void Datac_NachAddison()
    {
        Lauf("Datac", "Datac");

        Assert.Equal("Datac Brauerei KG", mandant.Name1);
        Assert.Equal(2001, faktoren.Mandant_Nummer_Neu);
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
    }
}
