using System;
using System.IO;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>Microsoft Dynamics BTR (UTF-8, no header rows): 02_Sachkonto, 04_Debitor, 06_Kreditor, 03_Sachposten .txt; lines on the collective accounts go to the customer or supplier named as origin, the lines of one transaction are joined into postings.</summary>
public class MicrosoftDynamicsBTRTests : ProviderLauf
{
    [Fact]
    public void MicrosoftDynamicsBTR_NachAddison()
    {
        Lauf("MicrosoftDynamicsBTR", Daten("MicrosoftDynamicsBTR"));

        Assert.Equal("BTR Muster GmbH", mandant.Name1);
        string[] import = Ausgabe("Addisonimport.csv");
        Assert.Contains(import, z => z.Contains(";8400;") && z.Contains("Erlöse 19%"));
        Assert.Contains(import, z => z.Contains(";10001;") && z.Contains("Kunde Müller"));
        Assert.Contains(import, z => z.Contains(";70001;") && z.Contains("Lieferant Beispiel"));
        string[][] b = Buchungen();
        EnthaeltBuchung(b, "1200", "EB1", "1000", "9000");
        EnthaeltBuchung(b, "8400", "RE1", "-119", "10001");
        EnthaeltBuchung(b, "1200", "BA1", "119", "10001");
        EnthaeltBuchung(b, "4930", "ER7", "50", "70001");
        Assert.Equal(4, b.Length);
        EnthaeltSaldo("1200", "1119");
        EnthaeltSaldo("8400", "-119");
    }

    /// <summary>A non-numeric bank account number in 02_Sachkonto.txt ends the detection of the person account lengths; the error is shown, not dropped.</summary>
    [Fact]
    public void MicrosoftDynamicsBTR_Erkennung_KontonummerNichtNumerisch()
    {
        string quelle = Kopie(Daten("MicrosoftDynamicsBTR"));
        // Named in lower case as the detection searches for it (the file system here tells case apart).
        string datei = Path.Combine(quelle, "02_Sachkonto.txt");
        File.WriteAllText(Path.Combine(quelle, "02_sachkonto.txt"), File.ReadAllText(datei).Replace("1200;Bank;", "B1200;Bank;"));
        File.Delete(datei);

        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten("MicrosoftDynamicsBTR", quelle, faktoren);
            Assert.Equal(new[] { Assert.Throws<FormatException>(() => Convert.ToInt64("B1200")).Message }, m.Texte);
        }
    }
}
