// KontenblattSachkonten: the account sheets of the general-ledger accounts, shaped like
// KontenblattDebitoren, which reads the customer accounts of the same fiscal year.
using System;
using System.Collections.Generic;
using Addison.Connect.ABasic;
using Addison.Connect.AFibu;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    public partial class KontenblattSachkonten : IDataItem, IKontenblatt
    {
        /// <summary>
        /// Taken unchanged from the posting's m_IsAbgestimmt.
        /// </summary>
        public int ABGESTIMMT { get; private set; }
        public int Mandant { get; private set; }
        public string KONTO { get; private set; }
        public int BUCHUNGSKREIS { get; private set; }
        public string BUCHUNGSSL { get; private set; }
        public DateTime? BELEGDATUM { get; private set; }
        /// <summary>
        /// FkBELEGDATUM returns the same value as BELEGDATUM; the year, month and day parts below
        /// are null whenever BELEGDATUM is null.
        /// </summary>
        public DateTime? FkBELEGDATUM { get { return BELEGDATUM; } }
        public int? BELEGDATUM_Jahr { get { return BELEGDATUM?.Year; } }
        public int? BELEGDATUM_Monat { get { return BELEGDATUM?.Month; } }
        public int? BELEGDATUM_Tag { get { return BELEGDATUM?.Day; } }
        public string BELEGNR { get; private set; }
        public string BUCHSTEUERSL { get; private set; }
        public double BETRAG { get; private set; }
        /// <summary>
        /// BETRAG_ABS feeds both first-digit fields; ErsteZiffer_1 is computed on each read,
        /// ErsteZiffer_2 is stored once.
        /// </summary>
        public double BETRAG_ABS { get { return Math.Abs(BETRAG); } }
        public double BETRAG_SOLL { get; private set; }
        public double BETRAG_HABEN { get; private set; }
        /// <summary>
        /// Parses the first character of BETRAG_ABS as text: 1234.56 gives 1, and 0.75 gives 0.
        /// </summary>
        public int ErsteZiffer_1 { get { return Convert.ToInt32(BETRAG_ABS.ToString().Substring(0, 1)); } }
        /// <summary>
        /// Set from the integer part of BETRAG_ABS: the first two digits, or the only digit.
        /// </summary>
        public int ErsteZiffer_2 { get; private set; }
        public string UktoKONTO { get; private set; } = string.Empty;
        /// <summary>
        /// An empty counter account is stored as "0", never as an empty string.
        /// </summary>
        public string GEGENKONTO { get; private set; } = "0";
        public string BUCHUNGSTEXT { get; private set; }
        public long KOST1 { get; private set; }
        public long KOST2 { get; private set; }
        public decimal KOSTMENGE { get; private set; }
        public string BELEGNR2 { get; private set; }
        /// <summary>
        /// "S" for positive amounts; "H" for zero and negative ones.
        /// </summary>
        public string Vorzeichen { get; private set; } = string.Empty;
        /// <summary>
        /// Month and year of the booking date as "MM.yyyy".
        /// </summary>
        public string Periode { get; private set; }
        public DateTime? ErfassungsDatum { get; private set; }
        public DateTime? AenderungsDatum { get; private set; }
        public string HERKUNFT { get; private set; } = string.Empty;
        public string HerkunftText { get; private set; } = string.Empty;
        public string ErfasstVon { get; private set; } = string.Empty;
        public string GeaendertVon { get; private set; } = string.Empty;
        public string FALLART_13b { get; private set; }

        /// <summary>
        /// Empty until FillBuchungInfo copies the posting's free fields in.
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

        public int BuchungsJahr { get; private set; }
        public int BuchungsMonat { get; private set; }

        public int JournalSeite { get; private set; }
        public DateTime? KOSTLEISTUNGSDATUM { get; private set; }
        public string WAEHRUNGSID { get; private set; }
        public string WaehrungKuerzel { get; private set; }
        public string WKURS { get; private set; }
        public decimal TransaktionsBetrag { get; private set; }
        public string VORANMELDUNGSZEITRAUM { get; private set; }
        public DateTime? LEISTUNGSDATUM { get; private set; }
        public string BELEGLINK { get; private set; }
        public string m_BuchungsId { get; set; } = string.Empty;

        //Für die Datenbank
        public string OrgIdName { get; private set; }
        /// <summary>
        /// MandantId, WjId and Wirtschaftsjahr are built from Faktoren for each record, so every
        /// record carries its organisation, client and fiscal-year key.
        /// </summary>
        public string MandantId { get; private set; }
        public string WjId { get; private set; }
        public string Wirtschaftsjahr { get; private set; }
        public DateTime? WirtschaftsjahrAnfang { get; private set; }
        /// <summary>
        /// Stamped with DateTime.Now for each record, so records of one run can differ.
        /// </summary>
        public DateTime Exportdatum { get; private set; }

        /// <summary>
        /// Walks every debtor account of the fiscal year found for JahrVon and builds one record
        /// per posting, writing them to the KontenblattSachkonten table in batches. Returns null
        /// when the JahrVon year check fails, and an empty list otherwise.
        /// </summary>
        public List<IDataItem> GetKontenblatt(GallaNex gallaNex, AddBOManager addBOManager, Faktoren faktoren)
        {

            // The list is written to the database in batches as it grows, so it never holds the
            // whole result.
            List<IDataItem> _Kontenblatt = new List<IDataItem>();

            IAddMandant addMandant;
            AddProject addProject;

            RwKontenblatt rwKontenblatt = new RwKontenblatt();
            RwSachkonten rwSachkonten = new RwSachkonten();
            RwFibuKonto rwFibuKonto = new RwFibuKonto();
            RwFibuWJ rwFibuWJ = new RwFibuWJ();
            RwBuchungskreisTool rwBuchungskreisTool = new RwBuchungskreisTool();

            // The client is looked up by number; when it has no Fibu project, nothing is read and
            // an empty list is returned.
            addMandant = addBOManager[faktoren.MandantNummer];
            addProject = addMandant.GetFibuProject;
            if (addProject != null)
            {
                // The fiscal year is searched by JahrVon's month and year through a separate
                // project object attached to the same client number.
                AddFibuProjectImp addFibuProjectImp = new AddFibuProjectImp();
                addFibuProjectImp.AttachMandantenNr(faktoren.MandantNummer);

                rwFibuWJ = addFibuProjectImp.get_SearchFibuWJ(faktoren.JahrVon.Month, faktoren.JahrVon.Year);
                if (rwFibuWJ == null || faktoren.JahrVon.Year < 1899)
                {   //Wenn keine WJ vorhanden, dann Export beenden.
                    return null;
                }

                // The accounts are walked with GetFirst here and GetNext at the end of each pass,
                // until GetNext returns null.
                rwSachkonten = rwFibuWJ.m_Sachkonten;
                rwFibuKonto = rwSachkonten.GetFirst;

                //SuchParameter aus profile.xml
                var _SqlServer = Profile.Base64Decode(faktoren.SqlServer);
                // Decoded once and reused for every bulk insert below.
                var _SqlDbo = Profile.Base64Decode(faktoren.SqlDbo);
                var _SqlUser = Profile.Base64Decode(faktoren.SqlUser);
                var _SqlPassword = Profile.Base64Decode(faktoren.SqlPassword);

                rwBuchungskreisTool = new RwBuchungskreisTool();

                // All 31 Buchungskreise are switched on with 1. Only the resulting m_Buchungskreis
                // value is kept, so the tool is released right after and that value is set on
                // every new RwKontenblatt.
                for (int i = 1; i <= 31; i++)
                {
                    rwBuchungskreisTool.SetBuchungskreis(i, 1); //alle Buchungskreise einbeziehen
                }
                var m_Buchungskreis = rwBuchungskreisTool.m_Buchungskreis;
                if (System.Runtime.InteropServices.Marshal.IsComObject(rwBuchungskreisTool)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwBuchungskreisTool);

                while (rwFibuKonto != null)
                {

                    // The previous account's RwKontenblatt is released before a new one is made;
                    // on the first pass this releases the instance created at the top.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwKontenblatt)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwKontenblatt);
                    rwKontenblatt = new RwKontenblatt();
                    rwKontenblatt.SetBuchungskreis(m_Buchungskreis);
                    // Months 1 to 14 are loaded one at a time, each with the same month as start
                    // and end, for the account and fiscal year.
                    for (int monat = 1; monat <= 14; monat++)
                    {
                        rwKontenblatt.LoadBuchungen(faktoren.MandantNummer, rwFibuKonto.m_KontoNr, faktoren.JahrVon, monat, monat);

                        int i = 0;
                        // Only Cbx_Expandieren values 0 and 1 change ExpandVerdichtung, and only
                        // after LoadBuchungen has run for the month; any other value leaves the
                        // previous setting.
                        if (faktoren.Cbx_Expandieren == 0)
                        {
                            rwKontenblatt.ExpandVerdichtung = 0;
                        }
                        else if (faktoren.Cbx_Expandieren == 1)
                        {
                            rwKontenblatt.ExpandVerdichtung = 1;
                        }
                        // i starts again at 0 for each month, and the loop goes on as long as the
                        // indexer returns 0 for position i.
                        while (rwKontenblatt[i] == 0)
                        {
                            // Each call appends one record to _Kontenblatt and may write and clear
                            // the list itself.
                            KontenblattNormalSachkonten(rwKontenblatt, faktoren, _Kontenblatt, _SqlDbo, _SqlPassword, _SqlServer, _SqlUser);
                            i++;
                        }
                    }

                    // After each account the list is written once it holds more than
                    // BatchSizeValueInsert records, whether or not BatchSizeAktiviert is set; with
                    // a limit of 5000, 5001 records trigger the write.
                    if (_Kontenblatt != null)
                    {
                        if (_Kontenblatt.Count > Statics.BatchSizeValueInsert)
                        {
                            var bulkInsert2 = new BulkInsert2
                            {
                                database = _SqlDbo,
                                user = _SqlUser,
                                password = _SqlPassword,
                                server = _SqlServer
                            };
                            bulkInsert2.BulkInsert_To_SqlDatabase(_Kontenblatt, "KontenblattSachkonten");
                            _Kontenblatt.TrimExcess();
                            _Kontenblatt.Clear();
                            _Kontenblatt = null;
                            _Kontenblatt = new List<IDataItem>();
                        }
                    }


                    // The account object is released before GetNext moves on, so only one account
                    // object is held at a time.
                    if (System.Runtime.InteropServices.Marshal.IsComObject(rwFibuKonto)) System.Runtime.InteropServices.Marshal.ReleaseComObject(rwFibuKonto);
                    rwFibuKonto = rwSachkonten.GetNext;

                }

                // Writes what the last accounts left over and replaces the list, so a successful
                // run ends with an empty list.
                if (_Kontenblatt != null)
                {
                    if (_Kontenblatt.Count > 0)
                    {
                        var bulkInsert2 = new BulkInsert2
                        {
                            database = _SqlDbo,
                            user = _SqlUser,
                            password = _SqlPassword,
                            server = _SqlServer
                        };
                        bulkInsert2.BulkInsert_To_SqlDatabase(_Kontenblatt, "KontenblattSachkonten");
                        _Kontenblatt.TrimExcess();
                        _Kontenblatt.Clear();
                        _Kontenblatt = null;
                        _Kontenblatt = new List<IDataItem>();
                    }
                }

            }

            // Non-null here; it holds no records once the flushes above have run.
            return _Kontenblatt;
        }

        /// <summary>
        /// Builds one record from the current posting, appends it to list, and, when
        /// BatchSizeAktiviert is set and the list has more than BatchSizeValueInsert records,
        /// writes the list and clears it. The clear empties the caller's own list object; the new
        /// list assigned afterwards reaches only the local variable. GetKontenblatt does not use
        /// the returned record.
        /// </summary>
        private KontenblattSachkonten KontenblattNormalSachkonten(RwKontenblatt rwKontenblatt, Faktoren faktoren, List<IDataItem> list, string _SqlDbo, string _SqlPassword, string _SqlServer, string _SqlUser)
        {

            var kontenblatt = new KontenblattSachkonten();
            kontenblatt.Mandant = faktoren.MandantNummer;
            kontenblatt.KONTO = rwKontenblatt.m_Konto;
            kontenblatt.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
            kontenblatt.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
            // Any exception while reading or converting the document date is swallowed, and
            // BELEGDATUM stays null.
            try
            {
                var convertedTestDatum = new DateTime();
                // The date is round-tripped through its long date text in the current culture, and
                // only the date part is kept; years before 1900 leave BELEGDATUM null.
                if (DateTime.TryParse(rwKontenblatt.m_BelegDatum.ToLongDateString(), out convertedTestDatum))
                {
                    if (convertedTestDatum.Year >= 1900) //Hin und wieder wird ein zu kleines Jahr erkannt
                    {
                        kontenblatt.BELEGDATUM = convertedTestDatum.Date;
                    }
                }
            }
            catch (Exception)
            {
            }

            // Leading spaces are cut from the document number; trailing ones stay.
            kontenblatt.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();
            kontenblatt.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
            kontenblatt.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
            if (string.IsNullOrEmpty(kontenblatt.GEGENKONTO))
            {
                kontenblatt.GEGENKONTO = "0";
            }
            // Positive amounts go to BETRAG_SOLL and all others to BETRAG_HABEN with the sign
            // flipped: -120.5 gives HABEN 120.5 and SOLL 0, and 0 gives HABEN 0 with "H".
            kontenblatt.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);
            if (kontenblatt.BETRAG > 0)
            {
                kontenblatt.BETRAG_SOLL = kontenblatt.BETRAG;
                kontenblatt.Vorzeichen = "S";
            }
            else
            {
                kontenblatt.BETRAG_HABEN = kontenblatt.BETRAG * -1;
                kontenblatt.Vorzeichen = "H";
            }
            // Uses the integer part as text: 1234.56 becomes "1234", so 12; 7.9 becomes "7", so 7;
            // 0.4 gives 0.
            var formattedBetrag = Convert.ToString(Math.Truncate(kontenblatt.BETRAG_ABS));
            if (formattedBetrag.Length >= 2)
            {
                kontenblatt.ErsteZiffer_2 = Convert.ToInt32(formattedBetrag.Substring(0, 2));
            }
            else
            {
                kontenblatt.ErsteZiffer_2 = Convert.ToInt32(formattedBetrag.Substring(0, 1));
            }

            // Semicolons become dashes and CR and LF become spaces, so none reaches the stored
            // text. A text longer than 255 characters goes to Statics.Truncate with 254; a text of
            // exactly 255 is kept.
            kontenblatt.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", "-")
                .Replace("\r", " ").Replace("\n", " ");
            if (kontenblatt.BUCHUNGSTEXT.Length > 255)
            {
                kontenblatt.BUCHUNGSTEXT = Statics.Truncate(kontenblatt.BUCHUNGSTEXT, 254);
            }
            // KOST1 and KOST2 stay 0 when the text is blank or not a whole number, such as "12A".
            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost1) && long.TryParse(rwKontenblatt.m_Kost1, out long kost1))
            {
                kontenblatt.KOST1 = kost1;
            }
            if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost2) && long.TryParse(rwKontenblatt.m_Kost2, out long kost2))
            {
                kontenblatt.KOST2 = kost2;
            }
            kontenblatt.KOSTMENGE = rwKontenblatt.m_Menge;
            kontenblatt.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();

            //Periode
            var formattedBuchungsDatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
            // The format uses literal dots, so the text always has 10 characters and Substring(3,
            // 7) keeps "MM.yyyy"; the period comes from the booking date, not the document date.
            kontenblatt.Periode = formattedBuchungsDatum.Substring(3, 7);
            // Any year before 1900 is stored as null; the same rule applies to AenderungsDatum,
            // KOSTLEISTUNGSDATUM and LEISTUNGSDATUM below.
            var torderelErfassungsDatum = rwKontenblatt.GetErfassungsdatumMitZeit();
            kontenblatt.ErfassungsDatum = torderelErfassungsDatum.Year < 1900 ? default(DateTime?) : torderelErfassungsDatum;
            // A null user keeps the default empty string; the same holds for GeaendertVon.
            if (rwKontenblatt.m_ErfasstVon != null)
            {
                kontenblatt.ErfasstVon = rwKontenblatt.m_ErfasstVon;
            }
            var torderelAenderungsDatum = rwKontenblatt.m_GeaendertAm;
            kontenblatt.AenderungsDatum = torderelAenderungsDatum.Year < 1900 ? default (DateTime?) : torderelAenderungsDatum;
            if (rwKontenblatt.m_GeaendertVon != null)
            {
                kontenblatt.GeaendertVon = rwKontenblatt.m_GeaendertVon;
            }
            kontenblatt.FALLART_13b = rwKontenblatt.m_13bFallart;
            kontenblatt.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
            kontenblatt.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
            kontenblatt.JournalSeite = rwKontenblatt.m_JournalSeite;
            var torderelKostLeistungsdatum = rwKontenblatt.m_KostLeistungsDatum;
            kontenblatt.KOSTLEISTUNGSDATUM = torderelKostLeistungsdatum.Year < 1900 ? default (DateTime?) : torderelKostLeistungsdatum;
            kontenblatt.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
            kontenblatt.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
            // The rate is stored as text through ToString, in the current culture.
            kontenblatt.WKURS = rwKontenblatt.m_Kurs.ToString();
            kontenblatt.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
            kontenblatt.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
            // When the formatted date equals "30.12.1899", this replace empties the field.
            kontenblatt.VORANMELDUNGSZEITRAUM = kontenblatt.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);
            var torderelLeistungsdatum = rwKontenblatt.m_LeistungsDatum;
            kontenblatt.LEISTUNGSDATUM = torderelLeistungsdatum.Year < 1900 ? default (DateTime?) : torderelLeistungsdatum;
            kontenblatt.BELEGLINK = rwKontenblatt.m_BelegLink;
            kontenblatt.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
            kontenblatt.UktoKONTO = rwKontenblatt.m_FilialNr;
            // The origin code's text is matched against "0" to "12"; any other text gives
            // "Unbekannt", and an empty text skips the switch and leaves HerkunftText empty.
            kontenblatt.HERKUNFT = rwKontenblatt.GetBuchungsHerkunft().ToString();
            if (!string.IsNullOrEmpty(kontenblatt.HERKUNFT))
            {
                switch (kontenblatt.HERKUNFT)
                {
                    case "0":
                        {
                            kontenblatt.HerkunftText = "Undefiniert";
                            break;
                        }
                    case "1":
                        {
                            kontenblatt.HerkunftText = "Erfassung";
                            break;
                        }
                    case "2":
                        {
                            kontenblatt.HerkunftText = "Import";
                            break;
                        }
                    case "3":
                        {
                            kontenblatt.HerkunftText = "Banking";
                            break;
                        }
                    case "4":
                        {
                            kontenblatt.HerkunftText = "Automatik";
                            break;
                        }
                    case "5":
                        {
                            kontenblatt.HerkunftText = "SBA";
                            break;
                        }
                    case "6":
                        {
                            kontenblatt.HerkunftText = "Rechnungseingangsbuch";
                            break;
                        }
                    case "7":
                        {
                            kontenblatt.HerkunftText = "Anlagenbuchhaltung";
                            break;
                        }
                    case "8":
                        {
                            kontenblatt.HerkunftText = "Kanzlei";
                            break;
                        }
                    case "9":
                        {
                            kontenblatt.HerkunftText = "Lohn";
                            break;
                        }
                    case "10":
                        {
                            kontenblatt.HerkunftText = "ADDISON Direkt";
                            break;
                        }
                    case "11":
                        {
                            kontenblatt.HerkunftText = "Dauerbuchen";
                            break;
                        }
                    case "12":
                        {
                            kontenblatt.HerkunftText = "Zahlungsverkehr automatisch";
                            break;
                        }

                    default:
                        {
                            kontenblatt.HerkunftText = "Unbekannt";
                            break;
                        }
                }
            }

            // Copies the posting id and free fields 1 to 20 into this record.
            KontenblattSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, kontenblatt);

            //Für die Datenbank
            kontenblatt.OrgIdName = faktoren.OrgIdName;
            // With OrgIdName "Org" and client 7 this gives "Org_7". WjId and Wirtschaftsjahr add
            // JahrVon and JahrBis as short dates joined by "-", in the current culture's format.
            kontenblatt.MandantId = faktoren.OrgIdName + "_" + faktoren.MandantNummer;
            kontenblatt.WjId = string.Format("{0}_{1}_{2}-{3}", faktoren.OrgIdName, kontenblatt.Mandant, faktoren.JahrVon.ToShortDateString(), faktoren.JahrBis.ToShortDateString());
            kontenblatt.Wirtschaftsjahr = faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString();
            kontenblatt.Exportdatum = DateTime.Now;
            kontenblatt.WirtschaftsjahrAnfang = faktoren.JahrVon;

            // The record is added before the batch check, so it is part of any write that follows.
            list.Add(kontenblatt);

            if (list != null)
            {
                // This per-posting write runs only when BatchSizeAktiviert is set;
                // GetKontenblatt's check after each account applies either way.
                if (Statics.BatchSizeAktiviert)
                {
                    if (list.Count > Statics.BatchSizeValueInsert)
                    {
                        var bulkInsert2 = new BulkInsert2
                        {
                            database = _SqlDbo,
                            user = _SqlUser,
                            password = _SqlPassword,
                            server = _SqlServer
                        };
                        // After the write, Clear empties the same list object GetKontenblatt
                        // holds, so those records are not written again.
                        bulkInsert2.BulkInsert_To_SqlDatabase(list, "KontenblattSachkonten");
                        list.TrimExcess();
                        list.Clear();
                        list = null;
                        list = new List<IDataItem>();
                    }
                }
            }
            return kontenblatt;
        }
    }
}
