/*
 * Reads the creditor-account ledger bookings of one Mandant's fiscal year through the Addison Fibu
 * COM API and writes them as flat rows to the SQL table "KontenblattKreditoren" using BulkInsert2.
 * GetKontenblatt finds the fiscal year that matches faktoren.JahrVon and walks its creditor
 * accounts one by one. For each account it loads bookings for periods 1 through 14 and passes each
 * row to KontenblattNormal. KontenblattNormal maps the current COM row onto a new instance of this
 * class and appends it to a list the two methods share. Both methods bulk-insert and empty that
 * list once it grows past Statics.BatchSizeValueInsert, and a final insert writes whatever
 * remains. COM objects are released as they are replaced and again in a finally block.
 */
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using System.Runtime.Remoting.Contexts;
using TelroVo.DataCube.Parameter;
using AFibu = Addison.Connect.AFibu;

namespace TelroVo.DataCube.ZalvoVo {
    /// <summary>
    /// An instance plays two roles: it is one exported booking row, whose properties become table
    /// columns, and it also runs the export through GetKontenblatt. Most setters are private, so
    /// only KontenblattNormal fills a row, and the computed properties are derived from stored
    /// values each time they are read.
    /// </summary>
    public class KontenblattKreditoren : IDataItem, IKontenblatt {

        public int ABGESTIMMT { get; private set; }
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        public string BUCHUNGSSL { get; private set; }
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// Returns the same value as BELEGDATUM, so the voucher date is exported under a second
        /// column name.
        /// </summary>
        public DateTime? FkBELEGDATUM { get { return BELEGDATUM; } }
        /// <summary>
        /// Jahr, Monat and Tag are all null whenever BELEGDATUM is null. That happens when the
        /// voucher date could not be parsed or its year was before 1900.
        /// </summary>
        public int? BELEGDATUM_Jahr { get { if (BELEGDATUM == null) { return null; } else { DateTime? date = BELEGDATUM; return date.Value.Year; } } }
        public int? BELEGDATUM_Monat { get { if (BELEGDATUM == null) { return null; } else { DateTime? date = BELEGDATUM; return date.Value.Month; } } }
        public int? BELEGDATUM_Tag { get { if (BELEGDATUM == null) { return null; } else { DateTime? date = BELEGDATUM; return date.Value.Day; } } }
        public string BELEGNR { get; private set; }
        public string BUCHSTEUERSL { get; private set; }
        /// <summary>
        /// Starts as "0", and KontenblattNormal puts "0" back when the source counter account is
        /// null or empty, so rows built there never have an empty value here.
        /// </summary>
        public string GEGENKONTO { get; private set; } = "0";
        public double BETRAG { get; private set; }
        public double BETRAG_ABS { get { return (Math.Abs(this.BETRAG)); } }
        /// <summary>
        /// Only one of BETRAG_SOLL and BETRAG_HABEN gets a value on a given row; the other stays 0.
        /// </summary>
        public double BETRAG_SOLL { get; private set; }
        public double BETRAG_HABEN { get; private set; }
        /// <summary>
        /// Takes the first character of the absolute amount's default string form. For example,
        /// 1234.56 becomes "1234.56" and yields 1, while 0.75 yields 0.
        /// </summary>
        public int ErsteZiffer_1 { get { return (Convert.ToInt32((this.BETRAG_ABS).ToString().Substring(0, 1))); } }
        /// <summary>
        /// Unlike ErsteZiffer_1, this value is stored, not computed; KontenblattNormal sets it from
        /// the integer part of the amount.
        /// </summary>
        public int ErsteZiffer_2 { get; private set; }
        public string BUCHUNGSTEXT { get; private set; }
        public long KOST1 { get; private set; }
        public long KOST2 { get; private set; }
        public decimal KOSTMENGE { get; private set; }
        public string BELEGNR2 { get; private set; }
        public string Periode { get; private set; }
        public DateTime? ErfassungsDatum { get; private set; }
        public DateTime? AenderungsDatum { get; private set; }
        public string FALLART_13b { get; private set; }
        public int BuchungsJahr { get; private set; }
        public int BuchungsMonat { get; private set; }
        public int JournalSeite { get; private set; }
        public DateTime? KOSTLEISTUNGSDATUM { get; private set; }
        public string WAEHRUNGSID { get; private set; }
        public string WaehrungKuerzel { get; private set; }
        public string WKURS { get; private set; }
        public decimal TransaktionsBetrag { get; private set; }
        public string UktoKONTO { get; private set; } = string.Empty;
        public string VORANMELDUNGSZEITRAUM { get; private set; }
        public DateTime? LEISTUNGSDATUM { get; private set; }
        public string BELEGLINK { get; private set; }
        public string OrgIdName { get; private set; }
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime? WirtschaftsjahrAnfang { get; private set; }
        public DateTime Exportdatum { get; private set; }
        /// <summary>
        /// "S" for a positive amount, "H" for a zero or negative one.
        /// </summary>
        public string Vorzeichen { get; private set; } = string.Empty;
        public string HERKUNFT { get; private set; } = string.Empty;
        public string HerkunftText { get; private set; } = string.Empty;
        public string ErfasstVon { get; private set; } = string.Empty;
        public string GeaendertVon { get; private set; } = string.Empty;

