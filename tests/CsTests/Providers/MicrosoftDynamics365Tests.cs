using System.IO;
using Xunit;

/// <summary>Microsoft Dynamics 365 (UTF-8, German amounts): customer, vendor, glaccount (net change as balance), glentry, custledgerentry, vendorledgerentry .txt, each line against the clearing account; index.xml names the columns and the fiscal year.</summary>
public class MicrosoftDynamics365Tests : ProviderLauf
{
    [Fact]
    public void MicrosoftDynamics365_NachAddison()
    {
        Lauf("MicrosoftDynamics365", Daten("MicrosoftDynamics365"));

        Assert.Equal("Dynamics Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", faktoren.Wj_Beginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("10001", "119");
    }

    [Fact]
    public void MicrosoftDynamics365_IsoZeitraum()
    {
        // index.xml gives the validity range as ISO timestamps.
        string quelle = Kopie(Daten("MicrosoftDynamics365"));
        string index = Path.Combine(quelle, "index.xml");
        File.WriteAllText(index, File.ReadAllText(index).Replace("<From>01.01.2024</From><To>31.12.2024</To>", "<From>2024-01-01T00:00:00</From><To>2024-12-31T00:00:00</To>"));

        Lauf("MicrosoftDynamics365", quelle);

        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
    }
}
