/*
 * Reads an export made of an index.xml plus semicolon-separated ssk and bfi files, encoded in code
 * page 1252, and implements IThirdPartyProvider for it. CanConvert and SetControls let the host
 * pick this provider. MandantenstammAusWirtschaftsjahr builds one client record from the
 * DataSupplier element of index.xml and from ssk100.csv, and DatenEinlesen then fills a
 * ThirdPartyProvidersImport. DatenEinlesen runs DatenfelderErmitteln first, because the column
 * positions it stores in Dict_Sachkonten and Dict_Buchungen are the only way Sachkontenstamm and
 * Buchungen find fields in a row. Rejected accounts and postings go to static hint lists on
 * ThirdPartyProvidersImport, and each posting's contra account is replaced by the clearing account
 * or, for carry-forward postings, by the matching carry-forward account.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	using System;
	using System.Collections.Generic;
	using System.IO;
	using System.Linq;
	using System.Text;
	using System.Windows.Forms;
	using System.Xml;
	using TelroVo.Toolbox.Common.Parameter;

	internal class Integra : IThirdPartyProvider
	{

		/// <summary>
		/// Constant processing mode; Buchungen matches it by giving every posting that is not a
		/// carry-forward the clearing account from Faktoren.Neu_Skr_VerrechnungsKonto as its contra
		/// account.
		/// </summary>
		public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

		/// <summary>
		/// These three are the only flags the host can set; every other option below is fixed by a
		/// constant getter.
		/// </summary>
		public bool Automatically { get; set; }
		public bool cbx_Aufbereitung_Enabled { get; set; }
		public bool Buchungskreisverwaltung { get; set; }

		public bool Controlling_Verwaltung { get { return false; } }
		
		public bool Steuerschluessel_Verwaltung { get { return false; } }
		
		public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
		public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

		/// <summary>
		/// Fixed option set: postings, general ledger, client data and ledger accounts are enabled
		/// and checked, while assets, debtors, creditors, open item lists and balance lists are
		/// disabled, matching the two data files DatenEinlesen reads.
		/// </summary>
		public bool chk_Buchungen_Enabled { get { return true; } }
		public bool chk_Buchungen_Checked { get { return true; } }

		public bool chk_Debitoren_Enabled { get { return false; } }
		public bool chk_Debitoren_Checked { get { return false; } }
		public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

		public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

		public bool chk_Kreditoren_Enabled { get { return false; } }

		public bool chk_Kreditoren_Checked { get { return false; } }

		public bool chk_Mandant_Enabled { get { return true; } }

		public bool chk_Mandant_Checked { get { return true; } }

		public bool chk_OpListen_Enabled { get { return false; } }

		public bool chk_OpListen_Checked { get { return false; } }

		public bool chk_Sachkonten_Enabled { get { return true; } }

		public bool chk_Sachkonten_Checked { get { return true; } }

		public bool chk_SaldenListen_Enabled { get { return false; } }

		public bool chk_SaldenListen_Checked { get { return false; } }

		public bool Dokumente_Aufbereiten { get { return false; } }

		/// <summary>
		/// Buchungen fills BU_FREIESFELD1 and BU_FREIESFELD2 with the exported and the converted
		/// contra account.
		/// </summary>
		public bool FreieFelder { get { return true; } }
		
		public bool skipKonten_Standard { get { return true; } }

		/// <summary>
		/// All prefix options are off and both prefix values are 0.
		/// </summary>
		public bool Praefix_Freischalten { get { return false; } }

		public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

		public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

		public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

		public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

		public int Praefix_Txt_Debitoren_Value { get { return 0; } }

		public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

		/// <summary>
		/// With no ToString override this is the full type name,
		/// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Integra"; callers take
		/// Split('.').Last() to get "Integra", the same text EmbeddedProvider returns.
		/// </summary>
		public string NameDerKlasse
		{
			get
			{
				return this.ToString();
			}
		}

		/// <summary>
		/// Code page 1252 is used to read ssk100.csv and is passed to Faktoren.PrepareData_LF for
		/// the data files; it is settable for exports in another code page.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

		/// <summary>
		/// Returns true only when the paths include a file named exactly index.xml in any case,
		/// plus names containing "bfi" and "ssk"; e.g. Bfi.csv, SSK100.csv and INDEX.XML give true,
		/// while a lone index.xml gives false.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{

			// ssk holds "bfi" and bfi holds "ssk"; bfi_file is set from the first and ssk_file
			// from the second, and the result needs both.
			string ssk = "bfi";
			string bfi = "ssk";
			string index = "index.xml";
			bool bfi_file = false;
			bool ssk_file = false;
			bool index_file = false;

			// Only the file name is compared, lowercased, so folder names containing these
			// substrings do not count.
			foreach (string file in FremdanbieterInfos)
			{
				FileInfo finfo = new FileInfo(file);
				if (finfo.Name.ToLower().Contains(ssk))
				{
					bfi_file = true;
				}
				if (finfo.Name.ToLower().Contains(bfi))
				{
					ssk_file = true;
				}
				if (finfo.Name.ToLower().Equals(index))
				{
					index_file = true;
				}
			}

			return bfi_file && ssk_file && index_file;
		}

		public List<string> EmbeddedProvider()
		{
			return new List<string> { "Integra" };
		}

		/// <summary>
		/// True only when ProviderName equals "Integra" exactly, case included; the loop runs over
		/// the single entry of EmbeddedProvider.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			var gefunden = false;
			foreach (var item in EmbeddedProvider())
			{
				if (item == ProviderName)
				{
					gefunden = true;
					break;
				}
			}
			return gefunden;
		}

		/// <summary>
		/// Always returns a list with exactly one Mandantenstamm; its Result and Mandantennummer
		/// tell the caller whether detection worked.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{

			var listeReturn = new List<Mandantenstamm>();

			FileInfo fi;
			Analyse analyse = new Analyse();

			Mandantenstamm mandant = new Mandantenstamm();

			// Only the manual mode runs the analysis check; any other ErkennungArt value treats
			// the path as valid.
			if (ErkennungArt == "manuell")
			{
				analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
			}
			else
			{
				mandant.Result = true;
			}

			// When the manual check left Result false and ErrorResult answers "OK", the client
			// returns at once with an empty Mandantennummer; any other answer falls through to the
			// single Add at the end.
			if (!mandant.Result)
			{
				if (analyse.ErrorResult(ProviderName).ToString() == "OK")
				{
					mandant.Mandantennummer = String.Empty;
					listeReturn.Add(mandant);
					return listeReturn;
				}
			}
			else
			{
				var listeFilesAnzahl = new List<string>();
				// More than one index.xml under the folder means several exports; the client is
				// then returned with Result false and an empty number instead of picking one of
				// them.
				listeFilesAnzahl = Directory
					.EnumerateFiles(path: PathZeitraum, searchPattern: "index.xml".ToLower(), searchOption: SearchOption.AllDirectories)
					.ToList();
				if (listeFilesAnzahl.Count > 1)
				{
					mandant.Error_AnzahlJahre_Result(listeFilesAnzahl.Count, this.NameDerKlasse.Split('.').Last()).ToString();
					listeFilesAnzahl.Clear();
					mandant.Mandantennummer = String.Empty;
					mandant.Result = false;
					listeReturn.Add(mandant);
					return listeReturn;
				}

				// The new Faktoren replaces only the local parameter, so the caller's object is
				// not changed; only Path_Import is set on it here.
				faktoren = new Faktoren();
				ThirdPartyProvidersImport TP_Import = new ThirdPartyProvidersImport();
				faktoren.Path_Import = PathZeitraum;

				foreach (var file in Directory.EnumerateFiles(path: PathZeitraum, searchPattern: "index.xml".ToLower(), searchOption: SearchOption.AllDirectories))
				{
					fi = new FileInfo(file);
					string dieserOrdner = fi.Directory.Name;
					List<string> SSK_Infos = new List<string>();
					XmlDocument mandantenXML = new XmlDocument();
					mandantenXML.Load(fi.FullName);
					// Each DataSupplier element supplies name and location; with several elements
					// the last one wins, since each overwrites the same fields.
					XmlNodeList nodes = mandantenXML.DocumentElement.GetElementsByTagName("DataSupplier");
					for (int i = 0; i < nodes.Count; i++)
					{
						// Removing every "/" turns closing tags into copies of the opening tags,
						// so "<Name>A<Name><Location>B<Location>" splits into "", "A", "", "B",
						// putting name and location at positions 1 and 3; slashes inside the
						// values are lost too.
						SSK_Infos.Add(nodes[i].InnerXml.Replace("/", ""));
					}

					for (int i = 0; i < SSK_Infos.Count; i++)
					{
						string[] sskInfos = SSK_Infos[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
						// InnerXml keeps "&" escaped as "&amp;", which is written out as "und".
						var name1 = sskInfos[1].Replace("&amp;", "und");
						var Ort = sskInfos[3];
						mandant.Name1 = name1;
						mandant.Kurzbezeichnung = name1;
						mandant.Ort = Ort;
						// PathOriginalFibu points at the folder holding index.xml, not at
						// PathZeitraum, which may be higher up.
						mandant.PathOriginalFibu = fi.DirectoryName;
						mandant.Provider = this.NameDerKlasse.Split('.').Last();
						mandant.Result = true;
					}
				}

				// Any failure in this block, such as a row with fewer than three fields or a
				// non-numeric account, is swallowed and ends the block, so SkrParameter and the
				// length fields may not be set.
				try
				{
					List<string> listeFilesA = new List<string>();
					List<string> listeFilesB = new List<string>();
					string skrKlasse = String.Empty;
					string konto = String.Empty;
					string konto_6 = String.Empty;
					string konto_5 = String.Empty;
					string konto_4 = String.Empty;
					string konto_3 = String.Empty;
					string konto_2 = String.Empty;
					listeFilesA = Directory
								.EnumerateFiles(path: PathZeitraum, searchPattern: "ssk100.csv".ToLower(), searchOption: SearchOption.AllDirectories)
								.ToList();
					if (listeFilesA.Count > 0)
					{
						// Only the first ssk100.csv found is read; column 0 holds the account
						// number and column 2 the class text, both with quotes stripped.
						listeFilesB = File.ReadAllLines(listeFilesA[0], encoding).ToList();
						for (int i = 0; i < listeFilesB.Count; i++)
						{
							string[] dataType = listeFilesB[i].Split(';');
							// The first row whose class text is "forderungen inland" gives konto;
							// the Int64 round trip drops leading zeros, e.g. "0001400" becomes
							// "1400".
							var kontoKlasse = dataType.ElementAt(2).Replace("\"", String.Empty).ToLower();
							if (kontoKlasse.Equals("forderungen inland"))
							{
								konto = dataType.ElementAt(0).Replace("\"", String.Empty);
								konto = Convert.ToString(Convert.ToInt64(konto));
								break;
							}
						}
						// A second pass does the same for "verbindlichkeiten inland" into konto_2;
						// skrKlasse and the other konto_ values stay empty.
						for (int i = 0; i < listeFilesB.Count; i++)
						{
							string[] dataType = listeFilesB[i].Split(';');
							var kontoKlasse = dataType.ElementAt(2).Replace("\"", String.Empty).ToLower();
							if (kontoKlasse.Equals("verbindlichkeiten inland"))
							{
								konto_2 = dataType.ElementAt(0).Replace("\"", String.Empty);
								konto_2 = Convert.ToString(Convert.ToInt64(konto_2));
								break;
							}
						}
						mandant.SkrParameter(mandant, skrKlasse, konto, konto_6, konto_5, konto_4, konto_3, konto_2);
						if (!String.IsNullOrEmpty(mandant.LaengeSachkonten))
						{
							// Personal accounts are taken as one digit longer than ledger
							// accounts, e.g. a ledger length of "4" gives "5".
							mandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandant.LaengeSachkonten) + 1);
							mandant.Art_Laenge_Sachkonten = "ermittelt";
							mandant.Art_Laenge_Personenkonten = "Sachkonten +1";
						}

					}
					listeFilesA.Clear();
					listeFilesB.Clear();
				}
				catch (Exception)
				{
				}




				// If a dtb_mandant2.csv exists below the folder, it is handed to
				// MandantenstammGespeichert last, after all values found above.
				List<string> listeFiles = new List<string>();
				listeFiles = Directory
				.EnumerateFiles(path: PathZeitraum, searchPattern: "dtb_mandant2.csv", searchOption: SearchOption.AllDirectories)
				.ToList();
				if (listeFiles.Count > 0)
				{
					mandant.MandantenstammGespeichert(mandant, listeFiles);
				}
			}
			listeReturn.Add(mandant);
			return listeReturn;
		}


		/// <summary>
		/// Runs in fixed order: locate files, build column maps, register skip accounts, then read
		/// accounts and postings into thirdPartyProvidersImport.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo fi;
			string path_Sachkonten = string.Empty;
			string path_Buchungen = string.Empty;

			// With several matching files the last one enumerated wins, and a name containing both
			// "ssk" and "bfi" counts only as the account file; a file is kept only when its Chk_
			// flag is set.
			foreach (var file in Directory.EnumerateFiles(path: faktoren.Path_Import, searchPattern: "*.csv".ToLower(), searchOption: SearchOption.AllDirectories))
			{
				fi = new FileInfo(file);
				string lower_FileName = fi.Name.ToLower();
				if (lower_FileName.Contains("ssk"))
				{
					if (faktoren.Chk_Sachkonten)
					{
						path_Sachkonten = fi.FullName;
					}
				}
				else if (lower_FileName.Contains("bfi"))
				{
					if (faktoren.Chk_Buchungen)
					{
						path_Buchungen = fi.FullName;
					}
				}
			}

			// Recreates the column dictionaries that Sachkontenstamm and Buchungen look up;
			// without a usable index.xml both stay empty and nothing is read.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
			if (thirdPartyProvidersImport.Dict_Sachkonten.Count == 0 && thirdPartyProvidersImport.Dict_Buchungen.Count == 0)
			{
				return;
			}
			#region sv
			// Scale factor 10^(length-4) that widens four-digit base numbers to the old ledger
			// length, e.g. length 6 gives 100, so 1210 becomes 121000; a length outside 4 to 15
			// leaves it 0 and every key becomes "0".
			long faktorAltSkrLaenge = 0;

			if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
			{
				faktorAltSkrLaenge = 1;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
			{
				faktorAltSkrLaenge = 10;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
			{
				faktorAltSkrLaenge = 100;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
			{
				faktorAltSkrLaenge = 1000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
			{
				faktorAltSkrLaenge = 10000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
			{
				faktorAltSkrLaenge = 100000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
			{
				faktorAltSkrLaenge = 1000000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
			{
				faktorAltSkrLaenge = 10000000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
			{
				faktorAltSkrLaenge = 100000000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
			{
				faktorAltSkrLaenge = 1000000000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
			{
				faktorAltSkrLaenge = 10000000000;
			}
			else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
			{
				faktorAltSkrLaenge = 100000000000;
			}
			// Each scaled AltSv account is registered in dictSkipkonten; ContainsKey guards each
			// Add because Dictionary.Add throws on an existing key, which happens when two
			// settings share a number or the factor is 0.
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * faktorAltSkrLaenge), 0);
			}

			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * faktorAltSkrLaenge))) { 
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * faktorAltSkrLaenge), 0);
			}



			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * faktorAltSkrLaenge), 0);
			}
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * faktorAltSkrLaenge), 0);
			}
			// The fixed number 1210 is scaled and registered the same way as the configured
			// accounts.
			if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1210 * faktorAltSkrLaenge)))
			{
				kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1210 * faktorAltSkrLaenge), 0);
			}
			#endregion
			// Each part runs only when its file was found and selected.
			if (!String.IsNullOrEmpty(path_Sachkonten))
			{
				Sachkontenstamm(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}

			if (!string.IsNullOrEmpty(path_Buchungen))
			{
				Buchungen(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}

		}

		/// <summary>
		/// Builds name-to-position maps for the ssk and bfi tables from index.xml, so rows are read
		/// by field name whatever the column order.
		/// </summary>
		private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
		{
			thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
			string indexXml = "index.xml";
			List<string> listeFiles = new List<string>();
			listeFiles = Directory
			.EnumerateFiles(path: faktoren.Path_Import, searchPattern: indexXml.ToLower(), searchOption: SearchOption.AllDirectories)
			.ToList();
			if (listeFiles.Count > 0)
			{
				// Only the first index.xml is used; the DirectoryInfo wraps that file's path, and
				// FullName is simply its full path.
				DirectoryInfo Path_Import = new DirectoryInfo(listeFiles.First());
				if (File.Exists(Path.Combine(Path_Import.FullName)))
				{
					XmlDocument readXML = new XmlDocument();
					try
					{
						readXML.Load(Path.Combine(Path_Import.FullName));
						foreach (XmlNode node in readXML.DocumentElement.SelectNodes("//Media//Table"))
						{
							// Tables whose URL starts with "ssk" fill Dict_Sachkonten, those
							// starting with "bfi" fill Dict_Buchungen; other tables are ignored.
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("ssk"))
							{
								XmlNode Felder = node.SelectSingleNode("VariableLength");
								try
								{
									// Positions count only children that have a Name element: a
									// child without one is skipped before i++ and takes no
									// position, while a repeated name keeps its first position but
									// still advances i.
									int i = 0;
									foreach (XmlNode felder_node in Felder.ChildNodes)
									{
										Datenfeld Datenfeld = new Datenfeld();
										try
										{
											Datenfeld.Feld = felder_node.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(Datenfeld.Feld))
										{
											thirdPartyProvidersImport.Dict_Sachkonten.Add(Datenfeld.Feld, i);
										}
										i++;
									}
								}
								catch (Exception)
								{
									// A table with no VariableLength throws on Felder.ChildNodes
									// and is skipped.
									continue;
								}
							}
							if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("bfi"))
							{
								XmlNode Felder = node.SelectSingleNode("VariableLength");
								try
								{
									var i = 0;
									foreach (XmlNode felder_node in Felder.ChildNodes)
									{
										Datenfeld Datenfeld = new Datenfeld();
										try
										{
											Datenfeld.Feld = felder_node.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(Datenfeld.Feld))
										{
											thirdPartyProvidersImport.Dict_Buchungen.Add(Datenfeld.Feld, i);
										}
										i++;
									}
								}
								catch (Exception)
								{
								}
							}
						}
					}
					catch (System.Exception e)
					{
						// Load or lookup failures end the scan with a message and clear both
						// maps, so DatenEinlesen stops without reading any rows.
						thirdPartyProvidersImport.Dict_Sachkonten.Clear();
						thirdPartyProvidersImport.Dict_Buchungen.Clear();
						System.Windows.Forms.MessageBox.Show($"{e.Message}{Environment.NewLine}{Environment.NewLine}Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.{Environment.NewLine}{Environment.NewLine}Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
				else
				{
					System.Windows.Forms.MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				listeFiles.Clear();
			}
		}

		/// <summary>
		/// Reads the account file row by row into ListeStammSachkonten; each row is dropped
		/// silently, listed as rejected, kept, or split into main account and sub-account.
		/// </summary>
		private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> DataTypes = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
			var count = 0;

			// Skip columum titles
			foreach (var dataType in DataTypes.Skip(1))
			{
				Sachkonto sk = new Sachkonto();
				Unterkonto u = new Unterkonto();
				// count is the 1-based data row number after the header and is passed to
				// ErrorResult.
				count++;
				try
				{
					sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					sk.MANDANT = faktoren.Mandant_Nummer_Neu;

					int index = 0;
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NRKTO", out index))
					{
						// The double round trip normalises the number, e.g. "0004400" becomes
						// "4400".
						sk.AltKonto = dataType[index].Replace("\"", "");
						double altKonto;
						if (double.TryParse(sk.AltKonto, out altKonto))
						{
							sk.AltKonto = altKonto.ToString();
						}

						// A non-numeric converted number is listed as rejected only when
						// KrWechselAktiv is false and dropped silently otherwise; a result of "0"
						// is always dropped.
						sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto, faktoren.KrWechselAktiv);
						double konto;
						if (!double.TryParse(sk.KONTO, out konto))
						{

							if (!faktoren.KrWechselAktiv)
							{
								sk.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
								continue;
							}
							if (faktoren.KrWechselAktiv)
							{
								continue;
							}

						}
						if (sk.KONTO == "0")
						{
							continue;
						}
					}
					else
					{
						continue;
					}
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZ", out index))
					{
						// The same text becomes both the short and the long name.
						sk.KURZBEZ = dataType[index].Replace("\"", "");
						sk.BEZEICHNUNG = dataType[index].Replace("\"", "");
					}

					// A converted number with a dot, e.g. "1200.5", is split: "1200" stays the
					// account and "5" goes with the description to UnterkontoSachkontoErmitteln,
					// after which the main account's names are blanked.
					string[] array = sk.KONTO.Split('.');

					if (array.Length > 1)
					{
						sk.KONTO = array[0];
						u.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, array[1], sk.BEZEICHNUNG, array[0]);
						sk.KURZBEZ = "";
						sk.BEZEICHNUNG = "";
					}

					double double_Konto;
					// Only numeric account numbers reach Sachkonto_Nummern_Erweitern and the
					// result list, marked with TypKonto "S".
					if (double.TryParse(sk.KONTO, out double_Konto))// nur Nummern zulassen
					{
						sk.Sachkonto_Nummern_Erweitern(sk, faktoren);
					}
					else
					{
						if (!faktoren.KrWechselAktiv)
						{
							sk.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
						}
						continue;
					}
					sk.TypKonto = "S";
					thirdPartyProvidersImport.ListeStammSachkonten.Add(sk);
				}
				catch (Exception ea)
				{
					// "OK" from ErrorResult skips the faulty row; anything else ends reading and
					// also skips the sort below.
					if (sk.ErrorResult(ea, count).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			DataTypes.Clear();

			try
			{
				// Sorts numerically by KONTO; if any KONTO is not a whole number the exception is
				// swallowed and the list keeps file order.
				thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			}
			catch (System.Exception)
			{
			}
		}
		/// <summary>
		/// Reads the posting file; each kept row becomes one Buchung with target account, a booking
		/// date from the period, a signed amount and a contra account of clearing or carry-forward
		/// type.
		/// </summary>
		private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<Buchung> ListeBuchung = new List<Buchung>();
			List<string[]> dataTypes = Faktoren.PrepareData_LF(path, new string[] { ";" }, encoding);
			var count = 0;
			// Skip Columnum titles
			foreach (var dataType in dataTypes.Skip(1))
			{
				Buchung b = new Buchung();
				Unterkonto u = new Unterkonto();
				count++;
				try
				{

					b.MANDANT = faktoren.Mandant_Nummer_Neu;

					int index = 0;
					// KTOART values 1 and 2 put "1" or "7" in front of the number, e.g. type 2
					// with account "4711" gives "74711", before it is normalised.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOART", out index))
					{
						b.TypKonto = dataType[index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out index))
					{
						b.AltKonto = dataType[index].Replace("\"", "");
						if (b.TypKonto == "1")
						{
							b.AltKonto = "1" + b.AltKonto;
						}
						if (b.TypKonto == "2")
						{
							b.AltKonto = "7" + b.AltKonto;
						}
						double AltKonto;
						if (double.TryParse(b.AltKonto, out AltKonto))
						{
							b.AltKonto = AltKonto.ToString();
						}

						// Rows whose account SkipKonto_Check reports are dropped before any
						// conversion; numeric numbers are checked in Int64 form.
						bool skip = false;
						double double_Konto;
						if (double.TryParse(b.AltKonto, out double_Konto))
						{
							skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(b.AltKonto).ToString());
						}
						else
						{
							skip = kontenrahmen_Alt.SkipKonto_Check(b.AltKonto);
						}

						if (skip)
						{
							continue;
						}

						// Ermitteln_Konto sets the target account; a posting it marks Abgelehnt
						// goes to the static hint list instead of ListeBuchung.
						b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, u).ToString();
						if (b.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
							continue;
						}
					}
					else
					{
						continue;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGKTOART", out index))
					{
						b.TypGegenkonto = dataType[index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NRGEGKTO", out index))
					{
						b.AltGegenkonto = dataType[index].Replace("\"", "");

						// "div" in any case is replaced by the clearing account, and the type
						// prefix is still applied afterwards.
						if (b.AltGegenkonto.ToLower().Equals("div"))
						{
							b.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						}
						if (b.TypGegenkonto == "1")
						{
							b.AltGegenkonto = "1" + b.AltGegenkonto;
						}
						if (b.TypGegenkonto == "2")
						{
							b.AltGegenkonto = "7" + b.AltGegenkonto;
						}
						double AltGegenkonto;
						if (double.TryParse(b.AltGegenkonto, out AltGegenkonto))
						{
							b.AltGegenkonto = AltGegenkonto.ToString();
						}
						// The exported contra number and its conversion are kept in the free
						// fields, because GEGENKONTO is overwritten below.
						b.BU_FREIESFELD1 = b.AltGegenkonto;
						b.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(b.AltGegenkonto, faktoren.KrWechselAktiv);
					}



					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHNR", out index))
					{
						b.Buchungssatznummer = dataType[index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NRPERIODE", out index))
					{
						// The period number becomes a date through Faktoren.BuchungsMonat; the
						// short-date string is parsed back with the same culture to get calendar
						// month and year.
						b.WjMonat = Convert.ToInt32(dataType[index].Replace("\"", string.Empty));
						b.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(b.WjMonat)).ToShortDateString();
						b.KaldenderJahrMonat = System.DateTime.Parse(b.BUCHUNGSDATUMTAG).Month.ToString();
						b.KaldenderJahrJahr = System.DateTime.Parse(b.BUCHUNGSDATUMTAG).Year.ToString();
					}
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGDAT", out index))
					{
						// Convert.ToDateTime uses the current culture; a value it cannot read
						// throws and sends the row to ErrorResult.
						b.BELEGDATUM = dataType[index].Replace("\"", "");
						b.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(b.BELEGDATUM), faktoren);
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGNR", out index))
					{
						b.BELEGNR = dataType[index].Replace("\"", "");
					}

					// SOLLHABEN "2" negates the amount; negative amounts go to BetragHaben and
					// others to BetragSoll, e.g. 150 with "2" gives BetragHaben -150.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLLHABEN", out index))
					{
						b.BetragVorzeichen = dataType[index].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out index))
					{
						b.BETRAG = Convert.ToDouble(dataType[index].Replace("\"", ""));
						if (b.BetragVorzeichen == "2")
						{
							b.BETRAG = b.BETRAG * (-1);
						}
						if (b.BETRAG < 0)
						{
							b.BetragHaben = b.BETRAG;
						}
						else
						{
							b.BetragSoll = b.BETRAG;
						}
					}
					// Rows with a zero amount are dropped.
					if (b.BETRAG == 0)
					{
						continue;//Buchungen ohne Betrag
					}
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out index))
					{
						// Semicolons in the text are replaced with "-", so the text holds no field
						// separator.
						b.BUCHUNGSTEXT = dataType[index].Replace("\"", "").Replace(";", "-");
					}

					b.SortNumber = $"{b.Buchungssatznummer}";
					// Carry-forward check, tried in the order ledger, debtor, creditor: a
					// converted account or converted contra number equal to a Neu_Skr_Sv account
					// sets BUCHUNGSSL "7", copies the amount to BetragSaldovortrag and books
					// against that account; all others get "4" and the clearing account. A
					// non-numeric number throws here and goes to ErrorResult.
					if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(b.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Sach)
					{
						b.BUCHUNGSSL = "7";
						b.BetragSaldovortrag = b.BETRAG;
						b.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
					}
					else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(b.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Deb)
					{
						b.BUCHUNGSSL = "7";
						b.BetragSaldovortrag = b.BETRAG;
						b.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
					}
					else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(b.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Kred)
					{
						b.BUCHUNGSSL = "7";
						b.BetragSaldovortrag = b.BETRAG;
						b.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
					}
					else
					{
						b.BUCHUNGSSL = "4";
						b.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}

					thirdPartyProvidersImport.ListeBuchung.Add(b);

				}
				catch (Exception ex)
				{
					// "OK" skips the faulty row; anything else stops reading, and postings already
					// added stay in ListeBuchung.
					if (b.ErrorResult(ex, count).ToString() == "OK")
					{
						continue;
					}
					return;

				}

			}
			dataTypes.Clear();
		}
	}
}
