/*
 * Converts an export of three semicolon-separated .asc files plus index.xml into the import lists
 * for accounts, sub-accounts, customers, suppliers, postings and balances. CanConvert requires all
 * four files, and MandantenstammAusWirtschaftsjahr builds a single client record from index.xml
 * and kto.asc. DatenEinlesen reads the column layout from index.xml into three name-to-index
 * dictionaries and registers skip accounts. It then calls Kontenstamm, then Buchungen or
 * Buchungen_Saldenliste depending on the posting mode, and finally Saldenliste. Kontenstamm fills
 * Dict_Beschriftungen, which Saldenliste reads for labels, so that order must hold. Most remaining
 * members are fixed option flags for the host.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;


namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Provider for the construction-industry tax-audit export. It reads kto.asc (accounts),
    /// buchsa.asc (postings) and mowert.asc (monthly values). Column positions come from index.xml,
    /// not from fixed offsets.
    /// </summary>
    class BauSu : IThirdPartyProvider
    {
        /// <summary>
        /// Starts as true and, unlike most flags here, has a setter, so the caller can change it.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// A constant preparation label. It matches how the posting methods work: Buchungen and the
        /// monthly postings of Buchungen_Saldenliste put faktoren.Neu_Skr_VerrechnungsKonto as
        /// counter account on every movement.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "Verrechnungskonto";
            }
        }
        public bool Automatically { get; set; }
        /// <summary>
        /// A plain settable flag with the default false; the methods in this class do not set it.
        /// </summary>
        public  bool Buchungskreisverwaltung
        {
            get; set;
        }

        /// <summary>
        /// Fixed to true. Buchungen fills KOST1/GKOST1 and KOST2/GKOST2 from the KOST and KTR
        /// columns when index.xml lists them, and maps the values through Dict_Kost1 and Dict_Kost2
        /// where a mapping exists.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                return true;
            }
        }
        /// <summary>
        /// Fixed to false; none of the import methods below reads a tax column from the export.
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Both asset-accounting flags are false, and DatenEinlesen looks for no asset file among
        /// the .asc files.
        /// </summary>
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

        /// <summary>
        /// Reported as enabled and checked. DatenEinlesen still takes buchsa.asc only when
        /// faktoren.Chk_Buchungen is set.
        /// </summary>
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

        /// <summary>
        /// Customers and suppliers both come from the kto.asc rows whose type is not "s".
        /// Kontenstamm splits them at faktoren.Neu_Skr_Bis_Debitoren.
        /// </summary>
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

        /// <summary>
        /// The general-ledger flags are true; the "s" rows of kto.asc become Sachkonto entries in
        /// Kontenstamm.
        /// </summary>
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
        /// Reported as checked but not enabled; the client record itself comes from
        /// MandantenstammAusWirtschaftsjahr.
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
        /// Both open-item flags are false; no open-item data is read from the export.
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


        /// <summary>
        /// kto.asc is used only when faktoren.Chk_Sachkonten is set, which DatenEinlesen checks
        /// while it locates the files.
        /// </summary>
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

        /// <summary>
        /// mowert.asc is used only when faktoren.Chk_Saldenlisten is set. It feeds the balance
        /// lists and, in posting mode 1, the monthly postings as well.
        /// </summary>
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

        /// <summary>
        /// Fixed to false; this provider handles no document files.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Fixed to true. Buchungen writes the raw counter account to BU_FREIESFELD1 and its
        /// converted number to BU_FREIESFELD2.
        /// </summary>
        public bool FreieFelder
        {
            get { return true; }
        }

        /// <summary>
        /// Fixed to true. DatenEinlesen also adds its own list of skip accounts to
        /// kontenrahmen_Alt.dictSkipkonten before any file is read.
        /// </summary>
        public bool skipKonten_Standard
        {
            get { return true; }
        }

        /// <summary>
        /// Prefix handling is off: every prefix flag here is false and both prefix values are 0.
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
        /// BauSu does not override ToString, so this returns the full type name
        /// "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.BauSu". Callers in this class take
        /// the part after the last dot, "BauSu", as the provider name.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                return this.ToString();
            }
        }
        /// <summary>
        /// Code page 1252 is used for every .asc read in this class, so umlauts in account names
        /// and posting texts survive.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);


        /// <summary>
        /// All four files must be present. Names are compared in lower case, so "KTO.ASC" also
        /// matches. Any one file missing returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The expected names are written in lower case because each found name is lowered
            // before the comparison.
            string Kontenstamm = "kto.asc";
            string Buchungen = "buchsa.asc";
            string Salden = "mowert.asc";
            string index = "index.xml";
            bool bKonten = false;
            bool bBuchungen = false;
            bool bSalden = false;
            bool bIndex = false;

            // Only file names are compared, not folders, so the four files may sit in different
            // directories. A name listed twice just sets its flag again.
            foreach (string item in FremdanbieterInfos)
            {
                // FileInfo is used only to cut the name off the path, and the file does not have
                // to exist. An empty or malformed entry makes the constructor throw.
                FileInfo finfo = new FileInfo(item);
                if (finfo.Name.ToLower().Equals(Buchungen))
                {
                    bBuchungen = true;
                }
                if (finfo.Name.ToLower().Equals(Kontenstamm))
                {
                    bKonten = true;
                }
                if (finfo.Name.ToLower().Equals(Salden))
                {
                    bSalden = true;
                }
                if (finfo.Name.ToLower().Equals(index))
                {
                    bIndex = true;
                }
            }
            // The non-short-circuit & gives the same result as && here. An empty list leaves all
            // four flags false, so the result is false.
            return ((bBuchungen & bKonten) & bSalden) & bIndex;
        }



        public List<string> EmbeddedProvider()
        {
            // A new list is built on each call. It holds the single name that SetControls compares
            // against.
            List<string> abc = new List<string>();
            //Fremdprogramm
            abc.Add("BauSu");

            return abc;
        }

        /// <summary>
        /// Returns true only when ProviderName exactly matches an entry of EmbeddedProvider; the
        /// comparison is case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // Starts false, so a name that matches no entry, null included, returns false.
            bool bTraffic = false;

            // The initial empty list is replaced at once by the result of EmbeddedProvider.
            List<string> prov = new List<string>();
            prov = this.EmbeddedProvider();

            // The loop stops at the first match. With one entry it amounts to a single ordinal
            // string comparison.
            foreach (string item in prov)
            {
                if (item == ProviderName)
                {
                    bTraffic = true;
                    break;
                }
            }

            return bTraffic;
        }

        /// <summary>
        /// Builds a single Mandantenstamm from the export: name and place from index.xml, key
        /// accounts and account lengths from kto.asc. The list always holds exactly one item.
        /// Failures are reported through item.Result and an empty Mandantennummer.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {

            // The returned list; every return path below adds the same single item to it.
            List<Mandantenstamm> mandanten = new List<Mandantenstamm>();
            FileInfo file;
            // Analyse supplies the manual provider check and the error dialog used below.
            Analyse analyse = new Analyse();

            // One Mandantenstamm collects all detected values. The later steps only add to or
            // overwrite its fields.
            Mandantenstamm item = new Mandantenstamm();

            //Fehler in der Meldung wird vom System herausgefunden
            if (ErkennungArt == "manuell")
            {
                // In manual mode, item.Result carries whatever the check leaves in it. Any other
                // value of ErkennungArt, null included, goes to the else branch, which treats the
                // check as passed.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, item);
            }
            else
            {
                item.Result = true;
            }

            // A failed check returns at once only when the error dialog answers "OK". Any other
            // answer skips detection and continues to the saved-record step at the end, with
            // Result still false.
            if (!item.Result)
            {
                //auszusonderende Progamme (Überzeug usw)
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // Every early return in this method clears Mandantennummer in this way before
                    // adding item.
                    item.Mandantennummer = string.Empty;
                    mandanten.Add(item);
                    return mandanten;
                }
            }
            else
            {
                List<string> IndexEnumerable = new List<string>();
                // Exactly one index.xml is expected below PathZeitraum. Two or more mean several
                // fiscal years were exported, and the client is returned as not convertible.
                IndexEnumerable = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // Zero matches also pass this check. The name fields then stay unset, and
                // detection continues with kto.asc.
                if (IndexEnumerable.Count > 1)
                {
                    // The message receives the number of files found and the short class name, for
                    // example 2 and "BauSu".
                    item.Error_AnzahlJahre_Result(IndexEnumerable.Count, NameDerKlasse.Split('.').Last()).ToString();
                    IndexEnumerable.Clear();

                    //Mehr als der Default (aktuelles Wj ist der Standard)
                    item.Mandantennummer = string.Empty;
                    item.Result = false;
                    mandanten.Add(item);
                    return mandanten;
                }

                // The faktoren argument is replaced by a fresh instance, so the caller's object is
                // not changed here. Only Path_Import is set before the field layout is read.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();

                // The layout reader searches below Path_Import for buchsa.asc, so this is the one
                // setting it needs.
                faktoren.Path_Import = PathZeitraum;

                // The field layout is read here, but its result is not used below. Key-account
                // detection works on fixed column positions instead.
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                // After the count check above there is at most one match, so this loop body runs
                // once or not at all.
                foreach (string xdx in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                {
                    file = new FileInfo(xdx);
                    string Mandantennr = file.Directory.Name;

                    List<string> XMLListeLoc = new List<string>();

                    // XmlDocument.Load throws on a malformed file. This call sits outside the try
                    // below, so the exception leaves the method.
                    XmlDocument doc = new XmlDocument();
                    doc.Load(file.FullName);

                    // GetElementsByTagName searches all descendants, so DataSupplier elements at
                    // any depth are collected in document order.
                    XmlNodeList xmlFibuLoc = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                    //DataSupplier
                    for (int Counter = 0; Counter < xmlFibuLoc.Count; Counter++)
                    {
                        // Slashes are removed so closing tags like "</Name>" become "<Name>". The
                        // split below then sees each tag twice.
                        XMLListeLoc.Add(xmlFibuLoc[Counter].InnerXml.Replace("/", ""));
                    }

                    // When there are several DataSupplier entries, each one writes the same item
                    // fields, so the last entry wins.
                    for (int i = 0; i < XMLListeLoc.Count; i++)
                    {
                        // Example: "<Name>A &amp; B<Name><Location>Ulm<Location>" splits into ["",
                        // "A &amp; B", "", "Ulm", ...]. Index 1 is the name and index 3 the place.
                        // Slashes inside the name itself are lost as well.
                        string[] splitsplitResult = XMLListeLoc[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                        // "&amp;" is the XML-escaped ampersand in InnerXml. It is written out as
                        // "und".
                        string Mandantenname1 = splitsplitResult[1].Replace("&amp;", "und");
                        // An entry with fewer than two of the split tags gives fewer than four
                        // parts, and index 3 then throws out of range.
                        string Ort = splitsplitResult[3];

                        // The same text serves as both Name1 and Kurzbezeichnung; it is not
                        // shortened for the short name.
                        item.Name1 = Mandantenname1;
                        item.Kurzbezeichnung = Mandantenname1;
                        item.Ort = Ort;
                        // PathOriginalFibu is the folder that holds index.xml, which may lie below
                        // PathZeitraum rather than be PathZeitraum itself.
                        item.PathOriginalFibu = file.DirectoryName;
                        item.Provider = NameDerKlasse.Split('.').Last();
                        item.Result = true;
                    }
                }


                // From here on, any exception reaches the catch below and returns the client as
                // failed. This includes a failed number conversion during key-account detection.
                try
                {
                    List<string> filsfsdsdfa = new List<string>();
                    List<string> csvCUeberTextDateiListe = new List<string>();
                    List<int> Personenkontenlaenge = new List<int>();
                    List<int> Saldo_Personenkontenlaenge = new List<int>();
                    List<int> Sachkontenlaenge = new List<int>();

                    // Only the first kto.asc enumerated below the path is read.
                    // Directory.EnumerateFiles does not guarantee any particular order.
                    filsfsdsdfa = Directory.EnumerateFiles(PathZeitraum, "kto.asc".ToLower(), SearchOption.AllDirectories).ToList();

                    // Without kto.asc the key accounts are never set, and the length step below
                    // runs on an empty list.
                    if (filsfsdsdfa.Count > 0)
                    {

                        string Buchungskreisnummer = string.Empty;

                        string ErgebnisNeutral = string.Empty;
                        string KapitalUSt = string.Empty;
                        string KapitalVorst = string.Empty;
                        string Kassenkonto = string.Empty;
                        string Gewinnkonto = string.Empty;
                        string Umsatzsteuer = string.Empty;
                        string SKRVersion = string.Empty;

                        int indextest = 2;
                        int kontoindex = 0;

                        // Key-account detection uses fixed positions in kto.asc: column 0 is the
                        // account number, column 1 the type ("s" for general ledger), and column 2
                        // (indextest) the label.
                        csvCUeberTextDateiListe = File.ReadAllLines(filsfsdsdfa[0], encoding).ToList();

                        // Each loop below takes the first "s" row whose lower-cased label starts
                        // with the given text, and stops there. If no row matches, the value stays
                        // empty.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            // Each row is split again for every field it reads. A row with fewer
                            // than three fields, such as a blank line, makes ElementAt throw, and
                            // that ends all detection in the catch below.
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            // The single & evaluates both comparisons. With plain strings it gives
                            // the same result as &&.
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("bank"))
                            {
                                ErgebnisNeutral = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                // The Int64 round trip strips leading zeros, e.g. "00001200"
                                // becomes "1200". A non-numeric number throws and ends all
                                // detection through the outer catch.
                                ErgebnisNeutral = Convert.ToString(Convert.ToInt64(ErgebnisNeutral));
                                break;
                            }
                        }
                        // The same scan with the prefix "forderungen aus l.u.l."; the account
                        // number goes to KapitalUSt.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("forderungen aus l.u.l."))
                            {
                                KapitalUSt = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                KapitalUSt = Convert.ToString(Convert.ToInt64(KapitalUSt));
                                break;
                            }
                        }
                        // The same scan with the prefix "geldtransit"; the account number goes to
                        // KapitalVorst.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("geldtransit"))
                            {
                                KapitalVorst = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                KapitalVorst = Convert.ToString(Convert.ToInt64(KapitalVorst));
                                break;
                            }
                        }
                        // The same scan with the prefix "kasse". It matches any label that starts
                        // with those letters, for example "kasse filiale" as well.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("kasse"))
                            {
                                Kassenkonto = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                Kassenkonto = Convert.ToString(Convert.ToInt64(Kassenkonto));
                                break;
                            }
                        }
                        // The prefixes are compared with lower-cased labels, so each prefix must
                        // itself be lower case, as all seven are.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("edv"))
                            {
                                Umsatzsteuer = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                Umsatzsteuer = Convert.ToString(Convert.ToInt64(Umsatzsteuer));
                                break;
                            }
                        }
                        // The same scan with the prefix "saldenvorträge, sachkonten"; the account
                        // number goes to Gewinnkonto.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();
                            // The umlaut and comma in this prefix only match because kto.asc is
                            // decoded with code page 1252.
                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("saldenvorträge, sachkonten"))
                            {
                                Gewinnkonto = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                Gewinnkonto = Convert.ToString(Convert.ToInt64(Gewinnkonto));
                                break;
                            }
                        }
                        // The last scan uses a long prefix that must match the opening words of
                        // the label exactly, spaces included.
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            string sollsssdfdsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            string ffsdfsdf = csvCUeberTextDateiListe[i].Split(';').ElementAt(indextest).Replace("\"", string.Empty).ToLower();

                            if (sollsssdfdsdf == "s" & ffsdfsdf.StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                            {
                                SKRVersion = csvCUeberTextDateiListe[i].Split(';').ElementAt(kontoindex).Replace("\"", string.Empty);
                                SKRVersion = Convert.ToString(Convert.ToInt64(SKRVersion));
                                break;
                            }
                        }

                        // The seven values are passed in this fixed order. Each variable name
                        // reflects the parameter slot it fills, not the label it was found by.
                        item.SkrParameter(item, ErgebnisNeutral, KapitalUSt, KapitalVorst, Kassenkonto, Umsatzsteuer, Gewinnkonto, SKRVersion);
                        // Art_Laenge_Sachkonten is marked as determined only when a kto.asc was
                        // found.
                        item.Art_Laenge_Sachkonten = "ermittelt";
                    }

                    // Only rows whose type is not "s" are measured here. Their number lengths go
                    // into Sachkontenlaenge, after a numeric parse has removed leading zeros (e.g.
                    // "010000" becomes "10000", length 5).
                    if (csvCUeberTextDateiListe.Count > 0)
                    {
                        for (int i = 0; i < csvCUeberTextDateiListe.Count; i++)
                        {
                            // As in the scans above, a row with only one field throws here and
                            // ends detection in the catch.
                            string sattttt = csvCUeberTextDateiListe[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower();
                            if (sattttt != "s")
                            {
                                string Persvff = csvCUeberTextDateiListe[i].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                double n;
                                if (double.TryParse(Persvff, out n))
                                {
                                    Persvff = n.ToString();
                                }
                                // A number that does not parse keeps its raw length after quote
                                // removal, for example "K100" counts as 4.
                                Sachkontenlaenge.Add(Persvff.Length);
                            }
                        }
                    }
                    // Personenkontenlaenge and Saldo_Personenkontenlaenge are always passed empty
                    // from here.
                    item.Personen_Laengen(item, Personenkontenlaenge, Saldo_Personenkontenlaenge, Sachkontenlaenge);
                    // If length detection marks the client as failed, the client is returned at
                    // once with an empty Mandantennummer.
                    if (!item.Result)
                    {
                        item.Mandantennummer = string.Empty;
                        mandanten.Add(item);
                        return mandanten;
                    }
                    // Art_Laenge_Personenkonten is marked only when the length step produced a
                    // LaengePersonenkonten value.
                    if (!string.IsNullOrEmpty(item.LaengePersonenkonten))
                    {
                        item.Art_Laenge_Personenkonten = "ermittelt";
                    }
                    // The local lists are emptied before leaving; they are not read after this
                    // point.
                    Sachkontenlaenge.Clear();
                    filsfsdsdfa.Clear();
                    csvCUeberTextDateiListe.Clear();
                
            }
            catch (Exception)
            {
                    // Any exception during detection ends here. Result is set to false and
                    // Mandantennummer is cleared, even if index.xml was read successfully.
                    item.Mandantennummer = string.Empty;
                    item.Result = false;
                    mandanten.Add(item);
                    return mandanten;
                }

            }

            // A previously saved client record, if present anywhere below the path, is applied
            // last. It can therefore overwrite what was detected above.
            List<string> xcv_file_file = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            // The path where the failed check did not return with "OK" also reaches this step, so
            // a saved record is applied there as well.
            if (xcv_file_file.Count > 0)
            {
                // All matching files are passed on, and MandantenstammGespeichert works on item
                // directly.
                item.MandantenstammGespeichert(item, xcv_file_file);
            }
            // The single item is added here on the paths that did not return earlier.
            mandanten.Add(item);
            return mandanten;
        }

        /// <summary>
        /// Account number to short label, filled by Kontenstamm and read by Saldenliste.
        /// Kontenstamm must therefore run first. The first label seen for a number wins.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();


        /// <summary>
        /// Maps each field name to its column index, using the VariableLength children of the
        /// matching Table entry in index.xml. The index.xml must sit in the same folder as
        /// buchsa.asc; other locations are not looked at.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The three dictionaries are replaced on every call, so a second call never mixes
            // layouts from two exports.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            // The layout file name is fixed and is combined with the folder of buchsa.asc.
            string Index = "index.xml";

            List<string> mediaErmitteln = new List<string>();
            // If no buchsa.asc exists below Path_Import, the method ends with all three
            // dictionaries empty and shows no message. DatenEinlesen then returns without
            // importing anything.
            mediaErmitteln = Directory.EnumerateFiles(faktoren.Path_Import, "buchsa.asc".ToLower(), SearchOption.AllDirectories).ToList();
            if (mediaErmitteln.Count > 0)
            {
                // DirectoryInfo on the file path, then Parent, gives the folder that contains
                // buchsa.asc.
                DirectoryInfo dir = new DirectoryInfo(mediaErmitteln.First());
                // Example: for "C:\Export\2023\buchsa.asc" the parent is "C:\Export\2023", which
                // is where index.xml must sit.
                dir = dir.Parent;

                

                // When buchsa.asc is found in several folders, only the folder of the first one is
                // checked for index.xml.
                if (File.Exists(Path.Combine(dir.FullName, Index)))
                {

                     XmlDocument doc = new XmlDocument();
                    
                    // The try covers loading and the whole Table loop. A problem outside the
                    // per-table handlers therefore clears all three dictionaries.
                    try
                    {
                        doc.Load(Path.Combine(dir.FullName, Index));

                        // The XPath selects Table elements at any depth below any Media element,
                        // so tables under several Media entries are all read.
                        XmlNodeList nodelist = doc.DocumentElement.SelectNodes("//Media//Table");
                        

                        XmlNode abc;

                        foreach (XmlNode node in nodelist)
                        {
                            //kto.asc
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kto.asc"))
                            {
                                // A missing VariableLength leaves abc null. The foreach below then
                                // throws inside the try, and the catch moves on to the next Table.
                                abc = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    // Count is the 0-based position of the field in each data row,
                                    // and the readers use it as the array index. For example,
                                    // KTO_NR at 0 means item[0].
                                    int Count = 0;
                                    foreach (XmlNode item in abc.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();
                                        try
                                        {
                                            // A child without a Name element is skipped before
                                            // Count++. It therefore does not take up a column
                                            // index.
                                            df.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // If a field name occurs twice, the first column index is
                                        // kept.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(df.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(df.Feld, Count);
                                        }
                                        // Count still advances for a duplicate name, so later
                                        // fields keep their real positions. For example, fields A,
                                        // A, B give A at 0 and B at 2.
                                        Count++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // The continue leaves this Table, so the buchsa.asc and
                                    // mowert.asc checks below are skipped for it. Its URL already
                                    // matched kto.asc, so they could not have matched anyway.
                                    continue;
                                }
                            }
                            // The three URL checks are separate ifs, so each Table is compared
                            // with all three names, and at most one can match a given URL.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("buchsa.asc"))
                            {
                                abc = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // The same column counting as for kto.asc, this time filling
                                    // Dict_Buchungen for buchsa.asc.
                                    int Countawas = 0;
                                    foreach (XmlNode item in abc.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(df.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(df.Feld, Countawas);
                                        }
                                        Countawas++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("mowert.asc"))
                            {

                                // The catch of this block has no continue, but it is the last step
                                // of the loop body, so the effect is the same as in the two blocks
                                // above.
                                abc = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // The same column counting again, filling Dict_Saldenliste for
                                    // mowert.asc.
                                    int zählung = 0;
                                    foreach (XmlNode item in abc.ChildNodes)
                                    {
                                        Datenfeld df = new Datenfeld();

                                        try
                                        {
                                            df.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(df.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(df.Feld, zählung);
                                        }
                                        zählung++;
                                    }
                                }
                                catch (Exception)
                                {
                                }

                            }
                        }
                    }
                    catch (Exception x)
                    {

                        // A missing or unreadable index.xml shows a message. All dictionaries are
                        // emptied, so DatenEinlesen stops the conversion.
                        thirdPartyProvidersImport.Dict_Sachkonten.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        thirdPartyProvidersImport.Dict_Saldenliste.Clear();
                        MessageBox.Show(x.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen."  + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Reached when buchsa.asc exists but no index.xml lies beside it. The
                    // dictionaries stay empty, so DatenEinlesen ends right after this call.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                mediaErmitteln.Clear();
            }
        }

        /// <summary>
        /// Entry point of the import. It locates the three files, reads the column layout,
        /// registers the skip accounts, and then reads accounts, postings (or monthly values) and
        /// balances in that order.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Reused for each enumerated file.
            FileInfo file;

            // Each path stays empty unless its file is found and its option in faktoren is set. An
            // empty path makes DatenEinlesen skip that reader.
            string pathKontenstamm = string.Empty;
            string pathBuchungen = string.Empty;
            string Saldenlisten = string.Empty;

            // If a file name occurs in several subfolders, the last one enumerated is used.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.asc", SearchOption.AllDirectories))
            {
                file = new FileInfo(item);
                string dateiname = file.Name.ToLower();
                // Names are lowered first, so "KTO.ASC" is recognised as well. Any other .asc file
                // is ignored.
                if (dateiname.Equals("kto.asc"))
                {
                    // A file whose checkbox is off keeps an empty path and is skipped below. The
                    // balance list then raises the "not present" message.
                    if (faktoren.Chk_Sachkonten)
                    {
                        pathKontenstamm = file.FullName;
                    }

                }
                else if (dateiname.Equals("buchsa.asc"))
                {
                    // buchsa.asc only counts when the postings option is set.
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungen = file.FullName;
                    }
                }
                else if (dateiname.Equals("mowert.asc"))
                {
                    // mowert.asc only counts when the balance option is set. It feeds Saldenliste
                    // and also posting mode 1.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        Saldenlisten = file.FullName;
                    }
                }
            }


            // The layout is read from the folder of buchsa.asc even when the postings option is
            // off, because that file is located by searching below Path_Import.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
            // Only a completely empty layout stops the import. If just one file's table is
            // missing, its reader runs with no column keys.
            if (thirdPartyProvidersImport.Dict_Sachkonten.Count == 0 && thirdPartyProvidersImport.Dict_Buchungen.Count == 0 && thirdPartyProvidersImport.Dict_Saldenliste.Count == 0)
            {
                // Nothing has been added to the import lists or to the skip accounts at this
                // point.
                return;
            }

            //Skipkonten
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9000"))
            {
                // The value 0 is stored for each key. The readers pass the account number as text
                // to SkipKonto_Check.
                kontenrahmen_Alt.dictSkipkonten.Add("9000", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9008"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9008", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9009"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9009", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9870"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9870", 0);
            }
            //Summenkonten
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9875"))
            {
                // The same guarded add as above. The readers strip leading zeros from numeric
                // accounts before the skip check, so "09875" is passed as "9875".
                kontenrahmen_Alt.dictSkipkonten.Add("9875", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9876"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9876", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9877"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9877", 0);
            }
            //neue Konten 9970 -9978
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9970"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9970", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9971"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9971", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9972"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9972", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9973"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9973", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9974"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9974", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9975"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9975", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9976"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9976", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9977"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9977", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9978"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("99789976", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9900"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9900", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9908"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9908", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9909"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9909", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9878"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9878", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9879"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9879", 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey("9978"))
            {
                kontenrahmen_Alt.dictSkipkonten.Add("9978", 0);
            }

            // Kontenstamm runs before Saldenliste because Saldenliste takes its labels from
            // Dict_Beschriftungen.
            if (!string.IsNullOrEmpty(pathKontenstamm))
            {
                // Without kto.asc, or with its option off, no accounts are read and
                // Dict_Beschriftungen keeps whatever it already holds, so balances may get empty
                // labels.
                Kontenstamm(pathKontenstamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Buchungen
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Mode 0 turns each buchsa.asc row into a single-sided posting; the opening
                // balances then come from Saldenliste.
                if (!string.IsNullOrEmpty(pathBuchungen))
                {
                    Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Mode 1 builds the postings from the monthly values in mowert.asc instead,
                // opening balances included. Any other mode value creates no postings in this
                // branch.
                if (!string.IsNullOrEmpty(Saldenlisten))
                {
                    Buchungen_Saldenliste(Saldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            //Salden
            if (!string.IsNullOrEmpty(Saldenlisten))
            {
                // Runs in every mode; in mode 0 it also adds the opening-balance postings.
                Saldenliste(Saldenlisten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // Shown when mowert.asc is missing or its option is off. The accounts and postings
                // read above are kept.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Reads kto.asc. Rows of type "s" become general-ledger accounts (plus a sub-account when
        /// the number has a ".xx" part). All other rows become customers or suppliers.
        /// </summary>
        private void Kontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> csvListe = new List<string[]>();
            // Each list entry is one row of kto.asc as a field array, read with the same code page
            // as the other files.
            csvListe = Faktoren.PrepareData(path, new string[] { ";" }, this.encoding);
            int zählungbyte = 0;

            // Rows are handled one at a time. A bad row goes through the error dialog without
            // undoing the rows already stored.
            foreach (var item in csvListe)
            {
                // 1-based row number passed to ErrorResult, so a reported failure points at the
                // row in the file.
                zählungbyte++;

                // New objects are created for every row, so no value carries over from the
                // previous row. At most one of stammdaten and personen is stored.
                Sachkonto stammdaten = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personen = new Personenkonto();

                int iKonto = 0;

                try
                {
                    //Erst Sachkonten behandeln
                    stammdaten.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    // Each account gets the new client number, and its date is the fiscal-year
                    // start.
                    stammdaten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    string Type = string.Empty;

                    // The column index comes from index.xml, so the number is found wherever the
                    // layout places it.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KTO_NR", out iKonto))
                    {
                        //Konto Nr    
                        stammdaten.AltKonto = item[iKonto].Replace("\"", "");

                        double n;
                        // The numeric parse drops leading zeros, e.g. "0004400" becomes "4400",
                        // before the chart-of-accounts lookup.
                        if (double.TryParse(stammdaten.AltKonto, out n))
                        {
                            stammdaten.AltKonto = n.ToString();
                        }

                        // The normalised old number is converted into the target chart, taking
                        // faktoren.KrWechselAktiv into account. The result may carry a ".xx" part,
                        // which is split off further down.
                        stammdaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammdaten.AltKonto, faktoren.KrWechselAktiv);

                        double asfsdfds;
                        // A converted number that is not numeric is recorded for the hint list
                        // only when no chart change is active. With a chart change active, the row
                        // is dropped silently.
                        if (!double.TryParse(stammdaten.KONTO, out asfsdfds))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {

                                //Error
                                stammdaten.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammdaten);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }

                        }
                    }

                    // The label column fills both KURZBEZ and BEZEICHNUNG with the same text.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZ", out iKonto))
                    {
                        //Kontenkonvertierung mit Unterkonten (.01)
                        stammdaten.KURZBEZ = item[iKonto].Replace("\"", "");

                        //Abbruch Kontenklasse
                        if (stammdaten.KURZBEZ.ToLower().Contains("kontenklasse"))
                        {
                            // Such heading rows are skipped before any label is recorded, so they
                            // appear in no list.
                            continue;
                        }

                        stammdaten.BEZEICHNUNG = item[iKonto].Replace("\"", "");
                        // Example: "1200.01" gives main account "1200" and sub-account "01". The
                        // label then belongs to the sub-account, so the main account keeps empty
                        // texts.
                        string[] splitiKonto = stammdaten.KONTO.Split('.');
                        if (splitiKonto.Length > 1)
                        {
                            // Only the first two parts are used, for example "1200.01.5" gives
                            // main account 1200 and sub-account 01.
                            stammdaten.KONTO = splitiKonto[0];
                            // Convert.ToInt64 throws on a non-numeric client number, which sends
                            // the row to the error dialog.
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitiKonto[1], stammdaten.BEZEICHNUNG, splitiKonto[0]);
                            stammdaten.KURZBEZ = String.Empty;
                            stammdaten.BEZEICHNUNG = String.Empty;
                        }

                    }

                    //Debitoren und Kreditoren sind in Typ enthalten
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("TYP", out iKonto))
                    {
                        // Quotes are removed, and the comparison below lower-cases the value, so
                        // "S" also counts as general ledger.
                        Type = item[iKonto].Replace("\"", string.Empty);
                    }

                    // This is recorded before the type split, so customer and supplier labels are
                    // also available to Saldenliste.
                    if (!Dict_Beschriftungen.ContainsKey(stammdaten.KONTO))
                    {
                        // The dictionary belongs to the provider instance and is not cleared in
                        // this class, so labels from an earlier run on the same instance are kept.
                        // For a sub-account row the label was cleared above, so if that row comes
                        // first its main account is stored with an empty label.
                        Dict_Beschriftungen.Add(stammdaten.KONTO, stammdaten.KURZBEZ);
                    }

                    // Without a TYP column, Type stays empty and every row is treated as a
                    // customer or supplier.
                    if (Type.ToLower().Equals("s"))
                    {
                        // The number is extended using faktoren before the account is stored.
                        stammdaten.Sachkonto_Nummern_Erweitern(stammdaten, faktoren);
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(stammdaten);

                        // A sub-account is stored only for "s" rows and only when the split above
                        // filled it, which SATZARTUKTO "UK" marks.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    else
                    {
                        // The customer or supplier copies the date, the client and both numbers
                        // from the Sachkonto object of the row.
                        personen.BUCHUNGSDATUMTAG = stammdaten.BUCHUNGSDATUMTAG;
                        personen.MANDANT = stammdaten.MANDANT;
                        personen.AltKonto = stammdaten.AltKonto;
                        personen.KONTO = stammdaten.KONTO;

                        double n;
                        // The multiplier and the range check only run for a numeric number.
                        if (double.TryParse(personen.KONTO, out n))
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // Example: number 12345 with multiplier 10 becomes 123450. A
                                // multiplier of 1 or less leaves the number unchanged.
                                personen.KONTO = Convert.ToString(Convert.ToInt64(personen.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            //Fehler abfangen für Personenkonten
                            if (Convert.ToInt64(personen.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personen.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                // Example with customers from 10000 and suppliers up to 99999:
                                // 123450 is out of range. Any result other than OK stops the whole
                                // method, so the lists are left unsorted.
                                if (personen.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") != DialogResult.OK)
                                {
                                    return;
                                }
                                // After OK the row goes to the account hint list and is not
                                // imported.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personen);
                                continue;
                            }
                        }

                        // Labels come from the BEZ column. For a number with a sub-account part
                        // they were cleared above, so such a row is dropped as unlabelled below.
                        personen.KURZBEZ = stammdaten.KURZBEZ;
                        personen.BEZEICHNUNG = stammdaten.BEZEICHNUNG;
                        // Customers and suppliers without a label are not imported.
                        if (string.IsNullOrEmpty(personen.BEZEICHNUNG))
                        {
                            continue;
                        }
                        else
                        {
                            // Everything above the last customer number is a supplier. The range
                            // check above has already removed anything beyond the supplier range.
                            if (Convert.ToInt64(personen.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                // Example with customers up to 69999: 70000 goes to the suppliers
                                // and 69999 to the customers.
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personen);
                            }
                            else
                            {
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personen);
                            }
                        }


                    }
                }
                catch (Exception ex)
                {

                    // On a row error, "OK" in the dialog skips just this row. Any other answer
                    // stops the import, which also skips the sorting below.
                    if (stammdaten.ErrorResult(ex, zählungbyte).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        //Abbruch die Folgenden Dateien müssen auch abgebrochen werden für den User
                        return;
                    }
                }
            }
            // The field arrays are released before sorting. The four lists are then sorted by
            // KONTO as Int64. This runs outside the try and only when the loop finishes without
            // returning, so a non-numeric KONTO makes the sort throw out of the method.
            csvListe.Clear();

            //Rest Sortieren


            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        /// <summary>
        /// Reads buchsa.asc as single-sided postings. KONTO carries the amount, and the counter
        /// side is always the clearing account. The original counter account is kept in the free
        /// fields.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> buchungenliste = new List<Buchung>();
            List<string[]> csvBuchungen = new List<string[]>();

            // One field array per buchsa.asc row, read with code page 1252.
            csvBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // A 1-based row number for ErrorResult. Skipped rows are counted too, so it matches
            // the row in the file.
            int zählungbyte = 0;


            foreach (var item in csvBuchungen)
            {
                zählungbyte++;

                // Reused for every column lookup in this row.
                int iBuchung = 0;


                // A fresh posting and sub-account for each row; Ermitteln_Konto receives the
                // sub-account below.
                Buchung buchungen = new Buchung();
                Unterkonto unterkonten = new Unterkonto();

                try
                {


                    // Set first, so even rejected postings on the hint list carry the client
                    // number.
                    buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;



                    // A row is only imported when a KONTO column exists. Without it, every row is
                    // skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out iBuchung))
                    {
                        //Konto Nr    
                        buchungen.AltKonto = item[iBuchung].Replace("\"", "");

                        // Rows with an empty account are skipped before any parsing.
                        if (string.IsNullOrEmpty(buchungen.AltKonto))
                        {
                            continue;
                        }
                        double n;
                        if (double.TryParse(buchungen.AltKonto, out n))
                        {
                            buchungen.AltKonto = n.ToString();
                        }

                        //Skip 9000 konten (gilt für Folgende Prozesse zu auch schaun ob Buchung mit 9000 konten noch eine Gegenbuchung hat )
                        bool bTraffic = false;
                        // The skip check uses the number without leading zeros, so "09000" matches
                        // the key "9000".
                        if (double.TryParse(buchungen.AltKonto, out n))
                        {
                            bTraffic = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungen.AltKonto).ToString());
                        }
                        else
                        {
                            // A non-numeric account is passed to the skip check unchanged.
                            bTraffic = kontenrahmen_Alt.SkipKonto_Check(buchungen.AltKonto);
                        }

                        // A skip account drops the whole row, amount included, before any other
                        // column is read.
                        if (bTraffic)
                        {
                            continue;
                        }


                        // Ermitteln_Konto derives the target number from AltKonto. A posting it
                        // marks as Abgelehnt goes to the hint list below instead of ListeBuchung.
                        buchungen.KONTO = buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonten).ToString();


                        if (buchungen.Abgelehnt)
                        {

                            // The hint list is static on ThirdPartyProvidersImport, so it is
                            // shared by all import objects.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                            continue;

                        }

                        //Gegenkonto....vielfach 9000 oder 9001
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTO_NR", out iBuchung))
                        {
                            // KTO_NR never sets GEGENKONTO; it only feeds the two free fields.
                            // GEGENKONTO is set to the clearing account at the end of this block.
                            buchungen.AltGegenkonto = item[iBuchung].Replace("\"", "");
                            // The raw counter account goes to free field 1 and its converted
                            // number to free field 2. The converted number is only filled when the
                            // raw value is not empty.
                            buchungen.BU_FREIESFELD1 = buchungen.AltGegenkonto;

                            if (!string.IsNullOrEmpty(buchungen.BU_FREIESFELD1))
                            {
                                buchungen.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungen.AltGegenkonto, faktoren.KrWechselAktiv);
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHSA_PERIODE", out iBuchung))
                        {
                            // Example: "7" stays "7", while "202407" is cut below to "07".
                            string BelegMonat = item[iBuchung].Replace("\"", string.Empty);
                            // Example: "202407" keeps only "07", which gives month 7. Any other
                            // length is parsed as a whole. Month 0 rows are skipped.
                            if (BelegMonat.Length == 6)
                            {
                                BelegMonat = BelegMonat.Substring(4, BelegMonat.Length - 4);
                            }
                            // Convert.ToInt32 throws on an empty or non-numeric period, which
                            // sends the row to the error dialog.
                            buchungen.WjMonat = Convert.ToInt32(BelegMonat);
                            if (buchungen.WjMonat == 0)
                            {
                                continue;
                            }

                            // The booking date is derived from the fiscal month, so a fiscal year
                            // that does not start in January maps to the right calendar month and
                            // year.
                            buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                            // Month and year are read back from the formatted date text, so
                            // DateTime.Parse relies on the same culture that ToShortDateString
                            // used.
                            buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                            buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();

                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGDATUM", out iBuchung))
                        {
                            // Expects yyyymmdd, e.g. "20240315" becomes "15.03.2024". Shorter
                            // values throw and go through the row-error dialog.
                            string Jahr = item[iBuchung].Replace("\"", "").Substring(0, 4);
                            // Each Substring works on freshly unquoted text, so surrounding quotes
                            // do not shift the positions.
                            string Monat = item[iBuchung].Replace("\"", "").Substring(4, 2);
                            string Tag = item[iBuchung].Replace("\"", "").Substring(6, 2);
                            buchungen.BELEGDATUM = Tag + "." + Monat + "." + Jahr;

                            //SKR03 mit Falscher Buchung (31.01, 28, 31. usw heißt 6 entpricht   -> Lösung Buchungsdaum als Belegdatum
                            buchungen.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchungen.BELEGDATUM), faktoren);


                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG", out iBuchung))
                        {
                            // BELEG fills BELEGNR and EXTBELEGNR fills BELEGNR2. Each stays unset
                            // when its column is missing.
                            buchungen.BELEGNR = item[iBuchung].Replace("\"", "");

                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("EXTBELEGNR", out iBuchung))
                        {
                            buchungen.BELEGNR2 = item[iBuchung].Replace("\"", "");

                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out iBuchung))
                        {
                            // Only "h", in either case, flips the sign below. Every other value,
                            // "S" included, keeps the amount positive.
                            buchungen.BetragVorzeichen = item[iBuchung].Replace("\"", "");

                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out iBuchung))
                        {
                            // Zero amounts are dropped. SH must come before BETRAG in this method,
                            // because the sign is taken from BetragVorzeichen.
                            buchungen.BETRAG = Convert.ToDouble(item[iBuchung].Replace("\"", ""));

                            if (buchungen.BETRAG == 0)
                            {
                                continue;
                            }

                            // Example: 250 with "H" becomes -250 and is stored in BetragHaben.
                            // With "S" it stays 250 and is stored in BetragSoll.
                            if (buchungen.BetragVorzeichen.ToLower().Equals("h"))
                            {
                                buchungen.BETRAG = buchungen.BETRAG * -1;
                            }

                            if (buchungen.BETRAG < 0)
                            {
                                // Exactly one of BetragHaben and BetragSoll is set per posting,
                                // and the credit value stays negative.
                                buchungen.BetragHaben = buchungen.BETRAG;
                            }
                            else
                            {
                                buchungen.BetragSoll = buchungen.BETRAG;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("TEXT", out iBuchung))
                        {
                            // Semicolons in the text are turned into dashes, so the text cannot
                            // add an extra field separator.
                            buchungen.BUCHUNGSTEXT = item[iBuchung].Replace("\"", "").Replace(";", "-");
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KOST", out iBuchung))
                        {
                            //Hier die Kostenstelle
                            buchungen.KOST1 = item[iBuchung].Replace("\"", "");
                            // The same raw value fills both sides of the posting.
                            buchungen.GKOST1 = item[iBuchung].Replace("\"", "");
                            // A mapped cost center replaces the raw value on both sides. An
                            // unmapped value is kept as it is.
                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchungen.KOST1))
                            {
                                buchungen.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchungen.KOST1];
                                buchungen.GKOST1 = buchungen.KOST1;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTR", out iBuchung))
                        {
                            //Hier der Kostenträger
                            buchungen.KOST2 = item[iBuchung].Replace("\"", "");
                            buchungen.GKOST2 = item[iBuchung].Replace("\"", "");
                            // The cost unit is mapped the same way, through Dict_Kost2.
                            if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchungen.KOST2))
                            {
                                buchungen.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchungen.KOST2];
                                buchungen.GKOST2 = buchungen.KOST2;
                            }
                        }
                        // Key "4" together with the clearing account as counter account is the
                        // same pattern used for the monthly postings in Buchungen_Saldenliste.
                        buchungen.BUCHUNGSSL = "4";
                        // The clearing account number comes from faktoren as a number and is
                        // stored as text.
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    }
                    else
                    {
                        continue;
                    }

                    // Only rows that pass every check and have a KONTO column reach the list.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                }
                catch (Exception ex)
                {

                    // "OK" skips just this row. Any other answer stops reading buchsa.asc and
                    // keeps the postings already added.
                    if (buchungen.ErrorResult(ex, zählungbyte).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        //Abbruch die Folgenden Dateien müssen auch abgebrochen werden für den User
                        return;
                    }
                }
            }

            // Releases the field arrays.
            csvBuchungen.Clear();
        }

        /// <summary>
        /// Builds postings from mowert.asc. It creates one opening-balance posting, then one debit
        /// and one credit posting per month for each account. Months 13 and 14 are added into month
        /// 12.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {


            //do List
            Dictionary<int, int> dict_SK = new Dictionary<int, int>();

            // One field array per row of mowert.asc. The columns used are 0 for the account, 1 for
            // the period, 3 for debit, 4 for credit and 5 for the opening balance.
            List<string[]> sltListe = new List<string[]>();


            sltListe = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zählungbyte = 0;

            foreach (var koy in sltListe)
            {
                // koy is already a field array, so koy.First() is the first field. The extra Split
                // returns it whole unless it still contains a semicolon.
                int asfsdf;

                // Only rows whose first field parses as int become accounts. The dictionary
                // removes duplicates and keeps the order of first appearance.
                if (int.TryParse(koy.First().Split(';').ElementAt(0).ToString(), out asfsdf))
                {
                    // Repeated rows for one account, for example one row per month, collapse to
                    // one key.
                    if (!dict_SK.ContainsKey(asfsdf))
                    {
                        dict_SK.Add(asfsdf, 0);
                    }
                }
            }

            // Each distinct account gets one Saldo filled from all of its rows. It then gets at
            // most 25 postings: the opening balance plus a debit and a credit for each of the
            // twelve months.
            foreach (KeyValuePair<int, int> kW in dict_SK)
            {
                // Fresh objects for each account. This first buchsa object is only used to convert
                // the number and is replaced before any posting is stored.
                Saldo saldodaten = new Saldo();
                Buchung buchungen = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                int iBuchung = 0;
                string AltKontoEDV = string.Empty;
                string NeuKontoEDV = string.Empty;
                string UKONTO_Konto = string.Empty;

                zählungbyte++;

                // The key is an int, so the double round trip below leaves the text unchanged, for
                // example 1200 stays "1200".
                buchungen.AltKonto = kW.Key.ToString();

                double n;
                if (double.TryParse(buchungen.AltKonto, out n))
                {
                    buchungen.AltKonto = n.ToString();
                }

                //Skip 9000 konten (gilt für Folgende Prozesse zu auch schaun ob Buchung mit 9000 konten noch eine Gegenbuchung hat )
                bool bTraffic = false;
                if (double.TryParse(buchungen.AltKonto, out n))
                {
                    bTraffic = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungen.AltKonto).ToString());
                }
                else
                {
                    bTraffic = kontenrahmen_Alt.SkipKonto_Check(buchungen.AltKonto);
                }

                // Skip accounts get no postings at all in this mode.
                if (bTraffic)
                {
                    continue;
                }

                // This is the same converter Buchungen uses, so both modes map old numbers the
                // same way.
                buchungen.KONTO = buchungen.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();


                if (buchungen.Abgelehnt)
                {

                    // Rejected accounts go to the posting hint list, and none of their months is
                    // read.
                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchungen);
                    continue;
                }


                // These values are saved because buchungen is replaced by a new Buchung for every
                // posting below.
                AltKontoEDV = buchungen.AltKonto;
                NeuKontoEDV = buchungen.KONTO;
                UKONTO_Konto = buchungen.UKONTO_KONTO;
                // Accounts that are themselves balance carry-forward counter accounts are left
                // out, so they get no postings against themselves.
                if (NeuKontoEDV == faktoren.Neu_Skr_Sv_Deb.ToString())
                {
                    continue;
                }
                if (NeuKontoEDV == faktoren.Neu_Skr_Sv_Kred.ToString())
                {
                    continue;
                }
                if (NeuKontoEDV == faktoren.Neu_Skr_Sv_Sach.ToString())
                {
                    continue;
                }


                // The whole file is scanned once for each account. This costs accounts × rows
                // comparisons.
                foreach (var itemaw in sltListe)
                {
                    // Reset for every row, so a row that fails to parse cannot reuse the values of
                    // the previous row.
                    int zaehlung = 0;
                    int monat = 0;

                    int testen;
                    // Leading zeros parse away, for example "001200" gives 1200. A non-numeric
                    // first field leaves zaehlung at 0, so such a row can only match account 0.
                    if (int.TryParse(itemaw[0].ToString(), out testen))
                    {
                        zaehlung = testen;
                    }
                    int testi;
                    // Column 1 holds the period. Characters 4–5 give the month, e.g. "202403"
                    // gives 3 and "202400" gives 0. A column shorter than 6 characters throws.
                    if (int.TryParse(itemaw[1].Substring(4, 2).ToString(), out testi))
                    {
                        monat = testi;
                    }

                    // If the same account and month appear twice, the later row overwrites the
                    // earlier one; the values are not added.
                    if (zaehlung == Convert.ToInt32(buchungen.AltKonto))
                    {
                        // A month outside 0 to 14 matches no branch, and the row is ignored.
                        if (monat == 0)
                        {
                            // Column 5 is the signed opening balance. A negative value is stored
                            // as a positive credit amount, e.g. -500 becomes EbHaben 500.
                            saldodaten.EbSaldo = Convert.ToDouble(itemaw[5]);
                            if (saldodaten.EbSaldo < 0)
                            {
                                saldodaten.EbHaben = saldodaten.EbSaldo * -1;
                            }
                            else
                            {
                                saldodaten.EbSoll = saldodaten.EbSaldo;
                            }
                        }
                        if (monat == 1)
                        {
                            // Columns 3 and 4 are the monthly debit and credit totals.
                            saldodaten.Soll01 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben01 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 2)
                        {
                            saldodaten.Soll02 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben02 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 3)
                        {
                            saldodaten.Soll03 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben03 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 4)
                        {
                            saldodaten.Soll04 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben04 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 5)
                        {
                            saldodaten.Soll05 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben05 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 6)
                        {
                            saldodaten.Soll06 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben06 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 7)
                        {
                            saldodaten.Soll07 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben07 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 8)
                        {
                            saldodaten.Soll08 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben08 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 9)
                        {
                            saldodaten.Soll09 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben09 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 10)
                        {
                            saldodaten.Soll10 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben10 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 11)
                        {
                            saldodaten.Soll11 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben11 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 12)
                        {
                            saldodaten.Soll12 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben12 = Convert.ToDouble(itemaw[4]);
                        }
                        //weil eingestellt 14 Perioden
                        if (monat == 13)
                        {
                            saldodaten.Soll13 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben13 = Convert.ToDouble(itemaw[4]);
                        }
                        if (monat == 14)
                        {
                            saldodaten.Soll14 = Convert.ToDouble(itemaw[3]);
                            saldodaten.Haben14 = Convert.ToDouble(itemaw[4]);
                        }
                    }
                }

                // Example: Soll12 = 100, Soll13 = 20, Soll14 = 5 gives Soll12 = 125, and 13 and 14
                // are set to 0. This keeps the year at twelve months without losing closing
                // entries.
                saldodaten.Soll12 = saldodaten.Soll12 + saldodaten.Soll13 + saldodaten.Soll14;
                // Credits are merged the same way, for example Haben12 40 plus Haben13 10 gives
                // 50.
                saldodaten.Haben12 = saldodaten.Haben12 + saldodaten.Haben13 + saldodaten.Haben14;
                saldodaten.Soll13 = 0;
                saldodaten.Soll14 = 0;
                saldodaten.Haben13 = 0;
                saldodaten.Haben14 = 0;



                // Accounts whose converted number is empty get no postings.
                if (!string.IsNullOrEmpty(NeuKontoEDV))
                {


                    #region Monatswerte

                    // Amounts of zero produce no posting. An account with no movement therefore
                    // adds nothing.
                    if (saldodaten.EbSaldo != 0)
                    {
                        // Each posting is a new Buchung with copies of the saved account data, so
                        // no two postings share an object.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // iBuchung is never assigned in this method, so BUCHUNGSKREIS is always 0.
                        buchungen.BUCHUNGSKREIS = iBuchung;


                        //Vorkonto small event
                        buchungen.BUCHUNGSSL = "7";
                        // The opening-balance posting carries the old number, the converted number
                        // and the sub-account number saved before the scan.
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;

                        //Handkasse allgemein
                        if (Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Example with multiplier 1, general ledger up to 9999 and customers
                            // 10000 to 69999: 1200 gets the general-ledger carry-forward account,
                            // 12000 the customer one and 70000 the supplier one.
                            buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();

                        }
                        //Debitoren (10000-69999)
                        else if (Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchungen.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // The customer test scales by the person-account multiplier, not the
                            // general-ledger one.
                            buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        //Kreditoren (70000-99999)
                        else
                        {
                            // Everything outside both ranges, including numbers above the supplier
                            // range, gets the supplier carry-forward account.
                            buchungen.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        // The signed opening balance is posted unchanged, for example -500 stays
                        // -500.
                        buchungen.BETRAG = saldodaten.EbSaldo;
                        // The opening balance is posted in fiscal month 1, on the same date as
                        // that month's movements.
                        buchungen.WjMonat = 1;
                        // In mode 0, Saldenliste dates this posting at Wj_Beginn instead of the
                        // fiscal-month-1 booking date used here.
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        // No receipt date is read from the balance file, so the booking date is
                        // used.
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        // Example: account 1200 in month 3 gets receipt number "1200_3".
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString(); ;
                        // The text distinguishes this posting from the monthly ones, which share
                        // receipt numbers such as "1200_1" with it.
                        buchungen.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    //Start Buchungen auf die Monatseiten verteilenn         
                    if (saldodaten.Soll01 != 0)
                    {
                        // Debit blocks post the file amount unchanged, and credit blocks negate
                        // it. Both use key "4" and the clearing account, while the opening balance
                        // uses key "7" and a carry-forward account.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll01;
                        buchungen.WjMonat = 1;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString(); ;
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben01 != 0)
                    {
                        // The credit posting for month 1. Together with the debit above, it can
                        // give two postings with the same receipt number "KONTO_1".
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        // Credit totals are stored as positive numbers in the file and posted as
                        // negative amounts.
                        buchungen.BETRAG = saldodaten.Haben01 * -1;
                        buchungen.WjMonat = 1;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }



                    // Month 2 follows the same pattern with WjMonat 2, so account 1200 gets
                    // receipt number "1200_2".
                    if (saldodaten.Soll02 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll02;
                        buchungen.WjMonat = 2;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben02 != 0)
                    {
                        // A credit of 300 in month 2 is posted as -300.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben02 * -1;
                        buchungen.WjMonat = 2;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 3 debit. The booking date comes from faktoren.BuchungsMonat(3),
                    // and the calendar month and year are read back from it.
                    if (saldodaten.Soll03 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll03;
                        buchungen.WjMonat = 3;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben03 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben03 * -1;
                        buchungen.WjMonat = 3;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 4 debit. A zero in Soll04 skips this block, so a month with only
                    // credits yields a single posting.
                    if (saldodaten.Soll04 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll04;
                        buchungen.WjMonat = 4;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben04 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben04 * -1;
                        buchungen.WjMonat = 4;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 5 debit. UKONTO_KONTO is copied, so postings on a sub-account keep
                    // the sub-account number.
                    if (saldodaten.Soll05 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll05;
                        buchungen.WjMonat = 5;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben05 != 0)
                    {
                        // The month 5 credit. A negative value in the credit column of the file
                        // turns positive here, for example -20 becomes 20.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben05 * -1;
                        buchungen.WjMonat = 5;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 6 debit. Debits are not negated, so a negative debit value from
                    // the file is posted as negative.
                    if (saldodaten.Soll06 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll06;
                        buchungen.WjMonat = 6;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben06 != 0)
                    {
                        // The month 6 credit; every monthly block uses the same posting text.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben06 * -1;
                        buchungen.WjMonat = 6;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 7 debit. As in every block of this method, the receipt date equals
                    // the booking date.
                    if (saldodaten.Soll07 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll07;
                        buchungen.WjMonat = 7;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben07 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben07 * -1;
                        buchungen.WjMonat = 7;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    if (saldodaten.Soll08 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll08;
                        buchungen.WjMonat = 8;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben08 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben08 * -1;
                        buchungen.WjMonat = 8;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    if (saldodaten.Soll09 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll09;
                        buchungen.WjMonat = 9;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben09 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben09 * -1;
                        buchungen.WjMonat = 9;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // The month 10 debit. The month in the receipt number has no leading zero, so
                    // "1200_9" is followed by "1200_10".
                    if (saldodaten.Soll10 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll10;
                        buchungen.WjMonat = 10;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben10 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben10 * -1;
                        buchungen.WjMonat = 10;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    if (saldodaten.Soll11 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll11;
                        buchungen.WjMonat = 11;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben11 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();

                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben11 * -1;
                        buchungen.WjMonat = 11;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }

                    // Soll12 already contains months 13 and 14 from the merge above, so 100 + 20 +
                    // 5 is posted once as 125 in month 12.
                    if (saldodaten.Soll12 != 0)
                    {
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();


                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Soll12;
                        buchungen.WjMonat = 12;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    //Haben
                    if (saldodaten.Haben12 != 0)
                    {
                        // Haben12 also contains months 13 and 14, so 80 + 10 is posted as -90.
                        buchungen = new Buchung();
                        unterkonto = new Unterkonto();


                        buchungen.MANDANT = faktoren.Mandant_Nummer_Neu;
                        buchungen.BUCHUNGSKREIS = iBuchung;
                        buchungen.BUCHUNGSSL = "4";
                        buchungen.AltKonto = AltKontoEDV;
                        buchungen.KONTO = NeuKontoEDV;
                        buchungen.UKONTO_KONTO = UKONTO_Konto;
                        buchungen.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchungen.BETRAG = saldodaten.Haben12 * -1;
                        buchungen.WjMonat = 12;
                        buchungen.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchungen.WjMonat)).ToShortDateString();
                        buchungen.KaldenderJahrMonat = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Month.ToString();
                        buchungen.KaldenderJahrJahr = DateTime.Parse(buchungen.BUCHUNGSDATUMTAG).Year.ToString();
                        buchungen.BELEGDATUM = buchungen.BUCHUNGSDATUMTAG;
                        buchungen.BELEGNR = buchungen.KONTO + "_" + buchungen.WjMonat.ToString();
                        buchungen.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";


                        thirdPartyProvidersImport.ListeBuchung.Add(buchungen);
                    }
                    #endregion
                }

            }
            // Releases the rows once all accounts are handled.
            sltListe.Clear();
        }

        /// <summary>
        /// Builds the balance lists from mowert.asc: one Saldo per account, dated at fiscal year
        /// end, sorted into general ledger, customers and suppliers. In mode 0 it also creates the
        /// opening-balance postings.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //do List
            Dictionary<int, int> dict_SK = new Dictionary<int, int>();

            List<string[]> sltListe = new List<string[]>();

           

            // Reads mowert.asc again, independently of Buchungen_Saldenliste, so in mode 1 the
            // file is parsed twice.
            sltListe = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            

            int zählungbyte = 0;

            foreach (var koy in sltListe)
            {
                int asfsdf;

                // Collects the distinct accounts in order of first appearance, the same way
                // Buchungen_Saldenliste does.
                if (int.TryParse(koy.First().Split(';').ElementAt(0).ToString(), out asfsdf))
                {
                    if (!dict_SK.ContainsKey(asfsdf))
                    {
                        dict_SK.Add(asfsdf, 0);
                    }
                }
            }

            // One Saldo per distinct account. Unlike Buchungen_Saldenliste, an account equal to a
            // carry-forward account still gets a balance here.
            foreach (KeyValuePair<int, int> kW in dict_SK)
            {
                Saldo saldodaten = new Saldo();
                Unterkonto unterkonto = new Unterkonto();

                zählungbyte++;

                // Balances are dated at fiscal year end, while the opening-balance posting below
                // is dated at its start.
                saldodaten.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldodaten.MANDANT = faktoren.Mandant_Nummer_Neu;
                // Every balance names the clearing account as its counter account.
                saldodaten.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;
                saldodaten.AltKonto = kW.Key.ToString();

                double n;
                // The key is an int, so this leaves the text unchanged.
                if (double.TryParse(saldodaten.AltKonto, out n))
                {
                    saldodaten.AltKonto = n.ToString();
                }


                //Skip 9000 konten (gilt für Folgende Prozesse zu auch schaun ob Buchung mit 9000 konten noch eine Gegenbuchung hat )
                bool bTraffic = false;
                if (double.TryParse(saldodaten.AltKonto, out n))
                {
                    bTraffic = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldodaten.AltKonto).ToString());
                }
                else
                {
                    bTraffic = kontenrahmen_Alt.SkipKonto_Check(saldodaten.AltKonto);
                }

                // Skip accounts get no balance and no posting.
                if (!bTraffic)
                {

                    //Hier dann Doppelnullen abschneiden
                    saldodaten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldodaten.AltKonto, faktoren.KrWechselAktiv);


                    // Example: "1200.01" leaves the balance on main account "1200". Several
                    // sub-accounts therefore end up as separate Saldo entries with the same KONTO.
                    string[] splitsplitResult = saldodaten.KONTO.Split('.');
                    // KONTO here comes from Konverter_Konto_Kontenplan, not from the converter
                    // Kontenstamm uses. The label lookup below therefore only finds a label where
                    // both converters give the same main number.
                    if (splitsplitResult.Length > 1)
                    {
                        saldodaten.KONTO = splitsplitResult[0];

                    }

                    // A KONTO that is not numeric gets no balance.
                    long kontoNummer;
                    if (!long.TryParse(saldodaten.KONTO, out kontoNummer))
                    {
                        continue;
                    }
                    // Called only with a numeric KONTO whose sub-account part has been removed;
                    // the old number and faktoren are passed along.
                    saldodaten.NEU_KontoNummernErweiternKonto(kontoNummer, saldodaten.AltKonto, faktoren);

                    // The whole file is scanned again for each account, as in
                    // Buchungen_Saldenliste.
                    foreach (var itemaw in sltListe)
                    {
                        int zaehlung = 0;
                        int monat = 0;

                        int testen;
                        if (int.TryParse(itemaw[0].ToString(), out testen))
                        {
                            zaehlung = testen;
                        }
                        int testi;
                        // Substring(4, 2) throws when column 1 is shorter than six characters.
                        // This method has no catch, so the exception leaves Saldenliste and the
                        // lists stay unsorted.
                        if (int.TryParse(itemaw[1].Substring(4, 2).ToString(), out testi))
                        {
                            monat = testi;
                        }

                        // AltKonto has already been normalised without leading zeros, so it
                        // compares equal to the int parsed from column 0.
                        if (zaehlung == Convert.ToInt32(saldodaten.AltKonto))
                        {
                            // Month values are read exactly as in Buchungen_Saldenliste. Month 0
                            // gives the opening balance from column 5, and months 1 to 14 give the
                            // debit and credit totals from columns 3 and 4.
                            if (monat == 0)
                            {
                                saldodaten.EbSaldo = Convert.ToDouble(itemaw[5]);
                                if (saldodaten.EbSaldo < 0)
                                {
                                    saldodaten.EbHaben = saldodaten.EbSaldo * -1;
                                }
                                else
                                {
                                    saldodaten.EbSoll = saldodaten.EbSaldo;
                                }
                            }
                            if (monat == 1)
                            {
                                saldodaten.Soll01 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben01 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 2)
                            {
                                saldodaten.Soll02 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben02 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 3)
                            {
                                saldodaten.Soll03 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben03 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 4)
                            {
                                saldodaten.Soll04 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben04 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 5)
                            {
                                saldodaten.Soll05 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben05 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 6)
                            {
                                saldodaten.Soll06 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben06 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 7)
                            {
                                saldodaten.Soll07 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben07 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 8)
                            {
                                saldodaten.Soll08 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben08 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 9)
                            {
                                saldodaten.Soll09 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben09 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 10)
                            {
                                saldodaten.Soll10 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben10 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 11)
                            {
                                saldodaten.Soll11 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben11 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 12)
                            {
                                saldodaten.Soll12 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben12 = Convert.ToDouble(itemaw[4]);
                            }
                            //weil eingestellt 14 Perioden
                            if (monat == 13)
                            {
                                saldodaten.Soll13 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben13 = Convert.ToDouble(itemaw[4]);
                            }
                            if (monat == 14)
                            {
                                saldodaten.Soll14 = Convert.ToDouble(itemaw[3]);
                                saldodaten.Haben14 = Convert.ToDouble(itemaw[4]);
                            }
                        }
                    }

                    // Months 13 and 14 are merged into month 12 as in Buchungen_Saldenliste, so
                    // both modes work with twelve months.
                    saldodaten.Soll12 = saldodaten.Soll12 + saldodaten.Soll13 + saldodaten.Soll14;
                    saldodaten.Haben12 = saldodaten.Haben12 + saldodaten.Haben13 + saldodaten.Haben14;
                    saldodaten.Soll13 = 0;
                    saldodaten.Soll14 = 0;
                    saldodaten.Haben13 = 0;
                    saldodaten.Haben14 = 0;

                    // Example: debits 100.005 and 200 round to 300.01. Rounding to cents keeps
                    // floating-point noise out of the year totals.
                    saldodaten.JvkzSoll = Math.Round(saldodaten.Soll01 + saldodaten.Soll02 + saldodaten.Soll03 + saldodaten.Soll04 + saldodaten.Soll05 + saldodaten.Soll06 + saldodaten.Soll07 + saldodaten.Soll08 + saldodaten.Soll09 + saldodaten.Soll10 + saldodaten.Soll11 + saldodaten.Soll12, 2);
                    // The credit year total, rounded to cents the same way.
                    saldodaten.JvkZHaben = Math.Round(saldodaten.Haben01 + saldodaten.Haben02 + saldodaten.Haben03 + saldodaten.Haben04 + saldodaten.Haben05 + saldodaten.Haben06 + saldodaten.Haben07 + saldodaten.Haben08 + saldodaten.Haben09 + saldodaten.Haben10 + saldodaten.Haben11 + saldodaten.Haben12, 2);

                    saldodaten.JahrBewegung = Math.Round(saldodaten.JvkzSoll - saldodaten.JvkZHaben, 2);
                    // End balance = opening balance + (year debits − year credits). For example
                    // 1000 + (300 − 450) = 850.
                    saldodaten.EndSaldo = Math.Round(saldodaten.EbSaldo + saldodaten.JahrBewegung, 2);
                    // Accounts without a label from Kontenstamm keep an empty label, for example
                    // when kto.asc was not read.
                    string Beschriftung = string.Empty;
                    if (Dict_Beschriftungen.ContainsKey(saldodaten.KONTO))
                    {
                        Beschriftung = Dict_Beschriftungen[saldodaten.KONTO];
                    }

                    saldodaten.BEZEICHNUNG = Beschriftung;
                    //Handkasse allgemein
                    if (Convert.ToInt64(saldodaten.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        // The type is chosen from the old number times the multipliers, not from
                        // the converted KONTO.
                        saldodaten.TypKonto = "s";

                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldodaten);
                    }
                    //Debitoren (10000-69999)
                    else if (Convert.ToInt64(saldodaten.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(saldodaten.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                    {
                        // The single & evaluates both bounds, and the result matches &&.
                        saldodaten.TypKonto = "d";

                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldodaten);
                    }
                    //Kreditoren (70000-99999)
                    else
                    {
                        // Everything outside both ranges, including numbers above the supplier
                        // range, becomes a supplier balance.
                        saldodaten.TypKonto = "k";

                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldodaten);
                    }

                    // The opening-balance posting is only created in mode 0. In mode 1,
                    // Buchungen_Saldenliste has already created it.
                    if (saldodaten.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        // A separate posting object, so the Saldo itself is not changed.
                        Buchung buchungbuch = new Buchung();


                        // Dated at fiscal year start in fiscal month 1, while the balance is dated
                        // at year end.
                        buchungbuch.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchungbuch.WjMonat = 1;
                        
                        buchungbuch.MANDANT = faktoren.Mandant_Nummer_Neu;
                        

                        //Vorkonto small event
                        buchungbuch.AltKonto = saldodaten.AltKonto;

                        // The posting number is converted again through Ermitteln_Konto; the KONTO
                        // of the Saldo is not reused.
                        buchungbuch.KONTO = buchungbuch.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        //Skip 9000 konten (gilt für Folgende Prozesse zu auch schaun ob Buchung mit 9000 konten noch eine Gegenbuchung hat )
                        bTraffic = false;

                        // Repeats the skip check on the same old number that already passed it at
                        // the top of the loop.
                        if (double.TryParse(buchungbuch.AltKonto, out n))
                        {
                            bTraffic = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchungbuch.AltKonto).ToString());
                        }
                        else
                        {
                            bTraffic = kontenrahmen_Alt.SkipKonto_Check(saldodaten.AltKonto);
                        }

                        if (!bTraffic)
                        {
                            // Every opening-balance posting gets receipt number "SV" and is dated
                            // at fiscal year start. The counter account follows the account type
                            // set above.
                            buchungbuch.BELEGNR = "SV";
                            buchungbuch.BUCHUNGSSL = "7";
                            buchungbuch.BELEGDATUM = buchungbuch.BUCHUNGSDATUMTAG;
                            // The signed opening balance is posted unchanged, and
                            // BetragSaldovortrag repeats it.
                            buchungbuch.BETRAG = saldodaten.EbSaldo;
                            buchungbuch.BetragSaldovortrag = buchungbuch.BETRAG;
                            buchungbuch.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";

                            // The counter account follows the type: "s" gets the general-ledger
                            // carry-forward account, "d" the customer one, and anything else the
                            // supplier one.
                            if (saldodaten.TypKonto == "s")
                            {
                                buchungbuch.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if (saldodaten.TypKonto == "d")
                            {
                                buchungbuch.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchungbuch.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }
                            thirdPartyProvidersImport.ListeBuchung.Add(buchungbuch);
                        }
                    }
                }
            }
            // The rows are released before the lists are sorted.
            sltListe.Clear();
            // Sorted numerically by the new number, so output order does not depend on file order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sorting parses KONTO as Int64. OrderBy is stable, so sub-account balances that share
            // a KONTO keep their relative order.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
