/*
 * Manages the JSON profile files kept under the user's roaming application-data folder, in
 * ADDISON\AddisonDataCube. Get_Profile_Dateien creates the folders when needed and, if the master
 * file AddisonDataCube.json is missing, writes a standard.json profile and a master file that
 * names it. It then lists every other .json file as a Profile entry. Profil_Load reads the master
 * file to find the active profile and deserializes it into Faktoren, falling back to standard.json
 * on error. Profil_Automatik and Profil_Change load a profile from a given path instead. Both
 * Profil_Load and Profil_Automatik set Statics.Path_Addison_Data, and the remaining classes are
 * plain data holders.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Serves both as one profile entry (name, last write time, full path) and, through
    /// ListProfilDateien, as the holder of the list that Get_Profile_Dateien builds.
    /// </summary>
    public class Profile
    {
        public string Profilname
        {
            get;
            set;
        }
        public DateTime Aenderung
        {
            get;
            set;
        }
        public string Path_Profil
        {
            get;
            set;
        }
        //Profilen bereitstellen
        public List<Profile> ListProfilDateien
        {
            // Null until Get_Profile_Dateien runs; each call replaces it with a new list instead
            // of adding to the old one.
            get;
            set;
        }


        /// <summary>
        /// Base64-Codierung: Funktion speziell für .NET entworfen
        /// </summary>
        /// <param name="plainText"></param>
        /// <returns></returns>
        public static string Base64Encode(string plainText)
        {
            // Encoding.Default depends on the runtime and the machine, so encoding and decoding
            // round-trip only when both use the same setting; for ASCII text such as "Ab" the
            // bytes 0x41 0x62 give "QWI=".
            return Convert.ToBase64String(Encoding.Default.GetBytes(plainText));
        }
        /// <summary>
        /// Decodierung von Base64: Funktion speziell für .NET entworfen
        /// </summary>
        /// <param name="base64EncodedData"></param>
        /// <returns></returns>
        public static string Base64Decode(string base64EncodedData)
        {
            try
            {
                // Input of the wrong length or with invalid characters throws FormatException, and
                // null input throws ArgumentNullException; both are caught below, so callers get
                // null back after the dialog and must handle it.
                byte[] base64EncodedBytes = Convert.FromBase64String(base64EncodedData);
                return Encoding.Default.GetString(base64EncodedBytes);
            }
            catch (Exception)
            {
                MessageBox.Show("Fehler beim Decodieren");
                return null;
            }
        }

        /// <summary>
        /// Profilordner anlegen
        /// </summary>
        /// <param name="profile"></param>
        /// <param name="isAddison"></param>
        public void Get_Profile_Dateien(Profile profile, bool isAddison)
        {
            // The profile argument is only reused as the loop variable below; the results of this
            // method are the files on disk and ListProfilDateien.
            try
            {
                // The registry result is discarded.
                Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "")?.ToString();
                // Resolves to <roaming AppData>\ADDISON\AddisonDataCube, the same folder
                // Profil_Load and Profil_Automatik read from.
                string AddisonConfigFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ADDISON", "AddisonDataCube");
                //erster Teil des Pfades
                string PowerBi_Data = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");
                //mit den PowerBi-Dateien
                List<string> _list_FilesData = new List<string>();

                // Both static lists are replaced with empty ones on every call, whether or not the
                // ADDISON branch runs, so entries from an earlier call are dropped.
                Statics.List_ToMain = new List<ToMain>();
                Statics.List_MultiDb = new List<DbCfg>();



                if (isAddison == true)
                {
                    //Wert aus [Addison-Values] generieren
                    new Addison_Values().Get_Addison_Values();
                    //erst datacube1.ini starten, dann dbcfg.ini
                    new ToMain().Get_ToMain_Ini();
                    new DbCfg().Get_DbCfg();
                }

                // A failure to create the Datacube folder is shown and logged, but the method
                // carries on with the profile folder.
                if (Directory.Exists(PowerBi_Data) == false)
                {
                    try
                    {
                        Directory.CreateDirectory(PowerBi_Data);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Der Ordner kann nicht angelegt werden. Bitte prüfen Sie die Zugriffsrechte.", "Hinweis Path_PowerBi_Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ErrorLogger.Log("Fehler Path_PowerBi_Data: ", ex);
                    }
                }

                // The list is reset before the folder is checked, so an error further down leaves
                // an empty or partly filled list rather than the previous one.
                ListProfilDateien = new List<Profile>();
                if (Directory.Exists(AddisonConfigFolder) == false)
                {
                    try
                    {
                        // If creation fails, the error is only shown. The EnumerateFiles call
                        // below then throws, and the outer handler reports it.
                        Directory.CreateDirectory(AddisonConfigFolder);
                    }
                    catch (Exception ex)
                    {
                        DialogResult result = MessageBox.Show(ex.Message + "\r\n\r\n" + "Fehler beim Zugriff auf die Ordnerstruktrur. Bitte prüfen Sie die Zugriffsrechte.", "Hinweis Path_Datacube_Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                //Standard-Profil nur anlegen, wenn keine Files vorhanden sind.
                //Nur Standardprofile.
                if (File.Exists(Path.Combine(AddisonConfigFolder, "AddisonDataCube.json")) == false)
                {
                    // Defaults are built only when the master file is missing. standard.json is
                    // written only if it does not already exist, so an existing one keeps its
                    // contents. The master file, however, is always written and points to
                    // standard.json.
                    Faktoren _Faktoren = new Faktoren();
                    string file = "standard.json";
                    _Faktoren.ProfileFile = file;
                    _Faktoren.AddisonUser = string.Empty;
                    _Faktoren.AddisonPassword = string.Empty;
                    _Faktoren.OrgIdName = string.Empty;
                    _Faktoren.SqlUser = string.Empty;
                    _Faktoren.SqlPassword = string.Empty;
                    _Faktoren.SqlServer = string.Empty;
                    _Faktoren.SqlDbo = string.Empty;
                    _Faktoren.AnzahlVorjahre = 0;

                    _Faktoren.Chk_Auto_Mandant = true;
                    _Faktoren.Chk_Auto_Debitoren = true;
                    _Faktoren.Chk_Auto_Kreditoren = true;
                    _Faktoren.Chk_Auto_Sachkonten = true;
                    _Faktoren.Chk_Auto_Kblatt_Sachkonten = true;
                    _Faktoren.Chk_Auto_Salden_Sachkonten = true;
                    _Faktoren.Chk_Auto_Op_Debitoren = true;
                    _Faktoren.Chk_Auto_Op_Kreditoren = true;
                    _Faktoren.Chk_Auto_Personal = true;
                    _Faktoren.Cbx_Expandieren = 0;
                    _Faktoren.Cbx_Kostaufteilung = 0;
                    _Faktoren.Cbx_Sql_Aktualisieren = 0;

                    // Cbx_AktiveMandanten and Opt_Automatik_Mandanten_Alle are the only options
                    // here given a value other than empty, zero or true.
                    _Faktoren.Cbx_AktiveMandanten = 1;//Aktive Mandanten, wenn Datenbank geöffnet ist.
                    _Faktoren.Opt_Automatik_Mandanten_Alle = true;

                    // AnzahlVorjahre ends up as 1 in the written profile, because this assignment
                    // comes after the earlier 0.
                    _Faktoren.AnzahlVorjahre = 1;
                    _Faktoren.AnzahlVorjahre_Ausgezifferte = 0;
                    _Faktoren.BuKrSaldenliste = 2;
                    // Both year values come from the clock when the file is created. A current
                    // year N gives AlterWjMax = N - 5 and Lohn_JuengstesJahr = N, and they are not
                    // updated later.
                    _Faktoren.AlterWjMax = Convert.ToInt32(DateTime.Now.Year) - 5;//relative Vergabe
                    _Faktoren.Lohn_AnzahlVorjahre = 1;
                    _Faktoren.Lohn_JuengstesJahr = Convert.ToInt32(DateTime.Now.Year);
                    string jsonString = JsonSerializer.Serialize(_Faktoren);
                    if (File.Exists(Path.Combine(AddisonConfigFolder, file)) == false)
                        File.WriteAllText(Path.Combine(AddisonConfigFolder, file), jsonString);

                    //AddisonDataCube.json anlegen
                    string file2 = "AddisonDataCube.json";
                    MasterJson _Master_Json = new MasterJson();
                    // FileInfo is used only for its Name, so Master receives the bare name
                    // "standard.json" whatever the current directory is.
                    FileInfo file_T_I = new FileInfo(file);
                    _Master_Json.Master = file_T_I.Name;
                    string jsonString2 = JsonSerializer.Serialize(_Master_Json);
                    File.WriteAllText(Path.Combine(AddisonConfigFolder, file2), jsonString2);
                }




                // Only the top level of the folder is scanned. Each .json file becomes an entry
                // except the master file, which is matched by its exact, case-sensitive name.
                foreach (string file in Directory.EnumerateFiles(AddisonConfigFolder, "*.json", SearchOption.TopDirectoryOnly))
                {
                    profile = new Profile();
                    FileInfo file_T_I = new FileInfo(file);

                    profile.Profilname = file_T_I.Name;
                    profile.Aenderung = file_T_I.LastWriteTime;
                    profile.Path_Profil = file_T_I.FullName;

                    if (profile.Profilname.Equals("AddisonDataCube.json") == false)
                    {
                        ListProfilDateien.Add(profile);
                    }
                }
                //Sortierung Profilname
                ListProfilDateien = ListProfilDateien.OrderBy(n => n.Profilname).ToList();

            }
            catch (Exception ex)
            {
                // Any failure not handled above ends here, and ListProfilDateien stays as far as
                // it was built.
                MessageBox.Show("Fehler: " + ex.Message, "Parameter-Get_Profile_Dateien");
            }
        }
        /// <summary>
        /// Profildateien laden, denn die Standardprofildatei muss immer vorhanden sein.
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public Faktoren Profil_Load(Faktoren faktoren)
        {
            // If the registry key or the ZMIS value is missing, the empty string is used and
            // configFile becomes the relative path "Daten".
            string configFile = Path.Combine(Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "")?.ToString() ?? string.Empty, "Daten");
            string PathApp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ADDISON", "AddisonDataCube");

            // Without a master file, the caller's faktoren is returned unchanged and Statics is
            // not touched.
            if (File.Exists(Path.Combine(PathApp, "AddisonDataCube.json")) == true)
            {
                try
                {
                    //1. in der hauptjsonDatei nachsehen, welche Datei anzugeben ist?
                    List<string> files = new List<string>();
                    // The pattern is the exact file name, so the list holds at most the master
                    // file, and FirstOrDefault takes it.
                    files = Directory.GetFiles(PathApp, "AddisonDataCube.json").ToList();
                    Application.DoEvents();

                    // The master file is read as ASCII, so non-ASCII characters arrive escaped;
                    // the two escapes replaced below both become the capital Ü, and any other
                    // escapes are turned back into characters afterwards.
                    string ProfileToLoad = File.ReadAllText(files.FirstOrDefault(), Encoding.ASCII);
                    Application.DoEvents();
                    // The profile name is whatever follows the last colon. For example,
                    // {"Master":"standard.json"} splits to "\"standard.json\"}", and removing the
                    // quotes and the brace leaves "standard.json".
                    string zeile = ProfileToLoad.Split(':').Last()
                        .Replace("\"", "")
                        .Replace("}", "")
                        .Replace("\\u00DC", "Ü")
                        .Replace("\\u00FC", "Ü")
                        .Replace("\r", "")
                        .Replace("\n", "")
                        .TrimStart();
                    zeile = Regex.Unescape(zeile);

                    //2. die angegebene Datei einlesen
                    string File_Json = File.ReadAllText(Path.Combine(PathApp, zeile), Encoding.Default);
                    Application.DoEvents();

                    // A missing profile file or invalid JSON throws and leads to the standard.json
                    // fallback. JSON whose content is null returns null, which skips the block
                    // below.
                    faktoren = JsonSerializer.Deserialize<Faktoren>(File_Json);

                    if (faktoren != null)
                    {
                        if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                        {
                            // The default data path is <ZMIS folder>\Daten\OfficeProfile\5.
                            faktoren.Path_AddisonData = Path.Combine(configFile, "OfficeProfile", "5");
                        }
                        //Zusätzlich Profildateien in den Statics hinzufügen
                        Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + ex.Message, "Einlesen Profil", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    ErrorLogger.Log("Fehler Einlesen Profil: ", ex);
                    // The fallback reads standard.json directly. If that also fails, faktoren is
                    // returned as it stood, normally the caller's value.
                    try
                    {
                        string file = "standard.json";

                        faktoren = JsonSerializer.Deserialize<Faktoren>(File.ReadAllText(Path.Combine(PathApp, file), Encoding.Default));

                        if (faktoren != null)
                        {
                            if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                            {
                                faktoren.Path_AddisonData = Path.Combine(configFile, "OfficeProfile", "5");
                            }
                            //Zusätzlich Profildateien in den Statics hinzufügen
                            Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                        }

                    }
                    catch (Exception ex2)
                    {
                        MessageBox.Show("Kritischer Fehler bei der Installation:\r\n\r\n" + ex2.Message, "Einlesen Standardprofil", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ErrorLogger.Log("Kritischer Fehler bei der Installation: ", ex2);
                    }

                }
            }
            return faktoren;
        }
        /// <summary>
        /// Loads the profile at the given full path for unattended runs; a missing data path gets
        /// the default of Profil_Load, but unlike it there is no fallback to the standard profile.
        /// </summary>
        public Faktoren Profil_Automatik(Faktoren faktoren, string PathProfil)
        {
            // The same registry lookup as in Profil_Load, with the same relative "Daten" result
            // when the value is absent.
            string configFile = Path.Combine(Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "")?.ToString() ?? string.Empty, "Daten");
            string PathApp = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ADDISON", "AddisonDataCube");

            if (File.Exists(Path.Combine(PathApp, "AddisonDataCube.json")) == true)
            {
                try
                {
                    //2. Die Datei einlesen, die im Container verwendet wird.
                    string File_Json = File.ReadAllText(Path.Combine(PathProfil), Encoding.Default);
                    faktoren = JsonSerializer.Deserialize<Faktoren>(File_Json);

                    if (faktoren != null)
                    {
                        if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                        {
                            faktoren.Path_AddisonData = Path.Combine(configFile, "OfficeProfile", "5");
                        }
                        //Zusätzlich Profildateien in den Statics hinzufügen
                        Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                    }
                }
                catch (Exception ex)
                {
                    ErrorLogger.Log("Fehler Profil_Automatik: ", ex);
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + ex.Message, "Profil_Automatik", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    // Application.Exit asks the message loops to close but does not stop this
                    // method, so the caller's faktoren is still returned.
                    Application.Exit();
                }
            }
            return faktoren;
        }
        /// <summary>
        /// Unlike the other loaders, this one is static, fills in no default data path and leaves
        /// Statics untouched. A missing file or a read error returns the caller's faktoren, and
        /// JSON whose content is null returns null.
        /// </summary>
        public static Faktoren Profil_Change(Faktoren faktoren, string PathConfigFile)
        {
            if (File.Exists(Path.Combine(PathConfigFile)) == true)
            {
                try
                {
                    string File_Json = File.ReadAllText(Path.Combine(PathConfigFile), Encoding.Default);
                    faktoren = JsonSerializer.Deserialize<Faktoren>(File_Json);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Log("Fehler Profil_Change: ", ex);
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + ex.Message, "Profil_Change", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            return faktoren;
        }

    }

    /// <summary>
    /// Plain record of one run: Start and End are DateTime values, while Dauer is kept as a string.
    /// </summary>
    public class Logs
    {
        public string ApplicationRun
        {
            get;
            set;
        }
        public string Dauer
        {
            get;
            set;
        }
        public DateTime End
        {
            get;
            set;
        }
        public DateTime Start
        {
            get;
            set;
        }
    }

    #region SQL
    /// <summary>
    /// Describes one SQL Server database. The static ListDatabases has no initializer, so it stays
    /// null until something assigns it.
    /// </summary>
    public class SqlDatabases
    {
        public static List<SqlDatabases> ListDatabases;

        public string Name
        {
            get;
            set;
        }

        public int Id
        {
            get;
            set;
        }
        public DateTime Created
        {
            get;
            set;
        }
        /// <summary>
        /// Every new instance starts as true, so this flag must be cleared explicitly for a
        /// database that does not qualify.
        /// </summary>
        public bool IsDatabaseDataCube { get; set; } = true;
        public bool Dbo_Update_2025_7
        {
            get;
            set;
        }
        public bool Dbo_Update_2025_8
        {
            get;
            set;
        }
        public bool Dbo_Update_2025_HV2
        {
            get;
            set;
        }
        public bool Dbo_Update_2025_1_LohnKrankenkassen
        {
            get;
            set;
        }
        public bool Dbo_Update_2025_1_Lohnstatus
        {
            get;
            set;
        }
        public bool Dbo_TaxElster_Exists
        {
            get;
            set;
        }
        public int Recovery_model
        {
            get;
            set;
        }
        public string Recovery_model_desc
        {
            get;
            set;
        }
        public string Fulltext_Enabled
        {
            get;
            set;
        }
        public string Autoshrink_on
        {
            get;
            set;
        }
    }
    /// <summary>
    /// Plain holder for one database user row. The access and type flags are ints rather than
    /// bools, so turning them into true or false is left to the code that reads them.
    /// </summary>
    public class Sql_Database_Users
    {
        public string name { get; set; }
        public int hasdbaccess { get; set; }
        public int islogin { get; set; }
        public int isntname { get; set; }
        public int isntgroup { get; set; }
        public int isntuser { get; set; }
        public int issqluser { get; set; }
    }

    #endregion


}
