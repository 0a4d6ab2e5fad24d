/*
 * Builds one flat record from an account-sheet row (RwKontenblatt) and the run settings in
 * Faktoren, then adds it to a list shared across calls; once that list passes a configured size,
 * it is bulk-written to the SQL table KontenblattKreditoren. KontenblattNormal does all the work.
 * It copies the fields, replaces out-of-range dates with a fixed default, splits the signed amount
 * into debit and credit columns, cleans the booking text, maps the origin code to a label and
 * builds composite identifiers. Every property except the BU_FREIESFELD fields and m_BuchungsId
 * has a private setter and is assigned only inside KontenblattNormal.
 */
using Addison.Connect;
using Addison.Connect.AFibu;
using System;
using System.Collections.Generic;
using TelroVo.DataCube.Parameter;
namespace TelroVo.DataCube.ZalvoVo {
   public class KontenblattKreditoren : IDataItem,IKontenblatt {
		public string UktoKONTO {
			get;
			private set;
		} = string.Empty;
		public int ABGESTIMMT {
			get;
			private set;
		}
		public int Mandant {
			get;
			private set;
		}
		public string KONTO {
			get;
			private set;
		}
		public int BUCHUNGSKREIS {
			get;
			private set;
		}
		public string BUCHUNGSSL {
			get;
			private set;
		}
		/// <summary>
		/// Starts at the same default date that KontenblattNormal substitutes for any year of 1753
		/// or earlier, so an unset date and a rejected date look the same.
		/// </summary>
		public DateTime BELEGDATUM {
			get;
			private set;
		} = new DateTime(1899, 12, 30);
		public DateTime FkBELEGDATUM => BELEGDATUM;
		public int BELEGDATUM_Jahr => Convert.ToInt32(BELEGDATUM.Year);
		public int BELEGDATUM_Monat => Convert.ToInt32(BELEGDATUM.Month);
		public int BELEGDATUM_Tag => Convert.ToInt32(BELEGDATUM.Day);
		public string BELEGNR {
			get;
			private set;
		}
		public string BUCHSTEUERSL {
			get;
			private set;
		}
		public double BETRAG {
			get;
			private set;
		}
		public double BETRAG_ABS => Math.Abs(BETRAG);
		/// <summary>
		/// Exactly one of BETRAG_SOLL and BETRAG_HABEN is filled per record, and it is never
		/// negative; the other stays 0.
		/// </summary>
		public double BETRAG_SOLL {
			get;
			private set;
		}
		public double BETRAG_HABEN {
			get;
			private set;
		}
		public string GEGENKONTO {
			get;
			private set;
		} = "0";
		public string Vorzeichen {
			get;
			private set;
		} = string.Empty;
		/// <summary>
		/// First character of the absolute amount's text, for example 1234.56 gives 1 and 0.5 gives
		/// 0.
		/// </summary>
		public int ErsteZiffer_1 => Convert.ToInt32(BETRAG_ABS.ToString().Substring(0, 1));
		public int ErsteZiffer_2 {
			get;
			private set;
		}
		public string BUCHUNGSTEXT {
			get;
			private set;
		}
		public long KOST1 {
			get;
			private set;
		}
		public long KOST2 {
			get;
			private set;
		}
		public decimal KOSTMENGE {
			get;
			private set;
		}
		public string BELEGNR2 {
			get;
			private set;
		}
		public string Periode {
			get;
			private set;
		}
		public string FALLART_13b {
			get;
			private set;
		}
		public int BuchungsJahr {
			get;
			private set;
		}
		public int BuchungsMonat {
			get;
			private set;
		}
		public int JournalSeite {
			get;
			private set;
		}
		public string WAEHRUNGSID {
			get;
			private set;
		}
		public string WaehrungKuerzel {
			get;
			private set;
		}
		public string WKURS {
			get;
			private set;
		}
		public decimal TransaktionsBetrag {
			get;
			private set;
		}
		public string VORANMELDUNGSZEITRAUM {
			get;
			private set;
		}
		public string BELEGLINK {
			get;
			private set;
		}

