using Xunit;

/// <summary>Syska (UTF-8, GDPdU without header lines): fibu_firmendaten, fibu_konto (accounts, customers, suppliers by c_kontoart), fibu_belegzeile (one line per account side against the clearing account), fibu_periodensaldo (opening balance also as a carry-forward posting).</summary>
public class SyskaTests : ProviderLauf
{
    [Fact]
    public void Syska_NachAddison()
    {
        Lauf("Syska", Daten("Syska"));

        Assert.Equal("Syska Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[12] == "9000" && z[15] == "7");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }
}
