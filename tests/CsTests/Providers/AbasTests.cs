using System;
using System.IO;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>abas: kontenstamm_h (accounts, customers, suppliers), buchungen_r (one line per side against the clearing account), sachkontensalden_r.</summary>
public class AbasTests : ProviderLauf
{
    [Fact]
    public void Abas_NachAddison()
    {
        var tpi = Lauf("abas", "Abas");

        Assert.Equal("Abas Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";1200;") && z.Contains("Bank"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Muster"));
        Assert.Contains(import, z => z.Contains(";70002;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "1590");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "1590");
        EnthaeltBuchung(b, "1200", "SV", "1000", "9000");
        EnthaeltSaldo("1200", "1119");
    }

    /// <summary>
    /// An export folder holding two fiscal years (two buchungen_r.csv) is refused with a message:
    /// the client comes back without number and Result false, so nothing is converted.
    /// </summary>
    [Fact]
    public void Abas_ZweiJahre_WerdenAbgewiesen()
    {
        string quelle = Daten("Abas");
        foreach (string jahr in new[] { "2023", "2024" })
        {
            Directory.CreateDirectory(Path.Combine(Import, jahr));
            foreach (string datei in Directory.GetFiles(quelle))
            {
                File.Copy(datei, Path.Combine(Import, jahr, Path.GetFileName(datei)));
            }
        }

        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten("abas", Import, faktoren);
            Assert.Contains(m.Texte, t => t.Contains("2 Jahre gefunden"));
        }
        Mandantenstamm mandant = tpi.ListeStammMandanten.Single();
        Assert.False(mandant.Result);
        Assert.Equal(string.Empty, mandant.Mandantennummer);
    }
}
