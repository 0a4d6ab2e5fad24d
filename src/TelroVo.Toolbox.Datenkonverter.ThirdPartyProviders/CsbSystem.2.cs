/*
 * Recognises a third-party export made of an fb-daten CSV file and an index.xml, reads the client
 * data from the index's DataSupplier entries, and turns the CSV rows into account master data and
 * postings. The constant properties report which import options this provider enables and
 * preselects. DatenEinlesen drives the read: it locates the fb-daten file, builds the
 * field-name-to-column map from index.xml, then reads accounts through Kontenstamm or only the
 * skip accounts through SammelkontenErmitteln, and finally reads postings through
 * Verrechnungskonto_Buchungen. The column map in Dict_Buchungen and the skip-account dictionary of
 * the old chart are shared between these steps, so the map must exist before any CSV pass and the
 * skip accounts before the posting pass. Results go into the lists of the
 * ThirdPartyProvidersImport passed in, and row errors are answered through dialogs that can end a
 * pass early.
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
    /// Holds no read state of its own beyond the three settable flags and the encoding; everything
    /// read from the files goes into the ThirdPartyProvidersImport and Kontenrahmen objects passed
    /// to the methods.
    /// </summary>
    class CsbSystem : IThirdPartyProvider
    {
        /// <summary>
        /// Postings are processed against a clearing account, as in Verrechnungskonto_Buchungen.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }

        public Boolean Automatically { get; set; }
        public Boolean cbx_Aufbereitung_Enabled { get; set; }
        public Boolean Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Controlling and tax-key management both return false, so this provider reports neither
        /// feature.
        /// </summary>
        public Boolean Controlling_Verwaltung { get { return false; } }
        public Boolean Steuerschluessel_Verwaltung { get { return false; } }
        public Boolean chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public Boolean chk_Anlagenbuchhaltung_Checked { get { return false; } }
        /// <summary>
        /// Each import option is a pair of Enabled and Checked getters; postings, debtors,
        /// financial accounting, creditors and general ledger accounts return true for both.
        /// </summary>
        public Boolean chk_Buchungen_Enabled { get { return true; } }
        public Boolean chk_Buchungen_Checked { get { return true; } }
        public Boolean chk_Debitoren_Enabled { get { return true; } }
        public Boolean chk_Debitoren_Checked { get { return true; } }
        public Boolean chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public Boolean chk_Finanzbuchhaltung_Checked { get { return true; } }
        public Boolean chk_Kreditoren_Enabled { get { return true; } }
        public Boolean chk_Kreditoren_Checked { get { return true; } }
        /// <summary>
        /// The client option is the only pair that is checked but not enabled.
        /// </summary>
        public Boolean chk_Mandant_Enabled { get { return false; } }
        public Boolean chk_Mandant_Checked { get { return true; } }
        /// <summary>
        /// Open-item lists and balance lists return false for both getters, as do asset accounting
        /// above and document preparation below.
        /// </summary>
        public Boolean chk_OpListen_Enabled { get { return false; } }
        public Boolean chk_OpListen_Checked { get { return false; } }
        public Boolean chk_Sachkonten_Enabled { get { return true; } }
        public Boolean chk_Sachkonten_Checked { get { return true; } }
        public Boolean chk_SaldenListen_Enabled { get { return false; } }
        public Boolean chk_SaldenListen_Checked { get { return false; } }
        public Boolean Dokumente_Aufbereiten { get { return false; } }
        /// <summary>
        /// FreieFelder returns true; the posting pass fills free field 1 with the raw contra
        /// account and free field 2 with its converted form.
        /// </summary>
        public Boolean FreieFelder { get { return true; } }
        public Boolean skipKonten_Standard { get { return false; } }

        /// <summary>
        /// Every prefix switch returns false and both prefix values are 0, so this provider sets no
        /// debtor or creditor account prefix.
        /// </summary>
        public Boolean Praefix_Freischalten { get { return false; } }
        public Boolean Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public Boolean Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public Boolean Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public Boolean Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public Int32 Praefix_Txt_Debitoren_Value { get { return 0; } }
        public Int32 Praefix_Txt_Kreditoren_Value { get { return 0; } }

        /// <summary>
        /// The class does not override ToString, so this is the namespace-qualified type name;
        /// Split('.').Last() on it gives CsbSystem, which is stored as the client's Provider and
        /// passed to the year-count error.
        /// </summary>
        public String NameDerKlasse { get{ return ToString(); } }

        #region Ermittlung der Provider aus den übergebenen CMP Daten

        /// <summary>
        /// prüfen ob die übergebenen Dateien aus CSB-System stammen
        /// ... dazu müssen fb-daten und index.xml vorhanden sein
        /// </summary>
        /// <param name="FremdanbieterInfos">Lister der Fremdanbieterinformationen</param>
        /// <returns></returns>
        /// 
        public Boolean CanConvert(IEnumerable<String> FremdanbieterInfos)
        {
            // Detection needs both markers among the given paths: a file name containing fb-daten
            // in any case, and a file named exactly index.xml in any case. Only the file name part
            // is tested, never the folder or the content. Example: FB-Daten.csv with Index.XML
            // gives true; the CSV alone gives false; an empty list gives false.
            String FB_StwinExport = "fb-daten";
            String index_xml = "index.xml";

            Boolean fb_stw = false;
            Boolean indexXML = false;

            foreach (String fileName in FremdanbieterInfos)
            {
                // FileInfo is used only to take the name part of the path, so the file does not
                // have to exist for the test; an empty path string makes the constructor throw.
                System.IO.FileInfo InfoFile = new System.IO.FileInfo(fileName);

                if (InfoFile.Name.ToLower().Contains(FB_StwinExport))
                    fb_stw = true;

                if (InfoFile.Name.ToLower().Equals(index_xml))
                    indexXML = true;
            }

            return fb_stw && indexXML;
        }


        /// <summary>
        /// CSB System Software Vertriebs GmbH
        /// </summary>
        /// <returns></returns>
        /// 
        public List<String> EmbeddedProvider()
        {
            // Returns a new list with the single provider name each time; SetControls matches
            // against this list.
            return new List<String> { "CSB-System" };
        }

        /// <summary>
        /// prüft, ob der ProviderName hier verwendet wird und setzt
        /// bei bestätigung die Controls aus den Einstellungen
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        /// 
        public Boolean SetControls(String ProviderName)
        {
            // The result comes from the comparison alone and nothing else is changed; the match is
            // exact and case-sensitive, so a name differing only in case, or null, gives false.
            Boolean OK = false;

            foreach (String InletValue in EmbeddedProvider())
            {
                if (InletValue == ProviderName)
                {
                    OK = true;
                    break;
                }
            }

            return OK;
        }
        #endregion

        #region Mandantenstamm aus Writschaftsjahr/Buchungsjahr

        /// <summary>
        /// Aufbauen des Mandantenstamms wenn dieser noch nicht im Zeitraame vorhanden ist
        /// </summary>
        /// <param name="ProviderName">das ist eigentlich der Name des Ordners</param>
        /// <param name="PathZeitraum"></param>
        /// <returns></returns>
        /// 
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
        {
            #region Variable

            // Builds a list with exactly one Mandantenstamm on every normal return. The manual
            // check or the automatic mode decides Result first; with a usable result the client
            // name and location come from index.xml, and saved client data from dtb_mandant2.csv
            // is applied last unless the manual-check dialog ends the method early.
            Analyse analyse = new Analyse();

            List<Mandantenstamm> ListeMandantenstamm = new List<Mandantenstamm>();

            Mandantenstamm mandant = new Mandantenstamm();

            #endregion

            // Only the exact lowercase string manuell selects the manual check; any other value,
            // including null, skips it and sets Result to true.
            if (ErkennungArt == "manuell")
            {
                // FremdanbieterCheckManuell fills mandant, including Result, which the branch
                // below reads.
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandant);

            }
            else
            {
                mandant.Result = true;
            }

            // When the manual check failed, ErrorResult decides: OK returns the client at once
            // with an empty number; any other answer falls past the else branch to the saved-data
            // step and returns the client as it stands.
            if (mandant.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {

                    mandant.Mandantennummer = string.Empty;

                    ListeMandantenstamm.Add(mandant);

                    return ListeMandantenstamm;
                }
            }
            else
            {
                //  vvvv Kundendaten ermitteln vvvvv
                #region Start Variable
                String search_File_1 = "index.xml";
                List<String> Liste_Store = new List<String>();

                #endregion


                // Searches the whole period folder tree; with no match the list is empty, First in
                // the try block below throws, and the catch reports it and sets Result to false.
                Liste_Store = Directory.EnumerateFiles(PathZeitraum, search_File_1.ToLower(), SearchOption.AllDirectories).ToList();

                // More than one index.xml means several years were exported together; this is
                // reported and an empty client number is returned.
                if (Liste_Store.Count > 1)
                {
                    // Error_AnzahlJahre_Result receives the number of index files found and the
                    // short class name; its return value is not used further here.
                    mandant.Error_AnzahlJahre_Result(Liste_Store.Count, NameDerKlasse.Split('.').Last()).ToString();

                    Liste_Store.Clear();

                    mandant.Mandantennummer = String.Empty;

                    mandant.Result = false;

                    ListeMandantenstamm.Add(mandant);

                    return ListeMandantenstamm;
                }

                try
                {
                    //*************************************** einlesen der Daten
                    String filepath = Liste_Store.First();

                    // Taking the Parent of the file path gives the folder that holds the first
                    // index.xml found; this folder is stored as PathOriginalFibu below.
                    DirectoryInfo pathZeitraum = new DirectoryInfo(filepath);

                    pathZeitraum = pathZeitraum.Parent;


                    // Only if an index.xml exists under exactly this name in that folder is the
                    // XML loaded; otherwise the client keeps Result true with no name or location
                    // set.
                    if (File.Exists(Path.Combine(pathZeitraum.FullName, search_File_1)))
                    {
                        DirectoryInfo pathOriginalFiles = new DirectoryInfo(pathZeitraum.FullName);

                        List<String> node = new List<String>();
                        XmlDocument xmldoc = new XmlDocument();

                        xmldoc.Load(filepath);
                        // GetElementsByTagName returns DataSupplier elements at any depth below
                        // the root, in document order.
                        XmlNodeList xn = xmldoc.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (Int32 i = 0; i < xn.Count; i++)
                        {
                            // Slashes are removed so that closing tags like "</Name>" become
                            // "<Name>"; splitting on the three opening tags then puts name,
                            // location and comment at positions 1, 3 and 5. This relies on that
                            // tag order and on the values containing no slash.
                            node.Add(xn[i].InnerXml.Replace("/", ""));
                        }

                        // With several DataSupplier entries the same mandant is overwritten on
                        // each pass, so the last entry's name and location remain; with none, no
                        // name is set and Result stays true.
                        for (Int32 i = 0; i < node.Count; i++)
                        {
                            string[] split = new string[] { "<Name>", "<Location>", "<Comment>" };

                            // Example: the slash-free text <Name>A &amp;
                            // B<Name><Location>X<Location><Comment>C<Comment> splits into seven
                            // parts, with A &amp; B at index 1, X at 3 and C at 5, and the name
                            // becomes A und B. An entry missing one of the tags yields fewer
                            // parts, the index throws, and the catch below handles it.
                            String[] split2 = node[i].Split(split, StringSplitOptions.None);

                            // The ampersand arrives XML-escaped in InnerXml and is written as
                            // "und".
                            String name = split2[1].Replace("&amp;", "und");
                            String location = split2[3];
                            String comment = split2[5];

                            // Name1 and Kurzbezeichnung both receive the same name; Provider gets
                            // the short class name.
                            mandant.Name1 = name;
                            mandant.Kurzbezeichnung = name;
                            mandant.Ort = location;
                            mandant.PathOriginalFibu = pathOriginalFiles.FullName;
                            mandant.Provider = NameDerKlasse.Split('.').Last();


                            mandant.Result = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in this block, such as a malformed XML file, an empty search
                    // result or a short split, is shown as an information box and marks the client
                    // as failed, yet the method still goes on to the saved-data step.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);

                    mandant.Result = false;
                }
                //  ^^^^ Kundendaten ermitteln ^^^^^
            }

            // Saved client master data found in dtb_mandant2.csv is applied to the result
            // afterwards, in either detection mode.
            List<String> Liste_Mandant_2 = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            // The whole list of matching paths is passed on, not only the first one, and the call
            // runs after the index data so that its values are applied on top.
            if (Liste_Mandant_2.Count > 0)
            {
                mandant.MandantenstammGespeichert(mandant, Liste_Mandant_2);
            }

            ListeMandantenstamm.Add(mandant);

            return ListeMandantenstamm;
        }
        #endregion

        #region Einlesen der Daten
        /// <summary>
        /// Only CSV files below Path_Import are scanned, matched on the lower-case file name.
        /// Without an fb-daten file the field map is still built, but no CSV pass runs and this
        /// method shows no message of its own.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo InfoFile;

            String full_FilePath = String.Empty;

            foreach (String fi in Directory.EnumerateFiles(faktoren.Path_Import, ("*.csv"), SearchOption.AllDirectories))
            {
                InfoFile = new FileInfo(fi);

                if (InfoFile.Name.ToLower().Contains("fb-daten"))
                {
                    full_FilePath = InfoFile.FullName;
                }

            }

            // The field map must be built before either read, because every column is looked up by
            // its index.xml field name. With several fb-daten files, only the last one enumerated
            // is used.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // The two skip-account builders exclude each other: when any of the general ledger,
            // debtor or creditor options is set, Kontenstamm collects the skip accounts while
            // reading master data; only when none is set and postings are wanted does
            // SammelkontenErmitteln collect them alone.
            if (faktoren.Chk_Sachkonten || faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren)
            {
                if (!String.IsNullOrEmpty(full_FilePath))
                {
                    Kontenstamm(full_FilePath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
            else if (faktoren.Chk_Buchungen && !String.IsNullOrEmpty(full_FilePath))
            {
                SammelkontenErmitteln(full_FilePath, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The posting pass reads the same file a second time and comes last, so it sees the
            // skip accounts built by either pass above.
            if (faktoren.Chk_Buchungen)
            {
                if (!String.IsNullOrEmpty(full_FilePath))
                {
                    Verrechnungskonto_Buchungen(full_FilePath, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                }
            }
        }
        /// <summary>
        /// Maps each field name of the fb-daten table in index.xml to its column position, counting
        /// only fields that have a Name; if a name repeats, the first position is kept.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The map is replaced on every call, so fields from an earlier import never carry
            // over; it stays empty when no index.xml exists below Path_Import.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<String, Int32>();

            String search_File_1 = "index.xml";

            List<String> Liste_Store = new List<String>();

            // Only the first index.xml enumerated is used, even when several exist in the tree.
            Liste_Store = Directory.EnumerateFiles(faktoren.Path_Import, (search_File_1.ToLower()), SearchOption.AllDirectories).ToList();

            if (Liste_Store.Count > 0)
            {
                DirectoryInfo pathInfo = new DirectoryInfo(Liste_Store.First());

                pathInfo = pathInfo.Parent;

                if (File.Exists(Path.Combine(pathInfo.FullName, search_File_1)))
                {
                    XmlDocument doc0 = new XmlDocument();

                    try
                    {
                        doc0.Load(Path.Combine(pathInfo.FullName, search_File_1));

                        // //Media//Table selects every Table below any Media element anywhere in
                        // the document; each table whose URL contains fb-daten adds its fields,
                        // and positions restart at 0 for each such table, so a new name from a
                        // second matching table gets its position within that table.
                        foreach (XmlNode nodeMedia in doc0.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // A Table without a URL node throws here and ends the whole index read
                            // through the error message below.
                            if (((nodeMedia.SelectSingleNode("URL").InnerText) ?? "").ToLower().Contains("fb-daten"))
                            {
                                XmlNode node1;
                                // VariableLength holds the column definitions in file order; if it
                                // is missing, node1 is null, enumerating it throws, and the empty
                                // catch below leaves this table without fields while the other
                                // tables are still read.
                                node1 = nodeMedia.SelectSingleNode("VariableLength");

                                try
                                {
                                    // Example: children Konto, a node without Name, and Saldo map
                                    // Konto to 0 and Saldo to 1, because the nameless node is
                                    // skipped before i is increased.
                                    Int32 i = 0;
                                    foreach (XmlNode node2 in node1.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = node2.SelectSingleNode("Name").InnerText;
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
                                catch (Exception)
                                {

                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // This catch covers loading and parsing index.xml as well as a Table
                        // without URL; it only reports, so the map keeps whatever was added before
                        // the failure and DatenEinlesen carries on with it.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine +
                            "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine +
                            "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml",
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                Liste_Store.Clear();
            }

            // An empty map still lets the callers continue; every row is then skipped, because no
            // "Konto" field exists.
            if (thirdPartyProvidersImport.Dict_Buchungen.Count == 0)
            {
                MessageBox.Show("Es konnten keine Buchungsinformationen aus der index.xml ausgelesen werden. Bitte erstellen Sie eine GDPdU Ausgabe nur für die Finanzbuchhaltung.", "Fehler in den Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        /// <summary>
        /// Builds only the skip accounts from the collective accounts of the personal accounts,
        /// for when postings are read without master data.
        /// </summary>
        private void SammelkontenErmitteln(String path, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The dictionary is cleared before the field check, so entries from an earlier import
            // are gone even when the check below returns early.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            Int32 kontoIndex, sammelIndex;
            // Konto and Sammelkonto must be mapped, and Sammelkonten-Bezeichnung must exist in the
            // map although its value is not read here; if any is missing, the skip dictionary
            // stays empty.
            if (!thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out kontoIndex) || !thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out sammelIndex) || !thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("Sammelkonten-Bezeichnung"))
                return;

            // Rows come from Faktoren.PrepareData, split on semicolons and decoded with the
            // encoding property.
            foreach (String[] MyCSV_Feld in Faktoren.PrepareData(path, new String[] { ";" }, encoding))
            {
                // Rows too short for either column are ignored, as are rows whose account without
                // quotes is not exactly five characters; e.g. a quoted 12345 passes and 1200 does
                // not. Unlike Kontenstamm, no label is checked, so the collective account of every
                // five-character account is recorded.
                if (MyCSV_Feld.Length <= Math.Max(kontoIndex, sammelIndex) || MyCSV_Feld[kontoIndex].Replace("\"", "").Length != 5)
                    continue;

                String sammelkonto = MyCSV_Feld[sammelIndex].Replace("\"", "");
                // Empty collective accounts and repeats are not added; the key is the raw text
                // with quotes removed.
                if (!String.IsNullOrEmpty(sammelkonto) && !kontenrahmen_Alt.dictSkipkonten.ContainsKey(sammelkonto))
                    kontenrahmen_Alt.dictSkipkonten.Add(sammelkonto, 0);
            }
        }
        private void Kontenstamm(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The skip accounts are rebuilt from this file's collective accounts, so this must run
            // before the postings are read.
            kontenrahmen_Alt.dictSkipkonten.Clear();

            List<String[]> MyCSV_Satz = Faktoren.PrepareData(path, new String[] { ";" }, encoding);

            // Dict_check holds converted new account numbers, not raw ones, so two old accounts
            // that map to the same new number keep only the first.
            Dictionary<String, Int32> Dict_check = new Dictionary<String, Int32>();

            // Sätze counts every row from 1, including rows skipped later, and is the row number
            // shown in the error dialog.
            Int32 Sätze = 0;
            foreach (String[] MyCSV_Feld in MyCSV_Satz)
            {
                // New objects are made per row so that no values carry over between rows;
                // unterkonto is listed only if its SATZARTUKTO reads UK after the subaccount step.
                Sachkonto sachkonto = new Sachkonto();
                Personenkonto personenkonto = new Personenkonto();
                Unterkonto unterkonto = new Unterkonto();

                Sätze = Sätze + 1;
                try
                {
                    // Each general ledger account is dated at the fiscal-year start and tagged
                    // with the new client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    Int32 value;
                    // Without a mapped Konto column every row is skipped; a row shorter than the
                    // Konto position throws and goes to the error dialog.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out value))
                    {
                        sachkonto.AltKonto = MyCSV_Feld[value].Replace("\"", "");
                    }
                    else
                        continue;

                    // The label is optional; without it KURZBEZ and BEZEICHNUNG keep their
                    // defaults, and personal accounts copy those defaults.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontenbezeichnung_1", out value))
                    {
                        sachkonto.KURZBEZ = MyCSV_Feld[value].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }

                    // Only five-character account numbers are personal accounts; every other
                    // length is a general ledger account. The label of the collective account
                    // decides debtor or creditor: receivables labels mean debtor, anything else,
                    // including an empty label, means creditor.
                    if (sachkonto.AltKonto.Length == 5)
                    {

                        personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                        personenkonto.AltKonto = sachkonto.AltKonto;

                        // Without a "Sammelkonten-Bezeichnung" field, five-character accounts are
                        // neither debtors nor creditors and are dropped without a notice.
                        if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonten-Bezeichnung", out value))
                        {
                            var sammelkonto = MyCSV_Feld[value].Replace("\"", "");

                            // Matching is on lower-case substrings, e.g. Kundenforderungen Inland
                            // or Forderungen aus Lieferung und Leistung count as debtor labels.
                            if ((sammelkonto.ToLower().Contains("kundenforderungen")) || (sammelkonto.ToLower().Contains("forderungen aus lieferung und leist")))
                            {
                                Double Konto_Double;

                                // Parsing through double and back drops leading zeros, e.g. 01234
                                // becomes 1234; the five-character test has already been made on
                                // the raw value, so the shorter result is still handled as a
                                // personal account.
                                if (double.TryParse(personenkonto.AltKonto, out Konto_Double))
                                {
                                    personenkonto.AltKonto = Konto_Double.ToString();
                                }

                                // The old number is mapped into the new chart by
                                // Konverter_Konto_Personenkonten, which also receives whether a
                                // chart change is active; the result is text and is checked just
                                // below.
                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                                Double Konto_Double_2;
                                // If the converted number is not numeric, the account is reported
                                // as rejected only when no chart-of-accounts change is active;
                                // with a change active, it is skipped silently.
                                if (!Double.TryParse(personenkonto.KONTO, out Konto_Double_2))
                                {
                                    if (!faktoren.KrWechselAktiv)
                                    {
                                        personenkonto.Abgelehnt = true;

                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }

                                    continue;
                                }

                                // The multiplier widens the account number, e.g. 12345 times 10
                                // gives 123450, and the result must then fall between the debtor
                                // start and the creditor end of the new chart.
                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                // One inclusive range, from Neu_Skr_Von_Debitoren to
                                // Neu_Skr_Bis_Kreditoren, applies to debtors and creditors alike;
                                // e.g. with 10000 and 99999 the value 123450 fails. A numeric
                                // result with decimals makes Convert.ToInt64 throw, which sends
                                // the row to the error dialog.
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    // Confirming the dialog reports the account and goes on; any
                                    // other answer stops reading master data altogether, and the
                                    // final sort is skipped.
                                    if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }

                                    return;
                                }

                                personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                                personenkonto.KURZBEZ = sachkonto.KURZBEZ;

                                // UST-ID is optional and copied as raw text with quotes removed.
                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST-ID", out value))
                                {
                                    personenkonto.USTID = MyCSV_Feld[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out value))
                                {
                                    personenkonto.VERDICHTKONTO = MyCSV_Feld[value].Replace("\"", "");

                                    if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        // The collective account is recorded as a skip account so
                                        // that its postings are later left out in
                                        // Verrechnungskonto_Buchungen, and it is recorded before
                                        // conversion, in its raw form.
                                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                                        {
                                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                                        }
                                    }
                                }


                                if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                {
                                    // The collective account is converted with
                                    // Konverter_Konto_Kontenplan, not with the personal-account
                                    // converter used for the account itself.
                                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                                    String[] Split_Verdichtkonto;
                                    // A converted collective account like "1400.1" is cut to the
                                    // part before the point before being extended.
                                    Split_Verdichtkonto = personenkonto.VERDICHTKONTO.Split('.');
                                    if (Split_Verdichtkonto.Length > 1)
                                    {
                                        personenkonto.VERDICHTKONTO = Split_Verdichtkonto[0];
                                    }

                                    if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        // VerdichtungskontoErweitern receives the integer
                                        // collective account together with faktoren; a value that
                                        // is still not an integer makes Convert.ToInt64 throw and
                                        // lands in the row error handler.
                                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                                    }
                                }

                                // Dict_check is shared by general ledger, debtor and creditor
                                // accounts, so the first occurrence of a number wins across all
                                // three lists.
                                if (!Dict_check.ContainsKey(personenkonto.KONTO))
                                {
                                    Dict_check.Add(personenkonto.KONTO, 0);
                                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                                }
                            }
                            else
                            {
                                // Every label that is not a receivables label, including an empty
                                // one, goes through the same steps as the debtor branch; only the
                                // target list at the end differs.
                                Double Konto_Double;

                                if (double.TryParse(personenkonto.AltKonto, out Konto_Double))
                                {
                                    personenkonto.AltKonto = Konto_Double.ToString();
                                }

                                personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                                Double Konto_Double_2;
                                if (!Double.TryParse(personenkonto.KONTO, out Konto_Double_2))
                                {
                                    if (!faktoren.KrWechselAktiv)
                                    {
                                        personenkonto.Abgelehnt = true;

                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }

                                    continue;
                                }

                                if (faktoren.Multiplikator_Personenkonten > 1)
                                {
                                    personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                                }

                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }

                                    return;
                                }

                                personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;
                                personenkonto.KURZBEZ = sachkonto.KURZBEZ;

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UST-ID", out value))
                                {
                                    personenkonto.USTID = MyCSV_Feld[value].Replace("\"", "");
                                }

                                if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonto", out value))
                                {
                                    personenkonto.VERDICHTKONTO = MyCSV_Feld[value].Replace("\"", "");

                                    if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(personenkonto.VERDICHTKONTO))
                                        {
                                            kontenrahmen_Alt.dictSkipkonten.Add(personenkonto.VERDICHTKONTO, 0);
                                        }
                                    }
                                }


                                if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                {
                                    personenkonto.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(personenkonto.VERDICHTKONTO, faktoren.KrWechselAktiv);

                                    String[] Split_Verdichtkonto;
                                    Split_Verdichtkonto = personenkonto.VERDICHTKONTO.Split('.');
                                    if (Split_Verdichtkonto.Length > 1)
                                    {
                                        personenkonto.VERDICHTKONTO = Split_Verdichtkonto[0];
                                    }

                                    if (!String.IsNullOrEmpty(personenkonto.VERDICHTKONTO))
                                    {
                                        personenkonto.VerdichtungskontoErweitern(Convert.ToInt64(personenkonto.VERDICHTKONTO), faktoren);
                                    }
                                }

                                // Because Dict_check is shared, a creditor whose new number was
                                // already taken earlier in the file by a debtor or general ledger
                                // account is dropped without a notice.
                                if (!Dict_check.ContainsKey(personenkonto.KONTO))
                                {
                                    Dict_check.Add(personenkonto.KONTO, 0);
                                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                                }
                            }
                        }
                    }
                    else
                    {
                        // Accounts of any length other than five take this branch and are treated
                        // as general ledger accounts.
                        Double Konto_Double;

                        if (double.TryParse(sachkonto.AltKonto, out Konto_Double))
                        {
                            sachkonto.AltKonto = Konto_Double.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        Double Konto_Double_2;
                        // Example: a converted 4400.1 parses as a double and continues to the
                        // split below, while a non-numeric result is rejected for the notice list
                        // when no chart change is active.
                        if (!Double.TryParse(sachkonto.KONTO, out Konto_Double_2))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }

                            // This branch is reached only with a chart change active, so the row
                            // is always skipped here.
                            if (faktoren.KrWechselAktiv) continue;
                        }

                        // A converted number with a point is split into main account and
                        // subaccount: the subaccount takes over the label, and the main account is
                        // listed without a label.
                        String[] KontoSplit;
                        // Example: 1200.3 gives KONTO 1200 and a subaccount 3 under 1200 carrying
                        // the label; a value with two points uses only its first two parts.
                        KontoSplit = sachkonto.KONTO.Split('.');
                        if (KontoSplit.Length > 1)
                        {
                            sachkonto.KONTO = KontoSplit[0];

                            // Convert.ToInt64 on the new client number throws if it is not an
                            // integer string, sending the row to the error dialog.
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, KontoSplit[1], sachkonto.BEZEICHNUNG, KontoSplit[0]);
                            sachkonto.KURZBEZ = "";
                            sachkonto.BEZEICHNUNG = "";
                        }

                        // Only the main account is checked for duplicates; a subaccount is listed
                        // even when its main account was already present, so several subaccounts
                        // of one main account all appear.
                        if (!Dict_check.ContainsKey(sachkonto.KONTO))
                        {
                            Dict_check.Add(sachkonto.KONTO, 0);
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        }
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }

                    }
                }
                catch (Exception ex)
                {
                    // Answering OK skips the faulty row; any other answer ends the read, and the
                    // lists stay unsorted.
                    if (sachkonto.ErrorResult(ex, Sätze).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }
            // Reached only when the loop ran to its end; both early returns above also skip the
            // sort below.
            MyCSV_Satz.Clear();


            // The sort requires every KONTO to be an integer string; otherwise Convert.ToInt64
            // throws outside the row loop.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // The sort is numeric, so 900 comes before 1000, which a text sort would reverse.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Reads each row of the fb-daten file as one posting. Rows drop out in this order: no
        /// Konto field, skip account, rejected by Ermitteln_Konto, zero amount, then account equal
        /// to contra account; the rest go to ListeBuchung in file order. Opening balances are
        /// recognised by Belegart sv or by certain raw contra accounts and get the opening-balance
        /// accounts as contra; all other postings are booked against the clearing account.
        /// </summary>
        private void Verrechnungskonto_Buchungen(String path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> MyCSV_Satz = Faktoren.PrepareData(path, new String[] { ";" }, encoding);

            // anzSätze counts every row from 1, including skipped ones, and is the row number
            // shown in the error dialog.
            Int32 anzSätze = 0;

            foreach (String[] MyCSV_Feld in MyCSV_Satz)
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                // Both default to empty, so a row without a Belegart field is never an opening
                // balance by type, though it can still be one through its raw contra account.
                String Belegart = String.Empty;
                String Sammelkonten_Bezeichung = String.Empty;

                anzSätze = anzSätze + 1;
                try
                {

                    // The new client number is set on every posting before any filtering.
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;



                    Int32 value;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Konto", out value))
                    {
                        buchung.AltKonto = MyCSV_Feld[value].Replace("\"", "");
                        Double Konto_Double;
                        // Parsing and reformatting strips leading zeros, e.g. "0012345" becomes
                        // "12345", but also changes any value with decimals.
                        if (double.TryParse(buchung.AltKonto, out Konto_Double))
                        {
                            buchung.AltKonto = Konto_Double.ToString();
                        }
                        // Accounts registered as skip accounts, which include the collective
                        // accounts gathered in Kontenstamm, are not transferred as postings. A
                        // numeric account is normalised through Int64 before the lookup so that
                        // leading zeros do not matter.
                        Boolean SKipKonto = false;

                        Double Konto_Double2;
                        if (double.TryParse(buchung.AltKonto, out Konto_Double2))
                        {
                            // A numeric value with decimals makes Convert.ToInt64 throw, so such a
                            // row goes to the error dialog instead of the skip check.
                            SKipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            SKipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        if (SKipKonto)
                        {
                            continue;
                        }
                        // Ermitteln_Konto may mark the posting as rejected; it is then collected
                        // for the notice list and not imported.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                        continue;

                    // Without a Gegenkonto field both free fields keep their defaults, so none of
                    // the contra-account opening-balance branches below match.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out value))
                    {
                        buchung.AltGegenkonto = MyCSV_Feld[value].Replace("\"", "");

                        // The raw contra account is kept in free field 1 for the
                        // balance-carryforward checks below, and its converted form in free field
                        // 2, which opening-balance postings use as their account.
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out value))
                    {
                        // Belegnummer only orders the postings through SortNumber; the document
                        // numbers come from the internal and OP fields further down.
                        buchung.SortNumber = MyCSV_Feld[value].Replace("\"", "");
                    }


                    // Without a Periode field, WjMonat, the booking date and the calendar month
                    // and year all keep their defaults.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Periode", out value))
                    {
                        MyCSV_Feld[value] = MyCSV_Feld[value].Replace("\"", String.Empty);
                        Int32 sortBuchung;
                        // Example: 03 gives month 3 and 12 gives month 12, since neither contains
                        // 00.
                        if (Int32.TryParse(MyCSV_Feld[value], out sortBuchung))
                        {
                            // Replacing "00" with "1" turns period "00" into month 1, but it also
                            // rewrites any other "00" in the text, e.g. "100" becomes "11".
                            buchung.WjMonat = Convert.ToInt32(MyCSV_Feld[value].Replace("\"", String.Empty).Replace("00", "1"));
                        }
                        else
                        {
                            // A period that is not an integer falls back to month 1.
                            buchung.WjMonat = 1;
                        }

                        // The booking date is derived from the fiscal-year month, and calendar
                        // month and year are read back from that date string, so they follow the
                        // fiscal-year start rather than the document date.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        // DateTime.Parse reads back text produced by ToShortDateString, so both
                        // use the same current culture.
                        buchung.KaldenderJahrMonat = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month).ToString();

                        buchung.KaldenderJahrJahr = (DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year).ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out value))
                    {
                        String[] Datensplit;
                        String tmp_Value = (MyCSV_Feld[value].Replace("\"", ""));

                        // The document date is expected as day/month/year; fewer than three parts
                        // throws and the row goes to the error handler. A two-digit year is
                        // assumed to be 20xx, e.g. "05/03/19" becomes "05.03.2019".
                        Datensplit = tmp_Value.Split('/');
                        String Tag = Datensplit[0];
                        String Monat = Datensplit[1];
                        String Jahr = Datensplit[2];
                        if (Jahr.Length == 2)
                        {
                            Jahr = "20" + Jahr;
                        }
                        // The date is rebuilt in day.month.year order with dots for
                        // Convert.ToDateTime below, which parses it using the current culture.
                        buchung.BELEGDATUM = Tag + "." + Monat + "." + Jahr;

                        // The parsed document date is passed with faktoren after the booking date
                        // has already been set from Periode above.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("interne Beleg-Nr.", out value))
                    {
                        buchung.BELEGNR = MyCSV_Feld[value].Replace("\"", "");
                    }

                    // OP-Beleg-Nr. goes into the second document number, next to the internal one
                    // in BELEGNR.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("OP-Beleg-Nr.", out value))
                    {
                        buchung.BELEGNR2 = MyCSV_Feld[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out value))
                    {
                        buchung.BUCHUNGSTEXT = MyCSV_Feld[value].Replace("\"", "").Replace(";", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("S/H", out value))
                    {
                        buchung.BetragVorzeichen = MyCSV_Feld[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Saldo", out value))
                    {
                        var tmp_Betrag_2 = MyCSV_Feld[value].Replace("\"", String.Empty).Replace("-", String.Empty);
                        var tmp_Betrag = MyCSV_Feld[value].Replace("\"", String.Empty);
                        Boolean tmp_BetragVorz = false;

                        if (tmp_Betrag.Contains("-"))
                            tmp_BetragVorz = true;

                        // The amount is made unsigned first, then signed from S/H and the raw
                        // minus together: "H" alone gives negative, "S" alone positive, and a
                        // minus sign in the raw value flips either. Example: "H" with "-12,50"
                        // yields +12.5; "S" with "-12,50" yields -12.5.
                        if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                        {
                            buchung.BETRAG = Convert.ToDouble(tmp_Betrag_2) * (-1);

                            if (tmp_BetragVorz)
                                buchung.BETRAG = Convert.ToDouble(tmp_Betrag_2);
                        }
                        else
                        {
                            buchung.BETRAG = Convert.ToDouble(tmp_Betrag_2);

                            if (tmp_BetragVorz)
                                buchung.BETRAG = Convert.ToDouble(tmp_Betrag_2) * -1;
                        }
                    }

                    // Zero amounts are dropped before any account assignment; so is a row without
                    // a "Saldo" field, because BETRAG then keeps its default.
                    if (buchung.BETRAG == 0) continue;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegart", out value))
                    {
                        Belegart = MyCSV_Feld[value].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Sammelkonten-Bezeichnung", out value))
                    {
                        Sammelkonten_Bezeichung = MyCSV_Feld[value].Replace("\"", "");
                    }

                    // Belegart "sv" marks an opening balance and gets key 7. For customer or
                    // supplier collective accounts, identified by the collective account's label,
                    // the sign is flipped, the converted contra account becomes the account, and
                    // the debtor or creditor opening-balance account becomes the contra account.
                    if (Belegart.ToLower().Equals("sv"))
                    {
                        // Key 7 and BetragSaldovortrag mark an opening balance; in every branch of
                        // this block BetragSaldovortrag is set again after any sign flip, so it
                        // ends equal to the final BETRAG.
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;

                        // The debtor labels are tested before the creditor labels, so a label
                        // containing both kinds of text counts as debtor. Example: Belegart SV,
                        // Saldo 100 with S, label Kundenforderungen: BETRAG becomes -100, KONTO
                        // the converted contra account, GEGENKONTO Neu_Skr_Sv_Deb.
                        if ((Sammelkonten_Bezeichung.ToLower().Contains("kundenforderungen")) | (Sammelkonten_Bezeichung.ToLower().Contains("forderungen aus lief")) | (Sammelkonten_Bezeichung.ToLower().Contains("saldovorträge debitoren")) | (Sammelkonten_Bezeichung.ToLower().Contains("saldovortrag debitoren")))
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if ((Sammelkonten_Bezeichung.ToLower().Contains("verbindlichkeiten aus")) | (Sammelkonten_Bezeichung.ToLower().Contains("verbindlichkeiten vertr")) | (Sammelkonten_Bezeichung.ToLower().Contains("devisenkursgewinn")) | (Sammelkonten_Bezeichung.ToLower().Contains("devisenkursverlust")) | (Sammelkonten_Bezeichung.ToLower().Contains("saldovorträge kreditoren")) | (Sammelkonten_Bezeichung.ToLower().Contains("saldovortrag kreditoren")) | (Sammelkonten_Bezeichung.ToLower().Contains("verbindlichkeiten inland")))
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            // Any other label, including an empty one, keeps the account from
                            // Ermitteln_Konto and the sign, and takes the general ledger
                            // opening-balance account as contra.
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                    }
                    else if (buchung.BU_FREIESFELD1 == "190000" || buchung.BU_FREIESFELD1 == "190080" || buchung.BU_FREIESFELD1 == "190090")
                    {
                        if (buchung.BU_FREIESFELD1 == "190080")
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (buchung.BU_FREIESFELD1 == "190090")
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }

                    }
                    else if (buchung.BU_FREIESFELD1 == "180000" || buchung.BU_FREIESFELD1 == "180010" || buchung.BU_FREIESFELD1 == "180020")
                    {
                        // Same pattern for the 1800xx values: 180010 leads to the debtor and
                        // 180020 to the creditor opening-balance account, both sign-flipped, while
                        // 180000 keeps account and sign against the general ledger opening-balance
                        // account.
                        if (buchung.BU_FREIESFELD1 == "180010")
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else if (buchung.BU_FREIESFELD1 == "180020")
                        {
                            buchung.BETRAG = buchung.BETRAG * (-1);
                            buchung.BetragSaldovortrag = buchung.BETRAG;

                            buchung.KONTO = buchung.BU_FREIESFELD2;
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                    }
                    else
                    {
                        // Every posting that is no opening balance is booked with key 4 against
                        // the single clearing account configured in faktoren, whatever its raw
                        // contra account was.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }

                    // A posting whose account equals its contra account would cancel itself and is
                    // not added.
                    if (buchung.KONTO == buchung.GEGENKONTO) continue;

                    // Only rows that pass every filter above are added, in the order of the file.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // OK skips the faulty row and continues; any other answer ends the pass,
                    // keeping the postings already added to ListeBuchung.
                    if (buchung.ErrorResult(ex, anzSätze).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }

            MyCSV_Satz.Clear();
        }
        /// <summary>
        /// Windows-1252 is the code page used for reading both CSV passes.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion
    }
}
