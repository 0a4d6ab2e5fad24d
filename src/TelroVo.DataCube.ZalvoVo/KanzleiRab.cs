/*
 * Imports invoice export files into the KanzRechnungsausgangsbuch table.
 * Get_Kanzlei_Rechnungsausgangsbuch lists each datatablerechnungen.csv below the configured data
 * path and, if any exist, clears the organisation's rows once. It then reads the files one at a
 * time: the folder holding a file gives the Kanzlei number, the header row gives column positions,
 * and each later row becomes a KanzleiRab record. Records are written in batches when batching is
 * on and again at the end of each file. A file is deleted only when every insert made while
 * reading it succeeded, and one last insert runs after the loop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Windows.Forms;

using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One invoice line as written to KanzRechnungsausgangsbuch, with derived date parts and ids.
    /// The import method fills fresh instances and uses the instance it is called on only for the
    /// header map.
    /// </summary>
    public class KanzleiRab : IDataItem
    {
        public KanzleiRab()
        { }

        public double Brutto { get; set; }

        public long DebitorFibu { get; set; }

        public long Kanzlei { get; set; }

        public long Mandant { get; set; }

        public string Name1 { get; set; }

        public double Netto { get; set; }

        public double Postpauschale { get; set; }

        public DateTime? RgDatum { get; set; }

        /// <summary>
        /// FkRgDatum and the Jahr, Monat and Tag parts follow RgDatum. They are null whenever
        /// RgDatum is null, which happens when the date is missing, unparsable or earlier than the
        /// year 1900.
        /// </summary>
        public DateTime? FkRgDatum => RgDatum;

        public int? RgDatum_Jahr => RgDatum?.Year;

        public int? RgDatum_Monat => RgDatum?.Month;

        public int? RgDatum_Tag => RgDatum?.Day;

        public long RgNr { get; set; }

        public double Steuer { get; set; }

        public string Status { get; set; }

        public string Versandweg { get; set; }

        /// <summary>
        /// OrgId, OrgIdName, MandantId, KanzleiId and Nr_Name1 have private setters and are set
        /// only by the import.
        /// </summary>
        public string OrgId { get; private set; }

        public string OrgIdName { get; private set; }

        public string MandantId { get; private set; }

        public string KanzleiId { get; private set; }

        /// <summary>
        /// Joins the Mandant number and name, so 4711 and "Beispiel" give "4711 - Beispiel".
        /// Without a Mandant column the name is null and the text ends in "4711 - ".
        /// </summary>
        public string Nr_Name1 { get; private set; }

        /// <summary>
        /// Maps a header column name to its zero-based position for the file being read. It is
        /// rebuilt for each file.
        /// </summary>
        private Dictionary<string, int> DictRab { get; set; }

        /// <summary>
        /// Set when an instance is created, so each record carries the time at which its line was
        /// parsed.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Reads every datatablerechnungen.csv below Path_AddisonData and replaces the
        /// organisation's KanzRechnungsausgangsbuch rows. Records are inserted in batches and each
        /// file is deleted once its records are inserted; a failed insert keeps the file.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Rechnungsausgangsbuch(GallaNex gallaNex, Parameter.Faktoren faktoren)
        {
            // Counts only the header: it is 0 until a file's first line has been mapped and 1
            // after that. It is reset for each file.
            int line = 0;
            DictRab = new Dictionary<string, int>();
            List<IDataItem> lstKanzleiRechnungsausgangsbuch = new List<IDataItem>();
            
            var _server = Parameter.Profile.Base64Decode(faktoren.SqlServer);
            var _db = Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            var _user = Parameter.Profile.Base64Decode(faktoren.SqlUser);
            var _pass = Parameter.Profile.Base64Decode(faktoren.SqlPassword);

            // The enumeration is outside any try, so a missing Path_AddisonData ends the method
            // with the exception thrown by EnumerateFiles. All subfolders are searched.
            List<string> lstfiles = System.IO.Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablerechnungen.csv", System.IO.SearchOption.AllDirectories).ToList();

            // The table is cleared once, before any file is parsed, and only when at least one
            // file was found. If the files then fail to load, the organisation's rows stay
            // cleared. A connection that does not open skips the clear but does not stop the
            // import.
            if (lstfiles.Count > 0)
            {
                using (SqlConnection sql_Connection_init = Sql_Helper.ErstelleVerbindung_Datenbank(_server, _db, _user, _pass, out bool sql_Connection_init_open))
                {
                    if (sql_Connection_init_open)
                    {
                        Sql_Helper.ClearTable_Initial_Values_OrgIdName(sql_Connection_init, "KanzRechnungsausgangsbuch", faktoren.OrgIdName, false);
                    }
                }
            }

            foreach (string path_file in lstfiles)
            {
                // An exception anywhere in one file abandons the rest of that file, including a
                // row with fewer fields than a mapped position, because this method has no per-row
                // catch. The error is logged and shown on premise, the file is not deleted, and
                // rows already added stay in the list.
                try
                {
                    line = 0;
                    DictRab = new Dictionary<string, int>();
                    // gespeichert belongs to one file and is ANDed with every insert made while
                    // that file is read, so a single failed batch keeps the file.
                    bool gespeichert = true;
                    
                    // Fields are split on semicolons and decoded with code page 1252, and values
                    // may still carry double quotes.
                    List<string[]> Daten = Parameter.Faktoren.PrepareData(path_file, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252));

                    //Nächste Ordner-Ebene hoch
                    System.IO.DirectoryInfo parent = new System.IO.DirectoryInfo(path_file);
                    parent = parent.Parent;
                    // The folder holding the file gives the Kanzlei id. For
                    // .../12345/datatablerechnungen.csv that id is "12345".
                    string _kanzleiId = parent.Name;
                    
                    foreach (string[] zeile in Daten)
                    {

                        KanzleiRab _KanzleiRechnungsausgangsbuch = new KanzleiRab();

                        if (line == 0)
                        {
                            int _pos = 0;
                            foreach (string spalte in zeile)
                            {
                                // When a header name repeats, the first position is kept while
                                // _pos still advances, so positions stay aligned with the fields.
                                if (!DictRab.ContainsKey(spalte))
                                {
                                    DictRab.Add(spalte, _pos);
                                }
                                _pos++;
                            }
                            line++;
                        }
                        else
                        {

                            //Kanzleinummer
                            if (long.TryParse(_kanzleiId, out long _kanzlei))
                            {
                                _KanzleiRechnungsausgangsbuch.Kanzlei = _kanzlei;
                            }
                            else
                            {
                                // A folder name that is not a number skips every data row of this
                                // file.
                                continue;
                            }

                            //Mandantennummer
                            if (DictRab.TryGetValue("MandantNr", out int _pos_MandantNr))
                            {
                                // MandantNr is required: a missing column or a value that is not a
                                // whole number skips the row. For example, "\"4711\"" becomes
                                // 4711.
                                if (long.TryParse(zeile[_pos_MandantNr].Replace("\"", string.Empty), out long _MandantNr))
                                {
                                   _KanzleiRechnungsausgangsbuch.Mandant = _MandantNr;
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

                            //Rechnungsnummer
                            if (DictRab.TryGetValue("RechnungsNr", out int _pos_RechnungsNr))
                            {
                                // Quotes and "-S" are removed, so "\"1234-S\"" gives 1234. An
                                // empty or non-numeric value leaves the number at 0.
                                if (long.TryParse(zeile[_pos_RechnungsNr].Replace("\"", string.Empty).Replace("-S", string.Empty), out long _RechnungsNr))
                                {
                                    _KanzleiRechnungsausgangsbuch.RgNr = _RechnungsNr;
                                }
                            }

                            // Rechnungsdatum
                            if (DictRab.TryGetValue("RechnungsDatum", out int _pos_RechnungsDatum))
                            {
                                if (DateTime.TryParse(zeile[_pos_RechnungsDatum].Replace("\"", string.Empty), out DateTime _RechnungsDatum))
                                {
                                    // Dates are parsed with the current culture and kept only from
                                    // the year 1900 on. Otherwise RgDatum and its derived parts
                                    // stay null.
                                    if (_RechnungsDatum.Year >= 1900)
                                    {
                                        _KanzleiRechnungsausgangsbuch.RgDatum = _RechnungsDatum;
                                    }
                                }
                            }
                            
                            //DebitorenNummer
                            if (DictRab.TryGetValue("DebitorNr", out int _pos_DebitorNr))
                            {
                                // An empty or non-numeric value leaves the number at 0, as for
                                // RechnungsNr.
                                if (long.TryParse(zeile[_pos_DebitorNr].Replace("\"", string.Empty), out long _DebitorNr))
                                {
                                    _KanzleiRechnungsausgangsbuch.DebitorFibu = _DebitorNr;
                                }
                            }

                            //Mandant
                            if (DictRab.TryGetValue("Mandant", out int _pos_Mandant))
                            {
                                // Name1 comes from the Mandant column, which is separate from the
                                // MandantNr column used for the number.
                                _KanzleiRechnungsausgangsbuch.Name1 = zeile[_pos_Mandant].Replace("\"", string.Empty);
                            }

                            //Gebühr - MandantNetto
                            if (DictRab.TryGetValue("Gebühr", out int _pos_Gebühr))
                            {
                                if (double.TryParse(zeile[_pos_Gebühr].Replace("\"", string.Empty), out double _Gebühr))
                                {
                                    // Amounts are parsed with the current culture and rounded to
                                    // two places. An empty or unparsable field sets 0, and a
                                    // missing column also leaves the amount at 0.
                                    _KanzleiRechnungsausgangsbuch.Netto = Math.Round(_Gebühr, 2);
                                }
                                else
                                {
                                    _KanzleiRechnungsausgangsbuch.Netto = 0.00;
                                }
                            }

                            //UStBetrag - MandantSteuer
                            if (DictRab.TryGetValue("UStBetrag", out int _pos_UStBetrag))
                            {
                                if (double.TryParse(zeile[_pos_UStBetrag].Replace("\"", string.Empty), out double _UStBetrag))
                                {
                                    _KanzleiRechnungsausgangsbuch.Steuer = Math.Round(_UStBetrag, 2);
                                }
                                else
                                {
                                    _KanzleiRechnungsausgangsbuch.Steuer = 0.00;
                                }

                            }

                            //Rechnungsbetrag - MandantBrutto
                            if (DictRab.TryGetValue("Rechnungsbetrag", out int _pos_Rechnungsbetrag))
                            {
                                if (double.TryParse(zeile[_pos_Rechnungsbetrag].Replace("\"", string.Empty), out double _Rechnungsbetrag))
                                {
                                    _KanzleiRechnungsausgangsbuch.Brutto = Math.Round(_Rechnungsbetrag, 2);
                                }
                                else
                                {
                                    _KanzleiRechnungsausgangsbuch.Brutto = 0.00;
                                }
                            }

                            //Postpauschale
                            if (DictRab.TryGetValue("Postpauschale", out int _pos_Postpauschale))
                            {
                                if (double.TryParse(zeile[_pos_Postpauschale].Replace("\"", string.Empty), out double _Postpauschale))
                                {
                                    _KanzleiRechnungsausgangsbuch.Postpauschale = Math.Round(_Postpauschale, 2);
                                }
                                else
                                {
                                    _KanzleiRechnungsausgangsbuch.Postpauschale = 0.00;
                                }
                            }

                            //Status
                            if (DictRab.TryGetValue("Status", out int _pos_Status))
                            {
                                _KanzleiRechnungsausgangsbuch.Status = zeile[_pos_Status].Replace("\"", string.Empty);

                                // A Status of storniert, in any letter case, zeroes all four
                                // amounts. A cancelled invoice keeps its number and date but has
                                // no amounts. This check must come after the amount columns are
                                // parsed, or they would overwrite the zeros.
                                if (_KanzleiRechnungsausgangsbuch.Status.ToLower().Equals("storniert"))
                                {
                                    _KanzleiRechnungsausgangsbuch.Netto *= 0.00;
                                    _KanzleiRechnungsausgangsbuch.Steuer *= 0.00;
                                    _KanzleiRechnungsausgangsbuch.Brutto *= 0.00;
                                    _KanzleiRechnungsausgangsbuch.Postpauschale *= 0.00;
                                }
                            }

                            //Versandweg
                            if (DictRab.TryGetValue("Versandweg", out int _pos_Versandweg))
                            {
                                _KanzleiRechnungsausgangsbuch.Versandweg = zeile[_pos_Versandweg].Replace("\"", string.Empty);
                            }

                            _KanzleiRechnungsausgangsbuch.OrgId = faktoren.OrgId;
                            _KanzleiRechnungsausgangsbuch.OrgIdName = faktoren.OrgIdName;
                            // Ids are prefixed with OrgIdName, so Nord with Mandant 4711 gives
                            // "Nord_4711" and with Kanzlei 12345 gives "Nord_12345".
                            _KanzleiRechnungsausgangsbuch.MandantId = faktoren.OrgIdName + "_" + _KanzleiRechnungsausgangsbuch.Mandant;
                            _KanzleiRechnungsausgangsbuch.KanzleiId = faktoren.OrgIdName + "_" + _KanzleiRechnungsausgangsbuch.Kanzlei;
                            _KanzleiRechnungsausgangsbuch.Nr_Name1 = string.Format("{0} - {1}", _KanzleiRechnungsausgangsbuch.Mandant, _KanzleiRechnungsausgangsbuch.Name1);

                            if (lstKanzleiRechnungsausgangsbuch != null)
                            {
                                // When Statics.BatchSizeAktiviert is false, no batch is written
                                // here and rows wait for the insert at the end of the file.
                                lstKanzleiRechnungsausgangsbuch.Add(_KanzleiRechnungsausgangsbuch);

                                // When batching is enabled, a flush happens once the list exceeds
                                // the batch size. With a size of 1000, the flush comes at 1001
                                // rows.
                                if (lstKanzleiRechnungsausgangsbuch.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                {
                                    var bulkInsert2 = new BulkInsert2
                                    {
                                        database = _db,
                                        user = _user,
                                        password = _pass,
                                        server = _server
                                    };
                                    gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzleiRechnungsausgangsbuch, "KanzRechnungsausgangsbuch");
                                    // A new list replaces the written batch, so the next rows
                                    // start a fresh batch.
                                    lstKanzleiRechnungsausgangsbuch.TrimExcess();
                                    lstKanzleiRechnungsausgangsbuch.Clear();
                                    lstKanzleiRechnungsausgangsbuch = null;
                                    lstKanzleiRechnungsausgangsbuch = new List<IDataItem>();
                                }
                            }
                        }
                    }

                    // Rows still waiting are written before the file is deleted.
                    if (lstKanzleiRechnungsausgangsbuch.Count > 0)
                    {
                        var bulkInsert2 = new BulkInsert2
                        {
                            database = _db,
                            user = _user,
                            password = _pass,
                            server = _server
                        };
                        gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzleiRechnungsausgangsbuch, "KanzRechnungsausgangsbuch");
                    }

                    // A failed insert keeps the file. If the delete fails, the error is logged
                    // (and shown on premise) and the file stays, so it is read again on the next
                    // run.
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
                    // datatablerechnungen-konvertiert.csv, is removed whatever gespeichert is. A
                    // failed delete is logged in the same way as for the export.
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
                catch (Exception le)
                {
                    if (Statics.ApplicationRunOnpremise)
                    {
                        MessageBox.Show(le.Message, "datatablerechnungen");
                    }
                    ErrorLogger.Log("Fehler: ", le);
                }
            }

            // After the loop, any rows still in the list go to one final insert. Its result is not
            // used, and no file deletion depends on it.
            if (lstKanzleiRechnungsausgangsbuch?.Count>0)
            {
                var bulkInsert2 = new BulkInsert2
                {
                    database = _db,
                    user = _user,
                    password = _pass,
                    server = _server
                };
                bulkInsert2.BulkInsert_To_SqlDatabase(lstKanzleiRechnungsausgangsbuch, "KanzRechnungsausgangsbuch");
                lstKanzleiRechnungsausgangsbuch.TrimExcess();
                lstKanzleiRechnungsausgangsbuch.Clear();
                lstKanzleiRechnungsausgangsbuch = null;
            }

            // The caller gets null when the final insert ran, and otherwise the list as it stands,
            // which is empty.
            return lstKanzleiRechnungsausgangsbuch;
        }
    }
}
