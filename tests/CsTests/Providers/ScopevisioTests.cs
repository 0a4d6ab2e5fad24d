using System.IO;
using System.Linq;
using Xunit;

/// <summary>Scopevisio (cp1252, no index.xml): Firma, Kontenplan, Debitoren, Kreditoren; Sachkontenblaetter (one line per account sheet) with the personal accounts behind the collective accounts 1400/1600 taken from Buchungen.txt. The postings also go to AKTE.</summary>
public class ScopevisioTests : ProviderLauf
{
    [Fact]
    public void Scopevisio_NachAddisonUndAkte()
    {
        var tpi = Lauf("Scopevisio", Daten("Scopevisio"));

        Assert.Equal("Scopevisio Muster GmbH", mandant.Name1);
        Assert.Equal("3", mandant.SKR);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "10001", "BA1", "-119", "1200");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "4930");
        Assert.Equal(3, b.Length);

        string[] mta = Akte(tpi, "Buchung_Meta");
        Assert.Equal(3, mta.Count(z => z == "[Buchungssatz]"));
        Assert.Contains("plSkNr_Soll=10001", mta);
        Assert.Contains("plSkNr_Haben=8400", mta);
        Assert.Contains("pcBetrag=119", mta);
        Assert.Contains("psText=Papier", mta);
    }

    [Fact]
    public void Scopevisio_DateinamenKlein()
    {
        string quelle = Path.Combine(Arbeit, "quelle");
        Directory.CreateDirectory(quelle);
        foreach (string datei in Directory.GetFiles(Daten("Scopevisio"))) File.Copy(datei, Path.Combine(quelle, Path.GetFileName(datei).ToLower()));

        Lauf("Scopevisio", quelle);

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        Assert.Equal(3, b.Length);
    }

    [Fact]
    public void Scopevisio_OhneBuchungenTxt_SachkontenblaetterWerdenGebucht()
    {
        // Buchungen.txt only names the personal accounts behind 1400/1600; without it the sheets
        // are still booked, on the collective accounts.
        string quelle = Kopie(Daten("Scopevisio"));
        File.Delete(Path.Combine(quelle, "Buchungen.txt"));

        Lauf("Scopevisio", quelle);

        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1400", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1400", "BA1", "-119", "1200");
        EnthaeltBuchung(b, "1600", "ER7", "-50", "4930");
        Assert.Equal(3, b.Length);
    }
}
