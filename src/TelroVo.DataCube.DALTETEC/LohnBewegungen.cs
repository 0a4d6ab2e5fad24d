/*
 * Reads semicolon-separated wage movement exports named datacubeberichtsdaten.txt from the
 * configured data folder and all its subfolders and writes them to the LohnBewegungen table. The
 * first row of each file fills Dict with header name to column index; every later row is looked up
 * by name, converted into a LohnBewegungen object, filtered by billing year against a window of
 * recent years, and given organisation-based keys and a GUID. Rows are bulk-inserted whenever the
 * batch grows past BatchSizeValueInsert and once more at the end of each file. lineCount, Dict and
 * the list are reset per file, so headers and batches never span files.
 */
namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// One wage movement row; also acts as its own reader through Get_LohnBewegungen.
    /// </summary>
    public class LohnBewegungen : IDataDALTETEC
    {
        /// <summary>
        /// All row fields have private setters and are filled only by Get_LohnBewegungen; numeric
        /// fields whose text does not parse keep 0.
        /// </summary>
        public int Mandant { get; private set; }
        public long PersNummer { get; private set; }
        public int PlanLoA { get; private set; }
        public int LohnartenNummer { get; private set; }
        public string LohnartenBezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// Example: wage type 100 named "Gehalt" gives "100 - Gehalt".
        /// </summary>
        public string Nr_Bezeichnung => LohnartenNummer + " - " + LohnartenBezeichnung;
        public int Herkunft { get; private set; }
        public string Herkunft_Bezeichnung { get; private set; } = string.Empty;
        public int AbrStatus { get; private set; }
        public string AbrStatus_Bezeichnung { get; private set; } = string.Empty;
        /// <summary>
        /// The 1899-12-30 default is replaced for every row that is kept, because the reader builds
        /// Abrechnungsmonat from month and year before the row is added.
        /// </summary>
        public System.DateTime Abrechnungsmonat { get; private set; } = new System.DateTime(1899, 12, 30);
        public int Abrechnungsmonat_Jahr => System.Convert.ToInt32(Abrechnungsmonat.Year);
        public int Abrechnungsmonat_Monat => System.Convert.ToInt32(Abrechnungsmonat.Month);
        /// <summary>
        /// No zero padding: March 2024 gives "3.2024" here and "2024.3" in the YM form, so sorting
        /// these strings as text does not follow calendar order, e.g. "2024.10" sorts before
        /// "2024.3".
        /// </summary>
        public string PBI_Abrechnungsmonat_MY => Abrechnungsmonat_Monat + "." + Abrechnungsmonat_Jahr;
        public string PBI_Abrechnungsmonat_YM => Abrechnungsmonat_Jahr + "." + Abrechnungsmonat_Monat;
        public int Version { get; private set; }
        public System.DateTime Verrechnungsmonat { get; private set; } = new System.DateTime(1899, 12, 30);
        public int Verrechnungsmonat_Jahr => System.Convert.ToInt32(Verrechnungsmonat.Year);
        public int Verrechnungsmonat_Monat => System.Convert.ToInt32(Verrechnungsmonat.Month);
        public string PBI_Verrechnungsmonat { get; private set; } = string.Empty;
        public int BewDatumTag { get; private set; }
        public double Lohnsatz { get; private set; }
        public double Prozentsatz { get; private set; }
        public double Tage { get; private set; }
        public double StundenEinheit { get; private set; }
        public double Betrag { get; private set; }
        /// <summary>
        /// uint rejects negative numbers, so e.g. a cost centre "-5" leaves 0.
        /// </summary>
        public uint Kostenstelle { get; private set; }
        public string KostenstellenBezeichnung { get; private set; } = string.Empty;
        public uint Kostentraeger { get; private set; }
        public string KostentraegerBezeichnung { get; private set; } = string.Empty;
        public int KontoBuchungsbeleg { get; private set; }
        public int Kostenart { get; private set; }
        public int Kostenart2 { get; private set; }
        public int DLS_Lohnartennummer { get; private set; }
        public string DLS_Steuerschluessel { get; private set; } = string.Empty;
        public double DLS_PauschalsteuerPrz { get; private set; }
        public string DLS_Masseinheit { get; private set; } = string.Empty;
        public int DLS_Pers_Version { get; private set; }
        public int VerknuepfteLohnart { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// MandantId and PersId are built by the reader from OrgIdName, Mandant and PersNummer, not
        /// from OrgId.
        /// </summary>
        public string MandantId { get; private set; }
        public string PersId { get; private set; }
        /// <summary>
        /// Combines the person key with the DLS version, e.g. "OrgA_1_42" and 3 give "OrgA_1_42_3".
        /// </summary>
        public string DlsId => PersId + "_" + DLS_Pers_Version;
        /// <summary>
        /// Starts empty, but every row that is added receives a GUID string.
        /// </summary>
        public string SatzId { get; private set; } = string.Empty;
        public System.DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Header map of the reader instance from name to zero-based column index, rebuilt from the
        /// first row of every file.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, int> Dict { get; set; }

        /// <summary>
        /// Reads all movement exports, writes rows to LohnBewegungen in batches and flushes the
        /// rest after each file. An error ends only the current file; rows already batched are
        /// still written.
        /// </summary>
        public System.Collections.Generic.List<IDataDALTETEC> Get_LohnBewegungen(FactoryDALTETEC factoryDALTETEC, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            // Holds the current batch; it is replaced by a new list after every bulk insert.
            System.Collections.Generic.List<IDataDALTETEC> list = new System.Collections.Generic.List<IDataDALTETEC>();
            int lineCount = 0;
            Dict = new System.Collections.Generic.Dictionary<string, int>();
            string sqlServer = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
            // Connection settings are decoded once per call and reused for every bulk insert
            // below.
            string sqlPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);
            // Years counted back from the newest year, e.g. newest 2024 with 2 prior years gives
            // 2024, 2023, 2022.
            System.Collections.Generic.List<int> jahre = new System.Collections.Generic.List<int>();
            // With Lohn_AnzahlVorjahre 0 only the newest year is kept; a negative count leaves
            // jahre empty, and then every data row is skipped by the year check.
            for (lineCount = 0; lineCount <= faktoren.Lohn_AnzahlVorjahre; lineCount++)
            {
                jahre.Add(faktoren.Lohn_JuengstesJahr - lineCount);
            }
            // lineCount served as the loop counter above and must be zero again so the first row
            // is read as header.
            lineCount = 0;
            System.Collections.Generic.List<string> files = new System.Collections.Generic.List<string>();
            try
            {
                if (System.IO.Directory.Exists(faktoren.Path_DaltetecLohn_Data))
                {
                    // ToList collects every matching file in all subfolders before the first one
                    // is read.
                    files = System.Linq.Enumerable.ToList(System.IO.Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubeberichtsdaten.txt", System.IO.SearchOption.AllDirectories));
                    if (files.Count > 0)
                    {
                        foreach (string file in files)
                        {
                            lineCount = 0;
                            // Clearing is needed because the new file's header rebuilds the map,
                            // and indexes from an earlier file would point to wrong columns.
                            Dict.Clear();
                            try
                            {
                                // Each line comes back from PrepareData split at ';' and read as
                                // Windows-1252; a row shorter than a header index throws
                                // IndexOutOfRangeException, which is logged below and ends this
                                // file.
                                foreach (string[] fields in TelroVo.DataCube.Parameter.Faktoren.PrepareData(file, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252)))
                                {
                                    // A new object is made for every line, including the header
                                    // line, where it is not used.
                                    LohnBewegungen lohnBewegungen = new LohnBewegungen();
                                    if (lineCount == 0)
                                    {
                                        int column = 0;
                                        foreach (string key in fields)
                                        {
                                            if (!Dict.ContainsKey(key))
                                            {
                                                Dict.Add(key, column);
                                            }
                                            column++;
                                        }
                                        lineCount++;
                                    }
                                    else
                                    {
                                        // Without a Mandant column every data row is skipped.
                                        if (!Dict.TryGetValue("Mandant", out int index))
                                        {
                                            continue;
                                        }
                                        if (int.TryParse(fields[index].Replace("\"", string.Empty), out int mandant))
                                        {
                                            lohnBewegungen.Mandant = mandant;
                                        }
                                        // Rows are only added when both PersNummer and
                                        // LohnartenNummer columns exist.
                                        if (Dict.TryGetValue("PersNummer", out index))
                                        {
                                            // PersNummer is parsed as long, so personnel numbers
                                            // beyond the int range are kept.
                                            if (long.TryParse(fields[index].Replace("\"", string.Empty), out long persNummer))
                                            {
                                                lohnBewegungen.PersNummer = persNummer;
                                            }
                                            if (Dict.TryGetValue("LohnartenNummer", out index))
                                            {
                                                if (int.TryParse(fields[index].Replace("\"", string.Empty), out int lohnartenNummer))
                                                {
                                                    lohnBewegungen.LohnartenNummer = lohnartenNummer;
                                                }
                                                if (Dict.TryGetValue("LohnartenBezeichnung", out index))
                                                {
                                                    lohnBewegungen.LohnartenBezeichnung = fields[index].Replace("\"", string.Empty);
                                                }
                                                if (Dict.TryGetValue("Kostenstelle", out index) && uint.TryParse(fields[index].Replace("\"", string.Empty), out uint kostenstelle))
                                                {
                                                    lohnBewegungen.Kostenstelle = kostenstelle;
                                                }
                                                if (Dict.TryGetValue("Kostentraeger", out index) && uint.TryParse(fields[index].Replace("\"", string.Empty), out uint kostentraeger))
                                                {
                                                    lohnBewegungen.Kostentraeger = kostentraeger;
                                                }
                                                string einheitA = string.Empty;
                                                // Header lookups match the exact text, spaces and
                                                // case included, because the Dictionary uses its
                                                // default comparer; "einheit faktor a" would not be
                                                // found and the unit would stay empty.
                                                if (Dict.TryGetValue("Einheit Faktor A", out index))
                                                {
                                                    einheitA = fields[index].Replace("\"", string.Empty);
                                                }
                                                string einheitB = string.Empty;
                                                if (Dict.TryGetValue("Einheit Faktor B", out index))
                                                {
                                                    einheitB = fields[index].Replace("\"", string.Empty);
                                                }
                                                // Missing or unparsable factors stay 0.0, so the row
                                                // is still added, with a zero amount.
                                                double faktorA = 0.0;
                                                // Parsing uses German number format with a decimal
                                                // comma, independent of the machine's settings.
                                                if (Dict.TryGetValue("Faktor A", out index) && double.TryParse(fields[index].Replace("\"", string.Empty), System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.GetCultureInfo("de-DE"), out double parsedFaktorA))
                                                {
                                                    faktorA = parsedFaktorA;
                                                }
                                                double faktorB = 0.0;
                                                // With de-DE, "1.234,50" parses as 1234.5; because
                                                // '.' is the group separator there, a value written
                                                // as "12.5" gives 125.
                                                if (Dict.TryGetValue("Faktor B", out index) && double.TryParse(fields[index].Replace("\"", string.Empty), System.Globalization.NumberStyles.Float | System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.GetCultureInfo("de-DE"), out double parsedFaktorB))
                                                {
                                                    faktorB = parsedFaktorB;
                                                }
                                                // Factor A is an amount for unit "eur"; for "std" it
                                                // is hours and factor B is the amount. Other units
                                                // leave both at 0.
                                                if (einheitA.ToLower().Equals("eur"))
                                                {
                                                    lohnBewegungen.Betrag = faktorA;
                                                }
                                                else if (einheitA.ToLower().Equals("std"))
                                                {
                                                    // Example: unit "std" with factor A 8 and factor B
                                                    // 200 gives StundenEinheit 8 and Betrag 200.
                                                    lohnBewegungen.StundenEinheit = faktorA;
                                                    lohnBewegungen.Betrag = faktorB;
                                                }
                                                // Month and year default to 0 when their columns are
                                                // missing or unparsable.
                                                int monat = 0;
                                                if (Dict.TryGetValue("Abrechnungsmonat_Monat", out index) && int.TryParse(fields[index].Replace("\"", string.Empty), out int parsedMonat))
                                                {
                                                    monat = parsedMonat;
                                                }
                                                int jahr = 0;
                                                if (Dict.TryGetValue("Abrechnungsmonat_Jahr", out index) && int.TryParse(fields[index].Replace("\"", string.Empty), out int parsedJahr))
                                                {
                                                    jahr = parsedJahr;
                                                }
                                                // A missing or invalid month or year gives 0, which
                                                // throws here and ends the rest of the file.
                                                lohnBewegungen.Abrechnungsmonat = new System.DateTime(jahr, monat, 1);
                                                // The date is built before this year check, so a row
                                                // with an invalid month throws even when its year
                                                // lies outside jahre; valid rows from other years
                                                // are skipped here and never stamped or counted.
                                                if (!jahre.Contains(jahr))
                                                {
                                                    continue;
                                                }
                                                lohnBewegungen.OrgId = faktoren.OrgId;
                                                lohnBewegungen.OrgIdName = faktoren.OrgIdName;
                                                // Keys are built from the organisation name, e.g.
                                                // "OrgA", 1 and 42 give "OrgA_1" and "OrgA_1_42".
                                                lohnBewegungen.MandantId = faktoren.OrgIdName + "_" + lohnBewegungen.Mandant;
                                                lohnBewegungen.PersId = faktoren.OrgIdName + "_" + lohnBewegungen.Mandant + "_" + lohnBewegungen.PersNummer;
                                                // A new GUID per row, so importing the same file
                                                // twice yields distinct rows.
                                                lohnBewegungen.SatzId = System.Guid.NewGuid().ToString();
                                                // Exportdatum is the local time when the row is
                                                // built, so rows within one file can differ
                                                // slightly.
                                                lohnBewegungen.Exportdatum = System.DateTime.Now;
                                                list.Add(lohnBewegungen);
                                                // Flushes once the batch exceeds the configured
                                                // size, so each insert holds one row more than
                                                // BatchSizeValueInsert.
                                                if (list != null && list.Count > faktoren.BatchSizeValueInsert)
                                                {
                                                    // Flushing inside the row loop keeps memory bounded
                                                    // for large files: 2500 kept rows with
                                                    // BatchSizeValueInsert 1000 give inserts of 1001 and
                                                    // 1001 during reading, then 498 after the file.
                                                    new BulkinsertDALTETEC
                                                    {
                                                        Dbo = sqlDbo,
                                                        User = sqlUser,
                                                        Password = sqlPassword,
                                                        Server = sqlServer
                                                    }.BulkInsert_To_SqlDatabase(list, "LohnBewegungen");
                                                    list.TrimExcess();
                                                    list.Clear();
                                                    list = null;
                                                    // Starting a new list means rows already sent are
                                                    // never inserted a second time.
                                                    list = new System.Collections.Generic.List<IDataDALTETEC>();
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (System.Exception ex)
                            {
                                // Rows batched before the error stay in the list and are still
                                // written by the flush below.
                                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnBewegungen", ex);
                            }
                            // Writes the rest of the current file so no batch spans two files.
                            if (list != null && list.Count > 0)
                            {
                                // Writes the rest of the file's rows, up to BatchSizeValueInsert
                                // of them.
                                new BulkinsertDALTETEC
                                {
                                    Dbo = sqlDbo,
                                    User = sqlUser,
                                    Password = sqlPassword,
                                    Server = sqlServer
                                }.BulkInsert_To_SqlDatabase(list, "LohnBewegungen");
                                list.TrimExcess();
                                list.Clear();
                                list = null;
                                list = new System.Collections.Generic.List<IDataDALTETEC>();
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnBewegungen", ex);
                // A failing bulk insert lands here, so the remaining files are not read and the
                // returned list may still hold the batch that failed.
                return list;
            }
            // On normal completion the returned list is empty, because every batch was already
            // written and the list replaced.
            return list;
        }
    }
}
