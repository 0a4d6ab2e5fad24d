/*
 * Builds the list of Addison database entries the program can work with and stores it in
 * Statics.List_MultiDb. Get_DbCfg first finds the folder that should hold db.cfg, checking
 * todebug.ini, then dbauswahl.ini under the user's ADDISON AppData folder, then the serverpath
 * destination. Each numbered db.cfg line becomes one DbCfg whose paths are copied from the first
 * matching entry in Statics.List_ToMain, which therefore must be filled before the call. When no
 * db.cfg is found a single StandardDB entry is added instead, and Statics.MultiDB records which
 * case applied.
 */
namespace TelroVo.DataCube.Parameter
{
    using Addison.Connect.ATools;
    using Microsoft.VisualBasic.FileIO;
    using Microsoft.Win32;
    using System;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;

    public class DbCfg
    {
        /// <summary>
        /// The properties describe one database entry; LfdNummer, Beschreibung, Ordner and
        /// ToMainSection come from a db.cfg line, the path properties from Statics.List_ToMain or
        /// the destination manager.
        /// </summary>
        public int LfdNummer
        {
            get;
            set;
        }

        public string Beschreibung
        {
            get;
            set;
        }

        public string Ordner
        {
            get;
            set;
        }

        public string ToMainSection
        {
            get;
            set;
        }

        /// <summary>
        /// Path_Addison_Daten starts as the ZMIS folder plus Daten and is replaced by the data path
        /// of the matching List_ToMain entry, or by datapath in the default entry.
        /// </summary>
        public string Path_Addison_Daten
        {
            get;
            set;
        }

        /// <summary>
        /// DataPath, Server, ServerPath, AccessPath and Zmisdata start as empty strings, so an
        /// entry with no List_ToMain match still has non-null paths.
        /// </summary>
        public string DataPath
        {
            get; set;
        } = string.Empty;

        public string Server { get; set; } = string.Empty;

        public string ServerPath { get; set; } = string.Empty;

        public string AccessPath { get; set; } = string.Empty;

        public string Zmisdata { get; set; } = string.Empty;

