/*
 * Reads an optional redirect table from a semicolon-separated file and uses it to map each old
 * Buchungskreis number to a new one, keeping one entry per new number. The state lives in static
 * properties shared across calls. Read_Buchungskreise_csv_File fills
 * Dict_Buchungskreise_Umleitung, and Buchungskreise_Neu_Ermitteln reads that table together with
 * listBuKrAlt to rebuild listBuKrNeu, so the reader must run first for redirects to apply. Counts
 * go back through the passed Faktoren object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class Buchungskreis
    {
        public Buchungskreis() { }
        /// <summary>
        /// Copies Name, NummerAlt and NummerNeu, and throws NullReferenceException if existing is
        /// null.
        /// </summary>
        public Buchungskreis(Buchungskreis existing)
        {
            Name = existing.Name;
            NummerAlt = existing.NummerAlt;
            NummerNeu = existing.NummerNeu;
        }

        public string Name { get; set;}
        public string NummerAlt { get; set; }
        public int NummerNeu { get; set; }

        public static List<Buchungskreis> listBuKrAlt { get; set; }
        public static List<Buchungskreis> listBuKrNeu { get; set; }
        public static SortedDictionary<string, int> Dict_Buchungskreise_Umleitung { get; set; }

        public static void Read_Buchungskreise_csv_File(ParameterImport parameterImport, string PathImport)
        {
            string datei_name = "dtb_buchungskreise.csv";

            #region Buchungskreis-Datei im Importordner suchen

            List<string> fileName = new List<string>();

            // Searches PathImport and all its subfolders; the break keeps only the first match the
            // enumeration yields, so when there are several copies only one is read.
            foreach (var file in Directory.EnumerateFiles(PathImport, datei_name, SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(file);
                fileName.Add(fi.FullName);

                break;
            }
            #endregion Buchungskreis-Datei im Importordner suchen

            #region Buchungskreis-Datei auslesen

            if (fileName.Count > 0)
            {
                List<string> lines2 = new List<string>();

                lines2 = File.ReadAllLines(fileName.First(), System.Text.Encoding.Default).ToList();

                try
                {
                    #region Tabellenblatt der .csv durchsuchen

                    // Created fresh on each read that finds the file; when no file is found, the
                    // previous dictionary, possibly null, stays in place.
                    Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();

                    foreach (string line in lines2)
                    {
                        if (!string.IsNullOrEmpty(line))
                        {
                        string[] split = line.Split(';');

                        // A line such as "1000;10" adds key "1000" with value 10. A repeated key
                        // keeps its first value. A line with no second field or a non-integer one
                        // throws, which ends the loop with only the entries added so far.
                        if (!Dict_Buchungskreise_Umleitung.ContainsKey(split[0]))
                        {
                            Dict_Buchungskreise_Umleitung.Add(split[0], Convert.ToInt32(split[1]));
                        }
                        }
                    }
                    #endregion Tabellenblatt der .csv durchsuchen
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                    Path.Combine(PathImport, datei_name) + Environment.NewLine + Environment.NewLine +
                    "Bitte wenden Sie sich an den TelroVo Support", "Hinweis Buchungskreise Import", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // Set to "Datei" whenever the file was found, even if parsing failed; otherwise
                // the source is recorded as "GDPdU".
                parameterImport.Herkunft_Datei_Buchungskreis = "Datei";

            }
            else { parameterImport.Herkunft_Datei_Buchungskreis = "GDPdU"; }
            #endregion Buchungskreis-Datei auslesen
        }


        public static void Buchungskreise_Neu_Ermitteln(Faktoren faktoren)
        {
            listBuKrNeu = new List<Buchungskreis>();

            // Runs only when there are at least two old entries; with one or none, listBuKrNeu
            // stays empty and the Faktoren counts are left untouched.
            if (listBuKrAlt != null && listBuKrAlt.Count > 1)
            {
                foreach (Buchungskreis dsBuKrAlt in listBuKrAlt)
                {
                    Buchungskreis bkBuKrNeu = new Buchungskreis();
                    bkBuKrNeu.NummerAlt = dsBuKrAlt.NummerAlt;

                    if (Dict_Buchungskreise_Umleitung != null && bkBuKrNeu.NummerAlt != null && Dict_Buchungskreise_Umleitung.ContainsKey(bkBuKrNeu.NummerAlt))
                    {
                        bkBuKrNeu.NummerNeu = Dict_Buchungskreise_Umleitung[bkBuKrNeu.NummerAlt];

                        // Entries are deduplicated by new number and the first one wins: if "1000"
                        // and "2000" both redirect to 10, only the "1000" entry and its name are
                        // kept.
                        if (!listBuKrNeu.Exists(x => x.NummerNeu == bkBuKrNeu.NummerNeu))
                        {
                            bkBuKrNeu.Name = dsBuKrAlt.Name;
                            listBuKrNeu.Add(bkBuKrNeu);
                        }
                    }
                    else
                    {
                        bkBuKrNeu.NummerNeu = dsBuKrAlt.NummerNeu;

                        bkBuKrNeu.Name = dsBuKrAlt.Name;

                        if (!listBuKrNeu.Exists(x => x.NummerNeu == bkBuKrNeu.NummerNeu))
                        {
                            listBuKrNeu.Add(bkBuKrNeu);
                        }
                    }
                }

                if (listBuKrNeu != null && listBuKrNeu.Count > 0)
                {
                    // Counts the distinct new numbers, then orders the list ascending by
                    // NummerNeu.
                    faktoren.Anzahl_Buchungskreise_Neu = listBuKrNeu.Count;

                    listBuKrNeu =
                        (
                          from items in listBuKrNeu
                          orderby items.NummerNeu
                          select items
                        ).ToList();
                }

                if (listBuKrAlt != null && listBuKrAlt.Count > 0)
                {
                    faktoren.Anzahl_Buchungskreise_Alt = listBuKrAlt.Count;
                }
            }
        }

    }
}
