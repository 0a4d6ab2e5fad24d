/*
 * Reads a third-party accounting export and turns it into client master data, account master data,
 * postings and balances. The export is a set of tab-separated text files (d311, d111, d371 and a
 * file whose name contains "sachkontenwerte") plus an index.xml. CanConvert recognises the export
 * by its file names. MandantenstammAusWirtschaftsjahr builds one Mandantenstamm from index.xml,
 * d311, d111 and dtb_mandant2.csv. DatenEinlesen finds the files under faktoren.Path_Import and
 * calls the private readers in a fixed order; each reader appends to lists on the shared
 * ThirdPartyProvidersImport or to its static hint lists. Every file is decoded with the encoding
 * property.
 */
using System;
using System.IO;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.Linq;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	/// <summary>
	/// Implements IThirdPartyProvider. Most members are fixed answers that tell the host which
	/// import options apply to this export; the real work is in MandantenstammAusWirtschaftsjahr
	/// and DatenEinlesen.
	/// </summary>
	class Locosoft : IThirdPartyProvider
	{
		/// <summary>
		/// Code page 1252 encoding used by every read in this class, both File.ReadAllLines and
		/// Faktoren.PrepareData. Changing it changes how umlauts in the files are decoded, which
		/// matters for the "saldenvorträge, sachkonten" prefix match below.
		/// </summary>
		public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

		public string Aufbereitungsart { get { return ("Verrechnungskonto"); } }

		/// <summary>
		/// Settable auto-properties, unlike the getter-only flags around them, which return
		/// constants that callers cannot change.
		/// </summary>
		public bool cbx_Aufbereitung_Enabled { get; set; } = true;

		public bool Automatically { get; set; } = false;

		public bool Buchungskreisverwaltung { get; set; } = false;

		public bool Controlling_Verwaltung { get { return (false); } }

		public bool Steuerschluessel_Verwaltung { get { return (false); } }

		public bool chk_Anlagenbuchhaltung_Enabled { get { return (false); } }

		public bool chk_Anlagenbuchhaltung_Checked { get { return (false); } }

		/// <summary>
		/// Each chk_*_Enabled / chk_*_Checked pair returns a constant. Mandant is checked but not
		/// enabled. Anlagenbuchhaltung and OpListen are neither checked nor enabled. All other
		/// pairs are both checked and enabled.
		/// </summary>
		public bool chk_Buchungen_Enabled { get { return (true); } }

		public bool chk_Buchungen_Checked { get { return (true); } }

		public bool chk_Debitoren_Enabled { get { return (true); } }

		public bool chk_Debitoren_Checked { get { return (true); } }

		public bool chk_Finanzbuchhaltung_Enabled { get { return (true); } }

		public bool chk_Finanzbuchhaltung_Checked { get { return (true); } }

		public bool chk_Kreditoren_Enabled { get { return (true); } }

		public bool chk_Kreditoren_Checked { get { return (true); } }

		public bool chk_Mandant_Enabled { get { return (false); } }

		public bool chk_Mandant_Checked { get { return (true); } }

		public bool chk_OpListen_Enabled { get { return (false); } }

		public bool chk_OpListen_Checked { get { return (false); } }

		public bool chk_Sachkonten_Enabled { get { return (true); } }

		public bool chk_Sachkonten_Checked { get { return (true); } }

		public bool chk_SaldenListen_Enabled { get { return (true); } }

		public bool chk_SaldenListen_Checked { get { return (true); } }

		public bool Dokumente_Aufbereiten { get { return (false); } }

		public bool FreieFelder { get { return (true); } }

		public bool skipKonten_Standard { get { return (true); } }

		public bool Praefix_Freischalten { get { return (false); } }

		public bool Praefix_Chk_Ersetzen_Checked { get { return (false); } }

		public bool Praefix_Chk_Voranstellen_Checked { get { return (false); } }

		public bool Praefix_Chk_Ersetzen_Enabled { get { return (false); } }

		public bool Praefix_Chk_Voranstellen_Enabled { get { return (false); } }

		/// <summary>
		/// Prefix values are constant 0, and every Praefix flag is false, so no prefixing is
		/// offered for this provider.
		/// </summary>
		public int Praefix_Txt_Debitoren_Value { get { return (0); } }

		public int Praefix_Txt_Kreditoren_Value { get { return (0); } }

		/// <summary>
		/// The class does not override ToString, so this returns the full type name. Callers take
		/// the text after the last '.' to get "Locosoft" as the provider name.
		/// </summary>
		public string NameDerKlasse { get { return (ToString()); } }

		/// <summary>
		/// Returns true only if the given paths contain, among them, a d371.txt, a d311.txt and an
		/// index.xml. Names are lowercased and matched with Contains, so "Export_D311.TXT" counts
		/// as a d311 hit. Only the file name is checked; the file does not have to exist.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string Filename_d371 = "d371.txt";
			string Filename_d311 = "d311.txt";
			string Filename_index = "index.xml";

			bool d371_exists = false;
			bool d311_exists = false;
			bool index_exists = false;

			foreach (var datei in FremdanbieterInfos)
			{
				FileInfo info = new FileInfo(datei);

				if (info.Name.ToLower().Contains(Filename_d371))
				{
					d371_exists = true;
				}

				if (info.Name.ToLower().Contains(Filename_d311))
				{
					d311_exists = true;
				}

				if (info.Name.ToLower().Contains(Filename_index))
				{
					index_exists = true;
				}
			}

			// The three flags are bools, so the non-short-circuit & gives the same result as &&.
			if (d371_exists & d311_exists & index_exists) { return (true); }
			else { return (false); }
		}

		/// <summary>
		/// Display names this class answers to in SetControls; here a single entry.
		/// </summary>
		public List<string> EmbeddedProvider()
		{
			List<string> embeddedProvider = new List<string>()
            {
                "Loco-Soft"
            };

			return (embeddedProvider);
		}

		/// <summary>
		/// Exact, case-sensitive comparison against EmbeddedProvider; a name that differs only in
		/// letter case returns false.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool Set = false;

			List<string> embeddedProvider = EmbeddedProvider();

			foreach (var item in embeddedProvider)
			{
				if (item == ProviderName)
				{
					Set = true;
					break;
				}
			}

			return (Set);
		}

		/// <summary>
		/// Fills one Mandantenstamm object step by step, from index.xml, then d311 and d111, then
		/// dtb_mandant2.csv. Every return path adds that same object once, so the list always holds
		/// exactly one entry. An early return leaves Mandantennummer empty so the caller can tell
		/// the result is incomplete. The faktoren parameter is not read here.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{
			Analyse analyse = new Analyse();

			FileInfo fileInfo;

			List<Mandantenstamm> mandantenstamm_Liste = new List<Mandantenstamm>();
			Mandantenstamm mandantenstamm_Struktur = new Mandantenstamm();

			// In "manuell" mode FremdanbieterCheckManuell decides Result. In any other mode,
			// detection is taken as successful.
			if (ErkennungArt == "manuell") { analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm_Struktur); }
			else { mandantenstamm_Struktur.Result = true; }

			// On a failed check with ErrorResult "OK", the method returns at once. With any other
			// answer it skips the Standard region and goes on to the Mandant region below.
			if (mandantenstamm_Struktur.Result == false)
			{
				string provider = analyse.ErrorResult(ProviderName).ToString();

				if (provider == "OK")
				{
					mandantenstamm_Struktur.Mandantennummer = string.Empty;
					mandantenstamm_Liste.Add(mandantenstamm_Struktur);

					return (mandantenstamm_Liste);
				}
			}
			else
			{
				#region Standard

				List<string> IndexFiles = new List<string>();

				IndexFiles = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

				// More than one index.xml under the period path means several fiscal years were
				// supplied. The method shows the count through Error_AnzahlJahre_Result and
				// returns with Result false.
				if (IndexFiles.Count > 1)
				{
					string result = mandantenstamm_Struktur.Error_AnzahlJahre_Result(IndexFiles.Count, NameDerKlasse.Split('.').Last()).ToString();

					IndexFiles.Clear();

					mandantenstamm_Struktur.Mandantennummer = string.Empty;
					mandantenstamm_Struktur.Result = false;
					mandantenstamm_Liste.Add(mandantenstamm_Struktur);

					return (mandantenstamm_Liste);
				}


				try
				{
					// The directory is enumerated again. Because of the check above, this loop
					// runs at most once.
					foreach (var IndexDatei in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories).ToList())
					{
						fileInfo = new FileInfo(IndexDatei);

						List<string> DataSupplierList = new List<string>();

						XmlDocument indexDoc = new XmlDocument();

						try
						{
							indexDoc.Load(IndexDatei);

							// Each DataSupplier's InnerXml has every '/' removed, so closing tags
							// become copies of the opening tags. For example,
							// "<Name>A</Name><Location>S 1, 12345
							// O</Location><Comment>c</Comment>" becomes "<Name>A<Name><Location>S
							// 1, 12345 O<Location><Comment>c<Comment>". Any '/' inside a value is
							// removed as well.
							XmlNodeList dataSupplier = indexDoc.DocumentElement.GetElementsByTagName("DataSupplier");
							for (int i = 0; i <= dataSupplier.Count - 1; i++)
							{
								DataSupplierList.Add(dataSupplier[i].InnerXml.Replace("/", ""));
							}

							for (int i = 0; i <= DataSupplierList.Count - 1; i++)
							{
								// Splitting on the three tag texts yields ["", name, "", location,
								// "", comment, ""], which is why indexes 1, 3 and 5 are used. If
								// several DataSupplier elements exist, the last one's values
								// remain.
								string[] tmpDataSupplier = DataSupplierList[i].Split(new[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);

								mandantenstamm_Struktur.Kurzbezeichnung = tmpDataSupplier[1];
								mandantenstamm_Struktur.Name1 = mandantenstamm_Struktur.Kurzbezeichnung;

								// The location is expected as "street, zip city". Index 0 is the
								// street, and index 1 must exist, or an IndexOutOfRangeException
								// reaches the catch below.
								string[] tmpConsultant = tmpDataSupplier[3].Split(new[] { "," }, StringSplitOptions.None);

								mandantenstamm_Struktur.Strasse = tmpConsultant[0];

								// After TrimStart, the text is split on every space. "12345 O"
								// gives zip "12345" and city "O". With a city name of two words,
								// only the first word lands in Ort.
								string[] plz_ort_temp = tmpConsultant[1].TrimStart().Split(new[] { " " }, StringSplitOptions.None);

								mandantenstamm_Struktur.Plz = plz_ort_temp[0];
								mandantenstamm_Struktur.Ort = plz_ort_temp[1];

								// The comment is split on spaces. Index 1 is taken as the start
								// "MM.YY" and index 3 as the end "MM.YY". A comment "x 01.23 y
								// 12.23" gives a start of 01.01.2023 and an end of 31.12.2023.
								string[] tmpfrom = tmpDataSupplier[5].Split(new[] { " " }, StringSplitOptions.None);
								string[] tmpTo = tmpfrom[1].Split(new[] { "." }, StringSplitOptions.None);

								mandantenstamm_Struktur.WjBeginnTag = "01";
								mandantenstamm_Struktur.WjBeginnMonat = tmpTo[0];
								// The two-digit year gets the prefix "20", so "23" becomes "2023".
								// The fiscal year always starts on day 01 of the given month.
								mandantenstamm_Struktur.WjBeginnJahr = "20" + tmpTo[1];

								mandantenstamm_Struktur.Jahr = mandantenstamm_Struktur.WjBeginnJahr;

								mandantenstamm_Struktur.WjBeginn = mandantenstamm_Struktur.WjBeginnTag + "." + mandantenstamm_Struktur.WjBeginnMonat + "." + mandantenstamm_Struktur.WjBeginnJahr;

								string[] tmpTo2 = tmpfrom[3].Split(new[] { "." }, StringSplitOptions.None);

								mandantenstamm_Struktur.WjEndeMonat = tmpTo2[0];
								mandantenstamm_Struktur.WjEndeJahr = "20" + tmpTo2[1];

								// The end day is the last day of the end month, taken from
								// DaysInMonth. For example, 02/2024 gives 29, so WjEnde becomes
								// "29.02.2024". A non-numeric month or year throws into the catch
								// below.
								mandantenstamm_Struktur.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandantenstamm_Struktur.WjEndeJahr), Convert.ToInt32(mandantenstamm_Struktur.WjEndeMonat)).ToString();

								mandantenstamm_Struktur.WjEnde = mandantenstamm_Struktur.WjEndeTag + "." + mandantenstamm_Struktur.WjEndeMonat + "." + mandantenstamm_Struktur.WjEndeJahr;

								// The folder of index.xml is stored as the original ledger path.
								mandantenstamm_Struktur.PathOriginalFibu = fileInfo.DirectoryName;

								mandantenstamm_Struktur.Provider = NameDerKlasse.Split('.').Last();
							}
						}
						catch (Exception Ex)
						{
							// A malformed index.xml is reported in a message box and processing
							// continues. The empty outer catch only swallows errors from
							// enumerating the directory.
							MessageBox.Show(Ex.Message, "Fehlerhafte index.xml", MessageBoxButtons.OK, MessageBoxIcon.Information);
						}
					}
				}

				catch (Exception)
				{
				}

				try //Laenge
				{
					List<string> D311_FILES = new List<string>();
					List<string> file_lines_d311 = new List<string>();

					D311_FILES = Directory.EnumerateFiles(PathZeitraum, "d311.txt".ToLower(), SearchOption.AllDirectories).ToList();

					if (D311_FILES.Count > 0)
					{
						// In d311, column 0 holds the account number and column 1 the text that
						// the prefix searches below look at.
						int spalteAutokontenArtNr = 1;
						int spalteSachkontoNr = 0;

						string BakKonto_Temp = string.Empty;
						string VermKonto_Temp = string.Empty;
						string LeasKonto_Temp = string.Empty;
						string KassKonto_Temp = string.Empty;
						string EdvKonto_Temp = string.Empty;
						string SaldVtrKto_Temp = string.Empty;
						string VbrvKonto_Temp = string.Empty;

						file_lines_d311 = System.IO.File.ReadAllLines(D311_FILES[0], encoding).ToList();

						// Each of the seven loops picks the first row whose column 1, unquoted and
						// lowercased, starts with a given prefix, then breaks. Column 0 goes
						// through Int64 to drop leading zeros, so "0001200" becomes "1200".
						// Without a matching row, the value stays empty. A row with only one
						// column makes ElementAt throw, which ends the whole d311/d111 block in
						// the catch at the end of the block.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("bank") == true)
							{
								BakKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								BakKonto_Temp = Convert.ToString(Convert.ToInt64(BakKonto_Temp));
								break;
							}

						}

						// Same search with the prefix "forderungen aus", result in VermKonto_Temp.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus") == true)
							{
								VermKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								VermKonto_Temp = Convert.ToString(Convert.ToInt64(VermKonto_Temp));
								break;
							}

						}

						// Same search with the prefix "geldtransit", result in LeasKonto_Temp.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit") == true)
							{
								LeasKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								LeasKonto_Temp = Convert.ToString(Convert.ToInt64(LeasKonto_Temp));
								break;
							}

						}

						// Same search with the prefix "kasse", result in KassKonto_Temp.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("kasse") == true)
							{
								KassKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								KassKonto_Temp = Convert.ToString(Convert.ToInt64(KassKonto_Temp));
								break;
							}

						}

						// Same search with the prefix "edv", result in EdvKonto_Temp.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("edv") == true)
							{
								EdvKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								EdvKonto_Temp = Convert.ToString(Convert.ToInt64(EdvKonto_Temp));
								break;
							}

						}

						// This prefix contains "ä". It matches only if the file bytes decode to
						// that letter under the class encoding.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten") == true)
							{
								SaldVtrKto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								SaldVtrKto_Temp = Convert.ToString(Convert.ToInt64(SaldVtrKto_Temp));
								break;
							}
						}

						// Same search with the prefix "verbindlichkeiten aus", result in
						// VbrvKonto_Temp.
						for (int i = 0; i < file_lines_d311.Count; i++)
						{
							if (file_lines_d311[i].Split('\t').ElementAt(spalteAutokontenArtNr).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus") == true)
							{
								VbrvKonto_Temp = file_lines_d311[i].Split('\t').ElementAt(spalteSachkontoNr).Replace("\"", string.Empty);
								VbrvKonto_Temp = Convert.ToString(Convert.ToInt64(VbrvKonto_Temp));
								break;
							}
						}

						// Hands over all seven numbers at once. Any of them may be empty if no row
						// matched its prefix.
						mandantenstamm_Struktur.SkrParameter(mandantenstamm_Struktur, BakKonto_Temp, VermKonto_Temp, LeasKonto_Temp, KassKonto_Temp, EdvKonto_Temp, SaldVtrKto_Temp, VbrvKonto_Temp);
					}

					List<string> D111_FILES = new List<string>();
					List<string> file_lines_d111 = new List<string>();
					List<int> personenkontoLaenge = new List<int>();
					List<int> debitorenkontoLaenge = new List<int>();
					List<int> kreditorenkontoLaenge = new List<int>();

					// In d111, column 0 is the personal account number and column 1 its type. Only
					// the first d111.txt found is read.
					D111_FILES = Directory.EnumerateFiles(PathZeitraum, "d111.txt".ToLower(), SearchOption.AllDirectories).ToList();

					if (D111_FILES.Count > 0)
					{
						file_lines_d111 = System.IO.File.ReadAllLines(D111_FILES[0], encoding).ToList();

						for (int i = 0; i < file_lines_d111.Count; i++)
						{

							string d111_number_string = file_lines_d111[i].Split('\t').ElementAt(0).Replace("\"", string.Empty);

							double d111_number;

							// Numeric numbers go through double to drop leading zeros, so
							// "00010001" becomes "10001" and has length 5. Non-numeric text keeps
							// its own length.
							if (double.TryParse(d111_number_string, out d111_number))
							{
								d111_number_string = d111_number.ToString();
							}


							// A type of "k" (any letter case) counts as a debtor length; every
							// other type counts as a creditor length. Every row also adds to the
							// combined list. This matches Personenkonten, which maps "K" to
							// debtors.
							if (file_lines_d111[i].Split('\t').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("k")) { debitorenkontoLaenge.Add(d111_number_string.Length); }
							else { kreditorenkontoLaenge.Add(d111_number_string.Length); }

							personenkontoLaenge.Add(d111_number_string.Length);
						}
					}

					// Called even when no d111.txt exists, in which case all three lists are
					// empty. Its outcome can set Result to false, which is checked next.
					mandantenstamm_Struktur.Personen_Laengen(mandantenstamm_Struktur, debitorenkontoLaenge, kreditorenkontoLaenge, personenkontoLaenge);

					// When the lengths are rejected, the method returns early with an empty
					// Mandantennummer and skips the Mandant region.
					if (!mandantenstamm_Struktur.Result)
					{
						mandantenstamm_Struktur.Mandantennummer = string.Empty;
						mandantenstamm_Liste.Add(mandantenstamm_Struktur);

						return (mandantenstamm_Liste);
					}

					if (!string.IsNullOrEmpty(mandantenstamm_Struktur.LaengePersonenkonten)) { mandantenstamm_Struktur.Art_Laenge_Personenkonten = "ermittelt"; }

					D111_FILES.Clear();
					file_lines_d111.Clear();
					personenkontoLaenge.Clear();


					D311_FILES.Clear();
					file_lines_d311.Clear();
				}

				catch (Exception Ex)
				{
					// Any error while reading d311 or d111 (format, missing column, Int64
					// overflow) is shown in a message box. The method then still reaches the
					// Mandant region.
					MessageBox.Show(Ex.Message, "Fehlerhafte Kontendatei", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				#endregion
			}

			// These flags are set when a length string is present, also on the path where the
			// manual check failed.
			if (!string.IsNullOrEmpty(mandantenstamm_Struktur.LaengeSachkonten)) { mandantenstamm_Struktur.Art_Laenge_Sachkonten = "ermittelt"; }
			if (!string.IsNullOrEmpty(mandantenstamm_Struktur.LaengePersonenkonten)) { mandantenstamm_Struktur.Art_Laenge_Personenkonten = "ermittelt"; }

			#region Mandant
			List<string> MANDANT_FILES = new List<string>();

			// Only files named exactly dtb_mandant2.csv are used. All matches are handed over
			// together.
			MANDANT_FILES = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

			if (MANDANT_FILES.Count > 0)
			{
				mandantenstamm_Struktur.MandantenstammGespeichert(mandantenstamm_Struktur, MANDANT_FILES);
			}

			#endregion

			mandantenstamm_Liste.Add(mandantenstamm_Struktur);

            return (mandantenstamm_Liste);
		}

		/// <summary>
		/// Scans all *.txt files under Path_Import, recursively, and keeps one path per kind. If a
		/// name occurs in several folders, the last one enumerated wins. A path is kept only if the
		/// matching checkbox flag in faktoren is set. The readers below then run against the shared
		/// import object.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo fileInfo;

			string path_sachkonten_temp = string.Empty;

			string path_personenkonten_temp = string.Empty;

			string path_buchungen_temp = string.Empty;

			string path_saldenliste_temp = string.Empty;

			string txt_Filename = "*.txt";

			foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, txt_Filename, SearchOption.AllDirectories).ToList())
			{
				fileInfo = new FileInfo(item);

				string item_fileInfo_filename = fileInfo.Name.ToLower();

				// Names are compared lowercased, so "D311.TXT" also matches. Because of the
				// "*.txt" filter, the balance file must be a .txt file too.
				if (item_fileInfo_filename.Equals("d311.txt"))
				{
                    if (faktoren.Chk_Sachkonten) { path_sachkonten_temp = fileInfo.FullName; }
                }

                else if (item_fileInfo_filename.Equals("d111.txt"))
				{
					if(faktoren.Chk_Debitoren||faktoren.Chk_Kreditoren)
					{ path_personenkonten_temp = fileInfo.FullName; }
				}

				else if (item_fileInfo_filename.Equals("d371.txt"))
				{
					if (faktoren.Chk_Buchungen)
					{ path_buchungen_temp = fileInfo.FullName; }
				}

				else if (item_fileInfo_filename.ToLower().Contains("sachkontenwerte"))
				{
					if (faktoren.Chk_Saldenlisten)
					{ path_saldenliste_temp = fileInfo.FullName; }
				}
			}

			// Account master data is read first, then personal accounts, so both lists are filled
			// before postings are read.
			if (!string.IsNullOrEmpty(path_sachkonten_temp)) { Sachkonten(path_sachkonten_temp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

			if (!string.IsNullOrEmpty(path_personenkonten_temp)) { Personenkonten(path_personenkonten_temp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }

			// Aufbereitung_Buchungssatz chooses where postings come from. 0 means single postings
			// from d371; 1 means postings built from the balance list. With any other value, no
			// postings are read.
			if (faktoren.Aufbereitung_Buchungssatz == 0)
			{
				if (!string.IsNullOrEmpty(path_buchungen_temp)) { Kontenblatt(path_buchungen_temp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
			}
			else if (faktoren.Aufbereitung_Buchungssatz == 1)
			{
				if (!string.IsNullOrEmpty(path_saldenliste_temp)) { Buchungen_Saldenliste(path_saldenliste_temp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
			}

			// The balance list is read whenever its path was found, in either posting mode. In
			// mode 1 the same file is therefore read twice.
			if (!string.IsNullOrEmpty(path_saldenliste_temp)) { Saldenliste(path_saldenliste_temp, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
		}

		/// <summary>
		/// Reads d311 rows into ListeStammSachkonten, and splits off subaccounts into
		/// ListeStammUnterkonten. Afterwards it sorts both lists by account number.
		/// </summary>
		private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> data_sachkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int zeile = 0;

			foreach (string[] daten_zeile in data_sachkonten)
			{
				// zeile counts rows from 1 and is passed to ErrorResult so a failing row can be
				// reported.
				zeile++;

				Sachkonto _sachkontenFelder = new Sachkonto();
				Unterkonto _unterkontenFelder = new Unterkonto();

				try
				{
					_sachkontenFelder.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					_sachkontenFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

					_sachkontenFelder.AltKonto = daten_zeile[0].Replace("\"", "");
                    double d;
                    // A numeric account loses its leading zeros ("0001200" becomes "1200") before
                    // it goes to the chart-of-accounts converter.
                    if (double.TryParse(_sachkontenFelder.AltKonto, out d)) { _sachkontenFelder.AltKonto = d.ToString(); }
                    _sachkontenFelder.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_sachkontenFelder.AltKonto, faktoren.KrWechselAktiv);

					double result;

					//wenn das alte Sachkonto nicht in die Datenbank aufgenommen wurde. Damit wird dann abgeprüft ob das Konto übernommen werden soll oder nicht.
					if (!double.TryParse(_sachkontenFelder.KONTO, out result))
					{
						if (faktoren.KrWechselAktiv == false)
						{
							_sachkontenFelder.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(_sachkontenFelder);
							continue;
						}
						else if (faktoren.KrWechselAktiv == true) { continue; }
					}

					_sachkontenFelder.KURZBEZ = daten_zeile[1].Replace("\"", "");
					_sachkontenFelder.BEZEICHNUNG = daten_zeile[1].Replace("\"", "");

					// Converted again with the same arguments. Only accounts that passed the
					// numeric check above reach this line.
					_sachkontenFelder.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_sachkontenFelder.AltKonto, faktoren.KrWechselAktiv);

					// A "." in the converted number marks a subaccount. "1200.5" gives KONTO
					// "1200", and an Unterkonto is built from "5" and the name. Name fields of the
					// main account are then cleared.
					string[] unterkonto_null = _sachkontenFelder.KONTO.Split(new[] { "." }, StringSplitOptions.None);

					if (unterkonto_null.Length > 1)
					{
						_sachkontenFelder.KONTO = unterkonto_null[0];
						_unterkontenFelder.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkonto_null[1], _sachkontenFelder.BEZEICHNUNG, unterkonto_null[0]);

						_sachkontenFelder.KURZBEZ = "";
						_sachkontenFelder.BEZEICHNUNG = "";
					}

					double testAttribuhierung;

					if (double.TryParse(_sachkontenFelder.KONTO, out testAttribuhierung))
					{
						_sachkontenFelder.Sachkonto_Nummern_Erweitern(_sachkontenFelder, faktoren);
					}

					thirdPartyProvidersImport.ListeStammSachkonten.Add(_sachkontenFelder);

					// A fresh Unterkonto is made per row, so only rows whose Unterkonto reports
					// SATZARTUKTO "UK" add one.
					if (_unterkontenFelder.SATZARTUKTO == "UK")
					{
						thirdPartyProvidersImport.ListeStammUnterkonten.Add(_unterkontenFelder);
					}
				}

				catch (Exception ex)
				{
					// If ErrorResult returns "OK", only this row is skipped. Any other answer
					// stops the method at once, so the sorting below is not done either.
					if (_sachkontenFelder.ErrorResult(ex, zeile).ToString() == "OK") { continue; }

					return;
				}
			}

			data_sachkonten.Clear();

			// Listen zur Bereinigung der auftretenden Fehler sortieren

			try
			{
				// OrderBy is lazy. If a KONTO is not numeric, the exception comes from ToList
				// before the assignment, and the list stays as it was. Distinct then removes
				// entries that compare equal under Sachkonto's equality.
				var sortSachkonten = from StammSachkonten in thirdPartyProvidersImport.ListeStammSachkonten
									 orderby Convert.ToInt64(StammSachkonten.KONTO)
									 select StammSachkonten;

				thirdPartyProvidersImport.ListeStammSachkonten = sortSachkonten.ToList();

				thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

				//Unterkonten sortieren
				var sortUnterkonten = from StammUnterkonten in thirdPartyProvidersImport.ListeStammUnterkonten
									  orderby Convert.ToInt64(StammUnterkonten.KONTO)
									  select StammUnterkonten;

				thirdPartyProvidersImport.ListeStammUnterkonten = sortUnterkonten.ToList();
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Reads d111 rows into the debtor or creditor master lists, after conversion, scaling and
		/// a range check of the account number.
		/// </summary>
		private void Personenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> data_personenkonten = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int zeile = 0;

			foreach (string[] daten_zeile in data_personenkonten)
			{
				zeile++;

				Personenkonto _personenkontenFelder = new Personenkonto();

				try
				{
					_personenkontenFelder.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					_personenkontenFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

					_personenkontenFelder.AltKonto = daten_zeile[0].Replace("\"", "");

					double result;

					// result is reused. A numeric number loses its leading zeros first, then the
					// converter's output is checked for being numeric.
					if (double.TryParse(_personenkontenFelder.AltKonto, out result))
					{
                        _personenkontenFelder.AltKonto = result.ToString();
					}

                    _personenkontenFelder.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(_personenkontenFelder.AltKonto, faktoren.KrWechselAktiv);

					//wenn das alte Personenkonto nicht in die Datenbank aufgenommen wurde. Damit wird dann abgeprüft ob das Konto übernommen werden soll oder nicht.
					if (!double.TryParse(_personenkontenFelder.KONTO, out result))
					{
						if (faktoren.KrWechselAktiv == false)
						{
							_personenkontenFelder.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_personenkontenFelder);
							continue;
						}
						else if (faktoren.KrWechselAktiv == true) { continue; }
					}

					// With a multiplier of 10, account "10001" becomes "100010". The range check
					// below sees the scaled number.
					if (faktoren.Multiplikator_Personenkonten > 1)
					{
						_personenkontenFelder.KONTO = Convert.ToString(Convert.ToInt64(_personenkontenFelder.KONTO) * faktoren.Multiplikator_Personenkonten);
					}

					//Schutz im Bereich der Debitoren und Kreditoren
					if (Convert.ToInt64(_personenkontenFelder.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(_personenkontenFelder.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
					{
						if (_personenkontenFelder.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_personenkontenFelder);
							continue;
						}

						return;
					}

					// The order of the two Replace calls matters. Source "K" becomes debtor "D",
					// then source "L" becomes creditor "K". Swapped, an "L" would turn into "K"
					// and then into "D".
					_personenkontenFelder.TypKonto = daten_zeile[1].Replace("\"", "");

                    _personenkontenFelder.TypKonto = _personenkontenFelder.TypKonto.Replace("K", "D");
                    _personenkontenFelder.TypKonto = _personenkontenFelder.TypKonto.Replace("L", "K");
        
					// Column 3 fills both the name and the short name.
					_personenkontenFelder.BEZEICHNUNG = daten_zeile[3].Replace("\"", "");
					_personenkontenFelder.KURZBEZ = daten_zeile[3].Replace("\"", "");

					_personenkontenFelder.LAND = daten_zeile[4].Replace("\"", "");

					//"DE"
					if (daten_zeile[4].Replace("\"", "").Length == 2)
					{
						_personenkontenFelder.LAND = _personenkontenFelder.LAND.Replace("DE", "D");

						_personenkontenFelder.LandIsoCode = daten_zeile[4].Replace("\"", "");
					}

					// Columns 5 to 8 are zip, city, street and VAT ID. A row with fewer than 9
					// columns throws into the catch.
					_personenkontenFelder.PLZ = daten_zeile[5].Replace("\"", "");
					_personenkontenFelder.ORT = daten_zeile[6].Replace("\"", "");
					_personenkontenFelder.STRASSE = daten_zeile[7].Replace("\"", "");
					_personenkontenFelder.USTID = daten_zeile[8].Replace("\"", "");

					// Every type other than "D" is treated as a creditor, including unknown or
					// empty types.
					if (_personenkontenFelder.TypKonto == "D")
					{
						thirdPartyProvidersImport.ListeStammDebitoren.Add(_personenkontenFelder);
					}
					else
					{
						thirdPartyProvidersImport.ListeStammKreditoren.Add(_personenkontenFelder);
					}
				}
				catch (Exception ex)
				{
					if (_personenkontenFelder.ErrorResult(ex, zeile).ToString() == "OK") { continue; }

					return;
				}
			}

			data_personenkonten.Clear();

			// Listen zur Bereinigung der auftretenden Fehler sortieren

			try
			{
				// Same lazy sort with a swallowed error as for the account master data; no
				// Distinct is applied here.
				var sortDebitoren = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren
									orderby Convert.ToInt64(StammDebitoren.KONTO)
									select StammDebitoren;

				thirdPartyProvidersImport.ListeStammDebitoren = sortDebitoren.ToList();

				var sortKreditoren = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren
									 orderby Convert.ToInt64(StammKreditoren.KONTO)
									 select StammKreditoren;

				thirdPartyProvidersImport.ListeStammKreditoren = sortKreditoren.ToList();
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// Turns each d371 row into one Buchung in ListeBuchung. Columns used: 1 document number, 2
		/// sort suffix, 3/4 debit/credit account, 8 date yyyyMMdd, 9 amount in cents, 10 S/H, 13/14
		/// contra accounts, 18 posting number, 28 text, 30 VAT ID, 33 free field.
		/// </summary>
		private void Kontenblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> data_buchungen = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int zeile = 0;

			foreach (string[] daten_zeile in data_buchungen)
			{
				zeile++;

				Buchung _buchungsFelder = new Buchung();
				Unterkonto _unterkontoFelder = new Unterkonto();

				try
				{
					_buchungsFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

					_buchungsFelder.BELEGNR = daten_zeile[1].Replace("\"", "");
					// SortNumber joins the document number and column 2, e.g. "4711_2". It is
					// copied to BELEGNR2 only for one specific ZalvoVo value.
					_buchungsFelder.SortNumber = (_buchungsFelder.BELEGNR) + "_" + (daten_zeile[2].Replace("\"", ""));

					if (faktoren.ZalvoVo.ToLower() == "addison") { _buchungsFelder.BELEGNR2 = _buchungsFelder.SortNumber; }

					_buchungsFelder.Buchungssatznummer = daten_zeile[18].Replace("\"", "");

					string soll = daten_zeile[3].Replace("\"", "");
					string haben = daten_zeile[4].Replace("\"", "");

					// The debit account is used when present; otherwise the credit account.
					if (string.IsNullOrEmpty(soll)) { _buchungsFelder.AltKonto = haben; }
					else { _buchungsFelder.AltKonto = soll; }

					double result;

                    if (double.TryParse(_buchungsFelder.AltKonto, out result)) { _buchungsFelder.AltKonto = result.ToString(); }

					bool skip_Konto = false;

					// A numeric account is passed to the skip check as an Int64 string; any other
					// text is passed as read.
					if (double.TryParse(_buchungsFelder.AltKonto, out result))
					{
						skip_Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_buchungsFelder.AltKonto).ToString());
					}
					else { skip_Konto = kontenrahmen_Alt.SkipKonto_Check(_buchungsFelder.AltKonto); }

					if (skip_Konto == true) { continue; }

					_buchungsFelder.KONTO = _buchungsFelder.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkontoFelder).ToString();

					// Ermitteln_Konto can mark the posting as rejected. It then goes to the static
					// hint list instead of ListeBuchung.
					if (_buchungsFelder.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchungsFelder); continue; }

					// Postings whose converted account lies in 9100 to 9199 inclusive are left
					// out.
					if (Convert.ToInt64(_buchungsFelder.KONTO) >= 9100 && Convert.ToInt64(_buchungsFelder.KONTO) <= 9199) { continue; }

					// Belegdatum Syntax prüfung

					string tmpBelegjahr = daten_zeile[8].Replace("\"", "").Substring(0, 4);
					string tmpBelegmonat = daten_zeile[8].Replace("\"", "").Substring(4, 2);
					string tmpBelegtag = daten_zeile[8].Replace("\"", "").Substring(6, 2);

					_buchungsFelder.BELEGDATUM = tmpBelegtag + "." + tmpBelegmonat + "." + tmpBelegjahr;


					_buchungsFelder.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(_buchungsFelder.BELEGDATUM), faktoren);

					// The document month becomes WjMonat. The booking date comes from
					// BuchungsMonat, and the calendar month and year are read back from that date.
					_buchungsFelder.WjMonat = Convert.ToInt32(tmpBelegmonat);

					_buchungsFelder.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_buchungsFelder.WjMonat)).ToShortDateString();
					_buchungsFelder.KaldenderJahrMonat = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Month.ToString();
					_buchungsFelder.KaldenderJahrJahr = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Year.ToString();

					// AltGegenkonto ermitteln

					string altGegenkontoSoll = daten_zeile[13].Replace("\"", "");
					string altGegenkontoHaben = daten_zeile[14].Replace("\"", "");

					if (string.IsNullOrEmpty(altGegenkontoSoll)) { _buchungsFelder.AltGegenkonto = altGegenkontoHaben; }
					else { _buchungsFelder.AltGegenkonto = altGegenkontoSoll; }

					// Wenn das Gegenkonto leer ist, z.B. bei Saldovortrag SV, dann wird das Verrechnungskonto eingesetzt!
					if (string.IsNullOrEmpty(_buchungsFelder.AltGegenkonto))
					{
						_buchungsFelder.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}

					_buchungsFelder.BU_FREIESFELD1 = _buchungsFelder.AltGegenkonto;

					// Betrag

					string tmpBetrag = daten_zeile[9].Replace("\"", "");

					string tmpBetragOhneVz = daten_zeile[9].Replace("\"", "").Replace("-", "");

					_buchungsFelder.BETRAG = Convert.ToDouble(tmpBetragOhneVz) / 100;

					if (tmpBetrag.Contains("-")) { _buchungsFelder.BETRAG *= -1; }

					// Prüfung ob Haben den umgekehrten Betrag hat

					_buchungsFelder.BetragVorzeichen = daten_zeile[10].Replace("\"", "");
					if (_buchungsFelder.BetragVorzeichen == "H") { _buchungsFelder.BETRAG *= -1; _buchungsFelder.BetragHaben = _buchungsFelder.BETRAG; }
					else { _buchungsFelder.BetragSoll = _buchungsFelder.BETRAG; }

					// Buchungstext

					_buchungsFelder.BUCHUNGSTEXT = daten_zeile[28].Replace("\"", "");
					_buchungsFelder.BUCHUNGSTEXT = _buchungsFelder.BUCHUNGSTEXT.Replace(";", " ");

					// USTID des Gegenkontos

					_buchungsFelder.BUCH_USTID = daten_zeile[30].Replace("\"", "");
					_buchungsFelder.BU_FREIESFELD2 = daten_zeile[33].Replace("\"", "");

					// Feststellung des Kontotyps

					//DEBITOREN
					if (Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
					{
						_buchungsFelder.TypKonto = "D";
					}

					//KREDITOREN
					else if (Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
					{
						_buchungsFelder.TypKonto = "K";
					}

					// SACHKONTEN
					else
					{
						_buchungsFelder.TypKonto = "S";
					}

					// Must run before the checks below, because they read GEGENKONTO. A
					// non-numeric AltGegenkonto throws here.
					_buchungsFelder.KontenblattGegenkonto(Convert.ToInt64(_buchungsFelder.AltGegenkonto), _buchungsFelder.BETRAG, faktoren);

					//SALDOVORTRAGSkonto SV
					if (Convert.ToInt64(_buchungsFelder.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(_buchungsFelder.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
					{
						_buchungsFelder.BUCHUNGSSL = "7";

						_buchungsFelder.BetragSaldovortrag = _buchungsFelder.BETRAG;
					}
					else if (Convert.ToInt64(_buchungsFelder.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(_buchungsFelder.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
					{
						_buchungsFelder.BUCHUNGSSL = "7";

						_buchungsFelder.BetragSaldovortrag = _buchungsFelder.BETRAG;
					}
					else if (Convert.ToInt64(_buchungsFelder.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(_buchungsFelder.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
					{
						_buchungsFelder.BUCHUNGSSL = "7";

						_buchungsFelder.BetragSaldovortrag = _buchungsFelder.BETRAG;
					}
					else
					{
						_buchungsFelder.BUCHUNGSSL = "4";
					}

					thirdPartyProvidersImport.ListeBuchung.Add(_buchungsFelder);
				}

				catch (Exception ex)
				{
					if (_buchungsFelder.ErrorResult(ex, zeile).ToString() == "OK") { continue; }

					return;
				}
			}
			data_buchungen.Clear();
		}

		/// <summary>
		/// Builds postings from the balance list instead of from d371. For each account row it adds
		/// up to three Buchung entries: an opening entry from column 4, a debit movement from
		/// column 5 and a credit movement from column 6. A value of zero adds nothing.
		/// </summary>
		private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> data_saldenliste = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int zeile = 0;

			foreach (string[] daten_zeile in data_saldenliste)
			{
				zeile++;

				Saldo _saldoFelder = new Saldo();
				Buchung _buchungsFelder = new Buchung();
				Unterkonto _unterkontoFelder = new Unterkonto();

				// Every posting made here has booking circle 0.
				int _buchungskreis = 0;

				string _eb_monat_kontoNummer_alt = string.Empty;
				string _eb_monat_kontoNummer_neu = string.Empty;
				string _eb_monat_ukontoNummer = string.Empty;

				try
				{
					// Rows with fewer than two columns are skipped, and so are rows whose first
					// column contains "@".
					if (daten_zeile.Length < 2) { continue; }

					if (daten_zeile[0].Replace("\"", "").Contains("@") == true) { continue; }

					_buchungsFelder.AltKonto = daten_zeile[0].Replace("\"", "");

					bool skip_Konto = false;

					// An empty account number falls back to the clearing account. A numeric one
					// loses its leading zeros.
					if (_buchungsFelder.AltKonto == string.Empty)
					{
						_buchungsFelder.AltKonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					else
					{
						double result;

						if (double.TryParse(_buchungsFelder.AltKonto, out result)) { _buchungsFelder.AltKonto = result.ToString(); }
					}

					if (double.TryParse(_buchungsFelder.AltKonto, out double result_2)) { skip_Konto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_buchungsFelder.AltKonto).ToString()); }
					else { skip_Konto = kontenrahmen_Alt.SkipKonto_Check(_buchungsFelder.AltKonto); }

					if (skip_Konto == true) { continue; }

					// The first Buchung only serves to resolve the account. Its AltKonto, KONTO
					// and UKONTO_KONTO are saved next, because _buchungsFelder is replaced by each
					// generated posting.
					_buchungsFelder.KONTO = _buchungsFelder.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkontoFelder).ToString();

					if (_buchungsFelder.Abgelehnt == true) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchungsFelder); continue; }

					_eb_monat_kontoNummer_alt = _buchungsFelder.AltKonto;
					_eb_monat_kontoNummer_neu = _buchungsFelder.KONTO;
					_eb_monat_ukontoNummer = _buchungsFelder.UKONTO_KONTO;

					// Rows whose converted account is one of the carry-forward accounts produce no
					// postings at all.
					if (_buchungsFelder.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || _buchungsFelder.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || _buchungsFelder.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) { continue; }


					// EROEFFNUNGSEINTRAG

					_saldoFelder.EbSaldo = Convert.ToDouble(daten_zeile[4].Replace("\"", "")) * -1;

					if (_saldoFelder.EbSaldo != 0)
					{
						_buchungsFelder = new Buchung();
						_unterkontoFelder = new Unterkonto();

						_buchungsFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

						_buchungsFelder.BUCHUNGSKREIS = _buchungskreis;

						_buchungsFelder.BUCHUNGSSL = "7";

						_buchungsFelder.AltKonto = _eb_monat_kontoNummer_alt;
						_buchungsFelder.KONTO = _eb_monat_kontoNummer_neu;
						_buchungsFelder.UKONTO_KONTO = _eb_monat_ukontoNummer;

						// Vortragskonto | Personenkonto mit Sachkonto, Sachkonto mit V-Konto

						if (Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
						{
							_buchungsFelder.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}

						else if (Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(_buchungsFelder.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
						{
							_buchungsFelder.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}

						else
						{
							_buchungsFelder.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}

						_buchungsFelder.BETRAG = _saldoFelder.EbSaldo;

						// Opening entries are dated in fiscal month 1. BELEGNR then becomes
						// account and month, e.g. "1200_1".
						_buchungsFelder.WjMonat = 1;

						_buchungsFelder.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_buchungsFelder.WjMonat)).ToShortDateString();
						_buchungsFelder.KaldenderJahrMonat = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Month.ToString();
						_buchungsFelder.KaldenderJahrJahr = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Year.ToString();

						_buchungsFelder.BELEGDATUM = _buchungsFelder.BUCHUNGSDATUMTAG;

						_buchungsFelder.BELEGNR = _buchungsFelder.KONTO + "_" + _buchungsFelder.WjMonat.ToString();

						_buchungsFelder.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

						thirdPartyProvidersImport.ListeBuchung.Add(_buchungsFelder);
					}

					// Monatsbewegungen

					_saldoFelder.JvkzSoll = Convert.ToDouble(daten_zeile[5].Replace("\"", ""));

					if (_saldoFelder.JvkzSoll != 0)
					{
						_buchungsFelder = new Buchung();
						_unterkontoFelder = new Unterkonto();

						_buchungsFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

						_buchungsFelder.BUCHUNGSKREIS = _buchungskreis;

						_buchungsFelder.BUCHUNGSSL = "4";

						_buchungsFelder.AltKonto = _eb_monat_kontoNummer_alt;
						_buchungsFelder.KONTO = _eb_monat_kontoNummer_neu;
						_buchungsFelder.UKONTO_KONTO = _eb_monat_ukontoNummer;
						_buchungsFelder.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

						_buchungsFelder.BETRAG = _saldoFelder.JvkzSoll;

						// Saldo_LetzterMonat_WjMonat receives the WjMonat of the freshly created
						// Buchung and returns the month to post in, against the clearing account.
						_buchungsFelder.WjMonat = _saldoFelder.Saldo_LetzterMonat_WjMonat(_buchungsFelder.WjMonat, faktoren);

						_buchungsFelder.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_buchungsFelder.WjMonat)).ToShortDateString();
						_buchungsFelder.KaldenderJahrMonat = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Month.ToString();
						_buchungsFelder.KaldenderJahrJahr = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Year.ToString();

						_buchungsFelder.BELEGDATUM = _buchungsFelder.BUCHUNGSDATUMTAG;

						_buchungsFelder.BELEGNR = _buchungsFelder.KONTO + "_" + _buchungsFelder.WjMonat.ToString();

						_buchungsFelder.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

						thirdPartyProvidersImport.ListeBuchung.Add(_buchungsFelder);
					}

					_saldoFelder.JvkZHaben = Convert.ToDouble(daten_zeile[6].Replace("\"", ""));

					if (_saldoFelder.JvkZHaben != 0)
					{
						_buchungsFelder = new Buchung();
						_unterkontoFelder = new Unterkonto();

						_buchungsFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

						_buchungsFelder.BUCHUNGSKREIS = _buchungskreis;

						_buchungsFelder.BUCHUNGSSL = "4";

						_buchungsFelder.AltKonto = _eb_monat_kontoNummer_alt;
						_buchungsFelder.KONTO = _eb_monat_kontoNummer_neu;
						_buchungsFelder.UKONTO_KONTO = _eb_monat_ukontoNummer;
						_buchungsFelder.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

						// Credit movements are negated, so column 6 "400" posts -400.
						_buchungsFelder.BETRAG = _saldoFelder.JvkZHaben * -1;

						_buchungsFelder.WjMonat = _saldoFelder.Saldo_LetzterMonat_WjMonat(_buchungsFelder.WjMonat, faktoren);

						_buchungsFelder.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(_buchungsFelder.WjMonat)).ToShortDateString();
						_buchungsFelder.KaldenderJahrMonat = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Month.ToString();
						_buchungsFelder.KaldenderJahrJahr = DateTime.Parse(_buchungsFelder.BUCHUNGSDATUMTAG).Year.ToString();

						_buchungsFelder.BELEGDATUM = _buchungsFelder.BUCHUNGSDATUMTAG;

						_buchungsFelder.BELEGNR = _buchungsFelder.KONTO + "_" + _buchungsFelder.WjMonat.ToString();

						_buchungsFelder.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

						thirdPartyProvidersImport.ListeBuchung.Add(_buchungsFelder);
					}
				}

				catch (Exception ex)
				{
					// If ErrorResult returns "OK", the row is skipped; otherwise the method stops
					// at once. Postings already added for this row stay in ListeBuchung.
					if (_buchungsFelder.ErrorResult(ex, zeile).ToString() == "OK") { continue; }

					return;
				}
			}
		}

		/// <summary>
		/// Reads the balance list into one Saldo per account. Each Saldo holds the opening balance,
		/// yearly debit and credit movements, the last-month movement and the end balance. It is
		/// dated at fiscal year end, and the Saldo lists are sorted into accounts, debtors and
		/// creditors.
		/// </summary>
		private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> data_saldenliste = Faktoren.PrepareData(path, new string[] { "\t" }, encoding);

			int zeile = 0;

			foreach (string[] daten_zeile in data_saldenliste)
			{
				zeile++;

				Saldo _saldoFelder = new Saldo();

				try
				{
					if (daten_zeile.Length < 2) { continue; }

					if (daten_zeile[0].Replace("\"", "").Contains("@") == true) { continue; }


					_saldoFelder.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					_saldoFelder.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

					_saldoFelder.MANDANT = faktoren.Mandant_Nummer_Neu;

					_saldoFelder.AltKonto = daten_zeile[0].Replace("\"", "");

					// Unlike the other readers, the number goes to the converter without removing
					// leading zeros first. A subaccount suffix after "." is dropped.
					_saldoFelder.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(_saldoFelder.AltKonto, faktoren.KrWechselAktiv);


					string[] unterKonto = _saldoFelder.KONTO.Split(new[] { "." }, StringSplitOptions.None);
					if (unterKonto.Length > 1) { _saldoFelder.KONTO = unterKonto[0]; }

					// A non-numeric KONTO throws here, and the row then goes to ErrorResult.
					_saldoFelder.NEU_KontoNummernErweiternKonto(Convert.ToInt64(_saldoFelder.KONTO), _saldoFelder.AltKonto, faktoren);

					_saldoFelder.BEZEICHNUNG = (daten_zeile[1].Replace("\"", ""));

					// EROEFFNUNGSEINTRAG

					_saldoFelder.EbSaldo = Convert.ToDouble(daten_zeile[4].Replace("\"", "")) * -1;

					if (_saldoFelder.EbSaldo < 0) { _saldoFelder.EbHaben = _saldoFelder.EbSaldo * -1; }
					else { _saldoFelder.EbSoll = _saldoFelder.EbSaldo; }

					// Monatsbewegungen

					_saldoFelder.JvkzSoll = Convert.ToDouble(daten_zeile[5].Replace("\"", ""));
					_saldoFelder.JvkZHaben = Convert.ToDouble(daten_zeile[6].Replace("\"", ""));

					// Letzter Monatsvortrag
					_saldoFelder.SaldoLetzterMonat(Convert.ToDouble(daten_zeile[5].Replace("\"", "")), Convert.ToDouble(daten_zeile[6].Replace("\"", "")), faktoren);

					// Jahresbewegung von / bis
					_saldoFelder.JahrBewegung = Math.Round((_saldoFelder.JvkzSoll - _saldoFelder.JvkZHaben), 2);

					// Endsaldo
					_saldoFelder.EndSaldo = Math.Round((_saldoFelder.EbSaldo + _saldoFelder.JahrBewegung), 2);

					// Below Neu_Skr_Von_Debitoren the account counts as "S". Above
					// Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren it counts as "D".
					// Every other number counts as "K".
					if (Convert.ToInt64(_saldoFelder.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
					{
						_saldoFelder.TypKonto = "S";

						thirdPartyProvidersImport.ListeSaldenSachkonten.Add(_saldoFelder);
					}
					else if (Convert.ToInt64(_saldoFelder.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(_saldoFelder.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
					{
						_saldoFelder.TypKonto = "D";

						thirdPartyProvidersImport.ListeSaldenDebitoren.Add(_saldoFelder);
					}
					else
					{
						_saldoFelder.TypKonto = "K";

						thirdPartyProvidersImport.ListeSaldenKreditoren.Add(_saldoFelder);
					}
				}

				catch (Exception ex)
				{
					// If ErrorResult returns "OK", the row is skipped; any other answer returns at
					// once and skips the sort below.
					if (_saldoFelder.ErrorResult(ex, zeile).ToString() == "OK") { continue; }

					return;
				}
			}

			// Listen zur Bereinigung der auftretenden Fehler sortieren

			try
			{
				// Only the account balances are sorted by number. Debtor and creditor balances
				// keep the order of the file. A non-numeric KONTO leaves the list unsorted.
				var sortSaldenSachkonten = from SaldoSachkonten in thirdPartyProvidersImport.ListeSaldenSachkonten
										   orderby Convert.ToInt64(SaldoSachkonten.KONTO)
										   select SaldoSachkonten;

				thirdPartyProvidersImport.ListeSaldenSachkonten = sortSaldenSachkonten.ToList();
			}
			catch (Exception)
			{
			}
		}
	}
}
