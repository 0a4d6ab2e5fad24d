using System;
using System.IO;
using System.Linq;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using Xunit;

/// <summary>
/// Shared by the provider tests of this folder: copies a small export of tests/CsTests/Data/Providers
/// into a temporary folder (PrepareData writes *-konvertiert copies beside the input) and drives
/// ThirdPartyProvidersImport as the Datenkonverter form does: MandantenDaten (provider chosen by its
/// UI name), the form's settings into Faktoren, Ordnerauslesen, Dateien_Erstellen_NEU with
/// ZalvoVo "addison". What the export does not name (client number, fiscal year, account lengths)
/// is what the user would type into the form.
/// </summary>
public abstract class ProviderLauf : IDisposable
{
    protected readonly string Arbeit = Path.Combine(Path.GetTempPath(), "Providers_" + Guid.NewGuid().ToString("N"));
    protected readonly string Import;
    protected readonly string Export;
    protected readonly Faktoren faktoren = new Faktoren();
    protected Mandantenstamm mandant;

    protected ProviderLauf()
    {
        Import = Path.Combine(Arbeit, "in");
        Export = Path.Combine(Arbeit, "out");
        Directory.CreateDirectory(Export);
    }

    public void Dispose()
    {
        try { Directory.Delete(Arbeit, true); } catch (IOException) { }
    }

    /// <summary>Copies the files of a stored export into a folder of its own, for a case that changes them before the run.</summary>
    protected string Kopie(string daten)
    {
        string quelle = Path.Combine(Arbeit, "quelle");
        Directory.CreateDirectory(quelle);
        foreach (string datei in Directory.GetFiles(daten))
            File.Copy(datei, Path.Combine(quelle, Path.GetFileName(datei)));
        return quelle;
    }

    protected ThirdPartyProvidersImport Lauf(string uiName, string beispiel, int laengeSach = 4, int laengePersonen = 5)
    {
        string quelle = Daten(beispiel);
        foreach (string datei in Directory.GetFiles(quelle, "*", SearchOption.AllDirectories))
        {
            string ziel = Path.Combine(Import, datei.Substring(quelle.Length + 1));
            Directory.CreateDirectory(Path.GetDirectoryName(ziel));
            File.Copy(datei, ziel);
        }

        var tpi = new ThirdPartyProvidersImport();
        using (var m = new Meldungen())
        {
            tpi.MandantenDaten(uiName, Import, faktoren);
            mandant = tpi.ListeStammMandanten.Single();
            // The form applies the chosen provider's flags; one that the list holds only under
            // Statics.IsVorabstand gives none here (no prefix, no open items).
            IThirdPartyProvider provider = tpi.SetControls(uiName);

            faktoren.ProviderName = uiName;
            faktoren.ZalvoVo = "addison";
            faktoren.Path_Import = Import;
            faktoren.Path_Export_Konvertierung = Export;
            faktoren.Mandant_Nummer_Alt = string.IsNullOrEmpty(mandant.Mandantennummer) ? "1001" : mandant.Mandantennummer;
            faktoren.Mandant_Nummer_Neu = Convert.ToInt64(faktoren.Mandant_Nummer_Alt);
            faktoren.Mandant_Name = mandant.Name1;
            faktoren.Wj_Beginn = string.IsNullOrEmpty(mandant.WjBeginn) ? "01.01.2024" : mandant.WjBeginn;
            faktoren.Wj_Ende = string.IsNullOrEmpty(mandant.WjEnde) ? "31.12.2024" : mandant.WjEnde;
            faktoren.Alt_Skr_Laenge_Sachkonten = laengeSach;
            faktoren.Alt_Skr_Laenge_Personenkonten = laengePersonen;
            faktoren.Neu_Skr_Laenge_Sachkonten = 4;
            faktoren.Neu_Skr_Laenge_Personenkonten = 5;
            faktoren.Multiplikator_Sachkonten = 1;
            faktoren.Multiplikator_Personenkonten = 1;
            faktoren.Multiplikator_Personenkonten_VorPraefix = 1;
            faktoren.Neu_Skr_Von_Sachkonten = 1;
            faktoren.Neu_Skr_Bis_Sachkonten = 9999;
            faktoren.Neu_Skr_Von_Debitoren = 10000;
            faktoren.Neu_Skr_Bis_Debitoren = 69999;
            faktoren.Neu_Skr_Von_Kreditoren = 70000;
            faktoren.Neu_Skr_Bis_Kreditoren = 99999;
            faktoren.Neu_Skr_VerrechnungsKonto = 1590;
            faktoren.Neu_Skr_Sv_Sach = 9000;
            faktoren.Neu_Skr_Sv_Deb = 9008;
            faktoren.Neu_Skr_Sv_Kred = 9009;
            faktoren.Skr_Alt = "3";
            faktoren.Skr_Neu = "3";
            faktoren.Skr_TdConv = 3;
            faktoren.Chk_Finanzbuchhaltung = true;
            faktoren.Chk_Sachkonten = true;
            faktoren.Chk_Debitoren = true;
            faktoren.Chk_Kreditoren = true;
            faktoren.Chk_Buchungen = true;
            faktoren.Chk_Saldenlisten = true;
            if (provider != null)
            {
                faktoren.Chk_OpListen = provider.chk_OpListen_Checked;
                faktoren.Chk_PraefixPerskto = provider.Praefix_Chk_Voranstellen_Checked || provider.Praefix_Chk_Ersetzen_Checked;
                faktoren.Praefix_Debitor = provider.Praefix_Txt_Debitoren_Value.ToString();
                faktoren.Praefix_Kreditor = provider.Praefix_Txt_Kreditoren_Value.ToString();
                faktoren.Praefix_Personen_Voranstellen = provider.Praefix_Chk_Voranstellen_Checked;
                faktoren.Praefix_Personen_Ersetzen = provider.Praefix_Chk_Ersetzen_Checked;
            }

            var kontenrahmen = new Kontenrahmen();
            tpi.Ordnerauslesen(faktoren, kontenrahmen, kontenrahmen);
            tpi.Dateien_Erstellen_NEU(faktoren, kontenrahmen, kontenrahmen);
            Assert.True(m.Texte.Count == 0, string.Join("\n---\n", m.Texte));
        }
        return tpi;
    }