		public string HERKUNFT {
			get;
			private set;
		} = string.Empty;
		public string HerkunftText {
			get;
			private set;
		} = string.Empty;
		public DateTime ErfassungsDatum {
			get;
			private set;
		} = new DateTime(1899, 12, 30, 0, 0, 0);
		public string ErfasstVon {
			get;
			private set;
		} = string.Empty;
		public DateTime AenderungsDatum {
			get;
			private set;
		} = new DateTime(1899, 12, 30, 0, 0, 0);
		public string GeaendertVon {
			get;
			private set;
		} = string.Empty;
		public DateTime KOSTLEISTUNGSDATUM {
			get;
			private set;
		} = new DateTime(1899, 12, 30);
		public DateTime LEISTUNGSDATUM {
			get;
			private set;
		} = new DateTime(1899, 12, 30);
		/// <summary>
		/// The twenty free fields and m_BuchungsId have public setters, so code outside this class
		/// can fill them; KontenblattNormal never assigns them itself.
		/// </summary>
		public string BU_FREIESFELD1 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD2 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD3 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD4 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD5 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD6 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD7 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD8 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD9 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD10 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD11 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD12 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD13 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD14 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD15 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD16 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD17 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD18 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD19 {
			get;
			set;
		} = string.Empty;
		public string BU_FREIESFELD20 {
			get;
			set;
		} = string.Empty;
		public string m_BuchungsId {
			get;
			set;
		} = string.Empty;

		public string OrgIdName {
			get;
			private set;
		}
		public string MandantId {
			get;
			private set;
		}
		public string WjId {
			get;
			private set;
		}
		public string Wirtschaftsjahr {
			get;
			private set;
		}
		public DateTime Exportdatum {
			get;
			private set;
		}
		public DateTime WirtschaftsjahrAnfang {
			get;
			private set;
		} = new DateTime(1899, 12, 30);
		/// <summary>
		/// Creates a new record, fills it from the row and factors, appends it to list and may
		/// flush list to SQL with the given connection values before returning the record.
		/// </summary>
		KontenblattKreditoren KontenblattNormal (RwKontenblatt rwKontenblatt,Faktoren faktoren,List<IDataItem> list,string _SqlDbo, string _SqlPassword, string _SqlServer, string _SqlUser) {
			KontenblattKreditoren kontenblatt = new KontenblattKreditoren();
			kontenblatt.Mandant = faktoren.MandantNummer;
			kontenblatt.KONTO = rwKontenblatt.m_Konto;
			kontenblatt.BUCHUNGSKREIS = rwKontenblatt.m_Buchungskreis;
			kontenblatt.BUCHUNGSSL = rwKontenblatt.m_Buchungsschluessel;
			try {

				// Round-tripping through the long date string drops the time of day; if parsing
				// fails or throws, BELEGDATUM keeps its default and the exception is swallowed.
				if (DateTime.TryParse(rwKontenblatt.m_BelegDatum.ToLongDateString(),out DateTime dtDatum)) {
					kontenblatt.BELEGDATUM = dtDatum;

					if (!(kontenblatt.BELEGDATUM.Year > 1753))
						kontenblatt.BELEGDATUM = new DateTime(1899, 12, 30);

				}
			}
			catch (Exception) {

				
			}
			
			// TrimStart removes only leading whitespace, so trailing blanks in the document number
			// are kept.
			kontenblatt.BELEGNR = rwKontenblatt.m_BelegNr.TrimStart();
			kontenblatt.BUCHSTEUERSL = rwKontenblatt.m_Steuerschluessel;
			kontenblatt.GEGENKONTO = rwKontenblatt.m_Gegenkonto;
			// A null or empty contra account becomes "0", matching the property's initial value.
			if (string.IsNullOrEmpty(kontenblatt.GEGENKONTO))
				kontenblatt.GEGENKONTO = "0";
			kontenblatt.BETRAG = Convert.ToDouble(rwKontenblatt.m_Betrag);

			// Zero counts as credit: an amount of 0 gets Vorzeichen "H" and BETRAG_HABEN 0.
			if (kontenblatt.BETRAG > 0) {
				kontenblatt.BETRAG_SOLL = kontenblatt.BETRAG;
				kontenblatt.Vorzeichen = "S";
			}
			else {
				kontenblatt.BETRAG_HABEN = kontenblatt.BETRAG * -1;
				kontenblatt.Vorzeichen = "H";
			}
			// Takes the integer part of the absolute amount; for 1234.56 the text is "1234",
			// giving 12, while 7.9 gives "7" and falls back to one digit, 7.
			string strErsteZiffer = Convert.ToString(Math.Truncate(kontenblatt.BETRAG_ABS));
			kontenblatt.ErsteZiffer_2 = strErsteZiffer.Length >= 2 ? Convert.ToInt32(strErsteZiffer.Substring(0, 2)) : Convert.ToInt32(strErsteZiffer.Substring(0, 1));

			// Semicolons become hyphens and line breaks become spaces, so the text stays on one
			// line without semicolons; only texts longer than 255 characters go through
			// Statics.Truncate with 254.
			kontenblatt.BUCHUNGSTEXT = rwKontenblatt.m_Buchungstext.Replace(";", "-").Replace("\r", " ").Replace("\n", " ");
			if (kontenblatt.BUCHUNGSTEXT.Length > 255) {
				kontenblatt.BUCHUNGSTEXT = Statics.Truncate(kontenblatt.BUCHUNGSTEXT, 254);
			}
			// KOST1 and KOST2 stay 0 when the source is blank or not a valid long.
			if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost1)) {
				if (long.TryParse(rwKontenblatt.m_Kost1, out long lngKost))
					kontenblatt.KOST1 = lngKost;
			}
			if (!string.IsNullOrWhiteSpace(rwKontenblatt.m_Kost2)) {
				if (long.TryParse(rwKontenblatt.m_Kost2, out long lngKost))
					kontenblatt.KOST2 = lngKost;
			}

