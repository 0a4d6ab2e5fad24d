/*
 * Recognises a tab-separated tax-audit export by its file names, builds client master data from
 * it, and reads its account and posting tables into the shared import object. Control runs in
 * three steps. CanConvert accepts the file list, MandantenstammAusWirtschaftsjahr fills a
 * Mandantenstamm from index.xml, sachkonten.txt and the person-account files, and DatenEinlesen
 * reads the data. DatenEinlesen first maps column names to positions through DatenfelderErmitteln
 * and then calls one reader per table. The column dictionaries on ThirdPartyProvidersImport are
 * the shared state every reader looks fields up in, so they must be built before any reader runs.
 * Every ordinary posting is booked against the clearing account from Faktoren; the export's own
 * contra account survives only in two free fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	/// <summary>
	/// The constant boolean properties report which import areas this provider offers (Enabled) and
	/// preselects (Checked). Ledger, customer, supplier and posting areas are both offered and
	/// preselected. Fixed assets, open items, balance lists and documents are neither, and the
	/// client area is checked but not offered.
	/// </summary>
	internal class CssFixFibu : IThirdPartyProvider
	{
		/// <summary>
		/// Every file read in this class passes this property, both the ReadAllLines calls and the
		/// PrepareData calls, so it decides how non-ASCII characters in names and texts are
		/// decoded. The default is Windows code page 1252.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
		/// <summary>
		/// Fixed to Verrechnungskonto, which matches the readers below: each posting without a
		/// carry-forward amount gets faktoren.Neu_Skr_VerrechnungsKonto as its contra account.
		/// </summary>
		public string Aufbereitungsart
		{
			get
			{
				return "Verrechnungskonto";
			}
		}
		public bool Automatically { get; set; }
		public bool cbx_Aufbereitung_Enabled { get; set; }
		public bool Buchungskreisverwaltung { get; set; }
		public bool Controlling_Verwaltung
		{
			get
			{
				return false;
			}
		}
		public bool Steuerschluessel_Verwaltung
		{
			get
			{
				return false;
			}
		}
		public bool chk_Anlagenbuchhaltung_Enabled
		{
			get
			{
				return false;
			}
		}
		public bool chk_Anlagenbuchhaltung_Checked
		{
			get
			{
				return false;
			}
		}
		public bool chk_Buchungen_Enabled
		{
			get
			{
				return true;
			}
		}
		public bool chk_Buchungen_Checked
		{
			get
			{
				return true;
			}
		}
		public bool chk_Debitoren_Enabled
		{
			get
			{
				return true;
			}
		}
		public bool chk_Debitoren_Checked
		{
			get
			{
				return true;
			}
		}
		public bool chk_Finanzbuchhaltung_Enabled
		{
			get
			{
				return true;
			}
		}
		public bool chk_Finanzbuchhaltung_Checked
		{
			get
			{
				return true;
			}
		}
		public bool chk_Kreditoren_Enabled
		{
			get
			{
				return true;
			}
		}
		public bool chk_Kreditoren_Checked
		{
			get
			{
				return true;
			}
		}
		/// <summary>
		/// Unlike the other areas, which are either both on or both off, the client area reports
		/// checked while not enabled.
		/// </summary>
		public bool chk_Mandant_Enabled
		{
			get
			{
				return false;
			}
		}
		public bool chk_Mandant_Checked
		{
			get
			{
				return true;
			}
		}
		public bool chk_OpListen_Enabled
		{
			get
			{
				return false;
			}
		}
		public bool chk_OpListen_Checked
		{
			get
			{
				return false;
			}
		}
		public bool chk_Sachkonten_Enabled
		{
			get
			{
				return true;
			}
		}
		public bool chk_Sachkonten_Checked
		{
			get
			{
				return true;
			}
		}
		public bool chk_SaldenListen_Enabled
		{
			get
			{
				return false;
			}
		}
		public bool chk_SaldenListen_Checked
		{
			get
			{
				return false;
			}
		}
		public bool Dokumente_Aufbereiten
		{
			get
			{
				return false;
			}
		}
		public bool FreieFelder
		{
			get
			{
				return true;
			}
		}
		public bool skipKonten_Standard
		{
			get
			{
				return true;
			}
		}
		/// <summary>
		/// Prefix handling for person accounts is switched off entirely. Both prefix options report
		/// unchecked and disabled, and both prefix values are 0.
		/// </summary>
		public bool Praefix_Freischalten
		{
			get
			{
				return false;
			}
		}
		public bool Praefix_Chk_Ersetzen_Checked
		{
			get
			{
				return false;
			}
		}
		public bool Praefix_Chk_Voranstellen_Checked
		{
			get
			{
				return false;
			}
		}
		public bool Praefix_Chk_Ersetzen_Enabled
		{
			get
			{
				return false;
			}
		}
		public bool Praefix_Chk_Voranstellen_Enabled
		{
			get
			{
				return false;
			}
		}
		public int Praefix_Txt_Debitoren_Value
		{
			get
			{
				return 0;
			}
		}
		public int Praefix_Txt_Kreditoren_Value
		{
			get
			{
				return 0;
			}
		}
		/// <summary>
		/// No ToString override appears in this class, so this yields the namespace-qualified type
		/// name. The callers below cut it with Split('.').Last() to get the bare class name for
		/// Provider and error texts.
		/// </summary>
		public String NameDerKlasse
		{
			get
			{
				return ToString();
			}
		}
		/// <summary>
		/// Returns true only when all five required files appear in the list. Any one missing makes
		/// the result false, whatever else is present.
		/// </summary>
		public Boolean CanConvert(IEnumerable<String> FremdanbieterInfos)
		{
			String Datei_Sachbuchungen = "sachbuchungen.txt";
			String Datei_Debitorenbuchungen = "kundenbuchungen.txt";
			String Datei_Kreditorenbuchungen = "lieferantenbuchungen.txt";
			String Datei_Sachkonten = "sachkonten.txt";
			String Datei_index_xml = "index.xml";

			Boolean IsVorhanden_Sachbuchungen = false;
			Boolean IsVorhanden_Debitorenbuchungen = false;
			Boolean IsVorhanden_Kreditorenbuchungen = false;
			Boolean IsVorhanden_Sachkonten = false;
			Boolean IsVorhanden_index_xml = false;

			foreach (String c in FremdanbieterInfos)
			{
				// Only the file name is compared, lowercased, so the files may sit in any folders
				// of the list and be spelt in any case; for example, Sachkonten.TXT matches
				// sachkonten.txt.
				FileInfo fi = new FileInfo(c);

				if (fi.Name.ToLower().Equals(Datei_Sachbuchungen))
				{
					IsVorhanden_Sachbuchungen = true;
				}

				if (fi.Name.ToLower().Equals(Datei_Debitorenbuchungen))
				{
					IsVorhanden_Debitorenbuchungen = true;
				}

				if (fi.Name.ToLower().Equals(Datei_Kreditorenbuchungen))
				{
					IsVorhanden_Kreditorenbuchungen = true;
				}

				if (fi.Name.ToLower().Equals(Datei_Sachkonten))
				{
					IsVorhanden_Sachkonten = true;
				}

				if (fi.Name.ToLower().Equals(Datei_index_xml))
				{
					IsVorhanden_index_xml = true;
				}
			}

			return IsVorhanden_Sachbuchungen && IsVorhanden_Debitorenbuchungen && IsVorhanden_Kreditorenbuchungen && IsVorhanden_Sachkonten && IsVorhanden_index_xml;
		}

		/// <summary>
		/// The single provider name this class answers to; SetControls compares against it.
		/// </summary>
		public List<String> EmbeddedProvider()
		{
			return new List<String>()
			{
				"CssFixFibu",
			};
		}
		/// <summary>
		/// True only for an exact, case-sensitive match with an entry of EmbeddedProvider. Any
		/// other spelling returns false.
		/// </summary>
		public bool SetControls(String ProviderName)
		{
			Boolean b_exists_Provider = false;
			for (int i = 0; i < EmbeddedProvider().Count; i++)
			{
				if (EmbeddedProvider()[i] == ProviderName)
				{
					b_exists_Provider = true;
					break;
				}
			}
			return b_exists_Provider;
		}
		/// <summary>
		/// Builds one Mandantenstamm for the period folder and always returns it in a one-element
		/// list, even on failure. Failure is signalled through Result false and an empty
		/// Mandantennummer. The sources are read in a fixed order: index.xml gives name and
		/// address, sachkonten.txt gives the key ledger accounts and account length, the
		/// person-account files give number lengths, and dtb_mandant2.csv gives saved data.
		/// Failures in the first two blocks are only shown or swallowed, so later steps still run.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
		{
			Analyse AnalyseErgebnis = new Analyse();
			List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();

			FileInfo fi;

			Mandantenstamm Mandantenstamm = new Mandantenstamm();

			// Only manual recognition runs FremdanbieterCheckManuell, which sets Result. Any other
			// ErkennungArt treats the folder as accepted without a check.
			if (ErkennungArt == "manuell")
			{
				AnalyseErgebnis.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandantenstamm);
			}
			else
			{
				Mandantenstamm.Result = true;
			}

			// A rejected folder returns at once with an empty client number only when ErrorResult
			// answers OK. Any other answer skips the whole reading block and falls through to the
			// final Add, returning the Mandantenstamm as it stands.
			if (Mandantenstamm.Result == false)
			{
				if (AnalyseErgebnis.ErrorResult(ProviderName).ToString() == "OK")
				{
					Mandantenstamm.Mandantennummer = String.Empty;
					ListeMandantenstamm.Add(Mandantenstamm);
					return ListeMandantenstamm;
				}
			}
			else
			{
				List<String> Files_sachkto;
				Files_sachkto = Directory.EnumerateFiles(PathZeitraum, "sachkto.csv".ToLower(), SearchOption.AllDirectories).ToList();
				// More than one sachkto.csv below the period folder ends recognition here.
				// Error_AnzahlJahre_Result gets the count, and the list is returned with Result
				// false and an empty client number.
				if (Files_sachkto.Count > 1)
				{
					Mandantenstamm.Error_AnzahlJahre_Result(Files_sachkto.Count, NameDerKlasse.Split('.').Last());
					Files_sachkto.Clear();
					Mandantenstamm.Mandantennummer = String.Empty;
					Mandantenstamm.Result = false;
					ListeMandantenstamm.Add(Mandantenstamm);
					return ListeMandantenstamm;
				}

				try
				{
					// Every index.xml below the folder is read into the same Mandantenstamm. With
					// several files, the last one enumerated sets the name, address,
					// PathOriginalFibu and Provider.
					foreach (String path in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
					{
						fi = new FileInfo(path);

						String Wj_Jahr = fi.Directory.Name;

						List<String> Xml = new List<String>();

						XmlDocument xmlDoc = new XmlDocument();
						xmlDoc.Load(fi.FullName);

						XmlNodeList node = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");

						for (Int32 i = 0; i < node.Count; i++)
						{
							// Removing every slash turns closing tags into opening ones, so the
							// splits below find the values between tag pairs. For example,
							// <Name>A</Name><Location>L</Location> becomes
							// <Name>A<Name><Location>L<Location>, which splits into "", "A", "",
							// "L", ""; index 1 is the name and index 3 the location. A slash
							// inside a value is lost as well.
							Xml.Add(node[i].InnerXml.Replace("/", ""));
						}

						for (Int32 i = 0; i < Xml.Count; ++i)
						{
							try
							{
								string[] separators = { "<Name>", "<Location>", "<Comment>" };
								string[] substrings = Xml[i].Split(separators, StringSplitOptions.None);
								//substrings[1] -> Name1
								//substrings[3] -> Location = PLZ - Ort - Strasse

								Mandantenstamm.Name1 = substrings[1].Replace("&amp;", "und");
								// InnerXml keeps ampersands escaped, so the name line above
								// replaces &amp; with "und" before the name is copied into the
								// short name here.
								Mandantenstamm.Kurzbezeichnung = Mandantenstamm.Name1;

								// Location is split on single spaces and read by position: token 0
								// is PLZ, token 3 is Ort, and tokens 4 and 5 joined by a space
								// form Strasse. With fewer than six tokens the index throws and
								// the catch below swallows it. Fields assigned before the failing
								// one keep their new values.
								string[] pos = substrings[3].Split(' ');
								Mandantenstamm.Plz = pos[0];
								Mandantenstamm.Ort = pos[3];

								Mandantenstamm.Strasse = pos[4] + " " + pos[5];
							}
							catch (Exception)
							{
								// schlucken: Im Element "DataSupplier" des index.xml befinden sich nicht zwingend die v.g. XML-Elemente
							}
						}

						// Set for every index.xml that loaded, even when no DataSupplier field
						// could be read, since the inner catch only wraps the field parsing.
						Mandantenstamm.PathOriginalFibu = String.Copy(fi.DirectoryName);
						Mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
						Mandantenstamm.Result = true;
					}
				}
				catch (Exception e)
				{
					// A failure to load or walk index.xml is only shown. The method goes on with
					// the account files and returns normally.
					MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				try
				{

					List<String> files_Sachkonten = new List<String>();
					List<String> files_Sachkonten_zeilen = new List<String>();

					// These two counters also serve the person-account files below: skip one
					// header row and read the number from column 0.
					Int32 iCounter_Skip = 1;
					Int32 iCounter_Take = 0;

					files_Sachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();

					if (files_Sachkonten.Count > 0)
					{
						// Column 2 holds the account description used for matching, and column 0
						// the account number taken from the matching line.
						Int32 i_iCounter_Take_BezeichnungHauskonto = 2;

						String _nummer_Bank_1200 = String.Empty;
						String _nummer_Debitor_1400 = String.Empty;
						String _nummer_Geldtransitkonto_3800 = String.Empty;
						String _nummer_Kasse_1000 = String.Empty;
						String _nummer_Privatkonto_1800 = String.Empty;
						String _nummer_Sachbezug = String.Empty;
						String _nummer_Kreditor_1600 = String.Empty;

						// Each of the seven scans below takes the first line whose description,
						// with quotes removed and lowercased, starts with a fixed prefix; the
						// header line is scanned too. The number goes through Int64, so "0001200"
						// becomes "1200". A number Int64 can't read, or a line with fewer than
						// three columns, throws into the catch further down, which returns the
						// record as failed.
						files_Sachkonten_zeilen = System.IO.File.ReadAllLines(files_Sachkonten[0], encoding).ToList();
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("bank"))
							{
								_nummer_Bank_1200 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Bank_1200 = Convert.ToString(Convert.ToInt64(_nummer_Bank_1200));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("forderungen a. lief. u. leistg."))
							{
								_nummer_Debitor_1400 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Debitor_1400 = Convert.ToString(Convert.ToInt64(_nummer_Debitor_1400));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("geldtransit"))
							{
								_nummer_Geldtransitkonto_3800 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Geldtransitkonto_3800 = Convert.ToString(Convert.ToInt64(_nummer_Geldtransitkonto_3800));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("kasse"))
							{
								_nummer_Kasse_1000 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Kasse_1000 = Convert.ToString(Convert.ToInt64(_nummer_Kasse_1000));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("edv"))
							{
								_nummer_Privatkonto_1800 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Privatkonto_1800 = Convert.ToString(Convert.ToInt64(_nummer_Privatkonto_1800));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("saldovortrag"))
							{
								_nummer_Sachbezug = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Sachbezug = Convert.ToString(Convert.ToInt64(_nummer_Sachbezug));
								break;
							}
						}
						for (int i = 0; i < files_Sachkonten_zeilen.Count; i++)
						{
							if (files_Sachkonten_zeilen[i].Split('\t').ElementAt(i_iCounter_Take_BezeichnungHauskonto).Replace("\"", String.Empty).ToLower().StartsWith("verbindlichkeiten a.l.u.l."))
							{
								_nummer_Kreditor_1600 = files_Sachkonten_zeilen[i].Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
								_nummer_Kreditor_1600 = Convert.ToString(Convert.ToInt64(_nummer_Kreditor_1600));
								break;
							}
						}


						// A prefix that matched no line is passed on as an empty string.
						// SkrParameter works on the Mandantenstamm passed in, and the check below
						// reads the LaengeSachkonten it leaves behind.
						Mandantenstamm.SkrParameter(Mandantenstamm,
							_nummer_Bank_1200,
							_nummer_Debitor_1400,
							_nummer_Geldtransitkonto_3800,
							_nummer_Kasse_1000,
							_nummer_Privatkonto_1800,
							_nummer_Sachbezug,
							_nummer_Kreditor_1600
						);
						// Art_Laenge_Sachkonten is set to "ermittelt" only when a non-empty
						// LaengeSachkonten was derived. Otherwise it keeps whatever value it had.
						if (!String.IsNullOrEmpty(Mandantenstamm.LaengeSachkonten))
						{
							Mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
						}
					}

					#region Personenkontenlänge ermitteln
					// Collects the length of every supplier and customer number into three lists:
					// creditors only, debtors only, and both together. Personen_Laengen then
					// judges the lists.
					List<String> files_Kreditoren = new List<String>();
					List<String> files_Kreditoren_zeilen = new List<String>();
					List<Int32> _ListeKreditorenLaenge = new List<Int32>();
					List<Int32> _ListeDebitorenLaenge = new List<Int32>();
					List<int> _ListePersonenLaenge = new List<int>();

					files_Kreditoren = Directory.EnumerateFiles(PathZeitraum, "lieferantenkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();

					if (files_Kreditoren.Count > 0)
					{
						files_Kreditoren_zeilen = System.IO.File.ReadAllLines(files_Kreditoren[0], encoding).ToList();

						// Each number goes through a Double round trip, so leading zeros don't
						// count: "070001" gives "70001", length 5. A number that doesn't parse
						// keeps its raw length.
						foreach (var item in files_Kreditoren_zeilen.Skip(iCounter_Skip))
						{
							String Nummer = item.Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
							Double Result;
							if (Double.TryParse(Nummer, out Result))
							{
								Nummer = Result.ToString();
							}
							_ListeKreditorenLaenge.Add(Nummer.Length);
							_ListePersonenLaenge.Add(Nummer.Length);
						}
					}

					files_Kreditoren_zeilen.Clear();
					files_Kreditoren.Clear();

					// The same variables are reused for the customer file. Its lengths go to the
					// debtor list and the combined list, after the same header skip and Double
					// round trip.
					files_Kreditoren = Directory.EnumerateFiles(PathZeitraum, "kundenkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();

					if (files_Kreditoren.Count > 0)
					{
						files_Kreditoren_zeilen = System.IO.File.ReadAllLines(files_Kreditoren[0], encoding).ToList();

						foreach (var item in files_Kreditoren_zeilen.Skip(iCounter_Skip))
						{
							String Nummer = item.Split('\t').ElementAt(iCounter_Take).Replace("\"", String.Empty);
							Double Result;
							if (Double.TryParse(Nummer, out Result))
							{
								Nummer = Result.ToString();
							}
							_ListeDebitorenLaenge.Add(Nummer.Length);
							_ListePersonenLaenge.Add(Nummer.Length);
						}
					}

					// Personen_Laengen sets Result from the three lists. A false Result ends the
					// method here with an empty client number, so dtb_mandant2.csv is not read.
					Mandantenstamm.Personen_Laengen(Mandantenstamm, _ListeDebitorenLaenge, _ListeKreditorenLaenge, _ListePersonenLaenge);
					if (Mandantenstamm.Result == false)
					{
						Mandantenstamm.Mandantennummer = String.Empty;
						ListeMandantenstamm.Add(Mandantenstamm);
						return ListeMandantenstamm;
					}

					_ListeKreditorenLaenge.Clear();
					_ListeDebitorenLaenge.Clear();
					_ListePersonenLaenge.Clear();

					files_Kreditoren_zeilen.Clear();
					files_Kreditoren.Clear();
					files_Sachkonten.Clear();
					files_Sachkonten_zeilen.Clear();
					#endregion
				}
				catch (Exception)
				{
					Mandantenstamm.Mandantennummer = String.Empty;
					Mandantenstamm.Result = false;
					ListeMandantenstamm.Add(Mandantenstamm);
					return ListeMandantenstamm;
				}

				List<String> CsvFilesDataSetup;
				// Any dtb_mandant2.csv below the folder lets MandantenstammGespeichert apply saved
				// client data; the whole list of matches is handed over. This runs after all
				// derived values are set.
				CsvFilesDataSetup = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

				if (CsvFilesDataSetup.Count > 0)
				{
					Mandantenstamm.MandantenstammGespeichert(Mandantenstamm, CsvFilesDataSetup);
				}
			}

			// Reached on success, and also after a rejection that ErrorResult did not answer with
			// OK.
			ListeMandantenstamm.Add(Mandantenstamm);

			return ListeMandantenstamm;
		}
		/// <summary>
		/// Finds the six export tables below faktoren.Path_Import, builds the column maps, and runs
		/// one reader per found and selected table. The readers fill the lists on
		/// thirdPartyProvidersImport. kontenrahmen_Alt converts old numbers, and Sachkontenstamm
		/// also extends its skip list; kontenrahmen_Neu is not used here.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport,
												Faktoren faktoren,
												Kontenrahmen kontenrahmen_Alt,
												Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo fi;

			String PathKundenstamm = String.Empty;
			String PathLieferantenstamm = String.Empty;
			String PathSachkontenstamm = String.Empty;
			String PathBuchungenKunden = String.Empty;
			String PathBuchungenLieferanten = String.Empty;
			String PathBuchungenSach = String.Empty;

			String filename_kundenkonten = "kundenkonten.txt";
			String filename_lieferantenkonten = "lieferantenkonten.txt";
			String filename_sachkonten = "sachkonten.txt";
			String filename_kundenbuchungen = "kundenbuchungen.txt";
			String filename_lieferantenbuchungen = "lieferantenbuchungen.txt";
			String filename_sachbuchungen = "sachbuchungen.txt";

			// Every .txt below Path_Import is matched by lowercased name. A path is kept only when
			// its area is selected in faktoren, and with several files of the same name the last
			// one enumerated wins. All three posting files depend on the single Chk_Buchungen
			// flag.
			foreach (String path in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
			{
				fi = new FileInfo(path);
				String filename = fi.Name.ToLower();

				if (filename.Equals(filename_sachkonten))
				{
					if (faktoren.Chk_Sachkonten)
						PathSachkontenstamm = String.Copy(fi.FullName);
				}
				else if (filename.Equals(filename_kundenkonten))
				{
					if (faktoren.Chk_Debitoren)
						PathKundenstamm = String.Copy(fi.FullName);
				}
				else if (filename.Equals(filename_lieferantenkonten))
				{
					if (faktoren.Chk_Kreditoren)
						PathLieferantenstamm = String.Copy(fi.FullName);
				}
				else if (filename.Equals(filename_kundenbuchungen))
				{
					if (faktoren.Chk_Buchungen)
						PathBuchungenKunden = String.Copy(fi.FullName);
				}
				else if (filename.Equals(filename_lieferantenbuchungen))
				{
					if (faktoren.Chk_Buchungen)
						PathBuchungenLieferanten = String.Copy(fi.FullName);
				}
				else if (filename.Equals(filename_sachbuchungen))
				{
					if (faktoren.Chk_Buchungen)
						PathBuchungenSach = String.Copy(fi.FullName);
				}
			}

			// Must come before the readers. It replaces the column dictionaries they look up, and
			// a reader whose dictionary lacks kontonummer skips every row.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
			
			// Ledger accounts are read first. Sachkontenstamm adds entries to
			// kontenrahmen_Alt.dictSkipkonten, and the posting readers later query that same
			// object through SkipKonto_Check, so this order keeps those entries in place before
			// postings are filtered. An empty path means the table was not selected or not found.
			if (!String.IsNullOrEmpty(PathSachkontenstamm))Sachkontenstamm(PathSachkontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			if (!String.IsNullOrEmpty(PathKundenstamm))Debitorenstamm(PathKundenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);			
			if (!String.IsNullOrEmpty(PathLieferantenstamm))Kreditorenstamm(PathLieferantenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			if (!String.IsNullOrEmpty(PathBuchungenKunden))BuchungenDebitoren(PathBuchungenKunden, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			if (!String.IsNullOrEmpty(PathBuchungenLieferanten))BuchungenKreditoren(PathBuchungenLieferanten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			if (!String.IsNullOrEmpty(PathBuchungenSach))BuchungenSachkonten(PathBuchungenSach, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
		}
		/// <summary>
		/// Replaces all eight column dictionaries with empty ones, then fills them from the
		/// index.xml in the same folder as the first sachbuchungen.txt below Path_Import. Each
		/// dictionary maps a column name from the index to its zero-based position in the
		/// tab-separated rows, which is how the readers find fields by name. Without
		/// sachbuchungen.txt the dictionaries stay empty and no message appears. Without index.xml,
		/// or when loading fails, a message is shown; the method still returns normally with empty
		/// dictionaries.
		/// </summary>
		void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
		{
			thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Offeneposten_Debitoren = new Dictionary<String, Int32>();
			thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren = new Dictionary<String, Int32>();

			String sIndexXml = "index.xml";

			List<String> CsvFiles = new List<String>();
			CsvFiles = Directory.EnumerateFiles(faktoren.Path_Import, "sachbuchungen.txt", SearchOption.AllDirectories).ToList();

			if (CsvFiles.Count > 0)
			{
				// A DirectoryInfo built on a file path, followed by Parent, yields the folder that
				// holds the file.
				DirectoryInfo directoryInfo = new DirectoryInfo(CsvFiles.First());
				directoryInfo = directoryInfo.Parent;

				if (File.Exists(Path.Combine(directoryInfo.FullName, sIndexXml)))
				{
					XmlDocument xmlDoc = new XmlDocument();
					try
					{
						xmlDoc.Load(Path.Combine(directoryInfo.FullName, sIndexXml));

						// Each Table element's URL, lowercased, selects the dictionary to fill.
						// Tables with any other URL are passed over.
						foreach (XmlNode xn in xmlDoc.DocumentElement.SelectNodes("//Media//Table"))
						{
							// A Table without a URL element makes SelectSingleNode return null,
							// and the InnerText access throws. The outer handler catches that, so
							// no further tables are read.
							String nameTable = (xn.SelectSingleNode("URL").InnerText ?? "").ToLower();

							if (nameTable == "kundenkonten.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									// Positions count only children that have a Name element. A
									// child without one throws, is skipped by continue and does
									// not advance i. For children named kontonummer, (none),
									// name1, the map becomes kontonummer→0, name1→1.
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										// Add throws on a repeated name. The catch then jumps to
										// the next table, so the later columns of this table get
										// no position. Names are stored as written in index.xml,
										// while the readers look them up in lower case.
										thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Supplier accounts follow the same mapping rules into
							// Dict_Kreditoren.
							if (nameTable == "lieferantenkonten.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Ledger accounts follow the same mapping rules into Dict_Sachkonten.
							if (nameTable == "sachkonten.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// The three posting tables map into their own dictionaries, one per
							// reader, using the same rules.
							if (nameTable == "kundenbuchungen.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							if (nameTable == "lieferantenbuchungen.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							if (nameTable == "sachbuchungen.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Customer and supplier open-item tables are mapped the same way into
							// the two open-item dictionaries.
							if(nameTable == "kundenop.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Offeneposten_Debitoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							if (nameTable == "lieferantenop.txt")
							{
								XmlNode xNodeVariableLength = xn.SelectSingleNode("VariableLength");
								try
								{
									int i = 0;
									foreach (XmlNode xNodeVariable in xNodeVariableLength.ChildNodes)
									{
										Datenfeld datenfeldProCrfLine = new Datenfeld();
										try
										{
											datenfeldProCrfLine.Feld = xNodeVariable.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren.Add(datenfeldProCrfLine.Feld, i);
										i++;
									}
								}
								catch (Exception)
								{
								}
							}
						}
					}
					catch (Exception e)
					{
						// Shown for any failure while loading the file or walking its tables. All
						// dictionaries are then emptied, so the readers DatenEinlesen runs skip
						// every row.
						thirdPartyProvidersImport.Dict_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Kreditoren.Clear();
						thirdPartyProvidersImport.Dict_Sachkonten.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Clear();
						thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Clear();
						thirdPartyProvidersImport.Dict_Offeneposten_Debitoren.Clear();
						thirdPartyProvidersImport.Dict_Offeneposten_Kreditoren.Clear();
						MessageBox.Show(e.Message 
							+ System.Environment.NewLine 
							+ System.Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." 
							+ System.Environment.NewLine 
							+ System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
					}
				}
				else
				{
					// Without index.xml next to sachbuchungen.txt all dictionaries stay empty.
					// Every reader then skips all its rows, because none finds kontonummer.
					MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
				}
				CsvFiles.Clear();
			}
		}
		/// <summary>
		/// Reads customer accounts into ListeStammDebitoren, one Personenkonto per data row. It
		/// looks fields up by name through Dict_Debitoren, converts the account number into the new
		/// chart and checks it against the debtor range. Rejected numbers go to the shared hint
		/// list, and a refused range dialog or a refused row error ends the reading at once.
		/// </summary>
		void Debitorenstamm(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Row 0 is the header and is skipped below. iZaehler counts data rows from 1 and is
			// the row number handed to ErrorResult.
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				Personenkonto personenkonto = new Personenkonto();
				try
				{
					// Every account is dated to the start of the financial year from faktoren.
					personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

					if(thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("kontonummer", out Int32 i))
					{
						// Quotes are stripped and numeric values normalised through Double, so
						// "010001" becomes "10001" before Konverter_Konto_Personenkonten maps it
						// into the new chart.
						personenkonto.AltKonto = dataRow[i].Replace("\"", "");
						Double res_Alt;
						if (Double.TryParse(personenkonto.AltKonto, out res_Alt)) { personenkonto.AltKonto = res_Alt.ToString(); }

						personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

						Double res_Neu;
						// A non-numeric result is marked Abgelehnt and listed in
						// Liste_Hinweis_Konten_Personenkonten when no chart change is active. With
						// KrWechselAktiv the row is dropped without a hint.
						if (!Double.TryParse(personenkonto.KONTO, out res_Neu))
						{
							if (!faktoren.KrWechselAktiv)
							{
								personenkonto.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
								continue;
							}
							else
							{
								if (faktoren.KrWechselAktiv)
								{
									continue;
								}
							}
						}
						else
						{
							// A Multiplikator_Personenkonten above 1 scales the number, for
							// example 10001 × 10 = 100010. A value of 1 or less leaves it
							// unchanged.
							if (faktoren.Multiplikator_Personenkonten > 1)
							{
								personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
							}

							// The number must lie within Neu_Skr_Von_Debitoren to
							// Neu_Skr_Bis_Debitoren inclusive. Outside that range the user answers
							// Error_Multiplizieren: OK lists the account as a hint and skips it,
							// and any other answer returns at once, leaving later rows unread and
							// the list unsorted. A numeric but non-integer result such as
							// "10001.5" fails Convert.ToInt64 here and goes to the row handler.
							if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
							{
								DialogResult dr = personenkonto.Error_Multiplizieren("Debitoren");
								if (dr == DialogResult.OK)
								{
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
									continue;
								}
								else
								{
									return;
								}
							}
						}
					}
					else
					{
						// Without a kontonummer column no account can be placed, so every row is
						// skipped.
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("name1", out i))
					{
						// name1 fills both the short name and the full name.
						personenkonto.KURZBEZ = dataRow[i].Replace("\"", ""); // Quickinfo
						personenkonto.BEZEICHNUNG = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("name2", out i))
					{
						personenkonto.BEZEICHNUNG2 = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("postleitzahl", out i))
					{
						personenkonto.PLZ = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ort", out i))
					{
						personenkonto.ORT = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("strasse", out i))
					{
						personenkonto.STRASSE = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("land", out i))
					{
						// LAND stores the value with "DE" shortened to "D", so DE becomes D.
						// LandIsoCode keeps the unshortened value, but only when it has at least
						// two characters.
						personenkonto.LAND = dataRow[i].Replace("\"", "").Replace("DE", "D");
						if(dataRow[i].Replace("\"", "").Length >= 2)
						{
							personenkonto.LandIsoCode = dataRow[i].Replace("\"", "");
						}
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("postfach", out i))
					{
						personenkonto.POSTFACH = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("telefon", out i))
					{
						personenkonto.TELEFON1 = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("telex", out i))
					{
						// The telex column is stored as the fax number.
						personenkonto.TELEFAX = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("email", out i))
					{
						personenkonto.EMAIL = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("website", out i))
					{
						personenkonto.WEBADRESSE = dataRow[i].Replace("\"", "");
					}

					// The credit limit is copied as text without a number check.
					if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("kreditlimit", out i))
					{
						personenkonto.KREDITLIMIT = dataRow[i].Replace("\"", "");
					}

					personenkonto.TypKonto = "D"; //TypKonto (D=Debitor, K=Kreditor, S=Sachkonto)
					thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
				}
				catch (Exception ex)
				{
					// ErrorResult decides for each failed row. OK skips the row and goes on;
					// anything else ends the method without the final sort.
					if (personenkonto.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();
			// Sorts numerically through Int64. Every account added in this method passed
			// Convert.ToInt64 in the range check, so the conversion holds for them.
			thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads supplier accounts exactly as Debitorenstamm reads customers, but through
		/// Dict_Kreditoren and the creditor range of faktoren. It also stores lief_nummer as
		/// KUNDENNUMMER and adds accounts typed K to ListeStammKreditoren.
		/// </summary>
		void Kreditorenstamm(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				Personenkonto personenkonto = new Personenkonto();
				try
				{
					personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("kontonummer", out Int32 i))
					{
						personenkonto.AltKonto = dataRow[i].Replace("\"", "");
						Double res_Alt;
						if (Double.TryParse(personenkonto.AltKonto, out res_Alt)) { personenkonto.AltKonto = res_Alt.ToString(); }

						// Same normalisation and conversion as for customers: leading zeros are
						// removed through Double, then the number is mapped into the new chart.
						personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

						Double res_Neu;
						if (!Double.TryParse(personenkonto.KONTO, out res_Neu))
						{
							if (!faktoren.KrWechselAktiv)
							{
								personenkonto.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
								continue;
							}
							else
							{
								if (faktoren.KrWechselAktiv)
								{
									continue;
								}
							}
						}
						else
						{
							if (faktoren.Multiplikator_Personenkonten > 1)
							{
								personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
							}

							// The creditor range is checked after scaling, so with a multiplier of
							// 10 an old 70001 must fit as 700010.
							if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
							{
								DialogResult dr = personenkonto.Error_Multiplizieren("Kreditoren");
								if (dr == DialogResult.OK)
								{
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
									continue;
								}
								else
								{
									return;
								}
							}
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("name1", out i))
					{
						personenkonto.KURZBEZ = dataRow[i].Replace("\"", ""); // Quickinfo
						personenkonto.BEZEICHNUNG = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("name2", out i))
					{
						personenkonto.BEZEICHNUNG2 = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("postleitzahl", out i))
					{
						personenkonto.PLZ = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ort", out i))
					{
						personenkonto.ORT = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("strasse", out i))
					{
						personenkonto.STRASSE = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("land", out i))
					{
						personenkonto.LAND = dataRow[i].Replace("\"", "").Replace("DE", "D");
						if (dataRow[i].Replace("\"", "").Length >= 2)
						{
							personenkonto.LandIsoCode = dataRow[i].Replace("\"", "");
						}
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("postfach", out i))
					{
						personenkonto.POSTFACH = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("telefon", out i))
					{
						personenkonto.TELEFON1 = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("telex", out i))
					{
						personenkonto.TELEFAX = dataRow[i].Replace("\"", "");
					}

					// The supplier's own number is stored as KUNDENNUMMER.
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("lief_nummer", out i))
					{
						personenkonto.KUNDENNUMMER = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("email", out i))
					{
						personenkonto.EMAIL = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("website", out i))
					{
						personenkonto.WEBADRESSE = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("kreditlimit", out i))
					{
						personenkonto.KREDITLIMIT = dataRow[i].Replace("\"", "");
					}

					personenkonto.TypKonto = "K"; //TypKonto (D=Debitor, K=Kreditor, S=Sachkonto)
					thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
				}
				catch (Exception ex)
				{
					// ErrorResult decides as for customers: OK continues, anything else returns
					// before sorting.
					if (personenkonto.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();
			thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads ledger accounts into ListeStammSachkonten and dotted subaccounts into
		/// ListeStammUnterkonten. It then adds four fixed account numbers, scaled to the old
		/// account length, to the skip list of kontenrahmen_Alt. Unlike the person accounts, ledger
		/// numbers get no multiplier and no range check here.
		/// </summary>
		void Sachkontenstamm(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				// A fresh Sachkonto and Unterkonto per row. The Unterkonto is kept only if the
				// subaccount step below marks it.
				Int32 i = 0;
				Sachkonto sachkonto = new Sachkonto();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;		

					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("kontonummer", out i))
					{
						sachkonto.AltKonto = dataRow[i].Replace("\"", "");
						Double res_Alt;
						if (Double.TryParse(sachkonto.AltKonto, out res_Alt)) { sachkonto.AltKonto = res_Alt.ToString(); }

						// Conversion goes through Konverter_Konto_Sachkonten. A non-numeric result
						// is handled as for person accounts but listed in
						// Liste_Hinweis_Konten_Sachkonten.
						sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

						Double res_Neu;
						if (!Double.TryParse(sachkonto.KONTO, out res_Neu))
						{
							if (!faktoren.KrWechselAktiv)
							{
								sachkonto.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
								continue;
							}
							else
							{
								if (faktoren.KrWechselAktiv)
								{
									continue;
								}
							}
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("bezeichnung", out i))
					{
						sachkonto.KURZBEZ = dataRow[i].Replace("\"", ""); // Quickinfo
						sachkonto.BEZEICHNUNG = dataRow[i].Replace("\"", "");
					}

					// Rows without a description, or tables without a bezeichnung column, leave
					// KURZBEZ empty and are skipped entirely.
					if (String.IsNullOrEmpty(sachkonto.KURZBEZ)) continue;

					// A converted number with a dot splits into account and subaccount; for
					// example, "1200.01" gives KONTO "1200" and subaccount "01". The subaccount
					// takes the row's description, and the main account's names are cleared.
					String[] arraySachkonto = sachkonto.KONTO.Split('.');
					if (arraySachkonto.Length > 1) //UK
					{
						sachkonto.KONTO = arraySachkonto[0];
						unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, arraySachkonto[1], sachkonto.BEZEICHNUNG, arraySachkonto[0]);
						sachkonto.KURZBEZ="";
						sachkonto.BEZEICHNUNG="";
					}

					Double res;
					// Only a numeric KONTO is passed to Sachkonto_Nummern_Erweitern.
					if (Double.TryParse(sachkonto.KONTO, out res))
					{
						sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
					}

					sachkonto.TypKonto = "S"; //TypKonto (D=Debitor, K=Kreditor, S=Sachkonto)
					thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
					// The subaccount is added only when its SATZARTUKTO reads "UK".
					if (unterkonto.SATZARTUKTO == "UK")
					{
						thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
					}
				}
				catch (Exception ex)
				{
					// ErrorResult decides as in the other readers: OK continues with the next row,
					// anything else returns before the skip entries and the sorting.
					if (sachkonto.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();

			// Only for an old chart "3" or "4" are four numbers added to dictSkipkonten. They are
			// scaled by a multiplier taken from the old ledger account length.
			if (faktoren.Skr_Alt == "3" || faktoren.Skr_Alt == "4")
			{
				long anzahl_Multiplikator = 1; // für 4-stelliges Konto ist der Multiplikator = 1 , etc..
				// Lengths 4 to 10 give multipliers 1 to 1000000. Any other length keeps 1.
				if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
				{
					anzahl_Multiplikator = 1;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
				{
					anzahl_Multiplikator = 10;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
				{
					anzahl_Multiplikator = 100;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
				{
					anzahl_Multiplikator = 1000;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
				{
					anzahl_Multiplikator = 10000;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
				{
					anzahl_Multiplikator = 100000;
				}
				else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
				{
					anzahl_Multiplikator = 1000000;
				}

				// Each product is added with value 0 unless already present. For length 5 the keys
				// are 9000×10 = 90000, 90070, 90080 and 90090. The ContainsKey guard keeps Add from
				// throwing when a key already exists.
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey((9000 * anzahl_Multiplikator).ToString())) kontenrahmen_Alt.dictSkipkonten.Add((9000 * anzahl_Multiplikator).ToString(), 0);
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey((9007 * anzahl_Multiplikator).ToString())) kontenrahmen_Alt.dictSkipkonten.Add((9007 * anzahl_Multiplikator).ToString(), 0);
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey((9008 * anzahl_Multiplikator).ToString())) kontenrahmen_Alt.dictSkipkonten.Add((9008 * anzahl_Multiplikator).ToString(), 0);
				if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey((9009 * anzahl_Multiplikator).ToString())) kontenrahmen_Alt.dictSkipkonten.Add((9009 * anzahl_Multiplikator).ToString(), 0);
			}

			// Both sorts convert KONTO through Int64 and sit outside the per-row handler. A KONTO
			// that Convert.ToInt64 can't read makes the sort throw out of this method.
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads customer postings into ListeBuchung. It skips accounts on the skip list, converts
		/// the account through Ermitteln_Konto_Eindeutig_Personenkonten and derives dates, amount,
		/// key and contra account. Postings with a carry-forward amount get key 7 and a
		/// carry-forward contra account chosen by number range; all others get key 4 against the
		/// clearing account. Rejected accounts go to Liste_Hinweis_Konten_Buchungen.
		/// </summary>
		void BuchungenDebitoren(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				// Reset per row, so a carry-forward amount never carries over to the next posting.
				Double dVortrag = 0;
				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("kontonummer", out Int32 i))
					{
						buchung.AltKonto = dataRow[i].Replace("\"", "");
						// The check compares the raw text before normalisation, so only exactly
						// "0" or "1" is dropped here; "00" passes on.
						if (buchung.AltKonto == "0" || buchung.AltKonto == "1") continue;

						Double res;
						if (Double.TryParse(buchung.AltKonto, out res)) { buchung.AltKonto = res.ToString(); }

						Boolean b_wirdGeskipt = false;
						Double result;
						// A numeric account is checked in Int64 form, so "0001200" is looked up as
						// "1200". A numeric but non-integer value throws in Convert.ToInt64 and
						// goes to the row handler.
						if (Double.TryParse(buchung.AltKonto, out result))
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
						}
						else
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
						}

						if (b_wirdGeskipt) continue;

						// The row's fresh Unterkonto is handed over for subaccount handling. A
						// rejected account sets Abgelehnt and is listed as a hint instead of being
						// posted.
						buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						if (buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
							continue;
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("gegenkonto", out i))
					{
						// -> Gegenkonto ohne UK Ermittlung
						buchung.AltGegenkonto = dataRow[i].Replace("\"", "");
						// The export's contra account is kept raw in BU_FREIESFELD1 and converted
						// in BU_FREIESFELD2. GEGENKONTO itself is set further down.
						buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
						buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv); // Gegenkonto ohne UK Ermittlung
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("belegdatum", out i))
					{
						DateTime dt_BelegDatum;
						// An unreadable document date falls back to the start of the financial
						// year. The chosen date is then checked against the booking date by
						// BelegdatumsPruefung_mit_BuchungsdatumTag.
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.BELEGDATUM = dt_BelegDatum.ToShortDateString();
						}
						else
						{
							buchung.BELEGDATUM = faktoren.Wj_Beginn;
						}

						buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("periode", out i))
					{
						DateTime dt_BelegDatum;
						// Only the month of the period value is used; for example, a period parsed
						// as a date in March gives WjMonat 3. An unreadable period gives month 1.
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.WjMonat = dt_BelegDatum.Month;
						}
						else
						{
							buchung.WjMonat = 1;
						}

						// BuchungsMonat turns the financial-year month into a booking date. The
						// calendar month and year are read back from that date.
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("belegnummer", out i))
					{
						buchung.BELEGNR = dataRow[i].Replace("\"", ""); 
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("op_nummer", out i))
					{
						buchung.BELEGNR2 = dataRow[i].Replace("\"", ""); // Fibu/Beleg2 beim Auftrag
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("sollbetrag", out i))
					{
						buchung.BetragSoll = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("habenbetrag", out i))
					{
						buchung.BetragHaben = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("vortrag", out i))
					{
						dVortrag = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					// A non-zero carry-forward amount wins unrounded. Otherwise debit and credit
					// are summed and rounded to two places; for example, debit 0 and credit 250.5
					// give 250.5.
					if (dVortrag != 0)
					{
						buchung.BETRAG = dVortrag;
					}
					else
					{
						buchung.BETRAG = Math.Round(buchung.BetragSoll + buchung.BetragHaben, 2);
					}

					// Postings with a zero amount are dropped.
					if (buchung.BETRAG == 0) continue;

					if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("buchungstext", out i))
					{
						// Quotes are removed and every semicolon becomes a hyphen, so the posting
						// text carries no semicolons.
						buchung.BUCHUNGSTEXT = dataRow[i].Replace("\"", "").Replace(";", "-");
					}

					if (dVortrag != 0) // Saldovortrag
					{
						buchung.BUCHUNGSSL = "7"; // Saldovortrag
						buchung.BetragSaldovortrag = buchung.BETRAG;
						// The contra account is chosen by the new account number. Creditors are
						// tested first, which matters when the creditor range lies above the
						// debtor range, since a creditor number also passes the debtor lower
						// bound. For example, with debtors from 10000 and creditors from 70000,
						// account 10001 gets Neu_Skr_Sv_Deb.
						if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						// Every ordinary posting gets key "4" and the clearing account as contra
						// account, as Aufbereitungsart states.
						buchung.BUCHUNGSSL = "4";
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); // Gegenkonto -> Verrechnungskonto
					}

					thirdPartyProvidersImport.ListeBuchung.Add(buchung);

				}
				catch (Exception ex)
				{
					// ErrorResult decides for each failed row: OK continues, anything else stops
					// reading postings from this file.
					if (buchung.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();
		}
		/// <summary>
		/// Reads supplier postings exactly as BuchungenDebitoren reads customer postings, with
		/// column positions from Dict_Buchungen_Kreditoren. Results go to the same ListeBuchung.
		/// </summary>
		void BuchungenKreditoren(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				Double dVortrag = 0;
				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("kontonummer", out Int32 i))
					{
						buchung.AltKonto = dataRow[i].Replace("\"", "");
						if (buchung.AltKonto == "0" || buchung.AltKonto == "1") continue;

						Double res;
						if (Double.TryParse(buchung.AltKonto, out res)) { buchung.AltKonto = res.ToString(); }

						Boolean b_wirdGeskipt = false;
						Double result;
						if (Double.TryParse(buchung.AltKonto, out result))
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
						}
						else
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
						}

						if (b_wirdGeskipt) continue;

						// Person-account conversion as for customers. A rejected account is listed
						// in the shared hint list and not posted.
						buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						if (buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
							continue;
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("gegenkonto", out i))
					{
						// -> Gegenkonto ohne UK Ermittlung
						buchung.AltGegenkonto = dataRow[i].Replace("\"", "");
						buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
						buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);// Gegenkonto ohne UK Ermittlung
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("belegdatum", out i))
					{
						DateTime dt_BelegDatum;
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.BELEGDATUM = dt_BelegDatum.ToShortDateString();
						}
						else
						{
							buchung.BELEGDATUM = faktoren.Wj_Beginn;
						}

						buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("periode", out i))
					{
						DateTime dt_BelegDatum;
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.WjMonat = dt_BelegDatum.Month;
						}
						else
						{
							buchung.WjMonat = 1;
						}

						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("belegnummer", out i))
					{
						buchung.BELEGNR = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("op_nummer", out i))
					{
						buchung.BELEGNR2 = dataRow[i].Replace("\"", ""); // Fibu/Beleg2 beim Auftrag
					}
					
					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("sollbetrag", out i))
					{
						buchung.BetragSoll = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("habenbetrag", out i))
					{
						buchung.BetragHaben = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("vortrag", out i))
					{
						dVortrag = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (dVortrag != 0)
					{
						buchung.BETRAG = dVortrag;
					}
					else
					{
						buchung.BETRAG = Math.Round(buchung.BetragSoll + buchung.BetragHaben, 2);
					}

					// Zero amounts are dropped here too, after the carry-forward amount or the
					// rounded sum of debit and credit is chosen.
					if (buchung.BETRAG == 0) continue;

					if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("buchungstext", out i))
					{
						buchung.BUCHUNGSTEXT = dataRow[i].Replace("\"", "").Replace(";", "-");
					}

					if (dVortrag != 0) // Saldovortrag
					{
						buchung.BUCHUNGSSL = "7"; // Saldovortrag
						buchung.BetragSaldovortrag = buchung.BETRAG;
						// The same range test as for customers picks the carry-forward contra
						// account.
						if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						buchung.BUCHUNGSSL = "4";
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); // Gegenkonto -> Verrechnungskonto
					}

					thirdPartyProvidersImport.ListeBuchung.Add(buchung);

				}
				catch (Exception ex)
				{
					if (buchung.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();
		}
		/// <summary>
		/// Reads ledger postings like the person-account readers, with column positions from
		/// Dict_Buchungen_Sachkonten. The account is converted through
		/// Ermitteln_Konto_Eindeutig_Sachkonten.
		/// </summary>
		void BuchungenSachkonten(
		String path,
		Faktoren faktoren,
		Kontenrahmen kontenrahmen_Alt,
		ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<String[]> dataArray_Sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);
			long iZaehler = 0;
			foreach (String[] dataRow in dataArray_Sachkonten.Skip(1))
			{
				iZaehler++;

				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				Double dVortrag = 0;
				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("kontonummer", out Int32 i))
					{
						buchung.AltKonto = dataRow[i].Replace("\"", "");
						if (buchung.AltKonto == "0" || buchung.AltKonto == "1") continue;

						Double res;
						if (Double.TryParse(buchung.AltKonto, out res)) { buchung.AltKonto = res.ToString(); }

						Boolean b_wirdGeskipt = false;
						Double result;
						if (Double.TryParse(buchung.AltKonto, out result))
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
						}
						else
						{
							b_wirdGeskipt = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
						}

						if (b_wirdGeskipt) continue;

						// Ledger conversion gets the row's fresh Unterkonto. A rejected account is
						// listed as a hint instead of being posted.
						buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						if (buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
							continue;
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("gegenkonto", out i))
					{
						// -> Gegenkonto ohne UK Ermittlung
						buchung.AltGegenkonto = dataRow[i].Replace("\"", "");
						buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
						buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);// Gegenkonto ohne UK Ermittlung
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("belegdatum", out i))
					{
						DateTime dt_BelegDatum;
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.BELEGDATUM = dt_BelegDatum.ToShortDateString();
						}
						else
						{
							buchung.BELEGDATUM = faktoren.Wj_Beginn;
						}

						buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("periode", out i))
					{
						DateTime dt_BelegDatum;
						if (DateTime.TryParse(dataRow[i].Replace("\"", String.Empty), out dt_BelegDatum))
						{
							buchung.WjMonat = dt_BelegDatum.Month;
						}
						else
						{
							buchung.WjMonat = 1;
						}
						// The booking date comes from the period month as in the other posting
						// readers. Month and year are read back from it.
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("belegnummer", out i))
					{
						buchung.BELEGNR = dataRow[i].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("op_nummer", out i))
					{
						buchung.BELEGNR2 = dataRow[i].Replace("\"", ""); // Fibu/Beleg2 beim Auftrag
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("sollbetrag", out i))
					{
						buchung.BetragSoll = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("habenbetrag", out i))
					{
						buchung.BetragHaben = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("vortrag", out i))
					{
						dVortrag = Convert.ToDouble(dataRow[i].Replace("\"", ""));
					}

					if (dVortrag != 0)
					{
						buchung.BETRAG = dVortrag;
					}
					else
					{
						// Same amount rule: a non-zero carry-forward amount, else debit plus
						// credit rounded to two places.
						buchung.BETRAG = Math.Round(buchung.BetragSoll + buchung.BetragHaben, 2);
					}

					if (buchung.BETRAG == 0) continue;

					if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("buchungstext", out i))
					{
						buchung.BUCHUNGSTEXT = dataRow[i].Replace("\"", "").Replace(";", "-");
					}

					if (dVortrag != 0) // Saldovortrag
					{
						buchung.BUCHUNGSSL = "7"; // Saldovortrag
						buchung.BetragSaldovortrag = buchung.BETRAG;
						// The carry-forward contra account follows the converted number through
						// the same creditor, debtor and ledger range test used for person
						// postings.
						if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}
						else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren)
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else
						{
							buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
					}
					else
					{
						// Ordinary ledger postings, too, are booked with key "4" against the
						// clearing account.
						buchung.BUCHUNGSSL = "4";
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString(); // Gegenkonto -> Verrechnungskonto
					}

					thirdPartyProvidersImport.ListeBuchung.Add(buchung);

				}
				catch (Exception ex)
				{
					// ErrorResult decides for each failed row: OK continues, anything else stops
					// reading ledger postings.
					if (buchung.ErrorResult(ex, iZaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			dataArray_Sachkonten.Clear();
		}
	}
}