    /// <summary>The lines of a file written for the client and fiscal year (Addisonimport.csv, Saldenliste.csv).</summary>
    protected string[] Ausgabe(string datei)
    {
        string fibu = Path.Combine(Export, faktoren.Mandant_Nummer_Neu.ToString(), "Fibu", Convert.ToDateTime(faktoren.Wj_Beginn).ToString("ddMMyyyy"));
        return File.ReadAllLines(Path.Combine(fibu, datei), Encoding.GetEncoding(1252));
    }

    /// <summary>Postings of Addisonimport.csv as fields: 4 KONTO, 6 BELEGNR, 8 BELEGDATUM, 9 BETRAG, 12 GEGENKONTO, 14 BUCHUNGSTEXT.</summary>
    protected string[][] Buchungen()
    {
        return Ausgabe("Addisonimport.csv").Where(z => z.StartsWith("B;" + faktoren.Mandant_Nummer_Neu + ";")).Select(z => z.Split(';')).ToArray();
    }

    /// <summary>Asserts one posting line with these account, voucher, amount and offset account.</summary>
    protected static void EnthaeltBuchung(string[][] buchungen, string konto, string beleg, string betrag, string gegenkonto)
    {
        Assert.True(buchungen.Any(b => b[4] == konto && b[6] == beleg && b[9] == betrag && b[12] == gegenkonto),
            konto + "/" + beleg + "/" + betrag + "/" + gegenkonto + " nicht in:\n" + string.Join("\n", buchungen.Select(b => string.Join(";", b))));
    }

    /// <summary>Asserts a Saldenliste.csv line for this account holding this amount.</summary>
    protected void EnthaeltSaldo(string konto, string betrag)
    {
        string[] salden = Ausgabe("Saldenliste.csv");
        Assert.True(salden.Any(z => z.Split(';').Contains(konto) && z.Split(';').Contains(betrag)),
            konto + " " + betrag + " nicht in:\n" + string.Join("\n", salden));
    }

    /// <summary>The clearing account and the opening-balance account the run set in Faktoren.</summary>
    protected string Verrechnung => faktoren.Neu_Skr_VerrechnungsKonto.ToString();
    protected string Vortrag => faktoren.Neu_Skr_Sv_Sach.ToString();

    /// <summary>The folder of a stored export under tests/CsTests/Data/Providers.</summary>
    protected static string Daten(string beispiel)
    {
        return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "Providers", beispiel);
    }

    /// <summary>
    /// Writes the lists read once more with ZalvoVo "akte", as the form does when AKTE is the
    /// target, and gives the lines of one MTA file.
    /// </summary>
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
