/*
 * Runs the Timeline import over the sample folder and checks client, import lines and postings,
 * each of which goes against the clearing account. The second test marks the opening period as EB
 * instead of 1 and checks that the opening posting still gets the date 01.01.2024.
 */
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

/// <summary>Timeline (cp1252, GDPdU, registered only under Statics.IsVorabstand, chosen by name): kontostammdaten (ktoart 1/2/3), buchungssaetze_gdpdu (one line per account side, US decimals, opening balances against "Saldenvorträge"); buchungsbelege_kontierungen is only recognised.</summary>
public class TimeLineTests : ProviderLauf
{
    [Fact]
    public void TimeLine_NachAddison()
    {
        Lauf("Timeline", Daten("TimeLine"));

        Assert.Equal("Timeline Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        string vk = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
        EnthaeltBuchung(b, "10001", "RE1", "119", vk);
        EnthaeltBuchung(b, "8400", "RE1", "-119", vk);
        EnthaeltBuchung(b, "70001", "ER7", "-50", vk);
        // The opening balance of 1200 is checked field by field: 1000 against 9000 with 7 in field
        // 15.
        Assert.Contains(b, z => z[4] == "1200" && z[9] == "1000" && z[12] == "9000" && z[15] == "7");
    }

    [Fact]
    public void TimeLine_EroeffnungsperiodeEB()
    {
        string quelle = Kopie(Daten("TimeLine"));
        string buchungen = Path.Combine(quelle, "buchungssaetze_gdpdu.csv");
        // Only lines with period 1 on 20240101 are changed.
        File.WriteAllText(buchungen, File.ReadAllText(buchungen, Encoding.GetEncoding(1252)).Replace(";1;20240101;", ";EB;20240101;"), Encoding.GetEncoding(1252));

        Lauf("Timeline", quelle);

        // Single also fails if the EB line of 1200 is missing or appears twice.
        Assert.Equal("01.01.2024", Buchungen().Single(z => z[4] == "1200" && z[6] == "EB")[2]);
    }
}