			kontenblatt.KOSTMENGE = rwKontenblatt.m_Menge;
			kontenblatt.BELEGNR2 = rwKontenblatt.m_BelegNr2.TrimStart();
			var strBuchungsDatum = rwKontenblatt.m_BuchungsDatum.ToString("dd.MM.yyyy");
			// The formatted date is day.month.year, so the seven characters starting at index 3
			// are the MM.yyyy part.
			kontenblatt.Periode = strBuchungsDatum.Substring(3, 7);
			kontenblatt.ErfassungsDatum = rwKontenblatt.GetErfassungsdatumMitZeit();
			if (!(kontenblatt.ErfassungsDatum.Year > 1753))
				kontenblatt.ErfassungsDatum = new DateTime(1899, 12, 30,0,0,0);
			if (!(rwKontenblatt.m_ErfasstVon is null))
				kontenblatt.ErfasstVon = rwKontenblatt.m_ErfasstVon;
			kontenblatt.AenderungsDatum = rwKontenblatt.m_GeaendertAm;
			if (!(kontenblatt.AenderungsDatum.Year > 1753))
				kontenblatt.AenderungsDatum = new DateTime(1899, 12, 30, 0, 0, 0);
			if (!(rwKontenblatt.m_GeaendertVon is null))
				kontenblatt.GeaendertVon = rwKontenblatt.m_GeaendertVon;
			kontenblatt.FALLART_13b = rwKontenblatt.m_13bFallart;
			kontenblatt.BuchungsJahr = rwKontenblatt.m_Buchungsjahr;
			kontenblatt.BuchungsMonat = rwKontenblatt.m_Buchungsmonat;
			kontenblatt.JournalSeite = rwKontenblatt.m_JournalSeite;
			kontenblatt.KOSTLEISTUNGSDATUM = rwKontenblatt.m_KostLeistungsDatum;
			if (!(kontenblatt.KOSTLEISTUNGSDATUM.Year > 1753))
				kontenblatt.KOSTLEISTUNGSDATUM = new DateTime(1899, 12, 30);
			kontenblatt.WAEHRUNGSID = rwKontenblatt.m_WaehrungID;
			kontenblatt.WaehrungKuerzel = rwKontenblatt.m_WaehrungKuerzel;
			kontenblatt.WKURS = rwKontenblatt.m_Kurs.ToString();
			kontenblatt.TransaktionsBetrag = rwKontenblatt.m_TransaktionsBetrag;
			kontenblatt.VORANMELDUNGSZEITRAUM = rwKontenblatt.m_VersteuerungsZeitraum.ToString("dd.MM.yyyy");
			// A period equal to the default date becomes an empty string rather than that date's
			// text.
			kontenblatt.VORANMELDUNGSZEITRAUM = kontenblatt.VORANMELDUNGSZEITRAUM.Replace("30.12.1899", string.Empty);
			kontenblatt.LEISTUNGSDATUM = rwKontenblatt.m_LeistungsDatum;
			if (!(kontenblatt.LEISTUNGSDATUM.Year > 1753))
				kontenblatt.LEISTUNGSDATUM = new DateTime(1899, 12, 30);
			kontenblatt.BELEGLINK = rwKontenblatt.m_BelegLink;
			kontenblatt.ABGESTIMMT = rwKontenblatt.m_IsAbgestimmt;
			kontenblatt.UktoKONTO = rwKontenblatt.m_FilialNr;
			kontenblatt.HERKUNFT = rwKontenblatt.GetBuchungsHerkunft().ToString();
			if (!string.IsNullOrEmpty(kontenblatt.HERKUNFT)) {
				
				// Only the strings "0" through "12" get a label; any other non-empty value becomes
				// "Unbekannt", and an empty HERKUNFT leaves HerkunftText empty.
				switch (kontenblatt.HERKUNFT) {
					case "0":
						kontenblatt.HerkunftText = "Undefiniert";
						break;
					case "1":
						kontenblatt.HerkunftText = "Erfassung";
						break;
					case "2":
						kontenblatt.HerkunftText = "Import";
						break;
					case "3":
						kontenblatt.HerkunftText = "Banking";
						break;
					case "4":
						kontenblatt.HerkunftText = "Automatik";
						break;
					case "5":
						kontenblatt.HerkunftText = "SBA";
						break;
					case "6":
						kontenblatt.HerkunftText = "Rechnungseingangsbuch";
						break;
					case "7":
						kontenblatt.HerkunftText = "Anlagenbuchhaltung";
						break;
					case "8":
						kontenblatt.HerkunftText = "Kanzlei";
						break;
					case "9":
						kontenblatt.HerkunftText = "Lohn";
						break;
					case "10":
						kontenblatt.HerkunftText = "ADDISON SMART Connect";
						break;
					case "11":
						kontenblatt.HerkunftText = "Dauerbuchen";
						break;
					case "12":
						kontenblatt.HerkunftText = "Zahlungsverkehr automatisch";
						break;
					default:
						kontenblatt.HerkunftText = "Unbekannt";
						break;

				}
			}
			// Runs after the origin mapping and before the identifiers below are set, so it sees
			// the record with every row-derived field already filled.
			KontenblattSachkonten.FillBuchungInfo(rwKontenblatt, faktoren, kontenblatt);
			kontenblatt.OrgIdName = faktoren.OrgIdName;
			kontenblatt.MandantId = $"{faktoren.OrgIdName}_{faktoren.MandantNummer}";
			// Mandant was set from faktoren.MandantNummer at the top, so MandantId and WjId share
			// the same number; the year range uses the current culture's short date format.
			kontenblatt.WjId = $"{faktoren.OrgIdName}_{kontenblatt.Mandant}_{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}";
			kontenblatt.Wirtschaftsjahr = $"{faktoren.JahrVon.ToShortDateString()}-{faktoren.JahrBis.ToShortDateString()}";
			// Local time is taken separately for each record, so records in one run can differ
			// slightly.
			kontenblatt.Exportdatum = DateTime.Now;
			kontenblatt.WirtschaftsjahrAnfang = faktoren.JahrVon;
			list.Add(kontenblatt);
			// With batching off, nothing is written here and the list keeps every record.
			if (list is object && Statics.BatchSizeAktiviert) {
				// The flush happens only when Count is strictly greater than BatchSizeValueInsert,
				// so with a value of 1000 it writes 1001 records at once, including the one just
				// added.
				if (list.Count > Statics.BatchSizeValueInsert) {
					BulkInsert2 myBulk = new BulkInsert2 {
						database = _SqlDbo,
						user = _SqlUser,
						password = _SqlPassword,
						server = _SqlServer
					};
					myBulk.BulkInsert_To_SqlDatabase(list, "KontenblattKreditoren");
					list.TrimExcess();
					list.Clear();
					// Clear has already emptied the caller's list object; assigning a new list
					// changes only this method's parameter, so the caller keeps its reference to
					// the same, now empty, list.
					list = null;
					list = new List<IDataItem>();
				}
			}
			return kontenblatt;
		}
	}
}
