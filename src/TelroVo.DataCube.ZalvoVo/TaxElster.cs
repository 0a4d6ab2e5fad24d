/*
 * Reads every semicolon-separated export named datatableelsterauftraege.csv found below a
 * configured folder, turns each data row into a TaxElster record and bulk-loads the records into
 * the TaxElster table. Get_Tax_Elster drives the whole flow: the first row read fills DictColumns
 * with header positions, and every later row is read by column name, checked, converted and
 * labelled through the private enums and GetEnumDescription. Records collect in one list that is
 * written to the database each time it grows past 50000 entries and once more after each file.
 * Each file is then deleted once its records are stored, and a "-konvertiert" file of the same
 * name in its folder is deleted as well.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;
using System.Text;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One instance holds one CSV row's imported values and derived labels; the instance that calls
    /// Get_Tax_Elster also keeps the column map that is shared by all rows and files of that run.
    /// </summary>
    public class TaxElster : IDataItem
    {
        //Import
        public int AuftragStatus { get; set; }
        public int ProjektNr { get; set; }
        public long Mandant { get; set; }
        public string Name1 { get; set; }
        public string Auftragsname { get; set; }
        /// <summary>
        /// The _Jahr, _Monat and _Tag properties split the stored dates again on every read; a date
        /// left at its default 0001-01-01 yields 1, 1 and 1.
        /// </summary>
        public int AuftragsDatum_Jahr { get { return Convert.ToInt32(AuftragsDatum.Year); } }
        public int AuftragsDatum_Monat { get { return Convert.ToInt32(AuftragsDatum.Month); } }
        public int AuftragsDatum_Tag { get { return Convert.ToInt32(AuftragsDatum.Day); } }
        public int Zeitraum_Jahr { get { return Convert.ToInt32(Zeitraum.Year); } }
        public int Zeitraum_Monat { get { return Convert.ToInt32(Zeitraum.Month); } }
        public int Zeitraum_Tag { get { return Convert.ToInt32(Zeitraum.Day); } }
        public string Transferticket { get; set; }
        public string Betreff { get; set; }
        public int GeaendertAm_Jahr { get { return Convert.ToInt32(GeaendertAm.Year); } }
        public int GeaendertAm_Monat { get { return Convert.ToInt32(GeaendertAm.Month); } }
        public int GeaendertAm_Tag { get { return Convert.ToInt32(GeaendertAm.Day); } }
        public string GeaendertVon { get; set; }
        public int DatenuebermittlungAm_Jahr { get { return Convert.ToInt32(DatenuebermittlungAm.Year); } }
        public int DatenuebermittlungAm_Monat { get { return Convert.ToInt32(DatenuebermittlungAm.Month); } }
        public int DatenuebermittlungAm_Tag { get { return Convert.ToInt32(DatenuebermittlungAm.Day); } }
        public int ArchiviertAm_Jahr { get { return Convert.ToInt32(ArchiviertAm.Year); } }
        public int ArchiviertAm_Monat { get { return Convert.ToInt32(ArchiviertAm.Month); } }
        public int ArchiviertAm_Tag { get { return Convert.ToInt32(ArchiviertAm.Day); } }

        //Export
        public string OrgId { get; private set; }
        /// <summary>
        /// These export values are set only inside Get_Tax_Elster, from faktoren and the parsed
        /// client number.
        /// </summary>
        public string OrgIdName { get; private set; }
        /// <summary>
        /// MandantId joins OrgIdName and the client number with an underscore, e.g. OrgIdName "A"
        /// and Mandant 1001 give "A_1001"; Nr_Name1 gives "1001 - " followed by Name1.
        /// </summary>
        public string MandantId { get; private set; }
        public string Nr_Name1 { get; private set; }
        private enum AuftragsstatusBezeichnung
        {
            /// <summary>
            /// The values are single bits, but a status is labelled only when Enum.IsDefined
            /// matches it exactly, so a combined value such as 3 matches no member and the label
            /// stays "unbekannt".
            /// </summary>
            Unbekannt = 0x00,
            Erzeugt = 0x01,
            Bearbeitet = 0x02,
            Bestaetigt = 0x04,
            Beendet = 0x08,
            Gesendet = 0x10,
            Empfangen = 0x20,
            Exportiert = 0x40,
            Geprueft = 0x80
        }
        /// <summary>
        /// Keeps "unbekannt" when the status column is missing or its number is not a member value;
        /// otherwise holds the member name, e.g. 16 becomes "Gesendet".
        /// </summary>
        public string AuftragStatusBezeichnung { get; set; } = "unbekannt";
        private enum ProjektNrBezeichnung
        {
            /// <summary>
            /// Project numbers 0 to 32 are labelled by member name, e.g. 2 gives "USt"; any other
            /// number leaves ProjektBezeichnung at "unbekannt".
            /// </summary>
            Global = 0,
            ESt = 1,
            USt = 2,
            GewSt = 3,
            KSt = 4,
            Kanzlei = 5,
            Fibu = 6,
            Lohn = 7,
            Fristen = 8,
            EGF = 9,
            VST = 10,
            Hw = 11,
            Anl = 12,
            EZ = 13,
            Steuern = 14,
            KstGst = 15,
            KapSt = 16,
            LSt = 17,
            Kost = 18,
            Erb = 19,
            BFW = 20,
            BfwLohn = 21,
            Info = 22,
            Zahlung = 23,
            Schenk = 24,
            WP = 25,
            Abschluss = 26,
            BBS = 27,
            Portal = 28,
            ServiceRZ = 29,
            Bewertung = 30,
            BfwSteuern = 31,
            GrSt = 32
        }
        public string ProjektBezeichnung { get; set; } = "unbekannt";
        /// <summary>
        /// Date fields start at 0001-01-01 and keep that value when their column is absent or
        /// cannot be read.
        /// </summary>
        public DateTime AuftragsDatum { get; set; } = new DateTime(1, 1, 1);
        /// <summary>
        /// First receives the raw period text, cut to ten characters, and is then overwritten with
        /// a category ("Jahr", "Monat", "Quartal" or "Unbekannt") whenever a Zeitraum date is
        /// derived.
        /// </summary>
        public string ZeitraumValue { get; set; } = string.Empty;
        public DateTime Zeitraum { get; set; } = new DateTime(1, 1, 1);
        private enum UnterfallArtNrBezeichnung //Unterfallnummer
        {
            leer = 0,
            ESt = 10,
            ESt1C = 12,
            /// <summary>
            /// The Description attribute makes GetEnumDescription return "34A" for 13; every other
            /// member is labelled by its name.
            /// </summary>
            [System.ComponentModel.Description("34A")]
            Fall_34A = 13,
            GST1A = 20,
            GST1D = 21,
            GewSt_Messbetrag_Bescheid = 22,
            KSt_1A_nicht_steuerbefreit = 30,
            KSt_1A_steuerbefreit = 31,
            KSt1B = 32,
            KSt1C = 33,
            KSt_Zerlegung = 39,
            UStJE = 50,
            UStVA = 51,
            LOHN = 53,
            Gewinnermittlung13aEStG = 76,
            EÜR = 77,
            GrSt = 88,
            EGF_Einheitlich_und_gesonderte = 90,
            EGF_Gesonderte = 95,
            KAPST = 999,
            BFWSKG = 998,
            BFWSEU = 997,
            BFWSBPG = 996,
            BFWSPG = 995,
            ZM = 994,
            LSt = 993,
            BFWSKGA = 992,
            ELeVSteuerklassenwechsel = 991,
            Erbschaftsteuer = 990,
            BZST2 = 989,
            Schenkungsteuer = 988,
            BFWSVEREIN = 987
        }
        /// <summary>
        /// UnterfallArt stays 0 and its label "unbekannt" when the column is missing or does not
        /// hold a whole number.
        /// </summary>
        public int UnterfallArt { get; set; } = 0;
        public string UnterfallArtBezeichnung { get; set; } = "unbekannt";
        /// <summary>
        /// Stays 0.0 when the amount is missing or cannot be parsed; the row is kept either way.
        /// </summary>
        public double Gesamtbetrag { get; set; } = 0.00;
        public DateTime GeaendertAm { get; set; } = new DateTime(1, 1, 1);
        public DateTime DatenuebermittlungAm { get; set; } = new DateTime(1, 1, 1);
        public DateTime ArchiviertAm { get; set; } = new DateTime(1, 1, 1);
        /// <summary>
        /// Taken when each instance is constructed, so records of one run carry slightly different
        /// timestamps.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        /// <summary>
        /// Maps header text to column index; filled from the first row read and then used unchanged
        /// for every later file of the same run.
        /// </summary>
        private Dictionary<string, int> DictColumns { get; set; }
        /// <summary>
        /// Decodes the connection settings once, reads each matching file row by row, keeps only
        /// rows with a numeric MandantNr and readable status and project codes, and writes records
        /// in batches through BulkInsert2. Returns null whenever a final batch was written at the
        /// end, and an empty list when nothing was pending, so callers must handle both.
        /// </summary>
        public List<IDataItem> Get_Tax_Elster(GallaNex gallaNex, Faktoren faktoren)
        {
            // Counts the header plus every added or failed row across all files; j == 0 holds only
            // for the first row of the first file, so the header rows of later files reach the
            // data branch and are dropped when their MandantNr cell is not a number.
            int j = 0;
            DictColumns = new Dictionary<string, int>();
            // Pending batch; rows are appended without any duplicate check.
            var uniqueTaxElster = new List<IDataItem>();

            // Entschlüsseln
            string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // When the folder does not exist nothing is read and the method returns the empty list
            // created above.
            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                // Searches the folder and all its subfolders; every match is processed in turn
                // into the same batch.
                var list = Directory.EnumerateFiles(
                    faktoren.Path_AddisonData, "datatableelsterauftraege.csv", SearchOption.AllDirectories).ToList();

                if (list.Count > 0)
                {
                    foreach (var file in list)
                    {
                        try
                        {
                            bool gespeichert = true;
                            // Each row comes back as an array of cells split on ";", read with the
                            // Windows-1252 code page.
                            List<string[]> faktorenDaten = Faktoren.PrepareData(file, new string[] { ";" }, Encoding.GetEncoding(1252));
                            foreach (string[] lineItems in faktorenDaten)
                            {
                                // A record is created for every row, the header included, but only
                                // rows that pass the checks below are added.
                                TaxElster taxElsters = new TaxElster();
                                if (j == 0)
                                {
                                    // Fill 'Dictonary<string, int> DictColumns' with keys/values
                                    // where 'keys' are the column headers and 'values' are column numbers
                                    int column = 0;
                                    foreach (var header in lineItems)
                                    {
                                        // When a header text appears twice, the first column keeps
                                        // the name and the later one is ignored.
                                        if (!DictColumns.ContainsKey(header))
                                        {
                                            DictColumns.Add(header, column);
                                        }
                                        column++;
                                    }
                                    j++;
                                }
                                else
                                {
                                    try
                                    {
                                        // MandantNr is required: a row without this column, or
                                        // whose value, with double quotes removed, is not a whole
                                        // number, is skipped by continue and does not advance j.
                                        if (DictColumns.TryGetValue("MandantNr", out int keyValue))
                                        {
                                            if (Int64.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out Int64 outValue))
                                            {
                                                taxElsters.Mandant = outValue;
                                            }
                                            else { continue; }
                                        }
                                        else { continue; }

                                        //1:!
                                        if (DictColumns.TryGetValue("Mandant", out keyValue))
                                        {
                                            taxElsters.Name1 = lineItems[keyValue].Replace("\"", string.Empty);
                                            // Name1 longer than 255 characters is passed to
                                            // Statics.Truncate with 244, while the other text
                                            // fields use 254.
                                            if (taxElsters.Name1.Length > 255)
                                            {
                                                taxElsters.Name1 = Statics.Truncate(taxElsters.Name1, 244);
                                            }
                                        }
                                        //2:!
                                        if (DictColumns.TryGetValue("AuftragStatus", out keyValue))
                                        {
                                            // A present but non-numeric AuftragStatus skips the
                                            // row; a missing column keeps the row with status 0
                                            // and label "unbekannt".
                                            if (Int32.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out int outValue))
                                            {
                                                taxElsters.AuftragStatus = outValue;

                                                // Enum-Werte zu Enum-Bezeichnung
                                                if (Enum.IsDefined(typeof(AuftragsstatusBezeichnung), taxElsters.AuftragStatus))
                                                {
                                                    taxElsters.AuftragStatusBezeichnung = Enum.GetName(typeof(AuftragsstatusBezeichnung), taxElsters.AuftragStatus);
                                                }
                                            }
                                            else { continue; }
                                        }
                                        //3:!
                                        if (DictColumns.TryGetValue("ProjektNr", out keyValue))
                                        {
                                            // Same rule as for the status: a non-numeric ProjektNr
                                            // skips the row, a missing column keeps it with 0 and
                                            // "unbekannt".
                                            if (Int32.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out int outValue))
                                            {
                                                taxElsters.ProjektNr = outValue;

                                                // Enum-Werte zu Enum-Bezeichnung
                                                if (Enum.IsDefined(typeof(ProjektNrBezeichnung), taxElsters.ProjektNr))
                                                {
                                                    taxElsters.ProjektBezeichnung = Enum.GetName(typeof(ProjektNrBezeichnung), taxElsters.ProjektNr);
                                                }
                                            }
                                            else { continue; }
                                        }
                                        //4:
                                        if (DictColumns.TryGetValue("AuftragsName", out keyValue))
                                        {
                                            taxElsters.Auftragsname = lineItems[keyValue].Replace("\"", string.Empty);
                                            if (taxElsters.Auftragsname.Length > 255)
                                            {
                                                taxElsters.Auftragsname = Statics.Truncate(taxElsters.Auftragsname, 254);
                                            }
                                        }
                                        //5:
                                        if (DictColumns.TryGetValue("AuftragsDatum", out keyValue))
                                        {
                                            // The culture-dependent parser is tried first; the
                                            // branch below handles ten-character dash-separated
                                            // values it rejects.
                                            if (DateTime.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out DateTime outValue))
                                            {
                                                taxElsters.AuftragsDatum = outValue;
                                            }
                                            else
                                            {
                                                string csvFormatDate = lineItems[keyValue].Replace("\"", string.Empty);
                                                // Example: "2023-00-15" fails normal parsing because
                                                // of month 00; it splits into "2023" and "00", month
                                                // 00 is read as December and the day part is
                                                // ignored, giving 2023-12-01.
                                                if (csvFormatDate.Length == 10 && csvFormatDate.Contains("-"))
                                                {
                                                    var csvFormatDateSuccess = csvFormatDate.Split('-');
                                                    var Jahr = csvFormatDateSuccess[0];
                                                    var Monat = csvFormatDateSuccess[1];
                                                    if (Monat.Equals("00"))
                                                    {
                                                        Monat = "12";
                                                    }
                                                    var Tag = 1;
                                                    try
                                                    {
                                                        // A year or month that cannot form a date, e.g.
                                                        // month "13", throws here and the default date is
                                                        // kept.
                                                        taxElsters.AuftragsDatum = new DateTime(Convert.ToInt32(Jahr), Convert.ToInt32(Monat), Tag);
                                                    }
                                                    catch (Exception) { }
                                                }
                                            }
                                        }
                                        //6:Zeitraum ist nicht geklärt
                                        if (DictColumns.TryGetValue("Zeitraum", out keyValue))
                                        {
                                            taxElsters.ZeitraumValue = lineItems[keyValue].Replace("\"", string.Empty);
                                            // Values longer than ten characters are cut before the
                                            // length checks below, so they fall into the final
                                            // else branch.
                                            if (taxElsters.ZeitraumValue.Length > 10)
                                            {
                                                taxElsters.ZeitraumValue = Statics.Truncate(taxElsters.ZeitraumValue, 10);
                                            }
                                            // Four-character periods are parsed as a number and
                                            // classified by its range.
                                            if (taxElsters.ZeitraumValue.Length == 4)
                                            {
                                                if (Int64.TryParse(taxElsters.ZeitraumValue, out Int64 outValue))
                                                {
                                                    // A year from 2001 up to the current year, e.g.
                                                    // "2022", becomes 2022-12-31 with the label "Jahr".
                                                    if (outValue > 2000 && outValue <= Convert.ToInt64(DateTime.Now.Year))
                                                    {
                                                        taxElsters.Zeitraum = new DateTime(Convert.ToInt32(outValue), 12, 31);
                                                        taxElsters.ZeitraumValue = "Jahr";
                                                    }
                                                    else if (outValue == 0)
                                                    {
                                                        // A zero period takes the order date, round-tripped
                                                        // through the current culture's text form, so a
                                                        // missing order date yields 0001-01-01.
                                                        if (DateTime.TryParse(taxElsters.AuftragsDatum.ToString(), out DateTime tmpDateTime))
                                                        {
                                                            taxElsters.Zeitraum = tmpDateTime;
                                                            taxElsters.ZeitraumValue = "Jahr";
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Other four-digit values are read as two-digit year
                                                        // and month: "2305" gives 2023-05-31 labelled
                                                        // "Monat". "2000" also lands here; month "00" makes
                                                        // DaysInMonth throw, the catch swallows it, and
                                                        // Zeitraum keeps its default while ZeitraumValue
                                                        // keeps "2000".
                                                        string year = taxElsters.ZeitraumValue.Substring(0, 2);
                                                        string month = taxElsters.ZeitraumValue.Substring(2, 2);
                                                        if (Convert.ToInt32(month) <= 12)
                                                        {
                                                            try
                                                            {
                                                                int yearConvert = 2000 + (Convert.ToInt32(year));
                                                                int monthConvert = Convert.ToInt32(month);
                                                                int daysInMonth = DateTime.DaysInMonth(yearConvert, monthConvert);
                                                                taxElsters.Zeitraum = new DateTime(yearConvert, monthConvert, daysInMonth);

                                                                taxElsters.ZeitraumValue = "Monat";
                                                            }
                                                            catch (Exception) { }
                                                        }
                                                        else
                                                        {
                                                            // A month part above 12, e.g. "2341", falls back to
                                                            // the order date with the label "Quartal".
                                                            if (DateTime.TryParse(taxElsters.AuftragsDatum.ToString(), out DateTime tmpDateTime))
                                                            {
                                                                taxElsters.Zeitraum = tmpDateTime;
                                                                taxElsters.ZeitraumValue = "Quartal";
                                                            }
                                                        }//end else month > 12
                                                    }
                                                }
                                            }//end == 4
                                            else if (taxElsters.ZeitraumValue.Length == 8)
                                            {
                                                // Eight characters are read as year, month and day,
                                                // but the day is ignored: "20230515" gives
                                                // 2023-05-31 with label "Unbekannt"; non-digits or
                                                // an invalid month throw, are caught, and leave the
                                                // default date and raw text.
                                                string year = taxElsters.ZeitraumValue.Substring(0, 4);
                                                string month = taxElsters.ZeitraumValue.Substring(4, 2);

                                                try
                                                {
                                                    int yearConvert = Convert.ToInt32(year);
                                                    int monthConvert = Convert.ToInt32(month);
                                                    int daysInMonth = DateTime.DaysInMonth(yearConvert, monthConvert);
                                                    taxElsters.Zeitraum = new DateTime(yearConvert, monthConvert, daysInMonth);
                                                    taxElsters.ZeitraumValue = "Unbekannt";
                                                }
                                                catch (Exception) { }
                                            }
                                            else
                                            {
                                                // All other lengths take the order date and the
                                                // label "Unbekannt".
                                                if (DateTime.TryParse(taxElsters.AuftragsDatum.ToString(), out DateTime tmpDateTime))
                                                {
                                                    taxElsters.Zeitraum = tmpDateTime;
                                                    taxElsters.ZeitraumValue = "Unbekannt";
                                                }
                                            }
                                        }
                                        //7:
                                        if (DictColumns.TryGetValue("Unterfallart", out keyValue))
                                        {
                                            // A non-numeric value keeps UnterfallArt at 0 but,
                                            // unlike status and project, does not skip the row.
                                            if (Int32.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out int outValue))
                                            {
                                                taxElsters.UnterfallArt = outValue;

                                                // Enum-Werte zu Enum-Bezeichnung
                                                if (Enum.IsDefined(typeof(UnterfallArtNrBezeichnung), taxElsters.UnterfallArt))
                                                {
                                                    // E.g. 51 gives "UStVA" and 13 gives "34A".
                                                    taxElsters.UnterfallArtBezeichnung = GetEnumDescription<UnterfallArtNrBezeichnung>(taxElsters.UnterfallArt);
                                                }
                                            }
                                        }
                                        //8:!
                                        if (DictColumns.TryGetValue("Gesamtbetrag", out keyValue))
                                        {
                                            // Parsed with the current culture's number format, so
                                            // the decimal separator must match that culture.
                                            if (Double.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out double outValue))
                                            {
                                                taxElsters.Gesamtbetrag = outValue;
                                            }
                                        }
                                        //9:
                                        if (DictColumns.TryGetValue("Transferticket", out keyValue))
                                        {
                                            taxElsters.Transferticket = lineItems[keyValue].Replace("\"", string.Empty);
                                            if (taxElsters.Transferticket.Length > 255)
                                            {
                                                taxElsters.Transferticket = Statics.Truncate(taxElsters.Transferticket, 254);
                                            }
                                        }
                                        //10:
                                        if (DictColumns.TryGetValue("Betreff", out keyValue))
                                        {
                                            taxElsters.Betreff = lineItems[keyValue].Replace("\"", string.Empty);
                                            if (taxElsters.Betreff.Length > 255)
                                            {
                                                taxElsters.Betreff = Statics.Truncate(taxElsters.Betreff, 254);
                                            }
                                        }
                                        //11:!
                                        if (DictColumns.TryGetValue("GeaendertAm", out keyValue))
                                        {
                                            if (DateTime.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out DateTime outValue))
                                            {
                                                taxElsters.GeaendertAm = outValue;
                                                // Years up to 1753 lie at or below the lower bound
                                                // of SQL Server's datetime type; such dates are
                                                // replaced by 1899-12-30. Unparsed values keep
                                                // 0001-01-01 because this check runs only after a
                                                // successful parse.
                                                if (taxElsters.GeaendertAm.Year <= 1753)
                                                {
                                                    taxElsters.GeaendertAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }
                                        //12:!
                                        if (DictColumns.TryGetValue("GeaendertVon", out keyValue))
                                        {
                                            taxElsters.GeaendertVon = lineItems[keyValue].Replace("\"", string.Empty);
                                            if (taxElsters.GeaendertVon.Length > 255)
                                            {
                                                taxElsters.GeaendertVon = Statics.Truncate(taxElsters.GeaendertVon, 254);
                                            }
                                        }
                                        //13:!
                                        if (DictColumns.TryGetValue("DatenuebermittlungAm", out keyValue))
                                        {
                                            if (DateTime.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out DateTime outValue))
                                            {
                                                taxElsters.DatenuebermittlungAm = outValue;
                                                if (taxElsters.DatenuebermittlungAm.Year <= 1753)
                                                {
                                                    taxElsters.DatenuebermittlungAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }
                                        //14:
                                        if (DictColumns.TryGetValue("ArchiviertAm", out keyValue))
                                        {
                                            if (DateTime.TryParse(lineItems[keyValue].Replace("\"", string.Empty), out DateTime outValue))
                                            {
                                                taxElsters.ArchiviertAm = outValue;
                                                if (taxElsters.ArchiviertAm.Year <= 1753)
                                                {
                                                    taxElsters.ArchiviertAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }
                                        // Statische Daten
                                        taxElsters.OrgId = faktoren.OrgId;
                                        // Copied onto every record so each row in the table
                                        // identifies its organisation.
                                        taxElsters.OrgIdName = faktoren.OrgIdName;
                                        taxElsters.MandantId = $"{faktoren.OrgIdName}_{taxElsters.Mandant}";
                                        taxElsters.Nr_Name1 = $"{taxElsters.Mandant} - {taxElsters.Name1}"; // Concatenation

                                        if (uniqueTaxElster != null)
                                        {
                                            uniqueTaxElster.Add(taxElsters);
                                            // j advances only for added rows, so row numbers in
                                            // error messages do not count rows dropped by
                                            // continue.
                                            j++;

                                            // The batch is written once it holds 50001 records; a
                                            // new list then replaces it, so memory stays bounded
                                            // for large exports.
                                            if (uniqueTaxElster.Count > 50000)
                                            {
                                                var bulkInsert = new BulkInsert2
                                                {
                                                    database = sqlDbo,
                                                    user = sqlUser,
                                                    password = sqlPassword,
                                                    server = sqlServer,
                                                };
                                                gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(uniqueTaxElster, "TaxElster");

                                                uniqueTaxElster.TrimExcess();
                                                uniqueTaxElster.Clear();
                                                uniqueTaxElster = null;
                                                uniqueTaxElster = new List<IDataItem>();
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // A failing row is shown in a message box only when
                                        // running on-premise, always logged, and left out;
                                        // processing goes on with the next row.
                                        if (Statics.ApplicationRunOnpremise)
                                        {
                                            MessageBox.Show($"{ex.Message} in Zeile{j}", "datatableelsterauftraege");
                                        }
                                        // j is increased before logging, so the logged row number
                                        // is one higher than the one shown in the message box.
                                        j++;
                                        ErrorLogger.Log($"Fehler in Zeile: {j}: ", ex);
                                    }
                                }
                            }
                            // Schreibe offene Datensätze vor dem Löschen der Datei
                            if (uniqueTaxElster.Count > 0)
                            {
                                var bulkInsert = new BulkInsert2
                                {
                                    database = sqlDbo,
                                    user = sqlUser,
                                    password = sqlPassword,
                                    server = sqlServer
                                };
                                gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(uniqueTaxElster, "TaxElster");
                                uniqueTaxElster = new List<IDataItem>();
                            }
                            // Lösche alte Datei
                            if (gespeichert && File.Exists(file))
                            {
                                // Deletion runs only when every insert of the file succeeded and
                                // no exception escaped to the outer catch; a failed delete shows a
                                // message box only when the application runs on-premise.
                                try
                                {
                                    File.Delete(file);
                                }
                                catch (Exception ex)
                                {
                                    if (Statics.ApplicationRunOnpremise)
                                        MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                            // Lösche alte CSV von Konvert ***
                            string datapath = Path.GetDirectoryName(file);
                            // E.g. "datatableelsterauftraege.csv" gives
                            // "datatableelsterauftraege-konvertiert.csv" in the same folder.
                            string newFilename = new FileInfo(file).Name.Replace(".csv", string.Empty) + "-konvertiert" + ".csv";
                            if (File.Exists(Path.Combine(datapath, newFilename)))
                            {
                                try
                                {
                                    File.Delete(Path.Combine(datapath, newFilename));
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors outside row handling, e.g. while reading the file, abandon
                            // the rest of that file and its deletion; the next file is still
                            // processed.
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show($"{ex.Message} in Zeile{j}", "datatableelsterauftraege");
                            }
                            j++;
                            ErrorLogger.Log($"Fehler in Zeile: {j}: ", ex);
                        }
                    }
                }
            }

            // Writes the records left over after the last full batch.
            if (uniqueTaxElster?.Count > 0)
            {
                var bulkInsert = new BulkInsert2
                {
                    database = sqlDbo,
                    user = sqlUser,
                    password = sqlPassword,
                    server = sqlServer
                };
                bulkInsert.BulkInsert_To_SqlDatabase(uniqueTaxElster, "TaxElster");

                uniqueTaxElster.TrimExcess();
                uniqueTaxElster.Clear();
                // Because the list is set to null here, the method returns null whenever this
                // final write ran.
                uniqueTaxElster = null;
            }

            return uniqueTaxElster;
        }
        /// <summary>
        /// Returns null for a value that is not a member, otherwise the member's
        /// DescriptionAttribute text when present, else its name. T must be an enum type, because
        /// Enum.IsDefined throws for any other type.
        /// </summary>
        public static string GetEnumDescription<T>(int value)
        {
            var enumType = typeof(T);

            if (!Enum.IsDefined(enumType, value))
                return null;

            var name = Enum.GetName(enumType, value);
            var field = enumType.GetField(name);
            var attr = field.GetCustomAttribute<System.ComponentModel.DescriptionAttribute>();

            return attr?.Description ?? name;
        }
    }
}