        /// <summary>
        /// These twenty fields and m_BuchungsId have public setters, unlike the other columns, so
        /// code outside this class can fill them. No code in this file assigns them, so here they
        /// keep their empty-string defaults.
        /// </summary>
        public string BU_FREIESFELD1 { get; set; } = string.Empty;
        public string BU_FREIESFELD2 { get; set; } = string.Empty;
        public string BU_FREIESFELD3 { get; set; } = string.Empty;
        public string BU_FREIESFELD4 { get; set; } = string.Empty;
        public string BU_FREIESFELD5 { get; set; } = string.Empty;
        public string BU_FREIESFELD6 { get; set; } = string.Empty;
        public string BU_FREIESFELD7 { get; set; } = string.Empty;
        public string BU_FREIESFELD8 { get; set; } = string.Empty;
        public string BU_FREIESFELD9 { get; set; } = string.Empty;
        public string BU_FREIESFELD10 { get; set; } = string.Empty;
        public string BU_FREIESFELD11 { get; set; } = string.Empty;
        public string BU_FREIESFELD12 { get; set; } = string.Empty;
        public string BU_FREIESFELD13 { get; set; } = string.Empty;
        public string BU_FREIESFELD14 { get; set; } = string.Empty;
        public string BU_FREIESFELD15 { get; set; } = string.Empty;
        public string BU_FREIESFELD16 { get; set; } = string.Empty;
        public string BU_FREIESFELD17 { get; set; } = string.Empty;
        public string BU_FREIESFELD18 { get; set; } = string.Empty;
        public string BU_FREIESFELD19 { get; set; } = string.Empty;
        public string BU_FREIESFELD20 { get; set; } = string.Empty;
        public string m_BuchungsId { get; set; } = string.Empty;

