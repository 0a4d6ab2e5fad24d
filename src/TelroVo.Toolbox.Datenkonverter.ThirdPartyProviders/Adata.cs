/*
 * Detects and imports an export whose files include index.xml, a fibg posting CSV, and text files
 * for general ledger accounts, person accounts and balance lists, and turns them into the import
 * container's master, posting and balance lists. CanConvert and MandantenstammAusWirtschaftsjahr
 * decide whether a folder fits and describe the client; DatenEinlesen then scans the import folder
 * and calls the readers in a fixed order. Verdichtungskonten must run before Personenkonten,
 * because it fills Dict_Verdichtung, which Personenkonten reads. It also clears and refills the
 * old chart's skip dictionary before postings are read. The posting CSV is parsed once into
 * listeBuchungen and shared by Verdichtungskonten and Kontenblatt, while each other file is parsed
 * by its own reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	public class Adata : IThirdPartyProvider
	{
		/// <summary>
		/// Maps an old account number with leading zeros removed (for example "10000") to its
		/// Verdichtung account from column 13 of the posting file. Only the first mapping seen for
		/// an account is kept. Nothing in this class ever clears it.
		/// </summary>
		private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

		/// <summary>
		/// Cache of the parsed posting CSV. It stays null until the first GetBuchungen call, and
		/// after that every reader gets the same rows.
		/// </summary>
		private List<string[]> listeBuchungen;

		public int cbx_Aufbereitung { get; set; } = 1;

		public string Aufbereitungsart => "Verrechnungskonto";

		public bool cbx_Aufbereitung_Enabled { get; set; } = true;

		public bool Automatically { get; set; }

		public bool Buchungskreisverwaltung { get; set; }

		public bool Controlling_Verwaltung => true;

		public bool Steuerschluessel_Verwaltung => false;

		public bool chk_Anlagenbuchhaltung_Enabled => false;

		public bool chk_Anlagenbuchhaltung_Checked => false;

		public bool chk_Buchungen_Enabled => true;

		public bool chk_Buchungen_Checked => true;

		public bool chk_Debitoren_Enabled => true;

		public bool chk_Debitoren_Checked => true;

		public bool chk_Finanzbuchhaltung_Enabled => true;

		public bool chk_Finanzbuchhaltung_Checked => true;

		public bool chk_Kreditoren_Enabled => true;

		public bool chk_Kreditoren_Checked => true;

		public bool chk_Mandant_Enabled => false;

		public bool chk_Mandant_Checked => true;

		public bool chk_OpListen_Enabled => false;

		public bool chk_OpListen_Checked => false;

		public bool chk_Sachkonten_Enabled => true;

		public bool chk_Sachkonten_Checked => true;

		public bool chk_SaldenListen_Enabled => true;

		public bool chk_SaldenListen_Checked => true;

		public bool Dokumente_Aufbereiten => false;

		public bool FreieFelder => true;

		public bool skipKonten_Standard => false;

		public bool Praefix_Freischalten => false;

		public bool Praefix_Chk_Ersetzen_Checked => false;

		public bool Praefix_Chk_Voranstellen_Checked => false;

		public bool Praefix_Chk_Ersetzen_Enabled => false;

		public bool Praefix_Chk_Voranstellen_Enabled => false;

		public int Praefix_Txt_Debitoren_Value => 0;

		public int Praefix_Txt_Kreditoren_Value => 0;

		/// <summary>
		/// Code page 1252 is used to decode every file parsed in this class, whether comma- or
		/// semicolon-separated.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);


		/// <summary>
		/// Without an override, ToString gives the full type name. Callers use Split('.').Last() on
		/// it to get the bare class name "Adata".
		/// </summary>
		public string NameDerKlasse => ToString();

		/// <summary>
		/// Returns true only if all four markers occur somewhere in the given paths. These are a
		/// file named exactly index.xml, ignoring case, and names that contain fibg, sachkonten and
		/// personenkonten. For example, ["Index.XML", "fibg_export.csv", "Sachkonten.txt",
		/// "Personenkonten.txt"] passes, but without the index file it fails. The order of the
		/// files and duplicates do not matter.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string gdpduVerzeichnis = "index.xml";
			string buchungenKennung = "fibg";
			string sachstammKennung = "sachkonten";
			string personenstammKennung = "personenkonten";
			bool sachkontenVorhanden = false;
			bool buchungenVorhanden = false;
			bool personenkontenVorhanden = false;
			bool gdpduVerzeichnisVorhanden = false;
			foreach (string fremdanbieterInfo in FremdanbieterInfos)
			{
				FileInfo fileInfo = new FileInfo(fremdanbieterInfo);
				if (fileInfo.Name.ToLower().Contains(buchungenKennung))
				{
					buchungenVorhanden = true;
				}
				if (fileInfo.Name.ToLower().Contains(sachstammKennung))
				{
					sachkontenVorhanden = true;
				}
				if (fileInfo.Name.ToLower().Contains(personenstammKennung))
				{
					personenkontenVorhanden = true;
				}
				if (fileInfo.Name.ToLower().Equals(gdpduVerzeichnis))
				{
					gdpduVerzeichnisVorhanden = true;
				}
			}
			return buchungenVorhanden && sachkontenVorhanden && personenkontenVorhanden && gdpduVerzeichnisVorhanden;
		}

		public List<string> EmbeddedProvider()
		{
			return new List<string>
			{
				"Adata"
			};
		}

		/// <summary>
		/// Returns true when ProviderName exactly matches, case-sensitively, an entry of
		/// EmbeddedProvider, which here is only "Adata".
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool result = false;
			foreach (string item in EmbeddedProvider())
			{
				if (item == ProviderName)
				{
					result = true;
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// The path is only read on the first call. Later calls return the cached rows whatever
		/// path they pass, so Verdichtungskonten and Kontenblatt read the same fib file without
		/// parsing it twice.
		/// </summary>
		private List<string[]> GetBuchungen(string path)
		{
			if (listeBuchungen == null)
			{
				listeBuchungen = Faktoren.PrepareData(path, new string[]
				{
					";"
				}, encoding);
			}
			return listeBuchungen;
		}

		/// <summary>
		/// Always returns a list with a single client entry. In "manuell" mode the shown check
		/// decides Result; in any other mode the folder is accepted directly.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{
			Analyse analyse = new Analyse();
			List<Mandantenstamm> list = new List<Mandantenstamm>();
			Mandantenstamm mandantenstamm = new Mandantenstamm();
			if (ErkennungArt == "manuell")
			{
				analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
			}
			else
			{
				mandantenstamm.Result = true;
			}
			// If the check fails and ErrorResult answers "OK", an entry with an empty client
			// number is returned early. With any other answer, control falls through to the common
			// tail, which sets Provider and returns the unchanged entry.
			if (!mandantenstamm.Result)
			{
				if (analyse.ErrorResult(ProviderName).ToString() == "OK")
				{
					mandantenstamm.Mandantennummer = string.Empty;
					list.Add(mandantenstamm);
					return list;
				}
			}
			else
			{
				// The search is recursive. More than one fibg*.csv means several fiscal years, and
				// the folder is then flagged for manual conversion instead of being imported.
				List<string> buchungsDateien = Directory.EnumerateFiles(PathZeitraum, "fibg*.csv", SearchOption.AllDirectories).ToList();
				if (buchungsDateien.Count > 1)
				{
					mandantenstamm.Error_AnzahlJahre_Result(buchungsDateien.Count, NameDerKlasse.Split('.').Last()).ToString();
					buchungsDateien.Clear();
					mandantenstamm.Mandantennummer = string.Empty;
					mandantenstamm.Name1 = "Manuelle Konvertierung erforderlich";
					mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
					mandantenstamm.Result = false;
					list.Add(mandantenstamm);
					return list;
				}
				// The single posting file found is recorded as the original ledger source. If
				// dtb_mandant2.csv exists anywhere below the folder, the stored client data is
				// filled from it.
				mandantenstamm.PathOriginalFibu = buchungsDateien.First();
				mandantenstamm.Name1 = "Adata GDPdU";
				mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;
				List<string> mandantDateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
				if (mandantDateien.Count > 0)
				{
					mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandantDateien);
				}
			}
			// Provider becomes the last segment of the type name, for example "Adata".
			mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
			list.Add(mandantenstamm);
			return list;
		}

		/// <summary>
		/// Only top-level files of Path_Import are searched. When several files match the same
		/// pattern, the last one enumerated wins. Each reader is called only if its file was found
		/// and its checkbox is set.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			string pathBuchung = string.Empty;
			string pathPersonen = string.Empty;
			string pathSachkonto = string.Empty;
			string pathSaldenliste = string.Empty;
			string pathVerdichtungskonto = string.Empty;
			foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.TopDirectoryOnly))
			{
				FileInfo fileInfo = new FileInfo(item);
				string dateiname = fileInfo.Name.ToLower();
				if (dateiname.Contains("personenkonten"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathPersonen = fileInfo.FullName;
					}
				}
				else if (dateiname.Contains("sachkonten"))
				{
					if (faktoren.Chk_Sachkonten)
					{
						pathSachkonto = fileInfo.FullName;
					}
				}
				else if (dateiname.Contains("saldenliste") && faktoren.Chk_Saldenlisten)
				{
					pathSaldenliste = fileInfo.FullName;
				}
			}
			foreach (string item2 in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.TopDirectoryOnly))
			{
				FileInfo fileInfo2 = new FileInfo(item2);
				// Every CSV whose name contains "fib" is kept as the Verdichtung source, even when
				// postings are not selected. It becomes the posting source only if Chk_Buchungen
				// is set.
				if (fileInfo2.Name.ToLower().Contains("fib"))
				{
					pathVerdichtungskonto = fileInfo2.FullName;
					if (faktoren.Chk_Buchungen)
					{
						pathBuchung = fileInfo2.FullName;
					}
				}
			}
			// This must come before Personenkonten, which looks up Dict_Verdichtung, and before
			// Kontenblatt, so the skip dictionary is filled before postings are checked against
			// the chart.
			if (!string.IsNullOrEmpty(pathVerdichtungskonto))
			{
				Verdichtungskonten(pathVerdichtungskonto, faktoren, kontenrahmen_Alt);
			}
			if (!string.IsNullOrEmpty(pathSachkonto))
			{
				Sachkonten(pathSachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(pathPersonen))
			{
				Personenkonten(pathPersonen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			// Mode 0 builds postings from the account ledger in the fib CSV. Mode 1 builds summary
			// postings from the balance list. Any other value creates no postings.
			if (faktoren.Aufbereitung_Buchungssatz == 0)
			{
				if (!string.IsNullOrEmpty(pathBuchung))
				{
					Kontenblatt(pathBuchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
			}
			else if (faktoren.Aufbereitung_Buchungssatz == 1 && !string.IsNullOrEmpty(pathSaldenliste))
			{
				Buchungen_Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			// Balances are read from the balance list in every posting mode, so in mode 1 the same
			// file is parsed by two readers.
			if (!string.IsNullOrEmpty(pathSaldenliste))
			{
				Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
		}

		/// <summary>
		/// Rows of type "Sachkonto" keep verdichtungskonto "0" and are skipped. For other rows,
		/// column 2 (the account) and column 13 (its Verdichtung account) are parsed as Int64, which strips
		/// quotes and leading zeros, so "0010000" becomes "10000". Rows whose Verdichtung account
		/// is 0 are skipped. Every non-zero Verdichtung account is also added once to the old
		/// chart's skip dictionary, which is cleared first so that only this file's entries remain.
		/// </summary>
		private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
		{
			kontenrahmen_Alt.dictSkipkonten.Clear();
			foreach (string[] item in GetBuchungen(path))
			{
				string altKonto = "0";
				string verdichtungskonto = "0";
				if (item[1].Replace("\"", "") != "Sachkonto")
				{
					if (!long.TryParse(item[2].Replace("\"", ""), out long konto) || !long.TryParse(item[13].Replace("\"", ""), out long verdichtung))
					{
						continue;
					}
					altKonto = konto.ToString();
					verdichtungskonto = verdichtung.ToString();
				}
				if (Convert.ToInt64(verdichtungskonto) == 0L)
				{
					continue;
				}
				if (!Dict_Verdichtung.ContainsKey(altKonto))
				{
					Dict_Verdichtung.Add(altKonto, verdichtungskonto);
				}
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(verdichtungskonto))
				{
					kontenrahmen_Alt.dictSkipkonten.Add(verdichtungskonto, 0);
				}
			}
		}

		/// <summary>
		/// Reads the comma-separated ledger-account file: column 1 holds the account and column 2
		/// its name. Every record is dated at the fiscal-year start and gets the new client number.
		/// </summary>
		private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[]
			{
				","
			}, encoding);
			int zaehler = 0;
			foreach (string[] item in list)
			{
				zaehler++;
				Sachkonto sachkonto = new Sachkonto();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					sachkonto.TypKonto = "S";
					sachkonto.AltKonto = item[1].Replace("\"", "");
					// Round-tripping through double removes leading zeros, so "0480" becomes "480"
					// before the chart conversion.
					if (double.TryParse(sachkonto.AltKonto, out double result))
					{
						sachkonto.AltKonto = result.ToString();
					}
					sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
					// A converted number that is not numeric is listed as rejected when no chart
					// change is active. With a chart change active, the row is dropped silently.
					if (!double.TryParse(sachkonto.KONTO, out result))
					{
						if (!faktoren.KrWechselAktiv)
						{
							sachkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
							continue;
						}
						if (faktoren.KrWechselAktiv)
						{
							continue;
						}
					}
					sachkonto.KURZBEZ = item[2].Replace("\"", "").TrimEnd();
					sachkonto.BEZEICHNUNG = item[2].Replace("\"", "").TrimEnd();
					// A converted number such as "4400.1" is split into main account "4400" and
					// subaccount "1". The name moves to the subaccount, and the main account's
					// names are cleared.
					string[] array = sachkonto.KONTO.Split('.');
					if (array.Length > 1)
					{
						sachkonto.KONTO = array[0];
						unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, array[1], sachkonto.BEZEICHNUNG, array[0]);
						sachkonto.KURZBEZ = "";
						sachkonto.BEZEICHNUNG = "";
					}
					if (double.TryParse(sachkonto.KONTO, out result))
					{
						sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
					}
					thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
					// Only subaccounts that UnterkontoSachkontoErmitteln marked with record type
					// "UK" are stored. Rows without a dot leave a fresh Unterkonto that is not
					// added.
					if (unterkonto.SATZARTUKTO == "UK")
					{
						thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
					}
				}
				catch (Exception ex)
				{
					// ErrorResult decides per row: "OK" skips the bad row and goes on, and any
					// other answer ends the method, which then also skips the final deduplication
					// and sorting.
					if (sachkonto.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			// Deduplicates using Sachkonto's own equality, then sorts numerically so that "900"
			// comes before "1200". Subaccounts are ordered by main account, then by subaccount
			// number.
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
			thirdPartyProvidersImport.ListeStammSachkonten = (from k in thirdPartyProvidersImport.ListeStammSachkonten
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
			thirdPartyProvidersImport.ListeStammUnterkonten = (from k in thirdPartyProvidersImport.ListeStammUnterkonten
				orderby Convert.ToInt64(k.KONTO)
				select k).ThenBy((Unterkonto u) => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
		}

		/// <summary>
		/// Reads the comma-separated person-account file. Column 1 is the type ("1" means debtor,
		/// anything else creditor), column 2 the account, column 3 the name, columns 4 and 5 more
		/// name lines, and columns 8, 9 and 10 street, postal code and city.
		/// </summary>
		private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[]
			{
				","
			}, encoding);
			int zaehler = 0;
			foreach (string[] item in list)
			{
				zaehler++;
				Personenkonto personenkonto = new Personenkonto();
				try
				{
					personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					personenkonto.TypKonto = item[1].Replace("\"", "");
					personenkonto.AltKonto = item[2].Replace("\"", "");
					if (double.TryParse(personenkonto.AltKonto, out double result))
					{
						personenkonto.AltKonto = result.ToString();
					}
					personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
					// Non-numeric converted accounts are always skipped. They are listed as
					// rejected only when no chart change is active.
					if (!double.TryParse(personenkonto.KONTO, out result))
					{
						if (!faktoren.KrWechselAktiv)
						{
							personenkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
						}
						continue;
					}
					// Scales the account, for example 10001 with a multiplier of 10 becomes
					// 100010. The range check that follows tests this scaled number, before any
					// creditor offset is added.
					if (faktoren.Multiplikator_Personenkonten > 1)
					{
						personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
					}
					// An account outside the range from Neu_Skr_Von_Debitoren to
					// Neu_Skr_Bis_Kreditoren asks the user for a decision. OK lists the account as
					// a hint and skips it, and any other answer ends the whole import of this
					// file.
					if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
					{
						if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
							continue;
						}
						return;
					}
					personenkonto.BEZEICHNUNG = item[3].Replace("\"", "").TrimEnd();
					personenkonto.KURZBEZ = item[3].Replace("\"", "").TrimEnd();
					personenkonto.BEZEICHNUNG2 = item[4].Replace("\"", "").TrimEnd();
					personenkonto.BEZEICHNUNG3 = item[5].Replace("\"", "").TrimEnd();
					personenkonto.STRASSE = item[8].Replace("\"", "").TrimEnd();
					personenkonto.PLZ = item[9].Replace("\"", "").TrimEnd();
					personenkonto.ORT = item[10].Replace("\"", "").TrimEnd();
					string verdichtungskonto = "";
					// The lookup key is AltKonto with leading zeros removed, matching how
					// Verdichtungskonten built its keys. An account without an entry gets an empty
					// Verdichtung account, and the extension step is then skipped.
					if (Dict_Verdichtung.ContainsKey(Convert.ToInt64(personenkonto.AltKonto).ToString()))
					{
						verdichtungskonto = Dict_Verdichtung[Convert.ToInt64(personenkonto.AltKonto).ToString()];
					}
					personenkonto.VERDICHTKONTO = verdichtungskonto;
					personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
					if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
					{
						personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
					}
					if (personenkonto.TypKonto == "1")
					{
						personenkonto.TypKonto = "D";
						thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
					}
					else
					{
						personenkonto.TypKonto = "K";
						// Creditors get 100000 added, for example 70001 becomes 170001.
						// Kontenblatt adds the same offset to creditor accounts, so postings match
						// this master data.
						personenkonto.KONTO = Convert.ToString(100000 + Convert.ToInt64(personenkonto.KONTO));
						thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
					}
				}
				catch (Exception ex)
				{
					if (personenkonto.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			// Both lists are sorted numerically by their final account number.
			thirdPartyProvidersImport.ListeStammDebitoren = (from k in thirdPartyProvidersImport.ListeStammDebitoren
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
			thirdPartyProvidersImport.ListeStammKreditoren = (from k in thirdPartyProvidersImport.ListeStammKreditoren
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
		}

		/// <summary>
		/// Builds one posting per row of the cached fib CSV. Column 1 is the account type, 2 the
		/// account, 3 the booking date, 14 and 15 the document numbers, 17 the document date, 24
		/// the marker, 25 the amount, 36 and 37 the contra type and account, 39 and 40 the cost
		/// centres, and 41 the text.
		/// </summary>
		private void Kontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			int zaehler = 0;
			foreach (string[] item in GetBuchungen(path))
			{
				zaehler++;
				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
					buchung.TypKonto = item[1].Replace("\"", "");
					buchung.AltKonto = item[2].Replace("\"", "");
					if (double.TryParse(buchung.AltKonto, out double result))
					{
						buchung.AltKonto = result.ToString();
					}
					// Rows for account 9990 whose marker is "vortrag" are dropped before any
					// conversion.
					if (buchung.AltKonto == "9990" && item[24].Replace("\"", "").ToLower() == "vortrag")
					{
						continue;
					}
					// The creditor offset is added before the skip check and the account lookup,
					// so both see the same number that Personenkonten stores, for example 70001
					// becomes 170001.
					if (buchung.TypKonto.ToLower() == "kreditor")
					{
						buchung.AltKonto = Convert.ToString(100000 + Convert.ToInt64(buchung.AltKonto));
					}
					bool skipKonto = ((!double.TryParse(buchung.AltKonto, out result)) ? kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto) : kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()));
					if (skipKonto)
					{
						continue;
					}
					// Ermitteln_Konto resolves the new account and may set Abgelehnt. Rejected
					// postings are collected as hints and are not imported.
					buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
					if (buchung.Abgelehnt)
					{
						ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
						continue;
					}
					buchung.TypGegenkonto = item[36].Replace("\"", "");
					buchung.AltGegenkonto = item[37].Replace("\"", "");
					// The raw contra account goes into free field 1 and its converted form into
					// free field 2. For a creditor contra account, field 2 is replaced by the raw
					// number plus 100000, without any chart conversion.
					buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
					buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
					if (buchung.TypGegenkonto.ToLower() == "kreditor")
					{
						buchung.BU_FREIESFELD2 = Convert.ToString(100000 + Convert.ToInt64(buchung.AltGegenkonto));
					}
					buchung.BUCHUNGSDATUMTAG = item[3].Replace("\"", "");
					// The fiscal month comes from the fiscal-year start and the booking date. The
					// calendar month and year are taken from the same date string.
					buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
					buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
					buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					buchung.BELEGNR = item[14].Replace("\"", "");
					buchung.BELEGNR2 = item[15].Replace("\"", "");
					buchung.BELEGDATUM = item[17].Replace("\"", "");
					buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					buchung.BetragVorzeichen = item[24].Replace("\"", "");
					buchung.BETRAG = Convert.ToDouble(item[25].Replace("\"", ""));
					// Zero amounts are dropped only after the dates have been parsed, so a bad
					// date still reaches the error handler.
					if (buchung.BETRAG == 0.0)
					{
						continue;
					}
					// Rows marked "vortrag" become opening-balance postings with booking key 7.
					// Their contra is the opening account for ledger, debtor or creditor accounts.
					// An unknown type leaves the contra unset.
					if (buchung.BetragVorzeichen.ToLower() == "vortrag")
					{
						buchung.BetragSaldovortrag = buchung.BETRAG;
						buchung.BUCHUNGSSL = "7";
						if (buchung.TypKonto.ToLower() == "sachkonto")
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
						else if (buchung.TypKonto.ToLower() == "debitor")
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else if (buchung.TypKonto.ToLower() == "kreditor")
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
					}
					else
					{
						// For other rows the sign of column 25 chooses the side. A negative
						// amount, for example -120.5, is kept negative in BetragHaben, and
						// anything else goes to BetragSoll. These postings use key 4 against the
						// clearing account.
						if (buchung.BETRAG < 0.0)
						{
							buchung.BetragHaben = buchung.BETRAG;
						}
						else
						{
							buchung.BetragSoll = buchung.BETRAG;
						}
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BUCHUNGSSL = "4";
					}
					buchung.KOST1 = item[39].Replace("\"", "");
					// A cost centre of "0" counts as none. The cost centres are then translated
					// through the old chart's dictionaries and copied to the contra cost-centre
					// fields.
					if (buchung.KOST1 == "0")
					{
						buchung.KOST1 = string.Empty;
					}
					buchung.KOST2 = item[40].Replace("\"", "");
					if (buchung.KOST2 == "0")
					{
						buchung.KOST2 = string.Empty;
					}
					if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
					{
						buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
					}
					if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
					{
						buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
					}
					buchung.GKOST1 = buchung.KOST1;
					buchung.GKOST2 = buchung.KOST2;
					buchung.BUCHUNGSTEXT = item[41].Replace("\"", "");
					thirdPartyProvidersImport.ListeBuchung.Add(buchung);
				}
				catch (Exception ex)
				{
					if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
		}

		/// <summary>
		/// Builds up to three summary postings per balance-list row: the opening balance from
		/// column 2, the yearly debit from column 5 and the yearly credit from column 6. Account
		/// 9990 is skipped.
		/// </summary>
		private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[]
			{
				";"
			}, encoding);
			int zaehler = 0;
			foreach (string[] item in list)
			{
				Saldo saldo = new Saldo();
				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				zaehler++;
				int buchungskreis = 0;
				string altKonto = string.Empty;
				string neuKonto = string.Empty;
				string unterkontoKonto = string.Empty;
				try
				{
					buchung.AltKonto = item[0].Replace("\"", "");
					if (buchung.AltKonto == "9990")
					{
						continue;
					}
					// Accounts longer than four digits that start with 6 get the creditor offset,
					// for example 60001 becomes 160001.
					if (buchung.AltKonto.Length > 4 & buchung.AltKonto.StartsWith("6"))
					{
						buchung.AltKonto = Convert.ToString(Convert.ToInt64(buchung.AltKonto) + 100000);
					}
					bool skipKonto = false;
					// A row without an account is booked to the clearing account.
					if (buchung.AltKonto == string.Empty)
					{
						buchung.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					else
					{
						double result;
						if (double.TryParse(buchung.AltKonto, out result))
						{
							buchung.AltKonto = result.ToString();
						}
					}
					skipKonto = ((!double.TryParse(buchung.AltKonto, out double result2)) ? kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto) : kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()));
					if (skipKonto)
					{
						continue;
					}
					buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
					if (buchung.Abgelehnt)
					{
						ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
						continue;
					}
					// The resolved old account, new account and subaccount are saved here, because
					// each posting below starts from a fresh Buchung that copies them.
					altKonto = buchung.AltKonto;
					neuKonto = buchung.KONTO;
					unterkontoKonto = buchung.UKONTO_KONTO;
					// Rows that resolve to one of the three opening contra accounts are skipped,
					// so those accounts are not booked against themselves.
					if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
					{
						continue;
					}
					saldo.EbSaldo = Convert.ToDouble(item[2].Replace("\"", ""));
					if (saldo.EbSaldo != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						// buchungskreis is never changed, so every posting here gets company code 0.
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "7";
						buchung.AltKonto = altKonto;
						buchung.KONTO = neuKonto;
						buchung.UKONTO_KONTO = unterkontoKonto;
						// The contra account is chosen by scaled range. For example, with
						// multipliers of 1, account 1200 at or below Neu_Skr_Bis_Sachkonten gets
						// the ledger opening account. A number within the debtor range gets the
						// debtor one, and anything else the creditor one.
						if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
						else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						buchung.BETRAG = saldo.EbSaldo;
						// Opening postings are dated in fiscal month 1. Their document number is
						// the account and month, for example "1200_1".
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", ""));
					if (saldo.JvkzSoll != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = altKonto;
						buchung.KONTO = neuKonto;
						buchung.UKONTO_KONTO = unterkontoKonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.JvkzSoll;
						// Movement postings take their fiscal month from
						// Saldo_LetzterMonat_WjMonat and are booked with key 4 against the
						// clearing account.
						buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					// Column 6 is negated here and again for BETRAG, so the posted credit amount
					// equals column 6 as read. A raw -300 posts as -300.
					saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "")) * -1.0;
					if (saldo.JvkZHaben != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = altKonto;
						buchung.KONTO = neuKonto;
						buchung.UKONTO_KONTO = unterkontoKonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.JvkZHaben * -1.0;
						buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
				}
				catch (Exception ex)
				{
					if (buchung.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			// The parsed rows are dropped once all of them have been processed.
			list.Clear();
		}

		/// <summary>
		/// Reads the semicolon-separated balance list. Column 0 is the account, 1 the name, 2 the
		/// opening balance, 5 and 6 the yearly debit and credit, and 7 the closing balance. Every
		/// balance is dated at the fiscal-year end against the clearing account.
		/// </summary>
		private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[]
			{
				";"
			}, encoding);
			int zaehler = 0;
			foreach (string[] item in list)
			{
				zaehler++;
				new Unterkonto();
				Saldo saldo = new Saldo();
				try
				{
					saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					saldo.BuKr = 0;
					saldo.AltKonto = item[0].Replace("\"", "");
					if (saldo.AltKonto == "9990")
					{
						continue;
					}
					// The same creditor offset as in Buchungen_Saldenliste is applied, so 60001
					// becomes 160001.
					if (saldo.AltKonto.Length > 4 & saldo.AltKonto.StartsWith("6"))
					{
						saldo.AltKonto = Convert.ToString(Convert.ToInt64(saldo.AltKonto) + 100000);
					}
					saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
					saldo.BEZEICHNUNG = item[1].Replace("\"", "");
					// Only the main account is kept from a number like "4400.1"; the subaccount
					// part is dropped.
					string[] array = saldo.KONTO.Split('.');
					if (array.Length > 1)
					{
						saldo.KONTO = array[0];
					}
					saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
					saldo.EbSaldo = Convert.ToDouble(item[2].Replace("\"", ""));
					// The sign of the opening balance chooses the side. For example, -250 gives
					// EbHaben 250, and 400 gives EbSoll 400.
					if (saldo.EbSaldo < 0.0)
					{
						saldo.EbHaben = saldo.EbSaldo * -1.0;
					}
					else
					{
						saldo.EbSoll = saldo.EbSaldo;
					}
					saldo.JvkzSoll = Convert.ToDouble(item[5].Replace("\"", ""));
					// The credit column is negated, so a raw -300 becomes 300. With a debit of 500
					// the year's movement is 500 - 300 = 200, rounded to two places.
					saldo.JvkZHaben = Convert.ToDouble(item[6].Replace("\"", "")) * -1.0;
					saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
					saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
					saldo.EndSaldo = Convert.ToDouble(item[7].Replace("\"", ""));
					// Accounts below the debtor start are ledger accounts. Accounts above the
					// ledger end and below the creditor start are debtors, and everything else is
					// a creditor.
					if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
					{
						saldo.TypKonto = "S";
						thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
					}
					else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
					{
						saldo.TypKonto = "D";
						thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
					}
					else
					{
						saldo.TypKonto = "K";
						thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
					}
				}
				catch (Exception ex)
				{
					if (saldo.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			// Each balance list is sorted numerically by account.
			thirdPartyProvidersImport.ListeSaldenDebitoren = (from k in thirdPartyProvidersImport.ListeSaldenDebitoren
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
			thirdPartyProvidersImport.ListeSaldenKreditoren = (from k in thirdPartyProvidersImport.ListeSaldenKreditoren
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
			thirdPartyProvidersImport.ListeSaldenSachkonten = (from k in thirdPartyProvidersImport.ListeSaldenSachkonten
				orderby Convert.ToInt64(k.KONTO)
				select k).ToList();
		}
	}
}
