/*
 * Reads a GDPdU-style text export of the provider listed in EmbeddedProvider into the converter's
 * common import structures. The export is recognised by three text files whose names contain
 * "firmenstammblatt", "buchungsliste" and "susaliste". MandantenstammAusWirtschaftsjahr reads the
 * client master data from the firmenstammblatt file. DatenEinlesen then finds the other two files
 * and calls DatenfelderErmitteln to map column names from index.xml to positions; this must run
 * before any reader, because every reader looks up its columns only through those maps. It then
 * fills the shared ThirdPartyProvidersImport object: Saldenliste builds account master and balance
 * lists, and either Buchungen or Buchungen_Saldenliste adds postings, with rejected rows collected
 * in the static Liste_Hinweis_* lists.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Class: WisoSparbuch
    /// </summary>
    public class WisoSparbuch: ThirdPartyProviders.IThirdPartyProvider
    {
        /// <summary>
        /// Gets the aufbereitungsart.
        /// </summary>
        /// <value>
        /// The aufbereitungsart.
        /// </value>
        public string Aufbereitungsart
        {
            // The getter-only flags in this class return constants, so this provider always
            // reports the same options; only Automatically, Buchungskreisverwaltung and
            // cbx_Aufbereitung_Enabled can be changed by callers.
            get { return "BSL 4"; }
        }
        /// <summary>
        /// Gets or sets a value indicating whether automatically.
        /// </summary>
        /// <value>
        ///   <c>true</c> if automatically; otherwise, <c>false</c>.
        /// </value>
        public bool Automatically { get; set; }
        /// <summary>
        /// Gets or sets a value indicating whether [Buchungskreisverwaltung].
        /// </summary>
        /// <value>
        /// <c>true</c>if [Buchungskreisverwaltung]; otherwise, <c>false</c>.
        /// </value>
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Property: cbx_Aufbereitung_Enabled
        /// 
        /// Sets Enabled Property for Aufbereitungsart of Third Party Provider
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        //Property default Kostenmanagement
        /// <summary>
        /// Gets a value indicating whether [Controlling_ Verwaltung].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [Controlling_ Verwaltung]; otherwise, <c>false</c>.
        /// </value>
        public bool Controlling_Verwaltung
        {
            // Reported as off for this provider, as is Steuerschluessel_Verwaltung below.
            get { return false; }
        }
        //Property default Steuerschlüssel
        /// <summary>
        /// Gets a value indicating whether [steuerschluessel_ verwaltung].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [steuerschluessel_ verwaltung]; otherwise, <c>false</c>.
        /// </value>
        public bool Steuerschluessel_Verwaltung
        {
            get { return false; }
        }

        /// <summary>
        /// Property: chk_Anlagenbuchhaltung_Enabled 
        /// 
        /// Sets Enabled Property for Anlagenbuchhaltung
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                // Fixed asset accounting is reported both disabled and unchecked, so it can never
                // be switched on for this provider.
                return false;
            }
        }

        /// <summary>
        /// Property: chk_Anlagenbuchhaltung_Checked 
        /// 
        /// Sets Checked Property for Anlagenbuchhaltung
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Property: chk_Buchungen_Enabled
        /// 
        /// Sets Enabled Property for Buchungen of Third Party Provider
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            get
            {
                // Postings are offered and preselected, but DatenEinlesen only picks up the
                // buchungsliste file when faktoren.Chk_Buchungen is set.
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Buchungen_Checked 
        /// 
        /// Sets Checked Property for Buchungen of Third Party Provider
        /// </summary>
        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Debitoren_Enabled 
        /// 
        /// Sets Enabled Property for Debitoren of Third Party Provider
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Debitoren_Checked 
        /// 
        /// Sets Checked Property for Debitoren of Third Party Provider
        /// </summary>
        public bool chk_Debitoren_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Property: chk_Finanzbuchhaltung_Enabled 
        /// 
        /// Sets Enabled Property for Finanzbuchhaltung of Third Party Provider
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Finanzbuchhaltung_Checked 
        /// 
        /// Sets Checked Property for Finanzbuchhaltung of Third Party Provider
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Kreditoren_Enabled 
        /// 
        /// Sets Enabled Property for Kreditoren of Third Party Provider
        /// </summary>
        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Kreditoren_Checked 
        /// 
        /// Sets Checked Property for Kreditoren of Third Party Provider
        /// </summary>
        public bool chk_Kreditoren_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Property: chk_Mandant_Enabled
        /// 
        /// Sets Enabled Property for Mandant of Third Party Provider
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            // Mandant is disabled yet checked, so the option is fixed on and the user cannot clear
            // it.
            get { return false; }
        }

        /// <summary>
        /// Property: chk_Mandant_Checked 
        /// 
        /// Sets Checked Property for Mandant of Third Party Provider
        /// </summary>
        public bool chk_Mandant_Checked
        {
            get { return true; }
        }

        /// <summary>
        /// Property: chk_OpListen_Enabled 
        /// 
        /// Sets Enabled Property for OP-Listen of Third Party Provider
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            // OP lists are disabled and unchecked, because no open-items file is read.
            get { return false; }
        }

        /// <summary>
        /// Property: chk_OpListen_Checked 
        /// 
        /// Sets Checked Property for OP-Listen of Third Party Provider
        /// </summary>
        public bool chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Property: chk_Sachkonten_Enabled 
        /// 
        /// Sets Enabled Property for Sachkonten of Third Party Provider
        /// </summary>
        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_Sachkonten_Checked 
        /// 
        /// Sets Checked Property for Sachkonten of Third Party Provider
        /// </summary>
        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: chk_SaldenListen_Enabled 
        /// 
        /// Sets Enabled Property for Saldenlisten of Third Party Provider
        /// </summary>
        public bool chk_SaldenListen_Enabled
        {
            get
            {
                // Balance lists are enabled and checked; the susaliste file is still taken only
                // when faktoren.Chk_Saldenlisten is set, and Buchungen_Saldenliste depends on that
                // path as well.
                return true;
            }
        }

        /// <summary>
        /// Property: chk_SaldenListen_Checked 
        /// 
        /// Sets Checked Property for Saldenlisten of Third Party Provider
        /// </summary>
        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Property: Dokumente_Aufbereiten 
        /// 
        /// Sets Dokumente_Aufbereiten Property for Third Party Provider
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get { return false; }
        }

        /// <summary>
        /// Property: FreieFelder 
        /// 
        /// Sets FreieFelder Property for Third Party Provider
        /// </summary>
        public bool FreieFelder
        {
            get { return false; }
        }

        /// <summary>
        /// Gets a value indicating whether [skip konten_ standard].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [skip konten_ standard]; otherwise, <c>false</c>.
        /// </value>
        public bool skipKonten_Standard
        {
            // Constant true for this provider.
            get { return true; }
        }

        /// <summary>
        /// Property: Praefix ermöglichen
        /// 
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                // All prefix options are off, and both prefix values below are fixed at 0.
                return false;
            }
        }

        /// <summary>
        /// Property: Praefix Ersetzen checked 
        /// 
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Property: Praefix Voranstellen checked
        /// 
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked
        {
            get { return false; }
        }

        /// <summary>
        /// Property: Praefix Ersetzen_Enabled
        /// 
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Property: Praefix Voranstellen Enabled
        /// 
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Property: Praefix Debitoren
        /// 
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Property: Praefix Kreditoren
        /// 
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Property: NameDerKlasse
        /// 
        /// </summary>
        public string NameDerKlasse
        {
            // The class has no base class and no ToString override, so this yields the full type
            // name, "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.WisoSparbuch"; callers use
            // Split('.').Last() to get "WisoSparbuch" as the Provider value.
            get { return ToString(); }
        }

        #region CanConvert
        /// <summary>
        /// Method: CanConvert
        /// 
        /// Check files for Import
        /// Input: enumerable of actual files
        /// Output: TRUE if all files are valid, else false
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // These substrings are matched against the lowercased file name only, so neither the
            // directory nor the extension takes part in the check.
            string Firmenstammblatt = "firmenstammblatt";
            string Buchung = "buchungsliste";
            string SaldenListe = "susaliste";
            bool Firmenstammblatt_Check = false;
            bool Buchung_Check = false;
            bool SaldenListe_Check = false;

            // Each file is tested against all three substrings independently, so one file name may
            // set several flags; an empty sequence leaves all three false.
            foreach (string item in FremdanbieterInfos)
            {
                FileInfo File = new FileInfo(item);
                if (File.Name.ToLower().Contains(Firmenstammblatt))
                {
                    Firmenstammblatt_Check = true;
                }
                if (File.Name.ToLower().Contains(Buchung))
                {
                    Buchung_Check = true;
                }
                if (File.Name.ToLower().Contains(SaldenListe))
                {
                    SaldenListe_Check = true;
                }
            }
            // The result is true only if each of the three names was seen at least once;
            // duplicates do no harm. Example: {"Firmenstammblatt.txt", "Buchungsliste.txt"} gives
            // false because no name contains "susaliste".
            return (Firmenstammblatt_Check & Buchung_Check & SaldenListe_Check);
        }
        #endregion
        #region EmbeddedProvider
        /// <summary>
        /// Method: EmbeddProvider
        /// 
        /// return a list of embedded providers
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new list is built on every call, and it holds a single entry.
            List<string> providerLIST = new List<string>()
            {
                "Wiso Sparbuch"
            };
            return providerLIST;
        }
        #endregion
        #region SetControls
        /// <summary>
        /// Method: SetControls
        /// 
        /// if provider contains in providerLIST return true
        /// else return false
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // The result stays false for a null or unknown name.
            bool result = false;

            EmbeddedProvider();

            // The comparison is exact and case-sensitive, so "wiso sparbuch" does not match the
            // stored entry.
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
        #endregion
        #region MandantenstammAusWirtschaftsjahr
        /// <summary>
        /// Method: MandantenstammAusWirtschaftsjahr
        /// 
        /// Processes FremdprogrammInfo file and 
        /// fills Mandantenstamm class objects
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds one Mandantenstamm: it either checks the provider folder manually or treats
            // any other ErkennungArt as already found, reads the firmenstammblatt file, and
            // finally merges data from any dtb_mandant2.csv found. Every path that returns
            // normally returns a list with exactly one element.
            Analyse analyse = new Analyse();

            List<Mandantenstamm> Liste_Mandantenstamm = new List<Mandantenstamm>();
            List<string> StammBlatt = new List<string>();
            Mandantenstamm mandantenstamm_Neu = new Mandantenstamm();

            //Ermitteln Fremdanbieter Infodatei 
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm_Neu);
            else
                mandantenstamm_Neu.Result = true;

            // A failed manual check returns early only when ErrorResult answers "OK"; for any
            // other answer, control falls through to the dtb_mandant2 lookup below with Result
            // still false.
            if (!mandantenstamm_Neu.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm_Neu.Mandantennummer = string.Empty;
                    Liste_Mandantenstamm.Add(mandantenstamm_Neu);
                    return Liste_Mandantenstamm;
                }
            }
            else
            {
                // This search runs recursively through all subfolders and sits outside the try
                // blocks, so a missing PathZeitraum throws out of this method.
                StammBlatt = Directory.EnumerateFiles(PathZeitraum, "*firmenstammblatt*.txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // More than one firmenstammblatt file is treated as several years in one folder:
                // the error helper gets the count and the short class name, and an entry with an
                // empty Mandantennummer and Result false is returned. Zero files falls into the
                // else branch, where the loop reads nothing and the defaults are kept.
                if (StammBlatt.Count > 1)
                {
                    mandantenstamm_Neu.Error_AnzahlJahre_Result(StammBlatt.Count, NameDerKlasse.Split('.').Last()).ToString();

                    StammBlatt.Clear();
                    mandantenstamm_Neu.Mandantennummer = string.Empty;
                    mandantenstamm_Neu.Result = false;
                    Liste_Mandantenstamm.Add(mandantenstamm_Neu);
                    return Liste_Mandantenstamm;
                }
                else
                {
                    try
                    {
                        // The folder is enumerated a second time; at this point at most one file
                        // matches, as long as the folder has not changed since the count.
                        foreach (string item in Directory.EnumerateFiles(PathZeitraum, "*firmenstammblatt*.txt".ToLower(), System.IO.SearchOption.AllDirectories))
                        {
                            FileInfo Datei = new FileInfo(item);
                            var dateiname = Datei.Name.ToLower();

                            string pathFile = Datei.FullName;
                            //ImportDatei Firmenstammblatt 
                            try
                            {
                                // Unlike the readers further down, which use the encoding property
                                // (code page 1252), this file is read with Encoding.Default.
                                StammBlatt = File.ReadAllLines(pathFile, System.Text.Encoding.Default).ToList();

                                // Row 0 is the header. Every data row writes into the same object,
                                // so if there are several rows, the last row's values are the ones
                                // kept.
                                for (int i = 1; i < StammBlatt.Count; i++)
                                {
                                    //Split Feldtrenner ";"
                                    string[] Mandantenstamm_Felder = StammBlatt[i].Split(';');
                                    // The fields are split on a plain ';' with no quote handling,
                                    // so a quoted value containing ';' shifts every later index.
                                    // Quotes are removed only after the split. Columns 0 and 1 go
                                    // to Name2 and Name1, the reverse of their order in the file.
                                    mandantenstamm_Neu.Name1 = Mandantenstamm_Felder[1].Replace("\"", "");
                                    mandantenstamm_Neu.Name2 = Mandantenstamm_Felder[0].Replace("\"", "");
                                    mandantenstamm_Neu.Kurzbezeichnung = mandantenstamm_Neu.Name1;
                                    mandantenstamm_Neu.Strasse = Mandantenstamm_Felder[2].Replace("\"", "");
                                    mandantenstamm_Neu.Plz = Mandantenstamm_Felder[3].Replace("\"", "");
                                    mandantenstamm_Neu.Ort = Mandantenstamm_Felder[4].Replace("\"", "");
                                    mandantenstamm_Neu.Telefon1 = Mandantenstamm_Felder[6].Replace("\"", "");
                                    mandantenstamm_Neu.Hauswaehrung = Mandantenstamm_Felder[7].Replace("\"", "");
                                    // Only the exact text "einnahmenüberschussrechnung" (in any
                                    // case) sets "ist"; any other value leaves VersteuerungsArt as
                                    // it was.
                                    if (Mandantenstamm_Felder[8].Replace("\"", "").ToLower().Equals("einnahmenüberschussrechnung"))
                                        mandantenstamm_Neu.VersteuerungsArt = "ist";
                                    // The chart prefix is removed before the number is parsed, so
                                    // "SKR03" becomes "03", then 3, then "3". The Replace calls
                                    // are case-sensitive, so "skr03" throws a FormatException,
                                    // which the inner catch reports.
                                    mandantenstamm_Neu.SKR = Convert.ToUInt32(Mandantenstamm_Felder[9].Replace("\"", "").Replace("EKR", "").Replace("SKR", "")).ToString();
                                    mandantenstamm_Neu.SkrArt = "angeliefert";
                                    // Records the folder that holds the firmenstammblatt file.
                                    mandantenstamm_Neu.PathOriginalFibu = Datei.DirectoryName;
                                    // Provider festlegen
                                    mandantenstamm_Neu.Provider = NameDerKlasse.Split('.').Last();
                                }
                            }
                            catch (Exception Ex)
                            {
                                // A row with fewer than ten fields or an unparsable chart number
                                // ends up here: a message is shown and the loop continues, keeping
                                // whatever fields were already set.
                                MessageBox.Show(Ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                            }

                        }
                    }
                    catch (Exception Ex)
                    {
                        // Catches errors raised while the second enumeration is running; the
                        // method then goes on to the dtb_mandant2 check.
                        MessageBox.Show(Ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }

            // check for existing mandantenstamm
            List<string> dtb_mandant2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            // Every dtb_mandant2.csv found anywhere below PathZeitraum is passed in, together with
            // the object being built. This step runs on every path except the two early returns
            // above.
            if (dtb_mandant2.Count > 0)
                mandantenstamm_Neu.MandantenstammGespeichert(mandantenstamm_Neu, dtb_mandant2);
            Liste_Mandantenstamm.Add(mandantenstamm_Neu);

            return Liste_Mandantenstamm;
        }
        #endregion

        /// <summary>
        /// Gets or sets the encoding.
        /// </summary>
        /// <value>
        /// The encoding.
        /// </value>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        #region DatenEinlesen
        /// <summary>
        /// Scans faktoren.Path_Import recursively for *.txt files. For each kind of file, the last
        /// match that the enumeration yields is kept. The column maps are then built, and the
        /// balance list is read first so that the account master data and balances exist.
        /// Aufbereitung_Buchungssatz then decides where postings come from: 0 means single postings
        /// from the buchungsliste, 1 means postings derived from the susaliste, and any other value
        /// adds no postings.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            string pathBuchung_Text = string.Empty;
            string pathSaldenliste_Text = string.Empty;

            //file searching

            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", System.IO.SearchOption.AllDirectories))
            {
                FileInfo Datei = new FileInfo(item);

                string dateiname = Datei.Name.ToLower();

                // Because of the else-if, a name that contains both substrings counts only as a
                // posting file.
                if (dateiname.Contains("buchungsliste"))
                {
                    if (faktoren.Chk_Buchungen) pathBuchung_Text = Datei.FullName;
                }
                else if (dateiname.Contains("susaliste"))
                {
                    if (faktoren.Chk_Saldenlisten) pathSaldenliste_Text = Datei.FullName;
                }
            }
            // This resets both column maps, so it must run before any reader; with empty maps,
            // every reader skips every row.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(pathSaldenliste_Text))
                Saldenliste(pathSaldenliste_Text, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Mode 1 reads the susaliste path, which stays empty when Chk_Saldenlisten is off, so
            // in that case no postings are produced.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(pathBuchung_Text))
                    Buchungen(pathBuchung_Text, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(pathSaldenliste_Text))
                    Buchungen_Saldenliste(pathSaldenliste_Text, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        #endregion
        #region DatenfelderErmitteln
        /// <summary>
        /// Method: DatenfelderErmitteln
        /// 
        /// search for index.xml file and parse datafield id/names into dictionary
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Both dictionaries are created anew on every run. If index.xml is missing or cannot
            // be read, they stay empty.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            // Only the first index.xml that the recursive search returns is used; any others are
            // ignored.
            string IndexXml = "index.xml";

            List<string> searchIndex = new List<string>();

            searchIndex = Directory.EnumerateFiles(faktoren.Path_Import, IndexXml.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            // When no index.xml is found at all, no message is shown here, and both maps stay
            // empty.
            if (searchIndex.Count > 0)
            {
                // DirectoryInfo is given the file path; its FullName is the absolute path of that
                // file, and Path.Combine with a single argument returns it unchanged.
                DirectoryInfo _directory = new DirectoryInfo(searchIndex.First());

                if (File.Exists(Path.Combine(_directory.FullName)))
                {
                    XmlDocument doc = new XmlDocument();
                    // With a null resolver, Load does not fetch external DTDs or entities that the
                    // file refers to.
                    doc.XmlResolver = null;

                    try
                    {
                        doc.Load(Path.Combine(_directory.FullName));

                        // Selects every Table element below any Media element. The URL text of
                        // each table decides which map it fills; a URL that contains both names
                        // fills both maps.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table with no URL child makes SelectSingleNode return null, so
                            // reading InnerText throws. That exception reaches the outer catch,
                            // which clears both maps and stops all parsing.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungsliste"))
                            {
                                XmlNode fieldNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // iCounter is the column position in the data file. Example:
                                    // children named Buchungsnummer, Konto and Gegenkonto give
                                    // {Buchungsnummer:0, Konto:1, Gegenkonto:2}.
                                    int iCounter = 0;
                                    foreach (XmlNode item in fieldNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            // A child with no Name element is skipped before the
                                            // increment, so it does not take up a column position.
                                            continue;
                                        }
                                        // For a duplicate name, the first position is kept, but
                                        // the counter still advances.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, iCounter);
                                        }

                                        iCounter = iCounter + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A table with no VariableLength child throws on ChildNodes
                                    // and is skipped here, which also skips the susaliste check
                                    // for the same node.
                                    continue;
                                }
                            }
                            // Builds the balance-list map in the same way; an error inside this
                            // block is ignored, leaving the map partly filled.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("susaliste"))
                            {
                                XmlNode fieldNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int iCounter = 0;
                                    foreach (XmlNode item in fieldNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, iCounter);
                                        }

                                        iCounter = iCounter + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception Ex)
                    {
                        // After this message both dictionaries are emptied, so the readers skip
                        // every row at its account column.
                        MessageBox.Show(Ex.Message + Environment.NewLine +
                          Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." +
                          Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank." +
                          "", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                // Empties the local search result; it is no longer needed after this point.
                searchIndex.Clear();
            }
        }
        #endregion
        #region Buchungen
        /// <summary>
        /// Method: Buchungen
        /// 
        /// import transactions, parses datafile contents into buchung class objects
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Reads one posting per data row into a temporary list, then hands that list to
            // Einzelbuchungen, which adds rows to ListeBuchung; an aborted run adds none of them.
            StringReader sr;

            List<Buchung> _ListeTempBuchung = new List<Buchung>();
            // The whole file is loaded at once, using the code page of the encoding property (1252
            // by default).
            List<string> Code_Strings = File.ReadLines(path, encoding).ToList();
            // stringCounter is the 1-based data-row number passed to ErrorResult; data row n is
            // line n+1 of the file, because the header is skipped.
            int stringCounter = 0;
            foreach (string item in Code_Strings.Skip(1))
            {
                Buchung buchungsdatei = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                stringCounter++;
                string[] Buchung_Felder;
                try
                {
                    // The row is first parsed with quote handling. If that throws, for example on
                    // a malformed quoted field, it is parsed again without quote handling, and the
                    // quotes then stay in the values; that is why each field has its quotes
                    // removed later. An error in the second parse is not caught here, so it
                    // propagates out of Buchungen and out of DatenEinlesen.
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    Buchung_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    Buchung_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // Empty lines are skipped before the fields are used.
                if (!string.IsNullOrEmpty(item))
                {

                    try
                    {
                        //Ausgliedern
                        buchungsdatei.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // SortNumber groups the rows of one split posting in Einzelbuchungen. For
                        // ZalvoVo "addison", in any case, the same number is also stored in
                        // BELEGNR2.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out int iIndex))
                        {
                            buchungsdatei.Buchungssatznummer = Buchung_Felder[iIndex].Replace("\"", "");
                            buchungsdatei.SortNumber = buchungsdatei.Buchungssatznummer;
                            if (faktoren.ZalvoVo.ToLower() == "addison") buchungsdatei.BELEGNR2 = buchungsdatei.SortNumber;
                        }
                        // Konto is the only required column: without it, every row is skipped.
                        // Numeric values are normalised, so "01200" becomes 1200 and then "1200";
                        // non-numeric values are passed to the skip check unchanged.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out iIndex))
                        {
                            buchungsdatei.AltKonto = Buchung_Felder[iIndex].Replace("\"", "");
                            if (Double.TryParse(buchungsdatei.AltKonto, out Double dummy))
                            {
                                buchungsdatei.AltKonto = dummy.ToString();
                            }

                            bool altkonto_Skip = false;
                            if (Double.TryParse(buchungsdatei.AltKonto, out Double Buchalt))
                            {
                                altkonto_Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungsdatei.AltKonto).ToString());
                            }
                            else
                            {
                                altkonto_Skip = kontenrahmen_Alt.SkipKonto_Check(buchungsdatei.AltKonto);
                            }

                            if (altkonto_Skip)
                            {
                                continue;
                            }

                            //Konvertieren
                            buchungsdatei.KONTO = buchungsdatei.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchungsdatei.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungsdatei);
                                continue;
                            }
                        }
                        else
                            continue;
                        // Gegenkonto is optional; when its column is missing, the counter account
                        // is not converted, and AltGegenkonto is still passed to Convert.ToInt64
                        // further down.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out iIndex))
                        {
                            buchungsdatei.AltGegenkonto = Buchung_Felder[iIndex].Replace("\"", "");
                            if (Double.TryParse(buchungsdatei.AltGegenkonto, out Double dummy))
                            {
                                buchungsdatei.AltGegenkonto = dummy.ToString();                                
                            }

                            //Konvertieren
                            buchungsdatei.GEGENKONTO = buchungsdatei.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchungsdatei.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungsdatei);
                                continue;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out iIndex))
                        {
                            // The amount is parsed with the current culture, so under de-DE,
                            // "1.234,56" becomes 1234.56. Rows with an amount of zero are dropped.
                            buchungsdatei.BETRAG = Convert.ToDouble(Buchung_Felder[iIndex].Replace("\"", ""));
                            if (buchungsdatei.BETRAG == 0)
                                continue;
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SollHaben", out iIndex))
                        {
                            // Only an exact, case-sensitive "H" makes the amount negative, so 150
                            // with "H" becomes -150; "S" or any other value keeps it positive. The
                            // zero check above comes before this step.
                            buchungsdatei.BetragVorzeichen = Buchung_Felder[iIndex].Replace("\"", "");
                            if (buchungsdatei.BetragVorzeichen == "H")
                            {
                                buchungsdatei.BETRAG = buchungsdatei.BETRAG * -1;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out iIndex))
                        {
                            buchungsdatei.BELEGNR = Buchung_Felder[iIndex].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out iIndex))
                        {
                            // The voucher date is parsed with the current culture and is also used
                            // as the posting date. WjMonat is the calendar month of that date, not
                            // shifted to the fiscal year, so a date in March gives WjMonat 3 and
                            // KaldenderJahrMonat "3".
                            buchungsdatei.BELEGDATUM = Buchung_Felder[iIndex].Replace("\"", "");
                            buchungsdatei.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungsdatei.BELEGDATUM), faktoren);
                            buchungsdatei.BUCHUNGSDATUMTAG = buchungsdatei.BELEGDATUM;
                            buchungsdatei.WjMonat = DateTime.Parse(buchungsdatei.BUCHUNGSDATUMTAG).Month;
                            buchungsdatei.KaldenderJahrJahr = DateTime.Parse(buchungsdatei.BUCHUNGSDATUMTAG).Year.ToString();
                            buchungsdatei.KaldenderJahrMonat = DateTime.Parse(buchungsdatei.BUCHUNGSDATUMTAG).Month.ToString();
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out iIndex))
                        {
                            // Any ';' left in the text, which is possible only if the value was
                            // quoted in the file, is turned into '-'.
                            buchungsdatei.BUCHUNGSTEXT = Buchung_Felder[iIndex].Replace("\"", "").Replace(";", "-");
                        }

                        //SKR Kontentyp ermitteln (S, D, K)
                        buchungsdatei.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchungsdatei.AltKonto), faktoren);
                        // The account type (S, D or K) is derived from the old account numbers. A
                        // non-numeric AltKonto or AltGegenkonto throws a FormatException here, and
                        // the catch below reports that row.
                        buchungsdatei.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchungsdatei.AltGegenkonto), faktoren);

                        //Saldovortrag
                        if (Convert.ToInt64(buchungsdatei.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchungsdatei.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            // A posting whose account or counter account is one of the three
                            // carry-forward accounts of the new chart is marked "7", with the
                            // amount copied to BetragSaldovortrag; any other posting is marked
                            // "4". The branches are checked in order, and all three do the same
                            // thing.
                            buchungsdatei.BUCHUNGSSL = "7";
                            buchungsdatei.BetragSaldovortrag = buchungsdatei.BETRAG;
                        }
                        else if (Convert.ToInt64(buchungsdatei.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchungsdatei.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchungsdatei.BUCHUNGSSL = "7";
                            buchungsdatei.BetragSaldovortrag = buchungsdatei.BETRAG;
                        }
                        else if (Convert.ToInt64(buchungsdatei.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchungsdatei.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchungsdatei.BUCHUNGSSL = "7";
                            buchungsdatei.BetragSaldovortrag = buchungsdatei.BETRAG;
                        }
                        else
                        {
                            buchungsdatei.BUCHUNGSSL = "4";
                        }

                        // Only rows that passed every check above are added to the temporary list.
                        _ListeTempBuchung.Add(buchungsdatei);
                    }
                    catch (Exception Ex)
                    {
                        // ErrorResult gets the exception and the data-row number. "OK" moves on to
                        // the next row; any other answer returns at once, so Einzelbuchungen is
                        // not called and none of the rows read so far reach ListeBuchung.
                        if (buchungsdatei.ErrorResult(Ex, stringCounter).ToString()=="OK")
                            continue;
                        else
                            return;
                    }
                }
            }
            Code_Strings.Clear();

            // Until this call, the rows exist only in the local list.
            Einzelbuchungen(_ListeTempBuchung, faktoren, thirdPartyProvidersImport);
        }
        #endregion
        #region Einzelbuchungen
        /// <summary>
        /// Groups the rows by SortNumber; if the Buchungsnummer column was missing, every key is
        /// null and all rows form one group. For groups of three or more, the row with the largest
        /// absolute amount decides how the other rows are booked.
        /// </summary>
        private void Einzelbuchungen(List<Buchung> buchungsliste, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung dummyTemp = new Buchung();
            foreach (var Group in buchungsliste.GroupBy(position => position.SortNumber).Select(Group => Group))
            {
                dummyTemp = new Buchung();
                switch (Group.Count())
                {
                    // A group with one row is added as it is.
                    case 1:
                        dummyTemp = Group.First();
                        thirdPartyProvidersImport.ListeBuchung.Add(dummyTemp);
                        break;
                    // For a group with two rows, only the first row in file order is added, and
                    // the second row is not passed on.
                    case 2:
                        dummyTemp = Group.First();
                        thirdPartyProvidersImport.ListeBuchung.Add(dummyTemp);
                        break;
                    default:
                        List<Buchung> BuchungenListeZusammengefasst = new List<Buchung>();
                        foreach (Buchung item in Group)
                        {
                            BuchungenListeZusammengefasst.Add(item);
                        }
                        // Sorts the group by absolute amount, largest first; OrderByDescending is
                        // stable, so rows with equal amounts keep their file order. Example:
                        // amounts 119, -100 and -19 give the order 119, -100, -19.
                        BuchungenListeZusammengefasst = BuchungenListeZusammengefasst.OrderByDescending(maxBetrag => Math.Abs(maxBetrag.BETRAG)).ToList();
                        int SachkontoNachArt = 0;
                        string kontenwert = "";

                        for (int i2 = 0; i2 < BuchungenListeZusammengefasst.Count; i2++)
                        {
                            //1. Wert.. el.position==0

                            if (i2 == 0)
                            {
                                // Each row is copied, so the Buchung objects in the input list are
                                // not changed.
                                dummyTemp = new Buchung(BuchungenListeZusammengefasst[i2]);
                                //Vertikal
                                if (dummyTemp.TypKonto == "D" || dummyTemp.TypKonto == "K")
                                {
                                    // If the largest row is a debitor or creditor row, it is added
                                    // with no counter account, and its KONTO is remembered.
                                    // Example: for 119 on debitor D1, -100 on S1 and -19 on S2, D1
                                    // is added alone, and the S1 and S2 rows get GEGENKONTO D1.
                                    kontenwert = dummyTemp.KONTO;
                                    dummyTemp.GEGENKONTO = "";
                                    dummyTemp.UKONTO_GKONTO = "";
                                    SachkontoNachArt = 1; //Parameter ob D/K

                                    thirdPartyProvidersImport.ListeBuchung.Add(dummyTemp);
                                }
                                else
                                {
                                    // If the largest row is a Sachkonto row, that row itself is
                                    // not added, and the remaining rows keep their own counter
                                    // accounts.
                                    kontenwert = dummyTemp.KONTO;
                                    SachkontoNachArt = 0;
                                }
                            }

                            else if (i2 > 0)
                            {
                                dummyTemp = new Buchung(BuchungenListeZusammengefasst[i2]);
                                // The counter account is replaced only when the first row was D or
                                // K.
                                if (SachkontoNachArt == 1)
                                    dummyTemp.GEGENKONTO = kontenwert;
                                thirdPartyProvidersImport.ListeBuchung.Add(dummyTemp);
                            }
                        }
                        break;
                }
            }
        }
        #endregion
        #region Buchungen_Saldenliste
        /// <summary>
        /// Turns each balance-list row into up to three postings, all added straight to
        /// ListeBuchung without Einzelbuchungen: an opening-balance posting ("7") against a
        /// carry-forward account, and the debit sum and the credit sum ("4") as separate postings
        /// against Neu_Skr_VerrechnungsKonto.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            StringReader sr;

            List<string> Code_Strings = File.ReadLines(path, encoding).ToList();
            int stringCounter = 0;

            foreach (string item in Code_Strings.Skip(1))
            {
                Saldo saldo = new Saldo();
                Buchung EB_Buchungsdatei = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // The posting group stays 0 for every posting this method creates.
                int BuchungsKreis = BuchungsKreis = 0;
                string TMPbuchungsdatei_AltKonto = string.Empty;
                string TMPbuchungsdatei_Konto = string.Empty;
                string TMPbuchungsdatei_UKonto = string.Empty;
                stringCounter++;

                string[] Buchung_Felder;
                try
                {
                    // The row is parsed in the same two-step way as in Buchungen; an error in the
                    // fallback parse is not caught and leaves this method.
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    Buchung_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    Buchung_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                if (!string.IsNullOrEmpty(item))
                {
                    try
                    {
                        //Ausgliedern
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontoNummer", out int iIndex))
                        {
                            // KontoNummer is required, and the account is normalised, checked for
                            // skipping and converted exactly as in Buchungen.
                            EB_Buchungsdatei.AltKonto = Buchung_Felder[iIndex].Replace("\"", string.Empty);
                            if (Double.TryParse(EB_Buchungsdatei.AltKonto, out Double dummy))
                            {
                                EB_Buchungsdatei.AltKonto = dummy.ToString();
                            }

                            bool altkonto_Skip = false;
                            if (Double.TryParse(EB_Buchungsdatei.AltKonto, out Double Buchalt))
                            {
                                altkonto_Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(EB_Buchungsdatei.AltKonto).ToString());
                            }
                            else
                            {
                                altkonto_Skip = kontenrahmen_Alt.SkipKonto_Check(EB_Buchungsdatei.AltKonto);
                            }

                            if (altkonto_Skip)
                            {
                                continue;
                            }

                            //Konvertieren
                            EB_Buchungsdatei.KONTO = EB_Buchungsdatei.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (EB_Buchungsdatei.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(EB_Buchungsdatei);
                                continue;
                            }
                            else
                            {
                                // The converted values are saved because EB_Buchungsdatei is
                                // replaced by a new object for each posting created below.
                                TMPbuchungsdatei_AltKonto = EB_Buchungsdatei.AltKonto;
                                TMPbuchungsdatei_Konto = EB_Buchungsdatei.KONTO;
                                TMPbuchungsdatei_UKonto = EB_Buchungsdatei.UKONTO_KONTO;

                                // Rows whose converted account is itself a carry-forward account
                                // are skipped, because the opening posting would otherwise use one
                                // of these accounts as its counter account.
                                if (EB_Buchungsdatei.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() ||
                                   EB_Buchungsdatei.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() ||
                                   EB_Buchungsdatei.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                { continue; }
                            }
                        }
                        else
                            continue;
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoSoll", out iIndex))
                        {
                            // The quotes and the "€" sign are removed before parsing; a missing
                            // column leaves that Saldo value at its default.
                            saldo.EbSoll = Convert.ToDouble(Buchung_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoHaben", out iIndex))
                        {
                            saldo.EbHaben = Convert.ToDouble(Buchung_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }
                        // The opening balance is debit minus credit, rounded to cents: 500 - 120.5
                        // gives 379.5. Zero creates no opening posting.
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        //Eb-Wert
                        if (saldo.EbSaldo != 0)
                        {
                            EB_Buchungsdatei = new Buchung();
                            unterkonto = new Unterkonto();

                            EB_Buchungsdatei.MANDANT = faktoren.Mandant_Nummer_Neu;
                            EB_Buchungsdatei.BUCHUNGSKREIS = BuchungsKreis;
                            EB_Buchungsdatei.BUCHUNGSSL = "7";
                            EB_Buchungsdatei.AltKonto = TMPbuchungsdatei_AltKonto;
                            EB_Buchungsdatei.KONTO = TMPbuchungsdatei_Konto;
                            // The counter account is chosen from the old account number times a
                            // multiplier: if it is at most Neu_Skr_Bis_Sachkonten, the Sachkonto
                            // carry-forward is used; if it lies within the debitor range, the
                            // debitor carry-forward; anything else gets the creditor
                            // carry-forward. A non-numeric AltKonto throws here and is reported
                            // through ErrorResult.
                            EB_Buchungsdatei.UKONTO_KONTO = TMPbuchungsdatei_UKonto;

                            if (Convert.ToInt64(EB_Buchungsdatei.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                EB_Buchungsdatei.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            else if (Convert.ToInt64(EB_Buchungsdatei.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren &&
                                     Convert.ToInt64(EB_Buchungsdatei.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                EB_Buchungsdatei.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            else
                                EB_Buchungsdatei.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();

                            // The amount keeps its sign: a credit-heavy opening balance is posted
                            // as a negative amount.
                            EB_Buchungsdatei.BETRAG = saldo.EbSaldo;

                            // The opening posting is dated to month 1 through
                            // faktoren.BuchungsMonat, and the voucher date is the same as the
                            // posting date.
                            EB_Buchungsdatei.WjMonat = 1;
                            EB_Buchungsdatei.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(EB_Buchungsdatei.WjMonat)).ToShortDateString();
                            EB_Buchungsdatei.KaldenderJahrMonat = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Month.ToString();
                            EB_Buchungsdatei.KaldenderJahrJahr = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Year.ToString();
                            EB_Buchungsdatei.BELEGDATUM = EB_Buchungsdatei.BUCHUNGSDATUMTAG;
                            // The voucher number is the new account and the month, so account
                            // "1200" gives "1200_1".
                            EB_Buchungsdatei.BELEGNR = EB_Buchungsdatei.KONTO + "_" + EB_Buchungsdatei.WjMonat.ToString();
                            EB_Buchungsdatei.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(EB_Buchungsdatei);
                        }

                        //Buchungssumme Soll
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeSoll", out iIndex))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(Buchung_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }

                        // The debit movements of the year become one positive posting against
                        // Neu_Skr_VerrechnungsKonto.
                        if (saldo.JvkzSoll != 0)
                        {
                            EB_Buchungsdatei = new Buchung();
                            unterkonto = new Unterkonto();

                            EB_Buchungsdatei.MANDANT = faktoren.Mandant_Nummer_Neu;
                            EB_Buchungsdatei.BUCHUNGSKREIS = BuchungsKreis;
                            EB_Buchungsdatei.BUCHUNGSSL = "4";
                            EB_Buchungsdatei.AltKonto = TMPbuchungsdatei_AltKonto;
                            EB_Buchungsdatei.KONTO = TMPbuchungsdatei_Konto;
                            EB_Buchungsdatei.UKONTO_KONTO = TMPbuchungsdatei_UKonto;

                            EB_Buchungsdatei.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            EB_Buchungsdatei.BETRAG = saldo.JvkzSoll;

                            // The month comes from Saldo_LetzterMonat_WjMonat, which is given the
                            // WjMonat of the Buchung that was just created.
                            EB_Buchungsdatei.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(EB_Buchungsdatei.WjMonat, faktoren);
                            EB_Buchungsdatei.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(EB_Buchungsdatei.WjMonat)).ToShortDateString();
                            EB_Buchungsdatei.KaldenderJahrMonat = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Month.ToString();
                            EB_Buchungsdatei.KaldenderJahrJahr = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Year.ToString();



                            EB_Buchungsdatei.BELEGDATUM = EB_Buchungsdatei.BUCHUNGSDATUMTAG;
                            EB_Buchungsdatei.BELEGNR = EB_Buchungsdatei.KONTO + "_" + EB_Buchungsdatei.WjMonat.ToString();
                            EB_Buchungsdatei.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(EB_Buchungsdatei);
                        }

                        //Buchungssumme Haben
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeHaben", out iIndex))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(Buchung_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }

                        if (saldo.JvkZHaben != 0)
                        {
                            EB_Buchungsdatei = new Buchung();
                            unterkonto = new Unterkonto();

                            EB_Buchungsdatei.MANDANT = faktoren.Mandant_Nummer_Neu;
                            EB_Buchungsdatei.BUCHUNGSKREIS = BuchungsKreis;
                            EB_Buchungsdatei.BUCHUNGSSL = "4";
                            EB_Buchungsdatei.AltKonto = TMPbuchungsdatei_AltKonto;
                            EB_Buchungsdatei.KONTO = TMPbuchungsdatei_Konto;
                            EB_Buchungsdatei.UKONTO_KONTO = TMPbuchungsdatei_UKonto;

                            EB_Buchungsdatei.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // The credit sum is posted negated: 80 becomes -80. Debit and credit
                            // sums are not netted, so a row can produce both postings.
                            EB_Buchungsdatei.BETRAG = saldo.JvkZHaben * -1;

                            EB_Buchungsdatei.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(EB_Buchungsdatei.WjMonat, faktoren);
                            EB_Buchungsdatei.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(EB_Buchungsdatei.WjMonat)).ToShortDateString();
                            EB_Buchungsdatei.KaldenderJahrMonat = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Month.ToString();
                            EB_Buchungsdatei.KaldenderJahrJahr = DateTime.Parse(EB_Buchungsdatei.BUCHUNGSDATUMTAG).Year.ToString();
                            EB_Buchungsdatei.BELEGDATUM = EB_Buchungsdatei.BUCHUNGSDATUMTAG;
                            EB_Buchungsdatei.BELEGNR = EB_Buchungsdatei.KONTO + "_" + EB_Buchungsdatei.WjMonat.ToString();
                            EB_Buchungsdatei.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(EB_Buchungsdatei);
                        }
                    }
                    catch (Exception Ex)
                    {
                        // "OK" moves on to the next row; any other answer returns, but the
                        // postings already added to ListeBuchung stay there.
                        if (EB_Buchungsdatei.ErrorResult(Ex, stringCounter).ToString()=="OK")
                            continue;
                        else
                            return;
                    }
                }
            }
            Code_Strings.Clear();
        }
        #endregion
        #region Saldenliste
        /// <summary>
        /// Method: Saldenliste
        /// 
        /// parses datafile contents into object classes concerning Sachkonten, Debitoren, Kreditoren and Saldenliste
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // For each balance-list row, this builds a Sachkonto, debitor or creditor master
            // record and a matching Saldo, based on the range of the new account number, then
            // sorts the Sachkonto and Unterkonto lists.
            StringReader sr;

            List<string> Code_Strings = File.ReadLines(path, encoding).ToList();
            int stringCounter = 0;

            // The first line is the header; stringCounter again counts data rows from 1.
            foreach (string item in Code_Strings.Skip(1))
            {
                Sachkonto _ListeStammSachkonten = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                Saldo saldo = new Saldo();

                stringCounter++;
                string[] Saldenliste_Felder;
                try
                {
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    Saldenliste_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }
                catch (Exception)
                {
                    sr = new StringReader(item);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    Saldenliste_Felder = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                if (!string.IsNullOrEmpty(item))
                {
                    try
                    {
                        // The start of the fiscal year is used as the date for the master record,
                        // the person account and the balance alike.
                        _ListeStammSachkonten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        _ListeStammSachkonten.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.BUCHUNGSDATUMTAG = _ListeStammSachkonten.BUCHUNGSDATUMTAG;
                        personenkonto.MANDANT = _ListeStammSachkonten.MANDANT;

                        saldo.BUCHUNGSDATUMTAG = _ListeStammSachkonten.BUCHUNGSDATUMTAG;
                        saldo.MANDANT = _ListeStammSachkonten.MANDANT;

                        //Ausgliedern
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontoNummer", out int iIndex))
                        {
                            // If the converted account is not numeric, it is recorded in the
                            // static Liste_Hinweis_Konten_Kontenplan only when no chart change is
                            // active; during a chart change, the row is skipped without a record.
                            _ListeStammSachkonten.AltKonto = Saldenliste_Felder[iIndex].Replace("\"", "");
                            if (Double.TryParse(_ListeStammSachkonten.AltKonto, out Double dummy))
                            {
                                _ListeStammSachkonten.AltKonto = dummy.ToString();
                            }
                            _ListeStammSachkonten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_ListeStammSachkonten.AltKonto, faktoren.KrWechselAktiv);
                            if (!Double.TryParse(_ListeStammSachkonten.KONTO, out Double Sachkonto))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    _ListeStammSachkonten.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(_ListeStammSachkonten);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv)
                                    continue;
                            }
                        }
                        else
                            continue;
                        // KontenName is optional; without it, Sachkonten have no name.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("KontenName", out iIndex))
                        {
                            _ListeStammSachkonten.KURZBEZ = Saldenliste_Felder[iIndex].Replace("\"", "");
                            _ListeStammSachkonten.BEZEICHNUNG = _ListeStammSachkonten.KURZBEZ;
                        }

                        // A converted number such as "1200.5" is split into main account "1200"
                        // and sub-account "5". The sub-account is built from these parts, and the
                        // Sachkonto names are cleared.
                        string[] unterkontosplit = _ListeStammSachkonten.KONTO.Split('.');

                        if (unterkontosplit.Length > 1)
                        {
                            _ListeStammSachkonten.KONTO = unterkontosplit[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkontosplit[1], _ListeStammSachkonten.BEZEICHNUNG, unterkontosplit[0]);
                            _ListeStammSachkonten.KURZBEZ = "";
                            _ListeStammSachkonten.BEZEICHNUNG = "";
                        }

                        // Only numeric main accounts are extended by Sachkonto_Nummern_Erweitern;
                        // the rejection rule is the same as above.
                        if (Double.TryParse(_ListeStammSachkonten.KONTO, out Double Sachkontowert))
                        {
                            _ListeStammSachkonten.Sachkonto_Nummern_Erweitern(_ListeStammSachkonten, faktoren);
                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                _ListeStammSachkonten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(_ListeStammSachkonten);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                                continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoSoll", out iIndex))
                        {
                            // The four amount columns are cleaned and parsed like those in
                            // Buchungen_Saldenliste.
                            saldo.EbSoll = Convert.ToDouble(Saldenliste_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("AnfangssaldoHaben", out iIndex))
                        {
                            saldo.EbHaben = Convert.ToDouble(Saldenliste_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }
                        saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeSoll", out iIndex))
                        {
                            saldo.JvkzSoll = Convert.ToDouble(Saldenliste_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("BuchungsSummeHaben", out iIndex))
                        {
                            saldo.JvkZHaben = Convert.ToDouble(Saldenliste_Felder[iIndex].Replace("\"", "").Replace("€", ""));
                        }

                        //Saldo letzter Monat
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        // The year's movement is debit sum minus credit sum, and the closing
                        // balance is opening plus movement. Example: EbSaldo 379.5, debits 1000
                        // and credits 250 give JahrBewegung 750 and EndSaldo 1129.5.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                        //in Tabellen einfügen
                        if (Convert.ToInt64(_ListeStammSachkonten.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            //in Strukturen einfügen
                            _ListeStammSachkonten.TypKonto = "S";
                            // This branch covers accounts below Neu_Skr_Von_Debitoren. Accounts
                            // above Neu_Skr_Bis_Sachkonten and below Neu_Skr_Von_Kreditoren are
                            // treated as debitors, and every other account as a creditor.
                            saldo.AltKonto = _ListeStammSachkonten.AltKonto;
                            saldo.TypKonto = _ListeStammSachkonten.TypKonto;
                            saldo.KONTO = _ListeStammSachkonten.KONTO;
                            saldo.BEZEICHNUNG = _ListeStammSachkonten.KURZBEZ;
                            saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                            // A sub-account is stored only when its SATZARTUKTO is "UK". The
                            // balance's counter account is Neu_Skr_VerrechnungsKonto.
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(_ListeStammSachkonten);
                            if (unterkonto.SATZARTUKTO == "UK")
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                        }
                        else if (Convert.ToInt64(_ListeStammSachkonten.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten &&
                                 Convert.ToInt64(_ListeStammSachkonten.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                        {
                            //in Strukturen einfügen
                            personenkonto.AltKonto = _ListeStammSachkonten.AltKonto;
                            if (Double.TryParse(personenkonto.AltKonto, out Double dummy))
                            {
                                personenkonto.AltKonto = dummy.ToString();
                            }
                            // Person accounts are converted again from the old number, and then
                            // multiplied when the multiplier is above 1: 1000 with a multiplier of
                            // 10 becomes 10000. A non-numeric result throws and is reported
                            // through ErrorResult.
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // If the result lies outside the debitor range, the user is asked.
                                // OK records the account in the static
                                // Liste_Hinweis_Konten_Personenkonten and moves on; any other
                                // answer returns at once, skipping the remaining rows and the
                                // sorting at the end.
                                if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                            else
                            {
                                // The name is read from fixed column 6, not through the KontenName
                                // lookup; a row with fewer than seven fields throws and is handled
                                // by ErrorResult.
                                personenkonto.KURZBEZ = Saldenliste_Felder[6].Replace("\"", "");
                                personenkonto.BEZEICHNUNG = Saldenliste_Felder[6].Replace("\"", "");
                                personenkonto.TypKonto = "D";

                                saldo.AltKonto = personenkonto.AltKonto;
                                saldo.TypKonto = personenkonto.TypKonto;
                                saldo.KONTO = personenkonto.KONTO;
                                saldo.BEZEICHNUNG = personenkonto.BEZEICHNUNG;
                                saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                                thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            }
                        }
                        else
                        {
                            //in Strukturen einfügen
                            personenkonto.AltKonto = _ListeStammSachkonten.AltKonto;
                            if (Double.TryParse(personenkonto.AltKonto, out Double dummy))
                            {
                                personenkonto.AltKonto = dummy.ToString();
                            }
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Same range check and prompt as for debitors, using the creditor
                                // range.
                                if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                            else
                            {
                                // As for debitors, the name comes from fixed column 6.
                                personenkonto.KURZBEZ = Saldenliste_Felder[6].Replace("\"", "");
                                personenkonto.BEZEICHNUNG = Saldenliste_Felder[6].Replace("\"", "");
                                personenkonto.TypKonto = "K";

                                saldo.AltKonto = personenkonto.AltKonto;
                                saldo.TypKonto = personenkonto.TypKonto;
                                saldo.KONTO = personenkonto.KONTO;
                                saldo.BEZEICHNUNG = personenkonto.BEZEICHNUNG;
                                saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                                thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            }
                        }
                    }
                    catch (Exception Ex)
                    {
                        // "OK" moves on to the next row; any other answer returns before the
                        // sorting below.
                        if (saldo.ErrorResult(Ex, stringCounter).ToString()=="OK")
                            continue;
                        else
                            return;
                    }
                }
            }
            Code_Strings.Clear();

            // Sorts by numeric value, so "900" comes before "1200", whereas a string sort would
            // put "1200" first. The conversion is not inside a try, so a non-numeric KONTO would
            // throw out of this method.
            IOrderedEnumerable<Sachkonto> _ListeSachkontenOrderde = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = _ListeSachkontenOrderde.ToList();
            List<Sachkonto> _ListeSachkontenOrdereD = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            try
            {
                // If sorting the sub-accounts fails, a message is shown and the list stays in its
                // original order.
                IOrderedEnumerable<Unterkonto> OrdereListeUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = OrdereListeUnterkonten.ToList();
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message, "Hinweis Sortieren Sachkonten");
            }
        }
        #endregion
    }

}
