/*
 * Scans a folder tree for datatablefreiefelder.csv files and parses each line as
 * semicolon-separated fields. It turns the header into one FreiefelderStamm row per new field
 * name. The shared gallaNex.Dict_FreieFelder maps each field name to its column index, and it is
 * the result that lasts after the call. The rows go to the FreieFelderStamm table through
 * BulkInsert2, using connection values decoded from faktoren. Each line is parsed first with quote
 * handling and, if that throws, again without it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using TelroVo.DataCube.Parameter;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance is one field definition: its header text, its column position and an ID built
    /// from OrgIdName and that position.
    /// </summary>
    public class FreiefelderStamm : IDataItem
    {
        public string FF { get; set; } = string.Empty;
        /// <summary>
        /// Column index of the field in the header. Rows are only made for index 1 and up, so
        /// stored values start at 1.
        /// </summary>
        public int Nummer { get; private set; }
        /// <summary>
        /// Holds OrgIdName_Nummer once Get_FreieFelder_Stamm fills it, and is empty text until
        /// then.
        /// </summary>
        public string ID { get; set; } = string.Empty;
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Set when the object is constructed, so each row holds the time it was created.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Reads the header of every datatablefreiefelder.csv under Path_AddisonData and its
        /// subfolders, records each distinct field name in gallaNex.Dict_FreieFelder, and
        /// bulk-loads them into FreieFelderStamm. Dict_FreieFelder is always replaced, even when
        /// the folder is missing. The returned list is always empty: once the rows are loaded it is
        /// swapped for a fresh one.
        /// </summary>
        public List<IDataItem> Get_FreieFelder_Stamm(ZalvoVo.GallaNex gallaNex, Faktoren faktoren)
        {
            // Reader and parser are built anew for every line and disposed right after ReadFields,
            // so no parser state carries from one line to the next.
            StringReader readFile;
            Microsoft.VisualBasic.FileIO.TextFieldParser parser;
            // Counts lines across all files, not per file. It is declared outside the file loop
            // and never reset, so only the first line that parses in the whole run is treated as a
            // header, and the headers of later files are skipped.
            int valueLine = 0;
            gallaNex.Dict_FreieFelder = new Dictionary<string, int>();
            List<ZalvoVo.IDataItem> flatfiles = new List<ZalvoVo.IDataItem>();
            // The settings are decoded up front, even when no file is found and no insert happens.
            string sql_Server = Profile.Base64Decode(faktoren.SqlServer);
            string sql_Dbo = Profile.Base64Decode(faktoren.SqlDbo);
            string sql_User = Profile.Base64Decode(faktoren.SqlUser);
            string sql_Password = Profile.Base64Decode(faktoren.SqlPassword); 
            
            // A missing folder skips everything, leaves Dict_FreieFelder empty and returns the
            // empty list.
            if (Directory.Exists(faktoren.Path_AddisonData ))
            {
                // Searches every subfolder. When several files match, their order is whatever
                // Directory.EnumerateFiles yields, since nothing here sorts them.
                var file_FreieFelder = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablefreiefelder.csv" .ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (file_FreieFelder.Count > 0)
                {
                    foreach (var item in file_FreieFelder)
                    {
                        try
                        {
                           
                            List<string> allLines = new List<string>();
                            // Code page 1252 is Windows-1252. On .NET Core and later,
                            // Encoding.GetEncoding(1252) throws unless the code pages provider is
                            // registered, and the outer catch then reports the error.
                            allLines = File.ReadAllLines(item, Encoding.GetEncoding(1252)).ToList();

                            // Every line is parsed even though only the header is used, so a
                            // malformed data line can still reach the fallback or the outer catch.
                            foreach (var zeile in allLines)
                            {                              
                                string[] allFields;
                              
                                try
                                {
                                    readFile = new StringReader(zeile);
                                    parser = new Microsoft.VisualBasic.FileIO.TextFieldParser((readFile));
                                    parser.Delimiters = new string[] { ";" };
                                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    // With quotes enabled, a cell written as "a;b" stays one
                                    // field. A stray quote in an unquoted field makes ReadFields
                                    // throw MalformedLineException, which sends the line to the
                                    // retry below.
                                    allFields = parser.ReadFields();
                                    parser.Dispose();
                                    parser = null;
                                    readFile.Dispose();
                                    readFile = null;
                                }
                                catch (Exception)
                                {
                                    // wegen ddatatablefreiefelder von außenstellen
                                    readFile = new StringReader(zeile);
                                    // The retry treats quote characters as plain text, so "a;b"
                                    // splits into two fields that keep their quotes. If this parse
                                    // also throws, the exception leaves the line loop and the
                                    // outer catch skips the rest of the file.
                                    parser = new Microsoft.VisualBasic.FileIO.TextFieldParser((readFile));
                                    parser.Delimiters = new string[] { ";" };
                                    parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    allFields = parser.ReadFields();
                                    parser.Dispose();
                                    parser = null;
                                    readFile.Dispose();
                                    readFile = null;
                                }                               

                                if (valueLine == 0)
                                {
                                    int in_column = 0;

                                    // Example: the header Kunde;Farbe;Gewicht gives the entries
                                    // Kunde→0, Farbe→1 and Gewicht→2, and two rows with Nummer 1
                                    // and 2. Column 0 is recorded in the dictionary but never
                                    // becomes a row.
                                    foreach (var m in allFields)
                                    {
                                        if (in_column == 0)  // fuer stammdaten  0
                                        {
                                            if (!gallaNex.Dict_FreieFelder.ContainsKey(m))
                                            {
                                                gallaNex.Dict_FreieFelder.Add(m, in_column);
                                            }
                                            in_column++;
                                        }
                                        else
                                        {
                                            // A duplicate field name gets no row but still
                                            // advances in_column, so later fields keep their
                                            // column number.
                                            if (!gallaNex.Dict_FreieFelder.ContainsKey(m))
                                            {
                                                gallaNex.Dict_FreieFelder.Add(m, in_column);
                                          
                                                ZalvoVo.FreiefelderStamm freiefelderStamm = new ZalvoVo.FreiefelderStamm();
                                                // Nummer comes from the header index, not from a
                                                // count of rows. If a duplicate sits at column 2,
                                                // the next new field gets Nummer 3 and no row
                                                // carries 2.
                                                freiefelderStamm.Nummer = in_column;
                                                freiefelderStamm.FF = m;

                                                freiefelderStamm.OrgId = faktoren.OrgId;
                                                freiefelderStamm.OrgIdName = faktoren.OrgIdName;
                                                // With OrgIdName "Nord" and Nummer 3 this gives
                                                // "Nord_3". A null OrgIdName gives "_3", because
                                                // string.Format writes null arguments as empty text.
                                                freiefelderStamm.ID = string.Format("{0}_{1}", freiefelderStamm.OrgIdName, freiefelderStamm.Nummer);
                                                flatfiles.Add(freiefelderStamm);
                                            } 
                                            in_column++;
                                        }
                                    }
                                }

                                valueLine++;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The message box blocks until it is dismissed. After that the loop
                            // moves on to the next file and keeps the rows already collected.
                            MessageBox.Show(ex.Message, "datatablefreiefelder");
                        }

                    }
                    if (flatfiles != null)
                    {
                        // One insert covers all files together, and it only runs when at least one
                        // row was built.
                        if (flatfiles.Count > (0))
                        {

                            BulkInsert2 bulkInsert = new BulkInsert2();
                            bulkInsert.database = sql_Dbo;
                            bulkInsert.user = sql_User;
                            bulkInsert.password = sql_Password;
                            bulkInsert.server = sql_Server;
                            // The insert sits outside the per-file try, so an exception thrown
                            // here reaches the caller.
                            bulkInsert.BulkInsert_To_SqlDatabase(flatfiles, "FreieFelderStamm");
                            flatfiles.TrimExcess();
                            flatfiles.Clear();
                            flatfiles = null;
                            flatfiles = new List<ZalvoVo.IDataItem>();
                        }
                    }
                }
            }
            return flatfiles;

        }
    }
}
