/*
 * Builds the master list of free-field names for one organisation from the header row of each
 * datatablefreiefelder.csv under the configured data folder, then bulk-inserts that list into the
 * FreieFelderStamm table. FreiefelderStamm is both the row type and the reader.
 * Get_FreieFelder_Stamm creates new instances, fills Nummer, FF, ID and the organisation fields,
 * and collects them as IDataItem. As a side effect it replaces gallaNex.Dict_FreieFelder with a
 * map from field name to column position, which other code can read after this call. A failure
 * inside a file shows a message box, and reading moves on to the next file.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    #region Using directives

    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.IO.Compression;
    using System.Text;
    using System.Data.SqlClient;
    using Microsoft.VisualBasic.FileIO;
    using System.Windows.Forms;
    using TelroVo.DataCube.Parameter;
    using Addison.Connect.ABasic;
    using Addison.Connect.AFibu;
    using System.Linq;
    

    #endregion

    /// <summary>
    /// POCO-Klasse für freie Felder
    /// </summary>
    public class FreiefelderStamm : IDataItem
    {
        /// <summary>
        /// Zero-based column position of the field in the header row. Created rows always have 1 or
        /// more, because column 0 never becomes a row.
        /// </summary>
        public int Nummer { get; private set; }

        public string FF { get; set; } = string.Empty;

        /// <summary>
        /// Built as OrgIdName and Nummer joined by an underscore, e.g. OrgIdName "Nord" with Nummer
        /// 2 gives "Nord_2".
        /// </summary>
        public string ID { get; set; } = string.Empty;

        public string OrgId { get; private set; }

        public string OrgIdName { get; private set; }
        /// <summary>
        /// Set when the instance is constructed, so each row carries the time the reader created
        /// it.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Reads the header line of datatablefreiefelder.csv found under Path_AddisonData and
        /// rebuilds gallaNex.Dict_FreieFelder from it. It writes one FreieFelderStamm row per
        /// distinct field name after the first column. Every path that returns gives an empty list;
        /// an exception from the final insert propagates to the caller.
        /// </summary>
        public List<IDataItem> Get_FreieFelder_Stamm(GallaNex gallaNex, Faktoren faktoren)
        {
            // Counts lines across all files. It is declared outside the file loop, so only the
            // very first line read overall is treated as the header, and later files add no rows.
            int count = 0;
            // The map is replaced rather than cleared, so entries from an earlier call never
            // survive. If the folder or file is missing, callers see an empty map.
            gallaNex.Dict_FreieFelder = new Dictionary<string, int>();

            List<IDataItem> dataItems = new List<IDataItem>();

            //  Import Faktoren  
            var sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            var sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            var sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // A missing folder returns the empty list without any database work.
            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                // The search is recursive, so every matching file in subfolders is read, in
                // enumeration order.
                var resultFiles = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablefreiefelder.csv", System.IO.SearchOption.AllDirectories).ToList();

                if (resultFiles.Count > 0)
                {

                    List<string> results;
                    

                    foreach (string resultFile in resultFiles)
                    {
                        try
                        {
                            results = new List<string>();

                            // The whole file is loaded with code page 1252. An unreadable file
                            // throws into the per-file catch below.
                            results = File.ReadAllLines(resultFile, Encoding.GetEncoding(1252)).ToList();

                            StringReader reader;
                            TextFieldParser parser;

                            foreach (string einzelzeile in results)
                            {
                                string[] fields;

                                // Each line gets its own parser. Quoted parsing is tried first. If
                                // ReadFields throws, e.g. on an unbalanced quote, the line is
                                // parsed again with quotes off, so quote characters stay in the
                                // field text.
                                try
                                {
                                    reader = new StringReader(einzelzeile);
                                    parser = new TextFieldParser(reader);
                                    parser.Delimiters = new[] { ";" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    fields = parser.ReadFields();
                                    parser.Dispose(); parser = null;
                                    reader.Dispose(); reader = null;
                                }
                                catch (Exception)
                                {
                                    reader = new StringReader(einzelzeile);
                                    parser = new TextFieldParser(reader);
                                    parser.Delimiters = new[] { ";" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    fields = parser.ReadFields();
                                    parser.Dispose(); parser = null;
                                    reader.Dispose(); reader = null;
                                }

                                // Only the header line is used; data lines are parsed and then
                                // ignored.
                                if (count == 0)
                                {
                                    //  Kopfdaten  
                                    int number = 0;
                                    foreach (var field in fields)
                                    {
                                        // Column 0 goes into the map with number 0 but creates no
                                        // row. A later column with the same name counts as a
                                        // duplicate and is skipped.
                                        if (number == 0)
                                        {
                                            if (!gallaNex.Dict_FreieFelder.ContainsKey(field))
                                            {
                                                gallaNex.Dict_FreieFelder.Add(field, number);
                                            }

                                            number++;
                                        }
                                        else
                                        {
                                            // Duplicate names are skipped but still advance
                                            // number, so numbers are column positions. For
                                            // example, "Konto;A;B;A;C" gives A=1, B=2, C=4.
                                            if (!gallaNex.Dict_FreieFelder.ContainsKey(field))
                                            {
                                                gallaNex.Dict_FreieFelder.Add(field, number);

                                                var freieFelder = new FreiefelderStamm();
                                                freieFelder.Nummer = number;
                                                freieFelder.FF = field;


                                                freieFelder.OrgId = faktoren.OrgId;
                                                freieFelder.OrgIdName = faktoren.OrgIdName;
                                                freieFelder.ID = string.Format("{0}_{1}", faktoren.OrgIdName, freieFelder.Nummer);

                                                dataItems.Add(freieFelder);
                                            }
                                            number++;
                                        }
                                    }
                                }
                                count++;
                            }
                        }
                        catch (Exception e)
                        {
                            // Any failure in a file, including a failure of the unquoted retry,
                            // stops reading that file after the message box. Rows added before the
                            // failure are kept.
                            MessageBox.Show(e.Message, "datatablefreiefelder");
                        }
                    }

                    // One insert runs after all files are read, and exceptions here are not
                    // caught. The list is then swapped for a new empty one, which is what the
                    // method returns.
                    if (dataItems?.Count > 0) //  Insert last  
                    {
                        var bulkInsert2 = new BulkInsert2 { database = sqlDbo, user = sqlUser, password = sqlPassword, server = sqlServer };
                        bulkInsert2.BulkInsert_To_SqlDatabase(dataItems, "FreieFelderStamm");
                        dataItems.TrimExcess();
                        dataItems.Clear();
                        dataItems = null;
                        dataItems = new List<IDataItem>();
                    }
                }
            }

            return dataItems;

        }
    }
}
