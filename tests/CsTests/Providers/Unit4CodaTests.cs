using Xunit;

/// <summary>Unit4Coda (cp1252, GDPdU, registered only under Statics.IsVorabstand, chosen by name): unit4coda.txt marks the export, export_*.csv holds one signed line per account side (accounts and their names come from the postings).</summary>
public class Unit4CodaTests : ProviderLauf
{
    [Fact]
    public void Unit4Coda_NachAddison()
    {
        Lauf("Unit4Coda", Daten("Unit4Coda"));

        Assert.Equal("Coda Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        EnthaeltBuchung(b, "1200", "KA1", "119", vk);
        EnthaeltBuchung(b, "8400", "KA1", "-119", vk);
        EnthaeltBuchung(b, "4930", "ER7", "50", vk);
        EnthaeltBuchung(b, "1200", "ER7", "-50", vk);
    }
}
