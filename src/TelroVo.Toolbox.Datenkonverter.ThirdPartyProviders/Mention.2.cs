/*
 * Imports one semicolon-separated bookkeeping export, whose columns index.xml describes, into the
 * converter's shared account, posting and balance lists. CanConvert recognises an export by four
 * file names, and MandantenstammAusWirtschaftsjahr builds the client master for one exported year.
 * DatenEinlesen collects the files of the checked categories and calls DatenfelderErmitteln to map
 * column names to positions. Only if that succeeds does it run the master-data, posting and
 * balance readers, in that order. Each reader finds its fields through those dictionaries on the
 * ThirdPartyProvidersImport object and appends to that object's lists. In mode 1 the balance lists
 * replace the account sheets as the source of postings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Besides the settable properties, the only instance state is indexFehlerhaft.
    /// DatenfelderErmitteln resets and sets it, and DatenEinlesen checks it right after that call.
    /// The column dictionaries and all imported records live on the ThirdPartyProvidersImport
    /// passed in, so the readers share data with each other only through that object and never
    /// through fields of this class.
    /// </summary>
    class Mention : IThirdPartyProvider
    {

        #region THIRPARTY SPECIFIC
        //ReadOnly Properties
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;
        /// <summary>
        /// The readers below match this value: every posting they build from an account sheet, and
        /// every debit or credit total from a balance list, has faktoren.Neu_Skr_VerrechnungsKonto
        /// as its counter account.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        /// <summary>
        /// Code page 1252 is passed to every PrepareData and ReadAllLines call in this class. The
        /// stripping of „ and “ in the person-account length scan finds those characters only when
        /// the file's bytes decode to them under this encoding. Replacing the encoding therefore
        /// changes that scan as well as how umlauts in names and descriptions arrive.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public bool Automatically { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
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
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// The class has no ToString override, so this is the full type name
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Mention. The code below takes
        /// Split('.').Last() of it, which gives "Mention" as the provider name stored on the master
        /// and passed to the year-count error.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// This flag is set to false at the start of each DatenfelderErmitteln call, and to true
        /// when index.xml is absent beside the journal or cannot be processed. DatenEinlesen
        /// returns before any reader runs when it is true. If no buchungsjournal.txt exists under
        /// the import path, it stays false while every column dictionary stays empty.
        /// </summary>
        private bool indexFehlerhaft;

        /// <summary>
        /// A folder qualifies only when all four files are present. File names are compared
        /// case-insensitively, and folders are ignored.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The names are written in lower case because each candidate name is lowered before
            // Equals. A literal containing a capital letter could never match.
            string stammsachkonten = "stammdaten_sachkonten.txt";
            string buchungsJrnl = "buchungsjournal.txt";
            string saldenSachKonten = "saldenliste_sachkonten.txt";
            string index = "index.xml";

            // There is one flag per required file. The flags only ever change from false to true,
            // so the order of the entries does not matter and a repeated name is harmless.
            bool resultstammsachkonten = false;
            bool resultBuchungsJournal = false;
            bool resultSaldenSachKonten = false;
            bool resultIndex = false;

            // Each entry matches at most one name, because continue skips the remaining
            // comparisons. An empty sequence leaves all four flags false, so the method returns
            // false.
            foreach (string item in FremdanbieterInfos)
            {
                // FileInfo only splits the path here and does not need the file to exist. Name is
                // the part after the last separator, so a path ending in Index.XML gives
                // Index.XML, which lowers to index.xml and sets resultIndex.
                FileInfo fi = new FileInfo(item);

                if (fi.Name.ToLower().Equals(buchungsJrnl))
                {
                    resultBuchungsJournal = true;
                    continue;
                }

                if (fi.Name.ToLower().Equals(stammsachkonten))
                {
                    resultstammsachkonten = true;
                    continue;
                }

                if (fi.Name.ToLower().Equals(saldenSachKonten))
                {
                    resultSaldenSachKonten = true;
                    continue;
                }

                if (fi.Name.ToLower().Equals(index))
                {
                    resultIndex = true;
                    continue;
                }
            }

            // Debtor and creditor files are not required for recognition.
            return resultBuchungsJournal && resultstammsachkonten && resultSaldenSachKonten && resultIndex;
        }

        /// <summary>
        /// A new one-element list is built on each call. SetControls iterates this list, so a name
        /// added here is accepted by SetControls as well.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> Liste = new List<string>();
            Liste.Add("Mention");

            return Liste;
        }

        /// <summary>
        /// Returns true only for names listed by EmbeddedProvider, matched exactly and
        /// case-sensitively.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // The result stays false unless some listed name equals ProviderName. A differently
            // cased "mention" or a null argument gives false.
            bool result = false;
            EmbeddedProvider();

            // The scan stops at the first match. With a single entry it makes exactly one
            // comparison.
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

        /// <summary>
        /// Builds the client master from the export. The list holds at most one master. An entry
        /// with an empty client number signals rejection.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // The analysis object is used only for the manual import check and for asking the user
            // after a failed check.
            Analyse Importcheck = new Analyse();

            // The caller receives this list in one of three shapes: empty, one master with an
            // empty client number as a rejection, or one filled master.
            List<Mandantenstamm> Liste = new List<Mandantenstamm>();
            FileInfo fi;
            Dictionary<string, int> Dict_Filename_Files_Found = new Dictionary<string, int>();

            // This first instance carries only the result of the import check. The single-journal
            // path replaces it with a fresh master before filling, so nothing the check wrote
            // reaches the returned record.
            Mandantenstamm MASTER = new Mandantenstamm();

            // Only manual recognition runs the import check. Any other value of ErkennungArt marks
            // the master as valid right away.
            if (ErkennungArt == "manuell")
            {
                // The outcome is read back from MASTER.Result right after this call, so the check
                // reports through the object passed in.
                Importcheck.FremdanbieterCheckManuell(ProviderName, PathZeitraum, MASTER);
            }
            else
            {
                MASTER.Result = true;
            }

            // A failed manual check returns an empty-numbered master only when ErrorResult answers
            // "OK". Otherwise the list stays empty.
            if (MASTER.Result == false)
            {
                // The dialog result is compared through its text form. Only a value whose ToString
                // gives exactly "OK" produces the rejection record.
                if (Importcheck.ErrorResult(ProviderName).ToString() == "OK")
                {
                    // The empty client number is how the caller tells a rejection apart. On this
                    // path the method sets nothing else on the record.
                    MASTER.Mandantennummer = string.Empty;
                    Liste.Add(MASTER);
                    return Liste;
                }
            }
            else
            {
                List<string> files = new List<string>();
                // The match is on the exact file name anywhere below PathZeitraum. One journal
                // stands for one fiscal year.
                files = Directory.EnumerateFiles(PathZeitraum, "buchungsjournal.txt".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one journal means several years were exported together. The result is
                // a master record with an empty client number and Result false, which callers
                // treat as rejected.
                if (files.Count > 1)
                {
                    // The short provider name passed here is "Mention", taken from NameDerKlasse.
                    // files is emptied before the rejection record is returned.
                    string output = MASTER.Error_AnzahlJahre_Result(files.Count, NameDerKlasse.Split('.').Last()).ToString();
                    files.Clear();

                    MASTER.Mandantennummer = string.Empty;
                    MASTER.Result = false;
                    Liste.Add(MASTER);
                    return Liste;
                }
                else if (files.Count == 0)
                {
                    // Without a journal, a single anl.csv is accepted instead, so the rest of this
                    // block also runs for that file's folder.
                    files = Directory.EnumerateFiles(PathZeitraum, "anl.csv".ToLower(), SearchOption.AllDirectories).ToList();
                }

                // Only exactly one hit continues. Two or more anl.csv files, or none at all, skip
                // the block and return the still empty list. A single journal never triggers the
                // anl.csv search, so anl.csv is used only when no journal exists at all.
                if (files.Count == 1)
                {
                    // With Count equal to 1, the loop body runs once, for that single journal or
                    // anl.csv.
                    foreach (string file in files)
                    {
                        // The fresh master starts without the check result. Within this method its
                        // Result becomes true only when a DataSupplier entry is parsed below.
                        MASTER = new Mandantenstamm();
                        Dict_Filename_Files_Found.Clear();

                        //====================================
                        //Wirtschaftsjahr ermitteln aus index.xml
                        DirectoryInfo di = new DirectoryInfo(file);
                        di = di.Parent;

                        string di_parentpath = string.Empty;

                        // If that folder does not exist, di_parentpath stays empty. The
                        // EnumerateFiles call below then throws on the empty path, and the catch
                        // shows the message box.
                        if (di.Exists)
                        {
                            di_parentpath = di.FullName;
                        }

                        #region XML Einlesen
                        try
                        {
                            // Only the folder that holds the single buchungsjournal.txt is
                            // searched for index.xml, not its subfolders.
                            foreach (string indexItem in Directory.EnumerateFiles(di_parentpath, "index.xml".ToLower(), SearchOption.TopDirectoryOnly))
                            {
                                // fi.DirectoryName later becomes PathOriginalFibu. The stored
                                // original path is therefore the folder where index.xml was found,
                                // which is also the journal's folder.
                                fi = new FileInfo(indexItem);

                                string ParentPath = fi.Directory.Name;

                                //supplier contains more than 1 supplier
                                List<string> SupplierList = new List<string>();

                                // A malformed index.xml makes Load throw. The catch below shows
                                // the message, name and place stay unset, and the fiscal-year
                                // region still runs afterwards.
                                XmlDocument xmldoc = new XmlDocument();
                                xmldoc.Load(fi.FullName);

                                // GetElementsByTagName finds DataSupplier elements at any depth
                                // below the root, in document order.
                                XmlNodeList Nodelist = xmldoc.DocumentElement.GetElementsByTagName("DataSupplier");

                                // Each DataSupplier adds one flattened string, so SupplierList
                                // holds the suppliers in the order they appear in the file.
                                for (int i = 0; i < Nodelist.Count; i++)
                                {
                                    // Removing every "/" turns each closing tag into a copy of its
                                    // opening tag, so "<Name>A</Name>" becomes "<Name>A<Name>".
                                    // Slashes inside the values are removed as well.
                                    SupplierList.Add(Nodelist[i].InnerXml.Replace("/", ""));
                                }

                                for (int i = 0; i < SupplierList.Count; i++)
                                {
                                    // Position, not tag name, decides the fields. If Location came
                                    // before Name in the XML, [1] would hold the location. Any
                                    // child element other than these three stays inside one of the
                                    // parts as text.
                                    string[] Trenner = { "<Name>", "<Location>", "<Comment>" };
                                    // Splitting on the tags puts the values at odd positions. For
                                    // "<Name>A<Name><Location>B<Location><Comment>C<Comment>" the
                                    // parts are "", "A", "", "B", "", "C", "", so [1] is the name,
                                    // [3] the location and [5] the comment. A supplier block
                                    // without all three tags throws here, and the catch below
                                    // shows the message.
                                    string[] Elemente = SupplierList[i].Split(Trenner, StringSplitOptions.None);

                                    // InnerXml keeps entities escaped, so an ampersand in the name
                                    // arrives as "&amp;". It is written as "und".
                                    string Supplier_Info_Name = Elemente[1].Replace("&amp;", "und");
                                    string Supplier_Info_Ort = Elemente[3];
                                    string Supplier_Info_Comment = Elemente[5];

                                    // Every supplier overwrites the same master record, so with
                                    // several DataSupplier entries the last one wins.
                                    MASTER.Name1 = Supplier_Info_Name;
                                    // The short designation receives the same supplier name as
                                    // Name1, after the ampersand replacement.
                                    MASTER.Kurzbezeichnung = Supplier_Info_Name;
                                    MASTER.Ort = Supplier_Info_Ort;
                                    MASTER.Result = true;

                                    // PathOriginalFibu and Provider are written once per supplier,
                                    // with the same values each time.
                                    MASTER.PathOriginalFibu = fi.DirectoryName;
                                    MASTER.Provider = NameDerKlasse.Split('.').Last();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // After this message the method goes on with the fiscal-year region,
                            // so a broken supplier block does not stop the rest of the master from
                            // being built.
                            MessageBox.Show(ex.Message, "Hinweis index.xml Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }
                        #endregion

                        #region XML Wirtschaftsjahr
                        try
                        {
                            // The document is loaded again here, which keeps this region
                            // independent of the supplier region: it runs even when that region
                            // failed before or during its own Load.
                            XmlDocument xmldoc = new XmlDocument();
                            // This reads index.xml from the journal's folder a second time. If the
                            // file is missing, the message box below appears and the fiscal-year
                            // fields stay empty.
                            xmldoc.Load(Path.Combine(di.FullName, "index.xml".ToLower()));

                            // The XPath selects every Table below any Media element in the
                            // document, however deeply nested, in document order.
                            XmlNodeList Nodelist = xmldoc.DocumentElement.SelectNodes("//Media//Table");
                            foreach (XmlNode item in Nodelist)
                            {
                                // If a Table has no URL element, SelectSingleNode returns null,
                                // and reading InnerText throws before the ?? is reached. This
                                // aborts the whole loop into the outer catch.
                                string Filename_item = item.SelectSingleNode("URL").InnerText ?? "";

                                // Contains is used instead of Equals, so a URL with a folder
                                // prefix such as Daten/buchungsjournal.txt also matches. Only the
                                // journal's Table supplies the fiscal year.
                                if (Filename_item.ToLower().Contains("buchungsjournal.txt"))
                                {

                                    // When the Table has no Description, TempNode is null. Reading
                                    // ChildNodes then throws into the empty catch, and the
                                    // fiscal-year fields stay unset without a message.
                                    XmlNode TempNode = item.SelectSingleNode("Description");

                                    try
                                    {
                                        // ChildNodes includes text nodes. A Description holding
                                        // only text has one text child whose InnerText is the
                                        // whole period string, while a child element contributes
                                        // its own text instead.
                                        foreach (var nodeitem in TempNode.ChildNodes)
                                        {
                                            string nodeitemText = ((XmlNode)nodeitem).InnerText;

                                            if (!string.IsNullOrEmpty(nodeitemText))
                                            {
                                                // The description is expected as "Periode von
                                                // MM.JJJJ bis MM.JJJJ". After the two replacements
                                                // it reads "MM.JJJJ.MM.JJJJ" and splits into exactly
                                                // four parts. Any other shape is ignored, and the
                                                // fiscal-year fields stay unset.
                                                string[] element_1 = nodeitemText.Replace("Periode von ", string.Empty).Replace(" bis ", ".").Split('.');

                                                // A description with full dates, such as "Periode
                                                // von 01.01.JJJJ bis 31.12.JJJJ", splits into six
                                                // parts and is therefore ignored. If several
                                                // children match, the values of the last one remain.
                                                if (element_1.Length == 4)
                                                {
                                                    // The start day is always fixed to the first of the
                                                    // month, because the description carries only month
                                                    // and year.
                                                    MASTER.WjBeginnTag = "01";
                                                    // The starting month and year are taken verbatim, so
                                                    // a month written "1" instead of "01" gives a
                                                    // WjBeginn of "01.1.JJJJ".
                                                    MASTER.WjBeginnMonat = element_1[0];
                                                    MASTER.WjBeginnJahr = element_1[1];
                                                    // Jahr follows the starting year, so a fiscal year
                                                    // that runs across a year change is filed under its
                                                    // first calendar year.
                                                    MASTER.Jahr = MASTER.WjBeginnJahr;

                                                    // The double assignment has the same effect as a
                                                    // single one.
                                                    MASTER.WjBeginn = MASTER.WjBeginn = MASTER.WjBeginnTag + "." + MASTER.WjBeginnMonat + "." + MASTER.WjBeginnJahr;

                                                    // The end month and year are also taken verbatim. A
                                                    // two-digit "06" is parsed to 6 for DaysInMonth but
                                                    // kept as "06" in WjEnde.
                                                    MASTER.WjEndeMonat = element_1[2];
                                                    MASTER.WjEndeJahr = element_1[3];

                                                    // The end day is the last day of the end month.
                                                    // February of a leap year gives 29, and April gives
                                                    // 30. A non-numeric month or year throws and is
                                                    // swallowed by the empty catch below.
                                                    MASTER.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(MASTER.WjEndeJahr), Convert.ToInt32(MASTER.WjEndeMonat)).ToString();
                                                    // For an end month of "06" and a year JJJJ,
                                                    // WjEndeTag is "30" and WjEnde reads "30.06.JJJJ".
                                                    MASTER.WjEnde = MASTER.WjEndeTag + "." + MASTER.WjEndeMonat + "." + MASTER.WjEndeJahr;
                                                }
                                            }
                                        }
                                    }
                                    catch (Exception) { }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // This message has the same title as the supplier region's message, so
                            // the two failures look alike to the user.
                            MessageBox.Show(ex.Message, "Hinweis index.xml Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }
                        #endregion

                        #region KOntenlänge ermitteln stammdaten_sachkonten.txt - erste Datei im names Vorgang nehmen
                        try
                        {
                            // Found and TxtHandler are declared here and cleared only at the end
                            // of the person-account region, which shares this try block.
                            List<string> Found = new List<string>();
                            List<string> TxtHandler = new List<string>();

                            // Only the first stammdaten_sachkonten.txt found anywhere below
                            // PathZeitraum is used, as the region title says.
                            Found = Directory.EnumerateFiles(PathZeitraum, "stammdaten_sachkonten.txt".ToLower(), SearchOption.AllDirectories).ToList();

                            // Without a stammdaten_sachkonten.txt, the special accounts are not
                            // determined and SkrParameter is not called. The person-account
                            // lengths below are still measured.
                            if (Found.Count > 0)
                            {
                                // Column 1 holds the account text that is searched for, and column
                                // 0 holds the account number that is returned. The variable names
                                // are the other way round.
                                int index_kontonummer = 1;
                                int index_KontoArt = 0;
                                string mandantenEbkonto = string.Empty;
                                string debitorenGegenkonto = string.Empty;
                                string kreditorenGegenkonto = string.Empty;
                                string sonstigerGeldtransitKonto = string.Empty;
                                string barKasse = string.Empty;
                                string sozialeverAufwandssKonto = string.Empty;
                                string sammelSaldovortragsKonto = string.Empty;

                                // The whole file is loaded at once, and every line is scanned by
                                // each of the seven loops. A heading line is therefore treated
                                // like any data row.
                                TxtHandler = File.ReadAllLines(Found[0], encoding).ToList();

                                // Each of these loops takes the first line whose text starts with
                                // the given words, compared in lower case. A missing match leaves
                                // that parameter as an empty string for SkrParameter.
                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // Each check splits the row again. A row with fewer than two
                                    // fields makes ElementAt throw, and that ends all seven scans
                                    // and the whole person-account region in the outer catch.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        mandantenEbkonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        // The Int64 round trip drops leading zeros, so "01200"
                                        // becomes "1200". A non-numeric number column throws here,
                                        // and the outer catch then skips everything after it,
                                        // including the person-account lengths.
                                        mandantenEbkonto = Convert.ToString(Convert.ToInt64(mandantenEbkonto));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // The phrase must match character for character after
                                    // lowering. "forderungen aus lieferungen u.leistung" has no
                                    // space after "u.", while the creditor phrase below expects
                                    // "u. leistungen" with one. A prefix also covers longer texts,
                                    // so "...u.leistungen" matches.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lieferungen u.leistung"))
                                    {
                                        debitorenGegenkonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        debitorenGegenkonto = Convert.ToString(Convert.ToInt64(debitorenGegenkonto));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // The first row whose account text starts with "geldtransit"
                                    // supplies the transit account, and later ones are ignored.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        sonstigerGeldtransitKonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        sonstigerGeldtransitKonto = Convert.ToString(Convert.ToInt64(sonstigerGeldtransitKonto));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // Any text that starts with "kasse" matches, for example
                                    // "Kassendifferenzen" as well as "Kasse". Whichever row comes
                                    // first in the file wins.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        barKasse = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        barKasse = Convert.ToString(Convert.ToInt64(barKasse));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // Only the prefix "edv" is compared. The first matching row
                                    // supplies the value that is passed as
                                    // sozialeverAufwandssKonto.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        sozialeverAufwandssKonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        sozialeverAufwandssKonto = Convert.ToString(Convert.ToInt64(sozialeverAufwandssKonto));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // The prefix is spelled "vortraege" with "ae", so a text
                                    // written with an umlaut does not match here.
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortraege sachkonten"))
                                    {
                                        sammelSaldovortragsKonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        sammelSaldovortragsKonto = Convert.ToString(Convert.ToInt64(sammelSaldovortragsKonto));
                                        break;
                                    }
                                }

                                for (int i = 0; i < TxtHandler.Count; i++)
                                {
                                    // The match needs "verbindl." with its dot and a single space
                                    // before "aus".
                                    if (TxtHandler[i].Split(';').ElementAt(index_kontonummer).Replace("\"", string.Empty).ToLower().StartsWith("verbindl. aus lieferungen u. leistungen"))
                                    {
                                        kreditorenGegenkonto = TxtHandler[i].Split(';').ElementAt(index_KontoArt).Replace("\"", string.Empty);
                                        kreditorenGegenkonto = Convert.ToString(Convert.ToInt64(kreditorenGegenkonto));
                                        break;
                                    }
                                }

                                // All seven loops must finish before this call, because
                                // SkrParameter receives every parameter at once.
                                MASTER.SkrParameter(MASTER, mandantenEbkonto, debitorenGegenkonto, sonstigerGeldtransitKonto, barKasse, sozialeverAufwandssKonto, sammelSaldovortragsKonto, kreditorenGegenkonto);
                                // This mark is set only after SkrParameter has returned. An
                                // exception in any of the scans leaves it unset.
                                MASTER.Art_Laenge_Sachkonten = "ermittelt";
                            }
                            #endregion

                            #region KOntenlänge ermitteln Personenkonten
                            // Only the first file of each name found anywhere below PathZeitraum
                            // is measured.
                            string stammdatenDeb = "stammdaten_debitoren.txt";
                            string stammdatenKred = "stammdaten_kreditoren.txt";

                            List<string> Found_Personen = new List<string>();
                            List<string> List_Personen = new List<string>();
                            // List_All_Lenght receives every debtor and creditor length, while the
                            // other two lists keep the groups apart. All three may be empty when
                            // the files are missing.
                            List<int> List_All_Lenght = new List<int>();
                            List<int> List_Deb_Lenght = new List<int>();
                            List<int> List_Kred_Lenght = new List<int>();

                            // If no debtor file exists, the debtor list stays empty and the
                            // creditor scan still runs.
                            Found_Personen = Directory.EnumerateFiles(PathZeitraum, stammdatenDeb.ToLower(), SearchOption.AllDirectories).ToList();

                            if (Found_Personen.Count > 0)
                            {
                                // Each line contributes one length from its first field, whatever
                                // the line holds.
                                List_Personen = File.ReadAllLines(Found_Personen[0], encoding).ToList();

                                for (int i = 0; i < List_Personen.Count; i++)
                                {
                                    // Straight quotes and typographic quotes are stripped before
                                    // the number is measured.
                                    string item1 = List_Personen[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                    double number;
                                    // A numeric account number is normalised through double, so
                                    // leading zeros do not count. For example, "010001" is
                                    // measured as "10001", length 5. Text numbers keep their full
                                    // length.
                                    bool isNumeric = double.TryParse(item1, out number);
                                    if (isNumeric)
                                    {
                                        item1 = number.ToString();
                                    }

                                    // Debtor and creditor lengths go into their own lists and also
                                    // into the combined list that Personen_Laengen evaluates.
                                    List_All_Lenght.Add(item1.Length);
                                    List_Deb_Lenght.Add(item1.Length);
                                }

                            }

                            // Both lists are emptied so that the creditor scan starts from
                            // nothing. Found_Personen is then replaced by the new search result.
                            Found_Personen.Clear();
                            List_Personen.Clear();

                            // The creditor file is searched and measured in the same way as the
                            // debtor file.
                            Found_Personen = Directory.EnumerateFiles(PathZeitraum, stammdatenKred.ToLower(), SearchOption.AllDirectories).ToList();

                            if (Found_Personen.Count > 0)
                            {
                                List_Personen = File.ReadAllLines(Found_Personen[0], encoding).ToList();

                                for (int i = 0; i < List_Personen.Count; i++)
                                {
                                    string item2 = List_Personen[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                                    double number;
                                    bool isNumeric = double.TryParse(item2, out number);
                                    if (isNumeric)
                                    {
                                        item2 = number.ToString();
                                    }

                                    List_All_Lenght.Add(item2.Length);
                                    List_Kred_Lenght.Add(item2.Length);
                                }
                            }

                            // Personenkonten                            
                            MASTER.Personen_Laengen(MASTER, List_Deb_Lenght, List_Kred_Lenght, List_All_Lenght);

                            // This check sits inside the try. A rejection here returns a master
                            // with an empty client number, and neither the dtb_mandant2.csv step
                            // nor the normal add below runs.
                            if (MASTER.Result == false)
                            {
                                MASTER.Mandantennummer = string.Empty;
                                Liste.Add(MASTER);
                                return Liste;
                            }

                            // The length counts as determined only when Personen_Laengen produced
                            // one.
                            if (!string.IsNullOrEmpty(MASTER.LaengePersonenkonten))
                            {
                                // The "ermittelt" mark for person accounts depends only on
                                // LaengePersonenkonten being non-empty after Personen_Laengen.
                                MASTER.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            Found.Clear();
                            TxtHandler.Clear();

                        }
                        catch (Exception ex)
                        {

                            // The exception is kept only in a local variable and is not shown. The
                            // method continues with the master as far as it was filled before the
                            // exception.
                            string fehler = ex.Message;
                        }
                        #endregion

                        // Archivaktenstamm
                        List<string> Found_DTB = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

                        if (Found_DTB.Count > 0)
                        {
                            // MandantenstammGespeichert receives the master and the full list of
                            // matches. It is called only when at least one file was found.
                            MASTER.MandantenstammGespeichert(MASTER, Found_DTB);
                        }

                        // Inside the loop, only the check after Personen_Laengen returns before
                        // this add. Failures in the XML and scan regions still produce a master in
                        // the list.
                        Liste.Add(MASTER);
                    }
                }
            }

            // Besides the filled master, this returns an empty list in two cases: when the manual
            // check failed and ErrorResult did not answer OK, or when no single journal or anl.csv
            // was found.
            return Liste;
        }

        /// <summary>
        /// Collects the export files, reads the column layout from index.xml, then the master data,
        /// postings and balance lists. The order matters, because all readers look columns up in
        /// the dictionaries built by DatenfelderErmitteln.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Each path stays empty unless its file is found and its category is checked. An empty
            // path is the signal that skips the matching reader below.
            string datei_Stammdaten_Sachkonten = string.Empty;
            string datei_Stammdaten_Debitoren = string.Empty;
            string datei_Stammdaten_Kreditoren = string.Empty;
            string datei_Buchungen_Debitoren = string.Empty;
            string datei_Buchungen_Kreditoren = string.Empty;
            string datei_Buchungen_Sachkonten = string.Empty;
            string datei_Saldenliste_Shachkonten = string.Empty;
            string datei_Saldenliste_Debitoren = string.Empty;
            string datei_Saldenliste_Kreditoren = string.Empty;

            // If the same file name occurs in several subfolders, the last one enumerated wins. An
            // unchecked category leaves its path empty, which skips its reader.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.txt", SearchOption.AllDirectories))
            {
                // Names are compared in lower case, so letter case in the export does not matter.
                FileInfo fi = new FileInfo(file);

                if (fi.Name.ToLower().Equals("stammdaten_sachkonten.txt"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        datei_Stammdaten_Sachkonten = fi.FullName;
                    }
                    continue;
                }

                if (fi.Name.ToLower().Equals("stammdaten_debitoren.txt"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        datei_Stammdaten_Debitoren = fi.FullName;
                    }
                    continue;
                }

                if (fi.Name.ToLower().Equals("stammdaten_kreditoren.txt"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        datei_Stammdaten_Kreditoren = fi.FullName;
                    }
                    continue;
                }

                // The three account-sheet files all depend on Chk_Buchungen, and the three balance
                // lists further down depend on Chk_Saldenlisten.
                if (fi.Name.ToLower().Equals("kontenblaetter_debitoren.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        datei_Buchungen_Debitoren = fi.FullName;
                    }
                    continue;
                }

                if (fi.Name.ToLower().Equals("kontenblaetter_kreditoren.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        datei_Buchungen_Kreditoren = fi.FullName;
                    }
                    continue;
                }
                if (fi.Name.ToLower().Equals("kontenblaetter_sachkonten.txt"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        datei_Buchungen_Sachkonten = fi.FullName;
                    }
                    continue;
                }

                // The balance files are collected here for both the mode-1 postings and the
                // balance records. Unchecking Chk_Saldenlisten therefore also removes the postings
                // that mode 1 would build from them.
                if (fi.Name.ToLower().Equals("saldenliste_debitoren.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        datei_Saldenliste_Debitoren = fi.FullName;
                    }
                    continue;
                }

                if (fi.Name.ToLower().Equals("saldenliste_kreditoren.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        datei_Saldenliste_Kreditoren = fi.FullName;
                    }
                    continue;
                }

                if (fi.Name.ToLower().Equals("saldenliste_sachkonten.txt"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        datei_Saldenliste_Shachkonten = fi.FullName;
                    }
                    continue;
                }
            }

            // This must run before any reader. If index.xml is missing or broken, the import
            // stops here.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // On a missing or broken index.xml nothing is read, and the file paths collected above
            // are discarded.
            if (indexFehlerhaft)
            {
                return;
            }

            // Stammdaten Pflicht
            if (!string.IsNullOrEmpty(datei_Stammdaten_Sachkonten))
            {
                // Master data come before postings, so the account lists exist before postings
                // reference them.
                Stamm_Sachkonten(datei_Stammdaten_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Debtors and creditors follow the ledger accounts, and each is read only when its
            // file was collected.
            if (!string.IsNullOrEmpty(datei_Stammdaten_Debitoren))
            {
                Stamm_Debitoren(datei_Stammdaten_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(datei_Stammdaten_Kreditoren))
            {
                Stamm_Kreditoren(datei_Stammdaten_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Mode 0 imports the individual postings from the account sheets.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Buchungen Pflicht
                if (!string.IsNullOrEmpty(datei_Buchungen_Debitoren))
                {
                    // This block runs only in mode 0. Any mode other than 0 or 1 reads neither the
                    // account sheets nor the balance postings, so in such a mode only master data
                    // and balances are imported.
                    BuchungenDebitoren(datei_Buchungen_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(datei_Buchungen_Kreditoren))
                {
                    BuchungenKreditoren(datei_Buchungen_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
                if (!string.IsNullOrEmpty(datei_Buchungen_Sachkonten))
                {
                    BuchungenSachkonten(datei_Buchungen_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            // Mode 1 replaces the postings with opening and period totals generated from the
            // balance lists. The account sheets are then not read.
            if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // In mode 1 each collected balance file is read twice: once here for postings, and
                // once more below for the balance records.
                if (!string.IsNullOrEmpty(datei_Saldenliste_Shachkonten))
                {
                    Buchungen_Saldenliste_Sachkonten(datei_Saldenliste_Shachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (!string.IsNullOrEmpty(datei_Saldenliste_Debitoren))
                {
                    Buchungen_Saldenliste_Debitoren(datei_Saldenliste_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }

                if (!string.IsNullOrEmpty(datei_Saldenliste_Kreditoren))
                {
                    Buchungen_Saldenliste_Kreditoren(datei_Saldenliste_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }


            // Saldenlist optional
            if (!string.IsNullOrEmpty(datei_Saldenliste_Shachkonten))
            {
                // The balance readers run in both modes. They add opening-balance postings only in
                // mode 0, so in mode 1 the opening balance is not posted a second time.
                Saldenliste_Sachkonten(datei_Saldenliste_Shachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(datei_Saldenliste_Debitoren))
            {
                Saldenliste_Debitoren(datei_Saldenliste_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(datei_Saldenliste_Kreditoren))
            {
                Saldenliste_Kreditoren(datei_Saldenliste_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Maps each column name of every export file to its position, taken from the order of the
        /// children of VariableLength in index.xml. All dictionaries are recreated, so data from an
        /// earlier run cannot remain.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Fresh dictionaries are assigned before anything else. Even a run that stops early
            // leaves empty maps rather than the columns of an earlier export.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten = new Dictionary<string, int>();

            // The flag is cleared first, so a failure from an earlier run does not block this one.
            indexFehlerhaft = false;
            string Index = "index.xml";


            List<string> files2 = new List<string>();
            // The layout comes from the index.xml beside a journal found anywhere below
            // faktoren.Path_Import.
            files2 = Directory.EnumerateFiles(faktoren.Path_Import, "buchungsjournal.txt".ToLower(), SearchOption.AllDirectories).ToList();

            // Without any journal the method ends here. No message is shown, indexFehlerhaft stays
            // false, and all dictionaries stay empty, so every reader then compares its rows
            // against a count of zero.
            if (files2.Count > 0)
            {
                // With several journals, the first one enumerated decides which index.xml is used.
                DirectoryInfo di = new DirectoryInfo(files2.First());
                di = di.Parent;

                // Only an index.xml directly in the journal's folder counts. One in a subfolder or
                // in a parent folder is not looked at.
                if (File.Exists(Path.Combine(di.FullName, Index)))
                {
                    XmlDocument xmldoc = new XmlDocument();

                    try
                    {
                        // Load throws on malformed XML. The exception goes to the catch below,
                        // which shows the cancellation message and sets indexFehlerhaft.
                        xmldoc.Load(Path.Combine(di.FullName, Index));

                        // Every Table under any Media element is visited, and the URL decides
                        // which dictionary its columns go into.
                        XmlNodeList Nodelist = xmldoc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode item in Nodelist)
                        {
                            // A Table without a URL throws here. This ends the loop in the outer
                            // catch, which shows the cancellation message, and the dictionaries
                            // filled so far are kept.
                            string Filename_item = item.SelectSingleNode("URL").InnerText ?? "";

                            // None of the ten file names contains another, so each Table enters at
                            // most one of these branches.
                            if (Filename_item.ToLower().Contains("stammdaten_sachkonten.txt"))
                            {
                                // TempNode is null when the Table has no VariableLength. Reading
                                // ChildNodes then throws, and the catch moves on to the next
                                // Table, leaving this file's dictionary empty.
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    // index counts the columns in file order. For children named
                                    // "Konto-Nr." and "Bezeichnung", Dict_Sachkonten maps them to
                                    // 0 and 1, and Stamm_Sachkonten reads Linie[0] and Linie[1].
                                    int index = 0;
                                    // Only children that have a Name element advance the index. A
                                    // repeated name keeps its first position but still advances
                                    // the index.
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        // Only Feld of this object is used, as the key for the
                                        // dictionary.
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            // A child without a Name element, such as a comment
                                            // node, makes SelectSingleNode return null and
                                            // InnerText throw. That child is skipped without
                                            // taking a column position.
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        // The readers compare each row's field count with the
                                        // dictionary count, not with the highest index. Five
                                        // columns with one repeated name give a count of 4, so no
                                        // five-field row passes that check.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if (Filename_item.ToLower().Contains("stammdaten_debitoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeItem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeItem).SelectSingleNode("Name").InnerText;

                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }

                            }

                            if (Filename_item.ToLower().Contains("stammdaten_kreditoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }

                            }

                            if (Filename_item.ToLower().Contains("buchungsjournal.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeItem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeItem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The three account-sheet dictionaries are what BuchungenDebitoren,
                            // BuchungenKreditoren and BuchungenSachkonten check every row against.
                            if (Filename_item.ToLower().Contains("kontenblaetter_debitoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeItem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeItem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if (Filename_item.ToLower().Contains("kontenblaetter_kreditoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if (Filename_item.ToLower().Contains("kontenblaetter_sachkonten.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }

                            }

                            // The three balance dictionaries serve both the mode-1 posting readers
                            // and the balance readers, which read the same files.
                            if (Filename_item.ToLower().Contains("saldenliste_debitoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if (Filename_item.ToLower().Contains("saldenliste_kreditoren.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { continue; }

                            }

                            if (Filename_item.ToLower().Contains("saldenliste_sachkonten.txt"))
                            {
                                XmlNode TempNode = item.SelectSingleNode("VariableLength");

                                try
                                {
                                    int index = 0;
                                    foreach (var nodeitem in TempNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = ((XmlNode)nodeitem).SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Add(datenfeld.Feld, index);
                                        }

                                        index++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // The message joins the exception text with the cancellation notice.
                        // Setting the flag makes DatenEinlesen stop before any reader runs.
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n\r\n" + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        indexFehlerhaft = true;
                    }
                }
                else
                {
                    // This is reached when a journal exists but no index.xml lies beside it.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    indexFehlerhaft = true;
                }

                files2.Clear();
            }
        }

        private void Stamm_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each row must have exactly as many fields as index.xml declares for this file. Rows
            // of any other length are silently skipped.
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // linecounter counts every row returned by PrepareData, including skipped ones. The
            // number given to ErrorResult is therefore the row's position in that list.
            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;

                // Both objects are new for each row. uk_neu is filled only when the mapped number
                // has a subaccount part.
                Sachkonto neu_sachkonto = new Sachkonto();
                Unterkonto uk_neu = new Unterkonto();

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Sachkonten.Count)
                {
                    try
                    {
                        // Master records are dated at the fiscal-year start taken from faktoren,
                        // not at any date from the file.
                        neu_sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        neu_sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // The column names must match the Name entries in index.xml exactly,
                        // including the dot in "Konto-Nr.". A differently spelled header skips
                        // every row.
                        int intio;

                        // SKONTO ANFANG ###########            
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Konto-Nr.", out intio))
                        {
                            // Only straight quotes are removed. Other characters, including
                            // spaces, stay part of the old account.
                            neu_sachkonto.AltKonto = Linie[intio].Replace("\"", "");

                            double number;
                            // A numeric account is normalised through double, so "0001200" becomes
                            // "1200" before mapping.
                            bool isNumeric = double.TryParse(neu_sachkonto.AltKonto, out number);
                            if (isNumeric)
                            {
                                neu_sachkonto.AltKonto = number.ToString();
                            }

                            // The mapping receives the normalised old account and whether a
                            // chart-of-accounts change is active.
                            neu_sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(neu_sachkonto.AltKonto, faktoren.KrWechselAktiv);

                            double output_Number;
                            // A mapped value such as "1200.01" still counts as a number here. The
                            // dot is split off further down.
                            bool isnumber = double.TryParse(neu_sachkonto.KONTO, out output_Number);

                            // When the mapping yields no number, the account is listed for review
                            // only without a chart-of-accounts change. With a change active, it is
                            // dropped silently.
                            if (!isnumber)
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    neu_sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(neu_sachkonto);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            // Rows without the account column are skipped.
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out intio))
                        {
                            neu_sachkonto.KURZBEZ = Linie[intio].Replace("\"", "");
                            neu_sachkonto.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                        }

                        // A mapped number like "1200.01" stands for account 1200 with subaccount
                        // 01. The subaccount record takes the description, and the main account's
                        // description is cleared.
                        string[] KontoSplit = neu_sachkonto.KONTO.Split('.');

                        if (KontoSplit.Length > 1)
                        {
                            // The main account keeps only the part before the first dot, and the
                            // subaccount only the second part. For "1200.01.5", the ".5" is
                            // dropped.
                            neu_sachkonto.KONTO = KontoSplit[0];
                            // The subaccount receives the client number as Int64, the fiscal-year
                            // start, the subaccount part, the description and the main account.
                            uk_neu.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoSplit[1], neu_sachkonto.BEZEICHNUNG, KontoSplit[0]);

                            neu_sachkonto.KURZBEZ = "";
                            neu_sachkonto.BEZEICHNUNG = "";
                        }

                        double result;
                        // Numbers are extended only when KONTO is numeric.
                        if (double.TryParse(neu_sachkonto.KONTO, out result))
                            neu_sachkonto.Sachkonto_Nummern_Erweitern(neu_sachkonto, faktoren);

                        // Every row that gets this far is added here. Duplicates are removed after
                        // the loop.
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(neu_sachkonto);

                        // A row without a dot never calls UnterkontoSachkontoErmitteln, so uk_neu
                        // keeps the SATZARTUKTO of a new instance.
                        if (uk_neu.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk_neu);
                        }

                        // SKONTO Ende ###########
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult receives the exception and the running row number, and its
                        // answer is compared as text against "OK".
                        if (neu_sachkonto.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            // Answering anything but OK ends the import of this file at once. The
                            // lists are then not deduplicated or sorted.
                            return;
                        }
                    }
                }


            }

            resultDataArray.Clear();

            // Distinct relies on the equality that Sachkonto defines. Sorting by Int64 throws if
            // any KONTO is non-numeric.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Subaccounts are ordered by main account and then by subaccount number, both read as
            // Int64. For main account 1200, subaccount 2 therefore comes before subaccount 10,
            // which a text sort would reverse.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

        }

        /// <summary>
        /// Reads debtor master data. Rules as for accounts, plus multiplier, range check and the
        /// name rules below.
        /// </summary>
        private void Stamm_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Personenkonto neu_debitor = new Personenkonto();
                // As for ledger accounts, only rows with exactly the declared column count are
                // read. Other rows are skipped without a message.
                if (Linie.Count() == thirdPartyProvidersImport.Dict_Debitoren.Count)
                {
                    try
                    {
                        neu_debitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        neu_debitor.MANDANT = faktoren.Mandant_Nummer_Neu;

                        #region KONTONUMMER
                        int intio;
                        // The account column of the debtor file is named "Debitor". Rows without
                        // it are skipped further down.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Debitor", out intio))
                        {
                            neu_debitor.AltKonto = Linie[intio].Replace("\"", "");

                            double number;
                            // Numeric debtor numbers lose their leading zeros, so "010001" becomes
                            // "10001" before mapping.
                            bool isNumeric = double.TryParse(neu_debitor.AltKonto, out number);
                            if (isNumeric)
                            {
                                neu_debitor.AltKonto = number.ToString();
                            }

                            // Person accounts are mapped with Konverter_Konto_Personenkonten, not
                            // with the ledger mapping.
                            neu_debitor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(neu_debitor.AltKonto, faktoren.KrWechselAktiv);

                            double output_Number;
                            bool isnumber = double.TryParse(neu_debitor.KONTO, out output_Number);

                            if (!isnumber)
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    neu_debitor.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(neu_debitor);
                                    // Without a chart change, the unmapped debtor is kept for
                                    // review and is not imported.
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                // The multiplier is applied only above 1. For example, 10001 with
                                // multiplier 10 becomes 100010.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    // Convert.ToInt64 needs an integer text here. A mapped value
                                    // with a fraction throws into ErrorResult.
                                    neu_debitor.KONTO = Convert.ToString(Convert.ToInt64(neu_debitor.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // After multiplying, the number must lie within the configured
                                // debtor range. Confirming the message lists the record for
                                // review, and cancelling aborts the whole file.
                                if (Convert.ToInt64(neu_debitor.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(neu_debitor.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    if (neu_debitor.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(neu_debitor);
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
                            continue;
                        }
                        #endregion
                        // "Name 2" becomes the main designation. A debtor whose "Name 2" is empty
                        // is dropped, while a file without that column keeps all rows.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 2", out intio))
                        {
                            neu_debitor.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                            neu_debitor.KURZBEZ = Linie[intio].Replace("\"", "");

                            if (string.IsNullOrEmpty(neu_debitor.KURZBEZ))
                            {
                                continue;
                            }
                        }
                        // "Name 1" becomes the second designation, so the export's name columns
                        // appear in the order 2, 1, 3.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 1", out intio))
                        {
                            neu_debitor.BEZEICHNUNG2 = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name 3", out intio))
                        {
                            neu_debitor.BEZEICHNUNG3 = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out intio))
                        {
                            neu_debitor.STRASSE = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LKZ", out intio))
                        {
                            // The replace works on any "DE" inside the value, so "DE" becomes "D".
                            // The ISO code keeps only values of exactly two characters, unchanged.
                            neu_debitor.LAND = Linie[intio].Replace("\"", "").Replace("DE", "D");

                            // The length test uses the value before the replace. "DE" gives LAND
                            // "D" and LandIsoCode "DE", "AT" stays "AT" in both, and "DEU" gives
                            // LAND "DU" with no ISO code.
                            if (Linie[intio].Replace("\"", "").Length == 2)
                            {
                                neu_debitor.LandIsoCode = Linie[intio].Replace("\"", "");
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out intio))
                        {
                            neu_debitor.ORT = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Umsatzsteuer-ID", out intio))
                        {
                            neu_debitor.USTID = Linie[intio].Replace("\"", "");
                        }

                        // A debtor is added only after it has passed the number and name checks
                        // above.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(neu_debitor);

                    }
                    catch (Exception ex)
                    {
                        if (neu_debitor.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            // Any answer other than OK leaves the method at once, and the sort
                            // below does not run.
                            return;
                        }
                    }

                }
            }

            resultDataArray.Clear();

            // Every debtor added here passed Convert.ToInt64 in the range check, so this sort does
            // not fail on them.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        /// <summary>
        /// Reads creditor master data with the same rules as debtors, using the creditor range.
        /// </summary>
        private void Stamm_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Personenkonto neu_kreditor = new Personenkonto();
                // The row handling mirrors Stamm_Debitoren. Only the dictionary, the column name
                // and the range differ.
                if (Linie.Count() == thirdPartyProvidersImport.Dict_Kreditoren.Count)
                {
                    try
                    {
                        neu_kreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        neu_kreditor.MANDANT = faktoren.Mandant_Nummer_Neu;

                        #region KONTONUMMER
                        int intio;
                        // The account column of the creditor file is named "Kreditor".
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Kreditor", out intio))
                        {
                            neu_kreditor.AltKonto = Linie[intio].Replace("\"", "");

                            double number;
                            bool isNumeric = double.TryParse(neu_kreditor.AltKonto, out number);
                            if (isNumeric)
                            {
                                neu_kreditor.AltKonto = number.ToString();
                            }

                            neu_kreditor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(neu_kreditor.AltKonto, faktoren.KrWechselAktiv);

                            double output_Number;
                            bool isnumber = double.TryParse(neu_kreditor.KONTO, out output_Number);

                            if (!isnumber)
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    neu_kreditor.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(neu_kreditor);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    // For example, creditor 70001 with multiplier 10 becomes
                                    // 700010 before the range check.
                                    neu_kreditor.KONTO = Convert.ToString(Convert.ToInt64(neu_kreditor.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // The creditor range from Neu_Skr_Von_Kreditoren to
                                // Neu_Skr_Bis_Kreditoren is inclusive at both ends, so both limits
                                // themselves are accepted.
                                if (Convert.ToInt64(neu_kreditor.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(neu_kreditor.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (neu_kreditor.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(neu_kreditor);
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
                            continue;
                        }
                        #endregion
                        // As for debtors, an empty "Name 2" drops the creditor.
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 2", out intio))
                        {
                            neu_kreditor.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                            neu_kreditor.KURZBEZ = Linie[intio].Replace("\"", "");

                            if (string.IsNullOrEmpty(neu_kreditor.KURZBEZ))
                            {
                                continue;
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 1", out intio))
                        {
                            neu_kreditor.BEZEICHNUNG2 = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name 3", out intio))
                        {
                            neu_kreditor.BEZEICHNUNG3 = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out intio))
                        {
                            neu_kreditor.STRASSE = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LKZ", out intio))
                        {
                            // For "DE", the stored LAND is "D" and LandIsoCode is "DE".
                            neu_kreditor.LAND = Linie[intio].Replace("\"", "").Replace("DE", "D");

                            if (Linie[intio].Replace("\"", "").Length == 2)
                            {
                                neu_kreditor.LandIsoCode = Linie[intio].Replace("\"", "");
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out intio))
                        {
                            neu_kreditor.ORT = Linie[intio].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Umsatzsteuer-ID", out intio))
                        {
                            neu_kreditor.USTID = Linie[intio].Replace("\"", "");
                        }

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(neu_kreditor);

                    }
                    catch (Exception ex)
                    {
                        if (neu_kreditor.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            resultDataArray.Clear();
            // The sort by Int64 relies on each added creditor having passed Convert.ToInt64 in the
            // range check.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        /// <summary>
        /// Reads debtor account sheets. Each valid row becomes one posting against the clearing
        /// account.
        /// </summary>
        private void BuchungenDebitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The German culture is used only for the amount columns. Dates are parsed with the
            // current culture.
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");

            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                // A new posting and a new subaccount object are created for each row. uk_neu is
                // handed to both the account resolver and the counter-account resolver.
                Buchung neu_buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                linecounter++;
                // A row with the wrong field count is reported with its 1-based number and
                // skipped.
                if (Linie.Count() != thirdPartyProvidersImport.Dict_Buchungen_Debitoren.Count)
                {
                    // Unlike the master readers, this reader shows a message box for each row of
                    // the wrong length.
                    MessageBox.Show("Der Datensatz in Zeile " + linecounter.ToString() + " ist fehlerhaft und wird überprungen.", "BuchungenDebitoren");
                    continue;
                }

                try
                {
                    neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region KONTONUMMER
                    int intio;
                    long number = 0;

                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Konto", out intio))
                    {
                        neu_buchung.AltKonto = Linie[intio].Replace("\"", "");

                        // Rows with an empty account are skipped without a message.
                        if (string.IsNullOrEmpty(neu_buchung.AltKonto))
                        {
                            continue;
                        }

                        double couNumber;
                        // A numeric account loses leading zeros before it is resolved, so "010001"
                        // is looked up as "10001".
                        bool isNum = Double.TryParse(neu_buchung.AltKonto, out couNumber);
                        if (isNum)
                        {
                            neu_buchung.AltKonto = couNumber.ToString();
                        }

                        // The account is resolved from AltKonto. Rejected accounts are listed for
                        // review and not posted.
                        neu_buchung.KONTO = neu_buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                        // Abgelehnt is read after the resolver has run, so the resolver reports a
                        // rejection through the posting itself.
                        if (neu_buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(neu_buchung);
                            continue;
                        }

                    }
                    else
                    {
                        continue;
                    }
                    #endregion

                    // Without a "Belegdatum" column, the date fields stay unset and the row still
                    // continues.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Belegdatum", out intio))
                    {
                        neu_buchung.BELEGDATUM = Linie[intio].Replace("\"", "");
                        // Convert.ToDateTime throws on an invalid date before the TryParse guard
                        // runs, so such rows go through ErrorResult rather than being skipped.
                        neu_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(neu_buchung.BELEGDATUM), faktoren);

                        DateTime iii;
                        if (!DateTime.TryParse(neu_buchung.BELEGDATUM, out iii))
                        {
                            continue;
                        }

                        // The posting date is the voucher date itself.
                        neu_buchung.BUCHUNGSDATUMTAG = neu_buchung.BELEGDATUM;
                        // The fiscal month is derived from the fiscal-year start and the posting
                        // date.
                        neu_buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, neu_buchung.BUCHUNGSDATUMTAG);
                        // Month and year are parsed again from the same text, which gives the
                        // calendar month and year separately from the fiscal month.
                        neu_buchung.KaldenderJahrMonat = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        neu_buchung.KaldenderJahrJahr = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    #region Gegenkonto
                    // Without a "Gegenkonto" column, AltGegenkonto stays empty and is set to the
                    // clearing account just below.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Gegenkonto", out intio))
                    {
                        // "DIVERSE" marks a split counter account and is stored as "0". The
                        // original text stays in free field 1, and the resolved account in free
                        // field 2.
                        neu_buchung.BU_FREIESFELD1 = Linie[intio].Replace("\"", "").Replace("DIVERSE", "0");
                        neu_buchung.AltGegenkonto = neu_buchung.BU_FREIESFELD1;

                        // A "0" counter account falls back to the clearing account. Only the
                        // debtor variant does this before resolving it.
                        if (neu_buchung.AltGegenkonto.Equals("0"))
                        {
                            neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }

                        // The resolved counter account is kept only as text in free field 2.
                        // GEGENKONTO itself is set to the clearing account further down.
                        neu_buchung.BU_FREIESFELD2 = neu_buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk_neu).ToString();
                    }
                    if (string.IsNullOrEmpty(neu_buchung.AltGegenkonto))
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    number = 0;

                    // A non-numeric counter account is replaced by the clearing account.
                    if (long.TryParse(neu_buchung.AltGegenkonto, out number))
                    {
                        neu_buchung.AltGegenkonto = neu_buchung.AltGegenkonto;
                    }
                    else
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    #endregion

                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Soll EUR", out intio))
                    {
                        // Amounts use German format, so "1.234,56" gives 1234.56. An empty field
                        // throws into ErrorResult.
                        neu_buchung.BetragSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }
                    // Both sides are read separately, so a row may carry debit and credit at once,
                    // and only their difference is posted.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Haben EUR", out intio))
                    {
                        neu_buchung.BetragHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }

                    // Debit minus credit, rounded to cents. For example, Soll 100,00 and Haben
                    // 40,50 give 59.5. A credit-only row gives a negative amount.
                    neu_buchung.BETRAG = Math.Round(neu_buchung.BetragSoll - neu_buchung.BetragHaben, 2);

                    // Rows with a zero net amount create no posting.
                    if (neu_buchung.BETRAG == 0)
                    {
                        // Rounding happens first. A debit of 0,004 with a credit of 0,00 rounds to
                        // 0, and the row is dropped.
                        continue;
                    }

                    // The voucher number is taken verbatim, apart from removed quotes.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Beleg-Nr.", out intio))
                    {
                        neu_buchung.BELEGNR = Linie[intio].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen_Debitoren.TryGetValue("Buchungstext", out intio))
                    {
                        // Semicolons in the text become dashes, which keeps the text from
                        // splitting a semicolon-separated record.
                        neu_buchung.BUCHUNGSTEXT = Linie[intio].Replace("\"", "").Replace(";", "-"); ;
                    }

                    // A split-counter-account row with the text "alter saldo" is a carried-forward
                    // balance and is skipped. The opening balance comes from the balance lists
                    // instead.
                    if (neu_buchung.BU_FREIESFELD1.Equals("0") & neu_buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                    {
                        // The test compares the whole lowered text, so "Alter Saldo" is skipped
                        // but "Alter Saldo Vorjahr" is imported. A counter account other than
                        // DIVERSE or 0 is imported even with that text.
                        continue;
                    }

                    // Every imported posting is booked against the clearing account, whatever its
                    // counter account was. The counter account survives only in the free fields.
                    neu_buchung.BUCHUNGSSL = "4";
                    neu_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                    // Gegenüberstellung werden nicht aufbereitet  (nur bei folgendem String "DIVERSE" zwingend)
                }
                catch (Exception ex)
                {
                    // A failing row is reported through ErrorResult with its running number.
                    // Answering OK moves on to the next row, and anything else ends this file's
                    // import.
                    if (neu_buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            resultDataArray.Clear();
        }

        /// <summary>
        /// Reads creditor account sheets with the same rules as debtors. A "0" counter account is
        /// not pre-replaced here before resolution.
        /// </summary>
        private void BuchungenKreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // This runs the same steps as BuchungenDebitoren on the creditor sheet, with its own
            // dictionary.
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");

            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                Buchung neu_buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                linecounter++;
                // A wrong field count again gives one message per row, titled with this method's
                // name.
                if (Linie.Count() != thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.Count)
                {
                    MessageBox.Show("Der Datensatz in Zeile " + linecounter.ToString() + " ist fehlerhaft und wird überprungen.", "BuchungenKreditoren");
                    continue;
                }

                try
                {
                    neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region KONTONUMMER
                    int intio;
                    long number = 0;
                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Konto", out intio))
                    {
                        neu_buchung.AltKonto = Linie[intio].Replace("\"", "");

                        if (string.IsNullOrEmpty(neu_buchung.AltKonto))
                        {
                            continue;
                        }

                        double couNumber;
                        bool isNum = Double.TryParse(neu_buchung.AltKonto, out couNumber);
                        if (isNum)
                        {
                            neu_buchung.AltKonto = couNumber.ToString();
                        }

                        // Creditor accounts are resolved with the same person-account resolver as
                        // debtors.
                        neu_buchung.KONTO = neu_buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                        if (neu_buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(neu_buchung);
                            continue;
                        }

                    }
                    else
                    {
                        continue;
                    }
                    #endregion

                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Belegdatum", out intio))
                    {
                        neu_buchung.BELEGDATUM = Linie[intio].Replace("\"", "");
                        // As for debtors, an unparsable date throws in this call before the
                        // TryParse guard, and the row goes to ErrorResult.
                        neu_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(neu_buchung.BELEGDATUM), faktoren);

                        DateTime iii;
                        if (!DateTime.TryParse(neu_buchung.BELEGDATUM, out iii))
                        {
                            continue;
                        }

                        neu_buchung.BUCHUNGSDATUMTAG = neu_buchung.BELEGDATUM;
                        neu_buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, neu_buchung.BUCHUNGSDATUMTAG);
                        neu_buchung.KaldenderJahrMonat = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        neu_buchung.KaldenderJahrJahr = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    #region Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Gegenkonto", out intio))
                    {
                        // Here "DIVERSE" also becomes "0". Because "0" passes long.TryParse below,
                        // AltGegenkonto stays "0" and does not turn into the clearing account.
                        neu_buchung.BU_FREIESFELD1 = Linie[intio].Replace("\"", "").Replace("DIVERSE", "0");
                        neu_buchung.AltGegenkonto = neu_buchung.BU_FREIESFELD1;
                        neu_buchung.BU_FREIESFELD2 = neu_buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk_neu).ToString();
                    }

                    // At this point only an empty AltGegenkonto, as when the column is absent,
                    // falls back to the clearing account.
                    if (string.IsNullOrEmpty(neu_buchung.AltGegenkonto))
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    number = 0;

                    if (long.TryParse(neu_buchung.AltGegenkonto, out number))
                    {
                        neu_buchung.AltGegenkonto = neu_buchung.AltGegenkonto;
                    }
                    else
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    #endregion

                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Soll EUR", out intio))
                    {
                        neu_buchung.BetragSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Haben EUR", out intio))
                    {
                        neu_buchung.BetragHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }

                    // For example, Soll 0,00 and Haben 250,00 give -250.
                    neu_buchung.BETRAG = Math.Round(neu_buchung.BetragSoll - neu_buchung.BetragHaben, 2);

                    if (neu_buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Beleg-Nr.", out intio))
                    {
                        neu_buchung.BELEGNR = Linie[intio].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen_Kreditoren.TryGetValue("Buchungstext", out intio))
                    {
                        neu_buchung.BUCHUNGSTEXT = Linie[intio].Replace("\"", "").Replace(";", "-"); ;
                    }

                    // Carried-forward balance rows are dropped here as well.
                    if (neu_buchung.BU_FREIESFELD1.Equals("0") & neu_buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                    {
                        continue;
                    }

                    neu_buchung.BUCHUNGSSL = "4";
                    // As for debtors, every creditor posting is booked against the clearing
                    // account.
                    neu_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                    // Gegenüberstellung werden nicht aufbereitet  (nur bei folgendem String "DIVERSE" zwingend)
                }
                catch (Exception ex)
                {
                    if (neu_buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            resultDataArray.Clear();
        }

        /// <summary>
        /// Reads general ledger account sheets. Accounts on the skip list are left out before
        /// resolution.
        /// </summary>
        private void BuchungenSachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The flow is the same as for the person-account sheets, plus the skip list and the
            // STS column.
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");


            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                Buchung neu_buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                linecounter++;
                // Field-count failures are reported with this method's name as the title.
                if (Linie.Count() != thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Count)
                {
                    MessageBox.Show("Der Datensatz in Zeile " + linecounter.ToString() + " ist fehlerhaft und wird überprungen.", "BuchungenSachkonten");
                    continue;
                }

                try
                {
                    neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region KONTONUMMER
                    int intio;
                    long number = 0;

                    // The ledger sheet's account column is also named "Konto".
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Konto", out intio))
                    {
                        neu_buchung.AltKonto = Linie[intio].Replace("\"", "");

                        if (string.IsNullOrEmpty(neu_buchung.AltKonto))
                        {
                            continue;
                        }

                        double couNumber;
                        bool isNum = Double.TryParse(neu_buchung.AltKonto, out couNumber);
                        if (isNum)
                        {
                            neu_buchung.AltKonto = couNumber.ToString();
                        }

                        bool isNumber = false;
                        double number_1;
                        // Parsing again after the normalisation decides which form is passed to
                        // SkipKonto_Check.
                        bool isNumeric = double.TryParse(neu_buchung.AltKonto, out number_1);
                        if (isNumeric)
                        {
                            // Numeric accounts are checked without fractional or leading-zero
                            // forms. For example, "1200" is checked, never "1200.0".
                            isNumber = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(neu_buchung.AltKonto).ToString());
                        }
                        else
                        {
                            // Non-numeric accounts are checked by their text as it stands.
                            isNumber = kontenrahmen_Alt.SkipKonto_Check(neu_buchung.AltKonto);
                        }

                        // Skip-listed accounts are dropped silently and never reach the resolver
                        // or the review list.
                        if (isNumber == true)
                        {
                            continue;
                        }

                        // Ledger accounts use the ledger resolver, which also receives uk_neu.
                        neu_buchung.KONTO = neu_buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                        if (neu_buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(neu_buchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    #endregion

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out intio))
                    {
                        neu_buchung.BELEGDATUM = Linie[intio].Replace("\"", "");
                        neu_buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(neu_buchung.BELEGDATUM), faktoren);

                        DateTime iii;
                        if (!DateTime.TryParse(neu_buchung.BELEGDATUM, out iii))
                        {
                            continue;
                        }

                        neu_buchung.BUCHUNGSDATUMTAG = neu_buchung.BELEGDATUM;
                        neu_buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, neu_buchung.BUCHUNGSDATUMTAG);
                        neu_buchung.KaldenderJahrMonat = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        neu_buchung.KaldenderJahrJahr = DateTime.Parse(neu_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    #region Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkonto", out intio))
                    {
                        // DIVERSE is replaced in the same way as in the creditor reader, and "0"
                        // is not pre-replaced before resolution.
                        neu_buchung.BU_FREIESFELD1 = Linie[intio].Replace("\"", "").Replace("DIVERSE", "0");
                        neu_buchung.AltGegenkonto = neu_buchung.BU_FREIESFELD1;
                        neu_buchung.BU_FREIESFELD2 = neu_buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk_neu).ToString();
                    }

                    if (string.IsNullOrEmpty(neu_buchung.AltGegenkonto))
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    number = 0;

                    if (long.TryParse(neu_buchung.AltGegenkonto, out number))
                    {
                        neu_buchung.AltGegenkonto = neu_buchung.AltGegenkonto;
                    }
                    else
                    {
                        neu_buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }
                    #endregion

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Soll EUR", out intio))
                    {
                        neu_buchung.BetragSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Haben EUR", out intio))
                    {
                        neu_buchung.BetragHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                    }

                    // For example, Soll 1.234,56 and Haben 0,00 give 1234.56.
                    neu_buchung.BETRAG = Math.Round(neu_buchung.BetragSoll - neu_buchung.BetragHaben, 2);

                    if (neu_buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beleg-Nr.", out intio))
                    {
                        neu_buchung.BELEGNR = Linie[intio].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungstext", out intio))
                    {
                        neu_buchung.BUCHUNGSTEXT = Linie[intio].Replace("\"", "").Replace(";", "-"); ;
                    }
                    // The STS column is kept in free field 3 only for ledger postings.
                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("STS", out intio))
                    {
                        neu_buchung.BU_FREIESFELD3 = Linie[intio].Replace("\"", "");
                    }

                    // Rows with counter account 0 or DIVERSE and the text "alter saldo" are
                    // dropped, as in the other sheets.
                    if (neu_buchung.BU_FREIESFELD1.Equals("0") & neu_buchung.BUCHUNGSTEXT.ToLower().Equals("alter saldo"))
                    {
                        continue;
                    }

                    neu_buchung.BUCHUNGSSL = "4";
                    neu_buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                    // Gegenüberstellung werden nicht aufbereitet  (nur bei folgendem String "DIVERSE" zwingend)
                }
                catch (Exception ex)
                {
                    if (neu_buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            resultDataArray.Clear();
        }

        /// <summary>
        /// In mode 1, turns each ledger balance row into up to three postings: the opening balance
        /// in month 1, total debit and total credit, each in the last month.
        /// </summary>
        private void Buchungen_Saldenliste_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            // linecounter again counts every row, including skipped ones.
            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                // neu_saldo only collects the amounts. The postings are separate Buchung objects.
                Saldo neu_saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                // Every balance posting is written with BUCHUNGSKREIS 0.
                int buchungskreis = 0;
                // These three values hold the resolved account, so that the up to three postings
                // of a row can be built on fresh objects.
                string SkipCheck_Saldenlisten_alt = string.Empty;
                string SkipCheck_Saldenlisten = string.Empty;
                string SkipCheck_Saldenlisten_Untereinander = string.Empty;

                // Rows with a different field count are skipped without a message.
                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Count)
                {
                    try
                    {
                        int intio;

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out intio))
                        {
                            // An empty account field skips the row.
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                buchung.AltKonto = Linie[intio].Replace("\"", string.Empty);

                                double number;
                                bool isNumeric = double.TryParse(buchung.AltKonto, out number);
                                if (isNumeric)
                                {
                                    // Normalisation turns "0001200" into "1200" before the skip
                                    // check.
                                    buchung.AltKonto = number.ToString();
                                }

                                bool isNumber = false;
                                double number_1;
                                isNumeric = double.TryParse(buchung.AltKonto, out number_1);
                                if (isNumeric)
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }

                                // A skip-listed account yields no posting of any kind.
                                if (isNumber == true)
                                {
                                    continue;
                                }

                                // This resolves the ledger account. The result and its subaccount
                                // value are copied to every posting of the row.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                                // A rejected account goes to the posting review list once per row,
                                // not once per posting.
                                if (buchung.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                // Account values are saved here, because the buchung object is
                                // replaced by new instances below.
                                SkipCheck_Saldenlisten = buchung.KONTO;
                                SkipCheck_Saldenlisten_alt = buchung.AltKonto;
                                SkipCheck_Saldenlisten_Untereinander = buchung.UKONTO_KONTO;

                                // Rows for the opening-balance accounts themselves are skipped,
                                // since they would be posted against themselves.
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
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

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Soll", out intio))
                        {

                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Haben", out intio))
                        {
                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        // Math.Round uses banker's rounding by default, so an exact 0.125 gives
                        // 0.12. For SV-Soll 500 and SV-Haben 200, EbSaldo is 300.
                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        // A zero opening balance creates no opening posting.
                        if (neu_saldo.EbSaldo != 0)
                        {
                            // A fresh posting is built. Only the three saved account values carry
                            // over from the resolver's object.
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;

                            // Opening postings carry BUCHUNGSSL "7", while the two totals below
                            // carry "4".
                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;

                            // The opening-balance counter account is chosen by number range. For
                            // example, 1200 times multiplier 1 is at most Bis_Sachkonten 9999, so
                            // the ledger account is used. A debtor-range number uses the debtor
                            // account, and anything else the creditor account. A non-numeric
                            // AltKonto throws here.
                            if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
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

                            // The net opening balance is posted as one amount: a debit balance is
                            // positive and a credit balance negative.
                            buchung.BETRAG = neu_saldo.EbSaldo;
                            // Opening balances are always dated in the first fiscal month. The
                            // voucher number is account plus month, for example "1200_1".
                            buchung.WjMonat = 1;
                            // ToShortDateString and DateTime.Parse both use the current culture,
                            // so the round trip gives back the same day for the month and year
                            // fields.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        // Ges-Soll holds the debit total of the year. It is posted as a single
                        // amount, not month by month.
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Soll", out intio))
                        {

                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        // A zero total creates no posting.
                        if (neu_saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // For example, Ges-Soll 1.000,00 and Ges-Haben 300,00 give two
                            // postings of +1000 and -300, not one net posting of 700.
                            buchung.BETRAG = neu_saldo.JvkzSoll;
                            // Totals are dated in the month that Saldo_LetzterMonat_WjMonat
                            // returns for WjMonat of a new Buchung.
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Haben", out intio))
                        {

                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        // Credit totals follow the same rules as debit totals.
                        if (neu_saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Credit totals are posted negated, so Haben 300 gives -300.
                            buchung.BETRAG = neu_saldo.JvkZHaben * -1;
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        // ErrorResult is called on whichever posting object was current when the
                        // exception occurred, which may be one of the fresh postings.
                        if (buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            // The list from PrepareData is emptied only when every row was handled. A row that
            // ends the method returns before this.
            resultDataArray.Clear();
        }

        /// <summary>
        /// Debtor variant of the mode-1 balance postings. Accounts resolve as person accounts, and
        /// the counter-account choice is the same as for ledger accounts.
        /// </summary>
        private void Buchungen_Saldenliste_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Saldo neu_saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                int buchungskreis = 0;
                string SkipCheck_Saldenlisten_alt = string.Empty;
                string SkipCheck_Saldenlisten = string.Empty;
                string SkipCheck_Saldenlisten_Untereinander = string.Empty;

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Count)
                {
                    try
                    {
                        int intio;

                        // This is the same flow as the ledger variant, reading the debtor balance
                        // list with its own dictionary.
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Konto", out intio))
                        {
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                buchung.AltKonto = Linie[intio].Replace("\"", string.Empty);

                                double number;
                                bool isNumeric = double.TryParse(buchung.AltKonto, out number);
                                if (isNumeric)
                                {
                                    buchung.AltKonto = number.ToString();
                                }

                                bool isNumber = false;
                                double number_1;
                                isNumeric = double.TryParse(buchung.AltKonto, out number_1);
                                if (isNumeric)
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }

                                if (isNumber == true)
                                {
                                    continue;
                                }

                                // Debtor balances resolve through the person-account resolver.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                                if (buchung.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                SkipCheck_Saldenlisten = buchung.KONTO;
                                SkipCheck_Saldenlisten_alt = buchung.AltKonto;
                                SkipCheck_Saldenlisten_Untereinander = buchung.UKONTO_KONTO;

                                // As for ledger accounts, rows for the opening-balance accounts
                                // themselves are skipped.
                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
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

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Soll", out intio))
                        {

                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Haben", out intio))
                        {
                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        if (neu_saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;

                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;

                            // The choice starts from the old number, not the resolved one. For
                            // example, 10001 with ledger multiplier 1 exceeds a configured
                            // Bis_Sachkonten of 9999. With person multiplier 1 and a debtor range
                            // of 10000 to 69999 it falls in that range, so Sv_Deb becomes the
                            // counter account.
                            if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            // The opening posting is dated in fiscal month 1, as for ledger
                            // accounts.
                            buchung.BETRAG = neu_saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Soll", out intio))
                        {
                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        if (neu_saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            buchung.BETRAG = neu_saldo.JvkzSoll;
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Haben", out intio))
                        {

                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        if (neu_saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Debtor credit totals are negated as well, so Haben 80 gives -80.
                            buchung.BETRAG = neu_saldo.JvkZHaben * -1;
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            resultDataArray.Clear();
        }

        /// <summary>
        /// Creditor variant of the mode-1 balance postings.
        /// </summary>
        private void Buchungen_Saldenliste_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Saldo neu_saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto uk_neu = new Unterkonto();

                int buchungskreis = 0;

                string SkipCheck_Saldenlisten_alt = string.Empty;
                string SkipCheck_Saldenlisten = string.Empty;
                string SkipCheck_Saldenlisten_Untereinander = string.Empty;

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Count)
                {
                    try
                    {
                        int intio;

                        // This is the same flow again, for the creditor balance list.
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Konto", out intio))
                        {
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                buchung.AltKonto = Linie[intio].Replace("\"", string.Empty);

                                double number;
                                bool isNumeric = double.TryParse(buchung.AltKonto, out number);
                                if (isNumeric)
                                {
                                    buchung.AltKonto = number.ToString();
                                }

                                bool isNumber = false;
                                double number_1;
                                isNumeric = double.TryParse(buchung.AltKonto, out number_1);
                                if (isNumeric)
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                                }

                                if (isNumber == true)
                                {
                                    continue;
                                }

                                // Creditor balances also use the person-account resolver.
                                buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, uk_neu).ToString();

                                if (buchung.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    continue;
                                }

                                SkipCheck_Saldenlisten = buchung.KONTO;
                                SkipCheck_Saldenlisten_alt = buchung.AltKonto;
                                SkipCheck_Saldenlisten_Untereinander = buchung.UKONTO_KONTO;

                                if (buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() | buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
                                {
                                    continue;
                                }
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

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Soll", out intio))
                        {
                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Haben", out intio))
                        {
                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        if (neu_saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;

                            buchung.BUCHUNGSSL = "7";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;

                            // For example, 70001 with both multipliers 1, a Bis_Sachkonten of 9999
                            // and a debtor range of 10000 to 69999 fails both tests, so Sv_Kred is
                            // used.
                            if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten) <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                            }
                            else if ((Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) >= faktoren.Neu_Skr_Von_Debitoren && (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten) <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            }
                            else
                            {
                                buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            }

                            buchung.BETRAG = neu_saldo.EbSaldo;
                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Soll", out intio))
                        {
                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        if (neu_saldo.JvkzSoll != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            // Debit totals are dated through Saldo_LetzterMonat_WjMonat, as in the
                            // other variants.
                            buchung.BETRAG = neu_saldo.JvkzSoll;
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Haben", out intio))
                        {
                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        if (neu_saldo.JvkZHaben != 0)
                        {
                            buchung = new Buchung();
                            uk_neu = new Unterkonto();

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = buchungskreis;
                            buchung.BUCHUNGSSL = "4";
                            buchung.AltKonto = SkipCheck_Saldenlisten_alt;
                            buchung.KONTO = SkipCheck_Saldenlisten;
                            buchung.UKONTO_KONTO = SkipCheck_Saldenlisten_Untereinander;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                            buchung.BETRAG = neu_saldo.JvkZHaben * -1;
                            buchung.WjMonat = neu_saldo.Saldo_LetzterMonat_WjMonat(buchung.WjMonat, faktoren);
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure in any of the three postings is reported with the row number.
                        if (buchung.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }
            resultDataArray.Clear();
        }

        /// <summary>
        /// Reads the ledger balance list into balances dated at the fiscal-year end. In mode 0 it
        /// also adds an opening-balance posting per account.
        /// </summary>
        private void Saldenliste_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            // linecounter counts every row, including skipped ones.
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Saldo neu_saldo = new Saldo();
                Unterkonto uk_neu = new Unterkonto();

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.Count)
                {
                    try
                    {
                        // Balances are dated at the fiscal-year end, while the postings created
                        // here are dated at its start.
                        neu_saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        neu_saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        // Every balance carries the clearing account as its counter account.
                        neu_saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        int intio;

                        // Rows without an account column are skipped.
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Konto", out intio))
                        {
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                // Quotes are removed, and a numeric account loses leading zeros
                                // before mapping.
                                neu_saldo.AltKonto = Linie[intio].Replace("\"", "");

                                double number;
                                bool isNumeric = double.TryParse(neu_saldo.AltKonto, out number);
                                if (isNumeric)
                                {
                                    neu_saldo.AltKonto = number.ToString();
                                }

                                // The mapped number is cut at the first dot, so "1200.01" is
                                // stored as 1200. Convert.ToInt64 then throws for a non-numeric
                                // result.
                                neu_saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(neu_saldo.AltKonto, faktoren.KrWechselAktiv);

                                // Unlike Stamm_Sachkonten, no subaccount record is produced from
                                // the part after the dot.
                                string[] KontoSplit = neu_saldo.KONTO.Split('.');

                                if (KontoSplit.Length > 1)
                                {
                                    neu_saldo.KONTO = KontoSplit[0];
                                }

                                // The conversion to Int64 happens before
                                // NEU_KontoNummernErweiternKonto runs, so a non-numeric mapped
                                // account fails here and goes to ErrorResult.
                                neu_saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(neu_saldo.KONTO), neu_saldo.AltKonto, faktoren);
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

                        // The description is taken verbatim, apart from quotes.
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Bezeichnung", out intio))
                        {
                            neu_saldo.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Soll", out intio))
                        {

                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("SV-Haben", out intio))
                        {

                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);

                        }

                        // The opening balance is rounded to cents. SV-Soll 100,00 and SV-Haben
                        // 0,00 give 100.
                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Soll", out intio))
                        {

                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            // The year's totals are stored both as totals and as month-12 values,
                            // so the whole movement appears in Soll12 and Haben12.
                            neu_saldo.Soll12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Sachkonten.TryGetValue("Ges-Haben", out intio))
                        {

                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            neu_saldo.Haben12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        // JahrBewegung holds the net movement of the year. EndSaldo is opening
                        // balance plus that movement. For example, EB 100, Soll 50 and Haben 30
                        // give 120.
                        neu_saldo.JahrBewegung = Math.Round(neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);
                        neu_saldo.EndSaldo = Math.Round(neu_saldo.EbSaldo + neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);

                        // The balance is stored before the posting step, so a skip-listed account
                        // still appears in the balance list.
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(neu_saldo);

                        if (neu_saldo.EbSaldo != 0)
                        {
                            // Only mode 0 adds the opening-balance posting here. Mode 1 already
                            // created it in Buchungen_Saldenliste_Sachkonten, and posting again
                            // would double it.
                            if (faktoren.Aufbereitung_Buchungssatz == 0)
                            {
                                Buchung neu_buchung = new Buchung();

                                // Unlike the mode-1 opening posting, this one is dated at
                                // faktoren.Wj_Beginn directly rather than through BuchungsMonat.
                                neu_buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                                neu_buchung.WjMonat = 1;
                                neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                neu_buchung.AltKonto = neu_saldo.AltKonto;
                                neu_buchung.KONTO = neu_saldo.KONTO;

                                // The skip check runs only here, after the balance has been
                                // stored.
                                bool isNumber = false;
                                double number_1;
                                bool isNumeric = double.TryParse(neu_buchung.AltKonto, out number_1);
                                if (isNumeric)
                                {
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(neu_buchung.AltKonto).ToString());
                                }
                                else
                                {
                                    // neu_saldo.AltKonto equals neu_buchung.AltKonto at this
                                    // point, so both branches check the same account.
                                    isNumber = kontenrahmen_Alt.SkipKonto_Check(neu_saldo.AltKonto);
                                }

                                if (isNumber == true)
                                {
                                    continue;
                                }

                                // The posting is dated at the fiscal-year start in month 1, with
                                // voucher "SV", against the ledger opening-balance account.
                                neu_buchung.BELEGNR = "SV";
                                // Ledger balances are posted against the ledger opening-balance
                                // account. Debtors and creditors use their own accounts further
                                // down.
                                neu_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                                neu_buchung.BUCHUNGSSL = "7";
                                neu_buchung.BELEGDATUM = neu_buchung.BUCHUNGSDATUMTAG;
                                // The amount is the net opening balance, so a credit balance gives
                                // a negative amount.
                                neu_buchung.BETRAG = neu_saldo.EbSaldo;
                                neu_buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                                thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures are reported with the row number. Answering anything but OK
                        // returns before the sort.
                        if (neu_saldo.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            resultDataArray.Clear();

            // Sorting by Int64 requires every stored KONTO to be numeric.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Debtor balance list. Same as ledger, but without the skip check and posted against the
        /// debtor opening-balance account.
        /// </summary>
        private void Saldenliste_Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                // The flow matches Saldenliste_Sachkonten, without its skip check.
                Saldo neu_saldo = new Saldo();
                Unterkonto uk_neu = new Unterkonto();

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.Count)
                {
                    try
                    {
                        // Debtor balances are dated at the fiscal-year end, with the clearing
                        // account as counter account, like ledger balances.
                        neu_saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        neu_saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        neu_saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        int intio;

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Konto", out intio))
                        {
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                neu_saldo.AltKonto = Linie[intio].Replace("\"", "");

                                double number;
                                bool isNumeric = double.TryParse(neu_saldo.AltKonto, out number);
                                if (isNumeric)
                                {
                                    neu_saldo.AltKonto = number.ToString();
                                }

                                // Debtor balances are mapped with Konverter_Konto_Kontenplan, the
                                // same call as for ledger balances, not with the person-account
                                // mapping.
                                neu_saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(neu_saldo.AltKonto, faktoren.KrWechselAktiv);

                                string[] KontoSplit = neu_saldo.KONTO.Split('.');

                                if (KontoSplit.Length > 1)
                                {
                                    neu_saldo.KONTO = KontoSplit[0];
                                }

                                // Again, the mapped account must be an integer once it is cut at
                                // the dot, or the row goes to ErrorResult.
                                neu_saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(neu_saldo.KONTO), neu_saldo.AltKonto, faktoren);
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

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Bezeichnung", out intio))
                        {
                            neu_saldo.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Soll", out intio))
                        {

                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("SV-Haben", out intio))
                        {

                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);

                        }

                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Soll", out intio))
                        {

                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            neu_saldo.Soll12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Debitoren.TryGetValue("Ges-Haben", out intio))
                        {

                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            neu_saldo.Haben12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        neu_saldo.JahrBewegung = Math.Round(neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);
                        neu_saldo.EndSaldo = Math.Round(neu_saldo.EbSaldo + neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);

                        // The balance is stored whether or not an opening posting follows.
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(neu_saldo);

                        // Both conditions are combined in one test. In mode 1,
                        // Buchungen_Saldenliste_Debitoren has already posted the opening balance
                        // from the same file.
                        if (neu_saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            Buchung neu_buchung = new Buchung();

                            neu_buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            neu_buchung.WjMonat = 1;
                            neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            neu_buchung.AltKonto = neu_saldo.AltKonto;
                            neu_buchung.KONTO = neu_saldo.KONTO;
                            neu_buchung.BELEGNR = "SV";
                            // Debtor balances are posted against the debtor opening-balance
                            // account.
                            neu_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                            neu_buchung.BUCHUNGSSL = "7";
                            neu_buchung.BELEGDATUM = neu_buchung.BUCHUNGSDATUMTAG;
                            neu_buchung.BETRAG = neu_saldo.EbSaldo;
                            neu_buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (neu_saldo.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            resultDataArray.Clear();

            // Sorting reads KONTO as Int64, so it relies on every stored debtor balance having a
            // numeric KONTO.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }

        /// <summary>
        /// Creditor balance list. Same as debtors, posted against the creditor opening-balance
        /// account.
        /// </summary>
        private void Saldenliste_Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            System.Globalization.CultureInfo culture_de = System.Globalization.CultureInfo.CreateSpecificCulture("de-DE");
            List<string[]> resultDataArray = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int linecounter = 0;
            foreach (string[] Linie in resultDataArray)
            {
                linecounter++;
                Saldo neu_saldo = new Saldo();
                Unterkonto uk_neu = new Unterkonto();

                if (Linie.Count() == thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.Count)
                {
                    try
                    {
                        // The flow matches Saldenliste_Debitoren, with the creditor dictionary and
                        // list.
                        neu_saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        neu_saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                        neu_saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        int intio;

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Konto", out intio))
                        {
                            if (!string.IsNullOrEmpty(Linie[intio].Replace("\"", "")))
                            {
                                neu_saldo.AltKonto = Linie[intio].Replace("\"", "");

                                double number;
                                bool isNumeric = double.TryParse(neu_saldo.AltKonto, out number);
                                if (isNumeric)
                                {
                                    neu_saldo.AltKonto = number.ToString();
                                }

                                // Creditor balances are mapped with the general chart mapping, as
                                // for debtors.
                                neu_saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(neu_saldo.AltKonto, faktoren.KrWechselAktiv);

                                string[] KontoSplit = neu_saldo.KONTO.Split('.');

                                if (KontoSplit.Length > 1)
                                {
                                    neu_saldo.KONTO = KontoSplit[0];
                                }

                                neu_saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(neu_saldo.KONTO), neu_saldo.AltKonto, faktoren);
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

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Bezeichnung", out intio))
                        {
                            neu_saldo.BEZEICHNUNG = Linie[intio].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Soll", out intio))
                        {

                            neu_saldo.EbSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("SV-Haben", out intio))
                        {

                            neu_saldo.EbHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);

                        }

                        // EbSaldo is the net opening balance, so a creditor with SV-Haben 500,00
                        // and no SV-Soll gives -500.
                        neu_saldo.EbSaldo = Math.Round(neu_saldo.EbSoll - neu_saldo.EbHaben, 2);

                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Soll", out intio))
                        {

                            neu_saldo.JvkzSoll = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            neu_saldo.Soll12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste_Kreditoren.TryGetValue("Ges-Haben", out intio))
                        {

                            neu_saldo.JvkZHaben = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                            neu_saldo.Haben12 = Convert.ToDouble(Linie[intio].Replace("\"", ""), culture_de);
                        }

                        neu_saldo.JahrBewegung = Math.Round(neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);
                        neu_saldo.EndSaldo = Math.Round(neu_saldo.EbSaldo + neu_saldo.JvkzSoll - neu_saldo.JvkZHaben, 2);

                        // The balance is stored before any posting, as in the other balance
                        // readers.
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(neu_saldo);

                        // Only mode 0 posts the opening balance here.
                        if (neu_saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                        {
                            Buchung neu_buchung = new Buchung();

                            neu_buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            neu_buchung.WjMonat = 1;
                            neu_buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            neu_buchung.AltKonto = neu_saldo.AltKonto;
                            neu_buchung.KONTO = neu_saldo.KONTO;
                            neu_buchung.BELEGNR = "SV";
                            // Creditor balances are posted against the creditor opening-balance
                            // account.
                            neu_buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                            neu_buchung.BUCHUNGSSL = "7";
                            neu_buchung.BELEGDATUM = neu_buchung.BUCHUNGSDATUMTAG;
                            neu_buchung.BETRAG = neu_saldo.EbSaldo;
                            neu_buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                            thirdPartyProvidersImport.ListeBuchung.Add(neu_buchung);
                        }
                    }
                    catch (Exception ex)
                    {
                        if (neu_saldo.ErrorResult(ex, linecounter).ToString() == "OK")
                        {
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                }
            }

            resultDataArray.Clear();

            // Sorting reads KONTO as Int64, so it relies on every stored creditor balance having a
            // numeric KONTO.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

        }
        #endregion
    }
}
