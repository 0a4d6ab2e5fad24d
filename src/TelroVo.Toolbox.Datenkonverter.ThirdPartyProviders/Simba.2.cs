/*
 * Reads one provider export, a folder of semicolon-separated .asc tables described by index.xml,
 * into the import model of the converter. CanConvert accepts a folder by its file names.
 * MandantenstammAusWirtschaftsjahr and MandantenAlleEinlesen build client records from index.xml,
 * kontenplan.asc and the _bb.asc posting file, while DatenEinlesen does the full import.
 * DatenEinlesen sorts each .asc file by its name and builds header-name-to-column maps from
 * index.xml. It then runs compaction accounts, chart of accounts, balances, postings and fixed
 * assets in that order. These steps share data through instance dictionaries, the cached posting
 * rows and the static booking circle tables, so the order of calls matters.
 */
using Microsoft.VisualBasic.FileIO;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using SearchOption = System.IO.SearchOption;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders {
    /// <summary>
    /// Holds the state that one import needs between its steps: listeBuchungen and the dictionaries
    /// at the end of the class. DatenEinlesen resets Dict_Beschriftungen and
    /// Dict_Gesellschafterkonten, and DatenfelderErmitteln resets the three column maps on the
    /// import object. Dict_Verdichtung, Dict_Anlagenbuchhaltung and the posting cache keep what an
    /// earlier call on the same instance stored, so a second import on one instance reuses them.
    /// </summary>
    public class Simba : IThirdPartyProvider {

        /// <summary>
        /// Rows of the posting file as field arrays, with the header row included. Buchungen skips
        /// that first row, while Verdichtungskonten groups it together with the data. It stays null
        /// until GetBuchungen runs and nothing in this class resets it, so the first posting file
        /// read by an instance is the one every later call sees.
        /// </summary>
        private List<string[]> listeBuchungen;

        #region Controlling

        /// <summary>
        /// Controlling - Fieldset Software
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }

        /// <summary>
        /// Ist die Aufbereitungsart aktiviert
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; }

        /// <summary>
        /// Controlling - Fieldset Provider Erkennung
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }

        /// <summary>
        /// Controlling - Steuerschlüssel Jahresabschluss
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Controlling - Anlagenbuchhaltung
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Anlagenbuchhaltung
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Buchungen
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Buchungen
        /// </summary>
        public bool chk_Buchungen_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Debitoren
        /// </summary>
        public bool chk_Debitoren_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Debitoren
        /// </summary>
        public bool chk_Debitoren_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Finanzbuchhaltung
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Finanzbuchhaltung
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Kreditoren
        /// </summary>
        public bool chk_Kreditoren_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Kreditoren
        /// </summary>
        public bool chk_Kreditoren_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Mandant
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }

        /// <summary>
        /// Controlling - Mandant
        /// </summary>
        public bool chk_Mandant_Checked { get { return true; } }

        /// <summary>
        /// Controlling - OpListen
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }

        /// <summary>
        /// Controlling - OpListen
        /// </summary>
        public bool chk_OpListen_Checked { get { return false; } }

        /// <summary>
        /// Controlling - Sachkonten
        /// </summary>
        public bool chk_Sachkonten_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Sachkonten
        /// </summary>
        public bool chk_Sachkonten_Checked { get { return true; } }

        /// <summary>
        /// Controlling - Saldenlisten
        /// </summary>
        public bool chk_SaldenListen_Enabled { get { return true; } }

        /// <summary>
        /// Controlling - Saldenlisten
        /// </summary>
        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Fremdanbieter - Fibu Dokumente
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return true; } }

        /// <summary>
        /// Freies Textfeld Mandant
        /// </summary>
        public bool FreieFelder { get { return false; } }

        /// <summary>
        /// Schaltet das Ausschließen von vorkommenden Konten ab
        /// </summary>
        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// Präfixregelung generell abschalten. In der Regel werden alle Präfixe mit (1000000)*Provider-Process-Number-ImportMandant*Wirtschaftsjahr angezeigt
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        /// <summary>
        /// Präfixregelung: Praefixregeln ersetzen abschalten
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        /// <summary>
        /// Präfixregelung: Praefixregeln voranstellen abschalten
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        /// <summary>
        /// Präfixregelung generell aktiviert
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        /// <summary>
        /// Präfixregelung generell aktiviert
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        /// <summary>
        /// Prefix generell 0: Debitoren, Default: 0000000
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        /// <summary>
        /// Prefix generell 0: Kreditoren, Default: 0000000
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Name der Klasse um sie in der Fremdanbieterdatenbank zu identifizieren
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion Controlling

        /// <summary>
        /// Prüfe Quellpfad auf mehrere Dateien
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos) {
            // The folder qualifies only when a _bb.asc, a kontenplan.asc and a file named exactly
            // index.xml are all present; file names are compared in lower case.
            string anlagenbuchhaltungInventarstammAsc = "_bb.asc";
            string kontenplanAsc = "kontenplan.asc";
            string indexXml = "index.xml";

            // Each flag only ever turns true, so the order of the names does not matter and
            // repeated names change nothing; an empty list leaves all three false.
            bool resultBuchungen = false;
            bool resultKontenplan = false;
            bool resultIndex = false;

            // Entries are treated as paths and only the file name part is tested, so a folder
            // whose name matches one of the patterns never counts.
            foreach (string item in FremdanbieterInfos) {
                FileInfo ef = new FileInfo(item);
                // Contains instead of Equals: any name that holds the text matches, so
                // "12345_bb.asc" sets the first flag, and so does "12345_bb.asc.bak".
                if (ef.Name.ToLower().Contains(anlagenbuchhaltungInventarstammAsc)) {
                    resultBuchungen = true;
                }

                if (ef.Name.ToLower().Contains(kontenplanAsc)) {
                    resultKontenplan = true;
                }

                // Exact match after lower-casing: "INDEX.XML" counts and "old_index.xml" does not,
                // unlike the two Contains tests above.
                if (ef.Name.ToLower().Equals(indexXml)) {
                    resultIndex = true;
                }
            }
            // The non-short-circuit & gives the same result as && for plain booleans, so all three
            // kinds of file must be present for the folder to be accepted.
            return resultBuchungen & resultKontenplan & resultIndex;
        }

        /// <summary>
        /// Eingebettete Fremdanbieter in der ArtenAnzeigen: Fremdanbieter verwenden
        /// </summary>
        /// <returns>Liste mit Namen der verwendeten Fremdanbieter (EmbeddedFremdanbieter)</returns>
        public List<string> EmbeddedProvider() {
            // Only one name is listed. SetControls compares against this list with ==, which is
            // case sensitive.
            return new List<string> { "Simba" };
        }

        /// <summary>
        /// Die Checkboxen erhalten den Status Enabled
        /// </summary>
        /// <param name="ProviderName">Name des Provider</param>
        /// <returns></returns>
        public bool SetControls(string ProviderName) {
            // Returns true only for an exact, case-sensitive match with one of the embedded names.
            // A null ProviderName, or a name that differs only in case, gives false.
            bool istHierProviderMit = false;
            foreach (string item in this.EmbeddedProvider()) {
                if (item == ProviderName) {
                    istHierProviderMit = true;
                    break;
                }
            }
            return istHierProviderMit;
        }

        /// <summary>
        /// Bookings are parsed once and cached in listeBuchungen; Verdichtungskonten and Buchungen
        /// both call this with the same _bb.asc path, so the second call reuses the first result
        /// and a different path passed later is ignored.
        /// </summary>
        private List<string[]> GetBuchungen(string path) {
            if ((listeBuchungen == null)) {
                // The encoding property is read only on this first call, so changing it later does
                // not re-read the cached rows.
                listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, this.encoding);
            }

            return listeBuchungen;
        }

        /// <summary>
        /// Mandantenstamm aus dem Wirtschaftsjahr ermitteln
        /// </summary>
        /// <param name="ProviderName">Name des Providers</param>
        /// <param name="PathZeitraum">Startordner mit Unterordner</param>
        /// <param name="ErkennungArt">manuelle oder automatische Erkennung der Fremdanbieter</param>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren) {
            // Builds one client record from a single fiscal year folder; if the folder holds more
            // than one kontenplan.asc, an error record with an empty client number is returned.
            Analyse analyse = new Analyse();
            // Every path that returns normally adds exactly one record to this list: a complete
            // client, an error record with an empty client number, or the record of a failed
            // check.
            List<Mandantenstamm> listeMandanten = new List<Mandantenstamm>();

            //Erkennung des Fremdanbieters
            Mandantenstamm mandant = new Mandantenstamm();
            // Only manual detection checks the folder; automatic detection takes the folder as
            // valid.
            if (ErkennungArt == "manuell") {
                // The next step reads the result of this check from mandant.Result, so whatever
                // the call leaves there decides between the error dialog and reading the folder.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);
            } else {
                mandant.Result = true;
            }

            if (!mandant.Result) {
                // If the user does not confirm the error dialog, the method still returns, but
                // with the record that did not pass the check and without an empty client number.
                if (analyse.ErrorResult(ProviderName) == System.Windows.Forms.DialogResult.OK) {
                    // The empty client number marks the record as a failure, here and on the error
                    // paths further down.
                    mandant.Mandantennummer = String.Empty;
                    listeMandanten.Add(mandant);
                    return listeMandanten;
                }
            } else {
                List<string> FileMandList = new List<string>();

                //alle Mandanten auslesen

                #region Abfrage nach mehreren Jahren

                FileMandList = Directory.EnumerateFiles(PathZeitraum, "kontenplan.asc".ToLower(), SearchOption.AllDirectories).ToList();
                // The search includes all subfolders, so two or more chart files mean several
                // fiscal years below PathZeitraum. This method handles exactly one year and
                // returns an error record instead.
                if (FileMandList.Count > 1) {
                    // The second argument is the type name cut after its last dot, the same short
                    // name that is stored as Provider below.
                    mandant.Error_AnzahlJahre_Result(FileMandList.Count, NameDerKlasse.Split('.').Last());
                    FileMandList.Clear();
                    mandant.Mandantennummer = String.Empty;
                    mandant.Result = false;
                    listeMandanten.Add(mandant);
                    return listeMandanten;
                }
                #endregion Abfrage nach mehreren Jahren

                List<string> FileList = new List<string>();

                #region Mandantenstamm ausfüllen

                // Every index.xml below the folder is read in turn and each one overwrites name,
                // place and path, so with several files the values of the last one listed remain.
                try {
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories)) {
                        FileInfo fileInfo = new FileInfo(file);
                        string ordnername = fileInfo.Directory.Name;
                        List<string> listeIndex = new List<string>();
                        XmlDocument xmlDoc = new XmlDocument();
                        // Load throws on a missing or malformed file. The catch below turns that
                        // into a message, and the method goes on with the fiscal year.
                        xmlDoc.Load(fileInfo.FullName);
                        // GetElementsByTagName searches all descendants of the root element, not
                        // just its direct children, so the depth of nesting does not matter.
                        XmlNodeList xmlnode = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; (i <= (xmlnode.Count - 1)); i++) {
                            // Removing "/" turns closing tags into opening tags, so splitting on
                            // "<Name>", "<Location>" and "<Comment>" leaves the name at index 1
                            // and the location at index 3.
                            listeIndex.Add(xmlnode[i].InnerXml.Replace("/", ""));
                        }

                        // Within one file every DataSupplier entry also overwrites the same
                        // fields, so the last supplier entry wins.
                        for (int i = 0; (i <= (listeIndex.Count - 1)); i++) {
                            string[] delimiterl = { "<Name>", "<Location>", "<Comment>" };
                            // Example: InnerXml "<Name>A &amp; B</Name><Location>Town</Location>"
                            // loses its slashes and splits into "", "A &amp; B", "", "Town", "",
                            // which gives Name1 "A und B" and Ort "Town". Slashes inside the name
                            // or place are removed as well.
                            string[] wordl = listeIndex[i].Split(delimiterl, StringSplitOptions.None);

                            //Ich ersetze &amp; durch und,da bei Simba kein Sonderzeichen außer XML mitzulesen sind. Nur die Bezeichnung des Mandanten ist von dieser Problematik betroffen.
                            mandant.Name1 = wordl[1].Replace("&amp;", "und");
                            mandant.Kurzbezeichnung = mandant.Name1;
                            mandant.Ort = wordl[3];
                            // Points at the folder of the index.xml; the fiscal year pass below
                            // sets the same value again for each file.
                            mandant.PathOriginalFibu = fileInfo.DirectoryName;
                            mandant.Provider = NameDerKlasse.Split('.').Last();
                            mandant.Result = true;
                        }
                    }
                } catch (Exception ex) {
                    // A failure only shows this message. Fields set before the exception keep
                    // their values, and reading continues with the fiscal year.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                try {
                    // This pass starts FileList anew for every index.xml, so after the loop it
                    // holds the sorted URLs of the last file only. The client number lookup at the
                    // end of the method reads exactly that list.
                    foreach (string file in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories)) {
                        FileList = new List<string>();
                        FileInfo fileInfo = new FileInfo(file);
                        mandant.PathOriginalFibu = fileInfo.DirectoryName;

                        //Datenfelder auslesen
                        XmlDocument xmlDoc = new XmlDocument();
                        try {
                            // A load failure here is swallowed and leaves FileList empty. The
                            // second Load below is only covered by the outer try, so the fiscal
                            // year is then left unread and a message is shown.
                            xmlDoc.Load(fileInfo.FullName);
                            XmlNodeList xmlnode = xmlDoc.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; (i <= (xmlnode.Count - 1)); i++) {
                                FileList.Add(xmlnode[i].InnerXml);
                            }

                            // URLs are sorted so that the first entry holding a validity period
                            // and the later client number lookup do not depend on the order in the
                            // file.
                            FileList = FileList.OrderBy(q => q).ToList();
                        } catch (Exception) { }

                        Zeitraum zrt = new Zeitraum();
                        List<Zeitraum> liZeitraeume = new List<Zeitraum>();

                        XmlDocument m_xmld = new XmlDocument();
                        m_xmld.Load(fileInfo.FullName);
                        // //Media//Table selects every Table element that lies anywhere below a
                        // Media element, wherever that element sits in the document.
                        XmlNodeList m_nodelist = m_xmld.DocumentElement.SelectNodes("//Media//Table");
                        try {
                            // For each sorted URL all tables are scanned, so liZeitraeume follows
                            // the sorted URL order. Its first entry belongs to the alphabetically
                            // first URL that has a period.
                            for (int i = 0; (i <= (FileList.Count - 1)); i++) {
                                foreach (XmlNode node in m_nodelist) {
                                    // For a table without a URL child, reading InnerText on null
                                    // throws. The catch around the whole scan then ends the scan
                                    // and keeps the periods found so far.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (FileList[i] ?? "")) {
                                        // A missing Validity child makes the foreach below throw
                                        // on null, and the empty catch just moves on to the next
                                        // table.
                                        XmlNode Validity = node.SelectSingleNode("Validity");
                                        try {
                                            // Only the first child of Validity that has both From
                                            // and To is used; children without them are skipped.
                                            foreach (XmlNode ChildValidity in Validity.ChildNodes) {
                                                // A new period object is created for each child, so
                                                // a child skipped for a missing From or To leaves no
                                                // half-filled entry behind.
                                                zrt = new Zeitraum();
                                                zrt.Datei = FileList[i];
                                                try {
                                                    zrt.Anfang = ChildValidity.SelectSingleNode("From").InnerText;
                                                    zrt.Ende = ChildValidity.SelectSingleNode("To").InnerText;
                                                } catch (Exception) {
                                                    continue;
                                                }

                                                liZeitraeume.Add(zrt);
                                                break;
                                            }
                                        } catch (Exception) {
                                        }
                                    }
                                }
                            }
                        } catch (Exception) {
                        }

                        // Only the first period is joined as "From;To". For example, From
                        // "20210101" and To "20211231" become "20210101;20211231"; later periods
                        // are ignored.
                        List<string> listBuchung = new List<string>();
                        foreach (Zeitraum item in liZeitraeume) {
                            listBuchung.Add(item.Anfang + ";" + item.Ende);
                            break;
                        }

                        char[] lineDelimiter = { ';' };
                        // This throws when no table has a validity period; the outer catch then
                        // shows the message and leaves the fiscal year fields empty.
                        string[] fields = listBuchung[0].Split(lineDelimiter);

                        // In a custom format "/" stands for the date separator of the culture,
                        // which is "." for de-DE, so "dd/MM/yyyy" matches "01.01.2021". The other
                        // patterns put the month first and expect a time. An eight-digit value
                        // such as "20210101" matches none of them and goes to the else branch.
                        var formats = new[] {
                                "dd/MM/yyyy",
                                "M/d/yyyy h:mm tt",
                                "MM/dd/yyyy hh:mm:ss",
                                "M/d/yyyy h:mm:ss",
                                "M/d/yyyy hh:mm tt",
                                "M/d/yyyy hh tt",
                                "M/d/yyyy h:mm",
                                "M/d/yyyy h:mm",
                                "MM/dd/yyyy hh:mm",
                                "M/dd/yyyy hh:mm"
                         };

                        DateTime dDate;
                        // When the de-DE formats match, a date like "01.01.2021" is cut by
                        // position; otherwise the value is read as YYYYMMDD, so "20210101" becomes
                        // "01.01.2021".
                        if (DateTime.TryParseExact(fields[0], formats, new CultureInfo("de-DE"),
                                                    DateTimeStyles.None, out dDate)) {
                            mandant.WjBeginn = fields[0];
                            mandant.WjBeginnTag = fields[0].Substring(0, 2);
                            mandant.WjBeginnMonat = fields[0].Substring(3, 2);
                            mandant.WjBeginnJahr = fields[0].Substring(6, 4);
                            mandant.Jahr = mandant.WjBeginnJahr;
                            // The end value is not parsed but cut at the same positions, so it
                            // must share the dd.MM.yyyy layout of the begin value.
                            mandant.WjEnde = fields[1];
                            mandant.WjEndeTag = fields[1].Substring(0, 2);
                            mandant.WjEndeMonat = fields[1].Substring(3, 2);
                            mandant.WjEndeJahr = fields[1].Substring(6, 4);
                        } else {
                            // Substring throws on values shorter than eight characters. The outer
                            // catch then shows the message, and the end fields may still be empty
                            // while the begin fields are already set.
                            mandant.WjBeginnTag = fields[0].Substring(6, 2);
                            mandant.WjBeginnMonat = fields[0].Substring(4, 2);
                            mandant.WjBeginnJahr = fields[0].Substring(0, 4);
                            mandant.Jahr = mandant.WjBeginnJahr;
                            mandant.WjBeginn = mandant.WjBeginnTag + "." + mandant.WjBeginnMonat + "." + mandant.WjBeginnJahr;
                            mandant.WjEndeTag = fields[1].Substring(6, 2);
                            mandant.WjEndeMonat = fields[1].Substring(4, 2);
                            mandant.WjEndeJahr = fields[1].Substring(0, 4);
                            // Example: end "20211231" gives WjEndeTag "31", WjEndeMonat "12",
                            // WjEndeJahr "2021" and WjEnde "31.12.2021".
                            mandant.WjEnde = mandant.WjEndeTag + "." + mandant.WjEndeMonat + "." + mandant.WjEndeJahr;
                        }
                    }
                } catch (Exception ex) {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion Mandantenstamm ausfüllen

                #region torderel Parameter

                //mindestllängenparameter + Jahresabschluss
                try {
                    List<string> FileDatei = new List<string>();
                    List<string> ListeMandKontenplan = new List<string>();
                    List<int> listLaenge = new List<int>();
                    List<int> ListDebitoren = new List<int>();
                    List<int> ListKreditoren = new List<int>();
                    string SachKontoLaenge = String.Empty;
                    string SachkontoMinTorderel = String.Empty;
                    string PersonenKontoMinDebatev = String.Empty;
                    string PersonenKontoMinKreatev = String.Empty;
                    string PersonenKontoMaxDebatev = String.Empty;
                    string PersonenKontoMaxKreatev = String.Empty;
                    string SachKontoGoldMax = String.Empty;
                    // The count check near the top has already returned when there is more than
                    // one chart file, so the first hit here is the only one.
                    FileDatei = Directory.EnumerateFiles(PathZeitraum, "kontenplan.asc".ToLower(), SearchOption.AllDirectories).ToList();

                    // Without a chart file every length parameter stays unset and SkrParameter is
                    // not called; the method continues with the booking circles.
                    if (FileDatei.Count > 0) {
                        // The whole chart is read with the class encoding. Each loop below splits
                        // the lines on ";" and takes column 1 as the account name and column 0 as
                        // the account number. A line with fewer than two fields throws into the
                        // catch of this region.
                        ListeMandKontenplan = File.ReadAllLines(FileDatei[0], encoding).ToList();

                        for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                            // The chart is read from line 0, and the first account whose name
                            // starts with each text sets one length parameter; the S is removed
                            // and leading zeros are dropped through Int64.
                            if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse")) {
                                // Example: "\"S0001000\"" loses its quotes and every capital S to
                                // become "0001000", and the Int64 round trip stores "1000".
                                SachkontoMinTorderel = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                // If the number is still not numeric after the S is removed, this
                                // line throws, and the catch of this region skips all remaining
                                // parameter work for this client.
                                SachkontoMinTorderel = System.Convert.ToString(System.Convert.ToInt64(SachkontoMinTorderel));
                                break;
                            }
                        }

                        // SachKontoLaenge receives the account number itself of the first account
                        // whose name starts with "bank". For example, "S1800" gives "1800", not a
                        // count of digits.
                        for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                            if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank")) {
                                SachKontoLaenge = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                SachKontoLaenge = System.Convert.ToString(System.Convert.ToInt64(SachKontoLaenge));
                                break;
                            }
                        }

                        // The first account whose name starts with "edv" supplies SachKontoGoldMax
                        // in the same way.
                        for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                            if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv")) {
                                SachKontoGoldMax = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                SachKontoGoldMax = System.Convert.ToString(System.Convert.ToInt64(SachKontoGoldMax));
                                break;
                            }
                        }

                        // The prefix is compared after the quotes are removed and the name is
                        // lower-cased, so dots and spaces must match exactly: "Verbindl. aus L u
                        // L" qualifies and "Verbindl. a. LuL" does not.
                        for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                            if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindl. aus l u l")) {
                                PersonenKontoMaxKreatev = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                PersonenKontoMaxKreatev = System.Convert.ToString(System.Convert.ToInt64(PersonenKontoMaxKreatev));
                                break;
                            }
                        }

                        for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                            if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen a. lief. u. leistg")) {
                                PersonenKontoMinDebatev = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                PersonenKontoMinDebatev = System.Convert.ToString(System.Convert.ToInt64(PersonenKontoMinDebatev));
                                break;
                            }
                        }

                        // Minimum and maximum values that no name matched stay empty and are
                        // passed on as empty strings.
                        mandant.SkrParameter(mandant, SachKontoLaenge, PersonenKontoMinDebatev, PersonenKontoMaxDebatev, SachkontoMinTorderel, SachKontoGoldMax, PersonenKontoMinKreatev, PersonenKontoMaxKreatev);

                        if (!String.IsNullOrEmpty(mandant.LaengeSachkonten)) {
                            mandant.Art_Laenge_Sachkonten = "ermittelt";
                        }

                        // Unlike the name scans above, this loop skips the header line. A personal
                        // account counts only when its number without quotes is longer than
                        // LaengeSachkonten. With LaengeSachkonten "4", "10001" (five characters)
                        // is collected and "1000" is not.
                        foreach (string item in ListeMandKontenplan.Skip(1)) {
                            // Empty lines, such as a trailing blank line, are passed over before
                            // any column is split.
                            if (!string.IsNullOrEmpty(item)) {
                                //debitoren
                                if (item.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "debitor") {
                                    int longPersonenkonto = System.Convert.ToInt32(item.Split(';').ElementAt(0).Replace("\"", string.Empty).Length);
                                    if (longPersonenkonto > System.Convert.ToInt32(mandant.LaengeSachkonten)) {
                                        ListDebitoren.Add(longPersonenkonto);
                                        listLaenge.Add(longPersonenkonto);
                                    }
                                } else if (item.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "kreditor") {
                                    int longPersonenkonto = System.Convert.ToInt32(item.Split(';').ElementAt(0).Replace("\"", string.Empty).Length);
                                    if (longPersonenkonto > System.Convert.ToInt32(mandant.LaengeSachkonten)) {
                                        ListKreditoren.Add(longPersonenkonto);
                                        listLaenge.Add(longPersonenkonto);
                                    }
                                }
                            }
                        }

                        // The three lists carry every qualifying length, split into debtors and
                        // creditors and combined in listLaenge. They may be empty when no personal
                        // account is longer than the ledger length.
                        mandant.Personen_Laengen(mandant, ListDebitoren, ListKreditoren, listLaenge);

                        // If the personal account lengths fail, an error record with an empty
                        // client number is returned.
                        if (!mandant.Result) {
                            mandant.Mandantennummer = String.Empty;
                            listeMandanten.Add(mandant);
                            return listeMandanten;
                        }

                        if (!String.IsNullOrEmpty(mandant.LaengePersonenkonten)) {
                            mandant.Art_Laenge_Personenkonten = "ermittelt";
                        }
                    }
                    FileDatei.Clear();
                    ListeMandKontenplan.Clear();
                } catch (Exception ex) {
                    // Any exception in this region, such as a non-numeric account or a short line,
                    // shows the message and skips the rest of the length work; the booking circles
                    // are still read.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion torderel Parameter

                #region Buchungskreise

                try {
                    List<string> FileDatei = new List<string>();
                    List<string> ListeBuKr = new List<string>();
                    Buchungskreis buchungskreis = new Buchungskreis();
                    // The booking circle list and redirect table are static and are reset here, so
                    // they always describe the last client read.
                    Buchungskreis.listBuKrAlt = new List<Buchungskreis>();
                    Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();
                    // Only the first posting file found is read. The pattern matches names such as
                    // "12345_bb.asc" in any subfolder.
                    FileDatei = Directory.EnumerateFiles(PathZeitraum, "*_bb.asc".ToLower(), SearchOption.AllDirectories).ToList();
                    if (FileDatei.Count > 0) {
                        ListeBuKr = File.ReadAllLines(FileDatei[0], encoding).Skip(1).ToList();

                        // The header is removed by Skip(1), so the loop starts at the first data
                        // row.
                        for (int i = 0; (i <= (ListeBuKr.Count - 1)); i++) {
                            buchungskreis = new Buchungskreis();
                            // Column 25 holds the old circle: empty becomes 0 "Standard", "s"
                            // becomes 1 "Kreis 1"; other values keep the defaults of the object.
                            buchungskreis.NummerAlt = ListeBuKr[i].Split(';').ElementAt(25).Replace("\"", string.Empty);
                            if (string.IsNullOrEmpty(buchungskreis.NummerAlt)) {
                                buchungskreis.NummerNeu = 0;
                                buchungskreis.Name = "Standard";
                            } else if (buchungskreis.NummerAlt.ToLower().Equals("s")) {
                                buchungskreis.NummerNeu = 1;
                                buchungskreis.Name = "Kreis 1";
                            }

                            // Exists keeps one entry per distinct value in column 25, so rows with
                            // "", "s", "" and "s" yield two circles.
                            if (!Buchungskreis.listBuKrAlt.Exists(x => x.NummerAlt == buchungskreis.NummerAlt)) {
                                Buchungskreis.listBuKrAlt.Add(buchungskreis);
                            }
                        }
                        FileDatei.Clear();
                        ListeBuKr.Clear();
                        // OrderBy is stable, so circles with the same NummerNeu, such as several
                        // unknown values left at the object default, keep the order in which they
                        // were first seen.
                        Buchungskreis.listBuKrAlt = Buchungskreis.listBuKrAlt.OrderBy(x => x.NummerNeu).ToList();

                    }
                    // The redirect table is filled only when the preparation type is "addison";
                    // otherwise it stays empty and Buchungen leaves the booking circle unchanged.
                    if (faktoren.Buchungskreise_Aufbereitung_Art != null && faktoren.Buchungskreise_Aufbereitung_Art.Equals("addison") && Buchungskreis.listBuKrAlt.Count > 0) {
                        foreach (Buchungskreis item in Buchungskreis.listBuKrAlt) {
                            // NummerAlt is already unique in the list, so each circle gets one
                            // key. With the two circles above, the table becomes "" → 0 and "s" →
                            // 1.
                            if (!Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey(item.NummerAlt)) {
                                Buchungskreis.Dict_Buchungskreise_Umleitung.Add(item.NummerAlt, item.NummerNeu);
                            }
                        }
                    }


                } catch (Exception) { }

                #endregion Buchungskreise

                // FileList is the list left by the last index.xml of the fiscal year pass. If
                // loading that file failed, the list is empty and no client number is set.
                for (int i = 0; (i <= (FileList.Count - 1)); i++) {
                    // Contains is case sensitive, so a URL ending in lower-case ".asc" is never
                    // used for the client number.
                    if (FileList[i].Contains(".ASC")) {
                        // The client number is taken from the first sorted URL that contains
                        // ".ASC". Example: "12345_bb.ASC" gives Mandantennummer "12345".
                        string[] MndCut = FileList[i].Split('_');
                        mandant.Mandantennummer = MndCut[0];
                        break;
                    }
                }

            }

            // A saved client file found below the folder is applied last, so it can overwrite the
            // values read above.
            List<string> FileListGespeichert = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (FileListGespeichert.Count > 0) {
                mandant.MandantenstammGespeichert(mandant, FileListGespeichert);
            }

            listeMandanten.Add(mandant);
            return listeMandanten;
        }

        /// <summary>
        /// Alle Mandanten einlesen
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="parameterImport"></param>
        /// <param name="faktoren"></param>
        /// <param name="pathImportMandanten"></param>
        public void MandantenAlleEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, ParameterImport parameterImport, Faktoren faktoren, string pathImportMandanten) {
            #region Versteuerungsart aus Projektaufnahme

            // Maps a numeric client number to "soll", "ist" or "frei". It supplies
            // VersteuerungsArt for each client year, and when it is empty no client is read at
            // all.
            Dictionary<string, string> dictl_hm_set = new Dictionary<string, string>();

            string Pathvmandt = string.Empty;
            // The tax type per client is read from this project file; without it, or with no
            // usable rows, no client is read at all.
            Pathvmandt = System.IO.Path.Combine(pathImportMandanten, "pm_tax_anlagen projektaufnahme.csv");

            if (File.Exists(Pathvmandt)) {
                FileInfo fib = new FileInfo(Pathvmandt);
                Dictionary<string, int> dictSpalteVer = new Dictionary<string, int>();
                List<string> listeExtf = new List<string>();

                List<string> listOriginal = File.ReadAllLines(Pathvmandt, encoding).ToList();

                StringReader sr;
                // k only tells the header line apart from the data lines that follow the three
                // skipped lines.
                int k = 0;
                // The first three lines are skipped; the next one is the header that sets the
                // column positions.
                foreach (string item in listOriginal.Skip(3)) {
                    string Mandantenummer = string.Empty;
                    string Versteuerung = string.Empty;
                    string[] fields;

                    // Each line is parsed on its own, so a quoted field cannot span lines. When
                    // quoting is broken, ReadFields throws and the line is parsed again with
                    // quotes treated as plain characters. A failure in that second parse is not
                    // caught and ends the method.
                    try {
                        sr = new StringReader(item);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = true;
                        fields = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    } catch (Exception) {
                        sr = new StringReader(item);
                        TextFieldParser parser = new TextFieldParser(sr);
                        parser.Delimiters = new string[] { ";" };
                        parser.TextFieldType = FieldType.Delimited;
                        parser.HasFieldsEnclosedInQuotes = false;
                        fields = parser.ReadFields();
                        parser.Dispose();
                        sr.Dispose();
                        sr = null;
                    }

                    // The header stores each distinct title with its zero-based position; a title
                    // that occurs twice keeps its first position.
                    if (k == 0) {
                        int j = 0;
                        foreach (string s in fields) {
                            if (!dictSpalteVer.ContainsKey(s.ToString())) {
                                dictSpalteVer.Add(s.ToString(), j);
                            }
                            j++;
                        }
                        k++;
                    } else {
                        int position;

                        // Without a "Mdt-Nr." column the number stays empty, TryParse fails and
                        // the row is ignored. The same happens to any non-numeric number.
                        if (dictSpalteVer.TryGetValue("Mdt-Nr.", out position)) {
                            Mandantenummer = fields[position].Replace("\"", string.Empty);
                        }

                        if (dictSpalteVer.TryGetValue("Versteuerungsart", out position)) {
                            Versteuerung = fields[position].Replace("\"", string.Empty);
                            // "soll" is checked before "ist", so a text holding both is treated as
                            // accrual basis; anything else becomes "frei".
                            if (Versteuerung.ToLower().Contains("soll")) {
                                Versteuerung = "soll";
                            } else if (Versteuerung.ToLower().Contains("ist")) {
                                // Example: "Ist-Versteuerung" lower-cases to "ist-versteuerung"
                                // and becomes "ist"; "Pauschal" contains neither text and becomes
                                // "frei".
                                Versteuerung = "ist";
                            } else {
                                Versteuerung = "frei";
                            }
                        }
                        // Leading zeros survive as text: "00123" parses as a number but is stored
                        // as "00123". It therefore only matches a client number from the URLs that
                        // is written the same way.
                        long mandantennummerZahl;
                        // Only numeric client numbers are taken, and the first entry for a number
                        // wins.
                        if (long.TryParse(Mandantenummer, out mandantennummerZahl) && !dictl_hm_set.ContainsKey(Mandantenummer)) {
                            dictl_hm_set.Add(Mandantenummer, Versteuerung);
                        }
                    }
                }
            }

            #endregion

            #region Actionmanager Alle

            // Chart files are searched in all subfolders of pathImportMandanten, so one call reads
            // every client year below that folder, not just a single year folder.
            if (File.Exists(Pathvmandt) && (dictl_hm_set.Count > 0)) {
                System.Collections.Generic.List<string> FileMandList = new System.Collections.Generic.List<string>();
                System.Collections.Generic.List<string> FileList = new System.Collections.Generic.List<string>();

                System.Collections.Generic.List<Mandantenstamm> listValueError = new List<Mandantenstamm>();

                FileMandList = Directory.EnumerateFiles(pathImportMandanten, "kontenplan.asc".ToLower(), SearchOption.AllDirectories).ToList();
                // Each kontenplan.asc marks one client year; its folder must also hold index.xml
                // for names and fiscal year.
                foreach (string item in FileMandList) {
                    // One record is created per chart file. Every region below fills this record,
                    // and it reaches the import lists only in the last step.
                    Mandantenstamm mand_alle = new Mandantenstamm();
                    FileList = new List<string>();

                    FileInfo fi = new FileInfo(item);
                    string folder = string.Empty;
                    folder = fi.DirectoryName;

                    // index.xml is expected right next to kontenplan.asc, not in a subfolder.
                    // Without it, name, place, fiscal year and client number stay unset.
                    string index = System.IO.Path.Combine(folder, "index.xml");

                    #region Index.xml

                    if (File.Exists(index)) {
                        fi = new FileInfo(index);
                        string ordnername = fi.Directory.Name;
                        List<string> listeIndex = new List<string>();
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.Load(fi.FullName);
                        // Same name and place extraction as for a single year, but only from the
                        // index.xml in this chart file's folder.
                        XmlNodeList xmlnode = xmlDoc.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; (i <= (xmlnode.Count - 1)); i++) {
                            listeIndex.Add(xmlnode[i].InnerXml.Replace("/", ""));
                        }

                        for (int i = 0; (i <= (listeIndex.Count - 1)); i++) {
                            string[] delimiterl = { "<Name>", "<Location>", "<Comment>" };
                            string[] wordl = listeIndex[i].Split(delimiterl, StringSplitOptions.None);

                            //Ich ersetze &amp; durch und,da bei Simba kein Sonderzeichen außer XML mitzulesen sind. Nur die Bezeichnung des Mandanten ist von dieser Problematik betroffen.
                            mand_alle.Name1 = wordl[1].Replace("&amp;", "und");
                            mand_alle.Kurzbezeichnung = mand_alle.Name1;
                            mand_alle.Ort = wordl[3];
                            mand_alle.PathOriginalFibu = fi.DirectoryName;
                            mand_alle.Provider = NameDerKlasse.Split('.').Last();
                            mand_alle.Result = true;
                        }
                    }
                    #endregion Index.xml

                    #region Zeitraum

                    // Any failure in this block, including a missing validity period, only shows a
                    // message. The fiscal year fields and Jahr then stay unset for this client
                    // year.
                    if (File.Exists(index)) {
                        try {
                            FileList = new List<string>();
                            fi = new FileInfo(index);
                            mand_alle.PathOriginalFibu = fi.DirectoryName;

                            //Datenfelder auslesen
                            XmlDocument xmlDoc = new XmlDocument();
                            try {
                                xmlDoc.Load(fi.FullName);
                                XmlNodeList xmlnode = xmlDoc.DocumentElement.GetElementsByTagName("URL");
                                for (int i = 0; (i <= (xmlnode.Count - 1)); i++) {
                                    FileList.Add(xmlnode[i].InnerXml);
                                }

                                FileList = FileList.OrderBy(q => q).ToList();
                            } catch (Exception) { }

                            Zeitraum zrt = new Zeitraum();
                            List<Zeitraum> liZeitraeume = new List<Zeitraum>();

                            XmlDocument m_xmld = new XmlDocument();
                            // As in the single-year reading, this second Load has no catch of its
                            // own, so a broken index.xml goes straight to the message below.
                            m_xmld.Load(fi.FullName);
                            XmlNodeList m_nodelist = m_xmld.DocumentElement.SelectNodes("//Media//Table");
                            try {
                                for (int i = 0; (i <= (FileList.Count - 1)); i++) {
                                    foreach (XmlNode node in m_nodelist) {
                                        if ((node.SelectSingleNode("URL").InnerText ?? "") == (FileList[i] ?? "")) {
                                            XmlNode Validity = node.SelectSingleNode("Validity");
                                            try {
                                                foreach (XmlNode ChildValidity in Validity.ChildNodes) {
                                                    zrt = new Zeitraum();
                                                    zrt.Datei = FileList[i];
                                                    try {
                                                        zrt.Anfang = ChildValidity.SelectSingleNode("From").InnerText;
                                                        zrt.Ende = ChildValidity.SelectSingleNode("To").InnerText;
                                                    } catch (Exception) {
                                                        continue;
                                                    }

                                                    liZeitraeume.Add(zrt);
                                                    break;
                                                }
                                            } catch (Exception) {
                                            }
                                        }
                                    }
                                }
                            } catch (Exception) {
                            }

                            List<string> listBuchung = new List<string>();
                            foreach (Zeitraum item2 in liZeitraeume) {
                                listBuchung.Add(item2.Anfang + ";" + item2.Ende);
                                break;
                            }

                            char[] lineDelimiter = { ';' };
                            string[] fields = listBuchung[0].Split(lineDelimiter);

                            var formats = new[] {
                                    "dd/MM/yyyy",
                                    "M/d/yyyy h:mm tt",
                                    "MM/dd/yyyy hh:mm:ss",
                                    "M/d/yyyy h:mm:ss",
                                    "M/d/yyyy hh:mm tt",
                                    "M/d/yyyy hh tt",
                                    "M/d/yyyy h:mm",
                                    "M/d/yyyy h:mm",
                                    "MM/dd/yyyy hh:mm",
                                    "M/dd/yyyy hh:mm"
                             };

                            DateTime dDate;
                            if (DateTime.TryParseExact(fields[0], formats, new CultureInfo("de-DE"),
                                                        DateTimeStyles.None, out dDate)) {
                                mand_alle.WjBeginn = fields[0];
                                mand_alle.WjBeginnTag = fields[0].Substring(0, 2);
                                mand_alle.WjBeginnMonat = fields[0].Substring(3, 2);
                                mand_alle.WjBeginnJahr = fields[0].Substring(6, 4);
                                mand_alle.Jahr = mand_alle.WjBeginnJahr;
                                mand_alle.WjEnde = fields[1];
                                mand_alle.WjEndeTag = fields[1].Substring(0, 2);
                                mand_alle.WjEndeMonat = fields[1].Substring(3, 2);
                                mand_alle.WjEndeJahr = fields[1].Substring(6, 4);
                            } else {
                                mand_alle.WjBeginnTag = fields[0].Substring(6, 2);
                                mand_alle.WjBeginnMonat = fields[0].Substring(4, 2);
                                mand_alle.WjBeginnJahr = fields[0].Substring(0, 4);
                                mand_alle.Jahr = mand_alle.WjBeginnJahr;
                                mand_alle.WjBeginn = mand_alle.WjBeginnTag + "." + mand_alle.WjBeginnMonat + "." + mand_alle.WjBeginnJahr;
                                mand_alle.WjEndeTag = fields[1].Substring(6, 2);
                                mand_alle.WjEndeMonat = fields[1].Substring(4, 2);
                                mand_alle.WjEndeJahr = fields[1].Substring(0, 4);
                                mand_alle.WjEnde = mand_alle.WjEndeTag + "." + mand_alle.WjEndeMonat + "." + mand_alle.WjEndeJahr;
                            }
                        } catch (Exception ex) {
                            // The message does not stop the loop; processing continues with the
                            // length parameters of the same client year.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    }

                    #endregion Zeitraum


                    #region torderel Parameter

                    try {
                        List<string> FileDatei = new List<string>();
                        List<string> ListeMandKontenplan = new List<string>();
                        List<int> listLaenge = new List<int>();
                        List<int> ListDebitoren = new List<int>();
                        List<int> ListKreditoren = new List<int>();
                        string SachKontoLaenge = String.Empty;
                        string SachkontoMinTorderel = String.Empty;
                        string PersonenKontoMinDebatev = String.Empty;
                        string PersonenKontoMinKreatev = String.Empty;
                        string PersonenKontoMaxDebatev = String.Empty;
                        string PersonenKontoMaxKreatev = String.Empty;
                        string SachKontoGoldMax = String.Empty;
                        // This search starts in the chart file's own folder and also looks into
                        // its subfolders; the first hit is read.
                        FileDatei = Directory.EnumerateFiles(folder, "kontenplan.asc".ToLower(), SearchOption.AllDirectories).ToList();
                        if (FileDatei.Count > 0) {
                            ListeMandKontenplan = File.ReadAllLines(FileDatei[0], encoding).ToList();

                            // Same parameter scan as for a single year: the first name with each
                            // prefix supplies one number for SkrParameter.
                            for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                                if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("kasse")) {
                                    SachkontoMinTorderel = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                    SachkontoMinTorderel = System.Convert.ToString(System.Convert.ToInt64(SachkontoMinTorderel));
                                    break;
                                }
                            }

                            for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                                if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("bank")) {
                                    SachKontoLaenge = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                    SachKontoLaenge = System.Convert.ToString(System.Convert.ToInt64(SachKontoLaenge));
                                    break;
                                }
                            }

                            for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                                if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("edv")) {
                                    SachKontoGoldMax = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                    SachKontoGoldMax = System.Convert.ToString(System.Convert.ToInt64(SachKontoGoldMax));
                                    break;
                                }
                            }

                            for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                                if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("verbindl. aus l u l")) {
                                    PersonenKontoMaxKreatev = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                    PersonenKontoMaxKreatev = System.Convert.ToString(System.Convert.ToInt64(PersonenKontoMaxKreatev));
                                    break;
                                }
                            }

                            for (int i = 0; (i <= (ListeMandKontenplan.Count - 1)); i++) {
                                if (ListeMandKontenplan[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("forderungen a. lief. u. leistg")) {
                                    PersonenKontoMinDebatev = ListeMandKontenplan[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                    PersonenKontoMinDebatev = System.Convert.ToString(System.Convert.ToInt64(PersonenKontoMinDebatev));
                                    break;
                                }
                            }

                            mand_alle.SkrParameter(mand_alle, SachKontoLaenge, PersonenKontoMinDebatev, PersonenKontoMaxDebatev, SachkontoMinTorderel, SachKontoGoldMax, PersonenKontoMinKreatev, PersonenKontoMaxKreatev);

                            if (!String.IsNullOrEmpty(mand_alle.LaengeSachkonten)) {
                                mand_alle.Art_Laenge_Sachkonten = "ermittelt";
                            }

                            // As above, only debtor and creditor numbers longer than
                            // LaengeSachkonten are counted, and the header line is skipped.
                            foreach (string item3 in ListeMandKontenplan.Skip(1)) {
                                if (!string.IsNullOrEmpty(item3)) {
                                    if (item3.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "debitor") {
                                        int longPersonenkonto = System.Convert.ToInt32(item3.Split(';').ElementAt(0).Replace("\"", string.Empty).Length);
                                        if (longPersonenkonto > System.Convert.ToInt32(mand_alle.LaengeSachkonten)) {
                                            ListDebitoren.Add(longPersonenkonto);
                                            listLaenge.Add(longPersonenkonto);
                                        }
                                    } else if (item3.Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower() == "kreditor") {
                                        int longPersonenkonto = System.Convert.ToInt32(item3.Split(';').ElementAt(0).Replace("\"", string.Empty).Length);
                                        if (longPersonenkonto > System.Convert.ToInt32(mand_alle.LaengeSachkonten)) {
                                            ListKreditoren.Add(longPersonenkonto);
                                            listLaenge.Add(longPersonenkonto);
                                        }
                                    }
                                }
                            }

                            mand_alle.Personen_Laengen(mand_alle, ListDebitoren, ListKreditoren, listLaenge);

                            // A year whose lengths could not be found gets an empty client number
                            // here; the Convert calls below then throw or use wrong values.
                            if (!mand_alle.Result) {
                                mand_alle.Mandantennummer = String.Empty;
                                listValueError.Add(mand_alle);
                            }

                            if (!String.IsNullOrEmpty(mand_alle.LaengePersonenkonten)) {
                                mand_alle.Art_Laenge_Personenkonten = "ermittelt";
                            }
                        }
                        FileDatei.Clear();
                        ListeMandKontenplan.Clear();

                    } catch (Exception) {
                    }

                    #endregion torderel Parameter

                    #region Buchungskreise

                    try {
                        List<string> FileDatei = new List<string>();
                        List<string> ListeBuKr = new List<string>();
                        Buchungskreis buchungskreis = new Buchungskreis();
                        // Both static tables are reset for every client year in this loop, so once
                        // the method returns they hold only the circles of the last year
                        // processed.
                        Buchungskreis.listBuKrAlt = new List<Buchungskreis>();
                        // The redirect table is emptied here and not filled again in this method,
                        // unlike in the single-year reading, which fills it for one preparation
                        // type.
                        Buchungskreis.Dict_Buchungskreise_Umleitung = new SortedDictionary<string, int>();
                        FileDatei = Directory.EnumerateFiles(folder, "*_bb.asc".ToLower(), SearchOption.AllDirectories).ToList();
                        if (FileDatei.Count > 0) {
                            ListeBuKr = File.ReadAllLines(FileDatei[0], encoding).Skip(1).ToList();
                            for (int i = 0; (i <= (ListeBuKr.Count - 1)); i++) {
                                buchungskreis = new Buchungskreis();

                                // Column 25 is read by fixed position, not through a header map. A
                                // posting line with fewer fields ends this region through the
                                // empty catch.
                                buchungskreis.NummerAlt = ListeBuKr[i].Split(';').ElementAt(25).Replace("\"", string.Empty);
                                if (string.IsNullOrEmpty(buchungskreis.NummerAlt)) {
                                    buchungskreis.NummerNeu = 0;
                                    buchungskreis.Name = "Standard";
                                } else if (buchungskreis.NummerAlt.ToLower().Equals("s")) {
                                    buchungskreis.NummerNeu = 1;
                                    buchungskreis.Name = "Kreis 1";
                                }

                                if (!Buchungskreis.listBuKrAlt.Exists(x => x.NummerAlt == buchungskreis.NummerAlt)) {
                                    Buchungskreis.listBuKrAlt.Add(buchungskreis);
                                }
                            }
                            FileDatei.Clear();
                            ListeBuKr.Clear();
                            Buchungskreis.listBuKrAlt = Buchungskreis.listBuKrAlt.OrderBy(x => x.NummerNeu).ToList();
                        }
                    } catch (Exception) { }

                    #endregion Buchungskreise


                    // Same number rule as for a single year; the number is then looked up in the
                    // tax map.
                    for (int i = 0; (i <= (FileList.Count - 1)); i++) {
                        if (FileList[i].Contains(".ASC")) {
                            string[] MndCut = FileList[i].Split('_');
                            mand_alle.Mandantennummer = MndCut[0];
                            // A number missing from the tax map leaves VersteuerungsArt unchanged.
                            // For example, a URL "2002_BB.ASC" with no "2002" row in the project
                            // file keeps whatever value the record already had.
                            if (!dictl_hm_set.ContainsKey(mand_alle.Mandantennummer)) {
                                break;
                            }
                            mand_alle.VersteuerungsArt = dictl_hm_set[mand_alle.Mandantennummer];
                            break;
                        }
                    }

                    #region MandantenstammSpeicherung

                    string NK_SKR = string.Empty;
                    // Years with no chart number or no ledger account length are not added to the
                    // list, and a warning is shown instead.
                    if (mand_alle.SKR != null & !String.IsNullOrEmpty(mand_alle.LaengeSachkonten)) {
                        // Client numbers must be numeric here, or Convert.ToInt64 throws and the
                        // import of all clients stops.
                        int NeuSKRToolbox = Kontenrahmen.Get_Addison_SKR(parameterImport, 0, Convert.ToInt32(mand_alle.SKR), Convert.ToInt32(mand_alle.LaengeSachkonten));
                        // The converted chart number is kept as text for the edit record.
                        NK_SKR = NeuSKRToolbox.ToString();
                        // The edit record starts with the old and new sides equal: the same client
                        // number, chart and lengths, and an empty redirect path.
                        ArchivDVD mandert_alle = new ArchivDVD() {
                            Berater = System.Convert.ToInt64(mand_alle.Beraternummer),
                            Mandant_Nr_Alt = System.Convert.ToInt64(mand_alle.Mandantennummer),
                            Mandant_Nr_Neu = System.Convert.ToInt64(mand_alle.Mandantennummer),
                            Name1 = mand_alle.Name1,
                            Skr_Alt = System.Convert.ToInt32(mand_alle.SKR),
                            Laenge_Sachkonten_Alt = System.Convert.ToInt32(mand_alle.LaengeSachkonten),
                            Laenge_Personenkonten_Alt = System.Convert.ToInt32(mand_alle.LaengePersonenkonten),
                            Jahr = mand_alle.Jahr,
                            Skr_Neu_Basis = System.Convert.ToInt32(mand_alle.SKR),
                            Skr_Neu_Addison = NK_SKR,
                            Laenge_Sachkonten_Neu = System.Convert.ToInt32(mand_alle.LaengeSachkonten),
                            Laenge_Personenkonten_Neu = System.Convert.ToInt32(mand_alle.LaengePersonenkonten),
                            Path_Umleitung = string.Empty,
                            Provider = NameDerKlasse.Split('.').Last()
                        };

                        // Both lists receive one entry per accepted client year in the same step,
                        // so within this method their entries line up by position.
                        thirdPartyProvidersImport.ListeMandantenAlle.Add(mand_alle);
                        thirdPartyProvidersImport.ListeMandantenAlleBearbeiten.Add(mandert_alle);
                    } else {
                        // Jahr or Mandantennummer can be empty in this text when the fiscal year
                        // or the number could not be read.
                        MessageBox.Show("Das Jahr " + mand_alle.Jahr + " bei Mandant " + mand_alle.Mandantennummer + " hat Fehler in den GDPdU Daten in der Datei kontenplan.asc und wird nicht in die Liste aufgenommen! ", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }

                    #endregion MandantenstammSpeicherung
                }
            }

            #endregion Actionmanager Alle
        }

        /// <summary>
        /// Daten einlesen
        /// </summary>
        /// <param name="thirdPartyProvidersImport">Objekte um Daten hier abzustellen</param>
        /// <param name="faktoren">Faktoren aus Hauptprogramm</param>
        /// <param name="kontenrahmen_Alt">Kontenrahmen Alt</param>
        /// <param name="kontenrahmen_Neu">Kontenrahmen Neu</param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu) {
            // A new comparison map per run, so Saldenliste starts from empty totals; it adds new
            // numbers and merges into existing ones.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            this.Dict_Gesellschafterkonten = new Dictionary<string, int>();

            // Cleared rather than replaced. Kontenplan refills it with old number → name, and
            // Saldenliste reads it for balance descriptions.
            this.Dict_Beschriftungen.Clear();

            string pathAnlagenbuchhaltung = String.Empty;
            string pathBuchungen = String.Empty;
            string pathKontenplan = String.Empty;
            string pathSaldenliste = String.Empty;
            string pathVerdichtung = String.Empty;
            // Raw lines of the asset file, header included; each asset pass starts at index 1 to
            // skip that line.
            List<string> listeAnlagenEntwicklung = new List<string>();

            // Gefundene asc-Dateien verteilen
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.asc".ToLower(), SearchOption.AllDirectories)) {
                FileInfo fileInfo = new FileInfo(item);

                // Each file name is lower-cased and tested with Contains, and the first matching
                // test decides. For a name that matches several patterns, the chart file test
                // therefore takes precedence.
                String nm = fileInfo.Name.ToLower();
                if (nm.Contains("kontenplan.asc")) {
                    pathKontenplan = fileInfo.FullName;
                } else if (nm.Contains("_bb.asc")) {
                    pathBuchungen = fileInfo.FullName;
                    // Postings and compaction accounts both come from this file. Passing the same
                    // path to both steps lets GetBuchungen parse it only once.
                    pathVerdichtung = fileInfo.FullName;
                    // Documents are also collected here for every _bb.asc file found, and once
                    // more before the postings are read.
                    if (faktoren.Dokumente_Aufbereiten) {
                        thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                    }
                } else if (nm.Contains("_kw.asc")) {
                    // The balance path is kept even when balances are switched off, so Saldenliste
                    // still runs later, over whatever Dict_Einzelne_Konten holds at that time.
                    pathSaldenliste = fileInfo.FullName;
                    List<string> listeBackground = new List<string>();
                    if (faktoren.Chk_Saldenlisten) {
                        pathSaldenliste = fileInfo.FullName;

                        #region Einzelne Konten

                        try {
                            // The dictionary is replaced for each balance file, so with several
                            // such files only the accounts of the last one remain.
                            this.Dict_Einzelne_Konten = new Dictionary<string, string>();
                            listeBackground = File.ReadAllLines(pathSaldenliste, encoding).ToList();
                            foreach (string backg in listeBackground.Skip(1)) {
                                // Column 7 of each balance row, with quotes removed, gives the
                                // account keys; the header row is skipped.
                                string v = backg.Split(';').ElementAt(7).Replace("\"", string.Empty);
                                // Example: a row whose column 7 reads "\"1200\"" adds the key
                                // "1200"; a second row with the same text adds nothing.
                                if (!Dict_Einzelne_Konten.ContainsKey(v)) {
                                    Dict_Einzelne_Konten.Add(v, v);
                                }
                            }

                            listeBackground.Clear();
                        } catch (Exception ex) {
                            // A failure leaves the dictionary with the accounts collected before
                            // the failing row.
                            MessageBox.Show(ex.Message, "Hinweis Dictionary EinzelneKonten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                        #endregion Einzelne Konten
                    }
                } else if (nm.Contains("_an.asc")) {
                    pathAnlagenbuchhaltung = fileInfo.FullName;
                    // If several _an.asc files exist, the last one listed wins; the same is true
                    // for the other file types.
                    listeAnlagenEntwicklung = File.ReadAllLines(pathAnlagenbuchhaltung, encoding).ToList();
                }
            }

            #region gesellschafter
            // For chart 3 these old account ranges and single accounts are treated as partner
            // accounts; in Buchungen they decide where the partner number goes.
            if (faktoren.Skr_Alt == "3") {
                // Keys are plain numbers as text, from "800" to "880" and so on. Buchungen
                // compares them with AltKonto after its number normalisation, which removes
                // leading zeros.
                for (int i = 800; (i <= 880); i++) {
                    if (!Dict_Gesellschafterkonten.ContainsKey(i.ToString())) {
                        this.Dict_Gesellschafterkonten.Add(i.ToString(), 0);
                    }
                }

                for (int i = 900; (i <= 920); i++) {
                    if (!Dict_Gesellschafterkonten.ContainsKey(i.ToString())) {
                        this.Dict_Gesellschafterkonten.Add(i.ToString(), 0);
                    }
                }

                for (int i = 1800; (i <= 1890); i++) {
                    if (!Dict_Gesellschafterkonten.ContainsKey(i.ToString())) {
                        this.Dict_Gesellschafterkonten.Add(i.ToString(), 0);
                    }
                }

                for (int i = 1900; (i <= 1990); i++) {
                    if (!Dict_Gesellschafterkonten.ContainsKey(i.ToString())) {
                        this.Dict_Gesellschafterkonten.Add(i.ToString(), 0);
                    }
                }

                if (!Dict_Gesellschafterkonten.ContainsKey("9580")) {
                    this.Dict_Gesellschafterkonten.Add("9580", 0);
                }

                if (!Dict_Gesellschafterkonten.ContainsKey("9650")) {
                    this.Dict_Gesellschafterkonten.Add("9650", 0);
                }

                if (!Dict_Gesellschafterkonten.ContainsKey("9790")) {
                    this.Dict_Gesellschafterkonten.Add("9790", 0);
                }

                if (!Dict_Gesellschafterkonten.ContainsKey("9141")) {
                    this.Dict_Gesellschafterkonten.Add("9141", 0);
                }

                if (!Dict_Gesellschafterkonten.ContainsKey("9142")) {
                    this.Dict_Gesellschafterkonten.Add("9142", 0);
                }
            }
            #endregion gesellschafter


            // Column maps for kontenplan, _bb and _kw must be filled before Kontenplan,
            // Saldenliste and Buchungen, which look up every field by its header name and skip or
            // leave defaults when a name is missing.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            // A true flag means that index.xml could not be loaded or parsed; the import then ends
            // before any data file is read.
            if (blnIndexXmlFehlerhaft) {
                return;
            }

            //Die Buchungskreisverwaltung übernimmt nur SG TORDEREL/ADDISON.
            //Dabei sollen alle Mandanten im Jahr umgeschriebenen werden.
            Buchungskreis.Buchungskreise_Neu_Ermitteln(faktoren);

            #region Verdichtung
            // Verdichtungskonten must run before Kontenplan, which reads Dict_Verdichtung, and
            // before Buchungen so the compaction accounts are already in dictSkipkonten when
            // postings are filtered.
            if (!string.IsNullOrEmpty(pathVerdichtung)) {
                Verdichtungskonten(pathVerdichtung, faktoren, kontenrahmen_Alt);
            }
            #endregion Verdichtung

            #region Kontenplan
            // With Saldenlisten enabled, Kontenplan only takes accounts listed in
            // Dict_Einzelne_Konten.
            if (!String.IsNullOrEmpty(pathKontenplan)) {
                Kontenplan(pathKontenplan, faktoren, kontenrahmen_Alt, kontenrahmen_Neu, thirdPartyProvidersImport);
            }
            #endregion Kontenplan

            #region Saldenliste
            // Saldenliste depends on Dict_Einzelne_Konten and Dict_Beschriftungen, which are
            // filled by the _kw.asc scan above and by Kontenplan, so it must run after both.
            if (!String.IsNullOrEmpty(pathSaldenliste)) {
                Saldenliste(pathSaldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            } else {
                // A missing balance file only shows this error; postings and assets are still
                // read.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            #endregion Saldenliste

            #region Buchungen
            if (!string.IsNullOrEmpty(pathBuchungen)) {
                if (faktoren.Dokumente_Aufbereiten) {
                    thirdPartyProvidersImport.Belege_Ermitteln(faktoren);
                }
                // When a posting file exists, Verdichtungskonten has already run with the same
                // path, so this call reuses its cached rows.
                Buchungen(pathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion Buchungen

            #region Anlagenbuchhaltung
            if (!string.IsNullOrEmpty(pathAnlagenbuchhaltung)) {
                // The raw lines are passed on, and each of the five asset passes parses them
                // again; they are cleared only after all passes have run.
                Anlagenbuchhaltung_Stamm(listeAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                listeAnlagenEntwicklung.Clear();
            }
            #endregion Anlagenbuchhaltung
        }

        /// <summary>
        /// Builds maps from header name to column position using the first index.xml under the
        /// import path. The chart, posting and balance maps on the import object are replaced on
        /// every call, while the asset map on this instance is only added to. It also sets
        /// blnIndexXmlFehlerhaft, which DatenEinlesen checks right after this call.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren) {
            // New maps are created on every call, so no columns from an earlier import remain when
            // this index.xml lacks a table.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            // Reset first, so a failure in an earlier run does not block this one.
            blnIndexXmlFehlerhaft = false;

            string indexXml = "index.xml";
            //Datenfelder auslesen
            List<string> FileList = new List<string>();
            FileList = Directory.EnumerateFiles(faktoren.Path_Import, indexXml.ToLower(), SearchOption.AllDirectories).ToList();

            // Without any index.xml below the import path nothing is shown and the maps stay
            // empty. Buchungen then takes no posting and Kontenplan no ledger account.
            if (FileList.Count > 0) {
                // The first index.xml found is used, even when the import folder has several of
                // them.
                DirectoryInfo pathFiles = new DirectoryInfo(FileList.First());
                if (File.Exists(Path.Combine(pathFiles.FullName))) {
                    XmlDocument xmlDoc = new XmlDocument();
                    try {
                        xmlDoc.Load(Path.Combine(pathFiles.FullName));
                        XmlNodeList m_nodelist = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode xmn in m_nodelist) {
                            // The chart table must be named exactly kontenplan.asc, ignoring case,
                            // while the other tables are found by a contained suffix such as the
                            // one in "12345_bb.asc".
                            if ((xmn.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("kontenplan.asc")) {
                                // VariableLength holds the column definitions in file order. For a
                                // table without it, the loop throws on null and the catch moves on
                                // to the next table.
                                XmlNode fields = xmn.SelectSingleNode("VariableLength");

                                #region fields
                                try {
                                    // Example: definitions named Konto-Nr, Kontenbezeichnung and
                                    // Betrag give Konto-Nr → 0, Kontenbezeichnung → 1 and Betrag →
                                    // 2.
                                    int i = 0;
                                    foreach (XmlNode field in fields.ChildNodes) {
                                        Datenfeld felder = new Datenfeld();

                                        try {
                                            felder.Feld = field.SelectSingleNode("Name").InnerText;
                                        } catch (Exception) {
                                            continue;
                                        }

                                        // Each map keeps the position of the field among the
                                        // VariableLength children; a child with no Name is skipped
                                        // and does not move the index, so later positions can be
                                        // off by one.
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(felder.Feld)) {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(felder.Feld, i);
                                        }
                                        i++;
                                    }
                                } catch (Exception) {
                                    continue;
                                }

                                #endregion fields
                            }

                            // Because of Contains, every table whose URL holds _bb.asc adds to the
                            // same map, and the first table that names a column fixes its
                            // position.
                            if ((xmn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("_bb.asc")) {
                                XmlNode fields = xmn.SelectSingleNode("VariableLength");
                                #region fields

                                try {
                                    int i = 0;
                                    foreach (XmlNode field in fields.ChildNodes) {
                                        Datenfeld felder = new Datenfeld();

                                        try {
                                            felder.Feld = field.SelectSingleNode("Name").InnerText;
                                        } catch (Exception) {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(felder.Feld)) {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(felder.Feld, i);
                                        }
                                        i++;
                                    }
                                } catch (Exception) {
                                    continue;
                                }

                                #endregion fields
                            }

                            // Saldenliste looks up the balance columns by name, for example
                            // Konto-Nr, Gegenkonto, Bchgs-ZR and Betrag.
                            if ((xmn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("_kw.asc")) {
                                XmlNode fields = xmn.SelectSingleNode("VariableLength");
                                #region fields

                                try {
                                    int i = 0;
                                    foreach (XmlNode field in fields.ChildNodes) {
                                        Datenfeld felder = new Datenfeld();

                                        try {
                                            felder.Feld = field.SelectSingleNode("Name").InnerText;
                                        } catch (Exception) {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(felder.Feld)) {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(felder.Feld, i);
                                        }
                                        i++;
                                    }
                                } catch (Exception) {
                                    continue;
                                }

                                #endregion fields
                            }

                            // Asset columns go to a map on this instance rather than on the import
                            // object.
                            if ((xmn.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("_an.asc")) {
                                XmlNode fields = xmn.SelectSingleNode("VariableLength");
                                #region fields

                                try {
                                    int i = 0;
                                    foreach (XmlNode field in fields.ChildNodes) {
                                        Datenfeld felder = new Datenfeld();

                                        try {
                                            felder.Feld = field.SelectSingleNode("Name").InnerText;
                                        } catch (Exception) {
                                            continue;
                                        }

                                        // Dict_Anlagenbuchhaltung is never cleared, so running
                                        // twice in one instance keeps the positions from the first
                                        // run.
                                        if (!this.Dict_Anlagenbuchhaltung.ContainsKey(felder.Feld)) {
                                            this.Dict_Anlagenbuchhaltung.Add(felder.Feld, i);
                                        }
                                        i++;
                                    }
                                } catch (Exception) {
                                }

                                #endregion fields
                            }
                        }
                    } catch (Exception ex) {
                        blnIndexXmlFehlerhaft = true;
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen."
                            + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                } else
                {
                    // This branch leaves the error flag false, so DatenEinlesen continues after
                    // the message.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            FileList.Clear();
        }

        /// <summary>
        /// Pairs each personal account with its compaction account from the posting rows and stores
        /// the pairs in Dict_Verdichtung for Kontenplan. Unlike Buchungen, it reads fixed column
        /// positions (3, 7, 15, 23 and 24) instead of the header map.
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt) {
            // Skip accounts are rebuilt from this file alone, so this must run before Buchungen,
            // which reads dictSkipkonten through SkipKonto_Check.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Returns the cached booking rows shared with Buchungen, so the grouping here runs
            // over the same list that Buchungen later iterates.
            List<string[]> backgrValue = GetBuchungen(path);
            // A row with fewer than 25 fields throws. The message below then ends the grouping,
            // and the pairs stored before stay in place.
            try {
                // Rows are grouped by column 15; within each group the last row whose column 7 or
                // column 3 has more digits than Alt_Skr_Laenge_Sachkonten sets the personal
                // account, and the last nonzero column 23 or 24 sets its compaction account.
                foreach (IGrouping<string, string[]> buch in from s in backgrValue
                                                             group s by s[15]) {
                    // sk starts as "0", so a group without a long enough number is never stored.
                    string sk = "0";
                    string verdMini = string.Empty;
                    foreach (string[] item in buch) {
                        bool result;
                        bool resultg;
                        long longg;
                        long longk;

                        // A non-numeric or empty value counts as 0 and so never qualifies.
                        result = long.TryParse(item[7].Replace("\"", ""), out longk);
                        resultg = long.TryParse(item[3].Replace("\"", ""), out longg);

                        if (!result) {
                            longk = 0;
                        }
                        if (!resultg) {
                            longg = 0;
                        }

                        // Digits are counted after the long conversion, so leading zeros do not
                        // count. With Alt_Skr_Laenge_Sachkonten 4, column 7 "10001" gives sk
                        // "10001", while "01200" counts as four digits and does not qualify.
                        if ((System.Convert.ToInt64(longk).ToString().Length > faktoren.Alt_Skr_Laenge_Sachkonten)) {
                            sk = longk.ToString();
                        } else if ((System.Convert.ToInt64(longg).ToString().Length > faktoren.Alt_Skr_Laenge_Sachkonten)) {
                            sk = longg.ToString();
                        }
                    }

                    foreach (string[] item in buch) {
                        bool result;
                        bool resultg;
                        long longg;
                        long longk;

                        result = long.TryParse(item[23].Replace("\"", ""), out longk);
                        resultg = long.TryParse(item[24].Replace("\"", ""), out longg);

                        if (!result) {
                            longk = 0;
                        }
                        if (!resultg) {
                            longg = 0;
                        }

                        // verdMini keeps the column text without quotes, so "0070000" is stored
                        // with its zeros, unlike sk.
                        if (System.Convert.ToInt64(longk) != 0) {
                            verdMini = item[23].Replace("\"", "").ToString();
                        } else if (System.Convert.ToInt64(longg) != 0) {
                            verdMini = item[24].Replace("\"", "").ToString();
                        }
                    }

                    // A pair is stored only when both numbers were found; the compaction account
                    // is also added to dictSkipkonten, so Buchungen later skips postings on it.
                    if ((System.Convert.ToInt64(sk) > 0) && !string.IsNullOrEmpty(verdMini) && (System.Convert.ToInt64(verdMini) != 0)) {
                        // The first group that yields a pair for an account wins; later groups
                        // with the same personal account are ignored.
                        if (!Dict_Verdichtung.ContainsKey(sk)) {
                            Dict_Verdichtung.Add(sk, verdMini);
                        }

                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(verdMini)) {
                            kontenrahmen_Alt.dictSkipkonten.Add(verdMini, 0);
                        }
                    }
                }
            } catch (Exception ex) {
               MessageBox.Show(ex.Message);
            }
        }

        #region addison

        /// <summary>
        /// Turns each chart row into a ledger account, a sub-account or a personal account of the
        /// new chart. It fills the import lists, Dict_Beschriftungen and the hint lists, then sorts
        /// the lists and removes duplicates.
        /// </summary>
        private void Kontenplan(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            // The chart file is parsed again here; its first row is the header and is skipped
            // below.
            List<string[]> background = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            // zaehler counts data rows from 1, skipped rows included, and is only passed to the
            // error dialog.
            int zaehler = 0;
            foreach (string[] item in background.Skip(1)) {
                zaehler++;
                // All three records are created for each row, but only one kind is filled.
                // sachkonto is also the object that shows the error dialog.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                try {
                    // Column 0 is read by position, while the name comes through the header map.
                    string strKKK = item[0].Replace("\"", ""); //Kontonummer ist gleich konto_Nr_Alt

                    #region bspKonto
                    // With Saldenlisten enabled, only accounts that appear in the balance file are
                    // taken over; other chart entries are dropped without notice.
                    if (!faktoren.Chk_Saldenlisten || this.Dict_Einzelne_Konten.ContainsKey(strKKK)) {
                        // Scaled account numbers below the first new debtor number are treated as
                        // ledger accounts; everything else is handled as a personal account.
                        if ((System.Convert.ToInt64((strKKK)) * faktoren.Multiplikator_Sachkonten) < faktoren.Neu_Skr_Von_Debitoren) {
                            // Example: account "4400" with Multiplikator_Sachkonten 10 gives
                            // 44000. With Neu_Skr_Von_Debitoren 100000 that is smaller, so the row
                            // becomes a ledger account.
                            sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            sachkonto.AltKonto = strKKK;

                            int i;
                            // Without a Konto-Nr column every ledger row is skipped. With it,
                            // AltKonto comes from that column, while the conversion still starts
                            // from column 0.
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Konto-Nr", out i)) {
                                sachkonto.AltKonto = item[i].Replace("\"", "");
                                sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(strKKK, faktoren.KrWechselAktiv);
                            } else {
                                continue;
                            }

                            // Without a Kontenbezeichnung column the names keep their defaults and
                            // the "*" test is not made.
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontenbezeichnung", out i)) {
                                sachkonto.KURZBEZ = item[i].Replace("\"", "");
                                // Names containing "*" are skipped entirely, not stored with a
                                // blank name.
                                if (sachkonto.KURZBEZ.Contains("*")) {
                                    continue;
                                }
                                sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                            }

                            #region Unterkonto
                            //Unterkonto
                            string[] splitN = sachkonto.KONTO.Split('.');
                            // A converted number such as "1200.5" is split into ledger account
                            // 1200 and sub-account 5; the ledger account then keeps only empty
                            // names as a placeholder.
                            if (splitN.Length > 1) {
                                sachkonto.KONTO = splitN[0].ToString();

                                // The new client number is converted to long here, so a
                                // non-numeric value sends the row to the error dialog.
                                unterkonto.UnterkontoSachkontoErmitteln(System.Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, splitN[1],
                                    sachkonto.BEZEICHNUNG, splitN[0]);
                                //Wenn Unterkonten eingelesen wurden, Sachkonten nur als Platzhalter füllen
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }
                            #endregion Unterkonto

                            #region Sachkonten
                            //Sonst versucht sich die Zahl in ein Integer zu konvertieren
                            Double XYZ;
                            // A non-numeric account number is rejected: without a chart change it
                            // is listed in the hints, with a chart change it is dropped.
                            if (double.TryParse(sachkonto.KONTO, out XYZ)) {
                                // Numbers that parse are widened by the ledger record using the
                                // factors. The KONTO value it leaves is what the sort below
                                // converts to Int64.
                                sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                            } else {

                                if (!faktoren.KrWechselAktiv) {
                                    sachkonto.Abgelehnt = true;
                                    //Hauptliste von hieraus füllen.
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                                    continue;
                                } else if (faktoren.KrWechselAktiv) {
                                    continue;
                                }
                            }

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                            // The label map keeps the first name for each old number. When a
                            // sub-account was split off, that is the emptied placeholder name.
                            if (!Dict_Beschriftungen.ContainsKey(sachkonto.AltKonto)) {
                                Dict_Beschriftungen.Add(sachkonto.AltKonto, sachkonto.KURZBEZ);
                            }

                            // A sub-account is stored only when its record type reads "UK";
                            // otherwise the unterkonto object is dropped.
                            if (unterkonto.SATZARTUKTO == "UK") {
                                thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                            }
                            #endregion Sachkonten
                        } else {
                            #region Personenkonten
                            //selbst erstellen, um Dopplungen zu vermeiden.

                            personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            personenkonto.AltKonto = strKKK;
                            // Personal accounts are converted without the ledger multiplier; only
                            // the personal multiplier below can scale them.
                            personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(strKKK, faktoren.KrWechselAktiv);
                            // Personal accounts are scaled up only when the multiplier is above 1;
                            // the result must then fall between the first debtor number and the
                            // last creditor number.
                            if (faktoren.Multiplikator_Personenkonten > 1) {
                                // Example: converted "70001" with multiplier 10 becomes "700010".
                                personenkonto.KONTO = System.Convert.ToString(System.Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }

                            if (System.Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || System.Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren) {
                                // Choosing OK in the dialog lists the account in the hints and
                                // continues; any other answer stops reading the whole chart of
                                // accounts.
                                if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK) {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                    continue;
                                } else {
                                    return;
                                }
                            }

                            int i;
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontenbezeichnung", out i)) {
                                personenkonto.KURZBEZ = item[i].Replace("\"", "");
                                personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                            }

                            string verdkont = string.Empty;
                            // The lookup uses the old number text from column 0, which must equal
                            // the key exactly: "10001" matches and "010001" does not.
                            if (Dict_Verdichtung.ContainsKey(personenkonto.AltKonto)) {
                                verdkont = Dict_Verdichtung[personenkonto.AltKonto];
                            }
                            personenkonto.VERDICHTKONTO = verdkont;
                            if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO)) {
                                // The compaction account goes through the same chart conversion
                                // before the personal record widens it.
                                personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);
                                personenkonto.VerdichtungskontoErweitern(System.Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                            }

                            if (!Dict_Beschriftungen.ContainsKey(personenkonto.AltKonto)) {
                                Dict_Beschriftungen.Add(personenkonto.AltKonto, personenkonto.KURZBEZ);
                            }

                            // Numbers above the last ledger account and below the first creditor
                            // number are debtors; all other personal accounts count as creditors.
                            if (System.Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten &&
                                System.Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) {
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                            } else {
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                            }
                            #endregion Personenkonten
                        }
                    }
                    #endregion bspKonto
                } catch (Exception ex) {
                    // OK skips only the faulty row; any other answer stops the import of the chart
                    // of accounts, leaving already collected entries unsorted and undeduplicated.
                    if (sachkonto.ErrorResult(ex, zaehler) == System.Windows.Forms.DialogResult.OK) {
                        continue;
                    }
                    return;
                }
            }
            background.Clear();

            try {
                // Sorting first and then taking the first of each KONTO group keeps the earliest
                // entry in file order for each duplicate account number.
                var listeStammSachkontenSortiert = from StammSachkonto in thirdPartyProvidersImport.ListeStammSachkonten orderby System.Convert.ToInt64(StammSachkonto.KONTO) select StammSachkonto;
                // Sorting converts KONTO to Int64, so a non-numeric number left in the list makes
                // ToList throw. The message then leaves the list unsorted and with its duplicates.
                thirdPartyProvidersImport.ListeStammSachkonten = listeStammSachkontenSortiert.ToList();

                var listeStammSachkontenNoDouble = from x in thirdPartyProvidersImport.ListeStammSachkonten group x by (x.KONTO) into y select y.First();
                thirdPartyProvidersImport.ListeStammSachkonten = listeStammSachkontenNoDouble.ToList();

                // Sub-accounts are also sorted and deduplicated by KONTO; of two sub-accounts
                // sharing a KONTO, only the first is kept.
                var listeStammUnterkontenSortiert = from StammUnterkonto in thirdPartyProvidersImport.ListeStammUnterkonten orderby System.Convert.ToInt64(StammUnterkonto.KONTO) select StammUnterkonto;
                thirdPartyProvidersImport.ListeStammUnterkonten = listeStammUnterkontenSortiert.ToList();

                var listeStammUnterkontenNoDouble = from x in thirdPartyProvidersImport.ListeStammUnterkonten group x by (x.KONTO) into y select y.First();
                thirdPartyProvidersImport.ListeStammUnterkonten = listeStammUnterkontenNoDouble.ToList();

            } catch (Exception ex) {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Sachkonten");
            }

            try {
                //Sortieren
                var listeStammDebitorenSortiert = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren orderby System.Convert.ToInt64(StammDebitoren.KONTO) select StammDebitoren;
                thirdPartyProvidersImport.ListeStammDebitoren = listeStammDebitorenSortiert.ToList();

                var listeStammKreditorenSortiert = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren orderby System.Convert.ToInt64(StammKreditoren.KONTO) select StammKreditoren;
                thirdPartyProvidersImport.ListeStammKreditoren = listeStammKreditorenSortiert.ToList();

                var listeStammDebitorenNoDouble = from x in thirdPartyProvidersImport.ListeStammDebitoren group x by (x.KONTO) into y select y.First();
                thirdPartyProvidersImport.ListeStammDebitoren = listeStammDebitorenNoDouble.ToList();

                var listeStammKreditorenNoDouble = from x in thirdPartyProvidersImport.ListeStammKreditoren group x by (x.KONTO) into y select y.First();
                thirdPartyProvidersImport.ListeStammKreditoren = listeStammKreditorenNoDouble.ToList();
            } catch (Exception ex) {
                MessageBox.Show(ex.Message, "Hinweis Sortieren Personenkonten");
            }
        }

        /// <summary>
        /// Builds one posting for each data row of the cached posting file and looks up every
        /// column by its header name. Accounts are normalised, checked against the skip list and
        /// converted. Rejected postings go to the hint list and accepted ones to ListeBuchung.
        /// </summary>
        private void Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            int zaehler = 0;
            // Skip(1) drops the header row that Verdichtungskonten grouped together with the data.
            foreach (string[] item in GetBuchungen(path).Skip(1)) {
                // zaehler rises for every row, skipped ones included, so the number in an error
                // dialog is the row's position among the data rows.
                zaehler++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                
                try {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int i;
                    // Without a Konto-Nr column no posting is taken at all.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto-Nr", out i)) {
                        buchung.AltKonto = item[i].Replace("\"", "");

                        // An account number of 0 is replaced by the new clearing account; a
                        // non-numeric value throws and goes to the row error dialog.
                        if (System.Convert.ToInt64(buchung.AltKonto) == 0) {
                            buchung.AltKonto = System.Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                        }

                        double XYZ;
                        // Parsing and printing as double normalises the text, for example
                        // "0001200" becomes "1200", so it matches the keys in the skip and label
                        // dictionaries.
                        if (double.TryParse(buchung.AltKonto, out XYZ)) {
                            buchung.AltKonto = XYZ.ToString();
                        }

                        // Numeric accounts are checked in their Int64 form; only a non-numeric
                        // text is checked as it stands.
                        bool ism = false;
                        if (Double.TryParse(buchung.AltKonto, out XYZ)) {
                            ism = kontenrahmen_Alt.SkipKonto_Check(System.Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else {
                            ism = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Postings on compaction accounts and other skip accounts are dropped
                        // without a hint.
                        if (ism) {
                            continue;
                        }

                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt) {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    } else {
                        continue;
                    }

                    // Without a Gegenkonto column the contra account keeps its default and the
                    // posting is still taken.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out i)) {
                        // The contra account is normalised the same way before conversion, so
                        // "0008400" becomes "8400".
                        buchung.AltGegenkonto = item[i].Replace("\"", "");
                        double ZYX;
                        if (Double.TryParse(buchung.AltGegenkonto, out ZYX)) {
                            buchung.AltGegenkonto = ZYX.ToString();
                        }

                        // A rejected contra account is stored in the hints with its values copied
                        // into the account fields, so the hint list shows the account that failed.
                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt) {
                            buchung.AltKonto = buchung.AltGegenkonto;
                            buchung.KONTO = buchung.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }

                    // Example with the table "" → 0 and "s" → 1: Sbbkz "s" gives BUCHUNGSKREIS 1,
                    // while an empty Sbbkz gives 0 directly without using the table.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sbbkz", out i)) {
                        if (!String.IsNullOrEmpty(item[i].Replace("\"", ""))) {
                            String BuchungskreisAlt = item[i].Replace("\"", "");
                            // A booking circle missing from the redirect table keeps the default
                            // of the Buchung object; the table is filled only for the "addison"
                            // preparation type.
                            if (Buchungskreis.Dict_Buchungskreise_Umleitung.ContainsKey((BuchungskreisAlt))) {
                                buchung.BUCHUNGSKREIS = (Buchungskreis.Dict_Buchungskreise_Umleitung[BuchungskreisAlt]);
                            }
                        } else {
                            buchung.BUCHUNGSKREIS = 0;
                        }
                    }

                    // The partner number goes to the account side when that old account is a
                    // partner account, otherwise to the contra side when that one is; if neither
                    // is, it is not stored. Outside chart 3 the partner map is empty, so it is
                    // never stored.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GesNr", out i)) {
                        String Gesell = item[i].Replace("\"", "");
                        if (!String.IsNullOrEmpty(Gesell)) {
                            //Gesellschafter
                            if (Dict_Gesellschafterkonten.ContainsKey(buchung.AltKonto)) {
                                buchung.UKONTO_KONTO = Gesell;
                            } else if (Dict_Gesellschafterkonten.ContainsKey(buchung.AltGegenkonto)) {
                                buchung.UKONTO_GKONTO = Gesell;
                            }
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BchgNr", out i)) {
                        buchung.Buchungssatznummer = item[i].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Bchgs-ZR", out i)) {
                        // Characters 4 and 5 of the period field give the fiscal month; "202103"
                        // gives month 3, from which the booking date is built.
                        buchung.WjMonat = System.Convert.ToInt32(item[i].Replace("\"", "").Substring(4, 2));
                        // BuchungsMonat turns the fiscal month into a date. Its short date text is
                        // parsed back with the current culture to get the calendar month and year.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(System.Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Bg-Datum", out i)) {
                        // The document date is read as DDMMYYYY, so "15032021" becomes
                        // "15.03.2021".
                        string tag = item[i].Replace("\"", "").Substring(0, 2);
                        string monat = item[i].Replace("\"", "").Substring(2, 2);
                        string jahr = item[i].Replace("\"", "").Substring(4, 4);

                        buchung.BELEGDATUM = tag + "." + monat + "." + jahr;
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(System.Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Beleg-Nr", out i)) {
                        buchung.BELEGNR = item[i].Replace("\"", "");
                    }

                    // The cost centre keeps its raw value unless the old chart maps it. The contra
                    // side always gets the same value as the account side.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KSt-Nr", out i)) {
                        buchung.KOST1 = item[i].Replace("\"", "");
                        buchung.GKOST1 = buchung.KOST1;

                        if (kontenrahmen_Alt.Dict_Kost1.ContainsKey(buchung.KOST1)) {
                            buchung.KOST1 = kontenrahmen_Alt.Dict_Kost1[buchung.KOST1];
                            buchung.GKOST1 = buchung.KOST1;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTR-Nr", out i)) {
                        // Cost objects follow the same rule, using Dict_Kost2.
                        buchung.KOST2 = item[i].Replace("\"", "");
                        buchung.GKOST2 = buchung.KOST2;
                        if (kontenrahmen_Alt.Dict_Kost2.ContainsKey(buchung.KOST2)) {
                            buchung.KOST2 = kontenrahmen_Alt.Dict_Kost2[buchung.KOST2];
                            buchung.GKOST2 = buchung.KOST2;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out i)) {
                        // Semicolons in the text become dashes, so "Rent; May" becomes "Rent-
                        // May".
                        buchung.BUCHUNGSTEXT = item[i].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("USt-IDNr", out i)) {
                        buchung.BUCH_USTID = item[i].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out i)) {
                        // The amount is parsed with the current culture, unlike in the asset
                        // passes, which pass en-US.
                        buchung.BETRAG = System.Convert.ToDouble(item[i].Replace("\"", ""));
                        // Zero amounts are dropped and fields after this point are not read.
                        if (buchung.BETRAG == 0) {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SoFkt", out i)) {
                        // Example: amount 150 with SoFkt "3" becomes -150; any other value keeps
                        // the sign.
                        buchung.BetragVorzeichen = item[i].Replace("\"", "");
                        // SoFkt values "2" and "3" reverse the sign of the amount.
                        if (buchung.BetragVorzeichen == "2" | buchung.BetragVorzeichen == "3") {
                            buchung.BETRAG = buchung.BETRAG * -1;
                        }
                    }

                    // Links are taken only when documents are prepared, and every storage mode
                    // stores the raw document name. In the file system mode the link is set only
                    // for the two targets named below; with no mode active, no link is set.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungsbeleg-Name", out i) && faktoren.Dokumente_Aufbereiten) {
                        buchung.SuchstringBelegLink = item[i].Replace("\"", "");
                        if (!String.IsNullOrEmpty(buchung.SuchstringBelegLink)) {

                            if (faktoren.Dokumente_Filesystem == 1) {
                                if (faktoren.ZalvoVo.ToLower() == "addison") {
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                } else if (faktoren.ZalvoVo.ToLower() == "akte") {
                                    buchung.BELEGLINK = buchung.SuchstringBelegLink;
                                }
                            } else if (faktoren.Dokumente_SBA == 1) {
                                buchung.BELEGLINK = buchung.SuchstringBelegLink;
                            } else if (faktoren.Dokumente_Docuware == 1) {
                                buchung.BELEGLINK = buchung.SuchstringBelegLink;
                            }
                        }
                    }

                    //Buchungssatzart
                    if (System.Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || System.Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach) {
                        // Reached when either side is the Neu_Skr_Sv_Sach account. The next two
                        // branches do the same for the Neu_Skr_Sv_Deb and Neu_Skr_Sv_Kred
                        // accounts, and every other posting gets "4".
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    } else if (System.Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || System.Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb) {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    } else if (System.Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || System.Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred) {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    } else {
                        buchung.BUCHUNGSSL = "4";
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                } catch (Exception ex) {
                    // OK skips the faulty posting; any other answer stops reading the remaining
                    // postings.
                    if (buchung.ErrorResult(ex, zaehler) == System.Windows.Forms.DialogResult.OK) {
                        continue;
                    }
                    return;
                }
            }
        }

        /// <summary>
        /// Builds one balance record for each key in Dict_Einzelne_Konten from the balance file
        /// rows, using only months 1 and 12. It then files the record as a ledger, debtor or
        /// creditor balance and merges records that end on the same new number.
        /// </summary>
        private void Saldenliste(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            List<string[]> background = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int zaehler = 0;

            // One balance record is built per account found in the balance file, and the whole
            // file is scanned again for each account, so the work grows with accounts times rows.
            foreach (KeyValuePair<string, string> item in Dict_Einzelne_Konten) {
                Saldo saldo = new Saldo();
                saldo.AltKonto = item.Key;
                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                // Every balance gets circle 0, the new clearing account as contra account and the
                // end of the fiscal year as its date.
                saldo.BuKr = 0;
                saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                // Names come from Kontenplan, so an account missing from the chart keeps its
                // default description.
                if (Dict_Beschriftungen.ContainsKey(saldo.AltKonto)) {
                    saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.AltKonto];
                }

                string[] split = saldo.KONTO.Split('.');
                if (split.Length > 1) {
                    saldo.KONTO = split[0].ToString();
                }
                // The number is cut at "." before widening, so sub-account suffixes never become
                // part of a balance account number.
                saldo.NEU_KontoNummernErweiternKonto(System.Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);

                foreach (string[] item2 in background.Skip(1)) {
                    try {
                        int i;
                        string strKKK = string.Empty;
                        string strVaa = string.Empty;
                        string strMM = string.Empty;
                        double betrag = 0;

                        // Values whose column is missing stay empty or 0. An empty account text
                        // makes the Int64 comparison below throw into the row error dialog.
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Konto-Nr", out i)) {
                            strKKK = item2[i].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Gegenkonto", out i)) {
                            strVaa = item2[i].Replace("\"", "");
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Bchgs-ZR", out i)) {
                            // Characters 4 and 5 of the period field give the month; only months 1
                            // and 12 are taken, other months do not change the balance.
                            var y = item2[i].Replace("\"", "").Substring(0, 4);
                            strMM = item2[i].Replace("\"", "").Substring(4, 2);
                        }
                        if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Betrag", out i)) {
                            betrag = System.Convert.ToDouble(item2[i].Replace("\"", ""));
                        }

                        // Accounts are compared as numbers, so a file row "001200" matches the key
                        // "1200".
                        if (System.Convert.ToInt64(saldo.AltKonto) == System.Convert.ToInt64(strKKK)) {
                            //Konto
                            if (System.Convert.ToInt32(strMM) == 1) {
                                // Example: a month 01 row with amount 300 and a contra account
                                // other than Neu_Skr_Sv_Sach adds 300 to Soll01.
                                if (betrag > 0) {
                                    // When the contra account of a row is Neu_Skr_Sv_Sach, the
                                    // opening value is assigned instead of added, so the last such
                                    // row in the file sets it.
                                    if (System.Convert.ToInt64(strVaa) == faktoren.Neu_Skr_Sv_Sach) {
                                        saldo.EbSoll = betrag;
                                    } else {
                                        saldo.Soll01 += betrag;
                                    }
                                } else {
                                    if (System.Convert.ToInt64(strVaa) == faktoren.Neu_Skr_Sv_Sach) {
                                        // Negative amounts are stored as positive credit values;
                                        // for example -250.00 becomes Haben01 250.00.
                                        saldo.EbHaben = betrag * -1;
                                    } else {
                                        saldo.Haben01 += betrag * -1;
                                    }
                                }
                            } else if (System.Convert.ToInt32(strMM) == 12) {
                                // Month 12 mirrors month 1, using Soll12 and Haben12.
                                if (betrag > 0) {
                                    if (System.Convert.ToInt64(strVaa) == faktoren.Neu_Skr_Sv_Sach) {
                                        saldo.EbSoll = betrag;
                                    } else {
                                        saldo.Soll12 += betrag;
                                    }
                                } else {
                                    if (System.Convert.ToInt64(strVaa) == faktoren.Neu_Skr_Sv_Sach) {
                                        saldo.EbHaben = betrag * -1;
                                    } else {
                                        saldo.Haben12 += betrag * -1;
                                    }
                                }
                            }
                        }
                    } catch (Exception ex) {
                        if (saldo.ErrorResult(ex, zaehler) == System.Windows.Forms.DialogResult.OK) {
                            continue;
                        }
                        // Any other answer ends the whole balance reading, including the remaining
                        // accounts, and the current record is not added.
                        return;
                    }
                }

                #region Vorbereitung
                // Example: EbSoll 1000, EbHaben 0, Soll01 200, Haben12 50 gives EbSaldo 1000,
                // JahrBewegung 150 and EndSaldo 1150, each rounded to cents.
                saldo.EbSaldo = System.Math.Round(saldo.EbSoll - saldo.EbHaben, 2);
                saldo.JvkzSoll = System.Math.Round(saldo.Soll01 + saldo.Soll12, 2);
                saldo.JvkZHaben = System.Math.Round(saldo.Haben01 + saldo.Haben12, 2);
                saldo.JahrBewegung = System.Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                saldo.EndSaldo = System.Math.Round((saldo.EbSaldo + saldo.JvkzSoll) - saldo.JvkZHaben, 2);
                #endregion

                #region Abgleich
                // Numbers below the first debtor number are ledger accounts, from there up to the
                // first creditor number debtors, everything else creditors.
                if (System.Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren) {
                    // This split uses only Neu_Skr_Von_Debitoren and Neu_Skr_Von_Kreditoren, while
                    // Kontenplan files debtors by Neu_Skr_Bis_Sachkonten.
                    saldo.TypKonto = "S";
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO)) {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                        // Map and list are updated together, so after merges the map total equals
                        // the EndSaldo of the list entry.
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                    } else {
                        // Several old accounts can map to the same new number; their values are
                        // added to the entry already stored instead of adding a second one.
                        double vorhanden = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                        // Example: old 1200 with EndSaldo 100 and old 1210 with -40 both convert
                        // to 1200 and leave one list entry and one map value of 60.
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = vorhanden + saldo.EndSaldo;
                        Saldo list = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                        if (list != null) {
                            list.EbSoll += saldo.EbSoll;
                            list.EbHaben += saldo.EbHaben;
                            list.EbSaldo += saldo.EbSaldo;
                            list.JvkzSoll += saldo.JvkzSoll;
                            list.JvkZHaben += saldo.JvkZHaben;
                            list.EndSaldo += saldo.EndSaldo;

                            list.Soll01 += saldo.Soll01;
                            // All fourteen month columns are merged, although this method fills
                            // only months 1 and 12.
                            list.Soll02 += saldo.Soll02;
                            list.Soll03 += saldo.Soll03;
                            list.Soll04 += saldo.Soll04;
                            list.Soll05 += saldo.Soll05;
                            list.Soll06 += saldo.Soll06;
                            list.Soll07 += saldo.Soll07;
                            list.Soll08 += saldo.Soll08;
                            list.Soll09 += saldo.Soll09;
                            list.Soll10 += saldo.Soll10;
                            list.Soll11 += saldo.Soll11;
                            list.Soll12 += saldo.Soll12;
                            list.Soll13 += saldo.Soll13;
                            list.Soll14 += saldo.Soll14;

                            list.Haben01 += saldo.Haben01;
                            list.Haben02 += saldo.Haben02;
                            list.Haben03 += saldo.Haben03;
                            list.Haben04 += saldo.Haben04;
                            list.Haben05 += saldo.Haben05;
                            list.Haben06 += saldo.Haben06;
                            list.Haben07 += saldo.Haben07;
                            list.Haben08 += saldo.Haben08;
                            list.Haben09 += saldo.Haben09;
                            list.Haben10 += saldo.Haben10;
                            list.Haben11 += saldo.Haben11;
                            list.Haben12 += saldo.Haben12;
                            list.Haben13 += saldo.Haben13;
                            list.Haben14 += saldo.Haben14;
                        }
                    }
                } else if (System.Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && System.Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren) {
                    // Debtors run from Neu_Skr_Von_Debitoren inclusive to Neu_Skr_Von_Kreditoren
                    // exclusive; merging works as for ledger accounts.
                    saldo.TypKonto = "D";
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO)) {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                    } else {
                        double vorhanden = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = vorhanden + saldo.EndSaldo;
                        Saldo list = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                        if (list != null) {
                            list.EbSoll += saldo.EbSoll;
                            list.EbHaben += saldo.EbHaben;
                            list.EbSaldo += saldo.EbSaldo;
                            list.JvkzSoll += saldo.JvkzSoll;
                            list.JvkZHaben += saldo.JvkZHaben;
                            list.EndSaldo += saldo.EndSaldo;

                            list.Soll01 += saldo.Soll01;
                            list.Soll02 += saldo.Soll02;
                            list.Soll03 += saldo.Soll03;
                            list.Soll04 += saldo.Soll04;
                            list.Soll05 += saldo.Soll05;
                            list.Soll06 += saldo.Soll06;
                            list.Soll07 += saldo.Soll07;
                            list.Soll08 += saldo.Soll08;
                            list.Soll09 += saldo.Soll09;
                            list.Soll10 += saldo.Soll10;
                            list.Soll11 += saldo.Soll11;
                            list.Soll12 += saldo.Soll12;
                            list.Soll13 += saldo.Soll13;
                            list.Soll14 += saldo.Soll14;

                            list.Haben01 += saldo.Haben01;
                            list.Haben02 += saldo.Haben02;
                            list.Haben03 += saldo.Haben03;
                            list.Haben04 += saldo.Haben04;
                            list.Haben05 += saldo.Haben05;
                            list.Haben06 += saldo.Haben06;
                            list.Haben07 += saldo.Haben07;
                            list.Haben08 += saldo.Haben08;
                            list.Haben09 += saldo.Haben09;
                            list.Haben10 += saldo.Haben10;
                            list.Haben11 += saldo.Haben11;
                            list.Haben12 += saldo.Haben12;
                            list.Haben13 += saldo.Haben13;
                            list.Haben14 += saldo.Haben14;
                        }
                    }
                } else {
                    // Every number from Neu_Skr_Von_Kreditoren upward, with no upper limit, is
                    // filed as a creditor balance.
                    saldo.TypKonto = "K";
                    if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO)) {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                    } else {
                        double vorhanden = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                        thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = vorhanden + saldo.EndSaldo;
                        Saldo list = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                        if (list != null) {
                            list.EbSoll += saldo.EbSoll;
                            list.EbHaben += saldo.EbHaben;
                            list.EbSaldo += saldo.EbSaldo;
                            list.JvkzSoll += saldo.JvkzSoll;
                            list.JvkZHaben += saldo.JvkZHaben;
                            list.EndSaldo += saldo.EndSaldo;

                            list.Soll01 += saldo.Soll01;
                            list.Soll02 += saldo.Soll02;
                            list.Soll03 += saldo.Soll03;
                            list.Soll04 += saldo.Soll04;
                            list.Soll05 += saldo.Soll05;
                            list.Soll06 += saldo.Soll06;
                            list.Soll07 += saldo.Soll07;
                            list.Soll08 += saldo.Soll08;
                            list.Soll09 += saldo.Soll09;
                            list.Soll10 += saldo.Soll10;
                            list.Soll11 += saldo.Soll11;
                            list.Soll12 += saldo.Soll12;
                            list.Soll13 += saldo.Soll13;
                            list.Soll14 += saldo.Soll14;

                            list.Haben01 += saldo.Haben01;
                            list.Haben02 += saldo.Haben02;
                            list.Haben03 += saldo.Haben03;
                            list.Haben04 += saldo.Haben04;
                            list.Haben05 += saldo.Haben05;
                            list.Haben06 += saldo.Haben06;
                            list.Haben07 += saldo.Haben07;
                            list.Haben08 += saldo.Haben08;
                            list.Haben09 += saldo.Haben09;
                            list.Haben10 += saldo.Haben10;
                            list.Haben11 += saldo.Haben11;
                            list.Haben12 += saldo.Haben12;
                            list.Haben13 += saldo.Haben13;
                            list.Haben14 += saldo.Haben14;
                        }
                    }
                }
                #endregion
            }
        }

        /// <summary>
        /// Builds asset master, development and opening movement records from each data line of the
        /// asset file, reading columns by fixed position with en-US numbers. It then runs the
        /// depreciation, acquisition, disposal and sum passes over the same lines.
        /// </summary>
        private void Anlagenbuchhaltung_Stamm(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            StringReader sr;
            // en-US numbers use "." as the decimal point, so "1234.56" reads as 1234.56 whatever
            // the machine culture is.
            System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Starts at 1 to skip the header line. With only a header no record is built, but the
            // follow-up passes still run.
            for (int i = 1; (i < listeOriginalAnlagenEntwicklung.Count); i++) {
                string[] fields;
                Wirtschaftsgut wrtgter = new Wirtschaftsgut();
                Inventarentwicklung entw = new Inventarentwicklung();
                InventarBewegung bew = new InventarBewegung();

                try {
                    // If quoted parsing fails, the line is parsed again without quote handling; a
                    // failure there is not caught and ends the whole asset import.
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                } catch (Exception) {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try {
                    wrtgter.Buchungskreis = 0;
                    // Column 0 serves as both the asset id and the inventory number, column 1 is
                    // the name and column 2 the ledger account.
                    wrtgter.WgId = fields[0].Replace("\"", "");
                    wrtgter.Inventarnummer = fields[0].Replace("\"", "");
                    wrtgter.InventarBezeichnung = fields[1].Replace("\"", "");

                    // The account number is read as whole digits, converted to the new chart and
                    // cut at ".", then widened by the asset record.
                    long x = System.Convert.ToInt64(fields[2].Replace("\"", ""));
                    string[] split = kontenrahmen_Alt.Konverter_Konto_Kontenplan(System.Convert.ToString(x), faktoren.KrWechselAktiv).Split('.');
                    wrtgter.FibuKonto = System.Convert.ToInt64(split[0]);
                    if (split.Length > 1) {
                        wrtgter.FibuKonto = System.Convert.ToInt64(split[0]);
                    }

                    wrtgter.NEU_KontoNummernErweiternKonto(System.Convert.ToInt64(wrtgter.FibuKonto), faktoren);

                    // Only the first six characters are used. Wj_Ende must be a dd.MM.yyyy text,
                    // because its characters 8 and 9 give the two-digit year compared below, so
                    // "31.12.2021" gives "21".
                    string tag = fields[3].Replace("\"", "").Substring(0, 2);
                    string monat = fields[3].Replace("\"", "").Substring(2, 2);
                    string jahr = fields[3].Replace("\"", "").Substring(4, 2);
                    // The two-digit year is placed in the 1900s when it is above the year of the
                    // fiscal year end, otherwise in the 2000s. With fiscal year end 2021:
                    // "15039805" becomes 15.03.1998, and "15030805" becomes 15.03.2008.
                    if (System.Convert.ToInt64(jahr) > System.Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2))) {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "19" + jahr;
                    } else {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "20" + jahr;
                    }

                    // Column 6 is stored as the value at the start of the year and column 16 as
                    // the value at the end; columns 7 and 8 hold the acquisitions and disposals
                    // read next.
                    wrtgter.AKHKBeginnWj = System.Convert.ToDouble(fields[6].Replace("\"", ""), provider);
                    double AKHKZugang = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider);
                    double AKHKAbgang = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider);
                    double AKHKValue = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    double AfaValue = System.Convert.ToDouble(fields[15].Replace("\"", ""), provider);
                    wrtgter.AKHKEndeWj = System.Convert.ToDouble(fields[16].Replace("\"", ""), provider);

                    double Gesamtafaendewj = System.Convert.ToDouble(fields[11].Replace("\"", ""), provider);
                    wrtgter.NAfaWjEnd = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider);
                    // Depreciation before the year equals total depreciation at year end (column
                    // 12) minus depreciation of the year (column 11); for example 5000 - 1200
                    // gives 3800.
                    wrtgter.NAfaVj = System.Math.Round(wrtgter.NAfaWjEnd - Gesamtafaendewj, 2);

                    // Example: "L" becomes "1", "K" and "X" become "81", "D" becomes "2" and "G"
                    // becomes "4"; any other text passes through unchanged.
                    wrtgter.Afa_Art = fields[17].Replace("\"", "");

                    // Letters are replaced in this order on the whole string, so the "1" and "81"
                    // written earlier are not changed by the later steps.
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("L", "1");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("K", "81");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("X", "81");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("D", "2");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("G", "4");

                    // Column 19 is stored as the useful life in months, and also as total and
                    // remaining life in the development record.
                    wrtgter.NutzungsdauerMonate = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    // Residual value 1.0, the start value from column 5 and the four "1" flags are
                    // set the same way for every asset.
                    wrtgter.Restwert = 1.0;
                    wrtgter.StWertWjBeg = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    wrtgter.UebDegLin = "1";
                    wrtgter.WirkGlAfaBetrag = "1";
                    wrtgter.Rundung = "1";
                    wrtgter.UstObjekt = "1";

                    //Inventarentwicklung
                    entw.Buchungskreis = 0;
                    // The development record copies identity, account and dates from the master
                    // record and takes its amounts directly from the columns.
                    entw.Inventarnummer = wrtgter.Inventarnummer;
                    entw.Bezeichnung = wrtgter.InventarBezeichnung;
                    entw.FibuKonto = wrtgter.FibuKonto;
                    entw.GesNd = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    entw.GesRestNd = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    entw.Akhk_Datum = wrtgter.AKHKDatum;
                    entw.Akhk_BeginnWj = wrtgter.AKHKBeginnWj;
                    entw.Akhk_Zugang = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider);
                    entw.Akhk_Abgang = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider);
                    entw.Akhk_EndeWj = System.Convert.ToDouble(fields[16].Replace("\"", ""), provider);
                    // Column 9 feeds the positive transfer and column 10 the write-up.
                    entw.Akhk_UmbuchungPlus = System.Convert.ToDouble(fields[9].Replace("\"", ""), provider);
                    entw.Afa_Art = wrtgter.Afa_Art;
                    entw.Afa_BeginnWj = wrtgter.NAfaVj;
                    entw.Afa_Zugang = System.Convert.ToDouble(fields[11].Replace("\"", ""), provider);
                    entw.Afa_EndeWj = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider);
                    entw.Buchwert_BeginnWj = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    entw.Buchwert_Zuschreibung = System.Convert.ToDouble(fields[10].Replace("\"", ""), provider);
                    entw.Buchwert_Zugang = entw.Akhk_Zugang;
                    entw.Buchwert_Afa = entw.Afa_Zugang;
                    // The book value at year end comes from column 15; the check against 1 below
                    // also reads this value.
                    entw.Buchwert_EndeWj = System.Convert.ToDouble(fields[15].Replace("\"", ""), provider);
                    entw.UstObjekt = "1";

                    // An asset with an acquisition in the year and a book value of exactly 1 at
                    // year end is set to method 4; this only changes the asset record, because
                    // entw has already copied the old value.
                    if (AKHKZugang > 0 && entw.Buchwert_EndeWj == 1) {
                        wrtgter.Afa_Art = "4";
                    }


                    // Master and development records are added as a pair for each line that
                    // reaches this point.
                    thirdPartyProvidersImport.ListeInventarstamm.Add(wrtgter);
                    thirdPartyProvidersImport.ListeInventarEntwicklung.Add(entw);

                    // The opening entry is dated at the start of the fiscal year and carries the
                    // start value, the value at the start of the year and the total depreciation
                    // from column 12.
                    bew.Buchungskreis = 0;
                    bew.WgId = wrtgter.Inventarnummer;
                    bew.BewegKey = "1";
                    bew.BewegDatum = faktoren.Wj_Beginn;
                    bew.BewegArtNr = "100";
                    bew.BewegArtText = "\"Vortrag\"";
                    bew.IntNrBeweg = "1";
                    bew.KzIntExt = "i";
                    bew.StWert = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider).ToString();
                    bew.AhkBetrag = wrtgter.AKHKBeginnWj.ToString();
                    bew.NAfa = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider); //AFA GESAMT ENDE
                    //Nur AHK-Beginn ungleich 0
                    if (System.Convert.ToDouble(bew.AhkBetrag) != 0) {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bew);
                    }
                } catch (Exception ex) {
                    // A failing line shows the message and the loop goes on. Records added for
                    // that line before the failure stay in the lists.
                    MessageBox.Show(ex.Message);
                }
            }

            //AfA und AHK Zugänge
            Anlagenbuchhaltung_Bewegung(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            // Each pass parses every line again and appends its own kind of movement.
            // ListeInventarBewegung therefore holds the entries of one pass for all assets before
            // those of the next pass, not grouped by asset.
            Anlagenbuchhaltung_Zugang(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            Anlagenbuchhaltung_Abgang(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

            Anlagenbuchhaltung_Bewegung_Summe(listeOriginalAnlagenEntwicklung, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
        }
        //Torderel kann ohne Bewegungen keine Anlagenstammdaten anlegen
        private void Anlagenbuchhaltung_Bewegung(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            StringReader sr;
            System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Builds one depreciation movement per data line, dated at the end of the fiscal year.
            // The asset and development records built along the way serve only as sources and are
            // not added to any list.
            for (int i = 1; (i < listeOriginalAnlagenEntwicklung.Count); i++) {
                string[] fields;
                Wirtschaftsgut wrtgter = new Wirtschaftsgut();
                Inventarentwicklung entw = new Inventarentwicklung();
                InventarBewegung bew = new InventarBewegung();
                try {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                } catch (Exception) {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try {
                    wrtgter.Buchungskreis = 0;
                    wrtgter.WgId = fields[0].Replace("\"", "");
                    wrtgter.Inventarnummer = fields[0].Replace("\"", "");
                    wrtgter.InventarBezeichnung = fields[1].Replace("\"", "");

                    long x = System.Convert.ToInt64(fields[2].Replace("\"", ""));

                    // The converted number is cut at its first "." before the Int64 conversion, as
                    // in the master pass.
                    wrtgter.FibuKonto = System.Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(System.Convert.ToString(x), faktoren.KrWechselAktiv).Split('.')[0]);
                    string[] split = wrtgter.FibuKonto.ToString().Split('.');
                    if (split.Length > 1) {
                        wrtgter.FibuKonto = System.Convert.ToInt64(split[0]);
                    }

                    wrtgter.NEU_KontoNummernErweiternKonto(System.Convert.ToInt64(wrtgter.FibuKonto), faktoren);

                    string tag = fields[3].Replace("\"", "").Substring(0, 2);
                    string monat = fields[3].Replace("\"", "").Substring(2, 2);
                    string jahr = fields[3].Replace("\"", "").Substring(4, 2);

                    // Same two-digit year rule as in the master pass.
                    if (System.Convert.ToInt64(jahr) > System.Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2))) {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "19" + jahr;
                    } else {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "20" + jahr;
                    }

                    wrtgter.AKHKBeginnWj = System.Convert.ToDouble(fields[6].Replace("\"", ""), provider);
                    double AKHKZugang = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider);
                    double AKHKAbgang = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider);
                    double AKHKValue = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    double AfaValue = System.Convert.ToDouble(fields[15].Replace("\"", ""), provider);
                    wrtgter.AKHKEndeWj = System.Convert.ToDouble(fields[16].Replace("\"", ""), provider);
                    double Gesamtafaendewj = System.Convert.ToDouble(fields[11].Replace("\"", ""), provider);

                    wrtgter.NAfaWjEnd = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider);
                    wrtgter.NAfaVj = System.Math.Round(wrtgter.NAfaWjEnd - Gesamtafaendewj, 2);
                    wrtgter.Afa_Art = fields[17].Replace("\"", "");

                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("L", "1");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("K", "81");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("X", "81");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("D", "2");
                    wrtgter.Afa_Art = wrtgter.Afa_Art.Replace("G", "4");

                    wrtgter.NutzungsdauerMonate = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    wrtgter.Restwert = 1.0;
                    wrtgter.StWertWjBeg = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    wrtgter.UebDegLin = "1";
                    wrtgter.WirkGlAfaBetrag = "1";
                    wrtgter.Rundung = "1";
                    wrtgter.UstObjekt = "1";

                    //Inventarentwicklung
                    entw.Buchungskreis = 0;
                    entw.Inventarnummer = wrtgter.Inventarnummer;
                    entw.Bezeichnung = wrtgter.InventarBezeichnung;
                    entw.FibuKonto = wrtgter.FibuKonto;
                    entw.GesNd = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    entw.GesRestNd = System.Convert.ToInt32(fields[19].Replace("\"", ""));
                    entw.Akhk_Datum = wrtgter.AKHKDatum;
                    entw.Akhk_BeginnWj = wrtgter.AKHKBeginnWj;
                    entw.Akhk_Zugang = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider);
                    entw.Akhk_Abgang = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider);
                    entw.Akhk_EndeWj = System.Convert.ToDouble(fields[16].Replace("\"", ""), provider);
                    entw.Akhk_UmbuchungPlus = System.Convert.ToDouble(fields[9].Replace("\"", ""), provider);
                    entw.Afa_Art = wrtgter.Afa_Art;
                    entw.Afa_BeginnWj = wrtgter.NAfaVj;
                    entw.Afa_Zugang = System.Convert.ToDouble(fields[11].Replace("\"", ""), provider);
                    entw.Afa_EndeWj = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider);
                    entw.Buchwert_BeginnWj = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    entw.Buchwert_Zuschreibung = System.Convert.ToDouble(fields[10].Replace("\"", ""), provider);
                    entw.Buchwert_Zugang = entw.Akhk_Zugang;
                    entw.Buchwert_Afa = entw.Afa_Zugang;
                    entw.Buchwert_EndeWj = System.Convert.ToDouble(fields[15].Replace("\"", ""), provider);
                    entw.UstObjekt = "1";

                    if (AKHKZugang > 0 && entw.Buchwert_EndeWj == 1) {
                        wrtgter.Afa_Art = "4";
                    }

                    bew.NAfa = wrtgter.NAfaWjEnd;
                    // The base is the value at the start of the year, and the base for the
                    // remaining life is the full useful life from column 19.
                    bew.Bmgl = wrtgter.AKHKBeginnWj.ToString();
                    bew.BmglRestNd = wrtgter.NutzungsdauerMonate.ToString();
                    bew.Buchungskreis = 0;
                    // The movement is linked to the asset by WgId, the inventory number from
                    // column 0.
                    bew.WgId = wrtgter.WgId;
                    bew.BewegKey = "1";
                    bew.BewegDatum = faktoren.Wj_Ende;
                    bew.BewegArtNr = "7000";
                    bew.BewegArtText = "\"Normal-Afa\"";
                    bew.IntNrBeweg = "1";
                    bew.KzIntExt = "i";
                    bew.StWert = String.Empty;
                    bew.AhkBetrag = String.Empty;
                    // This overwrites the NAfa set above, so the entry carries the depreciation of
                    // the year from column 11.
                    bew.NAfa = entw.Afa_Zugang; //AFA GESAMT ENDE
                    // Added for every line that parses, with no filter on the amount, unlike the
                    // opening entry.
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(bew);
                } catch (Exception ex) {
                    MessageBox.Show(ex.Message, "ANL Bewegung");
                }
            }
        }

        //AHK Zugänge
        private void Anlagenbuchhaltung_Zugang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            StringReader sr;
            System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Every line is parsed, but an entry is stored only under the condition below;
            // faktoren.Anzahl_Inventar_Zugang counts the entries that were stored.
            for (int i = 1; (i < listeOriginalAnlagenEntwicklung.Count); i++) {
                string[] fields;
                InventarBewegung bew = new InventarBewegung();
                try {

                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                } catch (Exception) {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try {
                    //Bewegungen
                    bew.Buchungskreis = 0;
                    bew.WgId = fields[0].Replace("\"", "");
                    bew.BewegKey = "1";
                    bew.BewegDatum = faktoren.Wj_Beginn;
                    bew.BewegArtNr = "1300";
                    bew.BewegArtText = "\"Teilzugang\"";
                    bew.IntNrBeweg = "1";
                    bew.KzIntExt = "i";
                    bew.StWert = "0";
                    // The acquisition amount of the year is turned into text with ToString, so its
                    // decimal separator follows the current culture.
                    bew.AhkBetrag = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider).ToString();
                    bew.NAfa = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider); //GESAMT AFA GESAMT ENDE

                    long x = System.Convert.ToInt64(fields[2].Replace("\"", ""));
                    // This pass builds no master record, so it converts the account itself and
                    // widens it with the chart change flag and the ledger multiplier.
                    bew.KontoNrNeu = System.Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(System.Convert.ToString(x), faktoren.KrWechselAktiv).Split('.')[0]);
                    string[] split = bew.KontoNrNeu.ToString().Split('.');
                    if (split.Length > 1) {
                        bew.KontoNrNeu = System.Convert.ToInt64(split[0]);
                    }
                    bew.KontoNummernErweitern(faktoren.KrWechselAktiv, System.Convert.ToInt64(bew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);

                    // A partial acquisition is written only for assets with zero acquisition cost
                    // at the start of the year, meaning they were acquired within the year.
                    if (System.Convert.ToDouble(fields[6].Replace("\"", ""), provider) == 0) {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bew);
                        faktoren.Anzahl_Inventar_Zugang = faktoren.Anzahl_Inventar_Zugang + 1;
                    }
                } catch (Exception ex) {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        //AHK Abgänge
        private void Anlagenbuchhaltung_Abgang(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            StringReader sr;
            System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            // Builds a full disposal entry for each line with a nonzero disposal amount, dated at
            // the end of the fiscal year, and counts these entries in
            // faktoren.Anzahl_Inventar_Abgang.
            for (int i = 1; (i < listeOriginalAnlagenEntwicklung.Count); i++) {
                string[] fields;
                Wirtschaftsgut wrtgter = new Wirtschaftsgut();
                Inventarentwicklung entw = new Inventarentwicklung();
                InventarBewegung bew = new InventarBewegung();

                try {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                } catch (Exception) {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                try {
                    //WGT
                    wrtgter.Buchungskreis = 0;
                    wrtgter.WgId = fields[0].Replace("\"", "");
                    wrtgter.Inventarnummer = fields[0].Replace("\"", "");
                    wrtgter.InventarBezeichnung = fields[1].Replace("\"", "");
                    long xz = System.Convert.ToInt64(fields[2].Replace("\"", ""));
                    wrtgter.FibuKonto = System.Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(System.Convert.ToString(xz), faktoren.KrWechselAktiv).Split('.')[0]);
                    string[] split = wrtgter.FibuKonto.ToString().Split('.');
                    if (split.Length > 1) {
                        wrtgter.FibuKonto = System.Convert.ToInt64(split[0]);
                    }
                    wrtgter.NEU_KontoNummernErweiternKonto(System.Convert.ToInt64(wrtgter.FibuKonto), faktoren);
                    string tag = fields[3].Replace("\"", "").Substring(0, 2);
                    string monat = fields[3].Replace("\"", "").Substring(2, 2);
                    string jahr = fields[3].Replace("\"", "").Substring(4, 2);
                    // Same two-digit year rule as in the master pass.
                    if (System.Convert.ToInt64(jahr) > System.Convert.ToInt64(faktoren.Wj_Ende.Substring(8, 2))) {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "19" + jahr;
                    } else {
                        wrtgter.AKHKDatum = tag + "." + monat + "." + "20" + jahr;
                    }
                    wrtgter.AKHKBeginnWj = System.Convert.ToDouble(fields[6].Replace("\"", ""), provider);
                    double AKHKZugang = System.Convert.ToDouble(fields[7].Replace("\"", ""), provider);
                    double AKHKAbgang = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider);
                    double AKHKValue = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider);
                    double AfaValue = System.Convert.ToDouble(fields[15].Replace("\"", ""), provider);
                    wrtgter.AKHKEndeWj = System.Convert.ToDouble(fields[16].Replace("\"", ""), provider);
                    double Gesamtafaendewj = System.Convert.ToDouble(fields[11].Replace("\"", ""), provider);
                    // The disposal pass reads total depreciation from column 13, while the other
                    // passes use column 12.
                    wrtgter.NAfaWjEnd = System.Convert.ToDouble(fields[13].Replace("\"", ""), provider);
                    wrtgter.NAfaVj = System.Math.Round(wrtgter.NAfaWjEnd - Gesamtafaendewj, 2);
                    // When the difference is negative, start value plus depreciation of the year
                    // is used instead; for example 800 + 200 gives 1000.
                    if (wrtgter.NAfaVj < 0) {
                        wrtgter.NAfaVj = System.Math.Round(AKHKValue + Gesamtafaendewj, 2);
                    }
                    //Bewegungen
                    bew.Buchungskreis = 0;
                    bew.WgId = fields[0].Replace("\"", "");
                    bew.BewegKey = "1";
                    bew.BewegDatum = faktoren.Wj_Ende;
                    bew.BewegArtNr = "4100";
                    bew.BewegArtText = "\"Vollabgang\"";
                    bew.IntNrBeweg = "1";
                    bew.KzIntExt = "i";
                    bew.StWert = "0";

                    // The account is the master record's FibuKonto after
                    // NEU_KontoNummernErweiternKonto has run, and the asset name becomes the
                    // posting text.
                    bew.AhkBetrag = System.Convert.ToDouble(fields[8].Replace("\"", ""), provider).ToString();
                    bew.NAfa = System.Convert.ToDouble(fields[13].Replace("\"", ""), provider); //gesamt afa Ende
                    bew.KontoNrNeu = wrtgter.FibuKonto;
                    bew.BuchTxt = wrtgter.InventarBezeichnung;
                    // A full disposal is written only when the disposal amount is nonzero, and the
                    // amount stored is the disposal amount from column 8.
                    if (AKHKAbgang != 0) {
                        thirdPartyProvidersImport.ListeInventarBewegung.Add(bew);
                        faktoren.Anzahl_Inventar_Abgang = faktoren.Anzahl_Inventar_Abgang + 1;
                    }
                } catch (Exception ex) {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        /// <summary>
        /// Adds one sum movement per asset line with the start value, the value at the start of the
        /// year and the total depreciation, converting the account as the acquisition pass does.
        /// </summary>
        private void Anlagenbuchhaltung_Bewegung_Summe(List<string> listeOriginalAnlagenEntwicklung, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport) {
            StringReader sr;
            System.Globalization.CultureInfo provider = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");

            for (int i = 1; (i < listeOriginalAnlagenEntwicklung.Count); i++) {
                string[] fields;
                InventarBewegung bew = new InventarBewegung();

                try {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = true;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                } catch (Exception) {
                    sr = new StringReader(listeOriginalAnlagenEntwicklung[i]);
                    TextFieldParser parser = new TextFieldParser(sr);
                    parser.Delimiters = new string[] { ";" };
                    parser.TextFieldType = FieldType.Delimited;
                    parser.HasFieldsEnclosedInQuotes = false;
                    fields = parser.ReadFields();
                    parser.Dispose();
                    sr.Dispose();
                    sr = null;
                }

                // Every asset gets a sum entry dated at the start of the fiscal year, with no
                // filter on the amounts.
                try {
                    //Bewegungen
                    bew.Buchungskreis = 0;
                    bew.WgId = fields[0].Replace("\"", "");
                    bew.BewegKey = "1";
                    bew.BewegDatum = faktoren.Wj_Beginn;
                    bew.BewegArtNr = "8000";
                    bew.BewegArtText = "\"Summe\"";
                    bew.IntNrBeweg = "1";
                    bew.KzIntExt = "i";
                    // The start value and the value at the start of the year are stored as text
                    // through ToString, so their decimal separator follows the current culture.
                    bew.StWert = System.Convert.ToDouble(fields[5].Replace("\"", ""), provider).ToString();
                    bew.AhkBetrag = System.Convert.ToDouble(fields[6].Replace("\"", ""), provider).ToString();
                    bew.NAfa = System.Convert.ToDouble(fields[12].Replace("\"", ""), provider); //GESAMT AFA GESAMT ENDE
                    long z = System.Convert.ToInt64(fields[2].Replace("\"", ""));
                    bew.KontoNrNeu = System.Convert.ToInt64(kontenrahmen_Alt.Konverter_Konto_Kontenplan(System.Convert.ToString(z), faktoren.KrWechselAktiv).Split('.')[0]);
                    string[] split = bew.KontoNrNeu.ToString().Split('.');
                    if (split.Length > 1) {
                        bew.KontoNrNeu = System.Convert.ToInt64(split[0]);
                    }
                    bew.KontoNummernErweitern(faktoren.KrWechselAktiv, System.Convert.ToInt64(bew.KontoNrNeu), faktoren.Multiplikator_Sachkonten);
                    thirdPartyProvidersImport.ListeInventarBewegung.Add(bew);
                } catch (Exception ex) {
                    MessageBox.Show(ex.Message);
                }
            }
        }

        #endregion addison

        /// <summary>
        /// Maps old account number → name; Kontenplan fills it and Saldenliste reads it for balance
        /// descriptions.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();
        /// <summary>
        /// Maps old personal account → compaction account, both as number texts. Verdichtungskonten
        /// fills it, Kontenplan reads it, and nothing in this class clears it.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Old account keys from column 7 of the balance file. They decide which chart rows
        /// Kontenplan keeps when balances are enabled, and which balances Saldenliste builds.
        /// </summary>
        private Dictionary<string, string> Dict_Einzelne_Konten = new Dictionary<string, string>();

        /// <summary>
        /// Maps asset table column name → position; filled by DatenfelderErmitteln.
        /// </summary>
        private Dictionary<string, int> Dict_Anlagenbuchhaltung = new Dictionary<string, int>();

        /// <summary>
        /// Old partner account numbers as keys, all with the value 0; only the keys are looked up,
        /// in Buchungen.
        /// </summary>
        private Dictionary<string, int> Dict_Gesellschafterkonten = new Dictionary<string, int>();
        /// <summary>
        /// True when index.xml could not be loaded or parsed; DatenEinlesen then stops right after
        /// DatenfelderErmitteln.
        /// </summary>
        private bool blnIndexXmlFehlerhaft;

        public bool Automatically { get; set; } = true;

        public bool Buchungskreisverwaltung { get; set; } = true;

        /// <summary>
        /// Export files are read as Windows-1252 unless a caller sets another encoding.
        /// </summary>
        public Encoding encoding { get; set; } = System.Text.Encoding.GetEncoding(1252);
    }
}
