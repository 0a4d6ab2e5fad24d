/*
 * Manages the JSON profiles in %AppData%\DORRINEX\DorrinexDataCube, where DorrinexDataCube.json
 * names the active profile. Get_Profile_Dateien resets global lists, creates the folders, seeds a
 * default standard.json and master file when the master is missing, and lists the profiles.
 * Profil_Load follows the master to a profile, falls back to standard.json on error, and sets
 * Statics.Path_Addison_Data. Profil_Automatik and Profil_Change read a profile from a given path
 * instead. Base64Encode and Base64Decode wrap SecureStorage for stored secrets.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Windows.Forms;
using Microsoft.Win32;

namespace TelroVo.DataCube.Parameter
{
    public class Profile
    {
        public string Profilname { get; set; }
        public DateTime Aenderung { get; set; }
        public string Path_Profil { get; set; }
        /// <summary>
        /// Filled by Get_Profile_Dateien with one entry per profile file, the master file excluded,
        /// sorted by name. It is null until that method runs.
        /// </summary>
        public List<Profile> ListProfilDateien { get; set; }

        #region "Base64Encode; Base64Decode"
        // Base64 ist kein Verschluesselungsstandard. Beide Methoden
        // delegieren an SecureStorage (DPAPI LocalMachine, Legacy-Werte
        // werden weiterhin gelesen). Die Signaturen bleiben fuer
        // Abwaertskompatibilitaet.
        public static string Base64Encode(string plainText)
        {
            // Null or empty input comes back unchanged. Any other text becomes "DPAPI:" plus
            // Base64 ciphertext, which Base64Decode turns back into the text.
            return SecureStorage.Protect(plainText);
        }

        /// <summary>
        /// UTF-8-Base64, nur fuer Nicht-Geheimnisse verwenden.
        /// </summary>
        public static string EncodePortable(string plainText)
        {
            // Any other text is plain Base64 of its UTF-8 bytes; for example, "ab" becomes "YWI=".
            if (string.IsNullOrEmpty(plainText)) return plainText;
            return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(plainText));
        }

        public static string Base64Decode(string storedValue)
        {
            try
            {
                // Legacy values are decoded by format, and text that is neither AES nor Base64 is
                // returned unchanged. Only DPAPI-prefixed values can throw here.
                return SecureStorage.Unprotect(storedValue);
            }
            catch (Exception e)
            {
                // Failures come from corrupt Base64 after the prefix or from ciphertext that
                // neither DPAPI scope can open. The error is always logged but shown only for
                // on-premise runs, and the caller receives null.
                ErrorLogger.Log("Fehler Base64Decode: ", e);
                if (Statics.ApplicationRunOnpremise == true)
                {
                    MessageBox.Show("Fehler beim Entschlüsseln der Zugangsdaten:\n" + e.Message,
                        "DORRINEX", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                return null;
            }
        }
        #endregion "Base64Encode; Base64Decode"

        /// <summary>
        /// Ermittelt alle Profile - Input: Profile
        /// </summary>
        /// <param name="Profile"></param>
        public virtual void Get_Profile_Dateien(Profile profile)
        {
            // One outer try covers the whole method, so any uncaught failure ends it with a single
            // message box. ListProfilDateien may then be left from an earlier call, or partly
            // filled and unsorted.
            try
            {
                string APP_Key_AppDir = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\DORRINEX\\Setup\\Destinations", "ZMIS", "")?.ToString() ?? string.Empty;
                string Path_Profilordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");
                string Path_Dorrinex_Daten = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");

                // Both global lists are replaced with empty ones before the three loaders below
                // run, so nothing from a previous call remains in them.
                Statics.List_ToMain = new List<ToMain>();
                Statics.List_MultiDb = new List<DbCfg>();

                Addison_Values dorrinex_Values = new Addison_Values();
                dorrinex_Values.Get_Addison_Values();

                ToMain toMain = new ToMain();
                toMain.Get_ToMain_Ini();

                DbCfg dbcfg = new DbCfg();
                dbcfg.Get_DbCfg();

                // This is the same Documents\Datacube folder that PowerBi scans. If creating it
                // fails, the error is shown and logged, but the method continues.
                if (!Directory.Exists(Path_Dorrinex_Daten))
                {
                    try
                    {
                        Directory.CreateDirectory(Path_Dorrinex_Daten);
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message + "\r\n\r\n"
                                      + "Der Ordner kann nicht angelegt werden. Bitte prüfen Sie die Zugriffsrechte."
                                      , "Hinweis Path_PowerBi_Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ErrorLogger.Log("Fehler Path_PowerBi_Data: ", e);
                    }
                }

                ListProfilDateien = new List<Profile>();
                // If creating the profile folder fails, the error is only shown, not logged. The
                // writes below then fail into the outer catch.
                if (!Directory.Exists(Path_Profilordner))
                {
                    try
                    {
                        Directory.CreateDirectory(Path_Profilordner);
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message + "\r\n\r\n"
                                      + "Fehler beim Zugriff auf die Ordnerstruktrur. Bitte prüfen Sie die Zugriffsrechte."
                                      , "Hinweis Path_Datacube_Data", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }

                // Wird Profilfile nicht gefunden, dann generiere ein Masterjson-File als Datei und ein standard.json Profil-Datei Datei mit Default-Einträgen, sofern es sie noch nicht gibt.
                if (!File.Exists(Path.Combine(Path_Profilordner, "DorrinexDataCube.json")))
                {
                    Faktoren fak = new Faktoren();
                    string profilStandard = "standard.json";
                    fak.ProfileFile = profilStandard;
                    fak.AddisonUser = string.Empty;
                    fak.AddisonPassword = string.Empty;
                    fak.OrgIdName = string.Empty;
                    fak.SqlUser = string.Empty;
                    fak.SqlPassword = string.Empty;
                    fak.SqlServer = string.Empty;
                    fak.SqlDbo = string.Empty;
                    fak.AnzahlVorjahre = 0;
                    // New default profiles enable all nine automatic flags.
                    fak.Chk_Auto_Mandant = true;
                    fak.Chk_Auto_Debitoren = true;
                    fak.Chk_Auto_Kreditoren = true;
                    fak.Chk_Auto_Sachkonten = true;
                    fak.Chk_Auto_Kblatt_Sachkonten = true;
                    fak.Chk_Auto_Salden_Sachkonten = true;
                    fak.Chk_Auto_Op_Debitoren = true;
                    fak.Chk_Auto_Op_Kreditoren = true;
                    fak.Chk_Auto_Personal = true;
                    fak.Cbx_Expandieren = 0;
                    fak.Cbx_Kostaufteilung = 0;
                    fak.Cbx_Sql_Aktualisieren = 0;
                    fak.Cbx_AktiveMandanten = 1;
                    fak.Opt_Automatik_Mandanten_Alle = true;
                    // This later assignment replaces the 0 set above, so the written default
                    // stores 1.
                    fak.AnzahlVorjahre = 1;
                    fak.AnzahlVorjahre_Ausgezifferte = 0;
                    fak.BuKrSaldenliste = 2;
                    // Year-based defaults are computed once, when the file is created, as the
                    // current year minus five and the current year, and then stay fixed in the
                    // file.
                    fak.AlterWjMax = Convert.ToInt32(DateTime.Now.Year) - 5;
                    fak.Lohn_AnzahlVorjahre = 1;
                    fak.Lohn_JuengstesJahr = Convert.ToInt32(DateTime.Now.Year);
                    string jsonString = JsonSerializer.Serialize(fak);
                    // An existing standard.json is never overwritten, but the master is always
                    // rewritten to point to standard.json.
                    if (!File.Exists(Path.Combine(Path_Profilordner, profilStandard)))
                        File.WriteAllText(Path.Combine(Path_Profilordner, profilStandard), jsonString);

                    string masterfile = "DorrinexDataCube.json";
                    MasterJson masterJson = new MasterJson();
                    FileInfo fileInfo = new FileInfo(profilStandard);
                    // FileInfo on a bare name yields "standard.json" unchanged, so the master
                    // stores a name relative to the profile folder; Profil_Load combines it with
                    // that folder.
                    masterJson.Master = fileInfo.Name;
                    string masterString = JsonSerializer.Serialize(masterJson);
                    File.WriteAllText(Path.Combine(Path_Profilordner, masterfile), masterString);
                }

                // Only top-level .json files are read; the master is left out by an exact name
                // comparison.
                foreach (string file in Directory.EnumerateFiles(Path_Profilordner, "*.json", SearchOption.TopDirectoryOnly).ToList().ToArray())
                {
                    // The parameter is reassigned on every pass, so the caller's object is never
                    // changed or used, and only the list receives the entries.
                    profile = new Profile();
                    FileInfo fileInfo = new FileInfo(file);
                    profile.Profilname = fileInfo.Name;
                    profile.Aenderung = fileInfo.LastWriteTime;
                    profile.Path_Profil = fileInfo.FullName;
                    if (!profile.Profilname.Equals("DorrinexDataCube.json"))
                    {
                        ListProfilDateien.Add(profile);
                    }
                }
                ListProfilDateien = ListProfilDateien.OrderBy(n => n.Profilname).ToList();
            }
            catch (Exception e)
            {
                MessageBox.Show("Fehler: " + e.Message, "Parameter-Get_Profile_Dateien");
            }
        }

        /// <summary>
        /// Profil laden, Start Workflow
        /// </summary>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public Faktoren Profil_Load(Faktoren faktoren)
        {
            // A missing registry value becomes an empty string, which makes the data root the
            // relative path "Daten". With a value D, the default data path becomes
            // D\Daten\OfficeProfile\5.
            string APP_Key_AppDir = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\DORRINEX\\Setup\\Destinations", "ZMIS", "")?.ToString() ?? string.Empty;
            string Path_Dorrinex_Daten = Path.Combine(APP_Key_AppDir, "Daten");
            string Path_Profilordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");

            // Without a master file, the argument is returned unchanged and Statics is not
            // touched. Get_Profile_Dateien creates the master, so calling it first ensures this
            // branch runs.
            if (File.Exists(Path.Combine(Path_Profilordner, "DorrinexDataCube.json")))
            {
                try
                {
                    var jsonString_Master = File.ReadAllText(Path.Combine(Path_Profilordner, "DorrinexDataCube.json"), Encoding.UTF8);
                    var jsonString_Settings = JsonSerializer.Deserialize<MasterJson>(jsonString_Master);
                    string masterFileName = jsonString_Settings?.Master;
                    // A missing Master property, a blank name or a JSON null master is turned into
                    // an exception so that the standard.json fallback below runs.
                    if (string.IsNullOrWhiteSpace(masterFileName))
                    {
                        throw new InvalidOperationException("Die Masterdatei enthält keinen gültigen Profilnamen.");
                    }
                    // The name is combined with the profile folder; following Path.Combine, a
                    // rooted name replaces the folder entirely.
                    var jsonString_Profil = File.ReadAllText(Path.Combine(Path_Profilordner, masterFileName), Encoding.UTF8);
                    // A profile containing JSON null yields null, which skips both the default
                    // path and the Statics update and is returned as is.
                    faktoren = JsonSerializer.Deserialize<Faktoren>(jsonString_Profil);
                    if (faktoren != null)
                    {
                        // A missing data path defaults to Daten\OfficeProfile\5 under the registry
                        // install directory. The result becomes the global
                        // Statics.Path_Addison_Data.
                        if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                        {
                            faktoren.Path_AddisonData = Path.Combine(Path_Dorrinex_Daten, "OfficeProfile", "5");
                        }
                        Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                    }
                }
                catch (Exception e)
                {
                    // Any failure with the master or the named profile, such as a missing file,
                    // bad JSON or an empty name, is shown and logged, and then standard.json is
                    // read with the same defaulting.
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + e.Message, "Einlesen Profil", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    ErrorLogger.Log("Fehler Einlesen Profil: ", e);
                    try
                    {
                        string profilFile = "standard.json";
                        var jsonString_Profil = File.ReadAllText(Path.Combine(Path_Profilordner, profilFile), Encoding.UTF8);
                        faktoren = JsonSerializer.Deserialize<Faktoren>(jsonString_Profil);
                        if (faktoren != null)
                        {
                            if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                            {
                                faktoren.Path_AddisonData = Path.Combine(Path_Dorrinex_Daten, "OfficeProfile", "5");
                            }
                            Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                        }
                    }
                    catch (Exception ex)
                    {
                        // If standard.json also fails, faktoren keeps its last assigned value,
                        // usually the caller's argument, because a failed read or deserialize does
                        // not assign it.
                        MessageBox.Show("Kritischer Fehler bei der Installation:" + "\r\n\r\n" + ex.Message, "Einlesen Standardprofil", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ErrorLogger.Log("Kritischer Fehler bei der Installation: ", ex);
                    }
                }
            }

            return faktoren;
        }

        /// <summary>
        /// Automatik neuladen
        /// </summary>
        /// <param name="faktoren"></param>
        /// <param name="PathProfil"></param>
        /// <returns></returns>
        public Faktoren Profil_Automatik(Faktoren faktoren, string PathProfil)
        {
            string APP_Key_AppDir = Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\DORRINEX\\Setup\\Destinations", "ZMIS", "")?.ToString() ?? string.Empty;
            string Path_Dorrinex_Daten = Path.Combine(APP_Key_AppDir, "Daten");
            string Path_Profilordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");

            // The master file only gates this method; the profile itself is read from PathProfil,
            // which may be any full path.
            if (File.Exists(Path.Combine(Path_Profilordner, "DorrinexDataCube.json")))
            {
                try
                {
                    // Path.Combine with one argument returns that path unchanged.
                    var jsonString_Profil = File.ReadAllText(Path.Combine(PathProfil), Encoding.UTF8);
                    faktoren = JsonSerializer.Deserialize<Faktoren>(jsonString_Profil);
                    if (faktoren != null)
                    {
                        // A missing data path gets the default of Profil_Load.
                        if (string.IsNullOrEmpty(faktoren.Path_AddisonData))
                        {
                            faktoren.Path_AddisonData = Path.Combine(Path_Dorrinex_Daten, "OfficeProfile", "5");
                        }
                        Statics.Path_Addison_Data = faktoren.Path_AddisonData;
                    }
                }
                catch (Exception e)
                {
                    ErrorLogger.Log("Fehler Profil_Automatik: ", e);
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + e.Message, "Profil_Automatik", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    // Application.Exit asks the message loops to end and closes the forms but then
                    // returns, so the method still returns faktoren, normally the caller's
                    // argument.
                    Application.Exit();
                }
            }

            return faktoren;
        }

        /// <summary>
        /// Profil ändern
        /// </summary>
        /// <param name="faktoren"></param>
        /// <param name="PathConfigFile"></param>
        /// <returns></returns>
        public static Faktoren Profil_Change(Faktoren faktoren, string PathConfigFile)
        {
            // Unlike the two loaders above, this method has no master check, no default for
            // Path_AddisonData and no Statics update. A missing file returns the argument
            // silently, and a failed read is logged and shown before the argument is returned.
            if (File.Exists(Path.Combine(PathConfigFile)))
            {
                try
                {
                    var jsonString_Profil = File.ReadAllText(Path.Combine(PathConfigFile), Encoding.UTF8);
                    faktoren = JsonSerializer.Deserialize<Faktoren>(jsonString_Profil);
                }
                catch (Exception e)
                {
                    ErrorLogger.Log("Fehler Profil_Change: ", e);
                    MessageBox.Show("Fehler: " + "\r\n\r\n" + e.Message, "Profil_Change", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }

            return faktoren;
        }
    }
}
