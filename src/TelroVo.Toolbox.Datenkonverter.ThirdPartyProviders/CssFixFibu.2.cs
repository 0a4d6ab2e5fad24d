/*
 * Recognises an export made of tab-separated text files plus an index.xml that describes their
 * columns, reads client master data from it, and converts its accounts and postings into the
 * import lists. CanConvert checks for five required file names. MandantenstammAusWirtschaftsjahr
 * returns a one-record list with the client's address, chart-of-accounts parameters and account
 * lengths, where Result false marks failure. DatenEinlesen finds the text files, lets
 * DatenfelderErmitteln map each file's column names to positions, and then runs the account
 * readers before the posting readers. All readers share the ThirdPartyProvidersImport object,
 * whose dictionaries must be filled first, and a row error opens a dialog that lets the user skip
 * the row or stop that reader.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Collections.Generic;
using System.Linq;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Fremdanbieter-Provider für CssFixFibu.
    /// </summary>
    class CssFixFibu : IThirdPartyProvider
	{
		#region Members

		/// <summary>
		/// Constant preparation mode. Separately from this value, each posting reader below gives
		/// every posting without a carry-forward amount posting key "4" and the counter account
		/// Neu_Skr_VerrechnungsKonto.
		/// </summary>
		public string Aufbereitungsart
		{
			get { return "Verrechnungskonto"; }
		}

		public bool Automatically { get; set; }

		#region Controls

		public bool cbx_Aufbereitung_Enabled { get; set; }

		public bool Buchungskreisverwaltung { get; set; }

		/// <summary>
		/// Fixed at false. Like every getter in this region that has no setter, the answer never
		/// changes while the program runs.
		/// </summary>
		public bool Controlling_Verwaltung
		{
			get { return false; }
		}

		public bool Steuerschluessel_Verwaltung
		{
			get { return false; }
		}
	 
		/// <summary>
		/// The chk_ getters come in Enabled/Checked pairs. Buchungen, Debitoren, Finanzbuchhaltung,
		/// Kreditoren and Sachkonten return true for both. Mandant returns Checked true but Enabled
		/// false. Anlagenbuchhaltung, OpListen and SaldenListen return false for both.
		/// </summary>
		public bool chk_Anlagenbuchhaltung_Enabled
		{
			get { return false; }
		}

		public bool chk_Anlagenbuchhaltung_Checked
		{
			get { return false; }
		}

		public bool chk_Buchungen_Enabled
		{
			get { return true; }
		}

		public bool chk_Buchungen_Checked
		{
			get { return true; }
		}

		public bool chk_Debitoren_Enabled
		{
			get { return true; }
		}

		public bool chk_Debitoren_Checked
		{
			get { return true; }
		}

		public bool chk_Finanzbuchhaltung_Enabled
		{
			get { return true; }
		}

		public bool chk_Finanzbuchhaltung_Checked
		{
			get { return true; }
		}

		public bool chk_Kreditoren_Enabled
		{
			get { return true; }
		}

		public bool chk_Kreditoren_Checked
		{
			get { return true; }
		}

		public bool chk_Mandant_Enabled
		{
			get { return false; }
		}

		public bool chk_Mandant_Checked
		{
			get { return true; }
		}

		public bool chk_OpListen_Enabled
		{
			get { return false; }
		}

		public bool chk_OpListen_Checked
		{
			get { return false; }
		}

		public bool chk_Sachkonten_Enabled
		{
			get { return true; }
		}

		public bool chk_Sachkonten_Checked
		{
			get { return true; }
		}

		public bool chk_SaldenListen_Enabled
		{
			get { return false; }
		}

		public bool chk_SaldenListen_Checked
		{
			get { return false; }
		}

		/// <summary>
		/// Fixed values: document preparation is reported off, while free fields and the standard
		/// skip accounts are reported on.
		/// </summary>
		public bool Dokumente_Aufbereiten
		{
			get { return false; }
		}

		public bool FreieFelder
		{
			get { return true; }
		}

		public bool skipKonten_Standard
		{
			get { return true; }
		}
		#endregion

		#region Praefixregeln

		/// <summary>
		/// Every prefix flag returns false and both prefix values return 0, so this provider
		/// reports no prefix replacement and no prefix to put in front of account numbers.
		/// </summary>
		public bool Praefix_Freischalten
		{
			get { return false; }
		}

		public bool Praefix_Chk_Ersetzen_Checked
		{
			get { return false; }
		}

		public bool Praefix_Chk_Voranstellen_Checked
		{
			get { return false; }
		}

		public bool Praefix_Chk_Ersetzen_Enabled
		{
			get { return false; }
		}

		public bool Praefix_Chk_Voranstellen_Enabled
		{
			get { return false; }
		}

		public int Praefix_Txt_Debitoren_Value
		{
			get { return 0; }
		}

		public int Praefix_Txt_Kreditoren_Value
		{
			get { return 0; }
		}

		/// <summary>
		/// CssFixFibu has no base class and no ToString override, so object.ToString gives the
		/// namespace-qualified type name
		/// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.CssFixFibu". Callers that need the
		/// short name take the last part after splitting on '.', which is "CssFixFibu".
		/// </summary>
		public string NameDerKlasse
		{
			get { return ToString(); }
		}

		#endregion

		/// <summary>
		/// Code page 1252 by default. The same encoding is passed to every File.ReadAllLines and
		/// Faktoren.PrepareData call in this class, so a caller that sets another encoding must do
		/// so before MandantenstammAusWirtschaftsjahr or DatenEinlesen runs.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

		#endregion
		#region Interface implemetation

		/// <summary>
		/// Accepts full paths, because FileInfo.Name drops the folder, and compares names after
		/// ToLower, so "C:\Export\SachBuchungen.TXT" counts as sachbuchungen.txt. All five names
		/// must appear at least once. Files in different folders still count together.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string Sachbuchungen = "sachbuchungen.txt";
			string Kundenbuchungen = "kundenbuchungen.txt";
			string Lieferantenbuchungen = "lieferantenbuchungen.txt";
			string Sachkonten = "sachkonten.txt";
			string IndexXML = "index.xml";
			bool sb = false;
			bool kb = false;
			bool lb = false;
			bool sk = false; 
			bool idx = false;
		   
			// Every entry is tested against all five names and can only set flags to true. Extra
			// files and repeated names change nothing, and an empty sequence leaves all five flags
			// false, so the result is false.
			foreach (string s in FremdanbieterInfos)
			{
				FileInfo f = new FileInfo(s);
				if (f.Name.ToLower().Equals(Sachbuchungen)) { sb = true; }
				if (f.Name.ToLower().Equals(Kundenbuchungen)) { kb = true; }
				if (f.Name.ToLower().Equals(Lieferantenbuchungen)) { lb = true; }
				if (f.Name.ToLower().Equals(Sachkonten)) { sk = true; }
				if (f.Name.ToLower().Equals(IndexXML)) { idx = true; }
			}
			return sb && kb && lb && sk && idx;
		}

		/// <summary>
		/// Returns a single entry, the type name without its namespace, "CssFixFibu".
		/// </summary>
		public List<string> EmbeddedProvider()
		{
			return new List<string>() { typeof(CssFixFibu).Name };
		}

		/// <summary>
		/// Plain == on strings is an ordinal, case-sensitive test, so only "CssFixFibu" returns
		/// true. "cssfixfibu", the namespace-qualified name and null all return false.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool setControls = false;
			foreach (string provider in EmbeddedProvider())
			{
				if (provider == ProviderName)
				{
					setControls = true;
					break;
				}
			}
			return setControls;
		}

		/// <summary>
		/// SKR-Erkennung von ALT für die Stammdatenübernahme
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{
			// Every path that returns hands back a list with exactly one Mandantenstamm. Result
			// false together with an empty Mandantennummer marks a failed check. Exceptions from
			// the directory searches that sit outside the try blocks below are not caught here and
			// reach the caller.
			Analyse analyse = new Analyse();
			List<Mandantenstamm> MandantenstammListe = new List<Mandantenstamm>();
			Mandantenstamm Mandant_Stamm = new Mandantenstamm();
			string index_XML = "index.xml";

			// Anzeige der TORDEREL-Kennzeichen sowie deren Bedeutung
			if (ErkennungArt == "manuell") { analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandant_Stamm); }
			else { Mandant_Stamm.Result = true; }

			// Result can be false here only on the "manuell" path, because the comparison with
			// "manuell" is case-sensitive and any other ErkennungArt, including null, sets Result
			// to true. On an OK answer the record goes back with an empty Mandantennummer. Any
			// other answer falls through to the end, where the record is returned with Result
			// still false and its number untouched.
			if (!Mandant_Stamm.Result)
			{
				if (analyse.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
				{
					Mandant_Stamm.Mandantennummer = string.Empty;
					MandantenstammListe.Add(Mandant_Stamm);
					return MandantenstammListe;
				}
			}
			else
			{
				List<string> list_Jahre = new List<string>();
				// Searches every subfolder of PathZeitraum. ToLower on a literal that is already
				// lower case changes nothing. Zero or one match lets the method go on. Finding no
				// sachkto.csv at all does not stop it.
				list_Jahre = (from c in Directory.EnumerateFiles(PathZeitraum, "sachkto.csv".ToLower(), SearchOption.AllDirectories) select c).ToList();
				if (list_Jahre.Count > 1)
				{
					// More than one match counts as several fiscal years. Error_AnzahlJahre_Result
					// receives the count and the short class name "CssFixFibu", and the record is
					// returned as failed before any other file is read.
					string message = Mandant_Stamm.Error_AnzahlJahre_Result(list_Jahre.Count, NameDerKlasse.Split('.').Last()).ToString();
					list_Jahre.Clear();
					Mandant_Stamm.Mandantennummer = string.Empty;
					Mandant_Stamm.Result = false;
					MandantenstammListe.Add(Mandant_Stamm);
					return MandantenstammListe;
				}
				try
				{
					// Each index.xml found below PathZeitraum is read in turn, and all of them
					// write into the same Mandant_Stamm, so with several files the last one
					// enumerated decides the name, address and PathOriginalFibu. If none is found,
					// these fields stay unset while Result stays true.
					foreach (string result in Directory.EnumerateFiles(PathZeitraum, index_XML, SearchOption.AllDirectories))
					{
						FileInfo f = new FileInfo(result);
						string path = f.Directory.Name;

						List<string> node = new List<string>();
						XmlDocument doc = new XmlDocument();
						doc.Load(f.FullName);
						// GetElementsByTagName searches all descendants of the root, so
						// DataSupplier elements at any depth are collected, in document order.
						XmlNodeList elemList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
						for (int i = 0; i < elemList.Count; i++)
						{
							// Removing every "/" makes each closing tag identical to its opening
							// tag. After that, one split on the opening tags puts the name at
							// position 1 and the location at position 3. Example: "<Name>A &amp;
							// B<Name><Location>12345 x y City Main 1<Location>" gives the name "A
							// und B". Because "&" is escaped in the XML, it is turned into "und".
							node.Add(elemList[i].InnerXml.Replace("/", ""));
						}
						for (int i = 0; i < node.Count; i++)
						{
							// A DataSupplier that breaks the split is ignored silently, but fields
							// assigned before the failing index keep their new values. For
							// example, an address with only four words sets Plz and Ort, then
							// throws at adress[4] and leaves Strasse unchanged.
							try
							{
								string[] headerInterfaces = { "<Name>", "<Location>", "<Comment>" };
								string[] result1 = node[i].Split(headerInterfaces, StringSplitOptions.None);
								Mandant_Stamm.Name1 = result1[1].Replace("&amp;", "und");
								Mandant_Stamm.Kurzbezeichnung = Mandant_Stamm.Name1;
								// The address is split on single spaces, and positions 1 and 2 are
								// not used. For "12345 x y City Main 1" this gives Plz "12345",
								// Ort "City" and Strasse "Main 1". A street name of more than two
								// words keeps only its first two words.
								string[] adress = result1[3].Split(' ');
								Mandant_Stamm.Plz = adress[0];
								Mandant_Stamm.Ort = adress[3];
								Mandant_Stamm.Strasse = adress[4] + " " + adress[5];
							}
							catch (Exception) { }
						}
						// These three assignments run once per index.xml, after all of its
						// DataSupplier entries, whether or not any entry could be parsed.
						Mandant_Stamm.PathOriginalFibu = f.DirectoryName;
						Mandant_Stamm.Provider = NameDerKlasse.Split('.').Last();
						Mandant_Stamm.Result = true;
					}
				}
				catch (Exception exc)
				{
					// A failed XML load or directory search only shows the message. Result keeps
					// the true it had, and the account scan below still runs.
					MessageBox.Show(exc.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				try
				{
					List<string> listSkr = new List<string>();
					List<string> file = new List<string>();
					// Only the first sachkonten.txt found is read (listSkr[0]). If there is none,
					// the seven account values and SkrParameter are skipped completely.
					listSkr = (from c in Directory.EnumerateFiles(PathZeitraum, "sachkonten.txt".ToLower(), SearchOption.AllDirectories) select c).ToList();
					if (listSkr.Count > 0)
					{
						// konto is the column index of the description and kontonummer the column
						// index of the account number. Columns are tab-separated and their quotes
						// are removed. The header line is scanned like any other row, and a row
						// with fewer than three columns throws from ElementAt.
						int konto = 2, kontonummer = 0;
						string banken = string.Empty, forderungen = string.Empty, geldtransit = string.Empty, kasse = string.Empty, verbindlichkeiten = string.Empty, verluste = string.Empty, gewinne = string.Empty;

						file = File.ReadAllLines(listSkr[0], encoding).ToList();

						for (int i = 0; i < file.Count; i++)
						{
							// Each of the following scans takes the first row whose lower-cased
							// description starts with the given prefix, then stops. Converting
							// through Int64 removes leading zeros, so "0001200" becomes "1200". If
							// no row matches, the value stays empty. A non-numeric number throws
							// an exception, which the outer catch turns into a failed record, and
							// SkrParameter is then never reached.
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// banken takes the number of the first row whose description starts
							// with "bank". This is a plain prefix test, so "bankgebühren" matches
							// just as "bank 1" does.
							if (bezeichung.StartsWith("bank"))
							{
								banken = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								banken = Convert.ToString(Convert.ToInt64(banken));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// The prefix must match including every dot and space, so "forderungen
							// a. lief. u. leistg. inland" matches, but "forderungen aus
							// lieferungen" does not.
							if (bezeichung.StartsWith("forderungen a. lief. u. leistg."))
							{
								forderungen = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								forderungen = Convert.ToString(Convert.ToInt64(forderungen));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// geldtransit takes the first row starting with "geldtransit". Later
							// matching rows are never looked at because of the break.
							if (bezeichung.StartsWith("geldtransit"))
							{
								geldtransit = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// Any description starting with "kasse" matches, including
							// "kassenbestand", so the row order in the file decides which number
							// is used.
							if (bezeichung.StartsWith("kasse"))
							{
								kasse = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								kasse = Convert.ToString(Convert.ToInt64(kasse));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// The number found for a description starting with "edv" is stored in
							// gewinne and passed to SkrParameter in that argument position.
							if (bezeichung.StartsWith("edv"))
							{
								gewinne = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								gewinne = Convert.ToString(Convert.ToInt64(gewinne));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// The number found for a description starting with "saldovortrag" is
							// stored in verluste and passed to SkrParameter in that argument
							// position.
							if (bezeichung.StartsWith("saldovortrag"))
							{
								verluste = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								verluste = Convert.ToString(Convert.ToInt64(verluste));
								break;
							}
						}
						for (int i = 0; i < file.Count; i++)
						{
							string bezeichung = file[i].Split('\t').ElementAt(konto).Replace("\"", string.Empty).ToLower();
							// Unlike the forderungen prefix, this one has no spaces after the
							// dots, so "verbindlichkeiten a. l. u. l." would not match.
							if (bezeichung.StartsWith("verbindlichkeiten a.l.u.l."))
							{
								verbindlichkeiten = file[i].Split('\t').ElementAt(kontonummer).Replace("\"", string.Empty);
								verbindlichkeiten = Convert.ToString(Convert.ToInt64(verbindlichkeiten));
								break;
							}
						}
						// Any of the seven values may still be empty when no description matched.
						// The order of the arguments here is the order SkrParameter receives them
						// in.
						Mandant_Stamm.SkrParameter(Mandant_Stamm, banken, forderungen, geldtransit, kasse, gewinne, verluste, verbindlichkeiten);
						// prüfen, ob LaengeSachkonten vorhanden ist
						if (!string.IsNullOrEmpty(Mandant_Stamm.LaengeSachkonten))
						{
							// Runs only when LaengeSachkonten holds a value after SkrParameter. An
							// empty or null length leaves Art_Laenge_Sachkonten as it was.
							Mandant_Stamm.Art_Laenge_Sachkonten = "ermittelt";
						}
					}
					List<string> listD = new List<string>(), file1 = new List<string>();
					List<int> listPers = new List<int>(), listK = new List<int>(), listDeb = new List<int>();
					// The header row is skipped. Only the first column of the first
					// lieferantenkonten.txt found is used, and a missing file leaves both length
					// lists as they are.
					listD = (from c in Directory.EnumerateFiles(PathZeitraum, "lieferantenkonten.txt".ToLower(), SearchOption.AllDirectories) select c).ToList();
					if (listD.Count > 0)
					{
						file1 = File.ReadAllLines(listD[0], encoding).ToList();
						foreach (string person in file1.Skip(1))
						{
							string konto = person.Split('\t').ElementAt(0).Replace("\"", string.Empty);
							// Going through double drops leading zeros, so "070001" becomes
							// "70001" with length 5. A non-numeric account keeps its text, quotes
							// removed, and its raw length counts.
							if (double.TryParse(konto, out double res))
							{
								konto = res.ToString();
							}
							// Supplier lengths go into listK, and every length also goes into
							// listPers, which collects supplier and customer lengths together.
							listK.Add(konto.Length);
							listPers.Add(konto.Length);
						}
					}
					// The shared lists are emptied before the customer file reuses them, so the
					// customer file's path and lines do not mix with the supplier ones.
					listD.Clear();
					file1.Clear();
					listD = (from c in Directory.EnumerateFiles(PathZeitraum, "kundenkonten.txt".ToLower(), SearchOption.AllDirectories) select c).ToList();
					if (listD.Count > 0)
					{
						// Same rules as for suppliers: header skipped, first column, leading zeros
						// dropped, and each length recorded in both listDeb and listPers.
						file1 = File.ReadAllLines(listD[0], encoding).ToList();
						foreach (string person in file1.Skip(1))
						{
							string konto = person.Split('\t').ElementAt(0).Replace("\"", string.Empty);
							if (double.TryParse(konto, out double res))
							{
								konto = res.ToString();
							}
							listDeb.Add(konto.Length);
							listPers.Add(konto.Length);
						}
					}
					// Personen_Laengen gets the customer, supplier and combined lengths. Empty
					// lists are possible when one or both files are missing.
					Mandant_Stamm.Personen_Laengen(Mandant_Stamm, listDeb, listK, listPers);
					// Result was true before this block, so a false value here comes from
					// SkrParameter or Personen_Laengen, and the record is returned as failed
					// without looking for saved client data.
					if (!Mandant_Stamm.Result)
					{
						Mandant_Stamm.Mandantennummer = string.Empty;
						MandantenstammListe.Add(Mandant_Stamm);
						return MandantenstammListe;
					}
					// #Cleanup
					listDeb.Clear();
					listK.Clear();
					listPers.Clear();
					listD.Clear();
					file1.Clear();
					listSkr.Clear();
					file.Clear();
				}
				catch (Exception)
				{
					// Any exception in the account scans, such as a short row, a non-numeric
					// account number or an unreadable file, ends the method with a failed record
					// and no message.
					Mandant_Stamm.Mandantennummer = string.Empty;
					Mandant_Stamm.Result = false;
					MandantenstammListe.Add(Mandant_Stamm);
					return MandantenstammListe;
				}
				// If dtb_mandant2.csv exists anywhere below PathZeitraum,
				// MandantenstammGespeichert receives every matching path. This runs only after the
				// account and length checks have passed.
				List<string> configFileName = new List<string>() { "dtb_mandant2.csv" };
				List<string> config1FileName = (from c in Directory.EnumerateFiles(PathZeitraum, configFileName[0], SearchOption.AllDirectories) select c).ToList();
				if (config1FileName.Count > 0)
				{
					Mandant_Stamm.MandantenstammGespeichert(Mandant_Stamm, config1FileName);
				}
			}
			// Also reached when the manual check failed and the user did not answer OK, so the
			// returned record then carries Result false.
			MandantenstammListe.Add(Mandant_Stamm);
			return MandantenstammListe;
		}


		/// <summary>
		/// Übernahme aus mehreren Quell-TORDEREL-Ordnern in einen Mandanten
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo f;
			string importPathDebitoren = string.Empty, importPathDebitorenBuchungen = string.Empty,
				importPathKreditoren = string.Empty, importPathKreditorenBuchungen = string.Empty,
				importPathSachkonten = string.Empty, importPathSachkontenBuchungen = string.Empty;

			// Sammle die Pfade alle textbasierenden TORDEREL-Dateien.
			foreach (string result in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
			{
				// A match is tested on the lower-cased file name in any subfolder. If a name
				// appears in several folders, each match overwrites the path, so the last one
				// enumerated is read. A file whose checkbox in faktoren is off keeps an empty
				// path, and its reader is skipped.
				f = new FileInfo(result);
				string fileName = f.Name.ToLower();

				// Each file has its own flag, except the three posting files, which all depend on
				// Chk_Buchungen. Files with any other name, including kundenop.txt and
				// lieferantenop.txt, are ignored here.
				if (fileName.Equals("sachkonten.txt"))
				{
					if (faktoren.Chk_Sachkonten) { importPathSachkonten = f.FullName; }
				}
				else if (fileName.Equals("kundenkonten.txt"))
				{
					/* 
					 * Das übergeordnete Kontrollkästchen "Personenkonten" wurde für Debitoren und Kreditoren
					 * in der Provider-Klasse mit verwendet.
					 */
					if (faktoren.Chk_Debitoren) { importPathDebitoren = f.FullName; }
				}
				else if (fileName.Equals("lieferantenkonten.txt"))
				{
					if (faktoren.Chk_Kreditoren) { importPathKreditoren = f.FullName; }
				}
				else if (fileName.Equals("kundenbuchungen.txt"))
				{
					if (faktoren.Chk_Buchungen) { importPathDebitorenBuchungen = f.FullName; }
				}
				else if (fileName.Equals("lieferantenbuchungen.txt"))
				{
					if (faktoren.Chk_Buchungen) { importPathKreditorenBuchungen = f.FullName; }
				}
				else if (fileName.Equals("sachbuchungen.txt"))
				{
					if (faktoren.Chk_Buchungen) { importPathSachkontenBuchungen = f.FullName; }
				}
			}

			// Die Datenfelder des Providers sind jetzt ermittelt.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

			// DatenfelderErmitteln has already run, because every reader looks up its columns in
			// its dictionary and skips each row whose "kontonummer" is missing. The account
			// readers run before the posting readers. Sachkontenstamm is also where this class
			// adds entries to kontenrahmen_Alt.dictSkipkonten, which the posting readers consult
			// through SkipKonto_Check.
			if (!string.IsNullOrEmpty(importPathSachkonten))
			{
				Sachkontenstamm(importPathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(importPathDebitoren))
			{
				Debitorenstamm(importPathDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(importPathKreditoren))
			{
				Kreditorenstamm(importPathKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(importPathDebitorenBuchungen))
			{
				BuchungenDebitoren(importPathDebitorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(importPathKreditorenBuchungen))
			{
				BuchungenKreditoren(importPathKreditorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(importPathSachkontenBuchungen))
			{
				BuchungenSachkonten(importPathSachkontenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
		}

		private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
		{
			// Fresh dictionaries are made on every call, so a second import never keeps column
			// positions from an earlier one, even if no index.xml is found this time.
			thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Offeneposten_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren = new Dictionary<string, int>();
			string source_XML = "index.xml";

			List<string> checkSource = new List<string>();
			checkSource = (from c in Directory.EnumerateFiles(faktoren.Path_Import, "sachbuchungen.txt", SearchOption.AllDirectories) select c).ToList();
			// If no sachbuchungen.txt exists below Path_Import, all dictionaries stay empty and no
			// message appears. Otherwise only the first match counts. A DirectoryInfo built from a
			// file path has the file's own folder as Parent, so for
			// "D:\Export\2020\sachbuchungen.txt" index.xml is expected as
			// "D:\Export\2020\index.xml".
			if (checkSource.Count > 0)
			{
				// Herausfinden aus welchen Ordner die sachbuchungen.txt mit der Methode Directory.EnumerateFiles kommt
				DirectoryInfo fDi = new DirectoryInfo(checkSource.First());
				// Ordner zeurückgehen, auf den übergeordneten den vorherigenn Ordner
				fDi = fDi.Parent;
				// Jetzt prüfen ob im vorherigen Ordner die index.xml vorhanden ist
				if (File.Exists(Path.Combine(fDi.FullName, source_XML)))
				{
					XmlDocument doc = new XmlDocument();
					try
					{
						doc.Load(Path.Combine(fDi.FullName, source_XML));
						XmlNode Media;
						// Each Table below Media is compared, by its lower-cased URL text, with
						// all eight file names. A Table without a URL element throws when
						// InnerText is read, outside the inner try blocks, and so reaches the
						// catch below, which empties every dictionary.
						foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
						{
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "kundenkonten.txt")
							{
								// Keys are the Name texts exactly as written in the XML, and
								// lookups elsewhere are case-sensitive, so a column must be named
								// "kontonummer", not "Kontonummer", to be found. A Table without
								// VariableLength throws on Media.ChildNodes, which is caught, and
								// the loop moves on to the next Table.
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											// A child without a Name element is skipped before i
											// is increased, so it takes no position. Children
											// [kontonummer], [no Name], [name1] give kontonummer 0
											// and name1 1.
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										// Positions count from 0 in the order of the child
										// elements, and the readers use them directly as indexes
										// into each tab-separated row. A duplicate Name throws
										// from Add, and the catch moves on to the next Table,
										// keeping the entries added so far.
										thirdPartyProvidersImport.Dict_Debitoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							// Same mapping for the supplier accounts. The ifs are not chained with
							// else, but because a URL can equal only one of the names, at most one
							// block runs for each Table.
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "lieferantenkonten.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Kreditoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "sachkonten.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Sachkonten.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							// Customer postings. If the same URL appears in a second Table, its
							// first Name is already a key, so Add throws at once and the entries
							// from the first Table stay as they were.
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "kundenbuchungen.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "lieferantenbuchungen.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "sachbuchungen.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							// The two open-item dictionaries are filled here, but DatenEinlesen
							// never passes kundenop.txt or lieferantenop.txt to a reader.
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "kundenop.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception) { continue; }
										thirdPartyProvidersImport.Dict_Offeneposten_Debitoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception) { continue; }
							}
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower() == "lieferantenop.txt")
							{
								Media = node.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode node2 in Media.ChildNodes)
									{
										Datenfeld feld = new Datenfeld();
										try
										{
											feld.Feld = node2.SelectSingleNode("Name").InnerText;
										}
										catch (Exception ) { continue; }
										// Last block: its catch has no continue, but since nothing
										// follows inside the loop body, the effect is the same as
										// in the blocks above.
										thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren.Add(feld.Feld, i);
										i++;
									}
								}
								catch (Exception ) { }
							}
						}
					}
					catch (Exception ex)
					{
						// An unreadable index.xml shows this error. All dictionaries are then
						// emptied, so the readers DatenEinlesen runs skip every row.
						thirdPartyProvidersImport.Dict_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Kreditoren.Clear();
						thirdPartyProvidersImport.Dict_Sachkonten.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Clear();
						thirdPartyProvidersImport.Dict_Offeneposten_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren.Clear();
						MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
										"Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
										"Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
				else
				{
					// Without index.xml beside sachbuchungen.txt the dictionaries stay empty, so
					// after this message every reader skips all of its rows.
					MessageBox.Show(@"Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				checkSource.Clear();
			}
		}

		/// <summary>
		/// Konvertiert die Debitoren.
		/// </summary>
		private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// PrepareData splits each line on tab using this class's encoding. The first row is
			// taken as the header and skipped. i counts data rows from 1 and is passed to
			// ErrorResult as the row number.
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				Personenkonto liste_stamm = new Personenkonto();

				try
				{
					// Parameter von TORDEREL festlegen (Beginn und MandantenNr.)
					liste_stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					liste_stamm.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("kontonummer", out int feldposition))
					{
						// Quotes are removed, and numeric account numbers lose their leading zeros
						// through double, so "0010001" becomes "10001" before
						// Konverter_Konto_Personenkonten maps it.
						liste_stamm.AltKonto = sr[feldposition].Replace("\"", "");
						if (double.TryParse(liste_stamm.AltKonto, out double res)) { liste_stamm.AltKonto = res.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(liste_stamm.AltKonto, faktoren.KrWechselAktiv);

						// A mapped account that is not numeric is never imported. With
						// KrWechselAktiv false the row is marked Abgelehnt and added to the static
						// hint list shared by all readers. With KrWechselAktiv true it is dropped
						// without any note.
						if (!double.TryParse(liste_stamm.KONTO, out double temp))
						{
							// Kreditoren
							// Wenn die Konvertierung unmöglich ist -> abgelehnt == true
							// Wenn die Konvertierung des AltKontos über das Mappen nicht eindeutig möglich ist und der Haken "Wunschkonto" nicht gesetzt ist (KRW = false)
							// dann abgelehnt == true, die Konversion im "Fibu:frmKR_Konverter_Kreditoren" soll ermöglicht werden

							if (faktoren.KrWechselAktiv == false)
							{
								liste_stamm.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(liste_stamm);
								continue;
							}
							continue;
						}
						// The factor is applied only when it is above 1. For example, "10001"
						// times 10 gives "100010", and that value must then lie between
						// Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren, bounds included.
						if (faktoren.Multiplikator_Personenkonten > 1)
						{
							liste_stamm.KONTO = Convert.ToString(Convert.ToInt64(liste_stamm.KONTO) * faktoren.Multiplikator_Personenkonten);
						}
						if (Convert.ToInt64(liste_stamm.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
							Convert.ToInt64(liste_stamm.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
						{
							// When the account is out of range, an OK answer puts the row on the
							// hint list and skips it. Any other answer ends the whole reader at
							// once, which also skips the sort at the end of the method.
							if (liste_stamm.Error_Multiplizieren("Debitoren") == DialogResult.OK)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(liste_stamm);
								continue;
							}
							else { return; }
						}
					}
					else { continue; }

					// KURZBEZ
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("name1", out feldposition))
					{
						// name1 fills both the short name and the full name. Any field whose
						// column is missing from the dictionary keeps the default value of
						// Personenkonto.
						liste_stamm.KURZBEZ = sr[feldposition].Replace("\"", "");
						liste_stamm.BEZEICHNUNG = sr[feldposition].Replace("\"", "");
					}

					// BEZEICHNUNG2
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("name2", out feldposition))
					{
						liste_stamm.BEZEICHNUNG2 = sr[feldposition].Replace("\"", "");
					}

					// PLZ
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("postleitzahl", out feldposition))
					{
						liste_stamm.PLZ = sr[feldposition].Replace("\"", "");
					}

					// ORT
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ort", out feldposition))
					{
						liste_stamm.ORT = sr[feldposition].Replace("\"", "");
					}

					// STRASSE
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("strasse", out feldposition))
					{
						liste_stamm.STRASSE = sr[feldposition].Replace("\"", "");
					}

					// LAND
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("land", out feldposition))
					{
						// Every "DE" inside the value becomes "D", so "DE" gives LAND "D".
						// LandIsoCode takes the unchanged value only when it has at least two
						// characters, so "A" sets LAND but leaves LandIsoCode unset.
						liste_stamm.LAND = sr[feldposition].Replace("\"", "").Replace(@"DE", @"D");
						if (sr[feldposition].Replace("\"", "").Length >= 2)
						{
							liste_stamm.LandIsoCode = sr[feldposition].Replace("\"", "");
						}
					}

					// POSTFACH
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("postfach", out feldposition))
					{
						liste_stamm.POSTFACH = sr[feldposition].Replace("\"", "");
					}

					// TELEFON1
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("telefon", out feldposition))
					{
						liste_stamm.TELEFON1 = sr[feldposition].Replace("\"", "");
					}

					// TELEFAX
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("telex", out feldposition))
					{
						// The fax field is filled from the column named "telex". A file without
						// such a column leaves TELEFAX empty.
						liste_stamm.TELEFAX = sr[feldposition].Replace("\"", "");
					}

					// EMAIL
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("email", out feldposition))
					{
						liste_stamm.EMAIL = sr[feldposition].Replace("\"", "");
					}

					// WEBADRESSE
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("website", out feldposition))
					{
						liste_stamm.WEBADRESSE = sr[feldposition].Replace("\"", "");
					}

					// KREDITLIMIT
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("kreditlimit", out feldposition))
					{
						liste_stamm.KREDITLIMIT = sr[feldposition].Replace("\"", "");
					}

					// The customer record is added only after its account has passed both the
					// numeric check and the range check above.
					liste_stamm.TypKonto = "D";

					// zur Liste hinzufügen
					thirdPartyProvidersImport.ListeStammDebitoren.Add(liste_stamm);
				}
				catch (Exception thrownException)
				{
					// Any exception in the row, such as an index beyond the row length, opens the
					// ErrorResult dialog. OK skips the row, and any other answer ends the reader
					// without sorting.
					string returnMessage = liste_stamm.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}

			// The sort runs over the whole shared list and outside the per-row try, so a KONTO
			// that Convert.ToInt64 cannot read ends the method with an exception.
			csv.Clear();
			// sortiere nach Konto aufsteigend
			thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}

		/// <summary>
		/// Konvertiert die Kreditoren.
		/// </summary>
		private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Works like Debitorenstamm, but with the supplier dictionary, the Kreditoren range
			// bounds, the extra "lief_nummer" column and type "K".
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				Personenkonto liste_stamm = new Personenkonto();

				try
				{
					// Parameter von TORDEREL festlegen (Beginn und MandantenNr.)
					liste_stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					liste_stamm.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("kontonummer", out int feldposition))
					{
						liste_stamm.AltKonto = sr[feldposition].Replace("\"", "");
						if (double.TryParse(liste_stamm.AltKonto, out double res)) { liste_stamm.AltKonto = res.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(liste_stamm.AltKonto, faktoren.KrWechselAktiv);

						// The same rejection rules as for customers apply. Mapped accounts that
						// are not numeric go to the same static hint list as rejected customer
						// accounts.
						if (!double.TryParse(liste_stamm.KONTO, out double temp))
						{
							// Kreditoren
							// Wenn die Konvertierung unmöglich ist -> abgelehnt == true
							// Wenn die Konvertierung des AltKontos über das Mappen nicht eindeutig möglich ist und der Haken "Wunschkonto" nicht gesetzt ist (KRW = false)
							// dann abgelehnt == true, die Konversion im "Fibu:frmKR_Konverter_Kreditoren" soll ermöglicht werden

							if (faktoren.KrWechselAktiv == false)
							{
								liste_stamm.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(liste_stamm);
								continue;
							}
							continue;
						}
						// Supplier accounts use the same Multiplikator_Personenkonten as
						// customers, but are checked against Neu_Skr_Von_Kreditoren and
						// Neu_Skr_Bis_Kreditoren, bounds included.
						if (faktoren.Multiplikator_Personenkonten > 1)
						{
							liste_stamm.KONTO = Convert.ToString(Convert.ToInt64(liste_stamm.KONTO) * faktoren.Multiplikator_Personenkonten);
						}
						if (Convert.ToInt64(liste_stamm.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
							Convert.ToInt64(liste_stamm.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
						{
							// The string "Kreditoren" is passed to the dialog. OK records and
							// skips the row, and any other answer returns before the sort.
							if (liste_stamm.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(liste_stamm);
								continue;
							}
							else { return; }
						}
					}
					else { continue; }

					// KURZBEZ
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("name1", out feldposition))
					{
						liste_stamm.KURZBEZ = sr[feldposition].Replace("\"", "");
						liste_stamm.BEZEICHNUNG = sr[feldposition].Replace("\"", "");
					}

					// BEZEICHNUNG2
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("name2", out feldposition))
					{
						liste_stamm.BEZEICHNUNG2 = sr[feldposition].Replace("\"", "");
					}

					// PLZ
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("postleitzahl", out feldposition))
					{
						liste_stamm.PLZ = sr[feldposition].Replace("\"", "");
					}

					// ORT
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ort", out feldposition))
					{
						liste_stamm.ORT = sr[feldposition].Replace("\"", "");
					}

					// STRASSE
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("strasse", out feldposition))
					{
						liste_stamm.STRASSE = sr[feldposition].Replace("\"", "");
					}

					// LAND
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("land", out feldposition))
					{
						// As for customers, every "DE" becomes "D", and the unchanged value goes
						// to LandIsoCode only when it is at least two characters long.
						liste_stamm.LAND = sr[feldposition].Replace("\"", "").Replace(@"DE", @"D");
						if (sr[feldposition].Replace("\"", "").Length >= 2)
						{
							liste_stamm.LandIsoCode = sr[feldposition].Replace("\"", "");
						}
					}

					// POSTFACH
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("postfach", out feldposition))
					{
						liste_stamm.POSTFACH = sr[feldposition].Replace("\"", "");
					}

					// TELEFON1
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("telefon", out feldposition))
					{
						liste_stamm.TELEFON1 = sr[feldposition].Replace("\"", "");
					}

					// TELEFAX
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("telex", out feldposition))
					{
						liste_stamm.TELEFAX = sr[feldposition].Replace("\"", "");
					}

					// KUNDENNUMMER
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("lief_nummer", out feldposition))
					{
						// Only suppliers fill KUNDENNUMMER, taken from the "lief_nummer" column.
						liste_stamm.KUNDENNUMMER = sr[feldposition].Replace("\"", "");
					}

					// EMAIL
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("email", out feldposition))
					{
						liste_stamm.EMAIL = sr[feldposition].Replace("\"", "");
					}

					// WEBADRESSE
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("website", out feldposition))
					{
						liste_stamm.WEBADRESSE = sr[feldposition].Replace("\"", "");
					}

					// KREDITLIMIT
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("kreditlimit", out feldposition))
					{
						liste_stamm.KREDITLIMIT = sr[feldposition].Replace("\"", "");
					}

					liste_stamm.TypKonto = "K";

					// zur Liste hinzufügen
					thirdPartyProvidersImport.ListeStammKreditoren.Add(liste_stamm);
				}
				catch (Exception thrownException)
				{
					string returnMessage = liste_stamm.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}

			// The same sort rule as for customers: an account text that is not an integer makes
			// Convert.ToInt64 throw outside the row try.
			csv.Clear();
			// sortiere nach Konto aufsteigend
			thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
	   
		/// <summary>
		/// Konvertiert die Sachkonten.
		/// </summary>
		private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// General ledger accounts get no multiplier and no range check. Instead, accounts
			// whose mapped number contains a '.' are split into a main account and a sub-account.
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				int feldposition = 0;
				Sachkonto liste_stamm = new Sachkonto();
				Unterkonto liste_stamm_U = new Unterkonto();

				try
				{
					// Parameter von TORDEREL festlegen (Beginn und MandantenNr.)
					liste_stamm.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					liste_stamm.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("kontonummer", out feldposition))
					{
						liste_stamm.AltKonto = sr[feldposition].Replace("\"", "");
						if (double.TryParse(liste_stamm.AltKonto, out double data)) { liste_stamm.AltKonto = data.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_stamm.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(liste_stamm.AltKonto, faktoren.KrWechselAktiv);

						// Namenskonventionen aufheben
						if (!double.TryParse(liste_stamm.KONTO, out double res))
						{
							// A mapped account that is not numeric is dropped. Only when
							// KrWechselAktiv is false is it marked Abgelehnt and kept on the
							// static hint list for general ledger accounts.
							if (faktoren.KrWechselAktiv == false)
							{
								liste_stamm.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(liste_stamm);
								continue;
							}
							continue;
						}
					}
					else { continue; }

					// Kurzbez / Bezeichnung
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("bezeichnung", out feldposition))
					{
						liste_stamm.KURZBEZ = sr[feldposition].Replace("\"", "");
						liste_stamm.BEZEICHNUNG = sr[feldposition].Replace("\"", "");
					}
					// A row without a description is skipped silently, whether the "bezeichnung"
					// column is missing or its value is empty.
					if (string.IsNullOrEmpty(liste_stamm.KURZBEZ)) { continue; }

					// UNTERKONTEN (KR-Spezifische Angaben / Baum-Struktur) Aktuell nur und hier FIBU/Hauptbuch bzw. SKR04
					string[] Split_Trennzeichen_Unterkonten = liste_stamm.KONTO.Split('.');
					// "1220.11" gives KONTO "1220", and UnterkontoSachkontoErmitteln receives
					// "11", the description and "1220". With "1220.11.9660" only the first two
					// parts are used. The main account then keeps an empty name.
					if (Split_Trennzeichen_Unterkonten.Length > 1)
					{
						liste_stamm.KONTO = Split_Trennzeichen_Unterkonten[0];

						liste_stamm_U.UnterkontoSachkontoErmitteln(
							Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
							faktoren.Wj_Beginn,
							Split_Trennzeichen_Unterkonten[1],
							liste_stamm.BEZEICHNUNG,
							Split_Trennzeichen_Unterkonten[0]);

						liste_stamm.KURZBEZ = "";
						liste_stamm.BEZEICHNUNG = "";
					}

					// Die Sachkonten können Zahlen als 0448.01 -> OK = Zahlen
					// oder bayrerisch als KR04 9006.01 Abschreibungen im Anlagevermögen -> Zahlen mit Buchstaben
					// oder aktiv 1220.11.9660 -> Zahlen mit "."
					// sowie als F3 MO -> Buchstaben

					if (double.TryParse(liste_stamm.KONTO, out double result))
					{
						// Sachkonto_Nummern_Erweitern runs only for numeric accounts. A
						// non-numeric KONTO is still added with type "S".
						liste_stamm.Sachkonto_Nummern_Erweitern(liste_stamm, faktoren);
					}
					liste_stamm.TypKonto = "S";
					// zur Liste hinzufügen
					thirdPartyProvidersImport.ListeStammSachkonten.Add(liste_stamm);
					//	#### Unterkonten
					if (liste_stamm_U.SATZARTUKTO == "UK")
					{
						// A new Unterkonto is made for every row, and it is added only when its
						// SATZARTUKTO reads "UK". Rows without a '.' never call
						// UnterkontoSachkontoErmitteln.
						thirdPartyProvidersImport.ListeStammUnterkonten.Add(liste_stamm_U);
					}
				}
				catch (Exception thrownException)
				{
					string returnMessage = liste_stamm.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}
			// The skip accounts are added only after all rows are read. The posting readers, which
			// DatenEinlesen runs later, are the ones that call SkipKonto_Check.
			csv.Clear();
			// Sollte es einen Scheitern geben aufgrund der Namenskonvention, muss die KR-Relevante und torderel-spezifische Konten noch aufgehoben werden.
			if (faktoren.Skr_Alt == "3" || faktoren.Skr_Alt == "4")
			{
				// The factor grows with the old account length, from 1 for 4 digits up to 1000000
				// for 10 digits. Any other length keeps 1. Example: length 6 gives 100, so 900000,
				// 900700, 900800 and 900900 are added as skip accounts. The ContainsKey checks keep
				// a second run from adding duplicate keys.
				long value = 1;
				// Skr_Alt is compared as the text "3" or "4". For a length of 8 the factor is
				// 10000, so the keys "90000000", "90070000", "90080000" and "90090000" are stored,
				// each with the value 0.
				if (faktoren.Alt_Skr_Laenge_Sachkonten == 4) { value = 1; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5) { value = 10; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6) { value = 100; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7) { value = 1000; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8) { value = 10000; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9) { value = 100000; }
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10) { value = 1000000; }
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9000 * value))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9000 * value), 0); }
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9007 * value))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9007 * value), 0); }
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9008 * value))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9008 * value), 0); }
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(9009 * value))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(9009 * value), 0); }
			}
			// sortiere nach Konto aufsteigend
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			// Sub-accounts are sorted by their own KONTO in the same way, also outside any try.
			thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}

		private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Every posting reader runs the same steps: check and map the account, read the
			// counter account, dates, numbers and amounts, choose the amount and posting key, then
			// append to ListeBuchung.
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				Buchung liste_buchung = new Buchung();
				Unterkonto liste_stamm_u = new Unterkonto();
				// forward holds the carry-forward amount of this row. It is reset for each row, so
				// a missing "vortrag" column means every row is treated as a normal posting.
				double forward = 0;

				try
				{
					liste_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("kontonummer", out int feldposition))
					{
						// The comparison with "0" and "1" runs on the raw text, before leading
						// zeros are dropped, so "01" is not skipped by this test.
						liste_buchung.AltKonto = sr[feldposition].Replace("\"", "");
						// vortraege ausblenden
						if (liste_buchung.AltKonto == "0" || liste_buchung.AltKonto == "1") { continue; }
						if (double.TryParse(liste_buchung.AltKonto, out double data)) { liste_buchung.AltKonto = data.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						// erlaubte Namenskonventionen sind keine Probleme und haben die entsprechende Quellkonten
						bool tada = false;
						// Numeric accounts are checked in integer form, so "1200" is checked as
						// "1200". A value with decimals, such as "1200.5", makes Convert.ToInt64
						// throw and goes to the row's error dialog.
						if (double.TryParse(liste_buchung.AltKonto, out double result))
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(liste_buchung.AltKonto).ToString());
						}
						else
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(liste_buchung.AltKonto);
						}
						if (tada == true) { continue; }
						// An account found on the skip list is dropped silently. Otherwise
						// Ermitteln_Konto_Eindeutig_Personenkonten supplies KONTO, and a result
						// marked Abgelehnt goes to the static posting hint list instead of
						// ListeBuchung.
						liste_buchung.KONTO = liste_buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, liste_stamm_u).ToString();
						if (liste_buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(liste_buchung);
							continue;
						}
					}
					else { continue; }

					// GEGENKONTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("gegenkonto", out feldposition))
					{
						// The original counter account goes to BU_FREIESFELD1 and its mapped form
						// to BU_FREIESFELD2. GEGENKONTO itself is set further down from faktoren,
						// not from this column.
						liste_buchung.AltGegenkonto = sr[feldposition].Replace("\"", "");
						// zum Vergleich Alt und Neu
						liste_buchung.BU_FREIESFELD1 = liste_buchung.AltGegenkonto;
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(liste_buchung.AltGegenkonto, faktoren.KrWechselAktiv);
					}

					// Belegdatum
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("belegdatum", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.BELEGDATUM = convertedTime.ToShortDateString(); }
						else { liste_buchung.BELEGDATUM = faktoren.Wj_Beginn; }
						// When the date cannot be parsed, Wj_Beginn is used instead. The
						// short-date string is parsed back under the same culture before
						// BelegdatumsPruefung_mit_BuchungsdatumTag checks it.
						liste_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(liste_buchung.BELEGDATUM), faktoren);
					}

					// Wj.Monat
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("periode", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.WjMonat = convertedTime.Month; }
						else { liste_buchung.WjMonat = 1; }
						// liest das Klassenobjekt Faktoren und weißt den lMonat zu. Die Wj.monate stehen im Objekt/in der Klasse um
						// eine Neuberechnung zu vermeiden (insgesamt 3x pro Wj).
						liste_buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(liste_buchung.WjMonat)).ToShortDateString();
						// Only the month of the "periode" date is used, and 1 when it cannot be
						// parsed. For "15.03.2021" BuchungsMonat(3) supplies the booking date, and
						// its calendar month and year are stored. Without a "periode" column all
						// three fields stay unset.
						liste_buchung.KaldenderJahrMonat = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Month.ToString();
						liste_buchung.KaldenderJahrJahr = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					// Belegnummer
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("belegnummer", out feldposition))
					{
						liste_buchung.BELEGNR = sr[feldposition].Replace("\"", "");
					}
					// The open-item number goes to BELEGNR2, next to the document number in
					// BELEGNR.
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("op_nummer", out feldposition))
					{
						liste_buchung.BELEGNR2 = sr[feldposition].Replace("\"", "");
					}

					// BetragSoll
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("sollbetrag", out feldposition))
					{
						liste_buchung.BetragSoll = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// BetragHaben
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("habenbetrag", out feldposition))
					{
						liste_buchung.BetragHaben = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Saldovortrag
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("vortrag", out feldposition))
					{
						forward = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Betrag
					if (forward != 0)
					{
						// A non-zero carry-forward replaces the amount. Otherwise debit and credit
						// are added and rounded to two places, so 120.5 and 0 give 120.5, and 0
						// and 40 give 40.
						liste_buchung.BETRAG = forward;
					}
					else
					{
						liste_buchung.BETRAG = Math.Round(liste_buchung.BetragSoll + liste_buchung.BetragHaben, 2);

					}
					// The test compares with exactly 0. Rows whose amounts add up to nothing are
					// dropped, while a carry-forward value is never rounded.
					if (liste_buchung.BETRAG == 0) { continue; }

					// BUCHUNGSTEXT
					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("buchungstext", out feldposition))
					{
						// Semicolons in the text become "-", so "Miete; März" is stored as "Miete-
						// März".
						liste_buchung.BUCHUNGSTEXT = sr[feldposition].Replace("\"", "").Replace(";", "-");
					}

					// BUCHUNGSSL
					if (forward != 0)
					{
						// Carry-forwards get posting key "7", and their amount is copied into
						// BetragSaldovortrag.
						liste_buchung.BUCHUNGSSL = "7";

						// zum Saldenvortrag
						liste_buchung.BetragSaldovortrag = liste_buchung.BETRAG;

						// Kreditoren
						if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							// The ≥ tests run from the Kreditoren start downwards, so they sort
							// accounts into the right range only when Neu_Skr_Von_Kreditoren is
							// above Neu_Skr_Von_Debitoren. For example, with 70000 and 10000,
							// account 70005 takes Sv_Kred, 10020 takes Sv_Deb and 1200 takes
							// Sv_Sach.
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						// Debitoren
						else if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						// Sachkonten
						else
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						// Buchungen, Aufbereitung mit Sachkonto
						liste_buchung.BUCHUNGSSL = "4";
						// Every other posting uses key "4" against the clearing account from
						// faktoren, whatever the file's own counter account column says.
						liste_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					// All three posting readers append to the same ListeBuchung, in file order,
					// and nothing sorts it here.
					thirdPartyProvidersImport.ListeBuchung.Add(liste_buchung);
				}
				catch (Exception thrownException)
				{
					// OK skips only the failing row. Any other answer ends this reader, but
					// DatenEinlesen still runs the posting readers that follow it.
					string returnMessage = liste_buchung.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}
			csv.Clear();
		}

		private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// The same steps as BuchungenDebitoren, reading column positions from the supplier
			// posting dictionary.
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				Buchung liste_buchung = new Buchung();
				Unterkonto liste_stamm_u = new Unterkonto();
				double forward = 0;

				try
				{
					liste_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("kontonummer", out int feldposition))
					{
						liste_buchung.AltKonto = sr[feldposition].Replace("\"", "");
						// vortraege ausblenden
						if (liste_buchung.AltKonto == "0" || liste_buchung.AltKonto == "1") { continue; }
						if (double.TryParse(liste_buchung.AltKonto, out double data)) { liste_buchung.AltKonto = data.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						// erlaubte Namenskonventionen sind keine Probleme und haben die entsprechende Quellkonten
						bool tada = false;
						if (double.TryParse(liste_buchung.AltKonto, out double result))
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(liste_buchung.AltKonto).ToString());
						}
						else
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(liste_buchung.AltKonto);
						}
						if (tada == true) { continue; }
						// Supplier postings also go through
						// Ermitteln_Konto_Eindeutig_Personenkonten. A result marked Abgelehnt
						// joins the same static posting hint list as rejected customer postings.
						liste_buchung.KONTO = liste_buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, liste_stamm_u).ToString();
						if (liste_buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(liste_buchung);
							continue;
						}
					}
					else { continue; }

					// GEGENKONTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("gegenkonto", out feldposition))
					{
						liste_buchung.AltGegenkonto = sr[feldposition].Replace("\"", "");
						// zum Vergleich Alt und Neu
						liste_buchung.BU_FREIESFELD1 = liste_buchung.AltGegenkonto;
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(liste_buchung.AltGegenkonto, faktoren.KrWechselAktiv);
					}

					// Belegdatum
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("belegdatum", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.BELEGDATUM = convertedTime.ToShortDateString(); }
						else { liste_buchung.BELEGDATUM = faktoren.Wj_Beginn; }
						liste_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(liste_buchung.BELEGDATUM), faktoren);
					}

					// Wj.Monat
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("periode", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.WjMonat = convertedTime.Month; }
						else { liste_buchung.WjMonat = 1; }
						// liest das Klassenobjekt Faktoren und weißt den lMonat zu. Die Wj.monate stehen im Objekt/in der Klasse um
						// eine Neuberechnung zu vermeiden (insgesamt 3x pro Wj).
						liste_buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(liste_buchung.WjMonat)).ToShortDateString();
						liste_buchung.KaldenderJahrMonat = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Month.ToString();
						liste_buchung.KaldenderJahrJahr = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					// Belegnummer
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("belegnummer", out feldposition))
					{
						liste_buchung.BELEGNR = sr[feldposition].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("op_nummer", out feldposition))
					{
						liste_buchung.BELEGNR2 = sr[feldposition].Replace("\"", "");
					}

					// BetragSoll
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("sollbetrag", out feldposition))
					{
						liste_buchung.BetragSoll = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// BetragHaben
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("habenbetrag", out feldposition))
					{
						liste_buchung.BetragHaben = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Saldovortrag
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("vortrag", out feldposition))
					{
						forward = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Betrag
					if (forward != 0)
					{
						// The same amount rule applies: a non-zero carry-forward is taken as it
						// is, otherwise debit plus credit rounded to two places.
						liste_buchung.BETRAG = forward;
					}
					else
					{
						liste_buchung.BETRAG = Math.Round(liste_buchung.BetragSoll + liste_buchung.BetragHaben, 2);
					}
					if (liste_buchung.BETRAG == 0) { continue; }

					// BUCHUNGSTEXT
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("buchungstext", out feldposition))
					{
						liste_buchung.BUCHUNGSTEXT = sr[feldposition].Replace("\"", "").Replace(";", "-");
					}

					// BUCHUNGSSL
					if (forward != 0)
					{
						liste_buchung.BUCHUNGSSL = "7";

						// zum Saldenvortrag
						liste_buchung.BetragSaldovortrag = liste_buchung.BETRAG;

						// Kreditoren
						if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						// Debitoren
						else if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						// Sachkonten
						else
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						// Buchungen, Aufbereitung mit Sachkonto
						liste_buchung.BUCHUNGSSL = "4";
						liste_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					thirdPartyProvidersImport.ListeBuchung.Add(liste_buchung);
				}
				catch (Exception thrownException)
				{
					string returnMessage = liste_buchung.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}
			csv.Clear();
		}

		private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// The same steps again for general ledger postings. Only the account lookup differs,
			// because it uses Ermitteln_Konto_Eindeutig_Sachkonten.
			List<string[]> csv = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int i = 0;
			foreach (string[] sr in csv.Skip(1))
			{
				i++;
				Buchung liste_buchung = new Buchung();
				Unterkonto liste_stamm_u = new Unterkonto();
				double forward = 0;

				try
				{
					liste_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					// KTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("kontonummer", out int feldposition))
					{
						liste_buchung.AltKonto = sr[feldposition].Replace("\"", "");
						// vortraege ausblenden
						if (liste_buchung.AltKonto == "0" || liste_buchung.AltKonto == "1") { continue; }
						if (double.TryParse(liste_buchung.AltKonto, out double data)) { liste_buchung.AltKonto = data.ToString(); }
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						// erlaubte Namenskonventionen sind keine Probleme und haben die entsprechende Quellkonten
						bool tada = false;
						if (double.TryParse(liste_buchung.AltKonto, out double result))
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(liste_buchung.AltKonto).ToString());
						}
						else
						{
							tada = kontenrahmen_Alt.SkipKonto_Check(liste_buchung.AltKonto);
						}
						if (tada == true) { continue; }
						// A general ledger posting whose result is marked Abgelehnt goes to the
						// same static posting hint list as the customer and supplier postings.
						liste_buchung.KONTO = liste_buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, liste_stamm_u).ToString();
						if (liste_buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(liste_buchung);
							continue;
						}
					}
					else { continue; }

					// GEGENKONTO
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("gegenkonto", out feldposition))
					{
						liste_buchung.AltGegenkonto = sr[feldposition].Replace("\"", "");
						// zum Vergleich Alt und Neu
						liste_buchung.BU_FREIESFELD1 = liste_buchung.AltGegenkonto;
						// Einstellungen von der Mapping-Form werden in der Klasse "Kontenrahmen.cs" erstellt.
						liste_buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(liste_buchung.AltGegenkonto, faktoren.KrWechselAktiv);
					}

					// Belegdatum
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("belegdatum", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.BELEGDATUM = convertedTime.ToShortDateString(); }
						else { liste_buchung.BELEGDATUM = faktoren.Wj_Beginn; }
						liste_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(liste_buchung.BELEGDATUM), faktoren);
					}

					// Wj.Monat
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("periode", out feldposition))
					{
						// liesst das TORDEREL Datum
						if (DateTime.TryParse(sr[feldposition].Replace("\"", string.Empty), out DateTime convertedTime)) { liste_buchung.WjMonat = convertedTime.Month; }
						else { liste_buchung.WjMonat = 1; }
						// liest das Klassenobjekt Faktoren und weißt den lMonat zu. Die Wj.monate stehen im Objekt/in der Klasse um
						// eine Neuberechnung zu vermeiden (insgesamt 3x pro Wj).
						liste_buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(liste_buchung.WjMonat)).ToShortDateString();
						liste_buchung.KaldenderJahrMonat = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Month.ToString();
						liste_buchung.KaldenderJahrJahr = DateTime.Parse(liste_buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					// Belegnummer
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("belegnummer", out feldposition))
					{
						liste_buchung.BELEGNR = sr[feldposition].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("op_nummer", out feldposition))
					{
						liste_buchung.BELEGNR2 = sr[feldposition].Replace("\"", "");
					}

					// BetragSoll
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("sollbetrag", out feldposition))
					{
						liste_buchung.BetragSoll = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// BetragHaben
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("habenbetrag", out feldposition))
					{
						liste_buchung.BetragHaben = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Saldovortrag
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("vortrag", out feldposition))
					{
						forward = Convert.ToDouble(sr[feldposition].Replace("\"", ""));
					}

					// Betrag
					if (forward != 0)
					{
						liste_buchung.BETRAG = forward;
					}
					else
					{
						liste_buchung.BETRAG = Math.Round(liste_buchung.BetragSoll + liste_buchung.BetragHaben, 2);
					}
					if (liste_buchung.BETRAG == 0) { continue; }

					// BUCHUNGSTEXT
					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("buchungstext", out feldposition))
					{
						liste_buchung.BUCHUNGSTEXT = sr[feldposition].Replace("\"", "").Replace(";", "-");
					}

					// BUCHUNGSSL
					if (forward != 0)
					{
						liste_buchung.BUCHUNGSSL = "7";

						// zum Saldenvortrag
						liste_buchung.BetragSaldovortrag = liste_buchung.BETRAG;

						// Kreditoren
						if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						// Debitoren
						else if (Convert.ToInt64(liste_buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						// Sachkonten
						else
						{
							liste_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						// Buchungen, Aufbereitung mit Sachkonto
						liste_buchung.BUCHUNGSSL = "4";
						liste_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					thirdPartyProvidersImport.ListeBuchung.Add(liste_buchung);
				}
				catch (Exception thrownException)
				{
					string returnMessage = liste_buchung.ErrorResult(thrownException, i).ToString();
					if (returnMessage == DialogResult.OK.ToString()) { continue; }
					else { return; }
				}
			}
			// Clearing the parsed rows is the last step. The postings read up to this point stay
			// in ListeBuchung even if the user stopped at an earlier row.
			csv.Clear();
		}
		#endregion
	}
}
