/*
 * Loads service entries from CSV exports into the SQL Server table KanzLeistungen. The method
 * finds every matching file and has Faktoren.PrepareData turn it into field arrays. It builds a
 * map from header name to column from the first row it sees, and converts each later row into a
 * KanzleiLeistungen object. The office number comes from the name of the file's parent folder.
 * Objects are inserted in batches when batching is on and are flushed at the end of each file, and
 * a file is deleted only if all of its inserts succeeded. While rows are read, a map from activity
 * number to activity name is filled on GallaNex.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;
using Encoding = System.Text.Encoding;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of the service export. The Nr_ and Id properties are label and key strings built
    /// from the numeric and text fields after parsing.
    /// </summary>
    public class KanzleiLeistungen : IDataItem
    {
        /// <summary>
        /// Always the numeric name of the folder that holds the CSV, never a CSV column.
        /// </summary>
        public long Kanzlei { get; set; }
        /// <summary>
        /// From the MandantNr column. It is replaced by Kanzlei when that value is 0, and set to 0
        /// when the row's Status is empty.
        /// </summary>
        public long Mandant { get; set; }
        public string Name1 { get; set; }
        public long MitarbeiterNr { get; set; }
        public string MitarbeiterName { get; set; }
        public string MitarbeiterNachname { get; set; }
        public string MitarbeiterVorname { get; set; }
        public long Auftrag { get; set; }
        public string Auftragsbezeichnung { get; set; }
        public long Taetigkeit { get; set; }
        public string Taetigkeitsbezeichnung { get; set; }
        public long LfdNr { get; set; }
        public string Art { get; set; }
        public string Status { get; set; }
        /// <summary>
        /// 1899-12-30 is kept for dates that are absent, cannot be parsed or fall in 1753 or
        /// earlier. The Jahr, Monat and Tag properties below then report 1899, 12 and 30.
        /// </summary>
        public DateTime LeDatum { get; set; } = new DateTime(1899, 12, 30);
        public int LeDatum_Jahr => Convert.ToInt32(LeDatum.Year);
        public int LeDatum_Monat => Convert.ToInt32(LeDatum.Month);
        public int LeDatum_Tag => Convert.ToInt32(LeDatum.Day);
        public DateTime Fakturierzeitraum { get; set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Month and year of the billing period, computed from Fakturierzeitraum on every read.
        /// </summary>
        public int FakturierzeitraumPeriode => Fakturierzeitraum.Month;
        public int FakturierzeitraumJahr => Fakturierzeitraum.Year;
        public DateTime Vorgangszeitraum { get; set; } = new DateTime(1899, 12, 30);
        public int VorgangszeitraumPeriode => Vorgangszeitraum.Month;
        public int VorgangszeitraumJahr => Vorgangszeitraum.Year;
        /// <summary>
        /// Zero unless the column exists and parses as a number in the current culture.
        /// </summary>
        public double Stunden { get; set; }
        public double KostenIntern { get; set; }
        public double KostenExtern { get; set; }
        /// <summary>
        /// Stays 0 when KostenstelleNr is absent or not a whole number; unlike most other number
        /// columns, a bad value here never drops the row.
        /// </summary>
        public long Kost1 { get; set; } = 0;
        public string Kost1Bezeichnung { get; set; }
        public long UnterTaetigkeit { get; set; }
        public string UnterTaetigkeitsBezeichnung { get; set; }
        public string Hauptansprechpartner { get; set; }
        /// <summary>
        /// Filled with Convert.ToInt32, which throws for text or an empty value, and that drops the
        /// whole row.
        /// </summary>
        public int HauptansprechpartnerNummer { get; set; } = 0;
        public string ZustAp { get; set; }
        public int ZustApNummer { get; set; } = 0;
        /// <summary>
        /// The times are kept as raw column text and are not parsed.
        /// </summary>
        public string LeVon { get; set; }
        public string LeBis { get; set; }
        public long RechNummer { get; set; }
        public DateTime RechDatum { get; set; } = new DateTime(1899, 12, 30);
        public int JahrRgDatum => RechDatum.Year;
        /// <summary>
        /// Local time at which the object is constructed.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// These have private setters and are filled only by the loader method in this class.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string KanzleiId { get; private set; }
        public string MitarbeiterId { get; private set; }
        public string Nr_MitarbeiterNachname { get; private set; }
        public string Nr_Name1 { get; private set; }
        public string Nr_Auftragsbezeichnung { get; private set; }
        public string Nr_Taetigkeitsbezeichnung { get; private set; }

        /// <summary>
        /// Maps header name to column index and is rebuilt on each call from the first row read; a
        /// header name that appears twice keeps its first index.
        /// </summary>
        private Dictionary<string, int> DictKanzLeistungen { get; set; }

        /// <summary>
        /// Reads every datatableleistungen.csv below Path_AddisonData, maps columns by their header
        /// names, and loads rows into KanzLeistungen. When batching is enabled this happens in
        /// batches, otherwise once per file. Each file is deleted once its rows are stored, and
        /// its "-konvertiert" copy. Dict_Taetigkeiten on gallaNex is reset here and filled with
        /// activity number to name.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Leistungen(GallaNex gallaNex, Faktoren faktoren)
        {
            // akt counts rows across all files of the call. A row is treated as the header only
            // while akt is 0, so the column map comes from the very first row read in the call.
            int akt = 0;
            DictKanzLeistungen = new Dictionary<string, int>();
            // Replaced with a new empty map on every call, so activities from earlier calls are
            // dropped.
            gallaNex.Dict_Taetigkeiten = new Dictionary<long, string>();

            var dataList = new List<IDataItem>();
            // Holds the parent folder name of the current file, which is read as the office number
            // for its rows.
            var lineFourArgs = string.Empty;
            var SqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            var SqlUser = Profile.Base64Decode(faktoren.SqlUser);
            var SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                // The search covers all subfolders, and each file found is read, stored and
                // deleted on its own.
                var filePaths = Directory.EnumerateFiles(Path.Combine(faktoren.Path_AddisonData), "datatableleistungen.csv".ToLower(), SearchOption.AllDirectories).ToList();

                foreach (var filePath in filePaths)
                {
                    try
                    {
                        // Stays true only while every insert of this file succeeds; otherwise the
                        // file is kept for the next run.
                        bool gespeichert = true;
                        var path = filePath;
                        // Each element is treated as one row's fields and is indexed through the
                        // column map.
                        var arrays = Faktoren.PrepareData(path, new[] { ";" }, Encoding.GetEncoding(1252));

                        var ParentFolder = new DirectoryInfo(filePath);
                        ParentFolder = ParentFolder.Parent;
                        // Example: a file at ...\1234\datatableleistungen.csv gives "1234", which
                        // becomes Kanzlei for every row of that file; a folder name that is not a
                        // number causes every row of the file to be skipped.
                        lineFourArgs = ParentFolder.Name;

                        foreach (var array in arrays)
                            try
                            {
                                // Every header title gets its zero-based position. Because akt
                                // keeps counting over all files, header rows of later files take
                                // the data path instead, where their non-numeric first column
                                // skips them, and their data is read with the first file's map.
                                if (akt == 0)
                                {
                                    var leistungen_akt = 0;
                                    foreach (var title in array)
                                    {
                                        if (!DictKanzLeistungen.ContainsKey(title))
                                            DictKanzLeistungen.Add(title, leistungen_akt);
                                        leistungen_akt++;
                                    }

                                    akt++;
                                    continue;
                                }

                                KanzleiLeistungen data2 = new KanzleiLeistungen();
                                if (array != null)
                                    try
                                    {
                                        // Rows whose first field is not a whole number are skipped
                                        // without logging, and akt is not advanced for them.
                                        if (!long.TryParse(array[0], out _)) continue;

                                        if (long.TryParse(lineFourArgs, out var kanzleiNr)) data2.Kanzlei = kanzleiNr;
                                        else continue;

                                        data2.Kanzlei = Convert.ToInt64(lineFourArgs);

                                        // MandantNr is required: if the column is absent, or its
                                        // value is not a number once quotes are removed, the row
                                        // is skipped.
                                        if (DictKanzLeistungen.TryGetValue("MandantNr", out var X_MandantNr))
                                        {
                                            if (long.TryParse(array[X_MandantNr].Replace("\"", string.Empty), out var mandantNr))
                                                data2.Mandant = mandantNr;
                                            else continue;
                                        }
                                        else continue;

                                        if (DictKanzLeistungen.TryGetValue("Mandant", out var MandName))
                                        {
                                            data2.Name1 = array[MandName];
                                            // A Mandant number of 0 marks an entry internal to the
                                            // office. It is booked to the office itself, with
                                            // Name1 "Kanzlei 1234" for office 1234. This happens
                                            // only when a Mandant column exists.
                                            if (data2.Mandant == 0)
                                            {
                                                data2.Mandant = data2.Kanzlei;
                                                data2.Name1 = $"Kanzlei {data2.Kanzlei}";
                                            }
                                        }

                                        if (DictKanzLeistungen.TryGetValue("MitarbeiterNr",
                                                                           out var X_MitarbeiterNr))
                                        {
                                            // Convert on a non-numeric value throws, and the catch
                                            // below then logs it and drops the whole row.
                                            data2.MitarbeiterNr = Convert.ToInt64(array[X_MitarbeiterNr]);
                                        }

                                        if (DictKanzLeistungen.TryGetValue("Mitarbeiter", out var X_MitarbeiterName))
                                        {
                                            data2.MitarbeiterName = array[X_MitarbeiterName];
                                            // The name is split at commas. "X, Y" gives Nachname
                                            // "X" and Vorname " Y", keeping its leading space. Any
                                            // further parts are ignored, and a name without a
                                            // comma goes whole into Nachname.
                                            var split = data2.MitarbeiterName.Split(',');
                                            if (split != null && split.Count() >= 2)
                                            {
                                                data2.MitarbeiterNachname = split[0];
                                                data2.MitarbeiterVorname = split[1];
                                            }
                                            else
                                            {
                                                data2.MitarbeiterNachname = data2.MitarbeiterName;
                                            }
                                        }

                                        if (DictKanzLeistungen.TryGetValue("AuftragNr", out var X_AuftragNr))
                                        {
                                            data2.Auftrag = Convert.ToInt64(array[X_AuftragNr]);
                                        }

                                        if (DictKanzLeistungen.TryGetValue("Auftrag", out var X_Auftrag))
                                        {
                                            data2.Auftragsbezeichnung = array[X_Auftrag];
                                            // An empty order name is stored as "intern".
                                            if (string.IsNullOrEmpty(data2.Auftragsbezeichnung))
                                                data2.Auftragsbezeichnung = "intern";
                                        }

                                        if (DictKanzLeistungen.TryGetValue("LfdNr", out var X_LfdNr))
                                            data2.LfdNr = Convert.ToInt64(array[X_LfdNr]);
                                        if (DictKanzLeistungen.TryGetValue("TätigkeitNr", out var X_TaetigkeitNr))
                                            data2.Taetigkeit = Convert.ToInt64(array[X_TaetigkeitNr]);
                                        if (DictKanzLeistungen.TryGetValue("Tätigkeit", out var X_Taetigkeit))
                                            data2.Taetigkeitsbezeichnung = array[X_Taetigkeit];

                                        if (DictKanzLeistungen.TryGetValue("UntertätigkeitNr", out var UnterTaetigkeitsNr))
                                            data2.UnterTaetigkeit = Convert.ToInt64(array[UnterTaetigkeitsNr]);
                                        if (DictKanzLeistungen.TryGetValue("Untertätigkeit", out var UnterTaetigkeitsBezeichnung))
                                            data2.UnterTaetigkeitsBezeichnung = array[UnterTaetigkeitsBezeichnung];

                                        if (DictKanzLeistungen.TryGetValue("Art", out var X_Art))
                                            data2.Art = array[X_Art];
                                        if (DictKanzLeistungen.TryGetValue("Status", out var X_Status))
                                        {
                                            data2.Status = array[X_Status];
                                            // An empty Status makes the row internal: Status
                                            // becomes "intern" and Mandant becomes 0. This runs
                                            // after the Mandant 0 substitution above, so such a
                                            // row keeps Mandant 0 and its MandantId ends in "_0".
                                            if (string.IsNullOrEmpty(data2.Status))
                                            {
                                                data2.Status = "intern";
                                                data2.Mandant = 0;
                                            }
                                        }

                                        if (DictKanzLeistungen.TryGetValue("KostenstelleNr", out var KostenstNR))
                                        {
                                            if (long.TryParse(array[KostenstNR], out var kostnr))
                                                data2.Kost1 = kostnr;
                                        }

                                        if (DictKanzLeistungen.TryGetValue("Kostenstelle",
                                                                           out var X_KostenstBezeichnung))
                                            data2.Kost1Bezeichnung = array[X_KostenstBezeichnung];

                                        // Dates are parsed in the current culture. A value that
                                        // cannot be parsed keeps the 1899-12-30 default, and a
                                        // parsed year of 1753 or earlier is replaced by it too;
                                        // the three date columns below follow the same rule.
                                        if (DictKanzLeistungen.TryGetValue("LEDatum", out var X_leDatum))
                                            if (DateTime.TryParse(array[X_leDatum], out var leDatum))
                                            {
                                                data2.LeDatum = leDatum;
                                                if (data2.LeDatum.Year <= 1753)
                                                    data2.LeDatum = new DateTime(1899, 12, 30);
                                            }

                                        if (DictKanzLeistungen.TryGetValue("FakturierZeitraum",
                                                                           out var FakturZeitraum))
                                            if (DateTime.TryParse(array[FakturZeitraum], out var fakturZeitraum))
                                            {
                                                data2.Fakturierzeitraum = fakturZeitraum;
                                                if (data2.Fakturierzeitraum.Year <= 1753)
                                                    data2.Fakturierzeitraum = new DateTime(1899, 12, 30);
                                            }

                                        if (DictKanzLeistungen.TryGetValue("VorgangsZeitraum", out var VorgangsZeitraum))
                                        {
                                            if (DateTime.TryParse(array[VorgangsZeitraum], out var vorgangszeitraum))
                                            {
                                                data2.Vorgangszeitraum = vorgangszeitraum;
                                                if (data2.Vorgangszeitraum.Year <= 1753)
                                                    data2.Vorgangszeitraum = new DateTime(1899, 12, 30);
                                            }
                                        }

                                        // An empty or non-numeric value leaves the hours or
                                        // costs at 0 instead of dropping the row.
                                        if (DictKanzLeistungen.TryGetValue("LEStunden", out var LeStunden)
                                            && double.TryParse(array[LeStunden], out var stunden))
                                            data2.Stunden = stunden;

                                        // The euro sign and trailing blanks are removed first, so
                                        // "12,50 €" parses as 12.5 under a culture that uses a
                                        // decimal comma.
                                        if (DictKanzLeistungen.TryGetValue("interneKosten", out var interneKosten)
                                            && double.TryParse(array[interneKosten].Replace("€", string.Empty).TrimEnd(), out var kostenIntern))
                                            data2.KostenIntern = kostenIntern;

                                        if (DictKanzLeistungen.TryGetValue("externeKosten", out var externeKosten)
                                            && double.TryParse(array[externeKosten].Replace("€", string.Empty).TrimEnd(), out var kostenExtern))
                                            data2.KostenExtern = kostenExtern;

                                        // Unlike the hours and costs, these numbers use
                                        // Convert.ToInt32, so a non-numeric value throws and the
                                        // row is logged and dropped.
                                        if (DictKanzLeistungen.TryGetValue("HauptansprechpartnerNr", out var HANR))
                                            data2.HauptansprechpartnerNummer = Convert.ToInt32(array[HANR]);
                                        if (DictKanzLeistungen.TryGetValue("Hauptansprechpartner", out var HA))
                                            data2.Hauptansprechpartner = array[HA];

                                        if (DictKanzLeistungen.TryGetValue("ZustaendigerAPNr", out var X_ZustaendigerAPNr))
                                            data2.ZustApNummer = Convert.ToInt32(array[X_ZustaendigerAPNr]);
                                        if (DictKanzLeistungen.TryGetValue("ZustaendigerAP", out var X_ZustaendigerAP))
                                            data2.ZustAp = array[X_ZustaendigerAP];

                                        if (DictKanzLeistungen.TryGetValue("UhrzeitVon", out var UhrzeitVon))
                                            data2.LeVon = array[UhrzeitVon];
                                        if (DictKanzLeistungen.TryGetValue("UhrzeitBis", out var UhrzeitBis))
                                            data2.LeBis = array[UhrzeitBis];

                                        // An invoice number that cannot be parsed leaves 0.
                                        if (DictKanzLeistungen.TryGetValue("RechNr", out var RGNR))
                                            if (long.TryParse(array[RGNR], out var rgNr))
                                                data2.RechNummer = rgNr;

                                        if (DictKanzLeistungen.TryGetValue("RechDatum", out var RGDatum))
                                            if (DateTime.TryParse(array[RGDatum], out var rgDatum))
                                            {
                                                data2.RechDatum = rgDatum;
                                                if (data2.RechDatum.Year <= 1753)
                                                    data2.RechDatum = new DateTime(1899, 12, 30);
                                            }

                                        // The key and label strings are built last, after every
                                        // substitution above. Example: OrgIdName "A", Kanzlei
                                        // 1234, Mandant 55 and MitarbeiterNr 7 give MandantId
                                        // "A_55", KanzleiId "A_1234" and MitarbeiterId "A_1234 -
                                        // 7".
                                        data2.OrgId = faktoren.OrgId;
                                        data2.OrgIdName = faktoren.OrgIdName;
                                        data2.MandantId = $"{faktoren.OrgIdName}_{data2.Mandant}";
                                        data2.KanzleiId = $"{faktoren.OrgIdName}_{data2.Kanzlei}";
                                        data2.Nr_Auftragsbezeichnung = $"{data2.Auftrag} - {data2.Auftragsbezeichnung}";
                                        data2.Nr_Name1 = $"{data2.Mandant} - {data2.Name1}";
                                        data2.Nr_Taetigkeitsbezeichnung = $"{data2.Taetigkeit} - {data2.Taetigkeitsbezeichnung}";
                                        data2.MitarbeiterId = $"{faktoren.OrgIdName}_{data2.Kanzlei} - {data2.MitarbeiterNr}";
                                        data2.Nr_MitarbeiterNachname =
                                            $"{data2.MitarbeiterNr} - {data2.MitarbeiterNachname}";

                                        if (dataList != null)
                                        {
                                            dataList.Add(data2);
                                            // The first name seen for an activity number is kept;
                                            // later rows with another name for that number do not
                                            // change it.
                                            if (!gallaNex.Dict_Taetigkeiten.ContainsKey(data2.Taetigkeit))
                                                gallaNex.Dict_Taetigkeiten.Add(data2.Taetigkeit, data2.Taetigkeitsbezeichnung);

                                            // Batches are sent only when
                                            // Statics.BatchSizeAktiviert is set, and only once the
                                            // list's size exceeds BatchSizeValueInsert, so with a
                                            // value of 1000 each insert carries 1001 records. The
                                            // list is cleared even when the insert fails, and &=
                                            // keeps that failure recorded for the file.
                                            if (dataList.Count > Statics.BatchSizeValueInsert &&
                                                Statics.BatchSizeAktiviert)
                                            {
                                                var bulk = new BulkInsert2
                                                {
                                                    database = SqlDbo,
                                                    user = SqlUser,
                                                    password = SqlPassword,
                                                    server = SqlServer
                                                };
                                                gespeichert &= bulk.BulkInsert_To_SqlDatabase(dataList, "KanzLeistungen");
                                                dataList.TrimExcess();
                                                dataList.Clear();
                                                dataList = null;
                                                // A full garbage collection followed by a wait for
                                                // finalizers runs after each batch, and this thread
                                                // blocks until both finish.
                                                GC.Collect();
                                                GC.WaitForPendingFinalizers();
                                                dataList = new List<IDataItem>();
                                            }
                                        }

                                        // akt advances only for rows that reach this point or fail
                                        // during conversion.
                                        akt++;
                                    }
                                    catch (Exception ex)
                                    {
                                        // Any exception during conversion, such as Convert on text
                                        // or an index past the end of a short row, drops only this
                                        // row.
                                        ErrorLogger.Log("Fehler: ", ex);
                                        akt++;
                                        continue;
                                    }
                            }
                            catch (Exception exception)
                            {
                                // Reached by errors outside the per-row handler, for example while
                                // building the column map; this box is shown whether or not
                                // ApplicationRunOnpremise is set.
                                MessageBox.Show(exception.Message);
                            }

                        // The file is deleted even if some rows were dropped, so those rows cannot
                        // be re-read. Rows still waiting are loaded first, so they are in the
                        // database before the file is removed; a failed insert keeps the file.
                        if (dataList.Count > 0)
                        {
                            // Sends the rows of this file that no batch has sent yet; with
                            // batching off, this is the file's only insert.
                            var bulkFile = new BulkInsert2
                            {
                                database = SqlDbo,
                                user = SqlUser,
                                password = SqlPassword,
                                server = SqlServer
                            };
                            gespeichert &= bulkFile.BulkInsert_To_SqlDatabase(dataList, "KanzLeistungen");
                            dataList.Clear();
                        }

                        // Deletion requires every insert for this file to have succeeded.
                        if (gespeichert && File.Exists(filePath))
                        {
                            try
                            {
                                File.Delete(filePath);
                            }
                            catch (Exception exception)
                            {
                                // The message box appears only when running on-premise; the error
                                // is logged in every case.
                                if (Statics.ApplicationRunOnpremise)
                                    MessageBox.Show(exception.Message, "Delete File", MessageBoxButtons.OK,
                                                    MessageBoxIcon.Error);
                                ErrorLogger.Log("Fehler: ", exception);
                            }
                        }

                        var folder = Path.GetDirectoryName(filePath);
                        // The companion file has the same name with "-konvertiert" before the
                        // extension and sits in the same folder. It is deleted whether or not the
                        // inserts succeeded.
                        var csv2Delete = new FileInfo(path).Name.Replace(".csv", string.Empty) + "-konvertiert" + ".csv";
                        if (File.Exists(Path.Combine(folder, csv2Delete)))
                        {
                            try
                            {
                                File.Delete(Path.Combine(folder, csv2Delete));
                            }
                            catch (Exception exception)
                            {
                                MessageBox.Show(exception.Message, "Delete File", MessageBoxButtons.OK,
                                                MessageBoxIcon.Error);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception that escapes the per-file steps skips whatever remains for
                        // that file, including its deletion if that has not yet run. Rows still in
                        // the list carry over into the next file.
                        if (Statics.ApplicationRunOnpremise)
                            MessageBox.Show(ex.Message, "datatableleistungen");
                        ErrorLogger.Log("Fehler: ", ex);
                    }
                }

                // Rows remain here only when a file's steps ended in an exception before its
                // flush. The result of this insert is not checked, and no file is deleted because
                // of it.
                if (dataList != null)
                    if (dataList.Count > 0)
                    {
                        var bulk = new BulkInsert2
                        {
                            database = SqlDbo,
                            user = SqlUser,
                            password = SqlPassword,
                            server = SqlServer
                        };
                        bulk.BulkInsert_To_SqlDatabase(dataList, "KanzLeistungen");
                        dataList.TrimExcess();
                        dataList.Clear();
                        dataList = null;
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                    }
            }

            // This is the initial empty list when the folder does not exist, the list emptied by
            // the per-file flushes in the usual case, and null when the final insert above ran,
            // since the list is set to null there.
            return dataList;
        }
    }
}
