using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using Xunit;

/// <summary>
/// Common.Parameter's Kontenrahmen: reads skr.ini, builds the skip accounts (standard from skr.ini
/// or the client's dtb_skipkonten.csv) and the chart-of-accounts redirect (standard table
/// KRxxKRyy.csv beside the program, or the client's dtb_umleitung.csv), then converts account
/// numbers.
/// </summary>
public class KontenrahmenTests : IDisposable
{
    private readonly string Arbeit = Path.Combine(Path.GetTempPath(), "Kontenrahmen_" + Guid.NewGuid().ToString("N"));
    private readonly string Import;
    // The standard tables ship beside the program: Application.StartupPath\DesktopToolbox\Config\KrUmleitung\Standard.
    private readonly string StandardOrdner = Path.Combine(Application.StartupPath, "DesktopToolbox", "Config", "KrUmleitung", "Standard");
    private readonly string StandardErster;
    private readonly ParameterImport parameterImport = new ParameterImport();
    private readonly Kontenrahmen kontenrahmen = new Kontenrahmen();

    public KontenrahmenTests()
    {
        Import = Path.Combine(Arbeit, "Import");
        Directory.CreateDirectory(Path.Combine(Import, "Fibu"));
        StandardErster = Path.Combine(Application.StartupPath, "DesktopToolbox");
        if (Directory.Exists(StandardErster)) StandardErster = null;

        // Header, then the rows in the order the lookups expect: Frei, 3, 4. 66 columns each:
        // Skr; Sach/Deb/Kred von-bis; FordLL0-5; VerbLL0-5; Sv; Verrechnung; Differenzen;
        // AltSvSach1-8; AltSvDeb 1-2; AltSvKred 1-2; Op; SiWert; SkrLaenge4/Faktor1 .. SkrLaenge15/Faktor12.
        string Zeile(string skr, int ford, int verb, int altSv) =>
            string.Join(";", new[] { skr, "1", "9999", "10000", "69999", "70000", "99999" }
                .Concat(Enumerable.Range(0, 6).Select(i => (ford + 10 * i).ToString()))
                .Concat(Enumerable.Range(0, 6).Select(i => (verb + 10 * i).ToString()))
                .Concat(new[] { "9000", "9008", "9009", "1360", "2150", "2151", "2152" })
                .Concat(Enumerable.Range(0, 8).Select(i => (altSv + i).ToString()))
                .Concat(new[] { "9008", "9018", "9009", "9019", "1410", "1610", "1590", "4" })
                .Concat(Enumerable.Range(0, 12).SelectMany(i => new[] { (4 + i).ToString(), Math.Pow(10, i).ToString("0") })));
        File.WriteAllLines(Path.Combine(Arbeit, "skr.ini"), new[]
        {
            "Skr;SachVon;SachBis;...",
            Zeile("Frei", 0, 0, 0),
            Zeile("3", 1400, 1600, 9000),
            Zeile("4", 1200, 3300, 9000),
        }, Encoding.Default);
        kontenrahmen.Kontenrahmenimport(parameterImport, Arbeit);
    }

    [Fact]
    public void Skipkonten_StandardAusSkrIni_OderAusMandantenDatei()
    {
        Assert.Equal(new[] { "Frei", "3", "4" }, parameterImport.ListeKontenrahmen.Select(k => k.Skr));
        Assert.Equal(100, parameterImport.ListeKontenrahmen[1].Faktor3);

        // No dtb_skipkonten.csv: receivables/payables accounts of SKR 3, scaled to 6 digits.
        kontenrahmen.Get_Skipkonten(parameterImport, 3, 6, 0, Import);
        Assert.Equal("Standard", parameterImport.Herkunft_Datei_Skipkonten);
        Assert.True(kontenrahmen.SkipKonto_Check("140000"));
        Assert.True(kontenrahmen.SkipKonto_Check("165000"));
        Assert.False(kontenrahmen.SkipKonto_Check("900000"));
        Assert.Equal(12, kontenrahmen.dictSkipkonten.Count);

        // Aufbereitung 1 (Verrechnungskonto) also skips the old SV accounts.
        kontenrahmen.Get_Skipkonten(parameterImport, 3, 6, 1, Import);
        Assert.True(kontenrahmen.SkipKonto_Check("900000"));
        Assert.True(kontenrahmen.SkipKonto_Check("901900"));

        // The client's own file wins; reading stops at the first empty line.
        File.WriteAllLines(Path.Combine(Import, "Fibu", "dtb_skipkonten.csv"), new[] { "1590;Durchlaufende Posten", "\"1360\"", "", "9999" }, Encoding.Default);
        kontenrahmen.Get_Skipkonten(parameterImport, 3, 6, 1, Import);
        Assert.Equal("Datei", parameterImport.Herkunft_Datei_Skipkonten);
        Assert.Equal(new[] { "1360", "1590" }, kontenrahmen.dictSkipkonten.Keys);
    }

    [Fact]
    public void KrUmleitung_StandardTabelle_SkalierteKontonummern()
    {
        Directory.CreateDirectory(StandardOrdner);
        File.WriteAllLines(Path.Combine(StandardOrdner, "KR03KR04.csv"), new[] { "1200;1800", "8400;4400", "1590;" }, Encoding.Default);

        kontenrahmen.Get_KrUmleitung(parameterImport, 3, 4, 4, 6, Import, "dtb_umleitung.csv", false);

        Assert.Equal("Standard", parameterImport.Herkunft_Datei_KrUmleitung);
        Assert.Equal("180000", kontenrahmen.Konverter_Konto_Sachkonten("1200", true));
        Assert.Equal("440000", kontenrahmen.Konverter_Konto_Buchungen("8400", true));
        // Without a redirect the old number stays and is listed as missing; without KR change nothing is redirected.
        Assert.Equal("1590", kontenrahmen.Konverter_Konto_Sachkonten("1590", true));
        Assert.True(kontenrahmen.dictKrUmleitungFehlende.ContainsKey("1590"));
        Assert.Equal("1200", kontenrahmen.Konverter_Konto_Sachkonten("1200", false));
    }

    [Fact]
    public void KrUmleitung_IndividuelleDatei_WirdUnveraendertUebernommen()
    {
        File.WriteAllLines(Path.Combine(Import, "dtb_umleitung.csv"), new[] { "1200;1810", "1300;", "4400;0", "1200;1820" }, Encoding.Default);

        kontenrahmen.Get_KrUmleitung(parameterImport, 3, 4, 4, 6, Import, "dtb_umleitung.csv", true);

        Assert.Equal("Datei", parameterImport.Herkunft_Datei_KrUmleitung);
        Assert.Equal("1810", kontenrahmen.Konverter_Konto_Sachkonten("1200", true));
        Assert.Equal("1300", kontenrahmen.Konverter_Konto_Sachkonten("1300", true));
        Assert.Equal(new[] { "leer", "Kein Konto", "mehrfach" }, Kontenrahmen.list_Umleitung_Vorabpruefung.Select(k => k.Ergebnis));
    }

    public void Dispose()
    {
        Directory.Delete(Arbeit, true);
        if (File.Exists(Path.Combine(StandardOrdner, "KR03KR04.csv"))) File.Delete(Path.Combine(StandardOrdner, "KR03KR04.csv"));
        if (StandardErster != null && Directory.Exists(StandardErster)) Directory.Delete(StandardErster, true);
    }
}