        /// <summary>
        /// Get_DbCfg only appends to Statics.List_MultiDb; nothing here clears the list, so calling
        /// it twice adds the entries again.
        /// </summary>
        public void Get_DbCfg()
        {
            StringReader strReader;

            TextFieldParser parser;

            string[] fields;

            string data_zmisdata = string.Empty;
            string serverpath = string.Empty;
            string accesspath = string.Empty;
            string datapath = string.Empty;

            // Reads the ZMIS destination from the 32-bit registry view; a missing key yields null
            // and a missing value the empty default, both ending as an empty string, which makes
            // path_Addison_Daten the relative path Daten.
            var pathZmis = Registry.GetValue(
                        "HKEY_LOCAL_MACHINE\\SOFTWARE\\WOW6432Node\\ADDISON\\Setup\\Destinations",
                        "ZMIS",
                        string.Empty)?.ToString() ?? string.Empty;

            string dbIni = string.Empty;

            string path_Addison_Daten = Path.Combine(pathZmis, "Daten");

            // appData is the current user's roaming ADDISON folder, where todebug.ini and
            // dbauswahl.ini are looked for.
            string appData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ADDISON");

            try
            {
                if (Directory.Exists(appData))
                {
                    if (File.Exists(Path.Combine(appData, "todebug.ini")))
                    {
                        // Only lines beginning with lowercase dbinipath= count, since StartsWith
                        // is case-sensitive and the literal is already lowercase; the first match
                        // wins and the value is the text between the first and any second '='.
                        foreach (var slines in File.ReadAllLines(Path.Combine(appData, "todebug.ini"), System.Text.Encoding.Default).ToList())
                        {
                            if (!string.IsNullOrEmpty(slines))
                            {
                                if (slines.StartsWith("dbinipath=".ToLower()))
                                {
                                    dbIni = slines.Split('=')[1];
                                    break;
                                }
                            }
                        }
                        
                    }
                }

                // dbauswahl.ini is consulted only when todebug.ini gave no path, so todebug.ini
                // takes precedence.
                if (string.IsNullOrEmpty(dbIni))
                {
                    if (File.Exists(Path.Combine(appData, "dbauswahl.ini")))
                    {
                        foreach (var slines in File.ReadAllLines(Path.Combine(appData, "dbauswahl.ini"), System.Text.Encoding.Default).ToList())
                        {
                            if (!string.IsNullOrEmpty(slines))
                            {
                                if (slines.StartsWith("dbinipath=".ToLower()))
                                {
                                    dbIni = slines.Split('=')[1];
                                    break;
                                }
                            }
                        }

                    }
                }

                // Last fallback is the serverpath destination, trimmed but, unlike the default
                // entries below, with doubled backslashes left as they are.
                if (string.IsNullOrEmpty(dbIni))
                {
                    Addison.Connect.ATools.AddDestinationManager adm = new Addison.Connect.ATools.AddDestinationManager();
                    dbIni = adm["serverpath"].Trim();

                }

                // An empty or nonexistent dbIni skips db.cfg entirely and goes to the default
                // entry in the final else.
                if (Directory.Exists(dbIni))
                {
                    DbCfg DbCfg;
                    
                    // db.cfg in the dbIni folder wins; the one in the ZMIS folder is read only
                    // when the first is absent.
                    if (File.Exists(Path.Combine(dbIni, "db.cfg").ToLower()))
                    {
                        // Each line gets a fresh DbCfg, so an object filled from one line is never
                        // reused for the next.
                        foreach (var slines in File.ReadAllLines(Path.Combine(dbIni, "db.cfg"), System.Text.Encoding.Default).ToList())
                        {
                            DbCfg = new DbCfg();

                            // With quote handling on, a field that starts with a quote may contain
                            // commas; if the parser throws on a malformed quoted line, the catch
                            // below rereads the line with quote handling off.
                            try
                            {
                                strReader = new StringReader(slines);

                                parser = new TextFieldParser(strReader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };

                                fields = parser.ReadFields();
                                parser.Dispose();
                                strReader.Dispose();
                                strReader = null;
                            }

                            catch (Exception)
                            {
                                // If this second parse also throws, the exception leaves the loop
                                // and reaches the outer catch, so the remaining lines of db.cfg
                                // are not read.
                                strReader = new StringReader(slines);

                                parser = new TextFieldParser(strReader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };

                                fields = parser.ReadFields();
                                parser.Dispose();
                                strReader.Dispose();
                                strReader = null;
                            }

                            try
                            {
                                // ReadFields returns null for an empty line, which is then
                                // skipped.
                                if (fields != null)
                               {
                                    // Section headers [dbsteuerung] and [dbliste] carry no entry
                                    // and are skipped; the match is a case-insensitive substring
                                    // test on the first field.
                                    if (fields[0].ToLower().Contains("[dbsteuerung]"))
                                    {
                                        continue;
                                    }

                                    // A dbauswahldialog line with value 1 lets reading continue;
                                    // any other value ends the loop, so numbered lines after it
                                    // are not loaded. A line without '=' throws here and is
                                    // reported by the catch below.
                                    if (fields[0].ToLower().Contains("dbauswahldialog"))
                                    {
                                        if (fields[0].Split('=')[1] == "1")
                                        {
                                            continue;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }

                                    if (fields[0].ToLower().Contains("[dbliste]"))
                                    {
                                        continue;
                                    }

                                    // A list line has the form number=description,folder,section;
                                    // for 3=Nord,dbnord,ToMainNord this gives LfdNummer 3,
                                    // Beschreibung Nord, Ordner dbnord and ToMainSection
                                    // ToMainNord. Lines whose part before '=' is not an integer
                                    // are ignored, and a numbered line with fewer than three
                                    // fields throws and is reported by the catch.
                                    string[] descriptionFields = fields[0].Split('=');

                                    if (int.TryParse(descriptionFields[0], out int lfdNummer))
                                    {
                                        DbCfg.LfdNummer = lfdNummer;
                                        DbCfg.Beschreibung = descriptionFields[1];
                                        DbCfg.Ordner = fields[1];
                                        DbCfg.ToMainSection = fields[2];
                                        DbCfg.Path_Addison_Daten = path_Addison_Daten;
                                        // Takes the first List_ToMain entry whose section contains
                                        // this one as a substring, so a section DB1 also matches
                                        // DB10 if that entry comes first; with no match the path
                                        // properties keep their empty defaults.
                                        foreach (var tm in Statics.List_ToMain)
                                        {
                                            if (tm.ToMainSection.Contains(DbCfg.ToMainSection))
                                            {
                                                DbCfg.DataPath = tm.DataPath;
                                                DbCfg.AccessPath = tm.AccessPath;
                                                DbCfg.ServerPath = tm.ServerPath;
                                                DbCfg.Server = tm.Server;
                                                // The data path from List_ToMain overrides the
                                                // registry-based default set above.
                                                DbCfg.Path_Addison_Daten = tm.DataPath;
                                                DbCfg.Zmisdata = tm.Zmisdata;

                                                break;
                                            }
                                        }

                                        // MultiDB turns true only once a numbered entry is added;
                                        // a db.cfg with no such lines leaves MultiDB and the list
                                        // untouched.
                                        Statics.MultiDB = true;
                                        Statics.List_MultiDb.Add(DbCfg);
                                    }
                                }

                            }
                            catch (Exception ex)
                            {
                                // An error in a single line is shown to the user and reading goes
                                // on with the next line.
                                MessageBox.Show(ex.Message, "Read Items db.cfg");
                            }
                        }
                    }
                   
                    else if (File.Exists(Path.Combine(pathZmis, "db.cfg").ToLower()))
                    {
                        // Same parsing as above, applied to db.cfg in the ZMIS folder.
                        foreach (var slines in File.ReadAllLines(Path.Combine(pathZmis, "db.cfg"), System.Text.Encoding.Default).ToList())
                        {
                            DbCfg = new DbCfg();
                            
                            try
                            {
                                strReader = new StringReader(slines);

                                parser = new TextFieldParser(strReader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = true
                                };

                                fields = parser.ReadFields();
                                parser.Dispose();
                                strReader.Dispose();
                                strReader = null;
                            }

                            catch (Exception)
                            {
                                strReader = new StringReader(slines);

                                parser = new TextFieldParser(strReader)
                                {
                                    Delimiters = new string[] { "," },
                                    TextFieldType = FieldType.Delimited,
                                    HasFieldsEnclosedInQuotes = false
                                };

                                fields = parser.ReadFields();
                                parser.Dispose();
                                strReader.Dispose();
                                strReader = null;
                            }

                            try
                            {
                               if (fields != null)
                               {
                                    if (fields[0].ToLower().Contains("[dbsteuerung]"))
                                    {
                                        continue;
                                    }

                                    if (fields[0].ToLower().Contains("dbauswahldialog"))
                                    {
                                        if (fields[0].Split('=')[1] == "1")
                                        {
                                            continue;
                                        }
                                        else
                                        {
                                            break;
                                        }
                                    }

                                    if (fields[0].ToLower().Contains("[dbliste]"))
                                    {
                                        continue;
                                    }

                                    string[] descriptionFields = fields[0].Split('=');

                                    if (int.TryParse(descriptionFields[0], out int lfdNummer))
                                    {
                                        DbCfg.LfdNummer = lfdNummer;
                                        DbCfg.Beschreibung = descriptionFields[1];
                                        DbCfg.Ordner = fields[1];
                                        DbCfg.ToMainSection = fields[2];
                                        DbCfg.Path_Addison_Daten = path_Addison_Daten;
                                        foreach (var tm in Statics.List_ToMain)
                                        {
                                            if (tm.ToMainSection.Contains(DbCfg.ToMainSection))
                                            {
                                                DbCfg.DataPath = tm.DataPath;
                                                DbCfg.AccessPath = tm.AccessPath;
                                                DbCfg.ServerPath = tm.ServerPath;
                                                DbCfg.Server = tm.Server;
                                                DbCfg.Path_Addison_Daten = tm.DataPath;
                                                DbCfg.Zmisdata = tm.Zmisdata;

                                                break;
                                            }
                                        }

                                        Statics.MultiDB = true;
                                        Statics.List_MultiDb.Add(DbCfg);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.Message, "Read Items db.cfg");
                            }
                        }

                    }
                    else
                    {
                        // Neither folder has db.cfg, so one default entry is built from the
                        // destination manager with doubled backslashes collapsed, so that a value
                        // such as C:\\Addison becomes C:\Addison.
                        DbCfg = new DbCfg();

                        DbCfg.LfdNummer = 0;
                        DbCfg.Beschreibung = "dbkanz";
                        DbCfg.Ordner = "dbkanz";
                        DbCfg.ToMainSection = "StandardDB";
                        DbCfg.Path_Addison_Daten = path_Addison_Daten;
                        Addison.Connect.ATools.AddDestinationManager adm = new Addison.Connect.ATools.AddDestinationManager();
                        data_zmisdata = adm["zmisdata"].Trim().Replace("\\\\", "\\");
                        serverpath = adm["serverpath"].Trim().Replace("\\\\", "\\");
                        accesspath = adm["accesspath"].Trim().Replace("\\\\", "\\");
                        datapath = adm["datapath"].Trim().Replace("\\\\", "\\");
                        DbCfg.AccessPath = accesspath;
                        DbCfg.Path_Addison_Daten = datapath;
                        DbCfg.DataPath = datapath;
                        DbCfg.ServerPath = serverpath;
                        // Only Server and Zmisdata come from the List_ToMain entry containing
                        // StandardDB; the paths keep the destination manager values.
                        foreach (var tm in Statics.List_ToMain)
                        {
                            if (tm.ToMainSection.Contains(DbCfg.ToMainSection))
                            {
                                DbCfg.Server = tm.Server;
                                DbCfg.Zmisdata = tm.Zmisdata;

                                break;
                            }
                        }

                        // MultiDB false marks that this entry was built without db.cfg.
                        Statics.MultiDB = false;
                        Statics.List_MultiDb.Add(DbCfg);
                    }
                }
                else
                {
                    // dbIni is empty or not an existing folder, so the same default entry as above
                    // is added.
                    DbCfg DbCfg = new DbCfg();

                    DbCfg.LfdNummer = 0;
                    DbCfg.Beschreibung = "dbkanz";
                    DbCfg.Ordner = "dbkanz";
                    DbCfg.ToMainSection = "StandardDB";
                    DbCfg.Path_Addison_Daten = path_Addison_Daten;
                    Addison.Connect.ATools.AddDestinationManager adm = new Addison.Connect.ATools.AddDestinationManager();
                    data_zmisdata = adm["zmisdata"].Trim().Replace("\\\\", "\\");
                    serverpath = adm["serverpath"].Trim().Replace("\\\\", "\\");
                    accesspath = adm["accesspath"].Trim().Replace("\\\\", "\\");
                    datapath = adm["datapath"].Trim().Replace("\\\\", "\\");
                    DbCfg.AccessPath = accesspath;
                    DbCfg.Path_Addison_Daten = datapath;
                    DbCfg.DataPath = datapath;
                    DbCfg.ServerPath = serverpath;
                    foreach (var tm in Statics.List_ToMain)
                    {
                        if (tm.ToMainSection.Contains(DbCfg.ToMainSection))
                        {
                            DbCfg.Server = tm.Server;
                            DbCfg.Zmisdata = tm.Zmisdata;

                            break;
                        }
                    }

                    Statics.MultiDB = false;
                    Statics.List_MultiDb.Add(DbCfg);
                }
            }
            catch (Exception ex)
            {
                // Any failure outside the per-line handling, such as a read error or a failing
                // destination lookup, is shown in a message box; entries added before it stay in
                // List_MultiDb.
                MessageBox.Show(ex.Message, "Read db.cfg");
            }
        }
    }
}