        /// <summary>
        /// Exports every booking row of every creditor account to the table as a side effect. It
        /// returns null when no fiscal year matches JahrVon or when JahrVon's year is 1899 or
        /// earlier, and an empty list in all other normal outcomes, so callers must handle both
        /// null and empty.
        /// </summary>
        public List<IDataItem> GetKontenblatt(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren) {
            List<IDataItem> KontenblattKreditorenItems = new List<IDataItem>();

            Addison.Connect.ABasic.AddProject Project;
            AFibu.AddFibuProjectImp FibuProject;
            Addison.Connect.ABasic.IAddMandant Mandant;

            RwKontenblatt rwKontenblatt = new AFibu.RwKontenblatt();
            RwKreditorkonten rwKreditorkonten = new AFibu.RwKreditorkonten();
            RwFibuKonto rwFibuKonto = new AFibu.RwFibuKonto();
            RwFibuWJ Wirtschaftsjahr = new AFibu.RwFibuWJ();
            RwBuchungskreisTool rwBuchungskreisTool = new AFibu.RwBuchungskreisTool();

            uint Buchungskreis;

            // If the Mandant has no Fibu project, all loading is skipped and the still-empty list
            // is returned.
            Mandant = addBOManager[faktoren.MandantNummer];
            Project = Mandant.GetFibuProject;

            if (Project != null) {
                // A separate AddFibuProjectImp is attached to the same Mandant number and used to
                // search for the fiscal year containing JahrVon's month and year.
                FibuProject = new Addison.Connect.AFibu.AddFibuProjectImp();
                FibuProject.AttachMandantenNr(faktoren.MandantNummer);
                Wirtschaftsjahr = FibuProject.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);

                if (Wirtschaftsjahr == null || faktoren.JahrVon.Year <= 1899) {
                    return null;
                }

                // GetFirst and GetNext step through the creditor accounts of that fiscal year, and
                // a null account ends the loop.
                rwKreditorkonten = Wirtschaftsjahr.m_Kreditorkonten;
                rwFibuKonto = rwKreditorkonten.GetFirst;

                // The four SQL connection settings pass through Profile.Base64Decode once here.
                // The results are reused for every bulk insert, both here and in
                // KontenblattNormal.
                string server = Profile.Base64Decode(faktoren.SqlServer);
                string database = Profile.Base64Decode(faktoren.SqlDbo);
                string user = Profile.Base64Decode(faktoren.SqlUser);
                string password = Profile.Base64Decode(faktoren.SqlPassword);

                rwBuchungskreisTool = new Addison.Connect.AFibu.RwBuchungskreisTool();

                // Each number from 1 to 31 is set on the tool with flag 1, and the combined value
                // it then reports is applied to every account's Kontenblatt object, so every load
                // below uses the same selection.
                for (int i = 1; i <= 31; i++) {
                    rwBuchungskreisTool.SetBuchungskreis(i, 1);
                }

                Buchungskreis = rwBuchungskreisTool.m_Buchungskreis;
                // Only the uint value is needed from here on, so the tool is released right away.
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwBuchungskreisTool)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwBuchungskreisTool);

