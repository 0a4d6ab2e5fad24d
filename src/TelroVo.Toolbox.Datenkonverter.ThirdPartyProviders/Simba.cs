/*
 * Converts a tax-audit export folder into the target system's import lists. CanConvert recognises
 * the export by its file names. MandantenstammAusWirtschaftsjahr (one client) and
 * MandantenAlleEinlesen (a batch) take client data, fiscal year and account lengths from index.xml
 * and kontenplan.asc. DatenEinlesen then runs the conversion in a fixed order: column maps from
 * index.xml, chart of accounts, balances, collective accounts, postings, then fixed assets.
 * Private dictionaries and the cached postings rows carry results from each step to the next, and
 * static Buchungskreis state links client detection to posting conversion.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders {
	/// <summary>
	/// Provider implementation whose instance fields are shared state between the conversion steps.
	/// Several are filled by one private method and read by another, so the call order in
	/// DatenEinlesen matters. Some fields are never cleared, so values can persist when one
	/// instance is used for more than one import.
	/// </summary>
	public class Simba : IThirdPartyProvider {
		/// <summary>
		/// Cache of parsed postings rows, filled on the first GetBuchungen call and then reused by
		/// both Verdichtungskonten and Buchungen. It is never reset, so later calls on the same
		/// instance get the first file's rows whatever path they pass.
		/// </summary>
		private List<string[]> listeBuchungen;
		/// <summary>
		/// Old account number to short label. Kontenplan fills it and Saldenliste reads it for
		/// balance labels, so Kontenplan has to run first. DatenEinlesen clears it at the start of
		/// each run.
		/// </summary>
		private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
		/// <summary>
		/// Old personal account number to the account from column 23 or 24 of its postings group.
		/// Verdichtungskonten fills it and Kontenplan reads it. It is never cleared; when a key
		/// already exists, the first value is kept.
		/// </summary>
		private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
		/// <summary>
		/// Set of distinct account numbers (key equals value) from column 7 of the balance file. It
		/// filters which chart rows Kontenplan converts, and it is the exact set of accounts for
		/// which Saldenliste builds balances.
		/// </summary>
		private Dictionary<string, string> Dict_Einzelne_Konten = new Dictionary<string, string>();
		/// <summary>
		/// Field name to column position for the asset file, filled by DatenfelderErmitteln.
		/// Entries are only added and never cleared, so the first position seen for a name is kept.
		/// </summary>
		private Dictionary<string, int> Dict_Anlagenbuchhaltung = new Dictionary<string, int>();
		/// <summary>
		/// Account numbers (the values are always 0) that receive the partner number from the GesNr
		/// column in Buchungen. DatenEinlesen rebuilds it on every run and only fills it when the
		/// old chart is "3".
		/// </summary>
		private Dictionary<string, int> Dict_Gesellschafterkonten = new Dictionary<string, int>();
		private bool blnIndexXmlFehlerhaft;

		public string Aufbereitungsart {
			get { return "BSL 4"; }
		}

		/// <summary>
		/// Only this flag and the two properties below it are settable. Every other flag returns a
		/// fixed value that the host UI reads to enable or pre-check its controls.
		/// </summary>
		public bool cbx_Aufbereitung_Enabled { get; set; }

		public bool Controlling_Verwaltung {
			get { return true; }
		}

		public bool Steuerschluessel_Verwaltung {
			get { return false; }
		}

		public bool chk_Anlagenbuchhaltung_Enabled {
			get { return true; }
		}

		public bool chk_Anlagenbuchhaltung_Checked {
			get { return true; }
		}

		public bool chk_Buchungen_Enabled {
			get { return true; }
		}

		public bool chk_Buchungen_Checked {
			get { return true; }
		}

		public bool chk_Debitoren_Enabled {
			get { return true; }
		}

		public bool chk_Debitoren_Checked {
			get { return true; }
		}

		public bool chk_Finanzbuchhaltung_Enabled {
			get { return true; }
		}

		public bool chk_Finanzbuchhaltung_Checked {
			get { return true; }
		}

		public bool chk_Kreditoren_Enabled {
			get { return true; }
		}

		public bool chk_Kreditoren_Checked {
			get { return true; }
		}

		/// <summary>
		/// Disabled but checked, so the client master data is always part of the conversion and the
		/// user cannot deselect it.
		/// </summary>
		public bool chk_Mandant_Enabled {
			get { return false; }
		}

		public bool chk_Mandant_Checked {
			get { return true; }
		}

		/// <summary>
		/// Open-item lists are both disabled and unchecked, so they are never offered for this
		/// provider.
		/// </summary>
		public bool chk_OpListen_Enabled {
			get { return false; }
		}

		public bool chk_OpListen_Checked {
			get { return false; }
		}

		public bool chk_Sachkonten_Enabled {
			get { return true; }
		}

		public bool chk_Sachkonten_Checked {
			get { return true; }
		}

		public bool chk_SaldenListen_Enabled {
			get { return true; }
		}

		public bool chk_SaldenListen_Checked {
			get { return true; }
		}

		public bool Dokumente_Aufbereiten {
			get { return true; }
		}

		public bool FreieFelder {
			get { return false; }
		}

		public bool skipKonten_Standard {
			get { return false; }
		}

		/// <summary>
		/// Prefix handling is switched off completely: every prefix flag is false and both prefix
		/// values are 0.
		/// </summary>
		public bool Praefix_Freischalten {
			get { return false; }
		}

		public bool Praefix_Chk_Ersetzen_Checked {
			get { return false; }
		}

		public bool Praefix_Chk_Voranstellen_Checked {
			get { return false; }
		}

		public bool Praefix_Chk_Ersetzen_Enabled {
			get { return false; }
		}

		public bool Praefix_Chk_Voranstellen_Enabled {
			get { return false; }
		}

		public int Praefix_Txt_Debitoren_Value {
			get { return 0; }
		}

		public int Praefix_Txt_Kreditoren_Value {
			get { return 0; }
		}

		/// <summary>
		/// The class does not override ToString, so Object.ToString returns the fully qualified
		/// type name. Callers take the text after the last dot as the provider label stored on
		/// Mandantenstamm and ArchivDVD.
		/// </summary>
		public string NameDerKlasse {
			get { return ToString(); }
		}

		/// <summary>
		/// Defaults to automatic processing; the host can overwrite this and the next property.
		/// </summary>
		public bool Automatically { get; set; } = true;

		public bool Buchungskreisverwaltung { get; set; } = true;

		/// <summary>
		/// Windows code page 1252, used for every read of the .asc and .csv files in this class.
		/// .NET Framework provides it without registering an extra encoding provider.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

		/// <summary>
		/// Returns true only when all three markers occur among the given paths. The file name,
		/// lower-cased, must contain "_bb.asc", must contain "kontenplan.asc", and must equal
		/// "index.xml" exactly. Example: "12_BB.ASC", "Kontenplan.asc" and "INDEX.XML" give true;
		/// without the index file the result is false. An empty sequence gives false.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos) {
			var strBuchungsstapel = "_bb.asc";
			var strKontenplan = "kontenplan.asc";
			var strIndexXml = "index.xml";

			var blnGefundenBB = false;
			var blnGefundenKontenplan = false;
			var blnGefundenIndexXml = false;

			foreach (var FremdanbieterInfo in FremdanbieterInfos) {
				var info = new FileInfo(FremdanbieterInfo);

				if (info.Name.ToLower().Contains(strBuchungsstapel)) {
					blnGefundenBB = true;
				}
				if (info.Name.ToLower().Contains(strKontenplan)) {
					blnGefundenKontenplan = true;
				}
				// Only index.xml is matched by equality; the other two markers are substring
				// tests, so any name ending in them counts.
				if (info.Name.ToLower().Equals(strIndexXml)) {
					blnGefundenIndexXml = true;
				}
			}
			return blnGefundenBB && blnGefundenKontenplan && blnGefundenIndexXml;
		}

		/// <summary>
		/// Returns a new one-element list on every call. SetControls compares against that entry.
		/// </summary>
		public List<string> EmbeddedProvider() {
			//Provider mit Eingebundenen Dateien (hard-coded)
			return new List<string> {
				"Simba"
			};
		}

		/// <summary>
		/// True only when ProviderName equals the embedded name exactly, with case-sensitive string
		/// equality; any other name, or null, gives false.
		/// </summary>
		public Boolean SetControls(string ProviderName) {
			var ret = false;

			foreach (var provider in EmbeddedProvider()) {
				if (provider == ProviderName) {
					ret = true;
					break;
				}
			}
			return ret;
		}

		/// <summary>
		/// Parses the postings file into semicolon-split rows only once per instance.
		/// Verdichtungskonten and Buchungen both call this, so the second caller reuses the same
		/// list, including its header row.
		/// </summary>
		private List<string[]> GetBuchungen(string path) {
			if (listeBuchungen == null) {
				listeBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
			}
			return listeBuchungen;
		}

		/// <summary>
		/// Builds exactly one Mandantenstamm for the export under PathZeitraum and always returns
		/// it in a one-element list. It first checks plausibility, then rejects folders holding
		/// more than one kontenplan.asc, then reads supplier name and location, the fiscal year,
		/// the Kasse/Bank reference accounts and account lengths, the booking circles and the
		/// client number. Finally it overlays a saved master record if there is one. An empty
		/// Mandantennummer in the result marks failure for the caller.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren) {
			var analyse = new Analyse();
			var MandantenAlle = new List<Mandantenstamm>();
			FileInfo di;

			var oMandant = new Mandantenstamm();

			// Only the manual detection mode runs the external plausibility check, which sets
			// oMandant.Result. Any other mode counts as passed.
			if (ErkennungArt == "manuell") {
				analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, oMandant);
			} else {
				oMandant.Result = true;
			}

			if (oMandant.Result == false) {
				// When the user confirms the error dialog, the method returns right away with an
				// empty client number. Any other answer skips all detection and goes on to the
				// saved-master lookup at the end, still returning oMandant.
				if (analyse.ErrorResult(ProviderName).ToString() == "OK") {
					oMandant.Mandantennummer = string.Empty;
					MandantenAlle.Add(oMandant);
					return MandantenAlle;
				}
			} else {
				var listKontenPlan = new List<string>();

				// The search is recursive over all subfolders. Each kontenplan.asc stands for one
				// fiscal year, so more than one match means several years were selected together.
				var filesKontenPlan = from file in Directory.EnumerateFiles(PathZeitraum, "kontenplan.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file;
				listKontenPlan = filesKontenPlan.ToList();

				if (listKontenPlan.Count > 1) {
					// Error_AnzahlJahre_Result reports the number of years found. The caller then
					// gets a failed result with an empty client number, and no further file is
					// read.
					var strResult = oMandant.Error_AnzahlJahre_Result(listKontenPlan.Count, NameDerKlasse.Split('.').Last());
					listKontenPlan.Clear();
					oMandant.Mandantennummer = string.Empty;
					oMandant.Result = false;
					MandantenAlle.Add(oMandant);
					return MandantenAlle;
				}

				var files = new List<string>();
				//Mandantenstamm
				try {
					// First pass over every index.xml: the supplier's name, location and source
					// folder are taken from each DataSupplier element. With several files or
					// suppliers, the last one processed wins.
					foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories)) {
						di = new FileInfo(file);
						var strName = di.Directory.Name;

						var nodeDataSupplier = new List<string>();
						var xmldoc2 = new XmlDocument();
						xmldoc2.Load(di.FullName);

						var DataSupplier = xmldoc2.DocumentElement.GetElementsByTagName("DataSupplier");
						for (int k = 0; k < DataSupplier.Count; k++) {
							// Removing every '/' turns closing tags into opening tags, so
							// splitting on the three opening tags leaves the texts at fixed
							// positions. Example: "<Name>A &amp;
							// B</Name><Location>Town</Location><Comment>x</Comment>" splits into
							// "", "A &amp; B", "", "Town", "", "x", "". This also removes any
							// slash inside the texts themselves.
							nodeDataSupplier.Add(DataSupplier[k].InnerXml.Replace("/", ""));
						}

						for (int k = 0; k < nodeDataSupplier.Count; k++) {
							string[] delimiterChars = { "<Name>", "<Location>", "<Comment>" };
							var values = nodeDataSupplier[k].Split(delimiterChars, StringSplitOptions.None);
							// Index 1 is the name text and index 3 the location text. The escaped
							// ampersand is replaced with the word "und", so "A &amp; B" becomes "A
							// und B".
							oMandant.Name1 = values[1].Replace("&amp;", "und");
							oMandant.Kurzbezeichnung = oMandant.Name1;
							oMandant.Ort = values[3];
							oMandant.PathOriginalFibu = di.DirectoryName;
							oMandant.Provider = NameDerKlasse.Split('.').Last();
							oMandant.Result = true;
						}
					}
				} catch (Exception ex) {
					// Any failure in this pass, for example an XML error or a supplier without a
					// Location tag, only shows a message and detection continues.
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				//Mandantenstamm und Kundendaten
				try {
					// Second pass over each index.xml: it collects all table URLs and finds the
					// first validity period, which sets the fiscal year. A failure anywhere in the
					// block ends the pass with a message.
					foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories)) {
						files = new List<string>();
						di = new FileInfo(file);
						oMandant.PathOriginalFibu = di.DirectoryName;

						var xmldoc3 = new XmlDocument();
						var Zeit = new Zeitraum();
						var ListeZeitraum = new List<Zeitraum>();
						try {
							xmldoc3.Load(di.FullName);
							// The URL texts are collected in document order and then sorted. Later
							// the client number is taken from the first entry of this sorted list.
							var nodeUrl = xmldoc3.DocumentElement.GetElementsByTagName("URL");
							for (int k = 0; k < nodeUrl.Count; k++) {
								files.Add(nodeUrl[k].InnerXml);
							}
							files = files.OrderBy(q => q).ToList();
						} catch (Exception) {
							//ignored

						}

						Zeit = new Zeitraum();
						ListeZeitraum = new List<Zeitraum>();
						var xmldoc1 = new XmlDocument();
						xmldoc1.Load(di.FullName);
						// Every Media//Table is compared with each URL. Only tables whose URL text
						// equals a collected URL contribute a period, so at most one Zeitraum is
						// added per matching table.
						var nodesTable = xmldoc1.DocumentElement.SelectNodes("//Media//Table");
						try {
							for (int k = 0; k < files.Count; k++) {
								foreach (XmlNode xmlNodeTable in nodesTable) {
									if ((xmlNodeTable.SelectSingleNode("URL").InnerText ?? "") == (files[k] ?? "")) {
										var xnodeMedia = xmlNodeTable.SelectSingleNode("Validity");
										try {
											// Takes the first Validity child that has both From
											// and To; children without them throw and are skipped
											// by continue. The break stops after the first
											// complete period.
											foreach (XmlNode node in xnodeMedia.ChildNodes) {
												Zeit = new Zeitraum();
												Zeit.Datei = files[k];
												try {
													Zeit.Anfang = node.SelectSingleNode("From").InnerText;
													Zeit.Ende = node.SelectSingleNode("To").InnerText;
												} catch (Exception) {
													continue;
												}

												ListeZeitraum.Add(Zeit);
												break;
											}
										} catch (Exception) {
											//ignored
										}
									}
								}
							}
						} catch (Exception) {
							//ignored
						}


						//Wirtschaftsjahr
						var strResult = new List<string>();
						// Only the first period found is used, joined as "From;To". If no period
						// was found, strResult[0] throws, and the outer catch shows the message
						// and leaves the fiscal-year fields unset.
						foreach (Zeitraum DatumZeitraum in ListeZeitraum) {
							strResult.Add(DatumZeitraum.Anfang + ";" + DatumZeitraum.Ende);
							break;
						}

						var separator = new string[1];
						separator[0] = ";";
						var zeiten = strResult[0].Split(separator, StringSplitOptions.None);
						// With the de-DE culture the '/' in a format stands for the culture's date
						// separator '.', so "01.07.2020" matches "dd/MM/yyyy". Only the begin date
						// is tested; the end date is assumed to have the same layout.
						var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
						var result = DateTime.TryParseExact(zeiten[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out var parsedDate);

						if (result == true) {
							// Parsed case, layout dd.MM.yyyy: day, month and year are read by
							// position. Example: "01.07.2020" gives Tag "01", Monat "07", Jahr
							// "2020", and Jahr also becomes the client year.
							oMandant.WjBeginn = zeiten[0];
							oMandant.WjBeginnTag = zeiten[0].Substring(0, 2);
							oMandant.WjBeginnMonat = zeiten[0].Substring(3, 2);
							oMandant.WjBeginnJahr = zeiten[0].Substring(6, 4);
							oMandant.Jahr = oMandant.WjBeginnJahr;

							oMandant.WjEnde = zeiten[1];
							oMandant.WjEndeTag = zeiten[1].Substring(0, 2);
							oMandant.WjEndeMonat = zeiten[1].Substring(3, 2);
							oMandant.WjEndeJahr = zeiten[1].Substring(6, 4);
						} else {
							// Unparsed case, assumed layout yyyyMMdd: "20200701" gives Jahr
							// "2020", Monat "07", Tag "01", and WjBeginn is rebuilt as
							// "01.07.2020". Shorter strings throw and end up in the catch below.
							oMandant.WjBeginnTag = zeiten[0].Substring(6, 2);
							oMandant.WjBeginnMonat = zeiten[0].Substring(4, 2);
							oMandant.WjBeginnJahr = zeiten[0].Substring(0, 4);
							oMandant.Jahr = oMandant.WjBeginnJahr;
							oMandant.WjBeginn = oMandant.WjBeginnTag + "." + oMandant.WjBeginnMonat + "." + oMandant.WjBeginnJahr;

							oMandant.WjEndeTag = zeiten[1].Substring(6, 2);
							oMandant.WjEndeMonat = zeiten[1].Substring(4, 2);
							oMandant.WjEndeJahr = zeiten[1].Substring(0, 4);
							oMandant.WjEnde = oMandant.WjEndeTag + "." + oMandant.WjEndeMonat + "." + oMandant.WjEndeJahr;
						}
					}
				} catch (Exception ex) {
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}

				//Personenlaenge
				try {
					// Finds reference accounts in the chart of accounts by label prefix and then
					// derives the personal account lengths. Any exception here, for example a row
					// with fewer than three columns, abandons the whole section silently and
					// leaves the lengths unset.
					var debitoren_List = new List<int>();
					var kreditoren_List = new List<int>();
					var personenkonten = new List<int>();
					var strConsoleSkr1 = string.Empty;
					var strConsoleSkr2 = string.Empty;
					var strConsoleSkr1_Text = string.Empty;
					var strConsoleSkr2_Text = string.Empty;
					var strConsoleSkr3_Text = string.Empty;
					var strConsoleSkr4_Text = string.Empty;
					var strConsoleAllCompanyId = string.Empty;

					var listKontenplan = new List<string>();
					var listKontenplanInhalt = new List<string>();
					// Only the first kontenplan.asc found is read; the check above already
					// rejected folders with more than one.
					listKontenplan = (from file in Directory.EnumerateFiles(PathZeitraum, "kontenplan.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();

					if (listKontenplan.Count > 0) {
						listKontenplanInhalt = File.ReadAllLines(listKontenplan[0], encoding).ToList();

						// Each of the five scans stops at the first row whose label (column 1,
						// quotes removed, lower-cased) starts with its prefix. The header row is
						// included in the scan. A scan that finds nothing leaves its value empty.
						for (int i = 0; i < listKontenplanInhalt.Count; i++) {
							var inhalt = listKontenplanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
							if (inhalt.StartsWith("kasse")) { //KasseId
								// The account number is column 0 with quotes and every upper-case
								// 'S' removed. The Int64 round trip then drops leading zeros:
								// "\"S01000\"" becomes "01000" and then "1000". A non-numeric rest
								// throws and abandons the section.
								strConsoleSkr1_Text = listKontenplanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
								var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr1_Text));
								strConsoleSkr1_Text = ergebnis;
								break;
							}
						}

						for (int i = 0; i < listKontenplanInhalt.Count; i++) {
							var inhalt = listKontenplanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
							if (inhalt.StartsWith("bank")) { //BankId
								strConsoleSkr1 = listKontenplanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
								var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr1));
								strConsoleSkr1 = ergebnis;
								break;
							}
						}

						for (int i = 0; i < listKontenplanInhalt.Count; i++) {
							var inhalt = listKontenplanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
							if (inhalt.StartsWith("edv")) { //Summe
								strConsoleSkr3_Text = listKontenplanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
								var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr3_Text));
								strConsoleSkr3_Text = ergebnis;
								break;
							}
						}

						for (int i = 0; i < listKontenplanInhalt.Count; i++) {
							var inhalt = listKontenplanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
							if (inhalt.StartsWith("verbindl. aus l u l")) { //Kreditoren
								strConsoleSkr4_Text = listKontenplanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
								var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr4_Text));
								strConsoleSkr4_Text = ergebnis;
								break;
							}
						}

						for (int i = 0; i < listKontenplanInhalt.Count; i++) {
							var inhalt = listKontenplanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
							if (inhalt.StartsWith("forderungen a. lief. u. leistg")) { //Debitoren
								strConsoleSkr2 = listKontenplanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
								var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr2));
								strConsoleSkr2 = ergebnis;
								break;
							}
						}

						// The variable names do not follow the prefixes: strConsoleSkr1 holds the
						// bank account and strConsoleSkr1_Text the cash account. SkrParameter
						// receives them positionally and sets LaengeSachkonten, which the
						// following check reads. The company id is always passed empty.
						oMandant.SkrParameter(oMandant, strConsoleSkr1, strConsoleSkr2, strConsoleAllCompanyId, strConsoleSkr1_Text, strConsoleSkr3_Text, strConsoleSkr2_Text, strConsoleSkr4_Text);

						if (!string.IsNullOrEmpty(oMandant.LaengeSachkonten)) {
							oMandant.Art_Laenge_Sachkonten = "ermittelt";
						}


						// Skips the header and classifies each row by column 2 ("debitor" or
						// "kreditor", in any case). Only account numbers longer than the
						// general-account length are kept as lengths. Example: with
						// LaengeSachkonten "4", debtor "10001" (5 digits) is kept and "1200" is
						// ignored.
						foreach (string strbuchung in listKontenplanInhalt.Skip(1)) {
							if (!string.IsNullOrEmpty(strbuchung)) {
								if ((strbuchung.Split(';').ElementAt(2).Replace("\"", string.Empty)).ToLower() == "debitor") {
									var intLaengeDebitor = Convert.ToInt32((strbuchung.Split(';').ElementAt(0).Replace("\"", string.Empty)).Length);
									if (intLaengeDebitor > Convert.ToInt32(oMandant.LaengeSachkonten)) {
										// Debtor lengths go into kreditoren_List and
										// debitoren_List, creditor lengths into personenkonten and
										// debitoren_List. Personen_Laengen receives the three
										// lists in this order.
										kreditoren_List.Add(intLaengeDebitor);
										debitoren_List.Add(intLaengeDebitor);
									}
								} else if ((strbuchung.Split(';').ElementAt(2).Replace("\"", string.Empty)).ToLower() == "kreditor") {
									var intLaengeKreditor = Convert.ToInt32((strbuchung.Split(';').ElementAt(0).Replace("\"", string.Empty)).Length);
									if (intLaengeKreditor > Convert.ToInt32(oMandant.LaengeSachkonten)) {
										personenkonten.Add(intLaengeKreditor);
										debitoren_List.Add(intLaengeKreditor);
									}
								}
							}
						}
						oMandant.Personen_Laengen(oMandant, kreditoren_List, personenkonten, debitoren_List);
						// A failed length check ends detection here with an empty client number;
						// the booking circle and client-number steps are skipped.
						if (oMandant.Result == false) {
							oMandant.Mandantennummer = string.Empty;
							MandantenAlle.Add(oMandant);
							return MandantenAlle;
						}

						if (!string.IsNullOrEmpty(oMandant.LaengePersonenkonten)) {
							oMandant.Art_Laenge_Personenkonten = "ermittelt";
						}
					}
					listKontenplan.Clear();
					listKontenplanInhalt.Clear();

				} catch (Exception ex) {
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
				}
				//Buchungskreise wegen Umleitung
				try {
					// Resets the static Buchungskreis lists, which Buchungen later reads through
					// Dict_Buchungskreise_Umleitung. A failure in this block leaves them empty or
					// partly filled and continues silently.
					var listGefunden = new List<string>();
					var listInhaltAsc = new List<string>();
					var buchungskreis = new Buchungskreis();
					Buchungskreis.listBuKrAlt = new List<Buchungskreis>();
					Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();

					listGefunden = (from file in Directory.EnumerateFiles(PathZeitraum, "*_bb.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();

					if (listGefunden.Count > 0) {
						// The file's header line is removed by Skip(1), and the loop starts at
						// index 0, so every data line is read.
						// Column 25 holds the booking circle code.
						listInhaltAsc = File.ReadAllLines(listGefunden[0], encoding).Skip(1).ToList();

						for (var i = 0; i < listInhaltAsc.Count; i++) {
							buchungskreis = new Buchungskreis();
							buchungskreis.NummerAlt = listInhaltAsc[i].Split(';').ElementAt(25).Replace("\"", string.Empty);
							// An empty code maps to circle 0 "Standard" and "s" in any case to
							// circle 1 "Kreis 1". Any other code keeps the NummerNeu and Name that
							// a new Buchungskreis starts with.
							if (string.IsNullOrEmpty(buchungskreis.NummerAlt)) { //Leere Buchungskreisnummer = nichts
								buchungskreis.NummerNeu = 0;
								buchungskreis.Name = "Standard";
							} else if (buchungskreis.NummerAlt.ToLower().Equals("s")) {
								buchungskreis.NummerNeu = 1;
								buchungskreis.Name = "Kreis 1";
							}
							// Keeps only the first entry per old code, then sorts by new number,
							// so the Standard circle comes before circle 1.
							if (Buchungskreis.listBuKrAlt.Exists(x => x.NummerAlt == buchungskreis.NummerAlt) == false) {
								Buchungskreis.listBuKrAlt.Add(buchungskreis);
							}
						}
						listGefunden.Clear();
						listInhaltAsc.Clear();
						Buchungskreis.listBuKrAlt = Buchungskreis.listBuKrAlt.OrderBy(x => x.NummerNeu).ToList();
					}

					if (faktoren.Buchungskreise_Aufbereitung_Art != null) {
						// The redirection map from old code to new number is filled only when the
						// preparation type equals this exact lower-case literal; otherwise it
						// stays empty, and Buchungen then assigns a circle only to empty codes.
						if (faktoren.Buchungskreise_Aufbereitung_Art.Equals("addison")) {
							if (Buchungskreis.listBuKrAlt.Count > 0) {
								foreach (var listBuchungkreise in Buchungskreis.listBuKrAlt) {
									if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(listBuchungkreise.NummerAlt) == false) {
										Buchungskreis.Dict_Buchungskreise_Umleitung.Add(listBuchungkreise.NummerAlt, listBuchungkreise.NummerNeu);
									}
								}
							}
						}
					}
				} catch (Exception) {
					//ignored
				}
				//Konverter Mandantennummer
				for (int k = 0; k < files.Count; k++) {
					// The client number is the text before the first '_' of the first sorted URL
					// that contains ".ASC" in upper case. Example:
					// "12345_BB.ASC" gives "12345". With no such URL the number stays unset. files
					// comes from the last index.xml of the second pass.
					if (files[k].Contains(".ASC")) {
						var namenUeberschrift = files[k].Split('_');
						oMandant.Mandantennummer = namenUeberschrift[0];
						break;
					}
				}
			}

			//MandantenstammGespeichert
			var fileGespeichert = from file in Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories) select file;
			// A saved master file anywhere below the folder is applied last, so its values take
			// effect after all detected values. It also runs on the branch where the error dialog
			// was not confirmed.
			var listMandantGesp = fileGespeichert.ToList();

			if (listMandantGesp.Count > 0) {
				oMandant.MandantenstammGespeichert(oMandant, listMandantGesp);
			}

			MandantenAlle.Add(oMandant);
			return MandantenAlle;
		}

		/// <summary>
		/// Batch detection for many clients below pathImportMandant. It first reads the client list
		/// CSV into client number to taxation type. Then each folder that holds a kontenplan.asc is
		/// treated as one client, with the same detection steps as
		/// MandantenstammAusWirtschaftsjahr. Each valid client goes into ListeMandantenAlle
		/// together with an ArchivDVD entry. When the CSV is missing or yields no numeric client
		/// number, nothing is added.
		/// </summary>
		public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten) {
			var listDateneDateien = new List<string>();
			//Menge Filia Bestand
			var dictClients = new Dictionary<string, string>();

			var pathFiliaBestand = string.Empty;
			// The client list has a fixed file name and must sit directly in the import folder; it
			// is not searched in subfolders.
			pathFiliaBestand = System.IO.Path.Combine(pathImportMandanten, "pm_tax_anlagen projektaufnahme.csv");
			if (File.Exists(pathFiliaBestand)) {
				var di = new FileInfo(pathFiliaBestand);
				var header = new Dictionary<string, int>();
				var dataFirma = new List<string>();

				var listePruefung = File.ReadAllLines(pathFiliaBestand, encoding).ToList();

				var iCount = 0;
				// The first three lines are skipped, so the fourth line of the file is the header.
				// Each line is parsed on its own, first with quote handling; if that throws, it is
				// parsed again without quotes. If the second attempt also throws, the exception
				// leaves the method.
				foreach (string row in listePruefung.Skip(3)) {
					string[] fields;
					var mdtNr = string.Empty;
					var versteuerung = string.Empty;
					try {
						var csvSplitWithoutQuot = new StringReader(row);
						var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
						firmenParser.Delimiters = new[] { ";" };
						firmenParser.TextFieldType = FieldType.Delimited;
						firmenParser.HasFieldsEnclosedInQuotes = true;
						fields = firmenParser.ReadFields();
						firmenParser.Dispose();
						csvSplitWithoutQuot.Dispose();
						csvSplitWithoutQuot = null;
					} catch (Exception) {
						var csvSplitWithoutQuot = new StringReader(row);
						var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
						firmenParser.Delimiters = new[] { ";" };
						firmenParser.TextFieldType = FieldType.Delimited;
						firmenParser.HasFieldsEnclosedInQuotes = false;
						fields = firmenParser.ReadFields();
						firmenParser.Dispose();
						csvSplitWithoutQuot.Dispose();
						csvSplitWithoutQuot = null;
					}

					// The first parsed row maps each header text to its column position. For a
					// duplicate header the first position is kept, though the position counter
					// still advances.
					if (iCount == 0) {
						//Header
						var iHeaderFieldCount = 0;
						foreach (var headerField in fields) {
							if (!header.ContainsKey(headerField.ToString())) {
								header.Add(headerField.ToString(), iHeaderFieldCount);
							}
							iHeaderFieldCount++;
						}
						iCount++;
						continue;
					}

					if (header.TryGetValue("Mdt-Nr.", out var iRueckgabe)) {
						// A missing "Mdt-Nr." column leaves mdtNr empty, so the row is dropped by
						// the numeric check below.
						mdtNr = fields[iRueckgabe].Replace("\"", string.Empty);
					}
					//Versteuerung
					if (header.TryGetValue("Versteuerungsart", out iRueckgabe)) {
						versteuerung = fields[iRueckgabe].Replace("\"", string.Empty);
						// Any text containing "soll" becomes "soll". Otherwise any text containing
						// "ist" becomes "ist", so the "soll" test wins when both occur, and
						// everything else becomes "frei". If the column is missing, the value
						// stays empty.
						if (versteuerung.ToLower().Contains("soll")) {
							versteuerung = "soll";
						} else if (versteuerung.ToLower().Contains("ist")) {
							versteuerung = "ist";
						} else {
							versteuerung = "frei";
						}
					}

					// Only numeric client numbers are kept, and the first row per number wins.
					// Example: "10023" is kept, while "n/a" and "" are dropped.
					if (long.TryParse(mdtNr, out _)) {
						if (!dictClients.ContainsKey(mdtNr)) {
							dictClients.Add(mdtNr, versteuerung);
						}
					}
				}
			}

			if (File.Exists(pathFiliaBestand)) {
				if (dictClients.Count > 0) {
					//Mandantenstamm und Kundendaten
					var files = new List<string>();
					var listeManadatenEinleseAlle = new List<string>();
					var listeMandantAlle = new List<Mandantenstamm>();

					// Each kontenplan.asc found recursively defines one client; its folder is
					// where the index.xml and postings file are looked up.
					listDateneDateien = (from file in Directory.EnumerateFiles(pathImportMandanten, "kontenplan.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();
					foreach (var datei in listDateneDateien) {
						var oImportMandant = new Mandantenstamm();
						files = new List<string>();
						var di = new FileInfo(@datei);
						var strPath = string.Empty;
						strPath = di.DirectoryName;

						//Mandantenstamm
						var pfxPathIndexXml = string.Empty;
						pfxPathIndexXml = Path.Combine(strPath, "index.xml");

						// Same supplier parsing as the single-client detection; without an
						// index.xml in this exact folder, name and location stay unset.
						if (File.Exists(pfxPathIndexXml)) {
							di = new FileInfo(@pfxPathIndexXml);
							var strName = di.Directory.Name;

							var nodeDataSupplier = new List<string>();
							var xmldoc2 = new XmlDocument();
							xmldoc2.Load(di.FullName);
							var DataSupplier = xmldoc2.DocumentElement.GetElementsByTagName("DataSupplier");
							for (int k = 0; k < DataSupplier.Count; k++) {
								nodeDataSupplier.Add(DataSupplier[k].InnerXml.Replace("/", ""));
							}

							for (int k = 0; k < nodeDataSupplier.Count; k++) {
								string[] delimiterChars = { "<Name>", "<Location>", "<Comment>" };
								var values = nodeDataSupplier[k].Split(delimiterChars, StringSplitOptions.None);
								oImportMandant.Name1 = values[1].Replace("&amp;", "und");
								oImportMandant.Kurzbezeichnung = oImportMandant.Name1;
								oImportMandant.Ort = values[3];
								oImportMandant.PathOriginalFibu = di.DirectoryName;
								oImportMandant.Provider = NameDerKlasse.Split('.').Last();
								oImportMandant.Result = true;
							}
						}

						if (File.Exists(pfxPathIndexXml)) {
							// Fiscal-year detection as in the single-client path. A failure,
							// including a missing period, shows one message for this client and
							// the loop carries on with the remaining steps.
							try {
								files = new List<string>();
								di = new FileInfo(@pfxPathIndexXml);
								oImportMandant.PathOriginalFibu = di.DirectoryName;

								var xmldoc3 = new XmlDocument();
								var Zeit = new Zeitraum();
								var ListeZeitraum = new List<Zeitraum>();
								try {
									xmldoc3.Load(di.FullName);
									var nodeUrl = xmldoc3.DocumentElement.GetElementsByTagName("URL");
									for (int k = 0; k < nodeUrl.Count; k++) {
										files.Add(nodeUrl[k].InnerXml);
									}
									files = files.OrderBy(q => q).ToList();
								} catch (Exception) {
									//ignored
								}

								Zeit = new Zeitraum();
								ListeZeitraum = new List<Zeitraum>();
								var xmldoc1 = new XmlDocument();
								xmldoc1.Load(di.FullName);
								var nodesTable = xmldoc1.DocumentElement.SelectNodes("//Media//Table");
								try {
									for (int k = 0; k < files.Count; k++) {
										foreach (XmlNode xmlNodeTable in nodesTable) {
											if ((xmlNodeTable.SelectSingleNode("URL").InnerText ?? "") == (files[k] ?? "")) {
												var xnodeMedia = xmlNodeTable.SelectSingleNode("Validity");
												try {
													foreach (XmlNode node in xnodeMedia.ChildNodes) {
														Zeit = new Zeitraum();
														Zeit.Datei = files[k];
														try {
															Zeit.Anfang = node.SelectSingleNode("From").InnerText;
															Zeit.Ende = node.SelectSingleNode("To").InnerText;
														} catch (Exception) {
															continue;
														}

														ListeZeitraum.Add(Zeit);
														break;
													}
												} catch (Exception) {
													//ignored
												}
											}
										}
									}
								} catch (Exception) {
									//ignored
								}


								//Wirtschaftsjahr
								var strResult = new List<string>();
								foreach (Zeitraum DatumZeitraum in ListeZeitraum) {
									strResult.Add(DatumZeitraum.Anfang + ";" + DatumZeitraum.Ende);
									break;
								}

								string[] separator = { ";" };
								var zeiten = strResult[0].Split(separator, StringSplitOptions.None);
								var formats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
								var result = DateTime.TryParseExact(zeiten[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out var parsedDate);
								if (result == true) {
									oImportMandant.WjBeginn = zeiten[0];
									oImportMandant.WjBeginnTag = zeiten[0].Substring(0, 2);
									oImportMandant.WjBeginnMonat = zeiten[0].Substring(3, 2);
									oImportMandant.WjBeginnJahr = zeiten[0].Substring(6, 4);
									oImportMandant.Jahr = oImportMandant.WjBeginnJahr;

									oImportMandant.WjEnde = zeiten[1];
									oImportMandant.WjEndeTag = zeiten[1].Substring(0, 2);
									oImportMandant.WjEndeMonat = zeiten[1].Substring(3, 2);
									oImportMandant.WjEndeJahr = zeiten[1].Substring(6, 4);
								} else {
									// Same fallback for the yyyyMMdd layout as in the
									// single-client method; "20210101" becomes "01.01.2021".
									oImportMandant.WjBeginnTag = zeiten[0].Substring(6, 2);
									oImportMandant.WjBeginnMonat = zeiten[0].Substring(4, 2);
									oImportMandant.WjBeginnJahr = zeiten[0].Substring(0, 4);
									oImportMandant.Jahr = oImportMandant.WjBeginnJahr;
									oImportMandant.WjBeginn = oImportMandant.WjBeginnTag + "." + oImportMandant.WjBeginnMonat + "." + oImportMandant.WjBeginnJahr;

									oImportMandant.WjEndeTag = zeiten[1].Substring(6, 2);
									oImportMandant.WjEndeMonat = zeiten[1].Substring(4, 2);
									oImportMandant.WjEndeJahr = zeiten[1].Substring(0, 4);
									oImportMandant.WjEnde = oImportMandant.WjEndeTag + "." + oImportMandant.WjEndeMonat + "." + oImportMandant.WjEndeJahr;
								}
							} catch (Exception ex) {
								MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
							}
						}

						//Personenlaenge
						try {
							var debitoren_List = new List<int>();
							var kreditoren_List = new List<int>();
							var personenkonten = new List<int>();
							var strConsoleSkr1 = string.Empty;
							var strConsoleSkr2 = string.Empty;
							var strConsoleSkr1_Text = string.Empty;
							var strConsoleSkr2_Text = string.Empty;
							var strConsoleSkr3_Text = string.Empty;
							var strConsoleSkr4_Text = string.Empty;
							var strConsoleAllCompanyId = string.Empty;
							var listKontenPlan = new List<string>();
							var listKontenPlanInhalt = new List<string>();

							// This search is recursive from the client folder, so a kontenplan.asc
							// in a nested subfolder can be read in place of this folder's own
							// file, depending on enumeration order.
							listKontenPlan = (from file in Directory.EnumerateFiles(strPath, "kontenplan.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();

							if (listKontenPlan.Count > 0) {
								listKontenPlanInhalt = File.ReadAllLines(listKontenPlan[0], encoding).ToList();

								for (var i = 0; i < listKontenPlanInhalt.Count; i++) {
									var inhalt = listKontenPlanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
									if (inhalt.StartsWith("kasse")) { //KasseId
										strConsoleSkr1_Text = listKontenPlanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
										var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr1_Text));
										strConsoleSkr1_Text = ergebnis;
										break;
									}
								}

								for (var i = 0; i < listKontenPlanInhalt.Count; i++) {
									var inhalt = listKontenPlanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
									if (inhalt.StartsWith("bank")) { //BankId
										strConsoleSkr1 = listKontenPlanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
										var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr1));
										strConsoleSkr1 = ergebnis;
										break;
									}
								}

								for (var i = 0; i < listKontenPlanInhalt.Count; i++) {
									var inhalt = listKontenPlanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
									if (inhalt.StartsWith("edv")) { //Summe
										strConsoleSkr3_Text = listKontenPlanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
										var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr3_Text));
										strConsoleSkr3_Text = ergebnis;
										break;
									}
								}

								for (var i = 0; i < listKontenPlanInhalt.Count; i++) {
									var inhalt = listKontenPlanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
									if (inhalt.StartsWith("verbindl. aus l u l")) { //Kreditoren
										strConsoleSkr4_Text = listKontenPlanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
										var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr4_Text));
										strConsoleSkr4_Text = ergebnis;
										break;
									}
								}

								for (var i = 0; i < listKontenPlanInhalt.Count; i++) {
									var inhalt = listKontenPlanInhalt[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
									if (inhalt.StartsWith("forderungen a. lief. u. leistg")) { //Debitoren
										strConsoleSkr2 = listKontenPlanInhalt[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
										var ergebnis = Convert.ToString(Convert.ToInt64(strConsoleSkr2));
										strConsoleSkr2 = ergebnis;
										break;
									}
								}

								oImportMandant.SkrParameter(oImportMandant, strConsoleSkr1, strConsoleSkr2, strConsoleAllCompanyId, strConsoleSkr1_Text, strConsoleSkr3_Text, strConsoleSkr2_Text, strConsoleSkr4_Text);

								if (!string.IsNullOrEmpty(oImportMandant.LaengeSachkonten)) {
									oImportMandant.Art_Laenge_Sachkonten = "ermittelt";
								}


								foreach (string strbuchung in listKontenPlanInhalt.Skip(1)) {
									if (!string.IsNullOrEmpty(strbuchung)) {
										if ((strbuchung.Split(';').ElementAt(2).Replace("\"", string.Empty)).ToLower() == "debitor") {
											var intLaengeDebitor = Convert.ToInt32((strbuchung.Split(';').ElementAt(0).Replace("\"", string.Empty)).Length);
											if (intLaengeDebitor > Convert.ToInt32(oImportMandant.LaengeSachkonten)) {
												kreditoren_List.Add(intLaengeDebitor);
												debitoren_List.Add(intLaengeDebitor);
											}
										} else if ((strbuchung.Split(';').ElementAt(2).Replace("\"", string.Empty)).ToLower() == "kreditor") {
											var intLaengeKreditor = Convert.ToInt32((strbuchung.Split(';').ElementAt(0).Replace("\"", string.Empty)).Length);
											if (intLaengeKreditor > Convert.ToInt32(oImportMandant.LaengeSachkonten)) {
												personenkonten.Add(intLaengeKreditor);
												debitoren_List.Add(intLaengeKreditor);
											}
										}
									}
								}
								oImportMandant.Personen_Laengen(oImportMandant, kreditoren_List, personenkonten, debitoren_List);

								// Unlike the single-client path, a failed length check does not
								// stop processing: the client gets an empty number, goes into a
								// local list, and the steps below still run.
								if (oImportMandant.Result == false) {
									oImportMandant.Mandantennummer = string.Empty;
									listeMandantAlle.Add(oImportMandant);
								}
								if (!string.IsNullOrEmpty(oImportMandant.LaengePersonenkonten)) {
									oImportMandant.Art_Laenge_Personenkonten = "ermittelt";
								}
							}
							listKontenPlan.Clear();
							listKontenPlanInhalt.Clear();
						} catch (Exception) {
							//ignored
						}

						//Buchungskreise wegen Umleitung
						try {
							var listGefunden = new List<string>();
							var listInhaltAsc = new List<string>();
							var buchungskreis = new Buchungskreis();
							// Resets the static booking circle state for every client, so after
							// the loop it reflects only the last client. The redirection map is
							// only reset here and never filled.
							Buchungskreis.listBuKrAlt = new List<Buchungskreis>();
							Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();

							listGefunden = (from file in Directory.EnumerateFiles(strPath, "*_bb.asc".ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();

							if (listGefunden.Count > 0) {
								listInhaltAsc = File.ReadAllLines(listGefunden[0], encoding).Skip(1).ToList();

								for (var i = 0; i < listInhaltAsc.Count; i++) {
									buchungskreis = new Buchungskreis();
									buchungskreis.NummerAlt = listInhaltAsc[i].Split(';').ElementAt(25).Replace("\"", string.Empty);
									if (string.IsNullOrEmpty(buchungskreis.NummerAlt)) { //Leere Buchungskreisnummer = nichts
										buchungskreis.NummerNeu = 0;
										buchungskreis.Name = "Standard";
									} else if (buchungskreis.NummerAlt.ToLower().Equals("s")) {
										buchungskreis.NummerNeu = 1;
										buchungskreis.Name = "Kreis 1";
									}
									if (Buchungskreis.listBuKrAlt.Exists(x => x.NummerAlt == buchungskreis.NummerAlt) == false) {
										Buchungskreis.listBuKrAlt.Add(buchungskreis);
									}
								}
								listGefunden.Clear();
								listInhaltAsc.Clear();
								Buchungskreis.listBuKrAlt = Buchungskreis.listBuKrAlt.OrderBy(x => x.NummerNeu).ToList();
							}
						} catch (Exception) {
							//ignored
						}

						//Konverter Mandantennummer
						for (int k = 0; k < files.Count; k++) {
							// As in the single-client path, the number comes from the first URL
							// that contains ".ASC". The taxation type is set only when the number
							// appears in the client list; otherwise VersteuerungsArt keeps its default.
							if (files[k].Contains(".ASC")) {
								var namenUeberschrift = files[k].Split('_');
								oImportMandant.Mandantennummer = namenUeberschrift[0];
								if (!dictClients.ContainsKey(oImportMandant.Mandantennummer)) {
									break;
								}
								oImportMandant.VersteuerungsArt = dictClients[oImportMandant.Mandantennummer];
								break;
							}
						}

						//Check Laengen
						var strResultSKR = string.Empty;
						// The target chart number is looked up through Kontenrahmen from the old
						// chart and the general-account length and stored as text; without SKR or
						// length it stays empty.
						if (oImportMandant.SKR != null) {
							if (!string.IsNullOrEmpty(oImportMandant.LaengeSachkonten)) {
								var iErgebnisAddison = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(oImportMandant.SKR), Convert.ToInt32(oImportMandant.LaengeSachkonten));
								strResultSKR = iErgebnisAddison.ToString();
							}
						}
						// Only clients with both a chart and a general-account length are added.
						// The Convert calls in the initializer sit outside any try block, so a
						// non-numeric advisor or client number, or an empty personal-account
						// length, ends the whole batch with an exception.
						if (oImportMandant.SKR != null & !string.IsNullOrEmpty(oImportMandant.LaengeSachkonten)) {
							var Archiv = new ArchivDVD {
								Berater = Convert.ToInt64(oImportMandant.Beraternummer),
								Mandant_Nr_Alt = Convert.ToInt64(oImportMandant.Mandantennummer),
								Mandant_Nr_Neu = Convert.ToInt64(oImportMandant.Mandantennummer),
								Name1 = oImportMandant.Name1,
								Skr_Alt = Convert.ToInt32(oImportMandant.SKR),
								Laenge_Sachkonten_Alt = Convert.ToInt32(oImportMandant.LaengeSachkonten),
								Laenge_Personenkonten_Alt = Convert.ToInt32(oImportMandant.LaengePersonenkonten),
								Jahr = oImportMandant.Jahr,
								Skr_Neu_Basis = Convert.ToInt32(oImportMandant.SKR),
								Skr_Neu_Addison = strResultSKR,
								Laenge_Sachkonten_Neu = Convert.ToInt32(oImportMandant.LaengeSachkonten),
								Laenge_Personenkonten_Neu = Convert.ToInt32(oImportMandant.LaengePersonenkonten),
								Path_Umleitung = string.Empty,
								Provider = NameDerKlasse.Split('.').Last()
							};

							// The two lists grow in step, one Mandantenstamm and one ArchivDVD per
							// accepted client, so their entries correspond by position.
							thirdPartyProvidersImport.ListeMandantenAlle.Add(oImportMandant);
							thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(Archiv);
						} else {
							// Rejected clients are only reported; they do not appear in either
							// list.
							MessageBox.Show("Das Jahr " + oImportMandant.Jahr + " bei Mandant " + oImportMandant.Mandantennummer + " hat Fehler in den GDPdU Daten in der Datei kontenplan.asc und wird nicht in die Liste aufgenommen! ", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
						}
					}
				}
			}
		}

		/// <summary>
		/// Main conversion for one client and year below faktoren.Path_Import. The order matters:
		/// file discovery fills Dict_Einzelne_Konten, which Kontenplan needs; Kontenplan fills
		/// Dict_Beschriftungen, which Saldenliste needs; Verdichtungskonten fills the skip list
		/// before Buchungen reads postings. Asset data converts last, from lines read during
		/// discovery.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu) {
			thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
			Dict_Gesellschafterkonten = new Dictionary<string, int>();
			// Only these two are reset per run. Dict_Verdichtung, Dict_Einzelne_Konten (when
			// balances are not selected) and the postings cache can keep values from an earlier
			// run on the same instance.
			Dict_Beschriftungen.Clear();

			//Datenfileds einlesen
			var filesDaten = new List<string>();
			var path_Kontenplan = string.Empty;
			var path_Buchungssaetze = string.Empty;
			var path_Saldenliste = string.Empty;
			var path_Anlagenbuchhaltung = string.Empty;


			// Every .asc file found recursively is classified by name. When several files match
			// one category, the last one enumerated wins.
			foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.asc".ToLower(), System.IO.SearchOption.AllDirectories)) {
				//Dateiname
				var di = new FileInfo(file);
				var strName = di.Name.ToLower();
				//Kontenplan
				if (strName.Contains("kontenplan.asc")) {
					path_Kontenplan = di.FullName;
				} else if (strName.Contains("_bb.asc")) {
					path_Buchungssaetze = di.FullName;

					if (faktoren.Dokumente_Aufbereiten) {
						// Belege_Ermitteln runs here for each postings file found, and once more
						// before Buchungen, so with document preparation on it runs at least
						// twice.
						thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
					}
				} else if (strName.Contains("_kw.asc")) {
					path_Saldenliste = di.FullName;

					var strListSaldenlisteInhalt = new List<string>();
					// The balance path is recorded even when balances are not selected; in that
					// case Dict_Einzelne_Konten is not rebuilt.
					if (faktoren.Chk_Saldenlisten) {
						path_Saldenliste = di.FullName;
						try {
							Dict_Einzelne_Konten = new Dictionary<string, string>();
							strListSaldenlisteInhalt = File.ReadAllLines(path_Saldenliste, encoding).ToList();
							foreach (string strMonth in strListSaldenlisteInhalt.Skip(1)) {
								// Column 7 is used as the account number whatever the index.xml
								// says. Duplicates collapse, so each account appears once.
								var strKonto = strMonth.Split(';').ElementAt(7).Replace("\"", string.Empty);
								if (Dict_Einzelne_Konten.ContainsKey(strKonto) == false) {
									Dict_Einzelne_Konten.Add(strKonto, strKonto);
								}
							}
							strListSaldenlisteInhalt.Clear();
						} catch (Exception e) {
							// A read or split error only shows a message, leaving the dictionary
							// partly filled.
							MessageBox.Show(e.Message, "Hinweis Dictionary EinzelneKonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
				} else if (strName.Contains("_an.asc")) {
					path_Anlagenbuchhaltung = di.FullName;
					// The asset file is kept as raw lines; each of the asset passes re-parses them
					// with TextFieldParser.
					filesDaten = File.ReadAllLines(path_Anlagenbuchhaltung, encoding).ToList();
				}
			}

			// For old chart "3" these fixed account numbers are entered as decimal strings without
			// leading zeros: ranges 800–880, 900–920, 1800–1890 and 1900–1990, plus five single
			// numbers. Buchungen compares the old AltKonto and AltGegenkonto strings against these
			// keys.
			if (faktoren.Skr_Alt == "3") {
				for (var iKonto = 800; iKonto <= 880; iKonto++) {
					if (Dict_Gesellschafterkonten.ContainsKey(iKonto.ToString()) == false) {
						Dict_Gesellschafterkonten.Add(iKonto.ToString(), 0);
					}
				}
				for (var iKonto = 900; iKonto <= 920; iKonto++) {
					if (Dict_Gesellschafterkonten.ContainsKey(iKonto.ToString()) == false) {
						Dict_Gesellschafterkonten.Add(iKonto.ToString(), 0);
					}
				}
				for (var iKonto = 1800; iKonto <= 1890; iKonto++) {
					if (Dict_Gesellschafterkonten.ContainsKey(iKonto.ToString()) == false) {
						Dict_Gesellschafterkonten.Add(iKonto.ToString(), 0);
					}
				}
				for (var iKonto = 1900; iKonto <= 1990; iKonto++) {
					if (Dict_Gesellschafterkonten.ContainsKey(iKonto.ToString()) == false) {
						Dict_Gesellschafterkonten.Add(iKonto.ToString(), 0);
					}
				}

				if (Dict_Gesellschafterkonten.ContainsKey("9580") == false) {
					Dict_Gesellschafterkonten.Add("9580", 0);
				}
				if (Dict_Gesellschafterkonten.ContainsKey("9650") == false) {
					Dict_Gesellschafterkonten.Add("9650", 0);
				}
				if (Dict_Gesellschafterkonten.ContainsKey("9790") == false) {
					Dict_Gesellschafterkonten.Add("9790", 0);
				}
				if (Dict_Gesellschafterkonten.ContainsKey("9141") == false) {
					Dict_Gesellschafterkonten.Add("9141", 0);
				}
				if (Dict_Gesellschafterkonten.ContainsKey("9142") == false) {
					Dict_Gesellschafterkonten.Add("9142", 0);
				}
			}

			// Must run before the conversion steps, because they find every column by its field
			// name in the maps this call fills.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
			if (blnIndexXmlFehlerhaft) {
				return;
			}

			//Buchungskreis ermitteln
			Buchungskreis.Buchungskreise_Neu_Ermitteln(faktoren);

			//Verdichtungskonten
			if (!string.IsNullOrEmpty(path_Buchungssaetze)) {
				// Runs before Kontenplan, which reads Dict_Verdichtung. It must also run before
				// Buchungen because it refills kontenrahmen_Alt.dictSkipkonten.
				Verdichtungskonten(path_Buchungssaetze, faktoren, kontenrahmen_Alt);
			}

			//Kontenplan
			if (!String.IsNullOrEmpty(path_Kontenplan)) {
				// Without a chart file no master accounts are created, and Saldenliste finds no
				// labels in Dict_Beschriftungen.
				Kontenplan(path_Kontenplan, faktoren, kontenrahmen_Alt, kontenrahmen_Neu, thirdPartyProvidersImport);
			}

			//Salden
			if (!string.IsNullOrEmpty(path_Saldenliste)) {
				Saldenliste(path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			} else {
				// A missing balance file is reported but does not stop the conversion; postings
				// and assets are still processed.
				MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}

			//Buchungen
			if (!string.IsNullOrEmpty(path_Buchungssaetze)) {
				if (faktoren.Dokumente_Aufbereiten) {
					thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
				}

				// Reuses the rows cached by Verdichtungskonten; the file is not read again.
				Buchungen(path_Buchungssaetze, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}

			//Anlagenbuchhaltung
			if (!string.IsNullOrEmpty(path_Anlagenbuchhaltung)) {
				Anlagenbuchhaltung_Stamm(filesDaten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				// Frees the raw asset lines after all five asset passes have run.
				filesDaten.Clear();
			}
		}

		/// <summary>
		/// Builds the field name to column position maps for the chart, postings, balance and asset
		/// files from the first index.xml below Path_Import. Tables are matched by their URL text,
		/// and positions follow the order of the VariableLength children. The three import maps are
		/// replaced on every call; the asset map is only added to.
		/// </summary>
		private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren) {
			thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
			blnIndexXmlFehlerhaft = false;
			//Suchstring
			var filesIndexXml = "index.xml";

			//Datenfileds einlesen
			var files = new List<string>();

			// Only the first index.xml found is used; with several, the choice depends on
			// enumeration order.
			files = (from file in Directory.EnumerateFiles(faktoren.Path_Import, filesIndexXml.ToLower(), System.IO.SearchOption.AllDirectories) select file).ToList();

			if (files.Count > 0) {
				var PathMandant = new DirectoryInfo(files.First());

				// The path comes from enumeration, so normally it exists; the message only appears
				// if the file disappears between the search and this check.
				if (File.Exists(Path.Combine(PathMandant.FullName)) == false) {
					MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				if (File.Exists(Path.Combine(PathMandant.FullName))) {
					var xmldoc2 = new XmlDocument();
					try {
						xmldoc2.Load(Path.Combine(PathMandant.FullName));
						// A table without a URL child throws here; the outer catch then shows the
						// message and skips all remaining tables.
						foreach (XmlNode xmlNodeTable in xmldoc2.DocumentElement.SelectNodes("//Media//Table")) {
							//Konto
							if (xmlNodeTable.SelectSingleNode("URL").InnerText != null && xmlNodeTable.SelectSingleNode("URL").InnerText.ToLower().Equals("kontenplan.asc")) {
								// Only the chart file matches by exact name; the other files match
								// by the suffix they contain.
								var nodeVariableHeader = xmlNodeTable.SelectSingleNode("VariableLength");
								try {
									var iIndex = 0;
									// Children without a Name element are skipped before the
									// counter advances, so they take no position. Example:
									// children Name="Konto-Nr", a child without Name,
									// Name="Kontenbezeichnung" give positions 0 and 1.
									foreach (XmlNode node in nodeVariableHeader.ChildNodes) {
										var strDatenfeld = new Datenfeld();
										try {
											strDatenfeld.Feld = node.SelectSingleNode("Name").InnerText;
										} catch (Exception) {
											continue;
										}
										if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(strDatenfeld.Feld)) {
											thirdPartyProvidersImport.Dict_Kontenplan.Add(strDatenfeld.Feld, iIndex);
										}
										iIndex++;
									}
								} catch (Exception) {
									// A table without a VariableLength element throws on
									// ChildNodes and moves on to the next table, leaving that map
									// empty.
									continue;
								}
							}

							//Buchungen
							if (xmlNodeTable.SelectSingleNode("URL").InnerText != null && xmlNodeTable.SelectSingleNode("URL").InnerText.ToLower().Contains("_bb.asc")) {
								var nodeVariableHeader = xmlNodeTable.SelectSingleNode("VariableLength");
								try {
									var iIndex = 0;
									foreach (XmlNode node in nodeVariableHeader.ChildNodes) {
										var strDatenfeld = new Datenfeld();
										try {
											strDatenfeld.Feld = node.SelectSingleNode("Name").InnerText;
										} catch (Exception) {
											continue;
										}
										if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(strDatenfeld.Feld)) {
											thirdPartyProvidersImport.Dict_Buchungen.Add(strDatenfeld.Feld, iIndex);
										}
										iIndex++;
									}
								} catch (Exception) {
									continue;
								}
							}


							//Saldenliste
							if (xmlNodeTable.SelectSingleNode("URL").InnerText != null && xmlNodeTable.SelectSingleNode("URL").InnerText.ToLower().Contains("_kw.asc")) {
								var nodeVariableHeader = xmlNodeTable.SelectSingleNode("VariableLength");
								try {
									var iIndex = 0;
									foreach (XmlNode node in nodeVariableHeader.ChildNodes) {
										var strDatenfeld = new Datenfeld();
										try {
											strDatenfeld.Feld = node.SelectSingleNode("Name").InnerText;
										} catch (Exception) {
											continue;
										}
										if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(strDatenfeld.Feld)) {
											thirdPartyProvidersImport.Dict_Saldenliste.Add(strDatenfeld.Feld, iIndex);
										}
										iIndex++;
									}
								} catch (Exception) {
									continue;
								}
							}
							//Anlagenbuchhaltung
							if (xmlNodeTable.SelectSingleNode("URL").InnerText != null && xmlNodeTable.SelectSingleNode("URL").InnerText.ToLower().Contains("_an.asc")) {
								var nodeVariableHeader = xmlNodeTable.SelectSingleNode("VariableLength");
								try {
									var iIndex = 0;
									foreach (XmlNode node in nodeVariableHeader.ChildNodes) {
										var strDatenfeld = new Datenfeld();
										try {
											strDatenfeld.Feld = node.SelectSingleNode("Name").InnerText;
										} catch (Exception) {
											continue;
										}
										if (!Dict_Anlagenbuchhaltung.ContainsKey(strDatenfeld.Feld)) {
											Dict_Anlagenbuchhaltung.Add(strDatenfeld.Feld, iIndex);
										}
										iIndex++;
									}
								} catch (Exception) {
									//ignored
								}
							}
						}
					} catch (Exception ex) {
						// Shows the error and marks the run, so DatenEinlesen stops after this
						// call.
						blnIndexXmlFehlerhaft = true;
						MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK,
							MessageBoxIcon.Error);
					}
				}
				files.Clear();
			}
		}

		/// <summary>
		/// Links each personal account to an account from the same posting group and marks that
		/// account to be skipped in Buchungen. Rows are grouped by column 15, and columns 3, 7, 23
		/// and 24 are used by fixed position, not through the field map. The header row is included
		/// as one more row whose values do not parse and count as 0.
		/// </summary>
		private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt) {
			kontenrahmen_Alt.dictSkipkonten.Clear();
			var listInhaltAsc = GetBuchungen(path);

			try {
				// Per group: strKonto is the last account (column 7, else column 3) with more
				// digits than the old general-account length. strGegenkonto is the last nonzero
				// column 23, else column 24. Example: with length 4, column 7 "1200", column 3
				// "10001" and column 23 "1400" give "10001" mapped to "1400".
				foreach (IGrouping<string, string[]> fibuRow in listInhaltAsc.GroupBy(s => s[15])) {
					var strKonto = "0";
					var strGegenkonto = string.Empty;

					foreach (var eintrag in fibuRow) {
						var resultKonto = long.TryParse(eintrag[7].Replace("\"", ""), out var lngKonto);
						var resultGegenkonto = long.TryParse(eintrag[3].Replace("\"", ""), out var lngGegenkonto);
						if (resultKonto == false) { lngKonto = 0; }
						if (resultGegenkonto == false) { lngGegenkonto = 0; }

						if (Convert.ToInt64(lngKonto).ToString().Length > faktoren.Alt_Skr_Laenge_Sachkonten) {
							strKonto = lngKonto.ToString();
						} else if (Convert.ToInt64(lngGegenkonto).ToString().Length > faktoren.Alt_Skr_Laenge_Sachkonten) {
							strKonto = lngGegenkonto.ToString();
						}
					}
					foreach (var eintrag in fibuRow) {
						var resultVerrechnung = long.TryParse(eintrag[23].Replace("\"", ""), out var verrechnungskontoKonto);
						var resultVerrechnungGeg = long.TryParse(eintrag[24].Replace("\"", ""), out var verrechnungskontoGegenkonto);
						if (resultVerrechnung == false) { verrechnungskontoKonto = 0; }
						if (resultVerrechnungGeg == false) { verrechnungskontoGegenkonto = 0; }

						if (Convert.ToInt64(verrechnungskontoKonto) != 0) {
							strGegenkonto = eintrag[23].Replace("\"", "");
						} else if (Convert.ToInt64(verrechnungskontoGegenkonto) != 0) {
							strGegenkonto = eintrag[24].Replace("\"", "");
						}
					}

					// A group without a long account keeps "0" and is skipped. If a group has a
					// long account but no nonzero column 23 or 24, it is skipped as well.
					if (Convert.ToInt64(strKonto) > 0 && !string.IsNullOrEmpty(strGegenkonto) && Convert.ToInt64(strGegenkonto) != 0) {
						// The first mapping per personal account wins; the account taken from
						// column 23 or 24 goes into the skip list, so Buchungen drops postings on
						// it.
						if (!Dict_Verdichtung.ContainsKey(strKonto)) {
							Dict_Verdichtung.Add(strKonto, strGegenkonto);
						}
						if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(strGegenkonto)) {
							kontenrahmen_Alt.dictSkipkonten.Add(strGegenkonto, 0);
						}
					}
				}
			} catch (Exception e) {
				MessageBox.Show(e.Message);
			}
		}

		/// <summary>
		/// Converts the chart of accounts into master records. When balances are selected, only
		/// accounts listed in the balance file are taken. A row counts as a general account when its old number times
		/// Multiplikator_Sachkonten is below the new debtor start; all other rows become debtors or
		/// creditors. Afterwards each list is sorted numerically and deduplicated by new number.
		/// Abort answers in the dialogs return before sorting.
		/// </summary>
		private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			///KontenLaenge

			var listInhaltAsc = Faktoren.PrepareData(path, new[] { ";" }, encoding);

			var iCount = 0;
			// The header row is skipped; iCount counts data rows and is passed to the error dialog
			// as the row position.
			foreach (string[] line in listInhaltAsc.Skip(1)) {
				iCount++;
				var sachkonto = new Sachkonto();
				var unterkonto = new Unterkonto();
				var personenkonto = new Personenkonto();

				try {
					var strKonto = line[0].Replace("\"", "");

					// When balances are selected, accounts not in the balance file are dropped
					// silently.
					if (!faktoren.Chk_Saldenlisten || Dict_Einzelne_Konten.ContainsKey(strKonto)) {
						// Example: with Multiplikator_Sachkonten 10 and a debtor start of 100000,
						// account "1200" gives 12000 and becomes a general account; "10001" gives
						// 100010 and becomes a personal account.
						if (Convert.ToInt64(strKonto) * faktoren.Multiplikator_Sachkonten < Convert.ToInt64(faktoren.Neu_Skr_Von_Debitoren)) {
							// Sachkonten
							sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
							sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
							sachkonto.AltKonto = strKonto;

							//Konto
							if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Konto-Nr", out var iRueckgabe)) {
								// Without a "Konto-Nr" field in the map, every general account row
								// is skipped. The converted number comes from column 0, even if
								// the field is in another column.
								sachkonto.AltKonto = line[iRueckgabe].Replace("\"", "");
								sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(strKonto, faktoren.KrWechselAktiv);
							} else { continue; }

							//Beschriftung
							if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontenbezeichnung", out iRueckgabe)) {
								sachkonto.KURZBEZ = line[iRueckgabe].Replace("\"", "");
								// Any label containing '*' drops the whole account, so it appears
								// neither in the master list nor in the label map.
								if (sachkonto.KURZBEZ.Contains("*")) { continue; }
								sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
							}

							//Unterkonto
							//Verdichtungskonten
							var schlüsselUnterkonto = sachkonto.KONTO.Split('.');
							if (schlüsselUnterkonto.Length > 1) {
								sachkonto.KONTO = schlüsselUnterkonto[0];
								unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, schlüsselUnterkonto[1], sachkonto.BEZEICHNUNG, schlüsselUnterkonto[0]);
								sachkonto.KURZBEZ = "";
								sachkonto.BEZEICHNUNG = "";
							}

							//Sachkonten nur wenn Zahlen
							var erfolgt = double.TryParse(sachkonto.KONTO, out var ergebnisSachkonto);
							if (erfolgt) {
								sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
							} else {
								if (faktoren.KrWechselAktiv == false) {
									sachkonto.Abgelehnt = true;
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
									continue;
								} else if (faktoren.KrWechselAktiv) {
									continue;
								}
							}

							//Stamm
							thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
							//Beschriftung Ersatz
							if (Dict_Beschriftungen.ContainsKey(sachkonto.AltKonto) == false) {
								// The first label per old account wins. For accounts split into an
								// Unterkonto the stored label is the empty string cleared above.
								Dict_Beschriftungen.Add(sachkonto.AltKonto, sachkonto.KURZBEZ);
							}
							//Verdichtungskonten
							if (unterkonto.SATZARTUKTO == "UK") {
								// Only Unterkonten whose SATZARTUKTO is "UK" are kept.
								thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
							}
						} else {
							//Personenkonten
							personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
							personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
							personenkonto.AltKonto = strKonto;
							// Personal accounts are converted with the same converter, then
							// multiplied only when the multiplier is above 1. Example: "10001"
							// with multiplier 10 becomes "100010".
							personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(strKonto, faktoren.KrWechselAktiv);
							if (faktoren.Multiplikator_Personenkonten > 1) {
								personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
							}

							// A number outside the range from the new debtor start to the creditor
							// end opens a dialog. OK lists the account and skips it; any other
							// answer returns from Kontenplan, leaving later rows and the sorting
							// unprocessed.
							if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren) || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)) {
								if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK) {
									ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
									continue;
								} else {
									return;
								}
							}

							//Beschriftung
							if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontenbezeichnung", out var iRueckgabe)) {
								personenkonto.KURZBEZ = line[iRueckgabe].Replace("\"", "");
								personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
							}

							//Verdichtungskonten
							var strVerdichtungskonto = string.Empty;
							// Looks up the collective account from Verdichtungskonten; without an
							// entry, VERDICHTKONTO stays empty and is not converted.
							if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto)) {
								strVerdichtungskonto = Dict_Verdichtung[personenkonto.AltKonto];
							}
							personenkonto.VERDICHTKONTO = strVerdichtungskonto;
							if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO)) {
								personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
								personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
							}


							//Beschriftung Ersatz
							if (Dict_Beschriftungen.ContainsKey(personenkonto.AltKonto) == false) {
								Dict_Beschriftungen.Add(personenkonto.AltKonto, personenkonto.KURZBEZ);
							}

							//Debitorenkoten
							if ((Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) && (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)) {
								// Debtor only when strictly between the new end of general
								// accounts and the new creditor start; everything else, including
								// a value equal to the creditor start, becomes a creditor.
								thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
							} else {
								thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
							}
						}
					}
				} catch (Exception e) {
					// Any row error, such as a non-numeric account, opens a dialog with the row
					// count. OK skips the row; any other answer returns before sorting.
					if (sachkonto.ErrorResult(e, iCount).ToString() == "OK") {
						continue;
					} else {
						return;
					}
				}
			}
			listInhaltAsc.Clear();


			//Konten sortieren
			try {
				var query_1 = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonto => Convert.ToInt64(StammSachkonto.KONTO));
				thirdPartyProvidersImport.ListeStammSachkonten = query_1.ToList();
				var query_2 = from x in thirdPartyProvidersImport.ListeStammSachkonten group x by x.KONTO into y select y.First();
				thirdPartyProvidersImport.ListeStammSachkonten = query_2.ToList();

				var query_3 = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
				thirdPartyProvidersImport.ListeStammUnterkonten = query_3.ToList();
				var query_4 = from x in thirdPartyProvidersImport.ListeStammUnterkonten group x by x.KONTO into y select y.First();
				thirdPartyProvidersImport.ListeStammUnterkonten = query_4.ToList();

			} catch (Exception ex) {
				MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
			}

			try {
				var query_5 = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
				thirdPartyProvidersImport.ListeStammDebitoren = query_5.ToList();
				var query_6 = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
				thirdPartyProvidersImport.ListeStammKreditoren = query_6.ToList();
				var query_7 = from x in thirdPartyProvidersImport.ListeStammDebitoren group x by x.KONTO into y select y.First();
				thirdPartyProvidersImport.ListeStammDebitoren = query_7.ToList();
				var query_8 = from x in thirdPartyProvidersImport.ListeStammKreditoren group x by x.KONTO into y select y.First();
				thirdPartyProvidersImport.ListeStammKreditoren = query_8.ToList();
			} catch (Exception ex) {
				MessageBox.Show(ex.Message, "Hinweis Sortieren Personenkonten");
			}

		}

		/// <summary>
		/// Converts each postings row into a Buchung, resolving every column through Dict_Buchungen
		/// by field name. A missing field leaves its property at the default, except "Konto-Nr",
		/// without which every row is skipped. Rows on skipped accounts, rejected accounts or with
		/// a zero amount are not added. Any exception asks the user whether to continue with the
		/// next row or stop the whole method.
		/// </summary>
		private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var iCount = 0;
			var listInhaltAsc = GetBuchungen(path);
			foreach (var dateiZeile in listInhaltAsc.Skip(1)) {
				iCount++;
				var strBuchung = new Buchung();
				var unterkonto = new Unterkonto();

				///MANDANT
				try {
					strBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
					///KONTO
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto-Nr", out var iRueckgabe)) {
						strBuchung.AltKonto = dateiZeile[iRueckgabe].Replace("\"", "");
						// Account 0 is replaced by the clearing account Neu_Skr_VerrechnungsKonto.
						// A non-numeric account throws here and goes to the row error dialog.
						if (Convert.ToInt64(strBuchung.AltKonto) == 0) {
							strBuchung.AltKonto = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
						}
						// The double round trip removes leading zeros and decimal zeros: "01200"
						// becomes "1200".
						var ergebnisAltKonto = double.TryParse(strBuchung.AltKonto, out var ergebnisDoubleAltKonto);
						if (ergebnisAltKonto) {
							strBuchung.AltKonto = ergebnisDoubleAltKonto.ToString();
						}

						var swSkipKonto = false;
						var ergebnis = double.TryParse(strBuchung.AltKonto, out var ergebnisDouble);
						if (ergebnis) {
							// Numeric accounts are checked in normalised Int64 form, other values
							// as they stand; a true result drops the row without a note.
							swSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(strBuchung.AltKonto).ToString());
						} else {
							swSkipKonto = kontenrahmen_Alt.SkipKonto_Check(strBuchung.AltKonto);
						}
						if (swSkipKonto) { continue; }

						strBuchung.KONTO = strBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						// Ermitteln_Konto flags accounts it cannot convert; those rows are listed
						// for the user and not converted.
						if (strBuchung.Abgelehnt) {
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(strBuchung);
							continue;
						}
					} else {
						continue;
					}
					//GEGENKONTO
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out iRueckgabe)) {
						strBuchung.AltGegenkonto = dateiZeile[iRueckgabe].Replace("\"", "");
						var ergebnisAltGegenKonto = double.TryParse(strBuchung.AltGegenkonto, out var ergebnisDoubleAltGegenKonto);
						if (ergebnisAltGegenKonto) {
							strBuchung.AltGegenkonto = ergebnisDoubleAltGegenKonto.ToString();
						}

						strBuchung.GEGENKONTO = strBuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						if (strBuchung.Abgelehnt) {
							// For a rejected counter account the note shows the counter account in
							// the account fields, so the user sees the number that failed.
							strBuchung.AltKonto = strBuchung.AltGegenkonto;
							strBuchung.KONTO = strBuchung.GEGENKONTO;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(strBuchung);
							continue;
						}
					}
					///BUCHUNGSKREIS
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sbbkz", out iRueckgabe)) {
						// An empty code means circle 0. A code found in the redirection map gets
						// the mapped number; any other code leaves BUCHUNGSKREIS at the Buchung
						// default.
						if (!string.IsNullOrEmpty(dateiZeile[iRueckgabe].Replace("\"", ""))) {
							var strBuchungskreis = dateiZeile[iRueckgabe].Replace("\"", "");

							if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(strBuchungskreis)) {
								strBuchung.BUCHUNGSKREIS = Buchungskreis.Dict_Buchungskreise_Umleitung[strBuchungskreis];
							}
						} else {
							strBuchung.BUCHUNGSKREIS = 0;
						}
					}
					//Gesellschafter
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GesNr", out iRueckgabe)) {
						var strGesellschafter = dateiZeile[iRueckgabe].Replace("\"", "");
						if (!string.IsNullOrEmpty(strGesellschafter)) {

							// The partner number goes to the side whose old number is one of the
							// fixed numbers in Dict_Gesellschafterkonten, with the account side
							// tested first. If neither matches, for example whenever the old
							// chart is not "3", the number is dropped.
							if (Dict_Gesellschafterkonten.ContainsKey(strBuchung.AltKonto)) {
								strBuchung.UKONTO_KONTO = strGesellschafter;
							} else if (Dict_Gesellschafterkonten.ContainsKey(strBuchung.AltGegenkonto)) {
								strBuchung.UKONTO_GKONTO = strGesellschafter;
							}
						}
					}
					///BUCHUNGSSATZNUMMER

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BchgNr", out iRueckgabe)) {
						strBuchung.Buchungssatznummer = dateiZeile[iRueckgabe].Replace("\"", "");
					}

					///WjMonat, BUCHUNGSDATUMTAG
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Bchgs-ZR", out iRueckgabe)) {
						// Characters 5–6 of the period field are the fiscal month: "202003" gives
						// month 3. BuchungsMonat maps it to a date, whose calendar month and year
						// are read back by parsing its short-date text in the current culture.
						strBuchung.WjMonat = Convert.ToInt32(dateiZeile[iRueckgabe].Replace("\"", "").Substring(4, 2));
						strBuchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(strBuchung.WjMonat)).ToShortDateString();
						strBuchung.KaldenderJahrMonat = DateTime.Parse(strBuchung.BUCHUNGSDATUMTAG).Month.ToString();
						strBuchung.KaldenderJahrJahr = DateTime.Parse(strBuchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					//BELEGDATUM
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Bg-Datum", out iRueckgabe)) {
						// The document date is read as ddMMyyyy: "15032020" becomes "15.03.2020",
						// which Convert.ToDateTime parses with the current culture before it is
						// checked against the posting date.
						var strBelegdatumTag = dateiZeile[iRueckgabe].Replace("\"", "").Substring(0, 2);
						var strBelegdatumMonat = dateiZeile[iRueckgabe].Replace("\"", "").Substring(2, 2);
						var strBelegdatumJahr = dateiZeile[iRueckgabe].Replace("\"", "").Substring(4, 4);
						strBuchung.BELEGDATUM = strBelegdatumTag + "." + strBelegdatumMonat + "." + strBelegdatumJahr;
						strBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(strBuchung.BELEGDATUM), faktoren);
					}

					///BELEGNR
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg-Nr", out iRueckgabe)) {
						strBuchung.BELEGNR = dateiZeile[iRueckgabe].Replace("\"", "");
					}


					///KOST1
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KSt-Nr", out iRueckgabe)) {
						strBuchung.KOST1 = dateiZeile[iRueckgabe].Replace("\"", "");
						strBuchung.GKOST1 = strBuchung.KOST1;

						// Cost centre and cost unit numbers are replaced through the old chart's
						// maps when listed; the counter-side fields always get the same value.
						if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(strBuchung.KOST1)) {
							strBuchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[strBuchung.KOST1];
							strBuchung.GKOST1 = strBuchung.KOST1;
						}
					}
					///KOST2
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTR-Nr", out iRueckgabe)) {
						strBuchung.KOST2 = dateiZeile[iRueckgabe].Replace("\"", "");
						strBuchung.GKOST2 = strBuchung.KOST2;

						if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(strBuchung.KOST2)) {
							strBuchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[strBuchung.KOST2];
							strBuchung.GKOST2 = strBuchung.KOST2;
						}
					}

					///BUCHUNGSTEXT
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out iRueckgabe)) {
						// Semicolons in the posting text are replaced by '-', so the text holds no
						// semicolon.
						strBuchung.BUCHUNGSTEXT = dateiZeile[iRueckgabe].Replace("\"", "").Replace(";", "-");
					}
					///USTID
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt-IDNr", out iRueckgabe)) {
						strBuchung.BUCH_USTID = dateiZeile[iRueckgabe].Replace("\"", "");
					}
					///BETRAG
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out iRueckgabe)) {
						// The amount is parsed with the current culture. A zero amount drops the
						// row.
						strBuchung.BETRAG = Convert.ToDouble(dateiZeile[iRueckgabe].Replace("\"", ""));
						if (strBuchung.BETRAG == 0) {
							continue;
						}
					}
					///BETRAG Vorzeichen
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SoFkt", out iRueckgabe)) {
						strBuchung.BetragVorzeichen = dateiZeile[iRueckgabe].Replace("\"", "");
						// SoFkt "2" or "3" reverses the sign: an amount of 100 becomes -100. Any
						// other value keeps the sign.
						if (strBuchung.BetragVorzeichen == "2" || strBuchung.BetragVorzeichen == "3") {
							strBuchung.BETRAG *= -1;
						}
					}
					#region Dokumente
					///BELEGLINK
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsbeleg-Name", out iRueckgabe)) {
						// The document link is copied unchanged, and only for the combinations of
						// document flags and target software tested below; in all other cases
						// BELEGLINK stays unset while SuchstringBelegLink is still filled.
						if (faktoren.Dokumente_Aufbereiten) {
							strBuchung.SuchstringBelegLink = dateiZeile[iRueckgabe].Replace("\"", "");
							if (!string.IsNullOrEmpty(strBuchung.SuchstringBelegLink)) {
								if (faktoren.Dokumente_Filesystem == 1) {
									if (faktoren.ZalvoVo.ToLower() == "addison") {
										strBuchung.BELEGLINK = strBuchung.SuchstringBelegLink;
									} else if (faktoren.ZalvoVo.ToLower() == "akte") {
										strBuchung.BELEGLINK = strBuchung.SuchstringBelegLink;
									}
								} else if (faktoren.Dokumente_SBA == 1) {
									strBuchung.BELEGLINK = strBuchung.SuchstringBelegLink;
								} else if (faktoren.Dokumente_Docuware == 1) {
									strBuchung.BELEGLINK = strBuchung.SuchstringBelegLink;
								}
							}
						}
					}
					#endregion Dokumente
					///BUCHUNGSSL
					if (Convert.ToInt64(strBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(strBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach) {
						// Postings with either side equal to one of the three Sv accounts get key
						// "7" and also carry their amount in BetragSaldovortrag. All other
						// postings get "4".
						strBuchung.BUCHUNGSSL = "7";
						strBuchung.BetragSaldovortrag = strBuchung.BETRAG;
					} else if (Convert.ToInt64(strBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(strBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb) {
						strBuchung.BUCHUNGSSL = "7";
						strBuchung.BetragSaldovortrag = strBuchung.BETRAG;
					} else if (Convert.ToInt64(strBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(strBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred) {
						strBuchung.BUCHUNGSSL = "7";
						strBuchung.BetragSaldovortrag = strBuchung.BETRAG;
					} else {
						strBuchung.BUCHUNGSSL = "4";
					}

					thirdPartyProvidersImport.ListeBuchung.Add(strBuchung);
				} catch (Exception e) {
					// A row error asks the user: OK skips the row, any other answer stops
					// Buchungen and leaves the remaining rows unconverted.
					if (strBuchung.ErrorResult(e, iCount).ToString() == "OK") {
						continue;
					} else {
						return;
					}
				}
			}
		}

		/// <summary>
		/// Builds one Saldo per account listed in the balance file by scanning all balance rows for
		/// it, so the work grows with accounts times rows. Only months 1 and 12 are evaluated.
		/// Balances are then classified as general, debtor or creditor by the new number. Several
		/// old accounts converted to the same new number are summed into the first Saldo of that
		/// number.
		/// </summary>
		private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var listInhaltAsc = Faktoren.PrepareData(path, new[] { ";" }, encoding);
			var iCount = 0;
			///Summen
			foreach (KeyValuePair<string, string> keyValue in Dict_Einzelne_Konten) {
				var saldo = new Saldo();
				saldo.AltKonto = keyValue.Key;
				// The converter may return "main.sub"; only the main part is kept for the balance.
				saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
				saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
				saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
				saldo.BuKr = 0;
				saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

				// The label comes from Kontenplan, so it is only available when the chart was
				// converted earlier in the same run.
				if (Dict_Beschriftungen.ContainsKey(saldo.AltKonto)) {
					saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.AltKonto];
				}

				var schlüsselSaldenkonto = saldo.KONTO.Split('.');
				if (schlüsselSaldenkonto.Length > 1) {
					saldo.KONTO = schlüsselSaldenkonto[0];
				}

				saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

				///Zeilen pro Konto
				foreach (string[] dateiZeile in listInhaltAsc.Skip(1)) {
					// Field positions come from Dict_Saldenliste. A missing field leaves its value
					// empty, and the numeric conversions below then throw into the row error
					// dialog.
					try {
						var strKonto = string.Empty;
						var strGegenkonto = string.Empty;
						var strBuchungsmonat = string.Empty;
						var strBuchungsjahr = string.Empty;
						var doubleBetrag = 0.0;

						//Konto-Nr.
						if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto-Nr", out var iRueckgabe)) {
							strKonto = dateiZeile[iRueckgabe].Replace("\"", "");
						}
						//Gegenkonto
						if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Gegenkonto", out iRueckgabe)) {
							strGegenkonto = dateiZeile[iRueckgabe].Replace("\"", "");
						}
						//Bchgs-ZR
						if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Bchgs-ZR", out iRueckgabe)) {
							// The period field is yyyyMM: "202012" gives year "2020" and month
							// "12".
							strBuchungsjahr = dateiZeile[iRueckgabe].Replace("\"", "").Substring(0, 4);
							strBuchungsmonat = dateiZeile[iRueckgabe].Replace("\"", "").Substring(4, 2);
						}
						//Betrag
						if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Betrag", out iRueckgabe)) {
							doubleBetrag = Convert.ToDouble(dateiZeile[iRueckgabe].Replace("\"", ""));
						}

						// Compared numerically, so "01200" in the file matches account "1200".
						if (Convert.ToInt64(saldo.AltKonto) == Convert.ToInt64(strKonto)) {
							// Month 1 and month 12 values are added up.
							// Opening balance values are always assigned.
							if (Convert.ToInt32(strBuchungsmonat) == 1) {
								// Positive amounts count as debit and negative ones as credit,
								// stored positive. When the counter account equals
								// Neu_Skr_Sv_Sach, the amount is an opening balance. Example:
								// month 1, amount -250 with that counter account gives EbHaben
								// 250.
								if (Convert.ToDouble(doubleBetrag) > 0) {
									if (Convert.ToInt64(strGegenkonto) == faktoren.Neu_Skr_Sv_Sach) {
										saldo.EbSoll = Convert.ToDouble(doubleBetrag);
									} else {
										saldo.Soll01 += Convert.ToDouble(doubleBetrag);
									}
								} else {
									if (Convert.ToInt64(strGegenkonto) == faktoren.Neu_Skr_Sv_Sach) {
										saldo.EbHaben = Convert.ToDouble(doubleBetrag) * -1;
									} else {
										saldo.Haben01 += Convert.ToDouble(doubleBetrag) * -1;
									}
								}
							} else if (Convert.ToInt32(strBuchungsmonat) == 12) {
								if (Convert.ToDouble(doubleBetrag) > 0) {
									if (Convert.ToInt64(strGegenkonto) == faktoren.Neu_Skr_Sv_Sach) {
										saldo.EbSoll = Convert.ToDouble(doubleBetrag);
									} else {
										saldo.Soll12 += Convert.ToDouble(doubleBetrag);
									}
								} else {
									if (Convert.ToInt64(strGegenkonto) == faktoren.Neu_Skr_Sv_Sach) {
										saldo.EbHaben = Convert.ToDouble(doubleBetrag) * -1;
									} else {
										saldo.Haben12 += Convert.ToDouble(doubleBetrag) * -1;
									}
								}
							}
						}
					} catch (Exception e) {
						// OK skips the row; any other answer returns from Saldenliste, so the
						// current and all later accounts get no balance entry. iCount is not
						// advanced in this method and is always 0 here.
						if (saldo.ErrorResult(e, iCount).ToString() == "OK")
							continue;
						else {
							return;
						}
					}
				}

				// Example: EbSoll 1000, EbHaben 0, Soll01 200, Soll12 50, Haben01 0, Haben12 100
				// give EbSaldo 1000, JvkzSoll 250, JvkZHaben 100, JahrBewegung 150 and EndSaldo
				// 1150.
				saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
				saldo.JvkzSoll = Math.Round((saldo.Soll01 + saldo.Soll12), 2);
				saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben12, 2);
				saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
				saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);

				// Below the new debtor start means a general account ("S"). From there up to, but
				// not including, the creditor start means a debtor ("D"). Anything higher is a
				// creditor ("K").
				if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren) {
					saldo.TypKonto = "S";
					// Dict_Abgleich_Saldenliste holds the summed end balance per new number. The
					// first Saldo for a number is added to the list; later ones are folded into it
					// field by field, leaving JahrBewegung at the first Saldo's value.
					if (thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO) == false) {
						thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
					} else {
						var endSaldoAlt = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = endSaldoAlt + saldo.EndSaldo;

						var saldo_Alt = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
						if (saldo_Alt != null) {
							saldo_Alt.EbSoll += saldo.EbSoll;
							saldo_Alt.EbHaben += saldo.EbHaben;
							saldo_Alt.EbSaldo += saldo.EbSaldo;
							saldo_Alt.JvkzSoll += saldo.JvkzSoll;
							saldo_Alt.JvkZHaben += saldo.JvkZHaben;
							saldo_Alt.EndSaldo += saldo.EndSaldo;
							saldo_Alt.Soll01 += saldo.Soll01;
							saldo_Alt.Soll02 += saldo.Soll02;
							saldo_Alt.Soll03 += saldo.Soll03;
							saldo_Alt.Soll04 += saldo.Soll04;
							saldo_Alt.Soll05 += saldo.Soll05;
							saldo_Alt.Soll06 += saldo.Soll06;
							saldo_Alt.Soll07 += saldo.Soll07;
							saldo_Alt.Soll08 += saldo.Soll08;
							saldo_Alt.Soll09 += saldo.Soll09;
							saldo_Alt.Soll10 += saldo.Soll10;
							saldo_Alt.Soll11 += saldo.Soll11;
							saldo_Alt.Soll12 += saldo.Soll12;
							saldo_Alt.Soll13 += saldo.Soll13;
							saldo_Alt.Soll14 += saldo.Soll14;
							saldo_Alt.Haben01 += saldo.Haben01;
							saldo_Alt.Haben02 += saldo.Haben02;
							saldo_Alt.Haben03 += saldo.Haben03;
							saldo_Alt.Haben04 += saldo.Haben04;
							saldo_Alt.Haben05 += saldo.Haben05;
							saldo_Alt.Haben06 += saldo.Haben06;
							saldo_Alt.Haben07 += saldo.Haben07;
							saldo_Alt.Haben08 += saldo.Haben08;
							saldo_Alt.Haben09 += saldo.Haben09;
							saldo_Alt.Haben10 += saldo.Haben10;
							saldo_Alt.Haben11 += saldo.Haben11;
							saldo_Alt.Haben12 += saldo.Haben12;
							saldo_Alt.Haben13 += saldo.Haben13;
							saldo_Alt.Haben14 += saldo.Haben14;
						}

					}
				} else if (Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) {
					// Same merging rule as for general accounts, applied to the debtor list.
					saldo.TypKonto = "D";
					if (thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO) == false) {
						thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
					} else {
						var endSaldoAlt = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = endSaldoAlt + saldo.EndSaldo;

						var saldo_Alt = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
						if (saldo_Alt != null) {
							saldo_Alt.EbSoll += saldo.EbSoll;
							saldo_Alt.EbHaben += saldo.EbHaben;
							saldo_Alt.EbSaldo += saldo.EbSaldo;
							saldo_Alt.JvkzSoll += saldo.JvkzSoll;
							saldo_Alt.JvkZHaben += saldo.JvkZHaben;
							saldo_Alt.EndSaldo += saldo.EndSaldo;
							saldo_Alt.Soll01 += saldo.Soll01;
							saldo_Alt.Soll02 += saldo.Soll02;
							saldo_Alt.Soll03 += saldo.Soll03;
							saldo_Alt.Soll04 += saldo.Soll04;
							saldo_Alt.Soll05 += saldo.Soll05;
							saldo_Alt.Soll06 += saldo.Soll06;
							saldo_Alt.Soll07 += saldo.Soll07;
							saldo_Alt.Soll08 += saldo.Soll08;
							saldo_Alt.Soll09 += saldo.Soll09;
							saldo_Alt.Soll10 += saldo.Soll10;
							saldo_Alt.Soll11 += saldo.Soll11;
							saldo_Alt.Soll12 += saldo.Soll12;
							saldo_Alt.Soll13 += saldo.Soll13;
							saldo_Alt.Soll14 += saldo.Soll14;
							saldo_Alt.Haben01 += saldo.Haben01;
							saldo_Alt.Haben02 += saldo.Haben02;
							saldo_Alt.Haben03 += saldo.Haben03;
							saldo_Alt.Haben04 += saldo.Haben04;
							saldo_Alt.Haben05 += saldo.Haben05;
							saldo_Alt.Haben06 += saldo.Haben06;
							saldo_Alt.Haben07 += saldo.Haben07;
							saldo_Alt.Haben08 += saldo.Haben08;
							saldo_Alt.Haben09 += saldo.Haben09;
							saldo_Alt.Haben10 += saldo.Haben10;
							saldo_Alt.Haben11 += saldo.Haben11;
							saldo_Alt.Haben12 += saldo.Haben12;
							saldo_Alt.Haben13 += saldo.Haben13;
							saldo_Alt.Haben14 += saldo.Haben14;
						}
					}
				} else {
					// Same merging rule, applied to the creditor list.
					saldo.TypKonto = "K";
					if (thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO) == false) {
						thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
					} else {
						var endSaldoAlt = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
						thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = endSaldoAlt + saldo.EndSaldo;

						var saldo_Alt = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
						if (saldo_Alt != null) {
							saldo_Alt.EbSoll += saldo.EbSoll;
							saldo_Alt.EbHaben += saldo.EbHaben;
							saldo_Alt.EbSaldo += saldo.EbSaldo;
							saldo_Alt.JvkzSoll += saldo.JvkzSoll;
							saldo_Alt.JvkZHaben += saldo.JvkZHaben;
							saldo_Alt.EndSaldo += saldo.EndSaldo;
							saldo_Alt.Soll01 += saldo.Soll01;
							saldo_Alt.Soll02 += saldo.Soll02;
							saldo_Alt.Soll03 += saldo.Soll03;
							saldo_Alt.Soll04 += saldo.Soll04;
							saldo_Alt.Soll05 += saldo.Soll05;
							saldo_Alt.Soll06 += saldo.Soll06;
							saldo_Alt.Soll07 += saldo.Soll07;
							saldo_Alt.Soll08 += saldo.Soll08;
							saldo_Alt.Soll09 += saldo.Soll09;
							saldo_Alt.Soll10 += saldo.Soll10;
							saldo_Alt.Soll11 += saldo.Soll11;
							saldo_Alt.Soll12 += saldo.Soll12;
							saldo_Alt.Soll13 += saldo.Soll13;
							saldo_Alt.Soll14 += saldo.Soll14;
							saldo_Alt.Haben01 += saldo.Haben01;
							saldo_Alt.Haben02 += saldo.Haben02;
							saldo_Alt.Haben03 += saldo.Haben03;
							saldo_Alt.Haben04 += saldo.Haben04;
							saldo_Alt.Haben05 += saldo.Haben05;
							saldo_Alt.Haben06 += saldo.Haben06;
							saldo_Alt.Haben07 += saldo.Haben07;
							saldo_Alt.Haben08 += saldo.Haben08;
							saldo_Alt.Haben09 += saldo.Haben09;
							saldo_Alt.Haben10 += saldo.Haben10;
							saldo_Alt.Haben11 += saldo.Haben11;
							saldo_Alt.Haben12 += saldo.Haben12;
							saldo_Alt.Haben13 += saldo.Haben13;
							saldo_Alt.Haben14 += saldo.Haben14;
						}
					}
				}
			}
		}

		/// <summary>
		/// Converts each asset line, after the header at index 0, into an asset master record, its
		/// development record and an opening movement. Columns are read by fixed position and
		/// amounts with '.' as decimal separator. It then runs the four movement passes, which each
		/// re-parse the same lines. An error on one line shows a message and moves on to the next
		/// line.
		/// </summary>
		private void Anlagenbuchhaltung_Stamm(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var cultureUsDecimal = CultureInfo.CreateSpecificCulture("en-US");

			for (var i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++) {
				string[] fields;
				var wg = new Wirtschaftsgut();
				var inventarentwicklung = new Inventarentwicklung();
				var inventarbewegung = new InventarBewegung();
				try {
					// Each line is parsed alone, first with quoted fields; if that throws, it is
					// parsed again without quote handling. If the retry also throws, the exception
					// leaves the method.
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = true;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				} catch (Exception) {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = false;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				}

				try {
					wg.Buchungskreis = 0;
					wg.WgId = fields[0].Replace("\"", "");
					wg.Inventarnummer = fields[0].Replace("\"", "");
					wg.InventarBezeichnung = fields[1].Replace("\"", "");
					// Column 2 is the old ledger account; it must be numeric, and it is converted
					// and extended like a general account.
					var lngFibuKonto = Convert.ToInt64(fields[2].Replace("\"", ""));
					wg.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lngFibuKonto), faktoren.KrWechselAktiv).Split('.')[0]);
					var schlüsselInventarKonto = wg.FibuKonto.ToString().Split('.');
					if (schlüsselInventarKonto.Length > 1) {
						wg.FibuKonto = Convert.ToInt64(schlüsselInventarKonto[0]);
					}

					wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

					// Column 3 is the acquisition date as ddMMyy. A two-digit year above the year
					// of Wj_Ende means 19xx, otherwise 20xx. Example with Wj_Ende "31.12.2020":
					// "150399" becomes "15.03.1999" and "150315" becomes "15.03.2015". Wj_Ende
					// must hold its year at characters 9–10.
					var strAkhkTag = fields[3].Replace("\"", "").Substring(0, 2);
					var strAkhkMonat = fields[3].Replace("\"", "").Substring(2, 2);
					var strAkhkJahr = fields[3].Replace("\"", "").Substring(4, 2);
					if (Convert.ToInt64(strAkhkJahr) > Convert.ToInt64((faktoren.Wj_Ende).Substring(8, 2))) {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".19" + strAkhkJahr;
					} else {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".20" + strAkhkJahr;
					}

					// Amounts use the en-US culture, so "1234.50" parses as 1234.5 whatever the
					// machine culture is.
					wg.AKHKBeginnWj = Convert.ToDouble(fields[6].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkZugang = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkAbgang = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal);
					var dblStWertBeginnWj = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					var dblAfaBeginnWj = Convert.ToDouble(fields[15].Replace("\"", ""), cultureUsDecimal);
					wg.AKHKEndeWj = Convert.ToDouble(fields[16].Replace("\"", ""), cultureUsDecimal);
					var dblAfaZugangNachEnd = Convert.ToDouble(fields[11].Replace("\"", ""), cultureUsDecimal);
					wg.NAfaWjEnd = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					// Depreciation before the year is column 12 minus column 11, rounded: 800
					// minus 200 gives 600.
					wg.NAfaVj = Math.Round(wg.NAfaWjEnd - dblAfaZugangNachEnd, 2);
					wg.Afa_Art = fields[17].Replace("\"", "");
					// Each letter in the code is replaced on every occurrence, in this order.
					// Since the replacements are digits, no later step matches them again; for
					// example "LD" becomes "12".
					wg.Afa_Art = wg.Afa_Art.Replace("L", "1");
					wg.Afa_Art = wg.Afa_Art.Replace("K", "81");
					wg.Afa_Art = wg.Afa_Art.Replace("X", "81");
					wg.Afa_Art = wg.Afa_Art.Replace("D", "2");
					wg.Afa_Art = wg.Afa_Art.Replace("G", "4");
					wg.NutzungsdauerMonate = Convert.ToInt32(fields[19].Replace("\"", ""));
					wg.Restwert = 1;
					wg.StWertWjBeg = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					wg.UebDegLin = "1";
					wg.WirkGlAfaBetrag = "1";
					wg.Rundung = "1";
					wg.UstObjekt = "1";

					//Entwicklung
					inventarentwicklung.Buchungskreis = 0;
					// The development record copies the master values and reads its own columns
					// again: 7 and 8 for additions and disposals, 9, 10, 11, 12, 15 and 16, with
					// column 19 as both total and remaining useful life.
					inventarentwicklung.Inventarnummer = wg.Inventarnummer;
					inventarentwicklung.Bezeichnung = wg.InventarBezeichnung;
					inventarentwicklung.FibuKonto = wg.FibuKonto;
					inventarentwicklung.GesNd = Convert.ToInt32(fields[19].Replace("\"", ""));
					inventarentwicklung.GesRestNd = Convert.ToInt32(fields[19].Replace("\"", ""));
					inventarentwicklung.Akhk_Datum = wg.AKHKDatum;
					inventarentwicklung.Akhk_BeginnWj = wg.AKHKBeginnWj;
					inventarentwicklung.Akhk_Zugang = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_Abgang = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_EndeWj = Convert.ToDouble(fields[16].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(fields[9].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Afa_Art = wg.Afa_Art;
					inventarentwicklung.Afa_BeginnWj = wg.NAfaVj;
					inventarentwicklung.Afa_Zugang = Convert.ToDouble(fields[11].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Afa_EndeWj = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_BeginnWj = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_Zuschreibung = Convert.ToDouble(fields[10].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_Zugang = inventarentwicklung.Akhk_Zugang;
					inventarentwicklung.Buchwert_Afa = inventarentwicklung.Afa_Zugang;
					inventarentwicklung.Buchwert_EndeWj = Convert.ToDouble(fields[15].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.UstObjekt = "1";

					// This override is set on wg after inventarentwicklung.Afa_Art was copied, so
					// only the master record gets "4". It applies when there is an addition and
					// the end book value is exactly 1.
					if (dblAkhkZugang > 0 && inventarentwicklung.Buchwert_EndeWj == 1) {
						wg.Afa_Art = "4";
					}

					// Master and development records are added before the movement is built. An
					// error after this point keeps them, and only the opening movement for that
					// line is missing.
					thirdPartyProvidersImport.ListeInventarstamm.Add(wg);
					thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventarentwicklung);

					//Bewegung
					inventarbewegung.Buchungskreis = 0;
					inventarbewegung.WgId = wg.Inventarnummer;
					// Opening movement with code "100" and text "Vortrag", dated at the start of
					// the fiscal year, carrying the opening tax value, the acquisition cost at the
					// start of the year and the column 12 depreciation.
					inventarbewegung.BewegKey = "1";
					inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
					inventarbewegung.BewegArtNr = "100";
					inventarbewegung.BewegArtText = "\"Vortrag\"";
					inventarbewegung.IntNrBeweg = "1";
					inventarbewegung.KzIntExt = "i";
					inventarbewegung.StWert = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal).ToString();
					inventarbewegung.AhkBetrag = wg.AKHKBeginnWj.ToString();
					inventarbewegung.NAfa = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					// The amount string is parsed back with the current culture. Only assets with
					// nonzero acquisition cost at the start of the year get the opening movement.
					if (Convert.ToDouble(inventarbewegung.AhkBetrag) != 0) {
						thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
					}
				} catch (Exception ex) {
					MessageBox.Show(ex.Message);
				}
			}

			// The passes append to ListeInventarBewegung in this order: regular depreciation,
			// partial additions, full disposals, then the sum entries.
			Anlagenbuchhaltung_Bewegung(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			Anlagenbuchhaltung_Zugang(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			Anlagenbuchhaltung_Abgang(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			Anlagenbuchhaltung_Bewegung_Summe(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
		}


		/// <summary>
		/// Recomputes the same asset values as the master pass, but only to emit one depreciation
		/// movement per asset line, code "7000" with text "Normal-Afa", dated at the end of the
		/// fiscal year. It is added for every line that converts without error, even when the
		/// amount is 0.
		/// </summary>
		private void Anlagenbuchhaltung_Bewegung(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var cultureUsDecimal = CultureInfo.CreateSpecificCulture("en-US");
			for (var i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++) {
				string[] fields;
				var wg = new Wirtschaftsgut();
				var inventarentwicklung = new Inventarentwicklung();
				var inventarbewegung = new InventarBewegung();
				try {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = true;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				} catch (Exception) {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = false;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				}

				try {
					wg.Buchungskreis = 0;
					wg.WgId = fields[0].Replace("\"", "");
					wg.Inventarnummer = fields[0].Replace("\"", "");
					wg.InventarBezeichnung = fields[1].Replace("\"", "");
					var lngFibuKonto = Convert.ToInt64(fields[2].Replace("\"", ""));
					wg.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lngFibuKonto), faktoren.KrWechselAktiv).Split('.')[0]);
					var schlüsselInventarKonto = wg.FibuKonto.ToString().Split('.');
					if (schlüsselInventarKonto.Length > 1) {
						wg.FibuKonto = Convert.ToInt64(schlüsselInventarKonto[0]);
					}

					wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

					var strAkhkTag = fields[3].Replace("\"", "").Substring(0, 2);
					var strAkhkMonat = fields[3].Replace("\"", "").Substring(2, 2);
					var strAkhkJahr = fields[3].Replace("\"", "").Substring(4, 2);
					if (Convert.ToInt64(strAkhkJahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2))) {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".19" + strAkhkJahr;
					} else {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".20" + strAkhkJahr;
					}

					wg.AKHKBeginnWj = Convert.ToDouble(fields[6].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkZugang = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkAbgang = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal);
					var dblStWertBeginnWj = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					var dblAfaBeginnWj = Convert.ToDouble(fields[15].Replace("\"", ""), cultureUsDecimal);
					wg.AKHKEndeWj = Convert.ToDouble(fields[16].Replace("\"", ""), cultureUsDecimal);
					var dblAfaZugangNachEnd = Convert.ToDouble(fields[11].Replace("\"", ""), cultureUsDecimal);
					wg.NAfaWjEnd = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					wg.NAfaVj = Math.Round(wg.NAfaWjEnd - dblAfaZugangNachEnd, 2);
					wg.Afa_Art = fields[17].Replace("\"", "");
					wg.Afa_Art = wg.Afa_Art.Replace("L", "1");
					wg.Afa_Art = wg.Afa_Art.Replace("K", "81");
					wg.Afa_Art = wg.Afa_Art.Replace("X", "81");
					wg.Afa_Art = wg.Afa_Art.Replace("D", "2");
					wg.Afa_Art = wg.Afa_Art.Replace("G", "4");
					wg.NutzungsdauerMonate = Convert.ToInt32(fields[19].Replace("\"", ""));
					wg.Restwert = 1;
					wg.StWertWjBeg = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					wg.UebDegLin = "1";
					wg.WirkGlAfaBetrag = "1";
					wg.Rundung = "1";
					wg.UstObjekt = "1";

					//Entwicklung
					inventarentwicklung.Buchungskreis = 0;
					inventarentwicklung.Inventarnummer = wg.Inventarnummer;
					inventarentwicklung.Bezeichnung = wg.InventarBezeichnung;
					inventarentwicklung.FibuKonto = wg.FibuKonto;
					inventarentwicklung.GesNd = Convert.ToInt32(fields[19].Replace("\"", ""));
					inventarentwicklung.GesRestNd = Convert.ToInt32(fields[19].Replace("\"", ""));
					inventarentwicklung.Akhk_Datum = wg.AKHKDatum;
					inventarentwicklung.Akhk_BeginnWj = wg.AKHKBeginnWj;
					inventarentwicklung.Akhk_Zugang = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_Abgang = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_EndeWj = Convert.ToDouble(fields[16].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Akhk_UmbuchungPlus = Convert.ToDouble(fields[9].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Afa_Art = wg.Afa_Art;
					inventarentwicklung.Afa_BeginnWj = wg.NAfaVj;
					inventarentwicklung.Afa_Zugang = Convert.ToDouble(fields[11].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Afa_EndeWj = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_BeginnWj = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_Zuschreibung = Convert.ToDouble(fields[10].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.Buchwert_Zugang = inventarentwicklung.Akhk_Zugang;
					inventarentwicklung.Buchwert_Afa = inventarentwicklung.Afa_Zugang;
					inventarentwicklung.Buchwert_EndeWj = Convert.ToDouble(fields[15].Replace("\"", ""), cultureUsDecimal);
					inventarentwicklung.UstObjekt = "1";

					if (dblAkhkZugang > 0 && inventarentwicklung.Buchwert_EndeWj == 1) {
						wg.Afa_Art = "4";
					}

					//Bewegung
					inventarbewegung.NAfa = wg.NAfaWjEnd;
					// The base is the acquisition cost at the start of the year, and the remaining
					// life is the full useful life in months from column 19.
					inventarbewegung.Bmgl = wg.AKHKBeginnWj.ToString();
					inventarbewegung.BmglRestNd = wg.NutzungsdauerMonate.ToString();
					inventarbewegung.Buchungskreis = 0;
					inventarbewegung.WgId = wg.WgId;
					inventarbewegung.BewegKey = "1";
					inventarbewegung.BewegDatum = faktoren.Wj_Ende;
					inventarbewegung.BewegArtNr = "7000";
					inventarbewegung.BewegArtText = "\"Normal-Afa\"";
					inventarbewegung.IntNrBeweg = "1";
					inventarbewegung.KzIntExt = "i";
					inventarbewegung.StWert = string.Empty;
					inventarbewegung.AhkBetrag = string.Empty;
					// NAfa was set to column 12 above and is replaced here by column 11, the
					// depreciation on additions, which is the value stored.
					inventarbewegung.NAfa = inventarentwicklung.Afa_Zugang;
					thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
				} catch (Exception ex) {
					// A failing line only shows a message titled for this pass, and the next line
					// is processed.
					MessageBox.Show(ex.Message, "ANL Bewegung");
				}
			}
		}

		/// <summary>
		/// Emits a partial-addition movement, code "1300" with text "Teilzugang", at the start of
		/// the fiscal year. It is only added for assets whose acquisition cost at the start of the
		/// year (column 6) is zero, and each one increments faktoren.Anzahl_Inventar_Zugang.
		/// </summary>
		private void Anlagenbuchhaltung_Zugang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var cultureUsDecimal = CultureInfo.CreateSpecificCulture("en-US");
			for (var i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++) {
				string[] fields;
				var inventarbewegung = new InventarBewegung();
				try {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = true;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				} catch (Exception) {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = false;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				}

				try {
					inventarbewegung.Buchungskreis = 0;
					inventarbewegung.WgId = fields[0].Replace("\"", "");
					inventarbewegung.BewegKey = "1"; //= BewegKey bei 1300 immer 1
					inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
					inventarbewegung.BewegArtNr = "1300";
					inventarbewegung.BewegArtText = "\"Teilzugang\"";
					inventarbewegung.IntNrBeweg = "1";
					inventarbewegung.KzIntExt = "i";
					inventarbewegung.StWert = "0";
					// The amount is the year's addition from column 7, and the depreciation comes
					// from column 12.
					inventarbewegung.AhkBetrag = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal).ToString();
					inventarbewegung.NAfa = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					var lngKontoNrNeu = Convert.ToInt64(fields[2].Replace("\"", ""));
					// The account is converted through the old chart, then extended with the
					// general-account multiplier by the movement itself.
					inventarbewegung.KontoNrNeu = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lngKontoNrNeu), faktoren.KrWechselAktiv).Split('.')[0]);
					var strKontenschlüsselGeneratorabschlußbuchung = inventarbewegung.KontoNrNeu.ToString().Split('.');
					if (strKontenschlüsselGeneratorabschlußbuchung.Length > 1) {
						inventarbewegung.KontoNrNeu = Convert.ToInt64(strKontenschlüsselGeneratorabschlußbuchung[0]);
					}

					inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

					// Example: column 6 "0.00" and column 7 "1500.00" add a movement of 1500. An
					// asset with any cost at the start of the year gets no addition entry.
					if (Convert.ToDouble(fields[6].Replace("\"", ""), cultureUsDecimal) == 0) {
						thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
						faktoren.Anzahl_Inventar_Zugang += 1;
					}
				} catch (Exception ex) {
					MessageBox.Show(ex.Message);
				}
			}
		}

		/// <summary>
		/// Emits a full-disposal movement, code "4100" with text "Vollabgang", at the end of the
		/// fiscal year, for every asset whose column 8 value is nonzero. Each one increments
		/// faktoren.Anzahl_Inventar_Abgang. Asset values are recomputed as in the master pass, and
		/// depreciation is read from column 13.
		/// </summary>
		private void Anlagenbuchhaltung_Abgang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var cultureUsDecimal = CultureInfo.CreateSpecificCulture("en-US");
			for (var i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++) {
				string[] fields;
				var wg = new Wirtschaftsgut();
				var inventarentwicklung = new Inventarentwicklung();
				var inventarbewegung = new InventarBewegung();
				try {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = true;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				} catch (Exception) {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = false;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				}

				try {
					wg.Buchungskreis = 0;
					wg.WgId = fields[0].Replace("\"", "");
					wg.Inventarnummer = fields[0].Replace("\"", "");
					wg.InventarBezeichnung = fields[1].Replace("\"", "");
					var lngFibuKonto = Convert.ToInt64(fields[2].Replace("\"", ""));
					wg.FibuKonto = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lngFibuKonto), faktoren.KrWechselAktiv).Split('.')[0]);
					var schlüsselInventarKonto = wg.FibuKonto.ToString().Split('.');
					if (schlüsselInventarKonto.Length > 1) {
						wg.FibuKonto = Convert.ToInt64(schlüsselInventarKonto[0]);
					}

					wg.NEU_KontoNummernErweiternKonto(Convert.ToInt64(wg.FibuKonto), faktoren);

					var strAkhkTag = fields[3].Replace("\"", "").Substring(0, 2);
					var strAkhkMonat = fields[3].Replace("\"", "").Substring(2, 2);
					var strAkhkJahr = fields[3].Replace("\"", "").Substring(4, 2);
					if (Convert.ToInt64(strAkhkJahr) > Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2))) {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".19" + strAkhkJahr;
					} else {
						wg.AKHKDatum = strAkhkTag + "." + strAkhkMonat + ".20" + strAkhkJahr;
					}

					wg.AKHKBeginnWj = Convert.ToDouble(fields[6].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkZugang = Convert.ToDouble(fields[7].Replace("\"", ""), cultureUsDecimal);
					var dblAkhkAbgang = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal);
					var dblStWertBeginnWj = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal);
					var dblAfaBeginnWj = Convert.ToDouble(fields[15].Replace("\"", ""), cultureUsDecimal);
					wg.AKHKEndeWj = Convert.ToDouble(fields[16].Replace("\"", ""), cultureUsDecimal);
					var dblAfaZugangNachEnd = Convert.ToDouble(fields[11].Replace("\"", ""), cultureUsDecimal);
					// Unlike the other passes, the year-end depreciation comes from column 13.
					// When the difference to column 11 is negative, it is replaced by column 5
					// plus column 11.
					wg.NAfaWjEnd = Convert.ToDouble(fields[13].Replace("\"", ""), cultureUsDecimal);
					wg.NAfaVj = Math.Round(wg.NAfaWjEnd - dblAfaZugangNachEnd, 2);
					if (wg.NAfaVj < 0) {
						wg.NAfaVj = Math.Round(dblStWertBeginnWj + dblAfaZugangNachEnd, 2);
					}


					//Bewegung
					inventarbewegung.Buchungskreis = 0;
					inventarbewegung.WgId = fields[0].Replace("\"", "");
					inventarbewegung.BewegKey = "1";
					inventarbewegung.BewegDatum = faktoren.Wj_Ende;
					inventarbewegung.BewegArtNr = "4100";
					inventarbewegung.BewegArtText = "\"Vollabgang\"";
					inventarbewegung.IntNrBeweg = "1";
					inventarbewegung.KzIntExt = "i";
					inventarbewegung.StWert = "0";
					// The movement amount is column 8, the depreciation column 13.
					inventarbewegung.AhkBetrag = Convert.ToDouble(fields[8].Replace("\"", ""), cultureUsDecimal).ToString();
					inventarbewegung.NAfa = Convert.ToDouble(fields[13].Replace("\"", ""), cultureUsDecimal);

					// Uses the ledger account from wg as it stands after
					// NEU_KontoNummernErweiternKonto, and the asset description as posting text.
					inventarbewegung.KontoNrNeu = wg.FibuKonto;
					inventarbewegung.BuchTxt = wg.InventarBezeichnung;

					// Only a nonzero column 8 produces a disposal; a value of 0 skips the line
					// without a message.
					if (dblAkhkAbgang != 0) {
						thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
						faktoren.Anzahl_Inventar_Abgang += 1;
					}
				} catch (Exception ex) {
					MessageBox.Show(ex.Message);
				}
			}
		}

		/// <summary>
		/// Emits one sum movement per asset line, code "8000" with text "Summe", at the start of
		/// the fiscal year, with the opening tax value (column 5), the acquisition cost at the
		/// start of the year (column 6) and the column 12 depreciation. Unlike the addition and
		/// disposal passes it adds an entry for every line that converts.
		/// </summary>
		private void Anlagenbuchhaltung_Bewegung_Summe(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
			var cultureUsDecimal = CultureInfo.CreateSpecificCulture("en-US");
			for (var i = 1; i < listeOriginalAnlagenEntwicklung.Count; i++) {
				string[] fields;
				var inventarbewegung = new InventarBewegung();
				try {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = true;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				} catch (Exception) {
					var csvSplitWithoutQuot = new StringReader(listeOriginalAnlagenEntwicklung[i]);
					var firmenParser = new TextFieldParser(csvSplitWithoutQuot);
					firmenParser.Delimiters = new[] { ";" };
					firmenParser.TextFieldType = FieldType.Delimited;
					firmenParser.HasFieldsEnclosedInQuotes = false;
					fields = firmenParser.ReadFields();
					firmenParser.Dispose();
					csvSplitWithoutQuot.Dispose();
					csvSplitWithoutQuot = null;
				}

				try {
					inventarbewegung.Buchungskreis = 0;
					inventarbewegung.WgId = fields[0].Replace("\"", "");
					inventarbewegung.BewegKey = "1";
					inventarbewegung.BewegDatum = faktoren.Wj_Beginn;
					inventarbewegung.BewegArtNr = "8000";
					inventarbewegung.BewegArtText = "\"Summe\"";
					inventarbewegung.IntNrBeweg = "1";
					inventarbewegung.KzIntExt = "i";
					inventarbewegung.StWert = Convert.ToDouble(fields[5].Replace("\"", ""), cultureUsDecimal).ToString();
					inventarbewegung.AhkBetrag = Convert.ToDouble(fields[6].Replace("\"", ""), cultureUsDecimal).ToString();
					inventarbewegung.NAfa = Convert.ToDouble(fields[12].Replace("\"", ""), cultureUsDecimal);
					// The account goes through the same conversion and multiplier extension as in
					// the addition pass.
					var lngKontoNrNeu = Convert.ToInt64(fields[2].Replace("\"", ""));
					inventarbewegung.KontoNrNeu = Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(lngKontoNrNeu), faktoren.KrWechselAktiv).Split('.')[0]);
					var strKontenschlüsselGeneratorabschlußbuchung = inventarbewegung.KontoNrNeu.ToString().Split('.');
					if (strKontenschlüsselGeneratorabschlußbuchung.Length > 1) {
						inventarbewegung.KontoNrNeu = Convert.ToInt64(strKontenschlüsselGeneratorabschlußbuchung[0]);
					}

					inventarbewegung.KontoNummernErweitern(faktoren.KrWechselAktiv, Convert.ToInt64(inventarbewegung.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
					thirdPartyProvidersImport.ListeInventarBewegung.Add(inventarbewegung);
				} catch (Exception ex) {
					// A failing line only shows the message; the other lines still get their sum
					// entries.
					MessageBox.Show(ex.Message);
				}

			}
		}
	}
}
