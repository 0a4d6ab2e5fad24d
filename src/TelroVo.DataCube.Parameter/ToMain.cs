/*
 * Reads the ZMIS install folder from the registry, parses its tomain.ini and appends one ToMain
 * per [ldb_ section header to the shared Statics.List_ToMain. Each header starts a fresh scan of
 * the whole file: the last zmisdata= value is found first, then key lines after that header are
 * read until the first empty line. Known $(zmisdata) placeholders and the accesspath are rewritten
 * against that zmisdata path. A missing folder, a missing file or an exception shows a message box
 * and logs the problem, so the method never throws to its caller.
 */
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// One section of tomain.ini; Get_ToMain_Ini fills Statics.List_ToMain with one instance per
    /// [ldb_ section found.
    /// </summary>
    public class ToMain
    {
        /// <summary>
        /// Null until the scan reaches this section's header, so it doubles as the flag that key
        /// lines may be read; entries left null are never added.
        /// </summary>
        public string ToMainSection { get; set; }
        /// <summary>
        /// Keys absent from a section keep these empty defaults.
        /// </summary>
        public string DataPath { get; set; } = string.Empty;
        public string Server { get; set; } = string.Empty;
        public string ServerPath { get; set; } = string.Empty;
        public string AccessPath { get; set; } = string.Empty;
        public string Zmisdata { get; set; } = string.Empty;
        /// <summary>
        /// Appends to Statics.List_ToMain without clearing it, so a second call adds every section
        /// again.
        /// </summary>
        public void Get_ToMain_Ini()
        {
            // Installation folder from the 32-bit registry view; a missing value gives an empty
            // string, which fails the directory check below.
            String strpathtomanin = (Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "") ?? "").ToString();
            // Shared by all sections; it is recomputed per header but always gives the same last
            // value.
            String zmisDataPath = string.Empty;
            try
            {
                if (Directory.Exists(strpathtomanin))
                {
                    if (File.Exists(Path.Combine(strpathtomanin, "tomain.ini")))
                    {
                        List<string> All_Paths_ToMain_Ini = new List<string>();
                        All_Paths_ToMain_Ini = File.ReadAllLines(Path.Combine(strpathtomanin, "tomain.ini"), Encoding.Default).ToList();



                        foreach (var line in All_Paths_ToMain_Ini)
                        {
                            // Blank lines and the [ldb_ImpExport section are skipped; every other
                            // section starting with [ldb_ becomes an entry.
                            if (!string.IsNullOrEmpty(line.Trim()) && !line.Trim().StartsWith("[ldb_ImpExport"))
                            {
                                if (line.Trim().StartsWith("[ldb_"))
                                {
                                    // The header is stored trimmed, but it is compared against
                                    // untrimmed lines later, so a header with surrounding spaces
                                    // matches nothing and yields no entry.
                                    string ini_Abschnitt  = line.Trim();
                                    if (!string.IsNullOrEmpty(ini_Abschnitt))
                                    {

                                        // Two identical headers produce two entries, both filled
                                        // from the first occurrence, because the header match
                                        // fires on the first equal line.
                                        ToMain listToMain_1 = new ToMain();

                                        // The last zmisdata= line anywhere in the file wins and is
                                        // used to resolve paths in every section.
                                        foreach (var line4 in All_Paths_ToMain_Ini)
                                        {
                                            // Trimmed and lowercased, so "  ZMISDATA=D:\Z" is
                                            // found here even though the per-section key check
                                            // below ignores indented lines.
                                            if (line4.Trim().ToLower().StartsWith("zmisdata="))
                                                if (!string.IsNullOrEmpty(ini_Abschnitt))
                                                {
                                                    // The rest after the key is trimmed: "zmisdata= D:\Z
                                                    // " gives "D:\Z".
                                                    zmisDataPath = line4.Trim().Substring("zmisdata=".ToLower().Length).Trim();
                                                }
                                        }
                                        // The whole file is scanned again for each section, but
                                        // keys take effect only after the section header sets
                                        // ToMainSection; lines above it are skipped.
                                        foreach (var line2 in All_Paths_ToMain_Ini)
                                        {
                                            // The header line must match exactly, including case
                                            // and spacing.
                                            if (line2.Equals(ini_Abschnitt))
                                            {
                                                listToMain_1.ToMainSection = ini_Abschnitt;
                                            }
                                            if (listToMain_1.ToMainSection == null)
                                                continue;

                                            // Keys are matched on the untrimmed line,
                                            // case-insensitively; indented keys are ignored, and
                                            // keys of a following section are read too if no empty
                                            // line comes between.
                                            if (line2.ToLower().StartsWith("datapath="))
                                            {
                                                // Split on '=' keeps only the second part; a value
                                                // containing '=' would be cut, unlike serverpath,
                                                // which takes everything after the key.
                                                string[] newarr = line2.Split('=');
                                                // "datapath=$(zmisdata)\Daten" with zmisdata D:\Z
                                                // first gives "$(zmisdata)\Daten", then D:\Z\Daten
                                                // below.
                                                listToMain_1.DataPath = newarr[1];
                                                if (!string.IsNullOrEmpty(zmisDataPath))
                                                {
                                                    // Only this exact placeholder text is resolved;
                                                    // other values that use $(zmisdata) are kept
                                                    // unchanged.
                                                    if (listToMain_1.DataPath.ToLower().Equals(@"$(zmisdata)\daten"))
                                                    {
                                                        listToMain_1.DataPath = Path.Combine(zmisDataPath, "Daten");
                                                    }
                                                }
                                            }


                                            else
                                            if (line2.ToLower().StartsWith("zmisdata="))
                                            {
                                                string[] newarr = line2.Split('=');
                                                // With a zmisdata path present this is overwritten
                                                // at once, so the per-section value survives only
                                                // when no zmisdata line exists.
                                                listToMain_1.Zmisdata = newarr[1];
                                                if (!string.IsNullOrEmpty(zmisDataPath))
                                                {
                                                    // Path.Combine with one argument returns that path
                                                    // itself, so Zmisdata becomes the file-wide last
                                                    // zmisdata value.
                                                    listToMain_1.Zmisdata = Path.Combine(zmisDataPath);
                                                }
                                            }
                                            else
                                            if (line2.ToLower().StartsWith("serverpath="))
                                            {
                                                // "serverpath=\\srv\share=x" gives "\\srv\share=x",
                                                // trimmed; a line starting "serverpath=" never also
                                                // matches "server=", so the order of these checks
                                                // does not change the result.
                                                listToMain_1.ServerPath = line2.Substring("serverpath=".ToLower().Length).Trim();

                                            }


                                            else
                                            if (line2.ToLower().StartsWith("server="))
                                            {
                                                string[] newarr = line2.Split('=');
                                                // Not trimmed, so trailing spaces after the server
                                                // name stay in the value.
                                                listToMain_1.Server = newarr[1];

                                            }
                                            else
                                            if (line2.ToLower().StartsWith("accesspath="))
                                            {
                                                string[] newarr = line2.Split('=');
                                                listToMain_1.AccessPath = newarr[1];

                                                // Without any zmisdata line the raw accesspath value
                                                // from the file is kept.
                                                if (!string.IsNullOrEmpty(zmisDataPath))
                                                {
                                                    // When a zmisdata path exists, the file's accesspath
                                                    // value is replaced by zmisdata\db whatever it said.
                                                    listToMain_1.AccessPath = Path.Combine(zmisDataPath, "db");
                                                }
                                            }
                                            else
                                            if (string.IsNullOrEmpty(line2))
                                            {
                                                if (listToMain_1.ToMainSection != null)
                                                {
                                                    // Ends this section's scan; the break keeps later
                                                    // sections from overwriting its values.
                                                    Statics.List_ToMain.Add(listToMain_1);
                                                    break;
                                                }
                                            }

                                        }
                                        // Catches a section that runs to the end of the file with
                                        // no empty line after it; Contains compares references
                                        // here, as ToMain does not override Equals.
                                        if (listToMain_1.ToMainSection != null && !Statics.List_ToMain.Contains(listToMain_1))
                                        {
                                            Statics.List_ToMain.Add(listToMain_1);
                                        }
                                    }
                                }
                            }
                        }


                    }
                    else
                    {

                        // Reached when the folder exists but holds no tomain.ini; nothing is added
                        // to the list.
                        MessageBox.Show("Tomain.ini nicht gefunden" + strpathtomanin, "Hinweis");
                        ErrorLogger.Log("Tomain.ini nicht gefunden", null);
                    }
                }
                else
                {
                    // Also reached when the registry value is missing, since the empty string is
                    // not an existing directory.
                    MessageBox.Show("Pfad nicht gefunden: " + strpathtomanin, "Hinweis");
                    ErrorLogger.Log("Pfad nicht gefunden: " + strpathtomanin, null);
                }

            }
            catch (Exception ex)
            {
                // Any failure while reading or parsing stops the whole scan; entries added before
                // the failure stay in the list.
                MessageBox.Show(ex.Message, "Read tomain.ini");
                ErrorLogger.Log("Fehler: ", ex);
            }


        }
    }
}
