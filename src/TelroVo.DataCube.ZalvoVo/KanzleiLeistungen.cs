/*
 * Reads the service-entry exports named datatableleistungen.csv from the subfolders of the data
 * folder, turns each data row into a KanzleiLeistungen item and loads the items into the
 * KanzLeistungen table in batches. Get_Kanzlei_Leistungen first clears the organisation's rows,
 * then takes column positions from the header of the first file it reads and looks up every field
 * by header name through that one map for all later files. The folder that holds a file supplies
 * the Kanzlei number. Besides the table, the call refills gallaNex.Dict_Taetigkeiten with activity
 * numbers and descriptions, which stays on the passed GallaNex object after the call.
 */
namespace TelroVo.DataCube.ZalvoVo
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using System.IO;
    using System.Linq;
    using System.Windows.Forms;
    using Microsoft.VisualBasic.FileIO;
    using TelroVo.DataCube.Parameter;

    /// <summary>
    /// One row of the service export. The public read-write properties are filled from CSV columns,
    /// the get-only ones are derived from the dates, and the private-set keys are only assigned
    /// inside Get_Kanzlei_Leistungen, which creates a new instance per row; the instance the method
    /// is called on only holds the header map.
    /// </summary>
    public class KanzleiLeistungen : IDataItem
    {
        /// <summary>
        /// Comes from the name of the folder that holds the CSV file, not from a column.
        /// </summary>
        public long Kanzlei { get; set; }
        /// <summary>
        /// Taken from MandantNr, replaced by Kanzlei when it is 0 and a Mandant column exists, and
        /// set back to 0 when Status is empty.
        /// </summary>
        public long Mandant { get; set; }
        public string Name1 { get; set; }
        public long MitarbeiterNr { get; set; }
        /// <summary>
        /// Raw employee text; the parts before and after the first comma go into
        /// MitarbeiterNachname and MitarbeiterVorname.
        /// </summary>
        public string MitarbeiterName { get; set; }
        public string MitarbeiterNachname { get; set; }
        public string MitarbeiterVorname { get; set; }
        public long Auftrag { get; set; }
        public string Auftragsbezeichnung { get; set; }
        public long Taetigkeit { get; set; }
        public string Taetigkeitsbezeichnung { get; set; }
        public long LfdNr { get; set; }
        public string Art { get; set; }
        public string Status { get; set; }
        /// <summary>
        /// Stays null when the column is missing, the text does not parse or the year is before
        /// 1900.
        /// </summary>
        public DateTime? LeDatum { get; set; }
        /// <summary>
        /// These parts follow LeDatum and are null whenever it is null; a date in March gives
        /// LeDatum_Monat 3.
        /// </summary>
        public int? LeDatum_Jahr => LeDatum?.Year;
        public int? LeDatum_Monat => LeDatum?.Month;
        public int? LeDatum_Tag => LeDatum?.Day;
        public DateTime? Fakturierzeitraum { get; set; }
        /// <summary>
        /// The period is the calendar month of Fakturierzeitraum, so any day in June gives period 6
        /// and that year.
        /// </summary>
        public int? FakturierzeitraumPeriode => Fakturierzeitraum?.Month;
        public int? FakturierzeitraumJahr => Fakturierzeitraum?.Year;
        public DateTime? Vorgangszeitraum { get; set; }
        public int? VorgangszeitraumPeriode => Vorgangszeitraum?.Month;
        public int? VorgangszeitraumJahr => Vorgangszeitraum?.Year;
        public double Stunden { get; set; }
        public double KostenIntern { get; set; }
        public double KostenExtern { get; set; }
        public string Kost1Bezeichnung { get; set; }
        public long UnterTaetigkeit { get; set; }
        public string UnterTaetigkeitsBezeichnung { get; set; }
        public string Hauptansprechpartner { get; set; }
        public string ZustAp { get; set; }
        /// <summary>
        /// LeVon and LeBis keep the UhrzeitVon and UhrzeitBis text unparsed.
        /// </summary>
        public string LeVon { get; set; }
        public string LeBis { get; set; }
        /// <summary>
        /// Stays 0 when RechNr is missing or not numeric.
        /// </summary>
        public long RechNummer { get; set; }
        public DateTime? RechDatum { get; set; }
        /// <summary>
        /// Year of the invoice date, null when RechDatum was not set.
        /// </summary>
        public int? JahrRgDatum => RechDatum?.Year;
        /// <summary>
        /// The ID and display properties below have private setters and are only built after all
        /// column fields of a row are read, so they use the final Mandant value.
        /// </summary>
        public string OrgId { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        /// <summary>
        /// Built as "OrgIdName_Kanzlei", so the same office number in two organisations gives two
        /// keys.
        /// </summary>
        public string KanzleiId { get; private set; }
        /// <summary>
        /// Built as "OrgIdName_Kanzlei - MitarbeiterNr"; for OrgIdName "X", Kanzlei 12 and employee
        /// 7 this is "X_12 - 7".
        /// </summary>
        public string MitarbeiterId { get; private set; }
        /// <summary>
        /// The Nr_ properties join a number and its text as "number - text", for example "5 - "
        /// when the text is empty.
        /// </summary>
        public string Nr_MitarbeiterNachname { get; private set; }
        public string Nr_Name1 { get; private set; }
        public string Nr_Auftragsbezeichnung { get; private set; }
        public string Nr_Taetigkeitsbezeichnung { get; private set; }
        /// <summary>
        /// Keeps 0 when KostenstelleNr is missing or not numeric.
        /// </summary>
        public long Kost1 { get; set; } = 0;
        /// <summary>
        /// Both contact numbers are read with Convert.ToInt32 without a check, so an empty or
        /// non-numeric value throws and the whole row is dropped.
        /// </summary>
        public int HauptansprechpartnerNummer { get; set; } = 0;
        public int ZustApNummer { get; set; } = 0;
        /// <summary>
        /// Set when the instance is created, so every row gets the time of its own creation within
        /// the run.
        /// </summary>
        public DateTime Exportdatum { get; private set; } = DateTime.Now;

        #region intern

        /// <summary>
        /// Maps header text to its column index. It is filled from one header only and a repeated
        /// header name keeps its first index.
        /// </summary>
        private Dictionary<string, int> DictKanzLeistungen { get; set; }

        #endregion intern

        /// <summary>
        /// Clears this organisation's rows in KanzLeistungen and reads every
        /// datatableleistungen.csv below the data folder, loading rows in batches. It deletes each
        /// file once its rows are stored, and its "-konvertiert" copy, and rebuilds
        /// gallaNex.Dict_Taetigkeiten. It returns null when a final insert ran, otherwise an empty
        /// list.
        /// </summary>
        public List<IDataItem> Get_Kanzlei_Leistungen(GallaNex gallaNex, Faktoren faktoren)
        {
            // Counts across all files of the call, not per file. Only while it is 0 is a row read
            // as header, so only the first row of the first file builds the column map.
            var _z = 0;
            // The header map and the activity dictionary on gallaNex are rebuilt from scratch on
            // every call.
            DictKanzLeistungen = new Dictionary<string, int>();
            //                                     key_taetigkeitsnr  value_taetigkeits_bezeichnung
            gallaNex.Dict_Taetigkeiten = new Dictionary<long, string>();
            // Holds rows waiting for insert. It is replaced after each batch, emptied after each
            // file and set to null after the final insert.
            List<IDataItem> _dataItemArray = new List<IDataItem>();

            // Overwritten for each file from its folder name.
            var _kanzleiNummer = string.Empty;

            // The decoded connection settings are reused for the clearing call and for every
            // BulkInsert2 below.
            var _sqlServer   = Profile.Base64Decode(faktoren.SqlServer);
            var _sqlDbo      = Profile.Base64Decode(faktoren.SqlDbo);
            var _sqlUser     = Profile.Base64Decode(faktoren.SqlUser);
            var _sqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

            // Without the data folder nothing is cleared or read and the empty list is returned.
            if (Directory.Exists(faktoren.Path_AddisonData))
            {
                /* dateien in den unterverzeichnissen von Daten suchen !!! neu ab version 4.4.2846 der arbeitsplatzsoftware */
                var _leistungen = Directory.EnumerateFiles(Path.Combine(new string[] { faktoren.Path_AddisonData }), "datatableleistungen.csv", System.IO.SearchOption.AllDirectories).ToList();

                // The table is only cleared when at least one file was found, so an empty folder
                // leaves the stored rows in place.
                if (_leistungen.Count > 0)
                {
                    /* vorher alle Einträge aus KanzLeistungen mit dem OrgIdName löschen */
                    using (var _connection = Sql_Helper.ErstelleVerbindung_Datenbank(_sqlServer, _sqlDbo, _sqlUser, _sqlPassword, out var _connectionIsEstablished))
                    {
                        // Without a connection the clearing is skipped, and the new rows are added
                        // next to the old ones.
                        if (_connectionIsEstablished == true)
                        {
                            Sql_Helper.ClearTable_Initial_Values_OrgIdName(_connection, "KanzLeistungen", faktoren.OrgIdName, false);
                        }
                    }

                    // Each file has its own try, so an error in one file is logged and the next
                    // file is still read.
                    foreach (var item in _leistungen)
                    {
                        try
                        {
                            // Stays true only while every insert of this file succeeds; otherwise
                            // the file is kept for the next run.
                            bool gespeichert = true;
                            // Each element of the result is used as the fields of one row, indexed
                            // by column position.
                            var _values = Faktoren.PrepareData(item, new string[] { ";" }, System.Text.Encoding.GetEncoding(1252));

                            // der Name des Ordners, in dem die Datei liegt, ist die Kanzleinummer
                            var cDirInfo = new DirectoryInfo(item);
                            // The parent of the file path is the folder that holds it, so
                            // "...\1234\datatableleistungen.csv" gives the number "1234".
                            var dirDatenInfo = cDirInfo.Parent;
                            _kanzleiNummer = dirDatenInfo.Name;

                            foreach (var _wert in _values)
                            {
                                try
                                {
                                    // True only once per call; header rows of later files reach
                                    // the else branch instead.
                                    if (_z == 0)
                                    {
                                        var _feld = 0;
                                        foreach (var _inhalt in _wert)
                                        {
                                            // A repeated header name keeps the index of its first
                                            // occurrence.
                                            if (!DictKanzLeistungen.ContainsKey(_inhalt))
                                            {
                                                DictKanzLeistungen.Add(_inhalt, _feld);
                                            }

                                            _feld++;
                                        }

                                        // From here on every row, in this and later files, is
                                        // treated as data.
                                        _z++;
                                    }
                                    else
                                    {
                                        var _kanzLeistungen = new KanzleiLeistungen();

                                        // A null row is skipped without increasing the row
                                        // counter.
                                        if (_wert != null)
                                        {
                                            try
                                            {
                                                //sometime we got a Columns-Line and i known no Cause!

                                                if (!long.TryParse(_wert[0], out long _out))
                                                {
                                                    // Rows whose first field is not a number are skipped
                                                    // without logging or counting; header rows of later
                                                    // files are dropped this way when their first field
                                                    // is text.
                                                    continue;
                                                }
                                                // A folder name that is not a number skips every row
                                                // of that file, yet nothing fails an insert, so the
                                                // file is still deleted below.
                                                if (long.TryParse(_kanzleiNummer, out long _kanzlei))
                                                {
                                                    _kanzLeistungen.Kanzlei = _kanzlei;
                                                }
                                                else
                                                {
                                                    continue;
                                                }
                                                // Writes the same value as the parse above.
                                                _kanzLeistungen.Kanzlei = Convert.ToInt64(_kanzleiNummer);
                                                // MandantNr is required: quotes are removed first,
                                                // so "\"42\"" gives 42, and a missing column or
                                                // non-numeric value skips the row.
                                                if (DictKanzLeistungen.TryGetValue("MandantNr", out var bnr))
                                                {
                                                    if (long.TryParse(_wert[bnr].Replace("\"", string.Empty), out long _lng))
                                                    {
                                                        _kanzLeistungen.Mandant = _lng;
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

                                                if (DictKanzLeistungen.TryGetValue("Mandant", out bnr))
                                                {
                                                    _kanzLeistungen.Name1 = _wert[bnr];

                                                    // A row with Mandant 0 is booked on the office
                                                    // itself; with Kanzlei 1234 this gives Mandant 1234
                                                    // and Name1 "Kanzlei 1234". This only happens when a
                                                    // Mandant column exists.
                                                    if (_kanzLeistungen.Mandant == 0)
                                                    {
                                                        _kanzLeistungen.Mandant = _kanzLeistungen.Kanzlei;
                                                        _kanzLeistungen.Name1 = "Kanzlei " + _kanzLeistungen.Kanzlei.ToString();
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("MitarbeiterNr", out bnr))
                                                {
                                                    // Convert.ToInt64 throws on an empty or non-numeric
                                                    // value, which sends the row to the catch below
                                                    // where it is logged and dropped; the same holds for
                                                    // AuftragNr, LfdNr, TätigkeitNr and
                                                    // UntertätigkeitNr.
                                                    _kanzLeistungen.MitarbeiterNr = Convert.ToInt64(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Mitarbeiter", out bnr))
                                                {
                                                    _kanzLeistungen.MitarbeiterName = _wert[bnr];
                                                    // With "A, B" the surname is "A" and the first name
                                                    // " B" with its leading space kept; parts after a
                                                    // second comma are ignored.
                                                    var _mitarbeiter = _kanzLeistungen.MitarbeiterName.Split(new char[] { ','});

                                                    if (_mitarbeiter != null)
                                                    {
                                                        if (_mitarbeiter.Count() >= 2)
                                                        {
                                                            _kanzLeistungen.MitarbeiterNachname = _mitarbeiter[0];
                                                            _kanzLeistungen.MitarbeiterVorname = _mitarbeiter[1];
                                                        }
                                                        else
                                                        {
                                                            // Without a comma the whole text becomes the surname
                                                            // and the first name stays null.
                                                            _kanzLeistungen.MitarbeiterNachname = _kanzLeistungen.MitarbeiterName;
                                                        }
                                                    }
                                                }

                                                /* AUFTRAG NR */
                                                if (DictKanzLeistungen.TryGetValue("AuftragNr", out bnr))
                                                {
                                                    _kanzLeistungen.Auftrag = Convert.ToInt64(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Auftrag", out bnr))
                                                {
                                                    _kanzLeistungen.Auftragsbezeichnung = _wert[bnr];

                                                    // An empty order description becomes "intern";
                                                    // without an Auftrag column it stays null.
                                                    if (string.IsNullOrEmpty(_kanzLeistungen.Auftragsbezeichnung))
                                                    {
                                                        _kanzLeistungen.Auftragsbezeichnung = "intern";
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("LfdNr", out bnr))
                                                {
                                                    _kanzLeistungen.LfdNr = Convert.ToInt64(_wert[bnr]);
                                                }

                                                /* TAETIGKEIT NR */
                                                if (DictKanzLeistungen.TryGetValue("TätigkeitNr", out bnr))
                                                {
                                                    _kanzLeistungen.Taetigkeit = Convert.ToInt64(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Tätigkeit", out bnr))
                                                {
                                                    _kanzLeistungen.Taetigkeitsbezeichnung = _wert[bnr];
                                                }

                                                /* UNTERTAETIGKEIT NR */
                                                if (DictKanzLeistungen.TryGetValue("UntertätigkeitNr", out bnr))
                                                {
                                                    _kanzLeistungen.UnterTaetigkeit = Convert.ToInt64(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Untertätigkeit", out bnr))
                                                {
                                                    _kanzLeistungen.UnterTaetigkeitsBezeichnung = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Art", out bnr))
                                                {
                                                    _kanzLeistungen.Art = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Status", out bnr))
                                                {
                                                    _kanzLeistungen.Status = _wert[bnr];

                                                    // An empty status marks internal work and sets
                                                    // Mandant to 0 even after the Kanzlei substitution
                                                    // above, so MandantId becomes "OrgIdName_0".
                                                    if (string.IsNullOrEmpty(_kanzLeistungen.Status))
                                                    {
                                                        _kanzLeistungen.Status = "intern";
                                                        _kanzLeistungen.Mandant = 0;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("KostenstelleNr", out bnr))
                                                {
                                                    // A non-numeric cost centre number keeps the default
                                                    // 0 instead of dropping the row.
                                                    if (long.TryParse(_wert[bnr], out long _out555))
                                                    {
                                                        _kanzLeistungen.Kost1 = _out555;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Kostenstelle", out bnr))
                                                {
                                                    _kanzLeistungen.Kost1Bezeichnung = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("LEDatum", out bnr))
                                                {
                                                    // The date is parsed with the current culture; a
                                                    // value before 1900 is treated like a missing one
                                                    // and leaves the property null. The other date
                                                    // columns follow the same rule.
                                                    if (DateTime.TryParse(_wert[bnr], out DateTime _out2) == true && _out2.Year >= 1900)
                                                    {
                                                        _kanzLeistungen.LeDatum = _out2;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("FakturierZeitraum", out bnr))
                                                {
                                                    if (DateTime.TryParse(_wert[bnr], out DateTime _out2) == true && _out2.Year >= 1900)
                                                    {
                                                        _kanzLeistungen.Fakturierzeitraum = _out2;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("VorgangsZeitraum", out bnr))
                                                {
                                                    if (DateTime.TryParse(_wert[bnr], out DateTime _out2) == true && _out2.Year >= 1900)
                                                    {
                                                        _kanzLeistungen.Vorgangszeitraum = _out2;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("LEStunden", out bnr))
                                                {
                                                    // An empty or non-numeric value leaves the
                                                    // hours at 0 instead of dropping the row.
                                                    if (double.TryParse(_wert[bnr], out double _stunden))
                                                    {
                                                        _kanzLeistungen.Stunden = _stunden;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("interneKosten", out bnr))
                                                {
                                                    // The euro sign and trailing spaces are removed
                                                    // first, so "12,50 €" is converted as "12,50".
                                                    // An empty value leaves the costs at 0.
                                                    if (double.TryParse(_wert[bnr].Replace("€", string.Empty).TrimEnd(), out double _kostenIntern))
                                                    {
                                                        _kanzLeistungen.KostenIntern = _kostenIntern;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("externeKosten", out bnr))
                                                {
                                                    if (double.TryParse(_wert[bnr].Replace("€", string.Empty).TrimEnd(), out double _kostenExtern))
                                                    {
                                                        _kanzLeistungen.KostenExtern = _kostenExtern;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("HauptansprechpartnerNr", out bnr))
                                                {
                                                    // An empty HauptansprechpartnerNr throws here and
                                                    // drops the row.
                                                    _kanzLeistungen.HauptansprechpartnerNummer = Convert.ToInt32(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("Hauptansprechpartner", out bnr))
                                                {
                                                    _kanzLeistungen.Hauptansprechpartner = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("ZustaendigerAPNr", out bnr))
                                                {
                                                    _kanzLeistungen.ZustApNummer = Convert.ToInt32(_wert[bnr]);
                                                }

                                                if (DictKanzLeistungen.TryGetValue("ZustaendigerAP", out bnr))
                                                {
                                                    _kanzLeistungen.ZustAp = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("UhrzeitVon", out bnr))
                                                {
                                                    _kanzLeistungen.LeVon = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("UhrzeitBis", out bnr))
                                                {
                                                    _kanzLeistungen.LeBis = _wert[bnr];
                                                }

                                                if (DictKanzLeistungen.TryGetValue("RechNr", out bnr))
                                                {
                                                    // Unlike the required numbers, an invalid invoice
                                                    // number only leaves 0.
                                                    if (long.TryParse(_wert[bnr], out long _out3))
                                                    {
                                                        _kanzLeistungen.RechNummer = _out3;
                                                    }
                                                }

                                                if (DictKanzLeistungen.TryGetValue("RechDatum", out bnr))
                                                {
                                                    if (DateTime.TryParse(_wert[bnr], out DateTime _out2) == true && _out2.Year >= 1900)
                                                    {
                                                        _kanzLeistungen.RechDatum = _out2;
                                                    }
                                                }

                                                // The keys are built last, after Mandant may have
                                                // been replaced or reset above.
                                                _kanzLeistungen.OrgId = faktoren.OrgId;
                                                _kanzLeistungen.OrgIdName = faktoren.OrgIdName;
                                                _kanzLeistungen.MandantId = $"{faktoren.OrgIdName}_{_kanzLeistungen.Mandant}";
                                                _kanzLeistungen.KanzleiId = $"{faktoren.OrgIdName}_{_kanzLeistungen.Kanzlei}";

                                                _kanzLeistungen.Nr_Auftragsbezeichnung = $"{_kanzLeistungen.Auftrag} - { _kanzLeistungen.Auftragsbezeichnung}";
                                                _kanzLeistungen.Nr_Name1 = $"{_kanzLeistungen.Mandant} - {_kanzLeistungen.Name1}";
                                                _kanzLeistungen.Nr_Taetigkeitsbezeichnung = $"{_kanzLeistungen.Taetigkeit} - {_kanzLeistungen.Taetigkeitsbezeichnung}";
                                                // The employee key includes the office number, so
                                                // employee 7 in two offices gives two different
                                                // keys.
                                                _kanzLeistungen.MitarbeiterId = $"{faktoren.OrgIdName}_{_kanzLeistungen.Kanzlei} - {_kanzLeistungen.MitarbeiterNr}";
                                                _kanzLeistungen.Nr_MitarbeiterNachname = $"{_kanzLeistungen.MitarbeiterNr} - {_kanzLeistungen.MitarbeiterNachname}";

                                                if (_dataItemArray != null)
                                                {
                                                    _dataItemArray.Add(_kanzLeistungen);

                                                    // The first description seen for an activity number
                                                    // is kept; later rows with the same number and other
                                                    // text do not change it. Entries are added before
                                                    // any insert, so they stay even when the insert
                                                    // fails.
                                                    if (gallaNex.Dict_Taetigkeiten.ContainsKey(_kanzLeistungen.Taetigkeit) == false)
                                                    {
                                                        gallaNex.Dict_Taetigkeiten.Add(_kanzLeistungen.Taetigkeit, _kanzLeistungen.Taetigkeitsbezeichnung);
                                                    }

                                                    // A batch is written once the list holds more than
                                                    // BatchSizeValueInsert items; with 1000, the insert
                                                    // runs at the 1001st row. When batching is off, the
                                                    // file's rows are written in one insert after its
                                                    // last row.
                                                    if (_dataItemArray.Count > Statics.BatchSizeValueInsert && Statics.BatchSizeAktiviert == true)
                                                    {
                                                        var _bulk = new BulkInsert2()
                                                        {
                                                            database = _sqlDbo,
                                                            user = _sqlUser,
                                                            password = _sqlPassword,
                                                            server = _sqlServer,
                                                        };

                                                        // The &= keeps false once any batch of this file
                                                        // fails; batches already stored remain in the table
                                                        // and the file is kept.
                                                        gespeichert &= _bulk.BulkInsert_To_SqlDatabase(_dataItemArray, "KanzLeistungen");

                                                        _dataItemArray.TrimExcess();
                                                        _dataItemArray.Clear();
                                                        _dataItemArray = null;
                                                        // A fresh list is started so the next batch holds
                                                        // only new rows.
                                                        _dataItemArray = new List<IDataItem>();
                                                    }
                                                }

                                                _z++;
                                            }
                                            catch (Exception ex)
                                            {
                                                // Conversion errors in a row are logged, the row is
                                                // dropped and reading goes on with the next row of
                                                // the same file.
                                                ErrorLogger.Log("Fehler: ", ex);
                                                _z++;
                                                continue;
                                            }
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Catches errors outside the row try, such as while reading
                                    // the header row, shows them and goes on with the next row.
                                    MessageBox.Show(ex.Message);
                                }
                            }

                            // The file is deleted after its rows are read, even when rows were
                            // dropped. Rows still waiting are loaded first, so they are in the
                            // database before the file is removed; a failed insert keeps the file.
                            if (_dataItemArray.Count > 0)
                            {
                                // Writes the rest of this file before it is deleted, so the file
                                // only disappears once all of its rows were handed to the insert.
                                var _bulkFile = new BulkInsert2()
                                {
                                    database = _sqlDbo,
                                    user = _sqlUser,
                                    password = _sqlPassword,
                                    server = _sqlServer,
                                };

                                gespeichert &= _bulkFile.BulkInsert_To_SqlDatabase(_dataItemArray, "KanzLeistungen");

                                // Emptied but kept non-null, so the next file starts with an empty
                                // list.
                                _dataItemArray.Clear();
                            }

                            // The file is deleted only when every insert of this file returned
                            // true; otherwise it is read again in the next run.
                            if (gespeichert && File.Exists(item))
                            {
                                try
                                {
                                    File.Delete(item);
                                }
                                catch (Exception ex)
                                {
                                    // The message box is only shown on premise, while the error is
                                    // always logged.
                                    if (Statics.ApplicationRunOnpremise)
                                        MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ErrorLogger.Log("Fehler: ", ex);
                                }
                            }

                            /* delete konvertierte Datei */
                            var d = Path.GetDirectoryName(item);
                            // From "datatableleistungen.csv" this builds
                            // "datatableleistungen-konvertiert.csv" in the same folder. That copy
                            // is deleted whether or not the inserts succeeded.
                            var f = $"{new FileInfo(item).Name.Replace(".csv", string.Empty)}-konvertiert.csv";

                            if (File.Exists(Path.Combine(d, f)))
                            {
                                try
                                {
                                    File.Delete(Path.Combine(d, f));
                                }
                                catch (Exception ex)
                                {
                                    // Unlike the deletion above, this message is shown in every
                                    // mode and not logged.
                                    MessageBox.Show(ex.Message, "Delete File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors such as an insert throwing end this file; pending rows stay
                            // in the list and are written with the next file or at the end.
                            if (Statics.ApplicationRunOnpremise)
                            {
                                MessageBox.Show(ex.Message, "datatableleistungen");
                            }

                            ErrorLogger.Log("Fehler: ", ex);
                        }
                    }

                    // Rows are left here only when a file ended in the catch above while items
                    // were still pending.
                    if (_dataItemArray?.Count > 0)
                    {
                        var _bulk = new BulkInsert2()
                        {
                            database = _sqlDbo,
                            user = _sqlUser,
                            password = _sqlPassword,
                            server = _sqlServer,
                        };

                        // The result is not checked, and these rows do not affect which files are
                        // deleted.
                        _bulk.BulkInsert_To_SqlDatabase(_dataItemArray, "KanzLeistungen");

                        _dataItemArray.TrimExcess();
                        _dataItemArray.Clear();
                        // Because the list is set to null here, the method returns null whenever
                        // this final insert ran.
                        _dataItemArray = null;
                    }
                }
            }

            return _dataItemArray;
        }
    }
}
