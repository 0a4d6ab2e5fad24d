/*
 * Reads a tax-audit export made of index.xml and semicolon-separated CSV files and turns it into
 * company master data, account masters, postings and balance lists for the converter. CanConvert
 * and SetControls decide whether the provider is offered. MandantenstammAusWirtschaftsjahr derives
 * the fiscal year from index.xml and the company fields from fdgobd.csv. DatenEinlesen then picks
 * the CSV files and runs one parser per file, and every parser finds its columns through
 * name-to-position tables that DatenfelderErmitteln builds first. Two instance dictionaries carry
 * state between parsers: consolidation groups feed the person masters, and master labels feed the
 * balance lists.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	/// <summary>
	/// Provider for AS/400 exports in the tax-audit format. Fields are located by the column names
	/// in index.xml, not by fixed position, except where noted below.
	/// </summary>
	class Kaps2 : IThirdPartyProvider
	{
		/// <summary>
		/// Windows-1252 is used for every CSV read by this class.
		/// </summary>
		public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
		/// <summary>
		/// Maps a source account, such as "D123" or "K45", to its consolidation account, as read
		/// from the consolidation-account file.
		/// </summary>
		Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        #region Interface Variablen


        /// <summary>
        /// Reported as a fixed value. It matches how the posting parsers below work: every imported
        /// posting is booked against faktoren.Neu_Skr_VerrechnungsKonto rather than against its own
        /// contra account.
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

        /// <summary>
        /// Controlling and tax-key handling are reported as unavailable, and this class fills no
        /// such fields. The tax column BU_USTP only goes into free field 3 of each posting.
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
		/// Each chk_ pair gives one import area a fixed Enabled state and a fixed Checked state.
		/// Fixed assets and open-item lists are reported as off, and this class has no parser for
		/// either of them.
		/// </summary>
		public bool chk_Anlagenbuchhaltung_Enabled
		{
			get { return false; }
		}
		public bool chk_Anlagenbuchhaltung_Checked
		{
			get { return false; }
		}
		/// <summary>
		/// Postings are on by default. DatenEinlesen gates all three posting files, fdkde, fdkkr
		/// and fdksa, on the single flag faktoren.Chk_Buchungen.
		/// </summary>
		public bool chk_Buchungen_Enabled
		{
			get { return true; }
		}
		public bool chk_Buchungen_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Debtor masters are on. fdkdekp.csv is taken only when faktoren.Chk_Debitoren is set.
		/// </summary>
		public bool chk_Debitoren_Enabled
		{
			get { return true; }
		}
		public bool chk_Debitoren_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Reported as both enabled and checked. DatenEinlesen does not read a matching flag of its
		/// own; the individual areas decide which files are read.
		/// </summary>
		public bool chk_Finanzbuchhaltung_Enabled
		{
			get { return true; }
		}
		public bool chk_Finanzbuchhaltung_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Creditor masters are on. fdkkrkp.csv is taken only when faktoren.Chk_Kreditoren is set.
		/// </summary>
		public bool chk_Kreditoren_Enabled
		{
			get { return true; }
		}
		public bool chk_Kreditoren_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// The company area is reported as checked but not enabled. Company data is read by
		/// MandantenstammAusWirtschaftsjahr rather than by DatenEinlesen.
		/// </summary>
		public bool chk_Mandant_Enabled
		{
			get { return false; }
		}
		public bool chk_Mandant_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Open-item lists are reported as neither enabled nor checked, and no open-item file is
		/// matched in DatenEinlesen.
		/// </summary>
		public bool chk_OpListen_Enabled
		{
			get { return false; }
		}
		public bool chk_OpListen_Checked
		{
			get { return false; }
		}
		/// <summary>
		/// Ledger masters are on. fdksakp.csv is taken only when faktoren.Chk_Sachkonten is set.
		/// </summary>
		public bool chk_Sachkonten_Enabled
		{
			get { return true; }
		}
		public bool chk_Sachkonten_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Balance lists are on. The three balance files fdksas, fdkdes and fdkkrs are gated
		/// together by faktoren.Chk_Saldenlisten.
		/// </summary>
		public bool chk_SaldenListen_Enabled
		{
			get { return true; }
		}
		public bool chk_SaldenListen_Checked
		{
			get { return true; }
		}
		/// <summary>
		/// Reported as off; no document files are handled anywhere in this class.
		/// </summary>
		public bool Dokumente_Aufbereiten
		{
			get { return false; }
		}
		/// <summary>
		/// Free fields are reported as used. Each posting stores the raw contra account, its
		/// converted form and the BU_USTP value in BU_FREIESFELD1 to 3.
		/// </summary>
		public bool FreieFelder
		{
			get { return true; }
		}
		/// <summary>
		/// Reported as on. Ledger postings and the ledger opening-balance postings both consult
		/// kontenrahmen_Alt.SkipKonto_Check before they are kept.
		/// </summary>
		public bool skipKonten_Standard
		{
			get { return true; }
		}
		/// <summary>
		/// All prefix options are off and both prefix values are 0. Person accounts get their "D"
		/// or "K" marker inside this class instead, before any chart conversion.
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
		/// Returns the type's full name through ToString, since the class does not override it.
		/// Callers take the part after the last dot, which gives "Kaps2" as the provider label.
		/// </summary>
		public string NameDerKlasse {
			get {
				return this.ToString();
			}
		}
		/// <summary>
		/// Maps a target account number to its short label. It is filled by the master imports and
		/// read by the balance lists.
		/// </summary>
		Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
		#endregion
		/// <summary>
		/// Offers this provider only when the given list holds fdjbu.csv, fdksakp.csv and
		/// index.xml. An empty list returns false. The files are not opened; only their names are
		/// examined.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string fdjbu_csv = "fdjbu.csv";
			string fdksakp_csv = "fdksakp.csv";
			string index_xml = "index.xml";

			bool fdjbuResult = false;
			bool fdksakpResult = false;
			bool indexResult = false;
			foreach (var item in FremdanbieterInfos)
			{
				// Only Name is compared, so the directory part of each path plays no role and the
				// three files may come from different folders.
				FileInfo fi = new FileInfo(item);
				if (fi.Name.ToLower().Equals(fdjbu_csv))
				{
					fdjbuResult = true;
				}
				if (fi.Name.ToLower().Equals(fdksakp_csv))
				{
					fdksakpResult = true;
				}
				if (fi.Name.ToLower().Equals(index_xml))
				{
					indexResult = true;
				}
			}
			// All three files must be present for this provider to be offered. The names are
			// compared case-insensitively on the file name only.
			return fdjbuResult & fdksakpResult & indexResult;
		}
		/// <summary>
		/// Lists the provider names this class handles. SetControls compares against this single
		/// entry.
		/// </summary>
		public List<string> EmbeddedProvider()
		{
			List<string> list_Help = new List<string>() { "AS400-Kaps2" };
			return list_Help;
		}
		/// <summary>
		/// Returns true when ProviderName equals one of the embedded names. The comparison is exact
		/// and case-sensitive, so "as400-kaps2" does not match.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool result = false;
			foreach (var item in EmbeddedProvider())
			{
				if (item == ProviderName) { result = true; break; }
			}
			return result;
		}

        /// <summary>
        /// Builds the company record for one period folder and returns it as a one-element list;
        /// each return path adds the same mandant object exactly once. The steps run in order:
        /// provider check, fiscal year from index.xml, company fields from fdgobd.csv, cash and
        /// software accounts from fdksakp.csv, then MandantenstammGespeichert when dtb_mandant2.csv
        /// exists. Failures inside the later steps are shown or swallowed, and the partly filled
        /// record is still returned.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
			// Analyse supplies the manual provider check and the error dialog used when that check
			// fails.
			Analyse work = new Analyse();
			List<Mandantenstamm> LResult = new List<Mandantenstamm>();
			FileInfo fi;
			List<string> Dirs_Zeitraum = new List<string>();
			Mandantenstamm mandant = new Mandantenstamm();
			List<string> wj_Search = new List<string>();
			List<string> Ja_Search = new List<string>();
			List<int> WjOld = new List<int>();
			List<int> WjNew = new List<int>();
			List<int> res_unwichtig = new List<int>();
			// In manual mode the provider check sets Result. Otherwise detection is assumed to
			// have succeeded.
			if (ErkennungArt == "manuell")
            {
				// The manual check receives mandant and writes into it; the branch below reads
				// mandant.Result right after this call.
				work.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
			}
			else
            {
				mandant.Result = true;
			}			
			if (mandant.Result == false)
			{
				// On failure, an empty company number is returned only when the error dialog is
				// answered with OK. Any other answer falls through and adds the same object again
				// at the end.
				if (work.ErrorResult(ProviderName).ToString() == "OK")
				{
					mandant.Mandantennummer = string.Empty;
					LResult.Add(mandant);
					return LResult;
				}				
			}
			else
            {
				List<string> fds = new List<string>();
				// The search pattern is written in lowercase but is matched case-insensitively on
				// Windows. More than one fdgobd.csv means several years are present, which is
				// reported as an error.
				fds = Directory.EnumerateFiles(PathZeitraum, "FDGOBD.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
				// Zero matches does not stop here. The index.xml step and the company step below
				// then run without any company file, and the company fields stay unset.
				if (fds.Count > 1)
                {
					// The number of years found and the short provider name go to the error
					// method. The record is then marked failed with an empty company number and
					// returned at once, so no further file is read.
					mandant.Error_AnzahlJahre_Result(fds.Count, NameDerKlasse.Split('.').Last()).ToString();
					fds.Clear();
					mandant.Mandantennummer = string.Empty;
					mandant.Result = false;
					LResult.Add(mandant);
					return LResult;
				}				
				try
				{
					// Every index.xml below the folder is processed in turn, and each one
					// overwrites the fiscal-year fields, so with several files the last one
					// enumerated decides.
					foreach (var item in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
					{
						List<string> list_file_xml_urls = new List<string>();

						fi = new FileInfo(item);
						// PathOriginalFibu points to the index directory for now; the fdgobd.csv
						// step below overwrites it with that file's directory.
						mandant.PathOriginalFibu = fi.DirectoryName;

						// The first load only gathers the URL texts. If it fails, the list stays
						// empty, the matching loop below finds nothing, and the [0] access later
						// throws into the outer catch.
						System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();
                        try
                        {
							xmldoc.Load(fi.FullName);
							System.Xml.XmlNodeList HWErfasser = xmldoc.DocumentElement.GetElementsByTagName("URL");
							for (int i = 0; i <= HWErfasser.Count - 1; i++)
							{
								list_file_xml_urls.Add(HWErfasser[i].InnerXml);
							}
							// URLs are sorted so that the fiscal year is always taken from the
							// alphabetically first file entry that has a validity range.
							list_file_xml_urls = list_file_xml_urls.OrderBy(q => q).ToList();
						}
						catch (Exception ex)
                        {

                        }

						Zeitraum ir_Zeitraum = new Zeitraum();
						List<Zeitraum> list_Zeitraeume = new List<Zeitraum>();
						// The document is loaded a second time outside the inner try, so an
						// unreadable index.xml throws here and ends the whole fiscal-year step in
						// the outer catch with a message box.
						System.Xml.XmlDocument xmldoc2 = new System.Xml.XmlDocument();
						xmldoc2.Load(fi.FullName);
						// Selects every Table element below Media at any depth. Each Table
						// describes one exported file through its URL and Validity children.
						System.Xml.XmlNodeList HWMedia = xmldoc2.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
							// For each sorted URL the matching Table is searched, so the order of
							// list_Zeitraeume follows the sorted URLs, not the order of the tables
							// in the XML.
							for (int u = 0; u < list_file_xml_urls.Count; u++)
							{
								foreach (System.Xml.XmlNode nodeHWMedia in HWMedia)
								{
									if ((nodeHWMedia.SelectSingleNode("URL").InnerText ?? "") == (list_file_xml_urls[u] ?? ""))
									{
										// A Table without Validity yields null here, and the
										// ChildNodes access then throws into the catch just below,
										// so that table adds no period.
										System.Xml.XmlNode nodeValidity = nodeHWMedia.SelectSingleNode("Validity");
										try
										{
											foreach (System.Xml.XmlNode nodeValidityChild in nodeValidity.ChildNodes)
											{
												ir_Zeitraum = new Zeitraum();
												ir_Zeitraum.Datei = list_file_xml_urls[u];
												try
												{
													// SelectSingleNode returns null for a child without
													// From or To, and the InnerText access then throws,
													// which sends control to the continue.
													ir_Zeitraum.Anfang = nodeValidityChild.SelectSingleNode("From").InnerText;
													ir_Zeitraum.Ende = nodeValidityChild.SelectSingleNode("To").InnerText;
												}
												catch (Exception)
												{
													continue;
												}												
												list_Zeitraeume.Add(ir_Zeitraum);
												// Only the first usable From/To child of a Validity
												// node is kept. Children without both values are
												// skipped.
												break;
											}
										}
										catch (Exception)
										{
										}
									}
								}
							}
						}
						catch (Exception)
                        {
                        }
						// Turns the first collected period into "From;To" text so that the split
						// below yields the start at [0] and the end at [1].
						List<string> list_ZeitraeumeString = new List<string>();
						foreach (var item2 in list_Zeitraeume)
						{
							list_ZeitraeumeString.Add(item2.Anfang + ";" + item2.Ende);
							// Only the first period found is used. If none was found, the [0]
							// access below throws, and the outer catch reports it.
							break;
						}
						List<string> list_ir_Zeitraum = new List<string>();
						list_ir_Zeitraum = list_ZeitraeumeString[0].Split(';').ToList();
						// Only the first pattern is day-first; the others are month-first with a
						// time part. With the de-DE culture each "/" in a pattern stands for the
						// culture's date separator, a dot.
						string[] formats = {
						"dd/MM/yyyy",
						"M/d/yyyy h:mm tt",
						"MM/dd/yyyy hh:mm:ss",
						"M/d/yyyy h:mm:ss",
						"M/d/yyyy hh:mm tt",
						"M/d/yyyy hh tt",
						"M/d/yyyy h:mm",
						"M/d/yyyy h:mm",
						"MM/dd/yyyy hh:mm",
						"M/dd/yyyy hh:mm"};
						// In de-DE the pattern "dd/MM/yyyy" also accepts dots, so "01.01.2023" is
						// split at fixed positions. Any other value is read as yyyyMMdd, for
						// example "20230101" gives 01.01.2023.
						if (DateTime.TryParseExact(list_ir_Zeitraum[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime dateResult))
						{
							// Only the start value is tested with TryParseExact; the end value is
							// cut at the same offsets. Jahr follows the start year, so a fiscal
							// year from 01.07.2023 to 30.06.2024 is filed under 2023.
							mandant.WjBeginn = list_ir_Zeitraum[0];
							mandant.WjBeginnTag = list_ir_Zeitraum[0].Substring(0, 2);
							mandant.WjBeginnMonat = list_ir_Zeitraum[0].Substring(3, 2);
							mandant.WjBeginnJahr = list_ir_Zeitraum[0].Substring(6, 4);
							mandant.Jahr = mandant.WjBeginnJahr;
							mandant.WjEnde = list_ir_Zeitraum[1];
							mandant.WjEndeTag = list_ir_Zeitraum[1].Substring(0, 2);
							mandant.WjEndeMonat = list_ir_Zeitraum[1].Substring(3, 2);
							mandant.WjEndeJahr = list_ir_Zeitraum[1].Substring(6, 4);
						}
						else
						{
							// Compact branch: "20230701" gives day "01", month "07", year "2023"
							// and WjBeginn "01.07.2023". A value shorter than eight characters
							// throws in Substring and ends in the outer catch.
							mandant.WjBeginnTag = list_ir_Zeitraum[0].Substring(6, 2);
							mandant.WjBeginnMonat = list_ir_Zeitraum[0].Substring(4, 2);
							mandant.WjBeginnJahr = list_ir_Zeitraum[0].Substring(0, 4);
							mandant.Jahr = mandant.WjBeginnJahr;
							mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
							mandant.WjEndeTag = list_ir_Zeitraum[1].Substring(6, 2);
							mandant.WjEndeMonat = list_ir_Zeitraum[1].Substring(4, 2);
							mandant.WjEndeJahr = list_ir_Zeitraum[1].Substring(0, 4);
							mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
						}
					}
				}
				catch (Exception ex)
				{
					// Any failure in the fiscal-year step, including a missing period, only shows
					// this notice. The company record keeps whatever fields were already set and
					// processing continues.
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				// At this point at most one fdgobd.csv exists, because more than one has already
				// returned above.
				foreach (string _sDir in Directory.EnumerateFiles(PathZeitraum, "FDGOBD.csv".ToLower(), System.IO.SearchOption.AllDirectories))
				{
					fi = new FileInfo(_sDir);													
					string fdgbd = fi.Name.ToLower();
					string EigenerPath = fi.FullName;
					try
					{						
						List<string> RowCheck = new List<string>();
						// The whole file is read with Windows-1252, and the loop starts at the
						// first row, so no header row is skipped.
						RowCheck = File.ReadAllLines(EigenerPath, encoding).ToList();
						// Every row overwrites the company data, so the last row of fdgobd.csv
						// wins.
						for (int i = 0; i <= RowCheck.Count - 1; i++)
						{
							// A plain Split on ";" is used without quote handling; quote
							// characters are removed from each field afterwards.
							string[] zeile = RowCheck[i].Split(';');
							mandant.Mandantennummer = zeile[0].Replace("\"", string.Empty);
							mandant.UstID = zeile[1].Replace("\"", string.Empty);
							// Slashes are removed from the tax number, so "12/345/67890" becomes
							// "1234567890".
							mandant.SteuerNummer = zeile[2].Replace("\"", string.Empty).Replace("/", string.Empty);
							// Field 6 fills both the name and the short name, and field 7 the
							// town; fields 3 to 5 are not read. A row with fewer than eight fields
							// throws into the notice below, keeping the values set so far.
							mandant.Name1 = zeile[6].Replace("\"", string.Empty);
							mandant.Kurzbezeichnung = zeile[6].Replace("\"", string.Empty);
							mandant.Ort = zeile[7].Replace("\"", string.Empty);
							mandant.PathOriginalFibu = fi.DirectoryName;
							// Provider is stored as the short class name, "Kaps2".
							mandant.Provider = NameDerKlasse.Split('.').Last();
						}
					}
					catch (Exception ex)
					{
						MessageBox.Show(ex.Message, "Hinweis Import Zeitraumdaten", MessageBoxButtons.OK, MessageBoxIcon.Stop);
					}
				}
				try
				{
					// SkrAktuell, MandantenNr, ZielWj, ZielWjOld and KassenKreditor are never
					// filled here and reach SkrParameter as empty strings.
					List<string> list_files = new List<string>();
					List<string> list_Rows = new List<string>();
					string SkrAktuell = string.Empty;
					string MandantenNr = string.Empty;
					string SoftWare = string.Empty;
					string ZielWj = string.Empty;
					string ZielWjOld = string.Empty;
					string KassenDebitor = string.Empty;
					string KassenKreditor = string.Empty;
					// Only the first fdksakp.csv found is read, even when several exist below the
					// folder.
					list_files = Directory.EnumerateFiles(PathZeitraum, "fdksakp.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
					if (list_files.Count > 0)
					{
						list_Rows = File.ReadAllLines(list_files[0], encoding).ToList();
						// The first two rows are skipped as headers. The first account whose
						// description starts with "kasse" becomes the cash debtor, and the Int64
						// round trip strips leading zeros.
						for (int i = 2; i < list_Rows.Count; i++)
						{
							// ElementAt(1) needs at least two fields. A shorter row throws into
							// the silent catch below, and SkrParameter is then not called for this
							// company.
							if (list_Rows[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
							{
								KassenDebitor = list_Rows[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
								if (long.TryParse(KassenDebitor, out long kassenNr)) { KassenDebitor = Convert.ToString(kassenNr); }
								break;
							}
						}

						for (int i = 2; i < list_Rows.Count; i++)
						{
							// The same scan looks for the first description starting with
							// "software". Leading zeros are again removed, for example "000123"
							// gives "123".
							if (list_Rows[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("software"))
							{
								SoftWare = list_Rows[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
								if (long.TryParse(SoftWare, out long softwareNr)) { SoftWare = Convert.ToString(softwareNr); }
								break;
							}
						}

						// KassenDebitor and SoftWare stay empty when no description starts with
						// the searched word; a non-numeric account number is passed on as it
						// stands.
						mandant.SkrParameter(mandant, SkrAktuell, MandantenNr, ZielWj, KassenDebitor, SoftWare, ZielWjOld, KassenKreditor);
					}
					list_files.Clear();
					list_Rows.Clear();
				}
                catch (Exception ex)
                {

                }
				// dtb_mandant2.csv is searched by exact name in all subfolders, and every match is
				// handed to MandantenstammGespeichert, not only the first.
				List<string> fd_Faktoren = new List<string>();
				fd_Faktoren = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
				if (fd_Faktoren.Count > 0)
				{
					mandant.MandantenstammGespeichert(mandant, fd_Faktoren);
				}				
			}
            // Reached on success and also when the error dialog above was answered with anything
            // but OK.
            LResult.Add(mandant);
			return LResult;
		}
		/// <summary>
		/// Imports every area of one period from faktoren.Path_Import into
		/// thirdPartyProvidersImport. It first maps file names to paths, then builds the column
		/// tables, then calls the parsers in a fixed order. A file that is missing, or whose area
		/// is unchecked, leaves its path empty, and its parser is not called.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo fi;
			string csvFileSchkPath = string.Empty;
			string csvFileVerd = string.Empty;
			string csvFileDebStamPath = string.Empty;
			string csvFileKreStamPath = string.Empty;
			string csvFileDebPath = string.Empty;
			string csvFileKrePath = string.Empty;
			string csvFileSachPath = string.Empty;
			string csvFileSvDeb = string.Empty;
			string csvFileSvKre = string.Empty;
			string csvFileSvSach = string.Empty;

			// All CSV files below the import folder are scanned at any depth.
			foreach (string _sDir in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
			{
				fi = new FileInfo(_sDir);
				// The lowercase name is compared with Equals for every file type except the
				// consolidation file, which matches any name containing "verdichtungskonten", such
				// as "Verdichtungskonten_2023.csv"; that file is read whatever the area settings.
				string fdgbd = fi.Name.ToLower();
				// Only the last file found for each name is kept when several directories hold the
				// same name. A file whose area is unchecked is ignored.
				if (fdgbd.Equals("fdksakp.csv")) { if (faktoren.Chk_Sachkonten) { csvFileSchkPath = fi.FullName; } }
				else if (fdgbd.Contains("verdichtungskonten")) { csvFileVerd = fi.FullName; }
				else if (fdgbd.Equals("fdkdekp.csv")) { if (faktoren.Chk_Debitoren) { csvFileDebStamPath = fi.FullName; } }
				else if (fdgbd.Equals("fdkkrkp.csv")) { if (faktoren.Chk_Kreditoren) { csvFileKreStamPath = fi.FullName; } }
				else if (fdgbd.Equals("fdkde.csv")) { if (faktoren.Chk_Buchungen) { csvFileDebPath = fi.FullName; } }
				else if (fdgbd.Equals("fdkkr.csv")) { if (faktoren.Chk_Buchungen) { csvFileKrePath = fi.FullName; } }
				else if (fdgbd.Equals("fdksa.csv")) { if (faktoren.Chk_Buchungen) { csvFileSachPath = fi.FullName; } }
				else if (fdgbd.Equals("fdksas.csv")) { if (faktoren.Chk_Saldenlisten) { csvFileSvDeb = fi.FullName; } }
				else if (fdgbd.Equals("fdkdes.csv")) { if (faktoren.Chk_Saldenlisten) { csvFileSvKre = fi.FullName; } }
				else if (fdgbd.Equals("fdkkrs.csv")) { if (faktoren.Chk_Saldenlisten) { csvFileSvSach = fi.FullName; } }
			}
			// DatenfelderErmitteln runs even when no CSV file was found, and it replaces all nine
			// column tables on the import object before any parser reads them.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
			// Order matters here. Field indexes must exist before any file is parsed,
			// consolidation groups before the person masters, and all masters before the balance
			// lists, because these read Dict_Beschriftungen.
			if (!string.IsNullOrEmpty(csvFileVerd)) { Verdichtungskonten(csvFileVerd); }
			// A master parser that stops early through its error dialog does not stop
			// DatenEinlesen; the next parser in the sequence still runs.
			if (!string.IsNullOrEmpty(csvFileDebStamPath)) { DebitorenStamm(csvFileDebStamPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
			if (!string.IsNullOrEmpty(csvFileKreStamPath)) { KreditorenStamm(csvFileKreStamPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
			if (!string.IsNullOrEmpty(csvFileSchkPath)) { SachkontenStamm(csvFileSchkPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
			if (!string.IsNullOrEmpty(csvFileDebPath))
			{
				KontenblattDebitoren(csvFileDebPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				// Abbruch is checked only after the posting passes; the master and balance steps
				// run without this check.
				if (faktoren.Abbruch) { return; }
			}
			if (!string.IsNullOrEmpty(csvFileKrePath))
			{
				// Creditor postings run after debtor postings, so ListeBuchung holds debtor rows
				// first, then creditor rows.
				KontenblattKreditoren(csvFileKrePath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				if (faktoren.Abbruch) { return; }
			}
			if (!string.IsNullOrEmpty(csvFileSachPath))
			{
				// Ledger postings are appended last among the regular postings. The balance
				// readers below may then append generated opening postings after them.
				KontenblattSachkonten(csvFileSachPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				if (faktoren.Abbruch) { return; }
			}
			// The file fdksas.csv is routed to the ledger balances and fdkdes.csv to the debtor
			// balances, whatever the variable names say. The same holds for fdkkrs.csv and the
			// creditor balances.
			if (!string.IsNullOrEmpty(csvFileSvDeb))
			{
				Salden_Sachkonten(csvFileSvDeb, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(csvFileSvKre))
			{
				Salden_Debitoren(csvFileSvKre, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(csvFileSvSach))
			{
				Salden_Kreditoren(csvFileSvSach, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
		}

		/// <summary>
		/// Loads source-to-consolidation pairs from columns 0 and 1 of each row into
		/// Dict_Verdichtung. Rows with either value empty after quote removal and trailing trim are
		/// ignored. Entries accumulate across calls, since the dictionary is not cleared here.
		/// </summary>
		private void Verdichtungskonten(string path)
		{
			int zaehler = 0;
			using (StreamReader sr = new StreamReader(path, encoding))
			{
				string line = sr.ReadLine();
				// Reading stops at the first empty line, so any rows after a blank line are never
				// imported.
				while (!string.IsNullOrEmpty(line))
				{
					zaehler++;
					string[] ir_zeile;
					try
					{
						// TextFieldParser with quotes disabled splits only at semicolons and
						// leaves quote characters inside the fields; they are stripped below with
						// Replace.
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" };
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					catch (Exception)
					{
						// The catch repeats the same parse. A second failure is not caught here
						// and ends the whole import.
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" };
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					try
					{
						// Keys use the default ordinal comparer, so "D123" and "d123" are
						// different accounts. Only trailing spaces are trimmed, not leading ones.
						string altkonto = ir_zeile[0].Replace("\"", "").TrimEnd();
						string verdichtung = ir_zeile[1].Replace("\"", "").TrimEnd();

						if (!string.IsNullOrEmpty(altkonto) && !string.IsNullOrEmpty(verdichtung))
						{
							// For duplicate source accounts, the first consolidation entry is
							// kept.
							if (!Dict_Verdichtung.ContainsKey(altkonto))
							{
								Dict_Verdichtung.Add(altkonto, verdichtung);
							}
						}
					}
					catch (Exception ex)
					{
						// A row with fewer than two fields throws here. The message is shown, and
						// the loop moves on to the next line.
						MessageBox.Show(ex.Message, "Verdichtungskonten ermitteln");
					}
					line = sr.ReadLine();
				}
			}
		}
		/// <summary>
		/// Builds nine column tables, one per CSV type, each mapping a column name from index.xml
		/// to its zero-based position in that file. The tables live on thirdPartyProvidersImport,
		/// and every parser reads its fields only through them, so a column missing from index.xml
		/// is never read.
		/// </summary>
		private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
		{
			// All index tables are recreated on every run, so a missing index.xml leaves them
			// empty, and every later TryGetValue then fails and skips its rows.
			thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();

			string idxml = "index.xml";
			List<string> paths = new List<string>();
			paths = Directory.EnumerateFiles(faktoren.Path_Import, "fdgobd.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
			// The index is searched next to fdgobd.csv and only when exactly one such file exists.
			// Otherwise only a message is shown and no fields are known.
			if (paths.Count == 1)
			{
				// fdgobd.csv is a file, so its Parent is the directory that holds the index.
				DirectoryInfo di = new DirectoryInfo(paths.First());
				di = di.Parent;
				string newPath = Path.Combine(di.FullName, idxml);
				// The index file is expected directly in the folder of fdgobd.csv; an index.xml
				// anywhere else is not used by this method.
				if (File.Exists(newPath))
				{
					System.Xml.XmlDocument xmldoc = new System.Xml.XmlDocument();
					try
					{
						xmldoc.Load(Path.Combine(di.FullName, idxml));
						System.Xml.XmlNode ir_node;
						// Each Table is tested against all nine file names, one block per name; a
						// table whose URL matches none of them adds nothing.
						foreach (System.Xml.XmlNode nodes in xmldoc.DocumentElement.SelectNodes("//Media//Table"))
						{
							// Contains is used rather than Equals, so "fdksa.csv" also matches
							// URLs such as "xfdksa.csv". The fdksakp and fdksas names do not
							// contain it, because the character after "fdksa" differs.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksakp.csv"))
							{
								// Example: VariableLength children named KONTO and KONTO_BEZ plus
								// one child without a Name element give KONTO 0 and KONTO_BEZ 1.
								// The unnamed child throws on InnerText, is skipped and takes no
								// position.
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										// A column's position is its rank among the named entries,
										// counting each name once. A repeated name does not
										// advance the counter, so later columns would shift by
										// one.
										if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Sachkonten.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									// A Table without VariableLength throws here, and this moves
									// on to the next table entry.
									continue;
								}
							}
							// Debtor master columns, read by DebitorenStamm through names such as
							// KUND_NR and KU_NAME1.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkdekp.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Debitoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Creditor master columns, read by KreditorenStamm through LIEF_NR and
							// the LI_ names.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkrkp.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Kreditoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Debtor posting columns, read by KontenblattDebitoren through
							// DE_KONTO, BUCH_DAT, BU_WERT and the other posting names.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkde.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Creditor posting columns, read by KontenblattKreditoren through
							// KR_KONTO and the shared posting names.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkr.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Ledger posting columns, read by KontenblattSachkonten through
							// SA_KONTO and the shared posting names.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksa.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Columns of fdksas.csv, stored in the ledger balance table and read
							// by Salden_Sachkonten.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdksas.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Columns of fdkdes.csv, stored in the debtor balance table and read
							// by Salden_Debitoren.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkdes.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
							// Columns of fdkkrs.csv, stored in the creditor balance table and read
							// by Salden_Kreditoren.
							if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fdkkrs.csv"))
							{
								ir_node = nodes.SelectSingleNode("VariableLength");
								try
								{
									int index_Zaehler = 0;
									foreach (System.Xml.XmlNode Spaltenknoten in ir_node.ChildNodes)
									{
										Datenfeld DatenListe = new Datenfeld();
										try
										{
											DatenListe.Feld = Spaltenknoten.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}
										
										if (!thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.ContainsKey(DatenListe.Feld))
										{
											thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(DatenListe.Feld, index_Zaehler);
											index_Zaehler++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}
						}
					}
					catch (Exception ex)
					{
						// A load or parse failure of the index lands here. Tables filled before
						// the failure keep their entries, and the rest stay empty as created
						// above.
						MessageBox.Show(ex.Message + 
							System.Environment.NewLine + System.Environment.NewLine + 
							"Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + 
							System.Environment.NewLine + System.Environment.NewLine + 
							"Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", 
							"Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
				else
				{
					MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				paths.Clear();
			}
			else
			{
				// Reached with zero or several fdgobd.csv files. The column tables then stay
				// empty, and every parser skips all of its rows.
				MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
		}
		/// <summary>
		/// Reads the debtor master line by line and adds one Personenkonto per accepted row to
		/// ListeStammDebitoren, sorted by target account at the end. Each row passes through
		/// account conversion, the multiplier and range check, character fixes for the texts and
		/// the consolidation lookup. It also offers its short label to Dict_Beschriftungen for the
		/// balance lists.
		/// </summary>
		private void DebitorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			int zaehler = 0;
			using (StreamReader sr = new StreamReader(path, encoding))
			{
				string line = sr.ReadLine();
				// An empty line ends the file for this parser, as it does for the other line-based
				// readers.
				while (!string.IsNullOrEmpty(line))
				{
					zaehler++;
					Personenkonto stammDebitor = new Personenkonto();
					string[] ir_zeile;
					try
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					catch (Exception)
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" };
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					try
					{
						// Master records carry the fiscal-year start as their date and the new
						// company number.
						stammDebitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
						stammDebitor.MANDANT = faktoren.Mandant_Nummer_Neu;
						// Without a KUND_NR column every row is skipped, and the list stays empty.
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KUND_NR", out int Index))
						{
							stammDebitor.AltKonto = "D" + ir_zeile[Index].Replace("\"", "").TrimEnd();
							// After the "D" prefix is added, the account never parses as a double,
							// so this normalisation has no effect here.
							if (double.TryParse(stammDebitor.AltKonto, out double result))
							{
								stammDebitor.AltKonto = result.ToString();
							}
							// The chart converter receives the prefixed account, such as "D123".
							stammDebitor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammDebitor.AltKonto, faktoren.KrWechselAktiv);

							if (!double.TryParse(stammDebitor.KONTO, out result))
							{
								// A non-numeric target account is listed as rejected only when no
								// chart-of-accounts change is active. With a change active, the
								// row is dropped silently.
								if (!faktoren.KrWechselAktiv)
								{
									stammDebitor.Abgelehnt = true;
									// Rejected rows keep Abgelehnt true. The notice list is static
									// on ThirdPartyProvidersImport, so it collects entries from
									// every parser of the run.
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammDebitor);
									line = sr.ReadLine();
									continue;
								}
								line = sr.ReadLine();
								continue;
							}
							else
							{
								// Personenkonten wurden umgestellt
								if (faktoren.Multiplikator_Personenkonten > 1)
								{
									// Example: account 10001 with multiplier 10 becomes 100010.
									// The range check that follows applies to the multiplied
									// number.
									stammDebitor.KONTO = Convert.ToString(Convert.ToInt64(stammDebitor.KONTO) * faktoren.Multiplikator_Personenkonten);
								}
								// Example with a debtor range of 10000 to 69999: 100010 lies
								// outside and opens the dialog, while 10001 lies inside and the
								// row continues.
								if (Convert.ToInt64(stammDebitor.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
									Convert.ToInt64(stammDebitor.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
								{
									// Out-of-range accounts are listed for the user. Confirming
									// skips the row; any other answer aborts the whole debtor
									// import without sorting.
									if (stammDebitor.Error_Multiplizieren("Debitoren") == DialogResult.OK)
									{
										// Out-of-range rows go to the same notice list, but
										// without Abgelehnt set.
										ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammDebitor);
										line = sr.ReadLine();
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
							line = sr.ReadLine();
							continue;
						}
						// Each text field is optional; a column missing from index.xml leaves that
						// property unset.
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME1", out Index))
						{
							stammDebitor.BEZEICHNUNG = ir_zeile[Index].Replace("\"", "").TrimEnd();
							// These replacements turn characters that stand in for umlauts and ß
							// in the export back into German letters. Ledger labels additionally
							// map „ to ä.
							stammDebitor.BEZEICHNUNG = stammDebitor.BEZEICHNUNG.Replace("”", "ö");
							stammDebitor.BEZEICHNUNG = stammDebitor.BEZEICHNUNG.Replace("™", "Ö");
							stammDebitor.BEZEICHNUNG = stammDebitor.BEZEICHNUNG.Replace("á", "ß");
						}
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME2", out Index))
						{
							stammDebitor.BEZEICHNUNG2 = ir_zeile[Index].Replace("\"", "").TrimEnd();
							stammDebitor.BEZEICHNUNG2 = stammDebitor.BEZEICHNUNG2.Replace("”", "ö");
							stammDebitor.BEZEICHNUNG2 = stammDebitor.BEZEICHNUNG2.Replace("™", "Ö");
							stammDebitor.BEZEICHNUNG2 = stammDebitor.BEZEICHNUNG2.Replace("á", "ß");
						}
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_NAME3", out Index))
						{
							stammDebitor.BEZEICHNUNG3 = ir_zeile[Index].Replace("\"", "").TrimEnd();
							stammDebitor.BEZEICHNUNG3 = stammDebitor.BEZEICHNUNG3.Replace("”", "ö");
							stammDebitor.BEZEICHNUNG3 = stammDebitor.BEZEICHNUNG3.Replace("™", "Ö");
							stammDebitor.BEZEICHNUNG3 = stammDebitor.BEZEICHNUNG3.Replace("á", "ß");
						}
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_KONTOBZ", out Index))
						{
							stammDebitor.KURZBEZ = ir_zeile[Index].Replace("\"", "").TrimEnd();
							stammDebitor.KURZBEZ = stammDebitor.KURZBEZ.Replace("”", "ö");
							stammDebitor.KURZBEZ = stammDebitor.KURZBEZ.Replace("™", "Ö");
							stammDebitor.KURZBEZ = stammDebitor.KURZBEZ.Replace("á", "ß");
							// Wenn keine Bezeichnung und keine Kurzbezeichnung vorhanden, kann der Datensatz verworfen werden, da zu dem Konto scheinbar keine Buchung vorhanden ist
							if (string.IsNullOrEmpty(stammDebitor.BEZEICHNUNG) & string.IsNullOrEmpty(stammDebitor.KURZBEZ))
							{
								line = sr.ReadLine();
								continue;
							}
						}
                        // ORT and STRASSE get the same character replacements as the names.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_ORT", out Index))
                        {
							stammDebitor.ORT = ir_zeile[Index].Replace("\"", "").TrimEnd();
							stammDebitor.ORT = stammDebitor.ORT.Replace("”", "ö");
							stammDebitor.ORT = stammDebitor.ORT.Replace("™", "Ö");
							stammDebitor.ORT = stammDebitor.ORT.Replace("á", "ß");
						}
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_STRASSE", out Index))
                        {
							stammDebitor.STRASSE = ir_zeile[Index].Replace("\"", "").TrimEnd();
							stammDebitor.STRASSE = stammDebitor.STRASSE.Replace("”", "ö");
							stammDebitor.STRASSE = stammDebitor.STRASSE.Replace("™", "Ö");
							stammDebitor.STRASSE = stammDebitor.STRASSE.Replace("á", "ß");
						}
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_LAND", out Index))
						{
							// Every "DE" inside the value is shortened to "D". The ISO code is
							// copied only when the trimmed raw value has exactly two characters,
							// and it is copied untrimmed.
							stammDebitor.LAND = ir_zeile[Index].Replace("\"", "").Replace("DE", "D").TrimEnd();
							if (ir_zeile[Index].Replace("\"", "").TrimEnd().Length == 2)
							{
								stammDebitor.LandIsoCode = ir_zeile[Index].Replace("\"", "");
							}
						}
						// The postcode is kept as text, so leading zeros such as in "01067"
						// survive.
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_PLZ", out Index))
						{
							stammDebitor.PLZ = ir_zeile[Index].Replace("\"", "").TrimEnd();
						}
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_POFA", out Index))
                        {
							stammDebitor.POSTFACH = ir_zeile[Index].Replace("\"", "").TrimEnd();
                        }
						// KU_STIN fills the VAT ID with quotes removed and trailing spaces
						// trimmed.
						if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KU_STIN", out Index))
						{
							stammDebitor.USTID = ir_zeile[Index].Replace("\"", "").TrimEnd();
						}

						// An empty group means no consolidation account; only a non-empty group is
						// converted and extended.
						string Verdichtungsgruppe = string.Empty;
						// The debtor lookup key is the prefixed account, such as "D123", so the
						// consolidation file must list debtors with the same "D" prefix.
						if (Dict_Verdichtung.ContainsKey(stammDebitor.AltKonto))
						{
							Verdichtungsgruppe = Dict_Verdichtung[stammDebitor.AltKonto];
						}
						stammDebitor.VERDICHTKONTO = Verdichtungsgruppe;
						if (!string.IsNullOrEmpty(stammDebitor.VERDICHTKONTO))
						{
							// The group runs through Konverter_Konto_Kontenplan, the same
							// converter used for contra accounts, before
							// VerdichtungskontoErweitern receives it as a number.
							stammDebitor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammDebitor.VERDICHTKONTO, faktoren.KrWechselAktiv);
							// The consolidation account must convert to a pure number; otherwise
							// Int64 conversion throws and the row goes to the error dialog.
							stammDebitor.VerdichtungskontoErweitern(Convert.ToInt64(stammDebitor.VERDICHTKONTO), faktoren);
						}

						// TypKonto "D" is set only for accepted rows, just before the record is
						// added to the list.
						stammDebitor.TypKonto = "D";
						thirdPartyProvidersImport.ListeStammDebitoren.Add(stammDebitor);
						// Labels are keyed by target account for the balance lists. The first
						// label per account wins, so master data must be read before the balances.
						if (!Dict_Beschriftungen.ContainsKey(stammDebitor.KONTO))
						{
							Dict_Beschriftungen.Add(stammDebitor.KONTO, stammDebitor.KURZBEZ);
						}
					}
					catch (Exception ex)
					{
						// The dialog decides per row: OK skips the row, and anything else stops
						// the debtor import without the final sort.
						if (stammDebitor.ErrorResult(ex, zaehler).ToString() == "OK")
						{
							line = sr.ReadLine();
							continue;
						}
						else
						{
							return;
						}
					}
					// Reached after an accepted row. Every skip path reads its own next line
					// before its continue, so no line is read twice.
					line = sr.ReadLine();
				}
			}
			// The sort converts every KONTO to Int64. Only rows that passed the numeric check
			// above were added, so this conversion holds.
			thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Same flow as DebitorenStamm for creditors, keyed by LIEF_NR and the LI_ columns and
		/// prefixed with "K". Because rows come from an in-memory list, each skip is a plain
		/// continue with no line to read, and the row counter passed to the dialog counts list
		/// entries.
		/// </summary>
		private void KreditorenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Unlike the debtor master, this reads the whole file up front through
			// Faktoren.PrepareData, so every parsed row sits in memory until the Clear below.
			List<string[]> LFieldZeileData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			int zaehler = 0;
			foreach (var ir_zeile in LFieldZeileData)
			{
				zaehler++;
				Personenkonto stammKreditor = new Personenkonto();
				try
				{
					stammKreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					stammKreditor.MANDANT = faktoren.Mandant_Nummer_Neu;
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LIEF_NR", out int Index))
					{
						stammKreditor.AltKonto = "K" + ir_zeile[Index].Replace("\"", "").TrimEnd();
						// This exact source account is always skipped, in the master data, the
						// postings and the balances alike.
						if (stammKreditor.AltKonto.ToLower().Equals("k1t892"))
						{
							continue;
						}
						// With the "K" prefix already added, this parse never succeeds, and
						// AltKonto keeps its leading characters.
						if (double.TryParse(stammKreditor.AltKonto, out double result))
						{
							stammKreditor.AltKonto = result.ToString();
						}
						// Konverter_Konto_Personenkonten receives the prefixed value, such as
						// "K45".
						stammKreditor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammKreditor.AltKonto, faktoren.KrWechselAktiv);
						if (!double.TryParse(stammKreditor.KONTO, out result))
						{
							if (!faktoren.KrWechselAktiv)
							{
								stammKreditor.Abgelehnt = true;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammKreditor);
								continue;
							}
							continue;
						}
						else
						{
							// Personenkonten wurden umgestellt
							if (faktoren.Multiplikator_Personenkonten > 1)
							{
								// The multiplier is applied before the range check against the
								// creditor bounds, as for debtors.
								stammKreditor.KONTO = Convert.ToString(Convert.ToInt64(stammKreditor.KONTO) * faktoren.Multiplikator_Personenkonten);
							}
							if (Convert.ToInt64(stammKreditor.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
								Convert.ToInt64(stammKreditor.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
							{
								if (stammKreditor.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
								{
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammKreditor);
									continue;
								}
								else
								{
									// Leaving here also skips the Clear and the final sort, so
									// rows added so far stay in file order.
									return;
								}
							}
						}
					}
					else
					{
						continue;
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME1", out Index))
					{
						stammKreditor.BEZEICHNUNG = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.BEZEICHNUNG = stammKreditor.BEZEICHNUNG.Replace("”", "ö");
						stammKreditor.BEZEICHNUNG = stammKreditor.BEZEICHNUNG.Replace("™", "Ö");
						stammKreditor.BEZEICHNUNG = stammKreditor.BEZEICHNUNG.Replace("á", "ß");
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME2", out Index))
					{
						stammKreditor.BEZEICHNUNG2 = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.BEZEICHNUNG2 = stammKreditor.BEZEICHNUNG2.Replace("”", "ö");
						stammKreditor.BEZEICHNUNG2 = stammKreditor.BEZEICHNUNG2.Replace("™", "Ö");
						stammKreditor.BEZEICHNUNG2 = stammKreditor.BEZEICHNUNG2.Replace("á", "ß");
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_NAME3", out Index))
					{
						stammKreditor.BEZEICHNUNG3 = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.BEZEICHNUNG3 = stammKreditor.BEZEICHNUNG3.Replace("”", "ö");
						stammKreditor.BEZEICHNUNG3 = stammKreditor.BEZEICHNUNG3.Replace("™", "Ö");
						stammKreditor.BEZEICHNUNG3 = stammKreditor.BEZEICHNUNG3.Replace("á", "ß");
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_KONTOBZ", out Index))
					{
						stammKreditor.KURZBEZ = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.KURZBEZ = stammKreditor.KURZBEZ.Replace("”", "ö");
						stammKreditor.KURZBEZ = stammKreditor.KURZBEZ.Replace("™", "Ö");
						stammKreditor.KURZBEZ = stammKreditor.KURZBEZ.Replace("á", "ß");
						// Wenn keine Bezeichnung und keine Kurzbezeichnung vorhanden, kann der Datensatz verworfen werden, da zu dem Konto scheinbar keine Buchung vorhanden ist
						if (string.IsNullOrEmpty(stammKreditor.BEZEICHNUNG) & string.IsNullOrEmpty(stammKreditor.KURZBEZ))
						{
							continue;
						}
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_ORT", out Index))
					{
						stammKreditor.ORT = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.ORT = stammKreditor.ORT.Replace("”", "ö");
						stammKreditor.ORT = stammKreditor.ORT.Replace("™", "Ö");
						stammKreditor.ORT = stammKreditor.ORT.Replace("á", "ß");
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_STRASSE", out Index))
					{
						stammKreditor.STRASSE = ir_zeile[Index].Replace("\"", "").TrimEnd();
						stammKreditor.STRASSE = stammKreditor.STRASSE.Replace("”", "ö");
						stammKreditor.STRASSE = stammKreditor.STRASSE.Replace("™", "Ö");
						stammKreditor.STRASSE = stammKreditor.STRASSE.Replace("á", "ß");
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_LAND", out Index))
					{
						stammKreditor.LAND = ir_zeile[Index].Replace("\"", "").Replace("DE", "D").TrimEnd();
						if (ir_zeile[Index].Replace("\"", "").TrimEnd().Length == 2)
						{
							stammKreditor.LandIsoCode = ir_zeile[Index].Replace("\"", "");
						}
					}
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_PLZ", out Index))
					{
						stammKreditor.PLZ = ir_zeile[Index].Replace("\"", "").TrimEnd();
					}
					// Creditor masters read no postbox column; the VAT ID comes from LI_STIN.
					if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LI_STIN", out Index))
					{
						stammKreditor.USTID = ir_zeile[Index].Replace("\"", "").TrimEnd();
					}
					string Verdichtungsgruppe = string.Empty;
					if (Dict_Verdichtung.ContainsKey(stammKreditor.AltKonto))
					{
						Verdichtungsgruppe = Dict_Verdichtung[stammKreditor.AltKonto];
					}
					stammKreditor.VERDICHTKONTO = Verdichtungsgruppe;
					if (!string.IsNullOrEmpty(stammKreditor.VERDICHTKONTO))
					{
						stammKreditor.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammKreditor.VERDICHTKONTO, faktoren.KrWechselAktiv);
						stammKreditor.VerdichtungskontoErweitern(Convert.ToInt64(stammKreditor.VERDICHTKONTO), faktoren);
					}
					// The creditor record is marked "K" and its short label is offered to
					// Dict_Beschriftungen, where the first label per target account wins.
					stammKreditor.TypKonto = "K";
					thirdPartyProvidersImport.ListeStammKreditoren.Add(stammKreditor);
					if (!Dict_Beschriftungen.ContainsKey(stammKreditor.KONTO))
					{
						Dict_Beschriftungen.Add(stammKreditor.KONTO, stammKreditor.KURZBEZ);
					}
				}
				catch (Exception ex)
				{
					if (stammKreditor.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			LFieldZeileData.Clear();
			thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads the ledger master into a helper list, splits converted "main.sub" accounts into a
		/// main account plus a sub-account record, and keeps one record per target account.
		/// ListeStammSachkonten and ListeStammUnterkonten are both sorted at the end, while labels
		/// go to Dict_Beschriftungen row by row.
		/// </summary>
		private void SachkontenStamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<Sachkonto> ListeSachkontenHelp = new List<Sachkonto>();
			List<string[]> LFieldZeileData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			int zaehler = 0;
			foreach (var ir_zeile in LFieldZeileData)
			{
				Sachkonto ir_Sachkonto = new Sachkonto();
				Unterkonto ir_Unterkonto = new Unterkonto();
				try
				{
					ir_Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					ir_Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO", out int Index))
					{
						// Numeric values are normalised, so "0400" becomes "400"; non-numeric
						// values keep their text.
						ir_Sachkonto.AltKonto = ir_zeile[Index].Replace("\"", "");
						// This exact source account is skipped in the ledger master, the ledger
						// postings and the ledger balances.
						if (ir_Sachkonto.AltKonto.ToLower().Equals("a1b1c"))
						{
							continue;
						}
	
						if (double.TryParse(ir_Sachkonto.AltKonto, out double result))
						{
							ir_Sachkonto.AltKonto = result.ToString();
						}
					}
					else
					{
						continue;
					}
					// The ledger label is copied to KURZBEZ, so short and long labels start out
					// equal.
					if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO_BEZ", out Index))
					{
						ir_Sachkonto.BEZEICHNUNG = ir_zeile[Index].Replace("\"", "").TrimEnd();
						ir_Sachkonto.BEZEICHNUNG = ir_Sachkonto.BEZEICHNUNG.Replace("”", "ö");
						ir_Sachkonto.BEZEICHNUNG = ir_Sachkonto.BEZEICHNUNG.Replace("™", "Ö");
						ir_Sachkonto.BEZEICHNUNG = ir_Sachkonto.BEZEICHNUNG.Replace("á", "ß");
						ir_Sachkonto.BEZEICHNUNG = ir_Sachkonto.BEZEICHNUNG.Replace("„", "ä");
						ir_Sachkonto.KURZBEZ = ir_Sachkonto.BEZEICHNUNG;
					}

					// Konverter_Konto_Sachkonten maps the normalised source number into the new
					// chart; its result may carry a sub-account part after a dot.
					ir_Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(ir_Sachkonto.AltKonto, faktoren.KrWechselAktiv);
					// A converted account of the form "main.sub" is split. For example, "4400.12"
					// becomes account 4400 plus a sub-account record for 12, and the main account
					// loses its labels so the text stays with the sub-account.
					string[] UKTO = ir_Sachkonto.KONTO.Split('.');
					if (UKTO.Length > 1)
					{
						ir_Sachkonto.KONTO = UKTO[0];
						// UnterkontoSachkontoErmitteln receives the company number as Int64, the
						// fiscal-year start, the sub-account part, the label and the main account.
						// A non-numeric company number throws into the row dialog.
						ir_Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, UKTO[1], ir_Sachkonto.BEZEICHNUNG, UKTO[0]);
						ir_Sachkonto.KURZBEZ = "";
						ir_Sachkonto.BEZEICHNUNG = "";
					}
					// Only a numeric main account is extended and kept; a non-numeric one is
					// listed as rejected or dropped, as for person accounts.
					if (double.TryParse(ir_Sachkonto.KONTO, out double result1))
					{
						ir_Sachkonto.Sachkonto_Nummern_Erweitern(ir_Sachkonto, faktoren);
					}
					else
					{
						if (!faktoren.KrWechselAktiv)
						{
							ir_Sachkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(ir_Sachkonto);
						}
						continue;
					}
					ir_Sachkonto.TypKonto = "S";
					// Target accounts 91000 and 92000 get KONTENART "0" and SATZART "KA"; every
					// other account keeps the values Sachkonto sets itself.
					if (ir_Sachkonto.KONTO == "91000")
					{
						ir_Sachkonto.KONTENART = "0";
						ir_Sachkonto.SATZART = "KA";
					}
					if (ir_Sachkonto.KONTO == "92000")
					{
						ir_Sachkonto.KONTENART = "0";
						ir_Sachkonto.SATZART = "KA";
					}
					ListeSachkontenHelp.Add(ir_Sachkonto);
					// For a split account the label stored here is empty, because both labels were
					// cleared above; balance records for that account then show no text.
					if (!Dict_Beschriftungen.ContainsKey(ir_Sachkonto.KONTO))
					{
						Dict_Beschriftungen.Add(ir_Sachkonto.KONTO, ir_Sachkonto.KURZBEZ);
					}
					// Only sub-account records whose SATZARTUKTO is "UK" are added to
					// ListeStammUnterkonten.
					if (ir_Unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(ir_Unterkonto); }
				}
				catch (Exception ex)
				{
					if (ir_Sachkonto.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}

				}
			}
			LFieldZeileData.Clear();
			// Several source accounts can convert to the same target number. Only the first row
			// per KONTO is kept as the master record.
			var ListeSachkonten_Grouped = ListeSachkontenHelp.GroupBy(k => k.KONTO);
			foreach (var grp in ListeSachkonten_Grouped)
			{
				// grp.First() keeps the row that came first in the file, since GroupBy keeps
				// source order within each group.
				thirdPartyProvidersImport.ListeStammSachkonten.Add(grp.First());
			}
			ListeSachkontenHelp.Clear();
			// Sorting happens after the grouping, so each target account appears once and in
			// numeric order.
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			// Sub-accounts are sorted by main account, then by sub-account number. Both must parse
			// as Int64, or the sort throws.
			thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
		}
		/// <summary>
		/// Reads debtor postings line by line into ListeBuchung. For each row it derives the target
		/// account, the dates, the document numbers and a signed amount, then books it against the
		/// clearing account. Rejected accounts go to Liste_Hinweis_Konten_Buchungen, and zero
		/// amounts are dropped.
		/// </summary>
		private void KontenblattDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// Amounts are parsed with en-US, so a dot is the decimal mark: "1234.56" is 1234.56.
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			int zaehler = 0;
			using (StreamReader sr = new StreamReader(path, encoding))
			{
				string line = sr.ReadLine();
				while (!string.IsNullOrEmpty(line))
				{
					zaehler++;
					Buchung kontoBlattDebitoren = new Buchung();
					// unterkonto is handed to the account lookup below; this method adds it to no
					// list itself.
					Unterkonto unterkonto = new Unterkonto();
					string debitorAltkonto = string.Empty;
					string[] ir_zeile;
					string jahreBH = string.Empty;
					string monatBH = string.Empty;
					string tagBH = string.Empty;
					string gegenkonto_Alt_BH = string.Empty;
					string belegdatum = string.Empty;
					string belegJahr = string.Empty;
					string belegMonat = string.Empty;
					string belegTag = string.Empty;
					string betragString = string.Empty;
					try
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					catch (Exception)
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					try
					{
						kontoBlattDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattDebitoren.TypKonto = "D";
						// Without a DE_KONTO column each row is skipped, and no debtor postings
						// are produced.
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("DE_KONTO", out int Index))
						{
							kontoBlattDebitoren.AltKonto = ir_zeile[Index].Replace("\"", "");
							if (double.TryParse(kontoBlattDebitoren.AltKonto, out double result))
							{
								kontoBlattDebitoren.AltKonto = result.ToString();
							}
							debitorAltkonto = kontoBlattDebitoren.AltKonto;
							// The type prefix is added after numeric normalisation. For example,
							// "000123" becomes "123", then "D123".
							kontoBlattDebitoren.AltKonto = kontoBlattDebitoren.TypKonto + kontoBlattDebitoren.AltKonto;
							// The lookup works on the posting's own prefixed AltKonto and signals
							// rejection through Abgelehnt, which is checked next.
							kontoBlattDebitoren.KONTO = kontoBlattDebitoren.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
							if (kontoBlattDebitoren.Abgelehnt)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(kontoBlattDebitoren);
								line = sr.ReadLine();
								continue;
							}
						}
						else
						{
							line = sr.ReadLine();
							continue;
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("SA_GEGKTO", out Index))
						{
							// The raw contra account goes to free field 1 and its chart conversion
							// to free field 2; GEGENKONTO itself is set to the clearing account
							// further down.
							kontoBlattDebitoren.AltGegenkonto = ir_zeile[Index].Replace("\"", "");
							kontoBlattDebitoren.BU_FREIESFELD1 = kontoBlattDebitoren.AltGegenkonto;
							kontoBlattDebitoren.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(kontoBlattDebitoren.AltGegenkonto, faktoren.KrWechselAktiv);
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCH_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							// BUCH_DAT must be yyyyMMdd. For example, "20230315" becomes
							// "15.03.2023"; shorter values throw and go to the error dialog.
							jahreBH = helpDate.Substring(0, 4);
							monatBH = helpDate.Substring(4, 2);
							tagBH = helpDate.Substring(6, 2);
							kontoBlattDebitoren.BUCHUNGSDATUMTAG = tagBH + "." + monatBH + "." + jahreBH;
							// BuchungsDatumTag_Pruefung and ErmittelnWirtschaftJahresMonat both
							// receive the dd.MM.yyyy text built above together with faktoren.
							kontoBlattDebitoren.BuchungsDatumTag_Pruefung(kontoBlattDebitoren.BUCHUNGSDATUMTAG, faktoren);
							kontoBlattDebitoren.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, kontoBlattDebitoren.BUCHUNGSDATUMTAG);
							// BUCHUNGSDATUMTAG is built as dd.MM.yyyy, and DateTime.Parse reads it
							// with the current culture, so this expects a German-style date
							// format.
							kontoBlattDebitoren.KaldenderJahrMonat = DateTime.Parse(kontoBlattDebitoren.BUCHUNGSDATUMTAG).Month.ToString();
							kontoBlattDebitoren.KaldenderJahrJahr = DateTime.Parse(kontoBlattDebitoren.BUCHUNGSDATUMTAG).Year.ToString();
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_NRIN", out Index))
                        {
							// BELEG_NRIN fills the first document number and BELEG_NR the second;
							// both keep their text apart from quote removal.
							kontoBlattDebitoren.BELEGNR = ir_zeile[Index].Replace("\"", "");
						}						
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_NR", out Index))
                        {
							kontoBlattDebitoren.BELEGNR2 = ir_zeile[Index].Replace("\"", "");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BELEG_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							belegJahr = helpDate.Substring(0, 4);
							belegMonat = helpDate.Substring(4, 2);
							belegTag = helpDate.Substring(6, 2);
							kontoBlattDebitoren.BELEGDATUM = belegTag + "." + belegMonat + "." + belegJahr;
							// BELEG_DAT is cut like BUCH_DAT, so "20230310" gives "10.03.2023";
							// Convert.ToDateTime then reads it with the current culture.
							kontoBlattDebitoren.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(kontoBlattDebitoren.BELEGDATUM), faktoren);
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BU_USTP", out Index)) { kontoBlattDebitoren.BU_FREIESFELD3 = ir_zeile[Index].Replace("\"", string.Empty).TrimEnd(); }
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCH_TEXT1", out Index))
						{
							// Removes the substitute character 0x1A when it is followed by a
							// space.
							kontoBlattDebitoren.BUCHUNGSTEXT = ir_zeile[Index].Replace("\"", "").Replace("\u001A ", " ");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BU_WERT", out Index))
						{
							betragString = ir_zeile[Index].Replace("\"", "");
							// A minus anywhere in the value makes the amount negative. An amount
							// marked "H" below is then negated again, so "-5" with H ends as +5.
							if (betragString.Contains("-"))
							{
								// Example: "-12.50" gives BETRAG -12.5 and BetragHaben -12.5,
								// while "12.50" gives BETRAG 12.5 and BetragSoll 12.5.
								kontoBlattDebitoren.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS) * -1;
								kontoBlattDebitoren.BetragHaben = kontoBlattDebitoren.BETRAG;
							}
							else
							{
								kontoBlattDebitoren.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS);
								kontoBlattDebitoren.BetragSoll = kontoBlattDebitoren.BETRAG;
							}
						}
						// The side letter is compared case-insensitively here, unlike the balance
						// readers, which accept only an uppercase "H". Only BETRAG is flipped:
						// "12.50" marked "h" ends as BETRAG -12.5 with BetragSoll still 12.5.
						if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("BUCHUNG_SH", out Index))
						{
							kontoBlattDebitoren.BetragVorzeichen = ir_zeile[Index].Replace("\"", string.Empty);
							if (kontoBlattDebitoren.BetragVorzeichen.ToLower() == "h") { kontoBlattDebitoren.BETRAG = kontoBlattDebitoren.BETRAG * -1; }
						}
                        // Zero-amount postings are dropped, including rows without a BU_WERT
                        // column.
                        if (kontoBlattDebitoren.BETRAG == 0)
                        {
							line = sr.ReadLine();
							continue;
						}
						// Regular postings get BUCHUNGSSL "4", while opening postings built from
						// the balance lists get "7".
						kontoBlattDebitoren.BUCHUNGSSL = "4";
						// Every posting is booked against the clearing account rather than its
						// source contra account. The original contra account is kept in free
						// fields 1 and 2.
						kontoBlattDebitoren.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						// Only rows that reach this point are kept; every skip path reads the next
						// line itself before its continue.
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattDebitoren);
					}
					catch (Exception ex)
					{
						// The dialog gets the running line count, which starts at 1 for the first
						// line of the file.
						if (kontoBlattDebitoren.ErrorResult(ex, zaehler).ToString() == "OK")
						{
							line = sr.ReadLine();
							continue;
						}
						else
						{
							return;
						}
					}
					line = sr.ReadLine();
				}
			}
		}
		/// <summary>
		/// Same flow as KontenblattDebitoren for creditor postings, keyed by KR_KONTO with a "K"
		/// prefix. One fixed creditor account is skipped before conversion, as in the creditor
		/// master and balances.
		/// </summary>
		private void KontenblattKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			int zaehler = 0;
			using (StreamReader sr = new StreamReader(path, encoding))
			{
				string line = sr.ReadLine();
				while (!string.IsNullOrEmpty(line))
				{
					zaehler++;
					Buchung kontoBlattKreditoren = new Buchung();
					Unterkonto unterkonto = new Unterkonto();
					string kreditorAltkonto = string.Empty;
					string[] ir_zeile;
					string jahreBH = string.Empty;
					string monatBH = string.Empty;
					string tagBH = string.Empty;
					string gegenkonto_Alt_BH = string.Empty;
					string belegdatum = string.Empty;
					string belegJahr = string.Empty;
					string belegMonat = string.Empty;
					string belegTag = string.Empty;
					string betragString = string.Empty;
					try
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					catch (Exception)
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					try
					{
						kontoBlattKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattKreditoren.TypKonto = "K";
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("KR_KONTO", out int Index))
						{
							kontoBlattKreditoren.AltKonto = ir_zeile[Index].Replace("\"", "");
							if (double.TryParse(kontoBlattKreditoren.AltKonto, out double result))
							{
								kontoBlattKreditoren.AltKonto = result.ToString();
							}
							kreditorAltkonto = kontoBlattKreditoren.AltKonto;
							kontoBlattKreditoren.AltKonto = kontoBlattKreditoren.TypKonto + kontoBlattKreditoren.AltKonto;
							// The skipped creditor is tested only after the "K" prefix has been
							// added.
							if (kontoBlattKreditoren.AltKonto.ToLower().Equals("k1t892"))
							{
								line = sr.ReadLine();
								continue;
							}
							// Conversion and rejection work as for debtor postings; the lookup
							// reads the prefixed AltKonto.
							kontoBlattKreditoren.KONTO = kontoBlattKreditoren.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
							if (kontoBlattKreditoren.Abgelehnt)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(kontoBlattKreditoren);
								line = sr.ReadLine();
								continue;
							}
						}
						else
						{
							line = sr.ReadLine();
							continue;
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("SA_GEGKTO", out Index))
						{
							kontoBlattKreditoren.AltGegenkonto = ir_zeile[Index].Replace("\"", "");
							kontoBlattKreditoren.BU_FREIESFELD1 = kontoBlattKreditoren.AltGegenkonto;
							kontoBlattKreditoren.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(kontoBlattKreditoren.AltGegenkonto, faktoren.KrWechselAktiv);
						}
						// BUCH_DAT is split as yyyyMMdd, exactly as for debtor postings.
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCH_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							jahreBH = helpDate.Substring(0, 4);
							monatBH = helpDate.Substring(4, 2);
							tagBH = helpDate.Substring(6, 2);
							kontoBlattKreditoren.BUCHUNGSDATUMTAG = tagBH + "." + monatBH + "." + jahreBH;
							kontoBlattKreditoren.BuchungsDatumTag_Pruefung(kontoBlattKreditoren.BUCHUNGSDATUMTAG, faktoren);
							kontoBlattKreditoren.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, kontoBlattKreditoren.BUCHUNGSDATUMTAG);
							kontoBlattKreditoren.KaldenderJahrMonat = DateTime.Parse(kontoBlattKreditoren.BUCHUNGSDATUMTAG).Month.ToString();
							kontoBlattKreditoren.KaldenderJahrJahr = DateTime.Parse(kontoBlattKreditoren.BUCHUNGSDATUMTAG).Year.ToString();
						}

						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_NRIN", out Index))
						{
							kontoBlattKreditoren.BELEGNR = ir_zeile[Index].Replace("\"", "");
						}						

						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_NR", out Index))
						{
							kontoBlattKreditoren.BELEGNR2 = ir_zeile[Index].Replace("\"", "");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BELEG_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							belegJahr = helpDate.Substring(0, 4);
							belegMonat = helpDate.Substring(4, 2);
							belegTag = helpDate.Substring(6, 2);
							kontoBlattKreditoren.BELEGDATUM = belegTag + "." + belegMonat + "." + belegJahr;
							kontoBlattKreditoren.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(kontoBlattKreditoren.BELEGDATUM), faktoren);
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BU_USTP", out Index)) { kontoBlattKreditoren.BU_FREIESFELD3 = ir_zeile[Index].Replace("\"", string.Empty).TrimEnd(); }
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCH_TEXT1", out Index))
						{
							kontoBlattKreditoren.BUCHUNGSTEXT = ir_zeile[Index].Replace("\"", "").Replace("\u001A ", " ");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BU_WERT", out Index))
						{
							betragString = ir_zeile[Index].Replace("\"", "");
							if (betragString.Contains("-"))
							{
								kontoBlattKreditoren.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS) * -1;
								kontoBlattKreditoren.BetragHaben = kontoBlattKreditoren.BETRAG;
							}
							else
							{
								kontoBlattKreditoren.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS);
								kontoBlattKreditoren.BetragSoll = kontoBlattKreditoren.BETRAG;
							}
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("BUCHUNG_SH", out Index))
						{
							kontoBlattKreditoren.BetragVorzeichen = ir_zeile[Index].Replace("\"", string.Empty);
							if (kontoBlattKreditoren.BetragVorzeichen.ToLower() == "h") { kontoBlattKreditoren.BETRAG = kontoBlattKreditoren.BETRAG * -1; }
						}
                        if (kontoBlattKreditoren.BETRAG == 0)
                        {
							line = sr.ReadLine();
							continue;
						}						
						// Creditor postings get the same key "4" and the same clearing account as
						// debtor and ledger postings.
						kontoBlattKreditoren.BUCHUNGSSL = "4";
						kontoBlattKreditoren.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattKreditoren);
					}
					catch (Exception ex)
					{
						if (kontoBlattKreditoren.ErrorResult(ex, zaehler).ToString() == "OK")
						{
							line = sr.ReadLine();
							continue;
						}
						else
						{
							return;
						}
					}
					line = sr.ReadLine();
				}
			}
		}
		/// <summary>
		/// Same flow as the other posting readers for ledger postings, keyed by SA_KONTO without a
		/// type prefix. One fixed source account is skipped before conversion, and after conversion
		/// accounts on the skip list are dropped.
		/// </summary>
		private void KontenblattSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			int zaehler = 0;
			using (StreamReader sr = new StreamReader(path, encoding))
			{
				string line = sr.ReadLine();
				while (!string.IsNullOrEmpty(line))
				{
					zaehler++;
					Buchung kontoBlattSachkonten = new Buchung();
					Unterkonto unterkonto = new Unterkonto();
					string debitorAltkonto = string.Empty;
					string[] ir_zeile;
					string jahreBH = string.Empty;
					string monatBH = string.Empty;
					string tagBH = string.Empty;
					string gegenkonto_Alt_BH = string.Empty;
					string belegdatum = string.Empty;
					string belegJahr = string.Empty;
					string belegMonat = string.Empty;
					string belegTag = string.Empty;
					string betragString = string.Empty;
					try
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					catch (Exception)
					{
						var StrReader = new StringReader(line);
						var csvParser = new TextFieldParser(StrReader);
						csvParser.Delimiters = new string[] { ";" }; 
						csvParser.TextFieldType = FieldType.Delimited;
						csvParser.HasFieldsEnclosedInQuotes = false;
						ir_zeile = csvParser.ReadFields();
						csvParser.Dispose();
						StrReader.Dispose();
						StrReader = null;
					}
					try
					{
						kontoBlattSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattSachkonten.TypKonto = "S";
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("SA_KONTO", out int Index))
						{
							kontoBlattSachkonten.AltKonto = ir_zeile[Index].Replace("\"", "");
							// Unlike the creditor postings, the fixed-account check runs on the
							// quote-stripped raw text before numeric normalisation.
							if (kontoBlattSachkonten.AltKonto.ToLower().Equals("a1b1c"))
							{
								line = sr.ReadLine();
								continue;
							}
							if (double.TryParse(kontoBlattSachkonten.AltKonto, out double result))
							{
								kontoBlattSachkonten.AltKonto = result.ToString();
							}
							// Ermitteln_Konto_Eindeutig_Sachkonten handles ledger accounts; a
							// rejected posting is listed and skipped before the skip-list test.
							kontoBlattSachkonten.KONTO = kontoBlattSachkonten.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
							if (kontoBlattSachkonten.Abgelehnt)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(kontoBlattSachkonten);
								line = sr.ReadLine();
								continue;
							}

							bool check = false;
							// The skip list is keyed by the account without leading zeros when the
							// account is numeric.
							if (double.TryParse(kontoBlattSachkonten.AltKonto, out double resultNumeric))
							{
								// Example: "400" is looked up as "400", while a non-numeric
								// account such as "A12" is looked up as it stands.
								check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(kontoBlattSachkonten.AltKonto).ToString());
							}
							else
							{
								check = kontenrahmen_Alt.SkipKonto_Check(kontoBlattSachkonten.AltKonto);
							}
							if (check)
							{
								line = sr.ReadLine();
								continue;
							}
						}
						else
						{
							line = sr.ReadLine();
							continue;
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("SA_GEGKTO", out Index))
						{
							kontoBlattSachkonten.AltGegenkonto = ir_zeile[Index].Replace("\"", "");

							kontoBlattSachkonten.BU_FREIESFELD1 = kontoBlattSachkonten.AltGegenkonto;
							// As for person postings, the raw and the converted contra account are
							// kept in free fields 1 and 2.
							kontoBlattSachkonten.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Kontenplan(kontoBlattSachkonten.AltGegenkonto, faktoren.KrWechselAktiv);
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCH_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							jahreBH = helpDate.Substring(0, 4);
							monatBH = helpDate.Substring(4, 2);
							tagBH = helpDate.Substring(6, 2);
							kontoBlattSachkonten.BUCHUNGSDATUMTAG = tagBH + "." + monatBH + "." + jahreBH;
							kontoBlattSachkonten.BuchungsDatumTag_Pruefung(kontoBlattSachkonten.BUCHUNGSDATUMTAG, faktoren);
							kontoBlattSachkonten.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, kontoBlattSachkonten.BUCHUNGSDATUMTAG);
							kontoBlattSachkonten.KaldenderJahrMonat = DateTime.Parse(kontoBlattSachkonten.BUCHUNGSDATUMTAG).Month.ToString();
							kontoBlattSachkonten.KaldenderJahrJahr = DateTime.Parse(kontoBlattSachkonten.BUCHUNGSDATUMTAG).Year.ToString();
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_NRIN", out Index))
                        {
							kontoBlattSachkonten.BELEGNR = ir_zeile[Index].Replace("\"", "");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_NR", out Index))
                        {
							kontoBlattSachkonten.BELEGNR2 = ir_zeile[Index].Replace("\"", "");
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BELEG_DAT", out Index))
						{
							string helpDate = ir_zeile[Index].Replace("\"", "");
							belegJahr = helpDate.Substring(0, 4);
							belegMonat = helpDate.Substring(4, 2);
							belegTag = helpDate.Substring(6, 2);
							kontoBlattSachkonten.BELEGDATUM = belegTag + "." + belegMonat + "." + belegJahr;
							kontoBlattSachkonten.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(kontoBlattSachkonten.BELEGDATUM), faktoren);
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BU_USTP", out Index)) { kontoBlattSachkonten.BU_FREIESFELD3 = ir_zeile[Index].Replace("\"", string.Empty).TrimEnd(); }
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCH_TEXT1", out Index))
						{
							kontoBlattSachkonten.BUCHUNGSTEXT = ir_zeile[Index].Replace("\"", "").Replace("\u001A ", " ");
						}

						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BU_WERT", out Index))
						{
							betragString = ir_zeile[Index].Replace("\"", "");
							if (betragString.Contains("-"))
							{
								kontoBlattSachkonten.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS) * -1;
								kontoBlattSachkonten.BetragHaben = kontoBlattSachkonten.BETRAG;
							}
							else
							{
								kontoBlattSachkonten.BETRAG = Convert.ToDouble(betragString.Replace("-", string.Empty), enUS);
								kontoBlattSachkonten.BetragSoll = kontoBlattSachkonten.BETRAG;
							}
						}
						if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("BUCHUNG_SH", out Index))
						{
							kontoBlattSachkonten.BetragVorzeichen = ir_zeile[Index].Replace("\"", string.Empty);
							if (kontoBlattSachkonten.BetragVorzeichen.ToLower() == "h") { kontoBlattSachkonten.BETRAG = kontoBlattSachkonten.BETRAG * -1; }
						}
						if (kontoBlattSachkonten.BETRAG == 0)
						{
							line = sr.ReadLine();
							continue;
						}
						// Ledger postings also get key "4" and the clearing account as contra
						// account.
						kontoBlattSachkonten.BUCHUNGSSL = "4";
						kontoBlattSachkonten.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattSachkonten);
					}
					catch (Exception ex)
					{
						if (kontoBlattSachkonten.ErrorResult(ex, zaehler).ToString() == "OK")
						{
							line = sr.ReadLine();
							continue;
						}
						else
						{
							return;
						}
					}
					line = sr.ReadLine();
				}
			}
		}
		/// <summary>
		/// Reads ledger balances from fdksas.csv into ListeSaldenSachkonten and, when asked,
		/// creates one opening posting per non-zero opening balance in ListeBuchung. Each balance
		/// combines the opening value VO_GJ and its side VO_GJSH with the year's debit SO_GJ and
		/// credit HA_GJ.
		/// </summary>
		private void Salden_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			List<string[]> LFieldZeileData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			int zaehler = 0;
			foreach (var ir_zeile in LFieldZeileData)
			{
				Sachkonto ir_Sachkonto = new Sachkonto();
				Saldo ir_Saldo = new Saldo();
				Unterkonto Unterkonto = new Unterkonto();
				try
				{
					// Balance records carry the fiscal-year end date, while their generated
					// opening postings carry the start date.
					ir_Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					// The balance record's contra account is the clearing account, as for regular
					// postings.
					ir_Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					ir_Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					string vortarOGJsh = string.Empty;
					string alteKontoBez_BEZEICHNUNG_Help = string.Empty;
					string AlteKontoBez_Help = string.Empty;
					if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SA_KONTO", out int Index))
					{
						// The fixed ledger account is skipped before numeric normalisation, as in
						// the ledger master and postings.
						ir_Saldo.AltKonto = ir_zeile[Index].Replace("\"", "");
						if (ir_Saldo.AltKonto.ToLower().Equals("a1b1c"))
						{
							continue;
						}
						if (double.TryParse(ir_Saldo.AltKonto, out double result))
						{
							ir_Saldo.AltKonto = result.ToString();
						}
						// Ledger balances convert the number through Int64 first, so a non-numeric
						// ledger account throws here and goes to the error dialog.
						ir_Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(ir_Saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
						string[] short_Konto = ir_Saldo.KONTO.Split('.');
						if (short_Konto.Length > 1)
						{
							// Only the main account is kept for balances; the sub-account part
							// after the dot is dropped.
							ir_Saldo.KONTO = short_Konto[0];
						}
						// Rows whose converted main account is not an integer are skipped without
						// any rejection entry.
						if (!long.TryParse(ir_Saldo.KONTO, out long testZahl))
						{
							continue;
						}
					}
					else
					{
						continue;
					}
					// VO_GJSH is read first so that its side letter can be applied when VO_GJ is
					// parsed next.
					if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("VO_GJSH", out Index))
					{
						vortarOGJsh = ir_zeile[Index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("VO_GJ", out Index))
					{
						// VO_GJ must hold an en-US number; a missing VO_GJ column leaves the
						// opening fields unset.
						ir_Saldo.EbSaldo = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						if (!string.IsNullOrEmpty(vortarOGJsh))
						{
							// The sign letter is compared case-sensitively, so only an uppercase
							// "H" makes the opening balance negative.
							if (vortarOGJsh.Equals("H"))
							{
								ir_Saldo.EbSaldo *= -1;
							}
						}
						// EbSoll and EbHaben are both non-negative, and only one of them is set
						// per row.
						if (ir_Saldo.EbSaldo < 0)
						{
							// Example: an EbSaldo of -250 gives EbHaben 250 and leaves EbSoll
							// unset.
							ir_Saldo.EbHaben = ir_Saldo.EbSaldo * -1;
						}
						else
						{
							ir_Saldo.EbSoll = ir_Saldo.EbSaldo;
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SO_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							// A leading minus is removed and reapplied, so "-100.00" gives -100.
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("HA_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					// bei Kaps2 können allerdings in den Spalten SO_GJ HA_GJ negative Werte stehet
					ir_Saldo.JahrBewegung = Math.Round(ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					// SaldoLetzterMonat receives the year's debit and credit totals together with
					// faktoren.
					ir_Saldo.SaldoLetzterMonat(ir_Saldo.JvkzSoll, ir_Saldo.JvkZHaben, faktoren);
					ir_Saldo.EndSaldo = Math.Round(ir_Saldo.EbSaldo + ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					string Beschriftung = string.Empty;
					// The label is looked up by the converted account, so it is found only when a
					// master file for that account was read earlier in the same run.
					if (Dict_Beschriftungen.ContainsKey(ir_Saldo.KONTO))
					{
						Beschriftung = Dict_Beschriftungen[ir_Saldo.KONTO];
					}
					ir_Saldo.BEZEICHNUNG = Beschriftung;
					ir_Saldo.TypKonto = "S";
					thirdPartyProvidersImport.ListeSaldenSachkonten.Add(ir_Saldo);
					// Opening-balance postings are produced only when the balance is non-zero and
					// the posting-set preparation mode is 0. Otherwise only the balance record is
					// kept.
					if (ir_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
					{
						// Automatisch erzeugte Saldovorträge erhalten Belegart "SV".
						Buchung kontoBlattSachkonten = new Buchung();
						// The opening posting is dated to the fiscal-year start, which
						// DateTime.Parse reads in the current culture.
						kontoBlattSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
						kontoBlattSachkonten.WjMonat = 1;  // muß immer auf 1 stehen, da Saldovorträge immer nur in der Anfangsbilanz erscheinen.
						kontoBlattSachkonten.KaldenderJahrMonat = System.DateTime.Parse(kontoBlattSachkonten.BUCHUNGSDATUMTAG).Month.ToString();
						kontoBlattSachkonten.KaldenderJahrJahr = System.DateTime.Parse(kontoBlattSachkonten.BUCHUNGSDATUMTAG).Year.ToString();
						kontoBlattSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattSachkonten.AltKonto = ir_Saldo.AltKonto;
						kontoBlattSachkonten.KONTO = ir_Saldo.KONTO;
						// The skip list is consulted only for the generated opening posting; the
						// balance record itself stays in the list.
						bool check = false;
						if (double.TryParse(kontoBlattSachkonten.AltKonto, out double resultNumeric))
						{
							check = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(kontoBlattSachkonten.AltKonto).ToString());
						}
						else
						{
							check = kontenrahmen_Alt.SkipKonto_Check(ir_Saldo.AltKonto);
						}
						if (check)
						{
							// This continue skips only the generated opening posting. The balance
							// record was already added to ListeSaldenSachkonten above.
							continue;
						}
						// BELEGNR "SV" and a BELEGDATUM equal to the posting date mark the
						// generated row.
						kontoBlattSachkonten.BELEGNR = "SV";
						kontoBlattSachkonten.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						// Opening-balance postings are dated to the first day of the fiscal year,
						// carry BELEGNR "SV" and are booked against the configured
						// balance-carryforward contra account.
						kontoBlattSachkonten.BUCHUNGSSL = "7";
						kontoBlattSachkonten.BELEGDATUM = kontoBlattSachkonten.BUCHUNGSDATUMTAG;
						// BETRAG carries the signed opening balance, so an opening balance on the
						// credit side becomes a negative posting.
						kontoBlattSachkonten.BETRAG = ir_Saldo.EbSaldo;
						kontoBlattSachkonten.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattSachkonten);


					}
				}
				catch (Exception ex)
				{
					if (ir_Saldo.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			LFieldZeileData.Clear();
			// Every kept balance passed the integer check above, so the sort can convert each
			// KONTO.
			thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads debtor balances from fdkdes.csv with the same arithmetic as the ledger balances,
		/// keyed by DE_KONTO with a "D" prefix. It has no fixed-account check and no skip-list test
		/// for its opening postings.
		/// </summary>
		private void Salden_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			List<string[]> LFieldZeileData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			int zaehler = 0;
			foreach (var ir_zeile in LFieldZeileData)
			{
				Sachkonto ir_Sachkonto = new Sachkonto();
				Saldo ir_Saldo = new Saldo();
				try
				{
					ir_Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					ir_Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					ir_Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					string vortarOGJsh = string.Empty;
					string alteKontoBez_BEZEICHNUNG_Help = string.Empty;
					string AlteKontoBez_Help = string.Empty;
					if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("DE_KONTO", out int Index))
					{
						// The prefixed raw number, such as "D123", goes through
						// Konverter_Konto_Kontenplan to find the target account.
						ir_Saldo.AltKonto = "D" + ir_zeile[Index].Replace("\"", "");
						ir_Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(ir_Saldo.AltKonto, faktoren.KrWechselAktiv);
						// Debtor balances skip rows whose converted account is not numeric,
						// silently and without any rejection entry.
						if (double.TryParse(ir_Saldo.KONTO, out double result))
						{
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
					if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("VO_GJSH", out Index))
					{
						vortarOGJsh = ir_zeile[Index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("VO_GJ", out Index))
					{
						ir_Saldo.EbSaldo = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						if (!string.IsNullOrEmpty(vortarOGJsh))
						{
							if (vortarOGJsh.Equals("H"))
							{
								ir_Saldo.EbSaldo *= -1;
							}
						}
						if (ir_Saldo.EbSaldo < 0)
						{
							ir_Saldo.EbHaben = ir_Saldo.EbSaldo * -1;
						}
						else
						{
							ir_Saldo.EbSoll = ir_Saldo.EbSaldo;
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SO_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("HA_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					ir_Saldo.JahrBewegung = Math.Round(ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					ir_Saldo.SaldoLetzterMonat(ir_Saldo.JvkzSoll, ir_Saldo.JvkZHaben, faktoren);
					ir_Saldo.EndSaldo = Math.Round(ir_Saldo.EbSaldo + ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					string Beschriftung = string.Empty;
					// Debtor labels come from the debtor master, which must have been read before
					// this method for a label to appear.
					if (Dict_Beschriftungen.ContainsKey(ir_Saldo.KONTO))
					{
						Beschriftung = Dict_Beschriftungen[ir_Saldo.KONTO];
					}
					ir_Saldo.BEZEICHNUNG = Beschriftung;
					ir_Saldo.TypKonto = "D";
					thirdPartyProvidersImport.ListeSaldenDebitoren.Add(ir_Saldo);
					// Debtor opening postings are built whenever the balance is non-zero and the
					// mode is 0; no skip list is consulted here.
					if (ir_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
					{
						// Automatisch erzeugte Saldovorträge erhalten Belegart "SV".
						Buchung kontoBlattDebitoren = new Buchung();
						kontoBlattDebitoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
						kontoBlattDebitoren.WjMonat = 1;  // muß immer auf 1 stehen, da Saldovorträge immer nur in der Anfangsbilanz erscheinen.
						kontoBlattDebitoren.KaldenderJahrMonat = System.DateTime.Parse(kontoBlattDebitoren.BUCHUNGSDATUMTAG).Month.ToString();
						kontoBlattDebitoren.KaldenderJahrJahr = System.DateTime.Parse(kontoBlattDebitoren.BUCHUNGSDATUMTAG).Year.ToString();
						kontoBlattDebitoren.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattDebitoren.AltKonto = ir_Saldo.AltKonto;
						kontoBlattDebitoren.KONTO = ir_Saldo.KONTO;
						kontoBlattDebitoren.BELEGNR = "SV";
						// Debtor opening postings use Neu_Skr_Sv_Deb as contra account.
						kontoBlattDebitoren.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						kontoBlattDebitoren.BUCHUNGSSL = "7";
						kontoBlattDebitoren.BELEGDATUM = kontoBlattDebitoren.BUCHUNGSDATUMTAG;
						kontoBlattDebitoren.BETRAG = ir_Saldo.EbSaldo;
						kontoBlattDebitoren.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattDebitoren);
					}
				}
				catch (Exception ex)
				{
					if (ir_Saldo.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			LFieldZeileData.Clear();
			thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
		/// <summary>
		/// Reads creditor balances from fdkkrs.csv like Salden_Debitoren, keyed by KR_KONTO with a
		/// "K" prefix, and skips the fixed creditor account first.
		/// </summary>
		private void Salden_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			System.Globalization.CultureInfo enUS = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
			List<string[]> LFieldZeileData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			int zaehler = 0;
			foreach (var ir_zeile in LFieldZeileData)
			{
				Sachkonto ir_Sachkonto = new Sachkonto();
				Saldo ir_Saldo = new Saldo();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					ir_Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					ir_Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					ir_Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					string vortarOGJsh = string.Empty;
					string alteKontoBez_BEZEICHNUNG_Help = string.Empty;
					string AlteKontoBez_Help = string.Empty;
					if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("KR_KONTO", out int Index))
					{
						// Creditor balances skip the same fixed creditor account as the master
						// data and the postings.
						ir_Saldo.AltKonto = "K" + ir_zeile[Index].Replace("\"", "");
						if (ir_Saldo.AltKonto.ToLower().Equals("k1t892"))
						{
							continue;
						}
						ir_Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(ir_Saldo.AltKonto, faktoren.KrWechselAktiv);
						if (double.TryParse(ir_Saldo.KONTO, out double result))
						{
						}
						else
						{
							// Creditor balances with a non-numeric converted account are skipped
							// silently.
							continue;
						}
					}
					else
					{
						continue;
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("VO_GJSH", out Index))
					{
						vortarOGJsh = ir_zeile[Index].Replace("\"", "");
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("VO_GJ", out Index))
					{
						ir_Saldo.EbSaldo = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						if (!string.IsNullOrEmpty(vortarOGJsh))
						{
							if (vortarOGJsh.Equals("H"))
							{
								ir_Saldo.EbSaldo *= -1;
							}
						}
						if (ir_Saldo.EbSaldo < 0)
						{
							ir_Saldo.EbHaben = ir_Saldo.EbSaldo * -1;
						}
						else
						{
							ir_Saldo.EbSoll = ir_Saldo.EbSaldo;
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SO_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkzSoll = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("HA_GJ", out Index))
					{
						if (ir_zeile[Index].Replace("\"", "").StartsWith("-"))
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", "").Replace("-", string.Empty), enUS) * -1;
						}
						else
						{
							ir_Saldo.JvkZHaben = Convert.ToDouble(ir_zeile[Index].Replace("\"", ""), enUS);
						}
					}
					ir_Saldo.JahrBewegung = Math.Round(ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					ir_Saldo.SaldoLetzterMonat(ir_Saldo.JvkzSoll, ir_Saldo.JvkZHaben, faktoren);
					ir_Saldo.EndSaldo = Math.Round(ir_Saldo.EbSaldo + ir_Saldo.JvkzSoll - ir_Saldo.JvkZHaben, 2);
					string Beschriftung = string.Empty;
					// Creditor labels come from the creditor master read earlier in DatenEinlesen.
					if (Dict_Beschriftungen.ContainsKey(ir_Saldo.KONTO))
					{
						Beschriftung = Dict_Beschriftungen[ir_Saldo.KONTO];
					}
					ir_Saldo.BEZEICHNUNG = Beschriftung;
					ir_Saldo.TypKonto = "K";
					thirdPartyProvidersImport.ListeSaldenKreditoren.Add(ir_Saldo);
					if (ir_Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
					{
						// Automatisch erzeugte Saldovorträge erhalten Belegart "SV".
						Buchung kontoBlattKreditoren = new Buchung();
						kontoBlattKreditoren.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
						kontoBlattKreditoren.WjMonat = 1;   // muß immer auf 1 stehen, da Saldovorträge immer nur in der Anfangsbilanz erscheinen.
						kontoBlattKreditoren.KaldenderJahrMonat = System.DateTime.Parse(kontoBlattKreditoren.BUCHUNGSDATUMTAG).Month.ToString();
						kontoBlattKreditoren.KaldenderJahrJahr = System.DateTime.Parse(kontoBlattKreditoren.BUCHUNGSDATUMTAG).Year.ToString();
						kontoBlattKreditoren.MANDANT = faktoren.Mandant_Nummer_Neu;
						kontoBlattKreditoren.AltKonto = ir_Saldo.AltKonto;
						kontoBlattKreditoren.KONTO = ir_Saldo.KONTO;
						kontoBlattKreditoren.BELEGNR = "SV";
						// Creditor opening postings use Neu_Skr_Sv_Kred as contra account.
						kontoBlattKreditoren.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						kontoBlattKreditoren.BUCHUNGSSL = "7";
						kontoBlattKreditoren.BELEGDATUM = kontoBlattKreditoren.BUCHUNGSDATUMTAG;
						kontoBlattKreditoren.BETRAG = ir_Saldo.EbSaldo;
						kontoBlattKreditoren.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(kontoBlattKreditoren);
					}
				}
				catch (Exception ex)
				{
					if (ir_Saldo.ErrorResult(ex, zaehler).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			LFieldZeileData.Clear();
			// The final creditor balance list is ordered by target account number.
			thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}
	}
}
