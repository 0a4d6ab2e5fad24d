/*
 * Converts an export made of index.xml and semicolon-separated text files (customer.txt,
 * vendor.txt, gl_account.txt, gl_entry.txt) into master records, balances and single bookings on a
 * ThirdPartyProvidersImport object. CanConvert recognises such an export.
 * MandantenstammAusWirtschaftsjahr reads the client name, fiscal year and account lengths from it.
 * DatenEinlesen then runs the import in a fixed order: DatenfelderErmitteln maps column names to
 * positions, Verdichtungen1 and Verdichtungen2 derive collective accounts into Dict_Verdichtung
 * and the skip list, the three master readers use them, and the posting reader runs last. The
 * encoding property and Dict_Verdichtung are shared by all of these steps.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Globalization;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;
using System.Xml;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most switch properties below are constants, so the host cannot change which parts this
    /// provider offers. Only Automatically, cbx_Aufbereitung_Enabled, Buchungskreisverwaltung and
    /// encoding can be set from outside.
    /// </summary>
    class MicrosoftDynamicsUS : IThirdPartyProvider
    {
        #region Variables declarations

        /// <summary>
        /// Maps an old person account to the old general ledger account it was collected on. The
        /// key has the form built in Verdichtungen1: prefix first, then numeric normalisation. Only
        /// Verdichtungen2 fills it, right after clearing it, and Debitorenstamm and Kreditorenstamm
        /// read it to set VERDICHTKONTO. As an instance field it keeps its content between calls
        /// until Verdichtungen2 runs again.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Decodes every text file this class reads: the general ledger, customer and vendor files
        /// in the length detection, both StreamReaders over gl_entry.txt, and the PrepareData
        /// calls. It defaults to UTF-8. A caller that sets another encoding before DatenEinlesen
        /// changes how all of these are decoded. index.xml is loaded through XmlDocument and does
        /// not use this property.
        /// </summary>
        public Encoding encoding {get; set;} = Encoding.UTF8;

        #endregion

        #region Properties Declarations

        #region Schalter Programm

        /// <summary>
        /// A constant, so the processing type cannot be chosen for this provider.
        /// </summary>
        public string Aufbereitungsart { get { return "BSL 4"; } }

        /// <summary>
        /// Host-settable switches. No method of this class reads them, so they carry state for the
        /// caller only.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        public bool Buchungskreisverwaltung { get; set; }

        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        /// <summary>
        /// The chk_ pairs are fixed. Anlagenbuchhaltung and OpListen are off and disabled.
        /// Buchungen, Debitoren, Finanzbuchhaltung, Kreditoren, Sachkonten and SaldenListen are on
        /// and enabled. Mandant is on but disabled, so this pair cannot switch it off.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }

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

        public bool chk_OpListen_Enabled { get { return false; } }

        public bool chk_OpListen_Checked { get { return false; } }

        public bool chk_Sachkonten_Enabled { get { return true; } }

        public bool chk_Sachkonten_Checked { get { return true; } }

        public bool chk_SaldenListen_Enabled { get { return true; } }

        public bool chk_SaldenListen_Checked { get { return true; } }

        /// <summary>
        /// Like Controlling_Verwaltung and Steuerschluessel_Verwaltung, these three return a fixed
        /// false.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        public bool skipKonten_Standard { get { return false; } }

        #endregion

        #region Schalter Optionen

        /// <summary>
        /// Of the prefix options, only Voranstellen can be enabled. Neither Voranstellen nor
        /// Ersetzen starts checked, and Praefix_Freischalten is on.
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } }

        /// <summary>
        /// Prefix digits for customers and vendors. With prefix mode on, customer 123 becomes 1123
        /// and vendor 123 becomes 7123.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value { get { return 1; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }

        #endregion

        /// <summary>
        /// Returns ToString() of the instance, which for this class is the full type name. Callers
        /// here take the part after the last '.' and store it as the provider name in the client
        /// record.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion

        #region Methods Declarations

        /// <summary>
        /// Accepts an export only when gl_entry.txt and a file whose name contains "index" are both
        /// in the list.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool erg = false;
            string erg_Kn_Deb = "gl_entry.txt";
            string erg_index = "index";

            bool KontoKontenstamm = false;
            bool Index = false;

            // Every path is checked. The order does not matter, because the two flags only ever
            // change from false to true. An empty list leaves both false.
            foreach (string FremdanbieterInfo in FremdanbieterInfos)
            {
                FileInfo fi = new FileInfo(FremdanbieterInfo);

                // Exact name match after lower-casing, so "GL_Entry.txt" counts but
                // "gl_entry_2023.txt" does not. Only the file name is compared, and the file does
                // not have to exist.
                if (fi.Name.ToLower().Equals(erg_Kn_Deb))
                {
                    KontoKontenstamm = true;
                }

                // A substring test. Any file with "index" anywhere in its name, such as
                // "Index.xml" or "reindex.log", sets the flag.
                if (fi.Name.ToLower().Contains(erg_index))
                {
                    Index = true;
                }
            }

            // Both flags are plain bools, so the non-short-circuit & gives the same result as &&.
            if (KontoKontenstamm & Index)
            {
                erg = true;
            }

            return erg;
        }

        public List<string> EmbeddedProvider()
        {
            return new List<string> { "MicrosoftDynamicsUS" };
        }

        public bool SetControls(string ProviderName)
        {
            // Default Einstellungen
            bool erg = false;

            // Welche Provider werden geladen => Liste erweitern
            List<string> EmbeddedProvider = this.EmbeddedProvider();

            // Jeden Provider einzeln prüfen
            foreach (string nameProvider in EmbeddedProvider)
            {
                // Case-sensitive comparison with the single name from EmbeddedProvider.
                // "microsoftdynamicsus" or null gives false.
                if (nameProvider == ProviderName)
                {
                    erg = true;
                    break;
                }

            }

            return erg;
        }

        /// <summary>
        /// Detects the client and fiscal year for the export in PathZeitraum. It reads the name and
        /// place from DataSupplier, takes the fiscal year from the Validity of the first table in
        /// URL order, and works out the account lengths from the master files. The returned list
        /// always holds a single entry. An empty client number or Result false means detection
        /// failed.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Initialisierung des Rückgabeparameters
            var erg = new List<Mandantenstamm>();

            // Analysedatei
            FileInfo fi;

            // Analyse is used only by the manual check and by ErrorResult below. Every return path
            // adds this mandantenstamm to erg, except the "no" answer to the short-account
            // question, which returns a fresh record.
            var analyse = new Analyse();
            var mandantenstamm = new Mandantenstamm();

            // Only the exact text "manuell" runs the manual check, which sets Result. Any other
            // value, including null, marks the record as found and goes straight to reading the
            // files.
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
                // With Result false, the early return happens only when ErrorResult reports OK.
                // Otherwise the if/else ends, and the record is added at the end with Result still
                // false and nothing read from the files.
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    erg.Add(mandantenstamm);

                    return erg;
                }
            }
            else
            {
                var ListIndexxml = new List<string>();

                // More than one index.xml means several years in one folder. Detection stops after
                // the user is told.
                ListIndexxml = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                // Zero matches pass this check. erg_index below is then null, File.Exists(null) is
                // false, and the name and period steps are skipped, while the length detection
                // still runs.
                if (ListIndexxml.Count > 1)
                {
                    // The dialog gets the number of index.xml files found and the short provider
                    // name. Whatever it returns, the method then gives back a record with an empty
                    // client number and Result false.
                    var abbruch = mandantenstamm.Error_AnzahlJahre_Result(ListIndexxml.Count, NameDerKlasse.Split('.').Last()).ToString();

                    ListIndexxml.Clear();

                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    erg.Add(mandantenstamm);

                    return erg;
                }

                // The passed-in factors are replaced, so the caller's object is never changed
                // here.
                faktoren = new Faktoren();

                // A local import object, used only to get the general ledger column positions from
                // index.xml for the length detection. Nothing read into it is returned.
                var imp = new ThirdPartyProvidersImport();

                // DatenfelderErmitteln searches below faktoren.Path_Import, so this assignment has
                // to come first.
                faktoren.Path_Import = PathZeitraum;

                // Besides filling imp's four column maps, this call can already show the index.xml
                // error dialogs and the missing-posting-field warning during detection.
                DatenfelderErmitteln("index.xml", imp, faktoren);

                string erg_Debitor = "customer.txt";
                string erg_Kreditor = "vendor.txt";
                string erg_Gl_Account = "gl_account.txt";

                string erg_index = ListIndexxml.FirstOrDefault();

                if (File.Exists(erg_index))
                {
                    fi = new FileInfo(erg_index);

                    string restPath = fi.Directory.Name;

                    var ListMedia = new List<string>();

                    XmlDocument doc3 = new XmlDocument();

                    doc3.Load(fi.FullName);

                    // GetElementsByTagName finds DataSupplier elements at any depth of the
                    // document.
                    XmlNodeList nList2 = doc3.DocumentElement.GetElementsByTagName("DataSupplier");

                    for (int i = 0; i < nList2.Count; i++)
                    {
                        // The slashes are removed from the XML text so that closing tags split the
                        // same way as opening tags. Index 1 is then the name and index 3 the
                        // place. "&amp;" in the name is written as "und".
                        ListMedia.Add(nList2[i].InnerXml.Replace("/", ""));
                    }

                    for (int i = 0; i < ListMedia.Count; i++)
                    {
                        var split = new string[] { "<Name>", "<Location>", "<Comment>" };

                        // Example: InnerXml "<Name>A &amp;
                        // B</Name><Location>Köln</Location><Comment>x</Comment>" loses its slashes
                        // and splits into "", "A &amp; B", "", "Köln", "", "x", "". Index 1 is
                        // then the name and index 3 the place. A slash inside a value is removed
                        // as well.
                        var erg2 = ListMedia[i].Split(split, StringSplitOptions.None);

                        var Name = erg2[1].Replace("&amp;", "und");
                        var Ort = erg2[3];

                        // Each DataSupplier writes the same fields, so with several suppliers the
                        // last one decides. Name and short name get the same text.
                        mandantenstamm.Name1 = Name;
                        mandantenstamm.Kurzbezeichnung = Name;
                        mandantenstamm.Ort = Ort;
                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }
                }

                // The same index.xml is loaded again, this time for the fiscal-year dates. Errors
                // in this block end in the message box at its end, and the method then goes on
                // with the length detection.
                if (File.Exists(erg_index))
                {
                    try
                    {
                        var ListMedia = new List<string>();

                        fi = new FileInfo(erg_index);

                        mandantenstamm.PathOriginalFibu = fi.DirectoryName;

                        XmlDocument doc2 = new XmlDocument();

                        #region Ermitteln WJ Start
                        try
                        {
                            doc2.Load(fi.FullName);

                            XmlNodeList nList = doc2.DocumentElement.GetElementsByTagName("URL");

                            for (int i = 0; i <= nList.Count - 1; i++)
                            {
                                ListMedia.Add(nList[i].InnerXml);
                            }

                            // Table URLs are sorted so that the first valid period found comes
                            // from the alphabetically first table.
                            ListMedia = ListMedia.OrderBy(q => q).ToList();
                        }
                        catch (Exception x)
                        {
                        }
                        #endregion

                        var temp = new Zeitraum();

                        var datei_Zeitraum = new List<Zeitraum>();

                        XmlDocument doc4 = new XmlDocument();

                        doc4.Load(fi.FullName);

                        // Table elements below Media at any depth. The loop below matches their
                        // URL text against the sorted list, so the scan follows the sorted URLs
                        // rather than document order.
                        XmlNodeList tablenode = doc4.DocumentElement.SelectNodes("//Media//Table");

                        #region Validity
                        try
                        {
                            for (int k = 0; k < ListMedia.Count; k++)
                            {
                                foreach (XmlNode node in tablenode)
                                {
                                    // A Table without a URL element throws here. The catch around
                                    // the whole scan then ends it and keeps the periods collected
                                    // so far.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (ListMedia[k] ?? ""))
                                    {
                                        var listdate = node.SelectSingleNode("Validity");

                                        if (listdate != null)
                                        {
                                            try
                                            {
                                                // Each child of Validity is tried in turn. A child
                                                // without From or To throws in the inner try and is
                                                // passed over by continue.
                                                foreach (XmlNode node1 in listdate.ChildNodes)
                                                {
                                                    temp = new Zeitraum();
                                                    temp.Datei = ListMedia[k];
                                                    try
                                                    {
                                                        temp.Anfang = node1.SelectSingleNode("From").InnerText;
                                                        temp.Ende = node1.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception x)
                                                    {
                                                        continue;
                                                    }

                                                    datei_Zeitraum.Add(temp);
                                                    // Only the first Validity child with both From and
                                                    // To is used per table.
                                                    break;
                                                }
                                            }
                                            catch (Exception x)
                                            { }

                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        { }
                        #endregion

                        var datum_from = new List<string>();

                        // If no period was found, the fiscal-year fields stay unset and the record
                        // goes on without them.
                        if (datei_Zeitraum.Count > 0)
                        {
                            #region Jahr <> Wirtschaftsjahr

                            #region Start
                            foreach (var item in datei_Zeitraum)
                            {
                                datum_from.Add(item.Anfang + ";" + item.Ende);
                                break;
                            }
                            #endregion

                            // arr_from[0] is the From text and arr_from[1] the To text of the
                            // first period collected.
                            var arr_from = datum_from[0].Split(';');

                            // The formats include the day-first "dd/MM/yyyy" and several
                            // month-first forms with times. Only From is tested against them, and
                            // To is then cut by the same branch.
                            var con = new[] { "dd/MM/yyyy",
                                                "M/d/yyyy h:mm tt",
                                                "MM/dd/yyyy hh:mm:ss",
                                                "M/d/yyyy h:mm:ss",
                                                "M/d/yyyy hh:mm tt",
                                                "M/d/yyyy hh tt",
                                                "M/d/yyyy h:mm",
                                                "M/d/yyyy h:mm",
                                                "MM/dd/yyyy hh:mm",
                                                "M/dd/yyyy hh:mm" };

                            DateTime numericCheck;

                            // German culture with format strings that use '/' makes the slash the
                            // date separator. For a match, day, month and year are then cut at
                            // fixed positions 0, 3 and 6, which assumes two-digit day and month.
                            if (DateTime.TryParseExact(arr_from[0], con, new CultureInfo("de-DE"), DateTimeStyles.None, out numericCheck))
                            {
                                // For a matched From such as "01.04.2023", cutting at 0, 3 and 6
                                // gives day 01, month 04 and year 2023. WjBeginn keeps the text as
                                // given, while the else branch builds it with dots.
                                mandantenstamm.WjBeginn = arr_from[0];
                                mandantenstamm.WjBeginnTag = arr_from[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = arr_from[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = arr_from[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                // The To text is not tested on its own. It is cut at the positions
                                // chosen for From.
                                mandantenstamm.WjEnde = arr_from[1];
                                mandantenstamm.WjEndeTag = arr_from[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = arr_from[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = arr_from[1].Substring(6, 4);
                            }
                            else
                            {
                                // Anything else is treated as yyyyMMdd. "20230101" gives
                                // 01.01.2023.
                                mandantenstamm.WjBeginnTag = arr_from[0].Substring(6, 2);
                                mandantenstamm.WjBeginnMonat = arr_from[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = arr_from[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;

                                mandantenstamm.WjBeginn =
                                    mandantenstamm.WjBeginnTag + '.' +
                                    mandantenstamm.WjBeginnMonat + '.' +
                                    mandantenstamm.WjBeginnJahr;

                                // To is cut at the same yyyyMMdd positions. A To text shorter than
                                // eight characters throws and ends in the message box below.
                                mandantenstamm.WjEndeTag = arr_from[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = arr_from[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = arr_from[1].Substring(0, 4);

                                mandantenstamm.WjEnde =
                                    mandantenstamm.WjEndeTag + '.' +
                                    mandantenstamm.WjEndeMonat + '.' +
                                    mandantenstamm.WjEndeJahr;
                            }

                            #endregion
                        }
                    }

                    catch (Exception x)
                    {
                        // The message shows the exception text. Fields set before the failure
                        // stay, and detection moves on to the account lengths.
                        MessageBox.Show(x.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }

                #region Ermittlung Anzahl Stellen Personen- und Sachkonten
                // Everything in this region shares one empty catch at its end. Any exception, such
                // as a row with too few fields or a non-numeric length, ends the region silently,
                // and the method goes on with the stored settings.
                try
                {
                    var guv1_list = new List<string>();
                    var guv1_list_import = new List<string>();

                    // Searched in all subfolders. Only the first match is read below.
                    guv1_list = Directory.EnumerateFiles(PathZeitraum, erg_Gl_Account.Replace(" ", string.Empty).ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    // A general ledger file named "sachkonto .txt" is accepted as a fallback.
                    if (guv1_list.Count == 0) // zur Vereinheitlichung Sachkontenstamm
                    {
                        guv1_list = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    }

                    if (guv1_list.Count > 0)
                    {
                        // Schlüssel anlegen
                        int guv1_Schluessel_name = 1;
                        // Default positions are 1 for the name and 0 for the number when index.xml
                        // gives none. The general ledger map keeps dots, so "Nr." is tried after
                        // "Nr" and overrides it when both exist.
                        int guv1_Schluessel_nr = 0;

                        // GUV-Position Konget Programm zwischenspeichern
                        if (imp.Dict_Sachkonten.TryGetValue("Name", out int value_guv1)) { guv1_Schluessel_name = value_guv1; }
                        if (imp.Dict_Sachkonten.TryGetValue("Nr", out int value_nr)) { guv1_Schluessel_nr = value_nr; }
                        if (imp.Dict_Sachkonten.TryGetValue("Nr.", out int value_nrPunkt)) { guv1_Schluessel_nr = value_nrPunkt; }

                        // The seven reference numbers start empty. Each stays empty if no row
                        // matches its keyword, and SkrParameter receives them in this order.
                        string ban10_nr = string.Empty;
                        string kas10_nr = string.Empty;
                        string bzk20_nr = string.Empty;
                        string bzk30_nr = string.Empty;
                        string sttn_nr = string.Empty;
                        string rechk_nr = string.Empty;
                        string bewd_nr = string.Empty;

                        // The whole file is loaded at once and then scanned in eight passes, one
                        // per keyword. Each pass starts again at the first row.
                        guv1_list_import = System.IO.File.ReadAllLines(guv1_list[0], encoding).ToList();

                        #region Bank
                        // A row with only one field throws at ElementAt(1). That ends the whole
                        // region through the empty catch at its end, including the person-account
                        // lengths.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            // Sum, heading, from-sum and to-sum lines are never taken as the
                            // reference account.
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            // The column-2 checks run only when the row has more than two fields.
                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            // The first row whose name starts with the keyword gives the reference
                            // account. Its number is normalised through Int64, so "01200" gives
                            // "1200", and a non-numeric number aborts the whole length detection.
                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                            {
                                ban10_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                ban10_nr = Convert.ToString(Convert.ToInt64(ban10_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Kasse
                        // Same skip rules as the Bank pass. This pass takes the first row whose
                        // name starts with "ford lul" and stores its number in kas10_nr.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                            {
                                kas10_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                kas10_nr = Convert.ToString(Convert.ToInt64(kas10_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Geldtransit
                        // Same skip rules. The first name starting with "geldtransit" gives
                        // bzk20_nr.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                bzk20_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                bzk20_nr = Convert.ToString(Convert.ToInt64(bzk20_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Durchlaufende Posten
                        // Same skip rules. The first name starting with "kasse" gives bzk30_nr.
                        // Here lower-casing comes before the quote removal, which yields the same
                        // text because quotes have no case.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                            {
                                bzk30_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                bzk30_nr = Convert.ToString(Convert.ToInt64(bzk30_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Steuern
                        // Same skip rules. The first name starting with "entgelt erworb konz"
                        // gives sttn_nr.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                            {
                                sttn_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                sttn_nr = Convert.ToString(Convert.ToInt64(sttn_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Rechnungsabgrenzung
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                sttn_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                sttn_nr = Convert.ToString(Convert.ToInt64(sttn_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Bilanzeröffnungskonto
                        // Same skip rules. The first name starting with "bilanzeroeffnungskonto"
                        // gives rechk_nr.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                            {
                                rechk_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                rechk_nr = Convert.ToString(Convert.ToInt64(rechk_nr));
                                break;
                            }
                        }
                        #endregion

                        #region Verbindlichkeiten LuL
                        // Same skip rules. The first name starting with "verbdlk lul" gives
                        // bewd_nr.
                        for (int i = 0; i < guv1_list_import.Count; i++)
                        {
                            if (guv1_list_import[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                continue;
                            }

                            if (guv1_list_import[i].Split(';').Count() > 2)
                            {
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                if (guv1_list_import[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                {
                                    continue;
                                }
                            }

                            if (guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                            {
                                bewd_nr = guv1_list_import[i].Split(';').ElementAt(guv1_Schluessel_nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                bewd_nr = Convert.ToString(Convert.ToInt64(bewd_nr));
                                break;
                            }
                        }
                        #endregion

                        // The reference account numbers feed the chart parameters. A non-empty
                        // general ledger length counts as detected.
                        mandantenstamm.SkrParameter(mandantenstamm, ban10_nr, kas10_nr, bzk20_nr, bzk30_nr, sttn_nr, rechk_nr, bewd_nr);

                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            // LaengeSachkonten is read right after SkrParameter. If it is empty,
                            // Art_Laenge_Sachkonten stays as it was.
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }

                    var fc1_list = new List<string>();
                    var fc1_list_import = new List<string>();

                    var fc2_list = new List<string>();
                    var fc2_list_import = new List<string>();

                    // D_list_Len collects customer number lengths, H_list_Len vendor number
                    // lengths, and fc3_list_Len both together. Personen_Laengen gets all three.
                    var fc3_list_Len = new List<int>();
                    var H_list_Len = new List<int>();
                    var D_list_Len = new List<int>();

                    // Only the first customer.txt below the folder is used.
                    fc1_list = Directory.EnumerateFiles(PathZeitraum, erg_Debitor.ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (fc1_list.Count > 0)
                    {
                        fc1_list_import = System.IO.File.ReadAllLines(fc1_list[0], encoding).ToList();

                        for (int i = 0; i < fc1_list_import.Count; i++)
                        {
                            // Column 0 is taken as the number here, without the index.xml column
                            // map. Every row counts, so a header row, if the file has one, adds
                            // its length too.
                            var erg_len = fc1_list_import[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            double erg_len_double;

                            // double.TryParse uses the current culture. Text that fails keeps its
                            // raw length, so "K-100" counts 5.
                            if (double.TryParse(erg_len, out erg_len_double))
                            {
                                erg_len = erg_len_double.ToString();

                            }

                            // A numeric number is measured after normalisation, so "00123" counts
                            // as 3 digits.
                            fc3_list_Len.Add(erg_len.Length);

                            D_list_Len.Add(erg_len.Length);
                        }
                    }

                    fc1_list.Clear();
                    fc1_list_import.Clear();

                    // Vendors are measured the same way, with their lengths going to H_list_Len
                    // and the shared list.
                    fc2_list = Directory.EnumerateFiles(PathZeitraum, erg_Kreditor.ToLower(), System.IO.SearchOption.AllDirectories).ToList();

                    if (fc2_list.Count > 0)
                    {
                        fc2_list_import = System.IO.File.ReadAllLines(fc2_list[0], encoding).ToList();

                        for (int i = 0; i < fc2_list_import.Count; i++)
                        {
                            var erg_len = fc2_list_import[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            double erg_len_double;

                            if (double.TryParse(erg_len, out erg_len_double))
                            {
                                erg_len = erg_len_double.ToString();

                            }

                            fc3_list_Len.Add(erg_len.Length);

                            H_list_Len.Add(erg_len.Length);
                        }
                    }

                    // Personen_Laengen derives the person-account length from the three lists and
                    // may set Result to false, which is checked next.
                    mandantenstamm.Personen_Laengen(mandantenstamm, D_list_Len, H_list_Len, fc3_list_Len);

                    // A failed length check returns the record with an empty client number. The
                    // stored settings below are not applied.
                    if (mandantenstamm.Result == false)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        erg.Add(mandantenstamm);
                        return erg;
                    }

                    // Person accounts shorter than 5 digits cannot be redirected with a prefix.
                    // Answering no returns an empty client record.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        // LaengePersonenkonten is converted with Convert.ToInt32. Empty or
                        // non-numeric text throws and ends the region silently, so this question
                        // is not asked.
                        if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                        {
                            // Yes only clears the working lists. The record keeps every detected
                            // value, and the method goes on to the stored settings.
                            fc1_list.Clear();
                            fc3_list_Len.Clear();
                            H_list_Len.Clear();
                            D_list_Len.Clear();
                            guv1_list.Clear();
                            guv1_list_import.Clear();
                            fc2_list_import.Clear();
                        }
                        else
                        {
                            fc1_list.Clear();
                            fc3_list_Len.Clear();
                            H_list_Len.Clear();
                            D_list_Len.Clear();
                            guv1_list.Clear();
                            guv1_list_import.Clear();
                            fc2_list_import.Clear();

                            // No replaces the record with a new, empty one. Name, fiscal year and
                            // lengths are all dropped.
                            mandantenstamm = new Mandantenstamm();
                            erg.Add(mandantenstamm);
                            return erg;
                        }
                    }

                    fc1_list.Clear();
                    fc2_list_import.Clear();
                    fc3_list_Len.Clear();
                    guv1_list.Clear();
                    guv1_list_import.Clear();
                }
                catch (Exception x)
                {
                }
                #endregion

                var Datei_custom2_csv_Import = new List<string>();

                #region Diverse Importinformationen
                // Stored client settings from dtb_mandant2.csv, if present, are applied last.
                Datei_custom2_csv_Import = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();

                if (Datei_custom2_csv_Import.Count > 0)
                {
                    // MandantenstammGespeichert gets every dtb_mandant2.csv path found below the
                    // folder.
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, Datei_custom2_csv_Import);
                }
                #endregion
            }

            // Reached on success, and also when Result was false and ErrorResult did not report
            // OK.
            erg.Add(mandantenstamm);
            return erg;
        }

        /// <summary>
        /// The order matters. Collective accounts are found before the master data that uses them,
        /// and postings come last, followed by the balance check.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Initialisierung des Saldenlisten-Dictionarys um am Schluss abgleichen zu können
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            // Filename Stammdaten und Bewegungsdaten festlegen: Debitoren, Kreditoren, Sachkonten und Buchungen - Dateiname immer klein schreiben
            string erg_Debitor = string.Empty;
            string erg_Kreditor = string.Empty;
            string erg_Gl_Account = string.Empty;
            string erg_Gl_Entry = string.Empty;

            // Target names are in lower case. The scan below lower-cases each file name and
            // removes its spaces before comparing, so "Customer .txt" matches customer.txt.
            string custom_Debitor = "customer.txt";
            string custom_Kreditor = "vendor.txt";
            string custom_Gl_Account = "gl_account.txt";
            string custom_Gl_Entry = "gl_entry.txt";

            #region Ermittlung Dateinamen
            // Filenames are compared in lower case with spaces removed. When a name occurs more
            // than once, the last file found wins.
            var file_list = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories));

            // Only .txt files are scanned. A file whose switch in faktoren is off leaves its path
            // empty, so its reader is skipped even though the file exists.
            foreach (string item in file_list.ToList())
            {
                FileInfo fi = new FileInfo(item);

                var Filename = fi.Name.ToLower().Replace(" ", string.Empty);

                if (Filename.Equals(custom_Debitor))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        erg_Debitor = fi.FullName;
                    }
                }
                else
                {
                    if (Filename.Equals(custom_Kreditor))
                    {
                        if (faktoren.Chk_Kreditoren)
                        {
                            erg_Kreditor = fi.FullName;
                        }
                    }
                    else
                    {
                        if (Filename.Equals(custom_Gl_Account))
                        {
                            if (faktoren.Chk_Sachkonten)
                            {
                                erg_Gl_Account = fi.FullName;
                            }
                        }
                        else
                        {
                            if (Filename.Equals(custom_Gl_Entry))
                            {
                                if (faktoren.Chk_Buchungen)
                                {
                                    erg_Gl_Entry = fi.FullName;
                                }
                            }
                        }
                    }
                }
            }
            #endregion

            // Datenfelder in Parameterdatei aufnehmen
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            // Prüfen, ob Buchungsdatei vorhanden ist => Verdichtungsbuchungen müssen ermittelt werden
            if (!string.IsNullOrEmpty(erg_Gl_Entry))
            {
                // Runs before the master readers because Verdichtungen2 rebuilds Dict_Verdichtung
                // and dictSkipkonten. Without a postings file neither is rebuilt, and both keep
                // whatever they held before.
                Verdichtungen1(erg_Gl_Entry, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Sachkonten
            if (!string.IsNullOrEmpty(erg_Gl_Account))
            {
                // General ledger accounts are read before customers and vendors, so their balances
                // enter Dict_Abgleich_Saldenliste first. A person account with the same target is
                // then only added to that entry's total and gets no balance record of its own.
                Sachkontenstamm(erg_Gl_Account, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Debitoren
            if (!string.IsNullOrEmpty(erg_Debitor))
            {
                Debitorenstamm(erg_Debitor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Kreditoren
            if (!string.IsNullOrEmpty(erg_Kreditor))
            {
                Kreditorenstamm(erg_Kreditor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            // Festschreiben der Buchungen BSL 4 for Microsoft Dynamcis
            if (!string.IsNullOrEmpty(erg_Gl_Entry))
            {
                // Postings are read after the master data. Each general ledger account is checked
                // with SkipKonto_Check against the skip list from Verdichtungen2, and
                // collective-account lines are moved onto person accounts.
                Buchungen_Sachkonten_Only_Bsl4(erg_Gl_Entry, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport); // Ordnungsgemäß

                // Abgleich
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
        }

        #region DatenfelderErmitteln => Ermittlung der Strukturdaten

        #region DatenfelderErmitteln

        /// <summary>
        /// Builds the column-index maps for customers, vendors, general ledger accounts and
        /// postings from the VariableLength entries in index.xml. Each map is keyed by the column
        /// name with dots removed, except for general ledger accounts, which keep their dots. The
        /// position counts every column, including ones whose name is skipped, so indices match the
        /// file columns.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All four maps are replaced first. A table missing from index.xml therefore leaves an
            // empty map rather than positions from an earlier call.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();

            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();

            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();

            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            var str_index = "index.xml";
            var temp = new List<string>();

            // Only the first index.xml found is used. Its directory is a DirectoryInfo built on
            // the file path, so its parent is the folder that holds index.xml.
            temp = Directory.EnumerateFiles(faktoren.Path_Import, str_index.ToLower(), System.IO.SearchOption.AllDirectories).ToList();

            // If no index.xml exists below Path_Import, the method ends here without a message.
            // The field checks and their warning sit inside this branch.
            if (temp.Count > 0)
            {
                var dirInfo = new DirectoryInfo(temp.First());

                dirInfo = dirInfo.Parent;

                if (File.Exists(Path.Combine(dirInfo.FullName, str_index)))
                {
                    XmlDocument doc = new XmlDocument();

                    try
                    {
                        doc.Load(Path.Combine(dirInfo.FullName, str_index));

                        XmlNode variablelength;

                        // Every Table is compared with all four file names, with the URL
                        // lower-cased, and tables with other URLs are ignored. A Table without a
                        // URL throws here and ends the loop in the outer catch, which shows the
                        // index.xml error.
                        foreach (XmlNode node in doc.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("customer.txt"))
                            {
                                // A table without VariableLength makes the foreach throw, and its
                                // catch moves on to the next table.
                                variablelength = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var i = 0;

                                    // i is the position of the column in the text file. A child
                                    // without a Name element reaches continue before i++, so it
                                    // takes no position and later columns keep the lower index.
                                    foreach (XmlNode node1 in variablelength.ChildNodes)
                                    {
                                        var dat_1 = new Datenfeld();

                                        try
                                        {
                                            // Dots are removed from the key, so "Nr." becomes
                                            // "Nr", the key the customer reader asks for.
                                            dat_1.Feld = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            dat_1.Description = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // A repeated column name keeps its first position.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(dat_1.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(dat_1.Description, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendor.txt"))
                            {
                                variablelength = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var i = 0;

                                    foreach (XmlNode node1 in variablelength.ChildNodes)
                                    {
                                        var dat_1 = new Datenfeld();

                                        try
                                        {
                                            dat_1.Feld = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            dat_1.Description = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(dat_1.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(dat_1.Description, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("gl_account.txt"))
                            {
                                variablelength = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var i = 0;

                                    foreach (XmlNode node1 in variablelength.ChildNodes)
                                    {
                                        var dat_1 = new Datenfeld();

                                        try
                                        {
                                            // Keys keep their dots here, so readers of this map
                                            // try both "Nr" and "Nr.".
                                            dat_1.Feld = node1.SelectSingleNode("Name").InnerText;
                                            dat_1.Description = node1.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(dat_1.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(dat_1.Description, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if ((node.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("gl_entry.txt"))
                            {
                                variablelength = node.SelectSingleNode("VariableLength");

                                try
                                {
                                    var i = 0;

                                    foreach (XmlNode node1 in variablelength.ChildNodes)
                                    {
                                        var dat_1 = new Datenfeld();

                                        try
                                        {
                                            // Posting keys lose their dots like the customer and
                                            // vendor keys.
                                            dat_1.Feld = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            dat_1.Description = node1.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                            // "Document Date" is renamed to the German name that
                                            // later code asks for.
                                            if (dat_1.Description.Equals("Document Date"))
                                            {
                                                dat_1.Feld = "Belegdatum";
                                                dat_1.Description = "Belegdatum";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(dat_1.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(dat_1.Description, i);
                                        }

                                        i++;
                                    }
                                }
                                catch (Exception)
                                { }
                            }
                        }
                    }
                    catch (Exception x)
                    {
                        // After this message the method goes on to the posting field checks with
                        // whatever was mapped before the failure.
                        MessageBox.Show(x.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                // Each flag marks a missing posting column. One combined message lists all missing
                // columns.
                bool alle_da_Det = true;
                bool alle_da_Tnr = true;
                bool alle_da_Hkz = true;
                bool alle_da_Hnr = true;

                var Str_Felder = string.Empty;


                // Missing posting columns only cause a warning. Conversion goes on, and those
                // fields stay empty.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    alle_da_Det = false;
                    Str_Felder += "Buchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }


                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    alle_da_Tnr = false;
                    Str_Felder += "\r\nBuchungen Sachkonten haben kein Feld => Transkationsnummer\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    alle_da_Hkz = false;
                    Str_Felder += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsart\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    alle_da_Hnr = false;
                    Str_Felder += "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsnr\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    alle_da_Hnr = false;
                    Str_Felder += "\r\nBuchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    alle_da_Hnr = false;
                    Str_Felder += "\r\nBuchungen Sachkonten haben kein Feld => GlobalerDimensionscode1\r\n";
                }

                if (!alle_da_Det | !alle_da_Tnr | !alle_da_Hkz | !alle_da_Hnr)
                {
                    MessageBox.Show(
                        Str_Felder +
                        "\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                temp.Clear();
            }
        }
        #endregion
        #endregion

        #region Verdichtungen1 => Aufbereitung aller Verdichtungsbuchungen

        #region Methode Verdichtungen1 => Ermittlung und Aufbereitung der Verdichtungsbuchungen ( Fibu-Beleginfos in BSL 4 Schnittstelle )

        /// <summary>
        /// Reads gl_entry.txt and collects only lines whose source type is "debitor" or "kreditor"
        /// and whose VAT product posting group and global dimension code 1 are both empty. Each
        /// collected line pairs a person account (AltGegenkonto) with the general ledger account it
        /// was posted to (AltKonto). Verdichtungen2 derives the collective accounts from these
        /// pairs.
        /// </summary>
        void Verdichtungen1(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // de-DE is used only for the amount column below.
            CultureInfo provider = CultureInfo.CreateSpecificCulture("de-DE");

            var List_Personnen_Verdichtungsbuchungen = new List<Buchung>();

            int num_buc = 0;

            using (StreamReader reader = new StreamReader(path, this.encoding))
            {
                // There is no header handling. A header row fails the source-type test like any
                // other unusable line.
                string line = reader.ReadLine();

                // Reading stops at the first empty line, so an empty line in the middle of the
                // file ends the pass early.
                while (!string.IsNullOrEmpty(line))
                {
                    num_buc++;

                    var temp = new Buchung();

                    string[] data1;

                    string Typ_Dest = string.Empty;

                    // A strict quoted parse is tried first. If a line has stray quotes and that
                    // parse throws, the line is read again without quote handling, so ';' inside
                    // quotes then splits fields.
                    try
                    {
                        using (StringReader sr1 = new StringReader(line))
                        {
                            using (TextFieldParser parser1 = new TextFieldParser(sr1))
                            {
                                parser1.Delimiters = new string[] { ";" };
                                parser1.TextFieldType = FieldType.Delimited;
                                parser1.HasFieldsEnclosedInQuotes = true;
                                data1 = parser1.ReadFields();
                            }
                        }
                    }
                    catch (Exception)
                    {
                        using (StringReader sr1 = new StringReader(line))
                        {
                            using (TextFieldParser parser1 = new TextFieldParser(sr1))
                            {
                                parser1.Delimiters = new string[] { ";" };
                                parser1.TextFieldType = FieldType.Delimited;
                                parser1.HasFieldsEnclosedInQuotes = false;
                                data1 = parser1.ReadFields();
                            }
                        }
                    }

                    try
                    {
                        #region Herkunftsart: K, D, 0
                        // Without a Herkunftsart column no line qualifies. The list handed to
                        // Verdichtungen2 then stays empty, and that run only clears both maps.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int value))
                        {
                            temp.Herkunftskz = data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // The source type is compared in lower case against the German values
                            // "debitor" and "kreditor". Any other value skips the line.
                            if (temp.Herkunftskz.ToLower().Equals("debitor") || temp.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                #region Microsoft: MwStProduktbuchungsgruppe
                                // A line needs every column named below:
                                // MwStProduktbuchungsgruppe, Herkunftsnr, Transaktionsnr,
                                // GlobalerDimensionscode1, Gegenkontoart, Sachkontonr and Betrag.
                                // If any is missing from the map, the line is not collected, and
                                // no message is shown.
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out value))
                                {
                                    temp.BU_FREIESFELD1 = data1[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                    // Only lines with an empty VAT product posting group go on.
                                    if (string.IsNullOrEmpty(temp.BU_FREIESFELD1))
                                    {
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out value))
                                        {
                                            temp.AltGegenkonto = data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                            double erg_alt_double;

                                            // With prefix mode on, customers get Praefix_Debitor
                                            // and vendors Praefix_Kreditor in front. With prefixes
                                            // 1 and 7, customer 123 becomes "1123" and vendor 123
                                            // becomes "7123".
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (temp.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    temp.AltGegenkonto = faktoren.Praefix_Debitor + temp.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    temp.AltGegenkonto = faktoren.Praefix_Kreditor + temp.AltGegenkonto;
                                                }
                                            }

                                            // A numeric person number is normalised after the
                                            // prefix, the order Debitorenstamm and Kreditorenstamm
                                            // use for AltKonto: "00123" with prefix 1 gives "100123".
                                            if (double.TryParse(temp.AltGegenkonto, out erg_alt_double))
                                            {
                                                temp.AltGegenkonto = erg_alt_double.ToString();
                                            }

                                            temp.GEGENKONTO = temp.AltGegenkonto;

                                            // The account redirection table is applied only when a
                                            // chart change is active and is not the standard one.
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                // Only GEGENKONTO is redirected. AltGegenkonto keeps
                                                // the old number and becomes the Dict_Verdichtung
                                                // key, while Verdichtungen2 sorts multi-line groups
                                                // by GEGENKONTO.
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(temp.GEGENKONTO, out string value_konto)) { temp.GEGENKONTO = value_konto; }
                                            }


                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out value))
                                            {
                                                // The transaction number. Verdichtungen2 groups the
                                                // collected lines by it.
                                                temp.SortNumber = data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();


                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out value))
                                                {
                                                    temp.BU_FREIESFELD2 = data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                    // Only lines with an empty global dimension code 1
                                                    // go on.
                                                    if (string.IsNullOrEmpty(temp.BU_FREIESFELD2))
                                                    {
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out value))
                                                        {
                                                            Typ_Dest = data1[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                            // Only lines whose counter account type is neither
                                                            // customer nor vendor are kept, so person-to-person
                                                            // postings never yield a collective account.
                                                            if (Typ_Dest.ToLower() != "debitor" & Typ_Dest.ToLower() != "kreditor")
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out value))
                                                                {
                                                                    temp.AltKonto = data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                                                    // A line without a general ledger account cannot
                                                                    // name a collective account and is passed over.
                                                                    if (string.IsNullOrEmpty(temp.AltKonto))
                                                                    {
                                                                        line = reader.ReadLine();
                                                                        continue;
                                                                    }

                                                                    double erg_Sachkonto_double;

                                                                    // "01400" becomes "1400", the whole-number form that
                                                                    // later skip checks are made in.
                                                                    if (double.TryParse(temp.AltKonto, out erg_Sachkonto_double))
                                                                    {
                                                                        temp.AltKonto = erg_Sachkonto_double.ToString();
                                                                    }

                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out value))
                                                                    {
                                                                        // The amount is parsed with German culture, so
                                                                        // "1.234,56" reads as 1234.56.
                                                                        temp.BETRAG = Convert.ToDouble(data1[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), provider);

                                                                        // A non-numeric or empty amount throws before this
                                                                        // Add, and the catch below drops the line.
                                                                        List_Personnen_Verdichtungsbuchungen.Add(temp);
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                                #endregion
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                        #endregion
                    }
                    catch (Exception)
                    {
                        // Any failure, such as a line shorter than a mapped column index, drops
                        // only that line and reading goes on.
                        line = reader.ReadLine();
                        continue;
                    }

                    line = reader.ReadLine();
                }
            }

            // This has to run before Sachkontenstamm, Debitorenstamm and Kreditorenstamm. They
            // read Dict_Verdichtung and dictSkipkonten, which are filled here.
            Verdichtungen2(List_Personnen_Verdichtungsbuchungen, kontenrahmen_Alt);
        }
        #endregion

        #region Methode Verdichtungen2 => Aufbereitung Verdichtung
        /// <summary>
        /// Runs once per DatenEinlesen, right after Verdichtungen1, and decides at most one
        /// collective account per transaction group.
        /// </summary>
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Both the collective-account map and the skip list are rebuilt on every run. Skip
            // accounts from an earlier conversion must not carry over into this one.
            Dict_Verdichtung.Clear();

            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Person-side lines are grouped by transaction number. A group with one line maps its
            // person account directly to that line's general ledger account. A larger group is
            // sorted first and its top line decides the mapping.
            var Buchungen_Group = list.GroupBy(b => b.SortNumber);

            foreach (var group in Buchungen_Group)
            {
                Buchung temp;

                switch (group.Count())
                {
                    case 0:
                        break;
                    case 1:
                        temp = new Buchung();
                        // Example: transaction 4711 with one collected line, person 1123 on
                        // account 1600, maps 1123 to 1600 and puts 1600 on the skip list.
                        temp = group.First();

                        // Accounts starting with 15, 177, 21 or 26 never become a collective
                        // account or a skip account, even when they are the only general ledger
                        // side of a person posting.
                        if (!temp.AltKonto.StartsWith("15"))
                        {
                            if (!temp.AltKonto.StartsWith("177"))
                            {
                                if (!temp.AltKonto.StartsWith("21"))
                                {
                                    if (!temp.AltKonto.StartsWith("26"))
                                    {
                                        // The first transaction seen for a person account wins.
                                        // Later transactions of the same account do not replace
                                        // the mapping.
                                        if (!Dict_Verdichtung.ContainsKey(temp.AltGegenkonto))
                                        {
                                            Dict_Verdichtung.Add(temp.AltGegenkonto, temp.AltKonto);
                                        }

                                        // The collective account is added to the skip list. Its
                                        // balance and postings are then left out in
                                        // Sachkontenstamm, and in the bookings only the person
                                        // side is kept for it.
                                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(temp.AltKonto))
                                        {
                                            kontenrahmen_Alt.dictSkipkonten.Add(temp.AltKonto, 0);
                                        }
                                    }
                                }
                            }
                        }
                        break;
                    default:
                        // The group is copied into a list so it can be sorted and its top line
                        // taken.
                        List<Buchung> list_Temp = new List<Buchung>();

                        foreach (var x in group)
                        {
                            list_Temp.Add(x);
                        }

                        try
                        {
                            // Descending by counter account as a number, then by absolute amount,
                            // so the highest person account number with the largest amount comes
                            // first. With counter accounts 10002 and 10001, the line for 10002
                            // wins whatever its amount. Non-numeric counter accounts throw here
                            // and lead to the dialog below.
                            list_Temp = list_Temp.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList();
                        }
                        catch (Exception x)
                        {
                            switch (MessageBox.Show(x.Message + "\r\n\r\nEs sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?\r\n\r\nOK = Nächster Datensatz\r\n\r\nAbbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                            {
                                // OK moves on to the next transaction group and leaves this one
                                // without a collective account. Cancel leaves the method at once,
                                // so Dict_Verdichtung and dictSkipkonten keep only the groups
                                // handled so far.
                                case DialogResult.OK: continue;
                                case DialogResult.Cancel: return;
                            }
                        }

                        temp = new Buchung();
                        // After sorting, the line with the highest person account number decides
                        // the mapping for this transaction.
                        temp = list_Temp.First();

                        if (!temp.AltKonto.StartsWith("15"))
                        {
                            if (!temp.AltKonto.StartsWith("177"))
                            {
                                if (!temp.AltKonto.StartsWith("21"))
                                {
                                    if (!temp.AltKonto.StartsWith("26"))
                                    {
                                        if (!Dict_Verdichtung.ContainsKey(temp.AltGegenkonto))
                                        {
                                            Dict_Verdichtung.Add(temp.AltGegenkonto, temp.AltKonto);
                                        }

                                        if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(temp.AltKonto))
                                        {
                                            // In multi-line groups, accounts starting with 4 still
                                            // become collective accounts but are never skipped, so
                                            // their balances and postings stay in the import.
                                            if (!temp.AltKonto.StartsWith("4"))
                                            {
                                                kontenrahmen_Alt.dictSkipkonten.Add(temp.AltKonto, 0);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        break;
                }
            }

            // Clears the caller's list, which is the local list built in Verdichtungen1.
            list.Clear();
        }
        #endregion
        #endregion

        #region Debitorenstamm
        /// <summary>
        /// Builds customer master records and their balances from customer.txt, using the column
        /// positions from Dict_Debitoren. Lines without a "Nr" column are skipped. Accounts that
        /// cannot be converted or fall outside the customer range are put on the notice list.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Each item is one line of customer.txt, already split at ';'.
            var csv_data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int line_nr_deb_lesen = 0;

            foreach (string[] line in csv_data)
            {
                var deb = new Personenkonto();
                var saldo = new Saldo();

                line_nr_deb_lesen++;

                try
                {
                    #region Param Debitoren

                    // Master records carry the fiscal-year start as their date and the new client
                    // number.
                    deb.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    deb.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region ALT-NR
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out int value))
                    {
                        deb.AltKonto = line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        // The prefix is added before numeric normalisation, so with prefix 1,
                        // "00123" becomes "100123". This is not the same as normalising first, as
                        // Verdichtungen1 does, which gives "1123". The Dict_Verdichtung lookup
                        // below uses this form of AltKonto.
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            deb.AltKonto = faktoren.Praefix_Debitor + deb.AltKonto;
                        }

                        double erg_alt_double;

                        if (double.TryParse(deb.AltKonto, out erg_alt_double))
                        {
                            deb.AltKonto = erg_alt_double.ToString();
                        }

                        // Konverter_Konto_Personenkonten maps the old number to the target
                        // account, taking the chart change into account when KrWechselAktiv is
                        // set.
                        deb.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(deb.AltKonto, faktoren.KrWechselAktiv);

                        double res_temp_Nr;

                        // A non-numeric target account is listed as rejected only when no chart
                        // change is active. During a chart change it is dropped without a notice.
                        if (!double.TryParse(deb.KONTO, out res_temp_Nr))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                deb.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(deb);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }

                        // The multiplier widens person accounts. With multiplier 10, account 12345
                        // becomes 123450, and the range check applies to the widened number.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            deb.KONTO = Convert.ToString(Convert.ToInt64(deb.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Inclusive range check on the final target account. With a range of 10000
                        // to 69999, target 1123 falls outside and leads to the dialog below.
                        if (Convert.ToInt64(deb.KONTO) >= faktoren.Neu_Skr_Von_Debitoren && Convert.ToInt64(deb.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren)
                        {

                        }
                        else
                        {
                            // For an account outside the customer range, OK lists it and goes on.
                            // Any other answer ends the customer import, and the sorting below
                            // does not run.
                            if (deb.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(deb);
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
                        // Without an "Nr" column in the map, every line is skipped and no customer
                        // is imported.
                        continue;
                    }
                    #endregion

                    #region Kurztext

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out value))
                    {
                        deb.KURZBEZ = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        deb.BEZEICHNUNG = deb.KURZBEZ;

                        // An empty name is replaced by "automatische Anlage" in both name fields.
                        if (string.IsNullOrEmpty(deb.KURZBEZ))
                        {
                            deb.KURZBEZ = "automatische Anlage";
                            deb.BEZEICHNUNG = deb.KURZBEZ;
                        }
                    }
                    #endregion

                    #region Bezeichnung

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out value))
                    {
                        deb.BEZEICHNUNG2 = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Strasse

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out value))
                    {
                        deb.STRASSE = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Postleitzahl

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out value))
                    {
                        deb.PLZ = line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Ort

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out value))
                    {
                        deb.ORT = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Länderkennzeichen

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out value))
                    {
                        // Replace("DE","D") acts on any "DE" in the text, not only a whole code of
                        // "DE".
                        deb.LAND = line[Convert.ToInt32(value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        // The ISO code is taken from the raw text, before "DE" is shortened, and
                        // only when it has exactly two characters. "DE" gives LAND "D" and
                        // LandIsoCode "DE". "DEU" gives LAND "DU" and no ISO code.
                        if (line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            deb.LandIsoCode = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    // Both spellings of the country column are read. When both exist, the second
                    // one decides.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out value))
                    {
                        deb.LAND = line[Convert.ToInt32(value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            deb.LandIsoCode = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    #endregion

                    #region Telefon 1

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out value))
                    {
                        deb.TELEFON1 = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region E-Mail

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out value))
                    {
                        deb.EMAIL = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Umsatzsteuer

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out value))
                    {
                        deb.USTID = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    string erg_verdkonto = string.Empty;

                    // The collective account comes from Verdichtungen1, keyed by the old person
                    // account. Customers without person postings get none.
                    if (Dict_Verdichtung.ContainsKey(deb.AltKonto))
                    {
                        erg_verdkonto = Dict_Verdichtung[deb.AltKonto];
                    }

                    // Empty when the customer had no collected person posting. The conversion step
                    // below then does not run.
                    deb.VERDICHTKONTO = erg_verdkonto;

                    if (!string.IsNullOrEmpty(deb.VERDICHTKONTO))
                    {
                        deb.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(deb.VERDICHTKONTO, faktoren.KrWechselAktiv);

                        // The collective account must be numeric at this point. Otherwise the
                        // conversion throws and the line goes to the error dialog.
                        deb.VerdichtungskontoErweitern(Convert.ToInt64(deb.VERDICHTKONTO), faktoren);
                    }

                    deb.TypKonto = "D";

                    // The master record is added before the balance is read, so an error in the
                    // balance part still leaves the customer in ListeStammDebitoren.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(deb);
                    #endregion

                    #region Saldo

                    // Without a BewegungMW column, customers get no balance records.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out value))
                    {
                        saldo.AltKonto = deb.AltKonto;
                        saldo.KONTO = deb.KONTO;
                        saldo.BEZEICHNUNG = deb.KURZBEZ;

                        // The yearly movement is parsed with the current culture, unlike amounts
                        // in the postings file, which use de-DE. A negative movement is credit and
                        // a positive one is debit.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);

                        // Example: a movement of -250.40 gives credit 250.40 and end balance
                        // -250.40. A movement of 0 counts as debit 0.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        // SaldoLetzterMonat gets the debit and credit totals before EndSaldo is
                        // set.
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // A target account already present, for example after redirection or the
                        // multiplier, is merged into the first balance record of that account and
                        // into the reconciliation total.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            var erg1 = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = erg1 + saldo.EndSaldo;

                            // The key may come from a general ledger balance added earlier. In
                            // that case no customer balance has it, Match is null, and only the
                            // reconciliation total grows.
                            Saldo Match = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);

                            if (Match != null)
                            {
                                // Every opening, yearly and monthly field (months 01 to 14) is
                                // added into the first record for this target account.
                                Match.EbSoll = Match.EbSoll + saldo.EbSoll;
                                Match.EbHaben = Match.EbHaben + saldo.EbHaben;
                                Match.EbSaldo = Match.EbSaldo + saldo.EbSaldo;
                                Match.JvkzSoll = Match.JvkzSoll + saldo.JvkzSoll;
                                Match.JvkZHaben = Match.JvkZHaben + saldo.JvkZHaben;
                                Match.EndSaldo = Match.EndSaldo + saldo.EndSaldo;
                                Match.Soll01 = Match.Soll01 + saldo.Soll01;
                                Match.Soll02 = Match.Soll02 + saldo.Soll02;
                                Match.Soll03 = Match.Soll03 + saldo.Soll03;
                                Match.Soll04 = Match.Soll04 + saldo.Soll04;
                                Match.Soll05 = Match.Soll05 + saldo.Soll05;
                                Match.Soll06 = Match.Soll06 + saldo.Soll06;
                                Match.Soll07 = Match.Soll07 + saldo.Soll07;
                                Match.Soll08 = Match.Soll08 + saldo.Soll08;
                                Match.Soll09 = Match.Soll09 + saldo.Soll09;
                                Match.Soll10 = Match.Soll10 + saldo.Soll10;
                                Match.Soll11 = Match.Soll11 + saldo.Soll11;
                                Match.Soll12 = Match.Soll12 + saldo.Soll12;
                                Match.Soll13 = Match.Soll13 + saldo.Soll13;
                                Match.Soll14 = Match.Soll14 + saldo.Soll14;

                                Match.Haben01 = Match.Haben01 + saldo.Haben01;
                                Match.Haben02 = Match.Haben02 + saldo.Haben02;
                                Match.Haben03 = Match.Haben03 + saldo.Haben03;
                                Match.Haben04 = Match.Haben04 + saldo.Haben04;
                                Match.Haben05 = Match.Haben05 + saldo.Haben05;
                                Match.Haben06 = Match.Haben06 + saldo.Haben06;
                                Match.Haben07 = Match.Haben07 + saldo.Haben07;
                                Match.Haben08 = Match.Haben08 + saldo.Haben08;
                                Match.Haben09 = Match.Haben09 + saldo.Haben09;
                                Match.Haben10 = Match.Haben10 + saldo.Haben10;
                                Match.Haben11 = Match.Haben11 + saldo.Haben11;
                                Match.Haben12 = Match.Haben12 + saldo.Haben12;
                                Match.Haben13 = Match.Haben13 + saldo.Haben13;
                                Match.Haben14 = Match.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception x)
                {
                    // OK skips the failing line. Any other answer leaves the method before the
                    // lists are sorted.
                    if (deb.ErrorResult(x, line_nr_deb_lesen).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            csv_data.Clear();

            // Sorting needs numeric target accounts. Unlike the master record sort below, it is
            // not wrapped in a try.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            { }
        }
        #endregion

        #region Kreditorenstamm
        /// <summary>
        /// Same flow as Debitorenstamm, with the vendor prefix, the vendor range and
        /// Dict_Kreditoren.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var csv_data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int line_nr_kre_lesen = 0;

            foreach (string[] line in csv_data)
            {
                var kre = new Personenkonto();
                var saldo = new Saldo();

                line_nr_kre_lesen++;

                try
                {
                    #region Param Kreditoren

                    kre.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    kre.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region ALT-NR
                    // Vendors use Dict_Kreditoren and the vendor prefix. Conversion, rejection and
                    // the multiplier otherwise follow the customer rules.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out int value))
                    {
                        kre.AltKonto = line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            kre.AltKonto = faktoren.Praefix_Kreditor + kre.AltKonto;
                        }

                        double erg_alt_double;

                        if (double.TryParse(kre.AltKonto, out erg_alt_double))
                        {
                            kre.AltKonto = erg_alt_double.ToString();
                        }

                        kre.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(kre.AltKonto, faktoren.KrWechselAktiv);

                        double res_temp_Nr;

                        if (!double.TryParse(kre.KONTO, out res_temp_Nr))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                kre.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kre);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                {
                                    continue;
                                }
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            kre.KONTO = Convert.ToString(Convert.ToInt64(kre.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Inclusive check against the vendor range. Outside it, the same
                        // OK-or-stop dialog as for customers decides.
                        if (Convert.ToInt64(kre.KONTO) >= faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(kre.KONTO) <= faktoren.Neu_Skr_Bis_Kreditoren)
                        {

                        }
                        else
                        {
                            if (kre.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(kre);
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
                    #endregion

                    #region Kurztext
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out value))
                    {
                        kre.KURZBEZ = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        kre.BEZEICHNUNG = kre.KURZBEZ;

                        if (string.IsNullOrEmpty(kre.KURZBEZ))
                        {
                            kre.KURZBEZ = "automatische Anlage";
                            kre.BEZEICHNUNG = kre.KURZBEZ;
                        }
                    }
                    #endregion

                    #region Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out value))
                    {
                        kre.BEZEICHNUNG2 = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Strasse
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out value))
                    {
                        kre.STRASSE = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Postleitzahl
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out value))
                    {
                        kre.PLZ = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Ort
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out value))
                    {
                        kre.ORT = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Länderkennzeichen
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out value))
                    {
                        kre.LAND = line[Convert.ToInt32(value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            kre.LandIsoCode = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out value))
                    {
                        kre.LAND = line[Convert.ToInt32(value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                        if (line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().Length == 2)
                        {
                            kre.LandIsoCode = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                    }
                    #endregion

                    #region Telefon 1
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out value))
                    {
                        kre.TELEFON1 = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region E-Mail
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out value))
                    {
                        kre.EMAIL = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    #region Umsatzsteuer
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out value))
                    {
                        kre.USTID = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    string erg_verdkonto = string.Empty;

                    // Vendors look up Dict_Verdichtung with their own prefixed AltKonto. With
                    // prefixes on, customer 123 and vendor 123 therefore stay apart.
                    if (Dict_Verdichtung.ContainsKey(kre.AltKonto))
                    {
                        erg_verdkonto = Dict_Verdichtung[kre.AltKonto];
                    }

                    kre.VERDICHTKONTO = erg_verdkonto;

                    if (!string.IsNullOrEmpty(kre.VERDICHTKONTO))
                    {
                        kre.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(kre.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        kre.VerdichtungskontoErweitern(Convert.ToInt64(kre.VERDICHTKONTO), faktoren);
                    }

                    kre.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(kre);
                    #endregion

                    #region Saldo
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out value))
                    {
                        saldo.AltKonto = kre.AltKonto;
                        saldo.KONTO = kre.KONTO;
                        saldo.BEZEICHNUNG = kre.KURZBEZ;

                        // The vendor movement is negated, so a positive value in the file becomes
                        // a credit balance.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()) * -1, 2);

                        // Example: 300 in the file becomes -300, giving credit 300 and end balance
                        // -300.
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            var erg1 = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = erg1 + saldo.EndSaldo;

                            // Only the vendor balance list is searched. A target shared with a
                            // general ledger or customer account only adds to the reconciliation
                            // total.
                            Saldo Match = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);

                            if (Match != null)
                            {
                                Match.EbSoll = Match.EbSoll + saldo.EbSoll;
                                Match.EbHaben = Match.EbHaben + saldo.EbHaben;
                                Match.EbSaldo = Match.EbSaldo + saldo.EbSaldo;
                                Match.JvkzSoll = Match.JvkzSoll + saldo.JvkzSoll;
                                Match.JvkZHaben = Match.JvkZHaben + saldo.JvkZHaben;
                                Match.EndSaldo = Match.EndSaldo + saldo.EndSaldo;
                                Match.Soll01 = Match.Soll01 + saldo.Soll01;
                                Match.Soll02 = Match.Soll02 + saldo.Soll02;
                                Match.Soll03 = Match.Soll03 + saldo.Soll03;
                                Match.Soll04 = Match.Soll04 + saldo.Soll04;
                                Match.Soll05 = Match.Soll05 + saldo.Soll05;
                                Match.Soll06 = Match.Soll06 + saldo.Soll06;
                                Match.Soll07 = Match.Soll07 + saldo.Soll07;
                                Match.Soll08 = Match.Soll08 + saldo.Soll08;
                                Match.Soll09 = Match.Soll09 + saldo.Soll09;
                                Match.Soll10 = Match.Soll10 + saldo.Soll10;
                                Match.Soll11 = Match.Soll11 + saldo.Soll11;
                                Match.Soll12 = Match.Soll12 + saldo.Soll12;
                                Match.Soll13 = Match.Soll13 + saldo.Soll13;
                                Match.Soll14 = Match.Soll14 + saldo.Soll14;

                                Match.Haben01 = Match.Haben01 + saldo.Haben01;
                                Match.Haben02 = Match.Haben02 + saldo.Haben02;
                                Match.Haben03 = Match.Haben03 + saldo.Haben03;
                                Match.Haben04 = Match.Haben04 + saldo.Haben04;
                                Match.Haben05 = Match.Haben05 + saldo.Haben05;
                                Match.Haben06 = Match.Haben06 + saldo.Haben06;
                                Match.Haben07 = Match.Haben07 + saldo.Haben07;
                                Match.Haben08 = Match.Haben08 + saldo.Haben08;
                                Match.Haben09 = Match.Haben09 + saldo.Haben09;
                                Match.Haben10 = Match.Haben10 + saldo.Haben10;
                                Match.Haben11 = Match.Haben11 + saldo.Haben11;
                                Match.Haben12 = Match.Haben12 + saldo.Haben12;
                                Match.Haben13 = Match.Haben13 + saldo.Haben13;
                                Match.Haben14 = Match.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception x)
                {
                    // OK skips the failing line. Any other answer leaves before sorting.
                    if (kre.ErrorResult(x, line_nr_kre_lesen).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            csv_data.Clear();

            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception)
            { }
        }
        #endregion

        #region Sachkontenstamm

        /// <summary>
        /// Builds general ledger master records, sub-accounts and balances from gl_account.txt. Sum
        /// and heading lines are passed over. Skip accounts keep their master record but get no
        /// balance.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Collects accepted records before duplicates by target account are removed at the
            // end.
            var List_SKR_and_ListSachkontenstammImport = new List<Sachkonto>();

            var csv_data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int line_nr = 0;

            #region SKR Nummern erweitern

            foreach (string[] line in csv_data)
            {
                line_nr++;

                var sk = new Sachkonto();
                var uk = new Unterkonto();
                var saldo = new Saldo();

                try
                {
                    // Column 1 is read even on one-column lines. Those throw here and go to the
                    // error dialog.
                    if (line[1].Replace("\"", "").ToLower().Contains("summe"))
                    {
                        continue;
                    }

                    if (line.Length > 2)
                    {
                        if (line[2].Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }

                        if (line[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                        {
                            continue;
                        }

                        if (line[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                        {
                            continue;
                        }

                        if (line[2].Replace("\"", "").ToLower().Contains("von-summe"))
                        {
                            continue;
                        }
                    }

                    if (line.Length > 3)
                    {
                        // Column 3 is tested for "überschrift" with an umlaut, while column 2
                        // above is tested for "ueberschrift".
                        if (line[3].Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }

                    #region Param Sachkonti

                    sk.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;

                    sk.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Altkonto
                    // "Nr" is tried first, then "Nr.", because this map keeps dots.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int value) || thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out value))
                    {
                        sk.AltKonto = line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd().ToString();

                        double erg_alt_double;

                        if (double.TryParse(sk.AltKonto, out erg_alt_double))
                        {
                            sk.AltKonto = erg_alt_double.ToString();
                        }

                        // Konverter_Konto_Sachkonten maps the old number to the target account,
                        // taking the chart change into account when it is active.
                        sk.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sk.AltKonto, faktoren.KrWechselAktiv);

                        double res_temp_Nr;

                        if (!double.TryParse(sk.KONTO, out res_temp_Nr))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sk.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv == true)
                                {
                                    continue;
                                }
                            }
                        }

                        // A target account of "0" is never imported.
                        if (sk.KONTO == "0")
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // Without a number column, no general ledger account is imported.
                        continue;
                    }
                    #endregion

                    #region Bezeichnung
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out value))
                    {
                        sk.KURZBEZ = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        sk.BEZEICHNUNG = line[Convert.ToInt32(value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                    }
                    #endregion

                    // A target account "1200.01" is split into main account 1200 and sub-account
                    // 01. The sub-account takes the name, and the main account's names are
                    // cleared.
                    string[] Unterkonten = sk.KONTO.Split('.');

                    if (Unterkonten.Length > 1)
                    {
                        sk.KONTO = Unterkonten[0];

                        // UnterkontoSachkontoErmitteln gets the client number, fiscal-year start,
                        // the sub-account number, the name read above and the main account number.
                        uk.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, Unterkonten[1], sk.BEZEICHNUNG, Unterkonten[0]);

                        sk.KURZBEZ = string.Empty;
                        sk.BEZEICHNUNG = string.Empty;
                    }

                    double erg_double;

                    // Only a numeric main account is widened. A non-numeric one is rejected
                    // outside a chart change, and it is dropped either way.
                    if (double.TryParse(sk.KONTO, out erg_double))
                    {
                        sk.Sachkonto_Nummern_Erweitern(sk, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sk.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sk);
                        }
                        continue;
                    }

                    // Account 9007 is always set up with account type 0 and record type KA.
                    if (sk.KONTO == "9007")
                    {
                        sk.KONTENART = "0";
                        sk.SATZART = "KA";
                    }

                    List_SKR_and_ListSachkontenstammImport.Add(sk);

                    // Sub-account records are kept only when their SATZARTUKTO is "UK".
                    if (uk.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(uk);
                    }
                    #endregion

                    #region Saldo
                    // Master records are added before the skip check, so a collective account
                    // keeps its master record but has no balance.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out value))
                    {
                        saldo.AltKonto = sk.AltKonto;

                        var Skip = false;

                        double erg_temp_double;

                        // A numeric AltKonto goes through Int64 to get the whole-number text the
                        // skip list holds. Text accounts are checked as they are.
                        if (double.TryParse(saldo.AltKonto, out erg_temp_double))
                        {
                            Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            Skip = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }

                        // Skipping here also keeps the account out of Dict_Abgleich_Saldenliste.
                        if (Skip)
                        {
                            continue;
                        }

                        saldo.KONTO = sk.KONTO;
                        saldo.BEZEICHNUNG = sk.KURZBEZ;

                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(line[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd()), 2);

                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;

                        // When called from DatenEinlesen, the dictionary holds only entries from
                        // this loop so far, because general ledger accounts are read before
                        // customers and vendors.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            var erg1 = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];

                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = erg1 + saldo.EndSaldo;

                            Saldo Match = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);

                            if (Match != null)
                            {
                                Match.EbSoll = Match.EbSoll + saldo.EbSoll;
                                Match.EbHaben = Match.EbHaben + saldo.EbHaben;
                                Match.EbSaldo = Match.EbSaldo + saldo.EbSaldo;
                                Match.JvkzSoll = Match.JvkzSoll + saldo.JvkzSoll;
                                Match.JvkZHaben = Match.JvkZHaben + saldo.JvkZHaben;
                                Match.EndSaldo = Match.EndSaldo + saldo.EndSaldo;
                                Match.Soll01 = Match.Soll01 + saldo.Soll01;
                                Match.Soll02 = Match.Soll02 + saldo.Soll02;
                                Match.Soll03 = Match.Soll03 + saldo.Soll03;
                                Match.Soll04 = Match.Soll04 + saldo.Soll04;
                                Match.Soll05 = Match.Soll05 + saldo.Soll05;
                                Match.Soll06 = Match.Soll06 + saldo.Soll06;
                                Match.Soll07 = Match.Soll07 + saldo.Soll07;
                                Match.Soll08 = Match.Soll08 + saldo.Soll08;
                                Match.Soll09 = Match.Soll09 + saldo.Soll09;
                                Match.Soll10 = Match.Soll10 + saldo.Soll10;
                                Match.Soll11 = Match.Soll11 + saldo.Soll11;
                                Match.Soll12 = Match.Soll12 + saldo.Soll12;
                                Match.Soll13 = Match.Soll13 + saldo.Soll13;
                                Match.Soll14 = Match.Soll14 + saldo.Soll14;

                                Match.Haben01 = Match.Haben01 + saldo.Haben01;
                                Match.Haben02 = Match.Haben02 + saldo.Haben02;
                                Match.Haben03 = Match.Haben03 + saldo.Haben03;
                                Match.Haben04 = Match.Haben04 + saldo.Haben04;
                                Match.Haben05 = Match.Haben05 + saldo.Haben05;
                                Match.Haben06 = Match.Haben06 + saldo.Haben06;
                                Match.Haben07 = Match.Haben07 + saldo.Haben07;
                                Match.Haben08 = Match.Haben08 + saldo.Haben08;
                                Match.Haben09 = Match.Haben09 + saldo.Haben09;
                                Match.Haben10 = Match.Haben10 + saldo.Haben10;
                                Match.Haben11 = Match.Haben11 + saldo.Haben11;
                                Match.Haben12 = Match.Haben12 + saldo.Haben12;
                                Match.Haben13 = Match.Haben13 + saldo.Haben13;
                                Match.Haben14 = Match.Haben14 + saldo.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception x)
                {
                    // OK skips the failing line. Any other answer leaves the method before
                    // deduplication and sorting.
                    if (sk.ErrorResult(x, line_nr).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // Only the first record per target account is kept, so accounts that map to the same
            // target produce one master record.
            foreach (var group in List_SKR_and_ListSachkontenstammImport.GroupBy(k => k.KONTO))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(group.First());
            }

            List_SKR_and_ListSachkontenstammImport.Clear();
            #endregion

            csv_data.Clear();

            // The master list is sorted numerically after deduplication. Sub-accounts and balances
            // are sorted the same way afterwards.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            // Sub-accounts sort by main account, then by sub-account number, both numeric.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();

            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        #endregion

        #region Buchungen BSL 4 for Microsoft Dynamics

        #region Methode Buchungen_Sachkonten_Only_Bsl4

        /// <summary>
        /// Reads every line of gl_entry.txt into a booking with account, counter account, dates,
        /// texts and amounts. Lines are skipped for fixed-asset counter types, unreadable booking
        /// or document dates, empty or rejected accounts, and skip accounts without a person
        /// number. Buchungen_Einzeln_BSL4 then builds single bookings from the result.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Sachkontenliste => für Abgleich Sach- und Personenkontensumme

            var Lb_Bsl4 = new List<Buchung>();

            // Für die Währungsumstellung
            CultureInfo provider = CultureInfo.CreateSpecificCulture("de-DE");

            // Counts lines read, so ErrorResult can report which one failed.
            int num_buch_lesen = 0;

            using (StreamReader reader = new StreamReader(path, this.encoding))
            {
                string line = reader.ReadLine();

                // Same loop rule as Verdichtungen1: reading ends at the first empty line.
                while (!string.IsNullOrEmpty(line))
                {
                    num_buch_lesen++;

                    var B = new Buchung();
                    // A fresh sub-account helper per line, passed to Ermitteln_Konto and
                    // Ermitteln_Gegenkonto.
                    var uk = new Unterkonto();

                    string[] data;

                    // Holds the prefixed person number for customer and vendor lines. It stays
                    // empty for all other lines.
                    string Art_Uebernahme = string.Empty;

                    try
                    {
                        #region TextFieldParser
                        try
                        {
                            using (StringReader sr = new StringReader(line))
                            {
                                using (TextFieldParser parser = new TextFieldParser(sr))
                                {
                                    parser.Delimiters = new string[] { ";" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = true;
                                    data = parser.ReadFields();
                                }
                            }
                        }
                        catch (Exception)
                        {
                            using (StringReader sr = new StringReader(line))
                            {
                                using (TextFieldParser parser = new TextFieldParser(sr))
                                {
                                    parser.Delimiters = new string[] { ";" };
                                    parser.TextFieldType = FieldType.Delimited;
                                    parser.HasFieldsEnclosedInQuotes = false;
                                    data = parser.ReadFields();
                                }
                            }
                        }
                        #endregion

                        #region Param Buchung
                        B.MANDANT = faktoren.Mandant_Nummer_Neu;

                        #region Gegenkontoart => Mehrfachkonten, Besondrheiten, Sonstiges
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out int value))
                        {
                            // Kept on the booking. The counter-account prefix further down is
                            // chosen by this counter account type.
                            B.BU_FREIESFELD13 = data[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Lines whose counter account type is "anlage" are not taken over.
                            if (B.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                        #endregion

                        #region Buchungsdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out value))
                        {
                            B.BUCHUNGSDATUMTAG = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // The check runs on the raw date text before it is rebuilt below.
                            B.BuchungsDatumTag_Pruefung(B.BUCHUNGSDATUMTAG, faktoren);

                            var temp = new DateTime();

                            // DateTime.TryParse uses the current culture. A booking date it cannot
                            // read drops the line.
                            if (DateTime.TryParse(B.BUCHUNGSDATUMTAG, out temp))
                            {
                                // The day is written without a leading zero, but a one-digit month
                                // gets one. 5 March 2023 becomes "5.03.2023". The fiscal month and
                                // calendar fields are derived from this rebuilt text.
                                string str_erg_tag = Convert.ToDateTime(B.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string str_erg_monat = Convert.ToDateTime(B.BUCHUNGSDATUMTAG).Month.ToString() + ".";

                                if (str_erg_monat.Length == 2)
                                {
                                    str_erg_monat = "0" + str_erg_monat;
                                }

                                string str_erg_jahr = Convert.ToDateTime(B.BUCHUNGSDATUMTAG).Year.ToString();

                                B.BUCHUNGSDATUMTAG = str_erg_tag + str_erg_monat + str_erg_jahr;

                                // WjMonat and the calendar month and year are read from the
                                // rebuilt text, so they depend on the same parse.
                                B.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, B.BUCHUNGSDATUMTAG);
                                B.KaldenderJahrMonat = System.DateTime.Parse(B.BUCHUNGSDATUMTAG).Month.ToString();
                                B.KaldenderJahrJahr = System.DateTime.Parse(B.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                line = reader.ReadLine();
                                continue;
                            }
                        }
                        #endregion

                        #region Herkunftsart: K, D, 0
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out value))
                        {
                            B.Herkunftskz = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Herkunftsnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out value))
                        {
                            // A person number is remembered only for customer or vendor lines. It
                            // replaces the account further down when the general ledger account is
                            // a skip account.
                            if (B.Herkunftskz.ToLower().Equals("debitor") || B.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                Art_Uebernahme = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (B.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        Art_Uebernahme = faktoren.Praefix_Debitor + Art_Uebernahme;
                                    }
                                    else
                                    {
                                        Art_Uebernahme = faktoren.Praefix_Kreditor + Art_Uebernahme;
                                    }
                                }
                            }
                        }
                        #endregion

                        #region Transaktionsnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out value))
                        {
                            // The raw transaction number. The booking date is appended to it just
                            // before the booking is stored.
                            B.SortNumber = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Belegart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out value))
                        {
                            B.BU_FREIESFELD12 = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Konto Personen/Sachkonten
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out value))
                        {
                            B.AltKonto = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // Lines without a general ledger account are dropped.
                            if (string.IsNullOrEmpty(B.AltKonto))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            double erg_Sachkonto_double;

                            // The account is normalised through double, so "01200" becomes "1200".
                            // The skip check then gets the whole-number text, the same form the
                            // collective accounts were stored in.
                            if (double.TryParse(B.AltKonto, out erg_Sachkonto_double))
                            {
                                B.AltKonto = erg_Sachkonto_double.ToString();
                            }

                            bool Skip = false;

                            if (double.TryParse(B.AltKonto, out erg_Sachkonto_double))
                            {
                                Skip = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(B.AltKonto).ToString());
                            }
                            else
                            {
                                Skip = kontenrahmen_Alt.SkipKonto_Check(B.AltKonto);
                            }

                            // A skip account is a collective account. A line with a person number
                            // is booked on the person account instead. A line without one is
                            // dropped, because its amount is carried by the person side.
                            if (Skip)
                            {
                                if (!string.IsNullOrEmpty(Art_Uebernahme))
                                {
                                    // The prefixed person number is used as it is, without numeric
                                    // normalisation. Example: a line on skip account 1600 from
                                    // customer "00123" with prefix 1 is booked on old account
                                    // "100123".
                                    B.AltKonto = Art_Uebernahme;

                                    B.KONTO = B.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();

                                    // A rejected person account goes to the notice list, and the
                                    // line is dropped.
                                    if (B.Abgelehnt == true)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(B);
                                        line = reader.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                B.KONTO = B.Ermitteln_Konto(faktoren, kontenrahmen_Alt, uk).ToString();

                                if (B.Abgelehnt == true)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(B);
                                    line = reader.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            // Without a Sachkontonr column, every line is dropped.
                            line = reader.ReadLine();
                            continue;
                        }
                        #endregion

                        #region Belegdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out value))
                        {
                            B.BELEGDATUM = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            // An unreadable document date drops the line.
                            if (!DateTime.TryParse(B.BELEGDATUM, out DateTime erg_BlgDatum))
                            {
                                line = reader.ReadLine();
                                continue;
                            }

                            // The document date is rebuilt with two-digit day and month. 5 March
                            // 2023 becomes "05.03.2023".
                            string str_erg_tag = Convert.ToDateTime(B.BELEGDATUM).Day.ToString() + ".";

                            if (str_erg_tag.Length == 2)
                            {
                                str_erg_tag = "0" + str_erg_tag;
                            }

                            string str_erg_monat = Convert.ToDateTime(B.BELEGDATUM).Month.ToString() + ".";

                            if (str_erg_monat.Length == 2)
                            {
                                str_erg_monat = "0" + str_erg_monat;
                            }

                            string str_erg_jahr = Convert.ToDateTime(B.BELEGDATUM).Year.ToString();

                            B.BELEGDATUM = str_erg_tag + str_erg_monat + str_erg_jahr;


                            // The check gets the rebuilt date, parsed again.
                            B.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(B.BELEGDATUM), faktoren);
                        }
                        #endregion

                        #region Belegnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out value))
                        {
                            // ';' in the document number becomes '-'.
                            B.BELEGNR = data[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Belegnr2
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out value))
                        {
                            B.BELEGNR2 = data[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }

                        // Belegnr2 is always overwritten with the transaction number, even when
                        // ExterneBelegnummer was read just above.
                        B.BELEGNR2 = B.SortNumber; // Microsoft Dynamics zieht sich die Belegnr2 aus der Sortnumber

                        #endregion

                        #region Buchungstext
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out value))
                        {
                            // ';' in the posting text becomes '-'.
                            B.BUCHUNGSTEXT = data[value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }
                        #endregion

                        #region Konto_Gegenkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out value))
                        {
                            // "DIVERSE" and an empty counter account both become "0".
                            B.AltGegenkonto = data[value].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();

                            if (string.IsNullOrEmpty(B.AltGegenkonto))
                            {
                                B.AltGegenkonto = "0";
                            }

                            // The counter account prefix depends on the counter account type, not
                            // on the source type used for the account side.
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (B.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    B.AltGegenkonto = faktoren.Praefix_Debitor + B.AltGegenkonto;
                                }
                                else if (B.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    B.AltGegenkonto = faktoren.Praefix_Kreditor + B.AltGegenkonto;
                                }
                            }

                            double erg_alt_Konto_double;

                            if (double.TryParse(B.AltGegenkonto, out erg_alt_Konto_double))
                            {
                                B.AltGegenkonto = erg_alt_Konto_double.ToString();
                            }

                            // Ermitteln_Gegenkonto converts AltGegenkonto and can mark the booking
                            // as rejected.
                            B.GEGENKONTO = B.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, uk).ToString();

                            // With a rejected counter account, the counter account is copied into
                            // the account fields so the notice list shows the account that failed.
                            if (B.Abgelehnt == true)
                            {
                                B.AltKonto = B.AltGegenkonto;
                                B.KONTO = B.GEGENKONTO;

                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(B);
                                line = reader.ReadLine();
                                continue;
                            }
                        }

                        // A counter account that converts to "1" is booked on 1500 instead.
                        if (B.GEGENKONTO.Equals("1"))
                        {
                            B.GEGENKONTO = "1500";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out value))
                        {
                            B.BU_FREIESFELD11 = data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd();
                        }


                        #endregion

                        #region Betrag

                        #region Sollbetrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out value))
                        {
                            // Debit and credit are parsed with de-DE, so "1.234,56" is 1234.56. An
                            // empty or non-numeric value throws and goes to the error dialog.
                            B.BetragSoll = Convert.ToDouble(data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), provider);
                        }
                        #endregion

                        #region Habenbetrag
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out value))
                        {
                            B.BetragHaben = Convert.ToDouble(data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), provider);
                        }
                        #endregion

                        #region Faktor (Betrag im Plus oder Minus)
                        // A signed amount column wins. Without it, the amount is debit minus
                        // credit, rounded to two places. Debit 100,00 and credit 30,00 give 70.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out value))
                        {
                            B.BETRAG = Convert.ToDouble(data[value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(), provider);
                        }
                        else
                        {
                            B.BETRAG = Math.Round(B.BetragSoll - B.BetragHaben, 2);
                        }
                        #endregion

                        #region Buchungssachverhalt: Saldovortrag
                        // A posting that touches any of the three balance carry-forward accounts
                        // (general ledger, customer, vendor) gets posting key 7 and keeps its
                        // amount as the carry-forward amount. All other postings get key 4.
                        if (Convert.ToInt64(B.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(B.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            B.BUCHUNGSSL = "7";
                            B.BetragSaldovortrag = B.BETRAG;
                        }
                        else
                        {
                            // KONTO and GEGENKONTO must be numeric for these comparisons.
                            // Otherwise Convert.ToInt64 throws, and the line goes to the error
                            // dialog.
                            if (Convert.ToInt64(B.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(B.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                            {
                                B.BUCHUNGSSL = "7";
                                B.BetragSaldovortrag = B.BETRAG;
                            }
                            else
                            {
                                if (Convert.ToInt64(B.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(B.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                                {
                                    B.BUCHUNGSSL = "7";
                                    B.BetragSaldovortrag = B.BETRAG;
                                }
                                else
                                {
                                    B.BUCHUNGSSL = "4";
                                }
                            }
                        }
                        #endregion
                        #endregion

                        #region Buchungen

                        // Appending the booking date to the transaction number keeps one booking
                        // per transaction and date. Transaction 4711 booked on 05.03.2023 gets the
                        // key "4711_5.03.2023", because the day part carries no leading zero. Two
                        // dates under the same transaction number therefore stay apart when
                        // Buchungen_Einzeln_BSL4 groups by this key.
                        B.SortNumber = B.SortNumber + "_" + B.BUCHUNGSDATUMTAG; // Einzelbuchung je Datum

                        // Only bookings that passed every check above reach this list.
                        Lb_Bsl4.Add(B);
                        #endregion
                        #endregion
                    }
                    catch (Exception x)
                    {
                        // OK in the error dialog skips only this line. Any other answer leaves the
                        // method before Buchungen_Einzeln_BSL4 runs, so nothing read so far is
                        // booked.
                        if (B.ErrorResult(x, num_buch_lesen).ToString() == "OK")
                        {
                            line = reader.ReadLine();
                            continue;
                        }
                        else
                        {
                            return;
                        }
                    }

                    // The next line is read only here or at the explicit skips. Each path that
                    // ends the current line reads the next one before continue.
                    line = reader.ReadLine();

                }
            }

            #region Abgleich Personenkontensumme zu Sachkontensumme (Buchungen BSL4 Microsoft)

            // Runs once after the whole file is read, because single bookings are formed per key
            // from all lines together.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(Lb_Bsl4, faktoren);
            #endregion
        }
        #endregion
        #endregion
    }

    #endregion
}
