/*
 * Exports the cost-centre postings of one client through the controlling interface into a
 * semicolon-separated CSV file. It reads that file back and turns each usable data row into a
 * Kost2Bewegung item, which is bulk-inserted into the SQL table "Kost2Bewegung".
 * Get_Kost2_Bewegung drives the whole path: client lookup, cost-circle check, export, header
 * mapping, row parsing, derived fields and batch inserts. The header row builds a name-to-index
 * map that every later row is read through, so the columns may come in any order. Items are
 * written in batches while the file is read, and the remainder is written after the file is
 * deleted. Exceptions are caught inside the method and do not reach the caller.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;
using Microsoft.VisualBasic.FileIO;
using Addison.Connect.ABasic;
using System.Runtime.InteropServices;
using Addison.Connect.AKost;


namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One posting row of the export. All setters are private, so only Get_Kost2_Bewegung fills
    /// these properties on the new instances it creates. The instance the method is called on stays
    /// unfilled.
    /// </summary>
    public class Kost2Bewegung : IDataItem
    {
        public int Mandant { get; private set; }
        public int KstNr { get; private set; }
        public string Bezeichnung { get; private set; }
        public string KstNr_Bezeichnung { get; private set; }
        public int Kostenart { get; private set; }
        public DateTime? PeriodeDatum { get; private set; }
        /// <summary>
        /// Year and month of the posting period; both are null while PeriodeDatum is null. The
        /// period date is always set to the first day of its month.
        /// </summary>
        public int? PeriodeDatum_Jahr => PeriodeDatum?.Year;
        public int? PeriodeDatum_Periode => PeriodeDatum?.Month;
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// Exposes the same value as BELEGDATUM under a second name.
        /// </summary>
        public DateTime? FkBELEGDATUM => BELEGDATUM;
        /// <summary>
        /// Parts of the document date; all three are null when no document date was read.
        /// </summary>
        public int? BELEGDATUM_Jahr => BELEGDATUM?.Year;
        public int? BELEGDATUM_Monat => BELEGDATUM?.Month;
        public int? BELEGDATUM_Tag => BELEGDATUM?.Day;
        public int Konto { get; private set; }
        public int KontoKlasse { get; private set; }
        /// <summary>
        /// Signed amount as parsed. The four amounts below are derived from it and stay 0 when the
        /// amount column is missing or unparsable.
        /// </summary>
        public double Betrag { get; private set; }
        public double BETRAG_Soll { get; private set; }
        public double BETRAG_Haben { get; private set; }
        public double BETRAG_VzTausch { get; private set; }
        public double BETRAG_ABS { get; private set; }
      


        /// <summary>
        /// These values are built from faktoren for every row, not read from the CSV file.
        /// </summary>
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string KostId { get; private set; }
        public DateTime Exportdatum { get; private set; }


        /// <summary>
        /// Starts as an empty string, so a missing or empty column yields "" rather than null.
        /// Bezeichnung has no initializer and stays null in that case.
        /// </summary>
        public string KostenartBezeichnung { get; private set; } = string.Empty;
        public string BELEGNR { get; private set; } = string.Empty;
        public string BELEGNR2 { get; private set; } = string.Empty;
        public string KontoBezeichnung { get; private set; } = string.Empty;
        public string BUCHUNGSTEXT { get; private set; } = string.Empty;
        public string Vorzeichen { get; private set; } = string.Empty;
        
        /// <summary>
        /// Runs the export for faktoren.MandantNummer, parses the file and inserts the items. Each
        /// insert is followed by replacing the list with a new empty one. After a complete run, the
        /// returned list is therefore empty; it only holds items when an exception ended the run
        /// before they were inserted.
        /// </summary>
        public List<IDataItem> Get_Kost2_Bewegung (GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {
            // Maps each header name to the index of its first occurrence in the header row.
            Dictionary<string, int> columnsDictionary = new Dictionary<string, int>();
            List<IDataItem> newDataItems = new List<IDataItem>();
            // Only tells the header row (0) from data rows. It becomes 1 after the header and is
            // not counted further.
            int zeilennummer = 0;

            try
            {
                // If the client number is not known to the manager, nothing is exported and an
                // empty list is returned.
                var mandant = addBOManager[faktoren.MandantNummer];
                if (mandant != null)
                {
                    Guid guidAddControllingProject = new Guid("AC4673E1-341A-488C-B2C4-EEE8660A76E5"); // Addwin.AddControllingProject
                    AddControllingProject addControllingProject = new AddControllingProject();

                    // The project must be attached to the client before the cost circle is taken
                    // from it.
                    addControllingProject.AttachMandantenNr(faktoren.MandantNummer);

                    // If this cost circle is null, no export or import happens.
                    AddKostkreis addKostkreis = addControllingProject[1];

                    if (addKostkreis != null)
                    {
                        // The four connection values are decoded once here and reused for every
                        // BulkInsert2 created below.
                        string sqlServer = Profile.Base64Decode(faktoren.SqlServer);
                        string sqlDatabase = Profile.Base64Decode(faktoren.SqlDbo);
                        string sqlUser = Profile.Base64Decode(faktoren.SqlUser);
                        string sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

                        string config = string.Empty;

                        // For client 12, the file is "12_ADC_Kost2_Ist.csv" inside
                        // Path_AddisonData.
                        string path_addison_data_mandant_demand = Path.Combine(faktoren.Path_AddisonData, $"{faktoren.MandantNummer}_ADC_Kost2_Ist.csv");

                        Guid guidKostBuchungsExport = new Guid("C0FD1B60-F46C-4D28-85DD-6CA94DA2DD2D");
                        IKostBuchungsExport kostBuchungsExport = new KostBuchungsExport();

                        // Set on the export object before DoExport is called.
                        kostBuchungsExport.Vormonate = 1;

                        // Auf das Verzeichnis zugreifen, oder es anlegen
                        if (!Directory.Exists(faktoren.Path_AddisonData))
                        {
                            // Creating the directory is needed because DoExport writes its file
                            // into it.
                            Directory.CreateDirectory(faktoren.Path_AddisonData);
                        }


                        //Verzeichniss wurde erzeugt
                        if (Directory.Exists(faktoren.Path_AddisonData))
                        {
                            // Removing a file left by an earlier run means the file check after
                            // DoExport only finds output of this export.
                            if (File.Exists(path_addison_data_mandant_demand))
                            {
                                File.Delete(path_addison_data_mandant_demand);
                            }

                            try
                            {
                                config = "Format8";

                                // Writes the CSV file using the "Format8" configuration and
                                // faktoren.JahrBis. Any failure is logged, and the method
                                // continues with whatever file exists.
                                kostBuchungsExport.DoExport(Convert.ToInt32(faktoren.MandantNummer), 2, faktoren.JahrBis, path_addison_data_mandant_demand, config);
                            }
                            catch (Exception e)
                            {
                                ErrorLogger.Log("Fehler: ", e);
                            }

                            // This runs even when DoExport threw, so a file that this export left
                            // at this path is imported.
                            if (File.Exists(path_addison_data_mandant_demand))
                            {
                                var alle_Zeilen_Liste = new List<string>();

                                // The file is read as Windows-1252, so accented characters in
                                // texts keep their meaning.
                                alle_Zeilen_Liste = File.ReadAllLines(path_addison_data_mandant_demand, Encoding.GetEncoding(1252)).ToList();

                                // An empty file skips parsing, but the file is still deleted
                                // below.
                                if (alle_Zeilen_Liste.Count > 0)
                                {
                                    int spaltenanzahl = 0;
                                    string zeile_rest = null;

                                    foreach (string zeile_physisch in alle_Zeilen_Liste)
                                    {
                                        // If the previous line was kept as incomplete, it is
                                        // joined with this one using a line feed. This rebuilds a
                                        // record that ReadAllLines had split. A row still
                                        // incomplete at the end of the file never becomes an item.
                                        string zeile_rohdaten = zeile_rest == null ? zeile_physisch : zeile_rest + "\n" + zeile_physisch;
                                        string[] zeile_Splits;

                                        try
                                        {
                                            // Every line is parsed on its own because ReadAllLines
                                            // has already split the file. A row with fewer fields
                                            // than the header is joined with the next line, so a
                                            // quoted field containing a line break is parsed whole.
                                            StringReader stringReader = new StringReader(zeile_rohdaten);
                                            TextFieldParser parserZeile_Liste = new TextFieldParser(stringReader);

                                            parserZeile_Liste.Delimiters = new string[] { ";" };
                                            parserZeile_Liste.TextFieldType = FieldType.Delimited;
                                            parserZeile_Liste.HasFieldsEnclosedInQuotes = true;

                                            // Returns the fields of the first record in the
                                            // string, or null when the string holds no record.
                                            zeile_Splits = parserZeile_Liste.ReadFields();

                                            parserZeile_Liste.Dispose();
                                            parserZeile_Liste = null;

                                            stringReader.Dispose();
                                            stringReader = null;
                                        }
                                        catch (Exception)
                                        {
                                            // When quote-aware parsing throws, the same text is
                                            // split again without quote handling. Any quote
                                            // characters then stay inside the fields, which is why
                                            // every field read below strips quotes before use.
                                            StringReader stringReader = new StringReader(zeile_rohdaten);

                                            TextFieldParser parserZeile_Liste = new TextFieldParser(stringReader);

                                            parserZeile_Liste.Delimiters = new string[] { ";" };
                                            parserZeile_Liste.TextFieldType = FieldType.Delimited;
                                            parserZeile_Liste.HasFieldsEnclosedInQuotes = false;

                                            zeile_Splits = parserZeile_Liste.ReadFields();

                                            parserZeile_Liste.Dispose();
                                            parserZeile_Liste = null;

                                            stringReader.Dispose();
                                            stringReader = null;
                                        }


                                        // The first parsed row is taken as the header. It defines
                                        // the column map and the expected field count.
                                        if (zeilennummer == 0)
                                        {
                                            int index = 0;

                                            foreach (var zeilenspalte in zeile_Splits)
                                            {
                                                // A duplicated header name keeps its first index;
                                                // later columns with that name are ignored.
                                                if (!columnsDictionary.ContainsKey(zeilenspalte))
                                                {
                                                    columnsDictionary.Add(zeilenspalte, index);
                                                }

                                                index++;
                                            }

                                            // Counts every header field, duplicates included. For
                                            // example, a header "A;B;A" gives 3.
                                            spaltenanzahl = index;
                                            zeilennummer++;
                                        }

                                        else
                                        {
                                            // A data row with fewer fields than the header is
                                            // kept and joined with the next line.
                                            if ((zeile_Splits?.Length ?? 0) < spaltenanzahl)
                                            {
                                                // A null result counts as zero fields, so an empty
                                                // line is also kept and joined with the next one.
                                                zeile_rest = zeile_rohdaten;
                                                continue;
                                            }

                                            // A complete row clears the carried text, so the next
                                            // line starts a new record.
                                            zeile_rest = null;
                                            Kost2Bewegung kost2Bewegung = new Kost2Bewegung();

                                            kost2Bewegung.Mandant = faktoren.MandantNummer;


                                            // A numeric cost centre is required. A row whose value
                                            // does not parse is skipped, and a missing
                                            // "Kostenstelle" header skips every row.
                                            if (columnsDictionary.TryGetValue("Kostenstelle", out int spaltennr_Kostenstelle))
                                            {
                                                if (int.TryParse(zeile_Splits[spaltennr_Kostenstelle].Replace("\"", string.Empty), out int int_spaltennr_Kostenstelle))
                                                {
                                                    kost2Bewegung.KstNr = int_spaltennr_Kostenstelle;
                                                }

                                                else
                                                {
                                                    continue;
                                                }
                                            }
                                            else
                                            {
                                                continue;
                                            }

                                            // Empty or missing names leave Bezeichnung null.
                                            if (columnsDictionary.TryGetValue("KStBez", out int spaltennr_KStBez))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_KStBez].Replace("\"", string.Empty)))
                                                {
                                                    kost2Bewegung.Bezeichnung = zeile_Splits[spaltennr_KStBez].Replace("\"", string.Empty);
                                                }
                                            }


                                            // The "Kostenart" header is required. An unparsable
                                            // value keeps the row with Kostenart 0.
                                            if (columnsDictionary.TryGetValue("Kostenart", out int spaltennr_Kostenart))
                                            {
                                                if (int.TryParse(zeile_Splits[spaltennr_Kostenart].Replace("\"", string.Empty), out int int_spaltennr_Kostenart))
                                                {
                                                    kost2Bewegung.Kostenart = int_spaltennr_Kostenart;
                                                }
                                            }
                                            else
                                            {
                                                continue;
                                            }

                                            if (columnsDictionary.TryGetValue("KoABez", out int spaltennr_KoABez))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_KoABez].Replace("\"", string.Empty)))
                                                {
                                                    kost2Bewegung.KostenartBezeichnung = zeile_Splits[spaltennr_KoABez].Replace("\"", string.Empty);
                                                }
                                            }

                                            // Only month and year of the booking date are used.
                                            // For example, "15.03.23" splits into three parts and
                                            // becomes "01.03.2023", which gives 1 March 2023. This
                                            // assumes a two-digit year.
                                            if (columnsDictionary.TryGetValue("DatumBuch", out int spaltennr_DatumBuch))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_DatumBuch].Replace("\"", string.Empty)))
                                                {
                                                    var datum_splits = zeile_Splits[spaltennr_DatumBuch].Replace("\"", string.Empty).Split('.');

                                                    if (datum_splits.Length == 3)
                                                    {
                                                        var tag = "01";
                                                        var monat = datum_splits[1];
                                                        var jahr = "20" + datum_splits[2];


                                                        string periode_als_datum = tag + "." + monat + "." + jahr;

                                                        // The built string is parsed with the current
                                                        // culture.
                                                        if (DateTime.TryParse(periode_als_datum, out DateTime dateTimePeriode_als_datum))
                                                        {
                                                            if (dateTimePeriode_als_datum.Year >= 1900)
                                                            {
                                                                kost2Bewegung.PeriodeDatum = dateTimePeriode_als_datum;
                                                            }

                                                            else if (faktoren.JahrVon.Year >= 1900)
                                                            {
                                                                // Falls back to the start of the period range when
                                                                // the built date parses to a year before 1900. The
                                                                // fallback also requires JahrVon to carry a real
                                                                // year. A missing or empty DatumBuch column leaves
                                                                // PeriodeDatum null.
                                                                kost2Bewegung.PeriodeDatum = faktoren.JahrVon;
                                                            }
                                                        }

                                                        else if (faktoren.JahrVon.Year >= 1900)
                                                        {
                                                            kost2Bewegung.PeriodeDatum = faktoren.JahrVon;
                                                        }
                                                    }

                                                    else if (faktoren.JahrVon.Year >= 1900)
                                                    {
                                                        kost2Bewegung.PeriodeDatum = faktoren.JahrVon;
                                                    }
                                                }
                                            }

                                            if (columnsDictionary.TryGetValue("DatumBeleg", out int spaltennr_DatumBeleg))
                                            {
                                                // The full document date is parsed with the current
                                                // culture. An unparsable value or a year before 1900
                                                // leaves BELEGDATUM null.
                                                if (DateTime.TryParse(zeile_Splits[spaltennr_DatumBeleg].Replace("\"", string.Empty), out DateTime datum_Beleg))
                                                {
                                                    if (datum_Beleg.Year >= 1900)
                                                    {
                                                        kost2Bewegung.BELEGDATUM = datum_Beleg;
                                                    }
                                                }
                                            }

                                            // Document numbers are kept as text with quotes
                                            // removed; an empty value keeps "".
                                            if (columnsDictionary.TryGetValue("BelegNummer", out int spaltennr_BelegNummer))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_BelegNummer].Replace("\"", string.Empty)))
                                                {
                                                    kost2Bewegung.BELEGNR = zeile_Splits[spaltennr_BelegNummer].Replace("\"", string.Empty);
                                                }
                                            }

                                            if (columnsDictionary.TryGetValue("BelegNummer2", out int spaltennr_BelegNummer2))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_BelegNummer2].Replace("\"", string.Empty)))
                                                {
                                                    kost2Bewegung.BELEGNR2 = zeile_Splits[spaltennr_BelegNummer2].Replace("\"", string.Empty);
                                                }
                                            }

                                            // The offset account is read as an integer. An
                                            // unparsable value leaves both Konto and KontoKlasse
                                            // at 0.
                                            if (columnsDictionary.TryGetValue("FremdktoKA", out int spaltennr_FremdktoKA))
                                            {
                                                if (int.TryParse(zeile_Splits[spaltennr_FremdktoKA].Replace("\"", string.Empty), out int int_spaltennr_FremdktoKA))
                                                {
                                                    kost2Bewegung.Konto = int_spaltennr_FremdktoKA;

                                                    // The account class is the first digit of the
                                                    // account number; for example, 4711 gives 4.
                                                    kost2Bewegung.KontoKlasse = Convert.ToInt32(int_spaltennr_FremdktoKA.ToString().Substring(0, 1));
                                                }
                                            }

                                            if (columnsDictionary.TryGetValue("FremdkontoBez", out int spaltennr_FremdkontoBez))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_FremdkontoBez].Replace("\"", string.Empty)))
                                                {
                                                    kost2Bewegung.KontoBezeichnung = zeile_Splits[spaltennr_FremdkontoBez].Replace("\"", string.Empty);
                                                }
                                            }

                                            if (columnsDictionary.TryGetValue("Text", out int spaltennr_Text))
                                            {
                                                if (!string.IsNullOrEmpty(zeile_Splits[spaltennr_Text].Replace("\"", string.Empty)))
                                                {
                                                    // Semicolons become hyphens and line breaks become
                                                    // spaces, so the text holds no delimiter or line
                                                    // break.
                                                    kost2Bewegung.BUCHUNGSTEXT = zeile_Splits[spaltennr_Text].Replace("\"", string.Empty).Replace(";", "-").Replace("\r", " ").Replace("\n", " ");

                                                    if (kost2Bewegung.BUCHUNGSTEXT.Length > 255)
                                                    {
                                                        // The text is cut to its first 255 characters.
                                                        kost2Bewegung.BUCHUNGSTEXT = kost2Bewegung.BUCHUNGSTEXT.Substring(0, 255);
                                                    }
                                                }
                                            }

                                            if (columnsDictionary.TryGetValue("Betrag", out int spaltennr_Betrag))
                                            {
                                                // The amount is parsed with the current culture. If
                                                // parsing fails, all amounts stay 0 and Vorzeichen
                                                // stays "".
                                                if (double.TryParse(zeile_Splits[spaltennr_Betrag].Replace("\"", string.Empty), out double double_Betrag))
                                                {
                                                    kost2Bewegung.Betrag = double_Betrag;

                                                    // A negative amount is a credit. For example, -120.5
                                                    // gives BETRAG_Haben 120.5 and "H", while
                                                    // BETRAG_Soll stays 0. Zero and positive amounts are
                                                    // debits: 80 gives BETRAG_Soll 80 and "S".
                                                    if (kost2Bewegung.Betrag < 0)
                                                    {
                                                        kost2Bewegung.BETRAG_Haben = kost2Bewegung.Betrag * -1.0;
                                                        kost2Bewegung.Vorzeichen = "H";
                                                    }

                                                    else
                                                    {
                                                        kost2Bewegung.BETRAG_Soll = kost2Bewegung.Betrag;
                                                        kost2Bewegung.Vorzeichen = "S";
                                                    }

                                                    // For -120.5, BETRAG_VzTausch and BETRAG_ABS are
                                                    // both 120.5. For 80, they are -80 and 80.
                                                    kost2Bewegung.BETRAG_VzTausch = kost2Bewegung.Betrag * -1.0;
                                                    kost2Bewegung.BETRAG_ABS = Math.Abs(kost2Bewegung.Betrag);
                                                }
                                            }


                                            // The dates are formatted with the current culture's
                                            // short date. For example, OrgIdName "Nord", client 12
                                            // and the year 2023 in German format give
                                            // "Nord_12_01.01.2023-31.12.2023".
                                            kost2Bewegung.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, kost2Bewegung.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
                                            kost2Bewegung.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();

                                            kost2Bewegung.OrgId = faktoren.OrgId;
                                            kost2Bewegung.OrgIdName = faktoren.OrgIdName;
                                            kost2Bewegung.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
                                            // For cost centre 100, this gives "Nord_12_100" when
                                            // OrgIdName is "Nord" and the client is 12.
                                            kost2Bewegung.KostId = faktoren.OrgIdName + "_" + faktoren.MandantNummer + "_" + kost2Bewegung.KstNr;
                                            // A missing name gives "100 - ", because a null
                                            // Bezeichnung is concatenated as empty text.
                                            kost2Bewegung.KstNr_Bezeichnung = kost2Bewegung.KstNr + " - " + kost2Bewegung.Bezeichnung;

                                            // Local time, taken separately for each row, so the
                                            // rows of one run can differ slightly.
                                            kost2Bewegung.Exportdatum = DateTime.Now;

                                           

                                            newDataItems.Add(kost2Bewegung);

                                            // A batch is written only when batching is enabled and
                                            // the count exceeds the batch size. For example, with
                                            // a size of 1000, the insert happens when the 1001st
                                            // item is added.
                                            if (newDataItems.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                            {


                                                BulkInsert2 bulkInsert = new BulkInsert2
                                                {
                                                    database = sqlDatabase,
                                                    user = sqlUser,
                                                    password = sqlPassword,
                                                    server = sqlServer
                                                };

                                                // Writes the whole current list to the table
                                                // "Kost2Bewegung".
                                                bulkInsert.BulkInsert_To_SqlDatabase(newDataItems, "Kost2Bewegung");

                                                newDataItems.TrimExcess();
                                                newDataItems.Clear();
                                                newDataItems = null;
                                                // A new list follows each insert, so items are never
                                                // inserted twice.
                                                newDataItems = new List<IDataItem>();
                                            }
                                        }
                                    }
                                }


                                // The temporary file is deleted before the final batch is
                                // inserted. Delete errors are swallowed; a file that could not
                                // be removed is deleted again before the next export.
                                if (File.Exists(path_addison_data_mandant_demand))
                                {
                                    try
                                    {
                                        // A failed delete is ignored, and the remaining items are
                                        // still inserted.
                                        File.Delete(path_addison_data_mandant_demand);
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }

                                // Writes the items collected since the last batch, or all items
                                // when batching is off.
                                if ((newDataItems?.Count ?? 0) > 0)
                                {
                                    BulkInsert2 bulkInsert = new BulkInsert2
                                    {
                                        database = sqlDatabase,
                                        user = sqlUser,
                                        password = sqlPassword,
                                        server = sqlServer
                                    };

                                    bulkInsert.BulkInsert_To_SqlDatabase(newDataItems, "Kost2Bewegung");

                                    newDataItems.TrimExcess();
                                    newDataItems.Clear();
                                    newDataItems = null;
                                    newDataItems = new List<IDataItem>();
                                }
                            }
                        }

                        else
                        {
                            // The message box is modal, so the run waits until the user closes it.
                            // After that, the method returns an empty list.
                            MessageBox.Show($"Kein Zugriff auf das Verzeichnis {faktoren.Path_AddisonData}");
                        }
                    }
                }
            }

            catch (Exception ex)
            {
                // Logs any exception from lookup, parsing or inserting. Items not yet inserted at
                // that point are returned to the caller.
                ErrorLogger.Log("Fehler: ", ex);
            }

            // Returns the current list, which is empty after a run that finished without an
            // exception.
            return newDataItems;
        }
    }
}
