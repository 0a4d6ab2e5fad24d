/*
 * Reads an accounting export made of semicolon-separated CSV files plus an index.xml that
 * describes their columns, and turns it into the shared import structures of the conversion tool.
 * CanConvert and SetControls let the host recognise the export. MandantenstammAusWirtschaftsjahr
 * derives client master data, the fiscal year and account-number lengths from the folder layout
 * and the account file, and DatenEinlesen then runs the import. DatenEinlesen collects the file
 * paths, has DatenfelderErmitteln build column-name-to-index maps from index.xml, and every later
 * reader finds its columns only through those maps. Konten must run before Saldenliste and
 * OffenePosten, because it fills Dict_Beschriftungen, which they read for account labels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.Common.Ausgabe;
using System.Xml;
using System.Text.RegularExpressions;
using System.Text;
using System.IO;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Klasse zum Konvertieren der CSV-Exporte der Software Addison in das BSL 4-Format
    /// <date>2019-10-01</date>
    /// </summary>
    public class Addison : IThirdPartyProvider
    {

        /// <summary>
        /// Maps a converted account number to its short label. Konten fills it, and the ContainsKey
        /// guard there keeps the first label seen for each number; Saldenliste and OffenePosten
        /// read it. The field lives on the instance and is never cleared, so labels from an earlier
        /// import on the same object stay in it and can fill labels for accounts that the current
        /// konto.csv does not list.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Constant name of the target format that this provider produces.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        //methoden -> nicht changen
        public bool Automatically { get; set; }
        /// <summary>
        /// Set by the host; nothing in this class reads it.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }
        // alle controls abfragen, damit verwaltung aktiviert/deaktiviert wird
        public bool Controlling_Verwaltung { get { return true; } }
        /// <summary>
        /// The fixed getters from here on answer the host's option queries. Every data area is
        /// offered and preselected, the client-master option is preselected but not enabled, and
        /// prefix, free-field, standard-skip and tax-key handling are off. They return constants,
        /// so no state of this object can change them.
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }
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
        public bool chk_OpListen_Enabled { get { return true; } }
        public bool chk_OpListen_Checked { get { return true; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        public bool Dokumente_Aufbereiten { get { return true; } }
        public bool FreieFelder { get { return false; } }
        public bool skipKonten_Standard { get { return false; } }
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        /// <summary>
        /// Windows code page 1252 is used for every read in this class: ReadAllLines, ReadAllText,
        /// StreamReader and the PrepareData calls. Export files must be in that single-byte
        /// encoding for umlauts in names, texts and the account-name prefixes tested in
        /// MandantenstammAusWirtschaftsjahr to match.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// object.ToString is not overridden here, so this returns the namespace-qualified type
        /// name. Callers keep only the part after the last dot, so
        /// 'TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Addison' becomes 'Addison'. Renaming
        /// the class or moving it to another namespace changes the provider string stored in the
        /// client record.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Decides from a list of file paths whether they form an export this class can read. Only
        /// the file-name part is compared, lower-cased and matched exactly, so 'Buchung.CSV' counts
        /// but 'buchung_alt.csv' does not. The result is true when buchung.csv, konto.csv and
        /// svliste.csv are all present, with or without index.xml, or when both asset files anl.csv
        /// and anlbuch.csv are present; any other combination yields false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string konto = "konto.csv";
            string buchung = "buchung.csv";
            string saldo = "svliste.csv";
            string index = "index.xml";
            string inventar = "anl.csv";
            string bewegung = "anlbuch.csv";

            bool isKonto = false;
            bool isBuchung = false;
            bool isSaldo = false;
            bool isIndex = false;
            bool isInventar = false;
            bool isBewegung = false;

            foreach (string fileInfo in FremdanbieterInfos)
            {
                // The paths need not exist on disk; FileInfo is only used to take the name part.
                // Since the six names all differ, a single path can set at most one flag.
                FileInfo fileinfo = new FileInfo(fileInfo);

                if (fileinfo.Name.ToLower().Equals(buchung))
                    isBuchung = true;
                if (fileinfo.Name.ToLower().Equals(konto))
                    isKonto = true;
                if (fileinfo.Name.ToLower().Equals(saldo))
                    isSaldo = true;
                if (fileinfo.Name.ToLower().Equals(index))
                    isIndex = true;

                if (fileinfo.Name.ToLower().Equals(inventar))
                    isInventar = true;
                if (fileinfo.Name.ToLower().Equals(bewegung))
                    isBewegung = true;
            }
                     
            // Full export with index.xml. The returned expression is always true here, because
            // this branch already required all three flags.
            if (isBuchung & isKonto & isSaldo & isIndex)
            {
                // . GDPdU
                return (isBuchung & isKonto & isSaldo);
            }
            else
            {   //  . Inventar GoBD neu
                // Asset-only export. The three posting flags are forced to true, so the shared
                // return expression accepts a folder that holds only the asset master file and the
                // asset movement file.
                if (isInventar & isBewegung)
                {
                    isBuchung = true;
                    isKonto = true;
                    isSaldo = true;

                    return (isBuchung & isKonto & isSaldo);
                }else
                {
                    // Neither the full set with index.xml nor the asset pair was found. The result
                    // is still true when the three posting files exist without index.xml, and
                    // false otherwise.
                    return (isBuchung & isKonto & isSaldo);
                }
            }
        }

        /// <summary>
        /// Names under which the host may list this provider: a single fixed entry, which
        /// SetControls compares against.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> providerNames = new List<string>();
            providerNames.Add("ADDISON");
            return providerNames;
        }

        /// <summary>
        /// True only when ProviderName equals the embedded name exactly, including case. The loop
        /// stops at the first match.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool foundFile = false;
            List<string> providerNames = EmbeddedProvider();
            foreach (string provider in providerNames)
            {
                if (provider == ProviderName)
                {
                    foundFile = true;
                    break;
                }
            }
            return foundFile;
        }

        /// <summary>
        /// Builds the client master record for the export below PathZeitraum and returns it in a
        /// list. In manual detection mode the Analyse check runs first; in any other mode the check
        /// counts as passed. The method expects exactly one buchung.csv below PathZeitraum, or one
        /// anl.csv when there is none. From that file's location it finds index.xml three levels up
        /// for the client name and column layout, and reads the fiscal year from the name of the
        /// folder that holds the file. It then derives special account numbers and account-number
        /// lengths from konto.csv. The faktoren parameter is not read.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            Analyse analyse = new Analyse();
            List<Mandantenstamm> Liste = new List<Mandantenstamm>();
            FileInfo fileinfo;

            Mandantenstamm mandstamm = new Mandantenstamm();
            // Column map of the posting table, used here only to decide the layout version; it is
            // cleared for the detected file before the index is read.
            Dictionary<string, int> dict_realBuchungen = new Dictionary<string, int>();

            // Only the literal 'manuell' triggers the manual check, which reports its outcome
            // through mandstamm.Result.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandstamm);
            else
                mandstamm.Result = true;
            // When the manual check fails and ErrorResult answers OK, the list gets one record
            // with an empty Mandantennummer. For any other answer nothing is added, and the empty
            // list at the end of the method is returned.
            if (!mandstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandstamm.Mandantennummer = string.Empty;
                    Liste.Add(mandstamm);
                    return Liste;
                }
            }
            else
            {
                List<string> paths = new List<string>();

                // Searches all subdirectories. Finding more than one buchung.csv is reported
                // through Error_AnzahlJahre_Result with the count and this provider's short name,
                // and detection stops there.
                paths = Directory.EnumerateFiles(PathZeitraum, "buchung.csv".ToLower(), SearchOption.AllDirectories).ToList();
                

                if (paths.Count > 1)
                {
                    var resulttext = mandstamm.Error_AnzahlJahre_Result(paths.Count, NameDerKlasse.Split('.').Last());
                    resulttext.ToString();
                    paths.Clear();

                    // The returned record carries Result false and an empty Mandantennummer, which
                    // is how the caller can tell that no single export was found.
                    mandstamm.Mandantennummer = string.Empty;
                    mandstamm.Result = false;
                    Liste.Add(mandstamm);
                    return Liste;
                }
                else
                {
                    // No posting file was found, so the search falls back to the asset master
                    // file. Asset-only exports therefore still get a client record, and the folder
                    // of anl.csv supplies the fiscal year below.
                    if (paths.Count == 0)
                    {
                        paths = Directory.EnumerateFiles(PathZeitraum, "ANL.CSV".ToLower(), SearchOption.AllDirectories).ToList();
                    }

                }

                // When the fallback also finds nothing, all detection is skipped and an empty list
                // is returned. Because Count is exactly one here, the loop body runs once.
                if (paths.Count == 1)
                {
                    foreach (string pfad in paths)
                    {
                        // A fresh record replaces the one used by the manual check, so only the
                        // values set from here on reach the caller.
                        mandstamm = new Mandantenstamm();
                        dict_realBuchungen.Clear();

                        // DirectoryInfo is built on the file path. The first Parent is the folder
                        // holding the file, which is also parsed as the fiscal-year folder below;
                        // the next two Parent calls climb two further levels, where index.xml is
                        // expected. For .../X/Y/0423/buchung.csv the search directory is X.
                        DirectoryInfo directoryInfo = new DirectoryInfo(pfad);
                        directoryInfo = directoryInfo.Parent;
                        directoryInfo = directoryInfo.Parent;
                        directoryInfo = directoryInfo.Parent;
                        string Filepath = string.Empty;
                        // If that directory does not exist, Filepath stays empty.
                        // Directory.EnumerateFiles then throws on the empty path, the catch below
                        // shows the message, and the version check further down fails in the same
                        // way.
                        if (directoryInfo.Exists)
                        {
                            Filepath = directoryInfo.FullName;
                        }
                        // ermitteln Mandantenname im Verzeichnisbaum
                        try
                        {
                            // Only the top level of that directory is searched, so an index.xml
                            // deeper in the tree is not used for the client name.
                            foreach (string filename in Directory.EnumerateFiles(Filepath, "index.xml", SearchOption.TopDirectoryOnly))
                            {
                                fileinfo = new FileInfo(filename);

                                string folder = fileinfo.Directory.Name;

                                List<string> Manddaten = new List<string>();
                                XmlDocument xmlDocument = new XmlDocument();
                                xmlDocument.Load(fileinfo.FullName);
                                // Every DataSupplier element is read as one candidate for client
                                // name, location and comment.
                                XmlNodeList nodeList = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");

                                for (int i = 0; i < nodeList.Count; i++)
                                {
                                    // InnerXml keeps the child tags. Removing every '/' turns each
                                    // closing tag into a copy of its opening tag:
                                    // '<Name>A</Name><Location>B</Location>' becomes
                                    // '<Name>A<Name><Location>B<Location>'. Slashes inside the
                                    // values are removed as well.
                                    Manddaten.Add(nodeList[i].InnerXml.Replace("/", ""));
                                }

                                for (int i = 0; i < Manddaten.Count; i++)
                                {
                                    string[] opt3 = { "<Name>", "<Location>", "<Comment>" };
                                    // Splitting on the three tag markers gives: empty, name,
                                    // empty, location, empty, comment, and so on; that is why
                                    // indexes 1, 3 and 5 are read. This relies on the children
                                    // coming in the order Name, Location, Comment. With fewer
                                    // markers the index access throws, and the catch reports the
                                    // error.
                                    string[] test = Manddaten[i].Split(opt3, StringSplitOptions.None);
                                    // InnerXml returns an ampersand in its escaped form '&amp;';
                                    // that form is replaced by the word 'und' in the client name.
                                    string Name1 = test[1].Replace("&amp;", "und");
                                    string ort = test[3];
                                    string komment = test[5];

                                    // With several DataSupplier elements each one overwrites the
                                    // previous, so the last one wins. Name and short name receive
                                    // the same text, and the comment value is not stored.
                                    mandstamm.Name1 = Name1;
                                    mandstamm.Kurzbezeichnung = Name1;
                                    mandstamm.Ort = ort;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Information only: detection continues, and the record then has no
                            // client name.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        try
                        {
                            // index.xml is loaded a second time to read the column list of the
                            // posting table. That list decides whether postings use the older
                            // single-amount layout or the newer layout with separate amount
                            // columns.
                            foreach (string indexXml in Directory.EnumerateFiles(Filepath, "index.xml", SearchOption.TopDirectoryOnly))
                            {
                                XmlDocument xmlDocument = new XmlDocument();
                                xmlDocument.Load(indexXml);

                                // Selects every Table element below any Media element, at any
                                // depth of the document.
                                XmlNodeList realTables = xmlDocument.DocumentElement.SelectNodes("//Media//Table");

                                foreach (XmlNode table in realTables)
                                {
                                  // Tables are matched by a case-insensitive substring of their
                                  // URL, so a folder prefix in the URL does not affect the match.
                                  if((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                                    {
                                        XmlNode fieldLengthRow = table.SelectSingleNode("VariableLength");

                                        try
                                        {
                                            int columnNumber = 0;
                                            // Column numbers count only children that have a Name
                                            // element. A nameless child is skipped before the
                                            // counter advances, so each number equals the position
                                            // of that named column in a data record. Example: the
                                            // children [Name=A], [no Name], [Name=B] give A=0 and
                                            // B=1.
                                            foreach (XmlNode fieldLengths in fieldLengthRow.ChildNodes)
                                            {
                                                Datenfeld datenfeld = new Datenfeld();
                                                try { datenfeld.Feld = fieldLengths.SelectSingleNode("Name").InnerText; }
                                                catch (Exception) { continue; }
                                                // A repeated column name keeps its first position,
                                                // but the counter still advances for the repeat, so
                                                // the columns after it keep their true positions.
                                                if (!dict_realBuchungen.ContainsKey(datenfeld.Feld))
                                                    dict_realBuchungen.Add(datenfeld.Feld, columnNumber);
                                                columnNumber++;
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                }

                                // The column Betrag_Saldo_Soll_Haben marks the newer layout
                                // ('neu'); without it the layout is 'alt'. When no posting table
                                // matched, the map is empty and the result is also 'alt'.
                                if (!(dict_realBuchungen.ContainsKey("Betrag_Saldo_Soll_Haben")))
                                    mandstamm.GdpduVersion = "alt";
                                else
                                    mandstamm.GdpduVersion = "neu";
                            }
                        }
                        catch (Exception exc)
                        {
                            // An unreadable or malformed index.xml leaves GdpduVersion unset, and
                            // detection carries on with the fiscal-year step.
                            MessageBox.Show(exc.Message, "Mandantenstamm GDPdU Versionsermittlung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                       

                        // If this block fails, for example because the folder name is shorter than
                        // eight characters or holds no digits, the error is shown, the dates stay
                        // unset, and Result, PathOriginalFibu and Provider are not assigned here.
                        try
                        {
                            fileinfo = new FileInfo(pfad);

                            // The folder name is read as four two-digit groups: begin month, begin
                            // year, end month and end year. Both years get the prefix '20'.
                            string folder = fileinfo.Directory.Name;

                            mandstamm.WjBeginnTag = "01";
                            // Example: the folder '04230324' gives the begin day '01', begin month
                            // '04' and begin year '2023', so WjBeginn is '01.04.2023'. The begin
                            // day is always '01', whatever the folder says.
                            mandstamm.WjBeginnMonat = folder.Substring(0, 2);
                            mandstamm.WjBeginnJahr = "20" + folder.Substring(2, 2);
                            // The client year is the begin year, even when the fiscal year ends in
                            // the next calendar year.
                            mandstamm.Jahr = mandstamm.WjBeginnJahr;
                            mandstamm.WjBeginn = mandstamm.WjBeginnTag + "." + mandstamm.WjBeginnMonat + "." + mandstamm.WjBeginnJahr;

                            mandstamm.WjEndeMonat = folder.Substring(4, 2);
                            mandstamm.WjEndeJahr = "20" + folder.Substring(6, 2);
                            // The end day is the last day of the end month, computed from the
                            // parsed year. For '04230324' this gives '31', so WjEnde becomes
                            // '31.03.2024'. For end month '02', February follows the leap-year
                            // rule of that year.
                            mandstamm.WjEndeTag = DateTime.DaysInMonth(Convert.ToInt32(mandstamm.WjEndeJahr), Convert.ToInt32(mandstamm.WjEndeMonat)).ToString();

                            mandstamm.WjEnde = mandstamm.WjEndeTag + "." + mandstamm.WjEndeMonat + "." + mandstamm.WjEndeJahr;

                            // Result becomes true only after every date part has parsed without
                            // error.
                            mandstamm.Result = true;
                            // The folder that holds the detected posting file, or the asset file,
                            // is recorded as the original ledger path.
                            mandstamm.PathOriginalFibu = fileinfo.DirectoryName;
                            mandstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "Hinweis Wirtschaftsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        // Everything from here to the length detection shares one silent catch. A
                        // konto.csv row with fewer than three columns, a matched account number
                        // that is not an integer, or an error in a called helper skips the rest of
                        // this block, including the Result check below. The record is still added
                        // at the end.
                        try
                        {
                            List<string> paths2 = new List<string>();
                            List<string> data = new List<string>();


                            List<int> Laenge = new List<int>();
                            List<int> LaengeK = new List<int>();
                            List<int> LaengeD = new List<int>();

                            // Searches below PathZeitraum, not below the folder found above; only
                            // the first konto.csv found is read.
                            paths2 = Directory.EnumerateFiles(PathZeitraum, "konto.csv".ToLower(), SearchOption.AllDirectories).ToList();

                            if (paths2.Count > 0)
                            {
                                // Column 2 holds the text tested against the prefixes, column 0
                                // the account number, and column 1 the account type, where 's'
                                // (quotes removed, any case) marks the rows searched here.
                                int z1 = 2;
                                int z0 = 0;
                                string bankbestand = string.Empty;
                                string forderungen = string.Empty;
                                string geldtransit = string.Empty;
                                string kasse = string.Empty;
                                string edv = string.Empty;
                                string svortragssach = string.Empty;
                                string svortragsred = string.Empty;

                                // Lines are kept as raw strings and split again on every test in
                                // the loops below.
                                data = System.IO.File.ReadAllLines(paths2[0], encoding).ToList();

                                //Bestände
                                for (int n = 0; n < data.Count; n++)
                                {
                                    // Each of the seven loops takes the first 's' row whose
                                    // column-2 text, lower-cased, starts with its prefix, and then
                                    // stops. A prefix that matches no row leaves its variable
                                    // empty. The operator '&' evaluates both sides, so every line
                                    // tested must have at least three columns.
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        bankbestand = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        // The round trip through Int64 drops leading zeros, so
                                        // '01200' becomes '1200'; a number that is not an integer
                                        // throws into the block's silent catch.
                                        bankbestand = Convert.ToString(Convert.ToInt64(bankbestand));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    // The prefix is compared character by character, including the
                                    // dots, against the lower-cased text.
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                    {
                                        forderungen = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        forderungen = Convert.ToString(Convert.ToInt64(forderungen));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        geldtransit = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        kasse = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        kasse = Convert.ToString(Convert.ToInt64(kasse));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        edv = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        edv = Convert.ToString(Convert.ToInt64(edv));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    // This prefix contains an umlaut, so it only matches when the
                                    // file was decoded with the 1252 encoding set above.
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                    {
                                        svortragssach = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        svortragssach = Convert.ToString(Convert.ToInt64(svortragssach));
                                        break;
                                    }
                                }

                                for (int n = 0; n < data.Count; n++)
                                {
                                    // The number found for this prefix is handed to SkrParameter
                                    // in the last position.
                                    if (data[n].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() == "s" & data[n].Split(';').ElementAt(z1).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        svortragsred = data[n].Split(';').ElementAt(z0).Replace("\"", string.Empty);
                                        svortragsred = Convert.ToString(Convert.ToInt64(svortragsred));
                                        break;
                                    }
                                }

                                // SkrParameter receives the seven numbers in this fixed order,
                                // together with the record it fills. Empty strings stand for
                                // prefixes that matched no row.
                                mandstamm.SkrParameter(mandstamm, bankbestand, forderungen, geldtransit, kasse, edv, svortragssach, svortragsred);
                                // Marks the general-ledger number length as derived from the file.
                                mandstamm.Art_Laenge_Sachkonten = "ermittelt";
                            }

                            // Only rows whose type is not 's' feed the person-account length
                            // statistics. When no konto.csv was found, data is empty, and all
                            // three lists reach Personen_Laengen empty.
                            if (data.Count > 0)
                            {
                                for (int l = 0; l < data.Count; l++)
                                {
                                    if (data[l].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower() != "s")
                                    {
                                        // The number goes through double so that leading zeros do
                                        // not count: '0010001' becomes '10001', length 5. A value
                                        // that does not parse keeps its raw length.
                                        string value = data[l].Split(';').ElementAt(0).Replace("\"", string.Empty);
                                        double d;
                                        if (double.TryParse(value, out d))
                                        {
                                            value = d.ToString();
                                        }

                                        // Type 'k' adds the length to LaengeK, every other non-'s'
                                        // type adds it to LaengeD, and every length also goes into
                                        // Laenge.
                                        if (data[l].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Equals("k"))
                                        {
                                            LaengeK.Add(value.Length);
                                        }
                                        else
                                        {
                                            LaengeD.Add(value.Length);
                                        }

                                        Laenge.Add(value.Length);
                                    }
                                }
                            }

                            // Personen_Laengen derives the person-account lengths from the three
                            // lists and may clear Result. A cleared Result ends detection at once,
                            // with an empty Mandantennummer.
                            mandstamm.Personen_Laengen(mandstamm, LaengeK, LaengeD, Laenge);
                            if (!mandstamm.Result)
                            {
                                mandstamm.Mandantennummer = string.Empty;
                                Liste.Add(mandstamm);
                                return Liste;
                            }
                            // A length was found, so it is flagged as derived from the file.
                            if (!string.IsNullOrEmpty(mandstamm.LaengePersonenkonten))
                            {
                                mandstamm.Art_Laenge_Personenkonten = "ermittelt";
                            }

                            Laenge.Clear();
                            paths2.Clear();
                            data.Clear();
                        }
                        catch { }


                        // A saved client-record file anywhere below PathZeitraum is passed, with
                        // all its matching paths, to MandantenstammGespeichert. This happens after
                        // all detection steps and works on the same record.
                        paths = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        if (paths.Count > 0)
                        {
                            mandstamm.MandantenstammGespeichert(mandstamm, paths);
                        }

                        // The record is added even when earlier blocks failed silently, so the
                        // caller has to check Result and the individual fields.
                        Liste.Add(mandstamm);
                    }
                }
            }

            // Reached with an empty list when no file was found, or when the manual check failed
            // without an OK answer; otherwise the list holds the single record.
            return Liste;
        }

        /// <summary>
        /// Imports the export below faktoren.Path_Import into thirdPartyProvidersImport. It first
        /// maps file names to paths for the areas switched on in faktoren and reads the two asset
        /// files into line lists. It then builds the column maps and calls the readers in a fixed
        /// order: accounts, postings (single postings or postings built from the balance list),
        /// balance list, open items and the five asset passes. kontenrahmen_Neu is not used.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // A new dictionary for each import; Saldenliste stores one end balance per account key
            // in it.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();


            FileInfo fileinfo;
            List<string> ListeInventarStamm = new List<string>();
            List<string> ListeInventarBewegung = new List<string>();

            string path_Konto = string.Empty;
            string path_Buchung = string.Empty;
            string path_Saldo = string.Empty;
            string path_OpListen = string.Empty;

            // Every CSV file at any depth is examined. When a name occurs more than once, the one
            // enumerated last sets the path variable, while asset files found more than once are
            // all appended to the same line list.
            foreach (string data in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fileinfo = new FileInfo(data);
                // Names are lower-cased once, so every comparison below ignores case.
                string name = fileinfo.Name.ToLower();
                if (name.Equals("konto.csv"))
                {
                    // The account file serves general-ledger, customer and supplier accounts
                    // alike, so any of the three switches selects it.
                    if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        path_Konto = fileinfo.FullName;
                    }
                }
                else
                if (name.Equals("buchung.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchung = fileinfo.FullName;
                        // Documents are collected only when document preparation is on and a
                        // 'Dokumente' folder sits next to buchung.csv; Belege_Ermitteln receives
                        // only faktoren.
                        if (faktoren.Dokumente_Aufbereiten)
                        {
                            if (Directory.Exists(Path.Combine(fileinfo.DirectoryName, "Dokumente")))
                            {
                               thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                            }
                        }
                    }
                }
                else
                if (name.Contains("svliste.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        path_Saldo = fileinfo.FullName;
                    }
                }
                else
                if (name.Equals("op.csv"))
                {
                    if (faktoren.Chk_OpListen)
                    {
                        path_OpListen = fileinfo.FullName;
                    }
                }
                else
                if (name.Equals("anlbuch.csv"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        try
                        {
                            string pathData = fileinfo.FullName;
                            string data1 = string.Empty;
                            // Line breaks are normalised in three steps. CRLF pairs are first
                            // replaced by a marker, every remaining lone CR is deleted, and the
                            // marker is turned back into CRLF. A stray CR inside a field therefore
                            // does not split the record, while lone LF characters are kept and
                            // stay inside their record.
                            data1 = System.IO.File.ReadAllText(pathData, encoding).Replace("\r\n", "NewLine");
                            data1 = data1.Replace("\r", string.Empty);
                            data1 = data1.Replace("NewLine", "\r\n");
                            string[] opt2 = { "\r\n" };
                            // Splitting on CRLF gives one element per record. When the file ends
                            // with a line break, the last element is an empty string.
                            string[] sa = data1.Split(opt2, StringSplitOptions.None);
                            // Every split element is kept, including that trailing empty one; the
                            // asset passes stop one element before the end of the list.
                            foreach (string z in sa)
                            {
                                ListeInventarBewegung.Add(z);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A read error is only reported. The import goes on without movement
                            // lines, and AnlagenbuchhaltungBewegungAbgang then finds no disposal
                            // dates.
                            MessageBox.Show(ex.Message, "Hinweis Import Inventarbewegung", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else
                if (name.Equals("anl.csv"))
                {
                    if (faktoren.Chk_Anlagenbuchhaltung)
                    {
                        string pathData = fileinfo.FullName;
                        try
                        {
                            string data1 = string.Empty;
                            // Same normalisation as for the movement file, applied to the asset
                            // master file.
                            data1 = System.IO.File.ReadAllText(pathData, encoding).Replace("\r\n", "NewLine");
                            data1 = data1.Replace("\r", string.Empty);
                            data1 = data1.Replace("NewLine", "\r\n");
                            string[] opt2 = { "\r\n" };
                            string[] sa = data1.Split(opt2, StringSplitOptions.None);
                            foreach (string z in sa)
                            {
                                ListeInventarStamm.Add(z);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A read error leaves the master list empty, so all five asset passes
                            // produce nothing.
                            MessageBox.Show(ex.Message, "Hinweis Import Inventarstamm", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
            }

            // Must run before any reader. The readers find their columns only through the maps
            // built here, and this call also sets faktoren.GdpduVersion, which the posting readers
            // use to pick the amount columns.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(path_Konto))
            {
                // Konten fills Dict_Beschriftungen, which Saldenliste and OffenePosten read later,
                // and it resets and refills kontenrahmen_Alt.dictSkipkonten.
                Konten(path_Konto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Mode 0 converts the individual postings of buchung.csv. Any other mode builds
            // postings from the balance list instead, and buchung.csv is not read for postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                if (!string.IsNullOrEmpty(path_Buchung))
                {
                    List<string> check = new List<string>();
                    // The whole file is read once only to count its lines.
                    check = System.IO.File.ReadAllLines(path_Buchung, encoding).ToList();

                    // Above 400,000 lines, Buchungen_Zeilenweise reads and parses one line at a
                    // time instead of preparing every row of the file first.
                    if (check.Count > 400000)
                    {
                        check.Clear();

                        Buchungen_Zeilenweise(path_Buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                    else
                    {
                        check.Clear();

                        Buchungen(path_Buchung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                    }
                }
            }
            else
            {
                // Balance-list postings need svliste.csv; without it this mode produces no
                // postings at all.
                if (!string.IsNullOrEmpty(path_Saldo))
                {
                    Buchungen_Saldenliste(path_Saldo, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);                  
                }
            }

            // The balance list itself is imported in both modes whenever its path was set.
            if (!string.IsNullOrEmpty(path_Saldo))
            {
                Saldenliste(path_Saldo, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(path_OpListen))
            {
                // Open items are read only when op.csv was found and the open-item switch is on.
                OffenePosten(path_OpListen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (faktoren.Chk_Anlagenbuchhaltung)
            {
                // All five passes parse the same master lines independently. Each line yields at
                // most one master record and one development record, plus up to five movements:
                // carry-forward, depreciation, addition, disposal and closing sum. Only the
                // disposal pass also needs the movement lines.
                AnlagenbuchhaltungStamm(ListeInventarStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAfa(ListeInventarStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungZugang(ListeInventarStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungAbgang(ListeInventarStamm, ListeInventarBewegung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                AnlagenbuchhaltungBewegungSumme(ListeInventarStamm, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Builds the four column maps, from column name to zero-based column index, for accounts,
        /// postings, open items and the balance list, using the table descriptions in index.xml,
        /// and sets faktoren.GdpduVersion. index.xml is looked for three directory levels above the
        /// first buchung.csv below Path_Import. Without a buchung.csv nothing is read and all four
        /// maps stay empty, and the row readers then skip every row because the Kontonummer lookup
        /// fails.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The maps are replaced on every call, so column positions from an earlier import
            // never reach this one.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string indexXmlFile = "index.xml";
            List<string> paths = new List<string>();

            paths = Directory.EnumerateFiles(faktoren.Path_Import, "buchung.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if (paths.Count > 0)
            {
                // Same climb as in MandantenstammAusWirtschaftsjahr: the file's folder first, then
                // two more levels up.
                DirectoryInfo fileOrigData = new DirectoryInfo(paths.First());
                fileOrigData = fileOrigData.Parent;
                fileOrigData = fileOrigData.Parent;
                fileOrigData = fileOrigData.Parent;

                // A missing index.xml only shows a message; the maps stay empty and DatenEinlesen
                // continues.
                if (System.IO.File.Exists(Path.Combine(fileOrigData.FullName, indexXmlFile)))
                {
                    XmlDocument xmlDocument = new XmlDocument();
                    try
                    {
                        xmlDocument.Load(Path.Combine(fileOrigData.FullName, indexXmlFile));

                        // Every table is tested against all four file names by a case-insensitive
                        // substring of its URL, so one table can fill more than one map.
                        XmlNodeList realTables = xmlDocument.DocumentElement.SelectNodes("//Media//Table");
                        XmlNode fieldLengthRow;

                        foreach (XmlNode table in realTables)
                        {
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("konto.csv"))
                            {
                                fieldLengthRow = table.SelectSingleNode("VariableLength");

                                try
                                {
                                        int columnNumber = 0;
                                        // The same counting rule as in the version check: only
                                        // children with a Name element get a number. If
                                        // VariableLength is missing, the loop throws, and the
                                        // catch below moves on to the next table without testing
                                        // the remaining file names.
                                        foreach (XmlNode fieldLengths in fieldLengthRow.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try { datenfeld.Feld = fieldLengths.SelectSingleNode("Name").InnerText; }
                                            catch (Exception) { continue; }
                                            if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                                thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, columnNumber);
                                            columnNumber++;
                                        }
                                }
                                catch (Exception)
                                {
                                    // Skips the remaining file-name tests for this table. The
                                    // balance-list branch has an empty catch instead, which ends
                                    // the iteration the same way because it is the last test.
                                    continue;
                                }
                            }

                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                            {
                                fieldLengthRow = table.SelectSingleNode("VariableLength");
                                try
                                {
                                        int columnNumber = 0;
                                        foreach (XmlNode fieldLengths in fieldLengthRow.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try { datenfeld.Feld = fieldLengths.SelectSingleNode("Name").InnerText; }
                                            catch (Exception) { continue; }
                                            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                                thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, columnNumber);
                                            columnNumber++;
                                        }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("op.csv"))
                            {
                                fieldLengthRow = table.SelectSingleNode("VariableLength");
                                try
                                {
                                        int columnNumber = 0;
                                        foreach (XmlNode fieldLengths in fieldLengthRow.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try { datenfeld.Feld = fieldLengths.SelectSingleNode("Name").InnerText; }
                                            catch (Exception) { continue; }
                                            if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(datenfeld.Feld))
                                                thirdPartyProvidersImport.Dict_Offeneposten.Add(datenfeld.Feld, columnNumber);
                                            columnNumber++;
                                        }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("svliste.csv"))
                            {
                                fieldLengthRow = table.SelectSingleNode("VariableLength");
                                try
                                {
                                        int columnNumber = 0;
                                        foreach (XmlNode fieldLengths in fieldLengthRow.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();
                                            try { datenfeld.Feld = fieldLengths.SelectSingleNode("Name").InnerText; }
                                            catch (Exception) { continue; }
                                            if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(datenfeld.Feld))
                                                thirdPartyProvidersImport.Dict_Saldenliste.Add(datenfeld.Feld, columnNumber);
                                            columnNumber++;
                                        }
                                }
                                catch (Exception)
                                {
                                }
                            }
                                                      
                        }
                        // Decided from the posting columns: 'neu' when Betrag_Saldo_Soll_Haben
                        // exists, otherwise 'alt', which is also the result when index.xml
                        // described no posting table.
                        if (!(thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("Betrag_Saldo_Soll_Haben")))
                            faktoren.GdpduVersion = "alt";
                        else
                            faktoren.GdpduVersion = "neu";
                    }
                    catch (Exception exc)
                    {
                        // After this message control returns to DatenEinlesen, which then calls
                        // the readers with whatever columns had been mapped before the failure;
                        // GdpduVersion keeps its previous value.
                        MessageBox.Show(exc.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                paths.Clear();
            }
        }

        /// <summary>
        /// Reads konto.csv and sorts its rows into general-ledger accounts, sub-accounts, customers
        /// and suppliers. The original number is converted through kontenrahmen_Alt, a sub-account
        /// suffix after a dot is split off, and the length of the original number decides between a
        /// general-ledger account and a person account. Rejected numbers go to the static hint
        /// lists, and the four result lists are sorted numerically at the end.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The skip table of the old chart is rebuilt on every call from the Verdichtung_Nummer
            // column of this file.
            kontenrahmen_Alt.dictSkipkonten = new SortedDictionary<string, int>();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // PrepareData splits every row on ';', and the rows are processed in file order.
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counterKonten = 0;
            foreach (string[] ZeileInhalt in data)
            {
                counterKonten++;
                int spalte = 0;
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                // Three objects are created per row. Only one of sachkonto and personenkonto ends
                // up in a list, but sachkonto always holds the converted number and the labels
                // that the person account copies.
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // A map without a Kontonummer column skips every row, which is also what
                    // happens when index.xml could not be read.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out spalte))
                    {
                        sachkonto.AltKonto = ZeileInhalt[spalte].Replace("\"", "");
                        double i;
                        // Normalising through double removes leading zeros, so '0001200' becomes
                        // '1200'; a text key stays as it is.
                        if (double.TryParse(sachkonto.AltKonto, out i))
                        {
                            sachkonto.AltKonto = i.ToString();
                        }

                        // The conversion may return 'main.sub' for a sub-account mapping. Such a
                        // value still parses as a number and is split further below; a result that
                        // does not parse counts as unmapped.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        double m;
                        // An unmapped account is flagged as rejected and added to the static hint
                        // list when no chart change is active. With a chart change active, the row
                        // is skipped without a record.
                        if (!double.TryParse(sachkonto.KONTO, out m))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                    continue;
                            }
                        }
                    }
                    else continue;

                    // The short and long labels are copied as read, with quotes removed.
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontokurzbezeichnung", out spalte))
                    {
                        sachkonto.KURZBEZ = ZeileInhalt[spalte].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontolangbezeichnung", out spalte))
                    {
                        sachkonto.BEZEICHNUNG = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    // For a 'main.sub' result such as '1200.1', the account becomes '1200' and a
                    // sub-account '1' is built with the long label. The main account's labels are
                    // then cleared.
                    string[] split = sachkonto.KONTO.Split('.');
                    if (split.Length > 1)
                    {
                        sachkonto.KONTO = split[0];
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split[1], sachkonto.BEZEICHNUNG, split[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }

                    thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontoart", out spalte);

                    // The split uses the length of the original number, not its value. With
                    // Alt_Skr_Laenge_Sachkonten 4, '1200' (length 4) is a general-ledger account
                    // and '10001' (length 5) is a person account. Text keys are classified by
                    // their length too.
                    if (Convert.ToInt64(sachkonto.AltKonto.Length) <= faktoren.Alt_Skr_Laenge_Sachkonten)
                    {
                        sachkonto.TypKonto = "S";

                        double r;
                        if (double.TryParse(sachkonto.KONTO, out r))
                        {
                            // Only numeric converted numbers are extended to the target length;
                            // Sachkonto_Nummern_Erweitern receives the account object and
                            // faktoren.
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                        // A sub-account is stored only when its SATZARTUKTO reads 'UK'; a row
                        // without a dot never calls UnterkontoSachkontoErmitteln.
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }

                        // Label for later readers. For a row that was split into a sub-account,
                        // the stored label is the cleared, empty short label.
                        if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);
                        }
                    }
                    else
                    {
                        // The person account takes over the original and converted numbers already
                        // read into sachkonto.
                        personenkonto.AltKonto = sachkonto.AltKonto;
                        personenkonto.KONTO = sachkonto.KONTO;

                        double mm;
                        if (double.TryParse(personenkonto.KONTO, out mm))
                        {
                            // A multiplier above 1 widens the number: 10001 times 10 gives 100010.
                            // Non-numeric numbers skip both the widening and the range check.
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            // The widened number must lie from Neu_Skr_Von_Debitoren up to
                            // Neu_Skr_Bis_Kreditoren inclusive. Outside that range the user is
                            // asked once for each such row: OK puts it in the hint list and skips
                            // the row, and any other answer returns from Konten before the final
                            // sorting.
                            if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                }
                                else
                                    return;
                            }
                        }

                        // Labels come from the columns already read for sachkonto; the name column
                        // below fills the second label.
                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Name", out spalte))
                        {
                            personenkonto.BEZEICHNUNG2 = ZeileInhalt[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Strasse", out spalte))
                        {
                            personenkonto.STRASSE = ZeileInhalt[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("PLZ", out spalte))
                        {
                            personenkonto.PLZ = ZeileInhalt[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Ort", out spalte))
                        {
                            personenkonto.ORT = ZeileInhalt[spalte].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Land_Kennzeichen", out spalte))
                        {
                            personenkonto.LAND = ZeileInhalt[spalte].Replace("\"", "");
                            // LAND always gets the raw value; the ISO code is set only when that
                            // value has at least two characters.
                            if (ZeileInhalt[spalte].Replace("\"", "").Length >= 2)
                            {
                                personenkonto.LandIsoCode = ZeileInhalt[spalte].Replace("\"", "");
                            }
                        }
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Land_Name", out spalte))
                        {
                            personenkonto.Landname = ZeileInhalt[spalte].Replace("\"", "");
                        }

                        // Every Verdichtung_Nummer value is recorded in dictSkipkonten with value
                        // 0 before it is converted; repeated numbers are ignored.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Verdichtung_Nummer", out spalte))
                        {
                            personenkonto.VERDICHTKONTO = ZeileInhalt[spalte].Replace("\"", "");
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                                kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);

                        }

                        // The Verdichtung number is converted like the account itself, cut at a
                        // dot and, when not empty, extended through VerdichtungskontoErweitern. A
                        // value that is not an integer makes Convert.ToInt64 throw, and the row
                        // goes to the error dialog.
                        personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        string[] verdicht = personenkonto.VERDICHTKONTO.Split('.');
                        if (verdicht.Length > 1)
                        {
                            personenkonto.VERDICHTKONTO = verdicht[0];
                        }

                        if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                        {
                            personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UStID", out spalte))
                        {
                            personenkonto.USTID = ZeileInhalt[spalte].Replace("\"", "");
                        }

                        // Kontoart_P decides the target list below.
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontoart_P", out spalte))
                        {
                            personenkonto.TypKonto = ZeileInhalt[spalte].Replace("\"", "");
                        }

                        // Only the exact value 'Debitorkonto' makes a customer. Every other value,
                        // including an empty one or a missing column, puts the account among the
                        // suppliers.
                        if (personenkonto.TypKonto == "Debitorkonto")
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
                            {
                                Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                            }
                        }
                        else
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
                            {
                                Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult reports the exception together with counterKonten. OK skips the
                    // row; any other answer ends Konten before the final sorting.
                    if (sachkonto.ErrorResult(ex, counterKonten).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }
            data.Clear();

            // Sorting needs every stored KONTO to be an integer string; otherwise Convert.ToInt64
            // throws, and nothing in this method catches it.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Converts every row of buchung.csv into a Buchung. Both accounts are normalised, checked
        /// against the skip table and mapped. Dates, document numbers, the amount (chosen by layout
        /// version), texts, cost centres and further fields are copied from the mapped columns, and
        /// each posting is classified as carry-forward or normal. The collected list goes to
        /// EinzelbuchungenALT for the old layout, or to Buchungen_Einzeln_BSL4 for the new one.
        /// </summary>
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> buchungsliste = new List<Buchung>();
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counter = 0;

            foreach (string[] ZeileInhalt in data)
            {
                // Counted before any skip, so it equals the 1-based position of the row in data
                // and identifies that row in error messages.
                counter++;
                Buchung Buchungssatz = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int spalte = 0;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out spalte))
                    {
                        Buchungssatz.AltKonto = ZeileInhalt[spalte].Replace("\"", "");
                        double i;
                        if (double.TryParse(Buchungssatz.AltKonto, out i))
                        {
                            Buchungssatz.AltKonto = i.ToString();
                        }

                        // Numeric numbers are checked in their integer form, text numbers as they
                        // are. A skipped account drops the whole posting, counter account
                        // included.
                        bool skipKontoCheck = false;
                        double skipKontoCheckConvertToValue;
                        if (double.TryParse(Buchungssatz.AltKonto, out skipKontoCheckConvertToValue))
                        {
                            skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssatz.AltKonto).ToString());
                        }
                        else
                        {
                            skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Buchungssatz.AltKonto);
                        }

                        if (skipKontoCheck)
                            continue;

                        // Ermitteln_Konto maps AltKonto through the old chart and may fill
                        // unterkonto. A rejection puts the posting in the static hint list and
                        // drops it.
                        Buchungssatz.KONTO = Buchungssatz.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (Buchungssatz.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                            continue;
                        }
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out spalte))
                    {
                        Buchungssatz.AltGegenkonto = ZeileInhalt[spalte].Replace("\"", "");
                        double i;
                        if (double.TryParse(Buchungssatz.AltGegenkonto, out i))
                        {
                            Buchungssatz.AltGegenkonto = i.ToString();
                        }

                        // The counter account is mapped with the same unterkonto object as the
                        // account, so both sides share one sub-account holder.
                        Buchungssatz.GEGENKONTO = Buchungssatz.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (Buchungssatz.Abgelehnt)
                        {
                            // For a rejected counter account, AltKonto and KONTO are overwritten
                            // with the counter-account values, so the hint-list entry shows the
                            // account that failed.
                            Buchungssatz.AltKonto = Buchungssatz.AltGegenkonto;
                            Buchungssatz.KONTO = Buchungssatz.GEGENKONTO;
                                    

                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out spalte))
                    {
                        Buchungssatz.Buchungssatznummer = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    // WjMonat is the fiscal-year month computed from Wj_Beginn; the calendar month
                    // and year come from parsing the same text in the current culture. An
                    // unparsable date throws, and the row goes to the error dialog.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out spalte))
                    {
                        Buchungssatz.BUCHUNGSDATUMTAG = ZeileInhalt[spalte].Replace("\"", "");
                        Buchungssatz.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungssatz.BUCHUNGSDATUMTAG);
                        Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out spalte))
                    {
                        Buchungssatz.BELEGDATUM = ZeileInhalt[spalte].Replace("\"", "");
                        // The document date is parsed with Convert.ToDateTime, so an empty or
                        // invalid value throws for the whole row.
                        Buchungssatz.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungssatz.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer1", out spalte))
                    {
                        Buchungssatz.BELEGNR = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer2", out spalte))
                    {
                        Buchungssatz.BELEGNR2 = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    // The old layout has one signed amount column, Betrag. The new layout has
                    // separate debit and credit columns plus Betrag_Saldo_Soll_Haben, which alone
                    // sets BETRAG; empty cells in the new columns are passed over instead of
                    // throwing.
                    if (faktoren.GdpduVersion == "alt")
                    {
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out spalte))
                        {
                            Buchungssatz.BETRAG = Convert.ToDouble(ZeileInhalt[spalte].Replace("\"", ""));
                        }
                    }
                    else
                    {
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Soll", out spalte))
                        {
                            if (!String.IsNullOrEmpty(ZeileInhalt[spalte].Replace("\"", "")))
                                Buchungssatz.BetragSoll = Convert.ToDouble(ZeileInhalt[spalte].Replace("\"", ""));
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Haben", out spalte))
                        {
                            if (!String.IsNullOrEmpty(ZeileInhalt[spalte].Replace("\"", "")))
                                Buchungssatz.BetragHaben = Convert.ToDouble(ZeileInhalt[spalte].Replace("\"", ""));
                        }
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Saldo_Soll_Haben", out spalte))
                        {
                            if (!String.IsNullOrEmpty(ZeileInhalt[spalte].Replace("\"", "")))
                                Buchungssatz.BETRAG = Convert.ToDouble(ZeileInhalt[spalte].Replace("\"", ""));
                        }
                    }

                    // Postings whose BETRAG is still 0 after the amount step are dropped before
                    // any further fields are read.
                    if (Buchungssatz.BETRAG == 0) continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Waehrung", out spalte))
                    {
                        // The text 'EUR' is removed, so euro postings carry an empty currency
                        // while other currency codes pass through unchanged.
                        Buchungssatz.WAEHRUNGSID = ZeileInhalt[spalte].Replace("\"", "").Replace("EUR", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out spalte))
                    {
                        // Semicolons in the posting text become hyphens, so the value holds no
                        // semicolon, the field separator of these files.
                        Buchungssatz.BUCHUNGSTEXT = ZeileInhalt[spalte].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschluessel", out spalte))
                    {
                        Buchungssatz.BUCHSTEUERSL = ZeileInhalt[spalte].Replace("\"", "");
                        // Tax key '0' is stored as empty.
                        if (Buchungssatz.BUCHSTEUERSL == "0")
                            Buchungssatz.BUCHSTEUERSL = string.Empty;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_1", out spalte))
                    {
                        Buchungssatz.KOST1 = ZeileInhalt[spalte].Replace("\"", "");
                        Buchungssatz.GKOST1 = ZeileInhalt[spalte].Replace("\"", "");
                        // A cost centre found in the old chart's Dict_Kost1 is replaced by its
                        // mapped value. The counter-side cost centre always mirrors the final
                        // KOST1; Kost_2 below works the same way with Dict_Kost2.
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchungssatz.KOST1))
                        {
                            Buchungssatz.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchungssatz.KOST1];
                            Buchungssatz.GKOST1 = Buchungssatz.KOST1;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_2", out spalte))
                    {
                        Buchungssatz.KOST2 = ZeileInhalt[spalte].Replace("\"", "");
                        Buchungssatz.GKOST2 = ZeileInhalt[spalte].Replace("\"", "");
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchungssatz.KOST2))
                        {
                            Buchungssatz.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchungssatz.KOST2];
                            Buchungssatz.GKOST2 = Buchungssatz.KOST2;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_Menge", out spalte))
                    {
                        Buchungssatz.KOSTMENGE = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out spalte))
                    {
                        // The opening-balance marker is copied as raw text.
                        Buchungssatz.KennungEB = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIdentNr", out spalte))
                    {
                        Buchungssatz.BUCH_USTID = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Generalumkehr", out spalte))
                    {
                        Buchungssatz.GeneralumkehrGU = ZeileInhalt[spalte].Replace("\"", "");

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Kennzeichen", out spalte))
                    {
                        Buchungssatz.Land = ZeileInhalt[spalte].Replace("\"", "");

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Name", out spalte))
                    {
                        Buchungssatz.Landname = ZeileInhalt[spalte].Replace("\"", "");

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStVa_Datum", out spalte))
                    {
                        Buchungssatz.DatumZuordSteuerperiode = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungskreis", out spalte))
                    {
                        int BUKREnummer;
                        // A booking-circle value that is not an integer becomes 0 instead of
                        // throwing.
                        if (int.TryParse(ZeileInhalt[spalte].Replace("\"", ""), out BUKREnummer))
                        {
                            Buchungssatz.BUCHUNGSKREIS = Convert.ToInt32(ZeileInhalt[spalte].Replace("\"", ""));
                        }
                        else
                        {
                            Buchungssatz.BUCHUNGSKREIS = 0;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerbetrag", out spalte))
                    {
                        Buchungssatz.BU_FREIESFELD2 = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("AbweichendesWJ", out spalte))
                    {
                        Buchungssatz.BesteuerArtABW = ZeileInhalt[spalte].Replace("\"", "");
                    }

                    // Document links are read only when document preparation is on.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Dokumentenlink", out spalte) && faktoren.Dokumente_Aufbereiten)
                    {
                        Buchungssatz.BELEGLINK = ZeileInhalt[spalte].Replace("\"", "");
                        Buchungssatz.SuchstringBelegLink = Buchungssatz.BELEGLINK;

                        if (Buchungssatz.SuchstringBelegLink != "")
                        {
                            // The relative folder prefix is cut off, so '.\Dokumente\R1.pdf'
                            // becomes 'R1.pdf'.
                            Buchungssatz.BELEGLINK = Buchungssatz.SuchstringBelegLink.Replace(@".\Dokumente\", "");
                            if (Buchungssatz.BELEGLINK.Contains("exec://:ADD:"))   // Link aufgesplittet auf zwei Felder in einer Zeile
                                                                                   // die Inhalte der Felder werden in eine Zeile geschrieben, dadurch entsteht der Linksuchstring in verschiedenen Felder.
                            {
                                Buchungssatz.BELEGLINK = "";
                            }
                        }
                    }

                    // The sort key is the booking number alone.
                    Buchungssatz.SortNumber = ""
                                              + Buchungssatz.Buchungssatznummer
                                              ;

                    // Both original numbers are passed as Int64 here, so a text account throws at
                    // this point and the row goes to the error dialog.
                    Buchungssatz.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchungssatz.AltKonto), faktoren);
                    Buchungssatz.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchungssatz.AltGegenkonto), faktoren);

                    // A posting with one of Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred on
                    // either side gets key '7' and copies its amount into BetragSaldovortrag; all
                    // other postings get '4'. All three tests set the same values, so their order
                    // does not matter.
                    if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                    }
                    else
                    {
                        Buchungssatz.BUCHUNGSSL = "4";
                    }

                    buchungsliste.Add(Buchungssatz);
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer returns before the list is passed on, so
                    // none of the postings collected so far reach the import.
                    if (Buchungssatz.ErrorResult(ex, counter).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // For the old layout the list goes through the grouping logic below; the new layout is
            // passed to Buchungen_Einzeln_BSL4 as is.
            if (faktoren.GdpduVersion == "alt")
            {
                EinzelbuchungenALT(buchungsliste, faktoren, thirdPartyProvidersImport);
            }
            else
            {
                thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungsliste, faktoren);
            }

            data.Clear();
        }

        /// <summary>
        /// Streaming variant of Buchungen for large files. It reads buchung.csv one line at a time,
        /// parses each line on its own with TextFieldParser, and then applies the same field
        /// mapping and classification as Buchungen.
        /// </summary>
        private void Buchungen_Zeilenweise(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> buchungsliste = new List<Buchung>();

            int counter = 0;

            using (StreamReader SR = new StreamReader(path, encoding))
            {
                string line = SR.ReadLine();
                // The loop ends at the end of the file; empty lines are skipped. Every path that
                // leaves an iteration early must read the next line first; otherwise the same
                // line would be processed again forever.
                while (line != null)
                {
                    counter++;
                    if (line.Length == 0)
                    {
                        line = SR.ReadLine();
                        continue;
                    }
                    Buchung Buchungssatz = new Buchung();
                    Unterkonto unterkonto = new Unterkonto();

                    string[] fields;
                    StringReader stringReader;
                    Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;
                    // The first parse honours quoted fields. If it throws, for example on an
                    // unbalanced quote, the line is parsed again with quotes treated as ordinary
                    // characters. A quoted field that spans several physical lines cannot be
                    // joined, because each line is parsed on its own.
                    try
                    {
                        stringReader = new StringReader(line);
                        textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = true;
                        fields = textFieldParser.ReadFields();
                        textFieldParser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }
                    catch (Exception)
                    {
                        // An exception in this second parse is not caught here and leaves the
                        // method.
                        stringReader = new StringReader(line);
                        textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                        textFieldParser.Delimiters = new string[] { ";" };
                        textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                        textFieldParser.HasFieldsEnclosedInQuotes = false;
                        fields = textFieldParser.ReadFields();
                        textFieldParser.Dispose();
                        stringReader.Dispose();
                        stringReader = null;
                    }

                    try
                    {
                        Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                        int spalte = 0;
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out spalte))
                        {
                            Buchungssatz.AltKonto = fields[spalte].Replace("\"", "");
                            double i;
                            if (double.TryParse(Buchungssatz.AltKonto, out i))
                            {
                                Buchungssatz.AltKonto = i.ToString();
                            }

                            bool skipKontoCheck = false;
                            double skipKontoCheckConvertToValue;
                            if (double.TryParse(Buchungssatz.AltKonto, out skipKontoCheckConvertToValue))
                            {
                                skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssatz.AltKonto).ToString());
                            }
                            else
                            {
                                skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Buchungssatz.AltKonto);
                            }

                            // Same skip rule as in Buchungen; each early exit reads the next line
                            // before continuing.
                            if (skipKontoCheck)
                            {
                                line = SR.ReadLine();
                                continue;
                            }

                            Buchungssatz.KONTO = Buchungssatz.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (Buchungssatz.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                                line = SR.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            line = SR.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out spalte))
                        {
                            Buchungssatz.AltGegenkonto = fields[spalte].Replace("\"", "");
                            double i;
                            if (double.TryParse(Buchungssatz.AltGegenkonto, out i))
                            {
                                Buchungssatz.AltGegenkonto = i.ToString();
                            }

                            Buchungssatz.GEGENKONTO = Buchungssatz.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (Buchungssatz.Abgelehnt)
                            {
                                // Same hint-list swap as in Buchungen, followed by reading the
                                // next line.
                                Buchungssatz.AltKonto = Buchungssatz.AltGegenkonto;
                                  Buchungssatz.KONTO = Buchungssatz.GEGENKONTO;
                                           

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                                line = SR.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnummer", out spalte))
                        {
                            Buchungssatz.Buchungssatznummer = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsdatum", out spalte))
                        {
                            Buchungssatz.BUCHUNGSDATUMTAG = fields[spalte].Replace("\"", "");
                            Buchungssatz.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, Buchungssatz.BUCHUNGSDATUMTAG);
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out spalte))
                        {
                            Buchungssatz.BELEGDATUM = fields[spalte].Replace("\"", "");

                            Buchungssatz.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(Buchungssatz.BELEGDATUM), faktoren);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer1", out spalte))
                        {
                            Buchungssatz.BELEGNR = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer2", out spalte))
                        {
                            Buchungssatz.BELEGNR2 = fields[spalte].Replace("\"", "");
                        }

                        if (faktoren.GdpduVersion == "alt")
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out spalte))
                            {
                                Buchungssatz.BETRAG = Convert.ToDouble(fields[spalte].Replace("\"", ""));
                            }
                        }
                        else
                        {
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Soll", out spalte))
                            {
                                    if (!String.IsNullOrEmpty(fields[spalte].Replace("\"", "")))
                                        Buchungssatz.BetragSoll = Convert.ToDouble(fields[spalte].Replace("\"", ""));
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Haben", out spalte))
                            {
                                    if (!String.IsNullOrEmpty(fields[spalte].Replace("\"", "")))
                                        Buchungssatz.BetragHaben = Convert.ToDouble(fields[spalte].Replace("\"", ""));
                            }
                            if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag_Saldo_Soll_Haben", out spalte))
                            {
                                    if (!String.IsNullOrEmpty(fields[spalte].Replace("\"", "")))
                                        Buchungssatz.BETRAG = Convert.ToDouble(fields[spalte].Replace("\"", ""));
                            }                           
                        }

                        // A zero amount reads the next line and skips this one.
                        if (Buchungssatz.BETRAG == 0) {
                            line = SR.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Waehrung", out spalte))
                        {
                            Buchungssatz.WAEHRUNGSID = fields[spalte].Replace("\"", "").Replace("EUR", string.Empty);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out spalte))
                        {
                            Buchungssatz.BUCHUNGSTEXT = fields[spalte].Replace("\"", "").Replace(";", "-");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerschluessel", out spalte))
                        {
                            Buchungssatz.BUCHSTEUERSL = fields[spalte].Replace("\"", "");
                            if (Buchungssatz.BUCHSTEUERSL == "0")
                                Buchungssatz.BUCHSTEUERSL = string.Empty;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_1", out spalte))
                        {
                            Buchungssatz.KOST1 = fields[spalte].Replace("\"", "");
                            Buchungssatz.GKOST1 = fields[spalte].Replace("\"", "");
                            if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(Buchungssatz.KOST1))
                            {
                                Buchungssatz.KOST1 = kontenrahmen_Alt.Dict_Kost1[Buchungssatz.KOST1];
                                Buchungssatz.GKOST1 = Buchungssatz.KOST1;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_2", out spalte))
                        {
                            Buchungssatz.KOST2 = fields[spalte].Replace("\"", "");
                            Buchungssatz.GKOST2 = fields[spalte].Replace("\"", "");
                            if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(Buchungssatz.KOST2))
                            {
                                Buchungssatz.KOST2 = kontenrahmen_Alt.Dict_Kost2[Buchungssatz.KOST2];
                                Buchungssatz.GKOST2 = Buchungssatz.KOST2;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost_Menge", out spalte))
                        {
                            Buchungssatz.KOSTMENGE = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out spalte))
                        {
                            Buchungssatz.KennungEB = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIdentNr", out spalte))
                        {
                            Buchungssatz.BUCH_USTID = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Generalumkehr", out spalte))
                        {
                            Buchungssatz.GeneralumkehrGU = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Kennzeichen", out spalte))
                        {
                            Buchungssatz.Land = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Land_Name", out spalte))
                        {
                            Buchungssatz.Landname = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStVa_Datum", out spalte))
                        {
                            Buchungssatz.DatumZuordSteuerperiode = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungskreis", out spalte))
                        {
                            // Unlike Buchungen, a booking-circle value that is not an integer
                            // throws here, and the line goes to the error dialog.
                            Buchungssatz.BUCHUNGSKREIS = Convert.ToInt32(fields[spalte].Replace("\"", ""));
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Steuerbetrag", out spalte))
                        {
                            Buchungssatz.BU_FREIESFELD2 = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("AbweichendesWJ", out spalte))
                        {
                            Buchungssatz.BesteuerArtABW = fields[spalte].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Dokumentenlink", out spalte) && faktoren.Dokumente_Aufbereiten)
                        {
                            Buchungssatz.BELEGLINK = fields[spalte].Replace("\"", "");
                            Buchungssatz.SuchstringBelegLink = Buchungssatz.BELEGLINK;

                            if (Buchungssatz.SuchstringBelegLink != "")
                            {
                                Buchungssatz.BELEGLINK = Buchungssatz.SuchstringBelegLink.Replace(@".\Dokumente\", "");
                                if (Buchungssatz.BELEGLINK.Contains("exec://:ADD:"))   // Link aufgesplittet auf zwei Felder in einer Zeile
                                                                                       // die Inhalte der Felder werden in eine Zeile geschrieben, dadurch entsteht der Linksuchstring in verschiedenen Felder.
                                {
                                    Buchungssatz.BELEGLINK = "";
                                }
                                else
                                {
                                    if (faktoren.Dokumente_Filesystem == 1)
                                    {
                                        // im nächsten Schritt erfolgt die Ermittlung der Dokumente in gesamte Dokumentenliste
                                        if (faktoren.ZalvoVo == "Addison")
                                        {
                                            Buchungssatz.BELEGLINK = Buchungssatz.BELEGLINK;
                                        }
                                    }
                                }
                            }
                        }

                        Buchungssatz.SortNumber = ""
                                                  + Buchungssatz.Buchungssatznummer
                                                  ;

                        Buchungssatz.KontoTypKontoEinzelbuchung(Convert.ToInt64(Buchungssatz.AltKonto), faktoren);
                        Buchungssatz.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(Buchungssatz.AltGegenkonto), faktoren);

                        if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            Buchungssatz.BUCHUNGSSL = "7";
                            Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                        }
                        else if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            Buchungssatz.BUCHUNGSSL = "7";
                            Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                        }
                        else if (Convert.ToInt64(Buchungssatz.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(Buchungssatz.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            Buchungssatz.BUCHUNGSSL = "7";
                            Buchungssatz.BetragSaldovortrag = Buchungssatz.BETRAG;
                        }
                        else
                        {
                            Buchungssatz.BUCHUNGSSL = "4";
                        }

                        buchungsliste.Add(Buchungssatz);
                    }
                    catch (Exception ex)
                    {
                        // OK reads the next line and skips this one; any other answer ends the
                        // method without passing on any posting.
                        if (Buchungssatz.ErrorResult(ex, counter).ToString() == "OK")
                        {
                            line = SR.ReadLine();
                            continue;
                        }
                        else
                            return;
                    }

                    // Normal advance after a line has been fully processed.
                    line = SR.ReadLine();
                }
            }

            if (faktoren.GdpduVersion == "alt")
            {
                EinzelbuchungenALT(buchungsliste, faktoren, thirdPartyProvidersImport);
            }
            else
            {
                thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(buchungsliste, faktoren);
            }
        }

        /// <summary>
        /// Builds postings from svliste.csv when postings are not taken from buchung.csv. For each
        /// account row it adds one opening-balance posting with key '7' against the carry-forward
        /// account that matches the account type. It also adds one posting with key '4' against
        /// Neu_Skr_VerrechnungsKonto for every non-zero monthly debit and credit value, dated by
        /// faktoren.BuchungsMonat for that fiscal month. The postings go straight into
        /// ListeBuchung, without the grouping used for single postings.
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counter = 0;

            foreach (string[] line in data)
            {
                Saldo saldo = new Saldo();
                Buchung Buchungssatz = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // Never changed, so every posting built here has booking circle 0.
                int column = 0;
                string altkonto = string.Empty;
                string konto = string.Empty;
                string unterkonto_konto = string.Empty;

                counter++;
                try
                {

                    int spalte;
                    // Buchungssatz is used here only to map the account. The mapped values are
                    // kept in altkonto, konto and unterkonto_konto and copied into every new
                    // posting for this row.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out spalte))
                    {
                        Buchungssatz.AltKonto = line[spalte].Replace("\"", string.Empty);

                        double i;
                        if (double.TryParse(Buchungssatz.AltKonto, out i))
                        {
                            Buchungssatz.AltKonto = i.ToString();
                        }

                        bool skipKontoCheck;
                        double skipKontoCheckConvertToValue;
                        if (double.TryParse(Buchungssatz.AltKonto, out skipKontoCheckConvertToValue))
                        {
                            skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Buchungssatz.AltKonto).ToString());
                        }
                        else
                        {
                            skipKontoCheck = kontenrahmen_Alt.SkipKonto_Check(Buchungssatz.AltKonto);
                        }

                        if (skipKontoCheck)
                            continue;

                        Buchungssatz.KONTO = Buchungssatz.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (Buchungssatz.Abgelehnt)
                        {
                
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(Buchungssatz);
                            continue;
                        }

                        altkonto = Buchungssatz.AltKonto;
                        konto = Buchungssatz.KONTO;
                        unterkonto_konto = Buchungssatz.UKONTO_KONTO;

                        // Rows for the three carry-forward accounts themselves are skipped.
                        if (Buchungssatz.KONTO == faktoren.Neu_Skr_Sv_Deb.ToString() || Buchungssatz.KONTO == faktoren.Neu_Skr_Sv_Kred.ToString() || Buchungssatz.KONTO == faktoren.Neu_Skr_Sv_Sach.ToString()) continue;
                    }
                    else
                        continue;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontotyp", out spalte))
                    {
                        saldo.TypKonto = line[spalte].Replace("\"", "");
                        // The type letters are remapped in this order: 'K' becomes 'D', then 'L'
                        // becomes 'K'. Swapping the two lines would turn 'L' into 'D'. Replace
                        // works on substrings, so every occurrence in the value changes.
                        saldo.TypKonto = saldo.TypKonto.Replace("K", "D");
                        saldo.TypKonto = saldo.TypKonto.Replace("L", "K");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S_H", out spalte))
                    {
                        saldo.VorzeichenEB = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_Wert", out spalte))
                    {
                        saldo.EbSaldo = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    // Only the exact text 'SOLL' keeps the sign. Any other marker, including an
                    // empty one, makes the value a credit balance: EB_Wert 500 with 'HABEN' gives
                    // EbSaldo -500.
                    if (saldo.VorzeichenEB == "SOLL")
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }
                    else
                    {
                        saldo.EbHaben = saldo.EbSaldo;
                        saldo.EbSaldo = saldo.EbSaldo * (-1);
                    }

                    // A zero opening balance produces no carry-forward posting.
                    if (saldo.EbSaldo != 0)
                    {
                        Buchungssatz = new Buchung();
                        unterkonto = new Unterkonto();
                        Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                        Buchungssatz.BUCHUNGSKREIS = column;
                        Buchungssatz.BUCHUNGSSL = "7";
                        Buchungssatz.AltKonto = altkonto;
                        Buchungssatz.KONTO = konto;
                        Buchungssatz.UKONTO_KONTO = unterkonto_konto;

                        // Type 'S' books against Neu_Skr_Sv_Sach and 'D' against Neu_Skr_Sv_Deb;
                        // every other type, including letters that were not remapped, books
                        // against Neu_Skr_Sv_Kred.
                        if (saldo.TypKonto == "S")
                        {
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (saldo.TypKonto == "D")
                        {
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        Buchungssatz.BETRAG = saldo.EbSaldo;
                        // The opening posting is placed in fiscal month 1, like the month-1
                        // movements.
                        Buchungssatz.WjMonat = 1;
                        Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                        Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                        Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                        Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                        // The document number is the account plus the fiscal month, for example
                        // '1200_1'; the debit and credit postings of one month share this number.
                        Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                        Buchungssatz.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                    }

                    // Debit of fiscal month 1. Zero values create no posting; the blocks that
                    // follow repeat this for months 2 to 12 and differ only in the column name and
                    // WjMonat.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_01", out spalte))
                    {
                        // The cell must hold a number. An empty cell throws and sends the whole
                        // row to the error dialog, after the postings already added for this row.
                        saldo.Soll01 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll01 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll01;
                            Buchungssatz.WjMonat = 1;
                            // faktoren.BuchungsMonat turns the fiscal month into a date. Its
                            // short-date text is then parsed back for the calendar month and year,
                            // which works because both steps use the current culture.
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_02", out spalte))
                    {
                        saldo.Soll02 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll02 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll02;
                            Buchungssatz.WjMonat = 2;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_03", out spalte))
                    {
                        saldo.Soll03 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll03 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll03;

                            Buchungssatz.WjMonat = 3;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_04", out spalte))
                    {
                        saldo.Soll04 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll04 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll04;

                            Buchungssatz.WjMonat = 4;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_05", out spalte))
                    {
                        saldo.Soll05 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll05 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll05;

                            Buchungssatz.WjMonat = 5;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_06", out spalte))
                    {
                        saldo.Soll06 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll06 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll06;

                            Buchungssatz.WjMonat = 6;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_07", out spalte))
                    {
                        saldo.Soll07 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll07 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll07;

                            Buchungssatz.WjMonat = 7;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_08", out spalte))
                    {
                        saldo.Soll08 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll08 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll08;

                            Buchungssatz.WjMonat = 8;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_09", out spalte))
                    {
                        saldo.Soll09 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll09 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll09;

                            Buchungssatz.WjMonat = 9;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_10", out spalte))
                    {
                        saldo.Soll10 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Soll10 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll10;

                            Buchungssatz.WjMonat = 10;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_11", out spalte))
                    {
                        saldo.Soll11 = Convert.ToDouble(line[spalte].Replace("\"", ""));

                        if (saldo.Soll11 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll11;

                            Buchungssatz.WjMonat = 11;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_12", out spalte))
                    {
                        saldo.Soll12 = Convert.ToDouble(line[spalte].Replace("\"", ""));

                        if (saldo.Soll12 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Soll12;

                            Buchungssatz.WjMonat = 12;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    // Credit of fiscal month 1. It follows the same pattern against the same
                    // clearing account, with the value taken unchanged from the cell; months 2 to
                    // 12 follow.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_01", out spalte))
                    {
                        saldo.Haben01 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben01 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben01;

                            Buchungssatz.WjMonat = 1;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_02", out spalte))
                    {
                        saldo.Haben02 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben02 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben02;

                            Buchungssatz.WjMonat = 2;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_03", out spalte))
                    {
                        saldo.Haben03 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben03 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben03;

                            Buchungssatz.WjMonat = 3;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_04", out spalte))
                    {
                        saldo.Haben04 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben04 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben04;

                            Buchungssatz.WjMonat = 4;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_05", out spalte))
                    {
                        saldo.Haben05 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben05 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben05;

                            Buchungssatz.WjMonat = 5;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_06", out spalte))
                    {
                        saldo.Haben06 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben06 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben06;

                            Buchungssatz.WjMonat = 6;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_07", out spalte))
                    {
                        saldo.Haben07 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben07 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben07;

                            Buchungssatz.WjMonat = 7;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_08", out spalte))
                    {
                        saldo.Haben08 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben08 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben08;

                            Buchungssatz.WjMonat = 8;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_09", out spalte))
                    {
                        saldo.Haben09 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben09 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben09;

                            Buchungssatz.WjMonat = 9;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_10", out spalte))
                    {
                        saldo.Haben10 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                        if (saldo.Haben10 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben10;

                            Buchungssatz.WjMonat = 10;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_11", out spalte))
                    {
                        saldo.Haben11 = Convert.ToDouble(line[spalte].Replace("\"", ""));

                        if (saldo.Haben11 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben11;

                            Buchungssatz.WjMonat = 11;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                    // Last credit month; no columns after month 12 are read.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_12", out spalte))
                    {
                        saldo.Haben12 = Convert.ToDouble(line[spalte].Replace("\"", ""));

                        if (saldo.Haben12 != 0)
                        {
                            Buchungssatz = new Buchung();
                            unterkonto = new Unterkonto();
                            Buchungssatz.MANDANT = faktoren.Mandant_Nummer_Neu;
                            Buchungssatz.BUCHUNGSKREIS = column;
                            Buchungssatz.BUCHUNGSSL = "4";
                            Buchungssatz.AltKonto = altkonto;
                            Buchungssatz.KONTO = konto;
                            Buchungssatz.UKONTO_KONTO = unterkonto_konto;
                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                            Buchungssatz.BETRAG = saldo.Haben12;

                            Buchungssatz.WjMonat = 12;
                            Buchungssatz.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(Buchungssatz.WjMonat)).ToShortDateString();
                            Buchungssatz.KaldenderJahrMonat = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Month.ToString();
                            Buchungssatz.KaldenderJahrJahr = DateTime.Parse(Buchungssatz.BUCHUNGSDATUMTAG).Year.ToString();
                            Buchungssatz.BELEGDATUM = Buchungssatz.BUCHUNGSDATUMTAG;
                            Buchungssatz.BELEGNR = Buchungssatz.KONTO + "_" + Buchungssatz.WjMonat.ToString();
                            Buchungssatz.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        }
                    }

                }
                catch (Exception ex)
                {
                    // OK skips the rest of the row, and the postings already added for it stay in
                    // ListeBuchung. Any other answer ends the method.
                    if (Buchungssatz.ErrorResult(ex, counter).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            data.Clear();
        }

        /// <summary>
        /// Imports svliste.csv as balance records for general ledger, customers and suppliers. Each
        /// row gives an opening balance, twelve monthly debit and credit values, yearly totals and
        /// an end balance. Rows with the same booking-circle and account key are merged, and every
        /// key's end balance is also kept in Dict_Abgleich_Saldenliste.
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counter = 0;

            foreach (string[] line in data)
            {
                Saldo saldo = new Saldo();
                counter++;
                try
                {
                    // Balances are dated at the fiscal-year end and set against the clearing
                    // account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    int spalte;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out spalte))
                    {
                        saldo.AltKonto = line[spalte].Replace("\"", "");
                        double i;
                        if (double.TryParse(saldo.AltKonto, out i))
                        {
                            saldo.AltKonto = i.ToString();
                        }

                        // The account is mapped, cut at a dot and extended, as for open items. A
                        // converted number that is not an integer throws, and the row goes to the
                        // error dialog.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                        string[] split = saldo.KONTO.Split('.');
                        if (split.Length > 1)
                        {
                            saldo.KONTO = split[0];
                        }
                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else continue;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontotyp", out spalte))
                    {
                        saldo.TypKonto = line[spalte].Replace("\"", "");
                        saldo.TypKonto = saldo.TypKonto.Replace("K", "D");
                        saldo.TypKonto = saldo.TypKonto.Replace("L", "K");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S_H", out spalte))
                    {
                        saldo.VorzeichenEB = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_Wert", out spalte))
                    {
                        saldo.EbSaldo = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    // Same sign rule as in Buchungen_Saldenliste; EbSoll or EbHaben keeps the
                    // unsigned value.
                    if (saldo.VorzeichenEB == "SOLL")
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }
                    else
                    {
                        saldo.EbHaben = saldo.EbSaldo;
                        saldo.EbSaldo = saldo.EbSaldo * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_01", out spalte))
                    {
                        saldo.Soll01 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_02", out spalte))
                    {
                        saldo.Soll02 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_03", out spalte))
                    {
                        saldo.Soll03 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_04", out spalte))
                    {
                        saldo.Soll04 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_05", out spalte))
                    {
                        saldo.Soll05 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_06", out spalte))
                    {
                        saldo.Soll06 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_07", out spalte))
                    {
                        saldo.Soll07 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_08", out spalte))
                    {
                        saldo.Soll08 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_09", out spalte))
                    {
                        saldo.Soll09 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_10", out spalte))
                    {
                        saldo.Soll10 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_11", out spalte))
                    {
                        saldo.Soll11 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Soll_12", out spalte))
                    {
                        saldo.Soll12 = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_01", out spalte))
                    {
                        // Credit values are stored negated: a cell of 200 becomes -200 in Haben01.
                        saldo.Haben01 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_02", out spalte))
                    {
                        saldo.Haben02 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_03", out spalte))
                    {
                        saldo.Haben03 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_04", out spalte))
                    {
                        saldo.Haben04 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_05", out spalte))
                    {
                        saldo.Haben05 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_06", out spalte))
                    {
                        saldo.Haben06 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_07", out spalte))
                    {
                        saldo.Haben07 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_08", out spalte))
                    {
                        saldo.Haben08 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_09", out spalte))
                    {
                        saldo.Haben09 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_10", out spalte))
                    {
                        saldo.Haben10 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_11", out spalte))
                    {
                        saldo.Haben11 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Haben_12", out spalte))
                    {
                        saldo.Haben12 = Convert.ToDouble(line[spalte].Replace("\"", "")) * (-1);
                    }

                    // The yearly debit and credit totals are each rounded to two decimals.
                    // JahrBewegung is their difference, and EndSaldo adds it to the signed opening
                    // balance, also rounded.
                    saldo.JvkzSoll = System.Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    saldo.JvkZHaben = System.Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                    saldo.JahrBewegung = System.Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    saldo.EndSaldo = System.Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    // The label comes from Dict_Beschriftungen, which holds nothing for this
                    // account unless Konten has read it on this instance.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.KONTO];
                    }

                    // The key joins BuKr, which this method does not set, with the converted
                    // account, for example '<BuKr>_1200'.
                    string key = "" + saldo.BuKr
                              + "_" + saldo.KONTO;

                    // Rows whose type is none of 'S', 'D' or 'K' after remapping are dropped
                    // without a message.
                    if (saldo.TypKonto == "S")
                    {
                        // First row for a key: the balance object itself enters the list, so later
                        // merges change that very list entry.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(key))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(key, saldo.EndSaldo);

                        }
                        else
                        {
                            // Repeated key: the dictionary value and the listed balance are both
                            // increased by this row. All opening, yearly, end and monthly fields
                            // are summed, including months 13 and 14.
                            double dictValue = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key] = dictValue + saldo.EndSaldo;
                            Saldo tmpListSaldo = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            if (!object.Equals(tmpListSaldo, default(Saldo)))
                            {
                                tmpListSaldo.EbSoll = tmpListSaldo.EbSoll + saldo.EbSoll;
                                tmpListSaldo.EbHaben = tmpListSaldo.EbHaben + saldo.EbHaben;
                                tmpListSaldo.EbSaldo = tmpListSaldo.EbSaldo + saldo.EbSaldo;
                                tmpListSaldo.JvkzSoll = tmpListSaldo.JvkzSoll + saldo.JvkzSoll;
                                tmpListSaldo.JvkZHaben = tmpListSaldo.JvkZHaben + saldo.JvkZHaben;
                                tmpListSaldo.EndSaldo = tmpListSaldo.EndSaldo + saldo.EndSaldo;
                                tmpListSaldo.Soll01 = tmpListSaldo.Soll01 + saldo.Soll01;
                                tmpListSaldo.Soll02 = tmpListSaldo.Soll02 + saldo.Soll02;
                                tmpListSaldo.Soll03 = tmpListSaldo.Soll03 + saldo.Soll03;
                                tmpListSaldo.Soll04 = tmpListSaldo.Soll04 + saldo.Soll04;
                                tmpListSaldo.Soll05 = tmpListSaldo.Soll05 + saldo.Soll05;
                                tmpListSaldo.Soll06 = tmpListSaldo.Soll06 + saldo.Soll06;
                                tmpListSaldo.Soll07 = tmpListSaldo.Soll07 + saldo.Soll07;
                                tmpListSaldo.Soll08 = tmpListSaldo.Soll08 + saldo.Soll08;
                                tmpListSaldo.Soll09 = tmpListSaldo.Soll09 + saldo.Soll09;
                                tmpListSaldo.Soll10 = tmpListSaldo.Soll10 + saldo.Soll10;
                                tmpListSaldo.Soll11 = tmpListSaldo.Soll11 + saldo.Soll11;
                                tmpListSaldo.Soll12 = tmpListSaldo.Soll12 + saldo.Soll12;
                                tmpListSaldo.Soll13 = tmpListSaldo.Soll13 + saldo.Soll13;
                                tmpListSaldo.Soll14 = tmpListSaldo.Soll14 + saldo.Soll14;
                                tmpListSaldo.Haben01 = tmpListSaldo.Haben01 + saldo.Haben01;
                                tmpListSaldo.Haben02 = tmpListSaldo.Haben02 + saldo.Haben02;
                                tmpListSaldo.Haben03 = tmpListSaldo.Haben03 + saldo.Haben03;
                                tmpListSaldo.Haben04 = tmpListSaldo.Haben04 + saldo.Haben04;
                                tmpListSaldo.Haben05 = tmpListSaldo.Haben05 + saldo.Haben05;
                                tmpListSaldo.Haben06 = tmpListSaldo.Haben06 + saldo.Haben06;
                                tmpListSaldo.Haben07 = tmpListSaldo.Haben07 + saldo.Haben07;
                                tmpListSaldo.Haben08 = tmpListSaldo.Haben08 + saldo.Haben08;
                                tmpListSaldo.Haben09 = tmpListSaldo.Haben09 + saldo.Haben09;
                                tmpListSaldo.Haben10 = tmpListSaldo.Haben10 + saldo.Haben10;
                                tmpListSaldo.Haben11 = tmpListSaldo.Haben11 + saldo.Haben11;
                                tmpListSaldo.Haben12 = tmpListSaldo.Haben12 + saldo.Haben12;
                                tmpListSaldo.Haben13 = tmpListSaldo.Haben13 + saldo.Haben13;
                                tmpListSaldo.Haben14 = tmpListSaldo.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    else if (saldo.TypKonto == "D")
                    {
                        // Dict_Abgleich_Saldenliste is shared by all three types, so the first row
                        // for a key decides which list holds it. A later row of another type with
                        // the same key only adds to the dictionary value, because Find in its own
                        // list returns null.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(key))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(key, saldo.EndSaldo);

                        }
                        else
                        {
                            double dictValue = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key] = dictValue + saldo.EndSaldo;
                            Saldo tmpListSaldo = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            if (!object.Equals(tmpListSaldo, default(Saldo)))
                            {
                                tmpListSaldo.EbSoll = tmpListSaldo.EbSoll + saldo.EbSoll;
                                tmpListSaldo.EbHaben = tmpListSaldo.EbHaben + saldo.EbHaben;
                                tmpListSaldo.EbSaldo = tmpListSaldo.EbSaldo + saldo.EbSaldo;
                                tmpListSaldo.JvkzSoll = tmpListSaldo.JvkzSoll + saldo.JvkzSoll;
                                tmpListSaldo.JvkZHaben = tmpListSaldo.JvkZHaben + saldo.JvkZHaben;
                                tmpListSaldo.EndSaldo = tmpListSaldo.EndSaldo + saldo.EndSaldo;
                                tmpListSaldo.Soll01 = tmpListSaldo.Soll01 + saldo.Soll01;
                                tmpListSaldo.Soll02 = tmpListSaldo.Soll02 + saldo.Soll02;
                                tmpListSaldo.Soll03 = tmpListSaldo.Soll03 + saldo.Soll03;
                                tmpListSaldo.Soll04 = tmpListSaldo.Soll04 + saldo.Soll04;
                                tmpListSaldo.Soll05 = tmpListSaldo.Soll05 + saldo.Soll05;
                                tmpListSaldo.Soll06 = tmpListSaldo.Soll06 + saldo.Soll06;
                                tmpListSaldo.Soll07 = tmpListSaldo.Soll07 + saldo.Soll07;
                                tmpListSaldo.Soll08 = tmpListSaldo.Soll08 + saldo.Soll08;
                                tmpListSaldo.Soll09 = tmpListSaldo.Soll09 + saldo.Soll09;
                                tmpListSaldo.Soll10 = tmpListSaldo.Soll10 + saldo.Soll10;
                                tmpListSaldo.Soll11 = tmpListSaldo.Soll11 + saldo.Soll11;
                                tmpListSaldo.Soll12 = tmpListSaldo.Soll12 + saldo.Soll12;
                                tmpListSaldo.Soll13 = tmpListSaldo.Soll13 + saldo.Soll13;
                                tmpListSaldo.Soll14 = tmpListSaldo.Soll14 + saldo.Soll14;
                                tmpListSaldo.Haben01 = tmpListSaldo.Haben01 + saldo.Haben01;
                                tmpListSaldo.Haben02 = tmpListSaldo.Haben02 + saldo.Haben02;
                                tmpListSaldo.Haben03 = tmpListSaldo.Haben03 + saldo.Haben03;
                                tmpListSaldo.Haben04 = tmpListSaldo.Haben04 + saldo.Haben04;
                                tmpListSaldo.Haben05 = tmpListSaldo.Haben05 + saldo.Haben05;
                                tmpListSaldo.Haben06 = tmpListSaldo.Haben06 + saldo.Haben06;
                                tmpListSaldo.Haben07 = tmpListSaldo.Haben07 + saldo.Haben07;
                                tmpListSaldo.Haben08 = tmpListSaldo.Haben08 + saldo.Haben08;
                                tmpListSaldo.Haben09 = tmpListSaldo.Haben09 + saldo.Haben09;
                                tmpListSaldo.Haben10 = tmpListSaldo.Haben10 + saldo.Haben10;
                                tmpListSaldo.Haben11 = tmpListSaldo.Haben11 + saldo.Haben11;
                                tmpListSaldo.Haben12 = tmpListSaldo.Haben12 + saldo.Haben12;
                                tmpListSaldo.Haben13 = tmpListSaldo.Haben13 + saldo.Haben13;
                                tmpListSaldo.Haben14 = tmpListSaldo.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    else if (saldo.TypKonto == "K")
                    {
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(key))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(key, saldo.EndSaldo);

                        }
                        else
                        {
                            double dictValue = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[key] = dictValue + saldo.EndSaldo;
                            Saldo tmpListSaldo = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO && y.BuKr == saldo.BuKr);
                            if (!object.Equals(tmpListSaldo, default(Saldo)))
                            {
                                tmpListSaldo.EbSoll = tmpListSaldo.EbSoll + saldo.EbSoll;
                                tmpListSaldo.EbHaben = tmpListSaldo.EbHaben + saldo.EbHaben;
                                tmpListSaldo.EbSaldo = tmpListSaldo.EbSaldo + saldo.EbSaldo;
                                tmpListSaldo.JvkzSoll = tmpListSaldo.JvkzSoll + saldo.JvkzSoll;
                                tmpListSaldo.JvkZHaben = tmpListSaldo.JvkZHaben + saldo.JvkZHaben;
                                tmpListSaldo.EndSaldo = tmpListSaldo.EndSaldo + saldo.EndSaldo;
                                tmpListSaldo.Soll01 = tmpListSaldo.Soll01 + saldo.Soll01;
                                tmpListSaldo.Soll02 = tmpListSaldo.Soll02 + saldo.Soll02;
                                tmpListSaldo.Soll03 = tmpListSaldo.Soll03 + saldo.Soll03;
                                tmpListSaldo.Soll04 = tmpListSaldo.Soll04 + saldo.Soll04;
                                tmpListSaldo.Soll05 = tmpListSaldo.Soll05 + saldo.Soll05;
                                tmpListSaldo.Soll06 = tmpListSaldo.Soll06 + saldo.Soll06;
                                tmpListSaldo.Soll07 = tmpListSaldo.Soll07 + saldo.Soll07;
                                tmpListSaldo.Soll08 = tmpListSaldo.Soll08 + saldo.Soll08;
                                tmpListSaldo.Soll09 = tmpListSaldo.Soll09 + saldo.Soll09;
                                tmpListSaldo.Soll10 = tmpListSaldo.Soll10 + saldo.Soll10;
                                tmpListSaldo.Soll11 = tmpListSaldo.Soll11 + saldo.Soll11;
                                tmpListSaldo.Soll12 = tmpListSaldo.Soll12 + saldo.Soll12;
                                tmpListSaldo.Soll13 = tmpListSaldo.Soll13 + saldo.Soll13;
                                tmpListSaldo.Soll14 = tmpListSaldo.Soll14 + saldo.Soll14;
                                tmpListSaldo.Haben01 = tmpListSaldo.Haben01 + saldo.Haben01;
                                tmpListSaldo.Haben02 = tmpListSaldo.Haben02 + saldo.Haben02;
                                tmpListSaldo.Haben03 = tmpListSaldo.Haben03 + saldo.Haben03;
                                tmpListSaldo.Haben04 = tmpListSaldo.Haben04 + saldo.Haben04;
                                tmpListSaldo.Haben05 = tmpListSaldo.Haben05 + saldo.Haben05;
                                tmpListSaldo.Haben06 = tmpListSaldo.Haben06 + saldo.Haben06;
                                tmpListSaldo.Haben07 = tmpListSaldo.Haben07 + saldo.Haben07;
                                tmpListSaldo.Haben08 = tmpListSaldo.Haben08 + saldo.Haben08;
                                tmpListSaldo.Haben09 = tmpListSaldo.Haben09 + saldo.Haben09;
                                tmpListSaldo.Haben10 = tmpListSaldo.Haben10 + saldo.Haben10;
                                tmpListSaldo.Haben11 = tmpListSaldo.Haben11 + saldo.Haben11;
                                tmpListSaldo.Haben12 = tmpListSaldo.Haben12 + saldo.Haben12;
                                tmpListSaldo.Haben13 = tmpListSaldo.Haben13 + saldo.Haben13;
                                tmpListSaldo.Haben14 = tmpListSaldo.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // OK skips the row; any other answer ends the method before sorting.
                    if (saldo.ErrorResult(ex, counter).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            data.Clear();

            // Sorting needs every stored KONTO to be an integer string; every stored number
            // already passed Convert.ToInt64 while being read.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Imports op.csv as open items. Each account is mapped through the old chart and extended,
        /// then classified as a general-ledger, customer or supplier item. The item goes into the
        /// list for its type and into ListeOffenePosten, with the matching clearing account as
        /// counter account and posting key '90'. The three typed lists are sorted by account and
        /// document date at the end.
        /// </summary>
        private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> data = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int counter = 0;

            foreach (string[] line in data)
            {
                counter++;
                int spalte = 0;
                OffenerPosten offenerPosten = new OffenerPosten();
                try
                {
                    // Open items carry today's date as their posting date, formatted in the
                    // current culture.
                    offenerPosten.BUCHUNGSDATUMTAG = Convert.ToString(System.DateTime.Today.ToShortDateString());
                    offenerPosten.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Kontonummer", out spalte))
                    {
                        offenerPosten.AltKonto = line[spalte].Replace("\"", "");
                        double i;
                        if (double.TryParse(offenerPosten.AltKonto, out i))
                        {
                            offenerPosten.AltKonto = i.ToString();
                        }
                    }
                    else continue;

                    // The original number is mapped, cut at a dot and extended.
                    // NEU_KontoNummernErweiternKonto receives it as Int64, so a number that is not
                    // an integer throws into the error dialog.
                    offenerPosten.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(offenerPosten.AltKonto, faktoren.KrWechselAktiv);
                    string[] split = offenerPosten.KONTO.Split('.');
                    if (split.Length > 1)
                    {
                        offenerPosten.KONTO = split[0];
                    }
                    offenerPosten.NEU_KontoNummernErweiternKonto(Convert.ToInt64(offenerPosten.KONTO), offenerPosten.AltKonto, faktoren);
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegdatum", out spalte))
                    {
                        offenerPosten.BELEGDATUM = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer1", out spalte))
                    {
                        offenerPosten.BELEGNR = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Belegnummer2", out spalte))
                    {
                        offenerPosten.BELEGNR2 = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Betrag", out spalte))
                    {
                        // The amount cell must be numeric; an empty cell throws.
                        offenerPosten.BETRAG = Convert.ToDouble(line[spalte].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Waehrung", out spalte))
                    {
                        offenerPosten.WAEHRUNGSID = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Gegenkontonummer", out spalte))
                    {
                        // The counter account is stored as read, without mapping; the counter
                        // account used for the item is set below from its type.
                        offenerPosten.AltGegenKonto = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Buchungstext", out spalte))
                    {
                        offenerPosten.BUCHUNGSTEXT = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Valutadatum", out spalte))
                    {
                        offenerPosten.VALUTADATUM = line[spalte].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faelligkeitsdatum", out spalte))
                    {
                        offenerPosten.FaelligkeitsDatum = line[spalte].Replace("\"", "");
                    }

                    // Every open item gets posting key '90', whatever its type.
                    offenerPosten.BUCHUNGSSL = "90";
                    string kurzbez = string.Empty;
                    // Original numbers no longer than Alt_Skr_Laenge_Sachkonten are general-ledger
                    // items; their labels come from Dict_Beschriftungen, or stay empty.
                    if (Convert.ToInt64(offenerPosten.AltKonto.Length) <= faktoren.Alt_Skr_Laenge_Sachkonten)
                    {
                        offenerPosten.TypKonto = "S";
                        if (Dict_Beschriftungen.ContainsKey(offenerPosten.KONTO))
                        {
                            kurzbez = Dict_Beschriftungen[offenerPosten.KONTO];
                        }
                        offenerPosten.KURZBEZ = kurzbez;
                        offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;

                        thirdPartyProvidersImport.ListeOpSachkonten.Add(offenerPosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);

                    }
                    else if (Convert.ToInt64(offenerPosten.AltKonto) * faktoren.Multiplikator_Personenkonten > faktoren.Neu_Skr_Bis_Sachkonten && Convert.ToInt64(offenerPosten.AltKonto) * faktoren.Multiplikator_Personenkonten < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        // Longer numbers are classified by value after multiplying with
                        // Multiplikator_Personenkonten: strictly above Neu_Skr_Bis_Sachkonten and
                        // strictly below Neu_Skr_Von_Kreditoren means customer. With multiplier 10
                        // and limits 9999 and 700000, original 10001 gives 100010, a customer,
                        // while 70001 gives 700010, a supplier.
                        offenerPosten.TypKonto = "D";
                        if (Dict_Beschriftungen.ContainsKey(offenerPosten.KONTO))
                        {
                            kurzbez = Dict_Beschriftungen[offenerPosten.KONTO];
                        }

                        offenerPosten.KURZBEZ = kurzbez;
                        offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;

                        thirdPartyProvidersImport.ListeOpDebitoren.Add(offenerPosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);

                    }
                    else
                    {
                        // Everything else becomes a supplier item, including long numbers that
                        // stay at or below Neu_Skr_Bis_Sachkonten once multiplied.
                        offenerPosten.TypKonto = "K";
                        if (Dict_Beschriftungen.ContainsKey(offenerPosten.KONTO))
                        {
                            kurzbez = Dict_Beschriftungen[offenerPosten.KONTO];
                        }

                        offenerPosten.KURZBEZ = kurzbez;
                        offenerPosten.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;

                        thirdPartyProvidersImport.ListeOpKreditoren.Add(offenerPosten);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(offenerPosten);
                    }
                }
                catch (Exception ex)
                {
                    if (offenerPosten.ErrorResult(ex, counter).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            data.Clear();
            // Sorted by numeric account, then by document date. An empty or unparsable BELEGDATUM
            // sorts first.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList();
            thirdPartyProvidersImport.ListeOpSachkonten = thirdPartyProvidersImport.ListeOpSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ThenBy(datum => BelegdatumSortierwert(datum.BELEGDATUM)).ToList();
        }

        private static DateTime BelegdatumSortierwert(string belegdatum)
        {
            DateTime datum;
            DateTime.TryParse(belegdatum, out datum);
            return datum;
        }

        /// <summary>
        /// Reduces old-layout postings, where one booking number can span several lines, to the
        /// lines that enter ListeBuchung. Lines are grouped by Buchungssatznummer: single lines
        /// pass unchanged and pairs yield one line. Larger groups are rewritten so that the line
        /// with the highest account carries the group and the others point back to it, or, when a
        /// text contains 'Z:' or 'Anzahlung', point to Neu_Skr_VerrechnungsKonto. The input list is
        /// emptied at the end.
        /// </summary>
        private void EinzelbuchungenALT(List<Buchung> buchungsliste, Faktoren faktoren, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            Buchung Buchungssatz = new Buchung();
            // GroupBy keeps the order in which booking numbers first appear, and the order of
            // lines within each group.
            foreach (var item in buchungsliste.GroupBy(position => position.Buchungssatznummer, (position, Group) => Group))
            {
                Buchungssatz = new Buchung();
                switch (item.Count())
                {
                    // Single line: added as read.
                    case 1:
                        Buchungssatz = item.First();
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                        break;
                    // Pair: only one of the two lines is added.
                    case 2:
                        if (Convert.ToInt64(item.First().GEGENKONTO) > 0)
                            Buchungssatz = item.First();
                        else
                            Buchungssatz = item.Last();
                        thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);

                        break;
                    // Three or more lines: copied into a list so they can be sorted and indexed.
                    default:
                        List<Buchung> data = new List<Buchung>();
                        foreach (Buchung bSatz in item)
                        {
                            data.Add(bSatz);
                        }

                        // Mode 1 applies when any line has an account or counter account above
                        // Neu_Skr_Bis_Sachkonten; the lines are then sorted by account,
                        // descending, so the line with the highest account comes first.
                        int SachkontoModus = 0;
                        for (int i = 0; i < data.Count; i++)
                        {
                            if (Convert.ToInt64(data[i].KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                SachkontoModus = 1;
                            }
                            else if (Convert.ToInt64(data[i].GEGENKONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                SachkontoModus = 1;
                            }
                        }

                        if (SachkontoModus == 1)
                        {
                            data = data.OrderByDescending(buchungssatz => Convert.ToInt64(buchungssatz.KONTO)).ToList();
                        }

                        // Mode 2 overrides mode 1 when any posting text contains 'Z:' or
                        // 'Anzahlung'; the descending sort from mode 1 stays in effect.
                        for (int i = 0; i < data.Count; i++)
                        {
                            if (data[i].BUCHUNGSTEXT.Contains("Z:") || data[i].BUCHUNGSTEXT.Contains("Anzahlung"))
                            {
                                SachkontoModus = 2;
                            }
                        }

                        // b_ok marks that the first line was rewritten as the group head in mode 1
                        // or 2, and b_ok2 that the first line was added. konto1, konto2 and betrag
                        // remember the last added line for the mirror test below, and
                        // skripteintrag holds the head account in mode 1.
                        int b_ok = 0;
                        int b_ok2 = 0;
                        long konto1 = 0;
                        long konto2 = 0;
                        Double betrag = 0;
                        string skripteintrag = "";

                        for (int i = 0; i < data.Count; i++)
                        {
                            if (i == 0)
                            {
                                Buchungssatz = new Buchung(data[i]);

                                if (Buchungssatz.TypKonto == "D" || Buchungssatz.TypKonto == "K")
                                {
                                    // Mode 1: the head's account becomes the counter account of
                                    // the later lines, and its own counter account and cost
                                    // centres are cleared. Example: group 10001/0 119, 8400/10001
                                    // 100, 1776/10001 19 with TypKonto 'D' on the first line. The
                                    // head is added as 10001 without counter account, then 8400
                                    // and 1776 are added with counter account 10001.
                                    if (SachkontoModus == 1)
                                    {
                                        skripteintrag = Buchungssatz.KONTO;

                                        Buchungssatz.GEGENKONTO = "";
                                        Buchungssatz.UKONTO_GKONTO = "";
                                        Buchungssatz.BETRAG = Buchungssatz.BETRAG;
                                        Buchungssatz.KOST1 = "";
                                        Buchungssatz.KOST2 = "";
                                        Buchungssatz.GKOST1 = "";
                                        Buchungssatz.GKOST2 = "";
                                        b_ok = 1;
                                    }
                                    else if (SachkontoModus == 2)
                                    {
                                        // Mode 2: the head keeps its account and is set against
                                        // Neu_Skr_VerrechnungsKonto.
                                        Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        b_ok = 1;
                                    }
                                }
                                else if (Buchungssatz.TypKonto == "S")
                                {
                                    // A general-ledger head whose BU_FREIESFELD2 is '0,00' or
                                    // 'VSt', or whose counter account is 0, is not added. b_ok2
                                    // then stays 0, and the second line is processed like the
                                    // later ones.
                                    if (Buchungssatz.BU_FREIESFELD2 == "0,00" || Buchungssatz.BU_FREIESFELD2 == "VSt" || Convert.ToInt64(Buchungssatz.GEGENKONTO) == 0)
                                        continue;

                                    // The head's accounts and amount are remembered for the mirror
                                    // test.
                                    konto1 = Convert.ToInt64(Buchungssatz.KONTO);
                                    konto2 = Convert.ToInt64(Buchungssatz.GEGENKONTO);
                                    betrag = Buchungssatz.BETRAG;
                                }

                                thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                                b_ok2 = 1;
                            }
                            else if (i != 1 || b_ok2 != 1 || b_ok != 0)
                            {
                                // Reached for every later line except one case: the second line is
                                // dropped when the first line was added without being rewritten as
                                // a head (b_ok 0, b_ok2 1).
                                Buchungssatz = new Buchung(data[i]);

                                long tmp_gegenkonto = Convert.ToInt64(Buchungssatz.GEGENKONTO);
                                // Lines without a counter account (0) are never added.
                                if (Convert.ToInt64(Buchungssatz.GEGENKONTO) != 0)
                                {
                                    if (b_ok == 1)
                                    {
                                        if (SachkontoModus == 1)
                                        {
                                            // Mode 1: the counter account becomes the head
                                            // account. A line whose own account is the head
                                            // account takes its original counter account as its
                                            // account instead, so it does not book against itself.
                                            Buchungssatz.GEGENKONTO = skripteintrag;
                                            if (Buchungssatz.GEGENKONTO == Buchungssatz.KONTO)
                                                Buchungssatz.KONTO = tmp_gegenkonto.ToString();
                                        }
                                        else if (SachkontoModus == 2)
                                        {
                                            // Mode 2: every later line is set against the clearing
                                            // account, like the head.
                                            Buchungssatz.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                        }
                                    }

                                    if (b_ok == 0 && Convert.ToInt64(Buchungssatz.GEGENKONTO) == konto1 && Convert.ToInt64(Buchungssatz.KONTO) == konto2 && Math.Abs(Buchungssatz.BETRAG) == Math.Abs(betrag))
                                        continue;
                                    betrag = Buchungssatz.BETRAG;
                                    konto1 = Convert.ToInt64(Buchungssatz.KONTO);
                                    konto2 = Convert.ToInt64(Buchungssatz.GEGENKONTO);

                                    thirdPartyProvidersImport.ListeBuchung.Add(Buchungssatz);
                                }
                            }
                        }
                        break;
                }
            }
            // The caller's list is emptied after processing.
            buchungsliste.Clear();
        }

        /// <summary>
        /// Reads the asset master lines by fixed column positions. For each asset it creates a
        /// master record (Wirtschaftsgut), a development record (Inventarentwicklung) and, when the
        /// acquisition cost at the start of the fiscal year is not zero, a carry-forward movement
        /// with type 100. The other four asset passes read the same lines again for their own
        /// movements.
        /// </summary>
        private void AnlagenbuchhaltungStamm(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] fields;
            StringReader stringReader;
            Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;
            // The loop stops one element before the end; when the file ends with a line break,
            // that element is the empty remainder of the split. Every other line, including the
            // first, is treated as a data record.
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                Wirtschaftsgut anlage = new Wirtschaftsgut();
                Inventarentwicklung inventar = new Inventarentwicklung();
                InventarBewegung bwg = new InventarBewegung();
                try
                {
                    // Quoted parse first, then an unquoted retry on failure, as in
                    // Buchungen_Zeilenweise. An exception in the retry is not caught and leaves
                    // this method.
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    anlage.Buchungskreis = 0;

                    // Column 0 holds the asset account, which must be an integer. It is mapped
                    // through the old chart and extended to the target length.
                    long retainedKonto = Convert.ToInt64(fields[0]);
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(retainedKonto), faktoren.KrWechselAktiv).Split('.');
                    anlage.FibuKonto = Convert.ToInt64(split[0]);
                    if (split.Length > 1)
                    {
                        anlage.FibuKonto = Convert.ToInt64(split[0]);
                    }
                    anlage.NEU_KontoNummernErweiternKonto(Convert.ToInt64(anlage.FibuKonto), faktoren);
                    // Column 2 is the asset ID with quotes and slashes removed; it also serves as
                    // inventory number, and every movement of the asset carries it.
                    anlage.WgId = fields[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    anlage.Inventarnummer = anlage.WgId;
                    // Column 5 is the description; semicolons in it become spaces.
                    anlage.InventarBezeichnung = fields[5].Replace(";", " ");
                    anlage.Afa_Art = fields[7];

                    // The depreciation text in column 7 is mapped to the numeric codes below. An
                    // empty text gets '80', and a text not listed is kept unchanged. The
                    // comparison is exact and case-sensitive, and only two texts also keep their
                    // wording in Afa_ArtText.
                    if (string.IsNullOrEmpty(anlage.Afa_Art))
                    {
                        anlage.Afa_Art = "80";
                    }
                    else if (anlage.Afa_Art.Equals("Degressiv mit automatischem Übergang"))
                    {
                        anlage.Afa_Art = "2";
                        anlage.Afa_ArtText = "Degressiv mit automatischem Übergang";
                    }
                    else if (anlage.Afa_Art.Equals("Gebäude-linear"))
                    {
                        anlage.Afa_Art = "1";
                        anlage.Afa_ArtText = "Gebäude-linear";
                    }
                    else if (anlage.Afa_Art.Equals("Geom.-degressiv"))
                    {
                        anlage.Afa_Art = "2";
                    }
                    else if (anlage.Afa_Art.Equals("GWG"))
                    {
                        anlage.Afa_Art = "4";
                    }
                    else if (anlage.Afa_Art.Equals("GWG-Vollabschreibung"))
                    {
                        anlage.Afa_Art = "4";
                    }
                    else if (anlage.Afa_Art.Equals("keine Abschreibung"))
                    {
                        anlage.Afa_Art = "80";
                    }
                    else if (anlage.Afa_Art.Equals("Linear"))
                    {
                        anlage.Afa_Art = "1";
                    }
                    else if (anlage.Afa_Art.Equals("Linear mit freiem %-Satz"))
                    {
                        anlage.Afa_Art = "1";
                    }
                    else if (anlage.Afa_Art.Equals("lineare Gebäude-AfA 4%"))
                    {
                        anlage.Afa_Art = "11";
                    }
                    else if (anlage.Afa_Art.Equals("lineare Gebäude-AfA 3%"))
                    {
                        anlage.Afa_Art = "10";
                    }
                    else if (anlage.Afa_Art.Equals("Poolabschreibung 4"))
                    {
                        anlage.Afa_Art = "4";
                    }
                    else if (anlage.Afa_Art.Equals("Poolabschreibung GWG"))
                    {
                        anlage.Afa_Art = "7";
                    }

                    // Column positions: 9 acquisition date, 10 depreciation start, 11 useful life
                    // in months, 12 rate, 13 and 14 cost at the start and end of the fiscal year,
                    // 20 the value held in buchwert_ende_wj, 21 and 22 the values stored as
                    // StWertWjEnd and StWertWjBeg. Numeric cells must parse, or the row goes to
                    // the error dialog.
                    anlage.AKHKDatum = fields[9];
                    anlage.Afa_BeginnDatum = fields[10];
                    anlage.Afa_Prozent = fields[12];
                    anlage.NutzungsdauerMonate = Convert.ToInt32(fields[11]);
                    anlage.AKHKBeginnWj = Convert.ToDouble(fields[13]);
                    anlage.AKHKEndeWj = Convert.ToDouble(fields[14]);
                    double buchwert_ende_wj = Convert.ToDouble(fields[20]);
                    anlage.StWertWjBeg = Convert.ToDouble(fields[22]);
                    anlage.StWertWjEnd = Convert.ToDouble(fields[21]);
                    anlage.SAfaArtText = fields[24];
                    
                    // Special depreciation: column 25 is read only when the text in column 24 is
                    // not blank, and 'Paragraph 7g' is coded '1'.
                    if (!String.IsNullOrWhiteSpace(anlage.SAfaArtText))
                    {
                       anlage.SAfaArt = fields[25];
                       if (anlage.SAfaArt== "Paragraph 7g")
                       {
                            anlage.SAfaArt = "1";
                       }
                    }

                    // Columns 26, 27 and 30 hold the total rate, the total amount and the value
                    // stored as SAfaAufzuLj; columns 27 and 30 must be numeric.
                    anlage.SAfaGesProz = fields[26];
                    anlage.SAfaGes = Convert.ToDouble(fields[27]);
                    anlage.SAfaAufzuLj = Convert.ToDouble(fields[30]);

                    // maximale normale AfA im Gj des Zugang
                    anlage.NAfaWjEnd = Convert.ToDouble(fields[19]);      // NAFA Summe bis zum Ende WJ
                    // NAfaVj is column 19 minus column 20, rounded: 5000 and 1000 give 4000. A
                    // negative result is replaced by column 13 minus column 22, so 12000 and 8000
                    // give 4000.
                    anlage.NAfaVj = Math.Round(anlage.NAfaWjEnd - buchwert_ende_wj, 2);             // NAFA bis zum Beginn WJ
                    if (anlage.NAfaVj < 0)
                        anlage.NAfaVj = Math.Round(anlage.AKHKBeginnWj - Convert.ToDouble(fields[22]), 2);

                    // An asset without cost at the start of the year gets NAfaVj 0, whatever was
                    // computed above.
                    if (anlage.AKHKBeginnWj == 0)
                        anlage.NAfaVj = 0;

                    // Eintragen von NAFA/ SAFA findet nicht in der Anlage statt, sondern in der Bewegung zur Anlage

                    anlage.Restwert = 1;
                    // nicht in Original enthalten
                    anlage.UebDegLin = "1";
                    anlage.WirkGlAfaBetrag = "1";
                    anlage.Rundung = "1";
                    anlage.UstObjekt = "1";

                    // Inventarentwicklung
                    inventar.Buchungskreis = 0;
                    // The development record copies the master values and adds columns 15, 16 and
                    // 18, which feed both the cost side and the book-value side, plus columns 20,
                    // 21, 22 and 30 for the book values.
                    inventar.Inventarnummer = anlage.Inventarnummer;
                    inventar.Bezeichnung = anlage.InventarBezeichnung;
                    inventar.FibuKonto = anlage.FibuKonto;
                    inventar.GesNd = anlage.NutzungsdauerMonate;
                    inventar.Akhk_Datum = anlage.AKHKDatum;
                    inventar.Akhk_BeginnWj = anlage.AKHKBeginnWj;
                    inventar.Akhk_EndeWj = anlage.AKHKEndeWj;
                    inventar.Akhk_Zugang = Convert.ToDouble(fields[15]);
                    inventar.Akhk_Abgang = Convert.ToDouble(fields[16]);
                    inventar.Akhk_Zuschreibung = Convert.ToDouble(fields[18]);
                    inventar.Buchwert_Zugang = Convert.ToDouble(fields[15]);
                    inventar.Buchwert_Abgang = Convert.ToDouble(fields[16]);
                    inventar.Buchwert_Zuschreibung = Convert.ToDouble(fields[18]);
                    inventar.Buchwert_Afa = Convert.ToDouble(fields[20]);
                    inventar.Buchwert_EndeWj = Convert.ToDouble(fields[21]);
                    inventar.Buchwert_BeginnWj = Convert.ToDouble(fields[22]);
                    inventar.Buchwert_SoAfa = Convert.ToDouble(fields[30]);
                    inventar.Afa_BeginnDatum = anlage.Afa_BeginnDatum;
                    inventar.Afa_Prozent = anlage.Afa_Prozent;

                    // Depreciation at the start of the year is the start cost minus column 22:
                    // 12000 and 8000 give 4000.
                    inventar.Afa_BeginnWj = inventar.Akhk_BeginnWj - inventar.Buchwert_BeginnWj;
                    inventar.Afa_EndeWj = anlage.NAfaWjEnd;
                    inventar.Afa_Zugang = Convert.ToDouble(fields[20]);
                    inventar.Afa_Art = anlage.Afa_Art;
                    inventar.UstObjekt = "1";

                    // When there is a disposal, its book value comes from column 23, and its
                    // depreciation is the start depreciation plus column 20, rounded.
                    if (inventar.Akhk_Abgang != 0)
                    {
                        inventar.Buchwert_Abgang = Convert.ToDouble(fields[23]);
                        inventar.Afa_Abgang = System.Math.Round(inventar.Afa_BeginnWj + inventar.Afa_Zugang, 2);
                    }

                    // Master and development records are added for every parsed asset; only the
                    // carry-forward movement below depends on an amount.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(anlage);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(inventar);

                    // Bewegung
                    bwg.Buchungskreis = 0;
                    bwg.WgId = anlage.WgId;
                    // Carry-forward movement (type 100, internal) dated at the fiscal-year start,
                    // with column 22 as StWert, the start cost and NAfaVj.
                    bwg.BewegKey = "1";
                    bwg.BewegDatum = faktoren.Wj_Beginn;
                    bwg.BewegArtNr = 100.ToString();
                    bwg.BewegArtText = "\"Vortrag\"";
                    bwg.IntNrBeweg = "1";
                    bwg.KzIntExt = "i";
                    bwg.StWert = anlage.StWertWjBeg.ToString();
                    bwg.AhkBetrag = anlage.AKHKBeginnWj.ToString();
                    bwg.NAfa = anlage.NAfaVj;

                    // Assets acquired during the year, with start cost 0, get no carry-forward
                    // movement.
                    if (Convert.ToDouble(bwg.AhkBetrag) != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bwg);
                    }
                }
                catch (Exception ex)
                {
                    // OK skips this asset; Cancel, which is also the result when the dialog is
                    // closed, ends this pass. The following asset passes still run.
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + anlage.Inventarnummer + Environment.NewLine + "Bezeichnung: " + anlage.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventarstamm", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Adds one depreciation movement (type 7000, internal) per asset at the fiscal-year end,
        /// with column 20 as amount, column 13 as base and the useful life in months as remaining
        /// life. It is added for every parsed asset, even when the amount is 0.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAfa(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] fields;
            StringReader stringReader;
            Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                Wirtschaftsgut anlage = new Wirtschaftsgut();
                Inventarentwicklung inventar = new Inventarentwicklung();
                InventarBewegung bwg = new InventarBewegung();
                try
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    anlage.Buchungskreis = 0;

                    long retainedKonto = Convert.ToInt64(fields[0]);
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(retainedKonto), faktoren.KrWechselAktiv).Split('.');
                    anlage.FibuKonto = Convert.ToInt64(split[0]);
                    if (split.Length > 1)
                    {
                        anlage.FibuKonto = Convert.ToInt64(split[0]);
                    }
                    anlage.NEU_KontoNummernErweiternKonto(Convert.ToInt64(anlage.FibuKonto), faktoren);
                    anlage.WgId = fields[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    anlage.Inventarnummer = anlage.WgId;
                    anlage.InventarBezeichnung = fields[5].Replace(";", " ");
                    anlage.Afa_Art = fields[7];

                    if (string.IsNullOrEmpty(anlage.Afa_Art))
                    {
                        anlage.Afa_Art = "80";
                    }
                    else
                    {
                        anlage.Afa_Art = anlage.Afa_Art.Replace("Linear", "1");
                        anlage.Afa_Art = anlage.Afa_Art.Replace("GWG-Vollabschreibung", "4");
                        anlage.Afa_Art = anlage.Afa_Art.Replace("Geom.-degressiv", "2");
                        anlage.Afa_Art = anlage.Afa_Art.Replace("Gebäude-linear", "1");
                    }

                    anlage.AKHKDatum = fields[9];
                    anlage.Afa_BeginnDatum = fields[10];
                    anlage.NutzungsdauerMonate = Convert.ToInt32(fields[11]);
                    anlage.AKHKBeginnWj = Convert.ToDouble(fields[13]);
                    anlage.NAfaWjEnd = Convert.ToDouble(fields[19]);      // NAFA Summe bis zum Ende WJ

                    inventar.Afa_Zugang = Convert.ToDouble(fields[20]);
                    anlage.NAfaVj = Math.Round(anlage.NAfaWjEnd - inventar.Afa_Zugang, 2);             // NAFA bis zum Beginn WJ

                    // NAfa is assigned twice; the later assignment, column 20, is the value
                    // stored.
                    bwg.NAfa = anlage.NAfaWjEnd;
                    bwg.Bmgl = anlage.AKHKBeginnWj.ToString();
                    bwg.BmglRestNd = anlage.NutzungsdauerMonate.ToString();
                    bwg.Buchungskreis = 0;
                    bwg.WgId = anlage.WgId;
                    bwg.BewegKey = "1";
                    bwg.BewegDatum = faktoren.Wj_Ende;
                    bwg.BewegArtNr = 7000.ToString();
                    bwg.BewegArtText = "\"Normal-Afa\"";
                    bwg.IntNrBeweg = "1";
                    bwg.KzIntExt = "i";
                    bwg.StWert = string.Empty;
                    bwg.AhkBetrag = string.Empty;
                    bwg.NAfa = inventar.Afa_Zugang;

                    // No amount test here, unlike the carry-forward in AnlagenbuchhaltungStamm.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(bwg);
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + anlage.Inventarnummer + Environment.NewLine + "Bezeichnung: " + anlage.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung Afa", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Adds an addition movement (type 1300, external) for assets with a non-zero addition in
        /// column 15. It is dated at the acquisition date, carries column 15 as cost and column 20
        /// as depreciation, and is counted in faktoren.Anzahl_Inventar_Zugang.
        /// </summary>
        private void AnlagenbuchhaltungBewegungZugang(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] fields;
            StringReader stringReader;
            Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                Wirtschaftsgut anlage = new Wirtschaftsgut();
                Inventarentwicklung inventar = new Inventarentwicklung();
                InventarBewegung bwg = new InventarBewegung();
                try
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    anlage.Buchungskreis = 0;

                    long retainedKonto = Convert.ToInt64(fields[0]);
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(retainedKonto), faktoren.KrWechselAktiv).Split('.');
                    anlage.FibuKonto = Convert.ToInt64(split[0]);
                    if (split.Length > 1)
                    {
                        anlage.FibuKonto = Convert.ToInt64(split[0]);
                    }
                    anlage.NEU_KontoNummernErweiternKonto(Convert.ToInt64(anlage.FibuKonto), faktoren);
                    anlage.WgId = fields[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    anlage.Inventarnummer = anlage.WgId;
                    anlage.InventarBezeichnung = fields[5].Replace(";", " ");
                    anlage.AKHKDatum = fields[9];
                    anlage.AKHKBeginnWj = Convert.ToDouble(fields[13]);

                    inventar.Akhk_Zugang = Convert.ToDouble(fields[15]);
                    // No addition: the asset is skipped without a movement or a message.
                    if (inventar.Akhk_Zugang == 0)
                    {

                        continue;
                    }

                    inventar.Afa_Zugang = Convert.ToDouble(fields[20]);
                    anlage.NAfaWjEnd = Convert.ToDouble(fields[19]);      // NAFA Summe 

                    bwg.NAfa = anlage.NAfaWjEnd;
                    anlage.NAfaVj = 0;

                    // Konten
                    bwg.KontoNrNeu = anlage.FibuKonto;
                    bwg.BuchTxt = anlage.InventarBezeichnung;
                    bwg.Buchungskreis = 0;
                    bwg.WgId = anlage.WgId;
                    bwg.BewegKey = "1";
                    // The acquisition date is copied as raw text from column 9.
                    bwg.BewegDatum = anlage.AKHKDatum;
                    bwg.BewegArtNr = 1300.ToString();
                    bwg.BewegArtText = "\"Zugang plus\"";
                    bwg.IntNrBeweg = "1";
                    bwg.KzIntExt = "e";
                    bwg.StWert = "0";
                    bwg.AhkBetrag = inventar.Akhk_Zugang.ToString();
                    bwg.NAfa = inventar.Afa_Zugang;

                    if (inventar.Akhk_Zugang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bwg);
                        // The counter on faktoren grows once per addition movement and is not
                        // reset here, so repeated imports with the same faktoren keep adding.
                        faktoren.Anzahl_Inventar_Zugang++;
                    }
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + anlage.Inventarnummer + Environment.NewLine + "Bezeichnung: " + anlage.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Inventar-Zugang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Adds a full-disposal movement (type 4100, external) for assets with a non-zero disposal
        /// in column 16. The date is searched in the raw lines of anlbuch.csv; the cost is the
        /// start cost, StWert is column 22, and the depreciation is the prior depreciation plus
        /// column 20. Each movement is counted in faktoren.Anzahl_Inventar_Abgang.
        /// </summary>
        private void AnlagenbuchhaltungBewegungAbgang(List<string> listeOriginalAnlagenInventarStamm, List<string> listeOriginalAnlagenBewegung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] fields;
            StringReader stringReader;
            Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;

            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                Wirtschaftsgut anlage = new Wirtschaftsgut();
                Inventarentwicklung inventar = new Inventarentwicklung();
                InventarBewegung bwg = new InventarBewegung();
                try
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    anlage.Buchungskreis = 0;

                    long retainedKonto = Convert.ToInt64(fields[0]);
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(retainedKonto), faktoren.KrWechselAktiv).Split('.');
                    anlage.FibuKonto = Convert.ToInt64(split[0]);
                    if (split.Length > 1)
                    {
                        anlage.FibuKonto = Convert.ToInt64(split[0]);
                    }
                    anlage.NEU_KontoNummernErweiternKonto(Convert.ToInt64(anlage.FibuKonto), faktoren);
                    anlage.WgId = fields[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    anlage.Inventarnummer = anlage.WgId;
                    anlage.InventarBezeichnung = fields[5].Replace(";", " ");
                    anlage.AKHKDatum = fields[9];
                    anlage.AKHKBeginnWj = Convert.ToDouble(fields[13]);
                    anlage.NAfaWjEnd = Convert.ToDouble(fields[19]);      // NAFA Summe
                    // Prior depreciation is column 13 minus column 22 and is not rounded here;
                    // rounding happens when it is added to column 20 below.
                    anlage.NAfaVj = anlage.AKHKBeginnWj - Convert.ToDouble(fields[22]);             // NAFA bis zum Beginn WJ   

                    inventar.Akhk_Abgang = Convert.ToDouble(fields[16]);
                    // No disposal: the asset is skipped without a movement or a message.
                    if (inventar.Akhk_Abgang == 0)
                    {
                        continue;
                    }

                    inventar.Afa_Abgang = Convert.ToDouble(fields[20]);

                    bwg.NAfa = anlage.NAfaWjEnd;
                    // Konten
                    bwg.KontoNrNeu = anlage.FibuKonto;
                    bwg.BuchTxt = anlage.InventarBezeichnung;
                    bwg.Buchungskreis = 0;
                    bwg.WgId = anlage.WgId;
                    bwg.BewegKey = "1";
                    string zeile_anlage = fields[2];
                    string zeile_7000 = "7";
                    // Linear search through the movement lines, leaving out the last element as
                    // the master loop does. The first line whose column 0 equals column 2 of the
                    // asset as parsed and whose column 6 is '7' supplies the date from its column
                    // 7. Lines too short for the test throw and are ignored; with no match,
                    // BewegDatum is not set here.
                    for (int l = 0; l < listeOriginalAnlagenBewegung.Count - 1; l++)
                    {
                        try
                        {
                            if (zeile_anlage == (listeOriginalAnlagenBewegung[l].Split(';').ElementAt(0)) && zeile_7000 == (listeOriginalAnlagenBewegung[l].Split(';').ElementAt(6)))
                            {
                                bwg.BewegDatum = listeOriginalAnlagenBewegung[l].Split(';').ElementAt(7);
                                break;
                            }
                        }
                        catch (Exception)
                        { }
                    }
                    bwg.BewegArtNr = 4100.ToString();
                    bwg.BewegArtText = "\"Vollabgang\"";
                    bwg.IntNrBeweg = "1";
                    bwg.KzIntExt = "e";
                    bwg.StWert = Convert.ToDouble(fields[22]).ToString();
                    bwg.AhkBetrag = anlage.AKHKBeginnWj.ToString();
                    // Example: start cost 12000, column 22 8000 and column 20 1000 give NAfa 4000
                    // + 1000 = 5000.
                    bwg.NAfa = Math.Round(anlage.NAfaVj + inventar.Afa_Abgang, 2);

                    if (inventar.Akhk_Abgang != 0)
                    {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bwg);
                        // Disposal counter on faktoren, raised once per movement added.
                        faktoren.Anzahl_Inventar_Abgang++;
                    }
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + anlage.Inventarnummer + Environment.NewLine + "Bezeichnung: " + anlage.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + Environment.NewLine + ex.Message, "Hinweis Inventar-Abgang", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }

        /// <summary>
        /// Adds the closing-sum movement (type 8000, internal) per asset at the fiscal-year end and
        /// marks it with isAddison. It carries the year-end cost from column 14, the cumulative
        /// depreciation from column 19, special depreciation 0 and a derived StWert.
        /// </summary>
        private void AnlagenbuchhaltungBewegungSumme(List<string> listeOriginalAnlagenInventarStamm, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            string[] fields;
            StringReader stringReader;
            Microsoft.VisualBasic.FileIO.TextFieldParser textFieldParser;
            for (int i = 0; i < listeOriginalAnlagenInventarStamm.Count - 1; i++)
            {
                Wirtschaftsgut anlage = new Wirtschaftsgut();
                Inventarentwicklung inventar = new Inventarentwicklung();
                InventarBewegung bwg = new InventarBewegung();
                try
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = true;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }
                catch (Exception)
                {
                    stringReader = new StringReader(listeOriginalAnlagenInventarStamm[i]);
                    textFieldParser = new Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader);
                    textFieldParser.Delimiters = new string[] { ";" };
                    textFieldParser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited;
                    textFieldParser.HasFieldsEnclosedInQuotes = false;
                    fields = textFieldParser.ReadFields();
                    textFieldParser.Dispose();
                    stringReader.Dispose();
                    stringReader = null;
                }

                try
                {
                    anlage.Buchungskreis = 0;

                    long retainedKonto = Convert.ToInt64(fields[0]);
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToString(retainedKonto), faktoren.KrWechselAktiv).Split('.');
                    anlage.FibuKonto = Convert.ToInt64(split[0]);
                    if (split.Length > 1)
                    {
                        anlage.FibuKonto = Convert.ToInt64(split[0]);
                    }
                    anlage.NEU_KontoNummernErweiternKonto(Convert.ToInt64(anlage.FibuKonto), faktoren);
                    // The mapped and extended asset account is stored as the movement's account.
                    bwg.KontoNrNeu = anlage.FibuKonto;
                    anlage.WgId = fields[2].Replace("\"", string.Empty).Replace("/", string.Empty);
                    anlage.Inventarnummer = anlage.WgId;
                    anlage.InventarBezeichnung = fields[5].Replace(";", " ");
                    anlage.AKHKDatum = fields[9];
                    anlage.NAfaWjEnd = Convert.ToDouble(fields[19]);      // NAFA Summe

                    anlage.StWertWjBeg = Convert.ToDouble(fields[22]);
                    anlage.StWertWjEnd = Convert.ToDouble(fields[21]);
                    anlage.AKHKBeginnWj = Convert.ToDouble(fields[13]);
                    anlage.AKHKEndeWj = Convert.ToDouble(fields[14]);

                    inventar.Afa_Zugang = Convert.ToDouble(fields[20]);

                    bwg.BewegArtNr = 8000.ToString();
                    bwg.BewegArtText = "\"Summe\"";

                    bwg.isAddison = true;

                    // StWert is column 22 minus column 20: 10000 and 2000 give 8000.
                    bwg.StWert = (anlage.StWertWjBeg - inventar.Afa_Zugang).ToString();
                    // An asset without start cost uses column 21 directly as StWert.
                    if (anlage.AKHKBeginnWj == 0)
                    {
                        bwg.StWert = anlage.StWertWjEnd.ToString();
                    }
                    
                    bwg.AhkBetrag = anlage.AKHKEndeWj.ToString();
                    bwg.NAfa = anlage.NAfaWjEnd;
                    bwg.SAfa = 0;
                    bwg.FoerderErst = string.Empty;
                    
                    // allgemein
                    bwg.Buchungskreis = 0;
                    bwg.WgId = anlage.WgId;
                    bwg.BewegKey = "1";
                    bwg.BewegDatum = faktoren.Wj_Ende;
                    bwg.BewegArtNr = bwg.BewegArtNr;
                    bwg.BewegArtText = bwg.BewegArtText;
                    bwg.IntNrBeweg = "1";
                    bwg.KzIntExt = "i";
                    bwg.NAfa = bwg.NAfa;

                    // Added for every parsed asset, whatever the amounts.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(bwg);
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show("Fehler bei Inventarnummer: " + anlage.Inventarnummer + Environment.NewLine + "Bezeichnung: " + anlage.InventarBezeichnung + Environment.NewLine + "in Zeile: " + i.ToString() + Environment.NewLine + Environment.NewLine + "OK = Nächster Datensatz" + Environment.NewLine + Environment.NewLine + "Abbrechen = Aufbereitung abbrechen" + Environment.NewLine + Environment.NewLine + "Meldung: " + Environment.NewLine + ex.Message, "Hinweis Bewegung-Summe", MessageBoxButtons.OKCancel, MessageBoxIcon.Hand))
                    {
                        case DialogResult.OK:
                            continue;
                        case DialogResult.Cancel:
                            return;
                    }
                }
            }
        }
    }
}
