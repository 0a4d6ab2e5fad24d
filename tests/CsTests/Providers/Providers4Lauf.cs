using System;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>
/// The provider tests of this folder run as those of Providers1 do (ProviderLauf: MandantenDaten,
/// Ordnerauslesen, Dateien_Erstellen_NEU with ZalvoVo "addison"); their small exports lie under
/// tests/CsTests/Data/Providers. Akte writes the lists read once more with ZalvoVo "akte", as the
/// form does when AKTE is the target, and gives the lines of one MTA file.
/// </summary>
public abstract class Providers4Lauf : ProviderLauf
{
    protected static string Daten(string beispiel)
    {
        return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Providers", beispiel);
    }

    protected string[] Akte(ThirdPartyProvidersImport tpi, string art)
    {
        faktoren.ZalvoVo = "akte";
        using (var m = new Meldungen())
        {
            var kontenrahmen = new Kontenrahmen();
            tpi.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen);
            Assert.True(m.Texte.Count == 0, string.Join("\n---\n", m.Texte));
        }
        string datei = Path.Combine(Export, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", Convert.ToDateTime(faktoren.Wj_Beginn).ToString("ddMMyyyy"),
            art + "_" + faktoren.Mandant_Nummer_Neu + "_" + Convert.ToDateTime(faktoren.Wj_Beginn).ToString("yyyyMMdd") + "-" + Convert.ToDateTime(faktoren.Wj_Ende).ToString("yyyyMMdd") + ".mta");
        Assert.True(File.Exists(datei), string.Join(", ", Directory.GetFiles(Export, "*", SearchOption.AllDirectories)));
        return File.ReadAllLines(datei, Encoding.GetEncoding("ISO-8859-15")).Select(z => z.Trim()).ToArray();
    }
}
