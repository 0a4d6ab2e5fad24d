/*
 * Reads health insurer records from every semicolon-separated file named datacubekrankenkassen.txt
 * under the configured data folder and writes them into the LohnKrankenkassen table.
 * Get_Krankenkassen runs on one instance, which holds the column map in Dict. It builds a new
 * Krankenkassen object for each data row, and that object also provides the derived key and label
 * properties. Each file is parsed and its rows are bulk inserted before the next file starts, and
 * errors are logged rather than thrown.
 */
namespace TelroVo.DataCube.DALTETEC
{
    public class Krankenkassen : IDataDALTETEC
    {
        public string Betriebsnummer { get; set; }
        /// <summary>
        /// Key made from the organisation name and the insurer number; for example, OrgIdName
        /// "Nord" and Betriebsnummer "12345678" give "Nord_12345678".
        /// </summary>
        public string ID_KK => OrgIdName + "_" + Betriebsnummer;
        public string Bezeichnung { get; set; }
        public string Name2 { get; set; } = string.Empty;
        public string Nr_Bezeichnung => Betriebsnummer + " - " + Bezeichnung;
        public string Name1 { get; set; }
        /// <summary>
        /// Starts at 30.12.1899, which is also the value used in place of parsed dates in year 1753
        /// or earlier. A row without a usable date keeps it, and GueltigBis_Jahr then gives 1899.
        /// </summary>
        public System.DateTime GueltigBis { get; private set; } = new System.DateTime(1899, 12, 30);
        public int GueltigBis_Jahr => System.Convert.ToInt32(GueltigBis.Year);
        public string NachfolgeBetrNr { get; set; }
        public string Strasse { get; set; }
        public string Ort { get; set; }
        public string Plz { get; set; }
        public string PlzPostfach { get; set; } = string.Empty;
        public string Postfach { get; set; } = string.Empty;
        public string SWIFTBIC { get; set; } = string.Empty;
        public string Bankname { get; set; }
        public string IBAN { get; set; }
        public string AnnahmestelleBNR { get; set; } = string.Empty;
        public string AnnahmestelleBezeichnung { get; set; } = string.Empty;
        public string IsVersorgungswerk { get; set; } = string.Empty;
        /// <summary>
        /// OrgId, OrgIdName and Exportdatum come from faktoren and the clock for each accepted row,
        /// not from the file.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public System.DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Maps a column name to its zero-based position in the header row. It is cleared for every
        /// file, so files may order their columns differently.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, int> Dict { get; set; }

