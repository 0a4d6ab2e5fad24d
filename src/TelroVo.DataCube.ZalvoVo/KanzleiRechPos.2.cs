/*
 * Reads every datatablerechpos.csv found below the configured export folder, turns each data row
 * into a KanzleiRechPos object and bulk-inserts the objects into the table
 * KanzRechnungspositionen. The class has two roles: its properties hold one parsed row, and
 * Get_Kanzlei_RechPos, called on a separate instance, walks the files, builds a
 * column-name-to-index map from each header row and fills a new instance for each data row.
 * Computed properties split the invoice and period dates into integer keys. The Nr_ properties
 * hold number-plus-text labels that are built once a row is complete. Rows are written either in
 * batches during reading or in one final insert. Source files are deleted after their rows are
 * written, and one success flag shared by the whole run stops all later source-file deletions once
 * an insert has failed.
 */
#region XO
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;


namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Konvertierung für datatablerechpos.csv
    /// </summary>
    public class KanzleiRechPos : IDataItem
    {
        #region Properties

        /// <summary>
        /// NG-ID
        /// </summary>
        public string OrgId { get; private set; }

        /// <summary>
        /// NG-ID Name
        /// </summary>
        public string OrgIdName { get; private set; }

        /// <summary>
        /// Unique key for Mandant integration in Dimensions table.
        /// </summary>
        public string MandantId { get; private set; }

        /// <summary>
        /// Unique key for Kanzlei integration in Dimensions table.
        /// </summary>
        public string KanzleiId { get; private set; }

        /// <summary>
        /// Kanzlei Nummer des Datenexports
        /// </summary>
        public long Kanzlei { get; set; }

        /// <summary>
        /// Mandant Nummer des Datenexports
        /// </summary>
        public long Mandant { get; set; }

        /// <summary>
        /// Mandant Name.
        /// </summary>
        public string Name1 { get; set; }


        /// <summary>
        /// Gets the Nr_Name1 of the KanzleiRechPos.
        /// </summary>
        public string Nr_Name1 { get; private set; }


        /// <summary>
        /// Gets the _Ex Export Datum
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Auftragsnummer.
        /// </summary>
        public long Auftrag { get; set; }

        /// <summary>
        /// Auftragsbezeichnung.
        /// </summary>
        public string Auftragsbezeichnung { get; set; }


        /// <summary>
        /// Gets the Nr_Auftragsbezeichnung of the KanzleiRechPos.
        /// </summary>
        public string Nr_Auftragsbezeichnung { get; private set; }


        /// <summary>
        /// LfdNr.
        /// </summary>
        public long LfdNr { get; set; }

        /// <summary>
        /// Gets _Ex Priorität
        /// </summary>
        public int Priorität { get; set; } = 0;

        /// <summary>
        /// Tätigkeit.
        /// </summary>
        public long Taetigkeit { get; set; }

        /// <summary>
        /// Tätigkeitsbezeichnung.
        /// </summary>
        public string Taetigkeitsbezeichnung { get; set; }


        /// <summary>
        /// Gets the Nr_Taetigkeitsbezeichnung of the KanzleiRechPos.
        /// </summary>
        public string Nr_Taetigkeitsbezeichnung { get; private set; }


        /// <summary>
        /// Art.
        /// </summary>
        public string Art { get; set; }

        /// <summary>
        /// Status.
        /// </summary>
        public string Status { get; set; }

        /// <summary>
        /// Rechnungsnummer.
        /// </summary>
        public string RgNr { get; set; }

        /// <summary>
        /// Rechnungsdatum.
        /// </summary>
        public DateTime RgDatum { get; set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// Gets the RgDatum Fk of the KanzleiRechPos.
        /// </summary>
        public DateTime FkRgDatum
        {
            // This is the invoice date used as the foreign key into a date dimension. It equals
            // RgDatum and falls back to 1899-12-30 when no date was read.
            get => RgDatum;
        }


        /// <summary>
        /// Gets the RgDatum_Jahr of the KanzleiRechPos.
        /// </summary>
        public int RgDatum_Jahr
        {
            // Derived from RgDatum, so it is 1899 for rows without a valid invoice date.
            get => Convert.ToInt32(RgDatum.Year);
        }


        /// <summary>
        /// Gets the RgDatum_Monat of the KanzleiRechPos.
        /// </summary>
        public int RgDatum_Monat
        {
            // The month of RgDatum, from 1 to 12. A row without a usable invoice date reports 12,
            // the month of the 1899-12-30 default, so such rows sit in December next to the year
            // 1899 from RgDatum_Jahr.
            get => Convert.ToInt32(RgDatum.Month);
        }


        /// <summary>
        /// Gets the RgDatum_Tag of the KanzleiRechPos.
        /// </summary>
        public int RgDatum_Tag
        {
            // The day of RgDatum, from 1 to 31, and 30 for the 1899-12-30 default. Together with
            // RgDatum_Jahr and RgDatum_Monat it splits one date into three integer keys, so all
            // three always agree with FkRgDatum.
            get => Convert.ToInt32(RgDatum.Day);
        }


        /// <summary>
        /// Zeitraum.
        /// </summary>
        public DateTime Zeitraum { get; set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// Gets the _Ex Period
        /// </summary>
        public int ZeitraumPeriode
        {
            // The month of Zeitraum. It is 12 for rows without a valid date, because of the
            // 1899-12-30 default.
            get => Zeitraum.Month;
        }


        /// <summary>
        /// Gets the _Ex Year
        /// </summary>
        public int ZeitraumJahr
        {
            // The year of Zeitraum. It is 1899 for rows without a valid date.
            get => Zeitraum.Year;
        }


        /// <summary>
        /// Gebühr.
        /// </summary>
        public double Gebuehr { get; set; }

        /// <summary>
        /// USt.
        /// </summary>
        public string USt { get; set; }

        /// <summary>
        /// Standort.
        /// </summary>
        public string Standort { get; set; }

        /// <summary>
        /// GGW.
        /// </summary>
        public double GGW { get; set; }

        /// <summary>
        /// Zehntelsatz (auf eine Nachkommastelle gekürzt).
        /// </summary>
        public string Zehntelsatz { get; set; }

        /// <summary>
        /// Multiplikator.
        /// </summary>
        public string Multiplikator { get; set; }

        /// <summary>
        /// Stunden.
        /// </summary>
        public double Stunden { get; set; }

        /// <summary>
        /// Stundensatz.
        /// </summary>
        public double Stundensatz { get; set; }

        /// <summary>
        /// Stückzahl.
        /// </summary>
        public double Stueckzahl { get; set; }

        /// <summary>
        /// Stückpreis.
        /// </summary>
        public double Stueckpreis { get; set; }

        /// <summary>
        /// Festbetrag.
        /// </summary>
        public double Festbetrag { get; set; }

        /// <summary>
        /// Pauschale.
        /// </summary>
        public double Pauschale { get; set; }

        /// <summary>
        /// Postpauschale.
        /// </summary>
        public double Postpauschale { get; set; }

        /// <summary>
        /// Auslagen.
        /// </summary>
        public double Auslagen { get; set; }

        /// <summary>
        /// Reisekosten.
        /// </summary>
        public double Reisekosten { get; set; }

        /// <summary>
        /// Kosten intern.
        /// </summary>
        public double VZintKosten { get; set; }

        /// <summary>
        /// Kosten extern.
        /// </summary>
        public double VZextKosten { get; set; }

        /// <summary>
        /// Vorauszahlungen.
        /// </summary>
        public double Vorauszahlung { get; set; }

        /// <summary>
        /// Erlösaufteilung.
        /// </summary>
        public string Erloesaufteilung { get; set; }

        /// <summary>
        /// LE-Stunden.
        /// </summary>
        public double LEStunden { get; set; }

        /// <summary>
        /// Interne Kosten.
        /// </summary>
        public double KostenIntern { get; set; }

        /// <summary>
        /// Externe Kosten.
        /// </summary>
        public double KostenExtern { get; set; }

        /// <summary>
        /// DB1.
        /// </summary>
        public double DB1 { get; set; }

        /// <summary>
        /// DB2.
        /// </summary>
        public double DB2 { get; set; }

        /// <summary>
        /// DB3.
        /// </summary>
        public double DB3 { get; set; }

        /// <summary>
        /// DB4.
        /// </summary>
        public double DB4 { get; set; }

        /// <summary>
        /// Name des Hauptansprechpartners.
        /// </summary>
        public string Hauptansprechpartner { get; set; }

        /// <summary>
        /// Zuständiger Bearbeiter.
        /// </summary>
        public string ZustAp { get; set; }

        /// <summary>
        /// Volle Gebühr.
        /// </summary>
        public double VolleGebuehr { get; set; }

        /// <summary>
        /// Gebühr ohne Vorauszahlungen.
        /// </summary>
        public double GebuehrabzglVZ { get; set; }

        /// <summary>
        /// Gets _Ex Hauptansprechpartner Nummer
        /// </summary>
        public int HauptansprechpartnerNummer { get; set; } = 0;

        /// <summary>
        /// Gets _Ex Zustaendiger AP Nummer
        /// </summary>
        public int ZustApNummer { get; set; } = 0;

        /// <summary>
        /// USt. Leistungsdatum
        /// </summary>
        public DateTime UStLeistungsdatum { get; set; } = new DateTime(1899, 12, 30);

        /// <summary>
        /// Spaltenname und laufende Nummer in CSV-Datei.
        /// </summary>
        private Dictionary<string, int> DictRgPos { get; set; }

        /// <summary>
        /// Zeichenkodierung der CSV-Datei.
        /// </summary>
        private Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        #endregion


        #region Methoden

        /// <summary>
        /// Liest die Rechnungspositionen ein und speichert sie in der Datenbank.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_RechPos(GallaNex gallaNex, Faktoren faktoren)
        {
            // Counts header rows seen in the current file. Data rows never increment it, so it
            // stays at 1 after the header. It is reset for each file at the top of the file loop,
            // so the first row of every file is read as that file's header.
            int iZeile = 0;
            // The map lives on the instance that runs the import, not on the row objects it
            // creates; those keep a null map. One run shares it across all files and clears it
            // before each file, so two imports must not run at the same time on the same instance.
            DictRgPos = new Dictionary<string, int>();

            // Collects parsed rows until a batch or the final insert writes them. While files are
            // read it is replaced with a new list after each insert, so it is non-null inside the
            // file loop. It can only become null in the final insert block after the loop.
            List<IDataItem> iTables = new List<IDataItem>();

            // Connection settings are stored Base64-encoded in the parameters and decoded once for
            // all batches.
            string sqlserver = Parameter.Profile.Base64Decode(faktoren.SqlServer);
            string sqldatabase = Parameter.Profile.Base64Decode(faktoren.SqlDbo);
            string sqluser = Parameter.Profile.Base64Decode(faktoren.SqlUser);
            string sqlpassword = Parameter.Profile.Base64Decode(faktoren.SqlPassword);

            // Holds the name of the folder containing the file being read. It is declared outside
            // the loop but is overwritten for each file before any data row of that file uses it.
            string subdirname = string.Empty;

            // With batching off, source files are deleted only after the final insert has run.
            List<string> pendingDeletes = new List<string>();
            // A failed insert keeps the files not yet deleted.
            bool gespeichert = true;

            // Every subfolder of the export path is searched. Each match is expected to lie
            // directly in a folder named after the office number.
            List<string> iFiles = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablerechpos.csv".ToLower(), SearchOption.AllDirectories).ToList();
            // The file list is fully built before this loop starts, so deleting files inside the
            // loop does not disturb the enumeration. Files are handled one after another. The
            // state carried from one file to the next is the column map object, the row list, the
            // pending-delete list and the success flag.
            foreach (string fname in iFiles)
            {
                // This try spans reading, parsing, batch flushing and deleting for one file. An
                // exception that escapes the row handlers ends work on this file and moves to the
                // next one. Rows already added to the list stay there and are written by a later
                // insert.
                try
                {
                    // The same path as fname. It is used for reading the CSV and for building the
                    // name of the converted copy at the end of the file.
                    string sfilename = fname;
                    iZeile = 0;
                    // Resetting the counter and the map here makes this file's first row the
                    // header, even if the previous file stopped early or listed its columns in a
                    // different order.
                    DictRgPos.Clear();

                    // The file is split on ";" and read as code page 1252 so that German umlauts
                    // in the column names, such as "Gebühr" and "Tätigkeit", match the dictionary
                    // keys below.
                    List<string[]> iContent = Faktoren.PrepareData(sfilename, new string[] { ";" }, encoding);

                    // DirectoryInfo is built on the file path itself, so Parent yields the folder
                    // that holds the CSV. For a path such as Export\120\datatablerechpos.csv,
                    // subdirname becomes "120".
                    DirectoryInfo dInfo = new DirectoryInfo(fname);
                    // The office number is the immediate parent folder of the CSV file.
                    dInfo = dInfo.Parent; // parent of datatablerechpos.csv

                    subdirname = dInfo.Name; // Kanzlei

                    // Kopfzeile
                    foreach (string[] iHeader in iContent)
                    {
                        // If the header branch throws before the counter is raised, for example
                        // because of a null header cell passed to ContainsKey, the counter stays 0
                        // and the next row of the file is taken as the header instead.
                        try
                        {
                            // The header row is read only while the counter is 0. The counter and
                            // the column map are set back at the start of each file. Each column
                            // name keeps its first index; a repeated name is ignored.
                            if (iZeile == 0)
                            {
                                // Positions are zero-based. They match the index of the same field
                                // in a data row as long as that row has as many separators as the
                                // header; the Zeitraum search below handles rows whose later
                                // fields are shifted.
                                int iPos = 0;
                                foreach (string sHeader in iHeader)
                                {
                                    // Header cells are stored exactly as read. Quotes are not
                                    // removed here, unlike in data fields, and the dictionary uses
                                    // the default case-sensitive comparer. A lookup such as
                                    // "MandantNr" therefore finds a column only when the header
                                    // cell has the same spelling and case and no quotes left in
                                    // it.
                                    if (!DictRgPos.ContainsKey(sHeader))
                                    {
                                        // Example: for the header MandantNr;Mandant;MandantNr the
                                        // map gets MandantNr at 0 and Mandant at 1. The third cell
                                        // is counted but not stored, so any column after it still
                                        // keeps its true index.
                                        DictRgPos.Add(sHeader, iPos);
                                    }
                                    iPos++;
                                }
                                iZeile++;
                            }
                            else
                            {

                                // These values apply to one row only. They are reset for each row,
                                // so a shift found in one line never moves the columns of the next
                                // one.
                                bool modifyoffsedatum = false;
                                // Ranges from 0 to 6. Only the Zeitraum search below sets it, so
                                // when the header has no Zeitraum column, every later field is
                                // read at its header index.
                                int modifyoffset = 0;

                                // Daten ab zweiter Zeile
                                KanzleiRechPos iTable = new KanzleiRechPos();
                                // This inner try isolates one row. An exception anywhere between
                                // here and the list insert discards the half-filled object, and
                                // each continue inside it leaves the row before it reaches the
                                // list.
                                try
                                {

                                    // The office number comes from the name of the folder that
                                    // holds the file, not from the CSV. If that folder name is not
                                    // numeric, every row of the file is skipped.
                                    if (long.TryParse(subdirname, out _))
                                    {
                                        // Convert runs only after TryParse has accepted the same
                                        // text, so it cannot throw here. A folder named 0120 gives
                                        // Kanzlei 120, so the leading zero is also missing from
                                        // KanzleiId.
                                        iTable.Kanzlei = Convert.ToInt64(subdirname);
                                    }
                                    else
                                    {
                                        // The header of such a file was still read, and the file
                                        // is still deleted or queued for deletion afterwards like
                                        // any other. Its rows are therefore lost without a log
                                        // entry.
                                        continue;
                                    }

                                    // A row needs a numeric MandantNr. If the column is missing
                                    // from the header or the value is not a whole number, the row
                                    // is skipped without an error or a log entry.
                                    if (DictRgPos.TryGetValue("MandantNr", out int valueMandant))
                                    {
                                        // Quotes are removed from every field before parsing,
                                        // because values arrive quoted.
                                        if (long.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out _))
                                        {
                                            // Example: the field "10001" in quotes becomes 10001
                                            // once the quotes are removed. Text with surrounding
                                            // spaces, such as 10001 followed by a blank, still
                                            // parses, because long.TryParse accepts leading and
                                            // trailing white space by default.
                                            iTable.Mandant = Convert.ToInt64(iHeader[valueMandant].Replace("\"", string.Empty));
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

                                    // valueMandant is reused as the index for every later lookup.
                                    // Each TryGetValue overwrites it, so it always holds the index
                                    // of the column named in the current condition. The column
                                    // "Mandant" holds the client name, unlike "MandantNr" above.
                                    // When it is absent, Name1 stays null.
                                    if (DictRgPos.TryGetValue("Mandant", out valueMandant))
                                    {
                                        iTable.Name1 = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("AuftragNr", out valueMandant))
                                    {
                                        // Unlike MandantNr, this converts without a check. An
                                        // empty field throws as well as non-numeric text, so a row
                                        // with an empty order number is logged and dropped. When
                                        // the AuftragNr column is missing altogether, Auftrag
                                        // stays 0 and the row is kept.
                                        iTable.Auftrag = Convert.ToInt64(iHeader[valueMandant].Replace("\"", string.Empty));
                                    }

                                    if (DictRgPos.TryGetValue("Auftrag", out valueMandant))
                                    {
                                        iTable.Auftragsbezeichnung = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("LfdNr", out valueMandant))
                                    {
                                        // LfdNr follows the same rule as AuftragNr: a present but
                                        // empty or non-numeric field drops the row, and a missing
                                        // column leaves 0.
                                        iTable.LfdNr = Convert.ToInt64(iHeader[valueMandant].Replace("\"", string.Empty));
                                    }

                                    if (DictRgPos.TryGetValue("TätigkeitNr", out valueMandant))
                                    {
                                        // TätigkeitNr is converted the same way as AuftragNr, so
                                        // an empty field drops the row. The resulting number also
                                        // appears in Nr_Taetigkeitsbezeichnung.
                                        iTable.Taetigkeit = Convert.ToInt64(iHeader[valueMandant].Replace("\"", string.Empty));
                                    }

                                    if (DictRgPos.TryGetValue("Tätigkeit", out valueMandant))
                                    {
                                        iTable.Taetigkeitsbezeichnung = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("Priorität", out valueMandant))
                                    {
                                        // Conversion to int is stricter than the long fields
                                        // above. Besides empty text, a value above 2147483647 or a
                                        // value with decimals, such as 1,5, throws and drops the
                                        // row. Without the column the property keeps its 0
                                        // default.
                                        iTable.Priorität = Convert.ToInt32(iHeader[valueMandant].Replace("\"", string.Empty));
                                    }

                                    if (DictRgPos.TryGetValue("Art", out valueMandant))
                                    {
                                        // Art, Status and RgNr are taken as text after quote
                                        // removal, without trimming. An empty field gives an empty
                                        // string, and a missing column leaves the property null.
                                        iTable.Art = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("Status", out valueMandant))
                                    {
                                        iTable.Status = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("RGNr", out valueMandant))
                                    {
                                        // Keeping the invoice number as text preserves leading
                                        // zeros: a value such as 000815 stays as written.
                                        iTable.RgNr = iHeader[valueMandant].Replace("\"", string.Empty);
                                    }

                                    // DateTime.TryParse uses the current culture, so the date
                                    // format of the export must match that of the machine.
                                    if (DictRgPos.TryGetValue("RGDatum", out valueMandant))
                                    {
                                        // A field that carries a time after the date still parses,
                                        // and the time part is kept. RgDatum, and with it
                                        // FkRgDatum, can therefore hold a time of day, while the
                                        // Jahr, Monat and Tag keys ignore it.
                                        if (DateTime.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out DateTime myDate))
                                        {
                                            iTable.RgDatum = myDate;
                                        }
                                        // SQL Server datetime cannot hold years before 1753. An
                                        // unparsed or very early date is therefore replaced by 30
                                        // Dec 1899, the same default the property starts with. The
                                        // default is also kept when the text does not parse at
                                        // all, because the property keeps its initial value.
                                        if (iTable.RgDatum.Year <= 1753)
                                        {
                                            // The check tests the year of the stored value, so any
                                            // date in 1753 itself, even one late in that year, is
                                            // replaced as well. A date in 1754 is kept.
                                            iTable.RgDatum = new DateTime(1899, 12, 30);
                                        }
                                    }

                                    // Example: Zeitraum is at index 10 and Gebühr at 11. If field
                                    // 10 does not parse as a date but field 12 does, Zeitraum is
                                    // taken from field 12 and the offset becomes 2. Gebühr is then
                                    // read from field 13 and every later column moves two places
                                    // to the right in the same way.
                                    if (DictRgPos.TryGetValue("Zeitraum", out valueMandant))
                                    {
                                        if (DateTime.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out DateTime myDate))
                                        {
                                            // A date found in the Zeitraum column itself sets no
                                            // shift, so the offset stays 0 for the rest of this
                                            // row.
                                            iTable.Zeitraum = myDate;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 1].Replace("\"", string.Empty), out myDate))
                                        {
                                            iTable.Zeitraum = myDate;
                                            // The flag and the offset are always set together, so
                                            // the flag is true exactly when the offset is at least
                                            // 1.
                                            modifyoffsedatum = true;
                                            // With offset 1, every field from Gebühr onward is
                                            // read one column to the right of its header position.
                                            modifyoffset = 1;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 2].Replace("\"", string.Empty), out myDate))
                                        {
                                            iTable.Zeitraum = myDate;
                                            modifyoffsedatum = true;
                                            modifyoffset = 2;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 3].Replace("\"", string.Empty), out myDate))
                                        {
                                            iTable.Zeitraum = myDate;
                                            modifyoffsedatum = true;
                                            modifyoffset = 3;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 4].Replace("\"", string.Empty), out myDate))
                                        {
                                            iTable.Zeitraum = myDate;
                                            modifyoffsedatum = true;
                                            modifyoffset = 4;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 5].Replace("\"", string.Empty), out myDate))
                                        {
                                            iTable.Zeitraum = myDate;
                                            modifyoffsedatum = true;
                                            modifyoffset = 5;
                                        }
                                        else if (DateTime.TryParse(iHeader[valueMandant + 6].Replace("\"", string.Empty), out myDate))
                                        {
                                            // The sixth column to the right is the last candidate.
                                            // Candidates are indexed without a bounds check, so
                                            // when the fields tried so far fail and the next index
                                            // lies past the end of the row, the exception drops
                                            // and logs the row. An empty Zeitraum in the last
                                            // column of a row ends that way.
                                            iTable.Zeitraum = myDate;
                                            modifyoffsedatum = true;
                                            modifyoffset = 6;
                                        }

                                        // The same 1753 floor applies here. When no candidate
                                        // column parsed, Zeitraum keeps its 1899-12-30 default,
                                        // and the offset stays 0.
                                        if (iTable.Zeitraum.Year <= 1753)
                                        {
                                            // Example: a parsed period in the year 1700 is
                                            // replaced by 1899-12-30, and ZeitraumPeriode and
                                            // ZeitraumJahr then report 12 and 1899. The offset
                                            // found by the search is kept even in this case.
                                            iTable.Zeitraum = new DateTime(1899, 12, 30);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Gebühr", out valueMandant))
                                    {
                                        // From this column on, every field is read through the
                                        // offset found for "Zeitraum". The fields before it
                                        // (Mandant through RGDatum) are always read at their
                                        // header position, because they are assumed to sit before
                                        // the shift.
                                        if (modifyoffsedatum)
                                        {

                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // Math.Round with two digits rounds halves to even
                                                // by default: 0.125 becomes 0.12 and 0.375 becomes
                                                // 0.38. The text is parsed twice, once to test it
                                                // and once to convert it.
                                                iTable.Gebuehr = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            // With the flag false the offset is 0, so this branch
                                            // reads the same index that the shifted branch would.
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Gebuehr = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("USt", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // Text fields take the shifted index too. If the shift
                                            // pushes an index past the end of a short row, the
                                            // exception drops and logs the whole row, not just
                                            // this field.
                                            iTable.USt = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.USt = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Standort", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            iTable.Standort = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.Standort = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("GGW", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // GGW follows the amount pattern: shifted index when
                                                // a shift was found, two-place rounding, and 0 when
                                                // the field does not parse.
                                                iTable.GGW = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.GGW = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Zehntelsatz", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // The reduction below works on whatever value this or
                                            // the next branch stored, so it also applies to
                                            // shifted rows.
                                            iTable.Zehntelsatz = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.Zehntelsatz = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }

                                        // A value in the form "a.bcd/e" is reduced to one decimal
                                        // digit before the slash. Example: "3.123/10" becomes
                                        // "3.1/10". Values without "/", or without "." before it,
                                        // are kept as they are. A "." with nothing after it makes Substring
                                        // throw, and the row is dropped.
                                        if (!string.IsNullOrEmpty(iTable.Zehntelsatz))
                                        {
                                            string part1 = string.Empty;
                                            string part2 = string.Empty;
                                            string part3 = string.Empty;

                                            if (iTable.Zehntelsatz.Contains("/"))
                                            {
                                                // The dot test looks only at the text before the
                                                // first slash. A value such as 1/2.55 is kept
                                                // unchanged.
                                                var valueArray = iTable.Zehntelsatz.Split('/');

                                                if (valueArray[0].Contains("."))
                                                {
                                                    var valueArray2 = valueArray[0].Split('.');
                                                    part1 = valueArray2[0];
                                                    // This truncates rather than rounds: 12.75/10
                                                    // becomes 12.7/10, not 12.8/10. If the part before
                                                    // the slash has more than one dot, as in 3.12.5/10,
                                                    // only the first two pieces are used and the result
                                                    // is 3.1/10.
                                                    part2 = valueArray2[1].Substring(0, 1); // 3.123
                                                    part3 = valueArray[1];

                                                    // Only the first two slash-separated parts are kept,
                                                    // so 3.12/10/5 becomes 3.1/10.
                                                    iTable.Zehntelsatz = part1 + "." + part2 + "/" + part3;
                                                }
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Multiplikator", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // The multiplier is kept as text, with no number
                                            // check, so its format depends on the export alone.
                                            iTable.Multiplikator = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.Multiplikator = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Stunden", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // A field that does not parse, such as an empty one,
                                                // leaves Stunden at 0 instead of dropping the row.
                                                // The same holds for every number below that is
                                                // guarded by TryParse.
                                                iTable.Stunden = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Stunden = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Stundensatz", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // The rate is rounded on its own. Nothing here
                                                // multiplies hours by rate, so any product of the
                                                // two is left to later processing.
                                                iTable.Stundensatz = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Stundensatz = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Stückzahl", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // The column name contains "ü" and is found only
                                                // when the header is decoded with the same code page
                                                // as the map keys.
                                                iTable.Stueckzahl = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Stueckzahl = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Stückpreis", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Stueckpreis = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Stueckpreis = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Festbetrag", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // Festbetrag, like the other amounts, keeps the
                                                // value as exported apart from rounding. No sign or
                                                // range check is applied, so negative amounts pass
                                                // through.
                                                iTable.Festbetrag = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Festbetrag = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Pauschale", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Pauschale = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Pauschale = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Postpauschale", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // The shifted index is used here as well; with a
                                                // shift of 3, a header position of 20 is read from
                                                // field 23.
                                                iTable.Postpauschale = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Postpauschale = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Auslagen", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Auslagen = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Auslagen = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Reisekosten", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Reisekosten = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Reisekosten = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column "VZKostenIntern" fills VZintKosten, and
                                    // "VZKostenExtern" below fills VZextKosten. Column and
                                    // property names differ here, so a change to one name must be
                                    // traced to the other by hand.
                                    if (DictRgPos.TryGetValue("VZKostenIntern", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.VZintKosten = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.VZintKosten = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("VZKostenExtern", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.VZextKosten = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.VZextKosten = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The lookup needs the exact header text "Vorausz". A header
                                    // with the full word would not match, and Vorauszahlung would
                                    // stay 0 for every row.
                                    if (DictRgPos.TryGetValue("Vorausz", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Vorauszahlung = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.Vorauszahlung = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Another key with an umlaut, "Erlösaufteilung". The value is
                                    // kept as text without further checks.
                                    if (DictRgPos.TryGetValue("Erlösaufteilung", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            iTable.Erloesaufteilung = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.Erloesaufteilung = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("LEStunden", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.LEStunden = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.LEStunden = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The keys "interneKosten" and "externeKosten" begin in lower
                                    // case. Because the map is case-sensitive, a header such as
                                    // InterneKosten would not be found.
                                    if (DictRgPos.TryGetValue("interneKosten", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.KostenIntern = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.KostenIntern = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("externeKosten", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.KostenExtern = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.KostenExtern = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // DB1 to DB4 follow the same amount pattern: shifted index,
                                    // two-place rounding, and 0 when the field is missing or does
                                    // not parse.
                                    if (DictRgPos.TryGetValue("DB1", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB1 = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB1 = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB2", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB2 = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB2 = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB3", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB3 = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB3 = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB4", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB4 = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.DB4 = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Hauptansprechpartner", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // The contact name is kept as text. The matching
                                            // number is read separately from
                                            // HauptansprechpartnerNr.
                                            iTable.Hauptansprechpartner = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.Hauptansprechpartner = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("HauptansprechpartnerNr", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // Convert.ToInt32 throws on empty or non-numeric text,
                                            // so such a value drops the whole row through the
                                            // catch below.
                                            iTable.HauptansprechpartnerNummer = Convert.ToInt32(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty));
                                        }
                                        else
                                        {
                                            // The unshifted branch follows the same conversion
                                            // rule: an empty or non-numeric number drops the row,
                                            // while a missing column leaves 0.
                                            iTable.HauptansprechpartnerNummer = Convert.ToInt32(iHeader[valueMandant].Replace("\"", string.Empty));
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("ZustaendigerAP", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            iTable.ZustAp = iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            iTable.ZustAp = iHeader[valueMandant].Replace("\"", string.Empty);
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("ZustaendigerAPNr", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // Same conversion as HauptansprechpartnerNr. When the
                                            // column exists, every row needs a whole number here
                                            // or it is logged and dropped.
                                            iTable.ZustApNummer = Convert.ToInt32(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty));
                                        }
                                        else
                                        {
                                            iTable.ZustApNummer = Convert.ToInt32(iHeader[valueMandant].Replace("\"", string.Empty));
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("VolleGebuehr", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {

                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                // The full fee is read independently of Gebuehr. The
                                                // two values are not compared or derived from each
                                                // other here.
                                                iTable.VolleGebuehr = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.VolleGebuehr = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column "GebührOhneVZ" fills GebuehrabzglVZ and is read
                                    // with the same amount rules.
                                    if (DictRgPos.TryGetValue("GebührOhneVZ", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {

                                            if (double.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.GebuehrabzglVZ = Math.Round(Convert.ToDouble(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out double myValue))
                                            {
                                                iTable.GebuehrabzglVZ = Math.Round(Convert.ToDouble(iHeader[valueMandant].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("UStLeistungsdatum", out valueMandant))
                                    {
                                        if (modifyoffsedatum)
                                        {
                                            // The service date follows the shift like every column
                                            // after Zeitraum. An unparsed value leaves the
                                            // 1899-12-30 default, and that default stays in place
                                            // without the floor check.
                                            if (DateTime.TryParse(iHeader[valueMandant + modifyoffset].Replace("\"", string.Empty), out DateTime myDate))
                                            {
                                                iTable.UStLeistungsdatum = myDate;
                                                // The floor is applied only when a date parsed.
                                                // Otherwise the 1899-12-30 default from the property
                                                // initializer remains.
                                                if (iTable.UStLeistungsdatum.Year <= 1753)
                                                {
                                                    iTable.UStLeistungsdatum = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (DateTime.TryParse(iHeader[valueMandant].Replace("\"", string.Empty), out DateTime myDate))
                                            {
                                                iTable.UStLeistungsdatum = myDate;
                                                if (iTable.UStLeistungsdatum.Year <= 1753)
                                                {
                                                    iTable.UStLeistungsdatum = new DateTime(1899, 12, 30);
                                                }
                                            }
                                        }
                                    }

                                    // These keys combine the organisation name with the number,
                                    // for example "OrgA_4711". They keep office and client numbers
                                    // unique across organisations in the dimension tables.
                                    iTable.OrgId = faktoren.OrgId;
                                    // OrgId and OrgIdName are copied unchanged from the parameters
                                    // into each row. Only OrgIdName goes into the composite keys
                                    // below.
                                    iTable.OrgIdName = faktoren.OrgIdName;
                                    // Mandant and Kanzlei are longs by now, so the keys carry no
                                    // quotes or leading zeros; a folder named 0120 yields a key
                                    // ending in _120.
                                    iTable.MandantId = faktoren.OrgIdName + "_" + iTable.Mandant;
                                    iTable.KanzleiId = faktoren.OrgIdName + "_" + iTable.Kanzlei;

                                    // create combination
                                    iTable.Nr_Name1 = string.Format("{0} - {1}", iTable.Mandant, iTable.Name1);
                                    // Each label joins the number and the text with " - ".
                                    // Example: Mandant 10001 and Name1 Beispiel give "10001 -
                                    // Beispiel". A missing text column leaves the text null, which
                                    // string.Format renders as empty, for example "10001 - ".
                                    iTable.Nr_Auftragsbezeichnung = string.Format("{0} - {1}", iTable.Auftrag, iTable.Auftragsbezeichnung);
                                    iTable.Nr_Taetigkeitsbezeichnung = string.Format("{0} - {1}", iTable.Taetigkeit, iTable.Taetigkeitsbezeichnung);

                                    if (iTables != null)
                                    {
                                        // Only rows that passed every lookup above get here, with
                                        // all keys and labels already set, so the insert sees
                                        // complete objects.
                                        iTables.Add(iTable);
                                        // Rows are flushed in batches only when batching is
                                        // switched on. The list is inserted once it grows past the
                                        // configured size, so each batch holds one row more than
                                        // that value. With batching off, every row of every file
                                        // stays in memory until the final insert after the file
                                        // loop.
                                        if (iTables.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                        {
                                            // A new connection helper is built per batch from the
                                            // decoded settings. The target table name must match
                                            // the table used by the final insert below.
                                            BulkInsert2 bulkInsert = new BulkInsert2()
                                            {
                                                database = sqldatabase,
                                                user = sqluser,
                                                password = sqlpassword,
                                                server = sqlserver
                                            };
                                            // The flag is combined with &=, so one failed batch
                                            // keeps it false for the rest of the run. No source
                                            // file is deleted after that point, including files
                                            // whose own rows were written without error.
                                            gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(iTables, "KanzRechnungspositionen");

                                            // The list is released and rebuilt so the next batch
                                            // starts empty. Nothing in the list is read again
                                            // after the insert.
                                            iTables.TrimExcess();
                                            iTables.Clear();
                                            iTables = null;
                                            // GC.Collect forces a full blocking collection, and
                                            // WaitForPendingFinalizers waits for finalizers to
                                            // finish. Each batch adds this pause so that the rows
                                            // just written can be freed before the next rows are
                                            // parsed.
                                            GC.Collect();
                                            GC.WaitForPendingFinalizers();

                                            iTables = new List<IDataItem>();
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Any parse failure in a data row, such as a non-numeric
                                    // AuftragNr passed to Convert.ToInt64 or an index past the end
                                    // of the row, drops only that row and is logged. Processing
                                    // goes on with the next line.
                                    ErrorLogger.Log("Fehler: ", ex);
                                    // The half-filled object is discarded here and nothing from it
                                    // reaches the list, so a row enters an insert either complete
                                    // or not at all.
                                    continue;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // This catch is outside the per-row handler and reports failures in
                            // header handling. A message box appears only for on-premise runs, and
                            // the log is written in every case.
                            if (Statics.ApplicationRunOnpremise)
                            {
                                // MessageBox.Show blocks until the user closes it, so an
                                // on-premise run stops at each failing header row. Other runs only
                                // log the error.
                                MessageBox.Show(ex.Message, "Rechnungspositionen");
                            }
                            ErrorLogger.Log("Fehler: ", ex);
                        }
                    }

                    // With batching on, the rows still waiting are written and deletion runs
                    // after every row of the file has been read, whether or not any row was kept;
                    // with batching off it waits for the final insert. Rows that were skipped or
                    // failed are not written anywhere else, so they are gone once the file is
                    // deleted. A failed insert keeps the file.
                    if (Statics.BatchSizeAktiviert && iTables?.Count > 0)
                    {
                        // This flush writes the rows of the current file that did not fill a full
                        // batch, so all of a file's rows have been sent before its deletion is
                        // decided.
                        BulkInsert2 bulkInsert = new BulkInsert2()
                        {
                            database = sqldatabase,
                            user = sqluser,
                            password = sqlpassword,
                            server = sqlserver
                        };
                        gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(iTables, "KanzRechnungspositionen");
                        // A new list keeps the rows just written from being sent again with the
                        // next file or with the final insert.
                        iTables = new List<IDataItem>();
                    }

                    if (!Statics.BatchSizeAktiviert)
                    {
                        // With batching off, the file is queued even when none of its rows was
                        // kept. Whether it is deleted is decided only after the final insert.
                        pendingDeletes.Add(fname);
                    }
                    else if (gespeichert && File.Exists(fname))
                    {
                        // The flag checked before this block reflects every insert of the run so
                        // far, including those of earlier files, not only this file's.
                        try
                        {
                            File.Delete(fname);
                        }
                        catch (Exception ex)
                        {
                            // A failed delete is logged, shows a message only for on-premise runs,
                            // and does not stop the run. The same file is then read again on the next run.
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            }
                            ErrorLogger.Log("Fehler: ", ex);
                        }
                    }

                    // A "-konvertiert" copy of the same CSV, if present in the same folder, is
                    // removed too. The name is built by dropping ".csv" from the file name, so
                    // "datatablerechpos.csv" maps to "datatablerechpos-konvertiert.csv".
                    string directoryName = Path.GetDirectoryName(fname);
                    // The converted copy is deleted in both batching modes and whether or not the
                    // insert succeeded, because this step does not check the flag. Replace removes
                    // every ".csv" in the name, not only the extension.
                    string outputname = new FileInfo(sfilename).Name.Replace(".csv", string.Empty) + "-konvertiert" + ".csv";
                    if (File.Exists(Path.Combine(directoryName, outputname)))
                    {
                        try
                        {
                            File.Delete(Path.Combine(directoryName, outputname));
                        }
                        catch (Exception ex)
                        {
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            }
                            ErrorLogger.Log("Fehler: ", ex);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // This catches failures of the whole file, such as reading errors in
                    // PrepareData. The file is then left in place and the next file is processed.
                    if (Statics.ApplicationRunOnpremise)
                    {
                        // The file stays on disk and is read again on the next run. Rows of it
                        // that a batch had already written before the failure are then sent a
                        // second time.
                        MessageBox.Show(ex.Message, "datatablerechpos");
                    }
                    ErrorLogger.Log("Fehler: ", ex);
                }
            }

            // Every row when batching is off, or what a file that stopped early left, is inserted
            // here. An empty list causes no database call.
            if (iTables != null)
            {
                // When batching is off, this is the only insert, so one call writes the rows of
                // every file read in this run.
                if (iTables.Count > 0)
                {
                    BulkInsert2 bulkInsert = new BulkInsert2()
                    {
                        database = sqldatabase,
                        user = sqluser,
                        password = sqlpassword,
                        server = sqlserver
                    };
                    // It uses the same table name as the batch inserts. Its result also feeds the
                    // flag that decides the queued deletions below.
                    gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(iTables, "KanzRechnungspositionen");

                    iTables.TrimExcess();
                    iTables.Clear();
                    iTables = null;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                }
            }

            // Queued deletions exist only when batching is off. They run after the final insert,
            // so if that insert failed, every file of the run stays on disk and is read again next
            // time.
            foreach (string pending in pendingDeletes)
            {
                // A file removed between reading and this point fails the Exists check and is
                // skipped without an error.
                if (gespeichert && File.Exists(pending))
                {
                    try
                    {
                        File.Delete(pending);
                    }
                    catch (Exception ex)
                    {
                        if (Statics.ApplicationRunOnpremise)
                        {
                            MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                        // A failed delete for one queued file is reported, and the loop goes on
                        // with the next file. The undeleted file is picked up again by the next
                        // run.
                        ErrorLogger.Log("Fehler: ", ex);
                    }
                }
            }

            // The list is set to null right after the final insert. When rows were inserted here,
            // the caller receives null. It receives an empty list only when nothing was left for
            // this final insert.
            return iTables;
        }
        #endregion
    }
}
#endregion
