using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>SyskaEuroFibu (cp1252, TAB, LF line ends, header lines): stamm.txt (client, fiscal-year start month), s2024 (year from the file name), d2024, k2024, b2024 (both sides of a posting under one Buchungszaehler), sald2024 (opening balance also as a carry-forward posting).</summary>
public class SyskaEuroFibuTests : ProviderLauf
{
    [Fact]
    public void SyskaEuroFibu_NachAddison()
    {
        Lauf("SyskaEuroFibu", Daten("SyskaEuroFibu"));

        Assert.Equal("Euro Muster GmbH", mandant.Name1);
        Assert.Equal("01.01.2024", mandant.WjBeginn);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";4930;") && z.Contains("Bürobedarf"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "10001", "RE1", "119", "8400");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("70001", "-50");
    }

    /// <summary>A fiscal year starting in June runs from 01.06. of the file's year to 31.05. of the next.</summary>
    [Fact]
    public void SyskaEuroFibu_WirtschaftsjahrAbJuni()
    {
        string ordner = Kopie(Daten("SyskaEuroFibu"));
        string stamm = Path.Combine(ordner, "stamm.txt");
        File.WriteAllText(stamm, File.ReadAllText(stamm, Encoding.GetEncoding(1252)).Replace("Januar", "Juni"), Encoding.GetEncoding(1252));

        var tpi = new ThirdPartyProvidersImport();
        using (new Meldungen())
            tpi.MandantenDaten("SyskaEuroFibu", ordner, new Faktoren());

        Mandantenstamm m = tpi.ListeStammMandanten.Single();
        Assert.Equal("01.06.2024 31.05.2025", m.WjBeginn + " " + m.WjEnde);
    }
}
