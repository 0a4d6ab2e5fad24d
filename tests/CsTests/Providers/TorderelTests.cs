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

    [Fact]
    public void Torderel_AnlagenMitLeerzeileAmEnde_WerdenUmgeschrieben()
    {
        // Under a chart change the asset files are rewritten line by line; the blank line that ends
        // each file holds no asset and is passed over.
        string quelle = Kopie(Daten("Torderel"));
        string stamm = "1;" + string.Join(";", Enumerable.Repeat("0", 32)) + ";4930";
        string entwicklung = "1;480;" + string.Join(";", Enumerable.Repeat("0", 28));
        string bewegung = "1;" + string.Join(";", Enumerable.Repeat("0", 16)) + ";480";
        File.WriteAllText(Path.Combine(quelle, "InventarStamm.csv"), stamm + "\r\n\r\n");
        File.WriteAllText(Path.Combine(quelle, "Inventarentwicklung.csv"), entwicklung + "\r\n\r\n");
        File.WriteAllText(Path.Combine(quelle, "InventarBewegung.csv"), bewegung + "\r\n\r\n");
        faktoren.Beraternummer = 1234;
        faktoren.Chk_Anlagenbuchhaltung = true;
        faktoren.KrWechselAktiv = true;

        Lauf("Torderel", quelle);

        string anl = Path.Combine(Export, "1234", "1001", "ANL", "01012024");
        System.Func<string, string> umgeschrieben = z => string.Join(";", z.Split(';').Select((f, i) => i == 0 ? f : "\"" + f + "\""));
        Assert.Equal(new[] { umgeschrieben(stamm) }, File.ReadAllLines(Path.Combine(anl, "InventarStamm.csv")));
        Assert.Equal(new[] { umgeschrieben(entwicklung) }, File.ReadAllLines(Path.Combine(anl, "Inventarentwicklung.csv")));
        Assert.Equal(new[] { umgeschrieben(bewegung) }, File.ReadAllLines(Path.Combine(anl, "InventarBewegung.csv")));
    }

    [Fact]
    public void Torderel_OhneIndexXml_FeldlisteAusIndexCsv()
    {
        // An export without index.xml names its fields in index.csv (file; position; field), one
        // line per field in column order; the postings are read by that list.
        string quelle = Kopie(Daten("Torderel"));
        var felder = System.Xml.Linq.XDocument.Load(Path.Combine(quelle, "index.xml")).Descendants("Table")
            .SelectMany(t => t.Descendants("VariableColumn").Select((c, i) => (string)t.Element("URL") + ";" + (i + 1) + ";" + (string)c.Element("Name")));
        File.WriteAllLines(Path.Combine(quelle, "index.csv"), felder, Encoding.GetEncoding(1252));
        File.Delete(Path.Combine(quelle, "index.xml"));
        faktoren.Beraternummer = 1234;

        Lauf("Torderel", quelle);

        string fibu = Path.Combine(Export, "1234", "1001", "Fibu", "01012024");
        string[][] b = File.ReadAllLines(Path.Combine(fibu, "Addisonimport.csv"), Encoding.GetEncoding(1252)).Where(z => z.StartsWith("B;1001;")).Select(z => z.Split(';')).ToArray();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(3, b.Length);
    }
}
