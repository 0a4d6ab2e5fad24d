/*
 * Reads every semicolon-separated invoice line export found below a configured folder and
 * bulk-loads the rows into the KanzRechnungspositionen table for one organisation.
 * Get_Kanzlei_RechPos first clears that organisation's earlier rows. It then reads each file: the
 * first row fills the shared header map DictRgPos, and every later row becomes a new
 * KanzleiRechPos whose fields are looked up by header name, converted, rounded and labelled.
 * Finished rows from all files collect in one list, which is flushed through BulkInsert2 in
 * batches and once more at the end. The processed files and their converted siblings are deleted
 * only when every insert reported success.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// This is one invoice line item from an office export, ready for bulk loading into
    /// KanzRechnungspositionen. The instance that runs Get_Kanzlei_RechPos only acts as a loader.
    /// Every row becomes a new instance.
    /// </summary>
    public class KanzleiRechPos : IDataItem
    {
        /// <summary>
        /// This is set when each row object is created, so rows from one run carry slightly
        /// different times.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        /// <summary>
        /// Copied from faktoren.OrgId for every row, so all rows of one run carry the same value
        /// whatever folder they come from.
        /// </summary>
        public string OrgId { get; private set; }

        /// <summary>
        /// Copied from faktoren.OrgIdName. The same value chooses which earlier rows are cleared
        /// before loading, and it prefixes MandantId and KanzleiId.
        /// </summary>
        public string OrgIdName { get; private set; }

        /// <summary>
        /// Built from OrgIdName and Mandant joined by an underscore. It is composed after all
        /// columns are read, so it always matches the Mandant stored on the same row.
        /// </summary>
        public string MandantId { get; private set; }

        /// <summary>
        /// Built from OrgIdName and the folder-derived Kanzlei number in the same way as MandantId,
        /// so offices of different organisations get distinct ids.
        /// </summary>
        public string KanzleiId { get; private set; }

        /// <summary>
        /// Filled from the name of the folder that holds the export, not from any column. All rows
        /// of one file therefore share the same Kanzlei.
        /// </summary>
        public long Kanzlei { get; set; }

        /// <summary>
        /// Filled from the MandantNr column. A row without a whole number there is skipped, so
        /// every row that reaches the table has a value read from the file.
        /// </summary>
        public long Mandant { get; set; }

        /// <summary>
        /// Filled from the column headed "Mandant", which holds the name. The number comes from the
        /// separate MandantNr column.
        /// </summary>
        public string Name1 { get; set; }

        /// <summary>
        /// Display label joining Mandant and Name1, built once all columns of the row have been
        /// read.
        /// </summary>
        public string Nr_Name1 { get; private set; }

        /// <summary>
        /// Filled from AuftragNr. It stays 0 when that header is missing from the file.
        /// </summary>
        public long Auftrag { get; set; }

        /// <summary>
        /// Filled from the column headed "Auftrag", the text counterpart of AuftragNr.
        /// </summary>
        public string Auftragsbezeichnung { get; set; }

        /// <summary>
        /// Label joining Auftrag and Auftragsbezeichnung, built the same way as Nr_Name1.
        /// </summary>
        public string Nr_Auftragsbezeichnung { get; private set; }

        /// <summary>
        /// Filled from LfdNr without a prior check, so a row reaches the list only when its LfdNr
        /// cell, if the header exists, converts to a whole number.
        /// </summary>
        public long LfdNr { get; set; }

        /// <summary>
        /// Filled from TätigkeitNr. It stays 0 when that header is missing.
        /// </summary>
        public long Taetigkeit { get; set; }

        /// <summary>
        /// Filled from the column headed "Tätigkeit".
        /// </summary>
        public string Taetigkeitsbezeichnung { get; set; }

        /// <summary>
        /// Label joining Taetigkeit and Taetigkeitsbezeichnung, built after all columns are read.
        /// </summary>
        public string Nr_Taetigkeitsbezeichnung { get; private set; }

        /// <summary>
        /// Art, Status and RgNr are copied as text with quotes removed. They are read at their
        /// header positions, before the Zeitraum shift of the row is known.
        /// </summary>
        public string Art { get; set; }

        public string Status { get; set; }

        public string RgNr { get; set; }

        /// <summary>
        /// Filled from RGDatum. It stays null when the header is missing, when the cell does not
        /// parse as a date in the current culture, or when the year is before 1900.
        /// </summary>
        public DateTime? RgDatum { get; set; }

        /// <summary>
        /// This is the same value as RgDatum under a second column name for the target table.
        /// </summary>
        public DateTime? FkRgDatum => RgDatum;

        /// <summary>
        /// Year, month and day of RgDatum for separate columns in the target table. Each is null
        /// whenever RgDatum is null, so a bad date never yields zeros.
        /// </summary>
        public int? RgDatum_Jahr => RgDatum?.Year;

        public int? RgDatum_Monat => RgDatum?.Month;

        public int? RgDatum_Tag => RgDatum?.Day;

        /// <summary>
        /// Set by the column scan in Get_Kanzlei_RechPos. It stays null when no probed cell parses
        /// as a date or the parsed year is before 1900.
        /// </summary>
        public DateTime? Zeitraum { get; set; }

        /// <summary>
        /// Only month and year of Zeitraum are exposed, so any day within the month gives the same
        /// period.
        /// </summary>
        public int? ZeitraumPeriode => Zeitraum?.Month;

        /// <summary>
        /// Year of Zeitraum, paired with ZeitraumPeriode. Both are null when Zeitraum is null.
        /// </summary>
        public int? ZeitraumJahr => Zeitraum?.Year;

        /// <summary>
        /// Filled from "Gebühr" and rounded to two decimals. A cell that does not parse as a number
        /// leaves 0 rather than dropping the row. Most double fields below follow the same pattern.
        /// </summary>
        public double Gebuehr { get; set; }

        /// <summary>
        /// Kept as text, so no number check or rounding applies and any cell content is accepted.
        /// </summary>
        public string USt { get; set; }

        /// <summary>
        /// Kept as text from the Standort column, read at the shifted position when the Zeitraum
        /// scan moved.
        /// </summary>
        public string Standort { get; set; }

        /// <summary>
        /// Filled from GGW as a rounded number, or left at 0 when the cell does not parse.
        /// </summary>
        public double GGW { get; set; }

        /// <summary>
        /// Stored as read, except that a value shaped like "a.b/c" is cut to one digit after the
        /// dot before it is stored.
        /// </summary>
        public string Zehntelsatz { get; set; }

        /// <summary>
        /// Kept as text, so values are stored without conversion even when they look numeric.
        /// </summary>
        public string Multiplikator { get; set; }

        /// <summary>
        /// Rounded with Math.Round to two decimals, which by default rounds a midpoint to even, so
        /// 0.125 becomes 0.12 while 0.375 becomes 0.38.
        /// </summary>
        public double Stunden { get; set; }

        public double Stundensatz { get; set; }

        /// <summary>
        /// Filled from the column headed "Stückzahl", with the umlaut, as a rounded number.
        /// </summary>
        public double Stueckzahl { get; set; }

        /// <summary>
        /// Filled from the column headed "Stückpreis" as a rounded number.
        /// </summary>
        public double Stueckpreis { get; set; }

        public double Festbetrag { get; set; }

        public double Pauschale { get; set; }

        /// <summary>
        /// Filled from Postpauschale as a rounded number, or 0 when the cell does not parse.
        /// </summary>
        public double Postpauschale { get; set; }

        public double Auslagen { get; set; }

        public double Reisekosten { get; set; }

        /// <summary>
        /// Filled from the column headed "VZKostenIntern"; the header and property names differ.
        /// </summary>
        public double VZintKosten { get; set; }

        /// <summary>
        /// Filled from the column headed "VZKostenExtern".
        /// </summary>
        public double VZextKosten { get; set; }

        /// <summary>
        /// Filled from the column headed "Vorausz".
        /// </summary>
        public double Vorauszahlung { get; set; }

        /// <summary>
        /// Filled as text from the column headed "Erlösaufteilung".
        /// </summary>
        public string Erloesaufteilung { get; set; }

        public double LEStunden { get; set; }

        /// <summary>
        /// Filled from the column headed "interneKosten".
        /// </summary>
        public double KostenIntern { get; set; }

        /// <summary>
        /// Filled from the column headed "externeKosten".
        /// </summary>
        public double KostenExtern { get; set; }

        /// <summary>
        /// DB1 to DB4 are filled from columns with the same names, each rounded to two decimals or
        /// left at 0.
        /// </summary>
        public double DB1 { get; set; }

        public double DB2 { get; set; }

        public double DB3 { get; set; }

        public double DB4 { get; set; }

        public string Hauptansprechpartner { get; set; }

        /// <summary>
        /// Filled as text from the column headed "ZustaendigerAP".
        /// </summary>
        public string ZustAp { get; set; }

        /// <summary>
        /// Priorität and the two contact numbers stay 0 when their column is absent from the
        /// header.
        /// </summary>
        public int Priorität { get; set; } = 0;

        /// <summary>
        /// Filled from HauptansprechpartnerNr. When that header exists, a cell that does not
        /// convert to an int keeps the row out of the list.
        /// </summary>
        public int HauptansprechpartnerNummer { get; set; } = 0;

        /// <summary>
        /// Filled from ZustaendigerAPNr under the same rule as HauptansprechpartnerNummer.
        /// </summary>
        public int ZustApNummer { get; set; } = 0;

        /// <summary>
        /// Filled from VolleGebuehr as a rounded number.
        /// </summary>
        public double VolleGebuehr { get; set; }

        /// <summary>
        /// Filled from the column headed "GebührOhneVZ".
        /// </summary>
        public double GebuehrabzglVZ { get; set; }

        /// <summary>
        /// Filled from UStLeistungsdatum under the same parse and 1900 rule as RgDatum, but read at
        /// the shifted position.
        /// </summary>
        public DateTime? UStLeistungsdatum { get; set; }

        /// <summary>
        /// Header map for the file being read. It lives on the loader instance, and row instances
        /// created in the loop never fill it, so on them it stays null.
        /// </summary>
        private Dictionary<string, int> DictRgPos { get; set; }

        /// <summary>
        /// Code page 1252 is Windows Western European.
        /// </summary>
        private Encoding encoding { get; set; } = Encoding.GetEncoding(1252);//1252

        /// <summary>
        /// Reads every export file below faktoren.Path_AddisonData, clears this organisation's
        /// earlier rows, bulk-loads the parsed rows and, unless an insert fails, deletes the
        /// processed files. Rows that fail to parse are dropped individually, so a partly bad file
        /// still loads its good rows.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_RechPos(GallaNex gallaNex, Faktoren faktoren)
        {
            // Tells the header row from data rows. It is 0 before a file's first row and 1
            // afterwards, and it never grows beyond 1.
            int count = 0;
            // This maps a header name to its column position. It is rebuilt for every file from
            // that file's first row.
            DictRgPos = new Dictionary<string, int>();

            // Collects rows across all files until a flush or the final insert. After each flush
            // it is replaced by a new list, and after the final insert it is set to null.
            List<IDataItem> list_Sap = new List<IDataItem>();

            #region SQL
            // The connection settings pass through Profile.Base64Decode before use. The decoded
            // values serve both the clearing connection and every BulkInsert2 created below.
            string serverName = Profile.Base64Decode(faktoren.SqlServer);
            string sql_Database = Profile.Base64Decode(faktoren.SqlDbo);

            // User and password are kept as decoded strings for the rest of the method and handed
            // to each BulkInsert2.
            string sql_User = Profile.Base64Decode(faktoren.SqlUser);
            string sql_Password = Profile.Base64Decode(faktoren.SqlPassword);

            #endregion SQL

            // Holds the current file's folder name. It is reassigned at the start of each file,
            // before any row of that file reads it.
            string kanzlId = string.Empty;

            // The export is searched for in every subfolder. Each match is treated as one office's
            // export, and its parent folder name becomes the Kanzlei number.
            var files = Directory.EnumerateFiles(faktoren.Path_AddisonData, "datatablerechpos.csv", SearchOption.AllDirectories).ToList();
            // Paths are only collected here. They are deleted after the final insert, so no file
            // is removed while some of its rows may still be unwritten.
            var zuLoeschendeDateien = new List<string>();
            // Starts true and is ANDed with each insert result, so a single failed insert keeps it
            // false for the rest of the run.
            bool gespeichert = true;

            // With no export files the method skips both the clearing and the loop, and it returns
            // an empty list.
            if (files.Count > 0)
            {
                // This connection is used only for clearing and is disposed right after. The bulk
                // inserts get the connection settings instead of this connection.
                using (SqlConnection sqlCon = Sql_Helper.ErstelleVerbindung_Datenbank(serverName, sql_Database, sql_User, sql_Password, out bool isConnected))
                {
                    // isConnected comes from the helper's out parameter. When it is false, the
                    // using block ends without clearing anything.
                    if (isConnected)
                    {
                        // The organisation's earlier rows are cleared once, before any file is
                        // read, and only when at least one export file exists. With no files, the
                        // table keeps its old rows. If the connection fails here, nothing is
                        // cleared, but the rows below are still loaded.
                        Sql_Helper.ClearTable_Initial_Values_OrgIdName(sqlCon, "KanzRechnungspositionen", faktoren.OrgIdName, false);
                    }
                }
            }

            // Files are handled one after another in the order EnumerateFiles returned them.
            // Because all files share list_Sap, one batch may mix rows of several offices.
            foreach (var datei in files)
            {
                // This try wraps a whole file, so a failure while reading it or setting it up
                // skips only that file.
                try
                {
                    // Resetting count makes the first row of every file be read as its header.
                    count = 0;
                    // Clearing the map means that a header present in an earlier file but missing
                    // here is no longer found, so its field keeps its default for this file's
                    // rows.
                    DictRgPos.Clear();

                    // Rows are split on ";" and decoded as Windows-1252. Each cell's quotes are
                    // removed field by field below, and every double quote is removed, not only
                    // the outer ones.
                    var listSapFaktoren = Faktoren.PrepareData(datei, new string[] { ";" }, encoding);

                    // Parent of the file path is the folder that holds the file. Name gives only
                    // that folder's last segment, not the full path.
                    DirectoryInfo diFile = new DirectoryInfo(datei);
                    diFile = diFile.Parent;
                    kanzlId = diFile.Name;


                    // Folder of the current file, used to build the path of the converted sibling
                    // that is marked for deletion.
                    string fldr = Path.GetDirectoryName(datei);
                    // This is the name of a converted sibling file, for example
                    // "datatablerechpos.csv" gives "datatablerechpos-konvertiert.csv". Replace
                    // removes every ".csv" in the name, not only the extension.
                    string fileName = $"{new FileInfo(datei).Name.Replace(".csv", string.Empty)}-konvertiert.csv";

                    // Each item is one row's cells, read by position. The header row and the data
                    // rows go through the same loop.
                    foreach (var item in listSapFaktoren)
                    {
                        // This try catches what escapes the field block. The inner try inside
                        // Prepare_Data already handles most conversion failures.
                        try
                        {
                            // count is reset for each file, so DictRgPos is built from the first row
                            // of each file, and every file is read with its own column layout.
                            if (count == 0)
                            {
                                // Position of the current header cell, counted from 0 so it
                                // matches the row's indexer.
                                int feldCount = 0;
                                // Header cells are stored as read, without the quote removal
                                // applied to data cells. They are matched below by exact,
                                // case-sensitive text, so "mandantnr" would not find MandantNr.
                                foreach (string value in item)
                                {
                                    // If a header name appears twice, the first column wins and
                                    // later ones are ignored. feldCount still counts every column, so
                                    // the positions stay aligned with the row.
                                    if (!DictRgPos.ContainsKey(value))
                                    {
                                        DictRgPos.Add(value, feldCount);
                                    }

                                    feldCount++;
                                }

                                // After the header, count becomes 1 and stays there, so every
                                // later row of the file takes the data branch.
                                count++;
                            }
                            else
                            {
                                // isOrderChanged and index describe the Zeitraum shift of this row
                                // only. Every row starts unshifted.
                                bool isOrderChanged = false;
                                int index = 0;

                                // A fresh instance for each data row. Its Exportdatum is taken at
                                // this point.
                                var kanzleiRech = new KanzleiRechPos();

                                #region Prepare_Data
                                // Every exception thrown inside this block drops the current row
                                // through the catch at the end of the block.
                                try
                                {
                                    // Kanzlei comes from the name of the folder that holds the
                                    // file, for example ...\123\datatablerechpos.csv gives 123. If
                                    // the folder name is not a number, every row of that file is
                                    // skipped, but the file is still deleted afterwards.
                                    if (long.TryParse(kanzlId, out _))
                                    {
                                        // TryParse has already succeeded on the same text, so this
                                        // conversion cannot fail here.
                                        kanzleiRech.Kanzlei = Convert.ToInt64(kanzlId);
                                    }
                                    else
                                    {
                                        // continue moves to the next row of the file. The instance
                                        // is discarded without being added.
                                        continue;
                                    }

                                    // MandantNr is the only mandatory column. If the header lacks
                                    // it, or the cell is not a whole number after quotes are
                                    // removed, the row is skipped without an error.
                                    if (DictRgPos.TryGetValue("MandantNr", out int i))
                                    {
                                        // Quotes are removed both before the check and before the
                                        // conversion, so both see the same text.
                                        if (long.TryParse(item[i].Replace("\"", string.Empty), out _))
                                        {
                                            kanzleiRech.Mandant = Convert.ToInt64(item[i].Replace("\"", string.Empty));
                                        }
                                        else
                                        {
                                            // A blank or non-numeric MandantNr cell drops the row
                                            // here, before any other column is read.
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        // Without a MandantNr header, no row of the file is
                                        // loaded, yet the file is still marked for deletion.
                                        continue;
                                    }

                                    // The name column is optional. When it is missing, Name1 stays
                                    // null and the label ends after the dash.
                                    if (DictRgPos.TryGetValue("Mandant", out i))
                                    {
                                        kanzleiRech.Name1 = item[i].Replace("\"", string.Empty);
                                    }

                                    // AuftragNr is optional as a header, but when it exists its
                                    // cell must convert.
                                    if (DictRgPos.TryGetValue("AuftragNr", out i))
                                    {
                                        // Unlike MandantNr, this uses Convert.ToInt64 without a
                                        // check. An empty or non-numeric AuftragNr throws and the
                                        // row is dropped by the catch below. The same applies to
                                        // LfdNr, TätigkeitNr and Priorität.
                                        kanzleiRech.Auftrag = Convert.ToInt64(item[i].Replace("\"", string.Empty));
                                    }

                                    // Text cells keep any content. Only double quotes are removed.
                                    if (DictRgPos.TryGetValue("Auftrag", out i))
                                    {
                                        kanzleiRech.Auftragsbezeichnung = item[i].Replace("\"", string.Empty);
                                    }

                                    // Same rule as AuftragNr: an optional header, but a required
                                    // whole number when present.
                                    if (DictRgPos.TryGetValue("LfdNr", out i))
                                    {
                                        kanzleiRech.LfdNr = Convert.ToInt64(item[i].Replace("\"", string.Empty));
                                    }

                                    // TätigkeitNr follows the same rule as AuftragNr.
                                    if (DictRgPos.TryGetValue("TätigkeitNr", out i))
                                    {
                                        kanzleiRech.Taetigkeit = Convert.ToInt64(item[i].Replace("\"", string.Empty));
                                    }

                                    if (DictRgPos.TryGetValue("Tätigkeit", out i))
                                    {
                                        kanzleiRech.Taetigkeitsbezeichnung = item[i].Replace("\"", string.Empty);
                                    }

                                    // Converted to int, so a value beyond the int range throws as
                                    // well and drops the row.
                                    if (DictRgPos.TryGetValue("Priorität", out i))
                                    {
                                        kanzleiRech.Priorität = Convert.ToInt32(item[i].Replace("\"", string.Empty));
                                    }

                                    // Art is read as text at its header position.
                                    if (DictRgPos.TryGetValue("Art", out i))
                                    {
                                        kanzleiRech.Art = item[i].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("Status", out i))
                                    {
                                        kanzleiRech.Status = item[i].Replace("\"", string.Empty);
                                    }

                                    // The invoice number is kept as text, so leading zeros
                                    // survive.
                                    if (DictRgPos.TryGetValue("RGNr", out i))
                                    {
                                        kanzleiRech.RgNr = item[i].Replace("\"", string.Empty);
                                    }

                                    if (DictRgPos.TryGetValue("RGDatum", out i))
                                    {
                                        // Values that do not parse as a date, and dates before
                                        // 1900, leave RgDatum null. The derived year, month and
                                        // day columns are then null as well. The same rule applies
                                        // to UStLeistungsdatum below.
                                        if (DateTime.TryParse(item[i].Replace("\"", string.Empty), out DateTime dt))
                                        {
                                            // Dates from the year 1900 on are kept. Earlier ones
                                            // leave RgDatum null without dropping the row.
                                            if (dt.Year >= 1900)
                                            {
                                                kanzleiRech.RgDatum = dt;
                                            }
                                        }
                                    }


                                    // Some rows do not have the Zeitraum date at its header
                                    // position. The code looks up to six columns to the right for
                                    // the first value that parses as a date. The number of columns
                                    // it moved becomes index, and every column handled after this
                                    // point is read at its header position plus index. For
                                    // example, with Zeitraum at 20 and the date found at 22, index
                                    // is 2 and Gebühr is read two columns right of its header.
                                    // Columns handled before this step, from MandantNr to RGDatum,
                                    // are always read at their header positions.
                                    if (DictRgPos.TryGetValue("Zeitraum", out i))
                                    {
                                        // If a row is too short for one of the probes, item[i + k]
                                        // throws. The catch further down then drops the whole row.
                                        if (DateTime.TryParse(item[i].Replace("\"", string.Empty), out DateTime dt))
                                        {
                                            // The date sits at the header position itself, so
                                            // index and isOrderChanged keep their unshifted
                                            // values.
                                            kanzleiRech.Zeitraum = dt;
                                        }
                                        else if (DateTime.TryParse(item[i + 1].Replace("\"", string.Empty), out DateTime dt1))
                                        {
                                            kanzleiRech.Zeitraum = dt1;
                                            isOrderChanged = true;
                                            // The offset equals the number of columns moved. Each
                                            // later lookup adds it to its header position.
                                            index = 1;
                                        }
                                        else if (DateTime.TryParse(item[i + 2].Replace("\"", string.Empty), out DateTime dt2))
                                        {
                                            kanzleiRech.Zeitraum = dt2;
                                            isOrderChanged = true;
                                            // Any cell that the current culture accepts as a date
                                            // ends the scan, even one that belongs to another
                                            // column.
                                            index = 2;
                                        }
                                        else if (DateTime.TryParse(item[i + 3].Replace("\"", string.Empty), out DateTime dt3))
                                        {
                                            kanzleiRech.Zeitraum = dt3;
                                            isOrderChanged = true;
                                            index = 3;
                                        }
                                        else if (DateTime.TryParse(item[i + 4].Replace("\"", string.Empty), out DateTime dt4))
                                        {
                                            kanzleiRech.Zeitraum = dt4;
                                            isOrderChanged = true;
                                            index = 4;
                                        }
                                        else if (DateTime.TryParse(item[i + 5].Replace("\"", string.Empty), out DateTime dt5))
                                        {
                                            kanzleiRech.Zeitraum = dt5;
                                            isOrderChanged = true;
                                            index = 5;

                                        }
                                        else if (DateTime.TryParse(item[i + 6].Replace("\"", string.Empty), out DateTime dt6))
                                        {
                                            kanzleiRech.Zeitraum = dt6;
                                            isOrderChanged = true;
                                            // Six columns to the right is the farthest probe. If
                                            // none parses, Zeitraum stays null and the row keeps
                                            // the unshifted layout.
                                            index = 6;
                                        }

                                        // A Zeitraum date found by the scan before 1900 is also
                                        // discarded. index and isOrderChanged keep the shift even
                                        // so.
                                        if (kanzleiRech.Zeitraum is DateTime cc && cc.Year < 1900)
                                        {
                                            // Only Zeitraum is cleared; the row itself is kept.
                                            kanzleiRech.Zeitraum = null;
                                        }
                                    }

                                    // Gebühr is the first column read with the shift applied.
                                    if (DictRgPos.TryGetValue("Gebühr", out i))
                                    {
                                        // The shift is all or nothing. When isOrderChanged is
                                        // false, index stays 0 and the header position is used
                                        // unchanged. When the date was found at the header
                                        // position itself, no shift applies even though a date was
                                        // parsed.
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                // The value is parsed a second time for the
                                                // assignment, then rounded to two decimals.
                                                kanzleiRech.Gebuehr = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Gebuehr = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // USt is copied as text from the shifted or unshifted
                                    // position, with no conversion.
                                    if (DictRgPos.TryGetValue("USt", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.USt = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.USt = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // Standort follows the same shifted-or-unshifted text rule as
                                    // USt.
                                    if (DictRgPos.TryGetValue("Standort", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.Standort = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.Standort = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // GGW follows the numeric pattern of Gebühr.
                                    if (DictRgPos.TryGetValue("GGW", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.GGW = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.GGW = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The raw text is stored first, then normalised in place
                                    // below.
                                    if (DictRgPos.TryGetValue("Zehntelsatz", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.Zehntelsatz = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.Zehntelsatz = item[i].Replace("\"", string.Empty);
                                        }

                                        // An empty or missing cell skips the normalisation, so the
                                        // field stays as read.
                                        if (!string.IsNullOrEmpty(kanzleiRech.Zehntelsatz))
                                        {
                                            // The three parts of the normalised value: the digits
                                            // before the dot, the single digit kept after it, and
                                            // the part after the slash.
                                            string vorKomma = string.Empty;
                                            string nachKomma = string.Empty;
                                            string nenner = string.Empty;

                                            // Only values shaped like "a.b/c" are rewritten,
                                            // keeping one digit after the dot. For example,
                                            // "6.50/10" becomes "6.5/10" and "3.25/10" becomes
                                            // "3.2/10", with no rounding. A value without a slash,
                                            // or without a dot before the slash, is stored as read.
                                            if (kanzleiRech.Zehntelsatz.Contains("/"))
                                            {
                                                // Split breaks at every slash, but only the first
                                                // two parts are used, so "6.5/10/2" is stored as
                                                // "6.5/10".
                                                var strArr = kanzleiRech.Zehntelsatz.Split('/');
                                                if (strArr[0].Contains("."))
                                                {
                                                    // Split breaks at every dot, but only the first two
                                                    // parts are used, so "1.25.0/10" is stored as
                                                    // "1.2/10".
                                                    var strArr1 = strArr[0].Split('.');

                                                    // If the part before the slash has nothing after its
                                                    // dot, for example "6./10", strArr1[1] is empty.
                                                    // That line throws and the row is dropped.
                                                    vorKomma = strArr1[0];
                                                    // Substring(0, 1) keeps the first character only, so
                                                    // the value is truncated, not rounded.
                                                    nachKomma = strArr1[1].Substring(0, 1);
                                                    nenner = strArr[1];

                                                    // The value is rebuilt with a dot as separator,
                                                    // whatever the culture.
                                                    kanzleiRech.Zehntelsatz = $"{vorKomma}.{nachKomma}/{nenner}";
                                                }
                                            }
                                        }
                                    }

                                    // Multiplikator is stored as text at the shifted or unshifted
                                    // position.
                                    if (DictRgPos.TryGetValue("Multiplikator", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.Multiplikator = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.Multiplikator = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // Stunden follows the numeric pattern: TryParse, then a
                                    // rounded conversion, or 0.
                                    if (DictRgPos.TryGetValue("Stunden", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stunden = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stunden = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Stundensatz follows the same numeric pattern.
                                    if (DictRgPos.TryGetValue("Stundensatz", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stundensatz = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stundensatz = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The header name has an umlaut, while the property name does
                                    // not.
                                    if (DictRgPos.TryGetValue("Stückzahl", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stueckzahl = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stueckzahl = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("Stückpreis", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stueckpreis = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Stueckpreis = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Festbetrag follows the same numeric pattern.
                                    if (DictRgPos.TryGetValue("Festbetrag", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Festbetrag = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Festbetrag = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // In the unshifted branch index is 0, so both branches read
                                    // the same cell when no shift applies.
                                    if (DictRgPos.TryGetValue("Pauschale", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Pauschale = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Pauschale = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Postpauschale uses the same index rule as Pauschale.
                                    if (DictRgPos.TryGetValue("Postpauschale", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Postpauschale = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Postpauschale = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Auslagen follows the numeric pattern.
                                    if (DictRgPos.TryGetValue("Auslagen", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Auslagen = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Auslagen = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // Reisekosten follows the numeric pattern.
                                    if (DictRgPos.TryGetValue("Reisekosten", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Reisekosten = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Reisekosten = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column VZKostenIntern fills the property VZintKosten.
                                    if (DictRgPos.TryGetValue("VZKostenIntern", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VZintKosten = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VZintKosten = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column VZKostenExtern fills the property VZextKosten.
                                    if (DictRgPos.TryGetValue("VZKostenExtern", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VZextKosten = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VZextKosten = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The short header "Vorausz" fills Vorauszahlung.
                                    if (DictRgPos.TryGetValue("Vorausz", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Vorauszahlung = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.Vorauszahlung = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column Erlösaufteilung is stored as text.
                                    if (DictRgPos.TryGetValue("Erlösaufteilung", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.Erloesaufteilung = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.Erloesaufteilung = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // LEStunden follows the numeric pattern.
                                    if (DictRgPos.TryGetValue("LEStunden", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.LEStunden = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.LEStunden = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column interneKosten fills KostenIntern.
                                    if (DictRgPos.TryGetValue("interneKosten", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.KostenIntern = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.KostenIntern = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column externeKosten fills KostenExtern.
                                    if (DictRgPos.TryGetValue("externeKosten", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.KostenExtern = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.KostenExtern = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // DB1 to DB4 are handled one after another with identical
                                    // logic.
                                    if (DictRgPos.TryGetValue("DB1", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB1 = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB1 = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB2", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB2 = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB2 = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB3", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB3 = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB3 = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    if (DictRgPos.TryGetValue("DB4", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB4 = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.DB4 = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The contact name is stored as text; its number comes from
                                    // the next column lookup.
                                    if (DictRgPos.TryGetValue("Hauptansprechpartner", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.Hauptansprechpartner = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.Hauptansprechpartner = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // Unlike the double fields, these numbers have no TryParse
                                    // guard, so a bad cell throws instead of leaving 0.
                                    if (DictRgPos.TryGetValue("HauptansprechpartnerNr", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            // Convert.ToInt32 throws on an empty cell, so a row
                                            // with a blank HauptansprechpartnerNr or
                                            // ZustaendigerAPNr is dropped entirely rather than
                                            // kept with 0.
                                            kanzleiRech.HauptansprechpartnerNummer = Convert.ToInt32(item[i + index].Replace("\"", string.Empty));
                                        }
                                        else
                                        {
                                            kanzleiRech.HauptansprechpartnerNummer = Convert.ToInt32(item[i].Replace("\"", string.Empty));
                                        }
                                    }

                                    // The column ZustaendigerAP fills ZustAp as text.
                                    if (DictRgPos.TryGetValue("ZustaendigerAP", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.ZustAp = item[i + index].Replace("\"", string.Empty);
                                        }
                                        else
                                        {
                                            kanzleiRech.ZustAp = item[i].Replace("\"", string.Empty);
                                        }
                                    }

                                    // ZustaendigerAPNr is converted without a check, like
                                    // HauptansprechpartnerNr.
                                    if (DictRgPos.TryGetValue("ZustaendigerAPNr", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            kanzleiRech.ZustApNummer = Convert.ToInt32(item[i + index].Replace("\"", string.Empty));
                                        }
                                        else
                                        {
                                            kanzleiRech.ZustApNummer = Convert.ToInt32(item[i].Replace("\"", string.Empty));
                                        }
                                    }


                                    // VolleGebuehr follows the numeric pattern.
                                    if (DictRgPos.TryGetValue("VolleGebuehr", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VolleGebuehr = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.VolleGebuehr = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // The column GebührOhneVZ fills GebuehrabzglVZ.
                                    if (DictRgPos.TryGetValue("GebührOhneVZ", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            if (double.TryParse(item[i + index].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.GebuehrabzglVZ = Math.Round(Convert.ToDouble(item[i + index].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                        else
                                        {
                                            if (double.TryParse(item[i].Replace("\"", string.Empty), out double dd))
                                            {
                                                kanzleiRech.GebuehrabzglVZ = Math.Round(Convert.ToDouble(item[i].Replace("\"", string.Empty)), 2);
                                            }
                                        }
                                    }

                                    // This is the last column read, so any shift found by the
                                    // Zeitraum scan also applies here.
                                    if (DictRgPos.TryGetValue("UStLeistungsdatum", out i))
                                    {
                                        if (isOrderChanged)
                                        {
                                            // The same 1900 rule as RgDatum applies, but at the
                                            // shifted position.
                                            if (DateTime.TryParse(item[i + index].Replace("\"", string.Empty), out DateTime dt))
                                            {
                                                if (dt.Year >= 1900)
                                                {
                                                    kanzleiRech.UStLeistungsdatum = dt;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            if (DateTime.TryParse(item[i].Replace("\"", string.Empty), out DateTime dt))
                                            {
                                                if (dt.Year >= 1900)
                                                {
                                                    kanzleiRech.UStLeistungsdatum = dt;
                                                }
                                            }
                                        }
                                    }

                                    // These fields are taken from the run's settings, not from the
                                    // file, so every row of every folder carries the same
                                    // organisation.
                                    kanzleiRech.OrgId = faktoren.OrgId;
                                    // OrgIdName must be set before the ids below, which read it
                                    // from faktoren directly.
                                    kanzleiRech.OrgIdName = faktoren.OrgIdName;

                                    // The organisation name is prefixed so that ids from different
                                    // organisations in the reporting table cannot collide. For
                                    // example, OrgIdName "X" with Mandant 4711 gives "X_4711".
                                    kanzleiRech.MandantId = $"{faktoren.OrgIdName}_{kanzleiRech.Mandant}";
                                    // Kanzlei holds the folder number here, because rows of a
                                    // non-numeric folder already left through continue.
                                    kanzleiRech.KanzleiId = $"{faktoren.OrgIdName}_{kanzleiRech.Kanzlei}";

                                    // These are display labels of the form "number - name", for
                                    // example "4711 - Name". If the name column is absent, the
                                    // label ends in "4711 - ".
                                    kanzleiRech.Nr_Name1 = $"{kanzleiRech.Mandant} - {kanzleiRech.Name1}";
                                    // These labels use the numbers as converted, so a missing
                                    // AuftragNr gives a label starting with "0 - ".
                                    kanzleiRech.Nr_Auftragsbezeichnung = $"{kanzleiRech.Auftrag} - {kanzleiRech.Auftragsbezeichnung}";
                                    // Taetigkeit is 0 when its header is missing, giving a label
                                    // starting with "0 - ".
                                    kanzleiRech.Nr_Taetigkeitsbezeichnung = $"{kanzleiRech.Taetigkeit} - {kanzleiRech.Taetigkeitsbezeichnung}";

                                    // list_Sap is set to null only after the loop, so inside the
                                    // loop it always holds a list.
                                    if (list_Sap != null)
                                    {
                                        // A row is added only after every field has been converted
                                        // without an exception, so the list never holds a partly
                                        // built row.
                                        list_Sap.Add(kanzleiRech);

                                        // A flush happens only when batching is enabled and the
                                        // list holds more than the batch size. With a batch size
                                        // of 10000, the first flush happens at 10001 rows. With
                                        // batching off, every row stays in memory until the final
                                        // insert after the loop.
                                        if (list_Sap.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert)
                                        {
                                            // A new BulkInsert2 is created for each flush and
                                            // given the decoded settings.
                                            var bulkInsert = new BulkInsert2
                                            {
                                                database = sql_Database,
                                                user = sql_User,
                                                password = sql_Password,
                                                server = serverName
                                            };

                                            // With &=, the insert still runs even when gespeichert
                                            // is already false. Later batches are written after a
                                            // failure, but the files are then kept.
                                            gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(list_Sap, "KanzRechnungspositionen");

                                            // A new list replaces the flushed one, so rows added
                                            // later start a fresh batch. Nothing is inserted
                                            // twice.
                                            list_Sap.TrimExcess();
                                            // The list is emptied before its reference is dropped
                                            // and a new list takes its place.
                                            list_Sap.Clear();
                                            list_Sap = null;

                                            // From here, rows gather toward the next batch or the
                                            // final insert.
                                            list_Sap = new List<IDataItem>();
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Any exception thrown while filling the fields, such as a
                                    // non-numeric AuftragNr or an index past the end of the row,
                                    // drops that row; it is logged and the loop moves on to the
                                    // next row.
                                    ErrorLogger.Log("Fehler: ", ex);
                                    // The row is dropped, and control moves to the next row of the
                                    // same file.
                                    continue;
                                }

                                #endregion Prepare_Data
                            }
                        }
                        catch (Exception fff)
                        {
                            // A failure outside the field block is logged and, on premise only,
                            // also shown. The next row is still processed.
                            if (Statics.ApplicationRunOnpremise)
                            {
                                // When Statics.ApplicationRunOnpremise is true, the message box
                                // waits for the user before the next row is read.
                                MessageBox.Show(fff.Message, "Rechnungspositionen");
                            }

                            // The error is logged in every mode, shown or not.
                            ErrorLogger.Log("Fehler: ", fff);
                        }
                    }

                    #region Delete File 
                    // The source file is marked for deletion after all of its rows are processed,
                    // however many were skipped. A failure while reading the file jumps to the
                    // outer catch before this point, so that file stays on disk for the next run.
                    // The "-konvertiert.csv" sibling in the same folder is marked as well.
                    zuLoeschendeDateien.Add(datei);
                    // The sibling path is added whether or not that file exists. The delete loop
                    // checks for existence first.
                    zuLoeschendeDateien.Add(Path.Combine(fldr, fileName));
                    #endregion Delete File
                }
                catch (Exception eee)
                {
                    // A failure at file level, such as an unreadable file, skips the rest of that
                    // file, including its deletion. The remaining files are still processed.
                    if (Statics.ApplicationRunOnpremise)
                    {
                        // When Statics.ApplicationRunOnpremise is true, the message box waits for
                        // the user before the next file is read.
                        MessageBox.Show(eee.Message, "datatablerechpos");
                    }

                    // The file's paths were not added, so the file remains for a later run.
                    ErrorLogger.Log("Fehler: ", eee);
                }
            }

            // The last partial batch is written after every file has been processed. The source
            // files are deleted only after this insert has succeeded.
            if (list_Sap?.Count > 0)
            {
                // The final insert uses a fresh BulkInsert2 with the same decoded settings as the
                // batch flushes.
                var bulkInsert = new BulkInsert2
                {
                    database = sql_Database,
                    user = sql_User,
                    password = sql_Password,
                    server = serverName
                };

                // Its result joins gespeichert, which decides below whether any file is deleted.
                gespeichert &= bulkInsert.BulkInsert_To_SqlDatabase(list_Sap, "KanzRechnungspositionen");
                
                // After the final insert the list is emptied and set to null, and that null is
                // what the caller receives.
                list_Sap.TrimExcess();
                list_Sap.Clear();
                list_Sap = null;
            }

            // A failed insert keeps every file, since a batch can hold rows of several files.
            // Delete errors are logged, and shown in a message box only on premise.
            foreach (var pfad in zuLoeschendeDateien)
            {
                // gespeichert does not change inside this loop, so either every existing marked
                // file is deleted or none is.
                if (gespeichert && File.Exists(pfad))
                {
                    try
                    {
                        // Each delete has its own try, so one locked file does not stop the
                        // deletion of the rest.
                        File.Delete(pfad);
                    }
                    catch (Exception e)
                    {
                        if (Statics.ApplicationRunOnpremise)
                        {
                            // When Statics.ApplicationRunOnpremise is true, the error is shown and
                            // the loop continues only after it is closed.
                            MessageBox.Show(e.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                        // Delete errors are always logged. The file then stays on disk and is read
                        // again by the next run.
                        ErrorLogger.Log("Fehler: ", e);
                    }
                }
            }

            // The caller gets null when rows were written at the end. It gets an empty list when
            // nothing was left to write, either because there were no rows or because the last add
            // triggered a flush.
            return list_Sap;
        }
    }
}
