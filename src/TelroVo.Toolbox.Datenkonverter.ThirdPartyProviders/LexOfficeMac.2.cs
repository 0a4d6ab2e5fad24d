/*
 * Recognises one specific accounting export and turns it into the converter's data. It checks a
 * set of paths for the journal, chart-of-accounts and index files, builds a client master record
 * (supplier name and address, fiscal year, chart parameters) from index.xml and
 * export_kontenplan.csv, and reads general ledger accounts, debtor and creditor master data and
 * bookings from the CSV exports. CanConvert and SetControls handle recognition,
 * MandantenstammAusWirtschaftsjahr builds the Mandantenstamm, and DatenEinlesen hands each
 * selected CSV to one of four private readers in a fixed order. The readers share the encoding
 * property, the lists on the passed ThirdPartyProvidersImport and the static hint lists on that
 * type, where rejected rows are collected. Row errors go through the row object's ErrorResult,
 * whose answer decides whether a reader skips the row or stops.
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
    /// Provider implementation whose interface properties mostly return constants; only
    /// Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and encoding can be set
    /// from outside.
    /// </summary>
    class LexOfficeMac : IThirdPartyProvider
    {
        /// <summary>
        /// Used when reading export_kontenplan.csv in MandantenstammAusWirtschaftsjahr and for
        /// every PrepareData call in the four readers, so setting it before those calls changes how
        /// all of them decode text.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Fixed identifier string handed out through the interface; nothing in this class reads
        /// it.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax key management are reported as off, and asset accounting as disabled
        /// and unchecked.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        /// <summary>
        /// Bookings, debtors, general ledger, creditors and accounts are reported as both enabled
        /// and checked, matching the four readers called from DatenEinlesen.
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
        /// Mandant is reported as checked but not enabled, while open-item and balance lists are
        /// neither enabled nor checked.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }
        /// <summary>
        /// This property returns true, but the readers decide about document links by
        /// faktoren.Dokumente_Aufbereiten, which is a separate value.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return true; } }
        public bool FreieFelder
        {
            get { return false; }
        }

        /// <summary>
        /// All prefix options are off, and the debtor and creditor prefix values are zero.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// ToString is not overridden in this class, so it yields the full type name;
        /// Split('.').Last() on it, as used below, gives the bare name "LexOfficeMac" for Provider
        /// and for the year-count error.
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }

        /// <summary>
        /// Returns true only when the given paths, taken together, include all three file names
        /// export_journal.csv, export_kontenplan.csv and index.xml. The comparison uses the
        /// lowercased file name alone, so folders are ignored and duplicates do no harm. An empty
        /// sequence returns false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string AN_1 = "export_journal.csv";
            string AN_2 = "export_kontenplan.csv";
            string AN_3 = "index.xml";
            bool file_ok_1 = false;
            bool file_ok_2 = false;
            bool file_ok_3 = false;

            foreach (var file in FremdanbieterInfos)
            {
                // Constructing a FileInfo only parses the path; the file does not have to exist
                // for this name check.
                var tmp = new FileInfo(file);
                if (tmp.Name.ToLower().Equals(AN_1)) { file_ok_1 = true; }
                if (tmp.Name.ToLower().Equals(AN_2)) { file_ok_2 = true; }
                if (tmp.Name.ToLower().Equals(AN_3)) { file_ok_3 = true; }
            }
            return file_ok_1 && file_ok_2 && file_ok_3;
        }

        /// <summary>
        /// Builds a new list with the two names under which this provider is offered; SetControls
        /// compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> provider = new List<string>();
            provider.Add("LexOfficeMac");
            provider.Add("Lexware Office Mac");
            return provider;
        }

        /// <summary>
        /// Returns true when ProviderName equals one of the names from EmbeddedProvider exactly,
        /// case included, through string ==; any other value, including null, returns false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool embedded = false;
            EmbeddedProvider();

            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    embedded = true;
                    break;
                }
            }
            return embedded;
        }

        /// <summary>
        /// Builds one Mandantenstamm for the export under PathZeitraum and returns it in a
        /// one-element list. The steps run in order: an optional manual check, the supplier name
        /// and address from the single index.xml, the fiscal year from the same file, chart
        /// parameters from export_kontenplan.csv, and finally any stored dtb_mandant2.csv.
        /// ProviderName is used only by the check and its error dialog; faktoren is not read here.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> liste = new List<Mandantenstamm>();

            Mandantenstamm checkListe = new Mandantenstamm();
            // Only the exact string "manuell" runs FremdanbieterCheckManuell, which decides
            // checkListe.Result; any other value, null included, counts the export as accepted.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, checkListe);
            }
            else
            {
                checkListe.Result = true;
            }
            // When the check fails and ErrorResult answers "OK", the entry is returned at once
            // with Result false. Any other answer skips the reading block and continues to the
            // dtb_mandant2.csv step, so the failed entry is still returned at the end.
            if (checkListe.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    liste.Add(checkListe);
                    return liste;
                }
            }
            else
            {
                List<string> index_xml_tmp = new List<string>();
                // Searches all subdirectories; the count tells whether the folder covers exactly
                // one period.
                index_xml_tmp = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(),
                                                         SearchOption.AllDirectories).ToList();

                // More than one index.xml means several years lie under PathZeitraum. The count
                // and bare class name go to Error_AnzahlJahre_Result, and the entry is returned
                // with Result false and an empty Mandantennummer, skipping every later step
                // including dtb_mandant2.csv.
                if (index_xml_tmp.Count > 1)
                {
                    string werte = (checkListe.Error_AnzahlJahre_Result(index_xml_tmp.Count,
                                   NameDerKlasse.Split('.').Last())).ToString();
                    index_xml_tmp.Clear();
                    checkListe.Mandantennummer = string.Empty;
                    checkListe.Result = false;
                    liste.Add(checkListe);
                    return liste;
                }
                else
                {
                    List<string> inhaltMandantenpool = new List<string>();
                    List<string> mandanten = new List<string>();
                    // With no index.xml this is null: the loop below finds nothing and
                    // File.Exists(null) returns false, so only the chart-of-accounts step runs.
                    // With one file it is that file's path.
                    string PathStammdaten = index_xml_tmp.FirstOrDefault();

                    try
                    {
                        // Repeats the same search, so at most one file reaches this loop. For it,
                        // the name, address and PathOriginalFibu are filled, and Provider and
                        // Result are set.
                        foreach (var file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                        {
                            var path = new FileInfo(file).DirectoryName;
                            var filename = new FileInfo(file).Name;

                            List<string> liste_1 = new List<string>();

                            XmlDocument xml = new XmlDocument();
                            xml.Load(file);

                            // Every DataSupplier element is handled in document order; with
                            // several, each later one overwrites the name and address fields
                            // written by the one before.
                            XmlNodeList ci = xml.DocumentElement.GetElementsByTagName("DataSupplier");

                            for (int i = 0; i < ci.Count; i++)
                            {
                                // Removing every "/" turns closing tags such as </Name> into
                                // <Name>, so the split below only has to cut at the opening forms;
                                // slashes inside the text itself are removed as well.
                                liste_1.Add(ci[i].InnerXml.Replace("/", ""));
                            }

                            for (int i = 0; i < liste_1.Count; i++)
                            {
                                try
                                {
                                    string match_location = liste_1[i];

                                    // Example: "<Name>A &amp; B</Name><Location>Str 12345
                                    // Ort</Location>" becomes, after slash removal and this split,
                                    // ["", "A &amp; B", "", "Str 12345 Ort", ""]. Index 1 is the
                                    // name and index 3 the location as long as Name is followed
                                    // directly by Location.
                                    string[] location_Arr = match_location.Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);

                                    // "&amp;" becomes "und", and CDATA and bracket remains are
                                    // removed from the name.
                                    checkListe.Name1 = location_Arr[1].Replace("&amp;", "und").Replace("!", string.Empty)
                                                                      .Replace("[CDATA[", string.Empty).Replace("]", string.Empty)
                                                                      .Replace("<", string.Empty).Replace(">", string.Empty).TrimStart().ToString();
                                    // The short name is the same cleaned text as Name1.
                                    checkListe.Kurzbezeichnung = checkListe.Name1;

                                    // The location is split at single spaces, and its first three
                                    // parts become street, postcode and place. "Str 12345 Ort"
                                    // gives Strasse "Str", Plz "12345" and Ort "Ort". A street
                                    // with an inner space moves its second word into Plz. Fewer
                                    // than three parts throws, and the empty catch keeps the
                                    // fields already set in this pass.
                                    var strasse_2 = location_Arr[3].Split(' ');

                                    checkListe.Strasse = strasse_2[0].Replace("!", string.Empty).Replace("[CDATA[", string.Empty).Replace("]", string.Empty)
                                                                     .Replace("<", string.Empty).Replace(">", string.Empty).TrimStart().ToString();
                                    checkListe.Plz = strasse_2[1].Replace("!", string.Empty).Replace("[CDATA[", string.Empty).Replace("]", string.Empty)
                                                                 .Replace("<", string.Empty).Replace(">", string.Empty).TrimStart().ToString();
                                    checkListe.Ort = strasse_2[2].Replace("!", string.Empty).Replace("[CDATA[", string.Empty).Replace("]", string.Empty)
                                                                .Replace("<", string.Empty).Replace(">", string.Empty).TrimStart().ToString();
                                }
                                catch (Exception)
                                {

                                }
                            }
                            // PathOriginalFibu is the folder of index.xml. Result becomes true
                            // even when the inner catch swallowed a parsing failure for every
                            // supplier.
                            checkListe.PathOriginalFibu = path;
                            checkListe.Provider = NameDerKlasse.Split('.').Last();
                            checkListe.Result = true;
                        }
                    }
                    catch (Exception e)
                    {
                        // A load error or a missing document element ends the supplier parsing
                        // with this message; the method then goes on to the fiscal-year step.
                        MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }

                    // Fiscal-year step: index.xml is read twice, once for the sorted URL texts and
                    // once for Media/Table nodes, which are matched to those URLs to find Validity
                    // periods.
                    if (File.Exists(PathStammdaten))
                    {
                        try
                        {
                            List<string> referenceData = new List<string>();
                            var file = new FileInfo(PathStammdaten);
                            checkListe.PathOriginalFibu = file.DirectoryName;

                            XmlDocument xml = new XmlDocument();
                            try
                            {
                                // If this load fails, referenceData stays empty and no period is
                                // found; the second load below would then throw into the outer
                                // catch, which shows the message.
                                xml.Load(file.FullName);
                                XmlNodeList lists = xml.DocumentElement.GetElementsByTagName("URL");

                                for (int i = 0; i <= lists.Count - 1; i++)
                                {
                                    referenceData.Add(lists[i].InnerXml);
                                }

                                // Sorting by text means the period used later belongs to the first
                                // URL in alphabetical order, not to the first Table in the
                                // document.
                                referenceData = referenceData.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {
                            }

                            Zeitraum Zr = new Zeitraum();
                            List<Zeitraum> Zeitraeume = new List<Zeitraum>();

                            XmlDocument document = new XmlDocument();
                            document.Load(PathStammdaten);

                            // "//Media//Table" selects Table elements nested at any depth below
                            // any Media element anywhere in the document.
                            XmlNodeList list = document.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                // For each URL in sorted order and each Table whose URL child has
                                // the same text, the first Validity child that has both From and
                                // To becomes one Zeitraum. Children missing either are passed over
                                // by continue, and break stops after the first success. A Table
                                // without a URL child throws, and the empty outer catch ends all
                                // matching, keeping the periods found so far.
                                for (int z = 0; z < referenceData.Count; z++)
                                {
                                    foreach (XmlNode item in list)
                                    {
                                        if ((item.SelectSingleNode("URL").InnerText ?? "") == (referenceData[z] ?? ""))
                                        {
                                            var URL = item.SelectSingleNode("Validity");

                                            if (URL != null)
                                            {
                                                try
                                                {
                                                    foreach (XmlNode node in URL.ChildNodes)
                                                    {
                                                        Zr = new Zeitraum();
                                                        Zr.Datei = referenceData[z];
                                                        try
                                                        {
                                                            Zr.Anfang = node.SelectSingleNode("From").InnerText;
                                                            Zr.Ende = node.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception)
                                                        { continue; }
                                                        Zeitraeume.Add(Zr);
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

                            List<string> ZeitraumListe = new List<string>();

                            // Only one period is used: the loop adds the first entry and breaks,
                            // so ZeitraumListe[0] is "From;To" of the first URL that had a
                            // complete period.
                            if (Zeitraeume.Count > 0)
                            {
                                foreach (var item in Zeitraeume)
                                {
                                    ZeitraumListe.Add(item.Anfang + ";" + item.Ende);
                                    break;
                                }

                                string[] KDatum_Arr = ZeitraumListe[0].Split(';');

                                // Under the de-DE culture, the "/" in these patterns stands for
                                // that culture's date separator ".", so a value like "01.01.2023"
                                // matches "dd/MM/yyyy".
                                string[] formats = {"dd/MM/yyyy", "M/d/yyyy h:mm tt",
                                                        "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                                        "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                                                        "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                                        "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};
                                DateTime dateValue;

                                // A successful match only picks this branch; the fields are cut
                                // from the text and not taken from dateValue. Day, month and year
                                // come from positions 0, 3 and 6, so "01.01.2023" gives "01", "01"
                                // and "2023", and WjBeginn keeps the text as it is.
                                if (DateTime.TryParseExact(KDatum_Arr[0], formats, new System.Globalization.CultureInfo("de-DE"),
                                                          System.Globalization.DateTimeStyles.None, out dateValue))
                                {
                                    checkListe.WjBeginn = KDatum_Arr[0];
                                    checkListe.WjBeginnTag = KDatum_Arr[0].Substring(0, 2);
                                    checkListe.WjBeginnMonat = KDatum_Arr[0].Substring(3, 2);
                                    checkListe.WjBeginnJahr = KDatum_Arr[0].Substring(6, 4);
                                    checkListe.Jahr = checkListe.WjBeginnJahr;

                                    // Only the begin value was tested; the end value is cut at the
                                    // same positions without a check of its own.
                                    checkListe.WjEnde = KDatum_Arr[1];
                                    checkListe.WjEndeTag = KDatum_Arr[1].Substring(0, 2);
                                    checkListe.WjEndeMonat = KDatum_Arr[1].Substring(3, 2);
                                    checkListe.WjEndeJahr = KDatum_Arr[1].Substring(6, 4);
                                }
                                else
                                {
                                    // Otherwise the value is read as yyyyMMdd: "20230101" gives
                                    // Tag "01" (position 6), Monat "01" (position 4) and Jahr
                                    // "2023" (position 0), and WjBeginn is rebuilt as
                                    // "01.01.2023". A shorter value throws into the catch below.
                                    checkListe.WjBeginnTag = KDatum_Arr[0].Substring(6, 2);
                                    checkListe.WjBeginnMonat = KDatum_Arr[0].Substring(4, 2);
                                    checkListe.WjBeginnJahr = KDatum_Arr[0].Substring(0, 4);
                                    checkListe.Jahr = checkListe.WjBeginnJahr;
                                    checkListe.WjBeginn = checkListe.WjBeginnTag + "." + checkListe.WjBeginnMonat + "." + checkListe.WjBeginnJahr;

                                    checkListe.WjEndeTag = KDatum_Arr[1].Substring(6, 2);
                                    checkListe.WjEndeMonat = KDatum_Arr[1].Substring(4, 2);
                                    checkListe.WjEndeJahr = KDatum_Arr[1].Substring(0, 4);
                                    checkListe.WjEnde = checkListe.WjEndeTag + "." + checkListe.WjEndeMonat + "." + checkListe.WjEndeJahr;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any failure in the fiscal-year step ends up here; the entry keeps
                            // whatever was set before the failure.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }

                    // Chart-of-accounts step: the first export_kontenplan.csv found below
                    // PathZeitraum is read line by line with the configured encoding.
                    try
                    {
                        List<string> vorhanden_Mandantenstamm = new List<string>();
                        List<string> KontenrahmenStelleineins = new List<string>();
                        vorhanden_Mandantenstamm = Directory.EnumerateFiles(PathZeitraum, "export_kontenplan.csv".ToLower(),
                                                                            SearchOption.AllDirectories).ToList();

                        if (vorhanden_Mandantenstamm.Count > 0)
                        {
                            // t_1 is the index of the name column and t_2 the index of the number
                            // column in each semicolon-separated line.
                            int t_1 = 1;
                            int t_2 = 0;

                            string SkrKonto_Bank = string.Empty;
                            string SkrKonto_Ford = string.Empty;
                            string SkrKonto_Trans = string.Empty;
                            string SkrKonto_Kasse = string.Empty;
                            string SkrKonto_EDV = string.Empty;
                            string SkrKonto_SV = string.Empty;
                            string SkrKonto_UV = string.Empty;

                            KontenrahmenStelleineins = File.ReadAllLines(vorhanden_Mandantenstamm[0], encoding).ToList();

                            // Seven scans follow. Each takes the first line whose name, with
                            // quotes removed and lowercased, starts with a fixed prefix. The
                            // number is stripped of quotes and passed through Int64, so "01200"
                            // becomes "1200". No match leaves the value empty. A line with fewer
                            // than two fields, or a non-numeric number on a matching line, throws
                            // into the empty catch below, which skips the remaining scans and
                            // SkrParameter.
                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    SkrKonto_Bank = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_Bank = Convert.ToString(Convert.ToInt64(SkrKonto_Bank));
                                    break;
                                }
                            }

                            // Because this is a prefix match, the first name in file order that
                            // begins with these words wins.
                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                                {
                                    SkrKonto_Ford = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_Ford = Convert.ToString(Convert.ToInt64(SkrKonto_Ford));
                                    break;
                                }
                            }

                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("transit"))
                                {
                                    SkrKonto_Trans = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_Trans = Convert.ToString(Convert.ToInt64(SkrKonto_Trans));
                                    break;
                                }
                            }

                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    SkrKonto_Kasse = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_Kasse = Convert.ToString(Convert.ToInt64(SkrKonto_Kasse));
                                    break;
                                }
                            }

                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                {
                                    SkrKonto_EDV = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_EDV = Convert.ToString(Convert.ToInt64(SkrKonto_EDV));
                                    break;
                                }
                            }

                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                // The longer prefixes here and below require both words, so names
                                // that share only the first word do not match.
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                                {
                                    SkrKonto_SV = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_SV = Convert.ToString(Convert.ToInt64(SkrKonto_SV));
                                    break;
                                }
                            }

                            for (int z = 0; z < KontenrahmenStelleineins.Count; z++)
                            {
                                if (KontenrahmenStelleineins[z].Split(';').ElementAt(t_1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen"))
                                {
                                    SkrKonto_UV = KontenrahmenStelleineins[z].Split(';').ElementAt(t_2).Replace("\"", string.Empty);
                                    SkrKonto_UV = Convert.ToString(Convert.ToInt64(SkrKonto_UV));
                                    break;
                                }
                            }

                            // SkrParameter receives the entry and all seven numbers in this fixed
                            // order; an empty string is passed for each prefix that matched
                            // nothing.
                            checkListe.SkrParameter(checkListe, SkrKonto_Bank, SkrKonto_Ford, SkrKonto_Trans, SkrKonto_Kasse, SkrKonto_EDV, SkrKonto_SV, SkrKonto_UV);

                            // Only when SkrParameter has set a non-empty SKR is the person account
                            // length set to one more than LaengeSachkonten, so "4" gives "5". A
                            // non-numeric LaengeSachkonten throws into the empty catch.
                            if (!string.IsNullOrEmpty(checkListe.SKR))
                            {
                                checkListe.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(checkListe.LaengeSachkonten) + 1);
                                checkListe.Art_Laenge_Sachkonten = "ermittelt";
                                checkListe.Art_Laenge_Personenkonten = "Sachkonten +1";
                            }
                        }
                        vorhanden_Mandantenstamm.Clear();
                        KontenrahmenStelleineins.Clear();
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            // Reached on every path except the two early returns. Stored dtb_mandant2.csv files
            // anywhere below PathZeitraum are passed to MandantenstammGespeichert after the values
            // read from the export have been set.
            var Mandatendateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (Mandatendateien.Count > 0)
            {
                checkListe.MandantenstammGespeichert(checkListe, Mandatendateien);
            }
            liste.Add(checkListe);
            return liste;
        }

        /// <summary>
        /// Import entry point: finds the CSV exports below faktoren.Path_Import and hands each
        /// selected one to its reader, which fills the lists of thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;

            string SachKontenPath = string.Empty;
            string DebitorenPath = string.Empty;
            string KreditorenPath = string.Empty;
            string BuchungenPath = string.Empty;

            // Searches all subdirectories and compares lowercased file names. When the same name
            // occurs in several folders, the file enumerated last is the one used.
            foreach (var item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                file = new FileInfo(item);
                var file_1 = file.Name.ToLower();

                // A path is kept only when the matching Chk_ flag is set, so parts that are not
                // selected are never read.
                if (file_1.Equals("export_kontenplan.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        SachKontenPath = file.FullName;
                    }
                }
                else if (file_1.Equals("export_debitorenstammdaten.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        DebitorenPath = file.FullName;
                    }
                }
                else if (file_1.Equals("export_kreditorenstammdaten.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        KreditorenPath = file.FullName;
                    }
                }
                else if (file_1.Equals("export_journal.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        BuchungenPath = file.FullName;

                        // Belege_Ermitteln runs during the scan, once for each export_journal.csv
                        // found while Chk_Buchungen and Dokumente_Aufbereiten are set, before any
                        // CSV is parsed.
                        if (faktoren.Dokumente_Aufbereiten)
                        {
                            thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                        }
                    }
                }
            }
            // The readers run in this order: general ledger accounts, debtors, creditors, then
            // bookings; each runs only if its file was found and selected.
            if (!string.IsNullOrEmpty(SachKontenPath))
            {
                SachKonten(SachKontenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(DebitorenPath))
            {
                Debitoren(DebitorenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(KreditorenPath))
            {
                Kreditoren(KreditorenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(BuchungenPath))
            {
                Buchungen(BuchungenPath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Reads export_kontenplan.csv into ListeStammSachkonten, plus ListeStammUnterkonten for
        /// sub-accounts. The first row is the header that maps column names to indices, and each
        /// later row can become one Sachkonto.
        /// </summary>
        void SachKonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> spalten = new Dictionary<string, int>();
            // PrepareData splits each line at ";". Quotes are still in the fields and are removed
            // from each value below.
            List<string[]> tabelle = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int k = 0;
            foreach (var itemOut in tabelle)
            {
                // k counts rows including the header, so after its increment k is the 1-based line
                // number of the current row (2 for the first data row); this is what ErrorResult
                // receives.
                if (k == 0)
                {
                    if (spalten.Count == 0)
                    {
                        for (int i = 0; i < itemOut.Length; i++)
                        {
                            // If a column name appears twice, its first index is kept.
                            if (!spalten.ContainsKey(itemOut[i]))
                            {
                                spalten.Add(itemOut[i], i);

                            }
                        }
                    }
                    k = k + 1;
                }
                else
                {
                    Sachkonto Liste = new Sachkonto();
                    k = k + 1;
                    Unterkonto LI1 = new Unterkonto();
                    int konto;

                    try
                    {
                        // The booking date field is set to the fiscal-year start instead of a date
                        // from the file, and MANDANT to the new client number.
                        Liste.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Liste.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // Without a KONTO_NR column every row is skipped.
                        if (spalten.TryGetValue("KONTO_NR", out konto))
                        {
                            Liste.AltKonto = itemOut[konto].Replace("\"", "");
                            double d;
                            // A numeric account number is normalised through double, so "0480"
                            // becomes "480"; non-numeric text is passed on unchanged.
                            if (double.TryParse(Liste.AltKonto, out d))
                            { Liste.AltKonto = d.ToString(); }

                            Liste.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Liste.AltKonto, faktoren.KrWechselAktiv);

                            double konto_1;

                            // A converted account that is not numeric is rejected. Without a chart
                            // change (KrWechselAktiv false), the row is marked Abgelehnt and
                            // collected in the static Liste_Hinweis_Konten_Kontenplan; with a
                            // chart change, it is dropped with no entry.
                            if (!double.TryParse(Liste.KONTO, out konto_1))
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    Liste.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(Liste);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                        }
                        else { continue; }

                        if (spalten.TryGetValue("KONTO_ART", out konto))
                        {
                            Liste.KONTENART = itemOut[konto].Replace("\"", "");
                            // Rows whose KONTO_ART is debitor or kreditor, in any case, are
                            // skipped here. For all other rows the type is cleared. Without a
                            // KONTO_ART column every row is dropped.
                            if (Liste.KONTENART.ToLower().Equals("debitor") || Liste.KONTENART.ToLower().Equals("kreditor"))
                            {
                                continue;
                            }
                            else
                            {
                                Liste.KONTENART = string.Empty;
                            }
                        }
                        else { continue; }
                        // KONTO_BEZ fills both the short and the long description; a missing
                        // column leaves both unset.
                        if (spalten.TryGetValue("KONTO_BEZ", out konto))
                        {
                            Liste.KURZBEZ = itemOut[konto].Replace("\"", "");
                            Liste.BEZEICHNUNG = Liste.KURZBEZ;
                        }
                        // A "." in KONTO marks a sub-account. "1200.1" keeps KONTO "1200" and
                        // builds an Unterkonto with main account "1200", sub number "1" and the
                        // description, which is then cleared on the main account.
                        string[] unterkonto_arr = Liste.KONTO.Split('.');
                        if (unterkonto_arr.Length > 1)
                        {
                            Liste.KONTO = unterkonto_arr[0];
                            LI1.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkonto_arr[1], Liste.BEZEICHNUNG, unterkonto_arr[0]);
                            Liste.KURZBEZ = "";
                            Liste.BEZEICHNUNG = "";
                        }
                        thirdPartyProvidersImport.ListeStammSachkonten.Add(Liste);
                        // The Unterkonto is added only when its SATZARTUKTO is "UK"; the main
                        // account has already been added either way.
                        if (LI1.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(LI1);
                        }
                    }
                    catch (Exception e)
                    {
                        // ErrorResult gets the exception and the line number. "OK" skips the row
                        // and reading goes on; any other answer returns at once, which also skips
                        // the sorting below.
                        if (Liste.ErrorResult(e, k).ToString() == "OK")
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
            // Both shared lists are sorted numerically by KONTO, including any entries they held
            // before this call.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
        }

        /// <summary>
        /// Reads export_debitorenstammdaten.csv into ListeStammDebitoren. The header handling is
        /// the same as in SachKonten, but the column names differ and converted numbers must fall
        /// within the debtor range.
        /// </summary>
        void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> spalten = new Dictionary<string, int>();
            List<string[]> tabelle = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int k = 0;
            foreach (var itemOut in tabelle)
            {
                if (k == 0)
                {
                    if (spalten.Count == 0)
                    {
                        for (int i = 0; i < itemOut.Length; i++)
                        {
                            if (!spalten.ContainsKey(itemOut[i]))
                            {
                                spalten.Add(itemOut[i], i);

                            }
                        }
                    }
                    k = k + 1;
                }
                else
                {
                    Personenkonto Liste = new Personenkonto();
                    k = k + 1;
                    try
                    {
                        Liste.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Liste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        int konto;
                        if (spalten.TryGetValue("KontoNr", out konto))
                        {
                            Liste.AltKonto = itemOut[konto].Replace("\"", "");
                            double d;
                            if (double.TryParse(Liste.AltKonto, out d))
                            { Liste.AltKonto = d.ToString(); }

                            // Conversion uses Konverter_Konto_Personenkonten. A non-numeric result
                            // is handled as in SachKonten, but it goes into the static
                            // Liste_Hinweis_Konten_Personenkonten.
                            Liste.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Liste.AltKonto, faktoren.KrWechselAktiv);

                            double konto_1;

                            if (!double.TryParse(Liste.KONTO, out konto_1))
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    Liste.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Liste);
                                    continue;
                                }
                                else if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                            else
                            {
                                // A multiplier above 1 scales the account, so "10001" with 10
                                // gives "100010". The result must lie between
                                // Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren, both ends
                                // included.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    Liste.KONTO = Convert.ToString(Convert.ToInt64(Liste.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }
                                if (Convert.ToInt64(Liste.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(Liste.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // Outside that range, Error_Multiplizieren("Debitoren") asks
                                    // the user. OK collects the row in the hint list and skips it;
                                    // any other answer returns and stops reading debtors, skipping
                                    // the final sort.
                                    if (Liste.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Liste);
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                            }
                        }
                        else { continue; }

                        // The remaining columns are optional, and each missing one leaves its
                        // field unset.
                        if (spalten.TryGetValue("KontoBezeichnung", out konto))
                        {
                            Liste.KURZBEZ = itemOut[konto].Replace("\"", "");
                            Liste.BEZEICHNUNG = Liste.KURZBEZ;
                        }
                        if (spalten.TryGetValue("Strasse", out konto))
                        {
                            Liste.STRASSE = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("PLZ", out konto))
                        {
                            Liste.PLZ = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("Ort", out konto))
                        {
                            Liste.ORT = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("Land", out konto))
                        {
                            // For LAND, quotes are removed, every "DE" becomes "D" and trailing
                            // whitespace is trimmed. LandIsoCode is set only when the quote-free
                            // value has exactly two characters, with typographic quote marks
                            // removed. "DE" gives LAND "D" and LandIsoCode "DE".
                            Liste.LAND = itemOut[konto].Replace("\"", "").Replace("DE", "D").TrimEnd();
                            if (itemOut[konto].Replace("\"", "").Length == 2)
                            {
                                Liste.LandIsoCode = itemOut[konto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            }
                        }
                        if (spalten.TryGetValue("Ort", out konto))
                        {
                            Liste.ORT = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("UStID", out konto))
                        {
                            Liste.USTID = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("StNr", out konto))
                        {
                            Liste.STEUERNUMMER = itemOut[konto].Replace("\"", "");
                        }
                        // The record goes into the shared list, which is sorted numerically by
                        // KONTO after the loop.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(Liste);
                    }
                    catch (Exception e)
                    {
                        if (Liste.ErrorResult(e, k).ToString() == "OK")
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
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
        }

        /// <summary>
        /// Reads export_kreditorenstammdaten.csv into ListeStammKreditoren, the same way as
        /// Debitoren but with the creditor range and "Kreditoren" in the dialog. Rejected rows go
        /// into the same Liste_Hinweis_Konten_Personenkonten as debtor rows.
        /// </summary>
        void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Dictionary<string, int> spalten = new Dictionary<string, int>();
            List<string[]> tabelle = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int k = 0;
            foreach (var itemOut in tabelle)
            {
                if (k == 0)
                {
                    if (spalten.Count == 0)
                    {
                        for (int i = 0; i < itemOut.Length; i++)
                        {
                            if (!spalten.ContainsKey(itemOut[i]))
                            {
                                spalten.Add(itemOut[i], i);

                            }
                        }
                    }
                    k = k + 1;
                }
                else
                {
                    Personenkonto Liste = new Personenkonto();
                    k = k + 1;
                    try
                    {
                        Liste.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        Liste.MANDANT = faktoren.Mandant_Nummer_Neu;
                        int konto;
                        if (spalten.TryGetValue("KontoNr", out konto))
                        {
                            Liste.AltKonto = itemOut[konto].Replace("\"", "");
                            double d;
                            if (double.TryParse(Liste.AltKonto, out d))
                            { Liste.AltKonto = d.ToString(); }

                            Liste.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Liste.AltKonto, faktoren.KrWechselAktiv);

                            double konto_1;

                            if (!double.TryParse(Liste.KONTO, out konto_1))
                            {
                                if (faktoren.KrWechselAktiv == false)
                                {
                                    Liste.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Liste);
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
                                    // Same scaling as for debtors: with multiplier 10, "70001"
                                    // becomes "700010".
                                    Liste.KONTO = Convert.ToString(Convert.ToInt64(Liste.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }
                                // The range check uses Neu_Skr_Von_Kreditoren and
                                // Neu_Skr_Bis_Kreditoren, both ends included.
                                if (Convert.ToInt64(Liste.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(Liste.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (Liste.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Liste);
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                            }
                        }
                        else { continue; }

                        if (spalten.TryGetValue("KontoBezeichnung", out konto))
                        {
                            Liste.KURZBEZ = itemOut[konto].Replace("\"", "");
                            Liste.BEZEICHNUNG = Liste.KURZBEZ;
                        }
                        if (spalten.TryGetValue("Strasse", out konto))
                        {
                            Liste.STRASSE = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("PLZ", out konto))
                        {
                            Liste.PLZ = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("Ort", out konto))
                        {
                            Liste.ORT = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("Land", out konto))
                        {
                            // Same country rule as for debtors: "DE" gives LAND "D" and
                            // LandIsoCode "DE".
                            Liste.LAND = itemOut[konto].Replace("\"", "").Replace("DE", "D").TrimEnd();
                            if (itemOut[konto].Replace("\"", "").Length == 2)
                            {
                                Liste.LandIsoCode = itemOut[konto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                            }
                        }
                        if (spalten.TryGetValue("Ort", out konto))
                        {
                            Liste.ORT = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("UStID", out konto))
                        {
                            Liste.USTID = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("StNr", out konto))
                        {
                            Liste.STEUERNUMMER = itemOut[konto].Replace("\"", "");
                        }
                        thirdPartyProvidersImport.ListeStammKreditoren.Add(Liste);
                    }
                    catch (Exception e)
                    {
                        if (Liste.ErrorResult(e, k).ToString() == "OK")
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
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(s => Convert.ToInt64(s.KONTO)).ToList();
        }

        /// <summary>
        /// Reads export_journal.csv. Each accepted row becomes one Buchung in ListeBuchung, which
        /// can be followed by one tax booking.
        /// </summary>
        void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> tabelle = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int k = 0;
            Dictionary<string, int> spalten = new Dictionary<string, int>();

            foreach (var itemOut in tabelle)
            {
                if (k == 0)
                {
                    if (spalten.Count == 0)
                    {
                        for (int i = 0; i < itemOut.Length; i++)
                        {
                            if (!spalten.ContainsKey(itemOut[i]))
                            {
                                spalten.Add(itemOut[i], i);

                            }
                        }
                    }
                    k = k + 1;
                }
                else
                {
                    // UK collects sub-account data for Ermitteln_Konto and Ermitteln_Gegenkonto.
                    // The tax account and amount values start empty, so a missing column means no
                    // tax booking.
                    Buchung Liste = new Buchung();
                    Unterkonto UK = new Unterkonto();
                    string Ust_Konto = string.Empty;
                    string Vst_Konto = string.Empty;
                    string Ust_Betrag = string.Empty;
                    string Vst_Betrag = string.Empty;

                    k = k + 1;
                    try
                    {
                        Liste.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int konto;
                        if (spalten.TryGetValue("KONTO_NR", out konto))
                        {
                            Liste.AltKonto = itemOut[konto].Replace("\"", "");
                            double d;
                            if (double.TryParse(Liste.AltKonto, out d))
                            { Liste.AltKonto = d.ToString(); }

                            bool nummernberech_Skippen = false;
                            double test;

                            // SkipKonto_Check gets the number in Int64 form for numeric values,
                            // such as "480", and the raw text otherwise. Accounts it flags are
                            // dropped with no hint entry.
                            if (double.TryParse(Liste.AltKonto, out test))
                            {
                                nummernberech_Skippen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Liste.AltKonto).ToString());
                            }
                            else
                            {

                                nummernberech_Skippen = kontenrahmen_Alt.SkipKonto_Check(Liste.AltKonto);
                            }
                            if (nummernberech_Skippen) { continue; }

                            // Ermitteln_Konto converts the account and can set Abgelehnt; such
                            // rows are collected in the static Liste_Hinweis_Konten_Buchungen and
                            // are not imported.
                            Liste.KONTO = Liste.Ermitteln_Konto(faktoren, kontenrahmen_Alt, UK).ToString();

                            if (Liste.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Liste);
                                continue;
                            }
                        }
                        else { continue; }

                        // GKTO_NR is optional. When the column is missing, GEGENKONTO is left as
                        // it is, and Buchung_Ust later falls back to the clearing account.
                        if (spalten.TryGetValue("GKTO_NR", out konto))
                        {
                            Liste.AltGegenkonto = itemOut[konto].Replace("\"", "");
                            double d;
                            if (double.TryParse(Liste.AltGegenkonto, out d))
                            { Liste.AltGegenkonto = d.ToString(); }

                            Liste.GEGENKONTO = Liste.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, UK).ToString();

                            // Abgelehnt is checked again because Ermitteln_Gegenkonto can also set
                            // it.
                            if (Liste.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Liste);
                                continue;
                            }
                        }
                        if (spalten.TryGetValue("BUCHUNG_ID", out konto))
                        {
                            Liste.Buchungssatznummer = itemOut[konto].Replace("\"", "");
                            Liste.SortNumber = Liste.Buchungssatznummer;
                        }
                        // A BUJA later than the year of Wj_Ende drops the row: with Wj_Ende
                        // "31.12.2023", BUJA "2024" is skipped and "2023" is kept. A non-numeric
                        // BUJA throws into ErrorResult.
                        if (spalten.TryGetValue("BUJA", out konto))
                        {
                            if (Convert.ToInt32(itemOut[konto].Replace("\"", "")) > Convert.ToDateTime(faktoren.Wj_Ende).Year) { continue; }
                        }
                        // BU_DAT is read before BELEG_DAT, so the booking date is already set when
                        // BelegdatumsPruefung_mit_BuchungsdatumTag runs. An unparseable date
                        // leaves the month and year fields unset, but the row is kept.
                        if (spalten.TryGetValue("BU_DAT", out konto))
                        {
                            Liste.BUCHUNGSDATUMTAG = itemOut[konto].Replace("\"", "");
                            DateTime dt;
                            if (DateTime.TryParse(Liste.BUCHUNGSDATUMTAG, out dt))
                            {
                                Liste.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Liste.BUCHUNGSDATUMTAG);
                                Liste.KaldenderJahrMonat = DateTime.Parse(Liste.BUCHUNGSDATUMTAG).Month.ToString();
                                Liste.KaldenderJahrJahr = DateTime.Parse(Liste.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                        }
                        if (spalten.TryGetValue("BELEG_DAT", out konto))
                        {
                            Liste.BELEGDATUM = itemOut[konto].Replace("\"", "");
                            DateTime dt;
                            if (DateTime.TryParse(Liste.BELEGDATUM, out dt))
                            {
                                Liste.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Liste.BELEGDATUM), faktoren);
                            }
                        }
                        if (spalten.TryGetValue("BELEG_NR", out konto))
                        {
                            Liste.BELEGNR = itemOut[konto].Replace("\"", "");
                        }
                        if (spalten.TryGetValue("BU_TEXT", out konto))
                        {
                            Liste.BUCHUNGSTEXT = itemOut[konto].Replace("\"", "");
                        }
                        // An empty SOLL or HABEN cell leaves that amount at its default. A
                        // non-empty cell that is not numeric in the current culture throws into
                        // ErrorResult.
                        if (spalten.TryGetValue("SOLL", out konto) && !string.IsNullOrEmpty(itemOut[konto].Replace("\"", "")))
                        {
                            Liste.BetragSoll = Convert.ToDouble(itemOut[konto].Replace("\"", ""));
                        }
                        if (spalten.TryGetValue("HABEN", out konto) && !string.IsNullOrEmpty(itemOut[konto].Replace("\"", "")))
                        {
                            Liste.BetragHaben = Convert.ToDouble(itemOut[konto].Replace("\"", ""));
                        }

                        // BETRAG is the larger of the two amounts: Soll 0 and Haben 119.5 give
                        // 119.5, and equal amounts take Soll. A row whose BETRAG ends up 0 is
                        // dropped.
                        if (Liste.BetragSoll >= Liste.BetragHaben)
                        {
                            Liste.BETRAG = Liste.BetragSoll;
                        }
                        else
                        {
                            Liste.BETRAG = Liste.BetragHaben;
                        }
                        if (Liste.BETRAG == 0) { continue; }

                        // The tax account is converted with Konverter_Konto_Buchungen, normalised
                        // when numeric, and cut at ".", so "1776.2" becomes "1776"; unlike in
                        // SachKonten, no Unterkonto is built.
                        if (spalten.TryGetValue("UST_KTO", out konto))
                        {
                            Ust_Konto = itemOut[konto].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Ust_Konto))
                            {
                                Ust_Konto = kontenrahmen_Alt.Konverter_Konto_Buchungen(Ust_Konto, faktoren.KrWechselAktiv);
                                double konto_Double;
                                if (double.TryParse(Ust_Konto, out konto_Double))
                                { Ust_Konto = konto_Double.ToString(); }

                                string[] unterkonto_arr = Ust_Konto.Split('.');
                                if (unterkonto_arr.Length > 1)
                                {
                                    Ust_Konto = unterkonto_arr[0];
                                }
                            }
                        }
                        if (spalten.TryGetValue("VOST_KTO", out konto))
                        {
                            Vst_Konto = itemOut[konto].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Vst_Konto))
                            {
                                Vst_Konto = kontenrahmen_Alt.Konverter_Konto_Buchungen(Vst_Konto, faktoren.KrWechselAktiv);
                                double konto_Double;
                                if (double.TryParse(Vst_Konto, out konto_Double))
                                { Vst_Konto = konto_Double.ToString(); }

                                string[] unterkonto_arr = Vst_Konto.Split('.');
                                if (unterkonto_arr.Length > 1)
                                {
                                    Vst_Konto = unterkonto_arr[0];
                                }
                            }
                        }
                        // Tax amounts are normalised through double, so "19,00" under a culture
                        // with a comma decimal separator becomes "19". Non-numeric text throws
                        // into ErrorResult.
                        if (spalten.TryGetValue("UST", out konto))
                        {
                            Ust_Betrag = itemOut[konto].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Ust_Betrag))
                            {
                                Ust_Betrag = Convert.ToString(Convert.ToDouble(Ust_Betrag));
                            }
                        }
                        if (spalten.TryGetValue("VOST", out konto))
                        {
                            Vst_Betrag = itemOut[konto].Replace("\"", "");
                            if (!string.IsNullOrEmpty(Vst_Betrag))
                            {
                                Vst_Betrag = Convert.ToString(Convert.ToDouble(Vst_Betrag));
                            }
                        }
                        // BELEGLINK is set only when faktoren.Dokumente_Aufbereiten is true and
                        // the cell is not empty. Every branch copies the raw text, but only when
                        // Dokumente_Filesystem is 1 with one of the two accepted ZalvoVo values,
                        // or when Dokumente_SBA or the other Dokumente_ flag is 1, tested in that
                        // order. Otherwise only SuchstringBelegLink is kept.
                        if (spalten.TryGetValue("BELEGVERLINKUNG", out konto))
                        {
                            if (faktoren.Dokumente_Aufbereiten)
                            {
                                Liste.SuchstringBelegLink = itemOut[konto].Replace("\"", "");
                                if (!string.IsNullOrEmpty(Liste.SuchstringBelegLink))
                                {
                                    if (faktoren.Dokumente_Filesystem == 1)
                                    {
                                        if (faktoren.ZalvoVo.ToLower() == "addison")
                                        {
                                            Liste.BELEGLINK = Liste.SuchstringBelegLink;
                                        }
                                        else if (faktoren.ZalvoVo.ToLower() == "akte")
                                        {
                                            Liste.BELEGLINK = Liste.SuchstringBelegLink;
                                        }
                                    }
                                    else if (faktoren.Dokumente_SBA == 1)
                                    {
                                        Liste.BELEGLINK = Liste.SuchstringBelegLink;
                                    }
                                    else if (faktoren.Dokumente_Docuware == 1)
                                    {
                                        Liste.BELEGLINK = Liste.SuchstringBelegLink;
                                    }
                                }
                            }
                        }

                        //Salodovortrag
                        if (Convert.ToInt64(Liste.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Liste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            // When KONTO or GEGENKONTO equals one of the three Neu_Skr_Sv_
                            // accounts, tested for Sach, Deb and Kred in that order, BUCHUNGSSL
                            // becomes "7", the amount moves to BetragSaldovortrag and Soll and
                            // Haben are zeroed. All other rows get "4".
                            Liste.BUCHUNGSSL = "7";
                            Liste.BetragSaldovortrag = Liste.BETRAG;
                            Liste.BetragSoll = 0;
                            Liste.BetragHaben = 0;
                        }
                        else if (Convert.ToInt64(Liste.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Liste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            Liste.BUCHUNGSSL = "7";
                            Liste.BetragSaldovortrag = Liste.BETRAG;
                            Liste.BetragSoll = 0;
                            Liste.BetragHaben = 0;
                        }
                        else if (Convert.ToInt64(Liste.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Liste.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            Liste.BUCHUNGSSL = "7";
                            Liste.BetragSaldovortrag = Liste.BETRAG;
                            Liste.BetragSoll = 0;
                            Liste.BetragHaben = 0;
                        }
                        else
                        {
                            Liste.BUCHUNGSSL = "4";
                        }
                        // The main booking is added before its tax booking, so in ListeBuchung it
                        // always comes directly before that entry.
                        thirdPartyProvidersImport.ListeBuchung.Add(Liste);

                        // A row produces at most one tax booking. A non-empty UST account takes
                        // precedence even when its amount is empty; in that case no tax booking is
                        // written and VOST is not looked at.
                        if (!string.IsNullOrEmpty(Ust_Konto))
                        {
                            if (!string.IsNullOrEmpty(Ust_Betrag)) { Buchung_Ust(Ust_Betrag, Ust_Konto, Liste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                        }
                        else if (!string.IsNullOrEmpty(Vst_Konto))
                        {
                            if (!string.IsNullOrEmpty(Vst_Betrag)) { Buchung_Vst(Vst_Betrag, Vst_Konto, Liste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); }
                        }
                    }
                    catch (Exception e)
                    {
                        if (Liste.ErrorResult(e, k).ToString() == "OK")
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
            tabelle.Clear();
        }

        /// <summary>
        /// Output tax booking built from the main booking through the Buchung copy constructor.
        /// KONTO is the tax account and GEGENKONTO is the main booking's counter account, or
        /// Neu_Skr_VerrechnungsKonto when that is empty. The amount is negated, so "19" becomes
        /// -19, and both Alt fields are "0".
        /// </summary>
        void Buchung_Ust(string Ust_Betrag, string Ust_Konto, Buchung buchung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung Liste = new Buchung(buchung);
            Liste.AltKonto = "0";
            Liste.KONTO = Ust_Konto;
            Liste.GEGENKONTO = buchung.GEGENKONTO;
            Liste.BETRAG = Convert.ToDouble(Ust_Betrag) * -1;
            if (string.IsNullOrEmpty(Liste.GEGENKONTO))
            {
                Liste.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            }
            Liste.AltGegenkonto = "0";
            thirdPartyProvidersImport.ListeBuchung.Add(Liste);
        }
        /// <summary>
        /// Input tax booking: KONTO is the tax account and GEGENKONTO the main booking's KONTO, or
        /// the clearing account when that is empty. The amount keeps its sign, so "19" gives 19,
        /// and both Alt fields are "0".
        /// </summary>
        void Buchung_Vst(string Vst_Betrag, string Vst_Konto, Buchung buchung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung Liste = new Buchung(buchung);
            Liste.AltKonto = "0";
            Liste.AltGegenkonto = "0";
            Liste.KONTO = Vst_Konto;
            Liste.GEGENKONTO = buchung.KONTO;
            Liste.BETRAG = Convert.ToDouble(Vst_Betrag);
            if (string.IsNullOrEmpty(Liste.GEGENKONTO))
            {
                Liste.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
            }
            thirdPartyProvidersImport.ListeBuchung.Add(Liste);
        }
    }
}
