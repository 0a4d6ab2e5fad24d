namespace TelroVo.DataCube.ZalvoVo
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using Microsoft.VisualBasic.FileIO;
    using TelroVo.DataCube.Parameter;

    /// <summary>
    /// One row per free field of a client, built from the per-client free-field CSV export and
    /// bulk-loaded into the table FreieFelderStamm.
    /// </summary>
    public class FreieFelderMandant : IDataItem
    {
        public int ID { get; set; } = 0;
        public string FF { get; set; } = string.Empty;
        public string Wert { get; set; } = string.Empty;
        /// <summary>
        /// Set when the object is created, so every row carries the import time rather than any
        /// date from the file.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;
        public long Mandant { get; private set; }

        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }

        public string MandantId { get; private set; }


        /// <summary>
        /// Reads every datatablefreiefelder.csv below the data folder and turns each data row into
        /// one item per entry of Dict_FreieFelder. It loads all items in one bulk insert and then,
        /// if it succeeded, deletes the processed files. The returned list is always empty, because
        /// it is replaced by a new list after the insert.
        /// </summary>
        public List<IDataItem> Get_Mandant_FreieFelder(GallaNex gallaNex, Faktoren faktoren)
        {
            int z = 0;
            var _freieFelderMandantArray = new List<IDataItem>();
            // The connection settings are stored Base64-encoded in Faktoren and are decoded once
            // here for the final bulk insert.
            var _sqlServer = Profile.Base64Decode(faktoren.SqlServer);
            var _sqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
            var _sqlUser = Profile.Base64Decode(faktoren.SqlUser);
            var _sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);



            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                /*
                 *  neuer weg: die dateien liegen an verschiedenen pfaden
                 *             mandant0\Daten
                 *             mandant1\Daten etc.
                 */

                var files  = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablefreiefelder.csv", System.IO.SearchOption.AllDirectories).ToList();

                // The search is recursive because every client keeps its export in its own Daten
                // subfolder.
                if (files.Count > 0)
                {
                    var _processedFiles = new List<string>();
                    foreach (var item in files)
                    {
                        try
                        {
                            List<string> _lines = new List<string>();
                            // The export is read as code page 1252, so umlauts in values only come
                            // out right if the file was written with that code page.
                            _lines = File.ReadAllLines(item, System.Text.Encoding.GetEncoding(1252)).ToList();

                            var _correctLine = string.Empty;

                            List<string> result = new List<string>();

                            // Rebuild logical records, since a value containing a line break
                            // splits one record over several physical lines. A line with the
                            // expected field count is taken as it is. Other lines are joined with
                            // a space until the buffer holds at least Count-1 semicolons. Example
                            // with 5 fields: "1;a;b" and "c;d" join to "1;a;b c;d", which has 4
                            // semicolons and forms one record.
                            foreach(var line in _lines) 
                            {
                                string[] _data;
                                // The half of a broken record can contain an unclosed quote, which
                                // makes the quoted parse throw. In that case the line is parsed
                                // again with quotes treated as plain text. If that also throws,
                                // the whole file goes to the outer catch and is not deleted.
                                try
                                {
                                    var reader = new StringReader(line);
                                    using (TextFieldParser csvParser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new string[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = true,
                                    })
                                    {
                                        _data = csvParser.ReadFields();
                                    }
                                    reader.Dispose();
                                    reader = null;
                                }
                                catch (Exception)
                                {
                                    var reader = new StringReader(line);
                                    using (TextFieldParser csvParser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new string[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = false,
                                    }){_data = csvParser.ReadFields();}
                                    reader.Dispose();
                                    reader = null;
                                }

                                if(_data != null && _data.Count() == gallaNex.Dict_FreieFelder.Count)
                                {
                                    result.Add(line);
                                }
                                else{

                                    _correctLine += line.ToString().TrimEnd();
                                    _correctLine += " ";

                                    var countSemikolon = _correctLine.Count(c => c == ';');

                                    // Reaching the expected count closes the record. Semicolons inside
                                    // quoted values are counted too, and a buffer still open at
                                    // the end of the file is dropped.
                                    if(countSemikolon >= gallaNex.Dict_FreieFelder.Count-1)
                                    {
                                        result.Add(_correctLine.TrimEnd());
                                        _correctLine = string.Empty;
                                    }
                                }
                            }

                            // The first rebuilt record is the header line.
                            foreach (var line in result.Skip(1))
                            {
                                FreieFelderMandant _newDataItem = new FreieFelderMandant();

                                string[] _data;

                                try
                                {
                                    var reader = new StringReader(line);
                                    using (TextFieldParser csvParser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new string[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = true,
                                    }){_data = csvParser.ReadFields();}
                                    reader.Dispose();
                                    reader = null;
                                }
                                catch (Exception)
                                {
                                    var reader = new StringReader(line);
                                    using (TextFieldParser csvParser = new TextFieldParser(reader)
                                    {
                                        Delimiters = new string[] { ";" },
                                        TextFieldType = FieldType.Delimited,
                                        HasFieldsEnclosedInQuotes = false,
                                    }){_data = csvParser.ReadFields();}
                                    reader.Dispose();
                                    reader = null;
                                }

                                try
                                {
                                    // A row is only used when the field map has a "Nummer" entry.
                                    // That column gives the client number stored in every item of
                                    // the row. If the conversion fails, the catch below shows a
                                    // message and moves on to the next row.
                                    if (gallaNex.Dict_FreieFelder.TryGetValue("Nummer", out var nummerFeld))
                                    {
                                        var nummer = Convert.ToInt64(_data[nummerFeld]);
                                        var _firstKey = gallaNex.Dict_FreieFelder.Keys.First();
                                        var _z = 0;
                                        var _rowItems = new List<IDataItem>();

                                        // Each map entry in enumeration order yields one item. ID
                                        // and FF come from the entry at position _z and Wert from
                                        // its column, so a 4-field map gives 4 items per row. If
                                        // the row has fewer columns, none of its items are kept
                                        // and the row goes to the catch.
                                        foreach (var feld in gallaNex.Dict_FreieFelder)
                                        {
                                            if(_z > gallaNex.Dict_FreieFelder.Count)
                                                continue;

                                            _newDataItem = new FreieFelderMandant();
                                            _newDataItem.ID = gallaNex.Dict_FreieFelder.Values.ElementAtOrDefault(_z);
                                            _newDataItem.Mandant = nummer;
                                            _newDataItem.FF = gallaNex.Dict_FreieFelder.Keys.ElementAtOrDefault(_z);
                                            _newDataItem.Wert = _data[feld.Value];
                                            _newDataItem.OrgId = faktoren.OrgId;
                                            _newDataItem.OrgIdName = faktoren.OrgIdName;
                                            // Built from the configured MandantNummer, not from
                                            // the number read from the row.
                                            _newDataItem.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
                                            _rowItems.Add(_newDataItem);
                                            _z++;
                                        }
                                        _freieFelderMandantArray.AddRange(_rowItems);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show(ex.Message, "Freie Felder Mandant");
                                }

                                z++;
                            }

                            // The file is marked for deletion only after every row of this file has been
                            // processed. An exception while reading or rebuilding the lines skips
                            // this step, so the file is kept.
                            _processedFiles.Add(item);
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "datatablefreiefelder");
                        }
                    }

                    // One insert covers the items of all client folders. The source files are
                    // only deleted after the insert, and kept when it fails.
                    bool gespeichert = true;
                    if (_freieFelderMandantArray?.Count > 0)
                    {
                        BulkInsert2 bulkInsert = new BulkInsert2()
                        {
                            database = _sqlDbo,
                            user = _sqlUser,
                            password = _sqlPassword,
                            server = _sqlServer,
                        };

                        gespeichert = bulkInsert.BulkInsert_To_SqlDatabase(_freieFelderMandantArray, "FreieFelderMandant");

                        _freieFelderMandantArray.TrimExcess();
                        _freieFelderMandantArray.Clear();
                        _freieFelderMandantArray = null;
                        _freieFelderMandantArray = new List<IDataItem>();
                    }

                    foreach (var item in _processedFiles)
                    {
                        if (gespeichert && File.Exists(item))
                        {
                            try
                            {
                                File.Delete(item);
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                        }
                    }
                }
            }

            return _freieFelderMandantArray;
        }
    }
}
