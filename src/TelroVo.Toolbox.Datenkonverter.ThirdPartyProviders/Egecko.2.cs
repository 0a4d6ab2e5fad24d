/*
 * Reads a tax-audit export made of semicolon-separated CSV files plus an index.xml that names each
 * file's columns, and turns it into client master data, ledger and person accounts, postings and
 * opening balances for the converter. MandantenstammAusWirtschaftsjahr stands apart from the
 * import path and derives the client's name, place, fiscal year and account lengths from
 * index.xml, sachkonto.csv and personenkonto.csv. DatenEinlesen locates the CSV files under
 * faktoren.Path_Import, reads column positions from index.xml into the four maps of
 * ThirdPartyProvidersImport, and calls the readers in a fixed order. The readers share state: the
 * consolidation map and the skip list of kontenrahmen_Alt are filled from the posting file before
 * the person and posting readers consult them, and address and bank data are collected by account
 * number before Personenkonten merges them. Results go into the lists of
 * ThirdPartyProvidersImport, and rejected accounts are collected in its static hint lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for tax-audit data exports: recognises the export by three CSV file names and reads
    /// field positions from index.xml. The three dictionaries are filled while the input is read
    /// and then used to enrich person accounts, so an instance holds state from its import run.
    /// </summary>
    class Egecko : IThirdPartyProvider
    {
        /// <summary>
        /// Null until GetBuchungen first reads the posting file; afterwards each entry is one row
        /// split on semicolons, and every reader strips quote characters from the fields itself.
        /// </summary>
        private List<string[]> listeBuchungen;
        /// <summary>
        /// Filled by Verdichtungskonten and read by Personenkonten: the key is the person account
        /// number from the posting file with the debtor or creditor prefix in front, the value is
        /// the consolidation account text of the first posting seen for it.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Filled by PersonenAnschrift with one entry per normalised raw account number;
        /// Personenkonten copies only postal code, place, street, country and ISO code from the
        /// stored object.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Anschrift = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Filled by PersonenBankenstamm under the same kind of key; Personenkonten copies only
        /// IBAN, account number, bank code, SWIFT and bank name from the stored object.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Bankenstamm = new Dictionary<string, Personenkonto>();
        //Defaultcoding => 1252 = ANSI -> für Umlaute ö,ä übergabeparameter ändern
        //Standardkodierung (Schlüssel: windows-1252)
         


    public Encoding encoding { get; set;} = Encoding.GetEncoding(1252);
      

        
        /// <summary>
        /// Matches how Buchungen books: every posting line goes against the single clearing account
        /// faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// The getters from here on return constants, so the options this provider reports never
        /// change at run time.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Postings, debtors, general ledger, creditors and ledger accounts are reported as both
        /// enabled and checked.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true;} }

        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client option is reported as checked but not enabled, while fixed assets, open-item
        /// lists and balance lists are reported off on both counts.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }
        /// <summary>
        /// Buchungen fills the two free posting fields with the tax percentage and the tax key
        /// text, so free fields are reported as in use.
        /// </summary>
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return false; } }
        /// <summary>
        /// Of the prefix options only prepending is reported as enabled, and neither option is
        /// preset; the readers put faktoren.Praefix_Debitor or faktoren.Praefix_Kreditor in front
        /// of person account numbers.
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } }

        /// <summary>
        /// Default prefix values. Prepending works by string concatenation, so the value 1 before
        /// account 12345 gives 112345.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }
        
        /// <summary>
        /// No ToString override exists in this class, so the value is the full type name; callers
        /// take the part after the last dot, which is "Egecko".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// All three files must be present by exact file name, compared lower-case; other files in
        /// the list do not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names are written lower-case because each found name is lower-cased before the
            // comparison, so "FibuKontierung.csv" and "FIBUKONTIERUNG.CSV" both match.
            string Fileinfoverrechnungskonto = "fibukontierung.csv";
            string FileinfoPersonenkonto = "personenkonto.csv";
            string FileinfoSachkonto = "sachkonto.csv";
            bool PersonenKontoinDatei = false;
            bool FibuKontoInDatei = false;
            bool SachkontoInDatei = false;

            foreach (string info in FremdanbieterInfos)
            {
                // FileInfo is used only to cut the directory off the path, so an entry such as
                // export\Sachkonto.csv is compared as Sachkonto.csv.
                FileInfo fi = new FileInfo(info);

                if (fi.Name.ToLower().Equals(Fileinfoverrechnungskonto))
                {
                    FibuKontoInDatei = true;
                }
                if (fi.Name.ToLower().Equals(FileinfoPersonenkonto))
                {
                    PersonenKontoinDatei = true;
                }
                if (fi.Name.ToLower().Equals(FileinfoSachkonto))
                {
                    SachkontoInDatei = true;
                }

            }
            // An empty list, or one missing any of the three names, gives false.
            if (FibuKontoInDatei && PersonenKontoinDatei && SachkontoInDatei)
            {return true;} else { return false; }
           
          
        }

        /// <summary>
        /// Returns a new list on every call; SetControls compares the provider name against these
        /// two entries.
        /// </summary>
        public List<string> EmbeddedProvider()
        { return new List<string>() { "eGECKO", "pds" }; }

        /// <summary>
        /// Answers whether the given provider name is one of the entries of EmbeddedProvider.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // The match is exact and case-sensitive, so a name that differs from an entry only in
            // case gives false, as does any unknown name.
            bool ListContainsItem = false;

            EmbeddedProvider();

            foreach (string item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    ListContainsItem = true;
                    break;
                }
            }
            return ListContainsItem; 
        }

        private List<string[]> GetBuchungen(string path)
        {
            // The posting file is parsed once and cached, because Verdichtungskonten and Buchungen
            // both read the same FibuKontierung.csv. The cache is never reset, so a second import
            // on the same instance reuses the first file's content.
            if (listeBuchungen == null)
                listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            return listeBuchungen;
        }

        /// <summary>
        /// Returns the number without leading zeros, or an empty string when the text is not a
        /// whole number within the Int64 range, for example "1200.01" or an empty column;
        /// SkrParameter then receives an empty sample for that keyword.
        /// </summary>
        private static string KontoOhneFuehrendeNullen(string konto)
        {
            long wert;
            return long.TryParse(konto, out wert) ? wert.ToString() : string.Empty;
        }
         public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Every return path that completes normally hands back a list with exactly one record,
            // MS; a record with an empty Mandantennummer signals failure to the caller.
            List<Mandantenstamm> LPCGStamm = new List<Mandantenstamm>();
            Analyse Analyse_Fremdanbieter = new Analyse();
            List<string> InfoZeitraum = new List<string>();

            FileInfo fiInfoTxt;
            

            Mandantenstamm MS = new Mandantenstamm();
            // Only the value "manuell" runs the manual provider check, which sets MS.Result; any
            // other detection mode counts as successful and goes straight to parsing.
            if (ErkennungArt == "manuell")
            {
                Analyse_Fremdanbieter.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MS);
            }
            else
            { MS.Result = true; }
            if (!MS.Result)
            {
                // When ErrorResult answers "OK" the record is returned at once without a client
                // number. Any other answer skips the parsing branch and still reaches the
                // stored-client lookup at the end, with MS.Result left false.
                if (Analyse_Fremdanbieter.ErrorResult(ProviderName).ToString() == "OK")
                {
                    MS.Mandantennummer = String.Empty;
                    LPCGStamm.Add(MS);
                    return LPCGStamm;
                }
            }
            else
            {
              

                List<string> infopath = new List<string>();
                // More than one sachkonto.csv under the folder means several years or clients,
                // which is reported as an error instead of picking one.
                infopath = Directory.EnumerateFiles(PathZeitraum, "sachkonto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
                if (infopath.Count > 1)
                {
                    // The error message receives the number of files found and the short class
                    // name; the record is returned without a client number.
                    MS.Error_AnzahlJahre_Result(infopath.Count, NameDerKlasse.Split('.').Last()); infopath.Clear(); MS.Mandantennummer = String.Empty; MS.Result = false; LPCGStamm.Add(MS);
                    return LPCGStamm;
                }
                try
                {
                    // Each index.xml found anywhere below the folder is parsed in turn. Nothing is
                    // added to LPCGStamm inside this loop, so the name and fiscal-year fields are
                    // set again for every file and the last index.xml processed wins.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", System.IO.SearchOption.AllDirectories))
                    {
                        fiInfoTxt = new FileInfo(file);
                        string ordnername = fiInfoTxt.Directory.Name;


                        List<string> Dataschnittstelle = new List<string>();
                        XmlDocument doc = new XmlDocument();
                        // With no resolver the loader does not fetch external resources that the
                        // XML might reference.
                        doc.XmlResolver = null;
                        
                        doc.Load(fiInfoTxt.FullName);
                        XmlNodeList xul = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < xul.Count; i++)
                        {
                            // Slashes are removed so the closing tags look like opening tags for
                            // the split below, e.g. "<Name>A</Name><Location>B</Location>" becomes
                            // "<Name>A<Name><Location>B<Location>". Slashes inside the values are
                            // lost too, so a name "A/B" is stored as "AB".
                            Dataschnittstelle.Add(xul[i].InnerXml.Replace("/",""));
                        }
                        for (int i = 0; i < Dataschnittstelle.Count; i++)
                        {
                            // Only the first DataSupplier is used for client name and place.
                            if (LPCGStamm.Count == 0)
                            {
                                // Tracing it: splitting
                                // "<Name>A<Name><Location>B<Location><Comment>C<Comment>" gives
                                // "", "A", "", "B", "", "C", "", so index 1 holds the name and
                                // index 3 the place. A DataSupplier with too few of these tags
                                // throws, and the outer catch shows the message.
                                string[] separator = { "<Name>", "<Location>", "<Comment>" };
                                // InnerXml is split on the opening tags after the slashes of the
                                // closing tags were removed, so text[1] is the name and text[3]
                                // the location. This relies on Name, Location and Comment
                                // appearing in that order.
                                string[] text = Dataschnittstelle[i].Split(separator, StringSplitOptions.None);
                                // An escaped ampersand in the name is written as "und".
                                String Name = text[1].Replace("&amp;", "und");
                                String Ort = text[3];
                                MS.Name1 = Name;
                                MS.Kurzbezeichnung = Name;
                                MS.Ort = Ort;
                                // PathOriginalFibu points to the folder holding index.xml, and
                                // Provider gets the short class name "Egecko".
                                MS.PathOriginalFibu = fiInfoTxt.DirectoryName;
                                MS.Provider = NameDerKlasse.Split('.').Last();
                                break;
                            }
                        }
                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> Zeitraumliste = new List<Zeitraum>();
                        // The same file is loaded a second time for the period scan; the
                        // XmlDocument above is not reused.
                        XmlDocument docs = new XmlDocument();
                        docs.XmlResolver = null;
                        docs.Load(fiInfoTxt.FullName);
                        // The path selects Table elements at any depth below any Media element, so
                        // every described CSV file is visited.
                        XmlNodeList inode = docs.DocumentElement.SelectNodes("//Media//Table");
                                              

                        try
                        {
                            foreach (XmlNode parentnode in inode)
                            {
                                // The URL comparison is exact and case-sensitive. A Table without
                                // URL makes SelectSingleNode return null and the InnerText access
                                // throw; the empty catch around the loop then ends the scan of
                                // this index.xml.
                                if ((parentnode.SelectSingleNode("URL").InnerText ?? "") == "FibuKontierung.csv")
                                {
                                    XmlNode xmlNodeValidity = parentnode.SelectSingleNode("Validity");
                                    try
                                    {
                                        // A Table without Validity throws in this loop; its catch
                                        // moves on to the next Table without setting fiscal-year
                                        // fields.
                                        foreach (XmlNode childnode in xmlNodeValidity.ChildNodes)
                                        {
                                            zeitraum = new Zeitraum();
                                            zeitraum.Datei = "FibuKontierung.csv";
                                            try
                                            {
                                                zeitraum.Anfang = childnode.SelectSingleNode("From").InnerText;
                                                zeitraum.Ende = childnode.SelectSingleNode("To").InnerText;
                                            }
                                            catch (Exception)
                                            {
                                                // A child without From or To throws on InnerText and
                                                // is skipped, so the next child is tried.
                                                continue;
                                            }
                                            Zeitraumliste.Add(zeitraum);

                                            // Only the first Validity child with both From and To
                                            // is used as the fiscal year.
                                            break;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        continue;
                                    }
                                    List<string> add = new List<string>();

                                    // Zeitraumliste holds at most one entry, so this loop copies
                                    // that entry's dates into MS; with an empty list the fields
                                    // keep their earlier values.
                                    foreach (var item in Zeitraumliste)
                                    {
                                        add.Add(item.Anfang + ";" + item.Ende);
                                        MS.WjBeginn = item.Anfang;
                                        MS.WjEnde = item.Ende;
                                        break;
                                    }
                                    // The dates must be in the form dd.mm.yyyy; the substrings
                                    // split them into day, month and year. Example: "01.01.2017"
                                    // gives day 01, month 01, year 2017. Shorter text throws and
                                    // is swallowed by the empty catch below.
                                    MS.WjBeginnTag = MS.WjBeginn.Substring(0, 2);
                                    MS.WjBeginnMonat = MS.WjBeginn.Substring(3, 2);
                                    MS.WjBeginnJahr = MS.WjBeginn.Substring(6, 4);
                                    // The year of the fiscal-year start becomes the client year,
                                    // so a year running from 01.07.2017 to 30.06.2018 gets Jahr
                                    // 2017.
                                    MS.Jahr = MS.WjBeginnJahr;
                                    // Reassembling from the substrings normalises the form:
                                    // "01.01.2017 00:00:00" becomes "01.01.2017", and any
                                    // separator at positions 2 and 5 turns into a dot, so
                                    // "01/01/2017" also becomes "01.01.2017".
                                    MS.WjBeginn = MS.WjBeginnTag + "." + MS.WjBeginnMonat + "." + MS.WjBeginnJahr;
                                    MS.WjEndeTag = MS.WjEnde.Substring(0, 2);
                                    MS.WjEndeMonat = MS.WjEnde.Substring(3, 2);
                                    MS.WjEndeJahr = MS.WjEnde.Substring(6, 4);
                                    MS.WjEnde = MS.WjEndeTag + "." + MS.WjEndeMonat + "." + MS.WjEndeJahr;
                              
                                }
                            }
                        }
                        catch (Exception) { }
                    }

                }
                catch (Exception ex) { MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information); }

               

                

               
                // Länge Sachkonten / Personenkonten aus Datei "Sachkonto.csv" und "Personenkonto.csv"
                try
                {
                    // This block runs even when the index.xml part failed; errors there were shown
                    // to the user or swallowed.
                    List<string> Sachkontencsv = new List<string>();
                    List<string> Sachkontenout = new List<string>();
                    List<string> Personenkontencsv = new List<string>();
                    List<string> Personenkontenout = new List<string>();
                    List<int> LaengeAllePersonenkonten = new List<int>();
                    List<int> LaengeAllePersonenkontenDebitoren = new List<int>();
                    List<int> LaengeAllePersonenkontenKreditoren = new List<int>();

                    // More than one match already returned earlier, so this list holds at most one
                    // file.
                    Sachkontencsv = Directory.EnumerateFiles(PathZeitraum, "sachkonto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();


                    if (Sachkontencsv.Count > 0)
                    {
                        // Column 5 holds the description and column 4 the account number in
                        // sachkonto.csv. The first row whose description starts with each keyword
                        // gives a sample account number whose length SkrParameter evaluates.
                        int Column2 = 5;
                        int Column3 = 4;

                        // Despite their names these hold sample account numbers, not lengths; each
                        // stays empty when no row in the file matches its keyword.
                        string LaengeKontenklammer = string.Empty;
                        string LaengeForderungen = string.Empty;
                        string LaengeGeldtransit = string.Empty;
                        string LaengeKasse = string.Empty;
                        string LaengeEDV = string.Empty;
                        string LaengeSalden = string.Empty;
                        string LaengeVerbindlichkeiten = string.Empty;



                        // ReadAllLines keeps every row, including any header. A row with fewer
                        // than six semicolon-separated fields throws in ElementAt, and the empty
                        // catch after this block then skips everything left in it,
                        // Personen_Laengen included.
                        Sachkontenout = File.ReadAllLines(Sachkontencsv[0], encoding).ToList();

                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            // Quotes are removed and the text is lower-cased before the prefix
                            // test, so a quoted field reading Bank 1 matches "bank". Each keyword
                            // takes the first matching row in file order.
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("bank"))
                            {
                                LaengeKontenklammer = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                // The round trip through Int64 removes leading zeros, so the
                                // length reflects the significant digits. Example: "0001200"
                                // becomes "1200".
                                LaengeKontenklammer = KontoOhneFuehrendeNullen(LaengeKontenklammer);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("forderungen aus"))
                            {
                                LaengeForderungen = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeForderungen = KontoOhneFuehrendeNullen(LaengeForderungen);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("geldtransit"))
                            {
                                LaengeGeldtransit = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeGeldtransit = KontoOhneFuehrendeNullen(LaengeGeldtransit);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("kasse"))
                            {
                                LaengeKasse = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeKasse = KontoOhneFuehrendeNullen(LaengeKasse);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("edv"))
                            {
                                LaengeEDV = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeEDV = KontoOhneFuehrendeNullen(LaengeEDV);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            // This keyword contains an umlaut and a comma, so it matches only when
                            // the file was decoded with the right code page and the description
                            // starts with the full phrase.
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                LaengeSalden = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeSalden = KontoOhneFuehrendeNullen(LaengeSalden);
                                break;
                            }
                        }
                        for (int i = 0; i < Sachkontenout.Count; i++)
                        {
                            if (Sachkontenout[i].Split(';').ElementAt(Column2).Replace("\"", "").ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                LaengeVerbindlichkeiten = Sachkontenout[i].Split(';').ElementAt(Column3).Replace("\"", "");
                                LaengeVerbindlichkeiten = KontoOhneFuehrendeNullen(LaengeVerbindlichkeiten);
                                break;
                            }
                        }


                        // SkrParameter receives the seven samples in this fixed order; whether it
                        // sets LaengeSachkonten decides the check below.
                        MS.SkrParameter(MS, LaengeKontenklammer, LaengeForderungen, LaengeGeldtransit, LaengeKasse, LaengeEDV, LaengeSalden, LaengeVerbindlichkeiten);
                        if (!string.IsNullOrEmpty(MS.LaengeSachkonten))
                        {
                            // The marker "ermittelt" is set only when a length came out of the
                            // samples.
                            MS.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    Personenkontencsv = Directory.EnumerateFiles(PathZeitraum, "personenkonto.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();

                    if (Personenkontencsv.Count > 0)
                    {
                        //Eintrag=> Ziel Personenkonto
                   
                        Personenkontenout = File.ReadAllLines(Personenkontencsv.FirstOrDefault(), encoding).ToList();

                        foreach (string item in Personenkontenout)
                        {
                            if ( !string.IsNullOrEmpty(item) )
                            { 
                            // Column 2 holds the account type and column 3 the number. Only types
                            // d and k, in either case, are counted, so a header or any other type
                            // is ignored; a row too short for the checked columns throws into the
                            // catch after the block.
                            if (item.Split(';').ElementAt(2).Replace("\"", "").ToLower() == "d")
                            {
                                string Value = item.Split(';').ElementAt(3).Replace("\"", "");
                                double convert_val;
                                // The number is normalised through double so that leading zeros
                                // and a ",00" tail do not count towards the length. Example:
                                // "010000" counts as 5 digits.
                                if (double.TryParse(Value, out convert_val))
                                {
                                    // Text that does not parse, such as a number containing
                                    // letters, is measured as written.
                                    Value = convert_val.ToString();
                                }
                                LaengeAllePersonenkonten.Add(Value.Length);
                                // Each length goes into the combined list and into the list of its
                                // own kind; Personen_Laengen receives all three.
                                LaengeAllePersonenkontenDebitoren.Add(Value.Length);
                            }
                            else if (item.Split(';').ElementAt(2).Replace("\"", "").ToLower() == "k")
                            {
                                string Value = item.Split(';').ElementAt(3).Replace("\"", "");
                                double convert_val;
                                if (double.TryParse(Value, out convert_val))
                                {
                                    Value = convert_val.ToString();
                                }
                                LaengeAllePersonenkonten.Add(Value.Length);
                                LaengeAllePersonenkontenKreditoren.Add(Value.Length);
                            }
                        }
                        }

                    }
                    // The call runs even when no personenkonto.csv was found, in which case all
                    // three lists are empty.
                    MS.Personen_Laengen(MS, LaengeAllePersonenkontenDebitoren, LaengeAllePersonenkontenKreditoren, LaengeAllePersonenkonten);
                    // Personen_Laengen can reject inconsistent lengths; the client record then
                    // comes back without a number, which signals failure to the caller.
                    if (!MS.Result)
                    {
                        MS.Mandantennummer = String.Empty; LPCGStamm.Add(MS); return LPCGStamm;
                    }


                    // Any exception in this block lands in the empty catch that follows, so MS
                    // keeps the values set before it and the stored-client lookup still runs.
                    Personenkontencsv.Clear();
                    Personenkontenout.Clear();
                    LaengeAllePersonenkontenDebitoren.Clear();
                    LaengeAllePersonenkontenKreditoren.Clear();
                    LaengeAllePersonenkonten.Clear();
                    Sachkontencsv.Clear();
                    Sachkontenout.Clear();
                }
                catch (Exception ex) { }
            }
            List<string> pathMandantstamm = new List<string>();
            // This lookup runs on every path that reaches it, including a failed manual check
            // whose error answer was not "OK".
            pathMandantstamm = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList<string>();

            if (pathMandantstamm.Count > 0 )
            {
                // A stored client record found in the export overrides or completes the detected
                // values.
                MS.MandantenstammGespeichert(MS, pathMandantstamm);
            }
            LPCGStamm.Add(MS);
            return LPCGStamm;
        }

        /// <summary>
        /// Entry point of the import: finds the export files by name, then runs the readers in the
        /// order that their shared state requires.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Lower-case literals, because each found file name is lower-cased before comparison.
            string Fileinfoverrechnungskonto = "fibukontierung.csv";
            string FileinfoPersonenkonto = "personenkonto.csv";
            string FileinfoPersonenAnschriftGueltigkeit = "anschriftgueltigkeit.csv";
            string FileinfoPersonenBankverbindung = "bankverbindung.csv";
            string FileinfoPersonenKonoblattGJ = "kontoblattgeschaeftsjahr.csv";
            string FileinfoSachkonto = "sachkonto.csv";
            

            // An empty path means the matching reader is not called.
            string pathSachkonto = string.Empty;
            string pathPersonenkonto = string.Empty;
            string pathPersonenAnschriftGueltigkeit = string.Empty;
            string pathPersonenBankverbindung = string.Empty;
            string pathSaldovortraege = string.Empty;
            string pathfibukontierung = string.Empty;
            string pathStapelbuchungen = string.Empty;

            // Files are matched by lower-cased name in all subdirectories; if a name occurs more
            // than once, the last file found wins.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), System.IO.SearchOption.AllDirectories))
            {
                var fiInfoTxt = new FileInfo(file);
                string FileName = fiInfoTxt.Name.ToLower();
                // Each file sets at most one path, and only when its option is on: ledger accounts
                // need Chk_Sachkonten, the three person files need debtors or creditors, and the
                // account-sheet file needs Chk_Buchungen. The | operator evaluates both flags and
                // gives the same result as ||.
                if (FileName.Equals(FileinfoSachkonto))
                {   if (faktoren.Chk_Sachkonten) { pathSachkonto = fiInfoTxt.FullName; }}
                else if (FileName.Equals(FileinfoPersonenkonto)) { if (faktoren.Chk_Debitoren | faktoren.Chk_Kreditoren) { pathPersonenkonto = fiInfoTxt.FullName; } }
                else if (FileName.Equals(FileinfoPersonenAnschriftGueltigkeit)){ if (faktoren.Chk_Debitoren | faktoren.Chk_Kreditoren) { pathPersonenAnschriftGueltigkeit = fiInfoTxt.FullName; } }
                else if (FileName.Equals(FileinfoPersonenBankverbindung)) { if (faktoren.Chk_Debitoren | faktoren.Chk_Kreditoren) { pathPersonenBankverbindung = fiInfoTxt.FullName; } }
                else if (FileName.Equals(Fileinfoverrechnungskonto)) { pathStapelbuchungen = fiInfoTxt.FullName;
                    // The posting file always sets pathStapelbuchungen, so consolidation accounts
                    // and the skip list are built whenever the file exists, even with postings
                    // switched off; pathfibukontierung is set only when postings are wanted.
                    if (faktoren.Chk_Buchungen) { pathfibukontierung = fiInfoTxt.FullName; }
                }
                else if (FileName.Equals(FileinfoPersonenKonoblattGJ)) { if (faktoren.Chk_Buchungen) { pathSaldovortraege = fiInfoTxt.FullName; } }
            }
            // The order matters: field positions must exist before any file is read;
            // Verdichtungskonten fills Dict_Verdichtung and the skip list; address and bank data
            // must be loaded before Personenkonten merges them; and the skip list must be complete
            // before Buchungen and BuchungenSaldovortraege check it.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (!string.IsNullOrEmpty(pathSachkonto)) { Sachkonten(pathSachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            if (!string.IsNullOrEmpty(pathStapelbuchungen)) { Verdichtungskonten(pathStapelbuchungen, faktoren, kontenrahmen_Alt); }
            if (!string.IsNullOrEmpty(pathPersonenAnschriftGueltigkeit)) { PersonenAnschrift(pathPersonenAnschriftGueltigkeit, faktoren, kontenrahmen_Alt);}
            if (!string.IsNullOrEmpty(pathPersonenBankverbindung)) { PersonenBankenstamm(pathPersonenBankverbindung, faktoren, kontenrahmen_Alt); }
            if (!string.IsNullOrEmpty(pathPersonenkonto)) { Personenkonten(pathPersonenkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            // Both posting readers go through GetBuchungen, so Buchungen reuses the rows
            // Verdichtungskonten already parsed instead of reading the file again.
            if (!string.IsNullOrEmpty(pathfibukontierung)) { Buchungen(pathfibukontierung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
            if (!string.IsNullOrEmpty(pathSaldovortraege)) { BuchungenSaldovortraege(pathSaldovortraege, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
        }

        /// <summary>
        /// Fills the four field-position maps of thirdPartyProvidersImport from index.xml; every
        /// later reader that uses field names depends on these maps.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The four maps are replaced on each call, so positions from an earlier run do not
            // survive. Each map goes from a field name in index.xml to its zero-based column in
            // the CSV file.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldovortraege = new Dictionary<string, int>();

            string filename = "index.xml";
            List<string> infopath = new List<string>();
            // Field positions are taken from the index.xml in the directory of the first
            // FibuKontierung.csv found; index.xml files elsewhere are ignored.
            infopath = Directory.EnumerateFiles(faktoren.Path_Import, "fibukontierung.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList<string>();
            // Without any FibuKontierung.csv the maps stay empty and no message appears; readers
            // that look up field names then skip every row.
            if (infopath.Count > 0)
            {
                // DirectoryInfo is built from the file path, and Parent gives the folder that
                // holds the file; for export\FibuKontierung.csv the index.xml is looked for in
                // export.
                DirectoryInfo info = new DirectoryInfo(infopath.First());
                info = info.Parent;
                if (File.Exists(Path.Combine(info.FullName, filename)))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    try
                    {
                        doc.Load(Path.Combine(info.FullName, filename));

                        // Each Table is tested against all four file names independently.
                        XmlNodeList lst = doc.DocumentElement.SelectNodes("//Media//Table");

                        XmlNode xmlNode;
                        foreach (XmlNode node in lst)
                        {
                            // Contains also matches other names ending in the searched file name;
                            // the first occurrence of a field name keeps its position.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonto.csv"))
                            {   xmlNode = node.SelectSingleNode("VariableLength");
                                // A Table without VariableLength throws in the child loop; the
                                // catch moves on to the next Table and skips its remaining
                                // file-name tests.
                                try
                                {   
                                    int K = 0;
                                    // K counts every child with a Name, so the value is the column
                                    // position in the CSV; children without Name are skipped and
                                    // not counted.
                                    foreach (XmlNode child in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try{ datenfeld.Feld = child.SelectSingleNode("Name").InnerText;}
                                        catch (Exception)
                                        { continue;}
                                        // A duplicate name keeps its first position but still
                                        // advances K: children named A, B, A give A at 0 and B at
                                        // 1, and K ends at 3.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {   thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, K);}
                                        K++;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonto.csv"))
                            {   xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {   
                                    int K = 0;
                                    foreach (XmlNode child in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = child.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(datenfeld.Feld))
                                        { thirdPartyProvidersImport.Dict_Personenkonten.Add(datenfeld.Feld, K); }
                                        K++;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("fibukontierung.csv"))
                            {   xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int K = 0; foreach (XmlNode child in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        // Hyphens are removed from posting field names, so a
                                        // lookup such as "Periode.von" works for exports with or
                                        // without a hyphen.
                                        try { datenfeld.Feld = child.SelectSingleNode("Name").InnerText.Replace("-", string.Empty); }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        { thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, K); }
                                        K++;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }
                            // Field names for the account-sheet file keep their hyphens, unlike
                            // posting fields, so lookups such as "Geschäftsjahr.Beginn-Datum" use
                            // the hyphenated form.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontoblattgeschaeftsjahr.csv"))
                            {   xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {   
                                    int K = 0;
                                    foreach (XmlNode child in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try { datenfeld.Feld = child.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Saldovortraege.ContainsKey(datenfeld.Feld))
                                        { thirdPartyProvidersImport.Dict_Saldovortraege.Add(datenfeld.Feld, K); }
                                        K++;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // The maps keep whatever was added before the error, and the run continues
                        // with them.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine
                                                            + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    }
                }
                else
                {
                    // Without index.xml beside the posting file the maps stay empty; the message
                    // is shown and the run goes on.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.",
                    "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // All three master-data maps being empty means the export lacks a usable
                // description, so only postings can be converted; the run continues after the
                // message.
                if (thirdPartyProvidersImport.Dict_Sachkonten.Count == 0 &
                    thirdPartyProvidersImport.Dict_Personenkonten.Count == 0 &
                    thirdPartyProvidersImport.Dict_Saldovortraege.Count == 0)
                {
                    MessageBox.Show("Diese GDPdU Ausgabe ist veraltet und entspricht nicht den erwarteten Vorgaben." + Environment.NewLine + Environment.NewLine +
                        "Es werden nur Buchungssätze ohne Stammdaten und ohne Saldovorträge konvertiert.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                infopath.Clear();
            }
        }

        /// <summary>
        /// Builds ledger accounts from sachkonto.csv using the positions in Dict_Sachkonten, splits
        /// dotted numbers into main account and sub-account, then sorts both result lists
        /// numerically. Every row is stamped with the fiscal-year start and the new client number
        /// from faktoren.
        /// </summary>
        private void Sachkonten(string path , Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> listContent = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counter = 0;
            foreach (var line in listContent)
            {
                
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int I;
                    // Without a Kontonummer field every row is skipped, leaving both lists as they
                    // were.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Sachkonto.Kontonummer", out I))
                    {
                        // Account numbers are normalised via double, so "0001200" becomes "1200".
                        // A non-numeric result from Konverter_Konto_Sachkonten is listed as
                        // rejected only when no chart-of-accounts change is active; otherwise it
                        // is dropped without notice.
                        sachkonto.AltKonto = line[I].Replace("\"", "");
                        double convert_val;
                        if (double.TryParse(sachkonto.AltKonto, out convert_val))
                        {
                            sachkonto.AltKonto = convert_val.ToString();
                        }
                        // Conversion to the new chart happens before the numeric test, so that
                        // test checks the converted number, not the raw one.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(sachkonto.KONTO, out convert_val))
                        {
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv==false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto); continue;
                            }
                            continue;
                        }
                    }
                    else { continue; }
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Sachkonto.Bezeichnung", out I))
                    {
                        // The description is read from fixed column 5; the looked-up index only
                        // confirms that the field exists in index.xml.
                        sachkonto.KURZBEZ = line[5].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }
                    string[] stringSeparators = new string[] {"."};
                    // An account in the form "1200.01" becomes main account 1200 plus a
                    // sub-account 01; the name then moves to the sub-account.
                    string[] KontoUnterkonto = sachkonto.KONTO.Split(stringSeparators, StringSplitOptions.None);

                    if (KontoUnterkonto.Length > 1)
                    {
                        sachkonto.KONTO = KontoUnterkonto[0];
                        // The new client number must parse as Int64, otherwise the row throws into
                        // ErrorResult. The main account part is passed as well, so the sub-account
                        // is tied to it.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoUnterkonto[1], sachkonto.BEZEICHNUNG, KontoUnterkonto[0]);
                        //Namen entfernen, da es nur für das Unterkonto gelten
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    // Number extension runs after the split, so it applies to the main account
                    // only.
                    sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    sachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // Every row creates an Unterkonto, but only one whose SATZARTUKTO reads "UK"
                    // is added to the sub-account list.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // When ErrorResult does not answer "OK", the method returns at once, so
                    // neither list is sorted.
                    if (sachkonto.ErrorResult(ex, counter).ToString() == "OK") continue;
                    else return;
                }
            }
            listContent.Clear();

            // Sorting converts each KONTO to Int64, so any non-numeric account number left in the
            // list throws here.
            var ListeStammSachkontenOrdered = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(StammSachkonten => Convert.ToInt64(StammSachkonten.KONTO));
            thirdPartyProvidersImport.ListeStammSachkonten = ListeStammSachkontenOrdered.ToList();

            List<Sachkonto> uniqueSachkonto = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();

            // Sub-accounts are ordered by their KONTO value as set by
            // UnterkontoSachkontoErmitteln.
            var ListeStammUnterkontenOrdered = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(StammUnterkonto => Convert.ToInt64(StammUnterkonto.KONTO));
            thirdPartyProvidersImport.ListeStammUnterkonten = ListeStammUnterkontenOrdered.ToList();
          
        }

        /// <summary>
        /// Collects addresses from anschriftgueltigkeit.csv by fixed column positions, not from
        /// index.xml: 3 holds the account number, 2 the type, 4 the name, 8 the short name, 13 and
        /// 14 postal code and place, 15 to 17 the street parts, 26 and 28 the country fields.
        /// </summary>
        private void PersonenAnschrift(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            List<string[]> listContent = Faktoren.PrepareData(path, new string[] { ";" }, encoding);




            foreach (var line in listContent)
            {
                Personenkonto personenkonto = new Personenkonto();
                // Any error in a row, such as too few columns, drops that row without notice; an
                // address already stored for the key is never replaced by a later row.
                try        
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.AltKonto = line[3].Replace("\"", "");
                    double convert_val;
                    if (double.TryParse(personenkonto.AltKonto, out convert_val))
                    {
                        personenkonto.AltKonto = convert_val.ToString();
                    }

                    // KONTO is computed, but Personenkonten later reads only the key and the
                    // address fields. With a multiplier above 1, a converted number that does not
                    // parse as Int64 throws and the row is dropped.
                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        // The multiplier widens person account numbers. Example: 12345 times 10 is
                        // 123450.
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    personenkonto.TypKonto = line[2].Replace("\"", "");
                    personenkonto.BEZEICHNUNG = line[4].Replace("\"", "");
                    personenkonto.KURZBEZ = line[8].Replace("\"", "");
                    personenkonto.PLZ = line[13].Replace("\"", "");
                    // Street example: street Hauptstr, number 12,00 and suffix a give "Hauptstr
                    // 12a"; the suffix follows the number without a space.
                    personenkonto.ORT = line[14].Replace("\"", "");
                    // The ",00" suffix that the export appends to numeric house-number fields is
                    // removed.
                    personenkonto.STRASSE = line[15].Replace("\"", "") + " " + line[16].Replace("\"", "").Replace(",00", "") + line[17].Replace("\"", "").Replace(",00", "");
                    // Country fields exist only in longer rows; a row with fewer than 29 columns
                    // keeps its address without country.
                    if (line.Length > 28)
                    {
                        personenkonto.LAND = line[26].Replace("\"", "");
                        personenkonto.LandIsoCode = line[28].Replace("\"", "");
                    }
                    // The first address per raw account number wins. The key is the normalised
                    // AltKonto, which Personenkonten uses for its lookup.
                    if (!this.Dict_Anschrift.ContainsKey(personenkonto.AltKonto))
                    {
                        Dict_Anschrift.Add(personenkonto.AltKonto, personenkonto);
                    }
                }
                catch (Exception)
                {
                }
            }
            listContent.Clear();
        }

        /// <summary>
        /// Collects one bank connection per account from bankverbindung.csv by fixed columns: 2
        /// account number, 5 IBAN, 6 bank account, 8 bank code, 10 SWIFT, 11 bank name. Unlike
        /// PersonenAnschrift, errors go to ErrorResult, whose answer decides whether the rest of
        /// the file is read.
        /// </summary>
        private void PersonenBankenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            List<string[]> listContent = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int counter = 0;
            foreach (var line in listContent)
            {
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    personenkonto.AltKonto = line[2].Replace("\"", "");
                    double convert_val;
                    if (double.TryParse(personenkonto.AltKonto, out convert_val))
                    {
                        personenkonto.AltKonto = convert_val.ToString();
                    }

                    personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                    if (faktoren.Multiplikator_Personenkonten > 1)
                    {
                        personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                    }
                    personenkonto.IBAN1 = line[5].Replace("\"", "");
                    personenkonto.BANKKONTO1 = line[6].Replace("\"", "");
                    personenkonto.BLZ1 = line[8].Replace("\"", "");
                    personenkonto.SWIFT1 = line[10].Replace("\"", "");
                    personenkonto.BANKNAME1 = line[11].Replace("\"", "");

                    // Only the first bank connection per account is kept.
                    if (!Dict_Bankenstamm.ContainsKey(personenkonto.AltKonto))
                    {
                        Dict_Bankenstamm.Add(personenkonto.AltKonto, personenkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, counter).ToString() == "OK") continue;
                    else return;
                }
            }
            listContent.Clear();

        }

        /// <summary>
        /// Builds debtor and creditor accounts from personenkonto.csv using Dict_Personenkonten,
        /// merges the address, bank and consolidation data collected earlier, adds the prefix and
        /// sorts both lists by number.
        /// </summary>
        private void Personenkonten(string path ,  Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> listContent = Faktoren.PrepareData(path, new string[] { ";" }, encoding);


            int counter = 0;
            foreach (var line in listContent)
            {
                Personenkonto personenkonto = new Personenkonto();
                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int I;
                    // Without a Kontonummer field every row is skipped and both lists stay as they
                    // were.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Kontonummer", out I))
                    {
                        personenkonto.AltKonto = line[I].Replace("\"", "");
                        double convert_val;
                        if (double.TryParse(personenkonto.AltKonto, out convert_val))
                        {
                            personenkonto.AltKonto = convert_val.ToString();
                        }
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (double.TryParse(personenkonto.KONTO, out convert_val))
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // Accounts outside the full debtor-to-creditor range after multiplying
                            // ask the user; OK lists the account and continues, any other answer
                            // ends the whole person import.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Example with an assumed range of 10000 to 999999: account 12345
                                // times 10 gives 123450 and passes, while a converted account of
                                // 1234567 would ask the user.
                                if ((personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK))
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else { return; }
                            }
                        }
                        else
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            continue;
                        }
                    }
                    else { continue; }
                    // The optional fields are read only when index.xml names them; a missing field
                    // leaves the property unset.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Kontenart", out I))
                    {
                        personenkonto.TypKonto = line[I].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Bezeichnung", out I))
                    {
                        personenkonto.BEZEICHNUNG = line[I].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Geschäftspartner.Anzeigename", out I))
                    {
                        personenkonto.KURZBEZ = line[I].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Umsatzsteuer_Ident_Nummer", out I))
                    {
                        personenkonto.USTID = line[I].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("Personenkonto.Steuernummer", out I))
                    {
                        personenkonto.STEUERNUMMER = line[I].Replace("\"", "");
                    }
                    //// AnSCHRIFT
                    if (this.Dict_Anschrift.ContainsKey(personenkonto.AltKonto))
                    {
                        // The lookup uses the normalised AltKonto, the same form PersonenAnschrift
                        // stores, so leading zeros do not block a match; a missing key leaves the
                        // address empty. Bank data below follows the same rule.
                        personenkonto.PLZ = Dict_Anschrift[personenkonto.AltKonto].PLZ;
                        personenkonto.ORT = Dict_Anschrift[personenkonto.AltKonto].ORT;
                        personenkonto.STRASSE = Dict_Anschrift[personenkonto.AltKonto].STRASSE;
                        personenkonto.LAND = Dict_Anschrift[personenkonto.AltKonto].LAND;
                        personenkonto.LandIsoCode = Dict_Anschrift[personenkonto.AltKonto].LandIsoCode;
                    }
                    ////BANKENSTAMM
                    if (this.Dict_Bankenstamm.ContainsKey(personenkonto.AltKonto))
                    {
                        personenkonto.IBAN1 = Dict_Bankenstamm[personenkonto.AltKonto].IBAN1;
                        personenkonto.BANKKONTO1 = Dict_Bankenstamm[personenkonto.AltKonto].BANKKONTO1;
                        personenkonto.BLZ1 = Dict_Bankenstamm[personenkonto.AltKonto].BLZ1;
                        personenkonto.SWIFT1 = Dict_Bankenstamm[personenkonto.AltKonto].SWIFT1;
                        personenkonto.BANKNAME1 = Dict_Bankenstamm[personenkonto.AltKonto].BANKNAME1;
                    }
                    ////VERDICHTUNGSKONTEN
                    if (personenkonto.TypKonto == "D")
                    {
                        // Only the exact type "D" reaches this branch; "K", an empty type or any
                        // other value goes to the creditor list.
                        string VERDICHTKONTO = string.Empty;
                        // The key is the debtor prefix concatenated with AltKonto, the same form
                        // Verdichtungskonten builds; a missing key leaves VERDICHTKONTO empty.
                        if (Dict_Verdichtung.ContainsKey(faktoren.Praefix_Debitor + personenkonto.AltKonto))
                        {
                            VERDICHTKONTO = Dict_Verdichtung[faktoren.Praefix_Debitor + personenkonto.AltKonto];
                        }
                        personenkonto.VERDICHTKONTO = VERDICHTKONTO;
                        // The consolidation account is converted like a ledger account; an empty
                        // value stays empty and is not extended.
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO,faktoren.KrWechselAktiv);
                        // A converted consolidation account that is not a whole number throws here
                        // and goes to ErrorResult.
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO)) { personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren); }
                        // The prefix is added after all range checks, and the sort below needs a
                        // prefixed KONTO that is still numeric.
                        personenkonto.KONTO = faktoren.Praefix_Debitor + personenkonto.KONTO;
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                    }
                    else
                    {
                        string VERDICHTKONTO = string.Empty;
                        if (Dict_Verdichtung.ContainsKey(faktoren.Praefix_Kreditor + personenkonto.AltKonto))
                        {
                            VERDICHTKONTO = Dict_Verdichtung[faktoren.Praefix_Kreditor + personenkonto.AltKonto];
                        }
                        personenkonto.VERDICHTKONTO = VERDICHTKONTO;
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        if(!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO)) { personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren); }
                        personenkonto.KONTO = faktoren.Praefix_Kreditor + personenkonto.KONTO;
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                    }
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, counter).ToString() == "OK") continue;
                    else return;
                }
            }

            try
            {
                // Sorting needs every prefixed KONTO to parse as Int64. If one does not, the
                // message shows the error and the lists keep their insertion order.
                var ListeStammDebitorenOrdered = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(StammDebitoren => Convert.ToInt64(StammDebitoren.KONTO));
                thirdPartyProvidersImport.ListeStammDebitoren = ListeStammDebitorenOrdered.ToList();

                var ListeStammKreditorenerOrdered = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(StammKreditoren => Convert.ToInt64(StammKreditoren.KONTO));
                thirdPartyProvidersImport.ListeStammKreditoren = ListeStammKreditorenerOrdered.ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Personenkonten");
            }

        }



        /// <summary>
        /// Reads the posting file once to map each person account to its consolidation account and
        /// to fill the skip list of kontenrahmen_Alt, then adds four fixed accounts scaled to the
        /// old ledger account length.
        /// </summary>
        private void Verdichtungskonten(string path,Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            #region
            // The skip list is rebuilt on every run so that stale entries from an earlier import
            // cannot suppress postings.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            #endregion
            // The rows come from the shared cache, so Buchungen later sees the same parsed rows.
            List<string[]> listContent = GetBuchungen(path);

            int counter = 0;
            foreach (var line in listContent)
            {
                // counter is the one-based row number passed to ErrorResult.
                counter++;
                Buchung buch = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    // Columns 19, 22 and 23 are fixed positions in FibuKontierung.csv for the
                    // consolidation account, account type and person account; index.xml is not
                    // consulted here.
                    string tmpKonto = line[23].Replace("\"", "");
                    // Rows without a person account are skipped, so only customer and supplier
                    // postings feed the map and the skip list.
                    if (tmpKonto == string.Empty) continue;
                    string KontenART = line[22].Replace("\"", "");

                    if (tmpKonto != string.Empty)
                    {
                        buch.AltKonto = tmpKonto;
                        buch.KONTO = buch.AltKonto;
                    }
                    if (KontenART == "D")
                    {
                        // The key gets the same prefix as the person account, so Dict_Verdichtung
                        // is keyed by prefixed number. Personenkonten builds its lookup key the
                        // same way from prefix and AltKonto.
                        buch.KONTO = faktoren.Praefix_Debitor + buch.AltKonto;
                    }
                    else if (KontenART == "K")
                    {
                        buch.KONTO = faktoren.Praefix_Kreditor + buch.AltKonto;
                    }

                    // The consolidation account is taken from column 19 as written, with only
                    // quotes removed.
                    string tmpVerdichtungskonto = line[19].Replace("\"", "");
                    // The first consolidation account seen for an account wins; later lines with
                    // another value are ignored.
                    if (!Dict_Verdichtung.ContainsKey(buch.KONTO))
                    {
                        Dict_Verdichtung.Add(buch.KONTO, tmpVerdichtungskonto);
                    }
                    // Every consolidation account found in the postings is marked as a skip
                    // account, so Buchungen and BuchungenSaldovortraege later drop lines on these
                    // accounts.
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(tmpVerdichtungskonto)) { kontenrahmen_Alt.dictSkipkonten.Add(tmpVerdichtungskonto,0); }
                }
                catch (Exception ex)
                {
                    // Any answer other than "OK" stops the method before the fixed skip accounts
                    // are added.
                    if (buch.ErrorResult(ex, counter).ToString() == "OK")
                        continue;
                    else return;
                }
            }
            // The factor scales the four-digit base numbers to the old ledger account length.
            // Example: length 6 gives factor 100, so 9000 becomes 900000. Lengths outside 4 to 10
            // keep factor 1.
            int skipkontofaktor = 1;

            // For length 7 the factor is 1000, so the fixed accounts become 9000000, 9007000,
            // 9008000 and 9009000.
            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
            { skipkontofaktor = 1; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
            { skipkontofaktor = 10; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
            { skipkontofaktor = 100; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
            { skipkontofaktor = 1000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
            { skipkontofaktor = 10000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
            { skipkontofaktor = 100000; }
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
            { skipkontofaktor = 1000000; }
            // These fixed accounts scaled to the old length are always added to the skip list, so
            // postings on them are never imported.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9000 * skipkontofaktor)))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9000 * skipkontofaktor)), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9007 * skipkontofaktor)))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9007 * skipkontofaktor)), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9008 * skipkontofaktor)))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9008 * skipkontofaktor)), 0); }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString((9009 * skipkontofaktor)))) { kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString((9009 * skipkontofaktor)), 0); }
        }

        /// <summary>
        /// Turns each posting row into a Buchung against the clearing account, using Dict_Buchungen
        /// positions: skip-listed accounts, zero accounts and zero amounts are dropped, rejected
        /// accounts are listed, and debtor or creditor rows receive their prefix.
        /// </summary>
        private void Buchungen(string path,Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> listContent = GetBuchungen(path);
            int counter = 0;
            foreach (var line in listContent)
            {
                // Incremented before any check, so the number reported by ErrorResult matches the
                // row's position in the file.
                counter++;
                Buchung buch = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                // Reset for each row, so a row without a person account posts to its ledger
                // account.
                string AltKontoinPersonenkonto = string.Empty;
                string PersonenKontenart = string.Empty;
                try
                {
                    buch.MANDANT = faktoren.Mandant_Nummer_Neu;


                    int I;
                    // Without a Kontonummer field for the ledger account every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sachkonto.Kontonummer", out I))
                    {
                        buch.AltKonto = line[I].Replace("\"", "");
                        double convert_val;
                        if (double.TryParse(buch.AltKonto, out convert_val))
                        {
                            buch.AltKonto = convert_val.ToString();
                        }
                        // Person account number and type are optional fields; when index.xml lacks
                        // them, every row is treated as a ledger posting.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Personenkonto.Kontonummer", out I))
                        {
                            AltKontoinPersonenkonto = line[I].Replace("\"", "");
                            if (double.TryParse(AltKontoinPersonenkonto, out convert_val))
                            {
                                AltKontoinPersonenkonto = convert_val.ToString();
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Personenkonto.Kontenart", out I))
                        {
                            PersonenKontenart = line[I].Replace("\"", "");
                        }
                        // A filled person account overrides the general-ledger account, so
                        // customer and supplier lines post to the person account and the ledger
                        // number is only used for skip and range checks on plain ledger postings.
                        if (AltKontoinPersonenkonto != string.Empty)
                        {
                            buch.AltKonto = AltKontoinPersonenkonto;
                        }
                        bool chk = false;
                        // A non-numeric account, such as one with letters, is checked against the
                        // skip list as written.
                        if (double.TryParse(buch.AltKonto, out convert_val))
                        {
                            // Skip keys are stored without leading zeros, so numeric accounts are
                            // normalised through Int64 before the lookup.
                            chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buch.AltKonto).ToString());
                        }
                        else { chk = kontenrahmen_Alt.SkipKonto_Check(buch.AltKonto); }
                        if (chk)
                        {
                            continue;
                        }
                        // Ermitteln_Konto derives the new account from the booking, faktoren and
                        // kontenrahmen_Alt; it may also set Abgelehnt, which the checks below
                        // read.
                        buch.KONTO = buch.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // A booking whose converted account equals the raw person account number
                        // and falls below the debtor range was not mapped into the person range,
                        // so it is rejected and listed for the user.
                        if (AltKontoinPersonenkonto == buch.KONTO && Convert.ToInt64(buch.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                        {
                            buch.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buch); continue;
                        }
                        // Only Ermitteln_Konto can have set Abgelehnt here, because the check
                        // above continues whenever it sets the flag itself.
                        if (buch.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buch); continue;
                        }
                        // Ermitteln_Konto can yield 0 for accounts that should not be transferred;
                        // these lines are dropped silently. A non-numeric KONTO throws here and
                        // goes to ErrorResult.
                        if (Convert.ToInt64(buch.KONTO) == 0) { continue; }
                        
                        // The prefix comes after the zero test; with a prefix of 1, a zero account
                        // would read "10" and pass. Any type other than D or K makes the row a
                        // ledger posting "S".
                        if (PersonenKontenart == "D")
                        {
                            buch.KONTO = faktoren.Praefix_Debitor + buch.KONTO;
                            buch.TypKonto = "D";
                        }
                        else if (PersonenKontenart == "K")
                        {
                            buch.KONTO = faktoren.Praefix_Kreditor + buch.KONTO;
                            buch.TypKonto = "K";
                        }
                        else { buch.TypKonto = "S"; }

                    }
                    else { continue; }

                    // The original contra account is left empty and the posting key is the same
                    // fixed value for every line.
                    buch.AltGegenkonto = string.Empty;

                    // Every posting goes against the single clearing account (Aufbereitungsart
                    // "Verrechnungskonto"), so each line is booked individually with no original
                    // contra account.
                    buch.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    buch.BUCHUNGSSL = "4";

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuBeleg.Belegdatum", out I))
                    {
                        buch.BELEGDATUM  = line[I].Replace("\"", "");
                        // Convert.ToDateTime uses the current culture; a document date that does
                        // not parse throws and the row goes to ErrorResult before any amount is
                        // read.
                        buch.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buch.BELEGDATUM), faktoren);
                    }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode.von", out I))
                        {
                            buch.BUCHUNGSDATUMTAG = line[I].Replace("\"", "");
                            // DateTime.Parse depends on the current culture; the date text must
                            // match it or the line goes to ErrorResult.
                            buch.KaldenderJahrJahr = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Year.ToString();
                            buch.KaldenderJahrMonat = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Month.ToString();
                            // WjMonat gets the calendar month of the period start, e.g. 7 for
                            // 01.07.2017 under a German culture, not a month counted from the
                            // fiscal-year start.
                            buch.WjMonat = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Month;
                        }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuBeleg.Belegnummer", out I))
                    {
                        buch.BELEGNR = line[I].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Buchungstext", out I))
                    {
                        // Semicolons are removed from the posting text as well as quotes.
                        buch.BUCHUNGSTEXT = line[I].Replace("\"", "").Replace(";", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Betrag_Hauswährung", out I))
                    {
                        buch.BETRAG = Convert.ToDouble(line[I].Replace("\"", ""));
                        if (buch.BETRAG == 0) { continue; }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.S/H", out I))
                    {
                        // Any value other than "H", including an empty one, counts as Soll and
                        // leaves the amount positive.
                        buch.BetragVorzeichen = line[I].Replace("\"", "");
                        if (buch.BetragVorzeichen == "H")
                        {
                            // A Haben amount is stored negative, so BETRAG carries the sign from
                            // here on. Example: 100.00 with "H" becomes -100.00 in both BETRAG and
                            // BetragHaben.
                            buch.BETRAG = buch.BETRAG * -1;
                            buch.BetragHaben = buch.BETRAG;
                        }
                        else { buch.BetragSoll = buch.BETRAG; }
                    }

                    
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Währung.Währung", out I))
                    {
                        // Removing "EUR" leaves an empty id for home-currency lines, so only
                        // non-EUR lines take the foreign-currency branch.
                        buch.WAEHRUNGSID = line[I].Replace("\"", "").Replace("EUR", string.Empty);
                        if (buch.WAEHRUNGSID != string.Empty)
                        {
                            //FW Buchung
                            //5; 1000; 20180103; 20170101; 20171231; 1600; 20171129; ; ; 21; 20171129; 43.1; 1; 0.05; 0; 0; 0.95; 1; 15.53; 20; 1
                            //21; 21; EUR; 20171129; 0.95; +; 16.48;

                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("FibuKontierung.Betrag_Belegwährung", out I))
                            {
                                // The foreign amount follows the same sign rule as the home
                                // amount; with "H", both BetragFW and BetragFWHaben become
                                // negative.
                                buch.BetragFW = Convert.ToDouble(line[I].Replace("\"", ""));
                                if (buch.BetragVorzeichen == "H")
                                {
                                    buch.BetragFWHaben = buch.BetragFW * -1;
                                    buch.BetragFW = buch.BetragFWHaben;
                                }
                                else { buch.BetragFWSoll = buch.BetragFW; }
                                // The rate is foreign amount divided by home amount, rounded to 8
                                // places and made positive. Example: BetragFW 16.48, BETRAG 15.53
                                // gives a WKURS of 1.06117192. BETRAG is nonzero here because zero
                                // amounts were skipped above.
                                buch.WKURS = Convert.ToString(Math.Abs(Math.Round(buch.BetragFW / buch.BETRAG, 8)));
                                // With a zero foreign amount the posting falls back to a plain
                                // home-currency posting. Otherwise BETRAG is replaced by the
                                // signed foreign amount, so the rate must be computed before this
                                // line.
                                if (buch.BetragFW == 0) { buch.WKURS = string.Empty; buch.WAEHRUNGSID = string.Empty; }
                                else { buch.BETRAG = buch.BetragFW; }                                    
                            }                 

                           
                        }
                        
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SteuerschlüsselGültigkeit.Prozentsatz", out I))
                    {
                        // The tax percentage and the tax key text go unchanged into the two free
                        // fields.
                        buch.BU_FREIESFELD1 = line[I].Replace("\"", "");
                    }

                   
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschlüssel.Schlüssel", out I))
                    {
                        buch.BU_FREIESFELD2 = line[I].Replace("\"", "");
                    }

                    // Only rows that passed every check reach the list; each one carries account,
                    // contra account, dates, amount and sign.
                    thirdPartyProvidersImport.ListeBuchung.Add(buch);
                }
                catch (Exception ex)
                {
                    // Any answer other than "OK" from ErrorResult ends the posting import; rows
                    // already added stay in ListeBuchung.
                    if (buch.ErrorResult(ex, counter).ToString() == "OK") continue;
                    else return;
                }

            }
        }

        /// <summary>
        /// Reads opening balances from kontoblattgeschaeftsjahr.csv using Dict_Saldovortraege and
        /// books each nonzero balance against the opening-balance account for its type.
        /// </summary>
        private void BuchungenSaldovortraege(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Without field positions from index.xml no opening balances are read;
            // DatenfelderErmitteln must run first.
            if (thirdPartyProvidersImport.Dict_Saldovortraege.Count > 0)
            {
                List<string[]> listContent = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
                int counter = 0;
                foreach (var line in listContent)
                {
                    Buchung buch = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    try
                    {
                        buch.MANDANT = faktoren.Mandant_Nummer_Neu;
                        int I;
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Sachkonto.Kontonummer", out I))
                        {
                            double convert_val;
                            // Example: an empty ledger column with "0012345" in the next column
                            // gives AltKonto "12345".
                            if (string.IsNullOrEmpty(line[I].Replace("\"", "")))
                            {
                                // When the ledger account column is empty, the next column is
                                // taken as the account number, which assumes the person account
                                // follows the ledger account in this file.
                                buch.AltKonto = line[I + 1].Replace("\"", "");
                                if (double.TryParse(buch.AltKonto, out convert_val))
                                {
                                    buch.AltKonto = convert_val.ToString();
                                }
                            }
                            else { buch.AltKonto = line[I].Replace("\"", ""); }
                            long w = 0;
                            // Lines whose account is not a whole number, such as a header or a
                            // dotted sub-account, are skipped before any conversion.
                            if (!long.TryParse(buch.AltKonto, out w))
                            { continue; }
                            // Convert.ToInt64 strips leading zeros, so "00012345" becomes "12345"
                            // before the skip check and conversion.
                            buch.AltKonto = Convert.ToInt64(buch.AltKonto).ToString();
                            bool chk = false;
                            // AltKonto parsed as a whole number just above, so the first branch is
                            // always taken here.
                            if (double.TryParse(buch.AltKonto, out convert_val))
                            {
                                chk = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buch.AltKonto).ToString());
                            }
                            else { chk = kontenrahmen_Alt.SkipKonto_Check(buch.AltKonto); }
                            if (chk)
                            {
                                continue;
                            }
                            buch.KONTO = buch.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buch.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buch); continue;
                            }
                            // Empty or zero converted accounts are dropped without a note.
                            if (string.IsNullOrEmpty(buch.KONTO) || buch.KONTO == "0") { continue; }
                        }

                        // The fiscal-year start from the file serves as both document date and
                        // posting date, so every balance is dated on that day; a date that does
                        // not parse with the current culture throws into ErrorResult.
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Geschäftsjahr.Beginn-Datum", out I))
                        {
                            buch.BELEGDATUM = line[I].Replace("\"", "");

                            buch.BUCHUNGSDATUMTAG = line[I].Replace("\"", "");
                            buch.KaldenderJahrJahr = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Year.ToString();
                            buch.KaldenderJahrMonat = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Month.ToString();
                            buch.WjMonat = DateTime.Parse(buch.BUCHUNGSDATUMTAG).Month;
                        }

                        // The first amount field name is preferred, and the second is used only
                        // when index.xml lacks the first; a zero balance in either drops the row.
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("KontoblattGeschäftsjahr.Anfangssaldo_HW", out I))
                        {
                            buch.BETRAG = Convert.ToDouble(line[I].Replace("\"", ""));
                            // Zero opening balances are not carried forward.
                            if (buch.BETRAG == 0) { continue; }
                        }
                        else
                            if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Anfangssaldo_Hauswaehrung", out I))
                            {
                                buch.BETRAG = Convert.ToDouble(line[I].Replace("\"", ""));
                                if (buch.BETRAG == 0) { continue; }
                            }
                        // Sign fields follow the same preference; with neither present the amount
                        // stays as read and BetragSaldovortrag is not set.
                        if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("KontoblattGeschäftsjahr.Anfangssaldo_S/H", out I))
                        {
                            buch.BetragVorzeichen = line[I].Replace("\"", "");
                            // 'H' => negativer Saldovortrag
                            if (buch.BetragVorzeichen == "H"){buch.BETRAG = buch.BETRAG * -1;}
                            buch.BetragSaldovortrag = buch.BETRAG;
                        }
                        else
                            if (thirdPartyProvidersImport.Dict_Saldovortraege.TryGetValue("Soll/Haben-Kz.", out I))
                        {
                            buch.BetragVorzeichen = line[I].Replace("\"", "");

                            // 'H' => negativer Saldovortrag
                            if (buch.BetragVorzeichen == "H")
                            {
                                buch.BETRAG = buch.BETRAG * -1;
                            }
                            buch.BetragSaldovortrag = buch.BETRAG;
                            
                        }

                        buch.BELEGNR = string.Empty;
                        buch.BUCHUNGSTEXT = "Saldovortrag";
                        // Opening balances get a fixed text, no document number and their own
                        // fixed posting key.
                        buch.BUCHUNGSSL = "7";

                       

                        // Debtor or creditor is decided by range: the raw account times
                        // Multiplikator_Personenkonten is compared with the new debtor and
                        // creditor ranges. Example: raw 12345 with multiplier 10 gives 123450.
                        // Accounts outside both ranges count as ledger accounts.
                        if (Convert.ToInt64(buch.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buch.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buch.TypKonto = "D";
                        }
                        else if (Convert.ToInt64(buch.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Kreditoren & Convert.ToInt64(buch.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            // Reached only when the debtor range did not match; each range test
                            // evaluates both bounds with &.
                            buch.TypKonto = "K";
                        }
                        else { buch.TypKonto = "S"; }
                        


                        if (buch.TypKonto == "D")
                        {
                            // The prefix is added only after the range test, because a prefixed
                            // number would no longer fall inside the numeric ranges.
                            buch.KONTO = faktoren.Praefix_Debitor + buch.KONTO;
                            // The contra account depends on the type, so debtor, creditor and
                            // ledger balances each go to their own opening-balance account.
                            buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (buch.TypKonto == "K")
                        {
                            buch.KONTO = faktoren.Praefix_Kreditor + buch.KONTO;
                            buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else { buch.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }

                        // Each added balance already has its prefix, its type and the contra
                        // account for that type.
                        thirdPartyProvidersImport.ListeBuchung.Add(buch);
                    }
                    catch (Exception ex)
                    {
                        // Any answer other than "OK" from ErrorResult ends the balance import;
                        // rows already added stay in ListeBuchung.
                        if (buch.ErrorResult(ex, counter).ToString() == "OK") continue;
                        else return;
                    }
                }
                listContent.Clear();
            }
        }

        
    }
}
