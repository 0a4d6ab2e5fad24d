using System;
using System.IO;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>Microsoft Dynamics CHE (UTF-8, no header rows): fibukonto, debitor, kreditor, fibuposten .txt; lines on the collective accounts go to the customer or supplier named as origin, the lines of one transaction are joined into postings.</summary>
public class MicrosoftDynamicsCHETests : ProviderLauf
{
    [Fact]
    public void MicrosoftDynamicsCHE_NachAddison()
    {
        Lauf("MicrosoftDynamicsCHE", Daten("MicrosoftDynamicsCHE"));

        Assert.Equal("CHE Muster AG", mandant.Name1);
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

    [Fact]
    public void MicrosoftDynamicsCHE_SachkontoNrMitPunkt()
    {
        // index.xml names the number column of fibukonto.txt "Nr.", as for the person tables.
        string quelle = Kopie(Daten("MicrosoftDynamicsCHE"));
        string index = Path.Combine(quelle, "index.xml");
        File.WriteAllText(index, File.ReadAllText(index).Replace("<Name>FibuKonto</Name><Validity><Range><From>01.01.2024</From><To>31.12.2024</To></Range></Validity><VariableLength><VariableColumn><Name>Nr</Name>", "<Name>FibuKonto</Name><Validity><Range><From>01.01.2024</From><To>31.12.2024</To></Range></Validity><VariableLength><VariableColumn><Name>Nr.</Name>"));

        Lauf("MicrosoftDynamicsCHE", quelle);

        Assert.Equal(new[] { "Konto;Bezeichnung;AB;Saldo;", "1200;\"Bank\";0;1119", "4930;\"Bürobedarf\";0;50", "8400;\"Erlöse 19%\";0;-119" }, Ausgabe("Saldenliste.csv"));
    }

    /// <summary>A reference account that is not a whole number ends the detection of the reference accounts and person account lengths; the error is shown, not dropped.</summary>
    [Fact]
    public void MicrosoftDynamicsCHE_FehlerBeiBezugskontenWirdGemeldet()
    {
        string quelle = Kopie(Daten("MicrosoftDynamicsCHE"));
        string konten = Path.Combine(quelle, "fibukonto.txt");
        File.WriteAllText(konten, File.ReadAllText(konten).Replace("1200;Bank", "1200.1;Bank"));
        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten("MicrosoftDynamicsCHE", quelle, faktoren);
            Assert.Equal(new[] { Assert.Throws<FormatException>(() => Convert.ToInt64("1200.1")).Message }, m.Texte);
        }
    }
}
