/*
 * Reads every vorgang.csv found under the configured data folder, turns each data row into a
 * KanzleiVorgang record and bulk inserts those records into the KanzVorgaenge SQL table. Before
 * any file is read, a helper is called once for that table and the current OrgIdName, but only if
 * at least one file was found and the connection opened. The first row read fills DictKanzlei3, a
 * map from column name to column index, and every later row picks its fields through that map.
 * Records are flushed in batches when batching is enabled, and again at the end of each file. A
 * file is deleted only when all of its inserts report success, while a matching -konvertiert.csv
 * file beside it is deleted either way.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance holds one parsed row plus keys derived from the Faktoren settings, and the
    /// same type also runs the import that creates these instances.
    /// </summary>
    public class KanzleiVorgang : IDataItem
    {
        public long Kanzlei { get; set; }
        public string KanzleiName { get; set; }
        public long Mandant { get; set; }
        public string Name1 { get; set; }
        public string MitarbeiterName { get; set; }
        public string Bereich { get; set; }
        public string Bezeichnung { get; set; }

        /// <summary>
        /// Zeitraum, ZeitraumPeriode and ZeitraumJahr are filled only from a Zeitraum cell shaped
        /// like year-month. Zeitraum is also set only when the built first-of-month date string
        /// parses.
        /// </summary>
        public DateTime? Zeitraum { get; set; }
        public int? ZeitraumPeriode { get; set; }

        public int? ZeitraumJahr { get; set; }

        /// <summary>
        /// Vorgangsbeginn, Vorgangsende, Erstellungsdatum and erledigtam stay null when their cell
        /// is missing, does not parse, or gives a year before 1900.
        /// </summary>
        public DateTime? Vorgangsbeginn { get; set; }
        public DateTime? Vorgangsende { get; set; }
        public string Status { get; set; }
        public string StatusHauptvorgang { get; set; }
        public string Ersteller { get; set; }
        /// <summary>
        /// The creation time is kept as the raw cell text, with no parsing.
        /// </summary>
        public string Erstellungsuhrzeit { get; set; }
        public DateTime? Erstellungsdatum { get; set; }     
        public string Taetigkeitsbezeichnung { get; set; }     
        /// <summary>
        /// Taetigkeit comes from the AuftragsNummer column and stays 0 when that cell is absent,
        /// empty or not a whole number. It is also the key used to look up Taetigkeitsbezeichnung.
        /// </summary>
        public long Taetigkeit { get; set; }
        public string Festschreibung { get; set; }
        public string Arbeitsablauf { get; set; }
        public string Checkliste { get; set; }
        public double Iststunden { get; set; }
        public string Zeitaufteilung { get; set; }
        public double Planstunden { get; set; }
        public double erledigtProzentmanuell { get; set; }
        public double erledigtProzentautomatisch { get; set; }
        public DateTime? erledigtam { get; set; }
        public string Team { get; set; }
        public string Hauptansprechpartner { get; set; }
        public string Standort { get; set; }

        /// <summary>
        /// This is set when each instance is constructed, so every row carries the time its own
        /// object was created during the import.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        /// <summary>
        /// These private-set keys are filled only inside Get_Kanzlei_Vorgang, from faktoren and
        /// from the parsed Mandant, Kanzlei and Name1 values.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string KanzleiId { get; private set; }
        public string Nr_Name1 { get; private set; }



        /// <summary>
        /// Maps a header name to its column index. When a name appears twice, the first position
        /// wins: in the header "KanzleiNr;Mandant;Mandant", Mandant maps to 1.
        /// </summary>
        private Dictionary<string, int> DictKanzlei3 { get; set; }

        /// <summary>
        /// get all data from datacube csv files && insert to sql table
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Vorgang(GallaNex gallaNex, Faktoren faktoren)
        {
            // While this counter is 0, the next row is treated as a header. Rows that leave the
            // loop early through continue do not increment it.
            int _row = 0;
            // The header map is rebuilt on every call, so columns from a previous call are not
            // carried over.
            this.DictKanzlei3 = new Dictionary<string, int>();
            List<IDataItem> _Kanzleien = new List<IDataItem>();

            // decode sql infos
            string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            string sqlPwd = Profile.Base64Decode(faktoren.SqlPassword);

            // find csv files name vorgang.csv in all soubdirs
            List<string> fileList = Directory.EnumerateFiles(faktoren.Path_AddisonData, "vorgang.csv", SearchOption.AllDirectories).ToList();

            // only when files 
            if (fileList.Count > 0)
            {
                // This connection is used only for the clearing call and is disposed before any
                // file is read. The inserts later open their own access through BulkInsert2 with
                // the same decoded values. If success is false, nothing is cleared and reading
                // still goes ahead.
                using (SqlConnection sqlConnection = Sql_Helper.ErstelleVerbindung_Datenbank(sqlServer, sqlDbo, sqlUser, sqlPwd, out bool success))
                {
                    // delete previous data for OrgIdName
                    if (success)
                    {
                        // This runs once, before the first insert of this call, so rows inserted
                        // during this run are not affected by it.
                        Sql_Helper.ClearTable_Initial_Values_OrgIdName(sqlConnection, "KanzVorgaenge", faktoren.OrgIdName);
                    }
                }
            }

            // Each file is processed and flushed on its own, so a failing file does not stop the
            // later ones.
            foreach (string pathName in fileList)
            {
                try
                {
                    // _Kanzleien is set to null after each file's final flush, so this creates a
                    // fresh list for the next file.
                    if (_Kanzleien == null) _Kanzleien = new List<IDataItem>();
                    // Stays true only while every insert of this file succeeds; otherwise the
                    // file is kept for the next run.
                    bool gespeichert = true;

                    // get the data correct separated as well as the right stlye codepage 1252
                    List<string[]> _dataList = Faktoren.PrepareData(pathName, new[] { ";" }, System.Text.Encoding.GetEncoding(1252));

                    // get the related directory name for mapping
                    DirectoryInfo directoryInfo = new DirectoryInfo(pathName);
                    // For a path such as data/1234/vorgang.csv, Parent is the folder and dir
                    // becomes "1234".
                    directoryInfo = directoryInfo.Parent;
                    string dir = directoryInfo.Name;

                    foreach (string[] split in _dataList)
                    {
                        // fill the needed info
                        KanzleiVorgang kanzlei = new KanzleiVorgang();

                        // The header branch records column positions and creates no record for
                        // this row.
                        if (_row == 0)
                        {
                            int _rowIndex = 0;
                            foreach (string name in split)
                            {
                                // A duplicate header name is skipped here, but the index still
                                // advances below, so later columns keep their true positions.
                                if (!this.DictKanzlei3.ContainsKey(name))
                                {
                                    this.DictKanzlei3.Add(name, _rowIndex);
                                }

                                // The index counts every cell, duplicates included, so each stored
                                // index matches the cell position in the data rows.
                                _rowIndex++;
                            }
                            _row++;
                        }
                        else
                        {
                            // An exception on one row is logged and only that row is lost.
                            // Examples are a row with fewer cells than a mapped index, or a number
                            // that fails to convert. Reading then goes on with the next row.
                            try
                            {
                                // If the KanzleiNr column exists but the value is not a whole
                                // number, the row is skipped. If the column is missing, Kanzlei
                                // stays 0 and the row is kept.
                                if (this.DictKanzlei3.TryGetValue("KanzleiNr", out var indexDictValue))
                                {
                                    if (long.TryParse(split[indexDictValue], out long _val))
                                    {
                                        kanzlei.Kanzlei = _val;
                                    }
                                    else
                                    {
                                        continue;
                                    }
                                }

                                // Mandant is required. A missing column or a value that does not
                                // parse skips the row. Quotes are stripped first, so "\"10023\""
                                // becomes 10023.
                                if (this.DictKanzlei3.TryGetValue("Mandant", out indexDictValue))
                                {
                                    if (long.TryParse(split[indexDictValue].Replace("\"", string.Empty), out long _val))
                                    {
                                        kanzlei.Mandant = System.Convert.ToInt64(split[indexDictValue].Replace("\"", string.Empty));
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

                                if (this.DictKanzlei3.TryGetValue("Mandantenname", out indexDictValue))
                                {
                                    kanzlei.Name1 = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Mitarbeiter", out indexDictValue))
                                {
                                    kanzlei.MitarbeiterName = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Bereich", out indexDictValue))
                                {
                                    kanzlei.Bereich = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Text", out indexDictValue))
                                {
                                    kanzlei.Bezeichnung = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Zeitraum", out indexDictValue))
                                {                                    // set off as datetime
                                    string zeitraum = split[indexDictValue];

                                    if (!string.IsNullOrEmpty(zeitraum))
                                    {
                                        string[] zeitraumSplit = zeitraum.Split('-');
                                        // The cell needs at least two dash-separated parts, both
                                        // integers, with the first at least 1900. "2023-04" gives
                                        // year 2023 and period 4, while "04-2023" is rejected
                                        // because 4 is below 1900.
                                        if (zeitraumSplit.Length >= 2 && int.TryParse(zeitraumSplit[0], out var _periode) && int.TryParse(zeitraumSplit[1], out var _monat) && _periode >= 1900)
                                        {
                                            kanzlei.ZeitraumJahr = _periode;
                                            kanzlei.ZeitraumPeriode = _monat;

                                            // The month has no zero padding: year 2023 and month 4
                                            // give "01.4.2023".
                                            string abschlussDatum = "01." + _monat.ToString() + "." + _periode.ToString();

                                            // DateTime.TryParse uses the current culture. If the
                                            // string does not parse, for example with month 13,
                                            // Zeitraum stays null while ZeitraumJahr and
                                            // ZeitraumPeriode keep their values.
                                            if (DateTime.TryParse(abschlussDatum, out DateTime _zeitraum))
                                            {
                                                kanzlei.Zeitraum = _zeitraum;
                                            }

                                        }
                                    }

                                }

                                if (this.DictKanzlei3.TryGetValue("VorgangsBeginn", out indexDictValue))
                                {
                                    // A date that parses but has a year before 1900 is treated
                                    // like no date, and the property stays null.
                                    if (DateTime.TryParse(split[indexDictValue], out DateTime _vorgangsbeginn) && _vorgangsbeginn.Year >= 1900)
                                    {
                                        kanzlei.Vorgangsbeginn = _vorgangsbeginn;
                                    }
                                }

                                if (this.DictKanzlei3.TryGetValue("VorgangsEnde", out indexDictValue))
                                {
                                    if (DateTime.TryParse(split[indexDictValue], out DateTime _vorgangsende) && _vorgangsende.Year >= 1900)
                                    {
                                        kanzlei.Vorgangsende = _vorgangsende;
                                    }
                                }

                                if (this.DictKanzlei3.TryGetValue("VorgangsStatus", out indexDictValue))
                                {
                                    kanzlei.Status = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("HauptVorgangStatus", out indexDictValue))
                                {
                                    kanzlei.StatusHauptvorgang = split[indexDictValue];
                                }
                                if (this.DictKanzlei3.TryGetValue("Ersteller", out indexDictValue))
                                {
                                    kanzlei.Ersteller = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Erstellungsuhrzeit", out indexDictValue))
                                {
                                    kanzlei.Erstellungsuhrzeit = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Erstellungsdatum", out indexDictValue))
                                {
                                    if (DateTime.TryParse(split[indexDictValue], out DateTime _erstellungsdatum) && _erstellungsdatum.Year >= 1900)
                                    {
                                        kanzlei.Erstellungsdatum = _erstellungsdatum;
                                    }
                                }
                                if (this.DictKanzlei3.TryGetValue("AuftragsNummer", out indexDictValue))
                                {
                                    // An empty cell is skipped before parsing, so Taetigkeit keeps
                                    // its default of 0.
                                    if (!string.IsNullOrEmpty(split[indexDictValue]))
                                    {
                                        if (long.TryParse(split[indexDictValue], out long _val))
                                        {
                                            kanzlei.Taetigkeit = System.Convert.ToInt64(split[indexDictValue]);

                                        }
                                    }
                                }

                                // The lookup also runs when Taetigkeit is still 0, so a key 0 in
                                // Dict_Taetigkeiten would name rows that have no AuftragsNummer.
                                if (gallaNex.Dict_Taetigkeiten.ContainsKey(kanzlei.Taetigkeit))
                                {
                                    kanzlei.Taetigkeitsbezeichnung = gallaNex.Dict_Taetigkeiten[kanzlei.Taetigkeit];
                                }

                                if (this.DictKanzlei3.TryGetValue("Festschreibung", out indexDictValue))
                                {
                                    kanzlei.Festschreibung = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Arbeitsablauf", out indexDictValue))
                                {
                                    kanzlei.Arbeitsablauf = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Checkliste", out indexDictValue))
                                {
                                    kanzlei.Checkliste = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Iststunden", out indexDictValue))
                                {
                                    if (!string.IsNullOrEmpty(split[indexDictValue]))
                                    {
                                        kanzlei.Iststunden = System.Convert.ToDouble(split[indexDictValue]);
                                    }
                                }

                                if (this.DictKanzlei3.TryGetValue("Zeitaufteilung", out indexDictValue))
                                {
                                    kanzlei.Zeitaufteilung = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Planstunden", out indexDictValue))
                                {
                                    if (!string.IsNullOrEmpty(split[indexDictValue]))
                                    {
                                        kanzlei.Planstunden = System.Convert.ToDouble(split[indexDictValue]);
                                    }
                                }

                                if (this.DictKanzlei3.TryGetValue("ErledigtProzent", out indexDictValue))
                                {
                                    if (!string.IsNullOrEmpty(split[indexDictValue]))
                                    {
                                        kanzlei.erledigtProzentmanuell = System.Convert.ToDouble(split[indexDictValue]);
                                    }
                                }
                                if (this.DictKanzlei3.TryGetValue("ErledigtProzentAuto", out indexDictValue))
                                {
                                    if (!string.IsNullOrEmpty(split[indexDictValue]))
                                    {
                                        // The percent sign is removed before conversion, so "75%"
                                        // becomes 75.
                                        kanzlei.erledigtProzentautomatisch = System.Convert.ToDouble(split[indexDictValue].Replace("%", string.Empty));
                                    }

                                }

                                if (this.DictKanzlei3.TryGetValue("ErledigtAm", out indexDictValue))
                                {
                                    if (DateTime.TryParse(split[indexDictValue], out DateTime _erledigtam) && _erledigtam.Year >= 1900)
                                    {
                                        kanzlei.erledigtam = _erledigtam;
                                    }
                                }

                                if (this.DictKanzlei3.TryGetValue("Team", out indexDictValue))
                                {
                                    kanzlei.Team = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Hauptansprechpartner", out indexDictValue))
                                {
                                    kanzlei.Hauptansprechpartner = split[indexDictValue];
                                }

                                if (this.DictKanzlei3.TryGetValue("Standort", out indexDictValue))
                                {
                                    kanzlei.Standort = split[indexDictValue];
                                    // KanzleiName is a copy of Standort and stays null when the
                                    // file has no Standort column.
                                    kanzlei.KanzleiName = kanzlei.Standort;
                                }

                                kanzlei.OrgId = faktoren.OrgId;
                                kanzlei.OrgIdName = faktoren.OrgIdName;
                                // With OrgIdName "A" and Mandant 10023 this gives "A_10023". A
                                // file without a KanzleiNr column gives KanzleiId "A_0".
                                kanzlei.MandantId = $"{faktoren.OrgIdName}_{kanzlei.Mandant}";
                                kanzlei.KanzleiId = $"{faktoren.OrgIdName}_{kanzlei.Kanzlei}";
                                // With Mandant 10023 and Name1 "Muster" this gives "10023 -
                                // Muster". A null Name1 leaves "10023 - ".
                                kanzlei.Nr_Name1 = $"{kanzlei.Mandant} - {kanzlei.Name1}";

                                // add to list
                                if (_Kanzleien != null)
                                {
                                    _Kanzleien.Add(kanzlei);

                                    // A flush happens only when the count is strictly greater than
                                    // the batch size and batching is active. With a batch size of
                                    // 1000, the batch is flushed at 1001 records.
                                    if (_Kanzleien.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                    {
                                        BulkInsert2 bulkInsert2 = new BulkInsert2
                                        {
                                            database = sqlDbo,
                                            user = sqlUser,
                                            password = sqlPwd,
                                            server = sqlServer
                                        };
                                        // The &= keeps gespeichert false for the rest of the file
                                        // once any batch reports failure, and that keeps the file
                                        // from being deleted.
                                        gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(_Kanzleien, "KanzVorgaenge");
                                        _Kanzleien.TrimExcess();
                                        _Kanzleien.Clear();
                                        _Kanzleien = null;
                                        // A new empty list replaces the flushed one, so later rows
                                        // of the same file start a new batch.
                                        _Kanzleien = new List<IDataItem>();
                                    }

                                }

                                _row++;
                            }
                            catch (Exception ex)
                            {
                                // The row counter is still advanced, which keeps it in step with
                                // rows that were not skipped by continue.
                                ErrorLogger.Log("Fehler: ", ex);
                                _row++;
                            }
                        }

                    }

                    // insert 
                    if (_Kanzleien?.Count > 0)
                    {
                        // This final flush inserts whatever is left for the current file after the
                        // batch flushes, or the whole file when batching is off.
                        BulkInsert2 bulkInsert2 = new BulkInsert2
                        {
                            database = sqlDbo,
                            user = sqlUser,
                            password = sqlPwd,
                            server = sqlServer
                        };
                        gespeichert &= bulkInsert2.BulkInsert_To_SqlDatabase(_Kanzleien, "KanzVorgaenge");
                        _Kanzleien.TrimExcess();
                        _Kanzleien.Clear();
                        // The null is replaced at the top of the next file's iteration.
                        _Kanzleien = null;
                    }

                    // delete big csv file
                    if (gespeichert && File.Exists(pathName))
                    {
                        // A failed delete shows a message box and does not stop processing. The
                        // file stays on disk.
                        try
                        {
                            File.Delete(pathName);
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }

                    // delete konvertiert csv files
                    string dir2 = System.IO.Path.GetDirectoryName(pathName);
                    // For vorgang.csv this builds vorgang-konvertiert.csv in the same folder.
                    // Every ".csv" occurrence in the name is removed before the suffix is added.
                    string fil2 = $"{new FileInfo(pathName).Name.Replace(".csv", string.Empty)}-konvertiert" + ".csv";

                    // This delete does not depend on gespeichert, so the converted copy is removed
                    // even when the source file is kept.
                    if (File.Exists(System.IO.Path.Combine(dir2, fil2)))
                    {
                        try
                        {
                            File.Delete(System.IO.Path.Combine(dir2, fil2));
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors outside the per-row handler are shown and the loop moves on to the
                    // next file. Examples are a file that cannot be read or an insert that throws.
                    MessageBox.Show(ex.Message, "Vorgang");
                }
            }

            // After the last file has been flushed, the variable is null. If no file was found, it
            // is the empty list created at the start.
            return _Kanzleien;
        }

    }
}
