using Xunit;

/// <summary>ADDISON GDPdU export: index.xml names the columns of konto, buchung and svliste .csv in the fiscal-year folder (MMYYMMYY) two levels below it.</summary>
public class AddisonTests : ProviderLauf
{
    [Fact]
    public void Addison_NachAddison()
    {
        Lauf("ADDISON", "Addison");

        Assert.Equal("Addison Muster KG", mandant.Name1);
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
