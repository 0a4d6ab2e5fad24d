/*
 * Turns semicolon-separated free-field CSV exports into one record per row and field, and
 * bulk-loads them into SQL Server. The single method walks every matching file and rebuilds rows
 * that were split over several physical lines. It parses each row with TextFieldParser and pairs
 * its values by position with the field map held by GallaNex. Records from all files are gathered
 * in one list and inserted together. Only after that insert reports success are the files that
 * were read without an escaping error deleted.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.VisualBasic.FileIO;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Each instance is one free-field value of one Mandant. A CSV row yields one instance per
    /// entry of the field map, and all of them share the row's number in Mandant.
    /// </summary>
    public class FreieFelderMandant : IDataItem
    {
        /// <summary>
        /// Taken from the row's "Nummer" column, so every record of one row carries the same value.
        /// </summary>
        public long Mandant { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        /// <summary>
        /// Built from OrgIdName, an underscore and faktoren.MandantNummer, so it is the same for
        /// every record of a call, whatever number the row holds.
        /// </summary>
        public string MandantId { get; private set; }

        /// <summary>
        /// The int that the field map holds for this record's field name, taken by position.
        /// </summary>
        public int ID { get; set; } = 0;
        public string FF { get; set; } = string.Empty;
        /// <summary>
        /// Raw text of the CSV field at the same position as FF in the map; no conversion is
        /// applied.
        /// </summary>
        public string Wert { get; set; } = string.Empty;
        /// <summary>
        /// Set to the local time at which the instance is constructed, not to the time of the
        /// insert.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Reads every datatablefreiefelder.csv under Path_AddisonData and its subfolders,
        /// bulk-loads all records into FreieFelderStamm in one call, and deletes each file read once
        /// the insert has succeeded. The returned list is only non-empty when no insert ran. Rows
        /// are checked against gallaNex.Dict_FreieFelder, so that map must hold one entry per CSV
        /// column, in column order, before this is called.
        /// </summary>
        public List<IDataItem> Get_Mandant_FreieFelder(GallaNex gallaNex, Faktoren faktoren)
        {
            var akt = 0;
            var dataList = new List<IDataItem>();
            var processedFiles = new List<string>();
            // The connection settings are kept Base64-encoded in Faktoren and are decoded once per
            // call for the bulk insert further down.
            var SqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            var SqlUser = Profile.Base64Decode(faktoren.SqlUser);
            var SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                // AllDirectories means a file at any depth is picked up, and every one of them is
                // deleted once stored.
                var filePaths = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablefreiefelder.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (filePaths.Count > 0)
                {
                    foreach (var filePath in filePaths)
                    {
                        try
                        {
                            var lines = new List<string>();
                            // Read in one go with code page 1252, so the whole file is in memory
                            // before any row is parsed.
                            lines = File.ReadAllLines(filePath, System.Text.Encoding.GetEncoding(1252)).ToList();
                            var buffer = string.Empty;
                            var temp = new List<string>();
                            foreach (var line in lines)
                            {
                                string[] temp2;
                                // The first parse honours quotes. If ReadFields throws, for
                                // example a MalformedLineException on an unbalanced quote, the
                                // line is parsed again with quotes treated as plain characters. An
                                // exception from that second parse leaves the file unrecorded, so
                                // it is not deleted.
                                try
                                {
                                    var sr = new StringReader(line);
                                    var s = new TextFieldParser(sr)
                                    {
                                        Delimiters = new[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = true
                                    };
                                    temp2 = s.ReadFields();
                                    s.Dispose();
                                    s = null;
                                    sr.Dispose();
                                    sr = null;
                                }
                                catch (Exception)
                                {
                                    var sr = new StringReader(line);
                                    var s = new TextFieldParser(sr)
                                    {
                                        Delimiters = new[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = false
                                    };
                                    temp2 = s.ReadFields();
                                    s.Dispose();
                                    s = null;
                                    sr.Dispose();
                                    sr = null;
                                }

                                // TextFieldParser returns null for a blank line, which is then
                                // dropped without touching the buffer.
                                if (temp2 == null) continue;

                                // A line whose field count equals the number of map entries is a
                                // complete row and is kept unchanged, even while a partial row is
                                // still in the buffer.
                                if (temp2.Count() == gallaNex.Dict_FreieFelder.Count)
                                {
                                    temp.Add(line);
                                    continue;
                                }

                                // Fragments are joined with a single space in place of the line
                                // break and trailing blanks are dropped. Semicolons inside quoted
                                // values also count toward x, so such a row can close early.
                                buffer += line.ToString().TrimEnd();
                                buffer += " ";
                                // Example with four map entries: "1;Name;Text" has only two
                                // semicolons, so it is buffered. The next line "weiter;X" brings
                                // the buffer to three semicolons, and the row "1;Name;Text
                                // weiter;X" is emitted.
                                var x = buffer.Count(c => c == ';');
                                if (x >= gallaNex.Dict_FreieFelder.Count - 1)
                                {
                                    temp.Add(buffer.TrimEnd());
                                    buffer = string.Empty;
                                }
                            }

                            // The first kept row is taken as the header and skipped.
                            foreach (var line in temp.Skip(1))
                            {
                                var data2 = new FreieFelderMandant();
                                // Each row is parsed a second time here with the same
                                // quoted-then-unquoted fallback, because the previous pass kept
                                // only the text.
                                string[] feldarray;
                                try
                                {
                                    var sr = new StringReader(line);
                                    var s = new TextFieldParser(sr)
                                    {
                                        Delimiters = new[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = true
                                    };
                                    feldarray = s.ReadFields();
                                    s.Dispose();
                                    s = null;
                                    sr.Dispose();
                                    sr = null;
                                }
                                catch (Exception)
                                {
                                    var sr = new StringReader(line);
                                    var s = new TextFieldParser(sr)
                                    {
                                        Delimiters = new[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = false
                                    };
                                    feldarray = s.ReadFields();
                                    s.Dispose();
                                    s = null;
                                    sr.Dispose();
                                    sr = null;
                                }

                                try
                                {
                                    // A row produces records only if the map has a "Nummer" entry;
                                    // that entry's int is the column holding the Mandant number. A
                                    // non-numeric value there makes Convert.ToInt64 throw, and the
                                    // row is reported and skipped.
                                    if (gallaNex.Dict_FreieFelder.TryGetValue("Nummer", out var n))
                                    {
                                        var nummer = Convert.ToInt64(feldarray[n]);
                                        var erster = gallaNex.Dict_FreieFelder.Keys.First();
                                        // Throwing here, before the loop, keeps feldarray[nn]
                                        // below from running past the end of a short row.
                                        if (feldarray.Length < gallaNex.Dict_FreieFelder.Count)
                                            throw new IndexOutOfRangeException();

                                        var nn = 0;
                                        // The position nn indexes both the map, through
                                        // ElementAtOrDefault, and the field array, so the value at
                                        // position nn is paired with the map entry at position nn.
                                        // Example: entries Nummer and Farbe with the row "100;rot"
                                        // give (Nummer, "100") and (Farbe, "rot"), both with
                                        // Mandant 100.
                                        foreach (var d in gallaNex.Dict_FreieFelder)
                                        {
                                            if (nn > gallaNex.Dict_FreieFelder.Count) continue;
                                            data2 = new FreieFelderMandant
                                            {
                                                ID = gallaNex.Dict_FreieFelder.Values.ElementAtOrDefault(nn),
                                                Mandant = nummer,
                                                FF = gallaNex.Dict_FreieFelder.Keys.ElementAtOrDefault(nn),
                                                Wert = feldarray[nn],
                                                OrgId = faktoren.OrgId,
                                                OrgIdName = faktoren.OrgIdName,
                                                MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}"
                                            };
                                            dataList.Add(data2);
                                            nn++;
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failed row only shows a message. A row with too few fields
                                    // adds no records to the list.
                                    MessageBox.Show(ex.Message, "Freie Felder Mandant");
                                }

                                akt++;
                            }

                            // Reached only when every line of the file was handled without an
                            // exception escaping to the file level; only recorded files are
                            // deleted later.
                            processedFiles.Add(filePath);
                        }
                        catch (Exception exception2)
                        {
                            // The file is not recorded, so it stays on disk. Records already taken
                            // from its earlier rows remain in the list and are inserted with the
                            // others.
                            MessageBox.Show(exception2.Message, "datatablefreiefelder");
                        }
                    }

                    // All files are collected first and inserted once. The list is then replaced
                    // by an empty one, so the caller receives an empty list after a successful
                    // load. A failed insert keeps the files.
                    bool gespeichert = true;
                    // With no records collected, no insert runs and gespeichert stays true, so the
                    // recorded files are still deleted.
                    if (dataList != null)
                        if (dataList.Count > 0)
                        {
                            var bulk = new BulkInsert2
                            {
                                database = SqlDbo,
                                user = SqlUser,
                                password = SqlPassword,
                                server = SqlServer
                            };
                            // One call carries the records of every file, so its result decides
                            // the deletion of all of them together.
                            gespeichert = bulk.BulkInsert_To_SqlDatabase(dataList, "FreieFelderStamm");
                            dataList.TrimExcess();
                            dataList.Clear();
                            dataList = null;
                            dataList = new List<IDataItem>();
                        }

                    foreach (var filePath in processedFiles)
                    {
                        // A delete that throws only shows an error box; the remaining files are
                        // still attempted.
                        if (gespeichert && File.Exists(filePath))
                        {
                            try
                            {
                                File.Delete(filePath);
                            }
                            catch (Exception exception)
                            {
                                MessageBox.Show(exception.Message, "Delete File", MessageBoxButtons.OK,
                                    MessageBoxIcon.Error);
                            }
                        }
                    }
                }
            }

            // When the folder does not exist or no file matches, this is the untouched empty list;
            // after an insert it is the fresh list created above.
            return dataList;
        }
    }
}
