/*
 * Recognises and imports an export made of an index.xml and semicolon-separated CSV tables: one
 * whose name contains "ssk" (account master) and one whose name contains "bfi" (postings).
 * CanConvert and SetControls let the converter choose this provider.
 * MandantenstammAusWirtschaftsjahr then builds one client record from the index.xml DataSupplier
 * entry, ssk100.csv and dtb_mandant2.csv, and refuses folders that hold more than one index.xml.
 * DatenEinlesen runs the import: it finds both tables, has DatenfelderErmitteln map column names
 * to positions from index.xml, adds the carry-forward accounts to the skip list, and then calls
 * Sachkontenstamm before Buchungen. The column maps and result lists live on the
 * ThirdPartyProvidersImport object, rejected rows go to static hint lists, and the encoding
 * property is used for the CSV files read here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using System.Xml;
using System.Windows.Forms;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most properties return constants that fix which options the converter offers for this
    /// source. Of the settable ones, only encoding is used by the code here.
    /// </summary>
    class Integra : IThirdPartyProvider
    {
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax-key handling are always off for this source.
        /// </summary>
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        /// <summary>
        /// The checkbox flags come in Enabled/Checked pairs. Buchungen, Finanzbuchhaltung, Mandant
        /// and Sachkonten are enabled and checked; Anlagenbuchhaltung, Debitoren, Kreditoren,
        /// OpListen and SaldenListen are disabled and unchecked. This matches DatenEinlesen, which
        /// reads only the account master and the postings.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => false;
        public bool chk_Debitoren_Checked => false;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => false;
        public bool chk_Kreditoren_Checked => false;
        public bool chk_Mandant_Enabled => true;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;
        public bool Dokumente_Aufbereiten => false;
        /// <summary>
        /// True here; Buchungen fills BU_FREIESFELD1 with the old counter account and
        /// BU_FREIESFELD2 with its mapped number.
        /// </summary>
        public bool FreieFelder => true;
        /// <summary>
        /// Defaults to code page 1252. It is used for ssk100.csv in
        /// MandantenstammAusWirtschaftsjahr and for both PrepareData_LF calls, so setting another
        /// encoding changes how their text fields are decoded.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
        public bool skipKonten_Standard => true;
        /// <summary>
        /// Prefix handling is switched off: no prefix checkbox is enabled or checked, and both
        /// prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;
        /// <summary>
        /// The class is not partial and does not override ToString, so this returns the full type
        /// name, e.g. TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Integra. Callers take
        /// Split('.').Last() of it to get "Integra".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Returns true only when the names include at least one containing "bfi", one containing
        /// "ssk" and one that is exactly index.xml, all compared in lower case. Only FileInfo.Name
        /// is tested, never the folder path, and an empty sequence returns false. One name may
        /// satisfy both substring tests, so "bfi_ssk.csv" together with index.xml is accepted.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string Search_bfi = "bfi";
            string Search_ssk = "ssk";
            string Search_IndexXml = "index.xml";

            Boolean bfi = false;
            Boolean ssk = false;
            Boolean indexxml = false;

            foreach (var fremdanbieterDatei in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(fremdanbieterDatei);

                if (fi.Name.ToLower().Contains(Search_bfi))
                    bfi = true;

                if (fi.Name.ToLower().Contains(Search_ssk))
                    ssk = true;

                // Equals rather than Contains, so a name such as old_index.xml does not count.
                if (fi.Name.ToLower().Equals(Search_IndexXml))
                    indexxml = true;

            }

            // The non-short-circuit & gives the same result as && here: all three flags must be
            // set.
            return (bfi & ssk & indexxml);
        }

        /// <summary>
        /// A single-entry list; SetControls compares the requested provider name against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> liste = new List<string>();
            liste.Add("Integra");
            return liste;
        }

        /// <summary>
        /// True only when ProviderName equals an entry of EmbeddedProvider under ordinal,
        /// case-sensitive string comparison, so "integra" gives false.
        /// </summary>
        public bool SetControls(String ProviderName)
        {
            bool zeigeControl = false;
            List<String> liste = new List<string>();
            liste = EmbeddedProvider();
            foreach(var provider in liste)
            {
                if(provider == ProviderName)
                {
                    zeigeControl = true;
                    break;
                }
            }
            return zeigeControl;
        }

        /// <summary>
        /// Builds the client record for one fiscal-year folder, and every path returns a list with
        /// exactly one Mandantenstamm. With ErkennungArt "manuell", FremdanbieterCheckManuell
        /// decides Result; otherwise Result is set true. On success the name and place come from
        /// index.xml, the receivables and payables accounts from ssk100.csv, and further data from
        /// dtb_mandant2.csv.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var listeMandant = new List<Mandantenstamm>();
            Analyse analyse = new Analyse();
            Mandantenstamm mandant = new Mandantenstamm();


            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            else
                mandant.Result = true;

            // When the check failed and ErrorResult reports "OK", the record is returned at once
            // with an empty Mandantennummer. For any other ErrorResult value, execution skips the
            // Result block below and still returns the record at the end.
            if (!mandant.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandant.Mandantennummer = "";
                    listeMandant.Add(mandant);

                    return listeMandant;
                }
            }

            if (mandant.Result)
            {
                /*Mehr als ein Jahr Auswählen*/
                var files = new List<string>();
                // Counts every index.xml below the folder, subfolders included; the count is
                // reported as a number of years, and only one is allowed.
                files = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // With two or more files, the count goes to Error_AnzahlJahre_Result together with
                // the short class name, and the record is returned with Result false and an empty
                // number.
                if (files.Count > 1)
                {
                    /*ErrorResult*/
                    mandant.Error_AnzahlJahre_Result(files.Count, NameDerKlasse.Split('.').Last()).ToString();

                    files.Clear();

                    mandant.Mandantennummer = "";
                    mandant.Result = false;
                    listeMandant.Add(mandant);

                    return listeMandant;
                }


                #region Mandanten an neuer Methode anpassen
                // A fresh Faktoren replaces the parameter inside this method, so the caller's
                // object is not changed here.
                faktoren = new Faktoren();
                
                ThirdPartyProvidersImport provider = new ThirdPartyProvidersImport();

                faktoren.Path_Import = PathZeitraum;
                #region Index auslesen und den Wirtschatjahren korrekt zuordnen

                // At this point at most one index.xml exists, so the loop runs once, or not at all
                // when none was found, in which case the name fields stay unset.
                foreach (string item in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                {
                    FileInfo finfo = new FileInfo(item);
                    string wj = finfo.Directory.Name;

                    var listeMandantenName = new List<string>();
                    var doc = new XmlDocument();
                    doc.Load(finfo.FullName);

                    // Each DataSupplier element's inner XML is taken as text with every "/"
                    // removed. This turns closing tags into opening ones; a "/" inside the
                    // supplier's own text is lost as well.
                    XmlNodeList allable = doc.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int i = 0; i < allable.Count; i++)
                    {
                        listeMandantenName.Add(allable[i].InnerXml.Replace("/", ""));
                    }

                    for (int i = 0; i < listeMandantenName.Count; i++)
                    {
                        // Splitting on the three tag strings puts the name at index 1 and the
                        // location at index 3. For example, "<Name>A &amp;
                        // B</Name><Location>Ort</Location>" becomes "<Name>A &amp;
                        // B<Name><Location>Ort<Location>" and splits into "", "A &amp; B", "",
                        // "Ort", "". Fewer parts throw IndexOutOfRangeException, which propagates
                        // out of this method.
                        var result = listeMandantenName[i].Split(new[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                        // InnerXml keeps "&" escaped as "&amp;", and that sequence is written out
                        // as "und".
                        var mandantenName = result[1].Replace("&amp;", "und");
                        var ortName = result[3];

                        // Every supplier entry writes into the same record, so when there are
                        // several DataSupplier elements the last one's values remain.
                        mandant.Name1 = mandantenName;
                        mandant.Kurzbezeichnung = mandantenName;
                        mandant.Ort = ortName;
                        mandant.PathOriginalFibu = finfo.DirectoryName;

                        mandant.Provider = NameDerKlasse.Split('.').Last();
                        mandant.Result = true;
                    }


                }

                #endregion

                #region dtb_mandant auslesen
                // Any exception in this block is swallowed, such as a line with fewer than three
                // ';' fields or a non-numeric account. An account found before the failure keeps
                // its value, the other stays empty, and SkrParameter is then not called.
                try
                {
                    #region Sachkonento anhand der Provider Datei ermitteln

                    var resultSsk = new List<string>();
                    var liste = new List<string>();
                    string sachkonto = string.Empty;
                    string debitoren = string.Empty;
                    string kreditoren = string.Empty;
                    string vorsteuer = string.Empty;
                    string umsatzsteuer = string.Empty;
                    string vorsteuer5 = string.Empty;
                    string vorsteuer16 = string.Empty;

                    // Only the first ssk100.csv found anywhere below the folder is read.
                    resultSsk = Directory.EnumerateFiles(PathZeitraum, "ssk100.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (resultSsk.Count > 0)
                    {
                        liste = File.ReadAllLines(resultSsk[0], encoding).ToList();

                        // Finds the first line whose third field, without quotes and ignoring
                        // case, is "forderungen inland", and takes its first field as the
                        // receivables account. Convert.ToInt64 drops leading zeros, so a field
                        // 01400 becomes "1400".
                        for (var j = 0; j < liste.Count; j++)
                        {
                            var textForderungenInland = liste[j].Split(';').ElementAt(2).Replace("\"", string.Empty);

                            if (textForderungenInland.ToLower().Equals("forderungen inland"))
                            {
                                debitoren = liste[j].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                debitoren = Convert.ToString(Convert.ToInt64(debitoren));

                                break;
                            }
                        }

                        // The same search for "verbindlichkeiten inland" gives the payables
                        // account; without a match, kreditoren stays empty.
                        for (int j = 0; j < liste.Count; j++)
                        {
                            var textVerbindlichkeitenInland = liste[j].Split(';').ElementAt(2).Replace("\"", string.Empty);

                            if (textVerbindlichkeitenInland.ToLower().Equals("verbindlichkeiten inland"))
                            {
                                kreditoren = liste[j].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                kreditoren = Convert.ToString(Convert.ToInt64(kreditoren));

                                break;
                            }
                        }

                        /*Parameter werden aus der Provider Datei eingelesen.*/
                        mandant.SkrParameter(mandant, sachkonto, debitoren, vorsteuer, umsatzsteuer, vorsteuer5, vorsteuer16, kreditoren);

                        // When LaengeSachkonten is set, personal accounts get one digit more, e.g.
                        // "6" becomes "7". A non-numeric length throws and ends in the catch
                        // below.
                        if (!string.IsNullOrEmpty(mandant.LaengeSachkonten))
                        {
                            mandant.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandant.LaengeSachkonten) + 1);
                            mandant.Art_Laenge_Sachkonten = "ermittelt";
                            mandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }
                    }

                    resultSsk.Clear();
                    liste.Clear();

                    #endregion
                }
                catch (Exception)
                { }

                List<string> resultMandant = new List<string>();
                // This search matches the file name exactly, without ToLower, and hands every
                // dtb_mandant2.csv found to MandantenstammGespeichert.
                resultMandant = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                if (resultMandant.Count > 0)
                {
                    mandant.MandantenstammGespeichert(mandant, resultMandant);
                }
                    
                

                #endregion
                #endregion
            }

            // Reached on success and also when the check failed with a non-"OK" ErrorResult; in
            // both cases the single record is returned.
            listeMandant.Add(mandant);

            return listeMandant;
        }

        /// <summary>
        /// Finds the ssk and bfi CSV files, builds the column maps, registers the carry-forward
        /// accounts to skip, then reads the account master before the postings. Results go into the
        /// lists of thirdPartyProvidersImport and into the static hint lists; nothing is returned.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;

            string pathSachkonten = string.Empty;
            string pathBuchungen = string.Empty;

            // Every .csv below Path_Import is checked, and when several names match, the one
            // enumerated last wins. A name containing both "ssk" and "bfi" counts only as account
            // master because of the else-if. A file is kept only when its checkbox in faktoren is
            // set.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                fi = new FileInfo(item);

                string Filename = fi.Name.ToLower();

                if (Filename.Contains("ssk"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        pathSachkonten = fi.FullName;
                    }
                }
                else if (Filename.Contains("bfi"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathBuchungen = fi.FullName;
                    }
                }
            }

            // Must run before the readers: it rebuilds the column-name-to-index maps that
            // Sachkontenstamm and Buchungen use for every field lookup; with both maps empty nothing
            // is read.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (thirdPartyProvidersImport.Dict_Sachkonten.Count == 0 && thirdPartyProvidersImport.Dict_Buchungen.Count == 0)
            {
                return;
            }

            // Scale for the old skip accounts: 10 to the power of (length − 4). For example,
            // length 6 gives 100, so a stored 9000 becomes the key "900000". Lengths outside 4 to
            // 15 leave 0, which turns every product, and so every key, into "0".
            long anzahlStellen = 0;

            if (faktoren.Alt_Skr_Laenge_Sachkonten == 4)
                anzahlStellen = 1;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 5)
                anzahlStellen = 10;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 6)
                anzahlStellen = 100;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 7)
                anzahlStellen = 1000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 8)
                anzahlStellen = 10000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 9)
                anzahlStellen = 100000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 10)
                anzahlStellen = 1000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 11)
                anzahlStellen = 10000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 12)
                anzahlStellen = 100000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 13)
                anzahlStellen = 1000000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 14)
                anzahlStellen = 10000000000;
            else if (faktoren.Alt_Skr_Laenge_Sachkonten == 15)
                anzahlStellen = 100000000000;

            // The seven old carry-forward accounts, both debtor and both creditor entries, and the
            // fixed number 1210 are each added scaled to dictSkipkonten. ContainsKey stops equal
            // keys, including several that scale to the same value, from throwing. Buchungen later
            // asks SkipKonto_Check about each posting account against this dictionary.
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten1 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten2 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten3 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten4 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten5 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten6 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvSachkonten7 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvDebitoren2 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(kontenrahmen_Alt.AltSvKreditoren2 * anzahlStellen), 0);
            }
            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Convert.ToString(1210 * anzahlStellen)))
            {
                kontenrahmen_Alt.dictSkipkonten.Add(Convert.ToString(1210 * anzahlStellen), 0);
            }

            // Account master first, then postings; each runs only when its file was found and
            // selected.
            if (!string.IsNullOrEmpty(pathSachkonten))
            {
                Sachkontenstamm(pathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(pathBuchungen))
            {
                Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }


        /// <summary>
        /// Replaces both column maps on the import object with new empty dictionaries, then fills
        /// them from the first index.xml found under Path_Import. For each Table under Media whose
        /// URL starts with "ssk" or "bfi", the Name of each child of VariableLength is mapped to
        /// its position. With no index.xml both maps stay empty, which makes DatenEinlesen stop.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            string FilenameIndex = "index.xml";
            var AktuellesWj = new List<string>();
            AktuellesWj = Directory.EnumerateFiles(faktoren.Path_Import, FilenameIndex.ToLower(), SearchOption.AllDirectories).ToList();

            if (AktuellesWj.Count > 0)
            {
                // DirectoryInfo is built on the index.xml file path itself, so FullName is that
                // file's path and File.Exists tests the file.
                DirectoryInfo dirn = new DirectoryInfo(AktuellesWj.First());
                if (File.Exists(Path.Combine(new string[] { dirn.FullName })))
                {
                    var doc = new XmlDocument();

                    try
                    {
                        doc.Load(Path.Combine(new string[] { dirn.FullName }));

                        // The XPath "//Media//Table" finds Table elements at any depth below any
                        // Media element. A Table without a URL child throws
                        // NullReferenceException, which the outer catch turns into the abort
                        // message.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if (
                                    (node.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("ssk")//Ermittlung DatenfeldNamen  ssk
                                )
                            {
                                #region einlesen Datenfelder aus der index.xml
                                var childNode = node.SelectSingleNode("VariableLength");

                                //Einlesen Datenfelder SSK
                                try
                                {
                                    // d is the zero-based column index. A child without a Name
                                    // throws on InnerText and is skipped before d advances, so it
                                    // takes no column position.
                                    int d = 0;
                                    foreach (XmlNode n in childNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        { continue; }

                                        // For a repeated name the first position is kept, but d
                                        // still advances.
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, d);
                                        }
                                        d++;


                                    }
                                }
                                catch (Exception)
                                {
                                    // A missing VariableLength leaves childNode null and the
                                    // foreach throws; this table is skipped and the loop goes on
                                    // to the next one.
                                    continue;
                                }

                                #endregion
                            }
                            // Tested separately rather than as else-if; a URL cannot start with
                            // both prefixes, so each table feeds at most one map.
                            if (
                                    (node.SelectSingleNode("URL").InnerText ?? "").ToLower().StartsWith("bfi")//Ermittlung DatenfeldNamen  bfi
                                )
                            {
                                #region einlesen Datenfelder aus der index.xml
                                var childNode = node.SelectSingleNode("VariableLength");

                                //Einlesen Datenfelder BFI
                                try
                                {
                                    // Same indexing as for ssk. A further bfi table adds only
                                    // names not yet present, with positions counted from its own
                                    // first child.
                                    int d = 0;
                                    foreach (XmlNode n in childNode.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = n.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        { continue; }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, d);
                                        }
                                        d++;
                                    }
                                }
                                catch (Exception)
                                {
                                }

                                #endregion
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Both field maps are cleared, so DatenEinlesen stops without reading any
                        // rows.
                        thirdPartyProvidersImport.Dict_Sachkonten.Clear();
                        thirdPartyProvidersImport.Dict_Buchungen.Clear();
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                          "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                          "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Shown when the found path is no longer a file; both maps then stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                AktuellesWj.Clear();
            }
        }
        /// <summary>
        /// Reads the ssk table row by row after skipping the header line, and adds each usable
        /// account to ListeStammSachkonten. count is the 1-based data row number passed to
        /// ErrorResult. Every field is looked up by name through Dict_Sachkonten, so the positions
        /// from index.xml must match the column order of the file.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var data = Faktoren.PrepareData_LF(path, new[] { ";" }, encoding);

            int count = 0;
            foreach (string[] arg in data.Skip(1))
            {
                var sachkonto = new Sachkonto();
                var unterkonto = new Unterkonto();
                count++;

                #region Sachkonten
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NRKTO", out int i))
                    {
                        // Quotes are removed, and a numeric value is normalised through double,
                        // e.g. "00480" becomes "480".
                        sachkonto.AltKonto = arg[i].Replace("\"", "").ToString();

                        double s;
                        if (double.TryParse(sachkonto.AltKonto, out s))
                        {
                            sachkonto.AltKonto = s.ToString();
                        }

                        // Konverter_Konto_Sachkonten maps the old number to the target chart,
                        // taking into account whether a chart change is active.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric mapped number marks the account as rejected and adds it to
                        // the hint list only without a chart change; with a chart change the row
                        // is dropped silently.
                        if (!double.TryParse(sachkonto.KONTO, out s))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                //Konto nicht in der Konvertierungshilfe vorhanden (kein KR Wechsel)
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }

                        // A mapped number of "0" is dropped.
                        if (sachkonto.KONTO == "0")
                            continue;
                    }
                    else
                    {
                        // Without an NRKTO column, no row can be used.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZ", out i))
                    {
                        sachkonto.KURZBEZ = arg[i].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = arg[i].Replace("\"", "");
                    }

                    // A mapped number containing '.' is split. The part before the dot stays as
                    // the main account; the part after becomes a sub-account through
                    // UnterkontoSachkontoErmitteln together with the description, and the main
                    // account's description is cleared. For example, "4400.1" gives main account
                    // 4400 and sub-account 1.
                    var arrayKontenrahmen = sachkonto.KONTO.Split('.');

                    if (arrayKontenrahmen.Length > 1)
                    {
                        //Hauptkonto
                        sachkonto.KONTO = arrayKontenrahmen[0];
                        //Unterkonto
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, arrayKontenrahmen[1], sachkonto.BEZEICHNUNG, arrayKontenrahmen[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }


                    double res;
                    // A non-numeric main account is rejected under the same rule as above. Numeric
                    // ones are extended by Sachkonto_Nummern_Erweitern before being stored with
                    // type S.
                    if (double.TryParse(sachkonto.KONTO, out res))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            //Konto nicht in der Konvertierungshilfe vorhanden (kein KR Wechsel)
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                        }
                        continue;
                    }

                    sachkonto.TypKonto = "S";

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    #endregion
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failed row: "OK" skips the row, and anything
                    // else ends the method at once, leaving the rows read so far unsorted.
                    if (sachkonto.ErrorResult(ex, count).ToString() == "OK")
                    { continue; }
                    else
                    { return; }
                }
            }

            data.Clear();

            #region Stammdaten nach Kontonummer sortieren
            try
            {
                // Sorted numerically by KONTO. If any KONTO is not a valid Int64, the exception is
                // swallowed and the list keeps its insertion order.
                thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception) { }
            #endregion
        }

        /// <summary>
        /// Reads the bfi table, after its header line, into ListeBuchung. Each row's account,
        /// counter account, period, dates, amount and text are found by column name through
        /// Dict_Buchungen. Rows on skip accounts, with rejected accounts or with a zero amount are
        /// dropped, and the others get a posting key. Exceptions per row go to ErrorResult, which
        /// either skips the row or ends the whole read.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listeBuchung = new List<Buchung>();
            var data = Faktoren.PrepareData_LF(path, new[] { ";" }, encoding);

            int count = 0;
            foreach (string[] arg in data.Skip(1))
            {
                var buchung = new Buchung();
                var unterkonto = new Unterkonto();
                count++;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Konto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOART", out int i))
                    {
                        buchung.TypKonto = arg[i].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out i))
                    {
                        buchung.AltKonto = arg[i].Replace("\"", "");

                        // Account type 1 puts "1" and type 2 puts "7" in front of the number; type
                        // 2 with 4711 gives "74711". Other types leave the number unchanged.
                        // KTOART is read first so the type is known here.
                        if (buchung.TypKonto == "1")
                        {
                            buchung.AltKonto = "1" + buchung.AltKonto;
                        }
                        if (buchung.TypKonto == "2")
                        {
                            buchung.AltKonto = "7" + buchung.AltKonto;
                        }

                        double res;
                        if (double.TryParse(buchung.AltKonto, out res))
                        {
                            buchung.AltKonto = res.ToString();
                        }

                        // Numeric accounts are checked in Int64 form, which matches the keys
                        // DatenEinlesen built from scaled numbers; others are checked as text.
                        bool skipKonto = false;
                        if (double.TryParse(buchung.AltKonto, out res))
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString()); //Ermittelt ob Konto übersprungen werden soll
                        }
                        else
                        {
                            skipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto); //Ermittelt ob Konto übersprungen werden soll
                        }
                        if (skipKonto)
                            continue;



                        // Ermitteln_Konto sets Abgelehnt when the account cannot be mapped, and
                        // such rows go to the static hint list instead of the result.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        // A row is dropped when there is no KONTO column.
                        continue;
                    }
                    #endregion

                    #region Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGKTOART", out i))
                    {
                        buchung.TypGegenkonto = arg[i].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NRGEGKTO", out i))
                    {
                        buchung.AltGegenkonto = arg[i].Replace("\"", "");
                        // "div" in any case is replaced by the target clearing account before the
                        // type prefix is applied. With counter type 1 or 2, that number therefore
                        // also gets "1" or "7" in front.
                        if (buchung.AltGegenkonto.ToLower().Equals("div"))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }


                        if (buchung.TypGegenkonto == "1")
                        {
                            buchung.AltGegenkonto = "1" + buchung.AltGegenkonto;
                        }
                        if (buchung.TypGegenkonto == "2")
                        {
                            buchung.AltGegenkonto = "7" + buchung.AltGegenkonto;
                        }

                        double res;
                        if (double.TryParse(buchung.AltGegenkonto, out res))
                        {
                            buchung.AltGegenkonto = res.ToString();
                        }

                        //*** Freifeld 1 — Umschlüsselung Gegenkonto Soll ***///
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

                        // FREIESFELD1 keeps the normalised old counter account and FREIESFELD2 its
                        // mapped number; the posting-key check below compares FREIESFELD2 against
                        // the carry-forward accounts.
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }
                    #endregion

                    #region Buchungsinformationen
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHNR", out i))
                    {
                        buchung.Buchungssatznummer = arg[i].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NRPERIODE", out i))
                    {
                        // BuchungsMonat turns the period number into a date. The date is written
                        // as a short date string and parsed back to get calendar month and year,
                        // so both conversions use the current culture.
                        buchung.WjMonat = Convert.ToInt32(arg[i].Replace("\"", string.Empty));

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGDAT", out i))
                    {
                        buchung.BELEGDATUM = arg[i].Replace("\"", "");

                        // BELEGDAT must parse as a date; a bad value throws into the row's catch.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEGNR", out i))
                    {
                        buchung.BELEGNR = arg[i].Replace("\"", "");
                    }
                    // SOLLHABEN is read before BETRAG so the sign is known when the amount is set.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLLHABEN", out i))
                    {
                        buchung.BetragVorzeichen = arg[i].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out i))
                    {
                        buchung.BETRAG = Convert.ToDouble(arg[i].Replace("\"", ""));
                        if (buchung.BetragVorzeichen == "2")
                        {
                            buchung.BETRAG = buchung.BETRAG * -1;
                        }

                        if (buchung.BETRAG < 0)
                        {
                            buchung.BetragHaben = buchung.BETRAG;
                        }
                        else
                        {
                            buchung.BetragSoll = buchung.BETRAG;
                        }

                    }

                    // Zero amounts are dropped, but only after every field above has been read.
                    if (buchung.BETRAG == 0)
                        continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out i))
                    {
                        // ';' in the text becomes '-' so that the text carries no field separator.
                        buchung.BUCHUNGSTEXT = arg[i].Replace("\"", "").Replace(";", "-");
                    }
                    #endregion

                    #region Ergänzungen
                    // SortNumber falls back to an empty string when no BUCHNR column was found.
                    buchung.SortNumber = buchung.Buchungssatznummer ?? string.Empty;

                    // Both sides compare against the target carry-forward accounts (balance,
                    // debtor, creditor); the first match sets posting key 7 and pins GEGENKONTO to
                    // that account, otherwise key 4 books against the clearing account.
                    // Convert.ToInt64 throws on a non-numeric KONTO or mapped counter account
                    // (BU_FREIESFELD2), and the catch below then decides whether to skip the row
                    // or stop.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.BU_FREIESFELD2) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }



                    // Only rows that passed every check above reach the result list.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    #endregion
                }
                catch (Exception ex)
                {
                    // The same rule as for the account master: "OK" continues with the next row,
                    // and any other answer ends the read, keeping the postings added so far.
                    if (buchung.ErrorResult(ex, count).ToString() == "OK")
                    { continue; }
                    else
                    { return; }
                }
            }

            data.Clear();
        }
    }
}
