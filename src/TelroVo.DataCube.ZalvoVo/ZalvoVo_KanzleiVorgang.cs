/*
 * Reads every vorgang.csv export found under a configured folder, turns each data row into a
 * KanzleiVorgang record, and bulk-inserts the records into the KanzVorgaenge table in batches.
 * Each source file is deleted once all of its inserts have succeeded. The first row read supplies
 * the column names, which DictKanzlei3 maps to positions, so every field is looked up by header
 * name and a missing column leaves its default. KontenblattDebitoren holds one record built from
 * an RwKontenblatt row. Its private builder derives sign, digit and period fields, appends the
 * record to the caller's list and flushes that list to KontenblattDebitoren once it outgrows the
 * batch size.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of the vorgang.csv export, plus the importer that produces these rows; besides the
    /// CSV fields it carries identifiers built from Faktoren's organisation data.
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

        public string Status { get; set; }

        public string StatusHauptvorgang { get; set; }

        public string Ersteller { get; set; }

        /// <summary>
        /// Kept as the raw CSV text; unlike the date columns it is not parsed.
        /// </summary>
        public string Erstellungsuhrzeit { get; set; }

        public string Taetigkeitsbezeichnung { get; set; }

        public long Taetigkeit { get; set; }

        public string Festschreibung { get; set; }

        public string Arbeitsablauf { get; set; }

        public string Checkliste { get; set; }

        public double Iststunden { get; set; }

        public string Zeitaufteilung { get; set; }

        public double Planstunden { get; set; }

        public double erledigtProzentmanuell { get; set; } 

        public double erledigtProzentautomatisch { get; set; }

        public string Team { get; set; }

        public string Hauptansprechpartner { get; set; }

        public string Standort { get; set; }

        /// <summary>
        /// OrgId through Nr_Name1 have private setters and are filled only inside
        /// Get_Kanzlei_Vorgang, after all CSV fields of the row have been read.
        /// </summary>
        public string OrgId { get; private set; }

        public string OrgIdName { get; private set; }

        public string MandantId { get; private set; }

        public string KanzleiId { get; private set; }

        public string Nr_Name1 { get; private set; }

        /// <summary>
        /// Maps a header name to its column index; it is recreated empty at the start of each
        /// Get_Kanzlei_Vorgang call and filled from the first row read.
        /// </summary>
        private Dictionary<string, int> DictKanzlei3 { get; set; }

        /// <summary>
        /// Processes the matching CSV files one after another, parsing, batching, inserting and
        /// deleting each in turn. The connection and batch settings come from faktoren and Statics,
        /// and gallaNex supplies activity names.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Vorgang(GallaNex gallaNex, Faktoren faktoren)
        {
            // iCount counts rows across all files of this call and is never reset between files,
            // so only the first row of the first file builds the column map; later files are read
            // with those same positions.
            Int32 iCount = 0;
            DictKanzlei3 = new Dictionary<string, int>();

            List<IDataItem> list = new List<IDataItem>();
            // The four connection values are stored Base64-encoded in Faktoren; they are decoded
            // once here and reused for every BulkInsert2 below.
            string _SqlServer = Profile.Base64Decode(faktoren.SqlServer);
            string _SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            string _SqlUser = Profile.Base64Decode(faktoren.SqlUser);
            string _SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // The file name is matched case-insensitively on Windows, and all subdirectories are
            // searched. Every matching file is processed and then deleted, unless an insert fails.
            var allFiles = Directory.EnumerateFiles(faktoren.Path_AddisonData, $"{"vorgang.csv"}".ToLower(), SearchOption.AllDirectories).ToList();
            foreach (var pathCSV in allFiles)
            {
                try
                {
                    // After a file's final flush the list is null; this gives the next file a
                    // fresh list.
                    if (list == null) { list = new List<IDataItem>(); }
                    string fileName = pathCSV;
                    // Starts true for each file and is ANDed with every bulk insert result, so one
                    // failed insert keeps the file on disk.
                    bool gespeichert = true;

                    //Reading CSV file and Store all lines into string array
                    var allLines = Faktoren.PrepareData(pathCSV, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252));

                    foreach (var item in allLines)
                    {
                        // A new record per row; it reaches the list only if every step below runs
                        // without an exception or a continue.
                        KanzleiVorgang d = new KanzleiVorgang();
                        if (iCount == 0)
                        {
                            Int32 iTemp = 0;
                            foreach (var itemZeile in item)
                            {
                                // A repeated header name keeps its first index while iTemp still
                                // advances, so the later columns keep their true positions:
                                // headers A;B;A;C map A to 0, B to 1 and C to 3.
                                if (!DictKanzlei3.ContainsKey(itemZeile))
                                {
                                    DictKanzlei3.Add(itemZeile, iTemp);
                                }
                                iTemp = iTemp + 1;
                            }

                            iCount = iCount + 1;
                        }
                        else // IMPORTANT: ALLE WERTE BRAUCHEN EINEN TRY-CACTH-BLOCK!
                        {
                            try
                            {
                                // The initial 1 is overwritten by every TryGetValue and is read
                                // only after a successful lookup.
                                Int32 valueint = 1;

                                // 10.16.4.0
                                if (DictKanzlei3.TryGetValue("KanzleiNr", out valueint))
                                {
                                    long tempNumber;
                                    // If the KanzleiNr column exists but its value is not a whole
                                    // number, continue skips the row; without that column Kanzlei
                                    // stays 0.
                                    if (long.TryParse(item[valueint], out tempNumber))
                                    {
                                        d.Kanzlei = tempNumber;
                                    } else { continue; }
                                }

                                // 10.16.4.0
                                if (DictKanzlei3.TryGetValue("Mandant", out valueint))
                                {
                                    long tempNumber;
                                    // Mandant is required: quotes are stripped before parsing, and
                                    // the row is skipped if the column is missing or the value is
                                    // not a long. This also drops the header line of a later file,
                                    // because the text Mandant does not parse.
                                    if (long.TryParse(item[valueint].Replace("\"", string.Empty), out tempNumber))
                                    {
                                        d.Mandant = Convert.ToInt64(item[valueint].Replace("\"", string.Empty));
                                    }
                                    else { continue; }
                                        
                                } else { continue; }


                                // Text columns are copied unchanged; a missing column leaves the
                                // property null.
                                if (DictKanzlei3.TryGetValue("Mandantenname", out valueint))
                                { d.Name1 = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Mitarbeiter", out valueint))
                                { d.MitarbeiterName = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Bereich", out valueint))
                                { d.Bereich = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Text", out valueint))
                                { d.Bezeichnung = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Zeitraum", out valueint))
                                {
                                    string value = item[valueint];
                                    if (!string.IsNullOrEmpty(value))
                                    {
                                        // Zeitraum is split at '-' as year first, period second:
                                        // 2023-05 gives ZeitraumJahr 2023 and ZeitraumPeriode 5. A
                                        // value without '-' or with non-numeric parts throws, and
                                        // the catch below drops the row.
                                        string[] split = value.Split(new char[] { Convert.ToChar("-") });
                                        d.ZeitraumPeriode = Convert.ToInt32(split[1]);
                                        d.ZeitraumJahr = Convert.ToInt32(split[0]);
                                    }

                                    // Builds 01.<period>.<year>, e.g. 01.5.2023, and parses it
                                    // with the current culture. An empty Zeitraum leaves the
                                    // defaults, giving 01.0.1899, which fails to parse, so
                                    // Zeitraum keeps 30.12.1899.
                                    string problemString = "01." + d.ZeitraumPeriode.ToString() + "." + d.ZeitraumJahr.ToString();
                                    DateTime result;
                                    if (DateTime.TryParse(problemString, out result))
                                    {
                                        d.Zeitraum = result;
                                    }
                                }

                                if (DictKanzlei3.TryGetValue("VorgangsBeginn", out valueint))
                                {
                                    DateTime result;
                                    if (DateTime.TryParse(item[valueint], out result))
                                    {
                                        d.Vorgangsbeginn = result;
                                        // A year of 1753 or earlier is replaced by 30.12.1899, the
                                        // value the date properties start with; an unparsable date
                                        // also keeps that default.
                                        if (d.Vorgangsbeginn.Year <= 1753) { d.Vorgangsbeginn = Convert.ToDateTime("30.12.1899 00:00:00"); }
                                    }
                                }

                                if (DictKanzlei3.TryGetValue("VorgangsEnde", out valueint))
                                {
                                    DateTime result;
                                    if (DateTime.TryParse(item[valueint], out result))
                                    {
                                        d.Vorgangsende = result;
                                        if (d.Vorgangsende.Year <= 1753) { d.Vorgangsende = Convert.ToDateTime("30.12.1899 00:00:00"); }
                                    }
                                }


                                if (DictKanzlei3.TryGetValue("VorgangsStatus", out valueint))
                                { d.Status = item[valueint]; }


                                if (DictKanzlei3.TryGetValue("HauptVorgangStatus", out valueint))
                                { d.StatusHauptvorgang = item[valueint]; }


                                if (DictKanzlei3.TryGetValue("Ersteller", out valueint))
                                { d.Ersteller = item[valueint];}


                                if (DictKanzlei3.TryGetValue("Erstellungsuhrzeit", out valueint))
                                { d.Erstellungsuhrzeit = item[valueint]; } 


                                if (DictKanzlei3.TryGetValue("Erstellungsdatum", out valueint))
                                {
                                    DateTime result;
                                    if (DateTime.TryParse(item[valueint], out result))
                                    {
                                        d.Erstellungsdatum = result;
                                        if (d.Erstellungsdatum.Year <= 1753) { d.Erstellungsdatum = Convert.ToDateTime("30.12.1899 00:00:00"); }
                                    }
                                }

                                if (DictKanzlei3.TryGetValue("AuftragsNummer", out valueint))
                                {
                                    if (!string.IsNullOrEmpty(item[valueint]))
                                    {
                                        long tempNumber;
                                        if (long.TryParse(item[valueint], out tempNumber))
                                        {
                                            // Taetigkeit comes from the AuftragsNummer column;
                                            // when that value is empty or not numeric it stays 0.
                                            d.Taetigkeit = Convert.ToInt64(item[valueint]);
                                        }
                                    }
                                }
                                // The lookup runs for every row, so a row without a usable
                                // AuftragsNummer looks up key 0.
                                if (gallaNex.Dict_Taetigkeiten.ContainsKey(d.Taetigkeit))
                                {
                                    d.Taetigkeitsbezeichnung = gallaNex.Dict_Taetigkeiten[d.Taetigkeit];
                                }
                                // 12.18.3.0
                                if (DictKanzlei3.TryGetValue("Festschreibung", out valueint))
                                { d.Festschreibung = item[valueint]; }

                                // 12.18.3.0
                                if (DictKanzlei3.TryGetValue("Arbeitsablauf", out valueint))
                                { d.Arbeitsablauf = item[valueint]; }

                                // 12.18.3.0
                                if (DictKanzlei3.TryGetValue("Checkliste", out valueint))
                                { d.Checkliste = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Iststunden", out valueint))
                                {
                                    if (!string.IsNullOrEmpty(item[valueint]))
                                    {
                                        d.Iststunden = Convert.ToDouble(item[valueint]);
                                    }
                                }

                                // 12.18.3.0
                                if (DictKanzlei3.TryGetValue("Zeitaufteilung", out valueint))
                                { d.Zeitaufteilung = item[valueint]; }

                                if (DictKanzlei3.TryGetValue("Planstunden", out valueint))
                                {
                                    if (!string.IsNullOrEmpty(item[valueint]))
                                    {
                                        d.Planstunden = Convert.ToDouble(item[valueint]);
                                    }
                                }

                                if (DictKanzlei3.TryGetValue("ErledigtProzent", out valueint))
                                {
                                    if (!string.IsNullOrEmpty(item[valueint]))
                                    {
                                        d.erledigtProzentmanuell = Convert.ToDouble(item[valueint]);
                                    }
                                }
                                if (DictKanzlei3.TryGetValue("ErledigtProzentAuto", out valueint))
                                {
                                    if (!string.IsNullOrEmpty(item[valueint]))
                                    {
                                        // The percent sign is removed before conversion, so 75%
                                        // becomes 75.
                                        d.erledigtProzentautomatisch = Convert.ToDouble(item[valueint].Replace("%", string.Empty));
                                    }
                                }
                                if (DictKanzlei3.TryGetValue("ErledigtAm", out valueint))
                                {
                                    DateTime result;
                                    if (DateTime.TryParse(item[valueint], out result))
                                    {
                                        d.erledigtam = result;
                                        // Same rule as the other dates: years up to 1753 become
                                        // 30.12.1899.
                                        if (d.erledigtam.Year <= 1753) { d.erledigtam = Convert.ToDateTime("30.12.1899 00:00:00"); }
                                    }
                                }

                                if (DictKanzlei3.TryGetValue("Team", out valueint))
                                { d.Team = item[valueint]; }
                                if (DictKanzlei3.TryGetValue("Hauptansprechpartner", out valueint))
                                { d.Hauptansprechpartner = item[valueint]; }
                                if (DictKanzlei3.TryGetValue("Standort", out valueint))
                                { d.Standort = item[valueint]; 
                                // KanzleiName is taken from the Standort column and stays null
                                // when that column is absent.
                                d.KanzleiName = d.Standort;
                                }


                                d.OrgId = faktoren.OrgId;
                                d.OrgIdName = faktoren.OrgIdName;
                                // Numbers are prefixed with OrgIdName: OrgIdName Org1 and Mandant
                                // 10042 give MandantId Org1_10042, and Nr_Name1 becomes 10042 -
                                // followed by the Mandantenname.
                                d.MandantId = $"{faktoren.OrgIdName}_{d.Mandant}";
                                d.KanzleiId = $"{faktoren.OrgIdName}_{d.Kanzlei}";
                                d.Nr_Name1 = $"{d.Mandant} - {d.Name1}";

                                if (list != null)
                                {
                                    list.Add(d);
                                    // The flush happens once the list exceeds BatchSizeValueInsert
                                    // and batching is enabled, so with a size of 1000 each batch
                                    // sends 1001 records. Afterwards the list is replaced, which
                                    // keeps memory bounded within a large file.
                                    if (list != null && list.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                    {
                                        BulkInsert2 bulk = new BulkInsert2()
                                        {
                                            database = _SqlDbo,
                                            user = _SqlUser,
                                            password = _SqlPassword,
                                            server = _SqlServer
                                        };
                                        gespeichert &= bulk.BulkInsert_To_SqlDatabase(list, "KanzVorgaenge");
                                        list.TrimExcess();
                                        list.Clear(); list = null;
                                        GC.Collect(); GC.WaitForPendingFinalizers();
                                        list = new List<IDataItem>();
                                    }
                                }
                                // Counts every data row that reaches this point; rows left through
                                // continue do not increment it.
                                iCount = iCount + 1;
                            }
                            catch (Exception errr)
                            {
                                // A failing row is logged and dropped, processing goes on with the
                                // next row, and the file can still be deleted afterwards.
                                ErrorLogger.Log("Fehler: ", errr);
                                iCount = iCount + 1;
                            }
                        }
                    }
                    string directoryname = System.IO.Path.GetDirectoryName(pathCSV);

                    // Drops .csv from the file name and appends -konvertiert.csv, so vorgang.csv
                    // gives vorgang-konvertiert.csv in the same folder.
                    string convertedFileName = new FileInfo(fileName).Name.Replace(".csv", "") + "-konvertiert" + ".csv";
                    if (File.Exists(System.IO.Path.Combine(directoryname, convertedFileName)))
                    {
                        try
                        {
                            File.Delete(System.IO.Path.Combine(directoryname, convertedFileName));
                        }
                        catch (System.Exception exc)
                        {
                            // MessageBox.Show is modal, so a failed delete halts the import until
                            // the box is closed.
                            MessageBox.Show(exc.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }

                    // 10.15.5.7 neue Testung
                    // 10.15.5.13 incl.high performance:
                    if (list != null)
                    {
                        // Sends the rows of this file that did not fill a whole batch.
                        if (list.Count > 0)
                        {
                            BulkInsert2 bulk = new BulkInsert2()
                            {
                                database = _SqlDbo,
                                user = _SqlUser,
                                password = _SqlPassword,
                                server = _SqlServer
                            };
                            gespeichert &= bulk.BulkInsert_To_SqlDatabase(list, "KanzVorgaenge");
                            list.TrimExcess();
                            // After the final flush list is null, so the next CSV file in the loop
                            // starts with a new list.
                            list.Clear(); list = null;
                            GC.Collect(); GC.WaitForPendingFinalizers();
                        }
                    }
                    // The CSV is deleted only after its remaining rows are inserted, and kept when
                    // an insert fails.
                    if (gespeichert && System.IO.File.Exists(pathCSV)) {
                        try
                        {
                            System.IO.File.Delete(pathCSV); //Delete Original File
                        }
                        catch (System.Exception exc)
                        {
                            MessageBox.Show(exc.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                catch (Exception can)
                {
                    // An exception outside the per-row catch, for example from reading the file or
                    // from an insert, shows a box and moves on to the next file without reaching
                    // that file's deletion step.
                    MessageBox.Show(can.Message, "Vorgang");
                }
            }
            // Rows are written to the database during the loop, so the returned list holds only
            // rows not yet inserted. It is null when the last file ended with a final flush, and
            // empty when no file matched.
            return list;
        }

        /// <summary>
        /// The date fields start at 30.12.1899, ZeitraumPeriode at 0 and ZeitraumJahr at 1899;
        /// these values remain whenever a CSV field is missing or unparsable.
        /// </summary>
        public DateTime Zeitraum { get; set; } = new DateTime(1899, 12, 30);

        public int ZeitraumPeriode { get; set; } = 0;

        public int ZeitraumJahr { get; set; } = 1899;

        public DateTime Vorgangsbeginn { get; set; } = new DateTime(1899, 12, 30);

        public DateTime Vorgangsende { get; set; } = new DateTime(1899, 12, 30);

        public DateTime Erstellungsdatum { get; set; } = new DateTime(1899, 12, 30);

        public DateTime erledigtam { get; set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// Set when each record is constructed, so the rows of one run carry slightly different
        /// times.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
    }

    /// <summary>
    /// One KontenblattDebitoren record built from an RwKontenblatt row. Most properties have
    /// private setters and are filled only by KontenblattNormalDebitoren.
    /// </summary>
    public class KontenblattDebitoren : IDataItem, IKontenblatt
    {
        public Int32 ABGESTIMMT { get; private set; }

        public Int32 Mandant { get; private set; }

        public string KONTO { get; private set; }

        public string UktoKONTO { get; private set; } = "";

        public Int32 BUCHUNGSKREIS { get; private set; }

        public string BUCHUNGSSL { get; private set; }

        /// <summary>
        /// Returns BELEGDATUM unchanged under a second name.
        /// </summary>
        public DateTime FkBELEGDATUM { get => BELEGDATUM; }

        public DateTime BELEGDATUM { get; private set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// The year, month and day of BELEGDATUM: 15.03.2024 gives 2024, 3 and 15, and the default
        /// date gives 1899, 12 and 30.
        /// </summary>
        public Int32 BELEGDATUM_Jahr => Convert.ToInt32(BELEGDATUM.Year);

        public Int32 BELEGDATUM_Monat => Convert.ToInt32(BELEGDATUM.Month);

        public Int32 BELEGDATUM_Tag => Convert.ToInt32(BELEGDATUM.Day);

        public string BELEGNR { get; private set; }

        public string BUCHSTEUERSL { get; private set; }

        public string GEGENKONTO { get; private set; } = "0";

        public double BETRAG { get; private set; }

        /// <summary>
        /// Always non-negative, whichever side the amount was booked on.
        /// </summary>
        public Double BETRAG_ABS => Math.Abs(BETRAG);

        public double BETRAG_SOLL { get; private set; }

        public double BETRAG_HABEN { get; private set; }

        /// <summary>
        /// The first character of the absolute amount as text: 1234.56 gives 1 and 0.45 gives 0.
        /// </summary>
        public Int32 ErsteZiffer_1 => System.Convert.ToInt32(BETRAG_ABS.ToString().Substring(0, 1));

        /// <summary>
        /// Set by the builder from the integer part of the amount.
        /// </summary>
        public int ErsteZiffer_2 { get; private set; }

        public string BUCHUNGSTEXT { get; private set; }

        public long KOST1 { get; private set; }

        public long KOST2 { get; private set; }

        public decimal KOSTMENGE { get; private set; }

        public string BELEGNR2 { get; private set; }

        /// <summary>
        /// S for a positive amount, H for zero or negative.
        /// </summary>
        public string Vorzeichen { get; private set; } = "";

        public string HERKUNFT { get; private set; } = "";
        /// <summary>
        /// Holds the month and year of the booking date as MM.yyyy.
        /// </summary>
        public string Periode { get; private set; }

        public string HerkunftText { get; private set; } = "";

        public DateTime ErfassungsDatum { get; private set; } = new DateTime(1899, 12, 30, 0, 0, 0);

        public string ErfasstVon { get; private set; } = "";

        public DateTime AenderungsDatum { get; private set; } = new DateTime(1899, 12, 30, 0, 0, 0);

        public string GeaendertVon { get; private set; } = "";

        public string FALLART_13b { get; private set; }

        public Int32 BuchungsJahr { get; private set; }

        public Int32 BuchungsMonat { get; private set; }

        public Int32 JournalSeite { get; private set; }

        public DateTime KOSTLEISTUNGSDATUM { get; private set; } = new DateTime(1899, 12, 30);

        public string WAEHRUNGSID { get; private set; }

        public string WaehrungKuerzel { get; private set; }

        public string WKURS { get; private set; }

        public decimal TransaktionsBetrag { get; private set; }

        public string VORANMELDUNGSZEITRAUM { get; private set; }

        public DateTime LEISTUNGSDATUM { get; private set; } = new DateTime(1899, 12, 30);

        public string BU_FREIESFELD1 {get; set;} = "";

        public string BU_FREIESFELD2 { get; set; } = "";

        public string BU_FREIESFELD3 { get; set; } = "";

        public string BU_FREIESFELD4 { get; set; } = "";

        public string BU_FREIESFELD5 { get; set; } = "";

        public string BU_FREIESFELD6 { get; set; } = "";

        public string BU_FREIESFELD7 { get; set; } = "";

        public string BU_FREIESFELD8 { get; set; } = "";

        public string BU_FREIESFELD9 { get; set; } = "";

        public string BU_FREIESFELD10 { get; set; } = "";

        public string BU_FREIESFELD11 { get; set; } = "";

        public string BU_FREIESFELD12 { get; set; } = "";

        public string BU_FREIESFELD13 { get; set; } = "";

        public string BU_FREIESFELD14 { get; set; } = "";

        public string BU_FREIESFELD15 { get; set; } = "";

        public string BU_FREIESFELD16 { get; set; } = "";

        public string BU_FREIESFELD17 { get; set; } = "";

        public string BU_FREIESFELD18 { get; set; } = "";

        public string BU_FREIESFELD19 { get; set; } = "";

        public string BU_FREIESFELD20 { get; set; } = "";

        public string BELEGLINK { get; private set; }

        public string OrgIdName { get; private set; }

        public string MandantId { get; private set; }

        /// <summary>
        /// Combines OrgIdName, Mandant and the fiscal year range into one key.
        /// </summary>
        public string WjId { get; private set; }

        public string Wirtschaftsjahr { get; private set; }
        public DateTime Exportdatum { get; private set; }

        public string m_BuchungsId { get; set; } = "";

        public DateTime WirtschaftsjahrAnfang { get; private set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// Copies one RwKontenblatt row into a new record, derives amount sides, digits, period and
        /// origin text, appends the record to list and flushes list to the database when the batch
        /// is full. The connection values arrive already decoded.
        /// </summary>
        private KontenblattDebitoren KontenblattNormalDebitoren(Addison.Connect.AFibu.RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, string _SqlDbo, string _SqlPassword, string _SqlServer, string _SqlUser)
        {

            // Builds a separate record rather than filling this instance.
            KontenblattDebitoren k = new KontenblattDebitoren();

            k.Mandant = faktoren.MandantNummer;

            k.KONTO = rwKontenblatt.m_Konto;

            k.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;

            k.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;

            try
            {
                DateTime result;
                // Passing the date through ToLongDateString and TryParse drops the time of day;
                // any exception is swallowed and leaves the 30.12.1899 default.
                if (DateTime.TryParse(rwKontenblatt.m_BelegDatum.ToLongDateString(), out result))
                {
                    k.BELEGDATUM = result;
                    if (k.BELEGDATUM.Year <= 1753) { k.BELEGDATUM = new DateTime(1899, 12, 30); }
                }
            }
            catch (Exception)
            {
            }


            // Removes leading spaces from the document number.
            k.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();

            k.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;

            k.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            // An empty or null counter account is stored as the text 0.
            if (String.IsNullOrEmpty(k.GEGENKONTO)) { k.GEGENKONTO = "0"; }


            k.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);
            // A positive amount goes to BETRAG_SOLL with S; zero or a negative amount goes to
            // BETRAG_HABEN as a positive value with H, so -250.00 gives BETRAG_HABEN 250.00. The
            // other side stays 0.
            if (k.BETRAG > 0)
            {
                k.BETRAG_SOLL = k.BETRAG;
                k.Vorzeichen = "S";
            }
            else
            {
                k.BETRAG_HABEN = k.BETRAG * -1;
                k.Vorzeichen = "H";
            }
            var valueBeforeComma = Convert.ToString(Math.Truncate(k.BETRAG_ABS));

            // Takes the first two digits of the integer part, or one digit if there is only one:
            // 1234.56 gives 12, 7.9 gives 7 and 0.4 gives 0.
            k.ErsteZiffer_2 = (valueBeforeComma.Length >= 2) ? (Convert.ToInt32(valueBeforeComma.Substring(0, 2))): (Convert.ToInt32(valueBeforeComma.Substring(0, 1)));
            
            // Semicolons become dashes and line breaks become spaces, so the text stays on one
            // line and adds no ';' separators.
            k.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", "-").Replace("\r", " ").Replace("\n", " ");
            // Only texts longer than 255 characters are passed to Statics.Truncate with a limit of
            // 254; a text of exactly 255 is kept as is.
            if (k.BUCHUNGSTEXT.Length > 255) { k.BUCHUNGSTEXT = Statics.Truncate(k.BUCHUNGSTEXT, 254); }

            long tempNumber;
            // KOST1 and KOST2 are set only from non-blank numeric text and otherwise stay 0.
            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost1) && long.TryParse(rwKontenblatt.m_Kost1, out tempNumber))
            {
                k.KOST1 = tempNumber;
            }

            long tempNumber2;
            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost2) && long.TryParse(rwKontenblatt.m_Kost2, out tempNumber2))
            {
                k.KOST2 = tempNumber2;
            }

            k.KOSTMENGE = rwKontenblatt.m_Menge;

            k.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();

            string d1 = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            // Takes MM.yyyy from the formatted date: 15.03.2024 yields 03.2024. In a custom format
            // the dots are literal, so the positions do not depend on culture.
            k.Periode = d1.Substring(3, 7);

            k.ErfassungsDatum = rwKontenblatt.GetErfassungsdatumMitZeit();
            // Same replacement for years up to 1753 as with the other dates; null user names keep
            // their empty-string defaults.
            if (k.ErfassungsDatum.Year <= 1753) { k.ErfassungsDatum = new DateTime(1899, 12, 30, 0, 0, 0); }
            if (rwKontenblatt.m_ErfasstVon != null) { k.ErfasstVon = rwKontenblatt.m_ErfasstVon; }
            k.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
            if (k.AenderungsDatum.Year <= 1753) { k.AenderungsDatum = new DateTime(1899, 12, 30, 0, 0, 0); }
            if (rwKontenblatt.m_GeaendertVon != null) { k.GeaendertVon = rwKontenblatt.m_GeaendertVon; }

            k.FALLART_13b = rwKontenblatt.m_13bFallart;

            k.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;

            k.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;

            k.JournalSeite = rwKontenblatt.m_JournalSeite;

            k.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
            if (k.KOSTLEISTUNGSDATUM.Year <= 1753) { k.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30); }

            k.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;

            k.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;

            k.WKURS = rwKontenblatt.m_Kurs.ToString();

            k.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;

            k.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            // Formatting the default date gives 30.12.1899, which is replaced, so an unset value
            // becomes an empty string.
            k.VORANMELDUNGSZEITRAUM = k.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            k.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
            if (k.LEISTUNGSDATUM.Year <= 1753) { k.LEISTUNGSDATUM = new DateTime(1899, 12, 30); }

            k.BELEGLINK = rwKontenblatt.m_BelegLink;

            k.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;

            k.UktoKONTO = rwKontenblatt.m_FilialNr;

            // Origin values 0 through 12 each get a fixed text and any other value gets Unbekannt;
            // an empty string leaves HerkunftText empty.
            k.HERKUNFT = rwKontenblatt.GetBuchungsHerkunft().ToString();
            if (!string.IsNullOrEmpty(k.HERKUNFT))
            {
                switch (k.HERKUNFT)
                {
                    case "0":
                        k.HerkunftText = "Undefiniert";
                        break;
                    case "1":
                        k.HerkunftText = "Erfassung";
                        break;
                    case "2":
                        k.HerkunftText = "Import";
                        break;
                    case "3":
                        k.HerkunftText = "Banking";
                        break;
                    case "4":
                        k.HerkunftText = "Automatik";
                        break;
                    case "5":
                        k.HerkunftText = "SBA";
                        break;
                    case "6":
                        k.HerkunftText = "Rechnungseingangsbuch";
                        break;
                    case "7":
                        k.HerkunftText = "Anlagenbuchhaltung";
                        break;
                    case "8":
                        k.HerkunftText = "Kanzlei";
                        break;
                    case "9":
                        k.HerkunftText = "Lohn";
                        break;
                    case "10":
                        k.HerkunftText = "ADDISON SMART Connect";
                        break;
                    case "11":
                        k.HerkunftText = "Dauerbuchen";
                        break;
                    case "12":
                        k.HerkunftText = "Zahlungsverkehr automatisch";
                        break;
                    default:
                        k.HerkunftText = "Unbekannt";
                        break;
                }
            }

            #region m_BuchungsId - nur für zahlungsbuch erstmal
            // Called after the other fields are set and is given the source row, faktoren and the
            // new record.
            KontenblattSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, k);
            #endregion

            k.OrgIdName = faktoren.OrgIdName;
            k.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
            // With OrgIdName Org1, Mandant 10042 and a year running 01.01.2024 to 31.12.2024, WjId
            // is Org1_10042_01.01.2024-31.12.2024 under a German culture; ToShortDateString
            // follows the current culture.
            k.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, k.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
            k.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
 
            k.Exportdatum = DateTime.Now;

            k.WirtschaftsjahrAnfang = faktoren.JahrVon;

            list.Add(k);
            
            // Flushes once the list exceeds BatchSizeValueInsert. Clear empties the caller's list
            // object, while the new list is assigned only to the local parameter, so the caller
            // goes on adding to its own list, now empty.
            if (list != null && Statics.BatchSizeAktiviert)
            {
                if (list.Count > Statics.BatchSizeValueInsert)
                {
                    BulkInsert2 bulk = new BulkInsert2()
                    {
                        database = _SqlDbo,
                        user = _SqlUser,
                        password = _SqlPassword,
                        server = _SqlServer
                    };
                    bulk.BulkInsert_To_SqlDatabase(list, "KontenblattDebitoren");
                    list.TrimExcess();
                    list.Clear(); list = null;
                    list = new List<IDataItem>();
                }
            }
            
            // The returned record was also appended to list; after a flush it has already been
            // sent and cleared from that list.
            return k;
        }
    }
}
