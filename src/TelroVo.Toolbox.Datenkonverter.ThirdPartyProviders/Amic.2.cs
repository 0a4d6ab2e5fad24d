/*
 * Turns one period folder of a tax-audit export into client, account, posting and balance records
 * in the shared ThirdPartyProvidersImport lists. Detection runs through CanConvert and
 * MandantenstammAusWirtschaftsjahr, which take the client name from index.xml and derive chart and
 * account lengths from the descriptions of well-known accounts in the first positionen file. The
 * import first builds the field-to-column map Dict_Buchungen from index.xml, then reads account
 * master data from the cached positionen rows, and finally turns each susa row into carry-forward
 * postings and balance records. Row errors go through ErrorResult: "OK" skips the row, and any
 * other answer ends that reader at once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.IO;
using System.Windows.Forms;
using System.Text;
using TelroVo.Toolbox.Common.Parameter;
using static TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.ThirdPartyProvidersImport;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Import provider for the Amic tax-audit export. It reads index.xml, the "positionen" CSV
    /// (accounts and postings) and the "susa" CSV (balance list). It fills the shared
    /// ThirdPartyProvidersImport lists.
    /// </summary>
    class Amic : IThirdPartyProvider
    {
        #region PROPERTIES

        public string Aufbereitungsart => "BSL 4";

        /// <summary>
        /// Plain settable flags; nothing in this class reads them.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung => false;

        public bool Steuerschluessel_Verwaltung => false;

        public bool chk_Anlagenbuchhaltung_Enabled => false;

        public bool chk_Anlagenbuchhaltung_Checked => false;

        /// <summary>
        /// Postings are neither offered nor preselected. DatenEinlesen here reads none of these
        /// option flags and imports accounts and the balance list whenever their files exist.
        /// </summary>
        public bool chk_Buchungen_Enabled => false;
        public bool chk_Buchungen_Checked => false;   //false

        public bool chk_Debitoren_Enabled => true;

        public bool chk_Debitoren_Checked => true;

        public bool chk_Finanzbuchhaltung_Enabled => true;

        public bool chk_Finanzbuchhaltung_Checked => true;

        public bool chk_Kreditoren_Enabled => true;

        public bool chk_Kreditoren_Checked => true;

        public bool chk_Mandant_Enabled => true;

        public bool chk_Mandant_Checked => true;

        /// <summary>
        /// Open-item lists are switched off, and this class reads no open items.
        /// </summary>
        public bool chk_OpListen_Enabled => false;

        public bool chk_OpListen_Checked => false;

        public bool chk_Sachkonten_Enabled => true;

        public bool chk_Sachkonten_Checked => true;

        public bool chk_SaldenListen_Enabled => true;

        public bool chk_SaldenListen_Checked => true;

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;

        public bool skipKonten_Standard => true;

        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;


        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;




        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// The class does not override ToString, so this yields the full type name with its
        /// namespace. Callers here keep only the part after the last dot.
        /// </summary>
        public string NameDerKlasse => ToString();

        #endregion


        #region METHODS

        /// <summary>
        /// Accepts the export only if all three files are present: one name containing
        /// "positionen", one named exactly index.xml and one containing "susa". Names are compared
        /// in lower case, so the case of the file names does not matter.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The search texts are lower case because each file name is lowered before it is
            // compared.
            var str_Positonen = "positionen";
            var str_XmlIndex = "index.xml";
            var str_Saldenliste = "susa";

            var bool_Positionen = false;
            var bool_XmlIndex = false;
            var bool_Saldenliste = false;


            // Each name is tested against all three patterns, so one file can satisfy more than
            // one. For example, a file named "susa_positionen.csv" alone sets both CSV flags.
            foreach (var datName in FremdanbieterInfos)
            {
                // Only the file part of each path is examined, so a folder named, for example,
                // "susa" does not count.
                FileInfo fInfo = new FileInfo(datName);

                if (fInfo.Name.ToLower().Contains(str_Positonen))
                    bool_Positionen = true;

                // Unlike the other two checks, this one needs the exact name, so "index.xml.bak"
                // or "myindex.xml" is not accepted.
                if (fInfo.Name.ToLower().Equals(str_XmlIndex))
                    bool_XmlIndex = true;

                if (fInfo.Name.ToLower().Contains(str_Saldenliste))
                    bool_Saldenliste = true;
            }

            // An empty sequence of names gives false.
            return bool_Positionen && bool_XmlIndex && bool_Saldenliste;
        }

        public List<string> EmbeddedProvider()
        {
            var listeProvider = new List<string>() { "Amic" };

            return listeProvider;
        }

        /// <summary>
        /// Returns true only when ProviderName exactly matches one of the names in
        /// EmbeddedProvider. The comparison is case-sensitive.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            var ret = false;

            var list = EmbeddedProvider();
            foreach (var item in list)
            {
                // An empty or null ProviderName never matches, because the list holds one
                // non-empty name.
                if (item == ProviderName)
                {
                    ret = true;
                    break;
                }
            }
            return ret;
        }

        /// <summary>
        /// Cache of the parsed "positionen" file, shared by Konten and the posting readers. It is
        /// loaded once per instance, so a later call with a different path still gets the first
        /// file's rows.
        /// </summary>
        List<string[]> listeBuchungen;

        /// <summary>
        /// Parses the file on the first call only, using the instance encoding and ';' as the
        /// separator.
        /// </summary>
        private List<string[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null)
            {
                // The encoding in effect at the first call is used. Changing encoding later does
                // not re-read the cached rows.
                listeBuchungen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            }

            return listeBuchungen;
        }

        /// <summary>
        /// Builds the single client record for the selected period folder. Manual detection defers
        /// to Analyse. Otherwise the folder must contain exactly one index.xml. More than one is
        /// reported as several fiscal years and returns a record with an empty client number and
        /// Result false.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(String ProviderName, String PathZeitraum, String ErkennungArt, Faktoren faktoren)
        {
            // The Analyse helper is used only on the manual path and for its error prompt.
            var analyse = new Analyse();
            var liste_Mandanten = new List<Mandantenstamm>();
            var direct_Mandanten = new Dictionary<string, int>();
            FileInfo fInfoWell;

            var mandantenstamm = new Mandantenstamm();

            // The mode text is compared case-sensitively. Any other value takes the automatic
            // path, which starts from a successful result.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }

            if (mandantenstamm.Result == false)
            {
                // If the manual check failed and the prompt does not answer "OK", nothing is
                // added, and the method falls through to return an empty list.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    liste_Mandanten.Add(mandantenstamm);
                    return liste_Mandanten;
                }
            }
            else
            {
                var listIndex = new List<string>();
                // The search covers all subfolders, so an index.xml in any nested folder counts
                // toward the total.
                listIndex = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // For example, two yearly exports side by side below the period folder give a
                // count of 2 and stop detection here.
                if (listIndex.Count > 1)
                {
                    // The returned text is discarded. The call is made only for the error it
                    // raises with the year count and the short provider name.
                    mandantenstamm.Error_AnzahlJahre_Result(listIndex.Count, NameDerKlasse.Split('.').Last()).ToString();

                    listIndex.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    // Result false together with the empty client number marks the failed
                    // detection for the caller.
                    mandantenstamm.Result = false;
                    liste_Mandanten.Add(mandantenstamm);
                    return liste_Mandanten;
                }
                else if (listIndex.Count == 1)
                {
                    // The list holds exactly one entry at this point, so the loop body runs once.
                    foreach (string bwa in listIndex)
                    {
                        // The import folder is set to the period folder. DatenEinlesen and
                        // DatenfelderErmitteln later search below faktoren.Path_Import.
                        faktoren.Path_Import = PathZeitraum;

                        var NamMandantXml = listIndex.FirstOrDefault();
                        // If the file has vanished since enumeration, the name fields stay unset,
                        // but the chart detection below still runs.
                        if (File.Exists(NamMandantXml))
                        {
                            fInfoWell = new FileInfo(NamMandantXml);
                            var dirName = fInfoWell.Directory.Name;


                            #region Stammdaten aus Xml holen

                            List<string> liste_Mandant_Xml = new List<string>();

                            XmlDocument xmlDoc_Mandant_Xml = new XmlDocument();
                            // Load sits outside any try block here, so a malformed index.xml
                            // throws out of this method to the caller.
                            xmlDoc_Mandant_Xml.Load(fInfoWell.FullName);
                            // Every DataSupplier element at any depth below the root is collected.
                            XmlNodeList xmlDocList = xmlDoc_Mandant_Xml.DocumentElement
                                    .GetElementsByTagName("DataSupplier");

                            // InnerXml keeps the child markup, so each entry holds the supplier's
                            // child elements as tags and text.
                            for (int i = 0; i < xmlDocList.Count; i++)
                            {
                                // Removing '/' turns each closing tag into a copy of its opening
                                // tag. That way the split below can cut on the opening tags alone.
                                liste_Mandant_Xml.Add(xmlDocList[i].InnerXml.Replace("/", ""));
                            }

                            // Each DataSupplier writes the same fields, so when there are several,
                            // the last one's name and location are kept.
                            for (int i = 0; i < liste_Mandant_Xml.Count; i++)
                            {
                                var _split = new string[] { "<Name>", "<Location>", "<Comment>" };
                                // Example: "<Name>Muster<Name><Location>Ort<Location><Comment>..."
                                // splits into ["", "Muster", "", "Ort", ...]. That puts the name
                                // at index 1 and the location at index 3. An element without Name
                                // or Location throws IndexOutOfRange here.
                                string[] mandXmlTeile = liste_Mandant_Xml[i].Split(_split, StringSplitOptions.None);
                                // The escaped ampersand is written out as "und" so the name
                                // carries no XML entity.
                                string name1 = mandXmlTeile[1].Replace("&amp;", "und");
                                string ort = mandXmlTeile[3];

                                mandantenstamm.Name1 = name1;
                                mandantenstamm.Kurzbezeichnung = name1;
                                mandantenstamm.Ort = ort;
                                // The original folder is the one holding index.xml, which may be a
                                // subfolder of the period folder.
                                mandantenstamm.PathOriginalFibu = fInfoWell.DirectoryName;
                                // Provider is the class name without its namespace.
                                mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                                mandantenstamm.Result = true;
                            }
                            #endregion
                        }

                        #region Kontenrahmen ermitteln
                        // Derives the chart-of-accounts framework from the numbers of well-known
                        // accounts. Any exception in this block is swallowed, and processing
                        // continues with whatever values were already set.
                        try
                        {
                            var listPositionen = new List<string>();
                            var listCsvFiles = new List<string>();
                            var listeSkr = new List<int>();
                            var ListeSkrAnzahlDec = new List<int>();
                            var ListeSkrAnzahlNull = new List<int>();

                            // This pattern needs the name to start with "positionen", unlike
                            // CanConvert and DatenEinlesen, which accept the text anywhere in the
                            // name.
                            listPositionen = Directory.EnumerateFiles(PathZeitraum, "positionen*.csv".ToLower(), SearchOption.AllDirectories).ToList();
                            // Without such a file no chart values are set, and the Result check
                            // below sees the value left by the steps above.
                            if (listPositionen.Count > 0)
                            {
                                #region Spalten kennen für SKR Ermittlung

                                // Zero-based column positions in the "positionen" CSV: 6 is the
                                // account number, 7 is the account description. A row with fewer
                                // than 8 fields throws and ends the whole detection.
                                int spalteKontoBeschreibung = 7;
                                int spalteKontonummer = 6;

                                // Each number stays an empty string when its description is not
                                // found, and is passed to SkrParameter as such.
                                string bank = string.Empty;
                                string debitoren = string.Empty;
                                string geldtransit = string.Empty;
                                string kasse = string.Empty;
                                string edv = string.Empty;
                                string saldenvortragSachkonten = string.Empty;
                                string verbindlichkeitenAusLuL = string.Empty;

                                // Only the first "positionen" file found is used for the
                                // detection.
                                listCsvFiles = File.ReadAllLines(listPositionen[0], encoding).ToList();

                                // Every search splits each line again, so a long file is split up
                                // to seven times over, once per search text.
                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    // Each search takes the first row whose description starts
                                    // with the given text, compared in lower case after quotes are
                                    // removed. If no row matches, the variable stays empty.
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                                    {
                                        bank = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        // The round trip through Int64 drops leading zeros, for
                                        // example "0001200" becomes "1200". A non-numeric account
                                        // number throws and aborts the detection.
                                        bank = Convert.ToString(Convert.ToInt64(bank));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    // The dots in "l.u.l." are literal, since StartsWith compares
                                    // plain text, not a pattern.
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus l.u.l."))
                                    {
                                        debitoren = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        debitoren = Convert.ToString(Convert.ToInt64(debitoren));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                                    {
                                        geldtransit = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                                    {
                                        kasse = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        kasse = Convert.ToString(Convert.ToInt64(kasse));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                                    {
                                        edv = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        edv = Convert.ToString(Convert.ToInt64(edv));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    // The umlaut in this search text matches only when encoding
                                    // decodes the file's bytes into the same character, so the
                                    // code page decides whether this account is found.
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                                    {
                                        saldenvortragSachkonten = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        saldenvortragSachkonten = Convert.ToString(Convert.ToInt64(saldenvortragSachkonten));
                                        break;
                                    }
                                }

                                for (int i = 0; i < listCsvFiles.Count; i++)
                                {
                                    if (listCsvFiles[i].Split(';').ElementAt(spalteKontoBeschreibung).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus lieferungen und leistungen"))
                                    {
                                        verbindlichkeitenAusLuL = listCsvFiles[i].Split(';').ElementAt(spalteKontonummer).Replace("\"", string.Empty);
                                        verbindlichkeitenAusLuL = Convert.ToString(Convert.ToInt64(verbindlichkeitenAusLuL));
                                        break;
                                    }
                                }
                                #endregion
                                // The seven numbers are positional arguments, so their order here
                                // has to follow the parameter order of SkrParameter.
                                mandantenstamm.SkrParameter(mandantenstamm, bank, debitoren, geldtransit, kasse, edv, saldenvortragSachkonten, verbindlichkeitenAusLuL);

                                // Personal accounts get one digit more than general-ledger
                                // accounts, for example a length of "4" gives "5". This only
                                // applies when the general-ledger length parses to a number of at
                                // least 4.
                                if (Int32.TryParse(mandantenstamm.LaengeSachkonten, out int iR) && iR >= 4)
                                {
                                    // TryParse above has already accepted the text, so this
                                    // conversion succeeds. For a length below 4, or one that is
                                    // not a number, the personal-account fields keep what
                                    // SkrParameter left.
                                    mandantenstamm.LaengePersonenkonten = Convert.ToString(Convert.ToInt32(mandantenstamm.LaengeSachkonten) + 1);
                                    mandantenstamm.Art_Laenge_Personenkonten = "Sachkonten +1";

                                    // Debtors and creditors are marked with the same derivation as
                                    // the personal accounts.
                                    mandantenstamm.Art_Laenge_Debitoren = "Sachkonten +1";
                                    mandantenstamm.Art_Laenge_Kreditoren = "Sachkonten +1";
                                }
                            }

                            // SkrParameter may set Result to false when no framework could be
                            // recognised. In that case the record is returned with an empty client
                            // number.
                            if (mandantenstamm.Result == false)
                            {
                                mandantenstamm.Mandantennummer = string.Empty;
                                liste_Mandanten.Add(mandantenstamm);
                                return liste_Mandanten;
                            }

                            /* cleanUp */
                            ListeSkrAnzahlNull.Clear();
                            listPositionen.Clear();
                            listCsvFiles.Clear();
                        }
                        catch (Exception)
                        {
                        }
                        #endregion

                        #region Mandantenstamm vorhanden

                        // Any previously saved client master data found in the folder is merged
                        // into the record before it is returned.
                        var mandXml = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
                        // Matches are searched in all subfolders, and the whole list of matches is
                        // passed on.
                        if (mandXml.Count > 0)
                        {
                            mandantenstamm.MandantenstammGespeichert(mandantenstamm, mandXml);
                        }
                        #endregion

                        // The record is added only on this single-index path, so the list ends
                        // with exactly one record here.
                        liste_Mandanten.Add(mandantenstamm);
                    }
                }
            }

            // With no index.xml in the folder, or with a failed manual check that was not answered
            // "OK", this returns an empty list.
            return liste_Mandanten;
        }




        /// <summary>
        /// Default code page 1252 for every CSV read by this provider. It can be overridden through
        /// the property.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        #endregion

        #region DatenEinlesen

        /// <summary>
        /// Entry point of the import. DatenfelderErmitteln must run first because Konten and the
        /// posting readers look up columns by field name in Dict_Buchungen. When several files
        /// match a pattern, the last one enumerated wins.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            List<Buchung> buchungsliste = new List<Buchung>();

            FileInfo fInfo;
            string path_buchungen = string.Empty;
            string path_saldenliste = string.Empty;

            // All CSV files in all subfolders are examined. A name containing both texts counts as
            // postings, because "positionen" is checked first.
            foreach (string datName in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                fInfo = new FileInfo(datName);
                var name = fInfo.Name.ToLower();

                if (name.Contains("positionen"))
                {
                    path_buchungen = fInfo.FullName;
                }
                else if (name.Contains("susa"))
                {
                    path_saldenliste = fInfo.FullName;
                }
            }

            /* Kennzahlen einlesen */
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // Without a positionen file no account master data is read. With one but no KTONR
            // column in Dict_Buchungen, every row is skipped.
            if (!string.IsNullOrEmpty(path_buchungen))
            {
                Konten(path_buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // The balance list is read regardless of the positionen file and the column map, since
            // both susa readers use fixed column positions.
            if (!string.IsNullOrEmpty(path_saldenliste))
            {
                // Carry-forward postings are built before the balance list records. Both methods
                // parse the "susa" file independently.
                Buchungen_Saldenliste(path_saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Saldenliste(path_saldenliste, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /* Datensätze definieren */
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Maps each field name from index.xml to its zero-based column in the "positionen"
            // CSV. The dictionary is rebuilt on every call.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            var indexmask = "index.xml";
            var listIndex = new List<string>();


            // Only the first index.xml found is used, even if there are several.
            listIndex = Directory.EnumerateFiles(faktoren.Path_Import, indexmask.ToLower(), SearchOption.AllDirectories).ToList();
            // With no index.xml, the map stays empty and no message is shown, so every reader that
            // looks up columns skips its rows.
            if (listIndex.Count > 0)
            {
                // The DirectoryInfo wraps the path of the index.xml file itself. FullName is
                // therefore the file path that File.Exists and Load receive.
                DirectoryInfo dirInfo = new DirectoryInfo(listIndex.First());

                // Path.Combine with a single argument returns it unchanged, so this checks the
                // file path itself.
                if (File.Exists(Path.Combine(dirInfo.FullName)))
                {
                    XmlDocument doc = new XmlDocument();
                    try
                    {
                        doc.Load(Path.Combine(dirInfo.FullName));
                        // The XPath matches every Table element below any Media element, at any
                        // depth. A Table without a URL element throws on InnerText, which lands in
                        // the outer catch: the message box is shown and no further tables are
                        // examined.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // Only the table whose URL contains "positionen" supplies the column
                            // layout.
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("positionen"))
                            {
                                // Without a VariableLength child this node is null, so the loop
                                // below throws and the inner empty catch drops the table without a
                                // message.
                                XmlNode xNodeVariableLength = node.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Columns are counted from 0 in the order of the child
                                    // elements. For example, children named ID, KTONR and PERIODE
                                    // give ID 0, KTONR 1 and PERIODE 2.
                                    int _datCounter = 0;
                                    foreach (XmlNode childXml in xNodeVariableLength.ChildNodes)
                                    {
                                        // The Datenfeld only holds the name read from the child
                                        // element.
                                        Datenfeld datenfeld = new Datenfeld();
                                        // A child without a Name element is skipped without
                                        // advancing the column counter.
                                        try { datenfeld.Feld = childXml.SelectSingleNode("Name").InnerText; }
                                        catch (Exception) { continue; }

                                        // For a duplicate field name the first column wins. The
                                        // counter still advances, so later fields keep their
                                        // positions.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, _datCounter);
                                        }

                                        _datCounter++;
                                    }
                                }
                                catch (Exception) { }

                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Shows the message only. The caller continues with whatever columns were
                        // collected before the failure.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // Reached only when the first path found does not exist as a file at the time
                    // of the check. The map then stays empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                listIndex.Clear();
            }
        }

        /* Konten holen */
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The rows come from the shared cache, so the posting readers see exactly these rows
            // without another parse.
            List<string[]> datenliste = GetBuchungen(path);
            // The counter is 1-based and counts every row, including skipped ones, so ErrorResult
            // receives the row's position in the parsed list.
            int line = 0;
            foreach (var feld in datenliste)
            {
                line++;
                // Fresh objects are created for each row. Depending on the account type, only one
                // of them, plus a possible sub-account, reaches a list.
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    // Master records are dated at the start of the fiscal year and carry the new
                    // client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Without a KTONR column every row is skipped, and the account lists are only
                    // re-sorted at the end.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out int index))
                    {
                        // Quotes are removed from the raw value before any numeric test.
                        sachkonto.AltKonto = feld[index].Replace("\"", "");

                        // Converting to double and back normalises the number text, for example
                        // "012000" becomes "12000".
                        if (Double.TryParse(sachkonto.AltKonto, out double d_ElementInfo))
                        {
                            sachkonto.AltKonto = d_ElementInfo.ToString();
                        }

                        // The converted number can carry a ".n" suffix for sub-accounts, which is
                        // handled further down.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);


                        // A target account that is not numeric is a rejection. It is listed for
                        // the user only when no chart change is active, and the row is skipped
                        // either way.
                        if (!Double.TryParse(sachkonto.KONTO, out double dKonto))
                        {
                            if (faktoren.KrWechselAktiv == false)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }

                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }


                    // Without a KTOBEZ column the texts stay unset, but the account is still
                    // added.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBEZ", out index))
                    {
                        // Only pairs of spaces are removed: "Kasse  Nord" becomes "KasseNord",
                        // while three spaces in a row leave one.
                        sachkonto.KURZBEZ = feld[index].Replace("\"", string.Empty).Replace("  ", string.Empty);
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;
                    }

                    // A converted account of the form "1200.5" names sub-account 5 of account
                    // 1200. The sub-account takes the description, and the main account's texts
                    // are cleared.
                    var split = sachkonto.KONTO.Split('.');
                    if (split.Length > 1)
                    {
                        sachkonto.KONTO = split[0];
                        // The client number must be a whole number here. Otherwise Convert.ToInt64
                        // throws and the row goes to ErrorResult.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, split[1], sachkonto.BEZEICHNUNG, split[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }




                    // Account type is derived from the old number: up to 9999 is general ledger,
                    // 10000 to 69999 is debtor, and anything above is creditor. If AltKonto is not
                    // a whole number, no type is set and the row adds nothing.
                    if (long.TryParse(sachkonto.AltKonto, out long outSachkonto))
                    {
                        // For example, old account 8400 gives "s", 12345 gives "d" and 70001 gives
                        // "k".
                        if (outSachkonto <= 9999)
                        {
                            sachkonto.TypKonto = "s";
                        }
                        else if (outSachkonto >= 10000 && outSachkonto <= 69999)
                        {
                            sachkonto.TypKonto = "d";
                        }
                        else
                        {
                            sachkonto.TypKonto = "k";
                        }
                    }

                    #region Datei bilden

                    if (sachkonto.TypKonto == "s")
                    {
                        // The ledger number is extended before the duplicate check, so duplicates
                        // are compared on the extended number.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        // Duplicates are detected by target account number, and the first row
                        // wins. Sub-accounts likewise by main and sub account number.
                        if (thirdPartyProvidersImport.ListeStammSachkonten.Find(y => y.KONTO == sachkonto.KONTO) == null)
                        {
                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                        }

                        // This row's fresh Unterkonto is added only when its SATZARTUKTO reads
                        // "UK". Otherwise the row contributes the main account alone.
                        if (unterkonto.SATZARTUKTO == "UK" && thirdPartyProvidersImport.ListeStammUnterkonten.Find(y => y.KONTO == unterkonto.KONTO && y.UKTO_KONTONR == unterkonto.UKTO_KONTONR) == null)
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }
                    }
                    else if (sachkonto.TypKonto == "d")
                    {
                        personenkonto.AltKonto = sachkonto.AltKonto;
                        if (Double.TryParse(personenkonto.AltKonto, out double d_ElementInfo))
                        {
                            personenkonto.AltKonto = d_ElementInfo.ToString();
                        }

                        // Personal accounts go through Konverter_Konto_Personenkonten rather than
                        // the ledger converter, so a chart change maps them separately.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // The multiplier widens personal account numbers, for example 10000 × 10 =
                        // 100000. The check that follows runs against the widened number.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Convert.ToInt64 throws if the converted number is not a whole
                            // number, and the row then goes to ErrorResult.
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // A number outside the configured debtor range goes to the hint list if
                        // the user confirms. Cancelling returns at once, so the lists are left
                        // unsorted.
                        if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                            || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren))
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto); continue; }
                            else { return; }
                        }

                        // The texts come from the ledger object, already stripped of quotes and
                        // double spaces.
                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        // Debtor duplicates are found by the final, multiplied number. If two old
                        // accounts map to the same number, only the first is kept.
                        if (thirdPartyProvidersImport.ListeStammDebitoren.Find(y => y.KONTO == personenkonto.KONTO) == null)
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        }
                    }
                    else if (sachkonto.TypKonto == "k")
                    {
                        personenkonto.AltKonto = sachkonto.AltKonto;
                        if (Double.TryParse(personenkonto.AltKonto, out double d_ElementInfo))
                        {
                            personenkonto.AltKonto = d_ElementInfo.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        if ((Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                            || (Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren))
                        {
                            // Same rule as for debtors, using the creditor range.
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto); continue; }
                            else { return; }
                        }

                        personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                        personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                        // Only creditor records get their TypKonto set here; debtor records keep
                        // the value they were created with.
                        personenkonto.TypKonto = "K";

                        // Creditor duplicates follow the same first-wins rule on the final number.
                        if (thirdPartyProvidersImport.ListeStammKreditoren.Find(y => y.KONTO == personenkonto.KONTO) == null)
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        }
                    }

                    #endregion
                }
                catch (Exception e)
                {
                    // Any answer other than "OK" returns at once, which also skips the final sort.
                    if (sachkonto.ErrorResult(e, line).ToString() == "OK")
                    { continue; }
                    else { return; }
                }
            }

            // Sorting converts every KONTO to Int64, so a non-numeric account number in any list
            // throws here.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account only. OrderBy is stable, so several
            // sub-accounts of one main account keep the order in which they were added.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        //Buchungsbewegungen des laufenden Jahres
        private void Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, List<Buchung> buchungsliste, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // These are the same cached rows as in Konten, so this reader needs no parse of its
            // own.
            var listeBuchungsSatz = GetBuchungen(path);
            int line = 0;
            foreach (var feld in listeBuchungsSatz)
            {
                line++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string bezw_altGegenkonto = string.Empty;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Every posting needs a KTONR column; without it, all rows are skipped.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out int index))
                    {
                        buchung.AltKonto = feld[index].Replace("\"", "");
                        if (Double.TryParse(buchung.AltKonto, out double d_ElementInfo)) { buchung.AltKonto = d_ElementInfo.ToString(); }
                        var checkEntfallsKonto = false;
                        // For example, "01200" is checked as "1200", so the skip list is matched
                        // without leading zeros.
                        if (Double.TryParse(buchung.AltKonto, out double value))
                        {
                            // Numeric accounts are checked without leading zeros or decimals.
                            // Other values are checked as they stand.
                            checkEntfallsKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(buchung.AltKonto).ToString());
                        }
                        else
                        {
                            checkEntfallsKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Accounts on the skip list are dropped silently and do not appear in the
                        // hint list.
                        if (checkEntfallsKonto == true) { continue; }

                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // Abgelehnt is read right after Ermitteln_Konto. A rejected posting goes
                        // only to the hint list, not to ListeBuchung.
                        if (buchung.Abgelehnt == true)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTONR", out index))
                    {
                       // A ">" marker is removed, so ">1600" is read as "1600".
                       buchung.AltGegenkonto = feld[index].Replace("\"", "").Replace(">", string.Empty);
                        if (Double.TryParse(buchung.AltGegenkonto, out double d_ElementInfo)) { buchung.AltGegenkonto = d_ElementInfo.ToString(); }

                        // The contra account is resolved in the same way and can also reject the
                        // posting.
                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                        // On a rejected contra account, the contra numbers are copied into the
                        // account fields so that the hint list shows the account that failed.
                        if (buchung.Abgelehnt == true)
                        {
                            buchung.AltKonto = buchung.AltGegenkonto;
                            buchung.KONTO = buchung.GEGENKONTO;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BA", out index))
                    {
                        string betrArt = feld[index].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out index))
                    {
                        // PERIODE gives the fiscal-year month, from which a booking date is
                        // derived. If BELDAT is present it overrides that date and the derived
                        // month.
                        buchung.WjMonat = Convert.ToInt32(feld[index].Replace("\"", string.Empty));

                        // ToShortDateString and DateTime.Parse both use the current culture, so
                        // the date text converts back to a date for the month and year fields.
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELDAT", out index))
                    {
                        buchung.BELEGDATUM = feld[index].Replace("\"", "");

                        // The document date is checked against the fiscal year before it replaces
                        // the date derived from PERIODE.
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELNR", out index))
                    {
                       // Semicolons inside a document number become hyphens, for example "12;3"
                       // gives "12-3".
                       buchung.BELEGNR = feld[index].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBESCHR", out index))
                    {
                        // Semicolons and commas are removed from the text, so "Miete, Mai" becomes
                        // "Miete Mai".
                        buchung.BUCHUNGSTEXT = feld[index].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out index))
                    {
                        buchung.BetragVorzeichen = feld[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG", out index))
                        if (!string.IsNullOrEmpty(feld[index].Replace("\"", "")))
                        {
                            // The amount is rounded to cents and its sign is flipped for every
                            // row. The SH value is read but does not change the amount.
                            buchung.BETRAG = Math.Round(Convert.ToDouble(feld[index].Replace("\"", "")), 2) * -1;

                            if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                            {
                                //Nothing to do
                            }
                        }
                    // Rows whose rounded amount is zero, for example 0.004, are dropped here.
                    if (buchung.BETRAG == 0) { continue; }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ID", out index))
                    {
                        // The ID serves both as the sort key and as the second document number.
                        buchung.SortNumber = feld[index].Replace("\"", "");
                        buchung.BELEGNR2 = buchung.SortNumber;
                    }

                    // A posting that touches any carry-forward account, whether general ledger,
                    // debtor or creditor, gets key "7" and also keeps its amount as the
                    // carry-forward amount. All other postings get key "4". Both accounts must be
                    // numeric here.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else
                    { buchung.BUCHUNGSSL = "4"; }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    if (buchung.ErrorResult(e, line).ToString() == "OK")
                    { continue; }
                    else { return; }
                }
            }
        }

        //Steuerbuchungen im Wirtschaftsjahr
        private void Buchungen_Steuer(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, List<Buchung> buchungsliste, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            int line = 0;
            // These are the same cached positionen rows; each row yields at most one tax posting.
            var listeBuchungsSatz = GetBuchungen(path);

            foreach (var feld in listeBuchungsSatz)
            {
                line++;
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();

                string bezw_altGegenkonto = string.Empty;
                string bu_schluessel = string.Empty;

                string kktostr = string.Empty;
                string gkktostr = string.Empty;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BA", out int index))
                    {
                        string val_betragsArt = feld[index].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }
                    // Without a STKTONR column all rows are skipped. An empty tax account does not
                    // skip the row; processing continues with KONTO unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STKTONR", out index))
                    {
                        // The value is normalised first, so "0000" also reaches the "0" test below
                        // as "0".
                        buchung.AltKonto = feld[index].Replace("\"", "");
                        if (Double.TryParse(buchung.AltKonto, out double d_ElementInfo)) { buchung.AltKonto = d_ElementInfo.ToString(); }

                        if (string.IsNullOrEmpty(buchung.AltKonto)) { }
                        else
                        {
                            // Tax account "0" means the row carries no tax and is skipped.
                            if (buchung.AltKonto == "0") { continue; }
                            // As in Buchungen, a rejected tax account sends the row to the hint
                            // list only.
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (buchung.Abgelehnt == true)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;
                            }

                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTONR", out index))
                    {
                        kktostr = feld[index].Replace("\"", "");
                        if (Double.TryParse(kktostr, out double d_ElementInfo)) { kktostr = d_ElementInfo.ToString(); }
                        kktostr = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GKTONR", out index))
                    {
                        gkktostr = feld[index].Replace("\"", "").Replace(">", string.Empty);
                        if (Double.TryParse(gkktostr, out double d_ElementInfo)) { buchung.AltGegenkonto = d_ElementInfo.ToString(); }

                        gkktostr = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE", out index))
                    {
                        buchung.WjMonat = Convert.ToInt32(feld[index].Replace("\"", string.Empty));

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELDAT", out index))
                    {
                        buchung.BELEGDATUM = feld[index].Replace("\"", "");

                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                        buchung.BUCHUNGSDATUMTAG = buchung.BELEGDATUM;
                        buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELNR", out index))
                    {
                        buchung.BELEGNR = feld[index].Replace("\"", "").Replace(";", "-");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KTOBESCHR", out index))
                    {
                        buchung.BUCHUNGSTEXT = feld[index].Replace("\"", "").Replace(";", string.Empty).Replace(",", string.Empty);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SH", out index))
                    {
                        buchung.BetragVorzeichen = feld[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("STBETRAG", out index))
                        if (!string.IsNullOrEmpty(feld[index].Replace("\"", "")))
                        {
                            // The tax amount keeps its exported sign, unlike ordinary postings.
                            buchung.BETRAG = Math.Round(Convert.ToDouble(feld[index].Replace("\"", "")), 2); ;

                            // The sign letter is compared in lower case, so "H" and "h" both take
                            // gkktostr as the contra; any other value takes kktostr. The contra is
                            // set only when STBETRAG holds a value.
                            if (buchung.BetragVorzeichen.ToLower().Equals("h"))
                            {
                                buchung.GEGENKONTO = gkktostr;
                            }
                            else
                            {
                                buchung.GEGENKONTO = kktostr;
                            }
                        }
                    // Tax rows with an empty or zero tax amount end here, so rows without tax
                    // produce nothing.
                    if (buchung.BETRAG == 0) { continue; }


                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("ID", out index))
                    {
                        buchung.SortNumber = feld[index].Replace("\"", "");
                        buchung.BELEGNR2 = buchung.SortNumber;
                    }

                    // This is the same key-"7" rule as in Buchungen, applied to the tax account
                    // and the chosen contra.
                    if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else if (Convert.ToInt64(buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    { buchung.BUCHUNGSSL = "7"; buchung.BetragSaldovortrag = buchung.BETRAG; }
                    else
                    { buchung.BUCHUNGSSL = "4"; }

                    // Tax postings go into the same ListeBuchung as ordinary postings.
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception e)
                {
                    if (buchung.ErrorResult(e, line).ToString() == "OK")
                    { continue; }
                    else { return; }
                }
            }
        }

        //Saldenvorträge für Sachkonto im Wirtschaftsjahr
        private void Buchungen_Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // These rows are not cached: Saldenliste parses the susa file again.
            var listeBuchungsSatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int line = 0;
            foreach (var feld in listeBuchungsSatz)
            {
                line++;
                var saldo = new Saldo();
                var unterkonto = new Unterkonto();

                try
                {
                    saldo.AltKonto = feld[0].Replace("\"", "");
                    // Column 0 is the old account number. Int64 conversion drops leading zeros and
                    // throws on non-numeric text, so heading rows are reported through
                    // ErrorResult.
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);

                    // A ".n" suffix on the converted account names a sub-account. Its number is
                    // carried into UKONTO_KONTO of every posting built from this row.
                    var split = saldo.KONTO.Split('.');
                    if (split.Length > 1)
                    {
                        saldo.KONTO = split[0];
                        // Only the sub-account number is kept; the Unterkonto object itself is
                        // added to no list.
                        unterkonto.UKTO_KONTONR = split[1];
                    }

                    // The "0" test below runs on the number as it stands after this extension.
                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    if (saldo.KONTO == "0") { continue; }

                    // Column 1 is the account description.
                    saldo.BEZEICHNUNG = feld[1].Replace("\"", "");

                    // Column 6 holds the opening balance with an "s" or "h" suffix. For example,
                    // "150,00s" gives +150.00 in Soll, and "80,00h" gives -80.00 with 80.00 in
                    // Haben.
                    string eb = feld[6].Replace("\"", "").ToLower();
                    if (eb.EndsWith("s"))
                    {
                        saldo.EbSaldo = Math.Round(Convert.ToDouble(eb.Replace("s", string.Empty)), 2);
                        saldo.EbSoll = Math.Round(saldo.EbSaldo, 2);
                    }
                    else
                    {
                        saldo.EbSaldo = Math.Round((Convert.ToDouble(eb.Replace("h", string.Empty)) * -1), 2);
                        saldo.EbHaben = Math.Round((saldo.EbSaldo * -1), 2);
                    }

                    // Columns 7 and 8 hold the debit and credit totals of the year's movements.
                    saldo.JvkzSoll = Convert.ToDouble(feld[7].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(feld[8].Replace("\"", ""));

                    // A non-zero opening balance becomes a key "7" posting on the first day of the
                    // fiscal year. Its contra is the carry-forward account that matches the
                    // account's range, with creditors as the fallback.
                    if (saldo.EbSaldo != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                        // Wj_Beginn must parse as a date. If it does not, continue skips this
                        // posting and also the movement postings of the same row.
                        if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime outDatum))
                        {
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        else continue;

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;

                        // "SV" marks the opening posting, while the movement postings carry
                        // "Saldenvortrag".
                        buchung.BELEGNR = "SV";
                        buchung.BUCHUNGSSL = "7";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG = saldo.EbSaldo;
                        buchung.BUCHUNGSTEXT = "Saldovortrag aus Saldenliste";
                        
                        // For example, with a ledger range ending at 9999 and debtors from 10000
                        // to 69999, account 1200 gets the ledger carry-forward account, 12000 the
                        // debtor one and 70000 the creditor one.
                        if (Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                        }
                        else if (Convert.ToInt64(saldo.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(saldo.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                        }
                        else
                        {
                            buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                        }

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    // The debit movement total is posted on the last day of the fiscal year
                    // against the clearing account. The credit total below is posted the same way
                    // with its sign flipped.
                    if (saldo.JvkzSoll != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        // Movement totals are dated on the last day of the fiscal year. If Wj_Ende
                        // does not parse, the rest of the row is skipped.
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime outDatum))
                        {
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        else continue;

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;

                        buchung.BELEGNR = "Saldenvortrag";
                        buchung.BUCHUNGSSL = "4";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        buchung.BETRAG = saldo.JvkzSoll;
                        buchung.BUCHUNGSTEXT = "Saldenvortrag aus Saldenliste";
                        // The clearing account is the contra for both movement postings.
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }

                    if (saldo.JvkZHaben != 0 && faktoren.Aufbereitung_Buchungssatz == 0)
                    {
                        Buchung buchung = new Buchung();
                        buchung.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                        if (DateTime.TryParse(buchung.BUCHUNGSDATUMTAG, out DateTime outDatum))
                        {
                            buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, buchung.BUCHUNGSDATUMTAG);

                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        }
                        else continue;

                        buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                        buchung.AltKonto = saldo.AltKonto;
                        buchung.KONTO = saldo.KONTO;

                        buchung.UKONTO_KONTO = unterkonto.UKTO_KONTONR;

                        buchung.BELEGNR = "Saldenvortrag";
                        buchung.BUCHUNGSSL = "4";
                        buchung.BELEGDATUM = buchung.BUCHUNGSDATUMTAG;
                        // For example, a credit total of 300 is posted as -300.
                        buchung.BETRAG = saldo.JvkZHaben * -1;
                        buchung.BUCHUNGSTEXT = "Saldenvortrag aus Saldenliste";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();

                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                }
                catch (Exception e)
                {
                    if (saldo.ErrorResult(e, line).ToString() == "OK")
                    { continue; }
                    else { return; }
                }
            }

            listeBuchungsSatz.Clear();

            // These lists are filled by Saldenliste, not by this method. The re-sort here leaves
            // their content unchanged.
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        //Saldenvorträge per Saldenliste
        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // This is a fresh parse of the same susa file that Buchungen_Saldenliste read.
            var listeBuchungsSatz = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int line = 0;
            foreach (var feld in listeBuchungsSatz)
            {
                line++;
                Saldo saldo = new Saldo();

                try
                {
                    // Every balance record is dated on the last day of the fiscal year, with the
                    // clearing account as contra.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;

                    saldo.AltKonto = feld[0].Replace("\"", "");
                    saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(Convert.ToInt64(saldo.AltKonto).ToString(), faktoren.KrWechselAktiv);
                    var split = saldo.KONTO.Split('.');
                    // The sub-account part is dropped, so the balances of several sub-accounts of
                    // one main account become separate records with the same KONTO.
                    if (split.Length > 1)
                    {
                        saldo.KONTO = split[0];
                    }

                    // This is the same extension step as in Buchungen_Saldenliste, followed by the
                    // same "0" test.
                    saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    if (saldo.KONTO == "0") { continue; }
                    // The account equal to the start of the general-ledger range is left out of
                    // the balance lists.
                    if (saldo.KONTO == faktoren.Neu_Skr_Von_Sachkonten.ToString()) { continue; }

                    saldo.BEZEICHNUNG = feld[1].Replace("\"", "");

                    // Columns 6 to 8 are parsed as in Buchungen_Saldenliste. An empty value
                    // throws, and the row goes to ErrorResult.
                    string eb = feld[6].Replace("\"", "").ToLower();
                    if (eb.EndsWith("s"))
                    {
                        saldo.EbSaldo = Math.Round(Convert.ToDouble(eb.Replace("s", string.Empty)), 2);
                        saldo.EbSoll = Math.Round(saldo.EbSaldo, 2);
                    }
                    else
                    {
                        saldo.EbSaldo = Math.Round((Convert.ToDouble(eb.Replace("h", string.Empty)) * -1), 2);
                        saldo.EbHaben = Math.Round((saldo.EbSaldo * -1), 2);
                    }

                    saldo.JvkzSoll = Convert.ToDouble(feld[7].Replace("\"", ""));
                    saldo.JvkZHaben = Convert.ToDouble(feld[8].Replace("\"", ""));
                    // Year movement is debit minus credit, and the closing balance is the opening
                    // balance plus that movement. For example, 100 + (50 - 20) = 130.
                    saldo.JahrBewegung = Math.Round((saldo.JvkzSoll - saldo.JvkZHaben), 2);

                    // SaldoLetzterMonat receives the raw debit and credit totals before the
                    // closing balance is computed.
                    saldo.SaldoLetzterMonat(saldo.JvkzSoll, saldo.JvkZHaben, faktoren);
                    // For example, an opening balance of -80 with 100 debit and 30 credit gives a
                    // movement of 70 and a closing balance of -10.
                    saldo.EndSaldo = Math.Round((saldo.EbSaldo + saldo.JahrBewegung), 2);

                    // A row with no opening balance, no movement and no closing balance adds
                    // nothing.
                    if (saldo.EbSaldo == 0 && saldo.JvkzSoll == 0 && saldo.JvkZHaben == 0 && saldo.EndSaldo == 0) { continue; }

                    // Anything below the debtor range counts as general ledger. Above the ledger
                    // range and below the creditor range is debtor, and everything else is
                    // creditor.
                    if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Debitoren)
                    {
                        // For example, with debtors from 10000, the ledger up to 9999 and
                        // creditors from 70000, account 8400 gives "S", 12345 gives "D" and 70000
                        // gives "K".
                        saldo.TypKonto = "S";
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten && (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren))
                    {
                        saldo.TypKonto = "D";
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        saldo.TypKonto = "K";
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                }
                catch (Exception e)
                {
                    if (saldo.ErrorResult(e, line).ToString() == "OK")
                    { continue; }
                    else { return; }
                }
            }

            listeBuchungsSatz.Clear();

            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        #endregion
    }
}
