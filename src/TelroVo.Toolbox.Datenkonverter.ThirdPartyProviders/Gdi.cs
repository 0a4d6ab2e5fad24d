/*
 * Turns a tax-audit export of semicolon-separated CSV files plus an index.xml into the converter's
 * client record and import lists. MandantenstammAusWirtschaftsjahr reads the client name and place
 * from the supplier block of index.xml, finds the general-ledger balance-carryforward account in
 * sachkonten.csv, and measures customer and supplier number lengths. DatenEinlesen then finds the
 * selected CSV files and lets DatenfelderErmitteln map every field name in index.xml to its column
 * position. After that, the four readers fill the shared ThirdPartyProvidersImport lists. The
 * readers look up every column through those maps, so DatenfelderErmitteln must run first, and
 * each reader asks the user about every failing row whether to go on or stop.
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
    /// Implements IThirdPartyProvider for one export format. Apart from the read encoding it keeps
    /// no state of its own: every result goes into the Mandantenstamm, Faktoren and
    /// ThirdPartyProvidersImport objects passed in.
    /// </summary>
    class Gdi : IThirdPartyProvider
    {
        /// <summary>
        /// Names the preparation mode, which matches how Verrechnungskonto builds postings: every
        /// row that is not a carryforward gets the clearing account as its counter-account.
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        /// <summary>
        /// Windows code page 1252 is used for every CSV read in this class, both in the analysis in
        /// MandantenstammAusWirtschaftsjahr and in PrepareData in the readers. Changing it changes
        /// how umlauts in names and texts are decoded, including the "saldenvorträge sachkonten"
        /// match.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// The fixed flags below set up the import dialog for this format. General-ledger accounts,
        /// customers, suppliers and postings are offered and preselected. The client master is
        /// always included but cannot be switched off. Asset accounting, open-item lists, balance
        /// lists, documents, cost accounting, tax keys and number prefixes are not offered.
        /// </summary>
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;
        public bool Dokumente_Aufbereiten => false;
        public bool FreieFelder => true;
        public bool skipKonten_Standard => true;
        public bool Praefix_Freischalten => false;
        public bool Praefix_Chk_Ersetzen_Checked => false;
        public bool Praefix_Chk_Voranstellen_Checked => false;
        public bool Praefix_Chk_Ersetzen_Enabled => false;
        public bool Praefix_Chk_Voranstellen_Enabled => false;
        /// <summary>
        /// The prefix values are 0 and the prefix options are disabled above; the person-account
        /// readers below change numbers only through Faktoren.Multiplikator_Personenkonten.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 0;
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// Object.ToString returns the namespace-qualified type name here, so callers use
        /// Split('.').Last() to get the short name "Gdi" that goes into Mandantenstamm.Provider and
        /// error messages.
        /// </summary>
        public string NameDerKlasse => this.ToString();

        /// <summary>
        /// Recognizes the format from a list of paths: the result is true only if the list holds
        /// buchung.csv, sachkonten.csv and index.xml by file name, ignoring case. For example
        /// "a\Buchung.CSV", "a\Sachkonten.csv" and "a\index.xml" give true, and kunden.csv and
        /// lieferanten.csv are optional. An empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            var checkBuchung = "buchung.csv";
            var checkSachkonten = "sachkonten.csv";
            var checkindex = "index.xml";
            bool b = false;
            bool sk = false;
            bool ind = false;
            foreach (var s in FremdanbieterInfos)
            {
                // FileInfo only cuts the file name from the path string, so the files need not
                // exist for this check.
                System.IO.FileInfo fi = new System.IO.FileInfo(s);
                if (fi.Name.ToLower().Equals(checkBuchung))
                {
                    b = true;
                }
                if (fi.Name.ToLower().Equals(checkSachkonten))
                {
                    sk = true;
                }
                if (fi.Name.ToLower().Equals(checkindex))
                {
                    ind = true;
                }
            }
            // Each flag is only ever set to true, so the order of the paths and any duplicates
            // make no difference.
            return b && sk && ind;
        }
        /// <summary>
        /// The provider names this class answers to; SetControls compares against this list.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "Gdi" };
        }
        /// <summary>
        /// Returns true when ProviderName equals one of the names from EmbeddedProvider. The
        /// comparison is ordinal and case-sensitive, so "gdi" gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool gefunden = false;
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    gefunden = true;
                    break;
                }
            }
            return gefunden;
        }
        /// <summary>
        /// Builds the client record for one export folder and always returns a list with exactly
        /// one Mandantenstamm. All steps work on the single zeitraum object in this order: optional
        /// manual check, client name and place from index.xml, carryforward account from
        /// sachkonten.csv, customer and supplier number lengths, then the dtb_mandant2.csv lookup.
        /// Every early return sets Mandantennummer to an empty string. Faktoren is not read here.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse ana = new Analyse();
            List<Mandantenstamm> Zeitraeume = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm zeitraum = new Mandantenstamm();

            // For "manuell" the result flag comes from FremdanbieterCheckManuell working on the
            // same object; any other value accepts the folder without a check.
            if (ErkennungArt == "manuell")
            {
                ana.FremdanbieterCheckManuell(ProviderName, PathZeitraum, zeitraum);
            }
            else
            {
                zeitraum.Result = true;
            }

            // A negative check returns early only when the user confirms the ErrorResult dialog
            // with OK. Any other answer skips the reading steps below and goes on to the length
            // flags, the dtb_mandant2.csv lookup and the normal return.
            if (!zeitraum.Result)
            {
                if (ana.ErrorResult(ProviderName).ToString() == "OK")
                {
                    zeitraum.Mandantennummer = string.Empty;
                    Zeitraeume.Add(zeitraum);
                    return Zeitraeume;
                }
            }
            else
            {
                List<string> directoryContentFolder = new List<string>();
                // The search covers all subfolders. The pattern is lower case, but Windows
                // file-name matching ignores case, so Index.XML is found as well.
                directoryContentFolder = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // An export with more than one index.xml below the folder is rejected: the count
                // goes to Error_AnzahlJahre_Result and the record comes back with Result false.
                if (directoryContentFolder.Count > 1)
                {
                    zeitraum.Error_AnzahlJahre_Result(directoryContentFolder.Count, NameDerKlasse.Split('.').Last());
                    directoryContentFolder.Clear();
                    zeitraum.Mandantennummer = string.Empty;
                    zeitraum.Result = false;
                    Zeitraeume.Add(zeitraum);
                    return Zeitraeume;
                }

                try
                {
                    // Because of the check above, this loop processes at most one file; with none,
                    // name and place stay empty.
                    foreach (string fileFound in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        fi = new FileInfo(fileFound);

                        List<string> dataSupplier = new List<string>();
                        XmlDocument xmlDoc = new XmlDocument();
                        // A null XmlResolver stops XmlDocument from fetching external DTDs or
                        // entities that the file references.
                        xmlDoc.XmlResolver = null;
                        xmlDoc.Load(fi.FullName);
                        // DataSupplier elements are processed in document order; when there are
                        // several, the values of the last one stay in zeitraum.
                        XmlNodeList nodeList1 = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int k = 0; k < nodeList1.Count; k++)
                        {
                            // Removing "/" turns closing tags into opening tags, so each tag name
                            // becomes a plain separator. It also deletes any slash inside the
                            // texts.
                            dataSupplier.Add(nodeList1[k].InnerXml.Replace("/", ""));
                        }

                        for (int x = 0; x < dataSupplier.Count; x++)
                        {
                            string[] stringSeparators = new[] { "<Name>", "<Location>", "<Comment>" };
                            string[] result;
                            // Worked example: "<Name>A &amp; B</Name><Location>12345
                            // Town</Location><Comment>x</Comment>" becomes "<Name>A &amp;
                            // B<Name><Location>12345 Town<Location><Comment>x<Comment>". That
                            // splits into "", "A &amp; B", "", "12345 Town", "", "x", "", so index
                            // 1 is the Name text and index 3 the Location text.
                            result = dataSupplier[x].Split(stringSeparators, StringSplitOptions.None);

                            // InnerXml keeps entity escapes, so an ampersand arrives as "&amp;"
                            // and is written as the word "und"; the name also serves as the short
                            // name.
                            zeitraum.Name1 = result[1].Replace("&amp;", "und");
                            zeitraum.Kurzbezeichnung = zeitraum.Name1;

                            // The Location text is split at spaces: the first token becomes Plz
                            // and the second Ort. "12345 Town" gives Plz "12345" and Ort "Town",
                            // and any further words of a place name are dropped. A Location
                            // without a space makes Kommentar[1] throw, and the catch below then
                            // shows the message.
                            string[] Kommentar = result[3].Split(' ');
                            zeitraum.Plz = Kommentar[0];
                            zeitraum.Ort = Kommentar[1];

                            // Stores the folder that holds index.xml as the original data path,
                            // together with the short provider name.
                            zeitraum.PathOriginalFibu = fi.DirectoryName;
                            zeitraum.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception e)
                {
                    // Read errors are only shown; processing goes on with the fields set so far.
                    MessageBox.Show(e.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }

                /// SKR
                try
                {
                    // Finds the general-ledger balance-carryforward account in sachkonten.csv;
                    // every other chart parameter goes to SkrParameter as an empty string. Any
                    // exception, such as a line with fewer than two columns, silently abandons the
                    // whole block, and SkrParameter is then not called.
                    List<string> listAllFiles = new List<string>();
                    List<string> lines = new List<string>();

                    string Skr = string.Empty;
                    string Skr_VA = string.Empty;
                    string Skr_RA = string.Empty;
                    string Skr_SV = string.Empty;
                    string Skr_SV_Sachkonten = string.Empty;
                    string Skr_SV_Debitoren = string.Empty;
                    string Skr_SV_Kreditoren = string.Empty;

                    listAllFiles = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (listAllFiles.Count > 0)
                    {
                        // Only the first sachkonten.csv found is read.
                        lines = File.ReadAllLines(listAllFiles[0],encoding).ToList();

                        for (int i = 0; i < lines.Count; i++)
                        {
                            // The second column is compared without quotes and in lower case, so
                            // "Saldenvorträge Sachkonten (Vortrag)" also matches; the first hit
                            // ends the search.
                            if (lines[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                            {
                                // Quotes and every capital "S" are removed from the first column,
                                // and the Int64 round trip drops leading zeros: "\"S09000\""
                                // becomes "09000" and then "9000". Any other non-digit left over
                                // throws and ends the block before SkrParameter.
                                Skr_SV_Sachkonten = lines[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Skr_SV_Sachkonten = Convert.ToString(Convert.ToInt64(Skr_SV_Sachkonten));
                                break;
                            }
                        }
                        // This is also called when no carryforward line was found;
                        // Skr_SV_Sachkonten is then an empty string.
                        zeitraum.SkrParameter(zeitraum, Skr, Skr_VA, Skr_RA, Skr_SV, Skr_SV_Debitoren, Skr_SV_Sachkonten, Skr_SV_Kreditoren);
                    }
                    listAllFiles.Clear();
                    lines.Clear();
                }
                catch (Exception)
                {
                }



                try
                {
                    // Collects the lengths of customer and supplier numbers for Personen_Laengen:
                    // customer lengths go to zählerD, supplier lengths to zählerP, and both to
                    // zählerGesamt.
                    List<string> findFolder = new List<string>();
                    List<string> listPForAnalyse = new List<string>();
                    List<int> zählerP = new List<int>();
                    List<int> zählerD = new List<int>();
                    List<int> zählerGesamt = new List<int>();

                    findFolder = Directory.EnumerateFiles(PathZeitraum, "kunden.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (findFolder.Count > 0)
                    {
                        listPForAnalyse = File.ReadAllLines(findFolder[0],encoding).ToList();

                        // Skip(1) drops the header row. The number is always taken from the first
                        // column, whatever its header says.
                        foreach (var item in listPForAnalyse.Skip(1))
                        {
                            string value = item.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double d;
                            // Numeric values are parsed and printed again to drop leading zeros,
                            // so "010001" counts as length 5. Text values keep their raw length,
                            // and an empty cell counts as 0.
                            if (double.TryParse(value, out d))
                            {
                                value = d.ToString();
                            }

                            zählerD.Add(value.Length);
                            zählerGesamt.Add(value.Length);
                        }
                    }
                    findFolder.Clear();
                    listPForAnalyse.Clear();

                    // Same measurement for suppliers. Without lieferanten.csv only customer
                    // lengths reach Personen_Laengen; without either file all lists stay empty.
                    findFolder = Directory.EnumerateFiles(PathZeitraum, "lieferanten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (findFolder.Count > 0)
                    {
                        listPForAnalyse = File.ReadAllLines(findFolder[0],encoding).ToList();

                        foreach (var item in listPForAnalyse.Skip(1))
                        {
                            string value = item.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double d;
                            if (double.TryParse(value, out d))
                            {
                                value = d.ToString();
                            }

                            zählerP.Add(value.Length);
                            zählerGesamt.Add(value.Length);
                        }
                    }

                    zeitraum.Personen_Laengen(zeitraum, zählerD, zählerP, zählerGesamt);
                    // Personen_Laengen can reject the folder through Result, and the method then
                    // returns at once.
                    if (!zeitraum.Result)
                    {
                        zeitraum.Mandantennummer = string.Empty;
                        Zeitraeume.Add(zeitraum);
                        return Zeitraeume;
                    }

                    zählerD.Clear();
                    zählerP.Clear();
                    zählerGesamt.Clear();
                    findFolder.Clear();
                    listPForAnalyse.Clear();
                }
                catch (Exception)
                {
                }
            }

            // Lengths found by the steps above are marked as derived ("ermittelt"); an empty
            // length leaves its mode unchanged.
            if (!string.IsNullOrEmpty(zeitraum.LaengeSachkonten))
            {
                zeitraum.Art_Laenge_Sachkonten = "ermittelt";
            }
            if (!string.IsNullOrEmpty(zeitraum.LaengePersonenkonten))
            {
                zeitraum.Art_Laenge_Personenkonten = "ermittelt";
            }

            List<string> findfolder4 = new List<string>();
            // dtb_mandant2.csv is looked up last, after all analysis steps. This also happens
            // after a failed manual check that was not confirmed with OK.
            findfolder4 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (findfolder4.Count > 0)
            {
                zeitraum.MandantenstammGespeichert(zeitraum, findfolder4);
            }

            Zeitraeume.Add(zeitraum);
            return Zeitraeume;
        }

        /// <summary>
        /// Runs the actual import. It picks the CSV files for the sections checked in faktoren and
        /// builds the column maps from index.xml. It then reads general-ledger accounts, customers,
        /// suppliers and postings, in that order, into thirdPartyProvidersImport. kontenrahmen_Neu
        /// is not used by this class.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            string path_Sachkonten = string.Empty;
            string path_Debitoren = string.Empty;
            string path_Kreditoren = string.Empty;
            string path_Buchungen = string.Empty;

            // Scans every CSV file below Path_Import. If a name occurs in several folders, the
            // last path found is kept. An unchecked section leaves its path empty, so its reader
            // is not called.
            foreach (var files in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories).ToList())
            {
                fi = new FileInfo(files);
                string fiUP = fi.Name.ToLower();
                if (fiUP.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Sachkonten = fi.FullName;
                    }
                }
                else if (fiUP.Equals("kunden.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Debitoren = fi.FullName;
                    }
                }
                else if (fiUP.Equals("lieferanten.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Kreditoren = fi.FullName;
                    }
                }
                else if (fiUP.Equals("buchung.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fi.FullName;
                    }
                }
            }

            // This must run before the readers, because they find every column through the maps
            // built there; it also sets faktoren.GdpduVersion.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(path_Sachkonten))
            {
                Sachkonten(path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Debitoren))
            {
                Debitoren(path_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Kreditoren))
            {
                Kreditoren(path_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Buchungen))
            {
                Verrechnungskonto(path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

      
        /// <summary>
        /// Rebuilds the four column maps from the index.xml in the same folder as the first
        /// buchung.csv found. For each Table whose URL contains a known file name, it numbers the
        /// children of VariableLength in document order and maps each Name text to that number.
        /// That number is the field's index in a split CSV row. Errors while loading or walking the
        /// index are shown in a message box and leave the maps partly filled.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The maps are replaced rather than cleared, so a second import never mixes in columns
            // from an earlier export.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            var dateiIndex = "index.xml";
            List<string> directoryContentFolder = new List<string>();

            // Without any buchung.csv no map is filled, and GdpduVersion ends up "alt".
            directoryContentFolder = Directory.EnumerateFiles(faktoren.Path_Import, "buchung.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if (directoryContentFolder.Count > 0)
            {
                // DirectoryInfo is built on the file path, so its Parent is the folder that holds
                // buchung.csv; index.xml is looked for only there.
                System.IO.DirectoryInfo dir = new DirectoryInfo(directoryContentFolder.First());
                dir = dir.Parent;

                if (File.Exists(Path.Combine(dir.FullName, dateiIndex)))
                {
                    XmlDocument doc = new XmlDocument();
                    doc.XmlResolver = null;
                    try
                    {
                        doc.Load(Path.Combine(dir.FullName, dateiIndex));
                        // Visits Table elements anywhere below any Media element, so several media
                        // sections in one index are all read.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL test is a substring match on the lower-cased text, so both
                            // "Buchung.CSV" and "daten/buchung.csv" select this table. A Table
                            // without a URL element throws here, which ends the whole loop through
                            // the outer catch and its message.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // i is the column position. It only advances for children that
                                    // have a Name element, because the continue below skips the
                                    // increment: children A, B without Name, and C give A=0 and
                                    // C=1.
                                    int i = 0;
                                    foreach (XmlNode row in xmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = row.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }
                                        // A repeated field name keeps its first position while i
                                        // still advances, so the fields after it keep their own
                                        // column numbers.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, i);
                                        }
                                        i =i + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A table without VariableLength makes the foreach throw on
                                    // null. The table is then skipped without a message, including
                                    // the remaining URL checks for that node.
                                    continue;
                                }
                            }

                            // Same mapping for the customer file; Debitoren needs the field
                            // "Kundennr" in this map.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kunden.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode row in xmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = row.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld, i);
                                        }
                                        i = i + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // Supplier columns; Kreditoren needs the field "Liefernr".
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("lieferanten.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode row in xmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = row.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld, i);
                                        }
                                        i = i + 1;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            // General-ledger columns; Sachkonten needs "Kontonr". Errors in this
                            // block are ignored instead of moving on to the next table, which has
                            // the same effect because this is the last check for the node.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv"))
                            {
                                var xmlNode = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int i = 0;
                                    foreach (XmlNode row in xmlNode.ChildNodes)
                                    {

                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = row.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {

                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld, i);
                                        }
                                        i = i + 1;
                                    }
                                }
                                catch (Exception)
                                {}
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Shown when loading or walking the index fails; the maps keep whatever
                        // was added before the error.
                        MessageBox.Show(e.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    // With no index.xml next to buchung.csv, all four maps stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                directoryContentFolder.Clear();
            }

            // The version depends only on whether the posting columns include LeistDatum: with it
            // "neu", without it "alt", and an empty map counts as "alt".
            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("LeistDatum"))//Leistungsdatum
            {
                faktoren.GdpduVersion = "alt";
            }
            else
            {
                faktoren.GdpduVersion = "neu";
            }
        }
        /// <summary>
        /// Reads kunden.csv into ListeStammDebitoren. For each data row it converts the old
        /// customer number through the old chart, optionally multiplies it and checks it against
        /// the new customer range. It then copies name, address and VAT ID from the columns mapped
        /// in Dict_Debitoren. Rejected numbers go to the shared static hint list. A declined error
        /// dialog stops the method at once and leaves the list unsorted.
        /// </summary>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData yields each line already split at ";", so a mapped index picks the cell
            // directly; quote characters are stripped field by field below.
            var datalines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zeile = 0;
            // Skip(1) drops the header row; zeile counts data rows from 1 and is passed to
            // ErrorResult.
            foreach (var splittedLine in datalines.Skip(1))
            {
                zeile = zeile + 1;
                Personenkonto debitor = new Personenkonto();

                try
                {
                    // Master records are dated to the start of the fiscal year and carry the new
                    // client number.
                    debitor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    debitor.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //KONTO
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kundennr", out int value))
                    {
                        // A number that parses as numeric loses its leading zeros, so
                        // "\"0010001\"" becomes "10001"; text numbers are kept as they are.
                        debitor.AltKonto = splittedLine[value].Replace("\"", "");
                        double d;
                        if (double.TryParse(debitor.AltKonto, out d))
                        {
                            debitor.AltKonto = d.ToString();
                        }
                        // Konverter_Konto_Personenkonten maps the old number into the new
                        // numbering, depending on KrWechselAktiv; the result must parse as a
                        // number for the row to continue.
                        debitor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(debitor.AltKonto, faktoren.KrWechselAktiv);
                        double db;
                        if (!double.TryParse(debitor.KONTO, out db))
                        {
                            // Without a chart change, a non-numeric result is recorded as rejected
                            // in Liste_Hinweis_Konten_Personenkonten. With a chart change, the row
                            // is dropped without a note.
                            if (!faktoren.KrWechselAktiv)
                            {
                                debitor.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debitor);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        // With a multiplier of 10, number 10001 becomes 100010; a multiplier of 1
                        // or less leaves the number unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            debitor.KONTO = Convert.ToString(Convert.ToInt64(debitor.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Both range limits are included: with a range of 10000 to 69999, 100010
                        // lies outside and opens the dialog.
                        if (Convert.ToInt64(debitor.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(debitor.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // OK records the account in the hint list and moves on to the next
                            // row. Any other answer ends the customer import at once and leaves
                            // the customers read so far unsorted.
                            if (debitor.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(debitor);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    else
                    {
                        // Without a customer number column every row is skipped, so the list stays
                        // empty.
                        continue;
                    }

                    // Name1 fills both short name and description, and an empty value becomes the
                    // placeholder "automatische Anlage"; without a Name1 column both stay unset.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name1", out value))
                    {
                        debitor.KURZBEZ = splittedLine[value].Replace("\"", "");
                        if (string.IsNullOrEmpty(debitor.KURZBEZ))
                        {
                            debitor.KURZBEZ = "automatische Anlage";
                        }
                        debitor.BEZEICHNUNG = debitor.KURZBEZ;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out value))
                    {
                        debitor.BEZEICHNUNG2 = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out value))
                    {
                        debitor.STRASSE = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out value))
                    {
                        // Every "DE" in the text is replaced, so "DE" becomes "D". The ISO field
                        // keeps the original value only when it is exactly two characters, such as
                        // "DE" or "AT".
                        debitor.LAND = splittedLine[value].Replace("\"", "").Replace("DE", "D");
                        if (splittedLine[value].Replace("\"", "").Length == 2)
                        {
                            debitor.LandIsoCode = splittedLine[value].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Plz", out value))
                    {
                        debitor.PLZ = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out value))
                    {
                        debitor.ORT = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UstIdNr", out value))
                    {
                        debitor.USTID = splittedLine[value].Replace("\"", "");
                    }


                    // Only rows that passed the number checks reach the list. A mapped index
                    // beyond the row's cell count throws and leads to the error dialog.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(debitor);
                }
                catch (Exception e)
                {
                    // ErrorResult shows the exception and the row number. OK skips the row; any
                    // other answer stops the import as described above.
                    if (debitor.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }

            }

            datalines.Clear();
            // The numeric sort runs only when the loop finished; every KONTO in the list passed
            // the numeric test above.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Same flow as Debitoren, applied to lieferanten.csv and filling ListeStammKreditoren. The
        /// number column is "Liefernr" and the range runs from Neu_Skr_Von_Kreditoren to
        /// Neu_Skr_Bis_Kreditoren. Rejected supplier numbers share the hint list with customers.
        /// </summary>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var datalines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zeile = 0;
            foreach (var splittedLine in datalines.Skip(1))
            {
                zeile = zeile + 1;
                Personenkonto kreditor = new Personenkonto();
                try
                {
                    kreditor.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    kreditor.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //KONTO
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Liefernr", out int value))
                    {
                        // Leading zeros are removed before conversion, as for customers.
                        kreditor.AltKonto = splittedLine[value].Replace("\"", "");
                        double d;
                        if (double.TryParse(kreditor.AltKonto, out d))
                        {
                            kreditor.AltKonto = d.ToString();
                        }
                        kreditor.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(kreditor.AltKonto, faktoren.KrWechselAktiv);
                        double db;
                        if (!double.TryParse(kreditor.KONTO, out db))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                kreditor.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditor);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            kreditor.KONTO = Convert.ToString(Convert.ToInt64(kreditor.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Out-of-range supplier numbers open Error_Multiplizieren("Kreditoren"); a
                        // declined dialog ends the supplier import without sorting.
                        if (Convert.ToInt64(kreditor.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(kreditor.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (kreditor.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kreditor);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name1", out value))
                    {
                        kreditor.KURZBEZ = splittedLine[value].Replace("\"", "");
                        if (string.IsNullOrEmpty(kreditor.KURZBEZ))
                        {
                            kreditor.KURZBEZ = "automatische Anlage";
                        }
                        kreditor.BEZEICHNUNG = kreditor.KURZBEZ;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out value))
                    {
                        kreditor.BEZEICHNUNG2 = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out value))
                    {
                        kreditor.STRASSE = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out value))
                    {
                        // "DE" is shortened and the two-letter ISO code kept, as for customers.
                        kreditor.LAND = splittedLine[value].Replace("\"", "").Replace("DE", "D");
                        if (splittedLine[value].Replace("\"", "").Length == 2)
                        {
                            kreditor.LandIsoCode = splittedLine[value].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Plz", out value))
                    {
                        kreditor.PLZ = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out value))
                    {
                        kreditor.ORT = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UstIdNr", out value))
                    {
                        kreditor.USTID = splittedLine[value].Replace("\"", "");
                    }

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kreditor);
                }
                catch (Exception e)
                {
                    if (kreditor.ErrorResult(e, zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            datalines.Clear();
            // Sorts the collected suppliers by numeric account; a declined dialog returns before
            // this point.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Reads sachkonten.csv into ListeStammSachkonten and ListeStammUnterkonten. Each row's
        /// "Kontonr" is converted through the old chart. If the converted number still contains a
        /// point or comma, the number is split into a main account and a sub-account, and the
        /// sub-account takes the description. Numeric accounts are then extended by
        /// Sachkonto_Nummern_Erweitern before being added.
        /// </summary>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var datalines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int zeile = 0;
            // Unlike the person-account readers there is no Skip(1), so the header row goes
            // through the same checks as the data rows.
            foreach (var splittedLine in datalines)
            {
                zeile = zeile + 1;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    //KONTO
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonr", out int value))
                    {
                        sachkonto.AltKonto = splittedLine[value].Replace("\"", "");
                        double d;
                        if (double.TryParse(sachkonto.AltKonto, out d))
                        {
                            sachkonto.AltKonto = d.ToString();
                        }

                        // A non-numeric converted number drops the row in both branches; unlike
                        // person accounts, nothing goes to a hint list.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        double db;
                        if (!double.TryParse(sachkonto.KONTO, out db))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                continue;

                            }
                            else
                            {
                                continue;
                            }
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out value))
                    {
                        sachkonto.KURZBEZ = splittedLine[value].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;

                        //Dekodierung
                        string[] split = new string[0];
                        // The split only happens when a Bezeichnung column exists. A point is
                        // checked before a comma, so only one of them is ever used as separator.
                        if (sachkonto.KONTO.Contains('.'))
                        {
                            split = sachkonto.KONTO.Split('.');
                        }
                        else if (sachkonto.KONTO.Contains(','))
                        {
                            split = sachkonto.KONTO.Split(',');
                        }

                        // Example: KONTO "1200.01" with description "Bank X" becomes KONTO "1200".
                        // UnterkontoSachkontoErmitteln receives the client number, the fiscal-year
                        // start, "01", "Bank X" and "1200", and the main account keeps empty
                        // descriptions. A non-numeric client number throws here and leads to the
                        // error dialog.
                        if (split.Length > 1)
                        {
                            sachkonto.KONTO = split[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split[1], sachkonto.BEZEICHNUNG, split[0]);

                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }
                    }

                    double x;
                    // The number extension runs only for a numeric KONTO; after a split this is
                    // the main part.
                    if (double.TryParse(sachkonto.KONTO, out x))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }

                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    // This method never writes SATZARTUKTO, so whether a row's Unterkonto is kept
                    // depends only on the value held by that object.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception e)
                {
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

            datalines.Clear();
            // Both lists are sorted by numeric account once the loop ends; a declined error dialog
            // returns before this point.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Reads buchung.csv into ListeBuchung. Each row keeps its new account, with either the
        /// clearing account as counter-account and BUCHUNGSSL "4", or a matching carryforward
        /// account and BUCHUNGSSL "7". Rows are dropped for skipped or rejected accounts, opening
        /// entries, zero amounts, and an account equal to its chosen counter-account. The
        /// counter-account as read goes to BU_FREIESFELD1 and its converted form to BU_FREIESFELD2.
        /// </summary>
        private void Verrechnungskonto(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var datalines = Faktoren.PrepareData(path, new string[] { ";" }, encoding);


            int zeile = 0;
            // There is no Skip(1) here; the header row is recognized later by its Kontonr cell.
            foreach (var splittedLine in datalines)
            {
                zeile = zeile + 1;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string belegart = string.Empty;
                int value = 0;

                try
                {
                    //Mandant
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Datensatz and Belegart are optional. Without a Belegart column belegart
                    // stays empty, so no row is treated as an opening entry.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datensatz", out
                        value))
                    {
                        buchung.Buchungssatznummer = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegart", out
                       value))
                    {
                        belegart = splittedLine[value].Replace("\"", "");
                    }

                    //KONTO
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonr", out
                        value))
                    {
                        buchung.AltKonto = splittedLine[value].Replace("\"", "");
                        // Recognizes the header row by the cell text "kontonr" in any case.
                        if (buchung.AltKonto.ToLower().Equals("kontonr"))
                        {
                            continue;
                        }
                        double d;
                        if (double.TryParse(buchung.AltKonto, out d))
                        {
                            buchung.AltKonto = d.ToString();
                        }

                        // SkipKonto_Check receives numeric accounts as whole numbers. "4711" stays
                        // "4711", and a fractional value is rounded by Convert.ToInt64 to the
                        // nearest even number on a tie, so 1200.5 gives "1200" and 1201.5 gives
                        // "1202". Text accounts are checked unchanged, and a true result drops the
                        // row.
                        bool skip = false;
                        var testDoubl = 0.0;
                        if (double.TryParse(buchung.AltKonto, out testDoubl))
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());
                        }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (skip)
                        {
                            continue;
                        }

                        // Ermitteln_Konto works out the new account from faktoren and the old
                        // chart and also receives the row's Unterkonto; a rejected account is
                        // flagged through Abgelehnt and the row is dropped.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // Without a Kontonr column every posting row is skipped.
                        continue;
                    }

                    #region Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out
                         value))
                    {
                        buchung.AltGegenkonto = splittedLine[value].Replace("\"", "").Replace("x", string.Empty); //x für das SKonto wegfiltern
                        // BU_FREIESFELD1 keeps the counter-account as read, after quote and "x"
                        // removal but before the default below, so an empty cell stays empty
                        // there.
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            // An empty counter-account is replaced by the clearing account before
                            // conversion, so BU_FREIESFELD2 then holds the converted clearing
                            // account.
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        double d;
                        if (double.TryParse(buchung.AltGegenkonto, out d))
                        {
                            buchung.AltGegenkonto = d.ToString();
                        }

                        // The converted counter-account is stored only in a free field; GEGENKONTO
                        // itself is chosen further down, from the carryforward accounts or the
                        // clearing account.
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    // When the account equals the counter-account, rows with Belegart "o" in any
                    // case are opening entries and are dropped; all others are moved onto the
                    // clearing account.
                    if (buchung.KONTO.Equals(buchung.BU_FREIESFELD2))
                    {
                        if (belegart.ToLower().Equals("o"))
                        {
                            //Eröffnungsbuchung
                            continue;
                        }
                        else
                        {
                            buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                    }
                    #endregion Gegenkonto

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out
                        value))
                    {
                        if (!string.IsNullOrEmpty(splittedLine[value].Replace("\"", "")))
                        {
                            buchung.BetragSoll = Convert.ToDouble(splittedLine[value].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out
                        value))
                    {
                        if (!string.IsNullOrEmpty(splittedLine[value].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(splittedLine[value].Replace("\"", ""));
                        }
                    }

                    // Debit wins over credit, and credit is negated: Soll "" with Haben "250"
                    // gives BETRAG -250, while Soll "100" with Haben "100" gives 100.
                    if (buchung.BetragSoll != 0)
                    {
                        buchung.BETRAG = buchung.BetragSoll;
                    }
                    else if (buchung.BetragHaben != 0)
                    {
                        buchung.BETRAG = buchung.BetragHaben * -1;
                    }

                    // Rows whose resulting amount is zero are not imported.
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnr", out
                        value))
                    {
                        buchung.BELEGNR = splittedLine[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datum", out
                        value))
                    {
                        buchung.BELEGDATUM = splittedLine[value].Replace("\"", "");
                        // The document date is parsed by Convert.ToDateTime in the current
                        // culture, and an unparsable date throws into the error dialog. The check
                        // against the posting day runs before this method sets BUCHUNGSDATUMTAG
                        // from the period below.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out
                       value))
                    {
                        buchung.BUCHUNGSTEXT = splittedLine[value].Replace("\"", "").Replace(";", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Saldenperiode", out
                        value))
                    {
                        buchung.WjMonat = Convert.ToInt32(splittedLine[value].Replace("\"", ""));
                        //wenn 0, dann auf 1 setzen. Bei 0 entstehen Fehler. In GDPdU ist 0 und 1 das gleiche, nur in der XML ist 0 nicht definiert.
                        if (buchung.WjMonat == 0)
                        { buchung.WjMonat = 1; }
                        // The posting day comes from BuchungsMonat for the fiscal period, and year
                        // and month are read back from its short date string in the same culture.
                        // Without a Saldenperiode column these fields stay unset.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstIdNr", out
                        value))
                    {
                        buchung.BUCH_USTID = splittedLine[value].Replace("\"", "");
                    }

                    // Compares the new account as a number, and the converted counter-account as
                    // text, against the general-ledger, customer and supplier carryforward
                    // accounts, in that order. The first match sets BUCHUNGSSL "7", copies the
                    // amount into BetragSaldovortrag and uses that account as GEGENKONTO. Example:
                    // with Neu_Skr_Sv_Sach 9000, KONTO "1200" and BU_FREIESFELD2 "9000" give
                    // GEGENKONTO "9000"; a text "09000" would not match.
                    if (Convert.ToInt64(Convert.ToDouble(buchung.KONTO)) == faktoren.Neu_Skr_Sv_Sach || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else if (Convert.ToInt64(Convert.ToDouble(buchung.KONTO)) == faktoren.Neu_Skr_Sv_Deb || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Deb.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    }
                    else if (Convert.ToInt64(Convert.ToDouble(buchung.KONTO)) == faktoren.Neu_Skr_Sv_Kred || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Kred.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    }
                    else
                    {
                        // Every other row is booked against the clearing account with BUCHUNGSSL
                        // "4".
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Drops rows booked on their own counter-account. Examples are KONTO "9000"
                    // when 9000 is the general-ledger carryforward account, or a row whose account
                    // already is the clearing account.
                    if (buchung.KONTO.Equals(buchung.GEGENKONTO))
                    {
                        continue;
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    // Same handling as the master-data readers: OK skips the row, and any other
                    // answer ends the posting import while keeping the rows already added.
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
            // The prepared lines are released only when the loop ran to the end; postings stay in
            // file order and are not sorted.
            datalines.Clear();

        }
    }
}