        /// <summary>
        /// Returns the rows not yet inserted. After every file that yields rows, the list goes to
        /// BulkInsert_To_SqlDatabase and is replaced, so a run where all inserts finish returns an
        /// empty list. An exception thrown by an insert leaves that file's rows in the returned
        /// list.
        /// </summary>
        public System.Collections.Generic.List<IDataDALTETEC> Get_Krankenkassen(FactoryDALTETEC factoryDALTETEC, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            System.Collections.Generic.List<IDataDALTETEC> list = new System.Collections.Generic.List<IDataDALTETEC>();
            int lineCount = 0;
            Dict = new System.Collections.Generic.Dictionary<string, int>();
            // Connection settings arrive Base64-encoded in faktoren and are decoded once, before
            // any file is read.
            string sqlServer = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
            string sqlPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);
            System.Collections.Generic.List<string> files = new System.Collections.Generic.List<string>();
            try
            {
                // The search picks up the file in the data folder and in its subfolders.
                if (System.IO.Directory.Exists(faktoren.Path_DaltetecLohn_Data))
                {
                    // If the folder is missing or no file matches, no work is done and the empty
                    // list is returned.
                    files = System.Linq.Enumerable.ToList(System.IO.Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubekrankenkassen.txt", System.IO.SearchOption.AllDirectories));
                    if (files.Count > 0)
                    {
                        foreach (string file in files)
                        {
                            // Resetting lineCount makes the first row of every file, not just of
                            // the first file, the header.
                            lineCount = 0;
                            Dict.Clear();
                            try
                            {
                                // The header map is filled from the first row of each file.
                                foreach (string[] fields in TelroVo.DataCube.Parameter.Faktoren.PrepareData(file, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252)))
                                {
                                    // A new object is created for every row, including the header
                                    // and rows that are later skipped. Only rows that reach
                                    // list.Add are kept.
                                    Krankenkassen krankenkassen = new Krankenkassen();
                                    if (lineCount == 0)
                                    {
                                        int column = 0;
                                        foreach (string key in fields)
                                        {
                                            // If a column name appears twice, the first position
                                            // wins; for example, the header "Ort;Plz;Ort" maps Ort
                                            // to 0.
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
                                        // Rows are kept only when the header has a Betriebsnummer
                                        // column, and without it every data row of the file is
                                        // dropped. Quotes are stripped from each field that is
                                        // read.
                                        if (Dict.TryGetValue("Betriebsnummer", out int index))
                                        {
                                            krankenkassen.Betriebsnummer = fields[index].Replace("\"", string.Empty);
                                            // A Betriebsnummer of "0" is replaced by the value in
                                            // the column just before it. For example, fields
                                            // "87654321";"0" with Betriebsnummer at index 1 yield
                                            // 87654321.
                                            if (krankenkassen.Betriebsnummer.Equals("0"))
                                            {
                                                krankenkassen.Betriebsnummer = fields[index - 1].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("Bezeichnung", out index))
                                            {
                                                krankenkassen.Bezeichnung = fields[index].Replace("\"", string.Empty);
                                                krankenkassen.Name1 = krankenkassen.Bezeichnung;
                                                // Rows numbered 98000006 are dropped unless their
                                                // lowercased Bezeichnung equals minijobzentrale, so
                                                // "MiniJobZentrale" passes and any other text does
                                                // not. This check only runs when a Bezeichnung
                                                // column exists.
                                                if (krankenkassen.Betriebsnummer.Equals("98000006") && krankenkassen.Bezeichnung.ToLower() != "minijobzentrale")
                                                {
                                                    continue;
                                                }
                                            }
                                            // The date is parsed with German culture rules, so
                                            // day.month.year order applies. Text that fails to
                                            // parse leaves the default date in place.
                                            if (Dict.TryGetValue("GueltigBis", out index) && System.DateTime.TryParse(fields[index].Replace("\"", string.Empty), System.Globalization.CultureInfo.GetCultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out System.DateTime gueltigBis))
                                            {
                                                krankenkassen.GueltigBis = gueltigBis;
                                                // Years up to 1753 count as no date; for example, a
                                                // parsed year 1 becomes the 30.12.1899 default.
                                                if (krankenkassen.GueltigBis.Year <= 1753)
                                                {
                                                    krankenkassen.GueltigBis = new System.DateTime(1899, 12, 30);
                                                }
                                            }
                                            if (Dict.TryGetValue("Bezeichnung", out index))
                                            {
                                                krankenkassen.Name1 = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("NachfolgeBetrNr", out index))
                                            {
                                                krankenkassen.NachfolgeBetrNr = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("Strasse", out index))
                                            {
                                                krankenkassen.Strasse = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("Ort", out index))
                                            {
                                                krankenkassen.Ort = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("Plz", out index))
                                            {
                                                krankenkassen.Plz = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("Bankname", out index))
                                            {
                                                krankenkassen.Bankname = fields[index].Replace("\"", string.Empty);
                                            }
                                            if (Dict.TryGetValue("IBAN", out index))
                                            {
                                                krankenkassen.IBAN = fields[index].Replace("\"", string.Empty);
                                            }
                                            krankenkassen.OrgId = faktoren.OrgId;
                                            krankenkassen.OrgIdName = faktoren.OrgIdName;
                                            // Each row gets its own timestamp at the moment it is
                                            // accepted, so rows from one file can differ slightly.
                                            krankenkassen.Exportdatum = System.DateTime.Now;
                                            list.Add(krankenkassen);
                                        }
                                    }
                                }
                            }
                            catch (System.Exception ex)
                            {
                                // A read error in one file is logged, and rows parsed before the
                                // error still go to the database below before the next file
                                // starts.
                                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnKrankenkassen", ex);
                            }
                            if (list != null && list.Count > 0)
                            {
                                // The insert runs once per file that yields rows. The list is then
                                // replaced with a fresh one so the next file does not insert these
                                // rows again.
                                new BulkinsertDALTETEC
                                {
                                    Dbo = sqlDbo,
                                    User = sqlUser,
                                    Password = sqlPassword,
                                    Server = sqlServer
                                }.BulkInsert_To_SqlDatabase(list, "LohnKrankenkassen");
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
                // Errors outside a single file's parsing, such as listing the folder or an
                // exception from an insert, end the run. They are logged and the current list is
                // returned.
                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnKrankenkassen", ex);
                return list;
            }
            return list;
        }
    }
}
