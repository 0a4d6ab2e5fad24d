/*
 * Loads the converter settings for the running tool. SetUmgebung first picks the host's data
 * folder from the registry by environment ("addison" or "akte") and sets the output format.
 * Set_Values then fills the ArchivKonverter_* and GdpduKonverter_* values from konverter.json in
 * the user's Documents\DesktopToolbox folder, falling back to defaults built on that data folder
 * through Neue_Anlage. Both paths also load the chart of accounts through
 * Kontenrahmen.Kontenrahmenimport, handing it this instance, and delete four old .ini parameter
 * files. GetLizenz and ImportEinstellungen read the Config folder under the working directory, and
 * ImportSKR reloads the chart. SetUmgebung must run before Set_Values, because only it sets
 * Umgebung, which both branches of Set_Values read.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Text.Json;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class ParameterImport
    {
        public int ArchivKonverter_BelegeAufbereiten { get; set; }
        public string ArchivKonverter_BuKrTorderel { get; set; } = string.Empty;
        public bool ArchivKonverter_AkteIndivpfad { get; set; }
        public string ArchivKonverter_PathImport { get; set; } = string.Empty;
        public string ArchivKonverter_PathExport { get; set; } = string.Empty;

        //-----------------------------------------------

        public string GdpduKonverter_PathExport { get; set; } = string.Empty;
        public string GdpduKonverter_PathImport { get; set; } = string.Empty;

        public int GdpduKonverter_BelegeAufbereiten { get; set; }
        public int GdpduKonverter_BuKrTorderel { get; set; }
        public int GdpduKonverter_Pruefen { get; set; }
        public int GdpduKonverter_Speichern { get; set; }
        public bool GdpduKonverter_AkteIndivpfad { get; set; }

        // Gemeinsam verwendete Listen u. Variable
        public int Ausgabeformat { get; set; }
        public string Herkunft_Datei_Buchungskreis { get; set; }
        public string Herkunft_Datei_KrUmleitung { get; set; }
        public string Herkunft_Datei_Skipkonten { get; set; }

        private readonly object PathToolBoxData;

        /// <summary>
        /// Set by Set_Values or Neue_Anlage from the process's executable name; for an unrecognised
        /// name it stays null and an error box is shown.
        /// </summary>
        public string PathExportStandard { get; set; }
        /// <summary>
        /// Filled by Kontenrahmen.Kontenrahmenimport, which receives this instance from Set_Values,
        /// Neue_Anlage and ImportSKR; only ImportSKR empties the list beforehand.
        /// </summary>
        public List<Kontenrahmen> ListeKontenrahmen = new List<Kontenrahmen>();

        // Einstellungen und Lizenz aus <Arbeitsverzeichnis>\Config (Einstellungen*.ini, Lizenz.tko)
        public List<string> ListeEinstellungen = new List<string>();
        /// <summary>
        /// These settings are parsed from ListeEinstellungen by ImportEinstellungen and keep their
        /// previous values when the settings file is too short to hold them.
        /// </summary>
        public int Dokumentenablage { get; set; }
        public int Aufbereitung { get; set; }
        public int DokumenteBewegen { get; set; }
        public bool SkipBuchungen { get; set; }
        public bool SkipSaldenlisteSachkonten { get; set; }
        public bool PruefMandantImport { get; set; }
        public bool PruefMandantExport { get; set; }
        /// <summary>
        /// The Lizenz* values are set only by GetLizenz and stay empty until it finds Lizenz.tko.
        /// </summary>
        public string LizenzKundenNummer { get; set; } = string.Empty;
        public string LizenzName1 { get; set; } = string.Empty;
        public string LizenzName2 { get; set; } = string.Empty;
        public string LizenzStrasse { get; set; } = string.Empty;
        public string LizenzPlzOrt { get; set; } = string.Empty;
        /// <summary>
        /// Resolved once, when the object is built, from the process working directory, so a later
        /// change of the working directory does not move it; the chart import uses
        /// Application.StartupPath instead.
        /// </summary>
        private readonly string PathConfig = Path.Combine(Directory.GetCurrentDirectory(), "Config");
        /// <summary>
        /// The user's Documents folder (SpecialFolder.Personal); konverter.json and the old .ini
        /// files lie in its DesktopToolbox subfolder.
        /// </summary>
        private readonly string ToolboxData = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

        /// <summary>
        /// Set only by SetUmgebung and null until then; every method that calls Umgebung.ToLower()
        /// needs it set first.
        /// </summary>
        private string Umgebung;
        /// <summary>
        /// Starts as the ZMIS value, so PathAddisonDaten has a value before SetUmgebung runs.
        /// Registry.GetValue returns null when the key is missing and "" when only the value is
        /// missing, and Convert.ToString turns both into "".
        /// </summary>
        private object PathInstallation = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\ADDISON\\Setup\\Destinations", "ZMIS", "");

        /// <summary>
        /// The data folder of the host that SetUmgebung found (empty when none was found).
        /// </summary>
        public string PathAddisonDaten => Convert.ToString(PathInstallation);

        public ParameterImport()
        {
           
            PathToolBoxData = Path.Combine(ToolboxData, "DesktopToolbox");
        }
        /// <summary>
        /// Chooses the data folder and Ausgabeformat for env, compared in lower case: "AKTE" reads
        /// WACDATEN and sets format 1, and null or "" is treated as "addison". Any other value
        /// keeps the folder already held (the ZMIS value from construction) and only runs the
        /// existence check.
        /// </summary>
        public void SetUmgebung(string env)
        {
            Umgebung = env;
            if (string.IsNullOrEmpty(Umgebung))
            {
                Umgebung = "addison";
            }

            if (Umgebung.ToLower().Equals("addison"))
            {
                PathInstallation = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\ADDISON\\Setup\\Destinations", "ZMISDATA", "");
                // Without a ZMISDATA value the addison branch falls back to the ZMIS destination
                // and format 0; when ZMISDATA is found, Ausgabeformat keeps its current value.
                if (string.IsNullOrEmpty(Convert.ToString(PathInstallation)))
                {
                    PathInstallation = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\ADDISON\\Setup\\Destinations", "ZMIS", "");
                    Ausgabeformat = 0;
                }
            }
            else if (Umgebung.ToLower().Equals("akte"))
            {
                PathInstallation = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\ADDISON\\Setup\\Destinations", "WACDATEN", "");
                Ausgabeformat = 1;
            }

            // Directory.Exists is false for "" too, so a missing registry value also lands here:
            // the folder is cleared, the format reset to 0 and a box titled with the environment
            // name is shown. Later defaults then become relative "Daten\DesktopToolbox\..." paths,
            // because Path.Combine with an empty first part returns the remaining parts alone.
            if (!Directory.Exists(Convert.ToString(PathInstallation)))
            {
                PathInstallation = "";
                Ausgabeformat = 0;
                MessageBox.Show("Das Ausgabeverzeichnis wurde nicht korrekt ermittelt.", Umgebung, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Returns the object deserialized from konverter.json once parsing succeeds, otherwise the
        /// argument unchanged. The values actually used are copied into this instance's properties,
        /// clamped and defaulted, and konverter.json is read here but never written.
        /// </summary>
        public SaveJson Set_Values(SaveJson saveJson)
        {

            if (File.Exists(Path.Combine(ToolboxData, "DesktopToolbox", "konverter.json")))
            {
                try
                {
                    // A read or parse failure, like any later exception inside this try block,
                    // lands in the catch, which replaces all values with Neue_Anlage's defaults.
                    saveJson=JsonSerializer.Deserialize<SaveJson>(File.ReadAllText(Path.Combine(ToolboxData, "DesktopToolbox", "konverter.json"),Encoding.Default));

                    // Keys on the lowercased executable file name of the running process, for
                    // example "datenkonverter.exe", so the same code picks each converter's own
                    // export folder.
                    switch (AppDomain.CurrentDomain.FriendlyName.ToLower() ?? "")
                    {

                        case "archivkonverter.exe":
                        case "archivdvdkonverter.exe":
                            PathExportStandard = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "ArchivKonverter");
                            break;
                        case "datenkonverter.exe":
                            PathExportStandard = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter");
                            break;
                        default:
                            MessageBox.Show("Fehler bei der Ermittlung der .exe Datei", "Hinweis Systemumgebung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                    }
                    // ArchivKonverter
                    if (Umgebung.ToLower().Equals("akte"))
                    {
                        ArchivKonverter_BelegeAufbereiten = 1;
                    }
                    else
                    {
                        ArchivKonverter_BelegeAufbereiten = saveJson.ArchivKonverter_BelegeAufbereiten;
                        if (ArchivKonverter_BelegeAufbereiten < 0)
                        {
                            ArchivKonverter_BelegeAufbereiten = 0;
                        }
                    }

                    // A null or empty stored name falls back per environment, to the same defaults
                    // Neue_Anlage sets.
                    if (!string.IsNullOrEmpty(saveJson.ArchivKonverter_BuKrTorderel))
                    {
                        ArchivKonverter_BuKrTorderel = saveJson.ArchivKonverter_BuKrTorderel;
                    }
                    else
                    {
                        if (Umgebung.ToLower().Equals("akte"))
                        {
                            ArchivKonverter_BuKrTorderel = "Akte-DALTETEC";
                        }
                        else
                        {
                            ArchivKonverter_BuKrTorderel = "Torderel";
                        }
                    }

                    // Empty stored paths fall back to the same defaults Neue_Anlage uses: export
                    // goes under <data folder>\Daten\DesktopToolbox\<converter>, and import goes
                    // to the Documents folder.
                    if (!string.IsNullOrEmpty(saveJson.ArchivKonverter_PathExport))
                    {
                        ArchivKonverter_PathExport = saveJson.ArchivKonverter_PathExport;
                    }
                    else
                    {
                        ArchivKonverter_PathExport = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "ArchivKonverter");
                    }

                    if (!string.IsNullOrEmpty(saveJson.ArchivKonverter_PathImport))
                    {
                        ArchivKonverter_PathImport = saveJson.ArchivKonverter_PathImport;
                    }
                    else
                    {
                        ArchivKonverter_PathImport = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    }

                    // The AkteIndivpfad flags are copied as stored, with no default; Neue_Anlage
                    // does not touch them.
                    ArchivKonverter_AkteIndivpfad = saveJson.ArchivKonverter_AkteIndivpfad;

                    //DatenKonverter
                    GdpduKonverter_BelegeAufbereiten = saveJson.GdpduKonverter_BelegeAufbereiten;
                    if (GdpduKonverter_BelegeAufbereiten < 0)
                    {
                        GdpduKonverter_BelegeAufbereiten = 0;
                    }

                    GdpduKonverter_BuKrTorderel = saveJson.GdpduKonverter_BuKrTorderel;
                    // Unlike the other integer settings, a negative value here becomes 1, not 0,
                    // matching the default Neue_Anlage sets: -1 becomes 1, while 0 stays 0.
                    if (GdpduKonverter_BuKrTorderel < 0)
                    {
                        GdpduKonverter_BuKrTorderel = 1;
                    }

                    if (!string.IsNullOrEmpty(saveJson.GdpduKonverter_PathExport))
                    {
                        GdpduKonverter_PathExport = saveJson.GdpduKonverter_PathExport;
                    }
                    else
                    {
                        GdpduKonverter_PathExport = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter");
                    }

                    if (!string.IsNullOrEmpty(saveJson.GdpduKonverter_PathImport))
                    {
                        GdpduKonverter_PathImport = saveJson.GdpduKonverter_PathImport;
                    }
                    else
                    {
                        GdpduKonverter_PathImport = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    }

                    GdpduKonverter_Pruefen = saveJson.GdpduKonverter_Pruefen;
                    if (GdpduKonverter_Pruefen < 0)
                    {
                        GdpduKonverter_Pruefen = 0;
                    }

                    GdpduKonverter_Speichern = saveJson.GdpduKonverter_Speichern;
                    if (GdpduKonverter_Speichern < 0)
                    {
                        GdpduKonverter_Speichern = 0;
                    }

                    GdpduKonverter_AkteIndivpfad = saveJson.GdpduKonverter_AkteIndivpfad;

                }
                catch (System.Exception)
                {
                    //JSON file is corrupt
                    Neue_Anlage(saveJson);
                    // Neue_Anlage has already reset the values before this box appears; the
                    // damaged file is left as it is.
                    MessageBox.Show("Die Datei konverter.json war fehlerhaft. Daher wurden die Standardparameter gesetzt. Bitte überprüfen Sie die Einstellungen.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }


                //Gemeinsame Dateiimporte

                new Kontenrahmen().Kontenrahmenimport(this, Path.Combine(Application.StartupPath, "DesktopToolbox", "Config"));
                // Löschen der alten Parameterdateien
                if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "archivkonverter.ini")))
                {
                    // Once konverter.json exists, the chart import above and these deletions run
                    // whether or not it parsed. The lowercase folder name reaches DesktopToolbox
                    // because Windows file paths are case-insensitive by default.
                    File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "archivkonverter.ini"));
                }

                if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabenarchivkonverter.ini")))
                {
                    File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabenarchivkonverter.ini"));
                }

                if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "datenkonverter.ini")))
                {
                    File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "datenkonverter.ini"));
                }

                if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabendatenkonverter.ini")))
                {
                    File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabendatenkonverter.ini"));
                }
            }
            else
            {
                // Without konverter.json only the defaults are set; this method does not create
                // the file.
                Neue_Anlage(saveJson);
            }

            return saveJson;
        }
        /// <summary>
        /// Reads the five Base64 lines of Lizenz.tko (customer number, name 1, name 2, street,
        /// postcode and town), as the administration forms write them. A missing file leaves the
        /// values empty.
        /// </summary>
        public void GetLizenz()
        {
            string file = Path.Combine(PathConfig, "Lizenz.tko");
            // A missing file returns before touching the values, so those from an earlier call
            // remain.
            if (!File.Exists(file))
            {
                return;
            }

            string[] rows = File.ReadAllLines(file, Encoding.Default);
            string[] werte = new string[5];
            for (int RowX = 0; RowX < werte.Length; RowX++)
            {
                // Each of the first five lines is Base64-decoded and read with Encoding.Default.
                // Lines past the fifth are ignored, missing lines give empty strings, and a line
                // that is not valid Base64 throws FormatException out of the method. For example,
                // a three-line file sets the customer number and both names and leaves street and
                // town empty.
                werte[RowX] = RowX < rows.Length ? Encoding.Default.GetString(Convert.FromBase64String(rows[RowX])) : string.Empty;
            }

            LizenzKundenNummer = werte[0];
            LizenzName1 = werte[1];
            LizenzName2 = werte[2];
            LizenzStrasse = werte[3];
            LizenzPlzOrt = werte[4];
        }

        /// <summary>
        /// Reads a settings file of the administration form line by line into ListeEinstellungen:
        /// [Einstellungen] with the indices of Aufbereitung, Versteuerungsart, -zeitraum,
        /// Dokumentenablage, DokumenteBewegen, OP-Verwaltung and Speichern (lines 1-7),
        /// [Skipkonten] (lines 10-11) and [Pruefen] with the import and export checks (lines
        /// 14-15).
        /// </summary>
        public void ImportEinstellungen(string Datei)
        {
            // A missing file throws FileNotFoundException. The raw lines stay in
            // ListeEinstellungen for other readers.
            ListeEinstellungen = File.ReadAllLines(Path.Combine(PathConfig, Datei), Encoding.Default).ToList();

            // Each guard checks the highest index it reads, so a short file leaves the later
            // settings at their previous values. For example, a 12-line file sets everything up to
            // SkipSaldenlisteSachkonten but not the two Pruef flags.
            if (ListeEinstellungen.Count > 4)
            {
                Dokumentenablage = Convert.ToInt32(ListeEinstellungen[4]);
            }
            if (ListeEinstellungen.Count > 5)
            {
                Aufbereitung = Convert.ToInt32(ListeEinstellungen[1]);
                DokumenteBewegen = Convert.ToInt32(ListeEinstellungen[5]);
            }
            if (ListeEinstellungen.Count > 11)
            {
                // Convert.ToBoolean accepts only "true" or "false" in any letter case, and
                // Convert.ToInt32 only numeric text; anything else throws FormatException out of
                // the method.
                SkipBuchungen = Convert.ToBoolean(ListeEinstellungen[10]);
                SkipSaldenlisteSachkonten = Convert.ToBoolean(ListeEinstellungen[11]);
            }
            if (ListeEinstellungen.Count > 15)
            {
                PruefMandantImport = Convert.ToBoolean(ListeEinstellungen[14]);
                PruefMandantExport = Convert.ToBoolean(ListeEinstellungen[15]);
            }
        }

        /// <summary>
        /// Reloads ListeKontenrahmen from the chart table the converter uses
        /// (Application.StartupPath\DesktopToolbox\Config).
        /// </summary>
        public void ImportSKR(string Datei)
        {
            ListeKontenrahmen.Clear();
            // Path.GetDirectoryName strips the last part, so a plain file name such as
            // "Kontenrahmen.csv" yields the Config folder itself and does not choose what is read;
            // only a sub-path in Datei changes the folder.
            new Kontenrahmen().Kontenrahmenimport(this, Path.GetDirectoryName(Path.Combine(Application.StartupPath, "DesktopToolbox", "Config", Datei)));
        }

        /// <summary>
        /// Sets this instance's defaults without touching saveJson, and Set_Values discards its
        /// return value. The AkteIndivpfad flags keep their values. Like Set_Values, it also loads
        /// the chart and deletes the old .ini files.
        /// </summary>
        private SaveJson Neue_Anlage(SaveJson saveJson)
        {
            switch (AppDomain.CurrentDomain.FriendlyName.ToLower() ?? "")
            {

                case "archivkonverter.exe":
                case "archivdvdkonverter.exe":
                    PathExportStandard = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "ArchivKonverter");
                    break;
                case "datenkonverter.exe":
                    PathExportStandard = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter");
                    break;
                default:
                    MessageBox.Show("Fehler bei der Ermittlung der .exe Datei", "Hinweis Systemumgebung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    break;
            }

            //Vordefinierungen
            //ArchivKonverter
            ArchivKonverter_BelegeAufbereiten = 1;
            // BelegeAufbereiten defaults to 1 in every environment; only the Torderel name depends
            // on it.
            if (Umgebung.ToLower().Equals("akte"))
            {
                ArchivKonverter_BuKrTorderel = "Akte-DALTETEC";
            }
            else
            {
                ArchivKonverter_BuKrTorderel = "Torderel";
            }
            ArchivKonverter_PathExport = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "ArchivKonverter");
            ArchivKonverter_PathImport = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            //DatenKonverter
            GdpduKonverter_BelegeAufbereiten = 1;
            GdpduKonverter_BuKrTorderel = 1;
            GdpduKonverter_PathExport = Path.Combine(Convert.ToString(PathInstallation), "Daten", "DesktopToolbox", "DatenKonverter");
            GdpduKonverter_PathImport = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            GdpduKonverter_Pruefen = 0;
            GdpduKonverter_Speichern = 0;

            new Kontenrahmen().Kontenrahmenimport(this, Path.Combine(Application.StartupPath, "DesktopToolbox", "Config"));

            // Löschen der alten Parameterdateien
            if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "archivkonverter.ini")))
            {
                File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "archivkonverter.ini"));
            }

            if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabenarchivkonverter.ini")))
            {
                File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabenarchivkonverter.ini"));
            }

            if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "datenkonverter.ini")))
            {
                File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "datenkonverter.ini"));
            }

            if (File.Exists(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabendatenkonverter.ini")))
            {
                File.Delete(Path.Combine(ToolboxData, "desktoptoolbox", "pfadangabendatenkonverter.ini"));
            }
            return saveJson;
        }
    }
}
