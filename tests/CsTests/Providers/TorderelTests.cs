using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>Torderel archive export (cp1252, GDPdU without header lines): index.csv, mandantendaten (advisor, client, fiscal year, account length), bereichsuebersicht (posting areas), sachkontenstamm, debitorenkreditorenstammdaten, buchungssatzprotokoll (the line of the collective account, Kontorolle 2, is skipped), mvz (monthly balances). The files go to advisor\client\Fibu\year, as the form sets the advisor number from the client.</summary>
public class TorderelTests : ProviderLauf
{
    [Fact]
    public void Torderel_NachAddison()
    {
        faktoren.Beraternummer = 1234;
        Lauf("Torderel", Daten("Torderel"));

        Assert.Equal("1234", mandant.Beraternummer);
        Assert.Equal("1001", mandant.Mandantennummer);
        Assert.Equal("Torderel Muster GmbH", mandant.Name1);
        string fibu = Path.Combine(Export, "1234", "1001", "Fibu", "01012024");
        string[] import = File.ReadAllLines(Path.Combine(fibu, "Addisonimport.csv"), Encoding.GetEncoding(1252));
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = import.Where(z => z.StartsWith("B;1001;")).Select(z => z.Split(';')).ToArray();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(3, b.Length);
        string[] salden = File.ReadAllLines(Path.Combine(fibu, "Saldenliste.csv"), Encoding.GetEncoding(1252));
        Assert.Contains(salden, z => z.Split(';').Contains("1200") && z.Split(';').Contains("1119"));
        Assert.Contains(salden, z => z.Split(';').Contains("8400") && z.Split(';').Contains("-119"));
    }
}
