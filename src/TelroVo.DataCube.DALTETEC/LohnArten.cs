/*
 * Reads semicolon-separated wage type exports named datacubelohnarten.txt from the configured data
 * folder and all its subfolders, turns each data row into a LohnArten object and bulk-inserts each
 * file's rows into the LohnLohnarten table. The first row of every file fills Dict with header
 * name to column index, and later rows look up their fields by name, so column order may differ
 * between files. lineCount and Dict are reset before each file, and the list is written and
 * replaced after each file, so nothing carries from one file into the next.
 */
namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// One wage type row; also acts as its own reader through Get_Lohnarten.
    /// </summary>
    public class LohnArten : IDataDALTETEC
    {
        /// <summary>
        /// PlanLoA and Nummer together with the organisation name form ID, so the same number under
        /// two plans stays distinct.
        /// </summary>
        public int PlanLoA { get; set; }
        public int Nummer { get; set; }
        public string Bezeichnung { get; set; } = string.Empty;
        public string Nr_Bezeichnung => Nummer + " - " + Bezeichnung;
        public int Kostenart { get; set; }
        public int Sachkonto { get; set; }
        public int AbrufBetrag { get; set; }
        public int AbrufKostenart { get; set; }
        public int AbrufKostenstelle { get; set; }
        public int AbrufKostentraeger { get; set; }
        public int AbrufLohnsatz { get; set; }
        public int AbrufProzent { get; set; }
        public int AbrufStunden { get; set; }
        public int AbrufTage { get; set; }
        /// <summary>
        /// Key combines organisation, plan and number, e.g. "OrgA", 2 and 100 give "OrgA_2_100".
        /// </summary>
        public string ID => OrgIdName + "_" + PlanLoA + "_" + Nummer;
        /// <summary>
        /// OrgId, OrgIdName and Exportdatum have private setters and are filled only by the reader,
        /// for each row it keeps.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public System.DateTime Exportdatum { get; private set; }
        /// <summary>
        /// Header map of the reader instance, from name to zero-based column index; it is rebuilt
        /// for every file, so its contents always describe the file currently being read.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, int> Dict { get; set; }
        
        /// <summary>
        /// Reads all matching wage type exports and writes each file's rows to LohnLohnarten. Same
        /// header and error rules as the insurer reader.
        /// </summary>
        public System.Collections.Generic.List<IDataDALTETEC> Get_Lohnarten(FactoryDALTETEC factoryDALTETEC, TelroVo.DataCube.Parameter.Faktoren faktoren)
        {
            System.Collections.Generic.List<IDataDALTETEC> list = new System.Collections.Generic.List<IDataDALTETEC>();
            int lineCount = 0;
            Dict = new System.Collections.Generic.Dictionary<string, int>();
            // Connection settings are decoded once per call through Profile.Base64Decode and
            // reused for every bulk insert below.
            string sqlServer = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
            string sqlDbo = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            string sqlUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
            string sqlPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);
            System.Collections.Generic.List<string> files = new System.Collections.Generic.List<string>();
            try
            {
                if (System.IO.Directory.Exists(faktoren.Path_DaltetecLohn_Data))
                {
                    // ToList collects every match in every subfolder before the first file is
                    // read.
                    files = System.Linq.Enumerable.ToList(System.IO.Directory.EnumerateFiles(faktoren.Path_DaltetecLohn_Data, "datacubelohnarten.txt", System.IO.SearchOption.AllDirectories));
                    if (files.Count > 0)
                    {
                        foreach (string file in files)
                        {
                            lineCount = 0;
                            // Clearing is needed because the next file's first row rebuilds the
                            // map, and indexes left over from an earlier file would point to wrong
                            // columns.
                            Dict.Clear();
                            try
                            {
                                // Each line comes back from PrepareData as an array split at ';'
                                // and read as Windows-1252; a row with fewer fields than a header
                                // index throws IndexOutOfRangeException, which the catch below
                                // logs and which ends this file.
                                foreach (string[] fields in TelroVo.DataCube.Parameter.Faktoren.PrepareData(file, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252)))
                                {
                                    // A new object is made for every line, including the header
                                    // line, where it is not used.
                                    LohnArten lohnArten = new LohnArten();
                                    // The first row of each file is treated as that file's header.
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
                                    else if (Dict.TryGetValue("PlanLoA", out int index))
                                    {
                                        // Unparsable numbers leave the field at 0 rather than
                                        // dropping the row.
                                        if (int.TryParse(fields[index].Replace("\"", string.Empty), out int planLoA))
                                        {
                                            lohnArten.PlanLoA = planLoA;
                                        }
                                        // Rows are only added when a Nummer column exists.
                                        if (Dict.TryGetValue("Nummer", out index))
                                        {
                                            // An unparsable Nummer stays 0, so several such rows
                                            // under one plan share an ID, e.g. "OrgA_2_0".
                                            if (int.TryParse(fields[index].Replace("\"", string.Empty), out int nummer))
                                            {
                                                lohnArten.Nummer = nummer;
                                            }
                                            if (Dict.TryGetValue("Bezeichnung", out index))
                                            {
                                                lohnArten.Bezeichnung = fields[index].Replace("\"", string.Empty);
                                            }
                                            // int.TryParse with its default style accepts only an
                                            // optional sign and digits, so a value such as "1.000"
                                            // leaves the field at 0.
                                            if (Dict.TryGetValue("AbrufKostenstelle", out index) && int.TryParse(fields[index].Replace("\"", string.Empty), out int abrufKostenstelle))
                                            {
                                                lohnArten.AbrufKostenstelle = abrufKostenstelle;
                                            }
                                            if (Dict.TryGetValue("AbrufKostentraeger", out index) && int.TryParse(fields[index].Replace("\"", string.Empty), out int abrufKostentraeger))
                                            {
                                                lohnArten.AbrufKostentraeger = abrufKostentraeger;
                                            }
                                            // Only rows that are kept get these stamps;
                                            // DateTime.Now is the local time when the row is
                                            // built.
                                            lohnArten.OrgId = faktoren.OrgId;
                                            lohnArten.OrgIdName = faktoren.OrgIdName;
                                            lohnArten.Exportdatum = System.DateTime.Now;
                                            list.Add(lohnArten);
                                        }
                                    }
                                }
                            }
                            catch (System.Exception ex)
                            {
                                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnLohnarten", ex);
                            }
                            // Flushing after each file keeps every batch limited to one file.
                            if (list != null && list.Count > 0)
                            {
                                // A new BulkinsertDALTETEC is built for each flush from the
                                // decoded settings and receives the list together with the target
                                // table name.
                                new BulkinsertDALTETEC
                                {
                                    Dbo = sqlDbo,
                                    User = sqlUser,
                                    Password = sqlPassword,
                                    Server = sqlServer
                                }.BulkInsert_To_SqlDatabase(list, "LohnLohnarten");
                                list.TrimExcess();
                                list.Clear();
                                // Starting a new list means the batch just inserted is never sent
                                // again with the next file.
                                list = null;
                                list = new System.Collections.Generic.List<IDataDALTETEC>();
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                TelroVo.DataCube.Parameter.ErrorLogger.Log("LohnLohnarten", ex);
                // If a bulk insert throws, it is outside the inner catch and lands here, so the
                // remaining files are not read and the returned list still holds that file's rows.
                return list;
            }
            // On normal completion the returned list is empty, because every file's rows were
            // already written and the list replaced.
            return list;
        }
    }
}
