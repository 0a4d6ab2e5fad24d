/*
 * Reads every datacubefirmenstamm.txt found below the configured data folder and writes each data
 * row as one record into the StammMandant table. Get_Mandantenstamm walks the files and builds a
 * header-name-to-index map from each file's first row. For each data row it fills a fresh
 * MandantenStamm, normalises the two mandate dates, derives their parts and ages, and passes the
 * record to InsertOrUpdateStammMandant. That method opens its own connection, counts rows with the
 * same MandantId and runs either an UPDATE or an INSERT. Dict is the only state shared across
 * rows, and it must be filled from the header before any data row is read.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// One record of the client master table. A single instance also acts as the reader:
    /// Get_Mandantenstamm creates a fresh instance per data row and hands each to
    /// InsertOrUpdateStammMandant.
    /// </summary>
    public class MandantenStamm : IDataDALTETEC
    {
        // Customer Information
        public string MandantGuid { get; private set; } = string.Empty;
        /// <summary>
        /// Set only when the Mandant column parses as an integer. Otherwise it stays 0 and the
        /// record is still written, keyed as OrgIdName + "_0". Two such rows from one organisation
        /// share that key, so the later one updates the earlier.
        /// </summary>
        public int Mandant { get; private set; }
        public string PlzPostfach { get; private set; } = string.Empty;
        public string Name1 { get; private set; } = string.Empty;
        public string Name2 { get; private set; } = string.Empty;
        public string KURZBEZ { get; private set; } = string.Empty;
        public string Strasse { get; private set; } = string.Empty;
        public string Plz { get; private set; } = string.Empty;
        public string Ort { get; private set; } = string.Empty;
        public string Land { get; private set; } = string.Empty;
        public string Postfach { get; private set; } = string.Empty;
        public string PlzGross { get; private set; } = string.Empty;
        public string Tel1Nr { get; private set; } = string.Empty;
        public string Tel2Nr { get; private set; } = string.Empty;
        public string Fax { get; private set; } = string.Empty;
        public string Mobil { get; private set; } = string.Empty;
        public string Email { get; private set; } = string.Empty;
        public string Url { get; private set; } = string.Empty;
        public string UnternehmensGegenstand { get; private set; } = string.Empty;
        public string Rechtsform { get; private set; } = string.Empty;
        public string FinanzamtNr { get; private set; } = string.Empty;
        public string FinanzamtName { get; private set; } = string.Empty;
        public string Steuernummer { get; private set; } = string.Empty;
        public string Kontenrahmen { get; private set; } = string.Empty;
        public string Hauswaehrung { get; private set; } = string.Empty;
        public string Versteuerung { get; private set; } = string.Empty;
        /// <summary>
        /// The Has_ flags hold the text values "Ja" or "Nein". They are only written on insert, so
        /// these defaults become the stored values for new rows. An update leaves the stored flags
        /// untouched.
        /// </summary>
        public string Has_Finanzbuchhaltung { get; private set; } = "Nein";
        public string Has_Anlagenbuchhaltung { get; private set; } = "Nein";
        /// <summary>
        /// This is the only flag that defaults to "Ja", because every record read here comes from a
        /// payroll export.
        /// </summary>
        public string Has_Lohn { get; private set; } = "Ja";
        public string Has_Kanzlei { get; private set; } = "Nein";
        public string Has_Banking { get; private set; } = "Nein";
        public string Has_Import { get; private set; } = "Nein";
        public string Has_Automatik { get; private set; } = "Nein";
        public string Has_SBA { get; private set; } = "Nein";
        public string Has_Rechnungseingangsbuch { get; private set; } = "Nein";
        public string Has_SMART_Connect { get; private set; } = "Nein";
        public string Has_Dauerbuchen { get; private set; } = "Nein";
        public string Has_Zahlungsverkehr { get; private set; } = "Nein";
        public string Has_BuchungsbelegLohn { get; private set; } = "Nein";
        public string Has_Kost1 { get; private set; } = "Nein";
        public string Has_Kost2 { get; private set; } = "Nein";
        public string Has_OnlineId { get; private set; } = "Nein";
        /// <summary>
        /// Ap_Haupt_Name is the only contact field the reader fills. The other Ap_ names keep their
        /// empty default and reach the database as empty strings.
        /// </summary>
        public string Ap_Haupt_Name { get; private set; } = string.Empty;
        public string Ap_Haupt_Nachname { get; private set; } = string.Empty;
        public string Ap_Haupt_Vorname { get; private set; } = string.Empty;
        public string Ap_Fibu_Name { get; private set; } = string.Empty;
        public string Ap_Fibu_Nachname { get; private set; } = string.Empty;
        public string Ap_Fibu_Vorname { get; private set; } = string.Empty;
        public string Ap_Lohn_Name { get; private set; } = string.Empty;
        public string Ap_Lohn_Nachname { get; private set; } = string.Empty;
        public string Ap_Lohn_Vorname { get; private set; } = string.Empty;
        public string Ap_Bilanz_Name { get; private set; } = string.Empty;
        public string Ap_Bilanz_Nachname { get; private set; } = string.Empty;
        public string Ap_Bilanz_Vorname { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Name { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernBetrieb_Vorname { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Name { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Nachname { get; private set; } = string.Empty;
        public string Ap_SteuernPrivat_Vorname { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSteuern_Vorname { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Name { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Nachname { get; private set; } = string.Empty;
        public string Ap_BeratungSonstige_Vorname { get; private set; } = string.Empty;
        public string Branche { get; private set; } = string.Empty;
        public string BranchenId { get; private set; } = string.Empty;

        // Extendet Stammdaten
        public string PName1 { get; private set; } = string.Empty;
        public string PName2 { get; private set; } = string.Empty;
        /// <summary>
        /// 1899-12-30 is the placeholder for "no date". The _Jahr, _Monat and _Tag columns derive
        /// from it and then read 1899, 12 and 30.
        /// </summary>
        public DateTime PDoB { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Computed from PDoB on every read rather than stored, so setting PDoB is enough to keep
        /// the three parts in step with it.
        /// </summary>
        public int PDoB_Jahr => PDoB.Year;
        public int PDoB_Monat => PDoB.Month;
        public int PDoB_Tag => PDoB.Day;
        public int PDoB_Alter { get; private set; }
        public string PStrasse { get; private set; } = string.Empty;
        public string PPlz { get; private set; } = string.Empty;
        public string POrt { get; private set; } = string.Empty;
        public string PLand { get; private set; } = string.Empty;
        public string PPlzPostfach { get; private set; } = string.Empty;
        public string PPostfach { get; private set; } = string.Empty;
        public string PPlzGross { get; private set; } = string.Empty;
        public string PTel1Nr { get; private set; } = string.Empty;
        public string PTel2Nr { get; private set; } = string.Empty;
        public string PFax { get; private set; } = string.Empty;
        public string PMobil { get; private set; } = string.Empty;
        public string PEmail { get; private set; } = string.Empty;
        public string PUrl { get; private set; } = string.Empty;
        
        // MandantenStamm alter
        public int IsPrivat { get; private set; }
        public int IsFirma { get; private set; }
        public int IsPrivatMitFirma { get; private set; }
        public string TypMandant { get; private set; } = string.Empty;
        /// <summary>
        /// Set from the IsAktiv column when its text parses as an integer. Other text, or a missing
        /// column, leaves 0.
        /// </summary>
        public int IsAktiv { get; private set; }
        /// <summary>
        /// Stays at the 1899-12-30 placeholder unless a MandatBeginnAm value parses and falls after
        /// 1753.
        /// </summary>
        public DateTime MandatBeginnAm { get; private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Read from MandatBeginnAm on each access, so assigning the parsed date is enough for the
        /// _Jahr, _Monat and _Tag parameters sent to the database.
        /// </summary>
        public int MandatBeginnAm_Jahr => MandatBeginnAm.Year;
        public int MandatBeginnAm_Monat => MandatBeginnAm.Month;
        public int MandatBeginnAm_Tag => MandatBeginnAm.Day;
        /// <summary>
        /// Whole calendar years between the start year and the current year, 0 while MandatBeginnAm
        /// is the placeholder. Months and days are not counted.
        /// </summary>
        public int MandatBeginnAm_Alter { get; private set; }
        /// <summary>
        /// Stays at the 1899-12-30 placeholder when the file gives no usable end date. In that case
        /// MandatEndetAm_Alter is 0.
        /// </summary>
        public DateTime MandatEndetAm { get;private set; } = new DateTime(1899, 12, 30);
        /// <summary>
        /// Read from MandatEndetAm on each access. Once the reader has reset the date to the
        /// placeholder, these report the placeholder's parts.
        /// </summary>
        public int MandatEndetAm_Jahr => MandatEndetAm.Year;
        public int MandatEndetAm_Monat => MandatEndetAm.Month;
        public int MandatEndetAm_Tag => MandatEndetAm.Day;
        /// <summary>
        /// Current year minus end year. An end date anywhere in the previous year gives 1, and an
        /// end year after the current one gives a negative value, because nothing clamps it.
        /// </summary>
        public int MandatEndetAm_Alter { get; private set; }

        /// <summary>
        /// OrgId and OrgIdName are copied unchanged from the Faktoren settings for each row, so
        /// every record written in one run carries the same organisation.
        /// </summary>
        public string OrgId { get; private set; }
        /// <summary>
        /// Forms the prefix of MandantId. Changing it between runs writes the same clients under
        /// new keys instead of updating their earlier rows.
        /// </summary>
        public string OrgIdName { get; private set; }
        /// <summary>
        /// The database key for the upsert. It has the form OrgIdName + "_" + Mandant, for example
        /// "Nord_42", so equal client numbers under different organisations stay distinct.
        /// </summary>
        public string MandantId { get; private set; }

        /// <summary>
        /// Display text "&lt;Mandant&gt; - &lt;Name1&gt;", for example "42 - Muster".
        /// </summary>
        public string Nr_Name1 { get;private set; }
        /// <summary>
        /// Built like Nr_Name1, but from KURZBEZ after its Name1 fallback. For example, Mandant 42
        /// with an empty KURZBEZ and Name1 "Muster" gives "42 - Muster".
        /// </summary>
        public string Nr_KurzBez { get; private set; }

        /// <summary>
        /// The initial DateTime.Now is taken when the instance is built. The reader overwrites it
        /// just before the write, so the stored value is the processing time of that row.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Maps each header name of the current file to its column index. It is rebuilt for every
        /// file, because column order may differ between exports.
        /// </summary>
        private Dictionary<string, int> Dict { get; set; }

        /// <summary>
        /// Finds every datacubefirmenstamm.txt under the data folder, including subfolders. Each
        /// data row is written straight to the database as it is read. The first row of each file
        /// must be the header.
        /// </summary>
        public List<IDataDALTETEC> Get_Mandantenstamm(FactoryDALTETEC factoryDALTETEC, Parameter.Faktoren faktoren)
        {
            // The reader writes each record to the database itself. Nothing is added to this list
            // in this method, so each return path hands back an empty list.
            List<IDataDALTETEC> list = new List<IDataDALTETEC>();
            // Row counter within the current file, where 0 marks the header row. It is raised only
            // once, after the header, so any value above 0 means a data row.
            int zeile = 0;
            // Created once per call. The file loop clears it before each file instead of
            // allocating a new one.
            Dict = new Dictionary<string, int>();
            var server = Profile.Base64Decode(faktoren.SqlServer);
            var dbo = Profile.Base64Decode(faktoren.SqlDbo);
            var user = Profile.Base64Decode(faktoren.SqlUser);
            var pass = Profile.Base64Decode(faktoren.SqlPassword);

            // Stays empty unless a matching file is found. All matching paths at any depth are
            // collected before the first file is opened.
            List<string> paths = new List<string>();
            try
            {
                // A missing data folder is not treated as an error. The method returns the empty
                // list without logging or showing anything.
                if (Directory.Exists(faktoren.Path_DaltetecLohn_Data))
                {
                    // This path serves only the quick test for a top-level file. The files
                    // actually processed come from the recursive enumeration that follows.
                    var path = Path.Combine(faktoren.Path_DaltetecLohn_Data, "datacubefirmenstamm.txt");
                    if (File.Exists(path) || Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubefirmenstamm.txt", SearchOption.AllDirectories).Any())
                    {
                        // Enumeration starts when a file of that name exists in the top folder or
                        // in any of its subfolders.
                        paths = Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubefirmenstamm.txt", SearchOption.AllDirectories).ToList();
                        if (paths.Count > 0)
                        {
                            // Files are processed in the order the enumeration returns them. When
                            // two files contain the same MandantId, the one processed later wins,
                            // because its write updates the row the first one created.
                            foreach (string pathItem in paths)
                            {
                                // Resetting here makes the first row of every file count as its
                                // header, not just the first row of the first file.
                                zeile = 0;
                                // Clearing per file means a column that only an earlier file had
                                // is not looked up for rows of a later file.
                                Dict.Clear();
                                // This try sits inside the file loop. An exception from reading,
                                // from handling a row or from the database write is therefore
                                // handled per file, not for the whole run.
                                try
                                {
                                    // Fields are split on ";" and decoded as Windows-1252.
                                    foreach (string[] daten in Faktoren.PrepareData(pathItem, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252)))
                                    {
                                        // A new instance per row, so values from one row never
                                        // carry over into the next.
                                        MandantenStamm daten2 = new MandantenStamm();
                                        // The first row of each file goes into this branch and
                                        // produces no record.
                                        if (zeile == 0)
                                        {
                                            // Column position of the current header cell, later
                                            // used as daten[colIndex]. Header cells are stored as
                                            // PrepareData returns them, without the quote
                                            // stripping that data cells get below.
                                            int count = 0;
                                            foreach (var item in daten)
                                            {
                                                // If a header name appears twice, the first column
                                                // wins. count still advances, so the later names
                                                // keep their true indices.
                                                if (!Dict.ContainsKey(item))
                                                {
                                                    Dict.Add(item, count);
                                                }
                                                count++;
                                            }
                                            // After this, zeile stays at 1 for the rest of the
                                            // file, so every later row takes the data branch.
                                            zeile++;
                                        }
                                        else
                                        {
                                            // Kunden Informationen
                                            if (Dict.TryGetValue("Mandant", out var colIndex))
                                            {
                                                // Every field has its double quotes stripped,
                                                // because the export wraps text fields in quotes.
                                                if (Int32.TryParse(daten[colIndex].Replace("\"", string.Empty), out int mandant)) daten2.Mandant = mandant;
                                                // Only files whose header has a Mandant column get
                                                // here. Without that column, no row of the file is
                                                // written. Each lookup below is optional, so a
                                                // missing column leaves that property at its
                                                // default. A data row with fewer fields than the
                                                // header makes daten[colIndex] throw, which ends the
                                                // current file at that row.
                                                if (Dict.TryGetValue("IsAktiv", out colIndex)) if (Int32.TryParse(daten[colIndex].Replace("\"", string.Empty), out int aktiv)) daten2.IsAktiv = aktiv;
                                                // Name1 must be set before the KURZBEZ block,
                                                // because the fallback there copies this row's
                                                // Name1. An empty KURZBEZ with Name1 "Muster"
                                                // becomes "Muster".
                                                if (Dict.TryGetValue("Name1", out colIndex)) daten2.Name1 = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Name2", out colIndex)) daten2.Name2 = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("KURZBEZ", out colIndex))
                                                {
                                                    daten2.KURZBEZ = daten[colIndex].Replace("\"", string.Empty);
                                                    // When the short name is empty, Name1 is used
                                                    // instead. This applies only when the KURZBEZ column
                                                    // exists at all.
                                                    if (String.IsNullOrEmpty(daten2.KURZBEZ)) daten2.KURZBEZ = daten2.Name1;
                                                }
                                                if (Dict.TryGetValue("Strasse", out colIndex)) daten2.Strasse = daten[colIndex].Replace("\"", string.Empty);
                                                // Postal codes stay text, so leading zeros survive:
                                                // "0123" is stored as "0123".
                                                if (Dict.TryGetValue("Plz", out colIndex)) daten2.Plz = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Ort", out colIndex)) daten2.Ort = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Land", out colIndex)) daten2.Land = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Postfach", out colIndex)) daten2.Postfach = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("PlzGross", out colIndex)) daten2.PlzGross = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Tel1Nr", out colIndex)) daten2.Tel1Nr = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Email", out colIndex)) daten2.Email = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("Rechtsform", out colIndex)) daten2.Rechtsform = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("FinanzamtNr", out colIndex)) daten2.FinanzamtNr = daten[colIndex].Replace("\"", string.Empty);
                                                if (Dict.TryGetValue("FinanzamtName", out colIndex)) daten2.FinanzamtName = daten[colIndex].Replace("\"", string.Empty);
                                                // Only quotes are removed, so any separators such as
                                                // slashes or spaces are stored exactly as they
                                                // appear in the file.
                                                if (Dict.TryGetValue("Steuernummer", out colIndex)) daten2.Steuernummer = daten[colIndex].Replace("\"", string.Empty);
                                                // Columns such as Tel2Nr, Fax, Url or the other Ap_
                                                // names are not looked up. They keep their defaults
                                                // even when the file has a column of that name.
                                                if (Dict.TryGetValue("Ap_Haupt_Name", out colIndex)) daten2.Ap_Haupt_Name = daten[colIndex].Replace("\"", string.Empty);
                                                // Extended Infos
                                                if(Dict.TryGetValue("MandatBeginnAm", out colIndex))
                                                {
                                                    // Quotes are removed before the dot check, so a
                                                    // quoted "03.2015" is tested and split as 03.2015.
                                                    var wert = daten[colIndex].Replace("\"", string.Empty);
                                                    // A value is expected as month.year. A value without
                                                    // a dot is ignored and the placeholder remains.
                                                    if(!String.IsNullOrEmpty(wert) && wert.Contains('.'))
                                                    {
                                                        // The Contains('.') test above guarantees at least
                                                        // two parts, so teile[1] always exists. For "12." it
                                                        // is an empty string.
                                                        var teile = wert.Split(new char[] { '.' });
                                                        // Day 1 is prefixed, so "03.2015" becomes
                                                        // "1.03.2015". It is then parsed as a German date,
                                                        // which gives the first of March. Only the first two
                                                        // dot-separated parts are used.
                                                        string monat = teile[0];
                                                        string jahr = teile[1];
                                                        // The de-DE culture fixes the order day.month.year
                                                        // whatever the machine's culture is. If parsing
                                                        // fails, MandatBeginnAm keeps its current value,
                                                        // which for a new instance is the placeholder.
                                                        if(DateTime.TryParse("1." + monat + "." + jahr, System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime datum))
                                                        {
                                                            daten2.MandatBeginnAm = datum;
                                                        }
                                                    }
                                                }
                                                // A missing MandatEndetAm column leaves the
                                                // placeholder, which the age step below turns into
                                                // an age of 0.
                                                if (Dict.TryGetValue("MandatEndetAm", out colIndex))
                                                {
                                                    var wert = daten[colIndex].Replace("\"", string.Empty);
                                                    // Same month.year handling as MandatBeginnAm.
                                                    if (!String.IsNullOrEmpty(wert) && wert.Contains('.'))
                                                    {
                                                        var teile = wert.Split(new char[] { '.' });
                                                        string monat = teile[0];
                                                        string jahr = teile[1];
                                                        if (DateTime.TryParse("1." + monat + "." + jahr, System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime datum))
                                                        {
                                                            // Only a successful parse replaces the placeholder.
                                                            // The range checks that follow may still reset the
                                                            // value.
                                                            daten2.MandatEndetAm = datum;
                                                        }
                                                    }
                                                }
                                                // Ungültige Daten ersetzten!
                                                if (daten2.MandatBeginnAm.Year <= 1753) daten2.MandatBeginnAm = new DateTime(1899, 12, 30);
                                                // Together with the line above, any year of 1753 or
                                                // earlier becomes the placeholder, so a parsed year
                                                // of 1700 is replaced. AddWithValue sends a DateTime
                                                // as SqlDbType.DateTime, whose range begins in 1753.
                                                if (daten2.MandatEndetAm.Year <= 1753) daten2.MandatEndetAm = new DateTime(1899, 12, 30);

                                                // Altersberechnung: a start year of 1899 or earlier
                                                // means no start date, and the age is 0.
                                                daten2.MandatBeginnAm_Alter = daten2.MandatBeginnAm.Year <= 1899 ? 0 : DateTime.Now.Year - daten2.MandatBeginnAm.Year;
                                                // An end year of 1899 or earlier means the client
                                                // has no end date. The age is forced to 0 and the
                                                // date is set back to the exact placeholder.
                                                if (daten2.MandatEndetAm.Year <= 1899)
                                                {
                                                    // End years from 1754 to 1899 pass the 1753 check
                                                    // but are treated here like the placeholder. The
                                                    // start date gets no such reset: a start year in
                                                    // that range is kept as parsed, and only its age
                                                    // becomes 0.
                                                    daten2.MandatEndetAm_Alter = 0;
                                                    daten2.MandatEndetAm = new DateTime(1899, 12, 30);
                                                }
                                                else
                                                {
                                                    // Counts calendar years only. An end date in the
                                                    // current year gives 0, whatever its month.
                                                    daten2.MandatEndetAm_Alter = DateTime.Now.Year - daten2.MandatEndetAm.Year;
                                                }
                                                // OrgId setzten
                                                daten2.OrgId = faktoren.OrgId;
                                                daten2.OrgIdName = faktoren.OrgIdName;
                                                // Mandant is written as plain integer text without
                                                // padding. Client 7 under OrgIdName "Nord" becomes
                                                // "Nord_7", and a failed Mandant parse yields
                                                // "Nord_0".
                                                daten2.MandantId = faktoren.OrgIdName + "_" + daten2.Mandant;
                                                // Uses the quote-stripped Name1. Without a Name1
                                                // column the text ends after the separator, for
                                                // example "42 - ".
                                                daten2.Nr_Name1 = $"{daten2.Mandant} - {daten2.Name1}";
                                                // Right after this the record is written. An
                                                // exception from the write leaves through the
                                                // per-file catch, so the rest of the current file is
                                                // skipped.
                                                daten2.Nr_KurzBez = $"{daten2.Mandant} - {daten2.KURZBEZ}";
                                                // Each record gets the time it was processed, so
                                                // rows from one run differ by milliseconds.
                                                daten2.Exportdatum = DateTime.Now;
                                                // One database round trip per row, with its own
                                                // connection.
                                                InsertOrUpdateStammMandant(daten2, faktoren);
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An error stops the rest of this file only. The loop
                                    // continues with the next file after the message box is
                                    // closed.
                                    MessageBox.Show(ex.Message, "MandantenStamm");
                                }
                            }
                        }
                    }
                }
                else
                {
                    return list;
                }
            }
            catch (Exception ex)
            {
                // Reached for errors outside the handling of a single file, such as a folder that
                // cannot be enumerated. The error is logged and no message box is shown.
                ErrorLogger.Log("MandantenStamm", ex);
                return list;
            }

            return list;
        }
        /// <summary>
        /// Writes one record, keyed on MandantId: existing rows are updated and missing ones
        /// inserted. If the connection cannot be opened, nothing is written and no error is raised.
        /// </summary>
        internal void InsertOrUpdateStammMandant(MandantenStamm stammMandant,
                Parameter.Faktoren faktoren)
        {
            // The connection settings are decoded again on each call, because every record builds
            // its own connection.
            var server = Profile.Base64Decode(faktoren.SqlServer);
            var dbo = Profile.Base64Decode(faktoren.SqlDbo);
            var user = Profile.Base64Decode(faktoren.SqlUser);
            var pass = Profile.Base64Decode(faktoren.SqlPassword);

            // The out flag, not an exception, tells whether the connection is usable. The using
            // block disposes the connection when this record is done, so each row opens and closes
            // one connection.
            using (SqlConnection connection = Sql_Helper.ErstelleVerbindung_Datenbank(server, dbo, user, pass, out bool succes))
            {
                // When succes is false, the method returns without writing or reporting anything,
                // and the reader goes on with the next row.
                if (succes)
                {
                    // Prüfe, ob bereits ein Eintrag mit dieser MandantId existiert
                    using (SqlCommand checkCommand = new SqlCommand("SELECT COUNT(*) FROM StammMandant WHERE MandantId = @MandantId", connection))
                    {
                        // The key is compared as a whole string, so equal client numbers under
                        // different OrgIdName values never match.
                        checkCommand.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                        // COUNT(*) returns an int in SQL Server, so this cast matches the scalar
                        // type.
                        int count = (int)checkCommand.ExecuteScalar();
                        // A count of two or more also takes this branch, and the UPDATE then
                        // rewrites every row with this MandantId. With no match, the INSERT branch
                        // adds the row together with its Has_ flags.
                        if (count > 0)
                        {
                            // Update des vorhandenen Eintrags
                            using (SqlCommand updateCommand = new SqlCommand(@"
                                            UPDATE StammMandant SET 
                                                Exportdatum = @Exportdatum,
                                                OrgIdName = @OrgIdName,
                                                OrgId = @OrgId,
                                                MandantGuid = @MandantGuid,
                                                MandantId = @MandantId,
                                                Mandant = @Mandant,
                                                TypMandant = @TypMandant,
                                                IsAktiv = @IsAktiv,
                                                Name1 = @Name1,
                                                Nr_Name1 = @Nr_Name1,
                                                Name2 = @Name2,
                                                KURZBEZ = @KURZBEZ,
                                                Nr_KurzBez = @Nr_KurzBez,
                                                Strasse = @Strasse,
                                                Plz = @Plz,
                                                Ort = @Ort,
                                                Land = @Land,
                                                PlzPostfach = @PlzPostfach,
                                                Postfach = @Postfach,
                                                PlzGross = @PlzGross,
                                                Tel1Nr = @Tel1Nr,
                                                Tel2Nr = @Tel2Nr,
                                                Fax = @Fax,
                                                Mobil = @Mobil,
                                                Email = @Email,
                                                Url = @Url,
                                                UnternehmensGegenstand = @UnternehmensGegenstand,
                                                Rechtsform = @Rechtsform,
                                                BranchenID = @BranchenID,
                                                Branche = @Branche,
                                                FinanzamtNr = @FinanzamtNr,
                                                FinanzamtName = @FinanzamtName,
                                                Steuernummer = @Steuernummer,
                                                Kontenrahmen = @Kontenrahmen,
                                                Hauswaehrung = @Hauswaehrung,
                                                Versteuerung = @Versteuerung,
                                                Ap_Haupt_Name = @Ap_Haupt_Name,
                                                Ap_Fibu_Name = @Ap_Fibu_Name,
                                                Ap_Lohn_Name = @Ap_Lohn_Name,
                                                Ap_Bilanz_Name = @Ap_Bilanz_Name,
                                                Ap_SteuernBetrieb_Name = @Ap_SteuernBetrieb_Name,
                                                Ap_SteuernPrivat_Name = @Ap_SteuernPrivat_Name,
                                                Ap_BeratungSteuern_Name = @Ap_BeratungSteuern_Name,
                                                Ap_BeratungSonstige_Name = @Ap_BeratungSonstige_Name,
                                                PName1 = @PName1,
                                                PName2 = @PName2,
                                                PDoB = @PDoB,
                                                PDoB_Jahr = @PDoB_Jahr,
                                                PDoB_Monat = @PDoB_Monat,
                                                PDoB_Tag = @PDoB_Tag,
                                                PDoB_Alter = @PDoB_Alter,
                                                PStrasse = @PStrasse,
                                                PPlz = @PPlz,
                                                POrt = @POrt,
                                                PLand = @PLand,
                                                PPlzPostfach = @PPlzPostfach,
                                                PPostfach = @PPostfach,
                                                PPlzGross = @PPlzGross,
                                                PTel1Nr = @PTel1Nr,
                                                PTel2Nr = @PTel2Nr,
                                                PFax = @PFax,
                                                PMobil = @PMobil,
                                                PEmail = @PEmail,
                                                PUrl = @PUrl,
                                                MandatBeginnAm = @MandatBeginnAm,
                                                MandatBeginnAm_Jahr = @MandatBeginnAm_Jahr,
                                                MandatBeginnAm_Monat = @MandatBeginnAm_Monat,
                                                MandatBeginnAm_Tag = @MandatBeginnAm_Tag,
                                                MandatBeginnAm_Alter = @MandatBeginnAm_Alter,
                                                MandatEndetAm = @MandatEndetAm,
                                                MandatEndetAm_Jahr = @MandatEndetAm_Jahr,
                                                MandatEndetAm_Monat = @MandatEndetAm_Monat,
                                                MandatEndetAm_Tag = @MandatEndetAm_Tag,                                               
                                                MandatEndetAm_Alter = @MandatEndetAm_Alter
                                            WHERE MandantId = @MandantId", connection))
                            {
                                // Every column in the SET list is overwritten from this record,
                                // including the ones the reader never fills. Those receive empty
                                // strings, 0 or the placeholder date, replacing any value stored
                                // before.
                                updateCommand.Parameters.AddWithValue("@Exportdatum", stammMandant.Exportdatum);
                                updateCommand.Parameters.AddWithValue("@OrgIdName", stammMandant.OrgIdName);
                                updateCommand.Parameters.AddWithValue("@OrgId", stammMandant.OrgId);
                                updateCommand.Parameters.AddWithValue("@MandantGuid", stammMandant.MandantGuid);
                                // MandantId appears both in SET and in WHERE. Both use this one
                                // parameter value, so the key of the matched rows does not change.
                                updateCommand.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                                updateCommand.Parameters.AddWithValue("@Mandant", stammMandant.Mandant);
                                updateCommand.Parameters.AddWithValue("@TypMandant", stammMandant.TypMandant);
                                updateCommand.Parameters.AddWithValue("@IsAktiv", stammMandant.IsAktiv);
                                updateCommand.Parameters.AddWithValue("@Name1", stammMandant.Name1);
                                updateCommand.Parameters.AddWithValue("@Nr_Name1", stammMandant.Nr_Name1);
                                updateCommand.Parameters.AddWithValue("@Name2", stammMandant.Name2);
                                updateCommand.Parameters.AddWithValue("@KURZBEZ", stammMandant.KURZBEZ);
                                updateCommand.Parameters.AddWithValue("@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                updateCommand.Parameters.AddWithValue("@Strasse", stammMandant.Strasse);
                                updateCommand.Parameters.AddWithValue("@Plz", stammMandant.Plz);
                                updateCommand.Parameters.AddWithValue("@Ort", stammMandant.Ort);
                                updateCommand.Parameters.AddWithValue("@Land", stammMandant.Land);
                                updateCommand.Parameters.AddWithValue("@PlzPostfach", stammMandant.PlzPostfach);
                                updateCommand.Parameters.AddWithValue("@Postfach", stammMandant.Postfach);
                                updateCommand.Parameters.AddWithValue("@PlzGross", stammMandant.PlzGross);
                                updateCommand.Parameters.AddWithValue("@Tel1Nr", stammMandant.Tel1Nr);
                                updateCommand.Parameters.AddWithValue("@Tel2Nr", stammMandant.Tel2Nr);
                                updateCommand.Parameters.AddWithValue("@Fax", stammMandant.Fax);
                                updateCommand.Parameters.AddWithValue("@Mobil", stammMandant.Mobil);
                                updateCommand.Parameters.AddWithValue("@Email", stammMandant.Email);
                                updateCommand.Parameters.AddWithValue("@Url", stammMandant.Url);
                                updateCommand.Parameters.AddWithValue("@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                updateCommand.Parameters.AddWithValue("@Rechtsform", stammMandant.Rechtsform);
                                // The UPDATE spells this parameter @BranchenID and the INSERT
                                // spells it @BranchenId. Each command declares it with the
                                // spelling its own SQL text uses.
                                updateCommand.Parameters.AddWithValue("@BranchenID", stammMandant.BranchenId);
                                updateCommand.Parameters.AddWithValue("@Branche", stammMandant.Branche);
                                updateCommand.Parameters.AddWithValue("@FinanzamtNr", stammMandant.FinanzamtNr);
                                updateCommand.Parameters.AddWithValue("@FinanzamtName", stammMandant.FinanzamtName);
                                updateCommand.Parameters.AddWithValue("@Steuernummer", stammMandant.Steuernummer);
                                updateCommand.Parameters.AddWithValue("@Kontenrahmen", stammMandant.Kontenrahmen);
                                updateCommand.Parameters.AddWithValue("@Hauswaehrung", stammMandant.Hauswaehrung);
                                updateCommand.Parameters.AddWithValue("@Versteuerung", stammMandant.Versteuerung);
                                updateCommand.Parameters.AddWithValue("@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                updateCommand.Parameters.AddWithValue("@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                // Extended Parameter
                                updateCommand.Parameters.AddWithValue("@PName1", stammMandant.PName1);
                                updateCommand.Parameters.AddWithValue("@PName2", stammMandant.PName2);
                                // The reader does not fill PDoB. The placeholder date is therefore
                                // written here, and PDoB_Alter goes in as 0.
                                updateCommand.Parameters.AddWithValue("@PDoB", stammMandant.PDoB);
                                updateCommand.Parameters.AddWithValue("@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                updateCommand.Parameters.AddWithValue("@PDoB_Monat", stammMandant.PDoB_Monat);
                                updateCommand.Parameters.AddWithValue("@PDoB_Tag", stammMandant.PDoB_Tag);
                                updateCommand.Parameters.AddWithValue("@PDoB_Alter", stammMandant.PDoB_Alter);
                                updateCommand.Parameters.AddWithValue("@PStrasse", stammMandant.PStrasse);
                                updateCommand.Parameters.AddWithValue("@PPlz", stammMandant.PPlz);
                                updateCommand.Parameters.AddWithValue("@POrt", stammMandant.POrt);
                                updateCommand.Parameters.AddWithValue("@PLand", stammMandant.PLand);
                                updateCommand.Parameters.AddWithValue("@PPlzPostfach", stammMandant.PPlzPostfach);
                                updateCommand.Parameters.AddWithValue("@PPostfach", stammMandant.PPostfach);
                                updateCommand.Parameters.AddWithValue("@PPlzGross", stammMandant.PPlzGross);
                                updateCommand.Parameters.AddWithValue("@PTel1Nr", stammMandant.PTel1Nr);
                                updateCommand.Parameters.AddWithValue("@PTel2Nr", stammMandant.PTel2Nr);
                                updateCommand.Parameters.AddWithValue("@PFax", stammMandant.PFax);
                                updateCommand.Parameters.AddWithValue("@PMobil", stammMandant.PMobil);
                                updateCommand.Parameters.AddWithValue("@PEmail", stammMandant.PEmail);
                                updateCommand.Parameters.AddWithValue("@PUrl", stammMandant.PUrl);
                                // The reader has already replaced any year of 1753 or earlier with
                                // the placeholder, so these values fit the SqlDbType.DateTime that
                                // AddWithValue infers for DateTime.
                                updateCommand.Parameters.AddWithValue("@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                updateCommand.Parameters.AddWithValue("@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                updateCommand.Parameters.AddWithValue("@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                updateCommand.Parameters.AddWithValue("@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                updateCommand.Parameters.AddWithValue("@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                updateCommand.Parameters.AddWithValue("@MandatEndetAm", stammMandant.MandatEndetAm);
                                updateCommand.Parameters.AddWithValue("@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                updateCommand.Parameters.AddWithValue("@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                updateCommand.Parameters.AddWithValue("@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                // The parameters must match the named placeholders in the SQL text
                                // one to one. A placeholder without a parameter makes
                                // ExecuteNonQuery fail with a SqlException.
                                updateCommand.Parameters.AddWithValue("@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);

                                updateCommand.ExecuteNonQuery(); // Führt den Update-Query aus
                            }
                        }
                        else
                        {
                            // Füge einen neuen Eintrag ein
                            using (SqlCommand insertCommand = new SqlCommand(@"
                                            INSERT INTO StammMandant (OrgId, OrgIdName, MandantGuid, MandantId, Mandant, Exportdatum, TypMandant, IsAktiv, Name1, Nr_Name1,
                                                    Name2, KURZBEZ, Nr_KurzBez, Strasse, Plz, Ort, Land, PlzPostfach, Postfach, PlzGross, Tel1Nr, Tel2Nr, Fax, Mobil, Email, Url, UnternehmensGegenstand,
                                                    Rechtsform, BranchenId, Branche, FinanzamtNr, FinanzamtName, Steuernummer, Kontenrahmen, Hauswaehrung, Versteuerung, Has_Finanzbuchhaltung,
                                                    Has_Anlagenbuchhaltung, Has_Lohn, Has_Kanzlei, Has_OnlineId, Has_Banking, Has_Import, Has_Automatik, Has_SBA, Has_Rechnungseingangsbuch,
                                                    Has_SMART_Connect, Has_Dauerbuchen, Has_Zahlungsverkehr, Has_BuchungsbelegLohn, Has_Kost1, Has_Kost2, Ap_Haupt_Name, Ap_Fibu_Name, Ap_Lohn_Name, Ap_Bilanz_Name, Ap_SteuernBetrieb_Name,
                                                    Ap_SteuernPrivat_Name, Ap_BeratungSteuern_Name, Ap_BeratungSonstige_Name, PName1, PName2, PDoB, PDoB_Jahr, PDoB_Monat, PDoB_Tag, PDoB_Alter,
                                                    PStrasse, PPlz, POrt, PLand, PPlzPostfach, PPostfach, PPlzGross, PTel1Nr, PTel2Nr, PFax, PMobil, PEmail, PUrl, MandatBeginnAm,
                                                    MandatBeginnAm_Jahr, MandatBeginnAm_Monat, MandatBeginnAm_Tag, MandatBeginnAm_Alter, MandatEndetAm, MandatEndetAm_Jahr, MandatEndetAm_Monat, MandatEndetAm_Tag, MandatEndetAm_Alter)

                                            VALUES (@OrgId, @OrgIdName, @MandantGuid, @MandantId, @Mandant, @Exportdatum, @TypMandant, @IsAktiv, @Name1, @Nr_Name1, 
                                                    @Name2, @KURZBEZ, @Nr_KurzBez, @Strasse, @Plz, @Ort, @Land, @PlzPostfach, @Postfach, @PlzGross, @Tel1Nr, @Tel2Nr, @Fax, @Mobil, @Email, @Url, @UnternehmensGegenstand,
                                                    @Rechtsform, @BranchenId, @Branche, @FinanzamtNr, @FinanzamtName, @Steuernummer, @Kontenrahmen, @Hauswaehrung, @Versteuerung, @Has_Finanzbuchhaltung,
                                                    @Has_Anlagenbuchhaltung, @Has_Lohn, @Has_Kanzlei, @Has_OnlineId, @Has_Banking, @Has_Import, @Has_Automatik, @Has_SBA, @Has_Rechnungseingangsbuch,
                                                    @Has_SMART_Connect, @Has_Dauerbuchen, @Has_Zahlungsverkehr, @Has_BuchungsbelegLohn, @Has_Kost1, @Has_Kost2, @Ap_Haupt_Name, @Ap_Fibu_Name, @Ap_Lohn_Name, @Ap_Bilanz_Name, @Ap_SteuernBetrieb_Name,
                                                    @Ap_SteuernPrivat_Name, @Ap_BeratungSteuern_Name, @Ap_BeratungSonstige_Name, @PName1, @PName2, @PDoB, @PDoB_Jahr, @PDoB_Monat, @PDoB_Tag, @PDoB_Alter,
                                                    @PStrasse, @PPlz, @POrt, @PLand, @PPlzPostfach, @PPostfach, @PPlzGross, @PTel1Nr, @PTel2Nr, @PFax, @PMobil, @PEmail, @PUrl, @MandatBeginnAm,
                                                    @MandatBeginnAm_Jahr, @MandatBeginnAm_Monat, @MandatBeginnAm_Tag, @MandatBeginnAm_Alter, @MandatEndetAm, @MandatEndetAm_Jahr, @MandatEndetAm_Monat, @MandatEndetAm_Tag, @MandatEndetAm_Alter)", connection))
                            {
                                // The INSERT lists the same columns as the UPDATE plus the 16 Has_
                                // flags. Values are bound by name, so the order of these
                                // AddWithValue calls need not follow the column list.
                                insertCommand.Parameters.AddWithValue("@OrgId", stammMandant.OrgId);
                                insertCommand.Parameters.AddWithValue("@OrgIdName", stammMandant.OrgIdName);
                                insertCommand.Parameters.AddWithValue("@MandantGuid", stammMandant.MandantGuid);
                                insertCommand.Parameters.AddWithValue("@MandantId", stammMandant.MandantId);
                                insertCommand.Parameters.AddWithValue("@Mandant", stammMandant.Mandant);
                                insertCommand.Parameters.AddWithValue("@Exportdatum", stammMandant.Exportdatum);
                                insertCommand.Parameters.AddWithValue("@TypMandant", stammMandant.TypMandant);
                                insertCommand.Parameters.AddWithValue("@IsAktiv", stammMandant.IsAktiv);
                                insertCommand.Parameters.AddWithValue("@Name1", stammMandant.Name1);
                                insertCommand.Parameters.AddWithValue("@Nr_Name1", stammMandant.Nr_Name1);
                                insertCommand.Parameters.AddWithValue("@Name2", stammMandant.Name2);
                                insertCommand.Parameters.AddWithValue("@KURZBEZ", stammMandant.KURZBEZ);
                                insertCommand.Parameters.AddWithValue("@Nr_KurzBez", stammMandant.Nr_KurzBez);
                                insertCommand.Parameters.AddWithValue("@Strasse", stammMandant.Strasse);
                                insertCommand.Parameters.AddWithValue("@Plz", stammMandant.Plz);
                                insertCommand.Parameters.AddWithValue("@Ort", stammMandant.Ort);
                                insertCommand.Parameters.AddWithValue("@Land", stammMandant.Land);
                                insertCommand.Parameters.AddWithValue("@PlzPostfach", stammMandant.PlzPostfach);
                                insertCommand.Parameters.AddWithValue("@Postfach", stammMandant.Postfach);
                                insertCommand.Parameters.AddWithValue("@PlzGross", stammMandant.PlzGross);
                                insertCommand.Parameters.AddWithValue("@Tel1Nr", stammMandant.Tel1Nr);
                                insertCommand.Parameters.AddWithValue("@Tel2Nr", stammMandant.Tel2Nr);
                                insertCommand.Parameters.AddWithValue("@Fax", stammMandant.Fax);
                                insertCommand.Parameters.AddWithValue("@Mobil", stammMandant.Mobil);
                                insertCommand.Parameters.AddWithValue("@Email", stammMandant.Email);
                                insertCommand.Parameters.AddWithValue("@Url", stammMandant.Url);
                                insertCommand.Parameters.AddWithValue("@UnternehmensGegenstand", stammMandant.UnternehmensGegenstand);
                                insertCommand.Parameters.AddWithValue("@Rechtsform", stammMandant.Rechtsform);
                                insertCommand.Parameters.AddWithValue("@BranchenId", stammMandant.BranchenId);
                                insertCommand.Parameters.AddWithValue("@Branche", stammMandant.Branche);
                                insertCommand.Parameters.AddWithValue("@FinanzamtNr", stammMandant.FinanzamtNr);
                                insertCommand.Parameters.AddWithValue("@FinanzamtName", stammMandant.FinanzamtName);
                                insertCommand.Parameters.AddWithValue("@Steuernummer", stammMandant.Steuernummer);
                                insertCommand.Parameters.AddWithValue("@Kontenrahmen", stammMandant.Kontenrahmen);
                                insertCommand.Parameters.AddWithValue("@Hauswaehrung", stammMandant.Hauswaehrung);
                                insertCommand.Parameters.AddWithValue("@Versteuerung", stammMandant.Versteuerung);
                                insertCommand.Parameters.AddWithValue("@Has_Finanzbuchhaltung", stammMandant.Has_Finanzbuchhaltung);
                                insertCommand.Parameters.AddWithValue("@Has_Anlagenbuchhaltung", stammMandant.Has_Anlagenbuchhaltung);
                                insertCommand.Parameters.AddWithValue("@Has_Lohn", stammMandant.Has_Lohn);
                                insertCommand.Parameters.AddWithValue("@Has_Kanzlei", stammMandant.Has_Kanzlei);
                                insertCommand.Parameters.AddWithValue("@Has_OnlineId", stammMandant.Has_OnlineId);
                                insertCommand.Parameters.AddWithValue("@Has_Banking", stammMandant.Has_Banking);
                                insertCommand.Parameters.AddWithValue("@Has_Import", stammMandant.Has_Import);
                                insertCommand.Parameters.AddWithValue("@Has_Automatik", stammMandant.Has_Automatik);
                                insertCommand.Parameters.AddWithValue("@Has_SBA", stammMandant.Has_SBA);
                                insertCommand.Parameters.AddWithValue("@Has_Rechnungseingangsbuch", stammMandant.Has_Rechnungseingangsbuch);
                                insertCommand.Parameters.AddWithValue("@Has_SMART_Connect", stammMandant.Has_SMART_Connect);
                                insertCommand.Parameters.AddWithValue("@Has_Dauerbuchen", stammMandant.Has_Dauerbuchen);
                                insertCommand.Parameters.AddWithValue("@Has_Zahlungsverkehr", stammMandant.Has_Zahlungsverkehr);
                                insertCommand.Parameters.AddWithValue("@Has_BuchungsbelegLohn", stammMandant.Has_BuchungsbelegLohn);
                                insertCommand.Parameters.AddWithValue("@Has_Kost1", stammMandant.Has_Kost1);
                                insertCommand.Parameters.AddWithValue("@Has_Kost2", stammMandant.Has_Kost2);
                                insertCommand.Parameters.AddWithValue("@Ap_Haupt_Name", stammMandant.Ap_Haupt_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_Fibu_Name", stammMandant.Ap_Fibu_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_Lohn_Name", stammMandant.Ap_Lohn_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_Bilanz_Name", stammMandant.Ap_Bilanz_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_SteuernBetrieb_Name", stammMandant.Ap_SteuernBetrieb_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_SteuernPrivat_Name", stammMandant.Ap_SteuernPrivat_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_BeratungSteuern_Name", stammMandant.Ap_BeratungSteuern_Name);
                                insertCommand.Parameters.AddWithValue("@Ap_BeratungSonstige_Name", stammMandant.Ap_BeratungSonstige_Name);
                                insertCommand.Parameters.AddWithValue("@PName1", stammMandant.PName1);
                                insertCommand.Parameters.AddWithValue("@PName2", stammMandant.PName2);
                                insertCommand.Parameters.AddWithValue("@PDoB", stammMandant.PDoB);
                                insertCommand.Parameters.AddWithValue("@PDoB_Jahr", stammMandant.PDoB_Jahr);
                                insertCommand.Parameters.AddWithValue("@PDoB_Monat", stammMandant.PDoB_Monat);
                                insertCommand.Parameters.AddWithValue("@PDoB_Tag", stammMandant.PDoB_Tag);
                                insertCommand.Parameters.AddWithValue("@PDoB_Alter", stammMandant.PDoB_Alter);
                                insertCommand.Parameters.AddWithValue("@PStrasse", stammMandant.PStrasse);
                                insertCommand.Parameters.AddWithValue("@PPlz", stammMandant.PPlz);
                                insertCommand.Parameters.AddWithValue("@POrt", stammMandant.POrt);
                                insertCommand.Parameters.AddWithValue("@PLand", stammMandant.PLand);
                                insertCommand.Parameters.AddWithValue("@PPlzPostfach", stammMandant.PPlzPostfach);
                                insertCommand.Parameters.AddWithValue("@PPostfach", stammMandant.PPostfach);
                                insertCommand.Parameters.AddWithValue("@PPlzGross", stammMandant.PPlzGross);
                                insertCommand.Parameters.AddWithValue("@PTel1Nr", stammMandant.PTel1Nr);
                                insertCommand.Parameters.AddWithValue("@PTel2Nr", stammMandant.PTel2Nr);
                                insertCommand.Parameters.AddWithValue("@PFax", stammMandant.PFax);
                                insertCommand.Parameters.AddWithValue("@PMobil", stammMandant.PMobil);
                                insertCommand.Parameters.AddWithValue("@PEmail", stammMandant.PEmail);
                                insertCommand.Parameters.AddWithValue("@PUrl", stammMandant.PUrl);
                                insertCommand.Parameters.AddWithValue("@MandatBeginnAm", stammMandant.MandatBeginnAm);
                                insertCommand.Parameters.AddWithValue("@MandatBeginnAm_Jahr", stammMandant.MandatBeginnAm_Jahr);
                                insertCommand.Parameters.AddWithValue("@MandatBeginnAm_Monat", stammMandant.MandatBeginnAm_Monat);
                                insertCommand.Parameters.AddWithValue("@MandatBeginnAm_Tag", stammMandant.MandatBeginnAm_Tag);
                                insertCommand.Parameters.AddWithValue("@MandatBeginnAm_Alter", stammMandant.MandatBeginnAm_Alter);
                                insertCommand.Parameters.AddWithValue("@MandatEndetAm", stammMandant.MandatEndetAm);
                                insertCommand.Parameters.AddWithValue("@MandatEndetAm_Jahr", stammMandant.MandatEndetAm_Jahr);
                                insertCommand.Parameters.AddWithValue("@MandatEndetAm_Monat", stammMandant.MandatEndetAm_Monat);
                                insertCommand.Parameters.AddWithValue("@MandatEndetAm_Tag", stammMandant.MandatEndetAm_Tag);
                                insertCommand.Parameters.AddWithValue("@MandatEndetAm_Alter", stammMandant.MandatEndetAm_Alter);
                                // A SqlException here, as from the count or update commands,
                                // leaves this method and reaches the per-file catch in
                                // Get_Mandantenstamm. The rest of that file is then skipped.
                                insertCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
        }
    }
}
