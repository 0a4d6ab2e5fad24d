/*
 * Holds the settings for one export run: which reports to produce (Chk flags), number and period
 * ranges, option pairs, SQL connection fields, output format and counters. GetSkipKonten fills
 * steuerung.dictSkipkonten from Config\Exporttoolbox\<MandantNummer>\Skipkonten.csv under the
 * application's startup directory. It falls back to the "0" folder only when the Mandant folder
 * does not exist. MandantNummer must be set on the Faktoren passed to GetSkipKonten, which may be
 * a different instance from the one it is called on.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.Toolbox.ExportToolbox.Synomex;

/// <summary>
/// Class Faktoren.
/// Die Klasse Faktoren dient als Wertbehälter für die ausgewählten Eigenschaften.
/// </summary>
public class Faktoren
{
    public bool Automatik { get; set; } = true;

    public int AlterWjMax { get; set; }
    /// <summary>
    /// A string rather than a char, so a separator longer than one character can be stored.
    /// </summary>
    public string Delimiter { get; set; } = ";";
    /// <summary>
    /// The current time in the current culture's format, with colons, spaces and slashes turned into
    /// dashes, for the exporters' file names.
    /// </summary>
    public static string Zeitstempel => DateTime.Now.ToString().Replace(":", "-").Replace(" ", "-").Replace("/", "-");
    public DateTime AusgezifferteDatumVon { get; set; }
    public DateTime AusgezifferteDatumBis { get; set; }
    /// <summary>
    /// The default Debitoren range 10000–69999 and Kreditoren range 70000–99999 meet without
    /// overlapping, and match the Kontenblatt defaults below.
    /// </summary>
    public long AusgezifferteDebitorenVon { get; set; } = 10000;
    public long AusgezifferteDebitorenBis { get; set; } = 69999;
    public long AusgezifferteKreditorenVon { get; set; } = 70000;
    public long AusgezifferteKreditorenBis { get; set; } = 99999;

    /// <summary>
    /// All counters are long and start at zero.
    /// </summary>
    public long AnzahlSachkonten { get; set; } = 0;
    public long AnzahlUnterkonten { get; set; } = 0;
    public long AnzahlDebitoren { get; set; } = 0;
    public long AnzahlKreditoren { get; set; } = 0;
    public long AnzahlKontenblattDebitoren { get; set; } = 0;
    public long AnzahlKontenblattKreditoren { get; set; } = 0;
    public long AnzahlKontenblattSachkonten { get; set; } = 0;
    public long AnzahlOffenePostenDebitoren { get; set; } = 0;
    public long AnzahlOffenePostenKreditoren { get; set; } = 0;
    public long AnzahlAusgeziffertDebitoren { get; set; } = 0;
    public long AnzahlAusgeziffertKreditoren { get; set; } = 0;
    public long AnzahlSaldenlisteDebitoren { get; set; } = 0;
    public long AnzahlSaldenlisteKreditoren { get; set; } = 0;
    public long AnzahlSaldenlisteSachkonten { get; set; } = 0;
    public long AnzahlKost1 { get; set; } = 0;
    public long AnzahlKost2 { get; set; } = 0;
    public long AnzahlPersonalstamm { get; set; } = 0;
    public int BuKrSaldenliste { get; set; }

    /// <summary>
    /// Every Chk flag defaults to false.
    /// </summary>
    public bool ChkMandant { get; set; }
    public bool ChkProgFibu { get; set; }
    public bool ChkProgKost { get; set; }
    public bool ChkProgLohn { get; set; }
    public bool ChkProgIndividual { get; set; }
    public bool ChkSachkonten { get; set; }
    public bool ChkUnterkonten { get; set; }
    public bool ChkDebitoren { get; set; }
    public bool ChkKreditoren { get; set; }
    public bool ChkKontenblattDebitoren { get; set; }
    public bool ChkKontenblattKreditoren { get; set; }
    public bool ChkKontenblattSachkonten { get; set; }
    public bool ChkSaldenlisteDebitoren { get; set; }
    public bool ChkSaldenlisteKreditoren { get; set; }
    public bool ChkSaldenlisteSachkonten { get; set; }
    public bool ChkOffenePostenDebitoren { get; set; }
    public bool ChkOffenePostenKreditoren { get; set; }
    public bool ChkAusgezifferteDebitoren { get; set; }
    public bool ChkAusgezifferteKreditoren { get; set; }
    public bool ChkSslZkd { get; set; }
    public bool ChkIndividual { get; set; }
    public bool ChkKost1 { get; set; }
    public bool ChkKost2 { get; set; }
    public bool ChkPersonalstamm { get; set; }
    public bool ChkSemikolonBuchungstext { get; set; }
    public bool ChkSemikolonStammdaten { get; set; }
    public bool ChkSkipKontenblaetter { get; set; }
    public bool ChkSkipSaldenlisten { get; set; }

    /// <summary>
    /// The year range defaults to 1 January 1900 through 31 December 1900, independent of the
    /// current culture.
    /// </summary>
    public DateTime JahrVon { get; set; } = new DateTime(1900, 1, 1, 0, 0, 1);
    public DateTime JahrBis { get; set; } = new DateTime(1900, 12, 31, 23, 59, 59);
    /// <summary>
    /// The default Sachkonten range 1–9999 ends just below the first default Debitoren number,
    /// 10000.
    /// </summary>
    public long KontenblattVonSachkonten { get; set; } = 1;
    public long KontenblattVonDebitoren { get; set; } = 10000;
    public long KontenblattVonKreditoren { get; set; } = 70000;
    public long KontenblattBisSachkonten { get; set; } = 9999;
    public long KontenblattBisDebitoren { get; set; } = 69999;
    public long KontenblattBisKreditoren { get; set; } = 99999;
    public int MandantNummer { get; set; }
    public string MandantName { get; set; }
    /// <summary>
    /// Each Alle/VonBis and Ja/Nein pair starts with exactly one member true, but nothing in this
    /// class keeps the pair complementary after either member is set.
    /// </summary>
    public bool OptAlleSachkonten { get; set; } = true;
    public bool OptAlleDebitoren { get; set; } = true;
    public bool OptAlleKreditoren { get; set; } = true;
    public bool OptVonBisSachkonten { get; set; } = false;
    public bool OptVonBisDebitoren { get; set; } = false;
    public bool OptVonBisKreditoren { get; set; } = false;
    public bool OptDirektAusgabeJa { get; set; } = false;
    public bool OptDirektAusgabeNein { get; set; } = true;
    public bool OptAufteilungKost1 { get; set; }
    public bool OptAufteilungKost2 { get; set; }
    public bool OptAusgeziffertAlle { get; set; }
    public bool OptAusgeziffertAuswahl { get; set; }
    public bool OptVerdichtExpandNein { get; set; }
    public bool OptVerdichtExpandJa { get; set; }
    /// <summary>
    /// These two default to true and have no matching "No" property here.
    /// </summary>
    public bool Opt_FF_Yes { get; set; } = true;
    public bool Opt_BuchID_Yes { get; set; } = true;
    public bool OptTimestampNo { get; set; }
    public bool OptTimestampYes { get; set; }
    public bool OptExportCsv { get; set; }
    public bool OptExportTxt { get; set; }
    public bool OptExportSql { get; set; }
    public string PathExport { get; set; }
    /// <summary>
    /// The default period span is 1 through 14.
    /// </summary>
    public int PeriodeVon { get; set; } = 1;
    public int PeriodeBis { get; set; } = 14;
    /// <summary>
    /// The replacement characters, SQL fields, encoding name and export path default to null.
    /// </summary>
    public string ReplaceCharBuchungstext { get; set; }
    public string ReplaceCharStammdaten { get; set; }
    public string Sql_Dbo { get; set; }
    public string Sql_Password { get; set; }
    public string Sql_Server { get; set; }
    public string Sql_User { get; set; }
    public string ZeichenSatz { get; set; }

    /// <summary>
    /// Get skip konten.
    /// </summary>
    /// <param name="steuerung">The steuerung.</param>
    /// <param name="faktoren">The faktoren.</param>
    public void GetSkipKonten(Steuerung steuerung, Faktoren faktoren)
    {
        // For startup directory S and MandantNummer 12, the file read is
        // S\Config\Exporttoolbox\12\Skipkonten.csv.
        var appdataDir = Application.StartupPath;
        var strPathConfig = Path.Combine(appdataDir, "Config");
        // Clearing first means no entries from an earlier call survive, and the dictionary stays
        // empty when no file is found.
        steuerung.dictSkipkonten.Clear();
        // The branch depends on whether the folder exists, not the file. If the Mandant folder
        // exists without Skipkonten.csv, the "0" file is not read and the dictionary stays empty.
        if (Directory.Exists(Path.Combine(strPathConfig, "Exporttoolbox", faktoren.MandantNummer.ToString())))
        {
            // The using block that follows is the body of this if, so the reader is opened only
            // when the file exists.
            if (File.Exists(Path.Combine(strPathConfig, "Exporttoolbox", faktoren.MandantNummer.ToString(), "Skipkonten.csv")))
            using (StreamReader readCsv = new StreamReader(Path.Combine(strPathConfig, "Exporttoolbox", faktoren.MandantNummer.ToString(), "Skipkonten.csv"), Encoding.Default))
            {
                // Reading stops at end of file or at the first empty line, so any lines after a
                // blank line are ignored.
                var strLine = readCsv.ReadLine();
                while (string.IsNullOrEmpty(strLine) == false)
                {
                    // Each whole line becomes a key without being split on any delimiter, so
                    // "4711;x" is stored as "4711;x". The indexer assignment lets a repeated line
                    // overwrite its entry instead of throwing, and the value 0 is never read here.
                    steuerung.dictSkipkonten[strLine] = 0;
                    strLine = readCsv.ReadLine();
                }
            }
        }
        else
            // Read Config\Exporttoolbox\0\Skipkonten.csv
            if (File.Exists(Path.Combine(strPathConfig, "Exporttoolbox", "0", "Skipkonten.csv")))
            {
                // The file is decoded with the platform's default encoding, not the ZeichenSatz
                // setting.
                using (StreamReader readCsv = new StreamReader(Path.Combine(strPathConfig, "Exporttoolbox", "0", "Skipkonten.csv"), Encoding.Default))
                {
                    var strLine = readCsv.ReadLine();
                    // As in the Mandant branch, reading ends at the first empty line.
                    while (string.IsNullOrEmpty(strLine) == false)
                    {
                        steuerung.dictSkipkonten[strLine] = 0;
                        strLine = readCsv.ReadLine();
                    }
                }
            }
    }
}
