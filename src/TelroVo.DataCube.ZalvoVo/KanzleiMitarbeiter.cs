/*
 * Imports employee export files into the KanzMitarbeiter table. Get_Kanzlei_Mitarbeiter finds each
 * datatablemitarbeiter.csv below the configured data path and takes the Kanzlei number from the
 * name of the folder holding the file. It maps the header row's column names to positions and
 * turns each later row into a KanzleiMitarbeiter record keyed by organisation, Kanzlei and
 * employee number. Records from all files are gathered in one list, the organisation's rows are
 * cleared and the whole list goes to one bulk insert. Only after that are the read files and their
 * -konvertiert siblings deleted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One employee record as written to KanzMitarbeiter. The import method lives on the same type:
    /// it fills a fresh instance for each data line and uses the instance it is called on only for
    /// the header map.
    /// </summary>
    public class KanzleiMitarbeiter : IDataItem
    {
        public KanzleiMitarbeiter()
        { }

        public long Kanzlei { get; set; }

        public long MitarbeiterNr { get; set; }

        public string BBSUser { get; set; }

        public DateTime? Eintritt { get; set; }

        public DateTime? Austritt { get; set; }

        public string Nachname { get; set; }

        public string Vorname { get; set; }

        public string KurzBezeichnung { get; set; }

        public string Standort { get; set; }

        public string Team { get; set; }

        public string Kostenstelle { get; set; }
        
        public double StundensatzExtern { get; set; }

        public double StundensatzIntern { get; set; }
        
        /// <summary>
        /// OrgId, OrgIdName, KanzleiId and MitarbeiterId have private setters and are set only by
        /// the import, from faktoren and the parsed numbers.
        /// </summary>
        public string OrgId { get; private set; }

        public string OrgIdName { get; private set; }

        public string KanzleiId { get; private set; }

        /// <summary>
        /// Built as OrgIdName_Kanzlei - MitarbeiterNr, for example "Nord_12345 - 7". The import
        /// compares it to find repeated employees across every file of one run.
        /// </summary>
        public string MitarbeiterId { get; private set; }

        /// <summary>
        /// Maps a column name to its zero-based position for the file being read. It is rebuilt for
        /// each file, so each file may order its columns differently.
        /// </summary>
        private Dictionary<string, int> DictKanzMitarbeiter { get; set; }

        /// <summary>
        /// Reads every datatablemitarbeiter.csv below Path_AddisonData, replaces the organisation's
        /// KanzMitarbeiter rows with the parsed records and then deletes each file that was read,
        /// unless an insert fails.
        /// The returned list is always empty, because loaded records are cleared after the
        /// insert.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Mitarbeiter(GallaNex gallaNex, Parameter.Faktoren faktoren)
        {
            // Counts only the header: it is 0 until a file's first line has been mapped and 1 for
            // every line after that. It is reset for each file.
            int line = 0;
            DictKanzMitarbeiter = new Dictionary<string, int>();
            List<IDataItem> lstKanzleiMitarbeiter = new List<IDataItem>();
            List<string> lstReadFiles = new List<string>();

            // The SQL Server settings are kept Base64-encoded in faktoren and are decoded once
            // here, for both the table clear and the bulk insert.
            var _server = Parameter.Profile.Base64Decode(faktoren.SqlServer);
            var _db = Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            var _user = Parameter.Profile.Base64Decode(faktoren.SqlUser);
            var _pass = Parameter.Profile.Base64Decode(faktoren.SqlPassword);
            
            // When the data folder is missing, nothing is read or cleared. A message box is shown
            // whatever ApplicationRunOnpremise is, and the empty list is returned.
            if (System.IO.Directory.Exists(faktoren.Path_AddisonData))
            {

                // All subfolders are searched, because each Kanzlei's export sits in its own
                // folder. The pattern has no wildcard, so only files with exactly that name are
                // found.
                List<string> lstfiles = System.IO.Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablemitarbeiter.csv", System.IO.SearchOption.AllDirectories).ToList();
                foreach(string path_file in lstfiles)
                {
                    // If reading one file throws, for example inside PrepareData, the error is
                    // logged and the file never reaches lstReadFiles, so it is not deleted. The
                    // remaining files are still processed.
                    try
                    {

                        string _currentFile = string.Empty;

                        _currentFile = path_file;
                        line = 0;
                        // Resetting the map here keeps the header positions of the previous file
                        // from being used for this one.
                        DictKanzMitarbeiter = new Dictionary<string, int>();

                        // Fields are split on semicolons and decoded with code page 1252. Each
                        // entry of Daten is the field array of one line, and values may still
                        // carry double quotes, so every value below has its quotes removed.
                        var Daten = Parameter.Faktoren.PrepareData(_currentFile, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252));

                        //Nächste Ordner-Ebene hoch
                        System.IO.DirectoryInfo parent = new System.IO.DirectoryInfo(path_file);
                        // DirectoryInfo on the file path makes Parent the folder that holds the
                        // file. For .../12345/datatablemitarbeiter.csv the Kanzlei id is "12345".
                        parent = parent.Parent;
                        string _kanzleiId = parent.Name;
                        foreach (string[] zeile in Daten)
                        {

                            KanzleiMitarbeiter row = new KanzleiMitarbeiter();

                            if (line == 0)
                            {
                                int _pos = 0;
                                foreach (var spalte in zeile)
                                {
                                    // When a header name repeats, the first position is kept and
                                    // later duplicates are ignored. _pos still advances, so
                                    // positions stay aligned with the fields.
                                    if (!DictKanzMitarbeiter.ContainsKey(spalte))
                                    {
                                        DictKanzMitarbeiter.Add(spalte, _pos);
                                    }
                                    _pos++;
                                }
                                line++;
                            }
                            else
                            {

                                // An exception in one row, such as an index beyond the end of a
                                // short line, is swallowed here. Only that row is lost and the
                                // rest of the file is still read.
                                try
                                {
                                    
                                    //Kanzleinummer
                                    if (long.TryParse(_kanzleiId, out long _kanzlei))
                                    {
                                        row.Kanzlei = _kanzlei;
                                    }
                                    else
                                    {
                                        // A folder name that is not a number skips every data row
                                        // of the file. The file is still added to lstReadFiles, so
                                        // it is deleted along with the others once the run counts
                                        // as saved.
                                        continue;
                                    }
                                    //MitarbeiterNr
                                    if (DictKanzMitarbeiter.TryGetValue("MitarbeiterNr", out int _pos_MitarbeiterNr))
                                    {
                                        // MitarbeiterNr is required: a missing column or a value
                                        // that is not a whole number skips the row. For example,
                                        // "\"0042\"" becomes 42.
                                        if (long.TryParse(zeile[_pos_MitarbeiterNr].Replace("\"", string.Empty), out long _MitarbeiterNr))
                                        {
                                            row.MitarbeiterNr = _MitarbeiterNr;
                                        }
                                        else
                                        {
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        continue;
                                    }
                                    
                                    //Vorname
                                    if (DictKanzMitarbeiter.TryGetValue("Vorname", out int _pos_Vorname))
                                    {
                                        // Text columns are optional. A missing column leaves the
                                        // property null, and a present column is taken with its
                                        // quotes removed.
                                        row.Vorname = zeile[_pos_Vorname].Replace("\"", string.Empty);
                                    }

                                    //Nachname
                                    if (DictKanzMitarbeiter.TryGetValue("Nachname", out int _pos_Nachname))
                                    {
                                        row.Nachname = zeile[_pos_Nachname].Replace("\"", string.Empty);
                                    }
                                    //KurzBezeichnung
                                    if (DictKanzMitarbeiter.TryGetValue("KurzBezeichnung", out int _pos_KurzBezeichnung))
                                    {
                                        row.KurzBezeichnung = zeile[_pos_KurzBezeichnung].Replace("\"", string.Empty);
                                    }
                                    //BBSUser
                                    if (DictKanzMitarbeiter.TryGetValue("BBSUser", out int _pos_BBSUser))
                                    {
                                        row.BBSUser = zeile[_pos_BBSUser].Replace("\"", string.Empty);
                                    }
                                    //Standort
                                    if (DictKanzMitarbeiter.TryGetValue("Standort", out int _pos_Standort))
                                    {
                                        row.Standort = zeile[_pos_Standort].Replace("\"", string.Empty);
                                    }
                                    //Team
                                    if (DictKanzMitarbeiter.TryGetValue("Team", out int _pos_Team))
                                    {
                                        row.Team = zeile[_pos_Team].Replace("\"", string.Empty);
                                    }
                                    //Kostenstelle
                                    if (DictKanzMitarbeiter.TryGetValue("Kostenstelle", out int _pos_Kostenstelle))
                                    {
                                        row.Kostenstelle = zeile[_pos_Kostenstelle].Replace("\"", string.Empty);
                                    }
                                    //Eintritt
                                    if (DictKanzMitarbeiter.TryGetValue("Eintritt", out int _pos_Eintritt))
                                    {
                                        if (DateTime.TryParse(zeile[_pos_Eintritt].Replace("\"", string.Empty), out DateTime _Eintritt))
                                        {
                                            // Dates are parsed with the current culture and kept
                                            // only from the year 1900 on. An earlier year or an
                                            // unparsable value leaves Eintritt null, and the same
                                            // rule applies to Austritt below.
                                            if (_Eintritt.Year >= 1900)
                                            {
                                                row.Eintritt = _Eintritt;
                                            }
                                        }
                                    }
                                    //Austritt
                                    if (DictKanzMitarbeiter.TryGetValue("Austritt", out int _pos_Austritt))
                                    {
                                        if (DateTime.TryParse(zeile[_pos_Austritt].Replace("\"", string.Empty), out DateTime _Austritt))
                                        {
                                            if (_Austritt.Year >= 1900)
                                            {
                                                row.Austritt = _Austritt;
                                            }
                                        }
                                    }
                                    //StundensatzIntern
                                    if (DictKanzMitarbeiter.TryGetValue("StundensatzIntern", out int _pos_StundensatzIntern))
                                    {
                                        // Rates are parsed with the current culture and rounded to
                                        // two places, so 85.456 becomes 85.46. An empty or
                                        // unparsable value leaves the rate at 0.
                                        if (double.TryParse(zeile[_pos_StundensatzIntern].Replace("\"", string.Empty), out double _StundensatzIntern))
                                        {
                                            row.StundensatzIntern = Math.Round(_StundensatzIntern, 2);
                                        }
                                    }
                                    if (DictKanzMitarbeiter.TryGetValue("StundensatzExtern", out int _pos_StundensatzExtern))
                                    {
                                        if (double.TryParse(zeile[_pos_StundensatzExtern].Replace("\"", string.Empty), out double _StundensatzExtern))
                                        {
                                            row.StundensatzExtern = Math.Round(_StundensatzExtern, 2);
                                        }
                                    }
                                    
                                    row.OrgId = faktoren.OrgId;
                                    row.OrgIdName = faktoren.OrgIdName;
                                    row.MitarbeiterId = string.Format("{0}_{1} - {2}", faktoren.OrgIdName, row.Kanzlei, row.MitarbeiterNr);
                                    row.KanzleiId = faktoren.OrgIdName + "_" + row.Kanzlei;

                                    var konkreterMitarbeiter = row;
                                    if (null != konkreterMitarbeiter && lstKanzleiMitarbeiter != null)
                                    {
                                        // The check scans everything gathered so far across all
                                        // files. The same MitarbeiterNr under two Kanzlei folders
                                        // gives two different ids and both rows are kept. A repeat
                                        // within one Kanzlei keeps the first row and logs the
                                        // number.
                                        var resultme = lstKanzleiMitarbeiter.OfType<KanzleiMitarbeiter>().Any(km => km.MitarbeiterId == konkreterMitarbeiter.MitarbeiterId);

                                        if (!resultme)
                                        {
                                            lstKanzleiMitarbeiter.Add(konkreterMitarbeiter);
                                        }
                                        else
                                        {
                                            ErrorLogger.Log("Mitarbeiternummer " + row.MitarbeiterNr + " mehrfach in ADDISON vorhanden.");
                                        }
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }
                        }

                        lstReadFiles.Add(path_file);
                    }
                    catch (Exception le)
                    {
                        if (Statics.ApplicationRunOnpremise)
                        {
                            MessageBox.Show(le.Message, "datatablemitarbeiter");
                        }
                        ErrorLogger.Log("Fehler: ", le);

                    }
                 }

                // gespeichert starts as true, so when no record was gathered at all, the files
                // that were read are deleted without any insert.
                bool gespeichert = true;
                // The table is cleared only when there is something to insert, so a run without
                // records leaves the table unchanged. If the connection does not open, the clear
                // is skipped, but the bulk insert below is still attempted.
                if (lstKanzleiMitarbeiter?.Count > 0)
                {
                    using (SqlConnection sql_Connection_init = Sql_Helper.ErstelleVerbindung_Datenbank(_server, _db, _user, _pass, out bool sql_Connection_init_open))
                    {
                        if (sql_Connection_init_open)
                        {
                            Sql_Helper.ClearTable_Initial_Values_OrgIdName(sql_Connection_init, "KanzMitarbeiter", faktoren.OrgIdName, false);
                        }
                    }

                    var bulkInsert2 = new BulkInsert2
                    {
                        database = _db,
                        user = _user,
                        password = _pass,
                        server = _server
                    };
                    // One insert covers the records of every file, so its single result decides
                    // for all of the read files whether they are deleted.
                    gespeichert = bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzleiMitarbeiter, "KanzMitarbeiter");
                    lstKanzleiMitarbeiter.TrimExcess();
                    lstKanzleiMitarbeiter.Clear();
                    lstKanzleiMitarbeiter = null;
                    lstKanzleiMitarbeiter = new List<IDataItem>();
                }

                foreach (string path_file in lstReadFiles)
                {
                    // The export is deleted even when some of its rows were skipped, but kept when
                    // the insert failed. If the delete fails, the error is logged (and shown on
                    // premise) and the file stays, so it is read again on the next run.
                    if (gespeichert && System.IO.File.Exists(path_file))
                    {
                        try
                        {
                            System.IO.File.Delete(path_file);
                        }
                        catch (Exception convEx)
                        {
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show(convEx.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                            ErrorLogger.Log("Fehler: ", convEx);
                        }
                    }

                    var save_dir = System.IO.Path.GetDirectoryName(path_file);
                    // The sibling with -konvertiert added to the base name, for example
                    // datatablemitarbeiter-konvertiert.csv, is removed whether or not the insert
                    // succeeded. A failed delete is logged in the same way as for the export
                    // itself.
                    var save_file = new System.IO.FileInfo(path_file).Name.Replace(".csv", string.Empty) + "-konvertiert" + ".csv";

                    if (System.IO.File.Exists(System.IO.Path.Combine(save_dir, save_file)))
                    {
                        try
                        {
                            System.IO.File.Delete(System.IO.Path.Combine(save_dir, save_file));
                        }
                        catch (Exception convEx)
                        {
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show(convEx.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                            ErrorLogger.Log("Fehler: ", convEx);
                        }
                    }
                }
            }
            else
            {
                MessageBox.Show(faktoren.Path_AddisonData, "Hinweis: Pfad nicht gefunden");
            }

            return lstKanzleiMitarbeiter;
        }

        /// <summary>
        /// Set when an instance is created, so each record carries the time at which its line was
        /// parsed.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
    }
}