                try {
                    while (rwFibuKonto != null) {
                        // The previous account's Kontenblatt COM object is released before a new
                        // one is created. This keeps at most one alive at a time, leaving the
                        // finally block only the last one to release.
                        if (System.Runtime.InteropServices.Marshal.IsComObject(rwKontenblatt)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKontenblatt);
                        rwKontenblatt = new AFibu.RwKontenblatt();
                        rwKontenblatt.SetBuchungskreis(Buchungskreis);

                        // Each account is loaded once per period 1 through 14. Every call asks for
                        // a single period, from m to m, of the fiscal year that starts at JahrVon.
                        for (int m = 1; m <= 14; m++) {
                            rwKontenblatt.LoadBuchungen(faktoren.MandantNummer, rwFibuKonto.m_KontoNr, faktoren.JahrVon, m, m);
                            int i = 0;

                            // ExpandVerdichtung is set after each load. A Cbx_Expandieren value
                            // other than 0 or 1 leaves the object's setting unchanged.
                            if (faktoren.Cbx_Expandieren == 0) {
                                rwKontenblatt.ExpandVerdichtung = 0;
                            }
                            else if (faktoren.Cbx_Expandieren == 1) {
                                rwKontenblatt.ExpandVerdichtung = 1;
                            }

                            // Rows are read by index starting at 0. The loop goes on while the
                            // indexer returns 0 for position i and stops at the first other value,
                            // and after each such access KontenblattNormal reads the row fields
                            // from rwKontenblatt.
                            while (rwKontenblatt[i] == 0) {
                                KontenblattNormal(rwKontenblatt, faktoren, KontenblattKreditorenItems, database, password, server, user);
                                i = i + 1;
                            }
                        }

                        // After each account, the list is written out once it holds more than
                        // Statics.BatchSizeValueInsert items. This check ignores
                        // Statics.BatchSizeAktiviert, which only controls the per-row flush in
                        // KontenblattNormal. A fresh list replaces the written one, so no row is
                        // inserted twice.
                        if (KontenblattKreditorenItems != null) {
                            if (KontenblattKreditorenItems.Count > Statics.BatchSizeValueInsert) {
                                var dataBulkCopy = new BulkInsert2 { database = database, user = user, password = password, server = server };
                                dataBulkCopy.BulkInsert_To_SqlDatabase(KontenblattKreditorenItems, "KontenblattKreditoren");
                                KontenblattKreditorenItems.TrimExcess();
                                KontenblattKreditorenItems.Clear();
                                KontenblattKreditorenItems = null;
                                KontenblattKreditorenItems = new List<IDataItem>();
                            }

                        }

                        // The current account is released before GetNext fetches the next one.
                        // Once GetNext returns null, the null check in the finally block skips it.
                        if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                        rwFibuKonto = rwKreditorkonten.GetNext;
                    }
                }
                finally {
                    // The finally block releases every COM object still held, even when loading or
                    // inserting throws. The last bulk insert below runs only if the loop finishes.
                    if (rwFibuKonto != null && System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwKontenblatt)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKontenblatt);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwKreditorkonten)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKreditorkonten);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(Wirtschaftsjahr)) System.Runtime.InteropServices.Marshal.ReleaseComObject(Wirtschaftsjahr);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(FibuProject)) System.Runtime.InteropServices.Marshal.ReleaseComObject(FibuProject);
                    if (System.Runtime.InteropServices.Marshal.IsComObject(Project)) System.Runtime.InteropServices.Marshal.ReleaseComObject(Project);
                }


                // The remaining rows, at most the batch size, go to the table in one last insert.
                // The list is then replaced by an empty one, so a finished export returns an empty
                // list and its data exists only in the table.
                if (KontenblattKreditorenItems != null && KontenblattKreditorenItems.Count > 0) {
                    var dataBulkCopy = new BulkInsert2 { database = database, user = user, password = password, server = server };
                    dataBulkCopy.BulkInsert_To_SqlDatabase(KontenblattKreditorenItems, "KontenblattKreditoren");
                    KontenblattKreditorenItems.TrimExcess();
                    KontenblattKreditorenItems.Clear();
                    KontenblattKreditorenItems = null;
                    KontenblattKreditorenItems = new List<IDataItem>();
                }
            }

            return (KontenblattKreditorenItems);
        }

        /// <summary>
        /// Builds one row from the current record of rwKontenblatt, adds it to list and returns it;
        /// GetKontenblatt does not use the return value. The connection parameters come in the
        /// order database, password, server, user, which matches the call site.
        /// </summary>
        private KontenblattKreditoren KontenblattNormal(RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, string _SqlDbo, string _SqlPassword, string _SqlServer, string _SqlUser) {

            var kontenblattKreditoren = new KontenblattKreditoren();
            kontenblattKreditoren.Mandant = faktoren.MandantNummer;
            kontenblattKreditoren.KONTO = rwKontenblatt.m_Konto;
            kontenblattKreditoren.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            kontenblattKreditoren.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;

            try {
                // The voucher date is turned into its long date string and parsed back, which
                // drops the time of day. A failed parse, any exception or a year before 1900
                // leaves BELEGDATUM null.
                if (DateTime.TryParse(rwKontenblatt.m_BelegDatum.ToLongDateString(), out DateTime dateValue)) {
                    if (dateValue.Year >= 1900) {
                        kontenblattKreditoren.BELEGDATUM = dateValue;
                    }
                }
            }
            catch (Exception) { }
            // TrimStart with an empty array removes leading whitespace only; trailing characters
            // are kept.
            kontenblattKreditoren.BELEGNR = (rwKontenblatt.m_BelegNr.TrimStart(Array.Empty<char>()));
            kontenblattKreditoren.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            kontenblattKreditoren.GEGENKONTO = rwKontenblatt.m_Gegenkonto;

            if (string.IsNullOrEmpty(kontenblattKreditoren.GEGENKONTO)) {
                kontenblattKreditoren.GEGENKONTO = "0";
            }

            // The sign of the amount decides the debit/credit split: positive goes to BETRAG_SOLL,
            // anything else is negated into BETRAG_HABEN.
            kontenblattKreditoren.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);

            // A zero amount takes the else branch, which gives BETRAG_HABEN 0 and Vorzeichen "H".
            if (kontenblattKreditoren.BETRAG > 0) {
                kontenblattKreditoren.BETRAG_SOLL = kontenblattKreditoren.BETRAG;
                kontenblattKreditoren.Vorzeichen = "S";
            }
            else {
                kontenblattKreditoren.BETRAG_HABEN = kontenblattKreditoren.BETRAG * -1;
                kontenblattKreditoren.Vorzeichen = "H";
            }

            // Uses up to the first two digits of the integer part. For example, 1234.56 becomes
            // "1234" and yields 12, 7.9 becomes "7" and yields 7, and 0.4 becomes "0" and yields
            // 0.
            string formattedBetrag = Convert.ToString(Math.Truncate(kontenblattKreditoren.BETRAG_ABS));

            if (formattedBetrag.Length >= 2) {
                kontenblattKreditoren.ErsteZiffer_2 = Convert.ToInt32(formattedBetrag.Substring(0, 2));
            }
            else {
                kontenblattKreditoren.ErsteZiffer_2 = Convert.ToInt32(formattedBetrag.Substring(0, 1));
            }

            // Semicolons become dashes and carriage returns and line feeds become spaces, so the
            // text stays on one line with no semicolons.
            kontenblattKreditoren.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", "-").Replace("\r", " ").Replace("\n", " ");

            // Text longer than 255 characters goes through Statics.Truncate with 254; text of
            // exactly 255 characters is kept unchanged.
            if (kontenblattKreditoren.BUCHUNGSTEXT.Length > 255) {
                kontenblattKreditoren.BUCHUNGSTEXT = Statics.Truncate(kontenblattKreditoren.BUCHUNGSTEXT, 254);
            }

            // KOST1 and KOST2 stay 0 when the source is blank or is not a whole number within long
            // range.
            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost1) && (long.TryParse(rwKontenblatt.m_Kost1, out long KOST1) == true)) {
                kontenblattKreditoren.KOST1 = KOST1;
            }

            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost2) && (long.TryParse(rwKontenblatt.m_Kost2, out long KOST2) == true)) {
                kontenblattKreditoren.KOST2 = KOST2;
            }

            kontenblattKreditoren.KOSTMENGE = rwKontenblatt.m_Menge;
            kontenblattKreditoren.BELEGNR2 = (rwKontenblatt.m_BelegNr2.TrimStart(Array.Empty<char>()));
            // The booking date is rendered as "dd.MM.yyyy", and Substring(3, 7) keeps the seven
            // characters "MM.yyyy" as the period.
            string buchungsdatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            kontenblattKreditoren.Periode = buchungsdatum.Substring(3, 7);
            // The capture date keeps its time of day. Like the later change, cost-performance and
            // performance dates, a year before 1900 stores null.
            DateTime Erfassungsdatum = rwKontenblatt.GetErfassungsdatumMitZeit();
            kontenblattKreditoren.ErfassungsDatum = (Erfassungsdatum.Year >= 1900) ? Erfassungsdatum : (DateTime?)null;

            // A null source value keeps the empty-string default for ErfasstVon, and GeaendertVon
            // below works the same way.
            if (rwKontenblatt.m_ErfasstVon != null) {
                kontenblattKreditoren.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }

            {
                DateTime aenderungsDatum = rwKontenblatt.m_GeaendertAm;
                kontenblattKreditoren.AenderungsDatum = aenderungsDatum.Year >= 1900 ? aenderungsDatum : (DateTime?)null;
            }

            if (rwKontenblatt.m_GeaendertVon != null) {
                kontenblattKreditoren.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }

            kontenblattKreditoren.FALLART_13b = rwKontenblatt.m_13bFallart;
            kontenblattKreditoren.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            kontenblattKreditoren.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            kontenblattKreditoren.JournalSeite = rwKontenblatt.m_JournalSeite;

            {
                DateTime kostLeistungsDatum = rwKontenblatt.m_KostLeistungsDatum;
                kontenblattKreditoren.KOSTLEISTUNGSDATUM = kostLeistungsDatum.Year >= 1900 ? kostLeistungsDatum : (DateTime?)null;
            }

            kontenblattKreditoren.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            kontenblattKreditoren.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            // The exchange rate is stored as text using ToString with the current culture's
            // formatting.
            kontenblattKreditoren.WKURS = rwKontenblatt.m_Kurs.ToString();
            kontenblattKreditoren.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            // Formatted as day, month and year, then replaced by an empty string when it equals
            // the fixed date literal.
            kontenblattKreditoren.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            kontenblattKreditoren.VORANMELDUNGSZEITRAUM = kontenblattKreditoren.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);

            {
                DateTime leistungsDatum = rwKontenblatt.m_LeistungsDatum;
                kontenblattKreditoren.LEISTUNGSDATUM = leistungsDatum.Year >= 1900 ? leistungsDatum : (DateTime?)null;
            }

            kontenblattKreditoren.BELEGLINK = rwKontenblatt.m_BelegLink;
            kontenblattKreditoren.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            kontenblattKreditoren.UktoKONTO = rwKontenblatt.m_FilialNr;

            // HERKUNFT holds the numeric origin code as text. Codes 0 to 12 map to labels, and any
            // other value becomes "Unbekannt".
            kontenblattKreditoren.HERKUNFT = rwKontenblatt.GetBuchungsHerkunft().ToString();

            if (!string.IsNullOrEmpty(kontenblattKreditoren.HERKUNFT)) {
                switch (kontenblattKreditoren.HERKUNFT) {
                    case "0":
                        kontenblattKreditoren.HerkunftText = "Undefiniert";
                        break;
                    case "1":
                        kontenblattKreditoren.HerkunftText = "Erfassung";
                        break;
                    case "2":
                        kontenblattKreditoren.HerkunftText = "Import";
                        break;
                    case "3":
                        kontenblattKreditoren.HerkunftText = "Banking";
                        break;
                    case "4":
                        kontenblattKreditoren.HerkunftText = "Automatik";
                        break;
                    case "5":
                        kontenblattKreditoren.HerkunftText = "SBA";
                        break;
                    case "6":
                        kontenblattKreditoren.HerkunftText = "Rechnungseingangsbuch";
                        break;
                    case "7":
                        kontenblattKreditoren.HerkunftText = "Anlagenbuchhaltung";
                        break;
                    case "8":
                        kontenblattKreditoren.HerkunftText = "Kanzlei";
                        break;
                    case "9":
                        kontenblattKreditoren.HerkunftText = "Lohn";
                        break;
                    case "10":
                        kontenblattKreditoren.HerkunftText = "ADDISON Direkt";
                        break;
                    case "11":
                        kontenblattKreditoren.HerkunftText = "Dauerbuchen";
                        break;
                    case "12":
                        kontenblattKreditoren.HerkunftText = "Zahlungsverkehr automatisch";
                        break;
                    default:
                        kontenblattKreditoren.HerkunftText = "Unbekannt";
                        break;
                }
            }

            // KontenblattSachkonten.FillBuchungInfo receives the source row, the factors and this
            // row. It runs before the organisation and fiscal-year fields below are set.
            KontenblattSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, kontenblattKreditoren);
            kontenblattKreditoren.OrgIdName = faktoren.OrgIdName;
            // MandantId joins OrgIdName and the Mandant number with "_". For example, organisation
            // "X" with Mandant 5 gives "X_5", and WjId then adds "_" followed by JahrVon and
            // JahrBis as culture-dependent short dates joined by "-".
            kontenblattKreditoren.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
            kontenblattKreditoren.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, kontenblattKreditoren.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
            kontenblattKreditoren.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
            // Exportdatum is read once per row, so rows from a single run can carry slightly
            // different times.
            kontenblattKreditoren.Exportdatum = DateTime.Now;
            kontenblattKreditoren.WirtschaftsjahrAnfang = faktoren.JahrVon;
            list.Add(kontenblattKreditoren);

            // This flush runs only when Statics.BatchSizeAktiviert is set. Clear empties the
            // caller's list object as well, but the new list assigned afterwards lives only inside
            // this method, so later rows keep going into the caller's now-empty list.
            if (list != null && Statics.BatchSizeAktiviert) {
                if (list.Count > Statics.BatchSizeValueInsert) {
                    var dataBulkCopy = new BulkInsert2 { database = _SqlDbo, user = _SqlUser, password = _SqlPassword, server = _SqlServer };
                    dataBulkCopy.BulkInsert_To_SqlDatabase(list, "KontenblattKreditoren");
                    list.TrimExcess();
                    list.Clear();
                    list = null;
                    list = new List<IDataItem>();
                }
            }

            return kontenblattKreditoren;
        }
    }
}
