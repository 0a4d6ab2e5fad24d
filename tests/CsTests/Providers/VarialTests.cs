using Xunit;

/// <summary>Varial (cp1252, GDPdU with header lines): firma, sachkonto, personenkonto (collective accounts are skipped in the postings), sach-/debitoren-/kreditorenbuchungen (account sheets, Buchungsart "SV" as carry-forward).</summary>
public class VarialTests : ProviderLauf
{
    [Fact]
    public void Varial_NachAddison()
    {
        Lauf("Varial", Daten("Varial"));

        Assert.Equal("7", mandant.Mandantennummer);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        Assert.DoesNotContain(b, z => z[4] == "1400");
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[12] == "9000" && z[15] == "7");
    }
}
