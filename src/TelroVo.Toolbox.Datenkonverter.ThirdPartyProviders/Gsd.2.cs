/*
 * Detects whether a folder holds this provider's export: a booking CSV whose name starts with "2",
 * Sachkonten-, Debitoren- and Kreditorenstamm CSVs, and an index.xml. It builds the client master
 * record from those files and then reads accounts and bookings into a ThirdPartyProvidersImport.
 * CanConvert decides by file names alone. MandantenstammAusWirtschaftsjahr reads index.xml for
 * name and address, scans the account master for key accounts to set chart type and number
 * lengths, and measures personal account numbers. DatenEinlesen picks one file per kind and runs
 * Sachkonten, Debitoren, Kreditoren and Buchungen in that order, with every CSV read going through
 * the encoding property.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System;

using System.Xml;
using System.Data;
using System.Text;
using System.Windows.Forms;

using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Holds no private fields, and the only state its methods read is the encoding property, so
    /// results depend on the arguments, that property and the files on disk.
    /// </summary>
    class Gsd : IThirdPartyProvider
    {
        #region NameDerKlasse
        /// <summary>
        /// Fixed label reported through the interface; the same name appears in the
        /// Buchungen_Einzeln_BSL4 call that ends Buchungen.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        #endregion

        #region Design

        /// <summary>
        /// Plain auto-properties whose values are set from outside; the class attaches no logic to
        /// them.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Constant answers to the interface: controlling and tax-key management are not offered
        /// for this provider.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Each module has an Enabled/Checked pair; fixed assets come back neither enabled nor
        /// checked.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }


        /// <summary>
        /// Bookings, debtors, general ledger, creditors and accounts are enabled and pre-checked;
        /// DatenEinlesen still reads the booking, debtor, creditor and account files only when the
        /// matching faktoren.Chk_ flag is true.
        /// </summary>
        public bool chk_Buchungen_Enabled {get{ return true;}}
        public bool chk_Buchungen_Checked { get { return true;} }


        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }


        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }


        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client module is the one pair here that is checked but not enabled.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }


        /// <summary>
        /// Open-item and balance lists are neither enabled nor checked.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }


        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }


        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }


        public bool Dokumente_Aufbereiten { get { return false;} }


        public bool FreieFelder { get { return false; } }


        /// <summary>
        /// Among the single settings from Dokumente_Aufbereiten down to the prefix group, only
        /// skipKonten_Standard returns true.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }


        /// <summary>
        /// Prefix handling is switched off throughout: every prefix flag is false and both prefix
        /// values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false;} }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false;} }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false;} }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false;} }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false;} }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// With no ToString override in this class this yields the full type name,
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Gsd; the code here takes
        /// Split('.').Last() to get "Gsd" for Error_AnzahlJahre_Result and ms.Provider.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Returns true only when the names cover all five kinds. Each name is lowercased and only
        /// the file name, not its folder, is tested, so one file may count for several kinds.
        /// Example: "2023.csv", "Sachkontenstamm.csv", "Debitorenstamm.csv", "Kreditorenstamm.csv"
        /// and "index.xml" give true; the same set without index.xml, or an empty list, gives
        /// false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // A file name starting with "2" stands for the booking file; DatenEinlesen uses the
            // same prefix to pick the booking CSV.
            string START_SACHKONTO = "2";

            string sachkonten = "sachkontenstamm";
            string debitoren = "debitorenstamm";
            string kreditoren = "kreditorenstamm";
            string index = "index.xml";

            bool check_sachkonten = false;
      
            bool istSachkontenStamm = false;
            bool istDebitorenStamm = false;
            bool istKreditorenStamm = false;
            bool istIndex = false;

            foreach (string datei in FremdanbieterInfos)
            {
                // new FileInfo throws for an empty path string, so such an entry ends the check
                // with an exception rather than false.
                FileInfo fileInfo = new FileInfo(datei);

                if (fileInfo.Name.ToLower().StartsWith(START_SACHKONTO))
                    check_sachkonten = true;

                if (fileInfo.Name.ToLower().Contains(sachkonten))
                    istSachkontenStamm = true;

                if (fileInfo.Name.ToLower().Contains(debitoren))
                    istDebitorenStamm = true;

                if (fileInfo.Name.ToLower().Contains(kreditoren))
                    istKreditorenStamm = true;

                if (fileInfo.Name.ToLower().Contains(index))
                    istIndex = true;

            }
            // All five flags must be set; the order of the files in the list does not matter.
            if (check_sachkonten && istSachkontenStamm && istDebitorenStamm && istKreditorenStamm && istIndex)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Builds a new one-element list on each call; SetControls compares the provider name
        /// against its entries.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> li = new List<string>();
            li.Add("GSD");

            return li;
        }
        public bool SetControls(string ProviderName)
        {
            bool set = false;
            EmbeddedProvider();
            // String equality here is ordinal and case-sensitive, so only exactly "GSD" makes the
            // result true; "gsd" or null give false.
            foreach (string li in EmbeddedProvider())
            {
                if (li == ProviderName)
                {
                    set = true;
                    break;
                }
            }
            return set;
        }

        /// <summary>
        /// Every return hands back a list with exactly one Mandantenstamm. Early exits blank
        /// Mandantennummer: after a failed manual check answered OK, when more than one account
        /// master file exists, or when ms.Result is false after Personen_Laengen. Otherwise the
        /// record carries name, address, source folder, chart type and account lengths as far as
        /// they could be read, and any dtb_mandant2.csv paths are passed on last.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> ls_mandantenstamm = new List<Mandantenstamm>();

            FileInfo fileInfo;

            Mandantenstamm ms = new Mandantenstamm();

            // Only the value "manuell" runs the manual provider check, which sets ms.Result; any
            // other detection mode accepts the folder without checking.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, ms);
            else
                ms.Result = true;

            if (ms.Result == false)
            {
                // If the failed check is answered with anything other than "OK", the method does
                // not return here: ms.Result stays false, the reading block is skipped and
                // execution goes on to the length markers and the dtb_mandant2.csv lookup.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    ms.Mandantennummer = string.Empty;
                    ls_mandantenstamm.Add(ms);
                    return ls_mandantenstamm;
                }
            }

            if (ms.Result)
            {
                List<string> dir_jahre = new List<string>();
                // The search covers all subfolders, so each folder holding its own account master
                // adds one entry.
                dir_jahre = System.IO.Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // Example: two subfolders each holding Sachkontenstamm.csv give Count 2, so
                // Error_AnzahlJahre_Result gets 2 and "Gsd", and ms comes back with Result false
                // and an empty number.
                if (dir_jahre.Count > 1)
                {
                    #region Hinweis
                    string Result = ms.Error_AnzahlJahre_Result(dir_jahre.Count, NameDerKlasse.Split('.').Last()).ToString();
                    dir_jahre.Clear();
                    ms.Mandantennummer = string.Empty;
                    ms.Result = false;
                    ls_mandantenstamm.Add(ms);
                    return ls_mandantenstamm;
                    #endregion
                }

                #region Mandantennummer und Mandantenname

                try
                {
                    //Info Datei
                    foreach (string person in System.IO.Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        fileInfo = new FileInfo(person);
                        string Ordner = fileInfo.Directory.Name;

                        List<string> ContainerSHUB = new List<string>();

                        XmlDocument doc = new XmlDocument();
                        doc.Load(fileInfo.FullName);

                        // Each DataSupplier element contributes its inner XML with every slash
                        // removed, so closing tags turn into copies of the opening tags and serve
                        // as split points below; slashes inside the values are lost as well.
                        XmlNodeList ndlst = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < ndlst.Count; i++)
                        {
                            ContainerSHUB.Add(ndlst[i].InnerXml.Replace(@"/", ""));
                        }

                        //Inhalt der Info Datei ausfiltern
                        for (int i = 0; i < ContainerSHUB.Count; i++)
                        {
                            string[] wort1 = { "<Name>", "<Location>", "<Comment>" };
                            // Example: "<Name>A &amp; B<Name><Location>12345
                            // Town<Location><Comment>x<Comment>" splits into "", "A &amp; B", "",
                            // "12345 Town", "", "x", "", so index 1 is the name and index 3 the
                            // location; this relies on Name coming before Location. The escaped
                            // ampersand then becomes "und", giving "A und B".
                            string[] wort = ContainerSHUB[i].Split(wort1, StringSplitOptions.None);

                            ms.Name1 = wort[1].Replace("&amp;", "und");
                            ms.Kurzbezeichnung = ms.Name1;

                            // The location is split at spaces: "12345 Town" gives Plz "12345" and
                            // Ort "Town". A location without a space makes plzort[1] throw into
                            // the catch below.
                            string[] plzort = wort[3].Split(' ');
                            ms.Plz = plzort[0];
                            ms.Ort = plzort[1];

                            // The record points at the folder holding index.xml, and Provider gets
                            // the short class name "Gsd".
                            ms.PathOriginalFibu = fileInfo.DirectoryName;
                            ms.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion

                #region Weitere Einstellungen
                try
                {
                    // In the account master, column 1 holds the description that is matched and
                    // column 0 the account number that is taken.
                    int posFeld = 1;
                    int posKonto = 0;

                    string Sachkonten_Bank = string.Empty;
                    string Sachkonten_Gd = string.Empty;
                    string Sachkonten_Debitoren = string.Empty;
                    string Sachkonten_Geldtransit = string.Empty;
                    string Sachkonten_Kasse = string.Empty;
                    string Sachkonten_EDV = string.Empty;
                    string Sachkonten_SV = string.Empty;
                    string Sachkonten_Kred = string.Empty;

                    //Datenübernahme aus den Stammdaten
                    List<string> Dateipfad_Sachkonten_Stamm = new List<string>();
                    List<string> Datei_Content_Sachkonten = new List<string>();

                    List<string> Dateipfad_Debitorenstamm = new List<string>();
                    List<string> Datei_Content_Debitoren = new List<string>();
                    List<string> Dateipfad_Kreditorenstamm = new List<string>();
                    List<string> Datei_Content_Kreditoren = new List<string>();
       
                    //Datenübernahme aus den Stammdaten
                    List<int> SachkontenLaenge = new List<int>();
                    List<int> PersonenkontenLaenge = new List<int>();
                    List<int> PersonenkontenLaenge_chk = new List<int>();

                    // By this point at most one file can match, because larger counts returned
                    // early above, so index 0 is the file.
                    Dateipfad_Sachkonten_Stamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "sachkontenstamm*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (Dateipfad_Sachkonten_Stamm.Count > 0)
                    {
                        // The whole file is read into memory with the encoding property.
                        Datei_Content_Sachkonten = File.ReadAllLines(Dateipfad_Sachkonten_Stamm[0], encoding).ToList();

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            // Each of these loops takes the first row whose description, quotes
                            // stripped and lowercased, starts with its prefix, and then stops; no
                            // match leaves the variable empty. Example: the row "01200";"Bank 1"
                            // gives Sachkonten_Bank "1200". A row with fewer than two fields makes
                            // ElementAt throw, which ends the whole scan.
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Sachkonten_Bank = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                // Going through Int64 removes leading zeros, so "01200" gives
                                // "1200"; a non-numeric number throws and the catch below
                                // shows it and skips the whole rest of detection.
                                Sachkonten_Bank = Convert.ToString(Convert.ToInt64(Sachkonten_Bank));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            // The transit-items account is not passed to SkrParameter; it only
                            // decides the chart type and the account length below.
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("durchlaufende posten"))
                            {
                                Sachkonten_Gd = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_Gd = Convert.ToString(Convert.ToInt64(Sachkonten_Gd));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Sachkonten_Debitoren = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_Debitoren = Convert.ToString(Convert.ToInt64(Sachkonten_Debitoren));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Sachkonten_Geldtransit = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_Geldtransit = Convert.ToString(Convert.ToInt64(Sachkonten_Geldtransit));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Sachkonten_Kasse = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_Kasse = Convert.ToString(Convert.ToInt64(Sachkonten_Kasse));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                Sachkonten_EDV = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_EDV = Convert.ToString(Convert.ToInt64(Sachkonten_EDV));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("saldovortrag"))
                            {
                                Sachkonten_SV = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_SV = Convert.ToString(Convert.ToInt64(Sachkonten_SV));
                                break;
                            }
                        }

                        for (int i = 0; i < Datei_Content_Sachkonten.Count; i++)
                        {
                            if (Datei_Content_Sachkonten[i].Split(';').ElementAt(posFeld).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                Sachkonten_Kred = Datei_Content_Sachkonten[i].Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                                Sachkonten_Kred = Convert.ToString(Convert.ToInt64(Sachkonten_Kred));
                                break;
                            }
                        }

                        // Passes the seven other numbers found; any that were not found arrive as
                        // empty strings.
                        ms.SkrParameter(ms, Sachkonten_Bank, Sachkonten_Debitoren, Sachkonten_Geldtransit, Sachkonten_Kasse, Sachkonten_EDV, Sachkonten_SV, Sachkonten_Kred);

                        // The chart follows from the transit-items number: one containing "1370"
                        // sets SKR "4", one containing "1590" sets "3", and with neither SKR keeps
                        // its earlier value. The test is a substring match, so "13700" also counts
                        // as containing "1370".
                        if (Sachkonten_Gd.Contains("1370"))
                            ms.SKR = "4";
                        if (Sachkonten_Gd.Contains("1590"))
                            ms.SKR = "3";

                        // At most one length is collected, so the maximum is just the length of
                        // the transit-items number: "1370" gives LaengeSachkonten "4" and SkrArt
                        // "ermittelt"; an empty number leaves both unset.
                        SachkontenLaenge = new List<int>();

                        if (!string.IsNullOrEmpty(Sachkonten_Gd))
                        {
                            SachkontenLaenge.Add(Sachkonten_Gd.Length);
                        }

                        if (SachkontenLaenge.Count > 0)
                        {
                            int max = SachkontenLaenge.Max<int>();
                            ms.LaengeSachkonten = max.ToString();
                            ms.SkrArt = "ermittelt";
                            SachkontenLaenge.Clear();
                        }
                    }

                    // Each debtor number is normalised through double when it parses, so "010001"
                    // counts as length 5; a value that does not parse keeps its own length. Both
                    // length lists get the same value.
                    Dateipfad_Debitorenstamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "debitorenstamm*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

      
                    if (Dateipfad_Debitorenstamm.Count > 0)
                    {
                        Datei_Content_Debitoren = File.ReadAllLines(Dateipfad_Debitorenstamm[0], encoding).ToList();

                        foreach (var Datensatz in Datei_Content_Debitoren)
                        {
                            string t = Datensatz.Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                            double K;
                            if (double.TryParse(t, out K))
                            {
                                t = K.ToString();
                            }

                            PersonenkontenLaenge_chk.Add(t.Length);
                            PersonenkontenLaenge.Add(t.Length);
                        }

                    }

                   
                    // Creditor lengths are appended to the same two lists, so Personen_Laengen
                    // judges debtors and creditors together.
                    Dateipfad_Kreditorenstamm = System.IO.Directory.EnumerateFiles(PathZeitraum, "kreditorenstamm*.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (Dateipfad_Kreditorenstamm.Count > 0)
                    {
                        Datei_Content_Kreditoren = File.ReadAllLines(Dateipfad_Kreditorenstamm[0], encoding).ToList();
                        foreach (var Datensatz in Datei_Content_Kreditoren)
                        {
                            string t = Datensatz.Split(';').ElementAt(posKonto).Replace("\"", string.Empty);
                            double K;
                            if (double.TryParse(t, out K))
                            {
                                t = K.ToString();
                            }

                            PersonenkontenLaenge_chk.Add(t.Length);
                            PersonenkontenLaenge.Add(t.Length);
                        }
                    }

                    // SachkontenLaenge is empty here on every path, since the one collected length
                    // was stored in ms.LaengeSachkonten and the list cleared above. If ms.Result
                    // is false after this call, the record is returned with an empty number and
                    // the remaining steps are skipped.
                    ms.Personen_Laengen(ms, PersonenkontenLaenge, SachkontenLaenge, PersonenkontenLaenge_chk);
                    if (!ms.Result)
                    {
                        ms.Mandantennummer = string.Empty;
                        ls_mandantenstamm.Add(ms);
                        return ls_mandantenstamm;
                    }

                    PersonenkontenLaenge_chk.Clear();
                    SachkontenLaenge.Clear();
                    PersonenkontenLaenge.Clear();
                    Dateipfad_Kreditorenstamm.Clear();
                    Datei_Content_Kreditoren.Clear();
                    Dateipfad_Debitorenstamm.Clear();
                    Datei_Content_Debitoren.Clear();
                    Dateipfad_Sachkonten_Stamm.Clear();
                    Datei_Content_Sachkonten.Clear();
                }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion
            }

            #region LaengeKonten


            // Marks each length as determined only if one was set, by whichever call above set it.
            if (!string.IsNullOrEmpty(ms.LaengeSachkonten))
            {
                ms.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!string.IsNullOrEmpty(ms.LaengePersonenkonten))
            {
                ms.Art_Laenge_Personenkonten = "ermittelt";
            }
            #endregion

            List<string> ListeFormatTest;

            // Looks for dtb_mandant2.csv by exact name in all subfolders; when found, the paths go
            // to MandantenstammGespeichert after all detection, as the last call that receives ms.
            ListeFormatTest = System.IO.Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

            if (ListeFormatTest.Count > 0)
            {
                ms.MandantenstammGespeichert(ms, ListeFormatTest);
            }

            // Normal end: the one record is added whether or not the reading blocks failed.
            ls_mandantenstamm.Add(ms);
            return ls_mandantenstamm;
        }

        /// <summary>
        /// Picks the source files under faktoren.Path_Import by name and imports each kind only if
        /// its Chk_ flag is set, in the fixed order accounts, debtors, creditors, bookings. The
        /// name tests form one else-if chain checked in that order, so "2023_sachkontenstamm.csv"
        /// counts as accounts, not bookings. With several matching files of one kind, the last one
        /// enumerated wins, since each match overwrites the path.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren,
                                                   Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {

            FileInfo fileinfo;

            string sachkontenPfad = string.Empty;
            string debitorenPfad = string.Empty;
            string kreditorenPfad = string.Empty;
            string buchungenPfad = string.Empty;

            foreach (string file in System.IO.Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                fileinfo = new FileInfo(file);

                string fileName = fileinfo.Name.ToLower();

                if (fileName.Contains("sachkontenstamm"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        sachkontenPfad = fileinfo.FullName;
                    }
                }
                else if (fileName.Contains("debitorenstamm"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        debitorenPfad = fileinfo.FullName;
                    }
                }

                else if (fileName.Contains("kreditorenstamm"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        kreditorenPfad = fileinfo.FullName;
                    }
                }
                else if (fileName.StartsWith("2"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungenPfad = fileinfo.FullName;
                    }
                }
            }

            // An empty path means no matching file was found or that kind was not selected, and
            // that reader is skipped.
            if (!string.IsNullOrEmpty(sachkontenPfad))
            {
                Sachkonten(sachkontenPfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(debitorenPfad))
            {
                Debitoren(debitorenPfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(kreditorenPfad))
            {
                Kreditoren(kreditorenPfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(buchungenPfad))
            {
                Buchungen(buchungenPfad, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads one debtor per row into thirdPartyProvidersImport.ListeStammDebitoren and sorts
        /// that list by account number. _Feld is the 1-based row counter handed to ErrorResult. A
        /// row is dropped silently, logged on a hint list, added, or it stops the whole file; a
        /// stop returns before the sort.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhalt = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int _Feld = 0;

            foreach (string[] feld in inhalt)
            {
                _Feld++;
                Personenkonto Stammdaten = new Personenkonto();

                try
                {
                    Stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // "010001" becomes "10001" through the double round-trip, so the old account
                    // has no leading zeros before conversion.
                    Stammdaten.AltKonto = feld[0].Replace("\"", "");
                    double y;
                    if (double.TryParse(Stammdaten.AltKonto, out y))
                    {
                        Stammdaten.AltKonto = y.ToString();
                    }


                    // The old chart maps the account, and a non-numeric result is rejected.
                    // Without a chart change the row is flagged Abgelehnt and logged on
                    // ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten, which belongs
                    // to the type, not to the passed instance; with a chart change the row is
                    // dropped without a trace.
                    Stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Stammdaten.AltKonto, faktoren.KrWechselAktiv);
                    double s;
                    if (!double.TryParse(Stammdaten.KONTO, out s))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stammdaten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stammdaten);
                            continue;
                        }

                        // Reached only when KrWechselAktiv is true, so every non-numeric account
                        // leaves the row here.
                        if (faktoren.KrWechselAktiv)
                            continue;
                    }
                    
                    // Example: account "10001" with multiplier 10 becomes "100010". A numeric but
                    // non-integer result such as "100.5" passes the double test but makes
                    // Convert.ToInt64 throw, which lands in the catch.
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Stammdaten.KONTO = Convert.ToString(Convert.ToInt64(Stammdaten.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    // The final number must lie within Neu_Skr_Von_Debitoren to
                    // Neu_Skr_Bis_Debitoren inclusive. Outside it, the Error_Multiplizieren answer
                    // decides: OK logs the row and moves on, anything else ends the whole debtor
                    // import and leaves the rows already added unsorted.
                    if (Convert.ToInt64(Stammdaten.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Stammdaten.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        if (Stammdaten.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stammdaten);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // Fields come from fixed column positions of the debtor export. The highest
                    // index read is 102, so a row with fewer than 103 fields throws
                    // IndexOutOfRangeException and goes to ErrorResult.
                    Stammdaten.USTID = feld[2].Replace("\"", "");
                    Stammdaten.KURZBEZ = feld[70].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG = feld[1].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG2 = feld[73].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG3 = feld[74].Replace("\"", "");
                    Stammdaten.ANREDE = feld[7].Replace("\"", "");

                    Stammdaten.STRASSE = feld[100].Replace("\"", "");

                    // A two-letter country code is also kept as LandIsoCode, and "DE" is shortened
                    // to "D" in LAND only; "AT" stays "AT" in both.
                    Stammdaten.LAND = feld[53].Replace("\"", "");
                    if (feld[53].Replace("\"", "").Length == 2)
                    {
                        Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D");
                        Stammdaten.LandIsoCode = feld[53].Replace("\"", "");
                    }

                    Stammdaten.PLZ = feld[77].Replace("\"", "");
                    Stammdaten.ORT = feld[76].Replace("\"", "");

                    Stammdaten.PLZPOSTFACH = feld[79].Replace("\"", "");
                    Stammdaten.POSTFACH = feld[80].Replace("\"", "");

                    // The summary account goes through the account-chart converter and loses any
                    // part after a dot ("1400.1" gives "1400"). When not empty it is extended via
                    // VerdichtungskontoErweitern; a non-numeric value makes Convert.ToInt64 throw
                    // into the catch.
                    Stammdaten.VERDICHTKONTO = feld[96].Replace("\"", "");
                    Stammdaten.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Stammdaten.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    string[] Btrnr = Stammdaten.VERDICHTKONTO.Split('.');
                    if (Btrnr.Length > 1)
                    {
                        Stammdaten.VERDICHTKONTO = Btrnr[0];
                    }

                    if (!string.IsNullOrEmpty(Stammdaten.VERDICHTKONTO))
                    {
                        Stammdaten.VerdichtungskontoErweitern(Convert.ToInt64(Stammdaten.VERDICHTKONTO), faktoren);
                    }
                    
                    Stammdaten.STEUERNUMMER = feld[99].Replace("\"", "");

                    Stammdaten.BANKKONTO1 = feld[14].Replace("\"", "");
                    Stammdaten.BANKNAME1 = feld[13].Replace("\"", "");
                    Stammdaten.BLZ1 = feld[15].Replace("\"", "");
                    Stammdaten.SWIFT1 = feld[19].Replace("\"", "");
                    Stammdaten.IBAN1 = feld[40].Replace("\"", "");

                    Stammdaten.EMAIL = feld[27].Replace("\"", "");
                    Stammdaten.TELEFAX = feld[32].Replace("\"", "");
                    Stammdaten.WEBADRESSE = feld[42].Replace("\"", "");
                    Stammdaten.MOBIL = feld[71].Replace("\"", "");
                    Stammdaten.TELEFON1 = feld[101].Replace("\"", "");
                    Stammdaten.TELEFON2 = feld[102].Replace("\"", "");

                    // Only rows that get this far are added to the instance list passed in.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Stammdaten);



                }
                catch (Exception e)
                {
                    // ErrorResult receives the exception and the row counter; "OK" continues with
                    // the next row, and any other answer returns before the sort.
                    if (Stammdaten.ErrorResult(e, _Feld).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            inhalt.Clear();
            // Sorts the whole list, including entries it held before this call, by KONTO as Int64
            // and replaces it with the sorted copy.
            var query4 = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
            thirdPartyProvidersImport.ListeStammDebitoren = query4.ToList<Personenkonto>();
        }

        /// <summary>
        /// Same flow as Debitoren, on the creditor export with its own column positions and the
        /// range Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren; results go to
        /// ListeStammKreditoren.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhalt = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int _Feld = 0;

            foreach (string[] feld in inhalt)
            {
                _Feld++;
                Personenkonto Stammdaten = new Personenkonto();
                try
                {
                    Stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;


                    Stammdaten.AltKonto = feld[0].Replace("\"", "");
                    double y;
                    if (double.TryParse(Stammdaten.AltKonto, out y))
                    {
                        Stammdaten.AltKonto = y.ToString();
                    }

                    Stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Stammdaten.AltKonto, faktoren.KrWechselAktiv);
                    double s;
                    if (!double.TryParse(Stammdaten.KONTO, out s))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stammdaten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stammdaten);
                            continue;
                        }

                        if (faktoren.KrWechselAktiv)
                            continue;
                    }

                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        Stammdaten.KONTO = Convert.ToString(Convert.ToInt64(Stammdaten.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }

                    if (Convert.ToInt64(Stammdaten.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Stammdaten.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                    {
                        if (Stammdaten.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Stammdaten);
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // The highest column read here is 93, so creditor rows need at least 94
                    // fields; shorter rows throw and go to ErrorResult.
                    Stammdaten.KURZBEZ = feld[64].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG = feld[1].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG2 = feld[69].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG3 = feld[70].Replace("\"", "");
                    Stammdaten.ANREDE = feld[6].Replace("\"", "");
                    Stammdaten.STRASSE = feld[92].Replace("\"", "");

                    // Same country handling as for debtors, taken from column 49.
                    Stammdaten.LAND = feld[49].Replace("\"", "");
                    if (feld[49].Replace("\"", "").Length == 2)
                    {
                        Stammdaten.LAND = Stammdaten.LAND.Replace("DE", "D");
                        Stammdaten.LandIsoCode = feld[49].Replace("\"", "");
                    }

                    Stammdaten.PLZ = feld[73].Replace("\"", "");
                    Stammdaten.ORT = feld[71].Replace("\"", "");

                    Stammdaten.USTID = feld[2].Replace("\"", "");

                    Stammdaten.PLZPOSTFACH = feld[74].Replace("\"", "");
                    Stammdaten.POSTFACH = feld[75].Replace("\"", "");

                    // Column 87 holds the summary account, handled as for debtors.
                    Stammdaten.VERDICHTKONTO = feld[87].Replace("\"", "");
                    Stammdaten.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Stammdaten.VERDICHTKONTO, faktoren.KrWechselAktiv);

                    string[] Btrnr = Stammdaten.VERDICHTKONTO.Split('.');
                    if (Btrnr.Length > 1)
                    {
                        Stammdaten.VERDICHTKONTO = Btrnr[0];
                    }

                    if (!string.IsNullOrEmpty(Stammdaten.VERDICHTKONTO))
                    {
                        Stammdaten.VerdichtungskontoErweitern(Convert.ToInt64(Stammdaten.VERDICHTKONTO), faktoren);
                    }
                    
                    Stammdaten.STEUERNUMMER = feld[90].Replace("\"", "");

                    Stammdaten.BANKKONTO1 = feld[11].Replace("\"", "");
                    Stammdaten.BANKNAME1 = feld[10].Replace("\"", "");
                    Stammdaten.BLZ1 = feld[12].Replace("\"", "");
                    Stammdaten.SWIFT1 = feld[17].Replace("\"", "");
                    Stammdaten.IBAN1 = feld[36].Replace("\"", "");

                    Stammdaten.EMAIL = feld[24].Replace("\"", "");
                    Stammdaten.TELEFAX = feld[27].Replace("\"", "");
                    Stammdaten.WEBADRESSE = feld[38].Replace("\"", "");
                    Stammdaten.MOBIL = feld[67].Replace("\"", "");
                    Stammdaten.TELEFON1 = feld[93].Replace("\"", "");
                    Stammdaten.TELEFON2 = feld[84].Replace("\"", "");

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Stammdaten);


                }
                catch (Exception e)
                {
                    if (Stammdaten.ErrorResult(e, _Feld).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            inhalt.Clear();
            // As for debtors, this sort runs only when the loop was not left by a return.
            var query5 = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
            thirdPartyProvidersImport.ListeStammKreditoren = query5.ToList<Personenkonto>();
        }

        /// <summary>
        /// Reads one general-ledger account per row into ListeStammSachkonten. Numbers of the form
        /// main.sub are split into a main account and a sub-account record for
        /// ListeStammUnterkonten. Both lists are sorted by number at the end, unless a dialog
        /// answer ends the loop first.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> inhalt = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int _Feld = 0;

            foreach (string[] feld in inhalt)
            {
                _Feld++;
                Sachkonto Stammdaten = new Sachkonto();
                Unterkonto sbu = new Unterkonto();
                try
                {
                    Stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Stammdaten.AltKonto = feld[0].Replace("\"", "");
                    double y;
                    // Numbers with a dot skip the double round-trip so the part after the dot
                    // survives: "01400" becomes "1400", while "1400.01" stays as it is.
                    if (!Stammdaten.AltKonto.Contains(".") && double.TryParse(Stammdaten.AltKonto, out y))
                    {
                        Stammdaten.AltKonto = y.ToString();
                    }

                    // Same rejection rule as for personal accounts, logged on the type-level list
                    // Liste_Hinweis_Konten_Sachkonten.
                    Stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Stammdaten.AltKonto, faktoren.KrWechselAktiv);
                    double s;
                    if (!double.TryParse(Stammdaten.KONTO, out s))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            Stammdaten.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Stammdaten);
                            continue;
                        }
                        if (faktoren.KrWechselAktiv)
                            continue;
                    }

                    // Column 1 fills both the short and the long description.
                    Stammdaten.KURZBEZ = feld[1].Replace("\"", "");
                    Stammdaten.BEZEICHNUNG = feld[1].Replace("\"", "");

                    // Example: KONTO "1400.01" becomes main account "1400", and the sub-account
                    // "01" is built from client number, fiscal-year start, the description and
                    // "1400"; the main account's descriptions are then cleared. Parts after a
                    // second dot are ignored, and a client number that Convert.ToInt64 cannot read
                    // throws into the catch.
                    string[] Btrnr = Stammdaten.KONTO.Split('.');
                    if (Btrnr.Length > 1)
                    {
                        Stammdaten.KONTO = Btrnr[0];
                        sbu.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Btrnr[1], Stammdaten.BEZEICHNUNG, Btrnr[0]);
                        Stammdaten.KURZBEZ = "";
                        Stammdaten.BEZEICHNUNG = "";
                    }

                   double K;
                   // Number extension runs only for numeric accounts; others are still added
                   // below.
                   if (double.TryParse(Stammdaten.KONTO, out K))
                        Stammdaten.Sachkonto_Nummern_Erweitern(Stammdaten, faktoren);

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Stammdaten);
                    // sbu is new for each row and is added only when its SATZARTUKTO reads "UK".
                    if (sbu.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(sbu);
                    }


                }
                catch (Exception e)
                {
                    if (Stammdaten.ErrorResult(e, _Feld).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            inhalt.Clear();

            // This sort sits outside any try, so a KONTO that Convert.ToInt64 cannot read throws
            // to the caller of DatenEinlesen instead of reaching ErrorResult.
            var query2 = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = query2.ToList<Sachkonto>();

            var query2a = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            try
            { 
                // Sorting the sub-accounts is guarded: a failure shows a message and leaves
                // ListeStammUnterkonten in its earlier order.
                var query3 = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
                thirdPartyProvidersImport.ListeStammUnterkonten = query3.ToList<Unterkonto>();
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Hinweis Sortieren Sachkonten");
            }
        }

        /// <summary>
        /// Builds bookings in a local list and hands the whole list to Buchungen_Einzeln_BSL4 at
        /// the end. Rows are dropped for skipped accounts and zero amounts, logged on the booking
        /// hint list when an account is rejected, and given a posting key. If a dialog answer ends
        /// the loop, nothing from this file reaches Buchungen_Einzeln_BSL4.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> Buchung = new List<Buchung>();
            List<string[]> inhalt = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int _Feld = 0;

            foreach (string[] feld in inhalt)
            {
                _Feld++;
                Buchung buchungen = new Buchung();
                Unterkonto sbu = new Unterkonto();
                try
                {
                    buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Column 11 is reused as BELEGNR2 and, further down, as SortNumber.
                    buchungen.Buchungssatznummer = feld[11].Replace("\"", "");
                    buchungen.BELEGNR2 = buchungen.Buchungssatznummer;

                    // Column 0 goes through Int64, so leading zeros drop and a non-numeric account
                    // throws into the catch.
                    buchungen.AltKonto = Convert.ToInt64(feld[0].Replace("\"", "")).ToString();
                    double y;
                    if (double.TryParse(buchungen.AltKonto, out y))
                    {
                        buchungen.AltKonto = y.ToString();
                    }
                    //Kontoarten und Kontonummern nach Kontenrahmenwechsel ermitteln
                    bool chkSkipKonto = false;
                    // Accounts that the old chart marks for skipping are dropped without logging.
                    if (double.TryParse(buchungen.AltKonto, out y))
                        chkSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungen.AltKonto).ToString());
                    else
                        chkSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchungen.AltKonto);

                    if (chkSkipKonto)
                    {
                        continue;
                    }

                    //Konto
                    buchungen.KONTO = buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, sbu).ToString();

                    if (buchungen.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                        continue;
                    }


                    // Column 2 is the booking date; it feeds the fiscal-year month from Wj_Beginn
                    // and the calendar month and year. DateTime.Parse uses the current culture and
                    // throws into the catch on an unreadable date.
                    buchungen.BUCHUNGSDATUMTAG = feld[2].Replace("\"", "");
                    buchungen.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchungen.BUCHUNGSDATUMTAG);
                    buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                    buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();

                    // Column 3 is the document date, checked against the booking date by
                    // BelegdatumsPruefung_mit_BuchungsdatumTag.
                    buchungen.BELEGDATUM = feld[3].Replace("\"", "");
                    buchungen.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungen.BELEGDATUM), faktoren);

                    buchungen.BU_FREIESFELD2 = feld[4].Replace("\"", "");

                    // A counter account of zero in any spelling, such as "0000", becomes "0" and
                    // is replaced by Neu_Skr_VerrechnungsKonto.
                    buchungen.AltGegenkonto = Convert.ToInt64(feld[5].Replace("\"", "")).ToString();
                    if (buchungen.AltGegenkonto == "0")
                    {
                        buchungen.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    if (double.TryParse(buchungen.AltGegenkonto, out y))
                    {
                        buchungen.AltGegenkonto = y.ToString();
                    }

                    //Gegenkonto
                    buchungen.GEGENKONTO = buchungen.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, sbu).ToString();

                    // For a rejected counter account, the counter values are copied into AltKonto
                    // and KONTO so the logged entry shows the account that failed.
                    if (buchungen.Abgelehnt)
                    {
                        buchungen.AltKonto = buchungen.AltGegenkonto;
                        buchungen.KONTO = buchungen.GEGENKONTO;

                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                        continue;
                    }

                    // The text joins columns 7 and 22, and any semicolon left in them becomes "-".
                    buchungen.BUCHUNGSTEXT = feld[7].Replace("\"", "").Replace(";", "-") + feld[22].Replace("\"", "").Replace(";", "-");
                    buchungen.BU_FREIESFELD1 = feld[8].Replace("\"", "");
                    buchungen.BELEGNR = feld[9].Replace("\"", "");
                    // Column 10 is the amount, read with the current culture; a zero amount drops
                    // the row.
                    buchungen.BETRAG = Convert.ToDouble(feld[10].Replace("\"", ""));

                    if (buchungen.BETRAG == 0)
                        continue;

                    buchungen.KennungEB = feld[24].Replace("\"", "");
                    buchungen.BUCH_USTID = feld[26].Replace("\"", "");
 
                    buchungen.BU_FREIESFELD19 = feld[12].Replace("\"", "");

                    // Both account types are set from the old account numbers, not the converted
                    // ones.
                    buchungen.KontoTypKontoEinzelbuchung(Convert.ToInt64(buchungen.AltKonto), faktoren);
                    buchungen.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(buchungen.AltGegenkonto), faktoren);

                    buchungen.SortNumber = buchungen.Buchungssatznummer; 

                    // Posting key "7", with BetragSaldovortrag equal to BETRAG, goes to rows where
                    // either side equals the general, debtor or creditor carry-forward account, or
                    // where KennungEB from column 24 is "EB". Example: KONTO equal to
                    // Neu_Skr_Sv_Deb gives "7"; every other row gets "4".
                    if (Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchungen.BUCHUNGSSL = "7";
                        buchungen.BetragSaldovortrag = buchungen.BETRAG;
                    }
                    else if (Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchungen.BUCHUNGSSL = "7";
                        buchungen.BetragSaldovortrag = buchungen.BETRAG;
                    }
                    else if (Convert.ToInt64(buchungen.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchungen.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchungen.BUCHUNGSSL = "7";
                        buchungen.BetragSaldovortrag = buchungen.BETRAG;
                    }
                    else if (buchungen.KennungEB == "EB")
                    {
                        buchungen.BUCHUNGSSL = "7";
                        buchungen.BetragSaldovortrag = buchungen.BETRAG;
                    }
                    else
                    {
                        buchungen.BUCHUNGSSL = "4";
                    }

                    Buchung.Add(buchungen);


                }
                catch (Exception e)
                {
                    if (buchungen.ErrorResult(e, _Feld).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            inhalt.Clear();
            // Reached only when every row was handled or skipped without a stop; the list goes to
            // the import object in one call.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(Buchung, faktoren);
        }

        /// <summary>
        /// Code page 1252 is the default; set this before calling MandantenstammAusWirtschaftsjahr
        /// or DatenEinlesen to read exports in another encoding. index.xml is loaded by XmlDocument
        /// and does not use it.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion
    }
}
