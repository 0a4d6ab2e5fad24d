/*
 * Reads cost-centre plan and actual amounts from a semicolon-separated CSV export for one Mandant
 * and bulk-inserts them into the SQL table "Kost2Plan". Get_Kost2_Plan runs the whole chain. It
 * triggers the export into a file in the data folder from faktoren and reads the first line as a
 * header map. It turns each later line into a new Kost2Plan row, derives the Soll/Haben split and
 * the ID strings, and sends the rows to BulkInsert2 in batches and once at the end. The properties
 * have private setters, so rows get their values only inside this method.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AKost;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of the cost-centre plan table; each instance is filled by Get_Kost2_Plan and handed
    /// to BulkInsert2 as an IDataItem for the "Kost2Plan" table.
    /// </summary>
    public class Kost2Plan : IDataItem
    {
        /// <summary>
        /// Mandanten-Nummer
        /// </summary>
        public int Mandant { get; private set; }
        /// <summary>
        /// Kostenstelle
        /// </summary>
        public int KstNr { get; private set; }
        /// <summary>
        /// Bezeichnung der Kostenstelle
        /// </summary>
        public string Bezeichnung { get; private set; }
        /// <summary>
        /// Built as "KstNr - Bezeichnung", e.g. "4711 - Vertrieb"; when the KStBez column is
        /// missing or empty the text ends in "4711 - ".
        /// </summary>
        public string KstNr_Bezeichnung { get; private set; }
        /// <summary>
        /// Stays 0 when the Kostenart column exists but its value is not an integer; a missing
        /// column skips the row instead.
        /// </summary>
        public int Kostenart { get; private set; }
        public string KostenartBezeichnung { get; private set; } = string.Empty;

        /// <summary>
        /// First day of the booking month, or faktoren.JahrVon as a fallback; null when the
        /// DatumBuch column is missing or empty, or when no date from 1900 on can be found.
        /// </summary>
        public DateTime? PeriodeDatum { get; private set; }
        /// <summary>
        /// Both derived parts are null while PeriodeDatum is null; Periode is the calendar month 1
        /// to 12.
        /// </summary>
        public int? PeriodeDatum_Jahr => PeriodeDatum?.Year;
        public int? PeriodeDatum_Periode => PeriodeDatum?.Month;

        /// <summary>
        /// Signed actual amount from the Betrag column; the fields below split it by sign, and all
        /// stay 0 when the column is missing or not a number.
        /// </summary>
        public double Betrag_Ist { get; private set; }
        public double BETRAG_Ist_Soll { get; private set; }
        public double BETRAG_Ist_Haben { get; private set; }
        public double BETRAG_Ist_VzTausch { get; private set; }
        public double BETRAG_Ist_ABS { get; private set; }
        public string Vorzeichen_Ist { get; private set; } = string.Empty;

        /// <summary>
        /// Same split as the actual block, taken from the PlanBetrag column.
        /// </summary>
        public double Betrag_Plan { get; private set; }
        public double BETRAG_Plan_Soll { get; private set; }
        public double BETRAG_Plan_Haben { get; private set; }
        public double BETRAG_Plan_VzTausch { get; private set; }
        public double BETRAG_Plan_ABS { get; private set; }
        public string Vorzeichen_Plan { get; private set; } = string.Empty;



        // ID: OrgIdName_MandantenNr_JahrVon-JahrBis
        public string WjId { get; private set; }
        /// <summary>
        /// jahrVon-JahrBis
        /// </summary>
        public string Wirtschaftsjahr { get; private set; }
        /// <summary>
        /// Copied unchanged from faktoren for every row of one run.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Built as OrgIdName + "_" + Mandant number, e.g. "Org_100".
        /// </summary>
        public string MandantId { get; private set; }
        /// <summary>
        /// Extends MandantId by the cost-centre number, e.g. "Org_100_4711", so rows of different
        /// Mandanten stay apart.
        /// </summary>
        public string KostId { get; private set; }
        /// <summary>
        /// Local time at which the row was built; rows of one run differ by milliseconds, not by
        /// run.
        /// </summary>
        public DateTime Exportdatum { get; private set; }


        /// <summary>
        /// Runs the export, parses the file and writes the rows to SQL. The calling instance is not
        /// changed; each data line becomes a new Kost2Plan. Every exception, including one from a
        /// bulk insert, ends in the outer catch, which logs it and returns whatever list is current
        /// at that point. After a normal run the rows are already in the database and an empty list
        /// is returned.
        /// </summary>
        public List<IDataItem> Get_Kost2_Plan(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Header name to column position, filled from the first line only; a name that appears
            // twice keeps its first position.
            Dictionary<string, int> columns = new Dictionary<string, int>();
            List<IDataItem> lstKstPlan = new List<IDataItem>();
            // 0 until the header line has been read, then 1, which turns every later line into a
            // data row.
            int ColumnIndex = 0;
            try
            {
                // When no Mandant is found for the number the method does nothing and returns the
                // empty list.
                IAddMandant iaddMandant = addBOManager[faktoren.MandantNummer];
                if (iaddMandant != null)
                {
                    AddControllingProject addControllingProject = new AddControllingProject();
                    addControllingProject.AttachMandantenNr(faktoren.MandantNummer);
                    // Only checked for null; when cost circle 1 is not there, no export is made
                    // and nothing is read.
                    AddKostkreis addKostkreis = addControllingProject[1];
                    if (addKostkreis != null)
                    {
                        // The connection values arrive encoded in faktoren and are only passed
                        // through Profile.Base64Decode before they reach BulkInsert2.
                        string SqlServer = Profile.Base64Decode(faktoren.SqlServer);
                        string Sqldatabase = Profile.Base64Decode(faktoren.SqlDbo);
                        string SqlUser = Profile.Base64Decode(faktoren.SqlUser);
                        string SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);
                        string FormatString = string.Empty;
                        // One file per Mandant, e.g. "100_ADC_Kost2_Plan.csv", so runs for
                        // different Mandanten do not overwrite each other's file.
                        string Filepath = Path.Combine(faktoren.Path_AddisonData, faktoren.MandantNummer + "_ADC_Kost2_Plan.csv");
                        // Vormonate and the arguments of DoExport below are passed as they stand;
                        // the export writes its result to Filepath.
                        IKostBuchungsExport export = new KostBuchungsExport()
                        {
                            Vormonate = 1
                        };
                        // Created on demand; the second check below catches the case where
                        // creation did not make the folder usable.
                        if (!Directory.Exists(faktoren.Path_AddisonData))
                        {
                            Directory.CreateDirectory(faktoren.Path_AddisonData);
                        }

                        if (Directory.Exists(faktoren.Path_AddisonData))
                        {
                            // Deleted before the export so that a file from an earlier run is
                            // never parsed as this run's data.
                            if (File.Exists(Filepath))
                            {
                                File.Delete(Filepath);
                            }

                            try
                            {
                                FormatString = "Format3";
                                // If the export throws, the error is only logged. The File.Exists
                                // check below still runs, so a file that this export left at this
                                // path is read.
                                export.DoExport(Convert.ToInt32(faktoren.MandantNummer), 2, faktoren.JahrBis, Filepath, FormatString);
                            }
                            catch (Exception ex)
                            {
                                ErrorLogger.Log("Fehler: ", ex);
                            }

                            // No file means no rows; the method then returns the empty list
                            // without a message.
                            if (File.Exists(Filepath))
                            {
                                StringReader sr;
                                TextFieldParser Parser;

                                List<string> lstLines = new List<string>();
                                // Read as Windows code page 1252, and the whole file is held in
                                // memory before parsing starts.
                                lstLines = File.ReadAllLines(Filepath, Encoding.GetEncoding(1252)).ToList<string>();
                                if (lstLines.Count > 0)
                                {
                                    foreach (string line in lstLines)
                                    {
                                        string[] items;
                                        // Each line is parsed on its own with quote handling on;
                                        // this keeps a bad line from stopping the parse of later
                                        // lines.
                                        try
                                        {
                                            sr = new StringReader(line);
                                            Parser = new TextFieldParser(sr)
                                            {
                                                Delimiters = new string[] { ";" },
                                                TextFieldType = FieldType.Delimited,
                                                HasFieldsEnclosedInQuotes = true
                                            };

                                            items = Parser.ReadFields();
                                            Parser.Dispose(); Parser = null;
                                            sr.Dispose(); sr = null;
                                        }
                                        catch (Exception)
                                        {
                                            // When the quoted parse throws, for example on an
                                            // unbalanced quote, the same line is split again with
                                            // quotes treated as plain text; any quotes left in the
                                            // fields are stripped by the Replace calls below.
                                            sr = new StringReader(line);
                                            Parser = new TextFieldParser(sr)
                                            {
                                                Delimiters = new string[] { ";" },
                                                TextFieldType = FieldType.Delimited,
                                                HasFieldsEnclosedInQuotes = false
                                            };

                                            items = Parser.ReadFields();
                                            Parser.Dispose(); Parser = null;
                                            sr.Dispose(); sr = null;
                                        }

                                        // The first line is taken as the header whatever it holds,
                                        // so a file without a header would lose its first data
                                        // row.
                                        if (ColumnIndex == 0)
                                        {
                                            int index = 0;
                                            foreach (string item in items)
                                            {
                                                // Duplicate header names are skipped, but the index
                                                // still advances so later columns keep their true
                                                // positions.
                                                if (!columns.ContainsKey(item))
                                                {
                                                    columns.Add(item, index);
                                                }
                                                index++;
                                            }
                                            ColumnIndex++;
                                        }
                                        else
                                        {
                                            // The Mandant number comes from faktoren, not from the
                                            // file.
                                            Kost2Plan kstPlan = new Kost2Plan();
                                            kstPlan.Mandant = faktoren.MandantNummer;

                                            int columnIndex = 0;
                                            // A row is dropped when the Kostenstelle column is
                                            // missing or its value, after removing quotes, is not
                                            // an integer such as "4711".
                                            if (columns.TryGetValue("Kostenstelle", out columnIndex))
                                            {
                                                if (int.TryParse(items[columnIndex].Replace("\"", string.Empty), out int Int))
                                                {
                                                    kstPlan.KstNr = Int;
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

                                            // Optional column; without it Bezeichnung stays null.
                                            if (columns.TryGetValue("KStBez", out columnIndex))
                                            {
                                                if (!string.IsNullOrEmpty(items[columnIndex].Replace("\"", string.Empty)))
                                                {
                                                    kstPlan.Bezeichnung = items[columnIndex].Replace("\"", string.Empty);
                                                }
                                            }

                                            // Only a missing Kostenart column drops the row; an
                                            // unparsable value keeps the row with Kostenart 0.
                                            if (columns.TryGetValue("Kostenart", out columnIndex))
                                            {
                                                if (int.TryParse(items[columnIndex].Replace("\"", string.Empty), out int Int))
                                                {
                                                    kstPlan.Kostenart = Int;
                                                }
                                            }
                                            else
                                            {
                                                continue;
                                            }

                                            if (columns.TryGetValue("KoABez", out columnIndex))
                                            {
                                                if (!string.IsNullOrEmpty(items[columnIndex].Replace("\"", string.Empty)))
                                                {
                                                    kstPlan.KostenartBezeichnung = items[columnIndex].Replace("\"", string.Empty);
                                                }
                                            }

                                            // DatumBuch is split at the dot into two parts, the
                                            // first used as the year and the second as the month.
                                            // Example: "2023.05" becomes "01.05.2023", which the
                                            // current culture then parses to 1 May 2023.
                                            if (columns.TryGetValue("DatumBuch", out columnIndex))
                                            {
                                                if (!string.IsNullOrEmpty(items[columnIndex].Replace("\"", string.Empty)))
                                                {
                                                    string[] DayMonth = items[columnIndex].Replace("\"", string.Empty).Split('.');
                                                    if (DayMonth.Length == 2)
                                                    {
                                                        string day = "01";
                                                        string month = DayMonth[1];
                                                        string year = DayMonth[0];
                                                        string result = day + "." + month + "." + year;
                                                        // DateTime.TryParse uses the current culture, so
                                                        // "01.05.2023" is read as day.month.year only under
                                                        // a culture with that order.
                                                        if (DateTime.TryParse(result, out DateTime resultDate))
                                                        {
                                                            if (resultDate.Year >= 1900)
                                                            {
                                                                kstPlan.PeriodeDatum = resultDate;
                                                            }
                                                            else if (faktoren.JahrVon.Year >= 1900)
                                                            {
                                                                kstPlan.PeriodeDatum = faktoren.JahrVon;
                                                            }
                                                        }
                                                        else if (faktoren.JahrVon.Year >= 1900)
                                                        {
                                                            kstPlan.PeriodeDatum = faktoren.JahrVon;
                                                        }
                                                    }
                                                    else if (faktoren.JahrVon.Year >= 1900)
                                                    {
                                                        kstPlan.PeriodeDatum = faktoren.JahrVon;
                                                    }
                                                }
                                            }

                                            // double.TryParse uses the current culture, so the
                                            // decimal separator in the file must match it.
                                            if (columns.TryGetValue("Betrag", out columnIndex))
                                            {
                                                if (double.TryParse(items[columnIndex].Replace("\"", string.Empty), out double Decimal))
                                                {
                                                    kstPlan.Betrag_Ist = Decimal;

                                                    // Negative amounts count as Haben, zero and positive
                                                    // ones as Soll. Example: -250.5 gives Haben 250.5,
                                                    // Soll 0, Vorzeichen "H", VzTausch 250.5 and ABS
                                                    // 250.5.
                                                    if (kstPlan.Betrag_Ist < 0)
                                                    {
                                                        kstPlan.BETRAG_Ist_Haben = kstPlan.Betrag_Ist * -1;
                                                        kstPlan.Vorzeichen_Ist = "H";
                                                    }
                                                    else
                                                    {
                                                        kstPlan.BETRAG_Ist_Soll = kstPlan.Betrag_Ist;
                                                        kstPlan.Vorzeichen_Ist = "S";
                                                    }

                                                    // VzTausch is the amount with its sign swapped, ABS
                                                    // its magnitude; both are set whatever the sign.
                                                    kstPlan.BETRAG_Ist_VzTausch = kstPlan.Betrag_Ist * -1;
                                                    kstPlan.BETRAG_Ist_ABS = Math.Abs(kstPlan.Betrag_Ist);
                                                }
                                            }

                                            // Same rules as the Betrag block: -100 gives
                                            // Plan_Haben 100 and "H", 0 gives Plan_Soll 0 and "S".
                                            if (columns.TryGetValue("PlanBetrag", out columnIndex))
                                            {
                                                if (double.TryParse(items[columnIndex].Replace("\"", string.Empty), out double Decimal))
                                                {
                                                    kstPlan.Betrag_Plan = Decimal;

                                                    if (kstPlan.Betrag_Plan < 0)
                                                    {
                                                        kstPlan.BETRAG_Plan_Haben = kstPlan.Betrag_Plan * -1;
                                                        kstPlan.Vorzeichen_Plan = "H";
                                                    }
                                                    else
                                                    {
                                                        kstPlan.BETRAG_Plan_Soll = kstPlan.Betrag_Plan;
                                                        kstPlan.Vorzeichen_Plan = "S";
                                                    }

                                                    kstPlan.BETRAG_Plan_VzTausch = kstPlan.Betrag_Plan * -1;
                                                    kstPlan.BETRAG_Plan_ABS = Math.Abs(kstPlan.Betrag_Plan);
                                                }
                                            }

                                            // The dates come from ToShortDateString and so follow
                                            // the current culture, e.g.
                                            // "Org_100_01.01.2023-31.12.2023".
                                            kstPlan.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, kstPlan.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                                            kstPlan.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
                                            kstPlan.OrgId = faktoren.OrgId;
                                            kstPlan.OrgIdName = faktoren.OrgIdName;
                                            kstPlan.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                                            kstPlan.KostId = faktoren.OrgIdName + "_" + faktoren.MandantNummer + "_" + kstPlan.KstNr;
                                            // Built after all columns are read, so it uses the
                                            // final KstNr and Bezeichnung.
                                            kstPlan.KstNr_Bezeichnung = kstPlan.KstNr + " - " + kstPlan.Bezeichnung;
                                            kstPlan.Exportdatum = System.DateTime.Now;
                                            lstKstPlan.Add(kstPlan);
                                            // A batch is sent only when the list holds more than
                                            // BatchSizeValueInsert rows. With batching switched
                                            // off the list keeps every row until the final insert
                                            // below.
                                            if (lstKstPlan.Count > Statics.BatchSizeValueInsert)
                                            {
                                                if (Statics.BatchSizeAktiviert)
                                                {
                                                    BulkInsert2 bulkInsert = new BulkInsert2()
                                                    {
                                                        database = Sqldatabase,
                                                        user = SqlUser,
                                                        password = SqlPassword,
                                                        server = SqlServer,
                                                    };

                                                    bulkInsert.BulkInsert_To_SqlDatabase(lstKstPlan, "Kost2Plan");
                                                    // The sent rows are dropped and a fresh list
                                                    // started, so the next batch counts from zero again.
                                                    lstKstPlan.TrimExcess();
                                                    lstKstPlan.Clear();
                                                    lstKstPlan = null;
                                                    lstKstPlan = new List<IDataItem>();
                                                }
                                            }
                                        }
                                    }
                                }

                                // The export file is removed once it has been read; a failed
                                // delete is ignored, and the delete before the next export removes
                                // it.
                                if (File.Exists(Filepath))
                                {
                                    try
                                    {
                                        File.Delete(Filepath);
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }

                                // Sends the rows left after the last full batch, or all rows when
                                // batching is off; the list is then replaced, so the method
                                // returns an empty list.
                                if (lstKstPlan?.Count > 0)
                                {
                                    BulkInsert2 bulkInsert = new BulkInsert2()
                                    {
                                        database = Sqldatabase,
                                        user = SqlUser,
                                        password = SqlPassword,
                                        server = SqlServer,
                                    };

                                    bulkInsert.BulkInsert_To_SqlDatabase(lstKstPlan, "Kost2Plan");
                                    lstKstPlan.TrimExcess();
                                    lstKstPlan.Clear();
                                    lstKstPlan = null;
                                    lstKstPlan = new List<IDataItem>();
                                }
                            }
                        }
                        else
                        {
                            // Shown only when the data folder still does not exist after the
                            // attempt to create it; no rows are read in that case.
                            MessageBox.Show("Kein Zugriff auf das Verzeichnis " + faktoren.Path_AddisonData);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logs and swallows every error from the export setup, the parsing or the bulk
                // inserts; rows already sent in earlier batches stay in the database.
                ErrorLogger.Log("Fehler: ", ex);
            }
            // Empty after a normal run. After a logged error it holds the rows collected since the
            // last successful insert.
            return lstKstPlan;
        }
    }
}
