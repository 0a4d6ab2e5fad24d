/*
 * Recognizes an export made of an index.xml table description plus semicolon-separated text files,
 * and turns it into the converter's client record, master data, balances and postings. CanConvert
 * and MandantenstammAusWirtschaftsjahr run first: they check file names, read client name, place
 * and fiscal-year dates from index.xml, and estimate ledger parameters and person-account length
 * from the data. DatenEinlesen then drives the import. DatenfelderErmitteln maps every column name
 * to its position, and every reader looks up its fields by name through those dictionaries rather
 * than by fixed position. Verdichtungen1 must run before the debtor, creditor and posting readers,
 * because it fills Dict_Verdichtung and the skip accounts that they rely on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;

using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Instances hold state between calls: Dict_Verdichtung is filled by Verdichtungen2 and read
    /// later by the debtor and creditor readers, and encoding applies to every file this class
    /// opens. One instance must therefore run a whole DatenEinlesen pass for the consolidation
    /// accounts to reach the person accounts.
    /// </summary>
    class MicrosoftDynamicsCHE : IThirdPartyProvider
    {
        #region Eigenschaften
        public String Aufbereitungsart { get => "BSL 4"; }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// These get-only flags preset and lock the host's option controls. Customers, suppliers,
        /// ledger accounts, balances and postings are checked and editable. The client option is
        /// checked but locked. Open-item lists, fixed assets, documents and free fields are off.
        /// </summary>
        public bool Controlling_Verwaltung { get => false; }
        public bool Steuerschluessel_Verwaltung { get => false; }
        public bool chk_Anlagenbuchhaltung_Enabled { get => false; }
        public bool chk_Anlagenbuchhaltung_Checked { get => false; }
        public bool chk_Buchungen_Enabled { get => true; }
        public bool chk_Buchungen_Checked { get => true; }
        public bool chk_Debitoren_Enabled { get => true; }
        public bool chk_Debitoren_Checked { get => true; }
        public bool chk_Finanzbuchhaltung_Enabled { get => true; }
        public bool chk_Finanzbuchhaltung_Checked { get => true; }
        public bool chk_Kreditoren_Enabled { get => true; }
        public bool chk_Kreditoren_Checked { get => true; }
        public bool chk_Mandant_Enabled { get => false; }
        public bool chk_Mandant_Checked { get => true; }
        public bool chk_OpListen_Enabled { get => false; }
        public bool chk_OpListen_Checked { get => false; }
        public bool chk_Sachkonten_Enabled { get => true; }
        public bool chk_Sachkonten_Checked { get => true; }
        public bool chk_SaldenListen_Enabled { get => true; }
        public bool chk_SaldenListen_Checked { get => true; }
        public bool Dokumente_Aufbereiten { get => false; }
        public bool FreieFelder { get => false; }
        public bool skipKonten_Standard { get => false; }
        /// <summary>
        /// Prefix handling is enabled with only the prepend option selectable, unchecked by
        /// default. 1 and 7 are the preset values offered for the debtor and creditor prefix
        /// fields.
        /// </summary>
        public bool Praefix_Freischalten { get => true; }
        public bool Praefix_Chk_Ersetzen_Checked { get => false; }
        public bool Praefix_Chk_Voranstellen_Checked { get => false; }
        public bool Praefix_Chk_Ersetzen_Enabled { get => false; }
        public bool Praefix_Chk_Voranstellen_Enabled { get => true; }
        public int Praefix_Txt_Debitoren_Value { get => 1; }
        public int Praefix_Txt_Kreditoren_Value { get => 7; }
        /// <summary>
        /// object.ToString returns the full type name here, so callers cut at the last dot:
        /// 'TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.MicrosoftDynamicsCHE' gives
        /// 'MicrosoftDynamicsCHE', the value stored as the record's Provider.
        /// </summary>
        public string NameDerKlasse { get => ToString(); }
        #endregion

        #region Provider
        /// <summary>
        /// Decides from file names alone and opens no file. It returns true only when the list
        /// holds a file named exactly fibuposten.txt (in any case) and at least one file whose name
        /// contains 'index' anywhere, such as index.xml. The order of entries does not matter, and
        /// an empty list returns false.
        /// </summary>
        public Boolean CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            bool workok = false;
            string fifoso = "fibuposten.txt";
            string index = "index";
            bool findtxt = false;
            bool findxml = false;
            // FileInfo only parses the path here, so entries need not exist on disk. Both flags
            // can be set by different entries, and once set they stay set.
            foreach (string datei in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(datei);
                if (fi.Name.ToLower().Equals(fifoso))
                {
                    findtxt = true;

                }
                if (fi.Name.ToLower().Contains(index))
                {
                    findxml = true;
                }
            }
            if (findtxt && findxml)
            {
                workok = true;
            }
            return workok;
        }
        /// <summary>
        /// Names under which the host offers this provider. Both lead to this same class, and
        /// SetControls accepts exactly these strings.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            List<string> Name_EmbeddedProvider = new List<string>() { "MicrosoftDynamicsCHE", "MicrosoftDynamicsLI" };
            return Name_EmbeddedProvider;
        }
        /// <summary>
        /// Returns true when ProviderName equals one of the EmbeddedProvider names in an ordinal,
        /// case-sensitive comparison, so 'microsoftdynamicsche' is rejected. A null ProviderName
        /// also yields false, because string.Equals(null) is false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool workok = false;
            List<String> Name_EmbeddedProvider = EmbeddedProvider();
            foreach (string Name_EmbeddedProvider_in_List in Name_EmbeddedProvider)
            {
                if (Name_EmbeddedProvider_in_List.Equals(ProviderName))
                {
                    workok = true;
                    break;
                }
            }
            return workok;
        }

        /// <summary>
        /// Builds one client record for the chosen period folder and always returns it as the
        /// single element of a list. Callers tell success from abort by Result and by an empty
        /// Mandantennummer. The steps run in a fixed order: optional manual provider check, a
        /// single index.xml, column maps, client name and place, fiscal-year dates, ledger
        /// parameters from the account scan, person-account length, and finally values saved
        /// earlier in dtb_mandant2.csv.
        /// </summary>
        public List<TelroVo.Toolbox.Common.Parameter.Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren)
        {
            List<TelroVo.Toolbox.Common.Parameter.Mandantenstamm> Mandantenstammeinlesen = new List<TelroVo.Toolbox.Common.Parameter.Mandantenstamm>();
            FileInfo fileInfo;
            TelroVo.Toolbox.Common.Parameter.Analyse analyse = new TelroVo.Toolbox.Common.Parameter.Analyse();
            TelroVo.Toolbox.Common.Parameter.Mandantenstamm mandantenstamm = new TelroVo.Toolbox.Common.Parameter.Mandantenstamm();

            // Only the manual detection mode runs the provider check, which decides
            // mandantenstamm.Result. Any other ErkennungArt value trusts the earlier automatic
            // detection and marks the record valid.
            if (ErkennungArt.Equals("manuell"))
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            // When the check failed and the analysis reports 'OK', a record with an empty client
            // number is returned at once to signal the abort. With any other report the method
            // skips the whole else block, falls through to the final Add and returns the record as
            // it stands.
            if (mandantenstamm.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString().Equals("OK"))
                {
                    mandantenstamm.Mandantennummer = "";
                    Mandantenstammeinlesen.Add(mandantenstamm);
                    return Mandantenstammeinlesen;
                }
            }
            else
            {
                List<string> Wj = new List<string>();
                // Searches the whole folder tree. The count decides the path below: more than one
                // file aborts, and none leaves selected null, so the client and fiscal-year blocks
                // are skipped while the ledger scan still runs.
                Wj = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

                // Several index.xml files mean several exports under one folder, and this method
                // does not pick one. It returns a record with Result false and an empty client
                // number.
                if (Wj.Count > 1)
                {
                    string Error_AnzahlJahre = mandantenstamm.Error_AnzahlJahre_Result(Wj.Count, NameDerKlasse.Split('.').Last()).ToString();

                    Wj.Clear();
                    mandantenstamm.Mandantennummer = "";
                    mandantenstamm.Result = false;
                    Mandantenstammeinlesen.Add(mandantenstamm);
                    return Mandantenstammeinlesen;
                }

                // Assigning a new Faktoren to the parameter does not reach the caller's object.
                // This local instance only carries Path_Import, so DatenfelderErmitteln can find
                // index.xml and fill the column dictionaries of a local import object. The ledger
                // scan below needs those dictionaries. The field check in DatenfelderErmitteln may
                // already show its warning at this point.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                string debitoren = "debitor.txt";
                string kreditoren = "kreditor.txt";
                string fibuposten = "fibuposten.txt";

                // Wj holds exactly one path here or none. With none, FirstOrDefault yields null
                // and File.Exists(null) returns false, so both blocks below are skipped.
                string selected = Wj.FirstOrDefault();
                #region Mandantenstamaufbereitung
                if (File.Exists(selected))
                {
                    fileInfo = new FileInfo(selected);
                    string Name = fileInfo.Directory.Name;
                    List<String> listeurls = new List<string>();
                    XmlDocument xmlDocument = new XmlDocument();
                    xmlDocument.Load(fileInfo.FullName);
                    // Each DataSupplier element holds Name, Location and Comment children. Only
                    // the first two are used.
                    XmlNodeList DataSupplier = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int i = 0; i < DataSupplier.Count; i++)
                    {
                        // Removing every '/' turns closing tags into opening ones. For example
                        // '<Name>Alpha AG</Name><Location>Zug</Location><Comment>x</Comment>'
                        // becomes '<Name>Alpha
                        // AG<Name><Location>Zug<Location><Comment>x<Comment>'. Any slash inside
                        // the values is removed as well.
                        listeurls.Add(DataSupplier[i].InnerXml.Replace("/", ""));
                    }
                    for (int i = 0; i < listeurls.Count; i++)
                    {
                        string[] separator = { "<Name>", "<Location>", "<Comment>" };
                        // Splitting that string on the three tag markers yields '', 'Alpha AG',
                        // '', 'Zug', '', 'x', '', so index 1 is the name and index 3 the place.
                        // This relies on Name coming before Location. InnerXml keeps '&' escaped
                        // as '&amp;', which is then replaced by the word 'und'.
                        string[] get_ms = listeurls[i].Split(separator, StringSplitOptions.None);
                        string name1 = get_ms[1].Replace("&amp;", "und");
                        string ort = get_ms[3];

                        // With several DataSupplier entries every pass overwrites the same record,
                        // so the last supplier's values win. The short name is the same as the
                        // full name.
                        mandantenstamm.Name1 = name1;
                        mandantenstamm.Kurzbezeichnung = name1;
                        mandantenstamm.Ort = ort;
                        mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }
                }
                #endregion


                #region Wirtschaftsjahr
                // The fiscal year comes from the Validity periods of the Table entries in
                // index.xml. Any failure in this block only shows a message. The method continues,
                // and the Wj fields stay as they were.
                if (File.Exists(selected))
                {
                    try
                    {
                        List<String> urlin = new List<string>();
                        fileInfo = new FileInfo(selected);
                        mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                        XmlDocument xmlDocument = new XmlDocument();

                        // If collecting the URLs fails, the error is swallowed and urlin may stay
                        // empty, so no period is found and the date fields stay unset.
                        try
                        {
                            xmlDocument.Load(fileInfo.FullName);
                            XmlNodeList URL = xmlDocument.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; i <= URL.Count - 1; i++)
                            {
                                urlin.Add(URL[i].InnerXml);
                            }
                            // Sorting the file names makes the choice repeatable: the
                            // alphabetically first file that carries a complete period supplies
                            // the fiscal year. For example debitor.txt sorts before fibukonto.txt,
                            // fibuposten.txt and kreditor.txt.
                            urlin = urlin.OrderBy(q => q).ToList<string>();
                        }
                        catch (Exception) { }

                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> Zeitraumliste = new List<Zeitraum>();
                        XmlDocument xmlDocument2 = new XmlDocument();
                        xmlDocument2.Load(fileInfo.FullName);
                        // The file is loaded again so that each Table node can be compared with
                        // the sorted names through its URL child.
                        XmlNodeList XmlNodeListServer = xmlDocument2.DocumentElement.SelectNodes("//Media//Table");

                        try
                        {
                            // For every sorted name, each Table with an identical URL text is
                            // searched for a Validity element. A Table without a URL child throws,
                            // and the outer catch ends the whole search, keeping the periods
                            // collected so far.
                            for (int inz = 0; inz < urlin.Count; inz++)
                            {
                                foreach (XmlNode xmlNode2 in XmlNodeListServer)
                                {

                                    if ((xmlNode2.SelectSingleNode("URL").InnerText ?? "") == (urlin[inz] ?? ""))
                                    {
                                        XmlNode xmlNode = xmlNode2.SelectSingleNode("Validity");
                                        if (xmlNode != null)
                                        {
                                            try
                                            {
                                                foreach (XmlNode xmlNode3 in xmlNode.ChildNodes)
                                                {
                                                    // Only the first child of Validity that has both
                                                    // From and To is taken. A child lacking either one
                                                    // throws, continue skips it, and the next child is
                                                    // tried. break stops after one period per table.
                                                    zeitraum = new Zeitraum();
                                                    zeitraum.Datei = urlin[inz];
                                                    try
                                                    {
                                                        zeitraum.Anfang = xmlNode3.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = xmlNode3.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    Zeitraumliste.Add(zeitraum);
                                                    break;
                                                }
                                            }
                                            catch (Exception) { }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception) { }
                        // Only the first collected period is used. It is joined as 'from;to' and
                        // split again into dategevent.
                        List<string> zr = new List<string>();
                        if (Zeitraumliste.Count > 0)
                        {
                            foreach (Zeitraum item in Zeitraumliste)
                            {
                                zr.Add(item.Anfang + ";" + item.Ende);
                                break;
                            }
                            string[] dategevent = zr[0].Split(';');
                            // The formats are applied with the de-DE culture, where '/' stands for
                            // the culture's date separator '.', so 'dd/MM/yyyy' matches
                            // '01.07.2022'. The Substring offsets below assume that dd.MM.yyyy
                            // layout.
                            string[] Format = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                   "M/d/yyyy hh:mm tt","M/d/yyyy hh tt",
                                 "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                   "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};
                            DateTime dateValue;
                            // When the begin date matches, day, month and year are cut at fixed
                            // positions: '01.07.2022' gives '01', '07' and '2022', and the begin
                            // year also becomes Jahr. The end date is cut the same way without
                            // being parsed itself.
                            if (DateTime.TryParseExact(dategevent[0], Format, new CultureInfo("de-DE"),DateTimeStyles.None, out dateValue))
                            {
                                mandantenstamm.WjBeginn = dategevent[0];
                                mandantenstamm.WjBeginnTag = dategevent[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = dategevent[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = dategevent[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEnde = dategevent[1];
                                mandantenstamm.WjEndeTag = dategevent[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = dategevent[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = dategevent[1].Substring(6, 4);
                            }
                            else
                            {
                                // When it does not match, both dates are read as compact yyyyMMdd
                                // text. For example '20220701' gives day Substring(6,2) '01',
                                // month Substring(4,2) '07' and year '2022', and WjBeginn is
                                // rebuilt as '01.07.2022'. A shorter string throws, and the catch
                                // below shows the message.
                                mandantenstamm.WjBeginnTag = dategevent[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = dategevent[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = dategevent[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjEndeTag = dategevent[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = dategevent[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = dategevent[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }
                        }

                    }

                    catch (Exception ex)
                    {
                        System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                    }
                }
                #endregion

                #region Ermitteln Skrlaenge
                // The ledger scan and the person-account length share one try. Any exception here
                // is shown, and everything up to the dtb_mandant2.csv lookup is skipped,
                // including the length prompt. Examples are a line with fewer fields than
                // an index used, or a matched account number that is not an integer.
                try
                {
                    List<string> Wj2 = new List<string>();
                    List<string> contents = new List<string>();

                    Wj2 = Directory.EnumerateFiles(PathZeitraum, "fibukonto.txt", SearchOption.AllDirectories).ToList();
                    // Only when no fibukonto.txt exists anywhere below the period folder is the
                    // second file pattern tried. The first file found is the one scanned.
                    if (Wj2.Count == 0)
                    {
                        Wj2 = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), SearchOption.AllDirectories).ToList();
                    }

                    if (Wj2.Count > 0)
                    {
                        // Column positions default to 0 for the number and 1 for the name, and the
                        // fibukonto.txt layout read from index.xml overrides them. Ledger field
                        // names keep their dots in Dict_Sachkonten, so both 'Nr' and 'Nr.' are
                        // tried, and 'Nr.' wins when both exist.
                        int IndexBezeichnung = 1;
                        int IndexKontonr = 0;
                        int BezStand;
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out BezStand))
                        {
                            IndexBezeichnung = BezStand;
                        }
                        int KtoStand;
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out KtoStand))
                        {
                            IndexKontonr = KtoStand;
                        }

                        int KtoStand2;
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out KtoStand2))
                        {
                            IndexKontonr = KtoStand2;
                        }

                        string Skr_Bank = "";
                        string Skr_Forderungen = "";
                        string Skr_Geldtransit = "";
                        string Skr_Kasse = "";
                        string Skr_Wert_Leasinggegenstände = "";
                        string Skr_Sv_Sach = "";
                        string Skr_Verb = "";

                        // The scans below all follow one pattern. A line is ignored when its
                        // second field contains 'summe', or its third field contains 'summe' or
                        // 'ueberschrift'. Otherwise the first line whose name field, lower-cased
                        // and stripped of quotes, starts with the keyword supplies its account
                        // number. A keyword with no match leaves its value empty.
                        contents = File.ReadAllLines(Wj2[0], encoding).ToList();

                        #region Skr_Bank
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                // Lines with at most two fields skip the third-field test, so
                                // ElementAt(2) is never reached for them. A line with a single
                                // field still throws at ElementAt(1) above and ends the scan
                                // through the outer catch.
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {

                                    // StartsWith also accepts longer names such as 'bank 2'. break
                                    // stops at the first hit, so the earliest qualifying line in
                                    // file order wins.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("bank"))
                                    {
                                        Skr_Bank = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        // Convert.ToInt64 strips leading zeros, so '0001020'
                                        // becomes '1020'. A non-integer value such as '1020A'
                                        // throws and aborts all later scans through the outer
                                        // catch.
                                        Skr_Bank = Convert.ToString(Convert.ToInt64(Skr_Bank));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Forderungen
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {



                                    // Same test with the keyword 'ford lul' on the lower-cased
                                    // name.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("ford lul"))
                                    {
                                        Skr_Forderungen = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Forderungen = Convert.ToString(Convert.ToInt64(Skr_Forderungen));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Geldtransit
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    // Same test with the keyword 'geldtransit'.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("geldtransit"))
                                    {
                                        Skr_Geldtransit = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Geldtransit = Convert.ToString(Convert.ToInt64(Skr_Geldtransit));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Kasse
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    // The name is lower-cased before the StartsWith test, so
                                    // 'Kasse' and 'KASSE' both match 'kasse'.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().Replace("„", "").Replace("“", "").StartsWith("kasse"))
                                    {
                                        Skr_Kasse = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Kasse = Convert.ToString(Convert.ToInt64(Skr_Kasse));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Wert_Leasinggegenstände
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    // Same test with the keyword 'entgelt erworb konz'.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("entgelt erworb konz"))
                                    {
                                        Skr_Wert_Leasinggegenstände = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Wert_Leasinggegenstände = Convert.ToString(Convert.ToInt64(Skr_Wert_Leasinggegenstände)); ;
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region SkrEDV-Software
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("edv-software"))
                                    {
                                        Skr_Wert_Leasinggegenstände = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Wert_Leasinggegenstände = Convert.ToString(Convert.ToInt64(Skr_Wert_Leasinggegenstände)); ;
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Sv_Sach
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    // Same test with the keyword 'bilanzeroeffnungskonto'.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("bilanzeroeffnungskonto"))
                                    {
                                        Skr_Sv_Sach = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Sv_Sach = Convert.ToString(Convert.ToInt64(Skr_Sv_Sach));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Skr_Verb
                        for (int i = 0; i < contents.Count; i++)
                        {
                            if (contents[i].Split(';').ElementAt(1).Replace("\"", "").ToLower().Contains("summe"))
                            { }
                            else
                            {
                                if (contents[i].Split(';').Count() <= 2 ||
                                    (contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("ueberschrift") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("bis-summe") == false
                                && contents[i].Split(';').ElementAt(2).Replace("\"", "").ToLower().Contains("von-summe") == false))
                                {
                                    // Same test with the keyword 'verbdlk lul'. It is the last
                                    // scan before the values are handed over.
                                    if (contents[i].Split(';').ElementAt(IndexBezeichnung).Replace("\"", "").Replace("„", "").Replace("“", "").ToLower().StartsWith("verbdlk lul"))
                                    {
                                        Skr_Verb = contents[i].Split(';').ElementAt(IndexKontonr).Replace("\"", "").Replace("„", "").Replace("“", "");
                                        Skr_Verb = Convert.ToString(Convert.ToInt64(Skr_Verb));
                                        break;
                                    }
                                }
                            }
                        }
                        #endregion


                        // The collected numbers, empty where no line matched, go to SkrParameter
                        // on the client record. When LaengeSachkonten is filled after that call,
                        // the ledger length is flagged as determined from the data.
                        mandantenstamm.SkrParameter(mandantenstamm, Skr_Bank, Skr_Forderungen, Skr_Geldtransit, Skr_Kasse, Skr_Wert_Leasinggegenstände, Skr_Sv_Sach, Skr_Verb);

                        if (!String.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    #region Personenkontenlaenge
                    // The person-account length comes from the first field of every line in the
                    // first debitor.txt and kreditor.txt found, regardless of where Dict_Debitoren
                    // places 'Nr'. contentslength collects both sides, while DebInts and KreInts
                    // keep each side separately for Personen_Laengen.
                    List<string> DatensatzDEB = new List<string>();
                    List<string> contentsDeb = new List<string>();
                    List<int> contentslength = new List<int>();
                    List<int> DebInts = new List<int>();
                    List<int> KreInts = new List<int>();

                    DatensatzDEB = Directory.EnumerateFiles(PathZeitraum, debitoren.ToLower(), SearchOption.AllDirectories).ToList();
                    if (DatensatzDEB.Count > 0)
                    {
                        contentsDeb = File.ReadAllLines(DatensatzDEB[0], encoding).ToList();

                        for (int i = 0; i < contentsDeb.Count; i++)
                        {
                            string Laenge = contentsDeb[i].Split(';').ElementAt(0).Replace("\"", "").Replace("„", "").Replace("“", "");
                            double AsDouble;
                            // A numeric value goes through double to lose leading zeros: '010005'
                            // becomes '10005', length 5. Text that is not a number, including a
                            // header such as 'Nr.', is counted with its own length.
                            if (Double.TryParse(Laenge, out AsDouble))
                            {
                                Laenge = AsDouble.ToString();
                            }
                            contentslength.Add(Laenge.Length);
                            DebInts.Add(Laenge.Length);
                        }
                    }

                    // The path and line lists are reused for creditors after clearing. The length
                    // lists keep their debtor entries, so contentslength covers both files.
                    DatensatzDEB.Clear();
                    contentsDeb.Clear();
                    DatensatzDEB = Directory.EnumerateFiles(PathZeitraum, kreditoren.ToLower(), SearchOption.AllDirectories).ToList();
                    if (DatensatzDEB.Count > 0)
                    {
                        contentsDeb = File.ReadAllLines(DatensatzDEB[0], encoding).ToList();
                        for (int i = 0; i < contentsDeb.Count; i++)
                        {
                            string Laenge = contentsDeb[i].Split(';').ElementAt(0).Replace("\"", "").Replace("„", "").Replace("“", "");
                            double AsDouble;
                            if (Double.TryParse(Laenge, out AsDouble))
                            {
                                Laenge = AsDouble.ToString();
                            }
                            contentslength.Add(Laenge.Length);
                            KreInts.Add(Laenge.Length);
                        }
                    }
                    // Personen_Laengen receives the record and the three length lists. It may set
                    // LaengePersonenkonten and Result, which the next two checks read.
                    mandantenstamm.Personen_Laengen(mandantenstamm, DebInts, KreInts, contentslength);
                    #endregion

                    // When the length evaluation marked the record invalid, it is returned at once
                    // with an empty client number.
                    if (mandantenstamm.Result == false)
                    {
                        mandantenstamm.Mandantennummer = "";
                        Mandantenstammeinlesen.Add(mandantenstamm);
                        return Mandantenstammeinlesen;
                    }

                    // A length below 5 asks the user. Yes only clears the working lists and
                    // continues. No returns a brand-new, empty client record. A
                    // LaengePersonenkonten that cannot be converted to an integer throws here, the
                    // catch below shows it, and no prompt appears.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        if (System.Windows.Forms.MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Asterisk) == System.Windows.Forms.DialogResult.Yes)
                        {
                            DatensatzDEB.Clear();
                            contentslength.Clear();
                            DebInts.Clear();
                            KreInts.Clear();
                            Wj2.Clear();
                            contents.Clear();
                            contentsDeb.Clear();
                        }
                        else
                        {
                            DatensatzDEB.Clear();
                            contentslength.Clear();
                            DebInts.Clear();
                            KreInts.Clear();
                            Wj2.Clear();
                            contents.Clear();
                            contentsDeb.Clear();
                            mandantenstamm = new TelroVo.Toolbox.Common.Parameter.Mandantenstamm();
                            Mandantenstammeinlesen.Add(mandantenstamm);
                            return Mandantenstammeinlesen;
                        }
                    }

                    DatensatzDEB.Clear();
                    contentsDeb.Clear();
                    contentslength.Clear();
                    Wj2.Clear();
                    contents.Clear();
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }
                #endregion

                List<string> Mandantenstamm2 = new List<string>();
                // Values saved earlier for this client in dtb_mandant2.csv, if such a file lies
                // anywhere below the period folder, are handed to MandantenstammGespeichert after
                // everything derived above.
                Mandantenstamm2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (Mandantenstamm2.Count > 0)
                {
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, Mandantenstamm2);
                }
            }
            // Reached on success, and also when the manual check failed with a report other than
            // 'OK'. In every return path the list holds exactly one record.
            Mandantenstammeinlesen.Add(mandantenstamm);
            return Mandantenstammeinlesen;
        }

        /// <summary>
        /// Runs the whole import for one export folder. Files are chosen by name anywhere below
        /// Path_Import, and only for the parts enabled in faktoren. The calls below must keep their
        /// order: column maps first, then the consolidation pass over the postings, then the
        /// ledger, debtor and creditor master data with their balances, and the postings last.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            // The balance dictionary is reset here and then filled by the ledger, debtor and
            // creditor readers in turn. All three share one key space. The import object carrying
            // it is later used by Saldenabgleich_ListeBuchung.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            FileInfo fileInfo;
            String debitorenpath = String.Empty;
            String kreditorenpath = String.Empty;
            String sachkontenpath = String.Empty;
            String fibupostenpath = String.Empty;

            string debitoren = "debitor.txt";
            string kreditoren = "kreditor.txt";
            string fibukonto = "fibukonto.txt";
            string fibuposten = "fibuposten.txt";
            // All text files of the tree are listed. When the same name occurs in several folders,
            // the loop keeps overwriting the path, so the last one enumerated is used.
            List<string> exportpath = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), SearchOption.AllDirectories));

            foreach (String filePath in exportpath.ToList())
            {
                fileInfo = new FileInfo(filePath);
                // Names are lower-cased and their spaces removed before the comparison, so
                // 'Debitor .txt' is also taken as 'debitor.txt'.
                String FPath = fileInfo.Name.ToLower().Replace(" ", "");
                if (FPath.Equals(debitoren))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        debitorenpath = fileInfo.FullName;
                    }
                }
                else
                if (FPath.Equals(kreditoren))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        kreditorenpath = fileInfo.FullName;
                    }
                }
                else
                if (FPath.Equals(fibukonto))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        sachkontenpath = fileInfo.FullName;
                    }
                }
                else
                if (FPath.Equals(fibuposten) && faktoren.Chk_Buchungen)
                {
                    fibupostenpath = fileInfo.FullName;
                }
            }

            // Rebuilds all four column dictionaries from index.xml. Every reader below indexes its
            // rows through them, so a field name missing from the index leaves that value unset in
            // every row.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            if (!String.IsNullOrEmpty(fibupostenpath))
            {
                // Must come before the debtor and creditor readers. It fills Dict_Verdichtung,
                // which gives them VERDICHTKONTO. It also refills kontenrahmen_Alt.dictSkipkonten
                // on the same object whose SkipKonto_Check the ledger reader and the posting
                // import call.
                Verdichtungen1(fibupostenpath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(sachkontenpath))
            {
                // The ledger master data runs before the person accounts. The ledger balances,
                // keyed by target account number, are the first entries in
                // Dict_Abgleich_Saldenliste.
                Sachkontenstamm(sachkontenpath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!String.IsNullOrEmpty(debitorenpath))
            {
                Debitorenstamm(debitorenpath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!String.IsNullOrEmpty(kreditorenpath))
            {
                Kreditorenstamm(kreditorenpath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!String.IsNullOrEmpty(fibupostenpath))
            {
                // Postings come last, once the skip accounts and person accounts are settled.
                // Saldenabgleich_ListeBuchung only runs when a posting file was imported.
                Buchungen_Sachkonten_Only_Bsl4(fibupostenpath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }

        }

        /// <summary>
        /// Fills the four column-position dictionaries from the VariableLength description of
        /// debitor.txt, kreditor.txt, fibukonto.txt and fibuposten.txt in index.xml. It then warns
        /// when posting fields that the readers rely on are missing. Positions start at 0, follow
        /// document order and count only children that have a Name. Field names lose their dots
        /// everywhere except fibukonto.txt, so 'Nr.' becomes 'Nr' in the debtor, creditor and
        /// posting maps but stays 'Nr.' in Dict_Sachkonten.
        /// </summary>
        private void DatenfelderErmitteln(String Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren)
        {
            // New dictionaries on every call, so nothing from an earlier export remains. When no
            // index.xml is found they stay empty, and the field check below is skipped too.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<String, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<String, int>();

            string XMlFile = "index.xml";
            List<string> vs = new List<string>();
            vs = Directory.EnumerateFiles(faktoren.Path_Import, XMlFile.ToLower(), SearchOption.AllDirectories).ToList();

            if (vs.Count > 0)
            {
                // The first index.xml found anywhere below Path_Import is used. Parent of that
                // file path is its folder, which is combined with the name again to build the path
                // that is loaded.
                DirectoryInfo directoryInfo = new DirectoryInfo(vs.First());
                directoryInfo = directoryInfo.Parent;

                String path = Path.Combine(directoryInfo.FullName, XMlFile);
                if (File.Exists(path))
                {
                    XmlDocument xmlDocument = new XmlDocument();
                    try
                    {
                        xmlDocument.Load(path);
                        foreach (XmlNode xmlNode2 in xmlDocument.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL text is compared case-insensitively. A Table without a URL
                            // child throws outside the inner try, so the outer catch ends the scan
                            // of all remaining tables and shows the index.xml message.
                            if ((xmlNode2.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("debitor.txt"))
                            {
                                XmlNode xmlNode = xmlNode2.SelectSingleNode("VariableLength");
                                try
                                {
                                    int a = 0;
                                    // A child without a Name element throws on InnerText and is
                                    // skipped before a is increased, so a counts only named
                                    // entries. A missing VariableLength element makes ChildNodes
                                    // throw, and the catch moves on to the next table.
                                    foreach (XmlNode xmlNode3 in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // Dots are removed, so an index field 'Nr.' is found
                                            // under 'Nr' in Dict_Debitoren.
                                            datenfeld.Feld = xmlNode3.SelectSingleNode("Name").InnerText.Replace(".", "");
                                            datenfeld.Description = xmlNode3.SelectSingleNode("Name").InnerText.Replace(".", "");
                                        }
                                        catch (Exception) { continue; }

                                        // On a repeated name the first position is kept, but the
                                        // counter still advances, so later columns keep their true
                                        // positions.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, a);
                                        }
                                        a++;
                                    }

                                }
                                catch (Exception) { continue; }

                            }

                            // Same layout rules for the creditor file, with its own counter.
                            if ((xmlNode2.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kreditor.txt"))
                            {
                                XmlNode xmlNode = xmlNode2.SelectSingleNode("VariableLength");
                                try
                                {
                                    int s = 0;
                                    foreach (XmlNode xmlNode4 in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = xmlNode4.SelectSingleNode("Name").InnerText.Replace(".", "");
                                            datenfeld.Description = xmlNode4.SelectSingleNode("Name").InnerText.Replace(".", "");
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, s);
                                        }
                                        s++;
                                    }

                                }
                                catch (Exception) { continue; }
                            }

                            if ((xmlNode2.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("fibukonto.txt"))
                            {
                                XmlNode xmlNode = xmlNode2.SelectSingleNode("VariableLength");
                                try
                                {
                                    int h = 0;
                                    foreach (XmlNode xmlNode5 in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            // No dots are removed for ledger fields. This is why
                                            // the ledger scan in MandantenstammAusWirtschaftsjahr
                                            // checks both 'Nr' and 'Nr.'.
                                            datenfeld.Feld = xmlNode5.SelectSingleNode("Name").InnerText;
                                            datenfeld.Description = xmlNode5.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, h);
                                        }
                                        h++;
                                    }

                                }
                                catch (Exception) { continue; }

                            }

                            if ((xmlNode2.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("fibuposten.txt"))
                            {
                                XmlNode xmlNode = xmlNode2.SelectSingleNode("VariableLength");
                                try
                                {
                                    int yi = 0;
                                    foreach (XmlNode xmlNode5 in xmlNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = xmlNode5.SelectSingleNode("Name").InnerText.Replace(".", "");
                                            datenfeld.Description = xmlNode5.SelectSingleNode("Name").InnerText.Replace(".", "");
                                            // After the dots are removed, these two field names
                                            // are rewritten to the mixed-case spelling that the
                                            // posting readers and the checks below look up. A
                                            // field 'MWSTProduktbuchungsgruppe' is therefore found
                                            // under 'MwStProduktbuchungsgruppe'.
                                            if(datenfeld.Description.Equals("MWSTProduktbuchungsgruppe"))
                                            {
                                                datenfeld.Feld = "MwStProduktbuchungsgruppe";
                                                datenfeld.Description = "MwStProduktbuchungsgruppe";
                                            }
                                            else
                                            if(datenfeld.Description.Equals("MWSTGeschaeftsbuchungsgruppe"))
                                            {
                                                datenfeld.Feld = "MwStGeschaeftsbuchungsgruppe";
                                                datenfeld.Description = "MwStGeschaeftsbuchungsgruppe";
                                            }


                                        }
                                        catch (Exception) { continue; }

                                        // Duplicate names keep their first position here too. The
                                        // renamed fields are stored under their new spelling.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfeld.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, yi);
                                        }
                                        yi++;
                                    }

                                }
                                catch (Exception) { }

                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        System.Windows.Forms.MessageBox.Show(ex.Message+"\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }

                #region Pruefung des Exportes

                // The checks test the posting map only. Each missing field adds one line to a
                // shared message. The message box is only a warning, so the import goes on with
                // whatever the map holds.
                bool Pflicht_aSachkonten = true;
                bool Pflicht_bSachkonten = true;
                bool Pflicht_cSachkonten = true;
                bool Pflicht_dSachkonten = true;
                string MessageText = string.Empty;

                #region Buchungssaetze Sachkonten ausgabe

                #region Pflicht_aSachkonten Belegdatum

                // Without Belegdatum every posting row is dropped later, because the document-date
                // step is then skipped and no date is set.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    Pflicht_aSachkonten = false;
                    MessageText += "Buchungen Sachkonten haben kein Feld => Belegdatum" + "\r\n";
                }

                #endregion

                #region Pflicht_bSachkonten Transaktionsnr

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    Pflicht_bSachkonten = false;
                    MessageText += "\r\n"+"Buchungen Sachkonten haben kein Feld => Transkationsnummer" + "\r\n";
                }

                #endregion

                #region Pflicht_cSachkonten Herkunftsart

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    Pflicht_cSachkonten = false;
                    MessageText += "\r\n" + "Buchungen Sachkonten haben kein Feld => Herkunftsart" + "\r\n";
                }

                #endregion

                #region Pflicht_dSachkonten Herkunftsnr

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    Pflicht_dSachkonten = false;
                    MessageText += "\r\n" + "Buchungen Sachkonten haben kein Feld => Herkunftsnr" + "\r\n";
                }

                #endregion

                #region Pflicht_dSachkonten MwStProduktbuchungsgruppe

                // The last three checks share Pflicht_dSachkonten. Any one of them is enough to
                // raise the warning, and the text names each missing field separately.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    Pflicht_dSachkonten = false;
                    MessageText += "\r\n" + "Buchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe" + "\r\n";
                }

                #endregion

                #region Pflicht_dSachkonten GlobalerDimensionscode1

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    Pflicht_dSachkonten = false;
                    MessageText += "\r\n" + "Buchungen Sachkonten haben kein Feld => GlobalerDimensionscode1" + "\r\n";
                }

                #endregion

                // All missing fields are reported together in one box instead of one box per
                // field.
                if (!Pflicht_aSachkonten || !Pflicht_bSachkonten || !Pflicht_cSachkonten || !Pflicht_dSachkonten)
                {
                    System.Windows.Forms.MessageBox.Show(MessageText + "\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }

                #endregion

                #endregion


                vs.Clear();
            }
        }

        /// <summary>
        /// Maps a person account number, built from a posting's Herkunftsnr and prefix, to the
        /// ledger account that person is consolidated on. Verdichtungen2 fills it, and
        /// Debitorenstamm and Kreditorenstamm read it. The first mapping stored for a person wins.
        /// </summary>
        Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();
        /// <summary>
        /// Text encoding for every file this provider reads: the ledger scan, the length scan,
        /// PrepareData and both passes over the postings. It is UTF-8 unless the host sets another.
        /// </summary>
        public Encoding encoding { get; set; } = System.Text.Encoding.UTF8;

        /// <summary>
        /// First pass over fibuposten.txt that collects candidate rows for Verdichtungen2. A row
        /// qualifies only when all of these hold: its origin type is debitor or kreditor, the VAT
        /// product group and the first global dimension are both empty, the counter-account type is
        /// neither debitor nor kreditor, the ledger account is filled, and a Betrag column exists.
        /// A candidate carries the person number in AltGegenkonto, the ledger account in AltKonto,
        /// the transaction number in SortNumber, and the amount.
        /// </summary>
        private void Verdichtungen1(string path, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // Amounts are parsed as German-format numbers regardless of the machine culture, e.g.
            // '-1.234,50' becomes -1234.5.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");

            List<TelroVo.Toolbox.Common.Parameter.Buchung> Buchungen = new List<TelroVo.Toolbox.Common.Parameter.Buchung>();


            int zeile = 0;
            using (StreamReader stream = new StreamReader(path, encoding))
            {

                string str = stream.ReadLine();

                // Reading stops at the end of the file and also at the first empty line, so rows
                // after a blank line are never seen. A header row, if present, is treated as data
                // and falls out at the origin-type test.
                while (!String.IsNullOrEmpty(str))
                {
                    zeile++;
                    TelroVo.Toolbox.Common.Parameter.Buchung buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                    
                    string[] source;
                    String kontoBen = String.Empty;

                    // Each line is first parsed with quote handling. If a quoted field is
                    // malformed, the parser throws and the line is parsed again with quotes taken
                    // as plain text, e.g. 'a;"b;c' then gives three fields. A line that fails both
                    // ways throws out of this method to the caller.
                    try
                    {
                        using (StringReader strWrite = new StringReader(str))
                        {
                            using (var fileReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(strWrite))
                            {                              
                                fileReader.Delimiters = new string[] { ";" };
                                fileReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fileReader.HasFieldsEnclosedInQuotes = true;
                                source = fileReader.ReadFields();
                            }
                            strWrite.Dispose();
                            strWrite.Close();
                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strWrite = new StringReader(str))
                        {
                            using (var fileReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(strWrite))
                            {
                                fileReader.Delimiters = new string[] { ";" };
                                fileReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fileReader.HasFieldsEnclosedInQuotes = false;
                                source = fileReader.ReadFields();
                            }
                            strWrite.Dispose();
                            strWrite.Close();
                        }
                    }



                    try
                    {
                        int IndexStart = -1;
                        #region Herkunftskz
                        // A row too short for any looked-up index throws and is skipped by the
                        // outer catch. Rows whose origin type is neither debitor nor kreditor
                        // leave through the else branch below.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out IndexStart))
                        {
                            buchung.Herkunftskz = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                #region BU_FREIESFELD1
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out IndexStart))
                                {
                                    buchung.BU_FREIESFELD1 = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                                    if (String.IsNullOrEmpty(buchung.BU_FREIESFELD1))
                                    {
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out IndexStart))
                                        {
                                            // Herkunftsnr gets the prefix before it is
                                            // normalized, as in the debtor and creditor readers:
                                            // debtor prefix 1 with '010005' gives '1010005'. This
                                            // string is the key later matched against the AltKonto
                                            // of the debtor and creditor records.
                                            buchung.AltGegenkonto = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();

                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                                                }
                                            }

                                            double AsDouble;
                                            if (Double.TryParse(buchung.AltGegenkonto, out AsDouble))
                                            {
                                                buchung.AltGegenkonto = AsDouble.ToString();
                                            }

                                            buchung.GEGENKONTO = buchung.AltGegenkonto;
                                            string preuft_Gegenkonto;
                                            // The redirection table is consulted only when a chart
                                            // change is active and not in standard mode.
                                            // GEGENKONTO then holds the redirected number, which
                                            // orders the candidates in Verdichtungen2, while
                                            // AltGegenkonto keeps the key used in the map.
                                            if (faktoren.KrWechselAktiv && (!faktoren.KrWechselStandard && kontenrahmen_Alt.dictKrUmleitung.TryGetValue(buchung.GEGENKONTO, out preuft_Gegenkonto)))
                                            {
                                                buchung.GEGENKONTO = preuft_Gegenkonto;
                                            }

                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out IndexStart))
                                            {
                                                buchung.SortNumber = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                                                #region BU_FREIESFELD2

                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out IndexStart))
                                                {
                                                    buchung.BU_FREIESFELD2 = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                                                    // Only rows with an empty first global dimension
                                                    // become candidates. Rows carrying a dimension are
                                                    // left out without any message.
                                                    if (String.IsNullOrEmpty(buchung.BU_FREIESFELD2))
                                                    {
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out IndexStart))
                                                        {
                                                            kontoBen = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                                                            // The non-short-circuit '&' gives the same result
                                                            // here, because both sides are plain string
                                                            // comparisons.
                                                            if ((kontoBen.ToLower() != "debitor") & (kontoBen.ToLower() != "kreditor"))
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out IndexStart))
                                                                {
                                                                    buchung.AltKonto = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                                                                    if (String.IsNullOrEmpty(buchung.AltKonto))
                                                                    {
                                                                        // An empty ledger account ends the row early with
                                                                        // its own read, so the shared read at the end of the
                                                                        // loop is not reached twice for one line.
                                                                        str = stream.ReadLine();
                                                                        continue;
                                                                    }

                                                                    double AsDouble2;
                                                                    // The ledger account is normalized the same way,
                                                                    // e.g. '01200' becomes '1200'. The prefix tests in
                                                                    // Verdichtungen2 see this form.
                                                                    if (Double.TryParse(buchung.AltKonto, out AsDouble2))
                                                                    {
                                                                        buchung.AltKonto = AsDouble2.ToString();
                                                                    }

                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out IndexStart))
                                                                    {
                                                                        // A row is collected only when a Betrag column
                                                                        // exists. An amount that is not a number throws, and
                                                                        // the outer catch drops the row.
                                                                        buchung.BETRAG = Convert.ToDouble(source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd(), culture);
                                                                        Buchungen.Add(buchung);
                                                                    }
                                                                }
                                                            }
                                                        }

                                                    }
                                                }
                                    
                                                #endregion
                                            }
                                        }

                                    }
                                }
                                #endregion

                            }
                            else
                            {
                                // Rows of other origin types read the next line here and never
                                // reach the shared read below.
                                str = stream.ReadLine();
                                continue;
                            }

                        }
                        #endregion

                    }
                    catch (Exception)
                    {
                        str = stream.ReadLine();
                        continue;
                    }



                    str = stream.ReadLine();
                }
                stream.Close();
                stream.Dispose();
            }
            // The map is built only after the whole file is read, from all candidates together.
            Verdichtungen2(Buchungen, kontenrahmen_Alt);
        }

        /// <summary>
        /// Turns the candidates into the consolidation map and the skip accounts, one transaction
        /// at a time. Both Dict_Verdichtung and kontenrahmen_Alt.dictSkipkonten are cleared first,
        /// so entries placed in dictSkipkonten before this call are lost. Ledger accounts starting
        /// with 15, 177, 21 or 26, tested on the source-chart number, become neither a
        /// consolidation account nor a skip account.
        /// </summary>
        private void Verdichtungen2(List<TelroVo.Toolbox.Common.Parameter.Buchung> list, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt)
        {
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // Candidates are grouped by transaction number. A transaction with several person-side
            // rows is resolved to one of them below.
            foreach (var item in list.GroupBy(b => b.SortNumber))
            {
                int TransAnz = item.Count();

                if (TransAnz == 0)
                {
                }
                else
                if (TransAnz == 1)
                {
                    TelroVo.Toolbox.Common.Parameter.Buchung buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                    buchung = item.First();

                    // With a single candidate, its ledger account becomes the person's
                    // consolidation account unless the person already has one. It is registered as
                    // a skip account whenever it passes the prefix test.
                    if (!buchung.AltKonto.StartsWith("15") &&
                                !buchung.AltKonto.StartsWith("177") &&
                                !buchung.AltKonto.StartsWith("21") &&
                                !buchung.AltKonto.StartsWith("26"))
                    {
                        if (!Dict_Verdichtung.ContainsKey(buchung.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(buchung.AltGegenkonto, buchung.AltKonto);
                        }

                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung.AltKonto))
                        {
                            kontenrahmen_Alt.dictSkipkonten.Add(buchung.AltKonto, 0);
                        }

                    }


                }
                else
                {
                    List<TelroVo.Toolbox.Common.Parameter.Buchung> liste = new List<TelroVo.Toolbox.Common.Parameter.Buchung>();
                    foreach (TelroVo.Toolbox.Common.Parameter.Buchung buchung in item)
                    {
                        liste.Add(buchung);
                    }


                    try
                    {
                        // With several candidates, the one with the highest numeric GEGENKONTO
                        // wins, and a tie goes to the largest absolute amount. For example
                        // (110002, 500) and (110005, 100) pick 110005, while (110005, 100) and
                        // (110005, -300) pick the -300 entry.
                        liste = liste.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList();
                    }
                    catch (Exception ex)
                    {
                        // A non-numeric GEGENKONTO makes the sort throw. OK skips this transaction
                        // and goes on. Cancel ends the pass, leaving the map and the skip accounts
                        // as far as they were filled and the candidate list uncleared.
                        switch (System.Windows.Forms.MessageBox.Show(ex.Message + "\r\n\r\nEs sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?\r\n\r\nOK = Nächster Datensatz\r\n\r\nAbbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxIcon.Hand))
                        {
                            case System.Windows.Forms.DialogResult.OK:
                                continue;

                            case System.Windows.Forms.DialogResult.Cancel:
                                return;
                        }
                    }

                    TelroVo.Toolbox.Common.Parameter.Buchung buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                    buchung = liste.First();

                    //15, 177, 21 und 26

                    if (!buchung.AltKonto.StartsWith("15") &&
                               !buchung.AltKonto.StartsWith("177") &&
                               !buchung.AltKonto.StartsWith("21") &&
                               !buchung.AltKonto.StartsWith("26"))
                    {
                        if (!Dict_Verdichtung.ContainsKey(buchung.AltGegenkonto))
                        {
                            Dict_Verdichtung.Add(buchung.AltGegenkonto, buchung.AltKonto);
                        }
                        // Here ledger accounts starting with 4 are mapped but not registered as
                        // skip accounts. The single-candidate branch above makes no such
                        // exception.
                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(buchung.AltKonto))
                        {
                            if (!buchung.AltKonto.StartsWith("4"))
                            {
                                kontenrahmen_Alt.dictSkipkonten.Add(buchung.AltKonto, 0);
                            }

                        }
                    }

                }
            }
            // Empties the list passed from Verdichtungen1. No caller uses it afterwards.
            list.Clear();

        }

        /// <summary>
        /// Reads debitor.txt into customer master records and, when a BewegungMW column exists,
        /// into customer balances. The account number goes through prefix, numeric normalization,
        /// chart mapping, optional multiplier and a range check. Rows failing a step are skipped or
        /// listed as hints. Any other row error asks the user whether to continue or stop. Balances
        /// are also totalled per target number in the shared Dict_Abgleich_Saldenliste.
        /// </summary>
        private void Debitorenstamm(string path, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            // PrepareData splits the whole file into field arrays in advance, using the instance
            // encoding. zeile counts these arrays for the error dialog.
            List<string[]> resultparser = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new [] { ";" }, encoding);

            int zeile = 0;
            #region Debitorenstamm
            foreach (var source in resultparser)
            {
                TelroVo.Toolbox.Common.Parameter.Personenkonto personenkonto = new TelroVo.Toolbox.Common.Parameter.Personenkonto();
                TelroVo.Toolbox.Common.Parameter.Saldo saldo = new TelroVo.Toolbox.Common.Parameter.Saldo();

                zeile++;
                try
                {
                    int IndexPerson;
                    #region Initialisierung

                    // Every account starts on the fiscal-year begin date and under the new client
                    // number from faktoren.
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #endregion

                    #region KONTO
                    // Without an 'Nr' column no row produces anything, because the else branch
                    // skips each one.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out IndexPerson))
                    {
                        personenkonto.AltKonto = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();

                        // The prefix is prepended to the raw text before normalization, so a
                        // leading zero survives inside the number: prefix 1 with '010005' gives
                        // '1010005', while '10005' gives '110005'.
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            personenkonto.AltKonto = faktoren.Praefix_Debitor + personenkonto.AltKonto;
                        }

                        double AsDouble;
                        if (Double.TryParse(personenkonto.AltKonto, out AsDouble))
                        {
                            personenkonto.AltKonto = AsDouble.ToString();
                        }

                        // Konverter_Konto_Personenkonten returns the number for the target chart.
                        // A result that is not a number is recorded as rejected only when no chart
                        // change is active, and the row is skipped either way.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        double out_konto_missing;
                        if (!Double.TryParse(personenkonto.KONTO, out out_konto_missing))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            }
                            continue;

                        }
                        else
                        {
                            // A multiplier above 1 widens the number, e.g. 110005 times 10 gives
                            // 1100050. The range check then tests the widened value.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // A number outside the configured debtor range asks the user. OK lists
                            // the account as a hint and skips it. Any other answer returns at
                            // once, which also skips the final sorting of both lists.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Debitoren") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }
                       

                        #region KURZBEZ
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out IndexPerson))
                        {                         
                            personenkonto.KURZBEZ = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;

                            // An empty name is replaced by a fixed placeholder, so the short and
                            // long descriptions are never blank.
                            if (String.IsNullOrEmpty(personenkonto.KURZBEZ))
                            {
                                personenkonto.KURZBEZ = "automatische Anlage";
                                personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                            }
                        }
                        #endregion



                        #region BEZEICHNUNG2
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out IndexPerson))
                        {
                            personenkonto.BEZEICHNUNG2 = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region STRASSE
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out IndexPerson))
                        {
                            personenkonto.STRASSE = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region PLZ
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out IndexPerson))
                        {
                            personenkonto.PLZ = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region ORT
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out IndexPerson))
                        {
                            personenkonto.ORT = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region LAND
                        // Both the umlaut spelling and the ae spelling of the country field are
                        // tried, and when both exist the second wins. LAND replaces every 'DE' in
                        // the text with 'D'. LandIsoCode receives the unreplaced value, but only
                        // when it has exactly two characters.
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out IndexPerson))
                        {
                            personenkonto.LAND = source[IndexPerson].Replace("\"", "").Replace("DE", "D").Replace("„", "").Replace("“", "").TrimEnd();

                            if (source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd().Length == 2)
                            {
                                personenkonto.LandIsoCode = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            }

                        }

                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out IndexPerson))
                        {
                            personenkonto.LAND = source[IndexPerson].Replace("\"", "").Replace("DE", "D").Replace("„", "").Replace("“", "").TrimEnd();

                            if (source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd().Length == 2)
                            {
                                personenkonto.LandIsoCode = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            }
                        }

                        #endregion

                        #region TELEFON1
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out IndexPerson))
                        {
                            personenkonto.TELEFON1 = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region EMAIL
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out IndexPerson))
                        {
                            personenkonto.EMAIL = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region USTID
                        if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out IndexPerson))
                        {
                            personenkonto.USTID = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region VERDICHTKONTO

                        // The consolidation account comes from the map built by Verdichtungen2,
                        // looked up with the same AltKonto string. A missing entry leaves
                        // VERDICHTKONTO empty.
                        string value="";
                        if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                        {
                            value = Dict_Verdichtung[personenkonto.AltKonto];
                        }

                        personenkonto.VERDICHTKONTO = value;
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            // A mapped account is converted to the target chart and passed as an
                            // integer to VerdichtungskontoErweitern. A non-integer result throws
                            // and opens the row error dialog.
                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);

                        }

                        #endregion

                        personenkonto.TypKonto = "D";
                        // The master record is stored before the balance is read. An error while
                        // reading the balance therefore leaves the account in the master list
                        // without a balance line.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);

                    }
                    else
                    {
                        continue;
                    }
                    #endregion



                    #region Saldenliste
                    // Balances are built only when the export has a BewegungMW column.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out IndexPerson))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

                        // The movement is parsed in the machine culture, not de-DE, and rounded to
                        // two decimals.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd()), 2);

                        // The sign chooses the side: -250.50 gives JvkZHaben 250.50, and 120 gives
                        // JvkzSoll 120. EndSaldo is then debit minus credit, so -250.50 or 120.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }


                        #region Saldenliste
                        // SaldoLetzterMonat receives both sides together with faktoren before
                        // EndSaldo is set.
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        #endregion

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // Balance lines are unique per KONTO, for example when the multiplier or
                        // the mapping sends two source accounts to one number. The dictionary is
                        // shared with the ledger and creditor balances. A number already present
                        // from any reader therefore only adds to its total there, and the matching
                        // line in this list, if one exists, absorbs every amount field by field.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double value_Exists = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value_Exists + saldo.EndSaldo;

                            TelroVo.Toolbox.Common.Parameter.Saldo saldo_Exists = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (saldo_Exists != null)
                            {
                                saldo_Exists.EbSoll += saldo.EbSoll;
                                saldo_Exists.EbHaben += saldo.EbHaben;
                                saldo_Exists.EbSaldo += saldo.EbSaldo;
                                saldo_Exists.JvkzSoll += saldo.JvkzSoll;
                                saldo_Exists.JvkZHaben += saldo.JvkZHaben;
                                saldo_Exists.EndSaldo += saldo.EndSaldo;
                                saldo_Exists.Soll01 += saldo.Soll01;
                                saldo_Exists.Soll02 += saldo.Soll02;
                                saldo_Exists.Soll03 += saldo.Soll03;
                                saldo_Exists.Soll04 += saldo.Soll04;
                                saldo_Exists.Soll05 += saldo.Soll05;
                                saldo_Exists.Soll06 += saldo.Soll06;
                                saldo_Exists.Soll07 += saldo.Soll07;
                                saldo_Exists.Soll08 += saldo.Soll08;
                                saldo_Exists.Soll09 += saldo.Soll09;
                                saldo_Exists.Soll10 += saldo.Soll10;
                                saldo_Exists.Soll11 += saldo.Soll11;
                                saldo_Exists.Soll12 += saldo.Soll12;
                                saldo_Exists.Soll13 += saldo.Soll13;
                                saldo_Exists.Soll14 += saldo.Soll14;
                                saldo_Exists.Haben01 += saldo.Haben01;
                                saldo_Exists.Haben02 += saldo.Haben02;
                                saldo_Exists.Haben03 += saldo.Haben03;
                                saldo_Exists.Haben04 += saldo.Haben04;
                                saldo_Exists.Haben05 += saldo.Haben05;
                                saldo_Exists.Haben06 += saldo.Haben06;
                                saldo_Exists.Haben07 += saldo.Haben07;
                                saldo_Exists.Haben08 += saldo.Haben08;
                                saldo_Exists.Haben09 += saldo.Haben09;
                                saldo_Exists.Haben10 += saldo.Haben10;
                                saldo_Exists.Haben11 += saldo.Haben11;
                                saldo_Exists.Haben12 += saldo.Haben12;
                                saldo_Exists.Haben13 += saldo.Haben13;
                                saldo_Exists.Haben14 += saldo.Haben14;

                            }




                        }


                    }
                    #endregion

                }
                catch (Exception ex)
                {
                    // ErrorResult shows the exception together with the row count. OK moves on to
                    // the next row, and any other answer returns without sorting.
                    switch (personenkonto.ErrorResult(ex, zeile))
                    {
                        case System.Windows.Forms.DialogResult.OK:
                            continue;
                        default:
                            return;
                    }
                }

            }
            #endregion
            resultparser.Clear();
            // The lists are sorted numerically by KONTO, so 9000 comes before 10000, which a text
            // sort would reverse. Only the master sort is guarded: a non-integer KONTO in the
            // balance list throws to the caller.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Same flow as Debitorenstamm for kreditor.txt, with the creditor prefix, the creditor
        /// range, type 'K' and the creditor lists. The only numeric difference is that BewegungMW
        /// is negated before the side is chosen.
        /// </summary>
        private void Kreditorenstamm(string path, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<string[]> resultparser = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int zeile = 0;
            #region Kreditorenstamm
            foreach (var source in resultparser)
            {
                TelroVo.Toolbox.Common.Parameter.Personenkonto personenkonto = new TelroVo.Toolbox.Common.Parameter.Personenkonto();
                TelroVo.Toolbox.Common.Parameter.Saldo saldo = new TelroVo.Toolbox.Common.Parameter.Saldo();

                zeile++;
                try
                {
                    #region Initialisierung
                    int IndexPerson;
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #endregion

                    #region KONTO
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out IndexPerson))
                    {
                        personenkonto.AltKonto = source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The creditor prefix also goes in front of the raw text before
                            // normalization: prefix 7 with '20001' gives '720001'.
                            personenkonto.AltKonto = faktoren.Praefix_Kreditor + personenkonto.AltKonto;
                        }

                        double AsDouble;
                        if (Double.TryParse(personenkonto.AltKonto, out AsDouble))
                        {
                            personenkonto.AltKonto = AsDouble.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double out_konto_missing;
                        // A chart mapping that is not a number is listed as rejected only without
                        // a chart change, and the row is skipped either way.
                        if (!Double.TryParse(personenkonto.KONTO, out out_konto_missing))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            }
                            continue;

                        }
                        else
                        {
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // A number outside the creditor range asks the user. OK lists and
                            // skips the account. Any other answer ends the method before sorting.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren("Kreditoren") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }
                        #region KURZBEZ
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out IndexPerson))
                        {
                            personenkonto.KURZBEZ = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                            // An empty name gets the same fixed placeholder as for debtors.
                            if (String.IsNullOrEmpty(personenkonto.KURZBEZ))
                            {
                                personenkonto.KURZBEZ = "automatische Anlage";
                                personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                            }
                        }
                        #endregion

                        #region BEZEICHNUNG2
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out IndexPerson))
                        {
                            personenkonto.BEZEICHNUNG2 = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region STRASSE
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out IndexPerson))
                        {
                            personenkonto.STRASSE = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region PLZ
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out IndexPerson))
                        {
                            personenkonto.PLZ = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region ORT
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out IndexPerson))
                        {
                            personenkonto.ORT = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region LAND
                        // Both spellings of the country field are tried, and the second wins when
                        // both exist. 'DE' inside the text becomes 'D' in LAND.
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out IndexPerson))
                        {
                            personenkonto.LAND = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("DE", "D").Replace("„", "").Replace("“", "").TrimEnd();

                            if (source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd().Length == 2)
                            {
                                personenkonto.LandIsoCode = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out IndexPerson))
                        {
                            personenkonto.LAND = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("DE", "D").Replace("„", "").Replace("“", "").TrimEnd();

                            if (source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd().Length == 2)
                            {
                                personenkonto.LandIsoCode = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            }

                        }

                        #endregion

                        #region TELEFON1
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out IndexPerson))
                        {
                            personenkonto.TELEFON1 = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region EMAIL
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out IndexPerson))
                        {
                            personenkonto.EMAIL = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region USTID
                        if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out IndexPerson))
                        {
                            personenkonto.USTID = source[Convert.ToInt32(IndexPerson)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region VERDICHTKONTO
                        // The consolidation account is looked up as for debtors, keyed by the
                        // prefixed and normalized AltKonto.
                        string value = "";
                        if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                        {
                            value = Dict_Verdichtung[personenkonto.AltKonto];

                        }

                        personenkonto.VERDICHTKONTO = value;
                        if (!string.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            // Converted to the target chart and widened. A non-integer result
                            // opens the row error dialog, after the record itself was already
                            // built but before it is stored.
                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);

                        }

                        #endregion

                        personenkonto.TypKonto = "K";
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);

                    }
                    else
                    {
                        continue;
                    }

                    #endregion

                    #region Saldenliste

                    // Creditor balances exist only when the export has a BewegungMW column, which
                    // is parsed in the machine culture.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out IndexPerson))
                    {
                        saldo.AltKonto = personenkonto.AltKonto;
                        saldo.KONTO = personenkonto.KONTO;
                        saldo.BEZEICHNUNG = personenkonto.KURZBEZ;


                        // The creditor movement is sign-inverted: 300 becomes -300 and lands in
                        // JvkZHaben as 300, while -80 becomes 80 in JvkzSoll.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(source[IndexPerson].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd()) * -1, 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }


                        #region Saldenliste
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);
                        #endregion

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // Shares Dict_Abgleich_Saldenliste with the other readers. Merging follows
                        // the debtor rule, but the existing line is searched only in the creditor
                        // list.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double value_Exists = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value_Exists + saldo.EndSaldo;

                            TelroVo.Toolbox.Common.Parameter.Saldo saldo_Exists = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (saldo_Exists != null)
                            {
                                saldo_Exists.EbSoll += saldo.EbSoll;
                                saldo_Exists.EbHaben += saldo.EbHaben;
                                saldo_Exists.EbSaldo += saldo.EbSaldo;
                                saldo_Exists.JvkzSoll += saldo.JvkzSoll;
                                saldo_Exists.JvkZHaben += saldo.JvkZHaben;
                                saldo_Exists.EndSaldo += saldo.EndSaldo;
                                saldo_Exists.Soll01 += saldo.Soll01;
                                saldo_Exists.Soll02 += saldo.Soll02;
                                saldo_Exists.Soll03 += saldo.Soll03;
                                saldo_Exists.Soll04 += saldo.Soll04;
                                saldo_Exists.Soll05 += saldo.Soll05;
                                saldo_Exists.Soll06 += saldo.Soll06;
                                saldo_Exists.Soll07 += saldo.Soll07;
                                saldo_Exists.Soll08 += saldo.Soll08;
                                saldo_Exists.Soll09 += saldo.Soll09;
                                saldo_Exists.Soll10 += saldo.Soll10;
                                saldo_Exists.Soll11 += saldo.Soll11;
                                saldo_Exists.Soll12 += saldo.Soll12;
                                saldo_Exists.Soll13 += saldo.Soll13;
                                saldo_Exists.Soll14 += saldo.Soll14;
                                saldo_Exists.Haben01 += saldo.Haben01;
                                saldo_Exists.Haben02 += saldo.Haben02;
                                saldo_Exists.Haben03 += saldo.Haben03;
                                saldo_Exists.Haben04 += saldo.Haben04;
                                saldo_Exists.Haben05 += saldo.Haben05;
                                saldo_Exists.Haben06 += saldo.Haben06;
                                saldo_Exists.Haben07 += saldo.Haben07;
                                saldo_Exists.Haben08 += saldo.Haben08;
                                saldo_Exists.Haben09 += saldo.Haben09;
                                saldo_Exists.Haben10 += saldo.Haben10;
                                saldo_Exists.Haben11 += saldo.Haben11;
                                saldo_Exists.Haben12 += saldo.Haben12;
                                saldo_Exists.Haben13 += saldo.Haben13;
                                saldo_Exists.Haben14 += saldo.Haben14;

                            }




                        }

                    }


                    #endregion
                }
                catch (Exception ex)
                {
                    // OK continues with the next row. Any other answer returns before the lists
                    // are sorted.
                    switch (personenkonto.ErrorResult(ex, zeile))
                    {
                        case System.Windows.Forms.DialogResult.OK:
                            continue;
                        default:
                            return;
                    }
                }

            }
            #endregion
            resultparser.Clear();

            // Numeric sort by KONTO. Only the master sort below is guarded against non-integer
            // numbers.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }

        }

        /// <summary>
        /// Reads fibukonto.txt into ledger master records, subaccounts and ledger balances. Total
        /// and heading rows are dropped, and numbers are normalized and mapped to the target chart.
        /// A mapped number with a decimal part becomes a main account plus a subaccount. The
        /// balance of a skip account is left out while its master record is kept. At the end,
        /// duplicate main accounts are reduced to their first record and all three lists are sorted
        /// numerically.
        /// </summary>
        private void Sachkontenstamm(string path, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {

            List<TelroVo.Toolbox.Common.Parameter.Sachkonto> sachkontenliste = new List<TelroVo.Toolbox.Common.Parameter.Sachkonto>();
            List<string[]> resultparser = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int zeile = 0;
            foreach (var source in resultparser)
            {
                zeile++;
                TelroVo.Toolbox.Common.Parameter.Sachkonto sachkonto = new TelroVo.Toolbox.Common.Parameter.Sachkonto();
                TelroVo.Toolbox.Common.Parameter.Unterkonto unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                TelroVo.Toolbox.Common.Parameter.Saldo saldo = new TelroVo.Toolbox.Common.Parameter.Saldo();

                #region Ausschlussliste Sachkonten

                try
                {
                    // Rows are excluded by their text: 'summe' in source[1] or source[2],
                    // 'ueberschrift' in source[2], or 'überschrift' with an umlaut in source[3]. A
                    // row with a single field throws on source[1] and opens the error dialog.
                    if ((source[1]).Replace("\"", "").ToLower().Contains("summe"))
                    {
                        continue;
                    }
                    else
                        if (source.Length > 2)
                    {
                        if ((source[2]).Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }
                        else
                            if ((source[2]).Replace("\"", "").ToLower().Contains("ueberschrift"))
                        {
                            continue;
                        }
                        else
                            if ((source[2]).Replace("\"", "").ToLower().Contains("bis-summe"))
                        {
                            continue;
                        }
                        else
                            if ((source[2]).Replace("\"", "").ToLower().Contains("von-summe"))
                        {
                            continue;
                        }
                    }

                    if (source.Length > 3)
                    {
                        if ((source[3]).Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }



                    #endregion
                    int IndexSk;


                    #region initialisieren

                    // Every ledger account starts on the fiscal-year begin date under the new
                    // client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #endregion

                    #region KONTO
                    // The lookup key is 'Nr', or 'Nr.' when no 'Nr' exists. Ledger field names in
                    // Dict_Sachkonten are stored as written in index.xml.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out IndexSk) || thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out IndexSk))
                    {
                        sachkonto.AltKonto = source[IndexSk].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd().ToString();

                        double AsDouble;
                        // Normalization strips leading zeros, e.g. '01200' becomes '1200', before
                        // the chart mapping.
                        if (Double.TryParse(sachkonto.AltKonto, out AsDouble))
                        {
                            sachkonto.AltKonto = AsDouble.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double out_konto_missing;
                        // A mapping result that is not a number is listed as rejected only without
                        // a chart change. The row is skipped in both cases.
                        if (!Double.TryParse(sachkonto.KONTO, out out_konto_missing))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }

                        }

                        // A mapped '0' is dropped silently, without a hint entry.
                        if (sachkonto.KONTO == "0")
                        {
                            continue;

                        }

                        #region KURZBEZ
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out IndexSk))
                        {
                            sachkonto.KURZBEZ = source[Convert.ToInt32(IndexSk)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            sachkonto.BEZEICHNUNG = source[Convert.ToInt32(IndexSk)].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion


                        // A mapped number with a dot is split into main account and subaccount:
                        // '1200.3' gives KONTO '1200' and subaccount '3'.
                        // UnterkontoSachkontoErmitteln receives the client number, the fiscal-year
                        // begin, both parts and the name. The main record's names are then
                        // cleared.
                        string[] kontoum = sachkonto.KONTO.Split('.');
                        if (kontoum.Length > 1)
                        {
                            sachkonto.KONTO = kontoum[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoum[1], sachkonto.BEZEICHNUNG, kontoum[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        double AsDouble2;
                        // Only a numeric main number goes through Sachkonto_Nummern_Erweitern.
                        // Anything else is rejected as above.
                        if (Double.TryParse(sachkonto.KONTO, out AsDouble2))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);


                        }
                        else
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            }

                            continue;
                        }

                        // The test sees KONTO after Sachkonto_Nummern_Erweitern, so it matches
                        // only when the extended number is exactly '9007'.
                        if (sachkonto.KONTO == "9007")
                        {
                            sachkonto.KONTENART = "0";
                            sachkonto.SATZART = "KA";
                        }

                        // Records are collected locally first, so duplicates can be removed before
                        // they reach the import object.
                        sachkontenliste.Add(sachkonto);

                        // The subaccount is stored only when its record type is 'UK' after the
                        // steps above. Rows without a dot never call UnterkontoSachkontoErmitteln.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }

                    }
                    else
                    {
                        continue;
                    }
                    #endregion

                    #region SALDENLISTE
                    // Ledger balances are built only when the export has a 'Bewegung' column.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out IndexSk))
                    {

                        #region Initialisierung
                        saldo.AltKonto = sachkonto.AltKonto;
                        bool Skiplist = false;
                        double DeterminateDouble;
                        // Numeric account numbers are passed to SkipKonto_Check in integer form,
                        // and other numbers as they are. The master record is already collected,
                        // so a skip account keeps it but adds no balance line.
                        if (Double.TryParse(saldo.AltKonto, out DeterminateDouble))
                        {
                            Skiplist = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                           
                        }
                        else
                        {
                            Skiplist = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);

                        }

                        if (Skiplist)
                        {
                            continue;
                        }

                        // The balance uses the main account after splitting and extension, so
                        // subaccount rows add to their main account.
                        saldo.KONTO = sachkonto.KONTO;
                        saldo.BEZEICHNUNG = sachkonto.KURZBEZ;


                        // The movement is parsed in the machine culture and rounded to two
                        // decimals. The side and EndSaldo are derived as for debtors.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(source[IndexSk].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd()), 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        #endregion

                        #region Saldenliste

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        #endregion

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // Duplicate target numbers, such as two source accounts mapped to 1200,
                        // are merged into the first balance line, and their totals are summed in
                        // the shared dictionary.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double value_Exists = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = value_Exists + saldo.EndSaldo;

                            TelroVo.Toolbox.Common.Parameter.Saldo saldo_Exists = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (saldo_Exists != null)
                            {
                                saldo_Exists.EbSoll += saldo.EbSoll;
                                saldo_Exists.EbHaben += saldo.EbHaben;
                                saldo_Exists.EbSaldo += saldo.EbSaldo;
                                saldo_Exists.JvkzSoll += saldo.JvkzSoll;
                                saldo_Exists.JvkZHaben += saldo.JvkZHaben;
                                saldo_Exists.EndSaldo += saldo.EndSaldo;
                                saldo_Exists.Soll01 += saldo.Soll01;
                                saldo_Exists.Soll02 += saldo.Soll02;
                                saldo_Exists.Soll03 += saldo.Soll03;
                                saldo_Exists.Soll04 += saldo.Soll04;
                                saldo_Exists.Soll05 += saldo.Soll05;
                                saldo_Exists.Soll06 += saldo.Soll06;
                                saldo_Exists.Soll07 += saldo.Soll07;
                                saldo_Exists.Soll08 += saldo.Soll08;
                                saldo_Exists.Soll09 += saldo.Soll09;
                                saldo_Exists.Soll10 += saldo.Soll10;
                                saldo_Exists.Soll11 += saldo.Soll11;
                                saldo_Exists.Soll12 += saldo.Soll12;
                                saldo_Exists.Soll13 += saldo.Soll13;
                                saldo_Exists.Soll14 += saldo.Soll14;
                                saldo_Exists.Haben01 += saldo.Haben01;
                                saldo_Exists.Haben02 += saldo.Haben02;
                                saldo_Exists.Haben03 += saldo.Haben03;
                                saldo_Exists.Haben04 += saldo.Haben04;
                                saldo_Exists.Haben05 += saldo.Haben05;
                                saldo_Exists.Haben06 += saldo.Haben06;
                                saldo_Exists.Haben07 += saldo.Haben07;
                                saldo_Exists.Haben08 += saldo.Haben08;
                                saldo_Exists.Haben09 += saldo.Haben09;
                                saldo_Exists.Haben10 += saldo.Haben10;
                                saldo_Exists.Haben11 += saldo.Haben11;
                                saldo_Exists.Haben12 += saldo.Haben12;
                                saldo_Exists.Haben13 += saldo.Haben13;
                                saldo_Exists.Haben14 += saldo.Haben14;

                            }




                        }

                    }
                    #endregion

                }
                catch (Exception ex)
                {
                    // OK continues with the next row. Any other answer returns, which skips the
                    // deduplication and sorting below.
                    switch (sachkonto.ErrorResult(ex, zeile))
                    {
                        case System.Windows.Forms.DialogResult.OK:
                            continue;
                        default:
                            return;
                    }
                }

            }

            // The first master record per KONTO is kept, so with two source accounts mapped to
            // 1200 the name from the earlier row in file order survives.
            foreach (var item in sachkontenliste.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(item.First());
            }
            sachkontenliste.Clear();

            resultparser.Clear();


            // Numeric sorts. Subaccounts are ordered by main account and then by subaccount
            // number. A non-integer value throws to the caller.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }


        /// <summary>
        /// Second pass over fibuposten.txt that turns each row into a posting for the target
        /// system. Rows are dropped for fixed-asset counter accounts, unparseable dates, a missing
        /// ledger account and rejected accounts. A skip account is replaced by the person account
        /// from Herkunftsnr. The amount, the posting key from the Neu_Skr_Sv accounts and a sort
        /// number of transaction plus booking date are then set, and all postings are handed over
        /// in one call at the end.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<TelroVo.Toolbox.Common.Parameter.Buchung> buchungen = new List<TelroVo.Toolbox.Common.Parameter.Buchung>();

            // Debit, credit and total amounts are parsed as German-format numbers. The dates
            // further down use the machine culture.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("de-DE");
            int zeile = 0;
            using (StreamReader stream = new StreamReader(path, encoding))
            {
                string str = stream.ReadLine();
                // As in Verdichtungen1, reading ends at the first empty line, and parsing falls
                // back to unquoted fields when quoted parsing fails.
                while (!String.IsNullOrEmpty(str))
                {
                    zeile++;
                    TelroVo.Toolbox.Common.Parameter.Buchung buchung = new TelroVo.Toolbox.Common.Parameter.Buchung();
                    TelroVo.Toolbox.Common.Parameter.Unterkonto unterkonto = new TelroVo.Toolbox.Common.Parameter.Unterkonto();
                    string[] source;

                    try
                    {
                        using (StringReader strWrite = new StringReader(str))
                        {
                            using (var fileReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(strWrite))
                            {
                                fileReader.Delimiters = new string[] { ";" };
                                fileReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fileReader.HasFieldsEnclosedInQuotes = true;
                                source = fileReader.ReadFields();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader strWrite = new StringReader(str))
                        {
                            using (var fileReader = new Microsoft.VisualBasic.FileIO.TextFieldParser(strWrite))
                            {
                                fileReader.Delimiters = new string[] { ";" };
                                fileReader.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                                fileReader.HasFieldsEnclosedInQuotes = false;
                                source = fileReader.ReadFields();
                            }
                        }
                    }



                    try
                    {
                        #region Initialisierung
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                        #endregion
                        int IndexStart = -1;
                        #region Gegenkontoart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out IndexStart))
                        {
                            buchung.BU_FREIESFELD13 = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                            // Gegenkontoart is kept in BU_FREIESFELD13 and later decides the
                            // counter-account prefix. Rows of type 'anlage' are dropped.
                            if (buchung.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                str = stream.ReadLine();
                                continue;
                            }
                        }
                        #endregion
                        #region BUCHUNGSDATUMTAG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out IndexStart))
                        {
                            buchung.BUCHUNGSDATUMTAG = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                            // BuchungsDatumTag_Pruefung gets the raw text first. The text is then
                            // parsed in the machine culture and rewritten without padding the day,
                            // while the month is padded: '05.03.2023' becomes '5.03.2023'. An
                            // unparseable date, such as a header row's column title, drops the
                            // row.
                            buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren);

                            DateTime dateValue;
                            if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out dateValue))
                            {
                                string BelegdatumsTag = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string BelegdatumsMonat = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Month.ToString() + ".";

                                if (BelegdatumsMonat.Length == 2)
                                {
                                    BelegdatumsMonat = "0" + BelegdatumsMonat;
                                }

                                string BelegdatumsJahr = Convert.ToDateTime(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                                buchung.BUCHUNGSDATUMTAG = BelegdatumsTag + BelegdatumsMonat + BelegdatumsJahr;

                                // The fiscal-year month is derived from the rewritten date and the
                                // fiscal-year begin. The calendar month and year are stored
                                // without padding, e.g. '3' and '2023'.
                                buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);
                                buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                str = stream.ReadLine();
                                continue;
                            }

                        }
                        #endregion

                        #region Herkunftskz

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out IndexStart))
                        {
                            buchung.Herkunftskz = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }

                        string Herkunftnr = string.Empty;

                        // Herkunftsnr is kept only for debitor or kreditor origin. It gets the
                        // matching prefix on the raw text, without numeric normalization, so
                        // prefix 1 with '10005' gives '110005'.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out IndexStart))
                        {
                            if (buchung.Herkunftskz.ToLower().Equals("debitor") || buchung.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                Herkunftnr = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (buchung.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        Herkunftnr = faktoren.Praefix_Debitor + Herkunftnr;
                                    }
                                    else
                                    {
                                        Herkunftnr = faktoren.Praefix_Kreditor + Herkunftnr;
                                    }
                                }
                            }
                        }

                        #endregion

                        #region SortNumber
                        // The transaction number becomes the sort key and is extended with the
                        // booking date at the end of the row.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out IndexStart))
                        {
                            buchung.SortNumber = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region BELEGART
                        // The document type is carried in BU_FREIESFELD12 without further checks.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out IndexStart))
                        {
                            buchung.BU_FREIESFELD12 = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();

                        }
                        #endregion

                        #region KONTO
                        // A row without a ledger account, or a file without that column, produces
                        // no posting.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out IndexStart))
                        {
                            buchung.AltKonto = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();

                            if (String.IsNullOrEmpty(buchung.AltKonto))
                            {
                                str = stream.ReadLine();
                                continue;
                            }


                            double AsDouble;
                            if (Double.TryParse(buchung.AltKonto, out AsDouble))
                            {
                                buchung.AltKonto = AsDouble.ToString();
                            }

                            // Skip accounts are tested with the integer form when the number is
                            // numeric, on the same kontenrahmen_Alt object whose dictSkipkonten
                            // Verdichtungen2 filled.
                            bool Skiplist = false;
                            double DeterminateDouble;
                            if (Double.TryParse(buchung.AltKonto, out DeterminateDouble))
                            {
                                Skiplist = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());

                            }
                            else
                            {
                                Skiplist = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);

                            }

                            if (Skiplist)
                            {



                                // For a skip account, the posting is moved to the person account
                                // from Herkunftsnr and mapped through Ermitteln_Konto. Without a
                                // person number the row is dropped.
                                if (!String.IsNullOrEmpty(Herkunftnr))
                                {
                                    buchung.AltKonto = Herkunftnr;

                                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                    if (buchung.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                        str = stream.ReadLine();
                                        continue;
                                    }


                                }
                                else
                                {
                                    str = stream.ReadLine();
                                    continue;
                                }

                            }
                            else
                            {
                                // Any other ledger account is mapped as it is. A rejected result
                                // goes to the hint list, and the row ends here.
                                buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                                if (buchung.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                    str = stream.ReadLine();
                                    continue;
                                }
                            }

                        }
                        else
                        {
                            str = stream.ReadLine();
                            continue;
                        }
                        #endregion

                        #region BELEGDATUM

                        // The document date is parsed in the machine culture and rewritten with
                        // day and month both padded: '5.3.2023' becomes '05.03.2023'. It is then
                        // checked by BelegdatumsPruefung_ohne_BuchungsdatumTag, and an unparseable
                        // date drops the row.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out IndexStart))
                        {
                            buchung.BELEGDATUM = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();


                            DateTime dateValue;
                            if (DateTime.TryParse(buchung.BELEGDATUM, out dateValue))
                            {

                                string BelegdatumsTag = Convert.ToDateTime(buchung.BELEGDATUM).Day.ToString() + ".";
                                if (BelegdatumsTag.Length == 2)
                                {
                                    BelegdatumsTag = "0" + BelegdatumsTag;
                                }

                                string BelegdatumsMonat = Convert.ToDateTime(buchung.BELEGDATUM).Month.ToString() + ".";
                                if (BelegdatumsMonat.Length == 2)
                                {
                                    BelegdatumsMonat = "0" + BelegdatumsMonat;
                                }

                                string BelegdatumsJahr = Convert.ToDateTime(buchung.BELEGDATUM).Year.ToString();

                                buchung.BELEGDATUM = BelegdatumsTag + BelegdatumsMonat + BelegdatumsJahr;


                                buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                            }
                            else
                            {
                                str = stream.ReadLine();
                                continue;
                            }
                        }
                        #endregion

                        #region BELEGNR
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out IndexStart))
                        {
                            buchung.BELEGNR = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region BELEGNR2

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out IndexStart))
                        {
                            buchung.BELEGNR2 = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                        }

                        buchung.BELEGNR2 = buchung.SortNumber;

                        #endregion

                        #region BERTEXT
                        // Semicolons in the text become '-', so the stored text contains no field
                        // separator.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out IndexStart))
                        {
                            buchung.BUCHUNGSTEXT = source[IndexStart].Replace("\"", "").Replace(";", "-").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region GEGENKONTO
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out IndexStart))
                        {
                            // 'DIVERSE' and an empty field both become '0'. The prefix follows the
                            // counter-account type, and the value is then normalized: creditor
                            // prefix 7 with '20001' gives '720001'.
                            buchung.AltGegenkonto = source[IndexStart].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", "").Replace("“", "").TrimEnd();

                            if (String.IsNullOrEmpty(buchung.AltGegenkonto))
                            {
                                buchung.AltGegenkonto = "0";
                            }

                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (buchung.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    buchung.AltGegenkonto = faktoren.Praefix_Debitor + buchung.AltGegenkonto;
                                }
                                else
                                    if (buchung.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    buchung.AltGegenkonto = faktoren.Praefix_Kreditor + buchung.AltGegenkonto;
                                }
                            }

                            double AsDouble;
                            if (Double.TryParse(buchung.AltGegenkonto, out AsDouble))
                            {
                                buchung.AltGegenkonto = AsDouble.ToString();
                            }

                            // When Ermitteln_Gegenkonto rejects the counter account, the account
                            // fields are overwritten with the counter-account values, so the hint
                            // entry shows the rejected number. The row is then dropped.
                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = "";
                                buchung.KONTO = "";
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                str = stream.ReadLine();
                                continue;
                            }

                        }

                        if (buchung.GEGENKONTO.Equals("1"))
                        {
                            buchung.GEGENKONTO = "1500";
                        }


                        #endregion

                        #region SYSTEMBUCHUNG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out IndexStart))
                        {
                            buchung.BU_FREIESFELD11 = source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd();
                        }
                        #endregion

                        #region Skonto
                        // The separate debit and credit amounts feed BETRAG only when the export
                        // has no Betrag column.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out IndexStart))
                        {
                            buchung.BetragSoll = Convert.ToDouble(source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd(), culture);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out IndexStart))
                        {
                            buchung.BetragHaben = Convert.ToDouble(source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd(), culture);
                        }
                        #endregion

                        #region BETRAG
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out IndexStart))
                        {
                            buchung.BETRAG = Convert.ToDouble(source[IndexStart].Replace("\"", "").Replace("„", "").Replace("“", "").TrimEnd(), culture);
                        }
                        else
                        {
                            // The fallback amount is debit minus credit, rounded to cents: debit 0
                            // and credit 40,50 give -40.5.
                            buchung.BETRAG = Math.Round(buchung.BetragSoll - buchung.BetragHaben, 2);

                        }
                        #endregion

                        #region Skrerkennung
                        // A posting that touches one of the three Neu_Skr_Sv accounts on either
                        // side gets key '7' and also keeps its amount as BetragSaldovortrag. Every
                        // other posting gets key '4'. Both KONTO and GEGENKONTO must be integers,
                        // otherwise the row error dialog appears.
                        if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach
                        || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                            if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb
                            || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                            if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred
                            || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            buchung.BUCHUNGSSL = "7";
                            buchung.BetragSaldovortrag = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BUCHUNGSSL = "4";
                        }
                        #endregion


                        #region BuchSomenummer

                        // The sort number joins the transaction number and the rewritten booking
                        // date: '4711' and '5.03.2023' give '4711_5.03.2023'. One transaction
                        // number booked on two dates therefore yields two keys.
                        buchung.SortNumber = buchung.SortNumber + "_" + buchung.BUCHUNGSDATUMTAG;


                        #endregion

                        buchungen.Add(buchung);

                    }
                    catch (Exception ex)
                    {
                        // OK reads the next line. Any other answer returns at once, so
                        // Buchungen_Einzeln_BSL4 is not called and none of the postings read so
                        // far are handed over.
                        switch (buchung.ErrorResult(ex, zeile))
                        {
                            case System.Windows.Forms.DialogResult.OK:
                                str = stream.ReadLine();
                                continue;
                            default:
                                return;
                        }
                    }


                    str = stream.ReadLine();

                }
                stream.Close();
                stream.Dispose();
            }

            // All accepted postings go to the import object in one call, after the file is closed.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungen, faktoren);

        }
        #endregion

    }
}
