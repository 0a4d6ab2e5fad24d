/*
 * Runs the Simba import over the sample folder and checks client, import lines, postings, balances
 * and the single asset, then writes the AKTE files for postings and assets from that same run. The
 * second test appends two January lines to the balance file of a copy and checks the summed
 * balance of 4930.
 */
using System.IO;
using System.Linq;
using Xunit;

/// <summary>Simba (cp1252, GDPdU): kontenplan.asc (accounts that the balance file names), *_bb.asc (postings), *_kw.asc (balances: opening against 9000 in month 1, year movements in month 12), *_an.asc (assets, US decimals). The postings and the asset also go to AKTE.</summary>
public class SimbaTests : ProviderLauf
{
    [Fact]
    public void Simba_NachAddisonUndAkte()
    {
        var tpi = Lauf("Simba", Daten("Simba"));

        Assert.Equal("Simba Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
        Assert.Equal("PC Buero", tpi.ListeInventarstamm.Single().InventarBezeichnung);

        // Set after the run and just before the AKTE files are written; the Wirtschaftsgut checks
        // below come after it.
        faktoren.Chk_Anlagenbuchhaltung = true;
        string[] mta = Akte(tpi, "Buchung_Meta");
        Assert.Equal(3, mta.Count(z => z == "[Buchungssatz]"));
        Assert.Contains("plSkNr_Soll=10001", mta);
        Assert.Contains("plSkNr_Haben=8400", mta);
        Assert.Contains("psText=Zahlung Müller", mta);
        string[] anlagen = Akte(tpi, "Wirtschaftsgut");
        Assert.Contains("psBezeichnung=PC Buero", anlagen);
        Assert.Contains("plAnlStammKontoNr=420", anlagen);
        Assert.Contains("pdtAnschaffungsdatum=15.01.2023", anlagen);
        // The asset file uses US decimals; the AKTE value is written with a decimal comma.
        Assert.Contains("pcAnschaffungskosten=3000,00", anlagen);
        Assert.Contains("pcBuchwertAnfangWJ=2000,00", anlagen);
    }

    [Fact]
    public void Simba_Januarbewegungen_Summiert()
    {
        string quelle = Kopie(Daten("Simba"));
        // Two movements of 30 and 20 for 4930 in period 202401; the expected balance 100 is the
        // sample's 50 from ER7 plus both, while AB stays 0.
        File.AppendAllText(Path.Combine(quelle, "00042_kw.asc"), "42;;;;;;;4930;0;202401;30,00\r\n42;;;;;;;4930;0;202401;20,00\r\n");

        Lauf("Simba", quelle);

        Assert.Equal("4930;\"Bürobedarf\";0;100", Ausgabe("Saldenliste.csv").Single(z => z.StartsWith("4930;")));
    }
}
