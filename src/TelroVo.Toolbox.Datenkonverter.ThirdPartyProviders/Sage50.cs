/*
 * Recognises a complete tax-audit export by its file names, derives client master data from it
 * (company name, fiscal-year bounds, chart-of-accounts code and account lengths), and then reads
 * the export's CSV tables into the shared import object. Reading starts with index.xml, which maps
 * each table's column names to positions, and most later readers look their fields up through
 * those maps. Bank details, addresses, VAT IDs and collective-account links are first gathered
 * into dictionaries held by this instance. The account and balance reader then merges them into
 * each debtor and creditor record by converted account number. Postings are either read one by one
 * or rebuilt from monthly balance totals, depending on a setting, and open items are read last;
 * most malformed rows are dropped or reported through a dialog instead of ending the run with an
 * exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Keeps run state in instance fields: the column-position maps, the lookup dictionaries built
    /// from the side tables, and the cached posting rows. Within this class these fields are only
    /// added to and never emptied, so their contents build up over every call made on one instance.
    /// </summary>
    class Sage50 : IThirdPartyProvider
    {
        #region Controls

        /// <summary>
        /// Returns the same fixed text on every call; nothing in the export changes it.
        /// </summary>
        public string Aufbereitungsart
        {
            get
            {
                return "BSL 4";
            }
        }

        /// <summary>
        /// Behält den Wert, ob die ComboBox cbx_Aufbereitung aktiviert sein soll.
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        /// <summary>
        /// Behält den Wert, ob die im Datenkonverter eingestellte TORDEREL-Aufbereitung von dieser Klasse der IProvider-Schnittstelle aus automatisch in Datenkonverter erfolgen soll.
        /// </summary>
        public bool Automatically { get; set; }

        /// <summary>
        /// Behält den Wert, ob Buchungskreisverwaltung verfügbar ist.
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Behält den Wert, ob Controllingverwaltung verfügbar ist.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            // Constant, like the other switches in this region; none of them depends on the files
            // that are later read.
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob Steuerschlüsselverwaltung verfügbar ist.
        /// </summary>
        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Anlagenbuchhaltung aktiviert sein soll.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Anlagenbuchhaltung checked sein soll.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Buchungen aktiviert sein soll.
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Buchungen checked sein soll.
        /// </summary>
        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Debitoren aktiviert sein soll.
        /// </summary>
        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Debitoren checked sein soll.
        /// </summary>
        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Finanzbuchhaltung aktiviert sein soll.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Finanzbuchhaltung checked sein soll.
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Kreditoren aktiviert sein soll.
        /// </summary>
        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Kreditoren checked sein soll.
        /// </summary>
        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Mandantenstammdaten aktiviert sein soll.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get
            {
                // Reported as disabled while chk_Mandant_Checked reports it ticked, so the host
                // shows the master-data step as selected with no way to untick it.
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Mandantenstammdaten checked sein soll.
        /// </summary>
        public bool chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Offenen Posten aktiviert sein soll.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Offenen Posten checked sein soll.
        /// </summary>
        public bool chk_OpListen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Sachkonten aktiviert sein soll.
        /// </summary>
        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Sachkonten checked sein soll.
        /// </summary>
        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Saldenlisten aktiviert sein soll.
        /// </summary>
        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Saldenlisten checked sein soll.
        /// </summary>
        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Dokumentenverwaltung aktiviert und checked sein soll.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob Frei_Felder-Verwaltung verfügbar ist und angewendet werden soll.
        /// </summary>
        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Verwendung der alten Liste von Skipkonten vergewissert werden soll (= skipKonten_Benutzerdefiniert).
        /// </summary>
        public bool skipKonten_Standard
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob die Subledger_Accounts-Prefix-Funktion freigeschaltet sein soll.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                // Prefix handling is offered, and the replace option starts ticked, but both
                // prefix checkboxes report themselves disabled, so the user cannot change these
                // two choices for this format.
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob 'ZZ_Personen-Konten 4-stellig verlängern' checked sein soll.
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Behält den Wert, ob 'ZZ_Personenkonten 4-stellig mit Wert voranstellen' checked sein soll.
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob 'ZZ_Personen-Konten 4-stellig verlängern' enabled sein soll.
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Wert, ob 'ZZ_Personenkonten 4-stellig mit Wert voranstellen' enabled sein soll.
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Behält den Inhalt des Textfeldes für Präfix_Debitoren_Wert.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            // A fixed number, not read from any export file and independent of the detected
            // account lengths.
            get
            {
                //wenn 5-stelligen Präfix 30000 verwenden
                return 1;
            }
        }

        /// <summary>
        /// Behält den Inhalt des Textfeldes für Präfix_Kreditoren_Wert.
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value
        {
            // A fixed number, like the debtor value above, and not derived from the data.
            get
            {
                //wenn 5-stelligen Präfix  35000 verwenden
                return 7;
            }
        }

        /// <summary>
        /// Gibt den vollständigen Namen der Klasse aus.
        /// </summary>
        public string NameDerKlasse
        {
            get
            {
                // With no ToString override in this class, object.ToString returns the full type
                // name including namespace; callers split it on '.' and take the last part to get
                // the short class name.
                return this.ToString();
            }
        }

        #endregion

        #region Eingabedaten

        /// <summary>
        /// Behält den Wert des encodings der Eingabedaten, standardmäßig = Latin1.
        /// </summary>
        public System.Text.Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);

        /// <summary>
        /// Prüft, ob die Eingabedaten ausreichen, um eine Konvertierung durchzuführen.
        /// </summary>
        /// <param name="FremdanbieterInfos">zu prüfender Pfad</param>
        /// <returns>true, wenn die Eingabedaten auslesbar sind bzw. ausreichen</returns>
        public bool CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            // Only the four file names matter, compared after ToLower on the bare file name, so
            // folders are ignored and a path ending in SG_FIB_BUCH.CSV counts. Each flag can only
            // switch on, so repeated paths do no harm; an empty list or one missing any of the
            // four files returns false.
            string pathSaldenliste = "sg_fib_perioden.csv";
            string pathBuchungen = "sg_fib_buch.csv";
            string pathKonten = "sg_fib_konten.csv";
            string pathIndex = "index.xml";

            bool result_pathSaldenliste = false;
            bool result_pathBuchungen = false;
            bool result_pathKonten = false;
            bool result_pathIndex = false;

            foreach (var item in FremdanbieterInfos)
            {
                FileInfo FILE = new FileInfo(item);
                if (FILE.Name.ToLower().Equals(pathSaldenliste))
                {
                    result_pathSaldenliste = true;
                }
                if (FILE.Name.ToLower().Equals(pathBuchungen))
                {
                    result_pathBuchungen = true;
                }
                if (FILE.Name.ToLower().Equals(pathKonten))
                {
                    result_pathKonten = true;
                }
                if (FILE.Name.ToLower().Equals(pathIndex))
                {
                    result_pathIndex = true;
                }
            }

            // All four flags must be set; for example, a folder with the accounts, periods and
            // posting files but no index.xml is rejected.
            return result_pathSaldenliste && result_pathBuchungen && result_pathKonten && result_pathIndex;
        }

        #endregion

        #region Steuerung / Initialisierung

        /// <summary>
        /// Legt den Namen der Fremdanbieter-Software fest, der im cbx steht.
        /// </summary>
        /// <returns>Name des Fremdanbieters</returns>
        public List<string> EmbeddedProvider()
        {
            // The single entry here is the only name SetControls accepts, and the host lists it in
            // its provider selection.
            return new List<string>()
            {
                "Sage50"
            };
        }

        /// <summary>
        /// Setzt die Controls der Oberfläche, je nach dem, welche Eingabedaten diese Fremdanbietersoftware liefert.
        /// </summary>
        /// <param name="ProviderName">Name des ausgewählten Providers im cbx</param>
        /// <returns>false bei Fehler</returns>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            // Compares with == and is therefore case-sensitive and exact; the loop stops at the
            // first hit, and any other name, including null, leaves result false.
            foreach (var item in EmbeddedProvider())
            {
                if (item == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        #endregion

        #region Mandantenstamm erstellen

        /// <summary>
        /// Holds the parsed posting rows once loaded, so the posting file is split only once per
        /// run even though Verdichtungskonten and Buchungen both read it; null means not yet
        /// loaded.
        /// </summary>
        List<string[]> listeBuchungen = null;

        /// <summary>
        /// Behält den Inhalt der ausgelesenen Buchungen als Zeilen. Kann nach Anwendung auf faktoren.PrepareData mittels Select-Linq-Statement abgefragt werden.
        /// </summary>
        /// <param name="path">location</param>
        /// <returns>gibt Wert von globalem ListeBuchungen zurück</returns>
        private List<string[]> GetBuchungen(string path)
        {
            // Loads only on the first call; later calls return the cached rows whatever path they
            // pass. Both callers get the same file, because DatenEinlesen fills pathE and pathH
            // from the same match.
            if (listeBuchungen == null)
            {
                listeBuchungen = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            }
            return listeBuchungen;
        }

        /// <summary>
        /// Erstellt bzw füllt den für die Konvertierung benötigten Mandantenstamm.
        /// </summary>
        /// <returns>gespeicherter Mandantenstamm</returns>
        /// <param name="ProviderName">Provider</param>
        /// <param name="PathZeitraum">Pfad zum Zeitraum</param>
        /// <param name="ErkennungArt">automatisch oder manuell</param>
        /// <param name="faktoren">Faktoren</param>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Always returns a list with exactly one record. The caller distinguishes the early
            // exits by m.Result being false and Mandantennummer being empty.
            Analyse analyse = new Analyse();
            FileInfo FILEindex;
                        
            List<Mandantenstamm> netlist = new List<Mandantenstamm>();
            // This single record is filled step by step by each block below and is the element
            // finally returned.
            Mandantenstamm m = new Mandantenstamm();

            //manuelle Ermittlung des Wirtschaftsjahres
            if (ErkennungArt == "manuell")
            {
                // In manual mode FremdanbieterCheckManuell decides m.Result. In automatic mode
                // Result starts as true, so the detection block below runs.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, m);
            }
            else
            {
                m.Result = true;
            }

            // A failed manual check returns early only if the error dialog answers OK. With any
            // other answer control skips the automatic block, reaches the saved-master-data
            // lookup, and still returns m with Result false.
            if (!m.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    m.Mandantennummer = string.Empty;
                    //m.result ist false !
                    netlist.Add(m);
                    return netlist;
                }
            }

            //automatische Ermittlung des Wirtschaftsjahres, Branche, Name etc.
            else if (m.Result)
            {
                List<string> lstPathKonten = new List<string>();
                // Counts the accounts files anywhere below the chosen folder. More than one file
                // means several exports were placed together, so the method reports the count with
                // the short class name and returns m with Result false.
                lstPathKonten = Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                if (lstPathKonten.Count > 1)
                {
                    m.Error_AnzahlJahre_Result(lstPathKonten.Count, NameDerKlasse.Split('.').Last()).ToString();
                    lstPathKonten.Clear();
                    m.Mandantennummer = string.Empty;
                    m.Result = false;
                    //m.result ist false !
                    netlist.Add(m);
                    return netlist;
                }

                List<string> lstPathIndex = new List<string>();

                List<string> lstPathSaldenliste = new List<string>();
                List<string> lstPathKonten2 = new List<string>();

                try
                {
                    // Every index.xml found is read, and each one overwrites the name, place and
                    // folder set by the previous one, so with several files the last one
                    // enumerated decides. Any error in this block is swallowed and leaves those
                    // fields as they were.
                    foreach (string dir in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories))
                    {
                        FILEindex = new FileInfo(dir);
                        string index_ordner = FILEindex.Directory.Name;

                        List<string> tempFIB = new List<string>();
                        XmlDocument xDoc = new XmlDocument();
                        // With no resolver, the document does not fetch any external DTD or entity
                        // that index.xml names, so loading depends only on the file's own content.
                        xDoc.XmlResolver = null;
                        xDoc.Load(FILEindex.FullName);
                        XmlNodeList xNodeList = xDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int a = 0; a < xNodeList.Count; a++)
                        {
                            // Removing every '/' turns each closing tag into a copy of its opening
                            // tag, so the split below can cut on opening tags alone. It also
                            // removes slashes inside the values, so a name written as A/B comes
                            // out as AB.
                            tempFIB.Add(xNodeList[a].InnerXml.Replace("/", ""));
                        }
                        for (int j = 0; j < tempFIB.Count; j++)
                        {
                            string[] splitter = new string[] { "<Name>", "<Location>", "<Comment>" };
                            // Worked case: "<Name>X<Name><Location>Y<Location><Comment>Z<Comment>"
                            // splits into "", "X", "", "Y", "", "Z", "". Index 1 is therefore the
                            // name and index 3 the place. If Location is missing, the access at
                            // index 3 throws after the name has been set.
                            string[] stringSeparators = tempFIB[j].Split(splitter, StringSplitOptions.None);
                            // InnerXml keeps the ampersand escaped, so a name containing "X & Y"
                            // arrives as "X &amp; Y" and is stored as "X und Y".
                            m.Name1 = stringSeparators[1].Replace("&amp;", "und");
                            m.Kurzbezeichnung = m.Name1;
                            m.Ort = stringSeparators[3];
                            // The folder holding index.xml is recorded as the location of the
                            // original books.
                            m.PathOriginalFibu = FILEindex.DirectoryName;
                            m.Provider = NameDerKlasse.Split('.').Last();
                            m.Result = true;
                        }
                    }
                }
                catch (Exception)
                {
                }

                try
                {
                    // Only the first periods file found is read, because the single-folder check
                    // above already rejected exports that span several years.
                    lstPathSaldenliste = Directory.EnumerateFiles(PathZeitraum, "sg_fib_perioden.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (lstPathSaldenliste.Count > 0)
                    {
                        List<string> result = File.ReadAllLines(lstPathSaldenliste[0], encoding).ToList();

                        if (result.Count == 13)
                        {
                            m.WjBeginnTag = result[1].Split(';').ElementAt(4);                   //'1.1.2013
                            if (m.WjBeginnTag.Length == 1) { m.WjBeginnTag = "0" + m.WjBeginnTag; }
                            m.WjBeginnMonat = result[1].Split(';').ElementAt(6);
                            if (m.WjBeginnMonat.Length == 1) { m.WjBeginnMonat = "0" + m.WjBeginnMonat; }
                            m.WjBeginnJahr = result[1].Split(';').ElementAt(8);
                            // The calendar year of the fiscal-year start also becomes the client's
                            // year.
                            m.Jahr = m.WjBeginnJahr;
                            m.WjBeginn = m.WjBeginnTag + "." + m.WjBeginnMonat + "." + m.WjBeginnJahr;

                            m.WjEndeTag = result[12].Split(';').ElementAt(5);
                            if (m.WjEndeTag.Length == 1) { m.WjEndeTag = "0" + m.WjEndeTag; }
                            m.WjEndeMonat = result[12].Split(';').ElementAt(7);
                            if (m.WjEndeMonat.Length == 1) { m.WjEndeMonat = "0" + m.WjEndeMonat; }
                            m.WjEndeJahr = result[12].Split(';').ElementAt(9);
                            m.WjEnde = m.WjEndeTag + "." + m.WjEndeMonat + "." + m.WjEndeJahr;

                        }
                        else
                        {
                            // The dialog names the many-years case, but any file that is not 13
                            // lines long lands here.
                            MessageBox.Show("Es wurden mehrere Wirtschaftsjahre in eine GDPdU -Ausgabe exportiert.\r\n\r\nBei Sage 50 bitte jedes Jahr einzeln exportieren.", "Ermittlung Wirtschaftsjahr", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    }
                }
                catch (Exception)
                {
                }

                try
                {
                    string Kasse = string.Empty;
                    string EDV = string.Empty;
                    string Post = string.Empty;
                    string Kst = string.Empty;

                    // The accounts file is read again here for the chart-of-accounts guess. Only
                    // the first file found is used, and the whole block is skipped when there is
                    // none.
                    lstPathKonten2 = Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (lstPathKonten2.Count > 0)
                    {
                        List<string> lstKonten = File.ReadAllLines(lstPathKonten2[0], encoding).ToList();

                        for (int num = 0; num < lstKonten.Count; num++)
                        {
                            // Searches field 2, the account name, for the first name beginning
                            // with the given word, compared in lower case; the first match wins
                            // and the loop stops. Lines too short for field 2 throw, which ends
                            // the whole block through the catch below.
                            if (lstKonten[num].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                // Field 1 is stripped of quotes and every 'S', then sent through
                                // Int64 to drop leading zeros. For example, "S01000" becomes
                                // "01000" and then "1000". A value that is not numeric after this
                                // throws and ends the block.
                                Kasse = lstKonten[num].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                break;
                            }
                        }
                        // Same first-match search for names starting with "post", then "edv", then
                        // the corporation-tax word; each keeps the number of the first account
                        // whose name fits.
                        for (int num = 0; num < lstKonten.Count; num++)
                        {
                            if (lstKonten[num].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("post"))
                            {
                                Post = lstKonten[num].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Post = Convert.ToString(Convert.ToInt64(Post));
                                break;
                            }
                        }
                        for (int num = 0; num < lstKonten.Count; num++)
                        {
                            if (lstKonten[num].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                EDV = lstKonten[num].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                EDV = Convert.ToString(Convert.ToInt64(EDV));
                                break;
                            }
                        }
                        for (int num = 0; num < lstKonten.Count; num++)
                        {
                            if (lstKonten[num].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().StartsWith("körperschaftsteuer"))
                            {
                                Kst = lstKonten[num].Split(';').ElementAt(1).Replace("\"", string.Empty).Replace("S", string.Empty);
                                Kst = Convert.ToString(Convert.ToInt64(Kst));
                                break;
                            }
                        }

                        // The rules are tried in order and the first one that matches sets the
                        // code. For example, a cash account 1000 with a postage account 1100 gives
                        // "3", while 1600 with 1700 gives "4". If no rule matches, SKR stays
                        // unset. All tests use Contains, so "11000" also matches "1100".
                        if (Kasse.Contains("1000") & Post.Contains("1100"))
                        {
                            m.SKR = "3";
                        }
                        else if (Kasse.Contains("1600") & Post.Contains("1700"))
                        {
                            m.SKR = "4";
                        }
                        else if (EDV.Contains("27"))
                        {
                            m.SKR = "3";
                        }
                        else if (EDV.Contains("135"))
                        {
                            m.SKR = "4";
                        }
                        else if (Kst.Contains("2200"))
                        {
                            m.SKR = "3";
                        }
                        else if (Kst.Contains("7600"))
                        {
                            m.SKR = "4";
                        }

                        //Kontenlänge ermitteln
                        if (Kasse.Length == 4 || Kst.Length == 4)
                        {
                            // The length comes from the cash account, or otherwise the
                            // corporation-tax account, tested from 4 up to 10 digits. For example,
                            // cash "1000" gives "4" and cash "10000" gives "5"; if both accounts
                            // are empty, no length is set.
                            m.LaengeSachkonten = "4";
                        }
                        else if (Kasse.Length == 5 || Kst.Length == 5)
                        {
                            m.LaengeSachkonten = "5";
                        }
                        else if (Kasse.Length == 6 || Kst.Length == 6)
                        {
                            m.LaengeSachkonten = "6";
                        }
                        else if (Kasse.Length == 7 || Kst.Length == 7)
                        {
                            m.LaengeSachkonten = "7";
                        }
                        else if (Kasse.Length == 8 || Kst.Length == 8)
                        {
                            m.LaengeSachkonten = "8";
                        }
                        else if (Kasse.Length == 9 || Kst.Length == 9)
                        {
                            m.LaengeSachkonten = "9";
                        }
                        else if (Kasse.Length == 10 || Kst.Length == 10)
                        {
                            m.LaengeSachkonten = "10";
                        }

                        if (!string.IsNullOrEmpty(m.LaengeSachkonten))     //SetControls-Methode greift darauf zu
                        {
                            m.Art_Laenge_Sachkonten = "ermittelt";
                        }
                        // SkrArt is marked as determined even when none of the code rules above
                        // matched and SKR is still empty.
                        m.SkrArt = "ermittelt";

                        //Variablen leeren
                        Kasse = string.Empty;
                        EDV = string.Empty;
                        Post = string.Empty;
                        Kst = string.Empty;
                        lstKonten.Clear();
                    }
                }
                catch (Exception)
                {
                }

                #region Hier nun die Kontenlänge von den Personenkonten ermitteln

                //Kontenlänge Personenkonten
                try
                {
                    List<string> lstPathKonten3 = new List<string>();
                    List<string> lstContentKontenGDPDU = new List<string>();
                    List<int> Personen_Laenge = new List<int>();
                    List<int> Debitoren_Laenge = new List<int>();
                    List<int> Kreditoren_Laenge = new List<int>();

                    // A third pass over the accounts file, this time collecting the number lengths
                    // of debtor and creditor accounts.
                    lstPathKonten3 = Directory.EnumerateFiles(PathZeitraum, "sg_fib_konten.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (lstPathKonten3.Count > 0)
                    {
                        lstContentKontenGDPDU = File.ReadAllLines(lstPathKonten3[0], encoding).ToList();

                        // Skips the header line; every later line must have at least four fields,
                        // or the block ends in the catch.
                        foreach (string line in lstContentKontenGDPDU.Skip(1))
                        {
                            string KontoNr = line.Split(';').ElementAt(1).Replace("\"", string.Empty);
                            double checkKontoNr;          //wenn Konto mit .00 endet, muss das Kleinere für die Ermittlung eindeutig sein.
                            // Parsing as a number and writing it back drops leading zeros, so
                            // "00123" becomes "123" and its length of 3 is counted. A number that
                            // does not parse, for example one with a letter, keeps its text and
                            // full length.
                            if (double.TryParse(KontoNr, out checkKontoNr)) { KontoNr = (checkKontoNr).ToString(); }

                            //Konten an den cbs-cbs2-Prozess angleichen
                            if (line.Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "d")
                            {
                                // Field 3 holds the account type, compared in lower case: "d"
                                // lines feed the debtor list and "k" lines the creditor list, and
                                // both also feed the combined list. Lines of any other type add
                                // nothing.
                                Debitoren_Laenge.Add(KontoNr.Length);
                                Personen_Laenge.Add(KontoNr.Length);
                            }
                            else if (line.Split(';').ElementAt(3).Replace("\"", string.Empty).ToLower() == "k")
                            {
                                Kreditoren_Laenge.Add(KontoNr.Length);
                                Personen_Laenge.Add(KontoNr.Length);
                            }
                        }
                    }

                    // Personen_Laengen receives m and all three lists and decides m.Result. If it
                    // leaves Result false, the method returns at once with an empty client number
                    // and skips the saved-master-data step.
                    m.Personen_Laengen(m, Debitoren_Laenge, Kreditoren_Laenge, Personen_Laenge);

                    if (!m.Result)
                    {
                        m.Mandantennummer = string.Empty;
                        netlist.Add(m);
                        return netlist;
                    }

                    //Liste leeren
                    Debitoren_Laenge.Clear();
                    Kreditoren_Laenge.Clear();
                    Personen_Laenge.Clear();
                    lstPathKonten3.Clear();
                    lstContentKontenGDPDU.Clear();
                    Personen_Laenge.Clear();
                }
                catch (Exception)
                {
                }
                #endregion



                //Variablen leeren
                lstPathKonten.Clear();
                lstPathSaldenliste.Clear();
                lstPathKonten2.Clear();
                lstPathIndex.Clear();
            }

            // Every path that reaches here runs this lookup, including a failed manual check whose
            // dialog was not answered with OK. When a saved master-data file exists anywhere below
            // the folder, MandantenstammGespeichert receives m together with the paths found.
            List<string> lstMND2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
            if (lstMND2.Count > 0)
            {
                m.MandantenstammGespeichert(m, lstMND2);
            }

            netlist.Add(m);

            return netlist;
        }

        #endregion


        #region Datenzusammenführung und -import




        /// <summary>
        /// Startet den Vorgang des Einlesens bzw. Zusammenführens der CSV-Linien.
        /// </summary>
        /// <param name="thirdPartyProvidersImport">Stammdaten eines Fremdanbieters (Dateneinlesen)</param>
        /// <param name="faktoren">der User-(Fakten)-Input aus der Oberfläche des Datenkonverters</param>
        /// <param name="kontenrahmen_Alt">Prüfung der Sachkonten auf Kostenstelle und Kostenträger</param>
        /// <param name="kontenrahmen_Neu">Prüfung der Sachkonten auf Kostenstelle und Kostenträger</param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Only files whose feature switch is on get a path; an empty path later skips the step
            // that reads that file.
            FileInfo FILEcsv;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathA = string.Empty;
            /// <summary>
            /// Stamm- und Verrechnungsdaten
            /// </summary>
            string pathB = string.Empty;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathC = string.Empty;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathD = string.Empty;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathE = string.Empty;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathF = string.Empty;
            /// <summary>
            /// Stammdaten
            /// </summary>
            string pathG = string.Empty;
            string pathH = string.Empty;

            // Searches every subfolder. If one file name occurs in several folders, the last one
            // enumerated wins, and Directory.EnumerateFiles does not promise any order.
            foreach (string dir in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", System.IO.SearchOption.AllDirectories))
            {
                FILEcsv = new FileInfo(dir);
                string nameCsv = FILEcsv.Name.ToLower();


                // Each name matches at most one branch, so continue moves straight to the next
                // file once its branch is done.
                if (nameCsv.Equals("sg_adr_bankverb.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathD = (FILEcsv.FullName);
                    }
                    continue;
                }
                if (nameCsv.Equals("sg_adressen.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathA = (FILEcsv.FullName);
                    }
                    continue;
                }
                if (nameCsv.Equals("sg_kunden.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathB = (FILEcsv.FullName);
                    }
                    continue;
                }
                if (nameCsv.Equals("sg_lieferanten.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathC = (FILEcsv.FullName);
                    }
                    continue;
                }
                // The accounts file carries both master data and period balances, so any of four
                // switches makes it needed.
                if (nameCsv.Equals("sg_fib_konten.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten || faktoren.Chk_Saldenlisten)
                    {
                        pathG = (FILEcsv.FullName);
                    }
                    continue;
                }
                // The posting file is stored twice because two steps read it: the
                // collective-account scan (pathH) and the posting reader (pathE). Both go through
                // the GetBuchungen cache, so it is split only once.
                if (nameCsv.Equals("sg_fib_buch.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        pathE = (FILEcsv.FullName);
                    }
                    if (faktoren.Chk_Buchungen || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        pathH = (FILEcsv.FullName);
                    }
                    continue;
                }
                if (nameCsv.Equals("sg_fib_opos.csv"))
                {
                    if (faktoren.Chk_OpListen)
                    {
                        pathF = (FILEcsv.FullName);
                    }
                    continue;
                }
            }

            //Struktur der CSVs ermitteln
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            //Banken ermitteln
            if (!String.IsNullOrEmpty(pathD))
            {
                // Runs after DatenfelderErmitteln has built the column maps every reader relies
                // on. Banks come before addresses because Adressen copies bank details out of
                // Dict_Banken as it stores each address.
                Banken(pathD);
            }

            //Debitoren UstID ermitteln
            if (!String.IsNullOrEmpty(pathB))
            {
                // VAT data has to be in Dict_KundenCSV and Dict_LieferantenCSV before
                // KontenUndSaldenliste, which copies it into each debtor and creditor it builds.
                UstIDDebitoren(pathB, faktoren, kontenrahmen_Alt);
            }

            //Kreditoren UstID ermitteln
            if (!String.IsNullOrEmpty(pathC))
            {
                UstIDKreditoren(pathC, faktoren, kontenrahmen_Alt);
            }

            //Verdichtungskonten ermitteln
            if (!String.IsNullOrEmpty(pathH))
            {
                try
                {
                    // Must run before KontenUndSaldenliste and Buchungen. It fills
                    // Dict_Verdichtung, which gives debtors and creditors their collective
                    // account, and rebuilds the skip list that Buchungen consults.
                    Verdichtungskonten(pathH, faktoren, kontenrahmen_Alt);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "pathVerdichtungskonten");
                }
            }

            //Adressen
            if (!String.IsNullOrEmpty(pathA))
            {
                // Fills Dict_Adressen1, which KontenUndSaldenliste reads, so it must run before
                // that step.
                Adressen(pathA, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Konten und Saldenliste
            if (!String.IsNullOrEmpty(pathG))
            {
                // This is where the side tables come together: each debtor and creditor is
                // completed from the dictionaries filled above, and balances are collected for all
                // account types.
                KontenUndSaldenliste(pathG, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // Also shown when the accounts file exists but all four related switches are off,
                // because pathG then stays empty.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }

            //Buchungen
            if (faktoren.Aufbereitung_Buchungssatz == 0 && !String.IsNullOrEmpty(pathE))
            {
                // Postings are read one by one only in mode 0. In mode 1 KontenUndSaldenliste has
                // already built postings from the monthly balances, so reading them here as well
                // would add them a second time.
                Buchungen(pathE, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            //Offene Posten
            if (!String.IsNullOrEmpty(pathF))
            {
                OffenePosten(pathF, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        #endregion

        #region Infos fürs Auffinden der Datenfelder

        /// <summary>
        /// Struktur für die Datenfelder
        /// </summary>
        private Dictionary<string, int> Dict_Adressen = new Dictionary<string, int>();
        /// <summary>
        /// Maps a converted account number to the address record built in Adressen, with bank
        /// details already merged; AdressenZuweisen reads it.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Adressen1 = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Column position by field name for the bank-details table, filled from index.xml.
        /// </summary>
        private Dictionary<string, int> Dict_Bankverbindungen = new Dictionary<string, int>();
        /// <summary>
        /// Bank details keyed by the address reference held in the bank row; BankenZuweisen matches
        /// them against an address's primary key.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Banken = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Column position by field name for the customer table.
        /// </summary>
        private Dictionary<string, int> Dict_Kunden = new Dictionary<string, int>();
        /// <summary>
        /// Customer VAT ID, tax number and customer number keyed by converted debtor account
        /// number.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_KundenCSV = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Column position by field name for the supplier table.
        /// </summary>
        private Dictionary<string, int> Dict_Lieferanten = new Dictionary<string, int>();
        /// <summary>
        /// Supplier VAT ID, tax number and customer number keyed by converted creditor account
        /// number.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_LieferantenCSV = new Dictionary<string, Personenkonto>();
        /// <summary>
        /// Column position by field name for the accounts file, filled the same way as the other
        /// maps.
        /// </summary>
        private Dictionary<string, int> Dict_KontenUndSalden = new Dictionary<string, int>();
        /// <summary>
        /// Links a person account, as the posting file writes it after prefix replacement, to the
        /// general-ledger account its postings are collected on.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Ermittelt die Datenfelder der CSVs.<para/>- indem nach dem Feldnamen in der entsprechenden Spalte der index.xml gesucht wird.
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren">Faktoren</param>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            //Ermittlung der Datenfelder
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            // The posting and open-item maps live on the import object and are recreated on every
            // call. The other maps are fields of this class and are not recreated.
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            string path = "index.xml";

            List<string> pathsFilesBuchungen = new List<string>();
            // index.xml is looked for only in the folder of the first posting file found. With no
            // posting file, none of the column maps is filled and no message is shown.
            pathsFilesBuchungen = Directory.EnumerateFiles(faktoren.Path_Import, "sg_fib_buch.csv".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (pathsFilesBuchungen.Count > 0)
            {
                // A DirectoryInfo built from a file path has that file's folder as its Parent, so
                // for …\export\sg_fib_buch.csv the folder used is …\export.
                DirectoryInfo DIRparent = new DirectoryInfo(pathsFilesBuchungen.First());
                DIRparent = DIRparent.Parent;

                if (System.IO.File.Exists(Path.Combine(DIRparent.FullName, path)))
                {
                    XmlDocument xDoc = new XmlDocument();
                    xDoc.XmlResolver = null;
                    try
                    {
                        xDoc.Load(Path.Combine(DIRparent.FullName, path));

                        // Each Table element describes one CSV, and its URL says which one. The
                        // table's VariableLength children list the columns in file order.
                        XmlNodeList xNodes = xDoc.DocumentElement.SelectNodes("//Media//Table");
                        XmlNode nodesDE;
                        foreach (XmlNode node in xNodes)		//zu jedem Datensatz (Table) gehören Name, Lenghts (length und position)
                        {
                            // The URL is compared in lower case with Contains, so a URL holding a
                            // longer name that ends in the searched name also matches.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_adressen.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Positions are numbered in order of first occurrence:
                                    // children named A, B and C map to 0, 1 and 2. A repeated name
                                    // keeps its first position and does not move the counter on.
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            // A child without a Name element is skipped and does
                                            // not advance the counter.
                                            continue;
                                        }
                                        if (!Dict_Adressen.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            Dict_Adressen.Add(datenfeld.Feld, count);
                                            count++;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    // A table without VariableLength throws on ChildNodes; that
                                    // table is skipped and the next one is examined.
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_adr_bankverb.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!Dict_Bankverbindungen.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            Dict_Bankverbindungen.Add(datenfeld.Feld, count);
                                            count++;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_kunden.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!Dict_Kunden.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            Dict_Kunden.Add(datenfeld.Feld, count);
                                            count++;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_lieferanten.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!Dict_Lieferanten.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            Dict_Lieferanten.Add(datenfeld.Feld, count);
                                            count++;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_konten.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!Dict_KontenUndSalden.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            Dict_KontenUndSalden.Add(datenfeld.Feld, count);
                                            count++;
                                        }

                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_buch.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, count);
                                            count++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sg_fib_opos.csv"))
                            {
                                nodesDE = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    int count = 0;
                                    foreach (XmlNode nodeLength in nodesDE.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = nodeLength.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(datenfeld.Feld))          //geht nicht anders
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(datenfeld.Feld, count);
                                            count++;
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Covers an unreadable or broken index.xml and any other failure in the
                        // table loop. After the dialog, control returns normally to DatenEinlesen,
                        // and its readers then skip every field missing from the maps.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }

                }
                else
                {
                    // Shown when posting files exist but there is no index.xml in the folder of
                    // the first one.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }

            //Liste leeren
            pathsFilesBuchungen.Clear();
        }

        #endregion

        #region Allgemeines

        /// <summary>
        /// swifts von Adressen
        /// </summary>
        /// <param name="pathBankverbindungen"></param>
        private void Banken(String pathBankverbindungen)
        {
            //Bankverbindungen auslesen
            List<string> bankverbindungen = new List<string>();
            // Index of the header line, which the loop below skips.
            const int FIRST = 0;
            string AllBankverbindungen = string.Empty;
            
            // Keeps each real line break ("\r\n") and removes any lone carriage return by parking
            // the pairs under a marker first, so a value written as "Bank\rName" becomes
            // "BankName" and stays on one line.
            AllBankverbindungen = File.ReadAllText(pathBankverbindungen, encoding).Replace("\r\n", "NewLine");
            AllBankverbindungen = AllBankverbindungen.Replace("\r", string.Empty);
            AllBankverbindungen = AllBankverbindungen.Replace("NewLine", "\r\n");

            foreach (var items in AllBankverbindungen.Split(new string[] { "\r\n" }, StringSplitOptions.None))
            {
                var s2 = items;
                bankverbindungen.Add(s2);
            }

            int counter = 0;

            foreach (string row in bankverbindungen)
            {
                Personenkonto personenkonto = new Personenkonto();

                // The counter goes up in both branches; only the first line is treated as the
                // header.
                if (counter == FIRST)  //Headerzeile überspringen
                {
                    counter++;          //wichtig
                    continue;
                }
                else
                {
                    counter++;          //wichtig

                    // Skips empty entries, such as the empty string left after a final line break.
                    if (!String.IsNullOrEmpty(row))
                    {

                        string[] fields;
                        try
                        {
                            // The first parse honours quoted fields. If that throws, for example
                            // on a stray quote, the row is parsed again with quotes treated as
                            // ordinary text; an exception in this second parse is not caught.
                            var ms = new StringReader(row);
                            var tfParser = new TextFieldParser(ms);
                            tfParser.Delimiters = new string[] { ";" };
                            tfParser.TextFieldType = FieldType.Delimited;
                            tfParser.HasFieldsEnclosedInQuotes = true;
                            fields = tfParser.ReadFields();
                            tfParser.Dispose();
                            ms.Dispose();
                            ms = null;
                        }

                        catch (Exception)
                        {
                            var ms = new StringReader(row);
                            var tfParser = new TextFieldParser(ms);
                            tfParser.Delimiters = new string[] { ";" };
                            tfParser.TextFieldType = FieldType.Delimited;
                            tfParser.HasFieldsEnclosedInQuotes = false;
                            fields = tfParser.ReadFields();
                            tfParser.Dispose();
                            ms.Dispose();
                            ms = null;
                        }

                        try
                        {
                            int count = 0;

                            // Every column is looked up by its header name in the map from
                            // index.xml, and a name missing from the map leaves that property
                            // unset. An index past the row's end throws, and the catch drops the
                            // row.
                            if (Dict_Bankverbindungen.TryGetValue("SG_Adressen_FK", out count))
                            {
                                personenkonto.FREIESFELD19 = fields[count].Replace("\"", "");
                            }
                            if (Dict_Bankverbindungen.TryGetValue("IBANCODE", out count))
                            {
                                personenkonto.IBAN1 = fields[count].Replace("\"", "");
                            }
                            if (Dict_Bankverbindungen.TryGetValue("BICCODE", out count))
                            {
                                personenkonto.SWIFT1 = fields[count].Replace("\"", "");
                            }
                            if (Dict_Bankverbindungen.TryGetValue("Bankname", out count))
                            {
                                personenkonto.BANKNAME1 = fields[count].Replace("\"", "");
                            }
                            if (Dict_Bankverbindungen.TryGetValue("BLZ", out count))
                            {
                                personenkonto.BLZ1 = fields[count].Replace("\"", "");
                            }
                            if (Dict_Bankverbindungen.TryGetValue("KontoNr", out count))
                            {
                                personenkonto.BANKKONTO1 = fields[count].Replace("\"", "");
                            }

                            // The key is the address reference, so the first bank row per address
                            // wins and later duplicates throw and are dropped. A row whose
                            // reference column is missing has a null key and is dropped too.
                            Dict_Banken.Add(personenkonto.FREIESFELD19, personenkonto);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }

            //Variablen leeren
            bankverbindungen.Clear();
        }

        private void BankenZuweisen(Personenkonto personenkonto)
        {
            // In Adressen this field holds the address's primary key, so an address picks up the
            // bank row whose foreign key matches it. An address without a bank row keeps its bank
            // fields unchanged.
            if (Dict_Banken.ContainsKey(personenkonto.FREIESFELD19))
            {
                personenkonto.IBAN1 = Dict_Banken[personenkonto.FREIESFELD19].IBAN1;
                personenkonto.SWIFT1 = Dict_Banken[personenkonto.FREIESFELD19].SWIFT1;
                personenkonto.BANKNAME1 = Dict_Banken[personenkonto.FREIESFELD19].BANKNAME1;
                personenkonto.BLZ1 = Dict_Banken[personenkonto.FREIESFELD19].BLZ1;
                personenkonto.BANKKONTO1 = Dict_Banken[personenkonto.FREIESFELD19].BANKKONTO1;
            }
        }

        /// <summary>
        /// weitere Stammdaten von Adressen
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Adressen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Adressen auslesen
            /*
         0	SG_Adressen_PK
            1	SG_Adressen_FK
            4	Suchbegriff
            16	Name
            18	Strasse
            19	StrLaender
            20	Landkuerzel
            23	Plz
            24	Ortname
            25	Plzpostfach
            26	Postfach
            27	Briefanrede
            28	Name
            29	Vorname
            31	Titel
            36	Telefon1
            37	Telefon2
            38	Telefax1
            40	Mobiltelefon1
            48	EMAIL1
         */

            //Adressen auslesen
            List<string[]> files = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count_maximum = 0;

            // Skips the header row of the prepared data. Quotes are still stripped from each field
            // below.
            foreach (var line in files.Skip(1))
            {
                count_maximum++;
                Personenkonto personenkonto = new Personenkonto();
                int count = 0;
                string KontoDeb = "";
                string KontoKred = "";

                try
                {
                    // An address without a primary-key column in the map cannot be linked to a
                    // bank, so the whole table is skipped row by row.
                    if (Dict_Adressen.TryGetValue("SG_Adressen_PK", out count))
                    {
                        personenkonto.FREIESFELD19 = line[count].Replace("\"", "");
                    }
                    else
                    {
                        continue;
                    }

                    if (Dict_Adressen.TryGetValue("DebiNr", out count))
                    {
                        KontoDeb = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("KredNr", out count))
                    {
                        KontoKred = line[count].Replace("\"", "");
                    }

                    // The debtor number is preferred. Its 'D' becomes the debtor prefix, so with
                    // Praefix_Debitor "1" the value "D71234" turns into "171234". Only when there
                    // is no debtor number is the creditor number used, with 'K' replaced the same
                    // way.
                    if (KontoDeb != "")
                    {
                        personenkonto.AltKonto = KontoDeb.Replace("D", faktoren.Praefix_Debitor);
                    }
                    else
                    {
                        personenkonto.AltKonto = KontoKred.Replace("K", faktoren.Praefix_Kreditor);
                    }

                    // An address that is neither debtor nor creditor has no account to attach to
                    // and is skipped.
                    if (KontoDeb == "" && KontoKred == "")
                    {
                        continue;
                    }

                    // Numbers longer than 5 characters are cut to Alt_Skr_Laenge_Personenkonten;
                    // with a setting of 5, "171234" becomes "17123". A number of 5 characters or
                    // fewer is converted as it is.
                    if (personenkonto.AltKonto.Length > 5)
                    {
                        personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        // With a multiplier of 10, a converted "12345" becomes "123450". A
                        // non-numeric converter result throws here and the row is dropped.
                        if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                    }
                    else
                    {
                        personenkonto.AltKonto = personenkonto.AltKonto;
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                    }

                    if (Dict_Adressen.TryGetValue("Suchbegriff", out count))
                    {
                        personenkonto.KURZBEZ = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Name", out count))
                    {
                        personenkonto.BEZEICHNUNG = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Strasse", out count))
                    {
                        personenkonto.STRASSE = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Landkuerzel", out count))
                    {
                        personenkonto.LAND = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Plz", out count))
                    {
                        personenkonto.PLZ = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Ortname", out count))
                    {
                        personenkonto.ORT = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Plzpostfach", out count))
                    {
                        personenkonto.PLZPOSTFACH = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Postfach", out count))
                    {
                        personenkonto.POSTFACH = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Briefanrede", out count))
                    {
                        personenkonto.ANREDE = line[count].Replace("\"", "");
                    }
                    // Nachname is filled from the same Name column as BEZEICHNUNG above.
                    if (Dict_Adressen.TryGetValue("Name", out count))
                    {
                        personenkonto.Nachname = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Vorname", out count))
                    {
                        personenkonto.Vorname = line[count].Replace("\"", "");
                    }

                    if (Dict_Adressen.TryGetValue("Telefon1", out count))
                    {
                        personenkonto.TELEFON1 = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Telefon2", out count))
                    {
                        personenkonto.TELEFON2 = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Telefax1", out count))
                    {
                        personenkonto.TELEFAX = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("Mobiltelefon1", out count))
                    {
                        personenkonto.MOBIL = line[count].Replace("\"", "");
                    }
                    if (Dict_Adressen.TryGetValue("EMail1", out count))
                    {
                        personenkonto.EMAIL = line[count].Replace("\"", "");
                    }

                    // Bank details are merged before storing because AdressenZuweisen copies only
                    // from Dict_Adressen1 and never reads Dict_Banken itself.
                    BankenZuweisen(personenkonto);

                    // The first address per converted account wins. KontenUndSaldenliste finds it
                    // only if it derives the same KONTO string for that account.
                    if (!Dict_Adressen1.ContainsKey(personenkonto.KONTO))
                    {
                        Dict_Adressen1.Add(personenkonto.KONTO, personenkonto);
                    }
                }
                catch (Exception)
                {
                }
            }

            //Liste leeren
            files.Clear();
        }

        private void AdressenZuweisen(Personenkonto personenkonto)
        {
            // Copies everything the address record holds onto the account record; an account
            // without an address entry keeps its own values.
            if (Dict_Adressen1.ContainsKey(personenkonto.KONTO))  //fängt schon bei AKonto "0" an!
            {
                personenkonto.ANREDE = Dict_Adressen1[personenkonto.KONTO].ANREDE;
                personenkonto.KURZBEZ = Dict_Adressen1[personenkonto.KONTO].KURZBEZ;
                personenkonto.BEZEICHNUNG = Dict_Adressen1[personenkonto.KONTO].BEZEICHNUNG;
                personenkonto.BEZEICHNUNG2 = Dict_Adressen1[personenkonto.KONTO].BEZEICHNUNG2;
                personenkonto.STRASSE = Dict_Adressen1[personenkonto.KONTO].STRASSE;

                personenkonto.LAND = Dict_Adressen1[personenkonto.KONTO].LAND;
                // Two-letter codes are handed on twice: LandIsoCode keeps the original, while LAND
                // turns "DE" into "D". So "DE" gives LAND "D" with ISO "DE", and "AT" stays "AT"
                // in both.
                if (personenkonto.LAND.Length == 2)
                {
                    personenkonto.LAND = personenkonto.LAND.Replace("DE", "D");
                    personenkonto.LandIsoCode = Dict_Adressen1[personenkonto.KONTO].LAND;
                }

                personenkonto.PLZ = Dict_Adressen1[personenkonto.KONTO].PLZ;
                personenkonto.ORT = Dict_Adressen1[personenkonto.KONTO].ORT;
                personenkonto.TELEFON1 = Dict_Adressen1[personenkonto.KONTO].TELEFON1;
                personenkonto.TELEFAX = Dict_Adressen1[personenkonto.KONTO].TELEFAX;
                personenkonto.MOBIL = Dict_Adressen1[personenkonto.KONTO].MOBIL;
                personenkonto.EMAIL = Dict_Adressen1[personenkonto.KONTO].EMAIL;
                personenkonto.WEBADRESSE = Dict_Adressen1[personenkonto.KONTO].WEBADRESSE;
                personenkonto.SPRACHSCHLUESSEL = Dict_Adressen1[personenkonto.KONTO].SPRACHSCHLUESSEL;
                //NEW
                personenkonto.BLZ1 = Dict_Adressen1[personenkonto.KONTO].BLZ1;
                personenkonto.BANKKONTO1 = Dict_Adressen1[personenkonto.KONTO].BANKKONTO1;
                personenkonto.BANKNAME1 = Dict_Adressen1[personenkonto.KONTO].BANKNAME1;
                personenkonto.IBAN1 = Dict_Adressen1[personenkonto.KONTO].IBAN1;
                personenkonto.SWIFT1 = Dict_Adressen1[personenkonto.KONTO].SWIFT1;
                personenkonto.BLZ2 = Dict_Adressen1[personenkonto.KONTO].BLZ2;
                personenkonto.BANKKONTO2 = Dict_Adressen1[personenkonto.KONTO].BANKKONTO2;
                personenkonto.BANKNAME2 = Dict_Adressen1[personenkonto.KONTO].BANKNAME2;
                personenkonto.IBAN2 = Dict_Adressen1[personenkonto.KONTO].IBAN2;
                personenkonto.SWIFT2 = Dict_Adressen1[personenkonto.KONTO].SWIFT2;
            }
        }

        /// <summary>
        /// UstID von Kunden
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void UstIDDebitoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            //Kunden auslesen
            List<string[]> files = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count_maximum = 0;

            // Skips the header row of the prepared customer data.
            foreach (var line in files.Skip(1))
            {
                count_maximum++;
                Personenkonto personenkonto = new Personenkonto();
                int count = 0;

                // Rows with fewer than 70 fields are ignored without any message.
                if (line.Length >= 70)
                {
                    try
                    {

                        if (Dict_Kunden.TryGetValue("SG_Kunden_PK", out count))
                        {
                            personenkonto.FREIESFELD19 = line[count].Replace("\"", "");
                        }
                        if (Dict_Kunden.TryGetValue("DebitorenNr", out count))
                        {
                            string KontoDeb = line[count].Replace("\"", "");

                            if (KontoDeb != "")
                            {
                                personenkonto.AltKonto = KontoDeb;
                                // Same prefix replacement, cutting, conversion and multiplier as
                                // in Adressen, so the key matches the KONTO that
                                // KontenUndSaldenliste later builds for the same debtor.
                                personenkonto.AltKonto = personenkonto.AltKonto.Replace("D", faktoren.Praefix_Debitor);
                                if (personenkonto.AltKonto.Length > 5)
                                {
                                    personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }
                            }
                        }

                        if (Dict_Kunden.TryGetValue("UStIDNr", out count))
                        {
                            personenkonto.USTID = line[count].Replace("\"", "");
                        }
                        if (Dict_Kunden.TryGetValue("Steuernummer", out count))
                        {
                            personenkonto.STEUERNUMMER = line[count].Replace("\"", "");
                        }
                        if (Dict_Kunden.TryGetValue("fremdnr", out count))
                        {
                            personenkonto.KUNDENNUMMER = line[count].Replace("\"", "");
                        }
                        // The first row per account wins. A row without a debtor number leaves
                        // KONTO unset, the dictionary call then throws on the null key, and the
                        // catch drops the row.
                        if (!Dict_KundenCSV.ContainsKey(personenkonto.KONTO))
                        {
                            Dict_KundenCSV.Add(personenkonto.KONTO, personenkonto);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            //Variablen leeren
            files.Clear();
        }

        /// <summary>
        /// UstID von Lieferanten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void UstIDKreditoren(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            //Lieferanten auslesen
            List<string[]> files = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count_maximum = 0;

            foreach (var line in files.Skip(1))
            {
                count_maximum++;
                Personenkonto personenkonto = new Personenkonto();
                int count = 0;

                // Rows with fewer than 50 fields are ignored.
                if (line.Length >= 50)
                {
                    try
                    {

                        if (Dict_Lieferanten.TryGetValue("SG_Lieferanten_PK", out count))
                        {
                            personenkonto.FREIESFELD19 = line[count].Replace("\"", "");
                        }
                        if (Dict_Lieferanten.TryGetValue("KreditorenNr", out count))
                        {
                            string KontoDeb = line[count].Replace("\"", "");
                            if (KontoDeb != "")
                            {
                                personenkonto.AltKonto = KontoDeb;
                                // Mirrors the debtor path, with 'K' replaced by the creditor
                                // prefix before cutting and conversion.
                                personenkonto.AltKonto = personenkonto.AltKonto.Replace("K", faktoren.Praefix_Kreditor);
                                if (personenkonto.AltKonto.Length > 5)
                                {
                                    personenkonto.AltKonto = personenkonto.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);
                                if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }
                            }
                        }

                        if (Dict_Lieferanten.TryGetValue("UStIDNr", out count))
                        {
                            personenkonto.USTID = line[count].Replace("\"", "");
                        }
                        if (Dict_Lieferanten.TryGetValue("Steuernummer", out count))
                        {
                            personenkonto.STEUERNUMMER = line[count].Replace("\"", "");
                        }
                        if (Dict_Lieferanten.TryGetValue("Eigene_Kundennr", out count))
                        {
                            personenkonto.KUNDENNUMMER = line[count].Replace("\"", "");
                        }
                        // Add throws on a repeated account or a missing one, and the catch then
                        // drops that row, so the first supplier per account is kept.
                        Dict_LieferantenCSV.Add(personenkonto.KONTO, personenkonto);
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            //Variablen leeren
            files.Clear();
        }

        private void UstIDZuweisenDebitoren(Personenkonto personenkonto)
        {
            // Matches by the converted account number; debtors with no customer row keep their VAT
            // fields unchanged.
            if (Dict_KundenCSV.ContainsKey(personenkonto.KONTO))
            {
                personenkonto.USTID = Dict_KundenCSV[personenkonto.KONTO].USTID;
                personenkonto.STEUERNUMMER = Dict_KundenCSV[personenkonto.KONTO].STEUERNUMMER;
                personenkonto.KUNDENNUMMER = Dict_KundenCSV[personenkonto.KONTO].KUNDENNUMMER;
            }
        }
        private void UstIDZuweisenKreditoren(Personenkonto personenkonto)
        {
            // Same lookup for creditors against the supplier table.
            if (Dict_LieferantenCSV.ContainsKey(personenkonto.KONTO))
            {
                personenkonto.USTID = Dict_LieferantenCSV[personenkonto.KONTO].USTID;
                personenkonto.STEUERNUMMER = Dict_LieferantenCSV[personenkonto.KONTO].STEUERNUMMER;
                personenkonto.KUNDENNUMMER = Dict_LieferantenCSV[personenkonto.KONTO].KUNDENNUMMER;
            }
        }


        /// <summary>
        /// Verdichtungskonten
        /// </summary>
        /// <param name="pathVerdichtungskonten"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        private void Verdichtungskonten(String pathVerdichtungskonten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // The skip list is rebuilt from scratch here, so only collective accounts found in
            // this run are skipped by Buchungen.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // First use of the posting cache in a run, so the file is parsed here and reused by
            // Buchungen.
            List<string[]> files = GetBuchungen(pathVerdichtungskonten); 
            
                #region Verdichtungskonten auslesen

                try
                {
                    // Rows are grouped by the value in column 3, and each group is examined on its
                    // own. A row with fewer than four fields throws in the grouping and ends the
                    // scan through the outer catch.
                    foreach (IGrouping<String, string[]> lines in files.GroupBy(s => s[3]))
                    {
                        // "0" marks that no person account has been found in the group yet.
                        string LaengeKontoVon = "0";
                        string Sachkonto = string.Empty;

                        foreach (var line in lines)
                        {
                            // Both sides of a row get the same clean-up: 'D' and 'K' become the
                            // configured prefixes and 'S' is removed. With prefixes "1" and "7",
                            // "D10001" becomes "110001" and "S1400" becomes "1400".
                            string KontoVon = line[8].Replace("\"", "");
                            KontoVon = KontoVon.Replace("D", faktoren.Praefix_Debitor);
                            KontoVon = KontoVon.Replace("K", faktoren.Praefix_Kreditor);
                            KontoVon = KontoVon.Replace("S", "");

                            string KontoNach = line[10].Replace("\"", "");
                            KontoNach = KontoNach.Replace("D", faktoren.Praefix_Debitor);
                            KontoNach = KontoNach.Replace("K", faktoren.Praefix_Kreditor);
                            KontoNach = KontoNach.Replace("S", "");


                            try
                            {
                                // A number longer than the configured general-ledger length is
                                // taken as a person account. The first such number in the group is
                                // kept and the search stops; for example, "110001" is longer than
                                // 4.
                                if (Convert.ToInt64(KontoVon.Length) > faktoren.Alt_Skr_Laenge_Sachkonten || Convert.ToInt64(KontoNach.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                                {
                                    if (Convert.ToInt64(KontoVon.Length) > faktoren.Alt_Skr_Laenge_Sachkonten)
                                    {
                                        LaengeKontoVon = KontoVon;
                                    }
                                    else
                                    {
                                        LaengeKontoVon = KontoNach;
                                    }
                                    break;
                                }
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.Message);
                            }
                        }

                        //Ermittlung der Verdichtungskonten
                        if (LaengeKontoVon != "0")
                        {
                            // Second pass, run only when a person account was found: the first row
                            // whose column 61 reads 1 supplies the collective account, taking its
                            // source account or, if that is empty, its target account.
                            foreach (var line in lines)
                            {
                                //KontoVon
                                string KontoVon = line[8].Replace("\"", "");
                                KontoVon = KontoVon.Replace("D", faktoren.Praefix_Debitor);
                                KontoVon = KontoVon.Replace("K", faktoren.Praefix_Kreditor);
                                KontoVon = KontoVon.Replace("S", "");

                                //KontoNach
                                string KontoNach = line[10].Replace("\"", "");
                                KontoNach = KontoNach.Replace("D", faktoren.Praefix_Debitor);
                                KontoNach = KontoNach.Replace("K", faktoren.Praefix_Kreditor);
                                KontoNach = KontoNach.Replace("S", "");

                                try
                                {
                                    if (Convert.ToInt64(line[61].Replace("\"", "")) == 1)
                                    {
                                        if (!String.IsNullOrEmpty(KontoVon))
                                        {
                                            Sachkonto = KontoVon;
                                        }
                                        else
                                        {
                                            Sachkonto = KontoNach;
                                        }

                                        break;
                                    }
                                }
                                catch (Exception)
                                {
                                }
                            }
                        }

                        try
                        {
                            // Both values must be positive whole numbers. A group without a
                            // column-61 row leaves Sachkonto empty, the conversion throws, and the
                            // pair is silently dropped.
                            if (Convert.ToInt64(LaengeKontoVon) > 0 && Convert.ToInt64(Sachkonto) > 0)
                            {
                                if (!Dict_Verdichtung.ContainsKey(LaengeKontoVon))
                                {
                                    // The first collective account found for a person account
                                    // wins, for example "110001" → "1400".
                                    Dict_Verdichtung.Add(LaengeKontoVon, Sachkonto);
                                }
                                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(Sachkonto)) //führt zum Verlust der Saldoübernahme!
                                {
                                    // The collective account goes on the skip list, so Buchungen
                                    // drops postings on it.
                                    kontenrahmen_Alt.dictSkipkonten.Add(Sachkonto, 0);
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message);
                }
                #endregion
        }

        /// <summary>
        /// Kontenstamm von Debitoren und Kreditoren. Bilanz- und GuV-Sachkonten. Stammdaten und Mittelwerte der Vorläufigeb Salden, Bewegungen sowie Zinstage der Monate 1. bis 12. des Jahres.
        /// </summary>
        /// <param name="pathKontenUndSaldenliste"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void KontenUndSaldenliste(String pathKontenUndSaldenliste, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Counts lines read including the header, and is passed to the error dialog as the
            // position of a failing line.
            int counter = 0;        // 0 = Headerzeile
           
            StreamReader sr = new StreamReader(pathKontenUndSaldenliste, encoding);
            try
            {
                string line = sr.ReadLine();
                // Reading stops at end of file or at the first empty line, so any lines after an
                // empty one are never read.
                while(!String.IsNullOrEmpty(line))
            {
                // Every path through the loop must read the next line before continue, or the loop
                // would handle the same line again.
                if (counter == 0)  //Headerzeile überspringen
                {
                    counter++;          //wichtig
                    line = sr.ReadLine();
                    continue;
                }
                else
                {
                    counter++;          //wichtig

                    Buchung buchung = new Buchung();

                    int count = 0;
                    string pathKontoNr = string.Empty;
                    string pathBewegungSichvon = string.Empty;
                    string pathBewegungSichbis = string.Empty;

                    // Fresh objects for each line, so nothing carries over from the previous
                    // account.
                    Sachkonto sachkonto = new Sachkonto();
                    Unterkonto unterkonto = new Unterkonto();
                    Personenkonto personenkonto = new Personenkonto();
                    Saldo saldo = new Saldo();

                    string[] cbs_row;
                    // Same two-step parse as for bank rows, first honouring quotes and then
                    // without quote handling.
                    try
                    {
                        var ms = new StringReader(line);
                        var tfParser = new TextFieldParser(ms);
                        tfParser.Delimiters = new string[] { ";" };
                        tfParser.TextFieldType = FieldType.Delimited;
                        tfParser.HasFieldsEnclosedInQuotes = true;
                        cbs_row = tfParser.ReadFields();
                        tfParser.Dispose();
                        ms.Dispose();
                        ms = null;
                    }

                    catch (Exception)
                    {
                        var ms = new StringReader(line);
                        var tfParser = new TextFieldParser(ms);
                        tfParser.Delimiters = new string[] { ";" };
                        tfParser.TextFieldType = FieldType.Delimited;
                        tfParser.HasFieldsEnclosedInQuotes = false;
                        cbs_row = tfParser.ReadFields();
                        tfParser.Dispose();
                        ms.Dispose();
                        ms = null;
                    }

                    try
                    {
                        //Konten des Mandanten
                        sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // Account master records carry the fiscal-year start and the new client
                        // number; balances below carry the year end instead.
                        sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.BUCHUNGSDATUMTAG = sachkonto.BUCHUNGSDATUMTAG;
                        personenkonto.MANDANT = sachkonto.MANDANT;

                        //Mittelwerte der Vorläufigen Salden
                        //Salden nehmen am Stichtag einfach den Wert Ende Ultimo vom Dezember
                        saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;

                        saldo.MANDANT = sachkonto.MANDANT;

                        // Every balance record gets the same clearing account as its counter
                        // account.
                        saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                        // Field 1 is the account number; removing every 'S' and replacing 'D' and
                        // 'K' with prefixes leaves a plain digit string for all three account
                        // types.
                        string KontoNr = cbs_row[1].Replace("\"", "");
                        KontoNr = KontoNr.Replace("S", "");
                        KontoNr = KontoNr.Replace("D", faktoren.Praefix_Debitor);  //z.B. Sage 7 1 2 3 4 1   "D71234"   =>   "171234"
                        KontoNr = KontoNr.Replace("K", faktoren.Praefix_Kreditor);

                        // Field 3 holds the account type, which decides the cutting rule, the
                        // branch below and which lists receive the record.
                        string KontoArt = cbs_row[3].Replace("\"", "");

                        if (KontoArt == "S")
                        {
                            // General-ledger numbers longer than 4 characters are cut to the
                            // configured length, so with a length of 4 "140000" becomes "1400".
                            // Person accounts are cut only above 5 characters.
                            if (KontoNr.Length > 4)
                            {
                                KontoNr = KontoNr.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
                            }
                        }
                        else if (KontoArt == "D" || KontoArt == "K")
                        {
                            if (KontoNr.Length > 5)
                            {
                                KontoNr = KontoNr.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                            }
                        }

                        //Anfangsbestände und Bewegungen
                        // 53 EbSoll, 54 EbHaben, 55 EbSaldo
                        // 56 JVKZSoll, 57 JVKZHaben, 58 EndSaldo (jeweils zuzüglich Spalte 87, 88, 89)
                        // 59 bis 86 Soll/Haben der Perioden 1 bis 14 (jeweils zuzüglich Spalte 90 bis 117)
                        saldo.EbSoll = Convert.ToDouble(cbs_row[53].Replace("\"", ""));
                        saldo.EbHaben = Convert.ToDouble(cbs_row[54].Replace("\"", ""));
                        saldo.EbSaldo = Convert.ToDouble(cbs_row[55].Replace("\"", ""));
                        // Each movement total is the sum of two columns rounded to cents; for
                        // example, 1200.30 and 0.20 give 1200.50.
                        saldo.JvkzSoll = Math.Round(Convert.ToDouble(cbs_row[56].Replace("\"", "")) + Convert.ToDouble(cbs_row[87].Replace("\"", "")), 2);
                        saldo.JvkZHaben = Math.Round(Convert.ToDouble(cbs_row[57].Replace("\"", "")) + Convert.ToDouble(cbs_row[88].Replace("\"", "")), 2);
                        // Net movement for the year is debit minus credit, so 500.00 debit and
                        // 200.25 credit give 299.75.
                        saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                        saldo.EndSaldo = Convert.ToDouble(cbs_row[58].Replace("\"", "")) + Convert.ToDouble(cbs_row[89].Replace("\"", ""));
                        // Each period adds its main column to the matching column 31 places
                        // further on, for example 59 plus 90 for the first debit.
                        saldo.Soll01 = Convert.ToDouble(cbs_row[59].Replace("\"", "")) + Convert.ToDouble(cbs_row[90].Replace("\"", ""));
                        saldo.Haben01 = Convert.ToDouble(cbs_row[60].Replace("\"", "")) + Convert.ToDouble(cbs_row[91].Replace("\"", ""));
                        saldo.Soll02 = Convert.ToDouble(cbs_row[61].Replace("\"", "")) + Convert.ToDouble(cbs_row[92].Replace("\"", ""));
                        saldo.Haben02 = Convert.ToDouble(cbs_row[62].Replace("\"", "")) + Convert.ToDouble(cbs_row[93].Replace("\"", ""));
                        saldo.Soll03 = Convert.ToDouble(cbs_row[63].Replace("\"", "")) + Convert.ToDouble(cbs_row[94].Replace("\"", ""));
                        saldo.Haben03 = Convert.ToDouble(cbs_row[64].Replace("\"", "")) + Convert.ToDouble(cbs_row[95].Replace("\"", ""));
                        saldo.Soll04 = Convert.ToDouble(cbs_row[65].Replace("\"", "")) + Convert.ToDouble(cbs_row[96].Replace("\"", ""));
                        saldo.Haben04 = Convert.ToDouble(cbs_row[66].Replace("\"", "")) + Convert.ToDouble(cbs_row[97].Replace("\"", ""));
                        saldo.Soll05 = Convert.ToDouble(cbs_row[67].Replace("\"", "")) + Convert.ToDouble(cbs_row[98].Replace("\"", ""));
                        saldo.Haben05 = Convert.ToDouble(cbs_row[68].Replace("\"", "")) + Convert.ToDouble(cbs_row[99].Replace("\"", ""));
                        saldo.Soll06 = Convert.ToDouble(cbs_row[69].Replace("\"", "")) + Convert.ToDouble(cbs_row[100].Replace("\"", ""));
                        saldo.Haben06 = Convert.ToDouble(cbs_row[70].Replace("\"", "")) + Convert.ToDouble(cbs_row[101].Replace("\"", ""));
                        saldo.Soll07 = Convert.ToDouble(cbs_row[71].Replace("\"", "")) + Convert.ToDouble(cbs_row[102].Replace("\"", ""));
                        saldo.Haben07 = Convert.ToDouble(cbs_row[72].Replace("\"", "")) + Convert.ToDouble(cbs_row[103].Replace("\"", ""));
                        saldo.Soll08 = Convert.ToDouble(cbs_row[73].Replace("\"", "")) + Convert.ToDouble(cbs_row[104].Replace("\"", ""));
                        saldo.Haben08 = Convert.ToDouble(cbs_row[74].Replace("\"", "")) + Convert.ToDouble(cbs_row[105].Replace("\"", ""));
                        saldo.Soll09 = Convert.ToDouble(cbs_row[75].Replace("\"", "")) + Convert.ToDouble(cbs_row[106].Replace("\"", ""));
                        saldo.Haben09 = Convert.ToDouble(cbs_row[76].Replace("\"", "")) + Convert.ToDouble(cbs_row[107].Replace("\"", ""));
                        saldo.Soll10 = Convert.ToDouble(cbs_row[77].Replace("\"", "")) + Convert.ToDouble(cbs_row[108].Replace("\"", ""));
                        saldo.Haben10 = Convert.ToDouble(cbs_row[78].Replace("\"", "")) + Convert.ToDouble(cbs_row[109].Replace("\"", ""));
                        saldo.Soll11 = Convert.ToDouble(cbs_row[79].Replace("\"", "")) + Convert.ToDouble(cbs_row[110].Replace("\"", ""));
                        saldo.Haben11 = Convert.ToDouble(cbs_row[80].Replace("\"", "")) + Convert.ToDouble(cbs_row[111].Replace("\"", ""));
                        saldo.Soll12 = Convert.ToDouble(cbs_row[81].Replace("\"", "")) + Convert.ToDouble(cbs_row[112].Replace("\"", ""));
                        saldo.Haben12 = Convert.ToDouble(cbs_row[82].Replace("\"", "")) + Convert.ToDouble(cbs_row[113].Replace("\"", ""));
                        saldo.Soll13 = Convert.ToDouble(cbs_row[83].Replace("\"", "")) + Convert.ToDouble(cbs_row[114].Replace("\"", ""));
                        saldo.Haben13 = Convert.ToDouble(cbs_row[84].Replace("\"", "")) + Convert.ToDouble(cbs_row[115].Replace("\"", ""));
                        saldo.Soll14 = Convert.ToDouble(cbs_row[85].Replace("\"", "")) + Convert.ToDouble(cbs_row[116].Replace("\"", ""));
                        saldo.Haben14 = Convert.ToDouble(cbs_row[86].Replace("\"", "")) + Convert.ToDouble(cbs_row[117].Replace("\"", ""));

                        //Perioden 13 und 14 in den Dezember übernehmen
                        saldo.Soll12 = Math.Round(saldo.Soll12 + saldo.Soll13 + saldo.Soll14, 2);
                        // Periods 13 and 14 are folded into December, so a debit of 100 in
                        // December, 20 in period 13 and 5 in period 14 leaves December at 125 and
                        // both extra periods at 0.
                        saldo.Soll13 = 0;
                        saldo.Soll14 = 0;
                        saldo.Haben12 = Math.Round(saldo.Haben12 + saldo.Haben13 + saldo.Haben14, 2);
                        saldo.Haben13 = 0;
                        saldo.Haben14 = 0;

                        if (cbs_row[3].Replace("\"", "") == "S")
                        {
                            sachkonto.TypKonto = "S";
                            sachkonto.AltKonto = KontoNr;

                            double result_Konto;
                            // Parsing and writing the number back drops leading zeros, so "01400"
                            // becomes "1400" before conversion.
                            if (double.TryParse(sachkonto.AltKonto, out result_Konto)) { sachkonto.AltKonto = (result_Konto).ToString(); }

                            sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                            double result_saldo;
                            // A converter result that is not numeric drops the account. Without a
                            // chart change it is marked rejected and listed for the user; with a
                            // chart change active it is skipped silently. In both cases the next
                            // line is read first.
                            if (!double.TryParse(sachkonto.KONTO, out result_saldo))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    sachkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                    line = sr.ReadLine();
                                    continue;
                                }
                                if(faktoren.KrWechselAktiv)
                                {
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }

                            // The account name goes into both the short name and the full name.
                            sachkonto.KURZBEZ = cbs_row[2].Replace("\"", "");
                            sachkonto.BEZEICHNUNG = cbs_row[2].Replace("\"", "");

                            // A result such as "10000.0001" carries a sub-account: the main
                            // account becomes "10000", the part after the dot builds the
                            // sub-account record together with the name, and the main account's
                            // names are cleared.
                            string[] TempSplit = sachkonto.KONTO.Split('.');  //lets get first part of output like '10000'
                            if (TempSplit.Length > 1)
                            {
                                sachkonto.KONTO = TempSplit[0];

                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, TempSplit[1], sachkonto.BEZEICHNUNG, TempSplit[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }

                            double result_Sachkonto;      //nur numerische Sachkonten erweitern
                            // Number extension runs only for numeric accounts.
                            if (double.TryParse(sachkonto.KONTO, out result_Sachkonto))
                            {
                                sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                            }

                            // The balance copies the final account number, after sub-account
                            // splitting and extension, so balances and master records share the
                            // same key.
                            saldo.TypKonto = sachkonto.TypKonto;
                            saldo.AltKonto = sachkonto.AltKonto;
                            saldo.KONTO = sachkonto.KONTO;
                            saldo.BEZEICHNUNG = sachkonto.KURZBEZ;

                            // Accounts with no movement and no opening balance appear in neither
                            // the master list nor the balance list.
                            if ((saldo.JvkzSoll != 0) || (saldo.JvkZHaben != 0) || (saldo.EbSaldo != 0))
                            {
                                thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                                // The sub-account is listed only when its record type reads "UK",
                                // which happens only if UnterkontoSachkontoErmitteln ran above.
                                if (unterkonto.SATZARTUKTO == "UK")
                                {
                                    thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                                }
                                thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);                                
                            }
                        }

                        else if (cbs_row[3].Replace("\"", "") == "D")
                        {
                            personenkonto.TypKonto = "D";
                            personenkonto.AltKonto = KontoNr;

                            double result_Konto;
                            // Same leading-zero removal as for general-ledger accounts, so the
                            // AltKonto used for the collective-account lookup below has no leading
                            // zeros either.
                            if (double.TryParse(personenkonto.AltKonto, out result_Konto)) { personenkonto.AltKonto = (result_Konto).ToString(); }

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            double result_personenkonto;
                            // The rejection handling matches the general-ledger branch: a
                            // non-numeric result is listed as rejected without a chart change and
                            // skipped silently with one.
                            if (!double.TryParse(personenkonto.KONTO, out result_personenkonto))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    line = sr.ReadLine();
                                    continue;
                                }
                                else
                                {
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                // The multiplier is applied before the range check, so a 5-digit
                                // number multiplied by 10 must fit the debtor range of the new
                                // chart.
                                if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // A number outside the configured debtor range raises a dialog.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                                {
                                    // If the dialog is confirmed with OK, the account is only
                                    // listed for the user and the next line follows.
                                    if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    else
                                    {
                                        // Any other answer leaves the whole method, so the
                                        // de-duplication and sorting after the loop do not run;
                                        // the reader is still disposed by finally.
                                        return;
                                    }
                                }
                            }

                            saldo.TypKonto = personenkonto.TypKonto;
                            saldo.AltKonto = personenkonto.AltKonto;
                            saldo.KONTO = personenkonto.KONTO;
                            

                            // Addresses, VAT data and the collective account are merged by KONTO
                            // and AltKonto, so all of these must have been built by the earlier
                            // steps in DatenEinlesen.
                            AdressenZuweisen(personenkonto);  //kommt von Adressen

                            UstIDZuweisenDebitoren(personenkonto);  //Kein (vom System) vrdichteter Personensaldo kann fehlerfrei auf ein System übertragen werden, dessen Saldo automatisch verdichtet wird!
                            string Verdichtung = string.Empty;   //davon schafft ein System die Entlastung des Personensaldos, das andere System verursacht eine Verdichtung bzw. Doppelung des Saldos!
                            // The lookup uses the old number as cleaned here; a debtor without an
                            // entry gets an empty collective account, which is still passed
                            // through the converter below.
                            if(Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                            {
                                Verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
                            }
                                                    
                            personenkonto.VERDICHTKONTO = Verdichtung;

                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                            // Takes the name only after AdressenZuweisen has filled it, so moving
                            // this line above that call would leave the balance without a name.
                            saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

                        }
                        else if (cbs_row[3].Replace("\"", "") == "K")
                        {
                            // The creditor branch repeats the debtor steps, using the creditor
                            // range, the supplier VAT data and the creditor lists.
                            personenkonto.TypKonto = "K";
                            personenkonto.AltKonto = KontoNr;

                            double result_Konto;
                            if (double.TryParse(personenkonto.AltKonto, out result_Konto)) { personenkonto.AltKonto = (result_Konto).ToString(); }

                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                            double result_personenkonto;
                            if (!double.TryParse(personenkonto.KONTO, out result_personenkonto))
                            {
                                if (!faktoren.KrWechselAktiv)
                                {
                                    personenkonto.Abgelehnt = true;
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    line = sr.ReadLine();
                                    continue;
                                }
                                else
                                {
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                if (faktoren.Multiplikator_Personenkonten > 1)       //NEW
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                            }

                            saldo.TypKonto = personenkonto.TypKonto;
                            saldo.AltKonto = personenkonto.AltKonto;
                            saldo.KONTO = personenkonto.KONTO;

                            AdressenZuweisen(personenkonto);  //kommt von Adressen
                            UstIDZuweisenKreditoren(personenkonto);  //Kein (vom System) vrdichteter Personensaldo kann fehlerfrei auf ein System übertragen werden, dessen Saldo automatisch verdichtet wird!
                            string Verdichtung = string.Empty;   //davon schafft ein System die Entlastung des Personensaldos, das andere System verursacht eine Verdichtung bzw. Doppelung des Saldos!
                            if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto))
                            {
                                Verdichtung = Dict_Verdichtung[personenkonto.AltKonto];
                            }

                            personenkonto.VERDICHTKONTO = Verdichtung;

                            personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);


                            saldo.BEZEICHNUNG = personenkonto.KURZBEZ;

                            // Debtor and creditor records are added even with zero balances,
                            // unlike general-ledger accounts.
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                        }

                        // In mode 1, postings are built from balances instead of being read from
                        // the posting file: one opening posting, then one posting for each
                        // non-zero monthly debit or credit.
                        if (faktoren.Aufbereitung_Buchungssatz == 1)
                        {
                            string Konto_Alt = saldo.AltKonto;
                            string Konto_Neu = saldo.KONTO;
                            // Taken before the loop blocks below replace unterkonto with a fresh
                            // object, so every generated posting keeps the sub-account found for
                            // this line.
                            string UKONTO_KONTONR = unterkonto.UKTO_KONTONR;



                            // Empty for lines whose type is not S, D or K and for skipped
                            // accounts, so those lines generate no postings.
                            if (!string.IsNullOrEmpty(Konto_Neu))
                            {
                                if (saldo.EbSaldo != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    // count is never changed in this method, so every generated
                                    // posting gets posting circle 0.
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "7";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    // The counter account is chosen by number range. With
                                    // multipliers of 1, a general-ledger end of 9999 and a debtor
                                    // range of 10000–69999, old account 1400 gets the
                                    // general-ledger opening account, 10001 the debtor one, and
                                    // 70001 the creditor one.
                                    if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                                    {
                                        buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach);
                                    }
                                    else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                                    {
                                        buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb);
                                    }
                                    else
                                    {
                                        buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred);
                                    }

                                    buchung.BETRAG = saldo.EbSaldo;
                                    buchung.WjMonat = 1;
                                    // BuchungsMonat turns the fiscal month into a date; its month
                                    // and year are then taken back out as calendar month and
                                    // calendar year.
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    // The document number combines account and month, so the
                                    // posting for account 1400 in month 1 gets "1400_1".
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                // Debit amounts are posted as positive values against the clearing
                                // account.
                                if (saldo.Soll01 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll01;
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                if (saldo.Haben01 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    // Credit amounts are negated, so a credit of 250 in a month is
                                    // posted as −250 against the same clearing account.
                                    buchung.BETRAG = saldo.Haben01 * -1;
                                    buchung.WjMonat = 1;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                // Months 2 to 12 repeat the same debit-then-credit pair with their
                                // own month number.
                                if (saldo.Soll02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll02;
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }

                                if (saldo.Haben02 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben02 * -1;
                                    buchung.WjMonat = 2;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll03;
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben03 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben03 * -1;
                                    buchung.WjMonat = 3;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll04;
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben04 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben04 * -1;
                                    buchung.WjMonat = 4;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll05;
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben05 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben05 * -1;
                                    buchung.WjMonat = 5;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll06;
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben06 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben06 * -1;
                                    buchung.WjMonat = 6;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll07;
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben07 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben07 * -1;
                                    buchung.WjMonat = 7;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll08;
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben08 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben08 * -1;
                                    buchung.WjMonat = 8;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll09;
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben09 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben09 * -1;
                                    buchung.WjMonat = 9;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll10;
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben10 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben10 * -1;
                                    buchung.WjMonat = 10;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Soll11;
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben11 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben11 * -1;
                                    buchung.WjMonat = 11;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Soll12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    // December also holds periods 13 and 14 folded in above, so
                                    // its amount can exceed the December column in the file.
                                    buchung.BETRAG = saldo.Soll12;
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                                if (saldo.Haben12 != 0)
                                {
                                    buchung = new Buchung();
                                    unterkonto = new Unterkonto();

                                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                                    buchung.BUCHUNGSKREIS = count;
                                    buchung.BUCHUNGSSL = "4";
                                    buchung.AltKonto = Konto_Alt;
                                    buchung.KONTO = Konto_Neu;
                                    buchung.UKONTO_KONTO = UKONTO_KONTONR;
                                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                                    buchung.BETRAG = saldo.Haben12 * -1;
                                    buchung.WjMonat = 12;
                                    buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                    buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                                    buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                                    buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                                    buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat.ToString();
                                    buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";
                                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A line that throws anywhere above goes to the error dialog with the line
                        // count; OK continues with the next line, and any other answer ends the
                        // method before the sorting below.
                        if (sachkonto.ErrorResult(ex, counter).ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    line = sr.ReadLine();
                }

            }
        }
            finally
            {
                // Closes the file on every exit from the loop, including the early returns.
                if (sr is IDisposable)
                    sr.Dispose();
            }

            //Vervollständigungen wegen Addison oder TORDEREL inkompatibel
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First()).ToList();
            // Keeps the first debtor and the first creditor per KONTO; their balance records are
            // not de-duplicated.
            var stammKred = from x in thirdPartyProvidersImport.ListeStammKreditoren
                            group x by x.KONTO into g
                            select g.First();
            thirdPartyProvidersImport.ListeStammKreditoren = stammKred.ToList();

            // Sorts by KONTO read as a whole number. This runs outside any try, so a KONTO that is
            // not a whole number throws out of DatenEinlesen.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // The balance lists are sorted the same way, so master and balance lists keep the same
            // account order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Buchungen ausgeben. Die Bruttobuchungen im Datenformat für Einnahmen/Überschuss-Rechnung EÜR.
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Buchungsdokumente auslesen

            // Counts data rows for the error dialog; the header is not counted.
            int counter = 0;        // 0 = Headerzeile

            // Rows come from the cache loaded by Verdichtungskonten, so the file is not split
            // again.
            foreach (var lines in GetBuchungen(path).Skip(1))
            {
                counter = counter + 1;
                int count = 0;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Rows without a posting number are skipped. The number is normalised as a
                    // whole number, so "000123" becomes "123" and becomes the sort key.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsnr", out count))
                    {
                        buchung.Buchungssatznummer = lines[count].Replace("\"", "");
                        if (buchung.Buchungssatznummer == "")
                        {                            
                            continue;
                        }
                        buchung.Buchungssatznummer = Convert.ToInt64(buchung.Buchungssatznummer).ToString();

                        buchung.SortNumber = buchung.Buchungssatznummer;

                        // For one target-software name, compared in lower case, the posting number
                        // is also placed in the second document field.
                        if (faktoren.ZalvoVo.ToLower() == "addison")
                        {
                            buchung.BELEGNR2 = buchung.SortNumber;
                        }
                    } 
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsperiode", out count))
                    {
                        // The period is the fiscal month from which the booking date is built. A
                        // non-numeric period throws and goes to the error dialog.
                        buchung.WjMonat = Convert.ToInt32(lines[count].Replace("\"", ""));
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoSoll", out count))
                    {
                        buchung.AltKonto = lines[count].Replace("\"", "");
                        // Same letter handling as elsewhere: 'D' and 'K' become the prefixes and
                        // 'S' is removed. A posting with an empty account is skipped.
                        buchung.AltKonto = buchung.AltKonto.Replace("D", faktoren.Praefix_Debitor);
                        buchung.AltKonto = buchung.AltKonto.Replace("K", faktoren.Praefix_Kreditor);
                        buchung.AltKonto = buchung.AltKonto.Replace("S", "");

                        if (buchung.AltKonto == "")
                        {
                            continue;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoTypSoll", out count))
                    {
                        buchung.TypKonto = lines[count].Replace("\"", "");
                        if (buchung.TypKonto == "D")
                        {
                            // Person accounts are cut only when the configured length is above 5
                            // and the number is longer than that length.
                            if (faktoren.Alt_Skr_Laenge_Personenkonten > 5)
                            {
                                if (buchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
                                {
                                    buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                            }
                            double result_Konto;
                            if (double.TryParse(buchung.AltKonto, out result_Konto)) { buchung.AltKonto = (result_Konto).ToString(); }

                            bool skipValue = false;
                            double toCheck  ;
                            // The skip check gets the number without leading zeros, matching how
                            // Verdichtungskonten stores collective accounts, and any other text as
                            // it is.
                            if(double.TryParse(buchung.AltKonto, out toCheck))
                            { 
                             skipValue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipValue = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            // Postings on a skipped account, such as a collective account found
                            // earlier, are dropped without any message.
                            if (skipValue)
                            {
                                continue;
                            }

                            // Ermitteln_Konto_Eindeutig_Personenkonten builds the new account
                            // number. If it marks the posting rejected, the posting is listed for
                            // the user and not imported.
                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }

                        }
                        else if (buchung.TypKonto == "K")
                        {
                            if (faktoren.Alt_Skr_Laenge_Personenkonten > 5)
                            {
                                if (buchung.AltKonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
                                {
                                    buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                            }
                            double result_Konto;
                            if (double.TryParse(buchung.AltKonto, out result_Konto)) { buchung.AltKonto = (result_Konto).ToString(); }                            

                            bool skipValue = false;
                            double toCheck;
                            if (double.TryParse(buchung.AltKonto, out toCheck))
                            {
                                skipValue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipValue = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skipValue)
                            {
                                continue;
                            }

                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                        else
                        {
                            // Every other type is cut to the general-ledger length. The number
                            // must be at least that long, otherwise Substring throws and the error
                            // dialog handles the row.
                            buchung.AltKonto = buchung.AltKonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));  //die TORDEREL-Sachkonten-4-stellig kürzen

                            double result_Konto;
                            if (double.TryParse(buchung.AltKonto, out result_Konto)) { buchung.AltKonto = (result_Konto).ToString(); }
                                                  
                            bool skipValue = false;
                            double toCheck;
                            if (double.TryParse(buchung.AltKonto, out toCheck))
                            {
                                skipValue = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                            }
                            else
                            {
                                skipValue = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                            }

                            if (skipValue)
                            {
                                continue;
                            }

                            buchung.KONTO = buchung.Ermitteln_Konto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                    }

                    //Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoHaben", out count))
                    {
                        buchung.AltGegenkonto = lines[count].Replace("\"", "");
                        buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("D", faktoren.Praefix_Debitor);
                        buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("K", faktoren.Praefix_Kreditor);
                        buchung.AltGegenkonto = buchung.AltGegenkonto.Replace("S", "");
                        
                    }
                    //Gegenkonto
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoTypHaben", out count))
                    {
                        // The counter-account type chooses the same cutting and conversion rules
                        // as the main account, but no skip check is made on this side.
                        buchung.TypGegenkonto = lines[count].Replace("\"", "");

                        if (buchung.TypGegenkonto == "D")
                        {
                            if (faktoren.Alt_Skr_Laenge_Personenkonten > 5)
                            {
                                if (buchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
                                {
                                    buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                            }
                            double result_Konto;
                            if (double.TryParse(buchung.AltGegenkonto, out result_Konto)) { buchung.AltGegenkonto = (result_Konto).ToString(); }

                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                // Before listing a rejected counter account, its values are copied
                                // into the main account fields, so the hint list shows the number
                                // that failed.
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }

                        }
                        else if (buchung.TypGegenkonto == "K")
                        {
                            if (faktoren.Alt_Skr_Laenge_Personenkonten > 5)
                            {
                                if (buchung.AltGegenkonto.Length > faktoren.Alt_Skr_Laenge_Personenkonten)
                                {
                                    buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }
                            }
                            double result_Konto;
                            if (double.TryParse(buchung.AltGegenkonto, out result_Konto)) { buchung.AltGegenkonto = (result_Konto).ToString(); }

                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Personenkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                        else if (buchung.TypGegenkonto == "S")
                        {
                            buchung.AltGegenkonto = buchung.AltGegenkonto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));  //die TORDEREL-Sachkonten-4-stellig kürzen

                            double result_Konto;
                            if (double.TryParse(buchung.AltGegenkonto, out result_Konto)) { buchung.AltGegenkonto = (result_Konto).ToString(); }

                            buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto_Eindeutig_Sachkonten(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt)
                            {
                                buchung.AltKonto = buchung.AltGegenkonto;
                                buchung.KONTO = buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoSollBetrag", out count))
                    {
                        // Debit and credit amounts are kept separately; the posting amount itself
                        // comes from the entered original amount below.
                        buchung.BetragSoll = Convert.ToDouble(lines[count].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KontoHabenBetrag", out count))
                    {
                        buchung.BetragHaben = Convert.ToDouble(lines[count].Replace("\"", ""));
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("OrigBetrag", out count))
                    {
                        // The original amount is taken as the posting amount; the sign as written
                        // in the file is kept.
                        buchung.BetragEingegeben = Convert.ToDouble(lines[count].Replace("\"", ""));
                        buchung.BETRAG = buchung.BetragEingegeben;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out count))
                    {
                        buchung.BUCHUNGSTEXT = lines[count].Replace("\"", "").Replace(";", " ");

                        // An opening posting without a counter account in the file gets the
                        // opening-balance account for its type, so it can still be booked.
                        if(String.IsNullOrEmpty(buchung.AltGegenkonto) & buchung.BUCHUNGSTEXT.ToLower().Contains("anfangsbestands-buchung"))
                        {
                            if (buchung.TypKonto == "D")
                            {
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb);
                            }
                            else if (buchung.TypKonto == "K")
                            {
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred);
                            }
                            else if (buchung.TypKonto == "S")
                            {
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach);
                            }
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BelegNr", out count))
                    {
                        buchung.BELEGNR = lines[count].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BelegNr", out count))
                    {
                        buchung.BELEGNR2 = lines[count].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out count))
                    {
                        buchung.BELEGDATUM = lines[count].Replace("\"", "");
                        // BelegdatumsPruefung_mit_BuchungsdatumTag receives the document date
                        // parsed with the current culture; a date that cannot be parsed throws and
                        // goes to the error dialog.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("B_EB_Buchung", out count))
                    {
                        buchung.KennungEB = lines[count].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstyp", out count))
                    {
                        buchung.Buchungstyp = lines[count].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsherkunft", out count))
                    {
                        buchung.Herkunftskz = lines[count].Replace("\"", "");
                    }

                    //Kostenstellen
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost1", out count))
                    {
                        
                        // The cost centre is kept as given unless the old chart maps it, in which
                        // case the mapped value goes to both sides.
                        buchung.KOST1 = lines[count].Replace("\"", "");
                        buchung.GKOST1 = lines[count].Replace("\"", "");

                        //Kostenstellverwaltung
                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1))
                        {
                            buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                            buchung.GKOST1 = buchung.KOST1;
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kost2", out count))
                    {
                        buchung.KOST2 = lines[count].Replace("\"", "");
                        buchung.GKOST2 = lines[count].Replace("\"", "");

                        //Kostenstellverwaltung
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2))
                        {
                            buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                            buchung.GKOST2 = buchung.KOST2;
                        }
                    }

                    //Steuerschlüssel
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UStIDNr", out count))
                    {
                        buchung.BUCH_USTID = lines[count].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SkontoBetrag", out count))
                    {
                        buchung.SKONTIERBETRAG = Convert.ToDouble(lines[count].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("StSchl", out count))
                    {
                        buchung.BU_FREIESFELD10 = lines[count].Replace("\"", "");   //ist odch überflüssig, hier wird Steuerschlüssel nicht benötigt, daher frei verwenden!
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollKonto", out count))
                    {
                        // The input-tax account is cleaned of 'S' and converted; if the main
                        // account carries a sub-account, UnterkontoBuchungErmitteln derives the
                        // value stored instead.
                        buchung.BU_FREIESFELD11 = lines[count].Replace("\"", "").Replace("S", "");

                        if (buchung.BU_FREIESFELD11 != "")
                        {
                            buchung.BU_FREIESFELD11 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.BU_FREIESFELD11, faktoren.KrWechselAktiv);

                            string[] TempSplit = buchung.KONTO.Split('.');  //lets get first part of output like '10000'
                            if (TempSplit.Length > 1)
                            {
                                unterkonto.UnterkontoBuchungErmitteln(TempSplit[0], TempSplit[1]);   //unterkonto.UKTO_KONTONR = "100006.0001"
                                buchung.BU_FREIESFELD11 = unterkonto.KONTO;                     //out 100006
                            }
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollBetrag", out count))
                    {
                        buchung.BU_FREIESFELD12 = Convert.ToDouble(lines[count].Replace("\"", "")).ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenKonto", out count))
                    {
                        buchung.BU_FREIESFELD13 = lines[count].Replace("\"", "").Replace("S", "");

                        if (buchung.BU_FREIESFELD13 != "")
                        {
                            buchung.BU_FREIESFELD13 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.BU_FREIESFELD13, faktoren.KrWechselAktiv);

                            string[] TempSplit = buchung.KONTO.Split('.');  //lets get first part of output like '10000'
                            if (TempSplit.Length > 1)
                            {
                                unterkonto.UnterkontoBuchungErmitteln(TempSplit[0], TempSplit[1]);   //unterkonto.UKTO_KONTONR = "100006.0001"
                                buchung.BU_FREIESFELD13 = unterkonto.KONTO;                     //out 100006
                            }
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenBetrag", out count))
                    {
                        buchung.BU_FREIESFELD14 = Convert.ToDouble(lines[count].Replace("\"", "")).ToString();
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstSollSteuerProz", out count))
                    {
                        // The same tax rate is stored in two free fields.
                        buchung.BU_FREIESFELD15 = Convert.ToDouble(lines[count].Replace("\"", "")).ToString();
                        buchung.BU_FREIESFELD1 = buchung.BU_FREIESFELD15;  //diese Zeile ist wichtig!!!!
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstHabenSteuerProz", out count))
                    {
                        buchung.BU_FREIESFELD16 = Convert.ToDouble(lines[count].Replace("\"", "")).ToString();
                    }

                    // A posting touching any of the three opening-balance accounts on either side
                    // gets key "7": its amount moves to the carried-forward amount and debit and
                    // credit are zeroed. All other postings get "4". A missing counter account
                    // reads as 0 and matches none of them.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.BetragSoll = 0;
                        buchung.BetragHaben = 0;
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                    }


                    // The main posting is added before its tax lines, so in ListeBuchung each tax
                    // line directly follows its posting.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);

                    // A filled input-tax account adds an extra posting for the tax amount; the
                    // output-tax line below is handled independently, so one posting can produce
                    // both.
                    if (buchung.BU_FREIESFELD11 != "")   //Vorsteuer-Zeile
                    {
                        BuchungVorsteuer(buchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }
                    if (buchung.BU_FREIESFELD13 != "")    //Umsatzsteuer-Zeile
                    {
                        BuchungUmsatzsteuer(buchung, thirdPartyProvidersImport, kontenrahmen_Alt, faktoren);
                    }
                }
                catch (Exception ex)
                {
                    // Any error in a row goes to the error dialog with the row count; OK moves on
                    // to the next row, and any other answer stops reading postings.
                    if (buchung.ErrorResult(ex, counter).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Empties the cached rows once all postings are read.
            listeBuchungen.Clear();

            #endregion
        }

        /// <summary>
        /// BuchungenVorsteuer
        /// </summary>
        /// <param name="buchung"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="faktoren"></param>
        private void BuchungVorsteuer(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            // Built from the main posting; afterwards the account, old account, counter account
            // and amounts are replaced.
            Buchung buchungVorsteuer = new Buchung(buchung);
            string Gegenkonto = buchungVorsteuer.KONTO;
            // The tax line has no old account of its own, so "0" is used when the number is
            // extended.
            buchungVorsteuer.AltKonto = "0";

            buchungVorsteuer.KONTO = buchungVorsteuer.BU_FREIESFELD11;
            buchungVorsteuer.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungVorsteuer.KONTO, faktoren.KrWechselAktiv);

            // NEU_KontoNummernErweiternKonto needs a whole number, so a converted tax account
            // containing a dot throws here and the main posting's row reaches the error dialog.
            buchungVorsteuer.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungVorsteuer.KONTO), buchungVorsteuer.AltKonto, faktoren);

            // The tax account is booked against the main posting's account. For example, a posting
            // on account A with input tax 19 on account T adds T against A for 19.
            buchungVorsteuer.GEGENKONTO = Gegenkonto;
            buchungVorsteuer.BETRAG = Convert.ToDouble(buchungVorsteuer.BU_FREIESFELD12);    //kein * -1
            // The extra line carries no entered amount of its own.
            buchungVorsteuer.BetragEingegeben = 0;    

            thirdPartyProvidersImport.ListeBuchung.Add(buchungVorsteuer);
        }

        /// <summary>
        /// BuchungenUmsatzsteuer
        /// </summary>
        /// <param name="buchung"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="faktoren"></param>
        private void BuchungUmsatzsteuer(Buchung buchung, ThirdPartyProvidersImport thirdPartyProvidersImport, Kontenrahmen kontenrahmen_Alt, Faktoren faktoren)
        {
            Buchung buchungUmsatzsteuer = new Buchung(buchung);
            // Output tax is booked against the main posting's counter account, not its account.
            string Konto = buchungUmsatzsteuer.GEGENKONTO;
            buchungUmsatzsteuer.AltKonto = "0";

            buchungUmsatzsteuer.KONTO = buchungUmsatzsteuer.BU_FREIESFELD13;
            buchungUmsatzsteuer.KONTO = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchungUmsatzsteuer.KONTO, faktoren.KrWechselAktiv);

            buchungUmsatzsteuer.NEU_KontoNummernErweiternKonto(Convert.ToInt64(buchungUmsatzsteuer.KONTO), buchungUmsatzsteuer.AltKonto, faktoren);

            buchungUmsatzsteuer.GEGENKONTO = Konto;
            // The amount is negated, so output tax of 19 is posted as −19.
            buchungUmsatzsteuer.BETRAG = Convert.ToDouble(buchungUmsatzsteuer.BU_FREIESFELD14) * -1;
            buchungUmsatzsteuer.BetragEingegeben = 0;    

            thirdPartyProvidersImport.ListeBuchung.Add(buchungUmsatzsteuer);
        }

        /// <summary>
        /// Offene Positionen ausgeben
        /// </summary>
        /// <param name="pathOffenePosten"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="thirdPartyProvidersImport"></param>
        private void OffenePosten(String pathOffenePosten, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Offene Posten

            int counter = 0;        // 0 = Headerzeile

            // Read line by line like the accounts file; reading stops at end of file or at the
            // first empty line.
            StreamReader sr = new StreamReader(pathOffenePosten, encoding);
            try
            {
                string line = sr.ReadLine();
                while (!String.IsNullOrEmpty(line))
            {
                OffenerPosten opos = new OffenerPosten();

                // Each skip below reads the next line before continue, as the loop requires.
                if (counter == 0)  //Headerzeile überspringen
                {
                    counter++;          //wichtig
                    line = sr.ReadLine();
                    continue;
                }
                else
                {
                    counter++;          //wichtig

                    string[] cbs_row;
                    // Same two-step parse as the other readers, first honouring quotes and then
                    // without quote handling.
                    try
                    {
                        var ms = new StringReader(line);
                        var tfParser = new TextFieldParser(ms);
                        tfParser.Delimiters = new string[] { ";" };
                        tfParser.TextFieldType = FieldType.Delimited;
                        tfParser.HasFieldsEnclosedInQuotes = true;
                        cbs_row = tfParser.ReadFields();
                        tfParser.Dispose();
                        ms.Dispose();
                        ms = null;
                    }

                    catch (Exception)
                    {
                        var ms = new StringReader(line);
                        var tfParser = new TextFieldParser(ms);
                        tfParser.Delimiters = new string[] { ";" };
                        tfParser.TextFieldType = FieldType.Delimited;
                        tfParser.HasFieldsEnclosedInQuotes = false;
                        cbs_row = tfParser.ReadFields();
                        tfParser.Dispose();
                        ms.Dispose();
                        ms = null;
                    }

                    try
                    {
                        #region OP-Mapping
                        //OP
                        opos.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                        // Every open item is dated with the day of the run, so the same export
                        // gives different dates on different days.
                        opos.MANDANT = faktoren.Mandant_Nummer_Neu;
                        opos.BUCHUNGSSL = "90";

                        int count = 0;
                        // Items whose status reads "bezahlt" in any letter case are skipped, and
                        // so is any row too short to hold the status column.
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Statustext", out count))//bezahlt
                        {
                            try
                            {
                                if (cbs_row[count].Replace("\"", "").ToLower() == "bezahlt")//bezahlt
                                {
                                    line = sr.ReadLine();

                                    continue;
                                }
                            }
                            catch (Exception)
                            {
                                line = sr.ReadLine();

                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("SG_FIB_OPOS_PK", out count))
                        {
                            opos.LfdNummer = cbs_row[count].Replace("\"", "");
                        }

                        string Konto = string.Empty;

                        // Same letter handling as for postings: 'S' is removed and 'D' and 'K'
                        // become the configured prefixes.
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("KtoNr", out count))
                        {
                            Konto = cbs_row[count].Replace("\"", "");
                            Konto = Konto.Replace("S", "");
                            Konto = Konto.Replace("D", faktoren.Praefix_Debitor);
                            Konto = Konto.Replace("K", faktoren.Praefix_Kreditor);
                        }

                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("OPTYP", out count))
                        {
                            string OpTyp = cbs_row[count].Replace("\"", "");

                            // The item type decides the kind of account: "0" for a debtor, "1" for
                            // a creditor, and anything else for a general-ledger account.
                            if (OpTyp == "0")
                            {
                                // Person accounts longer than 5 characters are cut to the
                                // configured length, so with a length of 5 "110001" becomes
                                // "11000".
                                if (Konto.Length > 5)
                                {
                                    Konto = Konto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }

                                opos.AltKonto = Konto;
                                opos.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(opos.AltKonto, faktoren.KrWechselAktiv);
                                opos.NEU_KontoNummernErweiternKonto(Convert.ToInt64(opos.KONTO), opos.AltKonto, faktoren);
                                opos.TypKonto = "D";
                            }
                            else if (OpTyp == "1")
                            {
                                if (Konto.Length > 5)
                                {
                                    Konto = Konto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Personenkonten));
                                }

                                opos.AltKonto = Konto;
                                opos.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(opos.AltKonto, faktoren.KrWechselAktiv);
                                opos.NEU_KontoNummernErweiternKonto(Convert.ToInt64(opos.KONTO), opos.AltKonto, faktoren);
                                opos.TypKonto = "K";
                            }
                            else
                            {
                                if (Konto.Length > 4)
                                {
                                    Konto = Konto.Substring(0, Convert.ToInt32(faktoren.Alt_Skr_Laenge_Sachkonten));
                                }
                                
                                opos.AltKonto = Konto;  //die TORDEREL-Sachkonten-4-stellig kürzen
                                // The general-ledger number is passed through the
                                // general-ledger converter, and only the part before a dot is
                                // kept, so "10000.0001" becomes "10000".
                                opos.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(opos.AltKonto, faktoren.KrWechselAktiv);
                                string[] TempSplit = opos.KONTO.Split('.');  //lets get first part of output like '10000'
                                if (TempSplit.Length > 1)
                                {
                                    opos.KONTO = TempSplit[0];   
                                }
                                opos.NEU_KontoNummernErweiternKonto(Convert.ToInt64(opos.KONTO), opos.AltKonto, faktoren);
                                opos.TypKonto = "S";
                            }

                            // Items whose converted account reads "0" are skipped.
                            if (opos.KONTO == "0")
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BelegNrAusBuchung", out count))
                        {
                            // The original document number is kept as it is in the file.
                            opos.BELEGNR = cbs_row[count].Replace("\"", "");    // GUID im Transferfile muss eindeutig erkennbar sein
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("OPNummer", out count))
                        {
                            opos.BUCHUNGSTEXT = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Rechnungsdatum", out count))
                        {
                            opos.BELEGDATUM = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Faelligkeitsdatum", out count))
                        {
                            opos.FaelligkeitsDatum = cbs_row[count].Replace("\"", "");
                        }


                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("GesamtRechBetrag", out count))
                        {
                            // Three amounts are kept: the total invoice amount, the amount paid,
                            // and the open amount, which becomes the posted value.
                            opos.BetragRechnung = Convert.ToDouble(cbs_row[count].Replace("\"", "")); //BetragRechnung = Betrag (OP Betrag vollständig?) // Gesamtbetrag
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BetragBezahlt", out count))
                        {
                            opos.BetragZahlung = Convert.ToDouble(cbs_row[count].Replace("\"", ""));       //BetragTeilzahlung (Teilzahlung)
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("BetragOffen", out count))
                        {
                            opos.BETRAG = Convert.ToDouble(cbs_row[count].Replace("\"", ""));  //BetragRechnung (Gesamtbetrag) und BetragZahlung (Teilzahlung) = Gesamtbetrag anteilig. Heißt: Gesamtbetrag ist immer der Gleiche, Betrag wird angepasst.

                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_TageNetto", out count))
                        {
                            opos.Nettotage = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoProz", out count))
                        {
                            opos.SkontoProzent1 = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoTage", out count))
                        {
                            opos.Skontotage1 = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoProz2", out count))
                        {
                            opos.SkontoProzent2 = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ZZ_SkontoTage2", out count))
                        {
                            opos.Skontotage2 = cbs_row[count].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("Mahnstufe", out count))
                        {
                            opos.Mahnstufe = cbs_row[count].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("WawiBeleg", out count))
                        {
                            opos.OpNummer = cbs_row[count].Replace("\"", "");
                        }

                        #endregion

                        //Mapping der Debitoren
                        if (opos.TypKonto == "D")
                        {
                            // Debtor items keep the open amount as it is and are booked against
                            // the debtor clearing account.
                            opos.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;
                            opos.BETRAG = opos.BETRAG;
                            thirdPartyProvidersImport.ListeOpDebitoren.Add(opos);
                            thirdPartyProvidersImport.ListeOffenePosten.Add(opos);
                        }

                        //Mapping der Kreditoren
                        else if (opos.TypKonto == "K")
                        {
                            opos.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                            // Creditor items are negated, so an open amount of 150 becomes −150.
                            opos.BETRAG = opos.BETRAG * -1;
                            thirdPartyProvidersImport.ListeOpKreditoren.Add(opos);
                            thirdPartyProvidersImport.ListeOffenePosten.Add(opos);
                        }
                        else if (opos.TypKonto == "S")
                        {
                            // General-ledger items keep their sign. Each item also goes into the
                            // combined list, and an item whose type was never set reaches no list
                            // at all.
                            opos.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;
                            opos.BETRAG = opos.BETRAG;
                            thirdPartyProvidersImport.ListeOpSachkonten.Add(opos);
                            thirdPartyProvidersImport.ListeOffenePosten.Add(opos);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failing row goes to the error dialog; OK continues with the next row,
                        // and any other answer returns before the sorting below.
                        if (opos.ErrorResult(ex, counter).ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }
                    line = sr.ReadLine();
                }
            }
        }
            finally
            {
                // Closes the file on every exit from the loop.
                if (sr is IDisposable)
                    sr.Dispose();
            }

            // Sorted by account and then by invoice date, both converted with the current culture
            // outside any try, so a bad value throws to the caller. The general-ledger and
            // combined lists keep file order.
            thirdPartyProvidersImport.ListeOpDebitoren = thirdPartyProvidersImport.ListeOpDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).
                                                            ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();

            thirdPartyProvidersImport.ListeOpKreditoren = thirdPartyProvidersImport.ListeOpKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).
                                                            ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            #endregion
        }
        #endregion
    }
}
