/*
 * Converts a semicolon-separated accounting export, described by an index.xml, into the import
 * model. CanConvert recognises the export by four file names, and MandantenstammAusWirtschaftsjahr
 * derives client master data from it: name, fiscal year, SKR type and account lengths.
 * DatenEinlesen first maps column names to field positions from index.xml. It then loads bank
 * links, tax data, Verdichtungskonten and addresses into instance dictionaries, which
 * KontenUndSaldenliste joins onto debtor and creditor accounts by converted number. Bookings come
 * either from the journal, with extra tax bookings, or from monthly balances, depending on
 * faktoren.Aufbereitung_Buchungssatz; open items are read last.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
	/// <summary>
	/// State shared between the readers lives in instance fields: the column maps, lookup
	/// dictionaries and the journal cache. DatenEinlesen fills them and never resets them, so a
	/// second run on the same instance starts with the entries of the first. Only the two maps kept
	/// on the import object are recreated per run.
	/// </summary>
	internal class Sage50 : IThirdPartyProvider
	{
		public string Aufbereitungsart { get; } = "BSL 4";

		public bool Automatically { get; set; }

		public bool Buchungskreisverwaltung { get; set; } = false;

		public bool Controlling_Verwaltung { get; } = true;

		public bool Steuerschluessel_Verwaltung { get; } = false;

		/// <summary>
		/// The fixed pairs of enabled and checked flags below have getters only. Among the
		/// settings, only Automatically, Buchungskreisverwaltung, cbx_Aufbereitung_Enabled and
		/// encoding can be changed by a caller.
		/// </summary>
		public bool chk_Anlagenbuchhaltung_Enabled { get; } = false;

		public bool chk_Anlagenbuchhaltung_Checked { get; } = false;

		public bool chk_Buchungen_Enabled { get; } = true;

		public bool chk_Buchungen_Checked { get; } = true;

		public bool chk_Debitoren_Enabled { get; } = true;

		public bool chk_Debitoren_Checked { get; } = true;

		public bool chk_Finanzbuchhaltung_Enabled { get; } = true;

		public bool chk_Finanzbuchhaltung_Checked { get; } = true;

		public bool chk_Kreditoren_Enabled { get; } = true;

		public bool chk_Kreditoren_Checked { get; } = true;

		public bool chk_Mandant_Enabled { get; } = false;

		public bool chk_Mandant_Checked { get; } = true;

		public bool chk_OpListen_Enabled { get; } = true;

		public bool chk_OpListen_Checked { get; } = true;

		public bool chk_Sachkonten_Enabled { get; } = true;

		public bool chk_Sachkonten_Checked { get; } = true;

		public bool chk_SaldenListen_Enabled { get; } = true;

		public bool chk_SaldenListen_Checked { get; } = true;

		public bool cbx_Aufbereitung_Enabled { get; set; } = true;

		public bool Dokumente_Aufbereiten { get; } = false;

		public bool FreieFelder { get; } = false;

		public bool skipKonten_Standard { get; } = false;

		/// <summary>
		/// Windows-1252 code page used for every read in this class, whether through
		/// File.ReadAllLines, StreamReader or PrepareData. A caller may replace it before reading,
		/// and the new value then applies to all files alike.
		/// </summary>
		public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

		public bool Praefix_Freischalten { get; } = true;

		public bool Praefix_Chk_Ersetzen_Checked { get; } = true;

		public bool Praefix_Chk_Voranstellen_Checked { get; } = false;

		public bool Praefix_Chk_Ersetzen_Enabled { get; } = false;

		public bool Praefix_Chk_Voranstellen_Enabled { get; } = false;

		public int Praefix_Txt_Debitoren_Value { get; } = 1;

		public int Praefix_Txt_Kreditoren_Value { get; } = 7;

		/// <summary>
		/// Fully qualified name of the declaring type. Callers here split it on dots and use the
		/// last segment, the bare class name, as the provider name and in the year-count error.
		/// </summary>
		public string NameDerKlasse { get; } = MethodBase.GetCurrentMethod().DeclaringType.ToString();

		/// <summary>
		/// Returns true only if the paths include all four file names below. Each name is compared
		/// lower-cased on the file name alone, so folders don't matter. Extra or repeated paths are
		/// ignored, and an empty sequence gives false.
		/// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
		{
			string sgFibPeriodenCsv = "sg_fib_perioden.csv";
			string sgFibBuchCsv = "sg_fib_buch.csv";
			string sgFibKontenCsv = "sg_fib_konten.csv";
			string indexXml = "index.xml";

			bool perioden = false;
			bool konten = false;
			bool journal = false;
			bool index = false;

			// Each path is tested against all four names. The flags only ever turn on, so the
			// order of the paths cannot change the result.
			foreach (string info in FremdanbieterInfos)
			{
				FileInfo datei = new FileInfo(info);

				if (datei.Name.ToLower() == sgFibPeriodenCsv)
				{
					perioden = true;
				}

				if (datei.Name.ToLower() == sgFibKontenCsv)
				{
					konten = true;
				}

				if (datei.Name.ToLower() == sgFibBuchCsv)
				{
					journal = true;
				}

				if (datei.Name.ToLower() == indexXml)
				{
					index = true;
				}
			}

			// The non-short-circuit & still yields true only when every flag is set.
			return perioden & konten & journal & index;
		}

		public List<string> EmbeddedProvider()
		{
			return new List<string>() { "Sage50" };
		}

		/// <summary>
		/// Returns true when ProviderName exactly and case-sensitively equals a name from
		/// EmbeddedProvider. That list holds a single entry, so this is an equality test against
		/// it.
		/// </summary>
		public bool SetControls(string ProviderName)
		{
			bool embeddedProvider = false;

			foreach (string objProvider in EmbeddedProvider())
			{
				if (objProvider == ProviderName)
				{
					embeddedProvider = true;
					break;
				}
			}

			return embeddedProvider;
		}

		/// <summary>
		/// Parsed journal rows shared by Verdichtungskonten and Buchungen, so the journal file is
		/// parsed only once per instance. It stays null until the first GetBuchungen call.
		/// </summary>
		private List<string[]> listeBuchungen;

		/// <summary>
		/// Parses the file on the first call and afterwards returns the cached list, ignoring path.
		/// Buchungen clears the list at its end without setting it to null, so a later call on the
		/// same instance returns the emptied list instead of rereading the file.
		/// </summary>
		private List<string[]> GetBuchungen(string path)
		{
			if (listeBuchungen == null)
			{
				listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
			}

			return listeBuchungen;
		}

		/// <summary>
		/// Builds one Mandantenstamm and returns it as the only element of the list on every path,
		/// whether analysis succeeded or stopped early. Callers tell the cases apart by Result and
		/// by Mandantennummer, which every early exit empties.
		/// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
		{
			Analyse analyse = new Analyse();
			FileInfo objfile;
			List<Mandantenstamm> listMandanten = new List<Mandantenstamm>();
			Mandantenstamm ManStamm = new Mandantenstamm();

			// In manual mode the Analyse check decides ManStamm.Result. Any other ErkennungArt
			// value skips the check and treats the folder as valid.
			if (ErkennungArt == "manuell")
			{
				analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, ManStamm);
			}
			else
			{
				ManStamm.Result = true;
			}

			List<string> Partnerlist_file;

			// After a failed manual check, an OK answer from ErrorResult returns at once with an
			// empty Mandantennummer. Any other answer skips the analysis below and continues to
			// the stored-client lookup, returning ManStamm as it stands.
			if (ManStamm.Result == false)
			{
				if (analyse.ErrorResult(ProviderName).ToString() == "OK")
				{
					ManStamm.Mandantennummer = string.Empty;
					listMandanten.Add(ManStamm);
					return listMandanten;
				}
			}
			else
			{
				List<string> perioden_file = new List<string>();

				// Searches every subfolder of PathZeitraum. The pattern literals are already lower
				// case, so ToLower leaves them unchanged.
				perioden_file = (from file in Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories)
								 select file).ToList();

				#region StrukturPruefen

				// Finding more than one accounts file anywhere below PathZeitraum is an error. The
				// count goes to Error_AnzahlJahre_Result, and the method returns with Result false
				// and an empty Mandantennummer.
				if (perioden_file.Count > 1)
				{
					ManStamm.Error_AnzahlJahre_Result(perioden_file.Count, NameDerKlasse.Split('.').Last()).ToString();
					perioden_file.Clear();
					ManStamm.Mandantennummer = string.Empty;
					ManStamm.Result = false;
					listMandanten.Add(ManStamm);
					return listMandanten;
				}

				#endregion StrukturPruefen

				List<string> periods_file = new List<string>();
				List<string> accounts_file = new List<string>();
				List<string> accounts_lines = new List<string>();

				#region Mandantendaten

				try
				{
					// Every index.xml below PathZeitraum is read, and each DataSupplier entry
					// overwrites the same ManStamm fields, so the last supplier of the last file
					// wins. Any exception, such as malformed XML or too few split parts, is
					// swallowed and leaves the fields as set so far.
					foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
					{
						objfile = new FileInfo(file);

						string path = objfile.Directory.Name;

						List<string> bwa_lines = new List<string>();

						XmlDocument objxmldoc = new XmlDocument();
						objxmldoc.Load(objfile.FullName);

						XmlNodeList xmlNodelist = objxmldoc.DocumentElement.GetElementsByTagName("DataSupplier");

						for (int i = 0; i < xmlNodelist.Count; i++)
						{
							// Removing every slash turns closing tags into opening ones, so each
							// tag name below acts as a separator on both sides of its value. A
							// slash inside the data itself is lost as well.
							bwa_lines.Add(xmlNodelist[i].InnerXml.Replace("/", ""));
						}

						for (int b = 0; b < bwa_lines.Count; b++)
						{
							string[] split = new string[] { "<Name>", "<Location>", "<Comment>" };
							// Example: InnerXml <Name>A &amp;
							// B</Name><Location>X</Location><Comment>c</Comment> becomes, after
							// slash removal, the parts "", "A &amp; B", "", "X", "", "c", "".
							// Index 1 is therefore the name and index 3 the location. The rule
							// holds only while Name comes before Location.
							string[] arrreply = bwa_lines[b].Split(split, StringSplitOptions.None);
							// InnerXml keeps the ampersand escaped, and the escape is replaced by
							// the word und. The short name is the same text as Name1.
							ManStamm.Name1 = arrreply[1].Replace("&amp;", "und");
							ManStamm.Kurzbezeichnung = ManStamm.Name1;
							ManStamm.Ort = arrreply[3];
							// PathOriginalFibu is the folder that holds this index.xml. Provider
							// is the last segment of NameDerKlasse.
							ManStamm.PathOriginalFibu = objfile.DirectoryName;
							ManStamm.Provider = NameDerKlasse.Split('.').Last();
							ManStamm.Result = true;
						}
					}
				}
				catch (Exception)
				{
				}

				#endregion Mandantendaten

				try
				{
					// Only the first periods file found is read, and only when it has exactly 13
					// lines. Line index 1 supplies the start of the fiscal year and line index 12
					// its end. Any other line count shows the message below and leaves the dates
					// unset.
					periods_file = (from file in Directory.EnumerateFiles(PathZeitraum, "sg_fib_perioden.csv".ToLower(), System.IO.SearchOption.AllDirectories)
									select file).ToList();

					if (periods_file.Count > 0)
					{
						accounts_lines = File.ReadAllLines(periods_file[0], encoding).ToList();

						if (accounts_lines.Count == 13)
						{
							// Start day, month and year are fields 4, 6 and 8 of line index 1; the
							// end uses fields 5, 7 and 9 of line index 12. Single-digit values get
							// a leading zero. Day 5 and month 3 therefore become 05 and 03, and
							// WjBeginn reads 05.03. followed by the year field.
							ManStamm.WjBeginnTag = accounts_lines[1].Split(';').ElementAt(4);

							if (ManStamm.WjBeginnTag.Length == 1)
							{
								ManStamm.WjBeginnTag = "0" + ManStamm.WjBeginnTag;
							}

							ManStamm.WjBeginnMonat = accounts_lines[1].Split(';').ElementAt(6);

							if (ManStamm.WjBeginnMonat.Length == 1)
							{
								ManStamm.WjBeginnMonat = "0" + ManStamm.WjBeginnMonat;
							}

							ManStamm.WjBeginnJahr = accounts_lines[1].Split(';').ElementAt(8);
							// Jahr takes the year of the fiscal-year start, not of its end.
							ManStamm.Jahr = ManStamm.WjBeginnJahr;

							ManStamm.WjBeginn = ManStamm.WjBeginnTag + "." + ManStamm.WjBeginnMonat + "." + ManStamm.WjBeginnJahr;

							ManStamm.WjEndeTag = accounts_lines[12].Split(';').ElementAt(5);

							if (ManStamm.WjEndeTag.Length == 1)
							{
								ManStamm.WjEndeTag = "0" + ManStamm.WjEndeTag;
							}

							ManStamm.WjEndeMonat = accounts_lines[12].Split(';').ElementAt(7);

							if (ManStamm.WjEndeMonat.Length == 1)
							{
								ManStamm.WjEndeMonat = "0" + ManStamm.WjEndeMonat;
							}

							ManStamm.WjEndeJahr = accounts_lines[12].Split(';').ElementAt(9);

							ManStamm.WjEnde = ManStamm.WjEndeTag + "." + ManStamm.WjEndeMonat + "." + ManStamm.WjEndeJahr;
						}
						else
						{
							// Shown for every line count other than 13. The method then carries on
							// without fiscal-year dates, and a failed Split or ElementAt is
							// swallowed by the empty catch.
							MessageBox.Show("Es wurden mehrere Wirtschaftsjahre in eine GDPdU -Ausgabe exportiert.\r\n\r\n" +
								"Bei Sage 50 bitte jedes Jahr einzeln exportieren.", "Ermittlung Wirtschaftsjahr", MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
				}
				catch (Exception)
				{
				}

				try
				{
					// Four marker accounts are looked up by name prefix in the accounts file. Each
					// holds the number of the first row whose name, with quotes removed and
					// lower-cased, starts with its prefix, or stays empty when no row does.
					string skr3Account = string.Empty;
					string skr4Account = string.Empty;
					string skr3Tax = string.Empty;
					string skr4Tax = string.Empty;

					accounts_file = (from file in Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories)
									 select file).ToList();

					if (accounts_file.Count > 0)
					{
						accounts_lines = File.ReadAllLines(accounts_file[0], encoding).ToList();

						for (int i = 0; i < accounts_lines.Count; i++)
						{
							// Field 2 is the account name and field 1 its number. Quotes and the
							// letter S are removed, and the Int64 round trip drops leading zeros,
							// so S0001000 becomes 1000. A number that is still not numeric throws,
							// and the catch below then ends the whole SKR detection for this
							// folder.
							if (accounts_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
							{
								skr4Account = accounts_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
								skr4Account = Convert.ToString(Convert.ToInt64(skr4Account));
								break;
							}
						}

						for (int i = 0; i < accounts_lines.Count; i++)
						{
							if (accounts_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("post"))
							{
								skr3Account = accounts_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
								skr3Account = Convert.ToString(Convert.ToInt64(skr3Account));
								break;
							}
						}

						for (int i = 0; i < accounts_lines.Count; i++)
						{
							if (accounts_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
							{
								skr4Tax = accounts_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
								skr4Tax = Convert.ToString(Convert.ToInt64(skr4Tax));
								break;
							}
						}

						for (int i = 0; i < accounts_lines.Count; i++)
						{
							if (accounts_lines[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("körperschaftsteuer"))
							{
								skr3Tax = accounts_lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
								skr3Tax = Convert.ToString(Convert.ToInt64(skr3Tax));
								break;
							}
						}

						// The first matching rule sets SKR. Both account markers are tested first,
						// then each tax marker in turn; if nothing matches, SKR keeps its earlier
						// value. Contains is a substring test, so 10000 also matches 1000.
						// Example: markers 1600 and 1700 fail the first rule and pass the second,
						// giving 4.
						if (skr4Account.Contains("1000") & skr3Account.Contains("1100"))
						{
							ManStamm.SKR = "3";
						}
						else if (skr4Account.Contains("1600") & skr3Account.Contains("1700"))
						{
							ManStamm.SKR = "4";
						}
						else if (skr4Tax.Contains("27"))
						{
							ManStamm.SKR = "3";
						}
						else if (skr4Tax.Contains("135"))
						{
							ManStamm.SKR = "4";
						}
						else if (skr3Tax.Contains("2200"))
						{
							ManStamm.SKR = "3";
						}
						else if (skr3Tax.Contains("7600"))
						{
							ManStamm.SKR = "4";
						}

						// LaengeSachkonten is the first length from 4 to 10 that matches either
						// skr4Account or skr3Tax; with 1600 found it is 4. If both markers are
						// empty or longer than 10, the value stays unchanged and
						// Art_Laenge_Sachkonten is not set.
						if (skr4Account.Length == 4 || skr3Tax.Length == 4)
						{
							ManStamm.LaengeSachkonten = "4";
						}
						else if (skr4Account.Length == 5 || skr3Tax.Length == 5)
						{
							ManStamm.LaengeSachkonten = "5";
						}
						else if (skr4Account.Length == 6 || skr3Tax.Length == 6)
						{
							ManStamm.LaengeSachkonten = "6";
						}
						else if (skr4Account.Length == 7 || skr3Tax.Length == 7)
						{
							ManStamm.LaengeSachkonten = "7";
						}
						else if (skr4Account.Length == 8 || skr3Tax.Length == 8)
						{
							ManStamm.LaengeSachkonten = "8";
						}
						else if (skr4Account.Length == 9 || skr3Tax.Length == 9)
						{
							ManStamm.LaengeSachkonten = "9";
						}
						else if (skr4Account.Length == 10 || skr3Tax.Length == 10)
						{
							ManStamm.LaengeSachkonten = "10";
						}

						if (string.IsNullOrEmpty(ManStamm.LaengeSachkonten) == false)
						{
							ManStamm.Art_Laenge_Sachkonten = "ermittelt";
						}

						// SkrArt is marked as determined even when none of the SKR rules matched.
						ManStamm.SkrArt = "ermittelt";

						skr3Account = string.Empty;
						skr4Account = string.Empty;
						skr3Tax = string.Empty;
						skr4Tax = string.Empty;

						accounts_lines.Clear();
					}
				}
				catch (Exception)
				{
				}

				try
				{
					// Collects the lengths of all debtor and creditor numbers in the accounts
					// file, skipping its header row, so that Personen_Laengen can derive the
					// personal account length.
					List<string> Deb_Cred_accounts_file = new List<string>();
					List<string> Deb_Cred_accounts_lines = new List<string>();
					List<int> Deb_Cred_accountlaenge = new List<int>();
					List<int> Debtor_lengths = new List<int>();
					List<int> Creditor_lengths = new List<int>();

					Deb_Cred_accounts_file = (from file in Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories)
											  select file).ToList();

					if (Deb_Cred_accounts_file.Count > 0)
					{
						Deb_Cred_accounts_lines = File.ReadAllLines(Deb_Cred_accounts_file[0], encoding).ToList();

						foreach (string accounts_line in Deb_Cred_accounts_lines.Skip(1))
						{
							// A number that parses as double is rewritten without leading zeros,
							// so 0012345 counts as length 5. A value that contains letters keeps
							// its raw length, so D10001 counts as 6.
							string reply = accounts_line.Split(';').ElementAt(1).Replace("\"", string.Empty);

							double number;

							if (double.TryParse(reply, out number))
							{
								reply = number.ToString();
							}

							// Field 3 is the account type. Lower-cased d counts as debtor and k as
							// creditor, and every other type is ignored. Both kinds also go into
							// the combined list.
							if (accounts_line.Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "d")
							{
								Debtor_lengths.Add(reply.Length);
								Deb_Cred_accountlaenge.Add(reply.Length);
							}
							else if (accounts_line.Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "k")
							{
								Creditor_lengths.Add(reply.Length);
								Deb_Cred_accountlaenge.Add(reply.Length);
							}
						}
					}

					// Personen_Laengen receives ManStamm itself and may set Result to false, which
					// returns early with an empty Mandantennummer. An exception here is swallowed
					// by the catch below, and processing goes on.
					ManStamm.Personen_Laengen(ManStamm, Debtor_lengths, Creditor_lengths, Deb_Cred_accountlaenge);

					if (ManStamm.Result == false)
					{
						ManStamm.Mandantennummer = string.Empty;
						listMandanten.Add(ManStamm);
						return listMandanten;
					}

					Debtor_lengths.Clear();
					Creditor_lengths.Clear();
					Deb_Cred_accountlaenge.Clear();

					Deb_Cred_accounts_file.Clear();
					Deb_Cred_accounts_lines.Clear();
					Deb_Cred_accountlaenge.Clear();
				}
				catch (Exception)
				{
				}

				perioden_file.Clear();
				periods_file.Clear();
				accounts_file.Clear();
				accounts_lines.Clear();
			}

			// Reached by every path that did not return earlier, including a failed manual check
			// whose answer was not OK. A stored-client file found anywhere below PathZeitraum is
			// handed to MandantenstammGespeichert together with ManStamm.
			Partnerlist_file = (from file in Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories)
								select file).ToList();

			if (Partnerlist_file.Count > 0)
			{
				ManStamm.MandantenstammGespeichert(ManStamm, Partnerlist_file);
			}

			listMandanten.Add(ManStamm);

			return listMandanten;
		}
		/// <summary>
		/// Reads one export folder into thirdPartyProvidersImport, and the call order matters.
		/// DatenfelderErmitteln must fill the column maps first, and Banken must run before
		/// Adressen, which calls BankenZuweisen. Verdichtungskonten, Adressen and both UstID
		/// readers must run before KontenUndSaldenliste, which joins their dictionaries.
		/// Verdichtungskonten also rebuilds dictSkipkonten before Buchungen runs.
		/// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
		{
			FileInfo objfile;

			string pathBankverbindungen = string.Empty,
				pathAdressen = string.Empty,
				pathJournal = string.Empty,
				pathKontenUndSaldenliste = string.Empty,
				pathDebitoren = string.Empty,
				pathKreditoren = string.Empty,
				pathVerdichtungskonten = string.Empty,
				pathOffenePosten = string.Empty;

			// Files are picked by their lower-cased name anywhere below Path_Import. If a name
			// occurs more than once, the last one enumerated wins. A path stays empty when its
			// file is missing or when none of the listed faktoren flags selects it.
			foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
			{
				objfile = new FileInfo(file);

				if (objfile.Name.ToLower().Equals("sg_adr_bankverb.csv"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathBankverbindungen = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_adressen.csv"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathAdressen = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_kunden.csv"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathDebitoren = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_lieferanten.csv"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathKreditoren = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_fib_konten.csv"))
				{
					if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
					{
						pathKontenUndSaldenliste = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_fib_buch.csv"))
				{
					if (faktoren.Chk_Buchungen)
					{
						pathJournal = objfile.FullName;
					}

					// The journal serves two readers. Buchungen needs Chk_Buchungen, while
					// Verdichtungskonten also runs for debtor or creditor exports.
					if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
					{
						pathVerdichtungskonten = objfile.FullName;
					}
				}
				else if (objfile.Name.ToLower().Equals("sg_fib_opos.csv"))
				{
					if (faktoren.Chk_OpListen)
					{
						pathOffenePosten = objfile.FullName;
					}
				}
			}

			// Must come first: every reader below looks up field positions in the maps filled
			// here.
			DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

			if (string.IsNullOrEmpty(pathBankverbindungen) == false)
			{
				Banken(pathBankverbindungen);
			}

			if (string.IsNullOrEmpty(pathDebitoren) == false)
			{
				UstIDDebitoren(pathDebitoren, faktoren, kontenrahmen_Alt);
			}

			if (string.IsNullOrEmpty(pathKreditoren) == false)
			{
				UstIDKreditoren(pathKreditoren, faktoren, kontenrahmen_Alt);
			}

			// Only this reader is wrapped. An exception escaping Verdichtungskonten is shown and
			// the remaining readers still run, while exceptions from the other readers leave
			// DatenEinlesen.
			if (string.IsNullOrEmpty(pathVerdichtungskonten) == false)
			{
				try
				{
					Verdichtungskonten(pathVerdichtungskonten, faktoren, kontenrahmen_Alt);
				}
				catch (Exception expVerdichtung)
				{
					MessageBox.Show(expVerdichtung.Message, "pathVerdichtungskonten");
				}
			}

			if (string.IsNullOrEmpty(pathAdressen) == false)
			{
				Adressen(pathAdressen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}

			// A missing accounts file is reported but is not fatal; bookings and open items are
			// still read.
			if (string.IsNullOrEmpty(pathKontenUndSaldenliste) == false)
			{
				KontenUndSaldenliste(pathKontenUndSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
			else
			{
				MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}

			// Journal bookings are read only in mode 0. In mode 1, KontenUndSaldenliste has
			// already generated bookings from monthly balances, and any other value produces
			// bookings in neither place.
			if (faktoren.Aufbereitung_Buchungssatz == 0)
			{
				if (string.IsNullOrEmpty(pathJournal) == false)
				{
					Buchungen(pathJournal, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
				}
			}

			if (string.IsNullOrEmpty(pathOffenePosten) == false)
			{
				OffenePosten(pathOffenePosten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
			}
		}

		/// <summary>
		/// Maps a personal account number found in the journal to the account Verdichtungskonten
		/// chose for it. KontenUndSaldenliste looks debtor and creditor AltKonto values up here to
		/// fill VERDICHTKONTO.
		/// </summary>
		private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

		/// <summary>
		/// The int dictionaries map a column name from index.xml to its field position in the
		/// matching CSV. The Personenkonto dictionaries hold parsed records for later joins:
		/// Dict_Adressen1 and the two CSV dictionaries are keyed by converted KONTO, Dict_Banken by
		/// the address key in FREIESFELD19.
		/// </summary>
		private Dictionary<string, int> Dict_Adressen = new Dictionary<string, int>();
		private Dictionary<string, Personenkonto> Dict_Adressen1 = new Dictionary<string, Personenkonto>();

		private Dictionary<string, int> Dict_Bankverbindungen = new Dictionary<string, int>();
		private Dictionary<string, Personenkonto> Dict_Banken = new Dictionary<string, Personenkonto>();

		private Dictionary<string, int> Dict_Kunden = new Dictionary<string, int>();
		private Dictionary<string, Personenkonto> Dict_KundenCSV = new Dictionary<string, Personenkonto>();

		private Dictionary<string, int> Dict_Lieferanten = new Dictionary<string, int>();
		private Dictionary<string, Personenkonto> Dict_LieferantenCSV = new Dictionary<string, Personenkonto>();

		private Dictionary<string, int> Dict_KontenUndSalden = new Dictionary<string, int>();

		/// <summary>
		/// Fills the column maps from the index.xml beside the first journal file found. Without a
		/// journal file nothing is mapped, every later TryGetValue fails, and the readers skip
		/// those fields. Dict_Buchungen and Dict_Offeneposten are recreated on each call, while the
		/// instance maps keep their earlier entries.
		/// </summary>
		private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
		{
			thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
			thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();

			string pathIndexXml = "index.xml";
			List<string> dateiliste = new List<string>();
			dateiliste = (from datei in Directory.EnumerateFiles(faktoren.Path_Import, "sg_fib_buch.csv".ToLower(), System.IO.SearchOption.AllDirectories)
						  select datei).ToList();

			if (dateiliste.Count > 0)
			{
				// A DirectoryInfo over the file path, followed by Parent, yields the folder
				// containing the journal, and index.xml is expected right there.
				DirectoryInfo fibUserDir = new DirectoryInfo(dateiliste.First());
				fibUserDir = fibUserDir.Parent;

				if (File.Exists(Path.Combine(fibUserDir.FullName, pathIndexXml)))
				{
					XmlDocument XMLDokument = new XmlDocument();

					try
					{
						XMLDokument.Load(Path.Combine(fibUserDir.FullName, pathIndexXml));

						// Each Table element under a Media element describes one CSV. Its URL is
						// matched by substring against each known file name, and the children of
						// VariableLength are numbered in document order to give the field
						// positions.
						foreach (XmlNode xmlIndex in XMLDokument.DocumentElement.SelectNodes("//Media//Table"))
						{
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_adressen.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									// index counts only names that were added. A child without a
									// Name element throws and is skipped without using a position,
									// and a repeated name does not advance the count. Example:
									// children Name A, an element without Name, then Name B give
									// A=0 and B=1.
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (Dict_Adressen.ContainsKey(variaveldaten.Feld) == false)
										{
											Dict_Adressen.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Same numbering for the bank-link file. An error inside one table
							// moves on to the next table.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_adr_bankverb.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (Dict_Bankverbindungen.ContainsKey(variaveldaten.Feld) == false)
										{
											Dict_Bankverbindungen.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Customer columns, read by UstIDDebitoren through Dict_Kunden.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_kunden.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (Dict_Kunden.ContainsKey(variaveldaten.Feld) == false)
										{
											Dict_Kunden.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Supplier columns, read by UstIDKreditoren through Dict_Lieferanten.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_lieferanten.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (Dict_Lieferanten.ContainsKey(variaveldaten.Feld) == false)
										{
											Dict_Lieferanten.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Accounts-file columns, stored in Dict_KontenUndSalden.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_konten.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (Dict_KontenUndSalden.ContainsKey(variaveldaten.Feld) == false)
										{
											Dict_KontenUndSalden.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Journal columns go to the import object's Dict_Buchungen, which
							// Buchungen reads.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_buch.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(variaveldaten.Feld) == false)
										{
											thirdPartyProvidersImport.Dict_Buchungen.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception)
								{
									continue;
								}
							}

							// Open-item columns go to Dict_Offeneposten for OffenePosten. The
							// empty catch here has the same effect as continue, since this is the
							// last step of the loop body.
							if ((xmlIndex.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_opos.csv"))
							{
								XmlNode xmlIndelFelder = xmlIndex.SelectSingleNode("VariableLength");

								try
								{
									int index = 0;

									foreach (XmlNode xmlIndexFeld in xmlIndelFelder.ChildNodes)
									{
										Datenfeld variaveldaten = new Datenfeld();

										try
										{
											variaveldaten.Feld = xmlIndexFeld.SelectSingleNode("Name").InnerText;
										}
										catch (Exception)
										{
											continue;
										}

										if (thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(variaveldaten.Feld) == false)
										{
											thirdPartyProvidersImport.Dict_Offeneposten.Add(variaveldaten.Feld, index);
											index++;
										}
									}
								}
								catch (Exception) { }
							}
						}
					}
					catch (Exception expIndex)
					{
						MessageBox.Show(expIndex.Message + Environment.NewLine + Environment.NewLine +
							"Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
							Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank."
							, "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
				}
				else
				{
					MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden."
					, "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
				}

				dateiliste.Clear();
			}
		}

		/// <summary>
		/// Parses the bank-link CSV into Dict_Banken, keyed by the address foreign key, which
		/// Adressen later joins through BankenZuweisen. The first row is skipped as the header, and
		/// empty rows are skipped too.
		/// </summary>
		private void Banken(string pathBankverbindungen)
		{
			StringReader strreader;

			List<string> listfdb = new List<string>();

			string reply = string.Empty;

			// Only CRLF counts as a record break. CRLF is parked behind a marker, lone CR
			// characters are dropped, and the marker is turned back into CRLF, so a field
			// containing a lone LF stays inside its record.
			reply = File.ReadAllText(pathBankverbindungen, encoding).Replace("\r\n", "NewLine");
			reply = reply.Replace("\r", string.Empty);
			reply = reply.Replace("NewLine", "\r\n");

			string[] rows = reply.Split(new string[] { "\r\n" }, StringSplitOptions.None);

			foreach (string row in rows)
			{
				listfdb.Add(row);
			}

			int anzahldatensatz = 0;

			foreach (string datensatz in listfdb)
			{
				Personenkonto banken = new Personenkonto();

				if (anzahldatensatz == 0)
				{
					anzahldatensatz++;
				}
				else
				{
					anzahldatensatz++;

					if (string.IsNullOrEmpty(datensatz))
					{
						continue;
					}

					int position = 0;

					string[] feld;
					TextFieldParser objParser;

					// Quoted parsing is tried first. If the row breaks it, for example through an
					// unbalanced quote, the row is parsed again with quotes treated as plain text.
					// An exception from the retry is not caught and leaves Banken and
					// DatenEinlesen.
					try
					{
						strreader = new StringReader(datensatz);
						objParser = new TextFieldParser(strreader);
						objParser.Delimiters = new string[] { ";" };
						objParser.TextFieldType = FieldType.Delimited;
						objParser.HasFieldsEnclosedInQuotes = true;
						feld = objParser.ReadFields();
						objParser.Dispose();
						strreader.Dispose();
						strreader = null;
					}
					catch (Exception)
					{
						strreader = new StringReader(datensatz);
						objParser = new TextFieldParser(strreader);
						objParser.Delimiters = new string[] { ";" };
						objParser.TextFieldType = FieldType.Delimited;
						objParser.HasFieldsEnclosedInQuotes = false;
						feld = objParser.ReadFields();
						objParser.Dispose();
						strreader.Dispose();
						strreader = null;
					}

					// Only columns present in Dict_Bankverbindungen are read, with leftover quotes
					// removed. A field index beyond the row's length, or a second row for the same
					// address key, throws on Add and is dropped by the empty catch. The first bank
					// per address is therefore kept.
					try
					{
						if (Dict_Bankverbindungen.TryGetValue("SG_Adressen_FK", out position) == true)
						{
							banken.FREIESFELD19 = feld[position].Replace("\"", "");
						}
						if (Dict_Bankverbindungen.TryGetValue("IBANCODE", out position) == true)
						{
							banken.IBAN1 = feld[position].Replace("\"", "");
						}
						if (Dict_Bankverbindungen.TryGetValue("BICCODE", out position) == true)
						{
							banken.SWIFT1 = feld[position].Replace("\"", "");
						}
						if (Dict_Bankverbindungen.TryGetValue("Bankname", out position) == true)
						{
							banken.BANKNAME1 = feld[position].Replace("\"", "");
						}
						if (Dict_Bankverbindungen.TryGetValue("BLZ", out position) == true)
						{
							banken.BLZ1 = feld[position].Replace("\"", "");
						}
						if (Dict_Bankverbindungen.TryGetValue("KontoNr", out position) == true)
						{
							banken.BANKKONTO1 = feld[position].Replace("\"", "");
						}

						Dict_Banken.Add(banken.FREIESFELD19, banken);
					}
					catch (Exception)
					{
					}
				}
			}

			listfdb.Clear();
		}

		/// <summary>
		/// Copies the bank data of the address whose key is in FREIESFELD19. When there is no
		/// match, the account is left unchanged.
		/// </summary>
		private void BankenZuweisen(Personenkonto personenkonto)
		{
			if (Dict_Banken.ContainsKey(personenkonto.FREIESFELD19))
			{
				personenkonto.IBAN1 = Dict_Banken[personenkonto.FREIESFELD19].IBAN1;
				personenkonto.SWIFT1 = Dict_Banken[personenkonto.FREIESFELD19].SWIFT1;
				personenkonto.BANKNAME1 = Dict_Banken[personenkonto.FREIESFELD19].BANKNAME1;
				personenkonto.BLZ1 = Dict_Banken[personenkonto.FREIESFELD19].BLZ1;
				personenkonto.BANKKONTO1 = Dict_Banken[personenkonto.FREIESFELD19].BANKKONTO1;
			}
		}

		/// <summary>
		/// Builds Dict_Adressen1 from the address CSV, keyed by converted account number. Each
		/// address yields one account: its debtor number if present, otherwise its creditor number.
		/// An address with both numbers is therefore stored only under the debtor account. Without
		/// a mapped SG_Adressen_PK column, every row is skipped.
		/// </summary>
		private void Adressen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			List<string[]> Adressenlifl = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

			int anzahldatensatz = 0;

			foreach (string[] datensatz in Adressenlifl.Skip(1))
			{
				anzahldatensatz++;

				Personenkonto personenkonto = new Personenkonto();

				int position = 0;

				string debitor = "";
				string kreditor = "";

				try
				{
					if (Dict_Adressen.TryGetValue("SG_Adressen_PK", out position) == true)
						personenkonto.FREIESFELD19 = datensatz[position].Replace("\"", "");
					else continue;

					if (Dict_Adressen.TryGetValue("DebiNr", out position) == true)
						debitor = datensatz[position].Replace("\"", "");

					if (Dict_Adressen.TryGetValue("KredNr", out position) == true)
						kreditor = datensatz[position].Replace("\"", "");

					// The type letter is replaced by the configured prefix, so with
					// Praefix_Debitor 1, D10001 becomes 110001. The creditor branch also runs when
					// both numbers are empty, but such rows are skipped just below.
					if (debitor != "")
					{
						personenkonto.AltKonto = debitor.Replace("D", faktoren.Praefix_Debitor);
					}
					else
					{
						personenkonto.AltKonto = kreditor.Replace("K", faktoren.Praefix_Kreditor);
					}

					if (debitor == "" && kreditor == "")
						continue;

					// More than five characters are cut to Alt_Skr_Laenge_Personenkonten, so
					// 110001 with length 5 gives 11000. The result is converted and, with a
					// multiplier above 1, scaled, so 11000 times 10 gives 110000. Substring throws
					// if the configured length exceeds the text, and the row is then lost in the
					// catch.
					if (personenkonto.AltKonto.Length > 5)
					{
						personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
						personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

						if (faktoren.Multiplikator_Personenkonten > 1)
							personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
					}
					else
					{
						personenkonto.AltKonto = personenkonto.AltKonto;
						personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

						if (faktoren.Multiplikator_Personenkonten > 1)
							personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
					}

					if (Dict_Adressen.TryGetValue("Suchbegriff", out position) == true)
					{
						personenkonto.KURZBEZ = datensatz[position].Replace("\"", "");
					}

					// Name fills both BEZEICHNUNG here and Nachname further down.
					if (Dict_Adressen.TryGetValue("Name", out position) == true)
					{
						personenkonto.BEZEICHNUNG = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Strasse", out position) == true)
					{
						personenkonto.STRASSE = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Landkuerzel", out position) == true)
					{
						personenkonto.LAND = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Plz", out position) == true)
					{
						personenkonto.PLZ = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Ortname", out position) == true)
					{
						personenkonto.ORT = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Plzpostfach", out position) == true)
					{
						personenkonto.PLZPOSTFACH = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Postfach", out position) == true)
					{
						personenkonto.POSTFACH = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Briefanrede", out position) == true)
					{
						personenkonto.ANREDE = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Name", out position) == true)
					{
						personenkonto.Nachname = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Vorname", out position) == true)
					{
						personenkonto.Vorname = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Telefon1", out position) == true)
					{
						personenkonto.TELEFON1 = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Telefon2", out position) == true)
					{
						personenkonto.TELEFON2 = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Telefax1", out position) == true)
					{
						personenkonto.TELEFAX = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("Mobiltelefon1", out position) == true)
					{
						personenkonto.MOBIL = datensatz[position].Replace("\"", "");
					}

					if (Dict_Adressen.TryGetValue("EMail1", out position) == true)
					{
						personenkonto.EMAIL = datensatz[position].Replace("\"", "");
					}

					// Bank data is merged before the address is stored, so Banken must already
					// have run. The first address per KONTO is kept, and any error drops the row
					// silently.
					BankenZuweisen(personenkonto);

					if (Dict_Adressen1.ContainsKey(personenkonto.KONTO) == false)
						Dict_Adressen1.Add(personenkonto.KONTO, personenkonto);
				}
				catch (Exception)
				{
				}
			}

			Adressenlifl.Clear();
		}

		/// <summary>
		/// Copies the stored address and bank fields onto an account with the same KONTO. Fields
		/// that Adressen never sets, such as BEZEICHNUNG2 or the second bank, are copied as the
		/// stored object holds them.
		/// </summary>
		private void AdressenZuweisen(Personenkonto personenkonto)
		{
			if (Dict_Adressen1.ContainsKey(personenkonto.KONTO))
			{
				personenkonto.ANREDE = Dict_Adressen1[personenkonto.KONTO].ANREDE;
				personenkonto.KURZBEZ = Dict_Adressen1[personenkonto.KONTO].KURZBEZ;
				personenkonto.BEZEICHNUNG = Dict_Adressen1[personenkonto.KONTO].BEZEICHNUNG;
				personenkonto.BEZEICHNUNG2 = Dict_Adressen1[personenkonto.KONTO].BEZEICHNUNG2;
				personenkonto.STRASSE = Dict_Adressen1[personenkonto.KONTO].STRASSE;

				personenkonto.LAND = Dict_Adressen1[personenkonto.KONTO].LAND;
				// A two-letter country keeps its original code in LandIsoCode, while DE is
				// shortened to D in LAND. AT stays AT in both fields. Other lengths leave
				// LandIsoCode untouched.
				if (personenkonto.LAND.Length == 2)
				{
					personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
					personenkonto.LandIsoCode = Dict_Adressen1[personenkonto.KONTO].LAND;
				}

				personenkonto.PLZ = Dict_Adressen1[personenkonto.KONTO].PLZ;
				personenkonto.ORT = Dict_Adressen1[personenkonto.KONTO].ORT;
				personenkonto.TELEFON1 = Dict_Adressen1[personenkonto.KONTO].TELEFON1;
				personenkonto.TELEFAX = Dict_Adressen1[personenkonto.KONTO].TELEFAX;
				personenkonto.MOBIL = Dict_Adressen1[personenkonto.KONTO].MOBIL;
				personenkonto.EMAIL = Dict_Adressen1[personenkonto.KONTO].EMAIL;
				personenkonto.WEBADRESSE = Dict_Adressen1[personenkonto.KONTO].WEBADRESSE;
				personenkonto.SPRACHSCHLUESSEL = Dict_Adressen1[personenkonto.KONTO].SPRACHSCHLUESSEL;
				personenkonto.BLZ1 = Dict_Adressen1[personenkonto.KONTO].BLZ1;
				personenkonto.BANKKONTO1 = Dict_Adressen1[personenkonto.KONTO].BANKKONTO1;
				personenkonto.BANKNAME1 = Dict_Adressen1[personenkonto.KONTO].BANKNAME1;
				personenkonto.IBAN1 = Dict_Adressen1[personenkonto.KONTO].IBAN1;
				personenkonto.SWIFT1 = Dict_Adressen1[personenkonto.KONTO].SWIFT1;
				personenkonto.BLZ2 = Dict_Adressen1[personenkonto.KONTO].BLZ2;
				personenkonto.BANKKONTO2 = Dict_Adressen1[personenkonto.KONTO].BANKKONTO2;
				personenkonto.BANKNAME2 = Dict_Adressen1[personenkonto.KONTO].BANKNAME2;
				personenkonto.IBAN2 = Dict_Adressen1[personenkonto.KONTO].IBAN2;
				personenkonto.SWIFT2 = Dict_Adressen1[personenkonto.KONTO].SWIFT2;
			}
		}

		/// <summary>
		/// Reads tax ID, tax number and customer number from the customer CSV into Dict_KundenCSV,
		/// keyed by converted debtor KONTO. It uses the same prefix, cut and multiplier steps as
		/// Adressen, so the keys match those of the address join. The first row per KONTO wins.
		/// </summary>
		private void UstIDDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
		{
			List<string[]> Adressenlifl = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

			int anzahldatensatz = 0;

			foreach (string[] datensatz in Adressenlifl.Skip(1))
			{
				anzahldatensatz++;

				Personenkonto personenkonto = new Personenkonto();

				int position = 0;

				string debitor = string.Empty;

				// Rows with fewer than 70 fields are ignored entirely.
				if (datensatz.Length >= 70)
				{
					try
					{
						if (Dict_Kunden.TryGetValue("SG_Kunden_PK", out position) == true)
							personenkonto.FREIESFELD19 = datensatz[position].Replace("\"", "");

						if (Dict_Kunden.TryGetValue("DebitorenNr", out position) == true)
						{
							debitor = datensatz[position].Replace("\"", "");

							if (debitor != "")
							{
								personenkonto.AltKonto = debitor;
								personenkonto.AltKonto = personenkonto.AltKonto.Replace("D", faktoren.Praefix_Debitor);

								if (personenkonto.AltKonto.Length > 5)
								{
									personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
								}

								personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

								if (faktoren.Multiplikator_Personenkonten > 1)
									personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
							}
						}

						if (Dict_Kunden.TryGetValue("UStIDNr", out position) == true)
						{
							personenkonto.USTID = datensatz[position].Replace("\"", "");
						}

						if (Dict_Kunden.TryGetValue("Steuernummer", out position) == true)
						{
							personenkonto.STEUERNUMMER = datensatz[position].Replace("\"", "");
						}

						if (Dict_Kunden.TryGetValue("fremdnr", out position) == true)
						{
							personenkonto.KUNDENNUMMER = datensatz[position].Replace("\"", "");
						}

						// A row without a debtor number keeps KONTO at its default; an error in
						// that lookup or elsewhere ends in the empty catch.
						if (Dict_KundenCSV.ContainsKey(personenkonto.KONTO) == false)
							Dict_KundenCSV.Add(personenkonto.KONTO, personenkonto);
					}
					catch (Exception)
					{
					}
				}
			}

			Adressenlifl.Clear();
		}

		/// <summary>
		/// Creditor counterpart of UstIDDebitoren, reading the supplier CSV into
		/// Dict_LieferantenCSV.
		/// </summary>
		private void UstIDKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
		{
			List<string[]> Adressenlifl = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

			int anzahldatensatz = 0;

			foreach (string[] datensatz in Adressenlifl.Skip(1))
			{
				anzahldatensatz++;

				Personenkonto personenkonto = new Personenkonto();

				int position = 0;

				string kreditor = string.Empty;

				// Rows with fewer than 50 fields are ignored.
				if (datensatz.Length >= 50)
				{
					try
					{
						if (Dict_Lieferanten.TryGetValue("SG_Lieferanten_PK", out position) == true)
							personenkonto.FREIESFELD19 = datensatz[position].Replace("\"", "");

						if (Dict_Lieferanten.TryGetValue("KreditorenNr", out position) == true)
						{
							kreditor = datensatz[position].Replace("\"", "");

							if (kreditor != "")
							{
								personenkonto.AltKonto = kreditor;
								personenkonto.AltKonto = personenkonto.AltKonto.Replace("K", faktoren.Praefix_Kreditor);

								if (personenkonto.AltKonto.Length > 5)
								{
									personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
								}

								personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

								if (faktoren.Multiplikator_Personenkonten > 1)
									personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
							}
						}

						if (Dict_Lieferanten.TryGetValue("UStIDNr", out position) == true)
						{
							personenkonto.USTID = datensatz[position].Replace("\"", "");
						}

						if (Dict_Lieferanten.TryGetValue("Steuernummer", out position) == true)
						{
							personenkonto.STEUERNUMMER = datensatz[position].Replace("\"", "");
						}

						if (Dict_Lieferanten.TryGetValue("Eigene_Kundennr", out position) == true)
						{
							personenkonto.KUNDENNUMMER = datensatz[position].Replace("\"", "");
						}

						// Add is unguarded here, so a later row with an already stored KONTO
						// throws and the empty catch drops it. The first row per KONTO is kept, as
						// in the debtor reader.
						Dict_LieferantenCSV.Add(personenkonto.KONTO, personenkonto);
					}
					catch (Exception)
					{
					}
				}
			}

			Adressenlifl.Clear();
		}

		/// <summary>
		/// Merges the stored tax data by KONTO. KontenUndSaldenliste calls this after the account
		/// number is final, so KONTO must already be converted and scaled.
		/// </summary>
		private void UstIDZuweisenDebitoren(Personenkonto personenkonto)
		{
			if (Dict_KundenCSV.ContainsKey(personenkonto.KONTO))
			{
				personenkonto.USTID = Dict_KundenCSV[personenkonto.KONTO].USTID;
				personenkonto.STEUERNUMMER = Dict_KundenCSV[personenkonto.KONTO].STEUERNUMMER;
				personenkonto.KUNDENNUMMER = Dict_KundenCSV[personenkonto.KONTO].KUNDENNUMMER;
			}
		}

		private void UstIDZuweisenKreditoren(Personenkonto personenkonto)
		{
			if (Dict_LieferantenCSV.ContainsKey(personenkonto.KONTO))
			{
				personenkonto.USTID = Dict_LieferantenCSV[personenkonto.KONTO].USTID;
				personenkonto.STEUERNUMMER = Dict_LieferantenCSV[personenkonto.KONTO].STEUERNUMMER;
				personenkonto.KUNDENNUMMER = Dict_LieferantenCSV[personenkonto.KONTO].KUNDENNUMMER;
			}
		}

		/// <summary>
		/// Rebuilds kontenrahmen_Alt.dictSkipkonten and adds entries to Dict_Verdichtung from the
		/// cached journal rows. Rows are grouped by field 3. In each group, the first account in
		/// field 8 or 10 longer than Alt_Skr_Laenge_Sachkonten becomes the key. The value is the
		/// field 8 account, or else the field 10 account, of the first row whose field 61 equals 1.
		/// </summary>
		private void Verdichtungskonten(string pathVerdichtungskonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
		{
			kontenrahmen_Alt.dictSkipkonten.Clear();

			var journal_lines = GetBuchungen(pathVerdichtungskonten);

			try
			{
				// Uses fixed field indexes rather than Dict_Buchungen. The grouping runs over all
				// cached rows, the header included.
				foreach (var verdichtung in journal_lines.GroupBy(s => s[3]))
				{
					string key = "0";
					string value = string.Empty;

					foreach (var reply in verdichtung)
					{
						// Accounts are normalised as elsewhere: quotes removed, D and K replaced
						// by the prefixes, S removed. S1200 becomes 1200, and D10001 with prefix 1
						// becomes 110001.
						string Konto_1 = reply[8].Replace("\"", "");
						Konto_1 = Konto_1.Replace("D", faktoren.Praefix_Debitor);
						Konto_1 = Konto_1.Replace("K", faktoren.Praefix_Kreditor);
						Konto_1 = Konto_1.Replace("S", "");

						string Konto_2 = reply[10].Replace("\"", "");
						Konto_2 = Konto_2.Replace("D", faktoren.Praefix_Debitor);
						Konto_2 = Konto_2.Replace("K", faktoren.Praefix_Kreditor);
						Konto_2 = Konto_2.Replace("S", "");

						try
						{
							// Length picks out personal accounts: with a Sachkonto length of 4,
							// 110001 qualifies and 1200 does not. The break stops the group scan
							// at the first hit.
							if (Convert.ToInt64(Konto_1.Length) > faktoren.Alt_Skr_Laenge_Sachkonten ||
								Convert.ToInt64(Konto_2.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
							{
								if (Convert.ToInt64(Konto_1.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
									key = Konto_1;
								else
									key = Konto_2;
								break;
							}
						}
						catch (Exception expZuordnung)
						{
							MessageBox.Show(expZuordnung.Message);
						}
					}

					// Only groups that found a key look for a value. The search stops at the first
					// row whose field 61 parses as 1, and rows that do not parse are skipped.
					if (key != "0")
					{
						foreach (var reply in verdichtung)
						{
							string Konto_Neu_1 = reply[8].Replace("\"", "");
							Konto_Neu_1 = Konto_Neu_1.Replace("D", faktoren.Praefix_Debitor);
							Konto_Neu_1 = Konto_Neu_1.Replace("K", faktoren.Praefix_Kreditor);
							Konto_Neu_1 = Konto_Neu_1.Replace("S", "");
							string Konto_Neu_2 = reply[10].Replace("\"", "");
							Konto_Neu_2 = Konto_Neu_2.Replace("D", faktoren.Praefix_Debitor);
							Konto_Neu_2 = Konto_Neu_2.Replace("K", faktoren.Praefix_Kreditor);
							Konto_Neu_2 = Konto_Neu_2.Replace("S", "");

							try
							{
								if (Convert.ToInt64(reply[61].Replace("\"", "")) == 1)
								{
									if (string.IsNullOrEmpty(Konto_Neu_1) == false)
										value = Konto_Neu_1;
									else
										value = Konto_Neu_2;

									break;
								}
							}
							catch (Exception)
							{
							}
						}
					}

					try
					{
						// Key and value must both parse as positive Int64. An empty value throws,
						// and the catch drops the group. The first value per key is kept, and
						// every value is added once to dictSkipkonten.
						if (Convert.ToInt64(key) > 0 && Convert.ToInt64(value) > 0)
						{
							if (Dict_Verdichtung.ContainsKey(key) == false)
								Dict_Verdichtung.Add(key, value);

							if (kontenrahmen_Alt.dictSkipkonten.ContainsKey(value) == false)
								kontenrahmen_Alt.dictSkipkonten.Add(value, 0);
						}
					}
					catch (Exception)
					{
					}
				}
			}
			catch (Exception Exception)
			{
				MessageBox.Show(Exception.Message);
			}
		}

		/// <summary>
		/// Streams the accounts file and skips its header. Each row becomes a Sachkonto, debtor or
		/// creditor with a Saldo built from fixed columns, then joined with address, tax and
		/// Verdichtung data. In mode 1 the rows also produce opening and monthly bookings. At the
		/// end, personal masters are deduplicated and all lists sorted by KONTO.
		/// </summary>
		private void KontenUndSaldenliste(string pathKontenUndSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			StringReader strreader;

			int anzahldatensatz = 0;

			using (StreamReader pathVerdichtungsKontenStreamReader = new StreamReader(pathKontenUndSaldenliste, encoding))
			{
				string datensatz = pathVerdichtungsKontenStreamReader.ReadLine();

				// The loop ends at the first empty line as well as at end of file, so records
				// after a blank line are not read. Every path that continues must read the next
				// line first, or the loop would repeat the same record.
				while (string.IsNullOrEmpty(datensatz) == false)
				{
					if (anzahldatensatz == 0)
					{
						anzahldatensatz++;
						datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
					}
					else
					{
						anzahldatensatz++;

						Buchung buchung = new Buchung();

						int position = 0;

						string konto = string.Empty;
						string altkonto = string.Empty;

						string account = string.Empty;

						Sachkonto sachkonto = new Sachkonto();
						Unterkonto unterkonto = new Unterkonto();
						Personenkonto personenkonto = new Personenkonto();
						Saldo saldo = new Saldo();

						string[] feld;
						TextFieldParser objParser;

						// Same quoted-then-unquoted parse as in Banken. A failing retry throws
						// outside the try below and leaves the method.
						try
						{
							strreader = new StringReader(datensatz);
							objParser = new TextFieldParser(strreader);
							objParser.Delimiters = new string[] { ";" };
							objParser.TextFieldType = FieldType.Delimited;
							objParser.HasFieldsEnclosedInQuotes = true;
							feld = objParser.ReadFields();
							objParser.Dispose();
							strreader.Dispose();
							strreader = null;
						}
						catch (Exception)
						{
							strreader = new StringReader(datensatz);
							objParser = new TextFieldParser(strreader);
							objParser.Delimiters = new string[] { ";" };
							objParser.TextFieldType = FieldType.Delimited;
							objParser.HasFieldsEnclosedInQuotes = false;
							feld = objParser.ReadFields();
							objParser.Dispose();
							strreader.Dispose();
							strreader = null;
						}

						try
						{
							// Masters are dated at fiscal-year start and balances at fiscal-year
							// end. Balances post against the configured clearing account.
							sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
							sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

							personenkonto.BUCHUNGSDATUMTAG = sachkonto.BUCHUNGSDATUMTAG;
							personenkonto.MANDANT = sachkonto.MANDANT;

							saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
							saldo.MANDANT = sachkonto.MANDANT;
							saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

							// Field 1 is the account number and field 3 its type, S, D or K. The
							// letters are stripped or turned into prefixes before the
							// type-specific cut.
							string konto_sp = feld[1].Replace("\"", "");
							konto_sp = konto_sp.Replace("S", "");
							konto_sp = konto_sp.Replace("D", faktoren.Praefix_Debitor);
							konto_sp = konto_sp.Replace("K", faktoren.Praefix_Kreditor);

							account = feld[3].Replace("\"", "");

							// Sachkonten longer than 4 and personal accounts longer than 5
							// characters are cut to the configured lengths; shorter ones stay as
							// they are.
							if (account == "S")
							{
								if (konto_sp.Length > 4)
								{
									konto_sp = konto_sp.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
								}
							}
							else if (account == "D" || account == "K")
							{
								if (konto_sp.Length > 5)
								{
									konto_sp = konto_sp.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
								}
							}

							// Columns 53 to 55 hold opening debit, credit and balance. Every later
							// amount adds a column from the block starting at 56 to its partner 31
							// columns further on: Soll01 is field 59 plus field 90, and Haben14 is
							// field 86 plus field 117. A row with fewer fields or an empty or
							// non-numeric amount throws into the catch below.
							saldo.EbSoll = Convert.ToDouble(feld[53].Replace("\"", ""));
							saldo.EbHaben = Convert.ToDouble(feld[54].Replace("\"", ""));
							saldo.EbSaldo = Convert.ToDouble(feld[55].Replace("\"", ""));

							saldo.JvkzSoll = Math.Round(Convert.ToDouble(feld[56].Replace("\"", "")) + Convert.ToDouble(feld[87].Replace("\"", "")), 2);
							saldo.JvkZHaben = Math.Round(Convert.ToDouble(feld[57].Replace("\"", "")) + Convert.ToDouble(feld[88].Replace("\"", "")), 2);
							// JahrBewegung is the rounded difference between yearly debit and
							// credit, so 1500.10 minus 400.05 gives 1100.05.
							saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
							saldo.EndSaldo = Convert.ToDouble(feld[58].Replace("\"", "")) + Convert.ToDouble(feld[89].Replace("\"", ""));

							saldo.Soll01 = Convert.ToDouble(feld[59].Replace("\"", "")) + Convert.ToDouble(feld[90].Replace("\"", ""));
							saldo.Haben01 = Convert.ToDouble(feld[60].Replace("\"", "")) + Convert.ToDouble(feld[91].Replace("\"", ""));

							saldo.Soll02 = Convert.ToDouble(feld[61].Replace("\"", "")) + Convert.ToDouble(feld[92].Replace("\"", ""));
							saldo.Haben02 = Convert.ToDouble(feld[62].Replace("\"", "")) + Convert.ToDouble(feld[93].Replace("\"", ""));

							saldo.Soll03 = Convert.ToDouble(feld[63].Replace("\"", "")) + Convert.ToDouble(feld[94].Replace("\"", ""));
							saldo.Haben03 = Convert.ToDouble(feld[64].Replace("\"", "")) + Convert.ToDouble(feld[95].Replace("\"", ""));

							saldo.Soll04 = Convert.ToDouble(feld[65].Replace("\"", "")) + Convert.ToDouble(feld[96].Replace("\"", ""));
							saldo.Haben04 = Convert.ToDouble(feld[66].Replace("\"", "")) + Convert.ToDouble(feld[97].Replace("\"", ""));

							saldo.Soll05 = Convert.ToDouble(feld[67].Replace("\"", "")) + Convert.ToDouble(feld[98].Replace("\"", ""));
							saldo.Haben05 = Convert.ToDouble(feld[68].Replace("\"", "")) + Convert.ToDouble(feld[99].Replace("\"", ""));

							saldo.Soll06 = Convert.ToDouble(feld[69].Replace("\"", "")) + Convert.ToDouble(feld[100].Replace("\"", ""));
							saldo.Haben06 = Convert.ToDouble(feld[70].Replace("\"", "")) + Convert.ToDouble(feld[101].Replace("\"", ""));

							saldo.Soll07 = Convert.ToDouble(feld[71].Replace("\"", "")) + Convert.ToDouble(feld[102].Replace("\"", ""));
							saldo.Haben07 = Convert.ToDouble(feld[72].Replace("\"", "")) + Convert.ToDouble(feld[103].Replace("\"", ""));

							saldo.Soll08 = Convert.ToDouble(feld[73].Replace("\"", "")) + Convert.ToDouble(feld[104].Replace("\"", ""));
							saldo.Haben08 = Convert.ToDouble(feld[74].Replace("\"", "")) + Convert.ToDouble(feld[105].Replace("\"", ""));

							saldo.Soll09 = Convert.ToDouble(feld[75].Replace("\"", "")) + Convert.ToDouble(feld[106].Replace("\"", ""));
							saldo.Haben09 = Convert.ToDouble(feld[76].Replace("\"", "")) + Convert.ToDouble(feld[107].Replace("\"", ""));

							saldo.Soll10 = Convert.ToDouble(feld[77].Replace("\"", "")) + Convert.ToDouble(feld[108].Replace("\"", ""));
							saldo.Haben10 = Convert.ToDouble(feld[78].Replace("\"", "")) + Convert.ToDouble(feld[109].Replace("\"", ""));

							saldo.Soll11 = Convert.ToDouble(feld[79].Replace("\"", "")) + Convert.ToDouble(feld[110].Replace("\"", ""));
							saldo.Haben11 = Convert.ToDouble(feld[80].Replace("\"", "")) + Convert.ToDouble(feld[111].Replace("\"", ""));

							saldo.Soll12 = Convert.ToDouble(feld[81].Replace("\"", "")) + Convert.ToDouble(feld[112].Replace("\"", ""));
							saldo.Haben12 = Convert.ToDouble(feld[82].Replace("\"", "")) + Convert.ToDouble(feld[113].Replace("\"", ""));

							saldo.Soll13 = Convert.ToDouble(feld[83].Replace("\"", "")) + Convert.ToDouble(feld[114].Replace("\"", ""));
							saldo.Haben13 = Convert.ToDouble(feld[84].Replace("\"", "")) + Convert.ToDouble(feld[115].Replace("\"", ""));

							saldo.Soll14 = Convert.ToDouble(feld[85].Replace("\"", "")) + Convert.ToDouble(feld[116].Replace("\"", ""));
							saldo.Haben14 = Convert.ToDouble(feld[86].Replace("\"", "")) + Convert.ToDouble(feld[117].Replace("\"", ""));

							// Periods 13 and 14 are folded into month 12 and then zeroed, so
							// generated bookings use only months 1 to 12. Values of 100, 5 and
							// 0.25 give a Soll12 of 105.25.
							saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
							saldo.Soll13 = 0;
							saldo.Soll14 = 0;

							saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
							saldo.Haben13 = 0;
							saldo.Haben14 = 0;

							// A number that parses as double loses its leading zeros before
							// conversion, so 01200 becomes 1200.
							if (account == "S")
							{
								sachkonto.TypKonto = "S";
								sachkonto.AltKonto = konto_sp;

								double number;
								if (double.TryParse(sachkonto.AltKonto, out number))
								{
									sachkonto.AltKonto = number.ToString();
								}

								sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

								// A converted number that is not numeric counts as a conversion
								// failure. Without a chart change it goes to the rejected list;
								// with one it is skipped silently.
								if (double.TryParse(sachkonto.KONTO, out double sachkontonummer) == false)
								{
									if (faktoren.KrWechselAktiv == false)
									{
										sachkonto.Abgelehnt = true;
										// The hint lists are static members reached through the
										// type name, so their entries outlive this import object.
										ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
										datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
										continue;
									}
									else
									{
										datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
										continue;
									}
								}

								sachkonto.KURZBEZ = feld[2].Replace("\"", "");
								sachkonto.BEZEICHNUNG = feld[2].Replace("\"", "");

								// A KONTO with a dot carries a sub-account. The part before the
								// dot becomes KONTO, the part after it builds the Unterkonto, and
								// the main account's names are cleared.
								string[] KontoUnterkonto = sachkonto.KONTO.Split('.');

								if (KontoUnterkonto.Length > 1)
								{
									sachkonto.KONTO = KontoUnterkonto[0];
									unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn,
										KontoUnterkonto[1], sachkonto.BEZEICHNUNG, KontoUnterkonto[0]);

									sachkonto.KURZBEZ = "";
									sachkonto.BEZEICHNUNG = "";
								}

								double number2;
								if (double.TryParse(sachkonto.KONTO, out number2))
								{
									sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
								}

								saldo.TypKonto = sachkonto.TypKonto;
								saldo.AltKonto = sachkonto.AltKonto;
								saldo.KONTO = sachkonto.KONTO;
								saldo.BEZEICHNUNG = sachkonto.KURZBEZ;

								// Sachkonten and their balances are kept only with yearly debit or
								// credit movement or a non-zero opening balance. Debtors and
								// creditors below are kept regardless.
								if (saldo.JvkzSoll != 0 || saldo.JvkZHaben != 0 || saldo.EbSaldo != 0)
								{
									thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

									if (unterkonto.SATZARTUKTO == "UK")
									{
										thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
									}

									thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
								}
							}
							else if (account == "D")
							{
								personenkonto.TypKonto = "D";
								personenkonto.AltKonto = konto_sp;

								double number;
								if (double.TryParse(personenkonto.AltKonto, out number))
								{
									personenkonto.AltKonto = number.ToString();
								}

								personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

								// Same rejection rule as for Sachkonten. Valid numbers are scaled
								// and must lie in the new debtor range: 11000 times 10 gives
								// 110000, which fails a range ending at 69999.
								if (double.TryParse(personenkonto.KONTO, out double personenkontonummer) == false)
								{
									if (faktoren.KrWechselAktiv == false)
									{
										personenkonto.Abgelehnt = true;
										ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
										datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
										continue;
									}
									else
									{
										if (faktoren.KrWechselAktiv == true)
										{
											datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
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

									// Confirming the dialog lists the account and skips it. Any
									// other answer returns at once, skipping the dedup and sort at
									// the end.
									if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren ||
										Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
									{
										if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
										{
											ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
											datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
											continue;
										}
										else
										{
											return;
										}
									}
								}

								saldo.TypKonto = personenkonto.TypKonto;
								saldo.AltKonto = personenkonto.AltKonto;
								saldo.KONTO = personenkonto.KONTO;

								// The joins run on the final KONTO, so addresses and tax data must
								// be stored under the same converted, scaled number. The
								// Verdichtung lookup uses AltKonto instead, and a miss passes an
								// empty string to the converter.
								AdressenZuweisen(personenkonto);
								UstIDZuweisenDebitoren(personenkonto);

								string verdichtung = string.Empty;
								if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
								{
									verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
								}

								personenkonto.VERDICHTKONTO = verdichtung;
								personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

								saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

								thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
								thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
							}
							else if (account == "K")
							{
								// Creditor branch; it mirrors the debtor one but uses the creditor
								// range and the supplier tax data.
								personenkonto.TypKonto = "K";
								personenkonto.AltKonto = konto_sp;

								double number;
								if (double.TryParse(personenkonto.AltKonto, out number))
								{
									personenkonto.AltKonto = number.ToString();
								}

								personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

								if (double.TryParse(personenkonto.KONTO, out double personenkontonummer) == false)
								{
									if (faktoren.KrWechselAktiv == false)
									{
										personenkonto.Abgelehnt = true;
										ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
										datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
										continue;
									}
									else
									{
										if (faktoren.KrWechselAktiv == true)
										{
											datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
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

									if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
										Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
									{
										if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
										{
											ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
											datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
											continue;
										}
										else
										{
											return;
										}
									}
								}

								saldo.TypKonto = personenkonto.TypKonto;
								saldo.AltKonto = personenkonto.AltKonto;
								saldo.KONTO = personenkonto.KONTO;

								AdressenZuweisen(personenkonto);
								UstIDZuweisenKreditoren(personenkonto);

								string verdichtung = string.Empty;
								if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
								{
									verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
								}

								personenkonto.VERDICHTKONTO = verdichtung;
								personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

								saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

								thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
								thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
							}

							// In mode 1 every kept account of any type also yields bookings. There
							// is one opening booking with key 7 for a non-zero EbSaldo, and one
							// key-4 booking per non-zero monthly debit or credit. account now
							// holds the sub-account number, read once, so the new Unterkonto
							// objects below don't change it. BUCHUNGSKREIS takes position, which
							// is always 0 here.
							if (faktoren.Aufbereitung_Buchungssatz == 1)
							{
								altkonto = saldo.AltKonto;
								konto = saldo.KONTO;
								account = unterkonto.UKTO_KONTONR;

								if (string.IsNullOrEmpty(konto) == false)
								{
									if (saldo.EbSaldo != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "7";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;

										// The contra account depends on the range of AltKonto.
										// Scaled by the Sachkonto multiplier and inside the
										// Sachkonto range, it gets the Sachkonto carry-forward
										// account; scaled by the personal multiplier and inside
										// the debtor range, the debtor one; otherwise the creditor
										// one. AltKonto 1200, multiplier 1 and a range up to 9999
										// pick Neu_Skr_Sv_Sach.
										if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
										{
											buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
										}
										else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren) &
											(Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren))
										{
											buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
										}
										else
										{
											buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
										}

										buchung.BETRAG = saldo.EbSaldo;
										buchung.WjMonat = 1;
										// The date is BuchungsMonat's date for fiscal month 1.
										// Calendar month and year are read back from its short
										// date string, and BELEGNR joins KONTO and month, as in
										// 1200_1.
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									// The monthly blocks repeat these fields for months 1 to 12;
									// only the amount, its sign and WjMonat differ.
									if (saldo.Soll01 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll01;
										buchung.WjMonat = 1;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									// Credit amounts are negated, so a Haben01 of 80 becomes a
									// booking of -80 in month 1.
									if (saldo.Haben01 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben01 * -1;
										buchung.WjMonat = 1;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll02 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll02;
										buchung.WjMonat = 2;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben02 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben02 * -1;
										buchung.WjMonat = 2;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll03 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll03;
										buchung.WjMonat = 3;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben03 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben03 * -1;
										buchung.WjMonat = 3;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll04 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll04;
										buchung.WjMonat = 4;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben04 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben04 * -1;
										buchung.WjMonat = 4;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll05 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll05;
										buchung.WjMonat = 5;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben05 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben05 * -1;
										buchung.WjMonat = 5;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll06 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll06;
										buchung.WjMonat = 6;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben06 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben06 * -1;
										buchung.WjMonat = 6;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll07 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll07;
										buchung.WjMonat = 7;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben07 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben07 * -1;
										buchung.WjMonat = 7;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll08 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll08;
										buchung.WjMonat = 8;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben08 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben08 * -1;
										buchung.WjMonat = 8;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll09 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll09;
										buchung.WjMonat = 9;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben09 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben09 * -1;
										buchung.WjMonat = 9;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll10 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll10;
										buchung.WjMonat = 10;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben10 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben10 * -1;
										buchung.WjMonat = 10;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Soll11 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll11;
										buchung.WjMonat = 11;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben11 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben11 * -1;
										buchung.WjMonat = 11;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									// Month 12 already includes periods 13 and 14, folded in
									// above.
									if (saldo.Soll12 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Soll12;
										buchung.WjMonat = 12;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}

									if (saldo.Haben12 != 0)
									{
										buchung = new Buchung();
										unterkonto = new Unterkonto();

										buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
										buchung.BUCHUNGSKREIS = position;
										buchung.BUCHUNGSSL = "4";
										buchung.AltKonto = altkonto;
										buchung.KONTO = konto;
										buchung.UKONTO_KONTO = account;
										buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
										buchung.BETRAG = saldo.Haben12 * -1;
										buchung.WjMonat = 12;
										buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
										buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
										buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
										buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
										buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
										buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

										thirdPartyProvidersImport.ListeBuchung.Add(buchung);
									}
								}
							}
						}
						catch (Exception Exception)
						{
							// ErrorResult asks how to go on. OK reads the next line and continues;
							// anything else returns at once, skipping the final dedup and sort.
							if (sachkonto.ErrorResult(Exception, anzahldatensatz).ToString() == "OK")
							{
								datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
								continue;
							}
							else
							{
								return;
							}
						}

						datensatz = pathVerdichtungsKontenStreamReader.ReadLine();
					}
				}
			}

			// Personal accounts that share a KONTO, for example two rows converting to the same
			// number, are reduced to the first per KONTO. The balance lists are not deduplicated.
			thirdPartyProvidersImport.ListeStammDebitoren = (from konto in thirdPartyProvidersImport.ListeStammDebitoren
															 group konto by konto.KONTO into y
															 select y.First()).ToList();

			thirdPartyProvidersImport.ListeStammKreditoren = (from konto in thirdPartyProvidersImport.ListeStammKreditoren
															  group konto by konto.KONTO into y
															  select y.First()).ToList();

			// Sorting parses every KONTO as Int64 outside the try, so each stored number must be
			// numeric at this point.
			thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
			thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
		}

		/// <summary>
		/// Turns each journal row after the header into a Buchung, reading fields through
		/// Dict_Buchungen, and adds it to ListeBuchung together with derived tax bookings. Rows
		/// without a booking number or debit account, or whose account SkipKonto_Check flags, are
		/// dropped. Rejected conversions go to the hint list instead.
		/// </summary>
		private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			int anzahldatensatz = 0;

			var journal_lines = GetBuchungen(path);

			foreach (string[] buchung_file in journal_lines.Skip(1))
			{
				anzahldatensatz++;

				int position = 0;

				Buchung buchung = new Buchung();
				Unterkonto unterkonto = new Unterkonto();

				try
				{
					buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

					// A row without a booking number is skipped. Without a Buchungsnr column, this
					// check is skipped too.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnr", out position) == true)
					{
						buchung.Buchungssatznummer = buchung_file[position].Replace("\"", "");

						if (buchung.Buchungssatznummer == "")
						{                              //Keine Buchungsnummer dann auf zum nächsten Satz
							continue;
						}

						// The number is normalised through Int64, so 000123 becomes 123, and also
						// serves as the sort key. BELEGNR2 set here for a matching ZalvoVo is
						// replaced further down whenever a BelegNr column exists.
						buchung.Buchungssatznummer = Convert.ToInt64(buchung.Buchungssatznummer).ToString();
						buchung.SortNumber = buchung.Buchungssatznummer;

						if (faktoren.ZalvoVo.ToLower() == "addison")
						{
							buchung.BELEGNR2 = buchung.SortNumber;
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsperiode", out position) == true)
					{
						// Buchungsperiode is the fiscal month. BuchungsMonat turns it into the
						// booking date, from which calendar month and year are taken.
						buchung.WjMonat = Convert.ToInt32(buchung_file[position].Replace("\"", ""));
						buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
						buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
						buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoSoll", out position) == true)
					{
						// Same normalisation as elsewhere: D and K become prefixes and S is
						// dropped. An empty result skips the row.
						buchung.AltKonto = buchung_file[position].Replace("\"", "");
						buchung.AltKonto = buchung.AltKonto.Replace("D", faktoren.Praefix_Debitor);
						buchung.AltKonto = buchung.AltKonto.Replace("K", faktoren.Praefix_Kreditor);
						buchung.AltKonto = buchung.AltKonto.Replace("S", "");

						if (buchung.AltKonto == "")
						{
							continue;
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoTypSoll", out position) == true)
					{
						buchung.TypKonto = buchung_file[position].Replace("\"", "");

						// Personal accounts are cut only when the configured length exceeds 5 and
						// the number is longer, then lose their leading zeros. Accounts that
						// SkipKonto_Check flags are dropped; Verdichtungskonten rebuilt
						// dictSkipkonten before this runs.
						if (buchung.TypKonto == "D")
						{
							if (faktoren.Alt_Skr_Laenge_Personenkonten > 5 && buchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
							{
								buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
							}

							double number;
							if (double.TryParse(buchung.AltKonto, out number))
							{
								buchung.AltKonto = number.ToString();
							}

							bool skipKonto = false;

							if (double.TryParse(buchung.AltKonto, out double true_skipkonto) == true)
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
							}
							else
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
							}

							if (skipKonto)
							{
								continue;
							}

							// The converter receives the Buchung itself and may set Abgelehnt. A
							// rejected row then goes to the hint list instead of ListeBuchung.
							buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							if (buchung.Abgelehnt == true)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
						else if (buchung.TypKonto == "K")
						{
							if (faktoren.Alt_Skr_Laenge_Personenkonten > 5 && buchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
							{
								buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
							}

							double number;
							if (double.TryParse(buchung.AltKonto, out number))
							{
								buchung.AltKonto = number.ToString();
							}

							bool skipKonto = false;

							if (double.TryParse(buchung.AltKonto, out double true_skipkonto) == true)
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
							}
							else
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
							}

							if (skipKonto)
							{
								continue;
							}

							buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							if (buchung.Abgelehnt == true)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
						else
						{
							// Any other type is treated as a Sachkonto and is always cut to
							// Alt_Skr_Laenge_Sachkonten, so 12005 with length 4 gives 1200. A
							// shorter number makes Substring throw, and the row ends in the catch.
							buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));

							double number;
							if (double.TryParse(buchung.AltKonto, out number))
							{
								buchung.AltKonto = number.ToString();
							}

							bool skipKonto = false;
							if (double.TryParse(buchung.AltKonto, out double true_skipkonto) == true)
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
							}
							else
							{
								skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
							}

							if (skipKonto)
							{
								continue;
							}

							buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							if (buchung.Abgelehnt == true)
							{
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoHaben", out position) == true)
					{
						buchung.AltGegenkonto = buchung_file[position].Replace("\"", ""); //Konto_Haben
						buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("D", faktoren.Praefix_Debitor);
						buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("K", faktoren.Praefix_Kreditor);
						buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("S", "");
					}

					// The contra account gets the same type handling as the debit side.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoTypHaben", out position) == true)
					{
						buchung.TypGegenkonto = buchung_file[position].Replace("\"", "");

						if (buchung.TypGegenkonto == "D")
						{
							if (faktoren.Alt_Skr_Laenge_Personenkonten > 5 && buchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
							{
								buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
							}

							double number;
							if (double.TryParse(buchung.AltGegenkonto, out number))
							{
								buchung.AltGegenkonto = number.ToString();
							}

							buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							// On rejection the contra account is copied into AltKonto and KONTO,
							// so the hint list shows the account that failed.
							if (buchung.Abgelehnt == true)
							{
								buchung.AltKonto = buchung.AltGegenkonto;
								buchung.KONTO = buchung.GEGENKONTO;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
						else if (buchung.TypGegenkonto == "K")
						{
							if (faktoren.Alt_Skr_Laenge_Personenkonten > 5 && buchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
							{
								buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
							}

							double number;
							if (double.TryParse(buchung.AltGegenkonto, out number))
							{
								buchung.AltGegenkonto = number.ToString();
							}

							buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							if (buchung.Abgelehnt == true)
							{
								buchung.AltKonto = buchung.AltGegenkonto;
								buchung.KONTO = buchung.GEGENKONTO;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
						else if (buchung.TypGegenkonto == "S")
						{
							buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));

							double number;
							if (double.TryParse(buchung.AltGegenkonto, out number))
							{
								buchung.AltGegenkonto = number.ToString();
							}

							buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

							if (buchung.Abgelehnt == true)
							{
								buchung.AltKonto = buchung.AltGegenkonto;
								buchung.KONTO = buchung.GEGENKONTO;
								ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
								continue;
							}
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoSollBetrag", out position) == true)
						buchung.BetragSoll = Convert.ToDouble(buchung_file[position].Replace("\"", ""));

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoHabenBetrag", out position) == true)
						buchung.BetragHaben = Convert.ToDouble(buchung_file[position].Replace("\"", ""));

					// BETRAG comes from the entered original amount, not from the debit or credit
					// columns read just above.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("OrigBetrag", out position) == true)
					{
						buchung.BetragEingegeben = Convert.ToDouble(buchung_file[position].Replace("\"", ""));
						buchung.BETRAG = buchung.BetragEingegeben;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out position) == true)
					{
						buchung.BUCHUNGSTEXT = buchung_file[position].Replace("\"", "").Replace(";", " ");

						// An opening-balance row without a contra account gets the carry-forward
						// account that matches the type of its debit account.
						if (string.IsNullOrEmpty(buchung.AltGegenkonto) && buchung.BUCHUNGSTEXT.ToLower().Contains("anfangsbestands-buchung"))
						{
							if (buchung.TypKonto == "D")
							{
								buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
							}
							else if (buchung.TypKonto == "K")
							{
								buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
							}
							else if (buchung.TypKonto == "S")
							{
								buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
							}
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BelegNr", out position) == true)
					{
						buchung.BELEGNR = buchung_file[position].Replace("\"", "");
					}

					// BELEGNR2 reads the same column as BELEGNR, replacing any value set earlier
					// from the booking number.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BelegNr", out position) == true)
					{
						buchung.BELEGNR2 = buchung_file[position].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out position) == true)
					{
						buchung.BELEGDATUM = buchung_file[position].Replace("\"", "");
						// Belegdatum must convert to a date; otherwise the row goes to the error
						// prompt.
						buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("B_EB_Buchung", out position) == true)
					{
						buchung.KennungEB = buchung_file[position].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstyp", out position) == true)
					{
						buchung.Buchungstyp = buchung_file[position].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsherkunft", out position) == true)
					{
						buchung.Herkunftskz = buchung_file[position].Replace("\"", "");
					}

					// Cost centres are mapped through Dict_Kost1 or Dict_Kost2 when an entry
					// exists and are kept as read otherwise. The G fields mirror them.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost1", out position) == true)
					{
						buchung.KOST1 = buchung_file[position].Replace("\"", "");
						buchung.GKOST1 = buchung_file[position].Replace("\"", "");

						if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
						{
							buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
							buchung.GKOST1 = buchung.KOST1;
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost2", out position) == true)
					{
						buchung.KOST2 = buchung_file[position].Replace("\"", "");
						buchung.GKOST2 = buchung_file[position].Replace("\"", "");

						if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
						{
							buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
							buchung.GKOST2 = buchung.KOST2;
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIDNr", out position) == true)
					{
						buchung.BUCH_USTID = buchung_file[position].Replace("\"", "");
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SkontoBetrag", out position) == true)
					{
						buchung.SKONTIERBETRAG = Convert.ToDouble(buchung_file[position].Replace("\"", ""));
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("StSchl", out position) == true)
					{
						buchung.BU_FREIESFELD10 = buchung_file[position].Replace("\"", "");
					}

					// The tax account has S removed and is converted. When the booking's own
					// KONTO, not the tax account, contains a dot, the tax account is replaced by
					// the Unterkonto result for that KONTO.
					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollKonto", out position) == true)
					{
						buchung.BU_FREIESFELD11 = buchung_file[position].Replace("\"", "").Replace("S", "");

						if (buchung.BU_FREIESFELD11 != "")
						{
							buchung.BU_FREIESFELD11 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.BU_FREIESFELD11, faktoren.KrWechselAktiv);

							string[] KontoUnterkonto = buchung.KONTO.Split('.');
							if (KontoUnterkonto.Length > 1)
							{
								unterkonto.UnterkontoBuchungErmitteln(KontoUnterkonto[0], KontoUnterkonto[1]);

								buchung.BU_FREIESFELD11 = unterkonto.KONTO;
							}
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollBetrag", out position) == true)
					{
						// Tax amounts and rates are stored as text after a double round trip, so a
						// value with only zero decimals is stored as a whole number.
						buchung.BU_FREIESFELD12 = Convert.ToDouble(buchung_file[position].Replace("\"", "")).ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenKonto", out position) == true)
					{
						buchung.BU_FREIESFELD13 = buchung_file[position].Replace("\"", "").Replace("S", "");

						if (buchung.BU_FREIESFELD13 != "")
						{
							buchung.BU_FREIESFELD13 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.BU_FREIESFELD13, faktoren.KrWechselAktiv);

							string[] KontoUnterkonto = buchung.KONTO.Split('.');
							if (KontoUnterkonto.Length > 1)
							{
								unterkonto.UnterkontoBuchungErmitteln(KontoUnterkonto[0], KontoUnterkonto[1]);

								buchung.BU_FREIESFELD13 = unterkonto.KONTO;
							}
						}
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenBetrag", out position) == true)
					{
						buchung.BU_FREIESFELD14 = Convert.ToDouble(buchung_file[position].Replace("\"", "")).ToString();
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollSteuerProz", out position) == true)
					{
						buchung.BU_FREIESFELD15 = Convert.ToDouble(buchung_file[position].Replace("\"", "")).ToString();
						buchung.BU_FREIESFELD1 = buchung.BU_FREIESFELD15;
					}

					if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenSteuerProz", out position) == true)
					{
						buchung.BU_FREIESFELD16 = Convert.ToDouble(buchung_file[position].Replace("\"", "")).ToString();
					}

					// A booking touching any carry-forward account is an opening entry. It gets
					// key 7, its amount moves to BetragSaldovortrag, and debit and credit are
					// cleared; all other bookings get key 4. KONTO and GEGENKONTO must both parse
					// as Int64 here.
					if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach ||
						Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
						buchung.BetragSoll = 0;
						buchung.BetragHaben = 0;
					}
					else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb ||
						Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
						buchung.BetragSoll = 0;
						buchung.BetragHaben = 0;
					}
					else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred ||
						Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
					{
						buchung.BUCHUNGSSL = "7";
						buchung.BetragSaldovortrag = buchung.BETRAG;
						buchung.BetragSoll = 0;
						buchung.BetragHaben = 0;
					}
					else
					{
						buchung.BUCHUNGSSL = "4";
					}

					// The main booking is stored before the derived tax bookings, which are built
					// as copies of it.
					thirdPartyProvidersImport.ListeBuchung.Add(buchung);

					if (buchung.BU_FREIESFELD11 != "")
					{
						BuchungVorsteuer(buchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
					}

					if (buchung.BU_FREIESFELD13 != "")
					{
						BuchungUmsatzsteuer(buchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
					}
				}
				catch (Exception Exception)
				{
					if (buchung.ErrorResult(Exception, anzahldatensatz).ToString() == "OK")
					{
						continue;
					}
					else
					{
						return;
					}
				}
			}
			// Clears the shared cache once the journal is consumed. A return from the error prompt
			// leaves the cache filled.
			listeBuchungen.Clear();
		}

		/// <summary>
		/// Adds the input-tax posting, built as a copy through the Buchung(buchung) constructor.
		/// KONTO becomes the converted and expanded tax account, the contra is the original KONTO,
		/// and BETRAG is the tax amount, so 19 gives BETRAG 19. AltKonto is set to 0 and
		/// BetragEingegeben to 0.
		/// </summary>
		private void BuchungVorsteuer(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
		{
			Buchung buchung_file = new Buchung(buchung);

			string KONTO = buchung_file.KONTO;

			buchung_file.AltKonto = "0";
			buchung_file.KONTO = buchung_file.BU_FREIESFELD11;
			buchung_file.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung_file.KONTO, faktoren.KrWechselAktiv);
			buchung_file.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung_file.KONTO), buchung_file.AltKonto, faktoren);
			buchung_file.GEGENKONTO = KONTO;
			buchung_file.BETRAG = Convert.ToDouble(buchung_file.BU_FREIESFELD12);
			buchung_file.BetragEingegeben = 0;

			thirdPartyProvidersImport.ListeBuchung.Add(buchung_file);
		}

		/// <summary>
		/// Adds the output-tax posting, again as a copy. KONTO becomes the tax account and the
		/// contra stays the booking's GEGENKONTO. The amount is negated, so a tax amount of 19
		/// gives BETRAG -19.
		/// </summary>
		private void BuchungUmsatzsteuer(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
		{
			Buchung buchung_file = new Buchung(buchung);

			string GEGENKONTO = buchung_file.GEGENKONTO;

			buchung_file.AltKonto = "0";
			buchung_file.KONTO = buchung_file.BU_FREIESFELD13;
			buchung_file.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung_file.KONTO, faktoren.KrWechselAktiv);
			buchung_file.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchung_file.KONTO), buchung_file.AltKonto, faktoren);
			buchung_file.GEGENKONTO = GEGENKONTO;
			buchung_file.BETRAG = Convert.ToDouble(buchung_file.BU_FREIESFELD14) * -1;
			buchung_file.BetragEingegeben = 0;

			thirdPartyProvidersImport.ListeBuchung.Add(buchung_file);
		}

		/// <summary>
		/// Streams the open-items CSV as KontenUndSaldenliste does, skipping the header and
		/// stopping at the first empty line. Paid items are dropped. The rest become OffenerPosten
		/// records in the debtor, creditor or Sachkonto list, chosen by OPTYP.
		/// </summary>
		private void OffenePosten(string pathOffenePosten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			StringReader strreader;

			int anzahldatensatz = 0;

			using (StreamReader pathOpListeStreamReader = new StreamReader(pathOffenePosten, encoding))
			{
				string datensatz = pathOpListeStreamReader.ReadLine();

				while (string.IsNullOrEmpty(datensatz) == false)
				{
					OffenerPosten offenerPosten = new OffenerPosten();

					string KontoNr = string.Empty;

					// The header line only advances the reader. Every later continue must read the
					// next line first, or the loop would repeat the same record.
					if (anzahldatensatz == 0)
					{
						anzahldatensatz++;
						datensatz = pathOpListeStreamReader.ReadLine();
					}
					else
					{
						anzahldatensatz++;

						int position = 0;

						string[] feld;
						TextFieldParser objParser;

						try
						{
							strreader = new StringReader(datensatz);
							objParser = new TextFieldParser(strreader);
							objParser.Delimiters = new string[] { ";" };
							objParser.TextFieldType = FieldType.Delimited;
							objParser.HasFieldsEnclosedInQuotes = true;
							feld = objParser.ReadFields();
							objParser.Dispose();
							strreader.Dispose();
							strreader = null;
						}
						catch (Exception)
						{
							strreader = new StringReader(datensatz);
							objParser = new TextFieldParser(strreader);
							objParser.Delimiters = new string[] { ";" };
							objParser.TextFieldType = FieldType.Delimited;
							objParser.HasFieldsEnclosedInQuotes = false;
							feld = objParser.ReadFields();
							objParser.Dispose();
							strreader.Dispose();
							strreader = null;
						}

						try
						{
							// Every item is dated with today's date at run time and booked with
							// key 90.
							offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
							offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;
							offenerPosten.BUCHUNGSSL = "90";

							// An item is skipped when its status, compared lower-cased, is
							// bezahlt, or when its status field is missing from the row.
							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Statustext", out position) == true)
							{
								try
								{
									if (feld[position].Replace("\"", "").ToLower() == "bezahlt")
									{
										datensatz = pathOpListeStreamReader.ReadLine();
										continue;
									}
								}
								catch (Exception)
								{
									datensatz = pathOpListeStreamReader.ReadLine();
									continue;
								}
							}

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("SG_FIB_OPOS_PK", out position) == true)
								offenerPosten.LfdNummer = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("KtoNr", out position) == true)
							{
								KontoNr = feld[position].Replace("\"", "");
								KontoNr = KontoNr.Replace("S", "");
								KontoNr = KontoNr.Replace("D", faktoren.Praefix_Debitor);
								KontoNr = KontoNr.Replace("K", faktoren.Praefix_Kreditor);
							}

							// OPTYP 0 is treated as debtor, 1 as creditor, and anything else as
							// Sachkonto. Personal numbers longer than 5 and Sachkonto numbers
							// longer than 4 characters are cut to the configured lengths before
							// conversion. Without an OPTYP column no type is set, and the item
							// lands in no list.
							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("OPTYP", out position) == true)
							{
								switch (feld[position].Replace("\"", ""))
								{
									case "0":

										if (KontoNr.Length > 5)
											KontoNr = KontoNr.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

										offenerPosten.AltKonto = KontoNr;
										offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);
										offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
										offenerPosten.TypKonto = "D";
										break;

									case "1":

										if (KontoNr.Length > 5)
											KontoNr = KontoNr.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));

										offenerPosten.AltKonto = KontoNr;
										offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);
										offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
										offenerPosten.TypKonto = "K";
										break;

									default:

										if (KontoNr.Length > 4)
											KontoNr = KontoNr.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));

										offenerPosten.AltKonto = KontoNr;
										offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(offenerPosten.AltKonto, faktoren.KrWechselAktiv);

										// A dotted result keeps only its main part.
										string[] sachkonto = offenerPosten.KONTO.Split('.');

										if (sachkonto.Length > 1)
										{
											offenerPosten.KONTO = sachkonto[0];
										}

										offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
										offenerPosten.TypKonto = "S";
										break;
								}

								// An item whose converted account is 0 is skipped.
								if (offenerPosten.KONTO == "0")
								{
									datensatz = pathOpListeStreamReader.ReadLine();
									continue;
								}
							}

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BelegNrAusBuchung", out position) == true)
								offenerPosten.BELEGNR = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("OPNummer", out position) == true)
								offenerPosten.BUCHUNGSTEXT = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Rechnungsdatum", out position) == true)
								offenerPosten.BELEGDATUM = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faelligkeitsdatum", out position) == true)
								offenerPosten.FaelligkeitsDatum = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("GesamtRechBetrag", out position) == true)
								offenerPosten.BetragRechnung = Convert.ToDouble(feld[position].Replace("\"", ""));

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BetragBezahlt", out position) == true)
								offenerPosten.BetragZahlung = Convert.ToDouble(feld[position].Replace("\"", ""));

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BetragOffen", out position) == true)
								offenerPosten.BETRAG = Convert.ToDouble(feld[position].Replace("\"", ""));

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_TageNetto", out position) == true)
								offenerPosten.Nettotage = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoProz", out position) == true)
								offenerPosten.SkontoProzent1 = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoTage", out position) == true)
								offenerPosten.Skontotage1 = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoProz2", out position) == true)
								offenerPosten.SkontoProzent2 = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoTage2", out position) == true)
								offenerPosten.Skontotage2 = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Mahnstufe", out position) == true)
								offenerPosten.Mahnstufe = feld[position].Replace("\"", "");

							if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("WawiBeleg", out position) == true)
								offenerPosten.OpNummer = feld[position].Replace("\"", "");

							// Creditor open amounts are negated, so a BetragOffen of 250 becomes
							// -250; debtor and Sachkonto amounts keep their sign. Each item goes
							// both to its type list and to ListeOffenePosten.
							if (offenerPosten.TypKonto == "D")
							{
								offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
								offenerPosten.BETRAG = offenerPosten.BETRAG;
								thirdPartyProvidersImport.ListeOpDebitoren.Add(offenerPosten);
								thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);

							}
							else if (offenerPosten.TypKonto == "K")
							{
								offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
								offenerPosten.BETRAG = offenerPosten.BETRAG * -1;
								thirdPartyProvidersImport.ListeOpKreditoren.Add(offenerPosten);
								thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
							}
							else if (offenerPosten.TypKonto == "S")
							{
								offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
								offenerPosten.BETRAG = offenerPosten.BETRAG;
								thirdPartyProvidersImport.ListeOpSachkonten.Add(offenerPosten);
								thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
							}
						}
						catch (Exception Exception)
						{
							// Same error prompt as in the other readers. OK moves on to the next
							// line; anything else returns before the final sort.
							if (offenerPosten.ErrorResult(Exception, anzahldatensatz).ToString() == "OK")
							{
								datensatz = pathOpListeStreamReader.ReadLine();
								continue;
							}
							else
							{
								return;
							}
						}

						datensatz = pathOpListeStreamReader.ReadLine();
					}
				}
			}

			// Debtor and creditor items are sorted by numeric KONTO and then by BELEGDATUM parsed
			// as a date. A non-numeric account or unparsable date throws here, outside the try.
			// Sachkonto items keep their file order.
			thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
			thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
		}
	}
}
