using System;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>Mesonic (cp1252, no index.xml): saldenliste.txt (accounts, customers and suppliers with opening and year balances), kontoblatt.txt (one line per account side, each posted against the clearing account), journal.txt (only recognised).</summary>
public class MesonicTests : ProviderLauf
{
    [Fact]
    public void Mesonic_NachAddison()
    {
        Lauf("Mesonic", Daten("Mesonic"));

        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "1200", "BA1", "119", "1590");
        EnthaeltBuchung(b, "70001", "ER7", "-50", "1590");
        Assert.Equal(6, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    /// <summary>A blank last line in the balance list ends the detection of the account ranges; the error is shown, not dropped.</summary>
    [Fact]
    public void Mesonic_FehlerBeiKontenbereichenWirdGemeldet()
    {
        string quelle = Kopie(Daten("Mesonic"));
        File.AppendAllText(Path.Combine(quelle, "saldenliste.txt"), "\r\n");
        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten("Mesonic", quelle, faktoren);
            Assert.Equal(new[] { Assert.Throws<ArgumentOutOfRangeException>(() => "".Split(';').ElementAt(1)).Message }, m.Texte);
        }
    }
}
