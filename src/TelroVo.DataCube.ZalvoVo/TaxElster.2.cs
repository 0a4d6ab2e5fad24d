/*
 * Loads order rows from every datatableelsterauftraege.csv found below a configured folder into
 * SQL Server through BulkInsert2. Get_Tax_Elster splits each file with Faktoren.PrepareData and
 * takes the first line it reads as the header that maps column names to indexes. Each later line
 * becomes a TaxElster whose codes are turned into readable names by the private enums, whose dates
 * are parsed with fallbacks, and whose Zeitraum text is sorted into year, month, quarter or
 * unknown periods. Rows are buffered and flushed in batches, and a file is deleted only when every
 * bulk insert for it reported success.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One instance is one order row. The instance that runs Get_Tax_Elster only serves as the
    /// reader and holds the column map in DictColumns.
    /// </summary>
    public class TaxElster : IDataItem
    {
        // ReSharper disable once InconsistentNaming
        private enum AuftragsstatusBezeichnung
        {
            /// <summary>
            /// The values are powers of two, but the enum has no Flags attribute, so Enum.IsDefined
            /// matches single values only: 4 gives "Bestaetigt", while a combined status such as 6
            /// leaves AuftragStatusBezeichnung at "unbekannt".
            /// </summary>
            Unbekannt = 0,
            Erzeugt = 1,
            Bearbeitet = 2,
            Bestaetigt = 4,
            Beendet = 8,
            Gesendet = 16,
            Empfangen = 32,
            Exportiert = 64,
            Geprueft = 128
        }

        // ReSharper disable once InconsistentNaming
        private enum ProjektNrBezeichnung
        {
            /// <summary>
            /// Read with Enum.IsDefined and Enum.GetName on the parsed ProjektNr, so 2 gives "USt"
            /// and 33 stays "unbekannt". Renaming a member changes the text stored in
            /// ProjektBezeichnung.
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

        // ReSharper disable once InconsistentNaming
        private enum UnterfallArtNrBezeichnung
        {
            /// <summary>
            /// The numbers are not contiguous, so a code such as 52 is not defined and keeps
            /// "unbekannt". Only Fall_34A has a Description, so its label is "34A"; every other
            /// member is stored under its own name.
            /// </summary>
            leer =  0,
            ESt = 10,
            ESt1C = 12,
            [Description("34A")]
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
            BFWSVEREIN = 987,
        }

        /// <summary>
        ///     AuftragStatus
        /// </summary>
        public int AuftragStatus { get; set; }

        /// <summary>
        /// Stays "unbekannt" when the AuftragStatus column is missing or its number is not an
        /// AuftragsstatusBezeichnung value.
        /// </summary>
        public string AuftragStatusBezeichnung { get; set; } = "unbekannt";

        /// <summary>
        ///     ProjektNr
        /// </summary>
        public int ProjektNr { get; set; }

        /// <summary>
        /// Stays "unbekannt" when the ProjektNr column is missing or its number is not a
        /// ProjektNrBezeichnung value.
        /// </summary>
        public string ProjektBezeichnung { get; set; } = "unbekannt";

        /// <summary>
        ///     MandantNr
        /// </summary>
        public long Mandant { get; set; }

        /// <summary>
        ///     Mandant
        /// </summary>
        public string Name1 { get; set; }

        /// <summary>
        ///     Auftragsname
        /// </summary>
        public string Auftragsname { get; set; }

        /// <summary>
        ///     AuftragsDatum_Jahr
        /// </summary>
        public int AuftragsDatum_Jahr => Convert.ToInt32(AuftragsDatum.Year);

        /// <summary>
        ///     AuftragsDatum_Monat
        /// </summary>
        public int AuftragsDatum_Monat => Convert.ToInt32(AuftragsDatum.Month);

        /// <summary>
        ///     AuftragsDatum_Tag
        /// </summary>
        public int AuftragsDatum_Tag => Convert.ToInt32(AuftragsDatum.Day);

        /// <summary>
        ///     AuftragsDatum
        /// </summary>
        public DateTime AuftragsDatum { get; set; } = new DateTime(01, 01, 01);

        /// <summary>
        ///     ZeitraumValue
        /// </summary>
        public string ZeitraumValue { get; set; } = string.Empty;

        /// <summary>
        ///     Zeitraum_Jahr
        /// </summary>
        public int Zeitraum_Jahr => Convert.ToInt32(Zeitraum.Year);

        /// <summary>
        ///     Zeitraum_Monat
        /// </summary>
        public int Zeitraum_Monat => Convert.ToInt32(Zeitraum.Month);

        /// <summary>
        ///     Zeitraum_Tag
        /// </summary>
        public int Zeitraum_Tag => Convert.ToInt32(Zeitraum.Day);

        /// <summary>
        ///     Zeitraum
        /// </summary>
        public DateTime Zeitraum { get; set; } = new DateTime(01, 01, 01);

        /// <summary>
        ///     UnterfallArt
        /// </summary>
        public int UnterfallArt { get; set; } = 0;

        /// <summary>
        /// Filled by GetEnumDescription, so it holds the Description text where one exists and the
        /// member name otherwise.
        /// </summary>
        public string UnterfallArtBezeichnung { get; set; } = "unbekannt";

        /// <summary>
        ///     Gesamtbetrag
        /// </summary>
        public double Gesamtbetrag { get; set; } = 0;

        /// <summary>
        ///     Transferticket
        /// </summary>
        public string Transferticket { get; set; }

        /// <summary>
        ///     Betreff
        /// </summary>
        public string Betreff { get; set; }

        /// <summary>
        ///     GeaendertAm_Jahr
        /// </summary>
        public int GeaendertAm_Jahr => Convert.ToInt32(GeaendertAm.Year);

        /// <summary>
        ///     GeaendertAm_Monat
        /// </summary>
        public int GeaendertAm_Monat => Convert.ToInt32(GeaendertAm.Month);

        /// <summary>
        ///     GeaendertAm_Tag
        /// </summary>
        public int GeaendertAm_Tag => Convert.ToInt32(GeaendertAm.Day);

        /// <summary>
        ///     GeaendertAm
        /// </summary>
        public DateTime GeaendertAm { get; set; } = new DateTime(01, 01, 01);

        /// <summary>
        ///     GeaendertVon
        /// </summary>
        public string GeaendertVon { get; set; }

        /// <summary>
        ///     DatenuebermittlungAm_Jahr
        /// </summary>
        public int DatenuebermittlungAm_Jahr => Convert.ToInt32(DatenuebermittlungAm.Year);

        /// <summary>
        ///     DatenuebermittlungAm_Monat
        /// </summary>
        public int DatenuebermittlungAm_Monat => Convert.ToInt32(DatenuebermittlungAm.Month);

        /// <summary>
        ///     DatenuebermittlungAm_Tag
        /// </summary>
        public int DatenuebermittlungAm_Tag => Convert.ToInt32(DatenuebermittlungAm.Day);

        /// <summary>
        ///     DatenuebermittlungAm
        /// </summary>
        public DateTime DatenuebermittlungAm { get; set; } = new DateTime(01, 01, 01);

        /// <summary>
        ///     ArchiviertAm_Jahr
        /// </summary>
        public int ArchiviertAm_Jahr => Convert.ToInt32(ArchiviertAm.Year);

        /// <summary>
        ///     ArchiviertAm_Monat
        /// </summary>
        public int ArchiviertAm_Monat => Convert.ToInt32(ArchiviertAm.Month);

        /// <summary>
        ///     ArchiviertAm_Tag
        /// </summary>
        public int ArchiviertAm_Tag => Convert.ToInt32(ArchiviertAm.Day);

        /// <summary>
        ///     ArchiviertAm
        /// </summary>
        public DateTime ArchiviertAm { get; set; } = new DateTime(01, 01, 01);

        /// <summary>
        ///     Exportdatum
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        ///     OrgId
        /// </summary>
        public string OrgId { get; private set; }

        /// <summary>
        /// Copied from Faktoren.OrgIdName for each row. It is also the prefix of MandantId.
        /// </summary>
        public string OrgIdName { get; private set; }

        /// <summary>
        ///     MandantId
        /// </summary>
        public string MandantId { get; private set; }

        /// <summary>
        ///     Mandant
        /// </summary>
        public string Nr_Name1 { get; private set; }

        /// <summary>
        ///     DictColumns
        /// </summary>
        private Dictionary<string, int> DictColumns { get; set; }

        /// <summary>
        /// Reads every datatableelsterauftraege.csv under Path_AddisonData. It bulk-inserts the
        /// rows in batches of more than 50000 and once more after each file, and deletes each file
        /// once its rows are stored. Rows go to the database as they are read, so the return value
        /// is not the full data set: it is null when a batch was written at the end, and an empty
        /// list when nothing was left to write.
        /// </summary>
        public List<IDataItem> Get_Tax_Elster(GallaNex gallaNex, Faktoren faktoren)
        {

            // Does two jobs. While it is 0, the line being read is taken as the header. After that
            // it counts added rows and failed rows, and that count is used as the line number in
            // error messages. Rows dropped by continue are not counted.
            var c = 0;
            // Reset on every call. Maps each header text to its column index, and every field
            // lookup below goes through it.
            DictColumns = new Dictionary<string, int>();
            // Holds rows waiting for the next bulk insert. It is shared by all files, so rows
            // carry over when a file is left by the outer catch.
            var dataItemList = new List<IDataItem>();

            // The four connection values are decoded once with Profile.Base64Decode and then
            // reused for every BulkInsert2 created below.
            string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // When the folder does not exist, nothing is read and the empty list is returned.
            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                // Searches every subdirectory, so each matching file anywhere below the folder is
                // imported in turn.
                var addAufbereitungPfadList =
                    Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatableelsterauftraege.csv".ToLower(),
                        SearchOption.AllDirectories).ToList();

                if (addAufbereitungPfadList.Count > 0)
                {
                    foreach (var t in addAufbereitungPfadList)
                    {
                        try
                        {
                            // Starts true for each file and is ANDed with the result of every bulk
                            // insert for that file. One false result keeps the file on disk.
                            bool gespeichert = true;
                            var tEreignisPfad = t;
                            // Each entry is one line already split on ";" and read with code page
                            // 1252. Field values are later taken from it by the indexes stored in
                            // DictColumns.
                            var lZeilen_DataTableElsterAuftraege =
                                Faktoren.PrepareData(tEreignisPfad, new[] { ";" }, Encoding.GetEncoding(1252));

                            foreach (var tZeile_DataTableElsterAuftraege in lZeilen_DataTableElsterAuftraege)
                            {
                                // Created for every line, including the header line, which is
                                // never stored.
                                var tax_Elster = new TaxElster();
                                // c is never reset between files, so only the first line of the
                                // first file builds the column map. A later file's header line
                                // reaches the else branch, where its "MandantNr" text fails
                                // long.TryParse and the line is skipped.
                                if (c == 0)
                                {
                                    var index = 0;
                                    foreach (var tSpalten in tZeile_DataTableElsterAuftraege)
                                    {
                                        // When a header name appears twice, the first index wins,
                                        // because index still advances: "A;B;A" maps A to 0 and B
                                        // to 1.
                                        if (!DictColumns.ContainsKey(tSpalten))
                                            DictColumns.Add(tSpalten, index);
                                        index++;
                                    }

                                    c++;
                                }
                                else
                                {
                                    try
                                    {
                                        #region Abfrage der Feldwerte

                                        // MandantNr is required. A missing column or a value that
                                        // is not a long skips the row without counting it in c.
                                        if (DictColumns.TryGetValue("MandantNr", out var mandantNrIndex))
                                        {
                                            if (long.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var mandantNr1))
                                                tax_Elster.Mandant = mandantNr1;
                                            else
                                                continue;
                                        }
                                        else
                                        {
                                            continue;
                                        }


                                        // mandantNrIndex is reused as the index for every column
                                        // looked up from here on, whatever its name says.
                                        if (DictColumns.TryGetValue("Mandant", out mandantNrIndex))
                                        {
                                            // Every field has all double quotes removed before it
                                            // is parsed or stored, so "\"Meier\"" becomes Meier.
                                            tax_Elster.Name1 = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty);
                                            if (tax_Elster.Name1.Length > 255)
                                                tax_Elster.Name1 = Statics.Truncate(tax_Elster.Name1, 244);
                                        }

                                        // A value that cannot be parsed skips the whole row. If
                                        // the column is missing, the row keeps status 0 and the
                                        // label "unbekannt".
                                        if (DictColumns.TryGetValue("AuftragStatus", out mandantNrIndex))
                                        {
                                            if (int.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                            out var parseInt))
                                            {
                                                tax_Elster.AuftragStatus = parseInt;

                                                if (Enum.IsDefined(typeof(AuftragsstatusBezeichnung), tax_Elster.AuftragStatus))
                                                    tax_Elster.AuftragStatusBezeichnung =
                                                        Enum.GetName(typeof(AuftragsstatusBezeichnung), tax_Elster.AuftragStatus);
                                            }
                                            else
                                                continue;
                                        }

                                        // Same rule as AuftragStatus: unparsable text drops the
                                        // row, while a missing column keeps 0 and "unbekannt".
                                        if (DictColumns.TryGetValue("ProjektNr", out mandantNrIndex))
                                        {
                                            if (int.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                            out var parseInt))
                                            {
                                                tax_Elster.ProjektNr = parseInt;

                                                if (Enum.IsDefined(typeof(ProjektNrBezeichnung), tax_Elster.ProjektNr))
                                                    tax_Elster.ProjektBezeichnung =
                                                        Enum.GetName(typeof(ProjektNrBezeichnung), tax_Elster.ProjektNr);
                                            }
                                            else
                                                continue;
                                        }

                                        // Values longer than 255 characters are shortened with
                                        // Statics.Truncate. Betreff, Transferticket and
                                        // GeaendertVon get the same treatment.
                                        if (DictColumns.TryGetValue("AuftragsName", out mandantNrIndex))
                                        {
                                            tax_Elster.Auftragsname = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty);
                                            if (tax_Elster.Auftragsname.Length > 255)
                                                tax_Elster.Auftragsname = Statics.Truncate(tax_Elster.Auftragsname, 254);
                                        }

                                        // This block must run before the Zeitraum block, because
                                        // several Zeitraum cases copy AuftragsDatum.
                                        if (DictColumns.TryGetValue("AuftragsDatum", out mandantNrIndex))
                                        {
                                            if (DateTime.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseDateTime))
                                            {
                                                tax_Elster.AuftragsDatum = parseDateTime;
                                            }
                                            else
                                            {
                                                // Handles text that DateTime.TryParse rejects. For
                                                // example, "2016-00-00" has 10 characters and a
                                                // dash, splits into "2016" and "00", and month 00
                                                // becomes 12, which gives 1 December 2016.
                                                var dateString = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty); // 2016-00
                                                if (dateString.Length == 10 && dateString.Contains("-"))
                                                {
                                                    var parts = dateString.Split('-');
                                                    var year = parts[0];
                                                    var month = parts[1];
                                                    if (month.Equals("00")) month = "12";

                                                    var day = 1;
                                                    // If the year or month is not a valid number, the
                                                    // exception is swallowed and AuftragsDatum stays at
                                                    // its default of 1 January 0001.
                                                    try
                                                    {
                                                        tax_Elster.AuftragsDatum = new DateTime(Convert.ToInt32(year), Convert.ToInt32(month), day);
                                                    }
                                                    catch (Exception)
                                                    {
                                                        // ignored
                                                    }
                                                }
                                            }
                                        }

                                        // The raw text decides the period. Depending on its
                                        // length, ZeitraumValue is replaced by "Jahr", "Monat",
                                        // "Quartal" or "Unbekannt", and Zeitraum receives the
                                        // matching date.
                                        if (DictColumns.TryGetValue("Zeitraum", out mandantNrIndex))
                                        {
                                            tax_Elster.ZeitraumValue = tZeile_DataTableElsterAuftraege[mandantNrIndex]
                                                .Replace("\"", string.Empty);
                                            // Truncating to 10 characters happens before the
                                            // length tests, so text of 11 or more characters ends
                                            // up in the final else branch.
                                            if (tax_Elster.ZeitraumValue.Length > 10)
                                                tax_Elster.ZeitraumValue = Statics.Truncate(tax_Elster.ZeitraumValue, 10);

                                            // Four characters are read either as a full year or as
                                            // YYMM. Four characters that are not a number leave
                                            // both ZeitraumValue and Zeitraum untouched, because
                                            // the else below belongs to the inner if.
                                            if (tax_Elster.ZeitraumValue.Length == 4)
                                            {
                                                // A year above 2000 and not after the current year
                                                // becomes its last day: "2021" gives 31 December
                                                // 2021 and "Jahr".
                                                if (long.TryParse(tax_Elster.ZeitraumValue, out var parseLong))
                                                    if (parseLong > 2000 && parseLong <= Convert.ToInt64(DateTime.Now.Year))
                                                    {
                                                        tax_Elster.Zeitraum = new DateTime(Convert.ToInt32(parseLong), 12, 31);
                                                        tax_Elster.ZeitraumValue = "Jahr";
                                                    }
                                                    else if (parseLong == 0)
                                                    {
                                                        // "0000" takes the order date by passing
                                                        // AuftragsDatum through a ToString/TryParse round
                                                        // trip in the current culture.
                                                        if (DateTime.TryParse(tax_Elster.AuftragsDatum.ToString(), out var auftragsdatum))
                                                        {
                                                            tax_Elster.Zeitraum = auftragsdatum;
                                                            tax_Elster.ZeitraumValue = "Jahr";
                                                        }
                                                    }
                                                    else
                                                    {
                                                        // Other four-digit numbers are read as YYMM: "1903"
                                                        // gives year 2019, month 3 and its last day, which
                                                        // is 31 March 2019, labelled "Monat".
                                                        var zeitraumJahrString = tax_Elster.ZeitraumValue.Substring(0, 2);
                                                        var zeitraumMonatString = tax_Elster.ZeitraumValue.Substring(2, 2);
                                                        // A month above 12, such as in "1942", falls back to
                                                        // AuftragsDatum with "Quartal". "1900" passes this
                                                        // test, but DaysInMonth throws for month 0; the
                                                        // catch then leaves Zeitraum at its default and
                                                        // ZeitraumValue at "1900".
                                                        if (Convert.ToInt32(zeitraumMonatString) <= 12)
                                                            try
                                                            {
                                                                var zeitraumJahrInt = 2000 + Convert.ToInt32(zeitraumJahrString);
                                                                var zeitraumMonatInt = Convert.ToInt32(zeitraumMonatString);
                                                                var tagImMonat = DateTime.DaysInMonth(zeitraumJahrInt, zeitraumMonatInt);
                                                                tax_Elster.Zeitraum = new DateTime(zeitraumJahrInt, zeitraumMonatInt, tagImMonat);
                                                                tax_Elster.ZeitraumValue = "Monat";
                                                            }
                                                            catch (Exception)
                                                            {
                                                                // ignored
                                                            }
                                                        else
                                                        {
                                                            if (DateTime.TryParse(tax_Elster.AuftragsDatum.ToString(), out var auftragsdatum))
                                                            {
                                                                tax_Elster.Zeitraum = auftragsdatum;
                                                                tax_Elster.ZeitraumValue = "Quartal";
                                                            }
                                                        }
                                                    }
                                            }
                                            else if (tax_Elster.ZeitraumValue.Length == 8)
                                            {
                                                // Eight characters are read as YYYYMMDD, but the day
                                                // digits are ignored: "20210315" gives 31 March
                                                // 2021, labelled "Unbekannt". An invalid month is
                                                // swallowed by the catch.
                                                var zeitraumJahrString = tax_Elster.ZeitraumValue.Substring(0, 4);
                                                var zeitraumMonatString = tax_Elster.ZeitraumValue.Substring(4, 2);
                                                try
                                                {
                                                    var zeitraumJahrInt = Convert.ToInt32(zeitraumJahrString);
                                                    var zeitraumMonatInt = Convert.ToInt32(zeitraumMonatString);
                                                    var tagImMonat = DateTime.DaysInMonth(zeitraumJahrInt, zeitraumMonatInt);
                                                    tax_Elster.Zeitraum = new DateTime(zeitraumJahrInt, zeitraumMonatInt, tagImMonat);
                                                    tax_Elster.ZeitraumValue = "Unbekannt";
                                                }
                                                catch (Exception)
                                                {
                                                    // ignored
                                                }
                                            }
                                            else
                                            {
                                                // Any other length, including an empty field, copies
                                                // the order date and sets "Unbekannt".
                                                if (DateTime.TryParse(tax_Elster.AuftragsDatum.ToString(), out var auftragsdatum))
                                                {
                                                    tax_Elster.Zeitraum = auftragsdatum;
                                                    tax_Elster.ZeitraumValue = "Unbekannt";
                                                }
                                            }
                                        }

                                        // Unlike AuftragStatus and ProjektNr, unparsable text here
                                        // does not drop the row. UnterfallArt then stays 0 and the
                                        // label stays "unbekannt".
                                        if (DictColumns.TryGetValue("Unterfallart", out mandantNrIndex))
                                        {
                                            if (int.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseInt))
                                            {
                                                tax_Elster.UnterfallArt = parseInt;

                                                // The IsDefined check comes first, so
                                                // GetEnumDescription never returns null here: 13
                                                // gives "34A" and 51 gives "UStVA".
                                                if (Enum.IsDefined(typeof(UnterfallArtNrBezeichnung), tax_Elster.UnterfallArt))
                                                    tax_Elster.UnterfallArtBezeichnung = GetEnumDescription<UnterfallArtNrBezeichnung>(tax_Elster.UnterfallArt);
                                            }
                                        }

                                        if (DictColumns.TryGetValue("Gesamtbetrag", out mandantNrIndex))
                                        {
                                            // Parsed with the current culture. When parsing fails,
                                            // Gesamtbetrag stays 0.
                                            if (double.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseDouble))
                                            {
                                                tax_Elster.Gesamtbetrag = parseDouble;
                                            }
                                        }

                                        if (DictColumns.TryGetValue("Transferticket", out mandantNrIndex))
                                        {
                                            tax_Elster.Transferticket = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty);
                                            if (tax_Elster.Transferticket.Length > 255)
                                                tax_Elster.Transferticket = Statics.Truncate(tax_Elster.Transferticket, 254);
                                        }

                                        if (DictColumns.TryGetValue("Betreff", out mandantNrIndex))
                                        {
                                            tax_Elster.Betreff = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty);
                                            if (tax_Elster.Betreff.Length > 255)
                                                tax_Elster.Betreff = Statics.Truncate(tax_Elster.Betreff, 254);
                                        }

                                        if (DictColumns.TryGetValue("GeaendertAm", out mandantNrIndex))
                                        {
                                            if (DateTime.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseDateTime))
                                            {
                                                tax_Elster.GeaendertAm = parseDateTime;
                                                // A parsed date in the year 1753 or earlier is
                                                // replaced by 30 December 1899. If the column is
                                                // missing or the text cannot be parsed, the default
                                                // of 1 January 0001 remains. The two date fields
                                                // below follow the same rule.
                                                if (tax_Elster.GeaendertAm.Year <= 1753)
                                                {
                                                    tax_Elster.GeaendertAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }

                                        if (DictColumns.TryGetValue("GeaendertVon", out mandantNrIndex))
                                        {
                                            tax_Elster.GeaendertVon = tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty);
                                            if (tax_Elster.GeaendertVon.Length > 255)
                                                tax_Elster.GeaendertVon = Statics.Truncate(tax_Elster.GeaendertVon, 254);
                                        }

                                        if (DictColumns.TryGetValue("DatenuebermittlungAm", out mandantNrIndex))
                                        {
                                            if (DateTime.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseDateTime))
                                            {
                                                tax_Elster.DatenuebermittlungAm = parseDateTime;
                                                if (tax_Elster.DatenuebermittlungAm.Year <= 1753)
                                                {
                                                    tax_Elster.DatenuebermittlungAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }

                                        if (DictColumns.TryGetValue("ArchiviertAm", out mandantNrIndex))
                                        {
                                            if (DateTime.TryParse(tZeile_DataTableElsterAuftraege[mandantNrIndex].Replace("\"", string.Empty),
                                                out var parseDateTime))
                                            {
                                                tax_Elster.ArchiviertAm = parseDateTime;
                                                if (tax_Elster.ArchiviertAm.Year <= 1753)
                                                {
                                                    tax_Elster.ArchiviertAm = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }

                                        #region Infospalten

                                        // These columns come from the configuration rather than
                                        // the file, so every row of a run carries the same OrgId
                                        // and OrgIdName.
                                        tax_Elster.OrgId = faktoren.OrgId;
                                        tax_Elster.OrgIdName = faktoren.OrgIdName;
                                        // Combines the organisation name and the client number,
                                        // for example "ABC" and 1001 give "ABC_1001". Nr_Name1
                                        // gives "1001 - " followed by Name1, which is empty when
                                        // there is no Mandant column.
                                        tax_Elster.MandantId = string.Concat(faktoren.OrgIdName, "_", tax_Elster.Mandant);
                                        tax_Elster.Nr_Name1 = $"{tax_Elster.Mandant} - {tax_Elster.Name1}";

                                        #endregion

                                        #endregion

                                        if (dataItemList != null)
                                        {
                                            dataItemList.Add(tax_Elster);
                                            // Anzahl der schon eingefügten Zeilen mitzählen!
                                            c++;

                                            // The test is greater than, so a flush happens when
                                            // the 50001st row is added.
                                            if (dataItemList.Count > 50000)
                                            {
                                                var bulkInsert =
                                                    new BulkInsert2()
                                                    {
                                                        database = sqlDbo,
                                                        user = sqlUser,
                                                        password = sqlPassword,
                                                        server = sqlServer
                                                    };
                                                // A failed batch makes gespeichert false for the
                                                // rest of this file, even if later batches succeed.
                                                gespeichert &= bulkInsert
                                                    .BulkInsert_To_SqlDatabase(dataItemList, nameof(TaxElster));

                                                // The flushed list is dropped and a collection is
                                                // forced before the next batch is collected.
                                                dataItemList.TrimExcess();
                                                dataItemList.Clear();
                                                dataItemList = null;

                                                GC.Collect();
                                                GC.WaitForPendingFinalizers();

                                                // add a new bulk
                                                dataItemList = new List<IDataItem>();
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // A row that throws is not added. The message shows c
                                        // before the increment, the log shows it after, and
                                        // reading continues with the next line.
                                        if (Statics.ApplicationRunOnpremise)
                                            MessageBox.Show(ex.Message + " in Zeile" + c, "datatableelsterauftraege");
                                        c++;
                                        ErrorLogger.Log("Fehler in Zeile: " + c + ": ", ex, "Get_Tax_Elster");
                                    }
                                }
                            }

                            // Rows still waiting are written before the file is deleted.
                            if (dataItemList.Count > 0)
                            {
                                var bulkInsert = new BulkInsert2()
                                {
                                    database = sqlDbo,
                                    user = sqlUser,
                                    password = sqlPassword,
                                    server = sqlServer
                                };
                                // Its result also decides whether the file is deleted below.
                                gespeichert &= bulkInsert
                                    .BulkInsert_To_SqlDatabase(dataItemList, nameof(TaxElster));
                                // Leaves an empty buffer behind, so the block after the file loop
                                // only finds rows when a file ended in the outer catch.
                                dataItemList = new List<IDataItem>();
                            }

                            // delete old file
                            if (gespeichert && File.Exists(t))
                            {
                                // Runs only when every bulk insert for this file reported success.
                                // A failed delete is reported only when
                                // Statics.ApplicationRunOnpremise is set.
                                try
                                {
                                    File.Delete(t);
                                }
                                catch (Exception ex)
                                {
                                    if (Statics.ApplicationRunOnpremise)
                                        MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                }
                            }

                            var directory = Path.GetDirectoryName(t);
                            // Builds the companion name in the same folder, for example
                            // "datatableelsterauftraege.csv" becomes
                            // "datatableelsterauftraege-konvertiert.csv".
                            var konvertiertDateiname = $"{new FileInfo(tEreignisPfad).Name.Replace(".csv", string.Empty)}-konvertiert.csv";

                            if (File.Exists(Path.Combine(directory, konvertiertDateiname)))
                            {
                                try
                                {
                                    // This deletion does not depend on gespeichert, and its error
                                    // box is shown without the on-premise check.
                                    File.Delete(Path.Combine(directory, konvertiertDateiname));
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any exception in this file skips its final flush and deletion. Rows
                            // already buffered stay in dataItemList and are written with the next
                            // file's batch or by the block after the loop, while the file stays on
                            // disk.
                            if (Statics.ApplicationRunOnpremise)
                                MessageBox.Show(ex.Message + " in Zeile" + c, "datatableelsterauftraege");
                            c++;
                            ErrorLogger.Log("Fehler in Zeile: " + c + ": ", ex, "Get_Tax_Elster");
                        }
                    }
                }
            }

            #region ReaminingEntries
            // Writes rows still waiting after all files, left when reading a file stopped early.
            if (dataItemList != null)
            {
                // Its bulk insert result is not kept, because no file deletion depends on it any
                // more.
                if (dataItemList.Count > 0)
                {
                    var bulkInsert =
                                                    new BulkInsert2()
                    {
                        database = sqlDbo,
                        user = sqlUser,
                        password = sqlPassword,
                        server = sqlServer
                    };
                    bulkInsert
                        .BulkInsert_To_SqlDatabase(dataItemList, nameof(TaxElster));
                    dataItemList.TrimExcess();
                    dataItemList.Clear();
                    dataItemList = null;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                }
            }
            #endregion

            return dataItemList;
        }

        /// <summary>
        /// Gibt den Descriptor (attribut: description) eines Enumerators anhand des Wertes (normalerweise 
        /// eine Integer Wert) zurück.
        /// </summary>
        /// <typeparam name="T">Enum Type</typeparam>
        /// <param name="value">Integer value of the enum element</param>
        /// <returns>Returns the description of the enum element, or its name if it has none</returns>
        public static string GetEnumDescription<T>(int value)
        {
            // Works for any type argument, but the lookup only makes sense for enums, since
            // Enum.IsDefined throws when T is not an enum.
            var type = typeof(T);
            // Undefined values return null instead of a name.
            if (!Enum.IsDefined(type, value)) return null;
            // Get the enum name
            var name = Enum.GetName(type, value);
            // The member name is used to find its field, because attributes are attached to enum
            // fields and not to values.
            var field = type.GetField(name);
            var attribute =
                Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute)) as DescriptionAttribute;
            var result = attribute?.Description;
            // Members without a Description fall back to their name, so ESt gives "ESt" and
            // Fall_34A gives "34A".
            result = result ?? name;
            return result;
        }
    }
}
