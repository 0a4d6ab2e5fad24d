/*
 * Converts a CSV export described by an index.xml file into the toolbox's client data, master
 * records, postings, balance lists and open items. The caller first calls CanConvert on file
 * names. It then calls MandantenstammAusWirtschaftsjahr to build one client with fiscal year,
 * ledger roles and account lengths, and later calls DatenEinlesen to read the chosen data.
 * DatenEinlesen finds files by name and lets DatenfelderErmitteln map column names to positions
 * from index.xml. It then runs the readers in a fixed order. The readers share a label map filled
 * by the master-data readers and an address map consumed by the personal-account reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Implements IThirdPartyProvider. The get-only flags in the first region are fixed answers to
    /// the calling dialog. Only Automatically, Buchungskreisverwaltung and cbx_Aufbereitung_Enabled
    /// can be changed from outside. The encoding property is passed to every CSV read in this
    /// class, including the client check, so assigning another Encoding before a call changes how
    /// all these files are decoded. The private dictionaries and the indexFehlerhaft flag further
    /// down carry state from one reader to the next.
    /// </summary>
    class Parity : IThirdPartyProvider
    {
        #region Oberfläche

        /// <summary>
        /// gibt die Aufbereitungsart an
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        /// <summary>
        /// dateierkennung problematisch also muss die vorkonvertierung manuell ausgewählt werden
        /// </summary>
        public bool Automatically { get; set; } = false;

        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Buchungen_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Debitoren_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Debitoren_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Kreditoren_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Kreditoren_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Mandant_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_OpListen_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage an- ausschalten
        /// </summary>
        public bool chk_OpListen_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Sachkonten_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_Sachkonten_Checked { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_SaldenListen_Enabled { get { return true; } }
        /// <summary>
        /// Abfrage ein- ausblenden
        /// </summary>
        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// erlaubt die Aufbreitung per Dokument
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        /// <summary>
        /// erlaubt die Aufbreitung der Personenkontennummer im Freifeld 1
        /// </summary>
        public bool FreieFelder { get { return true; } }

        /// <summary>
        /// erlaubt das Überspringen von Konten
        /// </summary>
        public bool skipKonten_Standard { get { return false; } }

        /// <summary>
        /// erlaube das Freischaltenpraefix fuer die Konvertierung
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }

        /// <summary>
        ///  gibt an ob der Schalter ersetzen aco bereit ist
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        /// <summary>
        ///  gibt an ob der Schalter voranstellen aco bereit ist
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        /// <summary>
        /// Abfrage des Schalters ersetzen anzeigen
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        /// <summary>
        /// Abfrage des Schalters voranstellen anzeigen
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

        /// <summary>
        /// gibt den Standardwert fuer das Praefix fuer Debitoren an
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }

        /// <summary>
        /// gibt den Standardwert fuer das Praefix fuer Kreditoren an
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// Abfrage der Aufbereitung ein- ausblenden
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; } = true;

        #endregion

        /// <summary>
        /// Encoding für Import (UTF8 oder ANSI)
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;
        /// <summary>
        /// gibt den Namen der Klasse zurück
        /// </summary>
        public string NameDerKlasse { get { return ToString(); } }
        
        #region  IThirdPartyProvider Member

        /// <summary>
        /// prüft den Provider
        /// </summary>
		public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            #region Dateinamen
            //Debitoren/Kreditoren
            string csvPersonenkontenFile1 = @"journalzeilen.csv";
            // Each file kind is accepted under a long and a short file name. The loop below
            // lower-cases the found name before comparing it with these constants, so the
            // constants must stay in lower case, or they could never match.
            string csvPersonenkontenFile2 = @"jzl.csv";

            //Sachkonten/Sollsaldenliste
            string csvSachkontenFile1 = @"kontensummen.csv";
            // These two names are the same ones DatenEinlesen later stores as the balance-list
            // path. A folder that passes this check can therefore feed the balance readers,
            // provided the balance-list option is checked when the data is read.
            string csvSachkontenFile2 = @"ksu.csv";
            
            //gdp
            string idxFile = @"index.xml";
            #endregion

            #region bool für Dateivorhandensein
            // The flags start false and are only ever set to true inside the loop. The order of
            // FremdanbieterInfos therefore does not matter, and a file listed twice changes
            // nothing. No flag exists for address, personal-account, collective-account or
            // open-item files, so those files are not needed for a positive answer here.
            bool filecheck1 = false;
            bool filecheck2 = false;
            bool filecheck4 = false;
            bool filecheck5 = false;
            
            //gdp
            bool idxCheck = false;
            #endregion

            // Only file names count; the folders are ignored. Both the long and the short export
            // name are accepted for each file kind.
            foreach (var file in FremdanbieterInfos)
            {
                // FileInfo is used only to split off the file name. Reading Name does not touch
                // the disk, so a path to a file that does not exist still counts. An empty or
                // malformed path string makes the FileInfo constructor throw. This method has no
                // catch, so that exception goes straight to the caller.
                FileInfo csvFI = new FileInfo(file);
                if (csvFI.Name.ToLower().Equals(csvPersonenkontenFile1))
                {
                    filecheck1 = true;
                }
                if (csvFI.Name.ToLower().Equals(csvPersonenkontenFile2))
                {
                    filecheck4 = true;
                }

                if (csvFI.Name.ToLower().Equals(csvSachkontenFile1))
                {
                    filecheck2 = true;
                }
                if (csvFI.Name.ToLower().Equals(csvSachkontenFile2))
                {
                    filecheck5 = true;
                }

                // index.xml is demanded because DatenfelderErmitteln later takes the column
                // positions for several readers from it. Without it, those readers would find no
                // columns and would skip their rows.
                if (csvFI.Name.ToLower().Equals(idxFile))
                {
                    idxCheck = true;
                }
            }

            bool result = false;
            bool resultPersonenkonten = false;
            bool resultSachkonten = false;

            // Either spelling of the journal export satisfies this half of the test. Example: a
            // list holding jzl.csv, ksu.csv and index.xml sets filecheck4, filecheck5 and
            // idxCheck. Both halves and the index check are then true, and the method answers
            // true.
            if (filecheck1 || filecheck4)
            {
                resultPersonenkonten = true;
            }
            if (filecheck2 || filecheck5)
            {
                resultSachkonten = true;
            }
            
            // A provider fits only when journal lines, account totals and index.xml are all
            // present.
            result = resultPersonenkonten & resultSachkonten & idxCheck;

            // A false answer carries no reason, so the caller cannot tell which of the three
            // required files was missing.
            return result;
        }

        /// <summary>
        /// erzeugt die Liste des PlugIns
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            // A new list is built on every call. A caller that adds to or clears the returned list
            // therefore does not affect SetControls, which calls this method again for its own
            // comparison.
            return new List<string> { "Parity Software" };
        }

        /// <summary>
        /// setzt die Controls zurück
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            // No control state is changed here, and the boolean is the method's whole effect. It
            // is true when ProviderName equals an entry of EmbeddedProvider. It is false for null,
            // for an empty string and for a name that differs only in upper or lower case.
            bool result = false;
            var Liste = this.EmbeddedProvider();
            foreach (string par in Liste)
            {
                // The match is exact and case-sensitive against the single embedded name.
                if (par == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// liest den Mandantenstamm aus den Quelldaten
        /// </summary>
		public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Analyse supplies FremdanbieterCheckManuell and ErrorResult, both called below. A new
            // instance is created on each call, so nothing from an earlier client is kept in it.
            Analyse Analyse = new Analyse();
            #region Start
            // One Mandantenstamm is filled step by step through the whole method. Each return
            // statement hands back a list with exactly one client. That client is this object, or
            // a fresh empty one when the user declines short personal accounts further down.
            List<Mandantenstamm> ListeMandanten = new List<Mandantenstamm>();
            Mandantenstamm Mandant = new Mandantenstamm();
            
            // Only manual recognition checks the directory. Automatic recognition assumes the path
            // is already right.
            if (ErkennungArt == "manuell") //Datenerkennung
            {
                // Mandant is handed in so the check can set Mandant.Result. The branch right below
                // reads that flag to choose between the error path and the reading path, so the
                // check must leave it in a defined state.
                Analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandant); //prüfen der Korrektheit des Verzeichnisses
            }
            else
            {
                // In automatic recognition the directory check is skipped and the client is marked
                // valid, so the reading branch below runs on the given path as it is.
                Mandant.Result = true;
            }
            #endregion

            #region Pfadüberprüfung
            if (!Mandant.Result)
            {
                // A failed check leaves the decision to ErrorResult. "OK" returns the client at
                // once with an empty number. Any other answer also skips the reading branch, but
                // it falls through to the stored-data merge at the end, so that client is returned
                // with whatever the check left in it.
                if (Analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandant.Mandantennummer = string.Empty;
                    ListeMandanten.Add(Mandant);
                    return ListeMandanten;
                }
            }
            #endregion
            else
            {
                #region Abfrage nach mehr als einer Datei zum Testen
                FileInfo csv;
                List<string> Pfade = new List<string>();

                // The search covers every subfolder of PathZeitraum. It runs outside any try
                // block, so a PathZeitraum that does not exist or cannot be read makes
                // EnumerateFiles throw straight to the caller. The ToLower on the literal changes
                // nothing, because the name is already lower case.
                Pfade = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv".ToLower(), SearchOption.AllDirectories).ToList();

                // More than one firmenstamm.csv means several years under the path. The client is
                // returned without a number so the caller can report it.
                if (Pfade.Count > 1)
                {
                    // NameDerKlasse returns ToString(), which this class does not override, so it
                    // yields the full type name with namespace. Split on '.' followed by Last()
                    // keeps only the bare class name. That name and the number of firmenstamm.csv
                    // files found go to Error_AnzahlJahre_Result.
                    Mandant.Error_AnzahlJahre_Result(Pfade.Count, NameDerKlasse.Split(new char[] { '.' }).Last()).ToString(); //Anzahl der Jahre stimmt nicht
                    Pfade.Clear();
                    Mandant.Mandantennummer = string.Empty;
                    Mandant.Result = false;
                    ListeMandanten.Add(Mandant);
                    return ListeMandanten;
                }
                #endregion

                #region CSV
                try
                {
                    #region Index
                    List<string> Pfade2 = new List<string>();
                    List<string> rows = new List<string>();
                    
                    // The same search runs again, this time without ToLower. After the early
                    // return above it can find at most one file. With none, the firmenstamm fields
                    // of the client stay unset, and Result keeps the value from the directory
                    // check.
                    Pfade2 = Directory.EnumerateFiles(PathZeitraum, "firmenstamm.csv" , SearchOption.AllDirectories).ToList();
                    if (Pfade2.Count > 0)
                    {
                        // csv keeps this file so its folder can become PathOriginalFibu below. The
                        // index steps later reuse the same variable and replace that folder with
                        // the folder of index.xml.
                        csv = new FileInfo(Pfade2[0]);
                        // The header line is skipped and only the first data row is used. Fields 4
                        // to 7 hold the number, tax number, name and VAT id.
                        rows = File.ReadAllLines(Pfade2[0], encoding).Skip(1).ToList();
                        string[] fields;
                        // The first attempt honours quoted fields. If that fails the row is read
                        // again with quotes treated as plain text.
                        try
                        {
                            StringReader tempread;
                            // Only the first data row is parsed. When the file holds just a
                            // header, rows is empty and rows[0] throws here. It throws again
                            // inside the catch, and that second throw lands in the outer catch,
                            // which leaves all firmenstamm fields unset.
                            var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser((tempread = new StringReader(rows[0])))
                            {
                                Delimiters = new string[] { ";" },
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = true
                            };
                            // ReadFields returns the fields of this single line. With quote
                            // handling switched on, a quote that does not close its field makes
                            // TextFieldParser raise a MalformedLineException. That exception sends
                            // the row into the plain-text fallback in the catch.
                            fields = parser.ReadFields();
                            parser.Dispose();
                            tempread.Dispose();
                            tempread = null;
                        }
                        catch (Exception ex)
                        {
                            StringReader tempread;
                            var parser = new Microsoft.VisualBasic.FileIO.TextFieldParser((tempread = new StringReader(rows[0])))
                            {
                                Delimiters = new string[] { ";" },
                                TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                                HasFieldsEnclosedInQuotes = false
                            };
                            // With quote handling switched off, quote characters stay inside the
                            // fields. The assignments below therefore strip quotes with Replace
                            // for both parsing paths alike, which also removes quotes that were
                            // part of the data.
                            fields = parser.ReadFields();
                            parser.Dispose();
                            tempread.Dispose();
                            tempread = null;
                        }
                        
                        // These positions are fixed for this file and are not taken from
                        // index.xml. A row with fewer than eight fields fails part way. Name1,
                        // Kurzbezeichnung, Mandantennummer and SteuerNummer are already set when
                        // fields[7] throws. UstID and PathOriginalFibu then stay unset, and the
                        // outer catch hides the error.
                        Mandant.Name1 = fields[6].Replace("\"", string.Empty);
                        Mandant.Kurzbezeichnung = Mandant.Name1;
                        Mandant.Mandantennummer = fields[4].Replace("\"", string.Empty);
                        Mandant.SteuerNummer = fields[5].Replace("\"", string.Empty);
                        Mandant.UstID = fields[7].Replace("\"", string.Empty);
                        Mandant.PathOriginalFibu = csv.DirectoryName;
                        Mandant.Result = true;
                    }
                    Pfade2.Clear();
                    rows.Clear();
                    #endregion
                }
                catch (Exception ex)
                {
                    //Fehler

                }
                #endregion

                #region gdp

                #region Index
                try
                {
                    // personenkonten.csv is the preferred file for the personal-account length
                    // check further down. pkt.csv is searched only when no file with this name
                    // exists anywhere below the path.
                    string tmpFile = "personenkonten.csv";
                    // The name from the DataSupplier node of the index overrides the name read
                    // from firmenstamm.csv.
                    List<string> Index = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                    
                    // Every index.xml below the path is visited, and each one overwrites the same
                    // client fields. With several index files, the values of the last one
                    // enumerated remain, and that order comes from the file system.
                    foreach (var idx in Index)
                    {
                        List<string> rows = new List<string>();
                        //Index Datei einlesen
                        csv = new FileInfo(idx);
                        string mnr = csv.Directory.Name;

                        rows.Clear();
                        System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                        doc.Load(csv.FullName);
                        // GetElementsByTagName finds DataSupplier elements at any depth. An index
                        // without such an element leaves rows empty, and the name read from
                        // firmenstamm.csv then stays in place.
                        System.Xml.XmlNodeList nodes = doc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < nodes.Count; i++)
                        {
                            // Removing every slash also turns closing tags into opening tags and
                            // drops slashes inside the data. Example:
                            // "<Name>A/B</Name><Location>X</Location><Comment>Y</Comment>" becomes
                            // "<Name>AB<Name><Location>X<Location><Comment>Y<Comment>". Splitting
                            // that on the three opening tags gives "", "AB", "", "X", "", "Y", "",
                            // so each content sits at an odd position.
                            rows.Add(nodes[i].InnerXml.Replace(@"/", ""));
                        }

                        for (int i = 0; i < rows.Count; i++)
                        {
                            // The inner XML, with "/" removed, is split on the opening tags.
                            // words[1] is the Name content and words[3] the Comment content.
                            var words = rows[i].Split(new string[] { "<Name>", "<Location>", "<Comment>" }, StringSplitOptions.None);
                            // With the children in the order Name, Location, Comment, words[1] is
                            // the name and words[3] the Location text. A DataSupplier that yields
                            // fewer than four pieces throws at words[3]. The silent catch at the
                            // end of this block then also skips the fiscal year, the ledger roles
                            // and the account-length check.
                            string name4 = words[1].Replace("&amp;", "und");
                            string kontoklasse = words[3];

                            // name4 has "&amp;" replaced by "und" because InnerXml keeps the
                            // escaped form of "&". Example: "A &amp; B" ends up as "A und B".
                            // Other escapes such as "&lt;" are left as they are.
                            Mandant.Name1 = name4;
                            Mandant.Kurzbezeichnung = name4;
                            Mandant.PathOriginalFibu = csv.DirectoryName;
                            // Provider gets the bare class name without namespace, the same value
                            // that goes to Error_AnzahlJahre_Result above.
                            Mandant.Provider = NameDerKlasse.Split(new char[] { '.' }).Last();
                        }
                    }

                    try
                    {
                        // The index files are enumerated a second time, now for the period data.
                        // Each pass updates the same client object, so the fiscal year from the
                        // last index read is the one that remains.
                        foreach (var idxs in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList())
                        {
                            List<string> raw4 = new List<string>();

                            csv = new FileInfo(idxs);

                            // PathOriginalFibu ends up as the folder of the index file, replacing
                            // the firmenstamm.csv folder set earlier in the method.
                            Mandant.PathOriginalFibu = csv.DirectoryName;

                            System.Xml.XmlDocument xDoc = new System.Xml.XmlDocument();
                            try
                            {
                                xDoc.Load(csv.FullName);
                                // URL elements are collected from anywhere in the document. If
                                // loading fails, the empty catch leaves raw4 empty. The second
                                // Load of the same file below is outside that catch, throws again,
                                // and the outer handler then shows the error in a message box.
                                System.Xml.XmlNodeList nodes3 = xDoc.DocumentElement.GetElementsByTagName("URL");

                                for (int i3 = 0; i3 <= nodes3.Count - 1; i3++)
                                {
                                    raw4.Add(nodes3[i3].InnerXml);
                                }
                                // URLs are sorted so the first period found belongs to the
                                // alphabetically first table.
                                raw4 = raw4.OrderBy(q => q).ToList();
                            }
                            catch (Exception ex)
                            { }

                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> ListeDatei = new List<Zeitraum>();

                            #region übliches Vorgehen
                            var doc2 = new System.Xml.XmlDocument();
                            doc2.Load(csv.FullName);
                            // The XPath "//Media//Table" selects every Table element lying
                            // anywhere below any Media element, so tables at different nesting
                            // depths are all included.
                            var nodeList = doc2.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                // Each sorted URL is compared with every table, so the work grows
                                // with the number of URLs times the number of tables. A URL listed
                                // twice in raw4 is matched twice and can add two periods. Only the
                                // first entry of ListeDatei is used later.
                                for (int i = 0; i < raw4.Count; i++)
                                {
                                    foreach (System.Xml.XmlNode node in nodeList)
                                    {
                                        // A Table without a URL child makes SelectSingleNode
                                        // return null, so reading InnerText throws before the ??
                                        // can act. The empty catch around both loops then ends the
                                        // scan of this index and keeps the periods gathered so
                                        // far.
                                        if ((node.SelectSingleNode("URL").InnerText ?? "") == (raw4[i] ?? ""))
                                        {
                                            var nodeM = node.SelectSingleNode("Validity");
                                            if (nodeM != null)
                                            {
                                                try
                                                {
                                                    // Only the first Validity child with both From and
                                                    // To is used. A child that lacks either one is
                                                    // skipped.
                                                    foreach (System.Xml.XmlNode node2 in nodeM.ChildNodes)
                                                    {
                                                        // A fresh Zeitraum is made for each child. A child
                                                        // skipped for a missing From or To therefore leaves
                                                        // no half-set values in the entry that is finally
                                                        // added.
                                                        zeitraum = new Zeitraum();
                                                        zeitraum.Datei = raw4[i];
                                                        try
                                                        {
                                                            zeitraum.Anfang = node2.SelectSingleNode("From").InnerText;
                                                            zeitraum.Ende = node2.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception ex)
                                                        {
                                                            continue;
                                                        }
                                                        ListeDatei.Add(zeitraum);
                                                        break;
                                                    }
                                                }
                                                catch (Exception ex)
                                                { }
                                            }
                                        }
                                    }
                                }
                            }
                            catch (Exception ex)
                            { }

                            List<string> rawWj = new List<string>();
                            // Only the first recorded period gives the fiscal year.
                            if (ListeDatei.Count > 0)
                            {
                                foreach (Zeitraum dt in ListeDatei)
                                {
                                    rawWj.Add(dt.Anfang + ";" + dt.Ende);
                                    break;
                                }

                                // fields[0] holds the From text and fields[1] the To text of the
                                // single period taken from ListeDatei. rawWj never has more than
                                // that one entry, because the loop above breaks after the first.
                                string[] fields = rawWj[0].Split(new char[] { ';' });
                                // If the value parses as a de-DE style date, day, month and year
                                // are cut at fixed positions (dd.MM.yyyy). Otherwise it is read as
                                // yyyyMMdd. Example: "20230101" gives "01.01.2023".
                                string[] strFormats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                                        "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                                        "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"};
                                DateTime date;

                                // In a custom format "/" stands for the culture's date separator,
                                // which is "." under de-DE. "dd/MM/yyyy" therefore accepts
                                // day.month.year text with two-digit day and month and a
                                // four-digit year. The formats with a time part are tried as well,
                                // but the fixed cuts below assume the two-digit day.month.year
                                // layout.
                                if (System.DateTime.TryParseExact(fields[0], strFormats, new System.Globalization.CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out date))
                                {
                                    Mandant.WjBeginn = fields[0];
                                    Mandant.WjBeginnTag = fields[0].Substring(0, 2);
                                    Mandant.WjBeginnMonat = fields[0].Substring(3, 2);
                                    Mandant.WjBeginnJahr = fields[0].Substring(6, 4);
                                    Mandant.Jahr = Mandant.WjBeginnJahr;

                                    // The end value goes through the same fixed cuts without a
                                    // check of its own, because only the begin value chose this
                                    // branch. An end text shorter than ten characters makes
                                    // Substring throw. The handler below then reports the error in
                                    // a message box.
                                    Mandant.WjEnde = fields[1];
                                    Mandant.WjEndeTag = fields[1].Substring(0, 2);
                                    Mandant.WjEndeMonat = fields[1].Substring(3, 2);
                                    Mandant.WjEndeJahr = fields[1].Substring(6, 4);
                                }
                                else
                                {

                                    // In this branch the begin text needs at least eight
                                    // characters, and a shorter one throws into the handler below.
                                    // The pieces are rebuilt into day.month.year, so WjBeginn has
                                    // the same layout as in the first branch.
                                    Mandant.WjBeginnTag = fields[0].Substring(6, 2);
                                    Mandant.WjBeginnMonat = fields[0].Substring(4, 2);
                                    Mandant.WjBeginnJahr = fields[0].Substring(0, 4);
                                    Mandant.Jahr = Mandant.WjBeginnJahr;
                                    Mandant.WjBeginn = Mandant.WjBeginnTag + "." + Mandant.WjBeginnMonat + "." + Mandant.WjBeginnJahr;

                                    // The end value is cut at the same yyyyMMdd positions, again
                                    // without a check of its own. WjEnde is then rebuilt into
                                    // day.month.year like the begin value.
                                    Mandant.WjEndeTag = fields[1].Substring(6, 2);
                                    Mandant.WjEndeMonat = fields[1].Substring(4, 2);
                                    Mandant.WjEndeJahr = fields[1].Substring(0, 4);
                                    Mandant.WjEnde = Mandant.WjEndeTag + "." + Mandant.WjEndeMonat + "." + Mandant.WjEndeJahr;
                                }
                            }
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        // After the message the method carries on with the ledger and
                        // personal-account steps. A bad period in the index therefore does not
                        // stop the client from being returned, and any fiscal-year fields set
                        // before the failure stay on it.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschaftsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                    try
                    {
                        List<string> pathcsv = new List<string>();
                        List<string> rowscsv = new List<string>();
                        // The long file name is preferred. sak.csv is searched only when no
                        // sachkonten.csv exists anywhere below the path, and with several matches
                        // only the first one enumerated is read.
                        pathcsv = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (pathcsv.Count == 0)
                        {
                            pathcsv = Directory.EnumerateFiles(PathZeitraum, "sak.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        }
                        if (pathcsv.Count > 0)
                        {

                            // These column positions are fixed for this file and are not taken
                            // from index.xml. Column 2 holds the account name searched by prefix,
                            // and column 0 holds the account number.
                            int indexKey = 2;
                            int indexNumber = 0;

                            string BankKonto = String.Empty;
                            string forderungenKontoNr = String.Empty;
                            string kasseNr = String.Empty;
                            string gvKonto = String.Empty;
                            string edvNr = String.Empty;
                            string saldenvortragKonto = String.Empty;
                            string verbindlichkeitenKonto = String.Empty;

                            rowscsv = File.ReadAllLines(pathcsv[0], encoding).Skip(1).ToList();

                            // Each role scans the rows from the top and stops at its first match.
                            // A row with fewer than three fields makes ElementAt throw. The silent
                            // catch at the end of this block then skips SkrParameter, the
                            // personal-account length check and the short-length prompt.
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                // Ledger roles are found by the start of the lower-cased name in
                                // column 2. The first match wins and its number, column 0, is
                                // normalised through long. Example: "0001800" becomes "1800".
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    BankKonto = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    // KontoNormieren turns any text that is not an integer in the
                                    // long range into an empty string. A matched row with such a
                                    // number still ends this search, and the role account is then
                                    // empty.
                                    BankKonto = KontoNormieren(BankKonto);
                                    break;
                                }
                            }

                            // The prefix test runs on the whole lower-cased name, so "forderungen
                            // aus lief." must match including its dot. Example: "Forderungen aus
                            // Lief. und Leist." matches, but "Forderungen aus Lieferungen" does
                            // not.
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus lief."))
                                {
                                    forderungenKontoNr = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    forderungenKontoNr = KontoNormieren(forderungenKontoNr);
                                    break;
                                }
                            }

                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    kasseNr = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    kasseNr = KontoNormieren(kasseNr);
                                    break;
                                }
                            }

                            // The prefix "kasse" also matches longer names that begin with it.
                            // Example: "Kassenbestand" and "Kasse 2" both match, so whichever of
                            // them comes first in the file supplies gvKonto.
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                {
                                    gvKonto = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    gvKonto = KontoNormieren(gvKonto);
                                    break;
                                }
                            }

                            // edvNr is written by two loops. A match on "edv-software" in the next
                            // loop replaces the value found here, so this prefix decides only when
                            // no name starts with "edv-software".
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                {
                                    edvNr = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    edvNr = KontoNormieren(edvNr);
                                    break;
                                }
                            }

                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    edvNr = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    edvNr = KontoNormieren(edvNr);
                                    break;
                                }
                            }

                            // The prefix must match including its space. A name that writes the
                            // two words joined or with a hyphen is not found, and
                            // saldenvortragKonto then stays empty.
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("saldenvortrag sachkonten"))
                                {
                                    saldenvortragKonto = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    saldenvortragKonto = KontoNormieren(saldenvortragKonto);
                                    break;
                                }
                            }

                            // A short prefix like this fits many names. The first row in file
                            // order whose name begins with "verbindlichkeiten" is used, whatever
                            // follows the word.
                            for (int i = 0; i < rowscsv.Count; i++)
                            {
                                if (rowscsv[i].Split(new char[] { ';' }).ElementAt(indexKey).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten"))
                                {
                                    verbindlichkeitenKonto = rowscsv[i].Split(new char[] { ';' }).ElementAt(indexNumber).Replace("\"", string.Empty);
                                    verbindlichkeitenKonto = KontoNormieren(verbindlichkeitenKonto);
                                    break;
                                }
                            }

                            // Roles that were not found reach SkrParameter as empty strings, the
                            // value they were declared with above.
                            Mandant.SkrParameter(Mandant, BankKonto, forderungenKontoNr, kasseNr, gvKonto, edvNr, saldenvortragKonto, verbindlichkeitenKonto);

                            // Art_Laenge_Sachkonten is set only when LaengeSachkonten is not empty
                            // after SkrParameter. Otherwise it keeps whatever value the client
                            // already had.
                            if (!string.IsNullOrEmpty(Mandant.LaengeSachkonten))
                            {
                                Mandant.Art_Laenge_Sachkonten = "ermittelt";
                            }
                        }

                        List<string> pathcsvPersonenkonten = new List<string>();
                        List<string> rowscsvPersonenkonten = new List<string>();
                        List<int> LaengenGesamt = new List<int>();
                        List<int> LaengenDeb = new List<int>();
                        List<int> LaengenKred = new List<int>();

                        // Lower-casing the literal changes nothing. The search covers all
                        // subfolders, and only the first match is read below.
                        pathcsvPersonenkonten = Directory.EnumerateFiles(PathZeitraum, tmpFile.ToLower(), SearchOption.AllDirectories).ToList();

                        if (pathcsvPersonenkonten.Count == 0)
                        {
                            pathcsvPersonenkonten = Directory.EnumerateFiles(PathZeitraum, "pkt.csv", SearchOption.AllDirectories).ToList();
                        }

                        if (pathcsvPersonenkonten.Count > 0)
                        {
                            // Skip(1) drops the header. Columns 0 and 1 are fixed positions here
                            // as well and are not looked up in index.xml.
                            rowscsvPersonenkonten = File.ReadAllLines(pathcsvPersonenkonten[0], encoding).Skip(1).ToList();

                            for (int i = 0; i < rowscsvPersonenkonten.Count; i++)
                            {
                                string konto = rowscsvPersonenkonten[i].Split(new char[] { ';' }).ElementAt(0).Replace("\"", string.Empty);

                                double konto_double;
                                // Personal account lengths are measured after normalising through
                                // double. Example: "00100" has length 3, not 5.
                                if (Double.TryParse(konto, out konto_double))
                                {
                                    // Double.TryParse uses the current culture. Under de-DE a text
                                    // like "1.234" is read with "." as group separator, becomes
                                    // 1234 and counts as four characters. A value that does not
                                    // parse at all, such as a code with letters, is measured at
                                    // its raw length, leading zeros included.
                                    konto = konto_double.ToString();
                                }

                                // Column 1 "d" counts as a customer and everything else as a
                                // supplier.
                                if (rowscsvPersonenkonten[i].Split(new char[] { ';' }).ElementAt(1).Replace("\"", string.Empty).ToLower() == "d")
                                {
                                    LaengenDeb.Add(konto.Length);
                                }
                                else
                                {
                                    LaengenKred.Add(konto.Length);
                                }
                                // Every row counts once in its type list and once in the total
                                // list. LaengenGesamt therefore has as many entries as LaengenDeb
                                // and LaengenKred together.
                                LaengenGesamt.Add(konto.Length);
                            }
                        }
                        pathcsvPersonenkonten.Clear();
                        rowscsvPersonenkonten.Clear();
                        // Personen_Laengen works out the personal account lengths and may clear
                        // Result. In that case the client goes back without a number.
                        Mandant.Personen_Laengen(Mandant, LaengenDeb, LaengenKred, LaengenGesamt);
                        if (!Mandant.Result)
                        {
                            //Fehler 
                            Mandant.Mandantennummer = string.Empty;
                            ListeMandanten.Add(Mandant);
                            return ListeMandanten;
                        }

                        // Accounts shorter than 5 digits cannot be widened with a prefix. If the
                        // user declines, an empty client is returned.
                        if (Convert.ToInt32(Mandant.LaengePersonenkonten) < 5)
                        {
                            // Yes only clears the working lists and lets the client pass with all
                            // values found. No replaces the client with a fresh, empty
                            // Mandantenstamm, so the caller gets neither number, name nor fiscal
                            // year.
                            if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                            {
                                pathcsvPersonenkonten.Clear();
                                LaengenGesamt.Clear();
                                LaengenDeb.Clear();
                                LaengenKred.Clear();

                                pathcsv.Clear();
                                rowscsv.Clear();
                                rowscsvPersonenkonten.Clear();
                            }
                            else
                            {
                                pathcsvPersonenkonten.Clear();
                                LaengenGesamt.Clear();
                                LaengenDeb.Clear();
                                LaengenKred.Clear();

                                pathcsv.Clear();
                                rowscsv.Clear();
                                rowscsvPersonenkonten.Clear();

                                // The early return also skips the dtb_mandant2 merge at the end,
                                // so stored master data is not applied to this empty client
                                // either.
                                Mandant = new Mandantenstamm();
                                ListeMandanten.Add(Mandant);
                                return ListeMandanten;
                            }
                        }

                        pathcsvPersonenkonten.Clear();
                        rowscsvPersonenkonten.Clear();
                        LaengenGesamt.Clear();

                        pathcsv.Clear();
                        rowscsv.Clear();
                    }
                    catch (Exception ex)
                    {

                    }

                }
                catch (Exception ex)
                {

                }
                #endregion

                #endregion
            }

            // Stored master data in dtb_mandant2.csv is merged in last, after all values from the
            // export.
            var pathTorderelSTammdaten = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            // Every matching dtb_mandant2.csv below the path is passed on as a list, and
            // MandantenstammGespeichert decides how to use them.
            if (pathTorderelSTammdaten.Count > 0)
            { 
                // This merge also runs when the directory check failed and ErrorResult answered
                // something other than "OK". That path skips the reading branch but not this step.
                Mandant.MandantenstammGespeichert(Mandant, pathTorderelSTammdaten);
            }
            ListeMandanten.Add(Mandant);
            // The client returned here is the same object that each step above filled. It also
            // carries fields that were set before a step failed silently.
            return ListeMandanten;
        }

        /// <summary>
        /// Holds one label per new account number. Stamm_Sachkonten and Stamm_Personen add to it,
        /// keeping the first entry for a number, and Saldenliste and OffenePosten read from it. No
        /// code in this class removes entries. On an instance used for a second import, labels from
        /// the first import still take precedence for the same numbers.
        /// </summary>
        private Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        /// <summary>
        /// Set to true by DatenfelderErmitteln when loading or walking index.xml throws.
        /// DatenEinlesen checks it right after that call and returns before any CSV is read. A
        /// missing index.xml does not set it.
        /// </summary>
        private bool indexFehlerhaft = false;

        /// <summary>
        /// Removes leading zeros by a round trip through long, so "0001800" gives "1800". Text that
        /// is not an integer within the long range, such as "18.00", an empty string or a value
        /// with letters, gives an empty string rather than the input. A leading sign is kept, so
        /// "-5" stays "-5".
        /// </summary>
        private static string KontoNormieren(string konto)
        {
            long nummer;
            return long.TryParse(konto, out nummer) ? nummer.ToString() : string.Empty;
        }

        /// <summary>
        /// Keyed by the address sequence number from the first column of the address file.
        /// Stamm_Anschriften fills it, and Stamm_Personen reads it and clears it when it finishes
        /// normally. DatenEinlesen must therefore read the address file before the personal
        /// accounts.
        /// </summary>
        private Dictionary<string, Personenkonto> Dict_Anschriften = new Dictionary<string, Personenkonto>();

        /// <summary>
        /// liest die Daten ein
        /// </summary>
		public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            #region Pfad zu den Dateien im Zeitraumsordner
            FileInfo csv;
            string Path_Anschriften = string.Empty;
            string Path_Sachkonten = string.Empty;
            string Path_Personen = string.Empty;
            string Path_SammelSachkonten = string.Empty;
            string Path_Buchungen = string.Empty;
            string Path_Saldenliste = string.Empty;
            string Path_Offenepostenliste = string.Empty;

            // All CSV files below Path_Import are walked once. Each match overwrites the stored
            // path, so when a kind exists twice, or under both its long and its short name, the
            // file enumerated last is used. That order comes from the file system.
            foreach (var pathfiles in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories).ToList())
            {
                csv = new FileInfo(pathfiles);
                string tmpfile = csv.Name.ToLower();

                // A file is remembered only when its option in faktoren is checked. An unchecked
                // option leaves the path empty, and the matching reader below is then not called
                // at all.
                if (tmpfile.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        Path_Sachkonten = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("sak.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        Path_Sachkonten = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("personenkonten.csv"))
                {
                    // Either the customer or the supplier option enables the whole
                    // personal-account file. Stamm_Personen then fills both lists by the type
                    // column, whichever of the two options was checked.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        Path_Personen = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("pkt.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        Path_Personen = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("anschriften.csv"))
                {
                    // The address file is tied to the same two options, because it is only used to
                    // complete the personal accounts.
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        Path_Anschriften = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("ans.csv"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
                    {
                        Path_Anschriften = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("journalzeilen.csv"))
                {
                    // The journal file is read only in booking mode 0. In mode 1 a found path is
                    // stored but not read.
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Buchungen = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("jzl.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        Path_Buchungen = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("kontensummen.csv"))
                {
                    // The balance-list path serves two readers: the balance-based postings of mode
                    // 1 and the balance lists themselves. With this option off, both are skipped
                    // and the "Saldenliste nicht vorhanden" message appears.
                    if (faktoren.Chk_Saldenlisten)
                    {
                        Path_Saldenliste = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("ksu.csv"))
                {
                    if (faktoren.Chk_Saldenlisten)
                    {
                        Path_Saldenliste = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("offeneposten.csv"))
                {
                    // Open items are read last, after both master-data readers have filled the
                    // label map they look up.
                    if (faktoren.Chk_OpListen)
                    {
                        Path_Offenepostenliste = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("ops.csv"))
                {
                    if (faktoren.Chk_OpListen)
                    {
                        Path_Offenepostenliste = csv.FullName;
                    }
                }
                else if (tmpfile.Equals("sammelkonten.csv"))
                {
                    // The collective-account file is taken whatever the options say. It only feeds
                    // the skip list checked by the posting and balance readers.
                    Path_SammelSachkonten = csv.FullName;
                }
                else if (tmpfile.Equals("skt.csv"))
                {
                    Path_SammelSachkonten = csv.FullName;
                }
            }
            #endregion

            // The column maps must exist before any reader runs, because several readers look up
            // their columns by name in these maps.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (indexFehlerhaft)
            {
                // On a faulty index nothing is read, and the import lists are left as they were
                // before the call.
                return;
            }

            #region Aufbereitung
            #region Teil 1 Stammdaten
            if (!string.IsNullOrEmpty(Path_Sachkonten))
            {
                // Ledger master data goes first, so its labels enter Dict_Beschriftungen before
                // personal-account labels. For a number that appears in both, the ledger label is
                // kept.
                Stamm_Sachkonten(Path_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Addresses must be loaded before Stamm_Personen, which looks up each account's
            // address by its sequence number and clears the address map at the end.
            if (!string.IsNullOrEmpty(Path_Anschriften))
            {
                Stamm_Anschriften(Path_Anschriften);
            }
            if (!string.IsNullOrEmpty(Path_Personen))
            {
                Stamm_Personen(Path_Personen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // The collective accounts are read after the master data and before the postings, so
            // the skip checks in the posting readers see the full list.
            if (!string.IsNullOrEmpty(Path_SammelSachkonten))
            {
                // Verdichtungskonten clears the skip list before filling it. Without a
                // collective-account file that call is skipped, and dictSkipkonten keeps whatever
                // entries kontenrahmen_Alt already had.
                Verdichtungskonten(Path_SammelSachkonten, faktoren, kontenrahmen_Alt);
            }
            #endregion
            #region Teil 2 Buchungen
            // Booking mode 0 builds postings from the journal lines, and mode 1 builds them from
            // the monthly balances. Any other value creates no postings.
            if (faktoren.Aufbereitung_Buchungssatz == 0)
            {
                // With the journal option off, the path is empty and mode 0 builds no postings,
                // without any message.
                if (!string.IsNullOrEmpty(Path_Buchungen))
                {
                    Buchungen_Kontoblatt(Path_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Aufbereitung_Buchungssatz == 1)
            {
                if (!string.IsNullOrEmpty(Path_Saldenliste))
                {
                    // In mode 1 the same file is read twice: once here for the monthly postings
                    // and once below for the balance lists.
                    Buchungen_Saldenliste(Path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            #endregion
            #region Teil 3 Saldenlisten
            //Saldenliste
            if (!string.IsNullOrEmpty(Path_Saldenliste))
            {
                // Saldenliste runs in both booking modes. In mode 0 it also adds the
                // opening-balance postings that mode 1 has already written above.
                Saldenliste(Path_Saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            else
            {
                // The message does not stop the run, and the open items are still read below.
                MessageBox.Show("Saldenliste nicht vorhanden", "Saldenliste", MessageBoxButtons.OK, MessageBoxIcon.Stop);
            }
            #endregion
            #region Teil 4 zusätzliche Listen
            if (!string.IsNullOrEmpty(Path_Offenepostenliste))
            {
                // OffenePosten looks up labels by new account number, so it has to run after both
                // master-data readers.
                OffenePosten(Path_Offenepostenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion
            #endregion

        }

        /// <summary>
        /// erwirbt die Datensatzzeilen
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            #region Deklaration
            // The maps are rebuilt on every run, so column positions from an earlier import never
            // leak into this one.
            thirdPartyProvidersImport.Dict_Personenkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Offeneposten = new Dictionary<string, int>();
            // The flag is reset here, so a faulty index from an earlier call does not block this
            // one.
            indexFehlerhaft = false;
            #endregion

            #region Datenerkennung
            List<string> Pfade3 = new List<string>();
            // When no index.xml exists, nothing is shown and indexFehlerhaft stays false.
            // DatenEinlesen then goes on with empty maps. Readers that require ktonr_P or ktonr_wu
            // skip every row. Stamm_Sachkonten, Stamm_Anschriften and Verdichtungskonten use fixed
            // columns and still produce data.
            Pfade3 = Directory.EnumerateFiles(faktoren.Path_Import, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

            // Only the first index.xml found under Path_Import is read. The others do not
            // contribute field maps.
            if (Pfade3.Count > 0)
            {
                DirectoryInfo info = new DirectoryInfo(Pfade3.First());
                var parentNeu = info.Parent;

                // Path.Combine with one argument returns that path unchanged, so this is an
                // existence check on the first match. It fails only when the file disappeared
                // after the search. The else branch then shows its message, and indexFehlerhaft
                // stays false.
                if (File.Exists(Path.Combine(Pfade3[0])))
                {
                    System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(Pfade3[0]));
                        // Each table is tested against all ten file names with independent ifs. A
                        // table whose URL contains more than one of the names therefore feeds
                        // several maps.
                        var nodeList = doc.DocumentElement.SelectNodes("//Media//Table");
                        System.Xml.XmlNode nodeM;

                        foreach (System.Xml.XmlNode nodes in nodeList)
                        {
                            #region Sachkonten
                            // A Table without a URL child throws here, outside the inner try. The
                            // outer catch then reports a faulty index, and the conversion stops.
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv")))
                            {
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    // The index counts every child of VariableLength, including
                                    // those skipped for a missing Name, so it stays equal to the
                                    // CSV column position. Example: children [a, (no Name), b] map
                                    // a→0, b→2.
                                    int i = 0;
                                    // ChildNodes keeps document order, which is taken as the
                                    // column order of the CSV file. Comment nodes and other
                                    // children without a Name element are passed over by the inner
                                    // catch.
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            // The InnerText of Name becomes the key exactly as
                                            // written, so the readers must ask for the same
                                            // spelling and the same upper and lower case.
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            // A child without a Name element throws a
                                            // NullReferenceException on InnerText. The continue
                                            // leaves the column unnamed, and i is not increased
                                            // for it.
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(Datenfeld.Feld, i);
                                        }
                                        // The increment sits after the ContainsKey check, so a
                                        // duplicate name still advances the column position.
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A table without VariableLength makes nodeM null. The foreach
                                    // throws, and the table is passed over without touching the
                                    // maps.
                                    continue;
                                }
                            }

                            // "skt.csv" is matched with Contains, so a URL of "sachkonten.csv"
                            // does not hit this branch, but any URL ending in "...skt.csv" does.
                            // Both branches write into Dict_Sachkonten; the first name seen wins
                            // because of the ContainsKey guard.
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("skt.csv")))
                            {
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    // i counts only children whose Name could be read, because the
                                    // continue in the inner catch jumps past the increment.
                                    // Example: children a, one without Name, then b give a→0 and
                                    // b→1.
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region Personenkonten
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("personenkonten.csv")))
                            {
                                // Stamm_Personen reads this map under the names ktonr_P, typ and
                                // ans_lfdnr, so those names must appear among the table's columns.
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Personenkonten.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Contains("pkt.csv") matches only the short file name, because
                            // "personenkonten.csv" does not end in "pkt.csv". Keys already taken
                            // from the long form are kept.
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("pkt.csv")))
                            {
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Personenkonten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Personenkonten.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region Buchungsstapel
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("journalzeilen.csv")))
                            {
                                // Buchungen_Kontoblatt looks these names up with the dictionary's
                                // default, case-sensitive comparer. A column named "Betrag" in the
                                // index would therefore not serve a lookup of "betrag".
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Both journal forms feed Dict_Buchungen. With duplicate field names
                            // the column index of the first table read stays in force.
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("jzl.csv")))
                            {
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region Sammelsaldenliste
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontensummen.csv")))
                            {
                                // The balance readers ask for typ, ktonr_S, ktonr_P, sv_s, EB-sv_h
                                // and the period pairs s_001 to s_013 and h_001 to h_013. A name
                                // missing here leaves that value unread.
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Contains("ksu.csv") also fits "kontensummen.csv"? No:
                            // "kontensummen.csv" ends in "en.csv", so only the short form matches
                            // here.
                            if (((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ksu.csv")))
                            {
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Saldenliste.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Saldenliste.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            #endregion
                            #region offene Posten
                            if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("offeneposten.csv"))
                            {
                                // OffenePosten reads ktonr_P, typ, opbelegdat, opbelegnr, gesrest,
                                // optext_001, valdat, mahndat and mahnstufe from this map.
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Contains("ops.csv") does not match "offeneposten.csv", so each form
                            // fills Dict_Offeneposten only once per table.
                            if ((nodes.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ops.csv"))
                            {
                                // Unlike the other branches, the catch for this table is left
                                // empty without continue. Because this is the last test in the
                                // loop body, the effect is the same.
                                nodeM = nodes.SelectSingleNode("VariableLength");

                                try
                                {
                                    int i = 0;
                                    foreach (System.Xml.XmlNode node in nodeM.ChildNodes)
                                    {
                                        Datenfeld Datenfeld = new Datenfeld();
                                        try
                                        {
                                            Datenfeld.Feld = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Offeneposten.ContainsKey(Datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Offeneposten.Add(Datenfeld.Feld, i);
                                        }
                                        i++;
                                    }
                                }
                                catch (Exception ex)
                                {

                                }
                            }
                            #endregion
                        }
                    }
                    catch (Exception ex)
                    {
                        // The message is shown and the failure is flagged, so DatenEinlesen stops
                        // before any data is read. Any map that stayed empty would make the
                        // readers skip every row through their TryGetValue checks.
                        MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                        indexFehlerhaft = true;
                    }
                }
                else
                {
                    // Despite the stop icon, the conversion continues, because indexFehlerhaft is
                    // not set on this path.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                Pfade3.Clear();
            }

            #endregion
        }

        /// <summary>
        /// erfassen der zu überspringenden Sammelkonten
        /// </summary>
        private void Verdichtungskonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt)
        {
            // The skip list is rebuilt from the collective-account file alone. A repeated account
            // in the third column is kept once.
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // There is no try block here. A row with fewer than three fields throws out through
            // DatenEinlesen, after the master data was read and before any posting is built.
            var dataEntity = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding).Skip(1);
            foreach (var x in dataEntity)
            {
                // The key is the third-column text as PrepareData returns it, with no normalising
                // in this method.
                kontenrahmen_Alt.dictSkipkonten[x[2]] = 0;
            }
        }

        /// <summary>
        /// erzeugt Stammdaten der Sachkonten
        /// </summary>
        private void Stamm_Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // Columns 0, 2 and 3 are fixed positions, and Dict_Sachkonten is not consulted. z1
            // counts data rows from 1, header excluded, and goes to ErrorResult together with the
            // exception.
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                Sachkonto stammSachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    // Ledger master records are dated to the start of the fiscal year.
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Account numbers are normalised through double, so "0001200" becomes "1200".
                    // Leading zeros are lost before the chart mapping.
                    stammSachkonto.AltKonto = field[0].Replace("\"", "");
                    double konto_double;
                    // Parsing uses the current culture. Under de-DE a text like "1.200" is read
                    // with "." as group separator and becomes "1200". A non-numeric number is
                    // passed to the mapping unchanged.
                    if (Double.TryParse(stammSachkonto.AltKonto, out konto_double))
                        stammSachkonto.AltKonto = konto_double.ToString();

                    #region Stufe 2
                    // The mapped number may carry a sub-account after a dot, which is split off
                    // further down, after the numeric check.
                    stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonto.AltKonto,faktoren.KrWechselAktiv);
                    double der;
                    // A result that is not numeric means the mapping failed. It is reported only
                    // when no chart change is active; with a chart change the account is dropped
                    // silently.
                    if (!Double.TryParse(stammSachkonto.KONTO, out der))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonto.Abgelehnt = true;
                            // The notice lists are reached through the type name, not the
                            // thirdPartyProvidersImport argument. Rejected accounts therefore
                            // collect in a list held at type level, outside this import object.
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                        }
                        continue;
                    }
                    #endregion

                    // The long label joins columns 2 and 3 without a separator. Example: "Bank"
                    // and " Giro" give "Bank Giro", while "Bank" and "Giro" give "BankGiro". A row
                    // with fewer than four fields throws here and goes to ErrorResult.
                    stammSachkonto.KURZBEZ = field[2].Replace("\"", "");
                    stammSachkonto.BEZEICHNUNG = field[2].Replace("\"", "") + field[3].Replace("\"", "");
                    
                    #region Unterkonto 
                    // A mapped number such as "1200.5" means main account 1200 with sub-account 5.
                    // The sub-account takes the text, and the main account's labels are cleared.
                    string[] result4 = stammSachkonto.KONTO.Split(new char[] { '.' });
                    if (result4.Length > 1)
                    {
                        stammSachkonto.KONTO = result4[0];

                        // The sub-account receives the new client number as a long, the
                        // fiscal-year start, the sub number, the full label and the main account
                        // number, in that order.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, result4[1], stammSachkonto.BEZEICHNUNG, result4[0]);
                        stammSachkonto.KURZBEZ = "";
                        stammSachkonto.BEZEICHNUNG = "";
                    }
                    #endregion

                    #region Sachkontonummernerweiterung
                    double konto;
                    if (double.TryParse(stammSachkonto.KONTO, out konto))
                    {
                        stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                    }
                    #endregion

                    // A sub-account row still adds its main account to the ledger list, with both
                    // labels empty.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);
                    #region Unterkonto
                    // Only sub-accounts flagged "UK" by UnterkontoSachkontoErmitteln are kept.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                    #endregion

                    // The first label per new account number wins. Later postings and balances
                    // read their labels from this map.
                    if (!Dict_Beschriftungen.ContainsKey(stammSachkonto.KONTO))
                    {
                        // For a sub-account row KURZBEZ is already empty at this point. Example:
                        // if a row that maps to "1200.5" comes before the row for "1200", number
                        // 1200 gets an empty label here, and the later real label is not stored.
                        Dict_Beschriftungen.Add(stammSachkonto.KONTO, stammSachkonto.KURZBEZ);
                    }

                }
                catch (Exception ex)
                {
                    // Any answer other than "OK" leaves the method at once. The Distinct and the
                    // sorting below then do not run, and the lists keep file order.
                    if (stammSachkonto.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            #region Sortierung
            fields.Clear();
            // Distinct compares object references unless Sachkonto overrides equality. The
            // ordering needs every KONTO to be a long.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.Distinct().ToList();
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are sorted by main account and then by sub-account number. Both values
            // must convert to long, or the exception leaves DatenEinlesen.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            #endregion
        }

        /// <summary>
        /// erzeugt Stammdaten der Anschriften
        /// </summary>
        private void Stamm_Anschriften(string path)
        {
            #region Deklaration
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                Personenkonto stammSachkonto = new Personenkonto();
                Sachkonto stammSachKonten = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    // Column 0 is the sequence number that personal accounts refer to through
                    // their ans_lfdnr column.
                    stammSachkonto.FREIESFELD1 = field[0].Replace("\"", "");
                    stammSachkonto.LAND = field[1].Replace("\"", "");

                    // "DE" is shortened to "D" for the country field, while the ISO field keeps
                    // the exported code.
                    if (stammSachkonto.LAND.Length >= 2)
                    {
                        // Replace acts on every occurrence, so a three-letter value such as "DEU"
                        // becomes "DU". A value shorter than two characters skips both
                        // assignments, so LandIsoCode stays unset while LAND keeps the short text.
                        stammSachkonto.LAND = stammSachkonto.LAND.Replace("DE", "D");
                        stammSachkonto.LandIsoCode = field[1].Replace("\"", "");
                    }

                    stammSachkonto.KURZBEZ = field[2].Replace("\"", "");
                    // Addresses without a name are not stored, so matching personal accounts fall
                    // back to "automatische Anlage".
                    if (string.IsNullOrEmpty(stammSachkonto.KURZBEZ))
                    {
                        continue;
                    }

                    stammSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ;
                    // All address fields come from fixed positions 0 to 8, because no index map is
                    // built for this file. A row with fewer than nine fields throws at the first
                    // missing one, goes to ErrorResult, and nothing of it is stored.
                    stammSachkonto.BEZEICHNUNG2 = field[3].Replace("\"", "");
                        
                    stammSachkonto.ORT = field[4].Replace("\"", "");
                    stammSachkonto.PLZ = field[5].Replace("\"", "");
                    stammSachkonto.STRASSE = field[6].Replace("\"", "");

                    stammSachkonto.TypKonto = field[7].Replace("\"", "");

                    stammSachkonto.USTID = field[8].Replace("\"", "");

                    // The sequence number is the key. A repeated number throws and is handled by
                    // ErrorResult for that row.
                    Dict_Anschriften.Add(stammSachkonto.FREIESFELD1, stammSachkonto);
                }
                catch (Exception ex)
                {
                    // ErrorResult is called on the separate Sachkonto object. "OK" moves on to the
                    // next row, and any other answer ends the address read before fields.Clear.
                    if (stammSachKonten.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            #region Sortierung
            fields.Clear();
            #endregion
        }

        /// <summary>
        /// erzeugt Stammdaten der Personen
        /// </summary>
        private void Stamm_Personen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // Unlike the ledger reader, this reader takes its columns from Dict_Personenkonten, so
            // their positions follow index.xml.
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                Personenkonto stammSachkonto = new Personenkonto();

                try
                {
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;
                    // Rows are read only when the index names a ktonr_P column. Otherwise every
                    // row is skipped.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("ktonr_P", out index))
                    {
                        stammSachkonto.AltKonto = field[index].Replace("\"", "");
                        double konto_double;
                        if (Double.TryParse(stammSachkonto.AltKonto, out konto_double))
                            stammSachkonto.AltKonto = konto_double.ToString();

                        // Konverter_Konto_Personenkonten maps the old number. A non-numeric result
                        // counts as a failed mapping and is handled as for ledger accounts.
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);

                        double der;
                        if (!Double.TryParse(stammSachkonto.KONTO, out der))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammSachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammSachkonto);
                            }
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }


                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("typ", out index))
                    {
                        stammSachkonto.TypKonto = field[index].Replace("\"", "");
                    }

                    // ans_lfdnr links the account to an address row through the address sequence
                    // number.
                    if (thirdPartyProvidersImport.Dict_Personenkonten.TryGetValue("ans_lfdnr", out index))
                    {
                        stammSachkonto.FREIESFELD1 = field[index].Replace("\"", "");
                    }

                    // Without a matching address, only the fallback name below is set, and place,
                    // street and VAT id stay unset.
                    if (Dict_Anschriften.ContainsKey(stammSachkonto.FREIESFELD1))
                    {
                        stammSachkonto.LAND = Dict_Anschriften[stammSachkonto.FREIESFELD1].LAND;
                        stammSachkonto.LandIsoCode = Dict_Anschriften[stammSachkonto.FREIESFELD1].LandIsoCode;
                        stammSachkonto.KURZBEZ = Dict_Anschriften[stammSachkonto.FREIESFELD1].KURZBEZ;

                        if (string.IsNullOrEmpty(stammSachkonto.KURZBEZ))
                        {
                            stammSachkonto.KURZBEZ = "automatische Anlage";
                        }

                        stammSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ;
                        // BEZEICHNUNG2 and the place fields are copied one by one. The address
                        // row's own TypKonto is not taken over, because the type comes from this
                        // file's typ column.
                        stammSachkonto.BEZEICHNUNG2 = Dict_Anschriften[stammSachkonto.FREIESFELD1].BEZEICHNUNG2;
                        
                        stammSachkonto.ORT = Dict_Anschriften[stammSachkonto.FREIESFELD1].ORT;
                        stammSachkonto.PLZ = Dict_Anschriften[stammSachkonto.FREIESFELD1].PLZ;
                        stammSachkonto.STRASSE = Dict_Anschriften[stammSachkonto.FREIESFELD1].STRASSE;

                        stammSachkonto.USTID = Dict_Anschriften[stammSachkonto.FREIESFELD1].USTID;

                    }

                    if (string.IsNullOrEmpty(stammSachkonto.KURZBEZ))
                    {
                        // Accounts without any address name get "automatische Anlage" as both
                        // labels.
                        stammSachkonto.KURZBEZ = "automatische Anlage";
                        stammSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ;
                    }

                    #region Prüfung Hardcoded ermöglicht
                    // TypKonto must have been set from the "typ" column. Without it ToLower throws
                    // and the row goes to ErrorResult.
                    if (stammSachkonto.TypKonto.ToLower().Equals("d"))
                    {
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // The multiplier widens the account number. Example: 1001 × 10 =
                            // 10010. The result must then lie in the new customer range.
                            stammSachkonto.KONTO = Convert.ToString(Convert.ToInt64(stammSachkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The range check uses the number after multiplication, so the customer
                        // range must be given in the widened numbering.
                        if (Convert.ToInt64(stammSachkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammSachkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            #region Abfrageroutine

                            // Out-of-range accounts go to the notice list if the user confirms.
                            // Cancelling ends the whole master-data run, and the sorting below is
                            // skipped.
                            if (stammSachkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammSachkonto);
                                continue;
                            }
                            else
                            {
                                return;
                            }
                            #endregion
                        }

                        // A type other than d or k goes into neither list, yet its label still
                        // enters Dict_Beschriftungen below.
                        thirdPartyProvidersImport.ListeStammDebitoren.Add(stammSachkonto);
                    }
                    else if (stammSachkonto.TypKonto.ToLower().Equals("k"))
                    {
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            stammSachkonto.KONTO = Convert.ToString(Convert.ToInt64(stammSachkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        if (Convert.ToInt64(stammSachkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(stammSachkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            #region Abfrageroutine

                            if (stammSachkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammSachkonto);
                                continue;
                            }
                            else
                            {
                                // As in the customer branch, the return ends only Stamm_Personen.
                                // DatenEinlesen still goes on with the collective accounts and the
                                // postings. On this path the address map is not cleared, and the
                                // lists are not sorted.
                                return;
                            }
                            #endregion
                        }

                        thirdPartyProvidersImport.ListeStammKreditoren.Add(stammSachkonto);
                    }
                    #endregion

                    // The label is stored under the number after multiplication, the same number
                    // the customer and supplier lists hold.
                    if (!Dict_Beschriftungen.ContainsKey(stammSachkonto.KONTO))
                    {
                        Dict_Beschriftungen.Add(stammSachkonto.KONTO, stammSachkonto.KURZBEZ);
                    }

                }
                catch (Exception ex)
                {
                    // On "OK" the next row follows. Any other answer ends the reader without
                    // sorting and without clearing the address map.
                    if (stammSachkonto.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            #region Sortierung
            fields.Clear();
            // The address map is cleared here, so it only serves this one pass.
            Dict_Anschriften.Clear();
            // Sorting converts every KONTO to long outside any try, so a number that is not an
            // integer throws out of DatenEinlesen.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            #endregion
        }

        /// <summary>
        /// erzeugt Buchungen aus dem Kontoblatt
        /// </summary>
        private void Buchungen_Kontoblatt(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // All amounts in this file are read with en-US rules, so "." is the decimal mark and
            // "," a group separator.
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string wg = string.Empty;
                string key = string.Empty;
                // wg, key and offenerrest are declared inside the loop. Alias, key and remaining
                // amount therefore never carry over from the previous row.
                double offenerrest = 0;

                z1 += 1;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Abbruchkriterien
                    //Abfrage ggk_kz
                    int index;
                    // Rows whose ggk_kz is "4" are dropped before any account mapping happens.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ggk_kz", out index))
                    {
                        // The raw ggk_kz value stays in BU_FREIESFELD11 on each posting that is
                        // kept.
                        buchung.BU_FREIESFELD11 = field[index].Replace("\"", "");
                        if (buchung.BU_FREIESFELD11.Equals("4"))
                        {
                            continue;
                        }
                    }


                    //Abfrage ktonr_sa
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_sa", out index))
                    {
                        // Only rows whose ktonr_sa is exactly "0" pass. "00", an empty value or
                        // any other text drops the row. When the index has no ktonr_sa column, no
                        // row is dropped here.
                        buchung.BU_FREIESFELD12 = field[index].Replace("\"", "");
                        if (!buchung.BU_FREIESFELD12.Equals("0"))
                        {
                            continue;
                        }
                    }
                    #endregion

                    double konto;
                    bool skipAufbereiten;
                    double altkto;
                    // ktonr_wu supplies the old account number. Without that column in the index,
                    // every row is skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_wu", out index))
                    {
                        buchung.AltKonto = field[index].Replace("\"", "");

                        if (string.IsNullOrEmpty(buchung.AltKonto))
                        {
                            continue;
                        }

                        if (double.TryParse(buchung.AltKonto, out konto))
                        {
                            // The double round trip uses the current culture, as in the
                            // master-data readers.
                            buchung.AltKonto = konto.ToString();
                        }

                        // The skip list holds account numbers as written in the collective-account
                        // file. Numeric keys are compared after a long round trip, so "01200" and
                        // "1200" look the same. Non-numeric keys are compared as they are.
                        skipAufbereiten = false;
                        if (double.TryParse(buchung.AltKonto, out altkto))
                        {
                            // A number that parses as double but is not a whole number makes
                            // Convert.ToInt64 throw here, and the row goes to ErrorResult.
                            skipAufbereiten = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto)).ToString());
                        }
                        else
                        {
                            skipAufbereiten = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        if (skipAufbereiten)
                        {
                            continue;
                        }

                        // Ermitteln_Konto maps the old account into the new chart and may fill the
                        // sub-account. Rejected postings go to the notice list instead of the
                        // output.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }

                        // The account type comes only from the new number ranges. Anything above
                        // the ledger range and outside the customer range counts as a supplier,
                        // including numbers beyond the supplier range.
                        if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            // Example: with Neu_Skr_Bis_Sachkonten 9999 and a customer range of
                            // 10000 to 69999, account 1200 becomes "sachkonto" and 10010
                            // "debitoren". Both 70000 and 99999999 become "kreditoren".
                            buchung.TypKonto = "sachkonto";
                        }
                        else if (Convert.ToInt64(buchung.KONTO) >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.TypKonto = "debitoren";
                        }
                        else
                        {
                            buchung.TypKonto = "kreditoren";
                        }
                    }
                    else
                    {
                        continue;
                    }



                    //Abfrage Buchungsdatum
                    string rawDate;
                    // Without a buchdat column, or with a value that is not eight characters long,
                    // the posting still goes on but has no posting date, calendar month or
                    // fiscal-year month.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("buchdat", out index))
                    {
                        rawDate = field[index].Replace("\"", "");
                        // Only 8-character values in yyyyMMdd form are used. The day is forced to
                        // "01", so the posting date is the first of the posting month. Example:
                        // "20230517" becomes "01.05.2023". Other lengths leave BUCHUNGSDATUMTAG
                        // unset.
                        if (rawDate.Length == 8)
                        {
                            string sJahr = rawDate.Substring(0, 4);
                            string sMonat = rawDate.Substring(4, 2);
                            string sTag = "01";
                            buchung.BUCHUNGSDATUMTAG = sTag + "." + sMonat + "." + sJahr;

                            // The posting date is checked against the fiscal year first. The
                            // fiscal-year month is then derived from the checked date and
                            // Wj_Beginn.
                            buchung.BUCHUNGSDATUMTAG = buchung.BuchungsDatumTag_Pruefung(buchung.BUCHUNGSDATUMTAG, faktoren).ToString();
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                            // BUCHUNGSDATUMTAG now holds the text returned by
                            // BuchungsDatumTag_Pruefung and is parsed here twice with the current
                            // culture. A text that culture cannot read throws and sends the row to
                            // ErrorResult.
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                    }

                    //Abfrage Belegdatum
                    string rawDate2;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belegdat", out index))
                    {
                        rawDate2 = field[index].Replace("\"", "");
                        // Unlike the posting date, the document date keeps its day. Example:
                        // "20230517" becomes "17.05.2023".
                        if (rawDate2.Length == 8)
                        {
                            string sJahr = rawDate2.Substring(0, 4);
                            string sMonat = rawDate2.Substring(4, 2);
                            string sTag = rawDate2.Substring(6, 2);
                            buchung.BELEGDATUM = sTag + "." + sMonat + "." + sJahr;
                        }

                        DateTime beldat;
                        // A row whose document date cannot be parsed is dropped. This also happens
                        // when the raw value was not 8 characters long and BELEGDATUM stayed
                        // empty.
                        if (!DateTime.TryParse(buchung.BELEGDATUM, out beldat))
                        {
                            continue;
                        }
                    }

                    //Abfrage Belegnr
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("belegnr", out index))
                    {
                        // belegnr is copied as plain text. Rows without that column keep an unset
                        // document number.
                        buchung.BELEGNR = field[index].Replace("\"", "");
                    }

                    //Abfrage Buchungstext
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("text_001", out index))
                    {
                        // The text is built from two adjacent columns, text_001 and the one right
                        // after it. Semicolons are turned into "-" so the text cannot split an
                        // exported line later on. The code assumes the second text column directly
                        // follows the first.
                        buchung.BUCHUNGSTEXT = field[index].Replace("\"", "").Replace(";", "-") + field[index + 1].Replace("\"", "").Replace(";", "-");
                    }

                    //Abfrage sh
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("sh", out index))
                    {
                        // sh is used only for ledger accounts below. Personal accounts are signed
                        // by alias, key and remaining amount instead.
                        buchung.BetragVorzeichen = field[index].Replace("\"", "");
                    }

                    //Abfrage falias
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("falias", out index))
                    {
                        wg = field[index].Replace("\"", "");
                        // Rows from the "kost" alias are not taken over as postings.
                        if (wg.ToLower().Equals("kost"))
                        {
                            continue;
                        }
                    }

                    //Abfrage key
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("key", out index))
                    {
                        // The key is later put in front of the posting text. Example: key "ze" and
                        // text "Rechnung 12" give "ze Rechnung 12". With no key column the text
                        // starts with a space.
                        key = field[index].Replace("\"", "");
                    }

                    double offenerbetrag;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("rest", out index))
                    {
                        // The double.TryParse uses the current culture and only acts as a guard.
                        // The value itself is read with en-US, so "12.50" is taken as 12.5.
                        if (double.TryParse(field[index].Replace("\"", ""), out offenerbetrag))
                        {
                            offenerrest = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                        }
                    }



                    long kto;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ktonr_P", out index))
                    {
                        long.TryParse(field[index].Replace("\"", string.Empty), out kto);
                    }

                    //Abfrage betrag
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("betrag", out index))
                    {
                        // The amount is read with en-US rules and rounded to two places. The sign
                        // is set further down by account type.
                        buchung.BETRAG = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);


                        //Buchungstext nach dem offenen Restbetrag setzen, wenn nicht passt dann wird er von den OPs angepasst
                        buchung.BUCHUNGSTEXT = key + " " + buchung.BUCHUNGSTEXT;

                        #region Betragsermittlung
                        // Ledger accounts: an sh value of "2" marks the credit side and makes the
                        // amount negative. Any other value keeps the sign as exported.
                        if (buchung.TypKonto.Equals("sachkonto"))
                        {
                            if (buchung.BetragVorzeichen.Equals("2"))
                            {
                                buchung.BETRAG = buchung.BETRAG * (-1);
                            }
                        }
                        else if (buchung.TypKonto.Equals("debitoren"))
                        {
                            // For customers, keys other than "ze" or "za" keep the amount with its
                            // exported sign.
                            buchung.BETRAG = buchung.BETRAG;
                            // For customer payments ("ze"/"za"), a non-zero remaining amount
                            // replaces the posted amount. Otherwise the sign is reversed. Example:
                            // amount 100, remaining 0 gives -100; remaining 30 gives 30.
                            if (key.ToLower().Equals("ze") || key.ToLower().Equals("za"))
                            {

                                if (offenerrest != 0)
                                {
                                    buchung.BETRAG = offenerrest;
                                }
                                else
                                {
                                    buchung.BETRAG = buchung.BETRAG * -1;
                                }
                            }
                        }
                        else if (buchung.TypKonto.Equals("kreditoren"))
                        {
                            // Supplier rows are signed by alias and key. Without a matching alias
                            // the amount is simply negated.
                            if (wg.ToLower().Equals("zahpost"))
                            {
                                // Under "zahpost", a "za" or "ze" row with a zero remaining amount
                                // keeps the amount as read. Any other key leaves it unchanged as
                                // well. Only the fallback branches negate the amount
                                // unconditionally.
                                if (key.ToLower().Equals("za"))
                                {
                                    if (offenerrest != 0)
                                    {
                                        // A positive remaining amount on a "za" payment is booked
                                        // negated. Example: remaining 40 gives -40.
                                        if (offenerrest > 0)
                                        {
                                            buchung.BETRAG = offenerrest * -1;
                                        }
                                        else
                                        {
                                            // A negative remaining amount keeps the sign of the
                                            // original amount. Example: remaining -40 with amount
                                            // 10 gives 40; with amount -10 it gives -40.
                                            if (buchung.BETRAG >= 0)
                                                buchung.BETRAG = Math.Abs(offenerrest);
                                            else
                                                buchung.BETRAG = offenerrest;
                                        }
                                    }


                                }
                                else if (key.ToLower().Equals("ze"))
                                {
                                    // The result follows the sign of the original amount. Example:
                                    // remaining -40 gives 40 for amount 10 and -40 for amount -10,
                                    // while remaining 40 gives 40 in both cases.
                                    if (offenerrest != 0)
                                    {
                                        if (buchung.BETRAG >= 0)
                                            buchung.BETRAG = Math.Abs(offenerrest);
                                        else
                                            buchung.BETRAG = offenerrest;
                                    }
                                }



                            }
                            else if (wg.ToLower().Equals("offpost"))
                            {
                                // Example: amount 80 with remaining 0 becomes 0, and the zero
                                // check below then drops the row.
                                if (key.ToLower().Equals("za"))
                                {
                                    // For "offpost" payments only non-negative amounts are
                                    // replaced by the absolute remaining amount. Negative amounts
                                    // stay as read.
                                    if (buchung.BETRAG >= 0)
                                        buchung.BETRAG = Math.Abs(offenerrest);

                                }
                                else if (key.ToLower().Equals("ze"))
                                {
                                    if (buchung.BETRAG >= 0)
                                        buchung.BETRAG = Math.Abs(offenerrest);
                                }
                                else if (key.ToLower().Equals("gu"))
                                {
                                    // For "gu" with a positive amount, the remaining amount is
                                    // made positive if it is negative. Otherwise the remaining
                                    // amount is negated. Example: amount -5, remaining 20 gives
                                    // -20.
                                    if (buchung.BETRAG > 0)
                                    {
                                        // Example: amount 5 with remaining -20 gives 20, and with
                                        // remaining 20 it also gives 20.
                                        if (offenerrest < 0)
                                        {
                                            buchung.BETRAG = Math.Abs(offenerrest);
                                        }
                                        else
                                        {
                                            buchung.BETRAG = offenerrest;
                                        }
                                    }
                                    else
                                    {
                                        buchung.BETRAG = offenerrest * -1;
                                    }
                                }
                                else
                                {
                                    // Other keys under "offpost" are simply negated. Example: 60
                                    // becomes -60.
                                    buchung.BETRAG = buchung.BETRAG * -1;
                                }
                            }
                            else
                            {
                                buchung.BETRAG = buchung.BETRAG * -1;
                            }
                        }
                        else
                        {
                            MessageBox.Show("Es konnte kein Kontentyp ermittelt werden.", "lfd. Buchung", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }

                        // A zero result after signing is not emitted. This includes the case where
                        // a remaining value of 0 replaced the amount.
                        if (buchung.BETRAG == 0)
                        {
                            continue;
                        }
                        #endregion
                    }


                    #region defaultparamater ergänzen
                    // Every journal posting gets key "4" and the clearing account as offset, so
                    // each side balances against that single account.
                    buchung.BUCHUNGSSL = "4";
                    // Rows reach this point even when the index has no betrag column. The sign
                    // rules and the zero check then did not run, and the amount keeps its default.
                    buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);

                    #endregion

                    // Each kept row becomes exactly one posting, with no grouping by document
                    // number.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // On "OK" the row is dropped and the next one follows. Any other answer ends
                    // the reader, and the postings already added stay in ListeBuchung.
                    if (buchung.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            fields.Clear();
        }

        /// <summary>
        /// erzeugt Buchungen aus der Saldenliste
        /// </summary>
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // Runs only in booking mode 1. Each balance row becomes an opening posting plus
            // monthly debit and credit postings against the clearing account.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                Saldo saldo = new Saldo();
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // zkr stays 0, so BUCHUNGSKREIS is 0 on every posting built here.
                int zkr = 0;
                string vorkonto = string.Empty;
                string savekonto = string.Empty;
                string saveukonto = string.Empty;

                try
                {
                    #region artSaldo
                    int index;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("typ", out index))
                    {
                        saldo.TypKonto = field[index].Replace("\"", "");
                        // Only "s" counts as a ledger type. "d", "k" or any other letter takes the
                        // personal-account column ktonr_P.
                        if (saldo.TypKonto.ToLower().Equals("s"))
                        {
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_S", out index) && !string.IsNullOrEmpty(field[index].Replace("\"", "")))
                            {
                                saldo.AltKonto = field[index].Replace("\"", "");
                                double konto_double;
                                if (Double.TryParse(saldo.AltKonto, out konto_double))
                                    saldo.AltKonto = konto_double.ToString();

                                #region Stufe 2
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                string[] result4 = saldo.KONTO.Split(new char[] { '.' });
                                if (result4.Length > 1)
                                {
                                    // The sub-account part is dropped, so a mapped "1200.5" keeps
                                    // only "1200".
                                    saldo.KONTO = result4[0];
                                }
                                #endregion

                                #region Mögliche Sachkontonummernerweiterung
                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                                #endregion
                            }
                            else { continue; }
                        }
                        else
                        {
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_P", out index) && !string.IsNullOrEmpty(field[index].Replace("\"", "")))
                            {
                                saldo.AltKonto = field[index].Replace("\"", "");

                                double konto_double;
                                if (Double.TryParse(saldo.AltKonto, out konto_double))
                                    saldo.AltKonto = konto_double.ToString();

                                #region Stufe 2
                                // Personal accounts get no sub-account split. A mapped number with
                                // a dot makes Convert.ToInt64 throw, and the row goes to
                                // ErrorResult.
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                #endregion

                                #region Mögliche Sachkontonummernerweiterung
                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                                #endregion
                            }
                            else { continue; }
                        }
                    }
                    #endregion

                    //Abfrage Eröffnungsbilanz- SV- Konten
                    if (Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred)) { continue; }


                    #region Skipkonten Aufbereitung

                    // The posting account is mapped again from the old number by Ermitteln_Konto.
                    // saldo.KONTO only serves the opening-balance check above.
                    buchung.AltKonto = saldo.AltKonto;

                    double konto;
                    bool skipAufbereiten2;
                    double altkto2;

                    if (double.TryParse(buchung.AltKonto, out konto))
                    {
                        buchung.AltKonto = konto.ToString();
                    }

                    skipAufbereiten2 = false;

                    if (double.TryParse(buchung.AltKonto, out altkto2))
                    {
                        skipAufbereiten2 = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto)).ToString());
                    }
                    else
                    {
                        skipAufbereiten2 = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }


                    if (skipAufbereiten2)
                    {
                        continue;
                    }

                    // Whatever Ermitteln_Konto leaves in UKONTO_KONTO is saved right below and
                    // copied to every posting of this row.
                    buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    if (buchung.Abgelehnt)
                    {
                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                        continue;
                    }

                    // The three values are saved because buchung is replaced by a new object for
                    // each posting below.
                    vorkonto = buchung.AltKonto;
                    savekonto = buchung.KONTO;
                    saveukonto = buchung.UKONTO_KONTO;
                    #endregion

                    // This second check compares the number after Ermitteln_Konto. An
                    // opening-balance account that only appears after the mapping is still
                    // skipped.
                    if (buchung.KONTO == Convert.ToString(faktoren.Neu_Skr_Sv_Deb) || buchung.KONTO == Convert.ToString(faktoren.Neu_Skr_Sv_Kred) || buchung.KONTO == Convert.ToString(faktoren.Neu_Skr_Sv_Sach)) { continue; }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("sv_s", out index))
                    {
                        saldo.EbSoll = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-sv_h", out index))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    // Example: sv_s 500 and EB-sv_h 200 give an opening balance of 300, while sv_s
                    // 0 and EB-sv_h 250 give -250.
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    // Each of the thirteen periods has a debit column s_0nn and a credit column
                    // h_0nn. A name missing from the index leaves that period's value at its
                    // default.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_001", out index))
                    {

                        saldo.Soll01 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_001", out index))
                    {

                        saldo.Haben01 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_002", out index))
                    {

                        saldo.Soll02 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_002", out index))
                    {

                        saldo.Haben02 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_003", out index))
                    {

                        saldo.Soll03 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_003", out index))
                    {

                        saldo.Haben03 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_004", out index))
                    {

                        saldo.Soll04 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_004", out index))
                    {

                        saldo.Haben04 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_005", out index))
                    {

                        saldo.Soll05 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_005", out index))
                    {

                        saldo.Haben05 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_006", out index))
                    {

                        saldo.Soll06 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_006", out index))
                    {

                        saldo.Haben06 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_007", out index))
                    {

                        saldo.Soll07 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_007", out index))
                    {

                        saldo.Haben07 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_008", out index))
                    {

                        saldo.Soll08 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_008", out index))
                    {

                        saldo.Haben08 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_009", out index))
                    {

                        saldo.Soll09 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_009", out index))
                    {

                        saldo.Haben09 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_010", out index))
                    {

                        saldo.Soll10 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_010", out index))
                    {

                        saldo.Haben10 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_011", out index))
                    {

                        saldo.Soll11 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_011", out index))
                    {

                        saldo.Haben11 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_012", out index))
                    {

                        saldo.Soll12 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_012", out index))
                    {

                        saldo.Haben12 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_013", out index))
                    {

                        saldo.Soll13 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_013", out index))
                    {

                        saldo.Haben13 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    // Period 13 has no posting month of its own and is folded into month 12.
                    // Example: Soll12 100 plus Soll13 20 gives 120.
                    saldo.Soll12 = Math.Round((saldo.Soll12 + saldo.Soll13), 2);
                    saldo.Haben12 = Math.Round((saldo.Haben12 + saldo.Haben13), 2);

                    saldo.Soll13 = 0;
                    saldo.Haben13 = 0;
                    // An empty savekonto produces no postings for this row at all.
                    if (!string.IsNullOrEmpty(savekonto))
                    {
                        // The opening balance is posted as key "7" in month 1. Its offset is
                        // chosen by where the old number, times the multiplier, falls in the new
                        // ranges.
                        if (saldo.EbSaldo != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "7";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto

                            // The ledger check uses Multiplikator_Sachkonten and the
                            // personal-account checks use Multiplikator_Personenkonten. Example:
                            // old account 1200 with multiplier 10 is tested as 12000.
                            if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Sachkonten <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                // Saldenliste chooses the same kind of offset account by the
                                // exported type letter. Here it is chosen from the old number
                                // ranges instead.
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach);
                            }
                            else if (Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten >= faktoren.Neu_Skr_Von_Debitoren & Convert.ToInt64(buchung.AltKonto) * faktoren.Multiplikator_Personenkonten <= faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb);
                            }
                            else
                            {
                                buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred);
                            }
                            #endregion

                            // The opening posting keeps the sign of the balance, so a credit
                            // balance gives a negative amount.
                            buchung.BETRAG = saldo.EbSaldo;

                            buchung.WjMonat = 0 + 1;
                            // ToShortDateString and DateTime.Parse both use the current culture,
                            // so the round trip returns the same date in any regional format.
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            // The document number is account plus month, e.g. "1200_3". It is the
                            // same for the debit and credit posting of one month.
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "EB-Vortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        //Datenübernahme Soll und Haben

                        #region Monatssalden
                        if (saldo.Soll01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            // Monthly postings use key "4", while the opening posting above uses
                            // key "7".
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            // Debit amounts are posted as they are, and credit amounts are
                            // negated. Example: Soll01 300 and Haben01 120 for account 1200 give
                            // two postings of 300 and -120, both with document number "1200_1".
                            buchung.BETRAG = saldo.Soll01;

                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();


                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben01 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben01 * -1;

                            buchung.WjMonat = 1;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll02;

                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();


                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben02 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben02 * -1;

                            buchung.WjMonat = 2;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();


                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll03;

                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());


                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben03 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben03 * -1;

                            buchung.WjMonat = 3;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll04;

                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben04 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben04 * -1;

                            buchung.WjMonat = 4;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll05;

                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben05 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben05 * -1;

                            buchung.WjMonat = 5;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll06;

                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben06 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben06 * -1;

                            buchung.WjMonat = 6;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll07;

                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());


                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben07 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben07 * -1;

                            buchung.WjMonat = 7;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll08;

                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());


                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben08 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben08 * -1;

                            buchung.WjMonat = 8;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll09;

                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben09 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben09 * -1;

                            buchung.WjMonat = 9;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll10;

                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());


                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben10 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben10 * -1;

                            buchung.WjMonat = 10;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Soll11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Soll11;

                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        if (saldo.Haben11 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            buchung.BETRAG = saldo.Haben11 * -1;

                            buchung.WjMonat = 11;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (saldo.Soll12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren

                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            // Soll12 already holds the period 13 debit, so this one posting covers
                            // both periods.
                            buchung.BETRAG = saldo.Soll12;

                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }

                        if (saldo.Haben12 != 0)
                        {
                            buchung = new Buchung();
                            unterkonto = new Unterkonto();

                            #region Vorkontrollekopieren
                            buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                            buchung.BUCHUNGSKREIS = zkr;
                            buchung.BUCHUNGSSL = "4";

                            buchung.AltKonto = vorkonto;
                            buchung.KONTO = savekonto;
                            buchung.UKONTO_KONTO = saveukonto;

                            #region gegenkonto_sachkonto
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_VerrechnungsKonto);
                            #endregion

                            // Haben12 likewise already includes the period 13 credit.
                            buchung.BETRAG = saldo.Haben12 * -1;

                            buchung.WjMonat = 12;
                            buchung.BUCHUNGSDATUMTAG = Convert.ToString(faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString());

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();

                            buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                            buchung.BELEGNR = buchung.KONTO + "_" + buchung.WjMonat;
                            buchung.BUCHUNGSTEXT = "Monatsvortrag aus Saldenliste";

                            #endregion
                            // One row can produce up to 25 postings: the opening posting plus a
                            // debit and a credit posting for each of the twelve months.
                            thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                        }
                        #endregion
                    }
                }
                catch (Exception ex)
                {
                    // Postings of this row that were added before the failure stay in
                    // ListeBuchung. Example: a failure while building month 5 leaves months 1 to 4
                    // in place.
                    if (buchung.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            fields.Clear();
        }

        /// <summary>
        /// erzeugt Werte aus der Saldenliste mit Buchungen
        /// </summary>
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // Builds the balance lists in both booking modes. Opening postings are added here only
            // in mode 0.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                Saldo saldo = new Saldo();
                Unterkonto unterkonto = new Unterkonto();
                try
                {

                    // The balances are dated to the end of the fiscal year; the opening postings
                    // below use its start.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Every balance carries the clearing account as Gegenkonto.
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    #region artSaldo
                    int index;
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("typ", out index))
                    {
                        saldo.TypKonto = field[index].Replace("\"", "");
                        if (saldo.TypKonto.ToLower().Equals("s"))
                        {
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_S", out index) && !string.IsNullOrEmpty(field[index].Replace("\"", "")))
                            {
                                saldo.AltKonto = field[index].Replace("\"", "");
                                double konto_double;
                                if (Double.TryParse(saldo.AltKonto, out konto_double))
                                    saldo.AltKonto = konto_double.ToString();

                                #region Stufe 2
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                string[] result4 = saldo.KONTO.Split(new char[] { '.' });
                                if (result4.Length > 1)
                                {
                                    saldo.KONTO = result4[0];
                                }
                                #endregion

                                #region Mögliche Sachkontonummernerweiterung
                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                                #endregion
                            }
                            else { continue; }
                        }
                        else
                        {
                            if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("ktonr_P", out index) && !string.IsNullOrEmpty(field[index].Replace("\"", "")))
                            {
                                saldo.AltKonto = field[index].Replace("\"", "");

                                double konto_double;
                                if (Double.TryParse(saldo.AltKonto, out konto_double))
                                    saldo.AltKonto = konto_double.ToString();

                                #region Stufe 2
                                saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);
                                #endregion

                                #region Mögliche Sachkontonummernerweiterung
                                saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                                #endregion
                            }
                            else { continue; }
                        }
                    }
                    #endregion

                    //Abfrage Eröffnungsbilanz- SV- Konten
                    if (Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Sach) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Deb) | Convert.ToInt64(saldo.KONTO).Equals(faktoren.Neu_Skr_Sv_Kred)) { continue; }

                    #region Skipkonten Aufbereitung

                    // Unlike the posting reader, there is no second check after a remapping. Only
                    // saldo.KONTO is compared with the opening-balance accounts, and the skip test
                    // uses the old number.
                    bool skipAufbereiten2;
                    double altkto2;

                    skipAufbereiten2 = false;
                    if (double.TryParse(saldo.AltKonto, out altkto2))
                    {
                        skipAufbereiten2 = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(saldo.AltKonto)).ToString());
                    }
                    else
                    {
                        skipAufbereiten2 = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                    }


                    if (skipAufbereiten2)
                    {
                        // A skipped account appears in none of the balance lists and gets no
                        // opening posting.
                        continue;
                    }
                    #endregion

                    // The debit opening value comes from "sv_s" and the credit value from
                    // "EB-sv_h". A name that is missing from the index leaves that value at 0.
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("sv_s", out index))
                    {
                        saldo.EbSoll = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB-sv_h", out index))
                    {
                        saldo.EbHaben = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    saldo.EbSaldo = Math.Round(saldo.EbSoll - saldo.EbHaben, 2);

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_001", out index))
                    {

                        saldo.Soll01 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_001", out index))
                    {

                        saldo.Haben01 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_002", out index))
                    {

                        saldo.Soll02 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_002", out index))
                    {

                        saldo.Haben02 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_003", out index))
                    {

                        saldo.Soll03 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_003", out index))
                    {

                        saldo.Haben03 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_004", out index))
                    {

                        saldo.Soll04 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_004", out index))
                    {

                        saldo.Haben04 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_005", out index))
                    {

                        saldo.Soll05 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_005", out index))
                    {

                        saldo.Haben05 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_006", out index))
                    {

                        saldo.Soll06 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_006", out index))
                    {

                        saldo.Haben06 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_007", out index))
                    {

                        saldo.Soll07 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_007", out index))
                    {

                        saldo.Haben07 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_008", out index))
                    {

                        saldo.Soll08 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_008", out index))
                    {

                        saldo.Haben08 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_009", out index))
                    {

                        saldo.Soll09 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_009", out index))
                    {

                        saldo.Haben09 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_010", out index))
                    {

                        saldo.Soll10 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_010", out index))
                    {

                        saldo.Haben10 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_011", out index))
                    {

                        saldo.Soll11 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_011", out index))
                    {

                        saldo.Haben11 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_012", out index))
                    {

                        saldo.Soll12 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_012", out index))
                    {

                        saldo.Haben12 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("s_013", out index))
                    {

                        saldo.Soll13 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("h_013", out index))
                    {

                        saldo.Haben13 = Math.Round(Convert.ToDouble(field[index].Replace("\"", ""), culture), 2);
                    }

                    saldo.Soll12 = Math.Round((saldo.Soll12 + saldo.Soll13), 2);
                    saldo.Haben12 = Math.Round((saldo.Haben12 + saldo.Haben13), 2);

                    saldo.Soll13 = 0;
                    saldo.Haben13 = 0;

                    // The annual movement is the sum of months 1 to 12, with month 13 already
                    // merged into 12. The end balance is the opening balance plus the movement.
                    // Example: EB 100, debit 50, credit 30 gives 120.
                    saldo.JvkzSoll = Math.Round((saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12), 2);
                    saldo.JvkZHaben = Math.Round((saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12), 2);
                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll - saldo.JvkZHaben), 2);
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);

                    // A balance whose number has no master record keeps BEZEICHNUNG unset.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.KONTO];
                    }


                    // A type other than s, d or k is added to no balance list.
                    if (saldo.TypKonto.ToLower().Equals("s"))
                    {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (saldo.TypKonto.ToLower().Equals("d"))
                    {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else if (saldo.TypKonto.ToLower().Equals("k"))
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }



                    #region SKEB
                    // Opening-balance postings are made here only in journal mode (0). In
                    // balance-list mode Buchungen_Saldenliste has already written them.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        // The opening posting is dated to the start of the fiscal year, while the
                        // balance itself carries Wj_Ende.
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        buchung.WjMonat = 0 + 1;
                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        buchung.AltKonto = saldo.AltKonto;
                        // The posting account comes from Ermitteln_Konto on the old number, the
                        // same call the journal reader uses.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        #region Skipkonten Aufbereitung

                        bool skipAufbereiten3;
                        double altkto3;

                        skipAufbereiten3 = false;


                        if (double.TryParse(buchung.AltKonto, out altkto3))
                        {
                            skipAufbereiten3 = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto)).ToString());
                        }
                        else
                        {
                            skipAufbereiten3 = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        if (skipAufbereiten3)
                        {
                            // A skipped account leaves this row, but its balance entry was already
                            // added to the balance lists above.
                            continue;
                        }
                        #endregion

                        // All opening postings from this reader share the document number "SV" and
                        // key "7".
                        buchung.BELEGNR = "SV";
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // Example: EbSoll 0 and EbHaben 250 give an amount of -250.
                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        #region Saldogegenkonto

                        // The offset balance-carry account depends on the exported type. A type
                        // other than s, d or k leaves the offset empty.
                        if (saldo.TypKonto.ToLower().Equals("s"))
                        {
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Sach);
                        }
                        else if (saldo.TypKonto.ToLower().Equals("d"))
                        {
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Deb);
                        }
                        else if (saldo.TypKonto.ToLower().Equals("k"))
                        {
                            buchung.GEGENKONTO = Convert.ToString(faktoren.Neu_Skr_Sv_Kred);
                        }
                        #endregion
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // On "OK" the next row follows. Any other answer ends the reader and skips the
                    // sorting below.
                    if (saldo.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            fields.Clear();

            #region Sortierung
            // The balance lists are sorted by new number, so every KONTO must convert to long.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            #endregion
        }

        /// <summary>
        /// erzeugt Offene Posten
        /// </summary>
		private void OffenePosten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            #region Deklaration
            // Amounts are read with en-US rules, and the columns come from Dict_Offeneposten.
            CultureInfo culture = CultureInfo.CreateSpecificCulture("en-US");
            List<string[]> fields = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int z1 = 0;
            #endregion
            foreach (string[] field in fields.Skip(1))
            {
                #region Datenerfassung
                z1 += 1;
                OffenerPosten pop = new OffenerPosten();
                try
                {
                    // The open items get today's date as the posting date, not a date from the
                    // export.
                    pop.BUCHUNGSDATUMTAG = Convert.ToString(DateTime.Today.ToShortDateString());
                    pop.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;
                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("ktonr_P", out index))
                    {
                        pop.AltKonto = field[index].Replace("\"", "");
                        double konto_double;
                        if (Double.TryParse(pop.AltKonto, out konto_double))
                            pop.AltKonto = konto_double.ToString();
                        // Open items are mapped with Konverter_Konto_Kontenplan for all types, and
                        // any sub-account part after a dot is dropped.
                        pop.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(pop.AltKonto, faktoren.KrWechselAktiv);
                        string[] result4 = pop.KONTO.Split(new char[] { '.' });
                        if (result4.Length > 1)
                        {
                            pop.KONTO = result4[0];
                        }
                        pop.NEU_KontoNummernErweiternKonto(Convert.ToInt64(pop.KONTO), pop.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("typ", out index))
                    {
                        pop.TypKonto = field[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("opbelegdat", out index))
                    {
                        string rawDate = field[index].Replace("\"", "");
                        // Items whose document date is not in 8-character yyyyMMdd form are
                        // dropped. The sorting below converts BELEGDATUM, so every kept item needs
                        // a valid date.
                        if (rawDate.Length == 8)
                        {
                            string sJahr = rawDate.Substring(0, 4);
                            string sMonat = rawDate.Substring(4, 2);
                            string sTag = rawDate.Substring(6, 2);
                            pop.BELEGDATUM = sTag + "." + sMonat + "." + sJahr;
                        }
                        else
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("opbelegnr", out index))
                    {
                        pop.BELEGNR = field[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("gesrest", out index))
                    {
                        // The open amount is taken without rounding, unlike the balance amounts.
                        pop.BETRAG = Convert.ToDouble(field[index].Replace("\"", ""), culture);
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("optext_001", out index))
                    {
                        // Unlike the journal text, semicolons are kept and no key is put in front.
                        // If optext_001 is the last column, field[index + 1] is out of range, and
                        // the row goes to ErrorResult.
                        pop.BUCHUNGSTEXT = field[index].Replace("\"", "") + field[index + 1].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("valdat", out index))
                    {
                        string rawDate = field[index].Replace("\"", "");
                        if (rawDate.Length == 8)
                        {
                            string sJahr = rawDate.Substring(0, 4);
                            string sMonat = rawDate.Substring(4, 2);
                            string sTag = rawDate.Substring(6, 2);
                            pop.VALUTADATUM = sTag + "." + sMonat + "." + sJahr;
                        }
                        else
                        {
                            // An unusable value date gives an empty string instead of dropping the
                            // item.
                            pop.VALUTADATUM = string.Empty;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("mahndat", out index))
                    {
                        string rawDate = field[index].Replace("\"", "");
                        if (rawDate.Length == 8)
                        {
                            string sJahr = rawDate.Substring(0, 4);
                            string sMonat = rawDate.Substring(4, 2);
                            string sTag = rawDate.Substring(6, 2);
                            pop.MahnDatum = sTag + "." + sMonat + "." + sJahr;
                        }
                        else
                        {
                            pop.MahnDatum = string.Empty;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Offeneposten.TryGetValue("mahnstufe", out index))
                    {
                        pop.Mahnstufe = field[index].Replace("\"", "");
                    }

                    // All open items use key "90". The offset account depends on the type s, d or
                    // k, and other types are not added to any list.
                    pop.BUCHUNGSSL = "90";
                    // Without a label in Dict_Beschriftungen, KURZBEZ becomes an empty string.
                    string kbz = string.Empty;

                    if (pop.TypKonto.ToLower().Equals("s"))
                    {
                        // For s and d the type is rewritten in upper case.
                        pop.TypKonto = "S";

                        if (Dict_Beschriftungen.ContainsKey(pop.KONTO))
                        {
                            kbz = Dict_Beschriftungen[pop.KONTO];
                        }
                        pop.KURZBEZ = kbz;

                        pop.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Sachkonten;

                        thirdPartyProvidersImport.ListeOpSachkonten.Add(pop);
                        // Each item goes into its type list and into ListeOffenePosten.
                        thirdPartyProvidersImport.ListeOffenePosten.Add(pop);
                    }
                    else if (pop.TypKonto.ToLower().Equals("d"))
                    {
                        pop.TypKonto = "D";
                        if (Dict_Beschriftungen.ContainsKey(pop.KONTO))
                        {
                            kbz = Dict_Beschriftungen[pop.KONTO];
                        }
                        pop.KURZBEZ = kbz;

                        pop.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Debitoren;

                        thirdPartyProvidersImport.ListeOpDebitoren.Add(pop);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(pop);
                    }
                    else if (pop.TypKonto.ToLower().Equals("k"))
                    {
                        // The supplier type is not rewritten, so it keeps the case read from the
                        // file, "k" or "K".
                        if (Dict_Beschriftungen.ContainsKey(pop.KONTO))
                        {
                            kbz = Dict_Beschriftungen[pop.KONTO];
                        }
                        pop.KURZBEZ = kbz;

                        pop.GEGENKONTO = faktoren.Neu_Skr_Verrechnung_Op_Kreditoren;
                        
                        thirdPartyProvidersImport.ListeOpKreditoren.Add(pop);
                        thirdPartyProvidersImport.ListeOffenePosten.Add(pop);
                    }
                }
                catch (Exception ex)
                {
                    if (pop.ErrorResult(ex, z1).ToString() == "OK") { continue; } else { return; }
                }
                #endregion
            }
            fields.Clear();

            #region Sortierung
            // Items are ordered by account and then by document date. Convert.ToDateTime uses the
            // current culture to read "dd.MM.yyyy".
            thirdPartyProvidersImport.ListeOpDebitoren =
                thirdPartyProvidersImport.ListeOpDebitoren
                    .OrderBy(konto => Convert.ToInt64(konto.KONTO))
                    .ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();

            thirdPartyProvidersImport.ListeOpKreditoren =
                thirdPartyProvidersImport.ListeOpKreditoren
                    .OrderBy(konto => Convert.ToInt64(konto.KONTO))
                    .ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();

            // ListeOffenePosten is not sorted here and keeps file order.
            thirdPartyProvidersImport.ListeOpSachkonten =
                thirdPartyProvidersImport.ListeOpSachkonten
                    .OrderBy(konto => Convert.ToInt64(konto.KONTO))
                    .ThenBy(datum => Convert.ToDateTime(datum.BELEGDATUM)).ToList();
            #endregion
        }

        #endregion
    }
}
