/*
 * Recognises a GDPdU tax-audit export by its file names, derives the client record and fiscal year
 * from firmenstamm.csv, index.xml and the account files, and then reads the export into the lists
 * of a ThirdPartyProvidersImport. MandantenstammAusWirtschaftsjahr runs first and returns the
 * client record. DatenEinlesen later finds each CSV by its long or short file name, builds
 * column-name-to-position maps from index.xml, and calls the readers in a fixed order. The ledger
 * and person account readers fill the shared Dict_Beschriftungen label map, which the balance and
 * open-item readers look up. Addresses must be read before person accounts, because Stamm_Personen
 * merges them from Dict_Anschriften. Journal lines or monthly totals become bookings against the
 * clearing account, opening balances are posted against the carry-forward account for each account
 * type, and open items against their own clearing accounts.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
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
    /// Implements IThirdPartyProvider for one export format. The instance keeps state between calls
    /// in encoding, Dict_Beschriftungen and Dict_Anschriften, so the readers depend on the order in
    /// which DatenEinlesen calls them.
    /// </summary>
    class Parity : IThirdPartyProvider
    {
        #region Public-Objekte

        /// <summary>
        /// Encoding used by every File.ReadAllLines and Faktoren.PrepareData call in this class. It
        /// is UTF-8 unless a caller sets another encoding before reading.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Maps a converted account number (KONTO) to its short label. Stamm_Sachkonten and
        /// Stamm_Personen add entries, and Saldenliste and OffenePosten read them, so those two
        /// readers only find labels when the master files were read first. Later labels for a
        /// number already present are skipped by the ContainsKey checks, so the first label stored
        /// wins. Nothing in this class clears the map.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        private bool indexFehlerhaft = false;

        private static string KontoNormieren(string konto)
        {
            long nummer;
            return long.TryParse(konto, out nummer) ? nummer.ToString() : string.Empty;
        }

        /// <summary>
        /// Address rows keyed by their address number (FREIESFELD1), filled by Stamm_Anschriften.
        /// Stamm_Personen copies the matching address onto each person account and clears the map
        /// when it finishes.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Anschriften = new Dictionary<string, Personenkonto>();

        /// <summary>
        /// Fixed preparation mode for this format. Journal lines and monthly totals are posted
        /// against the single clearing account Neu_Skr_VerrechnungsKonto rather than against real
        /// counter accounts, as Buchungen_Kontoblatt and Buchungen_Saldenliste show.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public bool Automatically { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Cost-accounting and tax-key handling are fixed off for this format. These getters are
        /// constants and have no setters.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Asset accounting cannot be chosen: both its enabled flag and its checked flag are fixed
        /// false.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

        /// <summary>
        /// Each chk_*_Enabled/Checked pair presets one import option in the caller's dialog. For
        /// bookings, debtors, ledger, creditors, open items, ledger accounts and balance lists both
        /// flags are true: the option starts ticked and the user may untick it. DatenEinlesen then
        /// reads the matching Faktoren.Chk_* flags when it picks files.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }

        public bool chk_Buchungen_Checked { get { return true; } }

        public bool chk_Debitoren_Enabled { get { return true; } }

        public bool chk_Debitoren_Checked { get { return true; } }

        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        public bool chk_Kreditoren_Enabled { get { return true; } }

        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// The client option is always included (Checked true) but cannot be switched off (Enabled
        /// false).
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }

        public bool chk_Mandant_Checked { get { return true; } }

        public bool chk_OpListen_Enabled { get { return true; } }

        public bool chk_OpListen_Checked { get { return true; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return true; } }

        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// The only preset with a setter; it starts enabled.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// All prefix switches are false and both prefix values are 0, so this provider offers no
        /// prefix to replace or prepend on person accounts.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Full type name taken from the default ToString. Callers split it at dots and keep the
        /// last part to get the bare class name, for example in Error_AnzahlJahre_Result and for
        /// mandant.Provider.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }
        #endregion

        #region Methoden

        /// <summary>
        /// Accepts the file list only if it contains three files: a journal-line file
        /// (journalzeilen.csv or jzl.csv), an account-sums file (kontensummen.csv or ksu.csv) and
        /// index.xml. Only the lower-cased file name is compared, so folder parts and letter case
        /// do not matter. Example: JZL.CSV, ksu.csv and Index.xml together return true; the same
        /// list without index.xml returns false. An empty list returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            Boolean blnJournalzeilenvorhanden_lang = false;
            Boolean blnKontensummenvorhanden_lang = false;
            Boolean Voraussetzungerfuellt_a = false;
            Boolean blnJournalzeilenvorhanden_kurz = false;
            Boolean blnKontensummenvorhanden_kurz = false;
            Boolean Voraussetzungerfuellt_b = false;
            Boolean blnIndexvorhanden = false;

            // Each required file has a long and a short name variant; either variant satisfies the
            // requirement.
            string strJournalzeilen_lang = "journalzeilen.csv";
            string strJournalzeilen_kurz = "jzl.csv";
            string strKontensummen_lang = "kontensummen.csv";
            string strKontensummen_kurz = "ksu.csv"; 
            string strIndex = "index.xml";

            foreach (string files_gefunden in FremdanbieterInfos)
            {
                // FileInfo is only used to cut the path down to its file name. No file is opened
                // or checked for existence here.
                FileInfo finfo = new FileInfo(files_gefunden);

                if (finfo.Name.ToLower().Equals(strJournalzeilen_lang))
                {
                    blnJournalzeilenvorhanden_lang = true;
                }

                if (finfo.Name.ToLower().Equals(strJournalzeilen_kurz))
                {
                    blnJournalzeilenvorhanden_kurz = true;
                }

                if (finfo.Name.ToLower().Equals(strKontensummen_lang))
                {
                    blnKontensummenvorhanden_lang = true;
                }

                if (finfo.Name.ToLower().Equals(strKontensummen_kurz))
                {
                    blnKontensummenvorhanden_kurz = true;
                }

                if (finfo.Name.ToLower().Equals(strIndex))
                {
                    blnIndexvorhanden = true;
                }
            }

            // The long and short flags are merged per requirement, so an export with jzl.csv and
            // kontensummen.csv qualifies just as well as one with both long names.
            if (blnJournalzeilenvorhanden_lang || blnJournalzeilenvorhanden_kurz)
            {
                Voraussetzungerfuellt_a = true;
            }
            if (blnKontensummenvorhanden_lang || blnKontensummenvorhanden_kurz)
            {
                Voraussetzungerfuellt_b = true;
            }

            // All three conditions must hold; two of them without index.xml are not enough.
            return Voraussetzungerfuellt_a && Voraussetzungerfuellt_b && blnIndexvorhanden;
        }

        /// <summary>
        /// Lists the provider names this class answers for. The list holds a single entry, and
        /// SetControls matches against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> Klassen = new List<string>();

            Klassen.Add("Parity Software");

            return Klassen;
        }

        /// <summary>
        /// Returns true when ProviderName equals an entry of EmbeddedProvider exactly, using a
        /// case-sensitive ordinal comparison. Nothing else is changed.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool Provider_gefunden = false;

            foreach (string Provider_Name in EmbeddedProvider())
            {
                if (Provider_Name == ProviderName)
                {
                    Provider_gefunden = true;
                    break;
                }
            }

            return Provider_gefunden;
        }

        /// <summary>
        /// Builds one Mandantenstamm for the export under PathZeitraum and always returns a
        /// single-item list. The steps run in this order: the optional manual check; a refusal when
        /// more than one firmenstamm.csv exists; client number, tax number, name and VAT id from
        /// firmenstamm.csv; name and source folder from index.xml; the fiscal year from the first
        /// Validity range in index.xml; account lengths from the ledger and person account files;
        /// and finally stored client data from dtb_mandant2.csv. Most steps swallow their own
        /// exceptions, so a missing or malformed file just leaves its fields unset.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse provides the manual provider check and the error dialog whose answer decides
            // the early return below.
            Analyse Analyse = new Analyse();
            List<Mandantenstamm> ListMandant = new List<Mandantenstamm>();
            
            Mandantenstamm mandant = new Mandantenstamm();
            // Only the 'manuell' mode runs the external check, which fills mandant.Result. Any
            // other mode treats the folder as accepted.
            if (ErkennungArt == "manuell")
            {
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            }
            else
            {
                mandant.Result = true;
            }


            // After a failed manual check, the list gets a record with an empty client number when
            // ErrorResult answers 'OK'. With any other answer, execution skips the analysis and
            // falls through to the dtb_mandant2.csv step, then returns the unchanged record.
            if (mandant.Result == false)
            {
                var errorResult = Analyse.ErrorResult(ProviderName).ToString();
                if (errorResult.Equals("OK"))
                {
                    mandant.Mandantennummer = string.Empty;
                    ListMandant.Add(mandant);
                    return ListMandant;
                }
            }
            else
            {
                FileInfo finfo;

                #region FirmenStamm

                // Analyse auf mehrere Zeiträume anhand der firmenstamm.csv Dateien
                List<string> Zeitraumordner = new List<string>();
                // Each firmenstamm.csv stands for one exported period. More than one file anywhere
                // below PathZeitraum therefore means several years were exported together, and the
                // method refuses them.
                Zeitraumordner = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (Zeitraumordner.Count > 1)
                {
                    // Error_AnzahlJahre_Result receives the file count and the bare class name.
                    // Afterwards the method always returns a record with Result false and an empty
                    // client number, whatever that call returns.
                    var errorResult = mandant.Error_AnzahlJahre_Result(Zeitraumordner.Count, NameDerKlasse.Split('.').Last()).ToString();

                    Zeitraumordner.Clear();

                    mandant.Mandantennummer = string.Empty;
                    mandant.Result = false;
                    ListMandant.Add(mandant);
                    return ListMandant;
                }

                try
                {
                    List<string> Pathfirmenstamm = new List<string>();
                    List<string> ListFirmenstammfile = new List<string>();
                    // The folder is searched again for the actual read. At most one file can be
                    // found here, because more than one already returned above.
                    Pathfirmenstamm = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (Pathfirmenstamm.Count > 0)
                    {
                        finfo = new FileInfo(Pathfirmenstamm[0]);

                        string[] string_Split_Bereichkz;

                        // Skip(1) drops the header row, so element 0 is the first data row. A file
                        // holding only a header makes that access throw, and the outer catch
                        // leaves the client fields unset.
                        ListFirmenstammfile = File.ReadAllLines(Pathfirmenstamm[0], encoding).Skip(1).ToList();

                        //Einlesen der Infoname
                        StringReader stringReader_Bereichkz;
                        TextFieldParser parser_Bereichkz;

                        // The first parse honours quoted fields. If TextFieldParser throws on a
                        // line whose quotes do not pair up, the catch parses the same line again
                        // with quote handling off; quotes then stay inside the fields and are
                        // stripped below.
                        try
                        {
                            stringReader_Bereichkz = new StringReader(ListFirmenstammfile[0]);
                            parser_Bereichkz = new TextFieldParser(stringReader_Bereichkz);
                            parser_Bereichkz.Delimiters = new string[] { ";" };
                            parser_Bereichkz.TextFieldType = FieldType.Delimited;
                            parser_Bereichkz.HasFieldsEnclosedInQuotes = true;
                            string_Split_Bereichkz = parser_Bereichkz.ReadFields();
                            parser_Bereichkz.Dispose();
                            stringReader_Bereichkz.Dispose();
                            stringReader_Bereichkz = null;
                        }
                        catch (Exception)
                        {
                            stringReader_Bereichkz = new StringReader(ListFirmenstammfile[0]);
                            parser_Bereichkz = new TextFieldParser(stringReader_Bereichkz);
                            parser_Bereichkz.Delimiters = new string[] { ";" };
                            parser_Bereichkz.TextFieldType = FieldType.Delimited;
                            parser_Bereichkz.HasFieldsEnclosedInQuotes = false;
                            string_Split_Bereichkz = parser_Bereichkz.ReadFields();
                            parser_Bereichkz.Dispose();
                            stringReader_Bereichkz.Dispose();
                            stringReader_Bereichkz = null;
                        }

                        // Fixed column positions in the first data row: 4 client number, 5 tax
                        // number, 6 name, 7 VAT id. Every value has its remaining quote characters
                        // removed, and the name also serves as the short name.
                        mandant.Name1 = string_Split_Bereichkz[6].Replace("\"", string.Empty);
                        mandant.Kurzbezeichnung = mandant.Name1;
                        mandant.Mandantennummer = string_Split_Bereichkz[4].Replace("\"", string.Empty);
                        mandant.SteuerNummer = string_Split_Bereichkz[5].Replace("\"", string.Empty);
                        mandant.UstID = string_Split_Bereichkz[7].Replace("\"", string.Empty);
                        // PathOriginalFibu is first the folder holding firmenstamm.csv; the
                        // index.xml steps below replace it with the folder of index.xml.
                        mandant.PathOriginalFibu = finfo.DirectoryName;
                        mandant.Result = true;

                    }
                    Pathfirmenstamm.Clear();
                    ListFirmenstammfile.Clear();
                }
                catch (Exception) { }

                #endregion

                #region Endung C_C_F

                //c_c_f
                try
                {
                    // Long name of the person-account file, used in the length analysis below;
                    // pkt.csv is the fallback there.
                    string filename = "personenkonten.csv";

                    List<string> Pathindex = new List<string>();
                    // Every index.xml below PathZeitraum is processed in enumeration order, and
                    // each file overwrites what the one before it set.
                    Pathindex = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    foreach (string files_gefunden in Pathindex)
                    {
                        finfo = new FileInfo(files_gefunden);

                        string dir = finfo.Directory.Name;

                        List<String> DataSuppliers = new List<string>();

                        XmlDocument doc = new XmlDocument();
                        // A malformed index.xml throws out of this loop into the outer catch,
                        // which also silently skips the fiscal-year and account-length analysis.
                        doc.Load(finfo.FullName);

                        // The Name text of each DataSupplier element is taken as the client name
                        // below.
                        XmlNodeList DataSuppliersList = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < DataSuppliersList.Count; i++)
                        {
                            // Every slash is removed from the inner XML, which turns closing tags
                            // like </Name> into <Name>. Splitting on the three tag names then puts
                            // the text pieces at odd positions. Example:
                            // <Name>A</Name><Location>B</Location> becomes
                            // <Name>A<Name><Location>B<Location>, which splits into '', 'A', '',
                            // 'B', ''. Slashes inside the values disappear as well.
                            DataSuppliers.Add(DataSuppliersList[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; i < DataSuppliers.Count; i++)
                        {
                            string[] delimiters = { "<Name>", "<Location>", "<Comment>" };
                            // wordsSplit[1] is the Name text and wordsSplit[3] the Location text.
                            // A supplier element without these tags yields too few pieces; the
                            // resulting IndexOutOfRange exception lands in the outer catch and
                            // skips the remaining analysis.
                            string[] wordsSplit = DataSuppliers[i].Split(delimiters, StringSplitOptions.None);
                            // The escaped ampersand is written out as 'und' in the client name.
                            string datasupplier1 = wordsSplit[1].Replace("&amp;", "und");
                            string datasupplier2 = wordsSplit[3];

                            // This overwrites the name read from firmenstamm.csv. With several
                            // suppliers or several index files, the last one read wins.
                            mandant.Name1 = datasupplier1;
                            mandant.Kurzbezeichnung = datasupplier1;
                            mandant.PathOriginalFibu = finfo.DirectoryName;
                            mandant.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                    try
                    {
                        List<string> Pathindex2 = new List<string>();
                        Pathindex2 = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                        foreach (string files_gefunden in Pathindex2)
                        {
                            List<string> listElement_p = new List<string>();

                            finfo = new FileInfo(files_gefunden);
                            // PathOriginalFibu is set to the folder of index.xml before parsing,
                            // so it points there even when loading fails.
                            mandant.PathOriginalFibu = finfo.DirectoryName;

                            XmlDocument doc = new XmlDocument();
                            // A load failure here only leaves the URL list empty, so the period
                            // search below finds nothing. The second Load further down then throws
                            // into the catch that shows the message box.
                            try
                            {
                                doc.Load(finfo.FullName);

                                XmlNodeList UrlList = doc.DocumentElement.GetElementsByTagName("URL");
                                for (int i = 0; i < UrlList.Count; i++)
                                {
                                    listElement_p.Add(UrlList[i].InnerXml);
                                }

                                // URLs are sorted as plain strings, so the table whose URL sorts
                                // first decides the fiscal year.
                                listElement_p = listElement_p.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {
                            }

                            //Zeiträume analysieren

                            XmlNodeList DataSupplierList;

                            XmlNode Validity;

                            Zeitraum Zr = new Zeitraum();
                            List<Zeitraum> Lz = new List<Zeitraum>();
                            List<String> Zeitraum_File = new List<string>();

                            // The index is loaded a second time for the Table search. If that load
                            // fails, the catch near the end shows the error message.
                            XmlDocument structTree = new XmlDocument();
                            structTree.Load(finfo.FullName);

                            // Every Table element below a Media element, at any depth, is a
                            // candidate. It is matched to a URL by the text of its URL child.
                            DataSupplierList = structTree.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                // For each sorted URL every Table is compared, so a URL listed
                                // twice yields two ranges. Only the first range collected is used
                                // later.
                                for (int j = 0; j < listElement_p.Count; j++)
                                {
                                    foreach (XmlNode node in DataSupplierList)
                                    {

                                        // A Table without a URL child makes SelectSingleNode
                                        // return null and the InnerText access throw. The
                                        // surrounding catch then ends the whole period search for
                                        // this file.
                                        if ((node.SelectSingleNode("URL").InnerText ?? "") == (listElement_p[j] ?? ""))
                                        {

                                            // Validity may hold several children. Only the first
                                            // child that has both From and To is kept (break);
                                            // children missing either are skipped by continue.
                                            Validity = node.SelectSingleNode("Validity");
                                            if (Validity != null)
                                            {
                                                try
                                                {
                                                    foreach (XmlNode subNode in Validity.ChildNodes)
                                                    {
                                                        // A new Zeitraum is created per Validity child, so
                                                        // the object added to Lz is not changed by later
                                                        // iterations.
                                                        Zr = new Zeitraum();
                                                        Zr.Datei = listElement_p[j];
                                                        try
                                                        {
                                                            Zr.Anfang = subNode.SelectSingleNode("From").InnerText;
                                                            Zr.Ende = subNode.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception) { continue; }

                                                        Lz.Add(Zr);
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
                            }
                            catch (Exception)
                            {
                            }

                            Zeitraum_File = new List<string>();

                            // Only the first collected range is used, which is the one from the
                            // alphabetically first URL that has a Validity range. Anfang and Ende
                            // are joined with ';' and split again below.
                            if (Lz.Count > 0)
                            {
                                foreach (Zeitraum value in Lz)
                                {
                                    Zeitraum_File.Add(value.Anfang + ";" + value.Ende);
                                    break;
                                }

                                string[] stringZeitraum = Zeitraum_File[0].Split(new[] { ';' });

                                string strBerichtanfang_Datum;
                                string strBerichtende_Datum;

                                // In a custom format, '/' stands for the culture's date separator,
                                // which is '.' for de-DE, so 'dd/MM/yyyy' accepts strings shaped
                                // 'dd.MM.yyyy'. A match means the start string has day, month and
                                // year at offsets 0, 3 and 6.
                                string strformat = "dd/MM/yyyy";
                                string[] formats = new[] {strformat
                                                                    , "M/d/yyyy h:mm tt"
                                                                    , "MM/dd/yyyy hh:mm:ss"
                                                                    , "M/d/yyyy h:mm:ss" 
                                                                    , "M/d/yyyy hh:mm tt"
                                                                    , "M/d/yyyy hh tt"
                                                                    , "M/d/yyyy h:mm"
                                                                    , "M/d/yyyy h:mm"
                                                                    , "MM/dd/yyyy hh:mm"
                                                                    , "M/dd/yyyy hh:mm"};
                                DateTime datum;
                                // Only the start value is validated. The end value is cut with the
                                // same offsets on the assumption that it has the same layout.
                                if (DateTime.TryParseExact(stringZeitraum[0], formats, new CultureInfo("de-DE"),
                                                           DateTimeStyles.None, out datum))
                                {
                                    //Wirtschaftsjahr
                                    mandant.WjBeginn = stringZeitraum[0];
                                    // For a 'dd.MM.yyyy' start, characters 0-1 give the day, 3-4
                                    // the month and 6-9 the year. Jahr mirrors the start year, so
                                    // a fiscal year spanning two calendar years is named after its
                                    // start.
                                    mandant.WjBeginnTag = stringZeitraum[0].Substring(0, 2);
                                    mandant.WjBeginnMonat = stringZeitraum[0].Substring(3, 2);
                                    mandant.WjBeginnJahr = stringZeitraum[0].Substring(6, 4);
                                    mandant.Jahr = mandant.WjBeginnJahr;
                                    mandant.WjEnde = stringZeitraum[1];
                                    mandant.WjEndeTag = stringZeitraum[1].Substring(0, 2);
                                    mandant.WjEndeMonat = stringZeitraum[1].Substring(3, 2);
                                    mandant.WjEndeJahr = stringZeitraum[1].Substring(6, 4);

                                }
                                else
                                {
                                    // Fallback for compact 'yyyyMMdd' strings: the year comes from
                                    // characters 0-3, the month from 4-5 and the day from 6-7, and
                                    // the parts are reassembled as 'dd.MM.yyyy'. A shorter string
                                    // makes Substring throw, which the catch below reports in a
                                    // message box.
                                    strBerichtanfang_Datum = stringZeitraum[0];
                                    strBerichtende_Datum = stringZeitraum[1];

                                    //Wirtschaftsjahr
                                    mandant.WjBeginnTag = strBerichtanfang_Datum.Substring(6, 2);
                                    mandant.WjBeginnMonat = strBerichtanfang_Datum.Substring(4, 2);
                                    mandant.WjBeginnJahr = strBerichtanfang_Datum.Substring(0, 4);
                                    mandant.Jahr = mandant.WjBeginnJahr;
                                    mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                                    mandant.WjEndeTag = strBerichtende_Datum.Substring(6, 2);
                                    mandant.WjEndeMonat = strBerichtende_Datum.Substring(4, 2);
                                    mandant.WjEndeJahr = strBerichtende_Datum.Substring(0, 4);
                                    mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the fiscal-year analysis is shown to the user, but the
                        // method continues with the account-length analysis.
                        System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschaftsjahr", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    }
                    #region  Länge Personenkonten

                    try
                    {
                        List<string> Pathkonto = new List<string>();
                        List<string> ListKontenfile = new List<string>();

                        List<string> Pathsachkonten = new List<string>();
                        List<string> Listsachkontofile = new List<string>();

                        // The long file name is preferred; sak.csv is only searched when no
                        // sachkonten.csv exists anywhere below PathZeitraum.
                        Pathsachkonten = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (Pathsachkonten.Count == 0)
                        {
                            Pathsachkonten = Directory.EnumerateFiles(PathZeitraum, "sak.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        }

                        if (Pathsachkonten.Count > 0)
                        {
                            // In ledger-account rows, column 2 holds the account name and column 0
                            // (Stellen) the account number.
                            int FD_KtoNr = 2;
                            int Stellen = 0;
                            string strBank1 = string.Empty;
                            string strDebitoren1 = string.Empty;
                            string strKasse1 = string.Empty;
                            string strTransit1 = string.Empty;
                            string strSozial1 = string.Empty;
                            string strHgb_Eb_Konto1 = string.Empty;
                            string strHgb_Kreditoren1 = string.Empty;

                            // The header row is skipped. Each keyword loop below scans from the
                            // top and keeps only the first account whose name starts with its
                            // keyword.
                            Listsachkontofile = File.ReadAllLines(Pathsachkonten[0], encoding).Skip(1).ToList();

                            //Analyse nach Bank

                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The name match is a case-insensitive prefix match after quotes
                                // are removed. The number then passes through Int64 to drop
                                // leading zeros, so '000480' becomes '480'. A non-numeric number
                                // is passed on as empty, as if the name were not found.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    strBank1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strBank1 = KontoNormieren(strBank1);
                                    break;
                                }
                            }

                            //Ausworfen Debitoren-Forderungen aus l. u. L
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The same first-match search for the name prefix 'forderungen aus
                                // lief.'; the number found is passed to SkrParameter as its debtor
                                // argument.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lief."))
                                {
                                    strDebitoren1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strDebitoren1 = KontoNormieren(strDebitoren1);
                                    break;
                                }
                            }

                            //Ausworfen Transit
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The same search for the name prefix 'geldtransit'; its number
                                // fills the transit argument.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    strTransit1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strTransit1 = KontoNormieren(strTransit1);
                                    break;
                                }
                            }

                            //Ausworfen Kasse
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The same search for the name prefix 'kasse'.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    strKasse1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strKasse1 = KontoNormieren(strKasse1);
                                    break;
                                }
                            }
                            //Ausworfen Entspricht HGB_AFA_Konto
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // Both this loop and the 'edv-software' loop below write
                                // strHgb_Eb_Konto1, so when both names exist, the account from the
                                // later loop is the one passed on.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                {
                                    strHgb_Eb_Konto1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strHgb_Eb_Konto1 = KontoNormieren(strHgb_Eb_Konto1);
                                    break;
                                }
                            }

                            //Ausworfen Entspricht HGB_AFA_Konto
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    strHgb_Eb_Konto1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strHgb_Eb_Konto1 = KontoNormieren(strHgb_Eb_Konto1);
                                    break;
                                }
                            }

                            //Ausworfen Saldenvortrag Sachkonten
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The number found for 'saldenvortrag sachkonten' is stored in
                                // strSozial1 and handed to SkrParameter as the argument after
                                // strHgb_Eb_Konto1.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                                {
                                    strSozial1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strSozial1 = KontoNormieren(strSozial1);
                                    break;
                                }
                            }

                            //Ausworfen HGB_Kreditoren
                            for (int i = 0; i < Listsachkontofile.Count; i++)
                            {
                                // The first account whose name starts with 'verbindlichkeiten'
                                // becomes the creditor argument.
                                if (Listsachkontofile[i].Split(new[] { ';' }).ElementAt(FD_KtoNr).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten"))
                                {
                                    strHgb_Kreditoren1 = Listsachkontofile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);
                                    strHgb_Kreditoren1 = KontoNormieren(strHgb_Kreditoren1);
                                    break;
                                }
                            }

                            // SkrParameter receives every number found, with empty strings for
                            // names that were not found, and may set LaengeSachkonten. A non-empty
                            // value marks the ledger-account length as determined from the data.
                            mandant.SkrParameter(mandant, strBank1, strDebitoren1, strTransit1, strKasse1, strHgb_Eb_Konto1, strSozial1, strHgb_Kreditoren1);
                            if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
                            {
                                mandant.Art_Laenge_Sachkonten = "ermittelt";
                            }
                        }

                        // Laengen collects the lengths of all person numbers; the two other lists
                        // split them by type.
                        List<int> Laengen = new List<int>();
                        List<int> Laengen_D_File = new List<int>();
                        List<int> Laengen_K_File = new List<int>();

                        // Person-account lengths come from personenkonten.csv, or from pkt.csv
                        // when the long file is absent.
                        Pathkonto = Directory.EnumerateFiles(PathZeitraum, filename.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                        if (Pathkonto.Count == 0)
                        {
                            Pathkonto = Directory.EnumerateFiles(PathZeitraum, "pkt.csv", System.IO.SearchOption.AllDirectories).ToList();
                        }

                        if (Pathkonto.Count > 0)
                        {
                            int Stellen = 0;

                            ListKontenfile = File.ReadAllLines(Pathkonto[0], encoding).Skip(1).ToList();

                            //Analyse nach Zahlungsausgangsstatus
                            for (int i = 0; i < ListKontenfile.Count; i++)
                            {
                                // Column 0 is the account number and column 1 the type. A value
                                // that parses as a number is reformatted without leading zeros, so
                                // '0012345' counts as five digits.
                                string strKtoNr = ListKontenfile[i].Split(new[] { ';' }).ElementAt(Stellen).Replace("\"", string.Empty);

                                double value;

                                if (double.TryParse(strKtoNr, out value))
                                {
                                    strKtoNr = value.ToString();
                                }

                                // Type 'd' counts as debtor; every other type, including an empty
                                // one, is counted as creditor. Every length also goes into
                                // Laengen.
                                if (ListKontenfile[i].Split(new[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower() == "d")
                                {
                                    Laengen_D_File.Add(strKtoNr.Length);
                                }
                                else
                                {
                                    Laengen_K_File.Add(strKtoNr.Length);
                                }
                                Laengen.Add(strKtoNr.Length);
                            }
                        }

                        Pathkonto.Clear();
                        ListKontenfile.Clear();

                        // Personen_Laengen receives the record and the three length lists. If
                        // mandant.Result is false afterwards, the method returns a record with an
                        // empty client number.
                        mandant.Personen_Laengen(mandant, Laengen_D_File, Laengen_K_File, Laengen);
                        if (!mandant.Result)
                        {
                            mandant.Mandantennummer = string.Empty;
                            ListMandant.Add(mandant);
                            return ListMandant;
                        }
                        else
                        {
                            //Laenge Personenkonten rauswerfen

                            if (Convert.ToInt32(mandant.LaengePersonenkonten) < 5)
                            {
                                // Person accounts shorter than five digits make the method ask the
                                // user whether to continue. Yes keeps the record and goes on; No
                                // returns a fresh empty Mandantenstamm, so the caller gets no
                                // client data. A non-numeric LaengePersonenkonten throws, and the
                                // surrounding catch swallows it.
                                if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig." + "\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an." + "\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden." + "\r\n\r\nWollen Sie die Daten dennoch einlesen?"
                                                   , "Microsoft Dynamics + Navision - Länge Personenkonten"
                                                   , MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) == DialogResult.Yes)
                                {
                                    Pathkonto.Clear();
                                    Laengen.Clear();
                                    Laengen_D_File.Clear();
                                    Laengen_K_File.Clear();
                                    Pathsachkonten.Clear();
                                    Listsachkontofile.Clear();
                                    ListKontenfile.Clear();
                                }
                                else
                                {
                                    Pathkonto.Clear();
                                    Laengen.Clear();
                                    Laengen_D_File.Clear();
                                    Laengen_K_File.Clear();
                                    Pathsachkonten.Clear();
                                    Listsachkontofile.Clear();
                                    ListKontenfile.Clear();

                                    // The fresh record replaces everything collected so far,
                                    // including the name and the fiscal year.
                                    mandant = new Mandantenstamm();
                                    ListMandant.Add(mandant);
                                    return ListMandant;
                                }

                            }

                        }

                        Pathkonto.Clear();
                        ListKontenfile.Clear();
                        Laengen.Clear();
                        Pathsachkonten.Clear();
                        Listsachkontofile.Clear();
                    }
                    catch (Exception) { }

                    #endregion

                }
                catch (Exception) { }

                #endregion
            }

            #region Gesonderte Mandantennummer

            List<String> mandantendtbfile = new List<string>();
            // A dtb_mandant2.csv anywhere below the folder lets MandantenstammGespeichert apply
            // stored client data. This step also runs after a failed manual check.
            mandantendtbfile = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (mandantendtbfile.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, mandantendtbfile);
            }

            #endregion

            ListMandant.Add(mandant);
            return ListMandant;
        }

        /// <summary>
        /// Entry point for the import. It finds each export file under faktoren.Path_Import and
        /// then calls the readers in dependency order. The column maps from index.xml come first,
        /// because every map-based reader looks its fields up there. Ledger and person accounts
        /// precede the balance and open-item readers, which read Dict_Beschriftungen, and addresses
        /// precede person accounts. Collective accounts fill the skip list before any booking is
        /// built. Aufbereitung_Buchungssatz 0 builds bookings from journal lines, 1 from the
        /// monthly account sums, and any other value builds none.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo finfo;

            //Path_Import
            string PathBnkb_File = string.Empty;
            string PathSachkonten_File = string.Empty;
            string PathPersonenkonten_File = string.Empty;
            string PathAnschriften_File = string.Empty;

            string PathBuchungen = string.Empty;
            string PathKontensummen = string.Empty;
            string PathOpListen = string.Empty;

            string PathSammelkonten = string.Empty;

            // Alle CSV-Dateien anhand des Wildcardoperators *.csv einlesen
            foreach (string dateien in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                finfo = new FileInfo(dateien);

                string dateiName = finfo.Name.ToLower();
                if (dateiName.Equals("sachkonten.csv"))
                {
                    // A file is only used when its option is ticked. Person accounts and addresses
                    // are taken when either debtors or creditors are ticked.
                    if (faktoren.Chk_Sachkonten) { PathSachkonten_File = finfo.FullName; }
                }
                else if (dateiName.Equals("sak.csv"))
                {
                    if (faktoren.Chk_Sachkonten) { PathSachkonten_File = finfo.FullName; }
                }
                else if (dateiName.Equals("personenkonten.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        PathPersonenkonten_File = finfo.FullName;
                    }
                }
                else if (dateiName.Equals("pkt.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        PathPersonenkonten_File = finfo.FullName;
                    }
                }
                else if (dateiName.Equals("anschriften.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren) { PathBnkb_File = finfo.FullName; }
                }
                else if (dateiName.Equals("ans.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren) { PathBnkb_File = finfo.FullName; }
                }
                else if (dateiName.Equals("journalzeilen.csv"))
                {
                    if (faktoren.Chk_Buchungen) { PathBuchungen = finfo.FullName; }
                }
                else if (dateiName.Equals("jzl.csv"))
                {
                    if (faktoren.Chk_Buchungen) { PathBuchungen = finfo.FullName; }
                }
                else if (dateiName.Equals("kontensummen.csv"))
                {
                    if (faktoren.Chk_Saldenlisten) { PathKontensummen = finfo.FullName; }
                }
                else if (dateiName.Equals("ksu.csv"))
                {
                    if (faktoren.Chk_Saldenlisten) { PathKontensummen = finfo.FullName; }
                }
                else if (dateiName.Equals("offeneposten.csv"))
                {
                    if (faktoren.Chk_OpListen) { PathOpListen = finfo.FullName; }
                }
                else if (dateiName.Equals("ops.csv"))
                {
                    if (faktoren.Chk_OpListen) { PathOpListen = finfo.FullName; }
                }
                else if (dateiName.Equals("sammelkonten.csv"))
                {
                    // Collective accounts are always picked up, whatever the options, because they
                    // feed the skip list for bookings and balances.
                    PathSammelkonten = finfo.FullName;
                }
                else if (dateiName.Equals("skt.csv"))
                {
                    PathSammelkonten = finfo.FullName;
                }
            }

            // This must run first: it replaces and fills the column maps that the map-based
            // readers below look up, even when a reader's file is absent. A malformed index.xml,
            // reported there, ends the import.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (indexFehlerhaft)
            {
                return;
            }

            if (!string.IsNullOrEmpty(PathSachkonten_File))
            {
                // Ledger accounts are read before person accounts and balances, so their labels
                // are already in Dict_Beschriftungen when balances and open items look them up.
                Stamm_Sachkonten(PathSachkonten_File, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(PathBnkb_File))
            {
                //Fangen die Anschriften ein
                Stamm_Anschriften(PathBnkb_File);
            }
            if (!string.IsNullOrEmpty(PathPersonenkonten_File))
            {
                Stamm_Personen(PathPersonenkonten_File, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(PathSammelkonten))
            {
                //Skipkonten
                Verdichtungskonten(PathSammelkonten, faktoren, kontenrahmen_Alt);
            }

            //Kontoblatt
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // Mode 0 builds one booking per accepted journal line.
                if (!string.IsNullOrEmpty(PathBuchungen))
                {
                    Buchungen_Kontoblatt(PathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                // Mode 1 splits the monthly totals of the account-sums file into bookings instead
                // of reading journal lines.
                if (!string.IsNullOrEmpty(PathKontensummen))
                {
                    Buchungen_Saldenliste(PathKontensummen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }

            //Saldenliste
            if (!string.IsNullOrEmpty(PathKontensummen))
            {
                // The balance list is always read when its file exists, whatever the booking mode.
                // In mode 0 it also adds the opening-balance bookings, which journal lines do not
                // contain.
                Saldenliste(PathKontensummen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // Without an account-sums file the user is told, and open items are still read.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            if (!string.IsNullOrEmpty(PathOpListen))
            {
                OffenePosten(PathOpListen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Rebuilds the five column maps (field name to zero-based column position) from the first
        /// index.xml found under Path_Import. Each Table whose URL contains a known file name
        /// contributes the Name of every child of its VariableLength element, in order. Children
        /// without a Name child are skipped without taking a position, so positions count only
        /// named columns. Long and short file names feed the same map, and a name seen before keeps
        /// its first position. Example: children named ktonr_P, typ and ans_lfdnr give ktonr_P=0,
        /// typ=1 and ans_lfdnr=2.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Wird immer initialisiert !!!!

            // Die entsprechenden Felder aus der index.xml ermitteln
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            // The maps are replaced rather than cleared, so nothing from an earlier run remains.
            // Without an index.xml they stay empty and the map-based readers find no fields.
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            indexFehlerhaft = false;

            List<string> Pathindex = new List<string>();
            Pathindex = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (Pathindex.Count > 0)
            {
                DirectoryInfo dInfo = new DirectoryInfo(Pathindex.First());
                DirectoryInfo parent = dInfo.Parent;

                // Only the first index.xml found is read, even when the import folder holds more
                // than one.
                if (File.Exists(Path.Combine(new string[] { Pathindex[0] })))
                {
                    XmlDocument structTree = new XmlDocument();
                    try
                    {
                        structTree.Load(Path.Combine(new string[] { Pathindex[0] }));
                        // Every Table is tested against each file name below. Contains on the
                        // lower-cased URL also matches URLs that have folders in front.
                        foreach (XmlNode node in structTree.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv"))
                            {
                                // A Table without VariableLength makes nd2 null, so the foreach
                                // throws. The catch then moves on to the next Table and skips this
                                // table's remaining name checks.
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // The short collective-account file skt.csv feeds the ledger-account
                            // map, so its named columns join Dict_Sachkonten wherever their names
                            // are not present yet.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("skt.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Person-account columns. Stamm_Personen reads ktonr_P, typ and
                            // ans_lfdnr from this map.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Personenkonten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("pkt.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Personenkonten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }

                                catch (Exception) { continue; }
                            }

                            // Journal-line columns used by Buchungen_Kontoblatt, such as ktonr_wu,
                            // buchdat, belegdat, betrag, sh, falias, key and rest.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journalzeilen.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("jzl.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Account-sums columns: typ, ktonr_S and ktonr_P, the opening columns,
                            // and s_001 to s_013 and h_001 to h_013, which both balance readers
                            // use.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontensummen.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ksu.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            // Open-item columns used by OffenePosten, such as ktonr_P, opbelegdat,
                            // gesrest, valdat and mahndat.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("offeneposten.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ops.csv"))
                            {
                                XmlNode nd2 = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode subNode in nd2.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = subNode.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception ex) { MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error); indexFehlerhaft = true; }
                }
                else { MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error); }
                Pathindex.Clear();
            }
        }

        /// <summary>
        /// Replaces the skip list with column 2 of every collective-account row after the header.
        /// Accounts listed there are later ignored through SkipKonto_Check in the booking and
        /// balance readers. Values are stored exactly as read, without leading-zero normalisation,
        /// and a duplicate value is stored only once.
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // Clearing first means only the current export's collective accounts are skipped.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // PrepareData gets ';' as delimiter and returns one string array per line; Skip(1)
            // drops the header.
            foreach (string[] file in Faktoren.PrepareData(path, new[] { ";" }, encoding).Skip(1))
            {
                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(file[2]))
                {
                    kontenrahmen_Alt.dictSkipkonten.Add(file[2], 0);
                }
            }
        }

        /// <summary>
        /// Reads ledger accounts from fixed columns rather than the column map: 0 is the number, 2
        /// and 3 the name. Each number is converted through the old chart of accounts, dotted
        /// numbers are split into account and sub-account, and labels go into Dict_Beschriftungen.
        /// A row whose converted number is not numeric is rejected: without a chart change it is
        /// listed as a note, with one it is dropped. Afterwards the list is de-duplicated and
        /// sorted by number.
        /// </summary>
        private void Stamm_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)

        {
            List<string[]> ListeFileSachkonten = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Sachkonten_index = 0;

            foreach (string[] file_Sachkonten in ListeFileSachkonten.Skip(1))
            {
                // The counter starts at 1 for the first data row and is passed to ErrorResult to
                // identify a failing row.
                Sachkonten_index++;

                Sachkonto Sachkonto = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    // Master records are dated to the fiscal-year start and get the new client
                    // number.
                    Sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Sachkonto.AltKonto = file_Sachkonten[0].Replace("\"", "");

                    double value;
                    // Numeric numbers are normalised, so '000480' becomes '480'; other values
                    // reach the converter unchanged.
                    if (double.TryParse(Sachkonto.AltKonto, out value))
                    {
                        Sachkonto.AltKonto = value.ToString();
                    }

                    // Konverter_Konto_Sachkonten maps the old number into the new chart, taking
                    // KrWechselAktiv into account.
                    Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Sachkonto.AltKonto, faktoren.KrWechselAktiv);

                    double Out;
                    // A converted value that is not a number has no valid target. Without a chart
                    // change the account is flagged and listed for the user; with a chart change
                    // it is dropped silently.
                    if (!double.TryParse(Sachkonto.KONTO, out Out))
                    {
                        if (faktoren.KrWechselAktiv == false)
                        {
                            Sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(Sachkonto);
                            continue;
                        }
                        else if (faktoren.KrWechselAktiv == true)
                        {
                            continue;
                        }
                    }

                    // The short label is the name in column 2. The full label appends column 3
                    // without a separator.
                    Sachkonto.KURZBEZ = file_Sachkonten[2].Replace("\"", "");
                    Sachkonto.BEZEICHNUNG = file_Sachkonten[2].Replace("\"", "") + file_Sachkonten[3].Replace("\"", "");

                    // A result with a dot denotes a sub-account. For '1200.5', account 1200 gets
                    // sub-account 5 built by UnterkontoSachkontoErmitteln with the account's name,
                    // and the main record's labels are blanked.
                    string[] knArray = Sachkonto.KONTO.Split('.');
                    if (knArray.Length > 1)
                    {
                        Sachkonto.KONTO = knArray[0];
                        // The new client number is converted to Int64 here, so a non-numeric
                        // client number makes every dotted row fail into ErrorResult.
                        Unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, knArray[1], Sachkonto.BEZEICHNUNG, knArray[0]);
                        Sachkonto.KURZBEZ = "";
                        Sachkonto.BEZEICHNUNG = "";
                    }

                    double Out2;
                    if (double.TryParse(Sachkonto.KONTO, out Out2))
                    {
                        // Sachkonto_Nummern_Erweitern is only applied when the remaining account
                        // number is numeric.
                        Sachkonto.Sachkonto_Nummern_Erweitern(Sachkonto, faktoren);
                    }
                    
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(Sachkonto);

                    // Only an Unterkonto filled by UnterkontoSachkontoErmitteln carries
                    // SATZARTUKTO 'UK'. The empty one created for a plain account is not stored.
                    if (Unterkonto.SATZARTUKTO == "UK") // Prüfen ob Unterkonten vorhanden sind
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(Unterkonto);
                    }

                    // For a sub-account row the main account is registered with an empty label
                    // when it appears here for the first time.
                    if (!(Dict_Beschriftungen.ContainsKey(Sachkonto.KONTO)))
                    {
                        Dict_Beschriftungen.Add(Sachkonto.KONTO, Sachkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failing row: 'OK' skips the row, and any other
                    // answer ends the read without the de-duplication and sorting below.
                    var errorResult = Sachkonto.ErrorResult(ex, Sachkonten_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }

            ListeFileSachkonten.Clear();

            // Distinct relies on how Sachkonto defines equality. The numeric sort needs every
            // KONTO to be an Int64 string; otherwise Convert throws out of this method.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account, then by sub-account number.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
        }

        /// <summary>
        /// Loads the address file into Dict_Anschriften, keyed by column 0, using fixed columns: 1
        /// country, 2 search term, 3 company name, 4 city, 5 postal code, 6 street, 7 account type,
        /// 8 VAT id. Rows with an empty search term are skipped. Nothing is added to the import
        /// lists here; Stamm_Personen copies the data onto the matching person accounts.
        /// </summary>
        private void Stamm_Anschriften(string path)
        {
            List<string[]> ListeFileAnschriften = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Anschriften_index = 0;

            foreach (string[] file_Anschriften in ListeFileAnschriften.Skip(1))
            {
                Anschriften_index++;
                Personenkonto Personenkonto = new Personenkonto();
                // This Sachkonto instance only serves to call ErrorResult in the catch.
                Sachkonto Sachkonten = new Sachkonto();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    // Column 0 is the address number that Stamm_Personen later matches against
                    // ans_lfdnr.
                    Personenkonto.FREIESFELD1 = file_Anschriften[0].Replace("\"", "");//panummer
                    // LAND keeps the raw country code with every 'DE' shortened to 'D';
                    // LandIsoCode keeps the unchanged code. Example: 'DE' gives LAND 'D' and
                    // LandIsoCode 'DE', while 'AT' stays 'AT' in both. Codes shorter than two
                    // characters are stored in LAND only.
                    Personenkonto.LAND = file_Anschriften[1].Replace("\"", ""); //land wird für die Steuerung verwendet !!!!!

                    if (Personenkonto.LAND.Length >= 2)
                    {
                        Personenkonto.LAND = Personenkonto.LAND.Replace("DE", "D");
                        Personenkonto.LandIsoCode = file_Anschriften[1].Replace("\"", "");
                    }

                    // The search term becomes both the short and the long label; the company name
                    // goes to BEZEICHNUNG2.
                    Personenkonto.KURZBEZ = file_Anschriften[2].Replace("\"", ""); //Suchbegriff

                    // Raus werfen wenn kurzbeschreibung (Suchbegriff ) leer ist
                    if (string.IsNullOrEmpty(Personenkonto.KURZBEZ))
                    {
                        continue;
                    }

                    Personenkonto.BEZEICHNUNG = Personenkonto.KURZBEZ;
                    Personenkonto.BEZEICHNUNG2 = file_Anschriften[3].Replace("\"", ""); //firmenmane 1
                    Personenkonto.ORT = file_Anschriften[4].Replace("\"", ""); //Ort
                    Personenkonto.PLZ = file_Anschriften[5].Replace("\"", ""); //PLZ
                    Personenkonto.STRASSE = file_Anschriften[6].Replace("\"", ""); //Strasse
                    Personenkonto.TypKonto = file_Anschriften[7].Replace("\"", ""); //Konteart
                    Personenkonto.USTID = file_Anschriften[8].Replace("\"", "");

                    // A repeated address number makes Add throw, and the catch passes the row to
                    // ErrorResult like any other failure.
                    Dict_Anschriften.Add(Personenkonto.FREIESFELD1, Personenkonto);

                }
                catch (Exception ex)
                {
                    var errorResult = Sachkonten.ErrorResult(ex, Anschriften_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }
            ListeFileAnschriften.Clear();
        }

        /// <summary>
        /// Builds debtor and creditor master records from the person-account file, finding columns
        /// through Dict_Personenkonten. Each account is converted through the old chart, enriched
        /// with the address whose number matches its ans_lfdnr column, multiplied if a multiplier
        /// is set, range-checked against the new debtor or creditor range, and added to the
        /// matching list. Its label goes to Dict_Beschriftungen. A failed range check asks the user
        /// whether to go on.
        /// </summary>
        private void Stamm_Personen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> ListeFilePersonenkonten = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Personenkonten_index = 0;

            foreach (string[] file_Personenkonten in ListeFilePersonenkonten.Skip(1))
            {
                Personenkonten_index++;

                Personenkonto Personenkonto = new Personenkonto();

                try
                {
                    // Person master records are also dated to the fiscal-year start and get the
                    // new client number.
                    Personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without a ktonr_P column no row can be read, so every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("ktonr_P", out int pos))
                    {
                        Personenkonto.AltKonto = file_Personenkonten[pos].Replace("\"", "");

                        double value;
                        if (double.TryParse(Personenkonto.AltKonto, out value))
                        {
                            Personenkonto.AltKonto = value.ToString();
                        }

                        // Konverter_Konto_Personenkonten maps the number into the new chart. A
                        // non-numeric result is handled as for ledger accounts: noted without a
                        // chart change, dropped with one.
                        Personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double Out;
                        if (!double.TryParse(Personenkonto.KONTO, out Out))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                Personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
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
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("typ", out pos))
                    {
                        // typ decides below between debtor ('d') and creditor ('k').
                        Personenkonto.TypKonto = file_Personenkonten[pos].Replace("\"", "");
                    }

                    // ans_lfdnr links the account to the address row whose column 0 holds the same
                    // value.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("ans_lfdnr", out pos))
                    {
                        //PANUMMER

                        Personenkonto.FREIESFELD1 = file_Personenkonten[pos].Replace("\"", "");

                    }

                    if (Dict_Anschriften.ContainsKey(Personenkonto.FREIESFELD1))
                    {
                        // A matching address supplies the country, both labels, city, postal code,
                        // street and VAT id.
                        Personenkonto.LAND = Dict_Anschriften[Personenkonto.FREIESFELD1].LAND;
                        Personenkonto.LandIsoCode = Dict_Anschriften[Personenkonto.FREIESFELD1].LandIsoCode;
                        Personenkonto.KURZBEZ = Dict_Anschriften[Personenkonto.FREIESFELD1].KURZBEZ;
                        //Wenn keine Beschreibung zur Verfügung steht
                        if (string.IsNullOrEmpty(Personenkonto.KURZBEZ))
                        {
                            Personenkonto.KURZBEZ = "automatische Anlage";

                        }
                        Personenkonto.BEZEICHNUNG = Personenkonto.KURZBEZ;
                        Personenkonto.BEZEICHNUNG2 = Dict_Anschriften[Personenkonto.FREIESFELD1].BEZEICHNUNG2;
                        Personenkonto.ORT = Dict_Anschriften[Personenkonto.FREIESFELD1].ORT;
                        Personenkonto.PLZ = Dict_Anschriften[Personenkonto.FREIESFELD1].PLZ;
                        Personenkonto.STRASSE = Dict_Anschriften[Personenkonto.FREIESFELD1].STRASSE;
                        Personenkonto.USTID = Dict_Anschriften[Personenkonto.FREIESFELD1].USTID;
                    }

                    // Accounts without an address or without a name get the placeholder label, so
                    // no person account is stored with an empty short name.
                    if (string.IsNullOrEmpty(Personenkonto.KURZBEZ))
                    {
                        Personenkonto.KURZBEZ = "automatische Anlage";
                        Personenkonto.BEZEICHNUNG = Personenkonto.KURZBEZ;
                    }

                    // 'd' and 'k', in either case, select the list. Any other type adds the
                    // account to neither list but still records its label.
                    if (Personenkonto.TypKonto.ToLower().Equals("d"))
                    {
                        // Example: account 12345 with multiplier 10 becomes 123450 before the
                        // range check; a multiplier of 1 or less leaves the number unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // For a number outside Neu_Skr_Von_Debitoren to Neu_Skr_Bis_Debitoren the
                        // user is asked. OK lists the account as a note and continues; any other
                        // answer ends the whole read without the clearing and sorting at the end.
                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (Personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Personenkonto);
                    }
                    else if (Personenkonto.TypKonto.ToLower().Equals("k"))
                    {
                        // Creditors follow the same multiply-then-check rule, using the creditor
                        // range.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Personenkonto.KONTO = Convert.ToString(Convert.ToInt64(Personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if (Convert.ToInt64(Personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (Personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Personenkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(Personenkonto);
                    }

                    if (!(Dict_Beschriftungen.ContainsKey(Personenkonto.KONTO)))
                    {
                        Dict_Beschriftungen.Add(Personenkonto.KONTO, Personenkonto.KURZBEZ);
                    }
                }
                catch (Exception ex)
                {
                    var errorResult = Personenkonto.ErrorResult(ex, Personenkonten_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }

            // Addresses are no longer needed once merged, so the next run must read the address
            // file again to fill Dict_Anschriften.
            ListeFilePersonenkonten.Clear();
            Dict_Anschriften.Clear();
            // Sorting converts every KONTO to Int64, which works because only numeric accounts
            // reached the lists.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Turns each journal line into one booking on the converted account, posted against the
        /// clearing account Neu_Skr_VerrechnungsKonto with BUCHUNGSSL '4'. A line is dropped when
        /// ggk_kz is '4', ktonr_sa is not '0', the account is empty, on the skip list or rejected,
        /// the document date does not parse, falias is 'kost', or the signed amount is 0. The sign
        /// depends on the account type and, for person accounts, on falias, the posting key and the
        /// rest column.
        /// </summary>
        private void Buchungen_Kontoblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amount columns use '.' as decimal separator, so they are read with the en-US culture
            // whatever the machine's culture is.
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");

            List<string[]> ListefileBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Buchung_index = 0;

            foreach (string[] file_Buchungen in ListefileBuchungen.Skip(1))
            {
                // A fresh Buchung and Unterkonto for every line; the Unterkonto is handed to
                // Ermitteln_Konto for this line only.
                Buchung Buchung = new Buchung();
                Unterkonto Unterkonto = new Unterkonto();
                string strText_001 = string.Empty;

                string strAbbuchung_Aufwand = string.Empty;
                string strKey_Komp = string.Empty;
                // dblSkonto holds the rest column. It stays 0 when the column is missing or does
                // not parse.
                double dblSkonto = 0;

                Buchung_index++;

                try
                {
                    Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Zuordnung Betragsvorzeichen

                    // Lines with ggk_kz '4' are skipped; otherwise the value stays on the booking
                    // in BU_FREIESFELD11.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggk_kz", out int pos))
                    {
                        Buchung.BU_FREIESFELD11 = file_Buchungen[pos].Replace("\"", "");
                        if (Buchung.BU_FREIESFELD11.Equals("4"))
                        {
                            continue;
                        }
                    }

                    #endregion

                    #region Analyse ER

                    // Only lines whose ktonr_sa is '0' are taken; any other value, including an
                    // empty one, skips the line.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_sa", out pos))
                    {
                        Buchung.BU_FREIESFELD12 = file_Buchungen[pos].Replace("\"", "");
                        if (!Buchung.BU_FREIESFELD12.Equals("0"))
                        {
                            continue;
                        }
                    }

                    #endregion		

                    #region Konto

                    // ktonr_wu holds the account the line is posted on. Without this column no
                    // line is read, and an empty value skips the line.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_wu", out pos))
                    {
                        Buchung.AltKonto = file_Buchungen[pos].Replace("\"", "");
                        if (string.IsNullOrEmpty(Buchung.AltKonto))
                        {
                            continue;
                        }

                        double value;
                        if (double.TryParse(Buchung.AltKonto, out value))
                        {
                            Buchung.AltKonto = value.ToString();
                        }

                        bool SkipKonto = false;
                        // Numeric numbers are looked up on the skip list in their Int64 form,
                        // without leading zeros; other numbers are looked up as read.
                        if (double.TryParse(Buchung.AltKonto, out Double Out))
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
                        }

                        if (SkipKonto)
                        {
                            continue;
                        }

                        // Ermitteln_Konto runs after AltKonto is set and yields the new account,
                        // possibly filling the sub-account. A rejected account is listed as a note
                        // and the line is dropped.
                        Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
                        if (Buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
                            continue;
                        }


                        // The new-chart ranges classify the account: up to Neu_Skr_Bis_Sachkonten
                        // it is a ledger account, within the debtor range a debtor, and everything
                        // else a creditor. The TypKonto text chosen here drives the sign rules
                        // below.
                        if (Convert.ToInt64(Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            Buchung.TypKonto = "sachkonto";
                        }
                        else if (Convert.ToInt64(Buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(Buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            Buchung.TypKonto = "debitoren";
                        }
                        else
                        {
                            Buchung.TypKonto = "kreditoren";
                        }
                    }
                    else
                    {
                        continue;
                    }

                    #endregion Konto

                    #region Datum

                    // buchdat is expected as 'yyyyMMdd'. Only the year and month are used and the
                    // day is forced to 01, so every booking falls on the first day of its month.
                    // Any other length leaves the booking date unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("buchdat", out pos))
                    {
                        string strBuchungsDatum = file_Buchungen[pos].Replace("\"", "");
                        if (strBuchungsDatum.Length == 8)
                        {
                            string datJahr = strBuchungsDatum.Substring(0, 4);
                            string datMonat = strBuchungsDatum.Substring(4, 2);
                            string datTag = "01";
                            Buchung.BUCHUNGSDATUMTAG = datTag + "." + datMonat + "." + datJahr;
                            // BuchungsDatumTag_Pruefung checks the date against faktoren before
                            // the fiscal month and the calendar month and year are derived from
                            // its result.
                            Buchung.BUCHUNGSDATUMTAG = Buchung.BuchungsDatumTag_Pruefung(Buchung.BUCHUNGSDATUMTAG, faktoren).ToString();
                            Buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchung.BUCHUNGSDATUMTAG);
                            // Calendar month and year are read back from the checked date with
                            // DateTime.Parse, which uses the current culture.
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                    }

                    // belegdat becomes 'dd.MM.yyyy' with its real day. A line whose document date
                    // does not parse is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belegdat", out pos))// übergeben a-> buchdat, b-> belegdat
                    {
                        string strBelegDatum = file_Buchungen[pos].Replace("\"", "");
                        if (strBelegDatum.Length == 8)
                        {
                            string datJahr = strBelegDatum.Substring(0, 4);
                            string datMonat = strBelegDatum.Substring(4, 2);
                            string datTag = strBelegDatum.Substring(6, 2);
                            Buchung.BELEGDATUM = datTag + "." + datMonat + "." + datJahr;
                        }
                        if (!DateTime.TryParse(Buchung.BELEGDATUM, out DateTime parsedDatum))
                        {
                            continue;
                        }
                    }

                    #endregion Datum

                    #region Buchungszusatzinfo

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belegnr", out pos))
                    {
                        // The document number is taken over exactly as exported.
                        Buchung.BELEGNR = file_Buchungen[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("text_001", out pos))
                    {
                        // Semicolons in the texts are replaced by '-'. The second text part is
                        // read from the column right after text_001 and appended without a
                        // separator.
                        strText_001 = file_Buchungen[pos].Replace("\"", "").Replace(";", "-"); //Text des LFD Post
                        string text_002 = file_Buchungen[pos + 1].Replace("\"", "").Replace(";", "-"); //Text des LFD Post
                        Buchung.BUCHUNGSTEXT = strText_001 + text_002;
                    }

                    #endregion Buchungszusatzinfo

                    #region Betrag + Vorzeichen

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("sh", out pos))
                    {
                        // sh holds the debit/credit marker; for ledger accounts, '2' negates the
                        // amount below.
                        Buchung.BetragVorzeichen = file_Buchungen[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("falias", out pos))
                    {
                        strAbbuchung_Aufwand = file_Buchungen[pos].Replace("\"", "");
                        // Lines with falias 'kost' are not taken over at all. Other falias values
                        // select the creditor sign rules below.
                        if (strAbbuchung_Aufwand.ToLower().Equals("kost"))
                        {
                            continue;
                        }

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("key", out pos))
                    {
                        // key holds the posting key. ZA, ZE and GU choose the sign rules for
                        // person accounts, and the key is also prefixed to the booking text.
                        strKey_Komp = file_Buchungen[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("rest", out pos))
                    {
                        // The rest column is only read when it parses with the current culture. It
                        // is then converted with en-US and rounded to cents, so '-30.00' becomes
                        // -30.
                        if (double.TryParse(file_Buchungen[pos].Replace("\"", ""), out double value))
                        {
                            dblSkonto = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_P", out pos))
                    {
                        if (long.TryParse(file_Buchungen[pos].Replace("\"", string.Empty), out long numKontoNr))
                        {
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag", out pos))
                    {
                        // BETRAG is the journal amount rounded to cents. The key is prefixed to
                        // the text, so key 'ZA' and text 'Rechnung' give 'ZA Rechnung'.
                        Buchung.BETRAG = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
                        Buchung.BUCHUNGSTEXT = strKey_Komp + " " + Buchung.BUCHUNGSTEXT;

                        if (Buchung.TypKonto.Equals("sachkonto"))
                        {
                            // Ledger amounts keep their sign unless the marker is '2'; then 100.00
                            // becomes -100.00.
                            if (Buchung.BetragVorzeichen.Equals("2"))
                            {
                                Buchung.BETRAG = Buchung.BETRAG * -1;
                            }
                        }
                        else if (Buchung.TypKonto.Equals("debitoren"))
                        {
                            // Debtors keep the amount unless the key is ZE or ZA. With such a key,
                            // a non-zero rest replaces the amount as read (rest -30.00 gives
                            // -30.00), and a zero rest negates the amount (100.00 gives -100.00).
                            Buchung.BETRAG = Buchung.BETRAG;

                            if (strKey_Komp.ToLower().Equals("ze") || strKey_Komp.ToLower().Equals("za"))
                            {
                                if (dblSkonto != 0)
                                {
                                    Buchung.BETRAG = dblSkonto;
                                }
                                else
                                {
                                    Buchung.BETRAG = Buchung.BETRAG * -1;
                                }
                            }
                        }
                        else if (Buchung.TypKonto.Equals("kreditoren"))
                        {
                            // Creditors take their sign from falias and key. For 'zahpost' with
                            // key ZA and a non-zero rest: a positive rest is negated (rest 40
                            // gives -40); a negative rest gives its absolute value when the amount
                            // is not negative and stays as read otherwise. With a zero rest the
                            // amount keeps its sign.
                            if (strAbbuchung_Aufwand.ToLower().Equals("zahpost"))
                            {
                                if (strKey_Komp.ToLower().Equals("za"))
                                {
                                    if (dblSkonto != 0)
                                    {
                                        if (dblSkonto > 0)
                                        {
                                            Buchung.BETRAG = dblSkonto * -1;
                                        }
                                        else if (Buchung.BETRAG >= 0)
                                        {
                                            Buchung.BETRAG = Math.Abs(dblSkonto);
                                        }
                                        else
                                        {
                                            Buchung.BETRAG = dblSkonto;
                                        }
                                    }
                                }

                                else if (strKey_Komp.ToLower().Equals("ze"))
                                {
                                    // For 'zahpost' with key ZE, a non-zero rest replaces the
                                    // amount: a non-negative amount gives the absolute rest, and a
                                    // negative amount takes the rest as read. Other keys under
                                    // 'zahpost' keep the amount unchanged.
                                    if (dblSkonto != 0)
                                    {
                                        if (Buchung.BETRAG >= 0)
                                        {
                                            Buchung.BETRAG = Math.Abs(dblSkonto);
                                        }
                                        else
                                        {
                                            Buchung.BETRAG = dblSkonto;
                                        }
                                    }
                                }
                            }
                            else if (strAbbuchung_Aufwand.ToLower().Equals("offpost"))
                            {
                                // For 'offpost' with key ZA or ZE, a non-negative amount is
                                // replaced by the absolute rest. That is 0 when the rest is 0,
                                // which drops the line below. A negative amount is kept.
                                if (strKey_Komp.ToLower().Equals("za"))
                                {
                                    if (Buchung.BETRAG >= 0)
                                    {
                                        Buchung.BETRAG = Math.Abs(dblSkonto);
                                    }
                                }
                                else if (strKey_Komp.ToLower().Equals("ze"))
                                {
                                    if (Buchung.BETRAG >= 0)
                                    {
                                        Buchung.BETRAG = Math.Abs(dblSkonto);
                                    }
                                }
                                else if (strKey_Komp.ToLower().Equals("gu"))
                                {
                                    // Key GU: a positive amount becomes the rest made positive if
                                    // it was negative, so rest -15 and rest 15 both give 15.
                                    // Otherwise the rest is negated, so rest 15 gives -15. Any
                                    // other key under 'offpost' negates the amount.
                                    if (Buchung.BETRAG > 0)
                                    {
                                        if (dblSkonto < 0)
                                        {
                                            Buchung.BETRAG = Math.Abs(dblSkonto);
                                        }
                                        else
                                        {
                                            Buchung.BETRAG = dblSkonto;
                                        }
                                    }
                                    else
                                    {
                                        Buchung.BETRAG = dblSkonto * -1;
                                    }
                                }
                                else
                                {
                                    Buchung.BETRAG = Buchung.BETRAG * -1;
                                }
                            }
                            else
                            {
                                // Creditor lines with any other falias are simply negated, so
                                // 100.00 becomes -100.00.
                                Buchung.BETRAG = Buchung.BETRAG * -1;
                            }
                        }
                        else
                        {
                            MessageBox.Show("Es konnte kein Kontentyp ermittelt werden.", "lfd. Buchung", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        }

                        // Zero amounts produce no booking. This also removes lines whose amount
                        // was replaced by a zero rest.
                        if (Buchung.BETRAG == 0)
                        {
                            continue;
                        }

                    }

                    #endregion

					// Every journal line is posted with BUCHUNGSSL '4' against the clearing
					// account, so only the line's own side is carried over.
					Buchung.BUCHUNGSSL = "4";
					Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                    thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                }
                catch (Exception ex)
                {
                    // ErrorResult decides: 'OK' skips this line, and any other answer stops
                    // reading while keeping the bookings added so far.
                    var errorResult = Buchung.ErrorResult(ex, Buchung_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }

            ListefileBuchungen.Clear();
        }

		/// <summary>
		/// Mode-1 alternative to journal lines. Each account-sums row produces up to 25 bookings on
		/// its converted account: one opening-balance booking (BUCHUNGSSL '7') against the
		/// carry-forward account for its range, and one booking per non-zero monthly debit or
		/// credit total (BUCHUNGSSL '4') against the clearing account. Debit totals stay as read
		/// and credit totals are negated. Month 13 is folded into month 12 first. Rows for the
		/// carry-forward accounts themselves, or for skip-list accounts, produce nothing.
		/// </summary>
		private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
		{
			CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");

			List<string[]> ListefileBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
			int Buchung_index = 0;

			foreach (string[] file_Buchungen in ListefileBuchungen.Skip(1))
			{
				Buchung_index++;

				// Saldo collects the row's numbers. Buchung first serves to resolve the account
				// and is then replaced for each generated booking.
				Saldo Saldo = new Saldo();
				Buchung Buchung = new Buchung();
				Unterkonto Unterkonto = new Unterkonto();

				// This stays 0, so every booking from this method uses booking circle 0.
				int int_Buchugskreis = 0;

                string Alt_Konto_Personen = string.Empty;
                string Konto_Personen = string.Empty;
                string UKonto_Personen = string.Empty;


                try
				{
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("typ", out int pos))
					{
						Saldo.TypKonto = file_Buchungen[pos].Replace("\"", "");
						// Rows of type 's' take their number from ktonr_S, all other types from
						// ktonr_P.
						if (Saldo.TypKonto.ToLower().Equals("s"))
						{
							// The number column must exist and be non-empty after quote removal;
							// otherwise the row is skipped.
							if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_S", out pos) && !String.IsNullOrEmpty(file_Buchungen[pos].Replace("\"", "")))
							{
								Saldo.AltKonto = file_Buchungen[pos].Replace("\"", "");

								//Eventuelle führende Nullen entfernen (z.B. 001001)
								double value;
								if (double.TryParse(Saldo.AltKonto, out value))
								{
									Saldo.AltKonto = value.ToString();
								}

								//Konvertiere Kontonummer
								Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);

								// A sub-account suffix after the dot is cut off, so '1200.5' keeps
								// '1200'. Person numbers are not split.
								string[] knArray = Saldo.KONTO.Split('.');
								if (knArray.Length > 1)
								{
									Saldo.KONTO = knArray[0];
								}

								// NEU_KontoNummernErweiternKonto receives the converted number,
								// the old number and faktoren. A non-numeric KONTO throws and goes
								// to ErrorResult.
								Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);

							}
							else
							{
								continue;
							}

						}
						else
						{
							if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_P", out pos) && !String.IsNullOrEmpty(file_Buchungen[pos].Replace("\"", "")))
							{
								Saldo.AltKonto = file_Buchungen[pos].Replace("\"", "");

								//Eventuelle führende Nullen entfernen (z.B. 001001)
								double value;
								if (double.TryParse(Saldo.AltKonto, out value))
								{
									Saldo.AltKonto = value.ToString();
								}

								//Konvertiere Kontonummer
								Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);
								Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);
							}
							else
							{
								continue;
							}
						}
					}

					// Rows of the three carry-forward accounts are left out, so their balances are
					// not posted onto themselves.
					if (Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach) | Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb) | Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred))
					{
						continue;
					}

					// AltKonto is copied onto a temporary Buchung, so Ermitteln_Konto, the skip
					// check and the rejection list work the same way as for journal lines.
					Buchung.AltKonto = Saldo.AltKonto;
					//Eventuelle führende Nullen entfernen (z.B. 001001)
					double value2;
					if (double.TryParse(Buchung.AltKonto, out value2))
					{
						Buchung.AltKonto = value2.ToString();
					}

					bool SkipKonto = false;
					if (double.TryParse(Buchung.AltKonto, out Double Out))
					{
						SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
					}
					else
					{
						SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Buchung.AltKonto);
					}

					if (SkipKonto)
					{
						continue;
					}

					// A rejected account is listed for the user, and the row yields no bookings.
					Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
					if (Buchung.Abgelehnt == true)
					{
						ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchung);
						continue;
					}

                    //Belegung von Alt_Konto, Konto und UKonto_Personen

                    Alt_Konto_Personen = Buchung.AltKonto;
                    // The resolved old number, new number and sub-account are kept, so each
                    // generated booking below can be filled from them after Buchung is replaced.
                    Konto_Personen = Buchung.KONTO;
                    UKonto_Personen = Buchung.UKONTO_KONTO;

					// The carry-forward exclusion is checked again on the number Ermitteln_Konto
					// produced.
					if (Buchung.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || Buchung.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString())
					{
						continue;
					}
 
					#region Kaufteil
					
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("sv_s", out pos))
					{
						// Opening debit (sv_s) minus opening credit (EB-sv_h) gives the
						// carry-forward, so 500.00 - 120.00 = 380.00.
						Saldo.EbSoll = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-sv_h", out pos))
					{
						Saldo.EbHaben = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);

					#endregion

					#region Monate

					//Vortrag 1
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_001", out pos))
					{
						// s_001 to s_013 and h_001 to h_013 are the debit and credit totals of
						// fiscal months 1 to 13, read in en-US format and rounded to cents.
						Saldo.Soll01 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_001", out pos))
					{
						Saldo.Haben01 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 2	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_002", out pos))
					{
						Saldo.Soll02 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_002", out pos))
					{
						Saldo.Haben02 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 3
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_003", out pos))
					{
						Saldo.Soll03 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_003", out pos))
					{
						Saldo.Haben03 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 4	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_004", out pos))
					{
						Saldo.Soll04 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_004", out pos))
					{
						Saldo.Haben04 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 5	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_005", out pos))
					{
						Saldo.Soll05 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}


					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_005", out pos))
					{
						Saldo.Haben05 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 6	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_006", out pos))
					{
						Saldo.Soll06 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}


					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_006", out pos))
					{
						Saldo.Haben06 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 7	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_007", out pos))
					{
						Saldo.Soll07 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}


					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_007", out pos))
					{
						Saldo.Haben07 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 8	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_008", out pos))
					{
						Saldo.Soll08 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}


					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_008", out pos))
					{
						Saldo.Haben08 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}


					//Vortrag 9	
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_009", out pos))
					{
						Saldo.Soll09 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_009", out pos))
					{
						Saldo.Haben09 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 10
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_010", out pos))
					{
						Saldo.Soll10 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_010", out pos))
					{
						Saldo.Haben10 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 11
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_011", out pos))
					{
						Saldo.Soll11 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_011", out pos))
					{
						Saldo.Haben11 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 12
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_012", out pos))
					{
						Saldo.Soll12 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_012", out pos))
					{
						Saldo.Haben12 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Vortrag 13
					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_013", out pos))
					{
						Saldo.Soll13 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_013", out pos))
					{
						Saldo.Haben13 = Math.Round(Convert.ToDouble(file_Buchungen[pos].Replace("\"", ""), us), 2);
					}

					//Bilanzumkehr Monat 12 und 13 zusammenfassen
					Saldo.Soll12 = Math.Round(Saldo.Soll12 + Saldo.Soll13, 2);
					// Month 13 is added to month 12 and then zeroed: Soll12 200.00 plus Soll13
					// 50.00 gives 250.00, booked in month 12.
					Saldo.Haben12 = Math.Round(Saldo.Haben12 + Saldo.Haben13, 2);
					Saldo.Soll13 = 0;
					Saldo.Haben13 = 0;

					#endregion

					// Bookings are only generated when the account was resolved. Each non-zero
					// amount below becomes its own Buchung, so a row with only zeros adds nothing.
					if (!String.IsNullOrEmpty(Konto_Personen))
					{
						#region SV für Saldovortrag

						// The carry-forward booking uses BUCHUNGSSL '7', is dated to fiscal month
						// 1, gets document number '<account>_1', and carries EbSaldo with its
						// sign.
						if (Saldo.EbSaldo != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "7";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


							// The counter account is chosen by multiplying the old number by the
							// ledger or person multiplier and comparing the product with the new
							// ranges. Old 1200 with ledger multiplier 1 and Bis_Sachkonten 9999
							// uses Neu_Skr_Sv_Sach. Old 12345 with person multiplier 10 gives
							// 123450, which uses Neu_Skr_Sv_Deb when it lies in the debtor range.
							// Anything else uses Neu_Skr_Sv_Kred. AltKonto must be numeric here.
							if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
							{
								Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
							}
							else if (Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(Buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
							{
								Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
							}
							else
							{
								Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
							}

							Buchung.BETRAG = Saldo.EbSaldo;
							Buchung.WjMonat = 1;
							// BuchungsMonat turns the fiscal month into a date. Its short date
							// string (current culture) is parsed again for the calendar month and
							// year and also serves as the document date.
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							// The document number is the new account plus the fiscal month, so
							// account 1200 in month 1 gives '1200_1'.
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}
						#endregion 
						#region Monatsvorträge

						// Monthly debit total: booked unchanged in fiscal month 1 against the
						// clearing account.
						if (Saldo.Soll01 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;

                            
                            // Each monthly booking is balanced on the clearing account only, so no
                            // real counter account appears.
                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll01;
							Buchung.WjMonat = 1;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						// Credit totals are negated, so Haben01 75.00 is booked as -75.00 in month
						// 1.
						if (Saldo.Haben01 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben01 * -1;
							Buchung.WjMonat = 1;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						// Month 2 follows the same pattern. BELEGNR '<account>_2' puts all
						// bookings of the account in that month under one document number.
						if (Saldo.Soll02 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll02;
							Buchung.WjMonat = 2;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben02 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben02 * -1;
							Buchung.WjMonat = 2;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll03 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll03;
							// WjMonat selects the date through BuchungsMonat, so month 3 is the
							// third month of the fiscal year, not necessarily March.
							Buchung.WjMonat = 3;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben03 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben03 * -1;
							Buchung.WjMonat = 3;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll04 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							// Soll04 is booked unchanged, so a negative debit total stays
							// negative.
							Buchung.BETRAG = Saldo.Soll04;
							Buchung.WjMonat = 4;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben04 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben04 * -1;
							Buchung.WjMonat = 4;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll05 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll05;
							Buchung.WjMonat = 5;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben05 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							// Haben05 of -10.00 is booked as +10.00, because every credit total is
							// multiplied by -1.
							Buchung.BETRAG = Saldo.Haben05 * -1;
							Buchung.WjMonat = 5;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}


						if (Saldo.Soll06 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll06;
							Buchung.WjMonat = 6;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben06 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";
                            
                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben06 * -1;
							Buchung.WjMonat = 6;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll07 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							// Months 7 to 11 repeat the debit and credit pair with WjMonat set to
							// the month number.
							Buchung.BETRAG = Saldo.Soll07;
							Buchung.WjMonat = 7;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben07 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();
							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben07 * -1;
							Buchung.WjMonat = 7;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}
						if (Saldo.Soll08 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll08;
							Buchung.WjMonat = 8;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben08 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben08 * -1;
							Buchung.WjMonat = 8;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll09 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll09;
							Buchung.WjMonat = 9;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben09 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben09 * -1;
							Buchung.WjMonat = 9;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll10 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll10;
							Buchung.WjMonat = 10;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben10 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben10 * -1;
							Buchung.WjMonat = 10;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll11 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Soll11;
							Buchung.WjMonat = 11;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Haben11 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;


                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							Buchung.BETRAG = Saldo.Haben11 * -1;
							Buchung.WjMonat = 11;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}

						if (Saldo.Soll12 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							// Soll12 already includes the month-13 debit folded in above, so
							// closing entries land in fiscal month 12.
							Buchung.BETRAG = Saldo.Soll12;
							Buchung.WjMonat = 12;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}


						if (Saldo.Haben12 != 0)
						{
							Buchung = new Buchung();
							Unterkonto = new Unterkonto();

							Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

							Buchung.BUCHUNGSKREIS = int_Buchugskreis;
							Buchung.BUCHUNGSSL = "4";

                            Buchung.AltKonto = Alt_Konto_Personen;
                            Buchung.KONTO = Konto_Personen;

                            Buchung.UKONTO_KONTO = UKonto_Personen;

                            Buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

							// Haben12 likewise includes the month-13 credit and is negated like
							// the other credit totals.
							Buchung.BETRAG = Saldo.Haben12 * -1;
							Buchung.WjMonat = 12;
							Buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchung.WjMonat)).ToShortDateString();
                            Buchung.KaldenderJahrMonat = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchung.KaldenderJahrJahr = DateTime.Parse(Buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;
							Buchung.BELEGNR = Buchung.KONTO + "_" + Buchung.WjMonat.ToString();
							Buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

							thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
						}
						
						#endregion
					}
				}
				catch (Exception ex)
				{
					// A failing row is reported with its data-row number. 'OK' continues with the
					// next row; any other answer ends the run and keeps the bookings created so
					// far.
					var errorResult = Buchung.ErrorResult(ex, Buchung_index).ToString();

					if (errorResult.Equals("OK")) { continue; }
					else { return; }
				}
			}

			ListefileBuchungen.Clear();
		}

		/// <summary>
		/// Builds one Saldo per account-sums row and files it by type into the ledger, debtor or
		/// creditor balance list. Each Saldo gets the opening balance, the monthly debit and credit
		/// totals with month 13 folded into 12, the annual totals, the year's movement, the closing
		/// balance and the label from Dict_Beschriftungen. In booking mode 0 it also posts a
		/// non-zero opening balance against the carry-forward account for the row's type. At the
		/// end each list is sorted by account number.
		/// </summary>
		private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");

            List<string[]> ListeFileKontensummen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int Salden_index = 0;

            foreach (string[] file_Kontensummen in ListeFileKontensummen.Skip(1))
            {
                Salden_index++;

                Saldo Saldo = new Saldo();
                Unterkonto Unterkonto = new Unterkonto();

                try
                {
                    // Balance records are dated to the fiscal-year end and carry the clearing
                    // account as counter account.
                    Saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    Saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    Saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("typ", out int pos))
                    {
                        Saldo.TypKonto = file_Kontensummen[pos].Replace("\"", "");
                        //sachkonten
                        if (Saldo.TypKonto.ToLower().Equals("s"))
                        {
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_S", out pos) && !String.IsNullOrEmpty(file_Kontensummen[pos].Replace("\"", "")))
                            {
                                Saldo.AltKonto = file_Kontensummen[pos].Replace("\"", "");

                                //Eventuelle führende Nullen entfernen (z.B. 001001)
                                double value;
                                // Leading zeros are removed before the chart conversion, as in the
                                // other readers.
                                if (double.TryParse(Saldo.AltKonto, out value))
                                {
                                    Saldo.AltKonto = value.ToString();
                                }

                                //Konvertiere Kontonummer
                                Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);

                                string[] knArray = Saldo.KONTO.Split('.');
                                if (knArray.Length > 1)
                                {
                                    Saldo.KONTO = knArray[0];
                                }

                                Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);

                            }
                            else
                            {
                                continue;
                            }
                        }
                        //personenkonten
                        else
                        {
                            // Debtor and creditor rows, meaning any type other than 's', are
                            // resolved through ktonr_P.
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_P", out pos) && !String.IsNullOrEmpty(file_Kontensummen[pos].Replace("\"", "")))
                            {
                                Saldo.AltKonto = file_Kontensummen[pos].Replace("\"", "");

                                //Eventuelle führende Nullen entfernen (z.B. 001001)
                                double value;
                                if (double.TryParse(Saldo.AltKonto, out value))
                                {
                                    Saldo.AltKonto = value.ToString();
                                }

                                //Konvertiere Kontonummer
                                Saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Saldo.AltKonto, faktoren.KrWechselAktiv);
                                // Person numbers are converted without splitting at a dot.
                                Saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(Saldo.KONTO), Saldo.AltKonto, faktoren);
                            }
                            else
                            {
                                continue;
                            }
                        }
                    }

                    if (Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach) | Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb) | Convert.ToInt64(Saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred))
                    {
                        continue;
                    }

                    // The skip-list check uses the old number. Here it runs before any total is
                    // read, while Buchungen_Saldenliste checks after excluding the carry-forward
                    // accounts.
                    bool SkipKonto = false;
                    if (double.TryParse(Saldo.AltKonto, out Double Out))
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Saldo.AltKonto).ToString());
                    }
                    else
                    {
                        SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Saldo.AltKonto);
                    }

                    if (SkipKonto)
                    {
                        continue;
                    }

                    #region Kaufteil

                    #region SV

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("sv_s", out pos))
                    {
                        // Opening debit and credit are read as in Buchungen_Saldenliste: en-US
                        // parsing, rounded to cents.
                        Saldo.EbSoll = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-sv_h", out pos))
                    {
                        Saldo.EbHaben = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    Saldo.EbSaldo = Math.Round(Saldo.EbSoll - Saldo.EbHaben, 2);

                    #endregion

                    #region Monate

                    //Vortrag 1
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_001", out pos))
                    {
                        Saldo.Soll01 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_001", out pos))
                    {
                        Saldo.Haben01 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 2	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_002", out pos))
                    {
                        Saldo.Soll02 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_002", out pos))
                    {
                        Saldo.Haben02 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 3
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_003", out pos))
                    {
                        Saldo.Soll03 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_003", out pos))
                    {
                        Saldo.Haben03 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 4	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_004", out pos))
                    {
                        Saldo.Soll04 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_004", out pos))
                    {
                        Saldo.Haben04 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 5	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_005", out pos))
                    {
                        Saldo.Soll05 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_005", out pos))
                    {
                        Saldo.Haben05 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 6	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_006", out pos))
                    {
                        Saldo.Soll06 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_006", out pos))
                    {
                        Saldo.Haben06 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 7	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_007", out pos))
                    {
                        Saldo.Soll07 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_007", out pos))
                    {
                        Saldo.Haben07 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 8	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_008", out pos))
                    {
                        Saldo.Soll08 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }


                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_008", out pos))
                    {
                        Saldo.Haben08 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }


                    //Vortrag 9	
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_009", out pos))
                    {
                        Saldo.Soll09 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_009", out pos))
                    {
                        Saldo.Haben09 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 10
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_010", out pos))
                    {
                        Saldo.Soll10 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_010", out pos))
                    {
                        Saldo.Haben10 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 11
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_011", out pos))
                    {
                        Saldo.Soll11 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_011", out pos))
                    {
                        Saldo.Haben11 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 12
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_012", out pos))
                    {
                        Saldo.Soll12 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_012", out pos))
                    {
                        Saldo.Haben12 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Vortrag 13
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_013", out pos))
                    {
                        Saldo.Soll13 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_013", out pos))
                    {
                        Saldo.Haben13 = Math.Round(Convert.ToDouble(file_Kontensummen[pos].Replace("\"", ""), us), 2);
                    }

                    //Bilanzumkehr Monat 12 und 13 zusammenfassen
                    Saldo.Soll12 = Math.Round(Saldo.Soll12 + Saldo.Soll13, 2);
                    // Month 13 is folded into month 12 here too, so the annual sums below count it
                    // exactly once.
                    Saldo.Haben12 = Math.Round(Saldo.Haben12 + Saldo.Haben13, 2);
                    Saldo.Soll13 = 0;
                    Saldo.Haben13 = 0;

                    #endregion

                    #region Monate aufsummieren

                    // The annual totals sum months 1 to 12. Example: EbSaldo 380.00, JvkzSoll
                    // 1000.00 and JvkZHaben 600.00 give JahrBewegung 400.00 and EndSaldo 780.00.
                    Saldo.JvkzSoll = Math.Round(Saldo.Soll01 + Saldo.Soll02 + Saldo.Soll03 + Saldo.Soll04 + Saldo.Soll05 + Saldo.Soll06 + Saldo.Soll07 + Saldo.Soll08 + Saldo.Soll09 + Saldo.Soll10 + Saldo.Soll11 + Saldo.Soll12, 2);
                    Saldo.JvkZHaben = Math.Round(Saldo.Haben01 + Saldo.Haben02 + Saldo.Haben03 + Saldo.Haben04 + Saldo.Haben05 + Saldo.Haben06 + Saldo.Haben07 + Saldo.Haben08 + Saldo.Haben09 + Saldo.Haben10 + Saldo.Haben11 + Saldo.Haben12, 2);

                    Saldo.JahrBewegung = Math.Round(Saldo.JvkzSoll - Saldo.JvkZHaben, 2);
                    Saldo.EndSaldo = Math.Round(Saldo.EbSaldo + Saldo.JahrBewegung, 2);

                    #endregion

                    #region Dict_Beschriftung für Saldenliste

                    // Labels exist only for accounts that Stamm_Sachkonten or Stamm_Personen
                    // stored on this instance; other balances keep no label.
                    if (Dict_Beschriftungen.ContainsKey(Saldo.KONTO))
                    {
                        Saldo.BEZEICHNUNG = Dict_Beschriftungen[Saldo.KONTO];
                    }

                    #endregion

                    #endregion

                    // Types are matched case-insensitively. A row of another type is stored in no
                    // list but still reaches the opening-balance step below.
                    if (Saldo.TypKonto.ToLower().Equals("s"))
                    {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(Saldo);
                    }
                    else if (Saldo.TypKonto.ToLower().Equals("d"))
                    {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Saldo);
                    }
                    else if (Saldo.TypKonto.ToLower().Equals("k"))
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Saldo);
                    }

                    //Saldovortrag
                    if (Saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)  //Nur wenn es Belege gibt ...
                    {
						// Only in mode 0, because mode 1 has already created its own carry-forward
						// booking in Buchungen_Saldenliste. A non-zero EbSaldo becomes a
						// BUCHUNGSSL '7' booking with document number 'SV', dated to the
						// fiscal-year start.
						Buchung Buchung = new Buchung();
						Buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
						Buchung.WjMonat = 1;
						Buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
						Buchung.AltKonto = Saldo.AltKonto;
						// The booking account is resolved again through Ermitteln_Konto from the
						// old number; no rejection check follows here.
						Buchung.KONTO = Buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, Unterkonto).ToString();
						// If the account is on the skip list here, continue leaves the Saldo
						// already stored in its list but creates no booking.
						SkipKonto = false;
						if (double.TryParse(Buchung.AltKonto, out Out))
						{
							SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchung.AltKonto).ToString());
						}
						else
						{
							SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Saldo.AltKonto);
						}

						if (SkipKonto)
						{
							continue;
						}

						Buchung.BELEGNR = "SV";
						Buchung.BUCHUNGSSL = "7";
						Buchung.BELEGDATUM = Buchung.BUCHUNGSDATUMTAG;						
						// The booking carries the opening balance with its sign, so EbSaldo
						// -250.00 is posted as -250.00.
						Buchung.BETRAG = Saldo.EbSaldo;
						Buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
						// The counter account follows the row's type letter: 's' uses the ledger,
						// 'd' the debtor and 'k' the creditor carry-forward account.
						if (Saldo.TypKonto.ToLower().Equals("s"))
						{
							Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
						}
						else if (Saldo.TypKonto.ToLower().Equals("d"))
						{
							Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
						}
						else if (Saldo.TypKonto.ToLower().Equals("k"))
						{
							Buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
						}

						thirdPartyProvidersImport.ListeBuchung.Add(Buchung);
                    }
                }
                catch (Exception ex)
                {
                    var errorResult = Saldo.ErrorResult(ex, Salden_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }

            ListeFileKontensummen.Clear();

            //Saldenlisten nach Kontonummer sortieren für die Folge Hinweisliste bei "ConvErgebnisseArray(ByVal Kontentyp As String, ByVal Bezeichnung As String, ByVal Anzahl As Integer)"
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads open items into per-type lists and into the combined ListeOffenePosten, finding
        /// all columns through Dict_Offeneposten. Each item is converted to its new account number
        /// and needs an eight-character 'yyyyMMdd' document date when that column exists. It takes
        /// the remaining amount as BETRAG, gets its value and dunning dates reformatted, and
        /// receives the open-item clearing account for its type as counter account.
        /// </summary>
        private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            CultureInfo us = CultureInfo.CreateSpecificCulture("en-US");

            List<string[]> ListefileOffenePosten = Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int OpListen_index = 0;

            foreach (string[] file_OffenePosten in ListefileOffenePosten.Skip(1))
            {
                OpListen_index++;

                OffenerPosten OffenePosten = new OffenerPosten();

                try
                {
                    // Open items are stamped with today's date in the current culture's short
                    // format as their booking day, regardless of the fiscal year.
                    OffenePosten.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());

                    OffenePosten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // ktonr_P is the only account column read here, also for ledger-type items;
                    // without it every item is skipped.
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ktonr_P", out int pos))
                    {
                        OffenePosten.AltKonto = file_OffenePosten[pos].Replace("\"", "");

                        //Eventuelle führende Nullen entfernen (z.B. 001001)
                        double value;
                        if (double.TryParse(OffenePosten.AltKonto, out value))
                        {
                            OffenePosten.AltKonto = value.ToString();
                        }

                        OffenePosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(OffenePosten.AltKonto, faktoren.KrWechselAktiv);

                        // A dotted result keeps only the part before the dot, so '1200.5' becomes
                        // '1200'.
                        string[] knArray = OffenePosten.KONTO.Split('.');
                        if (knArray.Length > 1)
                        {
                            OffenePosten.KONTO = knArray[0];
                        }

                        OffenePosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(OffenePosten.KONTO), OffenePosten.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("typ", out pos))
                    {
                        OffenePosten.TypKonto = file_OffenePosten[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("opbelegdat", out pos))
                    {
                        string strBelegDatum = file_OffenePosten[pos].Replace("\"", "");
                        // Exactly eight characters are required; any other length drops the item.
                        if (strBelegDatum.Length == 8)
                        {
                            string datJahr = strBelegDatum.Substring(0, 4);
                            string datMonat = strBelegDatum.Substring(4, 2);
                            string datTag = strBelegDatum.Substring(6, 2);
                            OffenePosten.BELEGDATUM = datTag + "." + datMonat + "." + datJahr;
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("opbelegnr", out pos))
                    {
                        OffenePosten.BELEGNR = file_OffenePosten[pos].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("gesrest", out pos))
                    {
                        // gesrest is taken with en-US parsing and, unlike booking amounts, is not
                        // rounded. An empty value throws into ErrorResult.
                        OffenePosten.BETRAG = Convert.ToDouble(file_OffenePosten[pos].Replace("\"", ""), us);
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("optext_001", out pos))
                    {
                        string strText_001 = file_OffenePosten[pos].Replace("\"", ""); //Text des LFD Post
                        // The second text part is read from the column after optext_001 and
                        // appended without a separator.
                        string strText_002 = file_OffenePosten[pos + 1].Replace("\"", ""); //Text des LFD Post

                        OffenePosten.BUCHUNGSTEXT = strText_001 + strText_002;
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("valdat", out pos))
                    {
                        string strvaldat = file_OffenePosten[pos].Replace("\"", "");
                        // Value and dunning dates become 'dd.MM.yyyy' when they are eight
                        // characters long and empty otherwise; unlike the document date, this
                        // never drops the item.
                        if (strvaldat.Length == 8)
                        {
                            string datJahr = strvaldat.Substring(0, 4);
                            string datMonat = strvaldat.Substring(4, 2);
                            string datTag = strvaldat.Substring(6, 2);
                            OffenePosten.VALUTADATUM = datTag + "." + datMonat + "." + datJahr;
                        }
                        else
                        {
                            OffenePosten.VALUTADATUM = string.Empty;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("mahndat", out pos))
                    {
                        string strMahndatum = file_OffenePosten[pos].Replace("\"", "");
                        if (strMahndatum.Length == 8)
                        {
                            string datJahr = strMahndatum.Substring(0, 4);
                            string datMonat = strMahndatum.Substring(4, 2);
                            string datTag = strMahndatum.Substring(6, 2);
                            OffenePosten.MahnDatum = datTag + "." + datMonat + "." + datJahr;
                        }
                        else
                        {
                            OffenePosten.MahnDatum = string.Empty;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("mahnstufe", out pos))
                    {
                        // The dunning level is taken over as text.
                        OffenePosten.Mahnstufe = file_OffenePosten[pos].Replace("\"", "");
                    }


                    // All open items get BUCHUNGSSL '90'.
                    OffenePosten.BUCHUNGSSL = "90";

                    string strKurzBezeichnung = string.Empty;

                    // Items of type 's' become ledger open items with
                    // Neu_Skr_Verrechnung_Op_Sachkonten, 'd' debtor items with the debtor clearing
                    // account and 'k' creditor items with the creditor clearing account. Each also
                    // goes into the combined list, and other types are stored nowhere.
                    if (OffenePosten.TypKonto.ToLower().Equals("s"))
                    {
                        // Type letters 's' and 'd' are stored in upper case.
                        OffenePosten.TypKonto = "S";
                        if (Dict_Beschriftungen.ContainsKey(OffenePosten.KONTO))
                        {
                            strKurzBezeichnung = Dict_Beschriftungen[OffenePosten.KONTO];
                        }

                        OffenePosten.KURZBEZ = strKurzBezeichnung;
                        OffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;

                        thirdPartyProvidersImport.ListeOpSachkonten.Add(OffenePosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OffenePosten);
                    }
                    else if (OffenePosten.TypKonto.ToLower().Equals("d"))
                    {
                        OffenePosten.TypKonto = "D";
                        if (Dict_Beschriftungen.ContainsKey(OffenePosten.KONTO))
                        {
                            strKurzBezeichnung = Dict_Beschriftungen[OffenePosten.KONTO];
                        }

                        OffenePosten.KURZBEZ = strKurzBezeichnung;
                        OffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;

                        thirdPartyProvidersImport.ListeOpDebitoren.Add(OffenePosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OffenePosten);
                    }
                    else if (OffenePosten.TypKonto.ToLower().Equals("k"))
                    {
                        if (Dict_Beschriftungen.ContainsKey(OffenePosten.KONTO))
                        {
                            strKurzBezeichnung = Dict_Beschriftungen[OffenePosten.KONTO];
                        }

                        OffenePosten.KURZBEZ = strKurzBezeichnung;
                        OffenePosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;

                        thirdPartyProvidersImport.ListeOpKreditoren.Add(OffenePosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(OffenePosten);
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult gets the item's data-row number. 'OK' continues; any other
                    // answer ends reading before the sorting below.
                    var errorResult = OffenePosten.ErrorResult(ex, OpListen_index).ToString();

                    if (errorResult.Equals("OK")) { continue; }
                    else { return; }
                }
            }

            // Each per-type list is then ordered by its Int64 account number and then by the
            // document date parsed with the current culture, so every stored BELEGDATUM must
            // parse. The combined list keeps file order.
            ListefileOffenePosten.Clear();

            #region sort

            //Fangkorb zur Sortierung der OpDebitoren im Listview
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            //Fangkorb zur Sortierung der OpKreditoren im Listview
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            //Fangkorb zur Sortierung der OpSachkonten im Listview
            thirdPartyProvidersImport.ListeOpSachkonten = thirdPartyProvidersImport.ListeOpSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();

            #endregion
        }

        #endregion
    }
}
