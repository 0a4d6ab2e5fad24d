/*
 * Reads a Unitrade export, made of a bookings file, a master-accounts file ending in "_kto.csv",
 * an index XML and optionally a trial-balance file, and turns it into client, account, booking and
 * balance records. CanConvert and SetControls decide whether this provider applies, and
 * MandantenstammAusWirtschaftsjahr then builds one client record from the index XML, the master
 * file and an optional dtb_mandant2.csv. DatenEinlesen later picks the files under
 * faktoren.Path_Import and calls StammkontenStamm, then Buchungsdatei or Buchungen_Saldenliste,
 * then Saldenliste. Each of these appends to lists on the shared ThirdPartyProvidersImport.
 * StammkontenStamm must run first, because it rebuilds kontenrahmen_Alt.dictSkipkonten, and the
 * booking readers pass every row's account to SkipKonto_Check before keeping it. All files are
 * read with the encoding property, which is code page 1252 unless a caller changes it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Globalization;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider for Unitrade exports. Apart from its settable properties, the
    /// class keeps nothing between calls, so each import method works only from its arguments, the
    /// encoding property and NameDerKlasse.
    /// </summary>
    public class Unitrade : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed processing mode. It matches how Buchungsdatei and both trial-balance readers post
        /// ordinary movements against faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// From here to NameDerKlasse, every property except cbx_Aufbereitung_Enabled and encoding
        /// returns a fixed value, so these switches cannot be changed on an instance of this class.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }
        /// <summary>
        /// Prefix handling is switched off. All prefix flags return false and both prefix values
        /// are 0, so this provider never supplies a Debitor or Kreditor prefix.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Code page 1252 is used for every read in this class: the ReadAllLines of the master file
        /// and the value passed to each Faktoren.PrepareData call. Setting another encoding before
        /// reading also changes how the umlaut in the "saldenvorträge" search is decoded.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        /// <summary>
        /// ToString is not overridden in this class, so this gives the namespace-qualified type
        /// name. The code here takes the text after the last '.', which is "Unitrade", as the short
        /// provider name.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Returns true only when the given paths together include a bookings file, a master file
        /// and an index file. Each test is a substring check on the lower-cased file name, so the
        /// directory part is ignored and one name can satisfy several tests. An empty list returns
        /// false. Example: "x_buch.csv", "x_kto.csv" and "index.xml" give true, and without the
        /// index file the result is false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string textbuchungenSuffix = "buch";
            string textStammkonten = "_kto.csv";
            string indexSuffix = "index.xml";

            // The flags start false and are only ever set to true, so the casts to bool at the
            // return never meet null.
            bool? textbuchungenBool = false;
            bool? stammkontenBool = false;
            bool? indexBool = false;

            foreach (string path in FremdanbieterInfos)
            {
                FileInfo fInfo = new FileInfo(path);

                if (fInfo.Name.ToLower().Contains(textbuchungenSuffix))
                {
                    textbuchungenBool = true;
                }
                if (fInfo.Name.ToLower().Contains(textStammkonten))
                {
                    stammkontenBool = true;
                }
                if (fInfo.Name.ToLower().Contains(indexSuffix))
                {
                    indexBool = true;
                }
            }
            // Bitwise & evaluates all three flags, and the result is true only if every file type
            // was found.
            return ((bool)textbuchungenBool & (bool)stammkontenBool & (bool)indexBool);
        }

        /// <summary>
        /// Lists the provider names this class answers to. A new list is built on each call and
        /// holds only "Unitrade".
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>(new string[] { "Unitrade" });
        }

        /// <summary>
        /// Returns true when ProviderName equals one of the names from EmbeddedProvider. The
        /// comparison is case-sensitive string equality, so "unitrade" and null both give false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool AccessIsTrue = false;
            EmbeddedProvider();

            foreach (var provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    AccessIsTrue = true;
                    break;
                }
            }
            return AccessIsTrue;
        }


        /// <summary>
        /// Builds the client record for one business-year folder. Whatever branch is taken, the
        /// returned list holds exactly one Mandantenstamm, and Result together with an empty
        /// Mandantennummer marks the early error paths. Data is layered in this order: the index
        /// XML gives name and place, the master file gives client number, key accounts and account
        /// lengths, and dtb_mandant2.csv comes last. A failure in the XML block or the master-file
        /// block shows a message, and the method goes on with what it has.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse
            Analyse Analyse = new Analyse();
            List<Mandantenstamm> mandantenstammListe = new List<Mandantenstamm>();

            List<string> selektierteSkrPersonenkonten = new List<string>();

            // check by manual selected
            FileInfo fInfo;
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            // Only the exact string "manuell" runs the manual check, which sets Result on
            // mandantenstamm. Any other value, null included, marks the analysis as passed without
            // checking anything.
            if (ErkennungArt == "manuell")
            {
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            if (!mandantenstamm.Result)
            {
                // When the manual check fails and ErrorResult answers "OK", the entry is returned
                // at once with an empty client number. With any other answer, the method skips all
                // reading blocks and adds the same unfilled entry at the end, still with Result
                // false.
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammListe.Add(mandantenstamm);
                    return mandantenstammListe;
                }
            }
            else // analyse has passed
            {
                var Wirtschaftsjahre = new List<string>();
                // Each business year comes as its own bookings file, so more than one means
                // several years were exported.
                Wirtschaftsjahre = Directory.EnumerateFiles(PathZeitraum, "*buch.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // Two or more bookings files, for example one per year in sub-folders, end the
                // analysis. Error_AnzahlJahre_Result receives the count and the short provider
                // name, and the entry is returned with Result false. Having no bookings file at
                // all passes this check.
                if (Wirtschaftsjahre.Count > 1)
                {
                    var sum = mandantenstamm.Error_AnzahlJahre_Result(Wirtschaftsjahre.Count, NameDerKlasse.Split('.').Last());
                    Wirtschaftsjahre.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammListe.Add(mandantenstamm);
                    return mandantenstammListe;
                }
                else
                {
                    #region Informationen aus der Index Datei
                    try
                    {
                        // The search is recursive and matches any name that starts with "index"
                        // and ends in ".xml". Without such a file, the name, place and path fields
                        // stay unset.
                        foreach (var file in Directory.EnumerateFiles(PathZeitraum, "index*.xml", SearchOption.AllDirectories))
                        {
                            fInfo = new FileInfo(file);
                            string yearMandant = fInfo.Directory.Name;

                            var XmlDataListe = new List<string>();
                            var doc = new XmlDocument();
                            doc.Load(fInfo.FullName);
                            // GetElementsByTagName finds DataSupplier elements at any depth below
                            // the root, not only direct children.
                            XmlNodeList xmlNodeList = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                            for (int i = 0; i < xmlNodeList.Count; i++)
                            {
                                // The "/" characters are removed from the inner XML, so closing
                                // tags turn into the same markers as opening tags. Splitting on
                                // "<Name>", "<Location>" and "<Comment>" then puts the name at
                                // index 1 and the location at index 3.
                                XmlDataListe.Add(xmlNodeList[i].InnerXml.Replace("/", ""));
                            }

                            for (int i = 0; i < XmlDataListe.Count; i++)
                            {
                                // Example: "<Name>A &amp; B</Name><Location>Ort</Location>"
                                // becomes "<Name>A &amp; B<Name><Location>Ort<Location>", which
                                // splits into "", "A &amp; B", "", "Ort", "". Name must come first
                                // and Location right after it. Otherwise the indexes point at
                                // other text, or too few parts throw and the catch below shows the
                                // message. A "/" inside the text itself is removed as well.
                                string[] XmlDLiElement = XmlDataListe[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);

                                // The escaped "&" in the name is replaced with the word "und".
                                string xmlDLiEName = XmlDLiElement[1].Replace("&amp;", "und");
                                string xmlDLiELocation = XmlDLiElement[3];

                                // Name1 and Kurzbezeichnung get the same text. PathOriginalFibu is
                                // the folder of the index file, which may be a sub-folder of
                                // PathZeitraum because the search is recursive.
                                mandantenstamm.Name1 = xmlDLiEName;
                                mandantenstamm.Kurzbezeichnung = xmlDLiEName;
                                mandantenstamm.Ort = xmlDLiELocation;
                                mandantenstamm.PathOriginalFibu = fInfo.DirectoryName;
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                break;
                            }
                            // Only the first index file and its first DataSupplier are used.
                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        // Any exception in this block, such as malformed XML or a missing element,
                        // is shown in an information box. The name fields then keep their earlier
                        // values, and the master file is still read.
                        MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    #endregion

                    #region Informationen aus der Stammdatei

                    try
                    {
                        var stammkonten_Path = new List<string>();
                        var stammkonten_Encoding = new List<string>();

                        // The search is recursive. If several master files exist, only the first
                        // one returned is read.
                        stammkonten_Path = Directory.EnumerateFiles(PathZeitraum, "*_kto.csv".ToLower(), SearchOption.AllDirectories).ToList();

                        // Without a master file, the client number, key accounts and lengths are
                        // not set. No error is raised, and the entry is still returned with its
                        // current Result.
                        if (stammkonten_Path.Count > 0)
                        {
                            // In the master file, column 5 is the account name and column 0 the
                            // account number. Key accounts are found by the start of the
                            // lower-cased name, and the first match wins.
                            int konto_Index = 5;
                            int konto_Value = 0;

                            string mandantenNr = string.Empty;
                            string forderungenNr = string.Empty;
                            string geldTransitNr = string.Empty;
                            string kasse = string.Empty;
                            string edv = string.Empty;
                            string saldenvortragSachkontenNr = string.Empty;
                            string verbindlichkeitenNr = string.Empty;

                            // The whole file is read at once with the configured encoding. Every
                            // search below splits the lines again on ';' and strips the quote
                            // characters.
                            stammkonten_Encoding = File.ReadAllLines(stammkonten_Path[0], encoding ).ToList();

                            // If the file has no lines, this loop does not run and Mandantennummer
                            // keeps whatever value it had before.
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                // The client number comes from column 1 of the first line only.
                                mandantenstamm.Mandantennummer = stammkonten_Encoding[i].Split(';').ElementAt(1).Replace("\"", string.Empty);
                                break;
                            }

                            // Zahlungsverkehr
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                // A line with fewer than six fields makes ElementAt throw. The
                                // catch at the end of this block then shows the message, and the
                                // remaining key accounts, SkrParameter and the length check are
                                // all skipped.
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    mandantenNr = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    // The round trip through Int64 drops leading zeros, e.g.
                                    // "0001200" becomes "1200". A non-numeric number throws and is
                                    // reported by the catch below.
                                    mandantenNr = Convert.ToString(Convert.ToInt64(mandantenNr));
                                    break;
                                }
                            }

                            // Debitoren
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                // Each search scans from the top and stops at its first hit. When
                                // no name matches, the variable stays an empty string and is
                                // passed to SkrParameter as it is.
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                                {
                                    forderungenNr = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    forderungenNr = Convert.ToString(Convert.ToInt64(forderungenNr));
                                    break;
                                }
                            }

                            // Geld transit
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    geldTransitNr = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    geldTransitNr = Convert.ToString(Convert.ToInt64(geldTransitNr));
                                    break;
                                }
                            }

                            // Kasse
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    kasse = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    kasse = Convert.ToString(Convert.ToInt64(kasse));
                                    break;
                                }
                            }

                            // EDV
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                {
                                    edv = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    edv = Convert.ToString(Convert.ToInt64(edv));
                                    break;
                                }
                            }

                            // saldenvortragSachkontenNr
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                // The lower-cased name must start with the full text, including
                                // the comma and the umlaut. The match therefore depends on the
                                // file decoding to that umlaut under the configured encoding.
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                                {
                                    saldenvortragSachkontenNr = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    saldenvortragSachkontenNr = Convert.ToString(Convert.ToInt64(saldenvortragSachkontenNr));
                                    break;
                                }
                            }

                            // Verbindlichkeiten
                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                if (stammkonten_Encoding[i].Split(';').ElementAt(konto_Index).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                                {
                                    verbindlichkeitenNr = stammkonten_Encoding[i].Split(';').ElementAt(konto_Value).Replace("\"", string.Empty);
                                    verbindlichkeitenNr = Convert.ToString(Convert.ToInt64(verbindlichkeitenNr));
                                    break;
                                }
                            }

                            // The seven numbers go in this fixed order: the "bank" account,
                            // Forderungen, Geldtransit, Kasse, EDV, Saldenvorträge Sachkonten,
                            // then Verbindlichkeiten. Swapping arguments would hand accounts to
                            // the wrong parameter.
                            mandantenstamm.SkrParameter(mandantenstamm, mandantenNr, forderungenNr, geldTransitNr, kasse, edv, saldenvortragSachkontenNr, verbindlichkeitenNr);

                            // Three lists of account-number lengths feed Personen_Laengen: one for
                            // Debitor rows, one for Kreditor rows and one for all rows together.
                            List<int> accountLength_all = new List<int>();
                            List<int> accountLength_Debitoren = new List<int>();
                            List<int> accountLength_Kreditoren = new List<int>();

                            for (int i = 0; i < stammkonten_Encoding.Count; i++)
                            {
                                string konto = stammkonten_Encoding[i].Split(';').ElementAt(0).Replace("\"", string.Empty);

                                // Lengths are measured after numeric normalisation, so leading
                                // zeros do not count.
                                if (double.TryParse(konto, out double number2))
                                {
                                    konto = number2.ToString();

                                }

                                // Column 6 holds the account type. Rows typed "d" or "k" count in
                                // their own list, and every row, whatever its type, also counts in
                                // accountLength_all. A row with fewer than seven fields throws and
                                // ends this block through the catch.
                                if (stammkonten_Encoding[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("d"))
                                {
                                    accountLength_Debitoren.Add(konto.Length);
                                }
                                else if (stammkonten_Encoding[i].Split(';').ElementAt(6).Replace("\"", string.Empty).ToLower().Equals("k"))
                                {
                                    accountLength_Kreditoren.Add(konto.Length);
                                }

                                accountLength_all.Add(konto.Length);
                            }

                            // Personenkonten Länge checken
                            mandantenstamm.Personen_Laengen(mandantenstamm, accountLength_Debitoren, accountLength_Kreditoren, accountLength_all);
                            // If the lengths of the personal accounts do not pass the check, an
                            // error result with an empty client number is returned.
                            if (!mandantenstamm.Result)
                            {
                                mandantenstamm.Mandantennummer = string.Empty;
                                mandantenstammListe.Add(mandantenstamm);
                                return mandantenstammListe;
                            }
                            else if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
                            {
                                // Art_Laenge_Personenkonten becomes "ermittelt" only when the
                                // length check passed and left a non-empty LaengePersonenkonten.
                                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            accountLength_Debitoren.Clear();
                            accountLength_Kreditoren.Clear();
                            accountLength_all.Clear();
                        }

                        stammkonten_Path.Clear();
                        stammkonten_Encoding.Clear();
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    #endregion

                    #region Informationen aus der HVDATEN
                    var dtb_mandant2_Path = new List<string>();
                    // An optional previously saved client file overrides or adds to the data
                    // collected above.
                    dtb_mandant2_Path = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                    if (dtb_mandant2_Path.Count > 0)
                    {
                        // This runs after the master-file block, so any field it sets replaces the
                        // value read from the export.
                        mandantenstamm.MandantenstammGespeichert(mandantenstamm, dtb_mandant2_Path);
                    }
                    #endregion
                }
            }
            // Both the normal end and the failed manual check without an "OK" answer add the entry
            // here.
            mandantenstammListe.Add(mandantenstamm);

            return mandantenstammListe;
        }

        /// <summary>
        /// Picks the input files from faktoren.Path_Import and its sub-folders by name, then runs
        /// the readers. Names are tested in the order "_kto.csv", "buch", "susa", so a file that
        /// matches several tests goes to the first one. If several files fall into the same group,
        /// the last one enumerated wins. A group whose option is off keeps an empty path and its
        /// reader is not called, except for Buchungen_Saldenliste.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
           Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fInfo;
            string path_Stammkonten = string.Empty, path_buchungen = string.Empty, path_Saldens = string.Empty;

            foreach (var fi in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fInfo = new FileInfo(fi);
                string text = fInfo.Name.ToLower();

                if (text.Contains("_kto.csv"))
                {
                    // Any one of the three account options brings in the whole master file,
                    // because StammkontenStamm does not filter rows by these options.
                    if ((faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren))
                    {
                        path_Stammkonten = fInfo.FullName;
                    }
                }
                else if (text.Contains("buch"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_buchungen = fInfo.FullName;
                    }

                }
                else if (text.Contains("susa"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldens = fInfo.FullName;
                    }
                }
            }
            // The master import must come first. It rebuilds dictSkipkonten, which Buchungsdatei
            // and Buchungen_Saldenliste check for every row.
            if (!string.IsNullOrEmpty(path_Stammkonten))
            {
                StammkontenStamm(path_Stammkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Mode 0 imports single bookings. Mode 1 derives bookings from the trial balance,
            // which may be empty here if no "susa" file was selected.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_buchungen))
                {
                    Buchungsdatei(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // This branch runs only for value 1. Any value other than 0 or 1 imports no
                // bookings at all.
                Buchungen_Saldenliste(path_Saldens, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The balance list is filled whatever the booking mode is. In mode 1 the same
            // trial-balance file is therefore read twice: once to derive bookings and once for
            // ListeSaldenSachkonten.
            if (!string.IsNullOrEmpty(path_Saldens))
            {
                Saldenliste(path_Saldens, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads the master file row by row into Sachkonten, sub-accounts, Debitoren and
        /// Kreditoren. Column 6 routes each row: "s" goes to Sachkonten, "d" to Debitoren, and any
        /// other value, empty included, to Kreditoren. Along the way the raw collective accounts of
        /// Debitoren and Kreditoren are collected in dictSkipkonten. At the end three fixed
        /// accounts are added, and the four lists are sorted by new account number.
        /// </summary>
        void StammkontenStamm(string path, Faktoren faktoren,
           Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The skip dictionary is rebuilt on every run, so entries from an earlier import do
            // not suppress bookings.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // PrepareData yields each line as a string array split on ';'. The fields still carry
            // their quote characters, which are stripped column by column below.
            var sData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // zeile counts each row handled, starting at 1, and is used only for the error message
            // in the catch.
            int zeile = 0;

            foreach (string[] ele in sData)
            {
                zeile++;
                // Fresh objects are created for each row, so nothing from a rejected or failed row
                // carries over to the next one.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    #region Allgemeine Daten
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #endregion

                    sachkonto.AltKonto = ele[0].Replace("\"", "").ToString();

                    // A numeric account is normalised through double, e.g. "00120" becomes "120".
                    // This keeps lookups consistent with the other files.
                    if (double.TryParse(sachkonto.AltKonto, out double alt_Konto))
                    {
                        sachkonto.AltKonto = alt_Konto.ToString();
                    }
                    // The converted number may contain a '.' that separates main account and
                    // sub-account. The Sachkonto branch below splits it there.
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    // Accounts the plan conversion turns into a non-number are rejected. Without a
                    // plan change they are listed for the user; with a plan change they are
                    // dropped silently.
                    if (!double.TryParse(sachkonto.KONTO, out double kontoNummer))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            sachkonto.Abgelehnt = true;
                            // Liste_Hinweis_Konten_Kontenplan is reached through the type, not
                            // through the thirdPartyProvidersImport argument, so its entries
                            // collect apart from that instance.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }


                    }

                    #region Allgemeine Daten
                    // Column 5 is the account name. TrimEnd with an empty char array removes
                    // trailing white space.
                    sachkonto.BEZEICHNUNG = ele[5].Replace("\"", "").TrimEnd(new char[] { });
                    sachkonto.KURZBEZ = sachkonto.BEZEICHNUNG;
                    sachkonto.TypKonto = ele[6].Replace("\"", "").TrimEnd(new char[] { }); // S Sachkonto / D Debitoren / K Kreditoren
                    #endregion

                    #region Personenkonten
                    // The person record copies its shared fields before the type is known. SATZART
                    // is whatever Sachkonto holds by default, since this method never sets it.
                    personenkonto.SATZART = sachkonto.SATZART;
                    personenkonto.BUCHUNGSDATUMTAG = sachkonto.BUCHUNGSDATUMTAG;
                    personenkonto.MANDANT = sachkonto.MANDANT;
                    personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                    #endregion

                    #region Unterkonten
                    // Type letters are compared lower-cased, so "S" and "s" are routed the same
                    // way.
                    if (sachkonto.TypKonto.ToLower() == "s")
                    {
                        // A converted Sachkonto "1200.3" splits into main account 1200 and
                        // sub-account 3. The main account keeps no name of its own, since the name
                        // moves to the sub-account.
                        string[] unterkonten = sachkonto.KONTO.Split('.');
                        if (unterkonten.Length > 1)
                        {
                            sachkonto.KONTO = unterkonten[0];
                            // Mandant_Nummer_Neu must be numeric here. Otherwise Convert.ToInt64
                            // throws and the row goes to the catch.
                            unterkonto.UnterkontoSachkontoErmitteln(
                                Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                                faktoren.Wj_Beginn,
                                unterkonten[1],
                                sachkonto.BEZEICHNUNG,
                                unterkonten[0]);

                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        #region Unterkonten

                        // Number extension works on the main account, so it must come after the
                        // split above.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        #endregion

                        // The type is forced to upper case after the lower-case checks above.
                        sachkonto.TypKonto = "S";
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        // The sub-account is added only when it is marked "UK". A row without a
                        // '.' in KONTO leaves the fresh Unterkonto as it was constructed.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    #endregion

                    #region Debitoren
                    else if (sachkonto.TypKonto.ToLower() == "d")
                    {
                        #region Allgemeine Daten
                        // Debitor numbers go through Konverter_Konto_Personenkonten. Unlike
                        // Kreditoren, they get no range check against the new plan.
                        personenkonto.TypKonto = "D";
                        personenkonto.AltKonto = sachkonto.AltKonto;

                        if (double.TryParse(personenkonto.AltKonto, out double alt_Konto2))
                        {
                            personenkonto.AltKonto = alt_Konto2.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Example: KONTO "10001" with a factor of 10 becomes "100010". A
                            // factor of 0 or 1 leaves the converted number as it is, and a
                            // non-numeric KONTO throws into the row catch.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Columns 16 to 21 hold three name lines, country, city and street. A row
                        // with fewer than 22 fields throws into the row catch.
                        personenkonto.BEZEICHNUNG = ele[16].Replace("\"", "").TrimEnd(new char[] { }); // name 1
                        personenkonto.BEZEICHNUNG2 = ele[17].Replace("\"", "").TrimEnd(new char[] { });//name 2
                        personenkonto.BEZEICHNUNG3 = ele[18].Replace("\"", "").TrimEnd(new char[] { }); // name 3

                        personenkonto.LAND = ele[19].Replace("\"", "").TrimEnd(new char[] { });
                        // A country value of at least two characters is also taken as the ISO
                        // code. Shorter values leave LandIsoCode unset.
                        if (personenkonto.LAND.Length >= 2)
                        {
                            personenkonto.LandIsoCode = personenkonto.LAND.Replace("\"", "");
                        }

                        personenkonto.ORT = ele[20].Replace("\"", "").TrimEnd(new char[] { });
                        personenkonto.STRASSE = ele[21].Replace("\"", "").TrimEnd(new char[] { });
                        personenkonto.VERDICHTKONTO = ele[14].Replace("\"", "");

                        // The unconverted collective account is added before its conversion below,
                        // so the skip check matches old account numbers in the booking file.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        // As with Sachkonten, a converted collective account such as "1400.2" is
                        // cut to its main part "1400".
                        string[] unterkonten = personenkonto.VERDICHTKONTO.Split('.');
                        if (unterkonten.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = unterkonten[0];
                        }

                        // An empty collective account stays empty. A non-numeric one throws in
                        // Convert.ToInt64, and the row goes to the catch.
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                        #endregion

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                    }
                    #endregion

                    #region Kreditoren
                    else
                    {
                        #region Allgemeine Daten
                        // This branch takes every row whose type is neither "s" nor "d", and each
                        // such row is stored with type "K".
                        personenkonto.TypKonto = "K";
                        personenkonto.AltKonto = sachkonto.AltKonto;
                        if (personenkonto.AltKonto.StartsWith("2"))
                        {
                            // Kreditor numbers starting with "2" are shifted up by 5000000 before
                            // the account-plan lookup, e.g. 20015 becomes 5020015; other Kreditor
                            // numbers keep their value.
                            personenkonto.AltKonto = Convert.ToString(Convert.ToInt64(personenkonto.AltKonto) + 5000000);
                        }

                        if (double.TryParse(personenkonto.AltKonto, out double alt_Konto3))
                        {
                            personenkonto.AltKonto = alt_Konto3.ToString();
                        }

                        // After the optional shift and normalisation, the Kreditor number goes
                        // through the same person-account conversion and multiplier as a Debitor
                        // number.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }


                        // Kreditor numbers outside the new Kreditor range stop processing of that
                        // row. OK lists the account for the user and continues; any other answer
                        // ends the whole import of master accounts, including the sort at the end.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren ||
                            Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        personenkonto.BEZEICHNUNG = ele[16].Replace("\"", "").TrimEnd(new char[] { });
                        personenkonto.BEZEICHNUNG2 = ele[17].Replace("\"", "").TrimEnd(new char[] { });
                        personenkonto.BEZEICHNUNG3 = ele[18].Replace("\"", "").TrimEnd(new char[] { });

                        personenkonto.LAND = ele[19].Replace("\"", "").TrimEnd(new char[] { });
                        if (personenkonto.LAND.Length >= 2)
                        {
                            personenkonto.LandIsoCode = personenkonto.LAND.Replace("\"", "");
                        }

                        personenkonto.ORT = ele[20].Replace("\"", "").TrimEnd(new char[] { });
                        personenkonto.STRASSE = ele[21].Replace("\"", "").TrimEnd(new char[] { });

                        personenkonto.VERDICHTKONTO = ele[14].Replace("\"", "");
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                        }

                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        string[] unterkonten = personenkonto.VERDICHTKONTO.Split('.');
                        if (unterkonten.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = unterkonten[0];
                        }

                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }
                        #endregion

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                    }
                    #endregion
                }
                catch (Exception e)
                {
                    // A failing row shows a message with its row number. OK skips the row; any
                    // other answer ends the method without sorting the lists.
                    if (sachkonto.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            // Clearing frees the row data once all rows are handled. The early returns above skip
            // this step.
            sData.Clear();

            // These three accounts are always added to the skip list, whatever the master file
            // contains.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90018")) { kontenrahmen_Alt.dictSkipkonten.Add("90018", 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90085")) { kontenrahmen_Alt.dictSkipkonten.Add("90085", 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("90093")) { kontenrahmen_Alt.dictSkipkonten.Add("90093", 0); }

            try
            {
                // Lists are sorted numerically by the new account number. If a KONTO is not
                // numeric, the error message is shown and the order of that list and the ones
                // after it is left unchanged.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }
        }

        /// <summary>
        /// Imports single bookings from the bookings file. Each row uses column 6 for the account,
        /// 7 for the counter account, 4 and 5 for receipt and booking date, 8 and 9 for receipt
        /// numbers, 13 for the tax value, 14 for the amount, 15 for the text and 16 for the
        /// Soll/Haben flag. Rows for skipped accounts, rejected accounts and zero amounts are
        /// dropped. Every kept row becomes either a carry-forward entry or a movement against the
        /// clearing account, and is appended to ListeBuchung.
        /// </summary>
        void Buchungsdatei(string path, Faktoren faktoren,
        Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are parsed with en-US rules, so "." is the decimal point whatever the
            // machine's culture. Dates are not parsed with this provider.
            CultureInfo provider = CultureInfo.CreateSpecificCulture("en-US");

            var sData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zeile = 0;

            foreach (var ele in sData)
            {
                zeile++;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    #region Allgemeine Daten
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    #endregion

                    #region Konto
                    buchung.AltKonto = ele[6].Replace("\"", string.Empty);

                    // Numeric accounts are normalised as in StammkontenStamm, so "00120" and "120"
                    // name the same account.
                    if (double.TryParse(buchung.AltKonto, out double alt_Konto))
                    {
                        buchung.AltKonto = alt_Konto.ToString();
                    }

                    bool zumSkip = false;
                    if (double.TryParse(buchung.AltKonto, out double kontoNumber4))
                    {
                        // A numeric account is passed to the skip check through Int64 so that it
                        // matches the plain-number keys in dictSkipkonten, e.g. the "90018"
                        // entries added in StammkontenStamm.
                        zumSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        zumSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    // A skipped row leaves no trace in any list, unlike the rejected accounts
                    // below.
                    if (zumSkip)
                    {
                        continue;
                    }

                    // Ermitteln_Konto converts the old account with the given plan and can fill
                    // unterkonto and set Abgelehnt. Its result is stored as text.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        // Rejected accounts go to Liste_Hinweis_Konten_Buchungen, reached through
                        // the type, and the row goes no further.
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }
                    #endregion

                    #region Gegenkonto
                    // BU_FREIESFELD1 keeps the raw counter account and BU_FREIESFELD2 its
                    // converted form. The converted form decides below whether the row is a
                    // carry-forward.
                    buchung.AltGegenkonto = ele[7].Replace("\"", string.Empty);
                    buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                    var s = buchung.AltGegenkonto.Length;
                    var sz = faktoren.Alt_Skr_Laenge_Sachkonten;

                    buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);

                    #endregion

                    #region Belegdaten
                    // Dates come with "-" separators and are rewritten with "." before
                    // DateTime.Parse. Parsing therefore follows the current culture.
                    buchung.BUCHUNGSDATUMTAG = ele[5].Replace("\"", string.Empty).Replace("-", ".");
                    // The business-year month is derived from Wj_Beginn and the rewritten booking
                    // date. Calendar month and year come from parsing that same text.
                    buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    buchung.BELEGNR = ele[8].Replace("\"", string.Empty);
                    buchung.BELEGNR2 = ele[9].Replace("\"", string.Empty);
                    // The receipt date gets the same '-' to '.' rewrite but is stored as text
                    // without parsing.
                    buchung.BELEGDATUM = ele[4].Replace("\"", string.Empty).Replace("-", ".");
                    buchung.BU_FREIESFELD3 = ele[13].Replace("\"", string.Empty).TrimEnd(new char[] { });
                    // A tax value of "0,00" is treated as having no tax value.
                    if (buchung.BU_FREIESFELD3.Equals("0,00"))
                    {
                        buchung.BU_FREIESFELD3 = string.Empty;
                    }

                    buchung.BUCHUNGSTEXT = ele[15].Replace("\"", string.Empty);
                    var betrag = ele[14].Replace("\"", string.Empty);

                    // A minus anywhere in the amount makes it a Haben value: the sign is stripped,
                    // the number parsed with en-US rules ("." as decimal point) and then negated,
                    // e.g. "-12.50" gives -12.5 and BetragHaben -12.5.
                    if (betrag.Contains("-"))
                    {
                        buchung.BETRAG = Convert.ToDouble(betrag.Replace("-", string.Empty), provider) * -1;
                        buchung.BetragHaben = buchung.BETRAG;
                    }
                    else
                    {
                        // Without a minus, the value is a Soll amount.
                        buchung.BETRAG = Convert.ToDouble(betrag, provider);
                        buchung.BetragSoll = buchung.BETRAG;
                    }

                    // Rows whose amount parses to zero are dropped before the Haben flag is
                    // applied and before any carry-forward handling.
                    if (buchung.BETRAG == 0.0)
                    {
                        continue;
                    }

                    #endregion

                    buchung.BetragVorzeichen = ele[16].Replace("\"", string.Empty);

                    // The Soll/Haben flag in column 16 negates the amount again. A negative amount
                    // that is also flagged "h" therefore ends up positive.
                    if (buchung.BetragVorzeichen.ToLower() == "h")
                    {
                        buchung.BETRAG *= -1;
                    }

                    #region Saldo Letztes Wj ermitteln

                    // A booking whose converted counter account equals the new Sachkonten
                    // carry-forward account becomes a carry-forward entry (BUCHUNGSSL "7"). Its
                    // counter account is then chosen by where KONTO falls: the Debitor range, else
                    // the Kreditor range, else the Sachkonten carry-forward account itself.
                    if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        // KONTO is parsed as Int64 here, so a non-numeric account throws into the
                        // row catch. Example: KONTO 10500 with Debitoren from 10000 to 69999 gets
                        // Neu_Skr_Sv_Deb.
                        if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

                        // Carry-forward entries keep their value only in BetragSaldovortrag and
                        // BETRAG. The Soll and Haben fields are reset to zero below, so they never
                        // count as movements.
                        buchung.BUCHUNGSSL = "7";

                        buchung.BetragSoll = 0.0;
                        buchung.BetragHaben = 0.0;
                    }
                    else if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Deb.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        buchung.BUCHUNGSSL = "7";

                        buchung.BetragSoll = 0.0;
                        buchung.BetragHaben = 0.0;
                    }
                    else if (buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Kred.ToString())
                    {
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        buchung.BUCHUNGSSL = "7";

                        buchung.BetragSoll = 0.0;
                        buchung.BetragHaben = 0.0;
                    }
                    else
                    {
                        // Every booking that is not a carry-forward is posted against the clearing
                        // account with level "4". BU_FREIESFELD1 and BU_FREIESFELD2 keep the
                        // original counter account and its converted form.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    #endregion

                    // Carry-forward rows and movement rows end up in the same ListeBuchung.
                    // BUCHUNGSSL "7" or "4" tells them apart.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    // For a failing row, ErrorResult gets the exception and the row number. "OK"
                    // skips the row, and any other answer ends the method while the rows already
                    // added stay in ListeBuchung.
                    if (buchung.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            sData.Clear();

        }

        /// <summary>
        /// Derives bookings from the trial balance instead of from single bookings. Each account
        /// row gives up to three entries: an opening-balance booking against a carry-forward
        /// account, plus one Soll total and one Haben total against the clearing account. The
        /// columns used are 0 for the account, 2 for the opening amount, 3 for its S/H sign, 8 for
        /// the Soll total and 9 for the Haben total.
        /// </summary>
        void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var sData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // The first line of the trial balance is a header and is skipped. Because of that,
            // zeile counts data rows, not file lines.
            var sData2 = sData.Skip(1);
            int zeile = 0;

            foreach (var ele in sData2)
            {
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // kostenbereich is never changed, so every entry created here gets BUCHUNGSKREIS
                // 0.
                int kostenbereich = 0;
                string altKontoCopy = string.Empty;
                string neuKontoCopy = string.Empty;
                string altUkontoCopy = string.Empty;
                zeile++;
                try
                {
                    // Rows with an empty first column carry no account and are skipped.
                    if (string.IsNullOrEmpty(ele[0].Replace("\"", ""))) { continue; }

                    #region Konto
                    buchung.AltKonto = ele[0].Replace("\"", string.Empty);

                    if (double.TryParse(buchung.AltKonto, out double alt_Konto))
                    {
                        buchung.AltKonto = alt_Konto.ToString();
                    }

                    bool zumSkip = false;
                    // The skip check works as in Buchungsdatei, on the normalised number.
                    if (double.TryParse(buchung.AltKonto, out double kontoNumber))
                    {
                        zumSkip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                    }
                    else
                    {
                        zumSkip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (zumSkip)
                    {
                        continue;
                    }

                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // Account, new account and sub-account are copied here because each booking
                    // created below replaces the Buchung object. Without the copies the conversion
                    // results would be lost.
                    altKontoCopy = buchung.AltKonto;
                    neuKontoCopy = buchung.KONTO;
                    altUkontoCopy = buchung.UKONTO_KONTO;

                    // Rows for the carry-forward accounts themselves are skipped, so the
                    // carry-forward would not be booked against itself.
                    if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString()
                        || buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString()
                        || buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        continue;
                    }
                    #endregion

                    saldo.VorzeichenEB = ele[3].Replace("\"", "");
                    if (saldo.VorzeichenEB.ToLower() == "s")
                    {
                        saldo.EbSoll = Convert.ToDouble(ele[2].Replace("\"", ""));
                    }
                    else if (saldo.VorzeichenEB.ToLower() == "h")
                    {
                        saldo.EbHaben = Convert.ToDouble(ele[2].Replace("\"", ""));
                    }

                    // The opening balance is rounded to cents, so a tiny floating-point remainder
                    // does not create an opening booking.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                    if (saldo.EbSaldo != 0)
                    {
                        #region Create Saldo
                        // Each entry gets a fresh Buchung, and the converted numbers come back
                        // from the copies taken above. If a later step throws, the catch reports
                        // through this newest object.
                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        #region Allgemeine Daten
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion
                        #region Belegkreis
                        buchung.BUCHUNGSKREIS = kostenbereich;
                        #endregion

                        #region Buchungslevel
                        buchung.BUCHUNGSSL = "7";
                        #endregion

                        buchung.AltKonto = altKontoCopy;
                        buchung.KONTO = neuKontoCopy;
                        buchung.UKONTO_KONTO = altUkontoCopy;

                        #region Gegenkonto

                        #region hmzgk

                        // The counter account for the opening balance is chosen by the size of the
                        // old number after scaling. An account within the new Sachkonten range
                        // gets the Sachkonten carry-forward account. Otherwise it gets the Debitor
                        // carry-forward account if it lies in the Debitor range, and the Kreditor
                        // one in every other case.
                        if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else
                        {
                            // Example: AltKonto 12000 with Multiplikator_Sachkonten 10 gives
                            // 120000. If that exceeds Neu_Skr_Bis_Sachkonten, 12000 times the
                            // person-account multiplier is tested against the Debitor range, and a
                            // miss sends the entry to the Kreditor carry-forward account. A
                            // non-numeric AltKonto throws into the row catch.
                            if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten
                                                            >= faktoren.Neu_Skr_Von_Debitoren
                                && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten
                                    <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }
                        }
                        #endregion
                        #endregion

                        #region ebwert, monatwert
                        buchung.BETRAG = saldo.EbSaldo;
                        // Opening balances always go into month 1 of the business year. BELEGNR
                        // below combines account and month, e.g. account 1200 gives "1200_1".
                        buchung.WjMonat = 1;
                        #endregion

                        #region Belegdaten

                        // BuchungsMonat gives a date for the business-year month. That date is
                        // written as the current culture's short date and parsed back with the
                        // same culture to get calendar month and year.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        // The fixed texts tell opening entries ("EB-Vortrag") apart from total
                        // entries ("Monatsvortrag").
                        buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        #endregion
                        #endregion
                    }

                    // The Soll total is booked whenever it is non-zero, independently of the
                    // opening balance and the Haben total.
                    saldo.JvkzSoll = Convert.ToDouble(ele[8].Replace("\"", ""));
                    if (saldo.JvkzSoll != 0)
                    {
                        #region Create Saldo

                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        #region Allgemeine Daten
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion
                        #region Belegkreis
                        buchung.BUCHUNGSKREIS = kostenbereich;
                        #endregion

                        #region Buchungslevel
                        buchung.BUCHUNGSSL = "4";
                        #endregion

                        buchung.AltKonto = altKontoCopy;
                        buchung.KONTO = neuKontoCopy;
                        buchung.UKONTO_KONTO = altUkontoCopy;

                        #region Gegenkonto

                        // Soll and Haben totals are posted against the clearing account with level
                        // "4", like ordinary bookings in Buchungsdatei.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        #endregion

                        #region betrag, monatwert
                        // BETRAG takes the Soll total unchanged. The WjMonat passed to
                        // Saldo_LetzterMonat_WjMonat next is the one of the fresh Buchung, not a
                        // value from this row.
                        buchung.BETRAG = saldo.JvkzSoll;
                        // The yearly totals are booked into the month computed by
                        // Saldo_LetzterMonat_WjMonat, not one booking per month.
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        #endregion

                        #region Belegdaten

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // Example: account 1200 booked into month 12 gives BELEGNR "1200_12".
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        #endregion
                        #endregion
                    }

                    // The Haben total in column 9 is handled like the Soll total but stored with
                    // the opposite sign.
                    saldo.JvkZHaben = Convert.ToDouble(ele[9].Replace("\"", ""));
                    if (saldo.JvkZHaben != 0)
                    {
                        #region Create Saldo

                        buchung = new Buchung();
                        unterkonto = new Unterkonto();
                        #region Allgemeine Daten
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion
                        #region Belegkreis
                        buchung.BUCHUNGSKREIS = kostenbereich;
                        #endregion

                        #region Buchungslevel
                        buchung.BUCHUNGSSL = "4";
                        #endregion

                        buchung.AltKonto = altKontoCopy;
                        buchung.KONTO = neuKontoCopy;
                        buchung.UKONTO_KONTO = altUkontoCopy;

                        #region Gegenkonto

                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        #endregion

                        #region betrag, monatwert
                        // The Haben total is stored negated, so Soll movements stay positive and
                        // Haben movements negative in ListeBuchung, as with the sign handling in
                        // Buchungsdatei.
                        buchung.BETRAG = saldo.JvkZHaben * -1;
                        buchung.WjMonat = saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                        #endregion

                        #region Belegdaten

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                        buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        #endregion
                        #endregion
                    }
                }
                catch (Exception e)
                {
                    if (buchung.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // sData2 is a deferred Skip over sData, so this Clear must stay after the loop.
            // Clearing earlier would leave nothing to enumerate.
            sData.Clear();

        }

        /// <summary>
        /// Builds one Saldo per trial-balance row for ListeSaldenSachkonten, holding the opening
        /// balance, year movement, last-month values and end balance. Each Saldo is dated at the
        /// business-year end and set against the clearing account. The header line is skipped as in
        /// Buchungen_Saldenliste. Unlike the booking readers, this method makes no skip-list check,
        /// so collective and carry-forward accounts appear here too.
        /// </summary>
        void Saldenliste(string path, Faktoren faktoren,
                Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var sData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            var sData2 = sData.Skip(1);
            int zeile = 0;

            foreach (var ele in sData2)
            {
                Saldo saldo = new Saldo();
                zeile++;
                try
                {
                    #region Allgemeine Daten
                    // Every stored Saldo is dated at Wj_Ende, has BuKr 0 and has the clearing
                    // account as its counter account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.BuKr = 0;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                    #endregion

                    // Rows with an empty first column carry no account and are skipped.
                    if (string.IsNullOrEmpty(ele[0].Replace("\"", "")))
                    {
                        continue;
                    }

                    saldo.AltKonto = ele[0].Replace("\"", "");

                    // Only numeric accounts are mapped to the new plan and extended. For a
                    // non-numeric account KONTO stays unset, and the final sort by
                    // Convert.ToInt64(KONTO) relies on every row having a numeric KONTO.
                    if (double.TryParse(saldo.AltKonto, out double alt_Konto))
                    {
                        saldo.AltKonto = alt_Konto.ToString();

                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        // A sub-account part after '.' is dropped before the number is extended,
                        // so "1200.3" keeps "1200".
                        string[] kontenEle = saldo.KONTO.Split('.');
                        if (kontenEle.Length > 1)
                        {
                            saldo.KONTO = kontenEle[0];
                        }

                        // NEU_KontoNummernErweiternKonto receives the new main account as Int64
                        // together with the normalised old account.
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }

                    saldo.BEZEICHNUNG = ele[1].Replace("\"", "");

                    // The opening balance works as in Buchungen_Saldenliste: the S/H sign in
                    // column 3 decides the side, and any other sign leaves EbSaldo at 0.
                    saldo.VorzeichenEB = ele[3].Replace("\"", "");
                    if (saldo.VorzeichenEB.ToLower() == "s")
                    {
                        saldo.EbSoll = Convert.ToDouble(ele[2].Replace("\"", ""));
                    }
                    else if (saldo.VorzeichenEB.ToLower() == "h")
                    {
                        saldo.EbHaben = Convert.ToDouble(ele[2].Replace("\"", ""));
                    }
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    saldo.JvkzSoll = Convert.ToDouble(ele[8].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(ele[9].Replace("\"", ""));
                    // Example: JvkzSoll 1500.00 and JvkZHaben 400.25 give a JahrBewegung of
                    // 1099.75. With an EbSaldo of 200.00 the EndSaldo is 1299.75.
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);

                    // SaldoLetzterMonat works from the raw Soll and Haben totals, not from
                    // JahrBewegung.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    // Rows are appended in file order, and the sort after the loop reorders them.
                    thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                }
                catch (Exception e)
                {
                    if (saldo.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        // Ending here skips both the Clear and the sort below, so the list stays
                        // in file order.
                        return;
                    }
                }
            }

            sData.Clear();

            // The sort is not wrapped in a try block, unlike in StammkontenStamm. A KONTO that
            // Convert.ToInt64 cannot read throws out of this method.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
