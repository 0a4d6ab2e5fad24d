using System.IO;
using System.Text;
using Xunit;

/// <summary>Xba (cp1252, GDPdU with header lines, registered only under Statics.IsVorabstand, chosen by name): aofir (client, fiscal year), aokto (accounts by ObjectID and Kontotyp), aobzl (one line per account side referring to accounts by ObjectID; SV "Wahr" is a carry-forward).</summary>
public class XbaTests : ProviderLauf
{
    [Fact]
    public void Xba_NachAddison()
    {
        Lauf("Xba", Daten("Xba"));

        Assert.Equal("Xba Muster GmbH", mandant.Name1);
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
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[12] == "9000" && z[15] == "7");
    }

    [Fact]
    public void Xba_WjInAnfuehrungszeichen()
    {
        string quelle = Kopie(Daten("Xba"));
        File.WriteAllText(Path.Combine(quelle, "aofir.csv"), "ObjectID;WJBeginn;WJEnde;Bezeichnung;Strasse;PLZ;Ort;Telefon;Fax;EMail;URL;Steuernummer;UStID\r\n"
            + "\"F1\";\"2024-01-01\";\"2024-12-31\";\"Xba Muster GmbH\";\"Hauptstr. 1\";\"12345\";\"Musterstadt\";;;;;\"123/456/78901\";\"DE123456789\"\r\n", Encoding.GetEncoding(1252));

        Lauf("Xba", quelle);

        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
    }
}
