using System.IO;
using System.Linq;
using Xunit;

/// <summary>Lexware, chosen as "Lexware Financial Office" (TAB, header rows): firma_bp2024 (client, chart, fiscal year), ktpl_bp2024 (only accounts of the balance list), jour_bp2024 (period in the last column, tax account as its own posting), sald_bp2024.</summary>
public class LexwareTests : ProviderLauf
{
    [Fact]
    public void Lexware_NachAddison()
    {
        Lauf("Lexware Financial Office", Daten("Lexware"));

        Assert.Equal("Lexware Muster GmbH", mandant.Name1);
        Assert.Equal("3", mandant.SKR);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        Assert.Equal("31.12.2024", mandant.WjEnde);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        Assert.DoesNotContain(import, z => z.Contains("Kasse"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "100", "8400");
        EnthaeltBuchung(b, "1776", "RE1", "19", "10001");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Contains(b, z => z[4] == "1200" && z[6] == "EB1" && z[9] == "1000" && z[15] == "7");
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-100");
    }

    /// <summary>With the asset lists beside the journal, an asset's sum movement (8000) carries its acquisition cost at year end (1500), not its tax value (750).</summary>
    [Fact]
    public void Lexware_AnlagenSummeMitAhkEndeWj()
    {
        string quelle = Kopie(Daten("Lexware"));
        foreach (string datei in new[] { "listeas_bp2024.txt", "spiegeas_bp2024.txt" })
            File.Copy(Path.Combine(Daten("LexwareAnlagenbuchhaltung"), datei), Path.Combine(quelle, datei));
        faktoren.Chk_Anlagenbuchhaltung = true;
        var tpi = Lauf("Lexware Financial Office", quelle);

        Assert.Equal("1500", tpi.ListeInventarBewegung.Single(b => b.WgId == "4202" && b.BewegArtNr == "8000").AhkBetrag);
    }
}
