/*
 * Imports one external bookkeeping export into a shared ThirdPartyProvidersImport object. Constant
 * properties report which import options the export supports. CanConvert recognises the export by
 * four file names, and MandantenstammAusWirtschaftsjahr builds the client record from index.xml
 * and from account-number lengths in the CSV files. DatenEinlesen then finds each CSV by file name
 * and calls the private readers in a fixed order: accounts, postings, balance lists, open items.
 * Each reader maps old numbers through kontenrahmen_Alt and appends to the shared lists. On a
 * failing row it asks the user whether to skip that row or stop the file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	/// <summary>
	/// Apart from Automatically, Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and encoding,
	/// the class keeps no state. Every reader writes its results into the ThirdPartyProvidersImport
	/// argument or into the static hint lists of that type, never into fields here, so nothing read
	/// in one run is kept for the next.
	/// </summary>
	internal class Ecaros : IThirdPartyProvider
	{
		/// <summary>
		/// A constant label. The readers below do not branch on it; they branch on
		/// faktoren.Aufbereitung_Buchungssatz instead.
		/// </summary>
		public string Aufbereitungsart
		{
			get
			{
				return "Verrechnungskonto";
			}
		}
		public bool Automatically { get; set; }
		public bool Buchungskreisverwaltung { get; set; }
		/// <summary>
		/// From here on the capability getters return literals. The readers below take their
		/// switches from the Chk_ flags on faktoren, not from these getters, so editing a literal
		/// here does not by itself change what DatenEinlesen imports.
		/// </summary>
		public bool Controlling_Verwaltung
		{
			get
			{
				return true;
			}
		}
		public bool Steuerschluessel_Verwaltung
		{
			get
			{
				return false;
			}
		}
		public bool cbx_Aufbereitung_Enabled { get; set; } = true;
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
		/// Client import is reported as checked but not enabled. It is the only pair in this class
		/// where the Enabled and Checked values differ.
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
		/// <summary>
		/// Open-item lists are reported as neither enabled nor checked. DatenEinlesen still reads
		/// the two open-item files whenever faktoren.Chk_OpListen is true.
		/// </summary>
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
				return true;
			}
		}
		public bool chk_SaldenListen_Checked
		{
			get
			{
				return true;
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
		/// <summary>
		/// Reported as true. The posting readers below call kontenrahmen_Alt.SkipKonto_Check on
		/// every old account number whatever this value is.
		/// </summary>
		public bool skipKonten_Standard
		{
			get
			{
				return true;
			}
		}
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
		/// Every CSV read in this class passes this encoding: the length scan in
		/// MandantenstammAusWirtschaftsjahr and every Faktoren.PrepareData call. An export written
		/// in another code page therefore needs this property set before the read starts.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
		/// <summary>
		/// Object.ToString is not overridden in this class, so it returns the namespace-qualified
		/// type name. Callers take the part after the last dot, which is the bare class name, and
		/// store it as the provider name on the client record.
		/// </summary>
		public string NameDerKlasse
		{
			get
			{
				return ToString();
			}
		}
		/// <summary>
		/// Decides from file names alone whether the given paths form this export. Ledger postings,
		/// customer master data, general-ledger monthly totals and index.xml must all be present.
		/// Directory and letter case are ignored, and extra files do no harm. The supplier master
		/// file is not required. Paths naming only Kontoblattbuchungen.csv and index.xml return
		/// false, because two names are missing.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string dateiDebitoren = "debitorenstammdaten.csv";
			string dateiKontoblatt = "kontoblattbuchungen.csv";
			string dateiSaldenSachkonten = "monatsverkehrszahlen sachkonten.csv";
			string dateiIndex = "index.xml";
			bool debitorenGefunden = false;
			bool kontoblattGefunden = false;
			bool saldenGefunden = false;
			bool indexGefunden = false;
			foreach (string datei in FremdanbieterInfos)
			{
				FileInfo dateiInfo = new FileInfo(datei);
				// FileInfo.Name drops the directory, and lower-casing it lets "Index.XML" match.
				// No file is opened, so a path to a file that does not exist still counts.
				if (dateiInfo.Name.ToLower().Equals(dateiKontoblatt))
				{
					kontoblattGefunden = true;
				}
				if (dateiInfo.Name.ToLower().Equals(dateiDebitoren))
				{
					debitorenGefunden = true;
				}
				if (dateiInfo.Name.ToLower().Equals(dateiSaldenSachkonten))
				{
					saldenGefunden = true;
				}
				if (dateiInfo.Name.ToLower().Equals(dateiIndex))
				{
					indexGefunden = true;
				}
			}
			// All four flags must be true. An empty sequence leaves every flag false and so
			// returns false.
			return kontoblattGefunden & debitorenGefunden & saldenGefunden & indexGefunden;
		}
		/// <summary>
		/// Lists the provider names this class answers to. SetControls compares its argument
		/// against exactly these strings.
		/// </summary>
		public List<string> EmbeddedProvider()
		{
			return new List<string>
			{
				"ecaros"
			};
		}
		/// <summary>
		/// Returns true only when ProviderName equals the single entry from EmbeddedProvider.
		/// String == is ordinal and case-sensitive, so a capitalised variant of that name returns
		/// false.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool gefunden = false;
			foreach (string item in EmbeddedProvider())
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
		/// Builds a single client record for the period folder PathZeitraum. Every return path
		/// returns a list holding exactly that one record. An empty Mandantennummer together with
		/// Result false marks a rejected folder: more than one general-ledger totals file, a failed
		/// manual check confirmed with OK, or lengths refused by Personen_Laengen. Otherwise the
		/// record carries name, street and source path from index.xml, the chart parameters from
		/// the totals file, and the customer and supplier number lengths. Last come any values from
		/// dtb_mandant2.csv.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{
			Analyse analyse = new Analyse();
			List<Mandantenstamm> mandantenstamm = new List<Mandantenstamm>();
			Mandantenstamm aktuellerMandant = new Mandantenstamm();
			// Only the manual mode runs the folder check in Analyse, which sets Result on the
			// record. Every other mode accepts the folder and sets Result to true directly.
			if (ErkennungArt == "manuell")
			{
				analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, aktuellerMandant);
			}
			else
			{
				aktuellerMandant.Result = true;
			}
			// If the user confirms a failed check with OK, the record is returned with an empty
			// number. Any other answer skips the whole reading branch and continues at the
			// dtb_mandant2.csv lookup, so the record then carries only what that lookup adds.
			if (!aktuellerMandant.Result)
			{
				if (analyse.ErrorResult(ProviderName).ToString() == "OK")
				{
					aktuellerMandant.Mandantennummer = string.Empty;
					mandantenstamm.Add(aktuellerMandant);
					return mandantenstamm;
				}
			}
			else
			{
				List<string> sachkontenDateien = new List<string>();
				sachkontenDateien = Directory.EnumerateFiles(PathZeitraum, "monatsverkehrszahlen sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
				// The search is recursive. If the totals file occurs in more than one subfolder,
				// Error_AnzahlJahre_Result receives the count and the short class name, and the
				// folder is rejected. All later steps read only the first match, so exactly one
				// file is required.
				if (sachkontenDateien.Count > 1)
				{
					aktuellerMandant.Error_AnzahlJahre_Result(sachkontenDateien.Count, NameDerKlasse.Split('.').Last()).ToString();
					sachkontenDateien.Clear();
					aktuellerMandant.Mandantennummer = string.Empty;
					aktuellerMandant.Result = false;
					mandantenstamm.Add(aktuellerMandant);
					return mandantenstamm;
				}
				try
				{
					// Every index.xml below the folder is read. When there are several, the last
					// one enumerated supplies name, street and path, because each pass overwrites
					// the same fields. Within one file, the last DataSupplier wins in the same
					// way.
					foreach (string indexDatei in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
					{
						FileInfo fileInfo = new FileInfo(indexDatei);
						_ = fileInfo.Directory.Name;
						List<string> lieferanten = new List<string>();
						XmlDocument xmlDocument = new XmlDocument();
						// With no resolver the loader does not fetch external DTDs or entities
						// that the file references, so loading depends only on the file itself.
						xmlDocument.XmlResolver = null;
						xmlDocument.Load(fileInfo.FullName);
						// GetElementsByTagName searches the whole document, so DataSupplier
						// elements at any depth are collected in document order.
						XmlNodeList lieferantenKnoten = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");
						for (int i = 0; i < lieferantenKnoten.Count; i++)
						{
							// Removing every "/" turns each closing tag into a copy of its opening
							// tag, so the tag names below can serve as plain split markers.
							// Slashes inside the text values disappear as well.
							lieferanten.Add(lieferantenKnoten[i].InnerXml.Replace("/", ""));
						}
						for (int j = 0; j < lieferanten.Count; j++)
						{
							string[] separator = new string[3]
							{
								"<Name>",
								"<ResultActionLocation>",
								"<Comment>"
							};
							// Trace:
							// <Name>A</Name><ResultActionLocation>B</ResultActionLocation><Comment>C</Comment>
							// becomes
							// <Name>A<Name><ResultActionLocation>B<ResultActionLocation><Comment>C<Comment>.
							// That splits into "", "A", "", "B", "", "C", "". Index 1 is the name
							// and index 3 the location, as long as Name comes before
							// ResultActionLocation. A supplier with fewer parts throws into the
							// catch below.
							string[] teile = lieferanten[j].Split(separator, StringSplitOptions.None);
							// InnerXml keeps an ampersand in its escaped form, so "&amp;" is
							// replaced directly by the word "und". The name also serves as the
							// short name.
							aktuellerMandant.Name1 = teile[1].Replace("&amp;", "und");
							aktuellerMandant.Kurzbezeichnung = aktuellerMandant.Name1;
							aktuellerMandant.Strasse = teile[3].Replace("&amp;", "und");
							// The folder holding index.xml becomes the client's source path. The
							// provider name is the last dot-separated segment of NameDerKlasse.
							aktuellerMandant.PathOriginalFibu = fileInfo.DirectoryName;
							aktuellerMandant.Provider = NameDerKlasse.Split('.').Last();
						}
					}
				}
				catch (Exception ex)
				{
					// Failures while reading index.xml are shown to the user. The method then
					// carries on, and the record may lack name and street.
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
				try
				{
					List<string> saldenDateien = new List<string>();
					List<string> saldenZeilen = new List<string>();
					List<string> debitorenDateien = new List<string>();
					List<string> debitorenZeilen = new List<string>();
					List<string> kreditorenDateien = new List<string>();
					List<string> kreditorenZeilen = new List<string>();
					List<int> laengenDebitoren = new List<int>();
					List<int> laengenKreditoren = new List<int>();
					List<int> laengenPersonen = new List<int>();
					// This block derives the chart parameters and the account-number lengths. An
					// exception anywhere inside it is caught below and shown, and the
					// record keeps whatever was set before the failing step.
					saldenDateien = Directory.EnumerateFiles(PathZeitraum, "monatsverkehrszahlen sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
					if (saldenDateien.Count > 0)
					{
						// Column 1 of the totals file holds the account description and column 0
						// the account number. Each of the seven searches below takes the first
						// data row whose lower-cased description starts with a fixed text.
						int skrWechselParameter = 1;
						int skrWechselParameter2 = 0;
						string bankKonto = string.Empty;
						string forderungenKonto = string.Empty;
						string geldtransitKonto = string.Empty;
						string kasseKonto = string.Empty;
						string edvKonto = string.Empty;
						string saldenvortragKonto = string.Empty;
						string verbindlichkeitenKonto = string.Empty;
						saldenZeilen = File.ReadAllLines(saldenDateien[0], encoding).ToList();
						// Starting at 1 skips the header row. If no description starts with
						// "bank", bankKonto stays an empty string and is passed on as such.
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("bank"))
							{
								bankKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								// The round trip through Int64 strips leading zeros and requires
								// an integer: "01200" becomes "1200". A non-numeric cell throws
								// and ends the whole block.
								bankKonto = Convert.ToString(Convert.ToInt64(bankKonto));
								break;
							}
						}
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("forderungen aus"))
							{
								forderungenKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								forderungenKonto = Convert.ToString(Convert.ToInt64(forderungenKonto));
								break;
							}
						}
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("geldtransit"))
							{
								geldtransitKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								geldtransitKonto = Convert.ToString(Convert.ToInt64(geldtransitKonto));
								break;
							}
						}
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("kasse"))
							{
								kasseKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								kasseKonto = Convert.ToString(Convert.ToInt64(kasseKonto));
								break;
							}
						}
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("edv"))
							{
								edvKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								edvKonto = Convert.ToString(Convert.ToInt64(edvKonto));
								break;
							}
						}
						// This prefix includes the comma and the second word, so a description
						// matches only if it begins with that full text.
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("saldenvorträge, sachkonten"))
							{
								saldenvortragKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								saldenvortragKonto = Convert.ToString(Convert.ToInt64(saldenvortragKonto));
								break;
							}
						}
						for (int i = 1; i < saldenZeilen.Count; i++)
						{
							if (saldenZeilen[i].Split(';').ElementAt(skrWechselParameter).Replace("\"", string.Empty)
								.ToLower()
								.StartsWith("verbindlichkeiten aus"))
							{
								verbindlichkeitenKonto = saldenZeilen[i].Split(';').ElementAt(skrWechselParameter2).Replace("\"", string.Empty);
								verbindlichkeitenKonto = Convert.ToString(Convert.ToInt64(verbindlichkeitenKonto));
								break;
							}
						}
						// All seven numbers go to SkrParameter together, after every search has
						// finished. Any of them may be an empty string if its description was not
						// found.
						aktuellerMandant.SkrParameter(aktuellerMandant, bankKonto, forderungenKonto, geldtransitKonto, kasseKonto, edvKonto, saldenvortragKonto, verbindlichkeitenKonto);
					}
					// The origin is recorded as "ermittelt" only when LaengeSachkonten is
					// non-empty at this point. Otherwise Art_Laenge_Sachkonten keeps its earlier
					// value.
					if (!string.IsNullOrEmpty(aktuellerMandant.LaengeSachkonten))
					{
						aktuellerMandant.Art_Laenge_Sachkonten = "ermittelt";
					}
					// Only the first matching customer master file is scanned. Each data row adds
					// the length of its account number to the customer list and to the combined
					// list for both kinds of personal accounts.
					debitorenDateien = Directory.EnumerateFiles(PathZeitraum, "debitorenstammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();
					if (debitorenDateien.Count > 0)
					{
						debitorenZeilen = File.ReadAllLines(debitorenDateien[0], encoding).ToList();
						foreach (string zeile in debitorenZeilen.Skip(1))
						{
							string kontonummer = zeile.Split(';').ElementAt(0).Replace("\"", string.Empty);
							double result;
							// A numeric number is re-formatted before it is measured, so leading
							// zeros do not count: "010001" parses to 10001 and adds 5. A
							// non-numeric number is measured as written, with its quotes already
							// removed.
							if (double.TryParse(kontonummer, out result))
							{
								kontonummer = result.ToString();
							}
							laengenDebitoren.Add(kontonummer.Length);
							laengenPersonen.Add(kontonummer.Length);
						}
					}
					// The supplier master file is optional here. Without it laengenKreditoren
					// stays empty and laengenPersonen holds only customer lengths.
					kreditorenDateien = Directory.EnumerateFiles(PathZeitraum, "kreditorenstammdaten.csv".ToLower(), SearchOption.AllDirectories).ToList();
					if (kreditorenDateien.Count > 0)
					{
						kreditorenZeilen = File.ReadAllLines(kreditorenDateien[0], encoding).ToList();
						foreach (string zeile in kreditorenZeilen.Skip(1))
						{
							string kontonummer = zeile.Split(';').ElementAt(0).Replace("\"", string.Empty);
							double result;
							if (double.TryParse(kontonummer, out result))
							{
								kontonummer = result.ToString();
							}
							laengenKreditoren.Add(kontonummer.Length);
							laengenPersonen.Add(kontonummer.Length);
						}
					}
					// Personen_Laengen receives all three length lists and determines the record's
					// Result. A false Result ends the method with an empty number and skips the
					// saved-client lookup.
					aktuellerMandant.Personen_Laengen(aktuellerMandant, laengenDebitoren, laengenKreditoren, laengenPersonen);
					if (!aktuellerMandant.Result)
					{
						aktuellerMandant.Mandantennummer = string.Empty;
						mandantenstamm.Add(aktuellerMandant);
						return mandantenstamm;
					}
					laengenDebitoren.Clear();
					laengenKreditoren.Clear();
					laengenPersonen.Clear();
					kreditorenDateien.Clear();
					debitorenZeilen.Clear();
					kreditorenZeilen.Clear();
					debitorenDateien.Clear();
					saldenDateien.Clear();
					saldenZeilen.Clear();
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
			}
			List<string> gespeicherteMandanten = new List<string>();
			// Both the normal path and the fall-through path reach this lookup. Every
			// dtb_mandant2.csv below the folder goes to MandantenstammGespeichert, together with
			// the record after all the values derived above.
			gespeicherteMandanten = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
			if (gespeicherteMandanten.Count > 0)
			{
				aktuellerMandant.MandantenstammGespeichert(aktuellerMandant, gespeicherteMandanten);
			}
			mandantenstamm.Add(aktuellerMandant);
			return mandantenstamm;
		}
		/// <summary>
		/// Collects the paths of the known CSV files below faktoren.Path_Import, then runs the
		/// readers in this order: general-ledger accounts, customers, suppliers, postings,
		/// general-ledger balances, personal-account balances, customer open items, supplier open
		/// items. A path stays empty if its file is absent or its Chk_ flag is off, and an empty
		/// path skips its reader. Every reader appends to the same ThirdPartyProvidersImport.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			string pfadDebitoren = string.Empty;
			string pfadKreditoren = string.Empty;
			string pfadSachkonten = string.Empty;
			string pfadDebitorenBuchungen = string.Empty;
			string pfadKreditorenBuchungen = string.Empty;
			string pfadKontoblattBuchungen = string.Empty;
			string pfadSaldenlisteSachkonten = string.Empty;
			string pfadSaldenlistePersonenkonten = string.Empty;
			string pfadOpDebitoren = string.Empty;
			string pfadOpKreditoren = string.Empty;
			// The search is recursive and names are compared in lower case. If the same name
			// occurs in several subfolders, the file enumerated last overwrites the earlier path.
			foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
			{
				FileInfo fileInfo = new FileInfo(item);
				string dateiName = fileInfo.Name.ToLower();
				// One file serves both the general-ledger master and its balance list. Either flag
				// sets both paths, so the master reader also runs when only balance lists are
				// selected.
				if (dateiName.Equals("monatsverkehrszahlen sachkonten.csv"))
				{
					if (faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
					{
						pfadSachkonten = fileInfo.FullName;
						pfadSaldenlisteSachkonten = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("debitorenstammdaten.csv"))
				{
					if (faktoren.Chk_Debitoren)
					{
						pfadDebitoren = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("kreditorenstammdaten.csv"))
				{
					if (faktoren.Chk_Kreditoren)
					{
						pfadKreditoren = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("debitorenbuchungen.csv"))
				{
					if (faktoren.Chk_Buchungen)
					{
						pfadDebitorenBuchungen = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("kreditorenbuchungen.csv"))
				{
					if (faktoren.Chk_Buchungen)
					{
						pfadKreditorenBuchungen = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("kontoblattbuchungen.csv"))
				{
					if (faktoren.Chk_Buchungen)
					{
						pfadKontoblattBuchungen = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("monatsverkehrszahlen personenkonten.csv"))
				{
					if (faktoren.Chk_Saldenlisten)
					{
						pfadSaldenlistePersonenkonten = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("op-listen debitoren.csv"))
				{
					if (faktoren.Chk_OpListen)
					{
						pfadOpDebitoren = fileInfo.FullName;
					}
				}
				else if (dateiName.Equals("op-listen kreditoren.csv") && faktoren.Chk_OpListen)
				{
					pfadOpKreditoren = fileInfo.FullName;
				}
			}
			if (!string.IsNullOrEmpty(pfadSachkonten))
			{
				Sachkonten(pfadSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(pfadDebitoren))
			{
				Debitoren(pfadDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(pfadKreditoren))
			{
				Kreditoren(pfadKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			// Aufbereitung_Buchungssatz chooses the posting source. 0 reads the individual posting
			// exports, 1 generates postings from the monthly balance lists, and any other value
			// imports no postings. In mode 0 all three posting files go through the same Buchungen
			// reader into the same list, in the order ledger, customer, supplier.
			if (faktoren.Aufbereitung_Buchungssatz == 0)
			{
				if (!string.IsNullOrEmpty(pfadKontoblattBuchungen))
				{
					Buchungen(pfadKontoblattBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
				if (!string.IsNullOrEmpty(pfadDebitorenBuchungen))
				{
					Buchungen(pfadDebitorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
				if (!string.IsNullOrEmpty(pfadKreditorenBuchungen))
				{
					Buchungen(pfadKreditorenBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
			}
			else if (faktoren.Aufbereitung_Buchungssatz == 1)
			{
				// In mode 1 the general-ledger balance list is turned into postings before the
				// personal-account list. Both append to ListeBuchung.
				if (!string.IsNullOrEmpty(pfadSaldenlisteSachkonten))
				{
					Buchungen_SaldenlisteSachkonten(pfadSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
				if (!string.IsNullOrEmpty(pfadSaldenlistePersonenkonten))
				{
					Buchungen_SaldenlistePersonenkonten(pfadSaldenlistePersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
			}
			// The balance readers run in either mode. In mode 1 each balance file is therefore
			// read twice: once into postings above and once into the balance lists here.
			if (!string.IsNullOrEmpty(pfadSaldenlisteSachkonten))
			{
				SaldenlisteSachkonten(pfadSaldenlisteSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			else
			{
				// A missing general-ledger balance list is reported with an error icon, but the
				// import continues with the remaining files.
				MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			}
			if (!string.IsNullOrEmpty(pfadSaldenlistePersonenkonten))
			{
				SaldenlistePersonenkonten(pfadSaldenlistePersonenkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			// Open items come last. Each open-item reader adds every item both to its own list and
			// to the combined ListeOffenePosten.
			if (!string.IsNullOrEmpty(pfadOpDebitoren))
			{
				OffenePostenDebitoren(pfadOpDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			if (!string.IsNullOrEmpty(pfadOpKreditoren))
			{
				OffenePostenKreditoren(pfadOpKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
		}
		/// <summary>
		/// Reads the customer master file into ListeStammDebitoren, with column 0 as the old number
		/// and column 1 as the name. Numbers the chart mapping cannot turn into a number, or that
		/// fall outside the customer range after multiplication, go to the hint list instead. If
		/// the user stops at a dialog, the method returns before the final sort, so the list stays
		/// in file order.
		/// </summary>
		private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			// PrepareData is called with ";" as separator and yields one array per row. Skip(1)
			// leaves out the header, so zeilenNummer counts data rows starting at 1.
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Personenkonto personenkonto = new Personenkonto();
				try
				{
					personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					// Quotes are removed, and a numeric number is re-formatted, so "00012345"
					// becomes "12345" before it is looked up in the old chart.
					personenkonto.AltKonto = item[0].Replace("\"", "");
					double result;
					if (double.TryParse(personenkonto.AltKonto, out result))
					{
						personenkonto.AltKonto = result.ToString();
					}
					personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
					// A mapping result that is not numeric counts as unmapped. Without a chart
					// change, the record is flagged Abgelehnt and listed for the user. With a
					// chart change active, the row is dropped silently.
					if (!double.TryParse(personenkonto.KONTO, out result))
					{
						if (!faktoren.KrWechselAktiv)
						{
							personenkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
							continue;
						}
						else if (faktoren.KrWechselAktiv)
						{
							continue;
						}
					}
					else
					{
						// A multiplier above 1 widens the number: with a multiplier of 10, KONTO
						// 12345 becomes 123450. A multiplier of 1 or less leaves KONTO unchanged.
						if (faktoren.Multiplikator_Personenkonten > 1)
						{
							personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
						}
						// The range check uses the multiplied number, with both bounds inclusive.
						// With a range of 10000 to 69999, KONTO 70000 fails. The user can accept
						// such a number into the hint list with OK; any other answer ends the
						// whole customer import.
						if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
						{
							if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
								continue;
							}
							return;
						}
					}
					// The name goes into both the short and the long designation. A row with a
					// single column throws here and reaches the dialog below.
					personenkonto.KURZBEZ = item[1].Replace("\"", "");
					personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
					personenkonto.TypKonto = "D";
					thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
				}
				catch (Exception ex)
				{
					// ErrorResult shows the exception together with the data row number. OK skips
					// only this row; any other answer returns and leaves the rows read so far
					// unsorted.
					if (personenkonto.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			// The sort converts KONTO to Int64, which works for every stored entry because only
			// numeric numbers are added. Numeric order puts 9999 before 10000, where text order
			// would not.
			thirdPartyProvidersImport.ListeStammDebitoren = (from konto in thirdPartyProvidersImport.ListeStammDebitoren
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
		}
		/// <summary>
		/// Reads the supplier master file exactly like the customer reader, but checks the supplier
		/// range, marks entries with type K and fills ListeStammKreditoren.
		/// </summary>
		private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Personenkonto personenkonto = new Personenkonto();
				try
				{
					personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					personenkonto.AltKonto = item[0].Replace("\"", "");
					double result;
					if (double.TryParse(personenkonto.AltKonto, out result))
					{
						personenkonto.AltKonto = result.ToString();
					}
					personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
					if (!double.TryParse(personenkonto.KONTO, out result))
					{
						if (!faktoren.KrWechselAktiv)
						{
							personenkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
							continue;
						}
						else if (faktoren.KrWechselAktiv)
						{
							continue;
						}
					}
					else
					{
						if (faktoren.Multiplikator_Personenkonten > 1)
						{
							personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
						}
						// The range runs from Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren,
						// both inclusive, and is checked after multiplication. A number equal to
						// either bound is accepted.
						if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
						{
							if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
								continue;
							}
							return;
						}
					}
					personenkonto.KURZBEZ = item[1].Replace("\"", "");
					personenkonto.BEZEICHNUNG = item[1].Replace("\"", "");
					personenkonto.TypKonto = "K";
					thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
				}
				catch (Exception ex)
				{
					if (personenkonto.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			thirdPartyProvidersImport.ListeStammKreditoren = (from konto in thirdPartyProvidersImport.ListeStammKreditoren
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
		}
		/// <summary>
		/// Reads the general-ledger accounts from the first two columns of the monthly totals file
		/// into ListeStammSachkonten. A mapped number of the form main.sub is split: the main
		/// account is stored without a name, and the sub account goes to ListeStammUnterkonten with
		/// the name. Both lists are sorted numerically at the end, unless the user stops at a
		/// dialog.
		/// </summary>
		private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Sachkonto sachkonto = new Sachkonto();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
					sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
					sachkonto.AltKonto = item[0].Replace("\"", "");
					double result;
					if (double.TryParse(sachkonto.AltKonto, out result))
					{
						sachkonto.AltKonto = result.ToString();
					}
					sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
					// Unmapped numbers are handled as in the customer reader. General-ledger
					// accounts get no range check.
					if (!double.TryParse(sachkonto.KONTO, out result))
					{
						if (!faktoren.KrWechselAktiv)
						{
							sachkonto.Abgelehnt = true;
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
							continue;
						}
						else if (faktoren.KrWechselAktiv)
						{
							continue;
						}
					}
					sachkonto.KURZBEZ = item[1].Replace("\"", "");
					sachkonto.BEZEICHNUNG = item[1].Replace("\"", "");
					// Example: the mapping result "4400.1" gives main account "4400" and sub
					// account "1". The name from the file goes to the sub account, and the main
					// account's names are cleared.
					string[] kontoTeile = sachkonto.KONTO.Split('.');
					if (kontoTeile.Length > 1)
					{
						sachkonto.KONTO = kontoTeile[0];
						unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoTeile[1], sachkonto.BEZEICHNUNG, kontoTeile[0]);
						sachkonto.KURZBEZ = "";
						sachkonto.BEZEICHNUNG = "";
					}
					// Sachkonto_Nummern_Erweitern runs only when the remaining KONTO is numeric.
					// It receives the account together with faktoren.
					if (double.TryParse(sachkonto.KONTO, out result))
					{
						sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
					}
					sachkonto.TypKonto = "S";
					thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
					// A sub account is stored only when SATZARTUKTO equals "UK" at this point. For
					// a plain number, the fresh Unterkonto of this row is discarded.
					if (unterkonto.SATZARTUKTO == "UK")
					{
						thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
					}
				}
				catch (Exception ex)
				{
					if (sachkonto.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			thirdPartyProvidersImport.ListeStammSachkonten = (from konto in thirdPartyProvidersImport.ListeStammSachkonten
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
			thirdPartyProvidersImport.ListeStammUnterkonten = (from konto in thirdPartyProvidersImport.ListeStammUnterkonten
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
		}
		/// <summary>
		/// Turns one posting export into entries of ListeBuchung, one per data row with a non-zero
		/// amount. Ermitteln_Konto maps the old account and KontenblattGegenkonto handles the
		/// contra account. Cost centres pass through the Kost dictionaries of the old chart. A row
		/// touching a carry-forward account on either side is marked as such. The ledger, customer
		/// and supplier files all go through this method, so all three must share this column
		/// layout.
		/// </summary>
		private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
					try
					{
						// The old account must be a whole number, so "00123" becomes "123". A
						// non-integer value throws into the inner catch, which drops the row
						// without a dialog.
						buchung.AltKonto = Convert.ToInt64(item[0].Replace("\"", "")).ToString();
						double result;
						if (double.TryParse(buchung.AltKonto, out result))
						{
							buchung.AltKonto = result.ToString();
						}
						bool ueberspringen = false;
						// Accounts that the old chart lists for skipping are dropped here, before
						// any mapping, so they never reach the hint list either.
						ueberspringen = (double.TryParse(buchung.AltKonto, out result) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()) : kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto));
						if (ueberspringen)
						{
							continue;
						}
						// When Ermitteln_Konto leaves Abgelehnt set, the posting is listed for the
						// user instead of being imported.
						buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
						if (buchung.Abgelehnt)
						{
							ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
							continue;
						}
					}
					catch (Exception)
					{
						continue;
					}
					// Column 12 is the posting date. The fiscal month is derived from it relative
					// to Wj_Beginn, and the calendar month and year are read from it directly. A
					// date the current culture cannot parse throws into the dialog below.
					buchung.BUCHUNGSDATUMTAG = item[12].Replace("\"", "");
					buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
					buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
					buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					// Column 13 is the document date. It is checked against the posting date, and
					// Convert.ToDateTime throws on an empty cell.
					buchung.BELEGDATUM = item[13].Replace("\"", "");
					buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					buchung.BELEGNR = item[20].Replace("\"", "");
					buchung.BELEGNR2 = item[21].Replace("\"", "");
					buchung.BU_FREIESFELD2 = item[18].Replace("\"", "");
					buchung.BU_FREIESFELD3 = item[19].Replace("\"", "");
					// Columns 4 and 8 carry the two cost centres, each copied to both sides of the
					// posting. A value of "0" means none and is cleared. A value found in
					// Dict_Kost1 or Dict_Kost2 is replaced on both sides by its mapped code.
					buchung.KOST1 = item[4].Replace("\"", "");
					buchung.GKOST1 = item[4].Replace("\"", "");
					if (buchung.KOST1 == "0")
					{
						buchung.KOST1 = "";
						buchung.GKOST1 = "";
					}
					if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
					{
						buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
						buchung.GKOST1 = buchung.KOST1;
					}
					buchung.KOST2 = item[8].Replace("\"", "");
					buchung.GKOST2 = item[8].Replace("\"", "");
					if (buchung.KOST2 == "0")
					{
						buchung.KOST2 = "";
						buchung.GKOST2 = "";
					}
					if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
					{
						buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
						buchung.GKOST2 = buchung.KOST2;
					}
					buchung.BUCHUNGSTEXT = item[22].Replace("\"", "").Replace(";", "-");
					// Column 16 is the debit amount and column 17 the credit amount. Credit is
					// stored negative so that the two can simply be added.
					if (!string.IsNullOrEmpty(item[16].Replace("\"", "")))
					{
						buchung.BetragSoll = Convert.ToDouble(item[16].Replace("\"", ""));
					}
					if (!string.IsNullOrEmpty(item[17].Replace("\"", "")))
					{
						buchung.BetragHaben = Convert.ToDouble(item[17].Replace("\"", "")) * -1.0;
					}
					// Debit 100 with an empty credit gives 100; an empty debit with credit 40
					// gives -40. Debit 25 with credit 25 gives 0, and such rows are dropped
					// without a posting.
					buchung.BETRAG = buchung.BetragSoll + buchung.BetragHaben;
					if (buchung.BETRAG == 0.0)
					{
						continue;
					}
					// Column 23 is the old contra account; if it is empty, the new clearing
					// account is used instead. Either way the value is kept in BU_FREIESFELD1
					// before the contra account is mapped.
					if (!string.IsNullOrEmpty(item[23].Replace("\"", "")))
					{
						buchung.AltGegenkonto = item[23].Replace("\"", "");
					}
					else
					{
						buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
					}
					buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
					// The type comes from the old number multiplied by
					// Multiplikator_Personenkonten and compared with the new ranges. With a
					// multiplier of 10 and a customer range of 100000 to 699999, old 12345 gives
					// 123450 and type D. A number in neither range gets type S.
					if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
					{
						buchung.TypKonto = "D";
					}
					else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
					{
						buchung.TypKonto = "K";
					}
					else
					{
						buchung.TypKonto = "S";
					}
					// KontenblattGegenkonto receives the contra account as a number, so a
					// non-numeric column 23 throws into the dialog. The carry-forward test below
					// reads GEGENKONTO, so it must come after this call.
					buchung.KontenblattGegenkonto(Convert.ToInt64(buchung.AltGegenkonto), buchung.BETRAG, faktoren);
					// A posting touches a carry-forward account when KONTO or GEGENKONTO equals
					// the general-ledger, customer or supplier carry-forward account. Such
					// postings get key 7 and copy their amount into BetragSaldovortrag; all others
					// get key 4.
					if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
					}
					else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
					}
					else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
					}
					else
					{
						buchung.BUCHUNGSSL = "4";
					}
					thirdPartyProvidersImport.ListeBuchung.Add(buchung);
				}
				catch (Exception ex)
				{
					// OK skips the row. Any other answer leaves the loop and keeps the postings
					// already added, and DatenEinlesen continues with the next file.
					if (buchung.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					break;
				}
			}
			list.Clear();
		}
		/// <summary>
		/// Creates postings from the personal-account monthly totals instead of from individual
		/// postings. Each data row yields up to 25 postings for one account. The first is the
		/// opening balance, booked against the matching carry-forward account. Then comes one
		/// posting per non-zero monthly debit or credit, booked against the clearing account and
		/// dated by BuchungsMonat. Rows for skipped, rejected or carry-forward accounts produce
		/// nothing.
		/// </summary>
		private void Buchungen_SaldenlistePersonenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Saldo saldo = new Saldo();
				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				int buchungskreis = 0;
				// These hold the mapped values of the current row. They are declared inside the
				// loop, so a row never inherits the account of the row before it.
				string aktuellesAltKonto = string.Empty;
				string aktuellesNeuKonto = string.Empty;
				string aktuellesUkonto = string.Empty;
				// A row with fewer than 50 fields is treated as an incomplete year. The message is
				// shown once and the rest of the file is abandoned, including every later row.
				if (item.Length < 50)
				{
					MessageBox.Show("Die Saldenliste Personenkonten beinhaltet nicht alle Monate eines Jahres.\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlistePersonenkonten", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					break;
				}
				try
				{
					buchung.AltKonto = item[0].Replace("\"", string.Empty);
					double result;
					if (double.TryParse(buchung.AltKonto, out result))
					{
						buchung.AltKonto = result.ToString();
					}
					bool ueberspringen = false;
					// Accounts listed for skipping in the old chart are dropped before mapping, as
					// in the posting reader.
					ueberspringen = (double.TryParse(buchung.AltKonto, out result) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()) : kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto));
					if (ueberspringen)
					{
						continue;
					}
					// The mapped account and its UKONTO_KONTO are saved below, so that every
					// generated posting can copy them into its own new Buchung.
					buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
					if (buchung.Abgelehnt)
					{
						ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
						continue;
					}
					aktuellesAltKonto = buchung.AltKonto;
					aktuellesNeuKonto = buchung.KONTO;
					aktuellesUkonto = buchung.UKONTO_KONTO;
					// A row mapped to one of the three carry-forward accounts is left out
					// entirely, with no opening or monthly postings.
					if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
					{
						continue;
					}
					// Columns 2 to 4 hold opening debit, opening credit and opening balance. Month
					// m occupies three columns starting at 5 + 3·(m − 1), and the first two are
					// read as debit and credit. So month 1 uses 5 and 6, month 4 uses 14 and 15,
					// and month 12 uses 38 and 39; the third column of each month is not read.
					// Empty cells stay 0.
					if (!string.IsNullOrEmpty(item[2]))
					{
						saldo.EbSoll = Convert.ToDouble(item[2]);
					}
					if (!string.IsNullOrEmpty(item[3]))
					{
						saldo.EbHaben = Convert.ToDouble(item[3]);
					}
					if (!string.IsNullOrEmpty(item[4]))
					{
						saldo.EbSaldo = Convert.ToDouble(item[4]);
					}
					if (!string.IsNullOrEmpty(item[5]))
					{
						saldo.Soll01 = Convert.ToDouble(item[5]);
					}
					if (!string.IsNullOrEmpty(item[6]))
					{
						saldo.Haben01 = Convert.ToDouble(item[6]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						saldo.Soll02 = Convert.ToDouble(item[8]);
					}
					if (!string.IsNullOrEmpty(item[9]))
					{
						saldo.Haben02 = Convert.ToDouble(item[9]);
					}
					if (!string.IsNullOrEmpty(item[11]))
					{
						saldo.Soll03 = Convert.ToDouble(item[11]);
					}
					if (!string.IsNullOrEmpty(item[12]))
					{
						saldo.Haben03 = Convert.ToDouble(item[12]);
					}
					if (!string.IsNullOrEmpty(item[14]))
					{
						saldo.Soll04 = Convert.ToDouble(item[14]);
					}
					if (!string.IsNullOrEmpty(item[15]))
					{
						saldo.Haben04 = Convert.ToDouble(item[15]);
					}
					if (!string.IsNullOrEmpty(item[17]))
					{
						saldo.Soll05 = Convert.ToDouble(item[17]);
					}
					if (!string.IsNullOrEmpty(item[18]))
					{
						saldo.Haben05 = Convert.ToDouble(item[18]);
					}
					if (!string.IsNullOrEmpty(item[20]))
					{
						saldo.Soll06 = Convert.ToDouble(item[20]);
					}
					if (!string.IsNullOrEmpty(item[21]))
					{
						saldo.Haben06 = Convert.ToDouble(item[21]);
					}
					if (!string.IsNullOrEmpty(item[23]))
					{
						saldo.Soll07 = Convert.ToDouble(item[23]);
					}
					if (!string.IsNullOrEmpty(item[24]))
					{
						saldo.Haben07 = Convert.ToDouble(item[24]);
					}
					if (!string.IsNullOrEmpty(item[26]))
					{
						saldo.Soll08 = Convert.ToDouble(item[26]);
					}
					if (!string.IsNullOrEmpty(item[27]))
					{
						saldo.Haben08 = Convert.ToDouble(item[27]);
					}
					if (!string.IsNullOrEmpty(item[29]))
					{
						saldo.Soll09 = Convert.ToDouble(item[29]);
					}
					if (!string.IsNullOrEmpty(item[30]))
					{
						saldo.Haben09 = Convert.ToDouble(item[30]);
					}
					if (!string.IsNullOrEmpty(item[32]))
					{
						saldo.Soll10 = Convert.ToDouble(item[32]);
					}
					if (!string.IsNullOrEmpty(item[33]))
					{
						saldo.Haben10 = Convert.ToDouble(item[33]);
					}
					if (!string.IsNullOrEmpty(item[35]))
					{
						saldo.Soll11 = Convert.ToDouble(item[35]);
					}
					if (!string.IsNullOrEmpty(item[36]))
					{
						saldo.Haben11 = Convert.ToDouble(item[36]);
					}
					if (!string.IsNullOrEmpty(item[38]))
					{
						saldo.Soll12 = Convert.ToDouble(item[38]);
					}
					if (!string.IsNullOrEmpty(item[39]))
					{
						saldo.Haben12 = Convert.ToDouble(item[39]);
					}
					// aktuellesNeuKonto is empty only when the mapping returned an empty string.
					// Such a row produces no postings.
					if (string.IsNullOrEmpty(aktuellesNeuKonto))
					{
						continue;
					}
					// Only the opening balance is booked, not its separate debit and credit parts.
					// A zero balance creates no opening posting.
					if (saldo.EbSaldo != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						// The opening posting gets key 7, as the carry-forward postings do in the
						// posting reader. The monthly postings below get key 4.
						buchung.BUCHUNGSSL = "7";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						// The contra account depends on the old number. Multiplied by
						// Multiplikator_Sachkonten and at most Neu_Skr_Bis_Sachkonten, it is a
						// general-ledger account; multiplied by Multiplikator_Personenkonten and
						// inside the customer range, a customer; anything else, a supplier. With
						// both multipliers at 1, a general-ledger limit of 9999 and customers from
						// 10000 to 69999, old 12000 gets the customer carry-forward account.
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
						// The opening posting is dated in fiscal month 1, the same month as the
						// first monthly postings.
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						// The document number is the new account plus the fiscal month, for
						// example "12000_1", so all postings of one account in one month share a
						// number.
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					// Each month gives at most two postings: debit with a positive amount and
					// credit negated, both against the clearing account and never netted. Debit
					// 250 and credit 100 in month 1 give +250 and −100, not +150.
					if (saldo.Soll01 != 0.0)
					{
						// A fresh Buchung is created for every posting. Reusing one object would
						// add the same reference again and again, and later assignments would
						// change entries already in the list.
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll01;
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben01 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben01 * -1.0;
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll02 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll02;
						// From month 2 on, WjMonat is the fiscal month, and the calendar month and
						// year are read back from the date BuchungsMonat returns. They therefore
						// need not equal WjMonat.
						buchung.WjMonat = 2;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben02 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben02 * -1.0;
						buchung.WjMonat = 2;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll03 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll03;
						buchung.WjMonat = 3;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben03 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben03 * -1.0;
						buchung.WjMonat = 3;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll04 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll04;
						buchung.WjMonat = 4;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben04 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben04 * -1.0;
						buchung.WjMonat = 4;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll05 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll05;
						buchung.WjMonat = 5;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben05 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben05 * -1.0;
						buchung.WjMonat = 5;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll06 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll06;
						buchung.WjMonat = 6;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben06 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben06 * -1.0;
						buchung.WjMonat = 6;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll07 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll07;
						buchung.WjMonat = 7;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben07 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben07 * -1.0;
						buchung.WjMonat = 7;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll08 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll08;
						buchung.WjMonat = 8;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben08 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben08 * -1.0;
						buchung.WjMonat = 8;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll09 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll09;
						buchung.WjMonat = 9;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben09 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben09 * -1.0;
						buchung.WjMonat = 9;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll10 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll10;
						buchung.WjMonat = 10;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben10 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben10 * -1.0;
						buchung.WjMonat = 10;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll11 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll11;
						buchung.WjMonat = 11;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben11 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben11 * -1.0;
						buchung.WjMonat = 11;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll12 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll12;
						buchung.WjMonat = 12;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					// Month 12 reads columns 38 and 39, the last pair. Fields from 40 on are
					// guaranteed by the length check but are not read.
					if (saldo.Haben12 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben12 * -1.0;
						buchung.WjMonat = 12;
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
					// OK skips the row and keeps any postings already created for it. Any other
					// answer stops reading the file.
					if (buchung.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					break;
				}
			}
			list.Clear();
		}
		/// <summary>
		/// Does the same generation for the general-ledger totals file, mapping through
		/// Ermitteln_Konto_Eindeutig_Sachkonten. The column layout, the left-out carry-forward
		/// accounts and the contra rule for opening balances are the same as in the
		/// personal-account version.
		/// </summary>
		private void Buchungen_SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Saldo saldo = new Saldo();
				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();
				int buchungskreis = 0;
				string aktuellesAltKonto = string.Empty;
				string aktuellesNeuKonto = string.Empty;
				string aktuellesUkonto = string.Empty;
				// The first short row ends the whole file, with the same message text as the
				// general-ledger balance reader.
				if (item.Length < 50)
				{
					MessageBox.Show("Die Saldenliste beinhaltet nicht alle Monate eines Jahres.\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlisteSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					break;
				}
				try
				{
					buchung.AltKonto = item[0].Replace("\"", string.Empty);
					double result;
					if (double.TryParse(buchung.AltKonto, out result))
					{
						buchung.AltKonto = result.ToString();
					}
					bool ueberspringen = false;
					ueberspringen = (double.TryParse(buchung.AltKonto, out result) ? kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()) : kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto));
					if (ueberspringen)
					{
						continue;
					}
					// Accounts rejected here go to the same posting hint list as in the
					// personal-account version.
					buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
					if (buchung.Abgelehnt)
					{
						ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
						continue;
					}
					aktuellesAltKonto = buchung.AltKonto;
					aktuellesNeuKonto = buchung.KONTO;
					aktuellesUkonto = buchung.UKONTO_KONTO;
					if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
					{
						continue;
					}
					if (!string.IsNullOrEmpty(item[2]))
					{
						saldo.EbSoll = Convert.ToDouble(item[2]);
					}
					if (!string.IsNullOrEmpty(item[3]))
					{
						saldo.EbHaben = Convert.ToDouble(item[3]);
					}
					if (!string.IsNullOrEmpty(item[4]))
					{
						saldo.EbSaldo = Convert.ToDouble(item[4]);
					}
					if (!string.IsNullOrEmpty(item[5]))
					{
						saldo.Soll01 = Convert.ToDouble(item[5]);
					}
					if (!string.IsNullOrEmpty(item[6]))
					{
						saldo.Haben01 = Convert.ToDouble(item[6]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						saldo.Soll02 = Convert.ToDouble(item[8]);
					}
					if (!string.IsNullOrEmpty(item[9]))
					{
						saldo.Haben02 = Convert.ToDouble(item[9]);
					}
					if (!string.IsNullOrEmpty(item[11]))
					{
						saldo.Soll03 = Convert.ToDouble(item[11]);
					}
					if (!string.IsNullOrEmpty(item[12]))
					{
						saldo.Haben03 = Convert.ToDouble(item[12]);
					}
					if (!string.IsNullOrEmpty(item[14]))
					{
						saldo.Soll04 = Convert.ToDouble(item[14]);
					}
					if (!string.IsNullOrEmpty(item[15]))
					{
						saldo.Haben04 = Convert.ToDouble(item[15]);
					}
					if (!string.IsNullOrEmpty(item[17]))
					{
						saldo.Soll05 = Convert.ToDouble(item[17]);
					}
					if (!string.IsNullOrEmpty(item[18]))
					{
						saldo.Haben05 = Convert.ToDouble(item[18]);
					}
					if (!string.IsNullOrEmpty(item[20]))
					{
						saldo.Soll06 = Convert.ToDouble(item[20]);
					}
					if (!string.IsNullOrEmpty(item[21]))
					{
						saldo.Haben06 = Convert.ToDouble(item[21]);
					}
					if (!string.IsNullOrEmpty(item[23]))
					{
						saldo.Soll07 = Convert.ToDouble(item[23]);
					}
					if (!string.IsNullOrEmpty(item[24]))
					{
						saldo.Haben07 = Convert.ToDouble(item[24]);
					}
					if (!string.IsNullOrEmpty(item[26]))
					{
						saldo.Soll08 = Convert.ToDouble(item[26]);
					}
					if (!string.IsNullOrEmpty(item[27]))
					{
						saldo.Haben08 = Convert.ToDouble(item[27]);
					}
					if (!string.IsNullOrEmpty(item[29]))
					{
						saldo.Soll09 = Convert.ToDouble(item[29]);
					}
					if (!string.IsNullOrEmpty(item[30]))
					{
						saldo.Haben09 = Convert.ToDouble(item[30]);
					}
					if (!string.IsNullOrEmpty(item[32]))
					{
						saldo.Soll10 = Convert.ToDouble(item[32]);
					}
					if (!string.IsNullOrEmpty(item[33]))
					{
						saldo.Haben10 = Convert.ToDouble(item[33]);
					}
					if (!string.IsNullOrEmpty(item[35]))
					{
						saldo.Soll11 = Convert.ToDouble(item[35]);
					}
					if (!string.IsNullOrEmpty(item[36]))
					{
						saldo.Haben11 = Convert.ToDouble(item[36]);
					}
					if (!string.IsNullOrEmpty(item[38]))
					{
						saldo.Soll12 = Convert.ToDouble(item[38]);
					}
					if (!string.IsNullOrEmpty(item[39]))
					{
						saldo.Haben12 = Convert.ToDouble(item[39]);
					}
					if (string.IsNullOrEmpty(aktuellesNeuKonto))
					{
						continue;
					}
					if (saldo.EbSaldo != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "7";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						// The range test is the same as for personal accounts. A row whose old
						// number exceeds Neu_Skr_Bis_Sachkonten after multiplication still gets
						// the customer or supplier carry-forward account.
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
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					// The monthly postings follow the personal-account pattern: fiscal month m,
					// debit positive, credit negated, contra on the clearing account, document
					// number KONTO_m.
					if (saldo.Soll01 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll01;
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben01 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben01 * -1.0;
						buchung.WjMonat = 1;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll02 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll02;
						buchung.WjMonat = 2;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben02 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben02 * -1.0;
						buchung.WjMonat = 2;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll03 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll03;
						buchung.WjMonat = 3;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben03 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben03 * -1.0;
						buchung.WjMonat = 3;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll04 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll04;
						buchung.WjMonat = 4;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben04 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben04 * -1.0;
						buchung.WjMonat = 4;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll05 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll05;
						buchung.WjMonat = 5;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben05 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben05 * -1.0;
						buchung.WjMonat = 5;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll06 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll06;
						buchung.WjMonat = 6;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben06 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben06 * -1.0;
						buchung.WjMonat = 6;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll07 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll07;
						buchung.WjMonat = 7;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben07 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben07 * -1.0;
						buchung.WjMonat = 7;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll08 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll08;
						buchung.WjMonat = 8;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben08 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben08 * -1.0;
						buchung.WjMonat = 8;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll09 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll09;
						buchung.WjMonat = 9;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben09 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben09 * -1.0;
						buchung.WjMonat = 9;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll10 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll10;
						buchung.WjMonat = 10;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben10 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben10 * -1.0;
						buchung.WjMonat = 10;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll11 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll11;
						buchung.WjMonat = 11;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Haben11 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben11 * -1.0;
						buchung.WjMonat = 11;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					if (saldo.Soll12 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Soll12;
						buchung.WjMonat = 12;
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
						buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
						buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
						buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
						thirdPartyProvidersImport.ListeBuchung.Add(buchung);
					}
					// This is the last pair. By this point a row has produced between 0 and 25
					// postings.
					if (saldo.Haben12 != 0.0)
					{
						buchung = new Buchung();
						unterkonto = new Unterkonto();
						buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						buchung.BUCHUNGSKREIS = buchungskreis;
						buchung.BUCHUNGSSL = "4";
						buchung.AltKonto = aktuellesAltKonto;
						buchung.KONTO = aktuellesNeuKonto;
						buchung.UKONTO_KONTO = aktuellesUkonto;
						buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
						buchung.BETRAG = saldo.Haben12 * -1.0;
						buchung.WjMonat = 12;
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
					if (buchung.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					break;
				}
			}
			list.Clear();
		}
		/// <summary>
		/// Reads the personal-account totals file into the balance lists. Each row stores the
		/// opening values and the twelve monthly debits and credits, derives the year totals and
		/// the closing balance, and is filed as customer or supplier by its mapped number. A short
		/// row, or a stop at a dialog, returns at once without sorting.
		/// </summary>
		private void SaldenlistePersonenkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Saldo saldo = new Saldo();
				// A short row returns here, which skips the sort at the end. The posting generator
				// for the same file uses break instead.
				if (item.Length < 50)
				{
					MessageBox.Show("Die Saldenliste Personenkonten beinhaltet nicht alle Monate eines Jahres.\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlistePersonenkonten", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return;
				}
				try
				{
					// Every balance is dated at the fiscal year end and gets the clearing account
					// as contra account.
					saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					// Column 0 goes through Int64, so leading zeros are dropped and a non-integer
					// cell throws into the dialog. The mapped number must also be numeric, because
					// NEU_KontoNummernErweiternKonto receives it as Int64.
					saldo.AltKonto = Convert.ToInt64(item[0]).ToString();
					saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
					saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
					saldo.BEZEICHNUNG = item[1];
					if (!string.IsNullOrEmpty(item[2]))
					{
						saldo.EbSoll = Convert.ToDouble(item[2]);
					}
					if (!string.IsNullOrEmpty(item[3]))
					{
						saldo.EbHaben = Convert.ToDouble(item[3]);
					}
					if (!string.IsNullOrEmpty(item[4]))
					{
						saldo.EbSaldo = Convert.ToDouble(item[4]);
					}
					if (!string.IsNullOrEmpty(item[5]))
					{
						saldo.Soll01 = Convert.ToDouble(item[5]);
					}
					if (!string.IsNullOrEmpty(item[6]))
					{
						saldo.Haben01 = Convert.ToDouble(item[6]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						saldo.Soll02 = Convert.ToDouble(item[8]);
					}
					if (!string.IsNullOrEmpty(item[9]))
					{
						saldo.Haben02 = Convert.ToDouble(item[9]);
					}
					if (!string.IsNullOrEmpty(item[11]))
					{
						saldo.Soll03 = Convert.ToDouble(item[11]);
					}
					if (!string.IsNullOrEmpty(item[12]))
					{
						saldo.Haben03 = Convert.ToDouble(item[12]);
					}
					if (!string.IsNullOrEmpty(item[14]))
					{
						saldo.Soll04 = Convert.ToDouble(item[14]);
					}
					if (!string.IsNullOrEmpty(item[15]))
					{
						saldo.Haben04 = Convert.ToDouble(item[15]);
					}
					if (!string.IsNullOrEmpty(item[17]))
					{
						saldo.Soll05 = Convert.ToDouble(item[17]);
					}
					if (!string.IsNullOrEmpty(item[18]))
					{
						saldo.Haben05 = Convert.ToDouble(item[18]);
					}
					if (!string.IsNullOrEmpty(item[20]))
					{
						saldo.Soll06 = Convert.ToDouble(item[20]);
					}
					if (!string.IsNullOrEmpty(item[21]))
					{
						saldo.Haben06 = Convert.ToDouble(item[21]);
					}
					if (!string.IsNullOrEmpty(item[23]))
					{
						saldo.Soll07 = Convert.ToDouble(item[23]);
					}
					if (!string.IsNullOrEmpty(item[24]))
					{
						saldo.Haben07 = Convert.ToDouble(item[24]);
					}
					if (!string.IsNullOrEmpty(item[26]))
					{
						saldo.Soll08 = Convert.ToDouble(item[26]);
					}
					if (!string.IsNullOrEmpty(item[27]))
					{
						saldo.Haben08 = Convert.ToDouble(item[27]);
					}
					if (!string.IsNullOrEmpty(item[29]))
					{
						saldo.Soll09 = Convert.ToDouble(item[29]);
					}
					if (!string.IsNullOrEmpty(item[30]))
					{
						saldo.Haben09 = Convert.ToDouble(item[30]);
					}
					if (!string.IsNullOrEmpty(item[32]))
					{
						saldo.Soll10 = Convert.ToDouble(item[32]);
					}
					if (!string.IsNullOrEmpty(item[33]))
					{
						saldo.Haben10 = Convert.ToDouble(item[33]);
					}
					if (!string.IsNullOrEmpty(item[35]))
					{
						saldo.Soll11 = Convert.ToDouble(item[35]);
					}
					if (!string.IsNullOrEmpty(item[36]))
					{
						saldo.Haben11 = Convert.ToDouble(item[36]);
					}
					if (!string.IsNullOrEmpty(item[38]))
					{
						saldo.Soll12 = Convert.ToDouble(item[38]);
					}
					if (!string.IsNullOrEmpty(item[39]))
					{
						saldo.Haben12 = Convert.ToDouble(item[39]);
					}
					// The year totals are the rounded sums of the twelve monthly columns. The
					// opening debit and credit are not part of them.
					saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
					saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
					saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
					// Opening balance 500 with debit total 300 and credit total 120 gives a year
					// movement of 180 and a closing balance of 680.
					saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);
					// Only the lower bound of the supplier range decides the type. Every mapped
					// number below Neu_Skr_Von_Kreditoren counts as a customer, even one below the
					// customer range, and every other number counts as a supplier.
					if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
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
					if (saldo.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			// Both lists are sorted by numeric KONTO. The code reaches this point only when no
			// dialog stopped the loop.
			thirdPartyProvidersImport.ListeSaldenDebitoren = (from konto in thirdPartyProvidersImport.ListeSaldenDebitoren
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
			thirdPartyProvidersImport.ListeSaldenKreditoren = (from konto in thirdPartyProvidersImport.ListeSaldenKreditoren
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
		}
		/// <summary>
		/// Reads the general-ledger totals file into ListeSaldenSachkonten, with the same column
		/// layout and totals as the personal-account version. Every row gets type S, and when the
		/// mapping returns main.sub only the main account is kept.
		/// </summary>
		private void SaldenlisteSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				Saldo saldo = new Saldo();
				if (item.Length < 50)
				{
					MessageBox.Show("Die Saldenliste beinhaltet nicht alle Monate eines Jahres.\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.", "SaldenlisteSachkonten", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					return;
				}
				try
				{
					saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
					saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
					saldo.TypKonto = "S";
					saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
					saldo.AltKonto = Convert.ToInt64(item[0]).ToString();
					saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(saldo.AltKonto, faktoren.KrWechselAktiv);
					// A sub-account suffix is dropped, so "4400.1" and "4400.2" both become
					// entries for 4400. The list can then hold several balances with the same
					// KONTO.
					string[] kontoTeile = saldo.KONTO.Split('.');
					if (kontoTeile.Length > 1)
					{
						saldo.KONTO = kontoTeile[0];
					}
					saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
					saldo.BEZEICHNUNG = item[1];
					if (!string.IsNullOrEmpty(item[2]))
					{
						saldo.EbSoll = Convert.ToDouble(item[2]);
					}
					if (!string.IsNullOrEmpty(item[3]))
					{
						saldo.EbHaben = Convert.ToDouble(item[3]);
					}
					if (!string.IsNullOrEmpty(item[4]))
					{
						saldo.EbSaldo = Convert.ToDouble(item[4]);
					}
					if (!string.IsNullOrEmpty(item[5]))
					{
						saldo.Soll01 = Convert.ToDouble(item[5]);
					}
					if (!string.IsNullOrEmpty(item[6]))
					{
						saldo.Haben01 = Convert.ToDouble(item[6]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						saldo.Soll02 = Convert.ToDouble(item[8]);
					}
					if (!string.IsNullOrEmpty(item[9]))
					{
						saldo.Haben02 = Convert.ToDouble(item[9]);
					}
					if (!string.IsNullOrEmpty(item[11]))
					{
						saldo.Soll03 = Convert.ToDouble(item[11]);
					}
					if (!string.IsNullOrEmpty(item[12]))
					{
						saldo.Haben03 = Convert.ToDouble(item[12]);
					}
					if (!string.IsNullOrEmpty(item[14]))
					{
						saldo.Soll04 = Convert.ToDouble(item[14]);
					}
					if (!string.IsNullOrEmpty(item[15]))
					{
						saldo.Haben04 = Convert.ToDouble(item[15]);
					}
					if (!string.IsNullOrEmpty(item[17]))
					{
						saldo.Soll05 = Convert.ToDouble(item[17]);
					}
					if (!string.IsNullOrEmpty(item[18]))
					{
						saldo.Haben05 = Convert.ToDouble(item[18]);
					}
					if (!string.IsNullOrEmpty(item[20]))
					{
						saldo.Soll06 = Convert.ToDouble(item[20]);
					}
					if (!string.IsNullOrEmpty(item[21]))
					{
						saldo.Haben06 = Convert.ToDouble(item[21]);
					}
					if (!string.IsNullOrEmpty(item[23]))
					{
						saldo.Soll07 = Convert.ToDouble(item[23]);
					}
					if (!string.IsNullOrEmpty(item[24]))
					{
						saldo.Haben07 = Convert.ToDouble(item[24]);
					}
					if (!string.IsNullOrEmpty(item[26]))
					{
						saldo.Soll08 = Convert.ToDouble(item[26]);
					}
					if (!string.IsNullOrEmpty(item[27]))
					{
						saldo.Haben08 = Convert.ToDouble(item[27]);
					}
					if (!string.IsNullOrEmpty(item[29]))
					{
						saldo.Soll09 = Convert.ToDouble(item[29]);
					}
					if (!string.IsNullOrEmpty(item[30]))
					{
						saldo.Haben09 = Convert.ToDouble(item[30]);
					}
					if (!string.IsNullOrEmpty(item[32]))
					{
						saldo.Soll10 = Convert.ToDouble(item[32]);
					}
					if (!string.IsNullOrEmpty(item[33]))
					{
						saldo.Haben10 = Convert.ToDouble(item[33]);
					}
					if (!string.IsNullOrEmpty(item[35]))
					{
						saldo.Soll11 = Convert.ToDouble(item[35]);
					}
					if (!string.IsNullOrEmpty(item[36]))
					{
						saldo.Haben11 = Convert.ToDouble(item[36]);
					}
					if (!string.IsNullOrEmpty(item[38]))
					{
						saldo.Soll12 = Convert.ToDouble(item[38]);
					}
					if (!string.IsNullOrEmpty(item[39]))
					{
						saldo.Haben12 = Convert.ToDouble(item[39]);
					}
					saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
					saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
					saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
					// The opening balance is taken from column 4 as given. It is not recomputed
					// from the opening debit and credit.
					saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JvkzSoll - saldo.JvkZHaben, 2);
					thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
				}
				catch (Exception ex)
				{
					if (saldo.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					return;
				}
			}
			list.Clear();
			thirdPartyProvidersImport.ListeSaldenSachkonten = (from konto in thirdPartyProvidersImport.ListeSaldenSachkonten
				orderby Convert.ToInt64(konto.KONTO)
				select konto).ToList();
		}
		/// <summary>
		/// Reads the customer open-item list into ListeOpDebitoren and ListeOffenePosten. Each row
		/// gives the remaining amount of one document, invoice minus payments, booked with key 90
		/// against the customer open-item clearing account. Fully settled documents are left out.
		/// </summary>
		private void OffenePostenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				OffenerPosten offenerPosten = new OffenerPosten();
				try
				{
					// The posting date is the day of the import run, not a value from the file.
					// The same file read on another day therefore gets a different date.
					offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
					offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;
					offenerPosten.AltKonto = item[0];
					// Column 0 is used as given, without quote removal or number normalisation. A
					// mapping result of the form main.sub keeps only the main account.
					offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);
					string[] kontoTeile = offenerPosten.KONTO.Split('.');
					if (kontoTeile.Length > 1)
					{
						offenerPosten.KONTO = kontoTeile[0];
					}
					offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
					offenerPosten.KURZBEZ = item[1];
					// Customer rows take the document number from column 2 and the document date
					// from column 4. The supplier reader takes the number from column 5 instead.
					offenerPosten.BELEGNR = item[2];
					offenerPosten.BELEGDATUM = item[4];
					if (!string.IsNullOrEmpty(item[7]))
					{
						offenerPosten.BetragRechnung = Convert.ToDouble(item[7]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						offenerPosten.BetragZahlung = Convert.ToDouble(item[8]);
					}
					// Invoice 1000 with payment 400 leaves 600; a payment of 1000 leaves 0, and
					// that row is skipped. Empty amount cells count as 0, and the result is
					// rounded to cents.
					offenerPosten.BETRAG = Math.Round(offenerPosten.BetragRechnung - offenerPosten.BetragZahlung, 2);
					if (offenerPosten.BETRAG == 0.0)
					{
						continue;
					}
					offenerPosten.BUCHUNGSTEXT = item[9];
					offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
					offenerPosten.BUCHUNGSSL = "90";
					thirdPartyProvidersImport.ListeOpDebitoren.Add(offenerPosten);
					// The same object is added to both lists, so a later change made through one
					// list is visible in the other.
					thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
				}
				catch (Exception ex)
				{
					if (offenerPosten.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					// A stop here uses break, so list.Clear still runs. The items added so far
					// stay in both lists.
					break;
				}
			}
			list.Clear();
		}
		/// <summary>
		/// Reads the supplier open-item list exactly like the customer one, using the supplier
		/// clearing account and ListeOpKreditoren.
		/// </summary>
		private void OffenePostenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> list = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
			int zeilenNummer = 0;
			foreach (string[] item in list.Skip(1))
			{
				zeilenNummer++;
				OffenerPosten offenerPosten = new OffenerPosten();
				try
				{
					offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
					offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;
					offenerPosten.AltKonto = item[0];
					offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);
					string[] kontoTeile = offenerPosten.KONTO.Split('.');
					if (kontoTeile.Length > 1)
					{
						offenerPosten.KONTO = kontoTeile[0];
					}
					offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
					offenerPosten.KURZBEZ = item[1];
					// Column 5 is the document number for suppliers. Column 2, which the customer
					// reader uses, is not read here.
					offenerPosten.BELEGNR = item[5];
					offenerPosten.BELEGDATUM = item[4];
					if (!string.IsNullOrEmpty(item[7]))
					{
						offenerPosten.BetragRechnung = Convert.ToDouble(item[7]);
					}
					if (!string.IsNullOrEmpty(item[8]))
					{
						offenerPosten.BetragZahlung = Convert.ToDouble(item[8]);
					}
					offenerPosten.BETRAG = Math.Round(offenerPosten.BetragRechnung - offenerPosten.BetragZahlung, 2);
					if (offenerPosten.BETRAG == 0.0)
					{
						continue;
					}
					offenerPosten.BUCHUNGSTEXT = item[9];
					offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
					offenerPosten.BUCHUNGSSL = "90";
					// As in the customer reader, each item goes both to its own list and to the
					// combined list as one shared object.
					thirdPartyProvidersImport.ListeOpKreditoren.Add(offenerPosten);
					thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
				}
				catch (Exception ex)
				{
					if (offenerPosten.ErrorResult(ex, zeilenNummer).ToString() == "OK")
					{
						continue;
					}
					break;
				}
			}
			list.Clear();
		}
	}
}
