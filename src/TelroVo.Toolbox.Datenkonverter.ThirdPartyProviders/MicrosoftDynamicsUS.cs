using System;
using System.IO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;
using Microsoft.VisualBasic.FileIO;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using System.Globalization;
using System.Xml;
using SearchOption = System.IO.SearchOption;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{

    #region MicrosoftDynamicsUS
    /// <summary>
    /// Keeps no state between readers except Dict_Verdichtung and encoding, so one instance must
    /// run the whole DatenEinlesen sequence: the map that the journal pre-pass fills is read by
    /// that same instance's customer and vendor readers. Apart from three settable switches, all
    /// public flag properties answer the IThirdPartyProvider interface with fixed values.
    /// </summary>
    class MicrosoftDynamicsUS : IThirdPartyProvider
    {
        #region Properties

        /// <summary>
        /// Maps a person account, as Verdichtungen1 builds it into AltGegenkonto (prefix digit
        /// included), to the ledger account it was posted against. Verdichtungen2 clears and
        /// rebuilds it on every run. Debitorenstamm and Kreditorenstamm look it up with their
        /// AltKonto to fill VERDICHTKONTO. Later mappings for an existing key are not added, so
        /// only the first mapping per person account is stored.
        /// </summary>
        private Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// Every text file read here uses this encoding: gl_account.txt and the person files
        /// through ReadAllLines, the journal through StreamReader, and the master readers through
        /// PrepareData. It is UTF-8 unless a caller sets another before reading.
        /// </summary>
        public Encoding encoding { get; set; }= Encoding.UTF8;

        /// <summary>
        /// A fixed preparation-type tag reported to the host; nothing in this class reads it.
        /// </summary>
        public string Aufbereitungsart => "BSL 4";

        #region Aktivierung der UI Controls fuer uns

        /// <summary>
        /// Automatically, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung are the only
        /// settable switches. Every other switch in these regions is a getter that returns a
        /// constant, so its answer cannot change at run time.
        /// </summary>
        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }

        #region MainMenu Aktivierung der Kontrollkaestchen (bei Verwaltung)

        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Cost-accounting and tax-key administration both answer false.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }

        public bool Steuerschluessel_Verwaltung { get { return false; } }

        #endregion

        #region grpBox_Importinformation_Aktivieren

        /// <summary>
        /// The import switches come in Enabled/Checked pairs. Fixed assets and open-item lists are
        /// unchecked and disabled, the client record is checked but disabled, and customers,
        /// vendors, ledger accounts, balance lists and bookings are checked and enabled.
        /// DatenEinlesen itself tests faktoren.Chk_Debitoren, Chk_Kreditoren, Chk_Sachkonten and
        /// Chk_Buchungen, not these properties.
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

        #endregion

        #region Sonderfunktionen

        /// <summary>
        /// Document preparation, free fields and the standard account skip all answer false.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }

        public bool FreieFelder { get { return false; } }

        public bool skipKonten_Standard { get { return false; } }

        #endregion

        #region Praefix Einstellungen

        /// <summary>
        /// Person accounts can only be prefixed in the prepend form: Voranstellen is enabled,
        /// Ersetzen is disabled, and both are unchecked. The proposed digits are 1 for customers
        /// and 7 for vendors. The readers below put faktoren.Praefix_Debitor or Praefix_Kreditor in
        /// front of a person number only when faktoren.Praefix_Personen_Voranstellen is set.
        /// </summary>
        public bool Praefix_Freischalten { get { return true; } }

        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

        public bool Praefix_Chk_Voranstellen_Enabled { get { return true; } }

        public int Praefix_Txt_Debitoren_Value { get { return 1; } }

        public int Praefix_Txt_Kreditoren_Value { get { return 7; } }
        #endregion
        #endregion
        #endregion

        #region NameDerKlasse

        /// <summary>
        /// ToString is not overridden in this class, so this is the namespace-qualified type name.
        /// The methods below keep only the part after the last dot as the provider name.
        /// </summary>
        public string NameDerKlasse => this.ToString();

        #region Einlesen der Daten

        /// <summary>
        /// Recognises the export from a list of file paths. It returns true only when one file name
        /// equals gl_entry.txt and some file name contains "index", both compared in lower case.
        /// Example: {"GL_Entry.txt", "index.xml"} gives true; gl_entry.txt alone gives false;
        /// index.xml with gl_entry.csv gives false; an empty list gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool it_is = false;
            string buchungsdatei = "gl_entry.txt";
            string indexdatei = "index";

            bool Buchungen = false;
            bool indexGefunden = false;

            foreach (var info in FremdanbieterInfos)
            {
                FileInfo details = new FileInfo(info);

                if (details.Name.ToLower().Equals(buchungsdatei))
                    Buchungen = true;

                if (details.Name.ToLower().Contains(indexdatei))
                    indexGefunden = true;
            }
            // Each flag is set on its own across the whole list, so the two files may appear in
            // any order and in different folders.
            if (Buchungen & indexGefunden)
                it_is = true;

            return it_is;
        }
        #endregion Einlesen der Daten

        #endregion

        #region String Dateiname der UserControl

        /// <summary>
        /// The single provider key; SetControls accepts exactly this string.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            return new List<string>() { "MicrosoftDynamicsUS" };
        }

        #endregion

        #region SetControls

        /// <summary>
        /// Returns true when ProviderName equals the key from EmbeddedProvider. String == compares
        /// ordinally and case-sensitively, so "microsoftdynamicsus" gives false, and null also
        /// gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;

            foreach (string embedded in EmbeddedProvider())
            {
                if (embedded == ProviderName)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        #endregion

        #region MANDANTEN STAMM

        /// <summary>
        /// Builds one Mandantenstamm and returns it as the only element of the list on every path
        /// that doesn't throw. Failure shows as Result false and an empty Mandantennummer, not as
        /// an exception. After an optional manual check by Analyse, it expects at most one
        /// index.xml below PathZeitraum and reads name, place and fiscal year from it. It derives
        /// account lengths from gl_account.txt, customer.txt and vendor.txt, and finally hands any
        /// dtb_mandant2.csv to MandantenstammGespeichert. The faktoren argument is replaced by a
        /// new Faktoren before use, so the caller's object is neither read nor changed.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            List<Mandantenstamm> MandantStammDaten = new List<Mandantenstamm>();

            FileInfo dateiInfo;
            Analyse analyse = new Analyse();
            Mandantenstamm Mandant_Stamm_Detail = new Mandantenstamm();

            // Only the exact, case-sensitive value "manuell" triggers Analyse's check, which
            // reports through the detail's Result; every other value counts as passed.
            if (ErkennungArt == "manuell")
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandant_Stamm_Detail);
            else
                Mandant_Stamm_Detail.Result = true;

            // When the check failed and ErrorResult answers "OK", the detail is returned here with
            // an empty Mandantennummer. Any other answer skips all reading below and reaches the
            // final Add with the detail as the check left it.
            if (!Mandant_Stamm_Detail.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandant_Stamm_Detail.Mandantennummer = string.Empty;

                    MandantStammDaten.Add(Mandant_Stamm_Detail);

                    return MandantStammDaten;
                }
            }
            else
            {
                List<string> provider_info = new List<string>();

                // The search covers all subfolders. ToLower on the literal changes nothing, and on
                // Windows the pattern matches file names case-insensitively.
                provider_info = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList<string>();

                if (provider_info.Count > 1) // ein file reicht
                {
                    // Error_AnzahlJahre_Result gets the number of index.xml files found and the
                    // short provider name. The detail then goes back with Result false, so a
                    // folder holding two exports is refused as a whole.
                    Mandant_Stamm_Detail.Error_AnzahlJahre_Result(provider_info.Count, NameDerKlasse.Split('.').Last());

                    provider_info.Clear();

                    Mandant_Stamm_Detail.Mandantennummer = string.Empty;
                    Mandant_Stamm_Detail.Result = false;

                    MandantStammDaten.Add(Mandant_Stamm_Detail);

                    return MandantStammDaten;
                }

                // From here on this local Faktoren carries only Path_Import, the folder in which
                // DatenfelderErmitteln searches for index.xml.
                faktoren = new Faktoren();
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();

                faktoren.Path_Import = PathZeitraum;

                // Fills thirdPartyProvidersImport.Dict_Sachkonten among other maps; the
                // account-length step below takes the Name and Nr column positions of
                // gl_account.txt from it. A warning box about missing journal columns can already
                // appear at this point.
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

                #region Daten vorbereiten

                string debitoren = "customer.txt";
                string kreditoren = "vendor.txt";
                string sachkonten = "gl_account.txt";

                // With no index.xml, fPath is null and File.Exists(null) returns false. Name,
                // place and fiscal year then stay unset, but the account-length steps still run.
                string fPath = provider_info.FirstOrDefault<string>();

                if (System.IO.File.Exists(fPath))
                {
                    dateiInfo = new FileInfo(fPath);

                    string _Directoryname = dateiInfo.Directory.Name;
                   
                    List<string> dataSupplier = new List<string>();
                    XmlDocument xml_loader = new XmlDocument();

                    xml_loader.Load(dateiInfo.FullName);

					// Each DataSupplier's InnerXml loses every '/', which turns closing tags such
					// as </Name> into a second <Name>. Splitting on the three opening tags then
					// puts the tag contents in the odd slots. Example: "<Name>A &amp;
					// B</Name><Location>Berlin</Location><Comment>x</Comment>" becomes ["", "A
					// &amp; B", "", "Berlin", "", "x", ""], so slot 1 is the name and slot 3 the
					// place. This relies on Name coming before Location. A '/' inside a value is
					// removed as well.
					XmlNodeList xml_dataSupplier = xml_loader.DocumentElement.GetElementsByTagName("DataSupplier");
					for (int i = 0; i < xml_dataSupplier.Count; i++)
					{
						dataSupplier.Add(xml_dataSupplier[i].InnerXml.Replace("/", ""));
					}

					for (int i = 0; i < dataSupplier.Count; i++)
					{
						string[] splitter_1 = { "<Name>", "<Location>", "<Comment>" };
						string[] impdata = dataSupplier[i].Split(splitter_1, System.StringSplitOptions.None);

						// InnerXml keeps entities escaped, so an ampersand arrives as "&amp;" and
						// is written as "und". The same text also serves as the short name. With
						// several DataSupplier entries, each pass overwrites these fields and the
						// last one wins.
						string MandantenName = impdata[1].Replace("&amp;", "und"); // Firmenname
						string Ort = impdata[3];

						Mandant_Stamm_Detail.Name1 = MandantenName;
						Mandant_Stamm_Detail.Kurzbezeichnung = MandantenName;
						Mandant_Stamm_Detail.Ort = Ort;
						Mandant_Stamm_Detail.PathOriginalFibu = dateiInfo.DirectoryName;
						Mandant_Stamm_Detail.Provider = NameDerKlasse.Split('.').Last();
						Mandant_Stamm_Detail.Result = true;
					}

				}
				#endregion
				#region WJs ermittelt . . . sofern Angaben in der index.xml vorhanden sind
				// Fiscal year: the URL entries of index.xml are collected and sorted. The first
				// Table in that order whose Validity has a child with both From and To supplies
				// the start and end texts.
				if (System.IO.File.Exists(fPath))
                {
                    try
                    {
                        List<string> dataList = new List<string>();

                        dateiInfo = new FileInfo(fPath);
                        Mandant_Stamm_Detail.PathOriginalFibu = dateiInfo.DirectoryName;

                        XmlDocument fPathLoader = new XmlDocument();

                        // If the file can't be loaded here, dataList just stays empty. The second
                        // Load below then fails too, and its exception reaches the message box of
                        // the outer handler.
                        try
                        {
                            fPathLoader.Load(dateiInfo.FullName);

                            XmlNodeList nodeList = fPathLoader.DocumentElement.GetElementsByTagName("URL");

                            for (int i = 0; i <= nodeList.Count - 1; i++)
                            {
                                dataList.Add(nodeList[i].InnerXml);
                            }

                            // OrderBy uses the default culture-aware string comparer, so the
                            // alphabetically first file name decides the fiscal year. For example,
                            // customer.txt is tried before gl_entry.txt.
                            dataList = dataList.OrderBy(q => q).ToList<string>();
                        }
                        catch (Exception)
                        { }

                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> Zeitraum_Datei = new List<Zeitraum>();

                        XmlDocument zeitraumLoader = new XmlDocument();

                        zeitraumLoader.Load(dateiInfo.FullName);

                        // "//Media//Table" selects every Table below any Media element at any
                        // depth, the same selection DatenfelderErmitteln uses for the column
                        // layout.
                        XmlNodeList zeitraumNodeList = zeitraumLoader.DocumentElement.SelectNodes("//Media//Table");

                        try
                        {

                            // For each URL in sorted order, every Table with that URL is examined.
                            // Of its Validity children, only the first one carrying both From and
                            // To is taken (break); a child missing either is skipped by the
                            // continue. A Table without a URL element throws on InnerText, and the
                            // empty catch below then ends the whole search with whatever was
                            // collected.
                            for (int i = 0; i < dataList.Count; i++)
                            {
                                foreach (XmlNode childrenNode in zeitraumNodeList)
                                {
                                    if ((childrenNode.SelectSingleNode("URL").InnerText ?? "") == (dataList[i] ?? ""))
                                    {
                                        XmlNode tmpNode_Validity = childrenNode.SelectSingleNode("Validity");

                                        if (tmpNode_Validity != null)
                                        {
                                            try
                                            {
                                                foreach (XmlNode item in tmpNode_Validity.ChildNodes)
                                                {
                                                    zeitraum = new Zeitraum();

                                                    zeitraum.Datei = dataList[i];
                                                    try
                                                    {
                                                        zeitraum.Anfang = item.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = item.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception)
                                                    {
                                                        continue;
                                                    }

                                                    Zeitraum_Datei.Add(zeitraum);
                                                    break;
                                                }
                                            }
                                            catch (Exception)
                                            {
                                                //Bei Dynamics/Navision wird ursprünglich keinen Zeitraum übergeben
                                                //deshalb segeln wir hier wie an Windwärts vorbei
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }

                        List<string> datenzeitraum = new List<string>();

                        // Only the first collected period is used. The loop stops after one
                        // element, so the text "From;To" sits at index 0.
                        if (Zeitraum_Datei.Count > 0)  // WJ wurden ermittelt
                        {
                            foreach (Zeitraum item in Zeitraum_Datei)
                            {
                                datenzeitraum.Add(item.Anfang + ";" + item.Ende);
                                break;
                            }

                            // WJ 
                            string[] monat_tag_jahr = datenzeitraum[0].Split(';');

                            // A '/' in these patterns stands for the culture's date separator, and
                            // the culture passed is de-DE. The patterns therefore match dotted
                            // texts of the form dd.MM.yyyy rather than slashed ones.
                            string[] monatNeuFormat = new string[]
                            {
                                "dd/MM/yyyy",
                                "M/d/yyyy h:mm tt",
                                "MM/dd/yyyy hh:mm:ss",
                                "M/d/yyyy h:mm:ss",
                                "M/d/yyyy hh:mm tt",
                                "M/d/yyyy hh tt",
                                "M/d/yyyy h:mm",
                                "M/d/yyyy h:mm",
                                "MM/dd/yyyy hh:mm",
                                "M/dd/yyyy hh:mm",
                            };

                            // Only the From text is tested. If it matches, both texts are sliced
                            // at fixed positions: two characters for the day at 0, two for the
                            // month at 3 and four for the year at 6, which fits the dd.MM.yyyy
                            // form exactly. Jahr repeats the start year.
                            if (DateTime.TryParseExact(monat_tag_jahr[0], monatNeuFormat, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime dateValue))
                            {
                                Mandant_Stamm_Detail.WjBeginn = monat_tag_jahr[0];
                                Mandant_Stamm_Detail.WjBeginnTag = monat_tag_jahr[0].Substring(0, 2); // Tag
                                Mandant_Stamm_Detail.WjBeginnMonat = monat_tag_jahr[0].Substring(3, 2); // Monat
                                Mandant_Stamm_Detail.WjBeginnJahr = monat_tag_jahr[0].Substring(6, 4); // JAhr
                                Mandant_Stamm_Detail.Jahr = Mandant_Stamm_Detail.WjBeginnJahr;

                                Mandant_Stamm_Detail.WjEnde = monat_tag_jahr[1];
                                Mandant_Stamm_Detail.WjEndeTag = monat_tag_jahr[1].Substring(0, 2); // Tag
                                Mandant_Stamm_Detail.WjEndeMonat = monat_tag_jahr[1].Substring(3, 2); // Monat
                                Mandant_Stamm_Detail.WjEndeJahr = monat_tag_jahr[1].Substring(6, 4); // JAhr
                            }
                            else
                            {
                                // Otherwise both texts are read as compact yyyyMMdd. The year
                                // comes from positions 0–3, the month from 4–5 and the day from
                                // 6–7, and WjBeginn and WjEnde are rebuilt as dd.MM.yyyy. A text
                                // shorter than eight characters throws in Substring and lands in
                                // the message box below, keeping the fields set before the throw.
                                Mandant_Stamm_Detail.WjBeginnTag = monat_tag_jahr[0].Substring(6, 2); // Tag
                                Mandant_Stamm_Detail.WjBeginnMonat = monat_tag_jahr[0].Substring(4, 2); // Monat
                                Mandant_Stamm_Detail.WjBeginnJahr = monat_tag_jahr[0].Substring(0, 4); // Jahr
                                Mandant_Stamm_Detail.Jahr = Mandant_Stamm_Detail.WjBeginnJahr;
                                Mandant_Stamm_Detail.WjBeginn = Mandant_Stamm_Detail.WjBeginnTag + "." + Mandant_Stamm_Detail.WjBeginnMonat + "." + Mandant_Stamm_Detail.WjBeginnJahr;
                                Mandant_Stamm_Detail.WjEndeTag = monat_tag_jahr[1].Substring(6, 2); // Tag
                                Mandant_Stamm_Detail.WjEndeMonat = monat_tag_jahr[1].Substring(4, 2); // Monat
                                Mandant_Stamm_Detail.WjEndeJahr = monat_tag_jahr[1].Substring(0, 4); // Jahr
                                Mandant_Stamm_Detail.WjEnde = Mandant_Stamm_Detail.WjEndeTag + "." + Mandant_Stamm_Detail.WjEndeMonat + "." + Mandant_Stamm_Detail.WjEndeJahr;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        /* Wenn nichts vorhanden ist ==> weitergeben */
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", System.Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
                #endregion

                #region SKR Länge ermitteln

                // Everything from here to the end of the person-account lengths shares one try
                // with an empty catch. Any exception, such as a non-numeric account number or a
                // row with a single field, silently skips all later searches, SkrParameter,
                // Personen_Laengen and the length prompt. The method then continues with
                // dtb_mandant2.csv.
                try
                {
                    List<string> _Sachkoneninformationen = new List<string>();
                    List<string> SKR_Data = new List<string>();

                    // Replace and ToLower leave "gl_account.txt" unchanged. A file named
                    // "sachkonto .txt" is the fallback, and only the first match of either search
                    // is read.
                    _Sachkoneninformationen = Directory.EnumerateFiles(PathZeitraum, sachkonten.Replace(" ", string.Empty).ToLower(), SearchOption.AllDirectories).ToList<string>();

                    if (_Sachkoneninformationen.Count == 0)
                    {
                        _Sachkoneninformationen = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), SearchOption.AllDirectories).ToList<string>();
                    }

                    if (_Sachkoneninformationen.Count > 0)
                    {
                        int _Name = 1;
                        int _Nr = 0;

                        // The column defaults are 1 for the name and 0 for the number, overridden
                        // by the positions index.xml gave. gl_account.txt column names keep their
                        // dots in DatenfelderErmitteln, hence the extra lookup of "Nr."; it runs
                        // last and wins when both exist.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int _value))
                        { _Name = _value; }

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int _value1))
                        { _Nr = _value1; }

                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out int _value2))
                        { _Nr = _value2; }

                        // Each search below stores the number from the first matching row. An
                        // account that is not found stays an empty string in the call to
                        // SkrParameter.
                        string Bank = string.Empty;
                        string Debitoren_Ford_Lul = string.Empty;
                        string Geldtransit = string.Empty;
                        string Kasse = string.Empty;
                        string Entgelt_Erworb_Konz = string.Empty;
                        string Edv_Software = string.Empty;
                        string Bilanzeroeffnungskonto = string.Empty;
                        string Verb_Deb_Ford_Lul = string.Empty;

                        #region SKR ermitteln

                        // The whole file is read at once with the class encoding, and a header
                        // line is searched like any other row.
                        SKR_Data = File.ReadAllLines(_Sachkoneninformationen[0], encoding).ToList<string>();

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            // A row is skipped when column 1 contains "summe", or when it has more
                            // than two columns and column 2 contains "summe", "ueberschrift",
                            // "bis-summe" or "von-summe", all tested after removing quotes and
                            // lower-casing. The same filter precedes each search below.
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            { continue; }

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            // Names are compared after removing straight and typographic quotes („
                            // “) and lower-casing, using StartsWith. So "Bank 1 Girokonto" and
                            // "Bankgebühren" both match "bank", and the earlier row in the file
                            // wins.
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                // The number goes through Int64, which drops leading zeros
                                // ("01200" becomes "1200"). Anything non-numeric throws, ending
                                // the whole step in the empty catch.
                                Bank = Convert.ToString(Convert.ToInt64(Bank));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {

                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            { continue; }

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            // The same scan, taking the first row whose name starts with "ford
                            // lul".
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                            {
                                Debitoren_Ford_Lul = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Debitoren_Ford_Lul = Convert.ToString(Convert.ToInt64(Debitoren_Ford_Lul));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            { continue; }

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            // The same scan for "geldtransit".
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Geldtransit = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Geldtransit = Convert.ToString(Convert.ToInt64(Geldtransit));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                continue;

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            // The same scan for "kasse"; the second quote removal repeats the
                            // first and changes nothing.
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                            {
                                Kasse = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));

                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                            {
                                Edv_Software = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Edv_Software = Convert.ToString(Convert.ToInt64(Edv_Software));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))) continue;

                            // The same scan for "edv-software"; its number is what SkrParameter
                            // receives as Edv_Software.
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                            {
                                Edv_Software = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Edv_Software = Convert.ToString(Convert.ToInt64(Edv_Software));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {
                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            { continue; }

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            { continue; }

                            // The same scan for "bilanzeroeffnungskonto", spelled with "oe", so a
                            // name spelled with ö does not match.
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                            {
                                Bilanzeroeffnungskonto = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Bilanzeroeffnungskonto = Convert.ToString(Convert.ToInt64(Bilanzeroeffnungskonto));
                                break;
                            }
                        }

                        for (int i = 0; i < SKR_Data.Count; i++)
                        {

                            if (SKR_Data[i].Split(';').ElementAt<string>(1).Replace("\"", string.Empty).ToLower().Contains("summe")) continue;

                            if (SKR_Data[i].Split(';').Count() > 2 &&
                                (SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") ||
                                SKR_Data[i].Split(';').ElementAt<string>(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                            {
                                continue;
                            }

                            // The same scan for "verbdlk lul"; the number is stored in
                            // Verb_Deb_Ford_Lul.
                            if (SKR_Data[i].Split(';').ElementAt<string>(_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                            {
                                Verb_Deb_Ford_Lul = SKR_Data[i].Split(';').ElementAt<string>(_Nr).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                Verb_Deb_Ford_Lul = Convert.ToString(Convert.ToInt64(Verb_Deb_Ford_Lul));
                                break;
                            }
                        }

                        // SkrParameter gets the detail itself plus the seven numbers, empty where
                        // no row matched. When LaengeSachkonten is set afterwards, the length is
                        // marked "ermittelt".
                        Mandant_Stamm_Detail.SkrParameter(Mandant_Stamm_Detail, Bank, Debitoren_Ford_Lul, Geldtransit, Kasse, Edv_Software, Bilanzeroeffnungskonto, Verb_Deb_Ford_Lul);
                        if (!string.IsNullOrEmpty(Mandant_Stamm_Detail.LaengeSachkonten))
                        {
                            Mandant_Stamm_Detail.Art_Laenge_Sachkonten = "ermittelt";
                        }
                        #endregion
                    }

                    #region Personenkonten Laenge
                    List<string> _Debitoreninformationen = new List<string>();
                    List<string> Debitoren_Data = new List<string>();
                    List<string> _Kreditoreninformationen = new List<string>();
                    List<string> Kreditoren_Data = new List<string>();
                    List<int> alleLaengen_max_DT = new List<int>();
                    List<int> laengenDebitoren_max_DT = new List<int>();
                    List<int> laengenKreditoren_max_DT = new List<int>();

                    // customer.txt and vendor.txt are searched in every subfolder regardless of
                    // the import checkboxes; only the first match of each is read.
                    _Debitoreninformationen = Directory.EnumerateFiles(PathZeitraum, debitoren.ToLower(), SearchOption.AllDirectories).ToList<string>();
                    if (_Debitoreninformationen.Count > 0)
                    {
                        Debitoren_Data = File.ReadAllLines(_Debitoreninformationen[0], encoding).ToList<string>();

                        #region Debitoren max / min

                        for (int i = 0; i < Debitoren_Data.Count; i++)
                        {
                            // Column 0 is used as the number, not the position from index.xml.
                            // Quotes are removed, and a numeric value goes through double,
                            // dropping leading zeros: "0012345" counts 5 characters, while
                            // "K-0012" keeps all 6. Each length goes into the customer list and
                            // into the combined list.
                            string Debitorennr = Debitoren_Data[i].Split(';').ElementAt<string>(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            if (double.TryParse(Debitorennr, out double ergebnis))
                            {
                                Debitorennr = ergebnis.ToString();
                            }

                            alleLaengen_max_DT.Add(Debitorennr.Length);
                            laengenDebitoren_max_DT.Add(Debitorennr.Length);
                        }
                        #endregion
                    }

                    _Kreditoreninformationen = Directory.EnumerateFiles(PathZeitraum, kreditoren.ToLower(), SearchOption.AllDirectories).ToList<string>();

                    if (_Kreditoreninformationen.Count > 0)
                    {
                        Kreditoren_Data = File.ReadAllLines(_Kreditoreninformationen[0], encoding).ToList<string>();

                        #region Kreditoren max / min

                        for (int i = 0; i < Kreditoren_Data.Count; i++)
                        {
                            // Vendors follow the same rule. Their lengths go into the vendor list
                            // and into the same combined list, so that list holds both kinds.
                            string Kreditorenbezeichnung = Kreditoren_Data[i].Split(';').ElementAt<string>(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);

                            if (double.TryParse(Kreditorenbezeichnung, out double ergebnis))
                            {
                                Kreditorenbezeichnung = ergebnis.ToString();
                            }

                            alleLaengen_max_DT.Add(Kreditorenbezeichnung.Length);
                            laengenKreditoren_max_DT.Add(Kreditorenbezeichnung.Length);
                        }
                        #endregion
                    }

                    // Personen_Laengen receives the three length lists. The Result and
                    // LaengePersonenkonten values it leaves drive the two checks that follow.
                    Mandant_Stamm_Detail.Personen_Laengen(Mandant_Stamm_Detail, laengenDebitoren_max_DT, laengenKreditoren_max_DT, alleLaengen_max_DT);

                    // A false Result returns the detail with an empty Mandantennummer, skipping
                    // the dtb_mandant2.csv step.
                    if (!Mandant_Stamm_Detail.Result)
                    {
                        Mandant_Stamm_Detail.Mandantennummer = string.Empty;

                        MandantStammDaten.Add(Mandant_Stamm_Detail);

                        return MandantStammDaten;
                    }

                    // Convert.ToInt32 turns a null length into 0, which triggers the prompt; an
                    // empty or non-numeric text throws into the empty catch and skips the prompt.
                    // Yes continues with the current detail. No returns a new, empty
                    // Mandantenstamm, discarding everything read so far, including name and fiscal
                    // year.
                    if (Convert.ToInt32(Mandant_Stamm_Detail.LaengePersonenkonten) < 5)
                    {
                        DialogResult result;
                        result = MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig.\r\n\r\nBitte fertigen Sie eine Umleitungstabelle an.\r\n\r\nDiese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden.\r\n\r\nWollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk);
                        if (result == DialogResult.Yes)
                        {
                            // These Clear calls empty only local lists and have no effect outside
                            // this method.
                            _Kreditoreninformationen.Clear();
                            alleLaengen_max_DT.Clear();
                            laengenDebitoren_max_DT.Clear();
                            laengenKreditoren_max_DT.Clear();
                            _Sachkoneninformationen.Clear();
                            SKR_Data.Clear();
                            Kreditoren_Data.Clear();
                        }
                        else
                        {
                            _Kreditoreninformationen.Clear();
                            alleLaengen_max_DT.Clear();
                            laengenDebitoren_max_DT.Clear();
                            laengenKreditoren_max_DT.Clear();
                            _Sachkoneninformationen.Clear();
                            SKR_Data.Clear();
                            Kreditoren_Data.Clear();

                            Mandant_Stamm_Detail = new Mandantenstamm();    
                            MandantStammDaten.Add(Mandant_Stamm_Detail);

                            return MandantStammDaten;
                        }
                    }

                    _Kreditoreninformationen.Clear();
                    Kreditoren_Data.Clear();
                    alleLaengen_max_DT.Clear();
                    _Debitoreninformationen.Clear();
                    _Sachkoneninformationen.Clear();
                    SKR_Data.Clear();
                    #endregion
                }
                catch (Exception)
                { }
                #endregion

                #region Ermittlung Gueltigkeitsbereich

                // Any dtb_mandant2.csv in any subfolder goes to MandantenstammGespeichert after
                // all values above are set. This step is also reached when the length step ended
                // silently in its catch.
                List<string> _GULTIG = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList<string>();

                if (_GULTIG.Count > 0)
                {
                    Mandant_Stamm_Detail.MandantenstammGespeichert(Mandant_Stamm_Detail, _GULTIG);
                }

                #endregion
            }

            // The normal end: the detail is returned whether or not the file-based steps found
            // anything.
            MandantStammDaten.Add(Mandant_Stamm_Detail);

            return MandantStammDaten;
        }
        #endregion


        #region Datenaufbereitung

        /// <summary>
        /// The import entry point. It picks the four text files by name from all *.txt files below
        /// Path_Import, rebuilds the column maps, and runs the readers in a fixed order: journal
        /// pre-pass, ledger accounts, customers, vendors, bookings. A reader runs only when its
        /// file was found and its faktoren.Chk_* flag is set.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            // A new dictionary per run, so balances of an earlier import don't carry into this
            // one. The three master readers add to it, and the balance comparison at the end uses
            // the same object.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            FileInfo dateiInfo;
            string DateiDebitoren = string.Empty;
            string DateiKreditoren = string.Empty;
            string DateiSachkonten = string.Empty;
            string DateiBuchungen = string.Empty;

            string debitoren = "customer.txt";
            string kreditoren = "vendor.txt";
            string sachkonten = "gl_account.txt";
            string buchungen = "gl_entry.txt";

            List<string> datensammler = new List<string>();

            datensammler = Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(),
                SearchOption.AllDirectories).ToList<string>();

            foreach (string datei in datensammler)
            {
                dateiInfo = new FileInfo(datei);

                // Names are lower-cased and stripped of spaces before an exact comparison:
                // "Customer .txt" and "GL_ACCOUNT.TXT" match, "customer_old.txt" doesn't. When
                // several folders contain the same name, the last one enumerated replaces the
                // earlier path.
                string dateiBezeichnung = dateiInfo.Name.ToLower().Replace(" ", string.Empty);


                if (dateiBezeichnung.Equals(debitoren))
                {
                    // The path is kept only when its checkbox flag is set. With the flag off the
                    // path stays empty and the matching reader below is skipped.
                    if (faktoren.Chk_Debitoren)
                    {
                        DateiDebitoren = dateiInfo.FullName;
                    }
                }
                else
                {
                    if (dateiBezeichnung.Equals(kreditoren))
                    {
                        if (faktoren.Chk_Kreditoren)
                        {
                            DateiKreditoren = dateiInfo.FullName;
                        }
                    }
                    else
                    {
                        if (dateiBezeichnung.Equals(sachkonten))
                        {
                            if (faktoren.Chk_Sachkonten)
                            {
                                DateiSachkonten = dateiInfo.FullName;
                            }
                        }
                        else
                        {
                            if (dateiBezeichnung.Equals(buchungen))
                            {
                                if (faktoren.Chk_Buchungen)
                                {
                                    DateiBuchungen = dateiInfo.FullName;
                                }
                            }
                        }
                    }
                }
            }

            // Must run before every reader: they all take column positions from the four
            // dictionaries this call recreates on thirdPartyProvidersImport. A missing journal
            // column shows its warning here.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);

            #region Verdichtungskonten aus Buchungen
            if (!string.IsNullOrEmpty(DateiBuchungen))
            {
                // Runs before the master readers because it fills Dict_Verdichtung, from which
                // customers and vendors take VERDICHTKONTO. It also rebuilds
                // kontenrahmen_Alt.dictSkipkonten.
                Verdichtungen1(DateiBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Sachkontendaten
            if (!string.IsNullOrEmpty(DateiSachkonten))
            {
                // Ledger accounts add their balances to Dict_Abgleich_Saldenliste first. A
                // customer or vendor KONTO already present there later merges its amount into that
                // total instead of adding an entry.
                Sachkontenstamm(DateiSachkonten, faktoren,  kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion

            #region Debitorenstammdaten

            if (!string.IsNullOrEmpty(DateiDebitoren))
            {
                Debitorenstamm(DateiDebitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion Debitorenstammdaten

            #region Kreditorenstammdaten

            if (!string.IsNullOrEmpty(DateiKreditoren))
            {
                Kreditorenstamm(DateiKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            #endregion Kreditorenstammdaten

            #region Buchungssätze und Salden
            if (!string.IsNullOrEmpty(DateiBuchungen))
            {
                // The bookings are read last and the list built there goes to
                // Buchungen_Einzeln_BSL4. Saldenabgleich_ListeBuchung is then called with faktoren
                // on the same import object that holds the balance dictionary.
                Buchungen_Sachkonten_Only_Bsl4(DateiBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);

                //Abgleich der erzeugten Salden_Liste
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
            #endregion Buchungssätze und Salden
        }
        #endregion


        #region DATENFELDERERMITTELN MICROSOFT DYNAMICS + NAVISION

        /// <summary>
        /// Rebuilds the four column maps from the index.xml found below Path_Import. For every
        /// Table whose URL names one of the four text files, the children of its VariableLength
        /// element are numbered 0, 1, 2 … in document order, and each Name maps to its number. Dots
        /// are removed from names except for gl_account.txt. A child without Name gets no number.
        /// Example: children named "Nr.", "Name", "Ort" for customer.txt give Nr 0, Name 1, Ort 2.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            #region ErmittelnDatenfelder

            // A fresh dictionary per file type on every call, so no positions from an earlier call
            // remain.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            string Datei = "index.xml";
            List<string> _XmlDatei = new List<string>();

            _XmlDatei = Directory.EnumerateFiles(faktoren.Path_Import, Datei.ToLower(),
                SearchOption.AllDirectories).ToList<string>();

            if (_XmlDatei.Count > 0)
            {
                // The file path is wrapped in a DirectoryInfo only to reach its folder through
                // Parent. The first index.xml found is then loaded again by name from that folder.
                DirectoryInfo directory = new DirectoryInfo(_XmlDatei.First<string>());

                directory = directory.Parent;

                if (System.IO.File.Exists(System.IO.Path.Combine(directory.FullName, Datei)))
                {
                    XmlDocument XDoc = new XmlDocument();

                    try
                    {
                        XDoc.Load(System.IO.Path.Combine(directory.FullName, Datei));

                        #region Datenfelder in Dictionaries speichern

                        XmlNode XmlNodeVariableLength;

                        XmlNodeList xml = XDoc.DocumentElement.SelectNodes("//Media//Table");

                        foreach (XmlNode childrenNode in xml)
                        {
                            // The URL comparison ignores case. A Table without a URL element
                            // throws at InnerText and ends the loop in the outer handler, which
                            // reports the index.xml and keeps whatever maps were filled so far.
                            if ((childrenNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("customer.txt"))
                            {
                                XmlNodeVariableLength = childrenNode.SelectSingleNode("VariableLength");

                                // A Table without VariableLength throws on ChildNodes; the catch
                                // moves on to the next Table and leaves this map empty.
                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode item in XmlNodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            // Dots are dropped, so a column "Nr." is stored as
                                            // "Nr", the key Debitorenstamm looks up; spaces are
                                            // kept.
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // Only the first occurrence of a name is stored, but n
                                        // also advances for a duplicate, so the names after it
                                        // keep their column positions.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.TryGetValue(datenfeld.Description, out int d_Tag))
                                        { thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Description, n); }

                                        n += 1;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }

                            if ((childrenNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("vendor.txt"))
                            {
                                XmlNodeVariableLength = childrenNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode item in XmlNodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue(datenfeld.Description, out int d_Tag))
                                        { thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Description, n); }

                                        n += 1;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }

                            if ((childrenNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("gl_account.txt"))
                            {
                                XmlNodeVariableLength = childrenNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode item in XmlNodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            // gl_account.txt names keep their dots, so this map
                                            // may hold "Nr." as well as "Nr". The length step in
                                            // MandantenstammAusWirtschaftsjahr and Sachkontenstamm
                                            // try both.
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                            datenfeld.Description = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue(datenfeld.Description, out int d_Tag))
                                        { thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Description, n); }

                                        n += 1;
                                    }
                                }
                                catch (Exception)
                                { continue; }
                            }

                            if ((childrenNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("gl_entry.txt"))
                            {
                                XmlNodeVariableLength = childrenNode.SelectSingleNode("VariableLength");

                                try
                                {
                                    int n = 0;

                                    foreach (XmlNode item in XmlNodeVariableLength.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();

                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfeld.Description = item.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);

                                            // A column named "Document Date" is stored under
                                            // "Belegdatum", the key that the booking reader and
                                            // the field check below use for the document date.
                                            if (datenfeld.Description.Equals("Document Date"))
                                            {
                                                datenfeld.Feld = "Belegdatum";
                                                datenfeld.Description = "Belegdatum";
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue(datenfeld.Description, out int d_Tag))
                                        { thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfeld.Description, n); }

                                        n += 1;
                                    }
                                }
                                catch (Exception)
                                { }
                            }
                        }

                        #endregion Datenfelder in Dictionaries speichern
                    }
                    catch (Exception ex)
                    {
                        // Loading or parsing errors are only reported. The method then goes on to
                        // the field check with the maps as far as they were filled.
                        MessageBox.Show(ex.Message + "\r\n\r\nKeine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen.\r\n\r\nBitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                #region Anzeige Fehlendes Datenfeld

                // Six journal columns are checked, and each missing one adds a line to the text.
                // The last three share the flag feldPruefungHerkunftsnummer, so any single missing
                // key makes the box appear. The box only warns; the import carries on.
                bool feldPruefungBelegdatum = true;
                bool feldPruefungTransaktionsummer = true;
                bool feldPruefungHerkunftsart = true;
                bool feldPruefungHerkunftsnummer = true;

                string feldPruefungText = string.Empty;

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out int _value))
                {
                    feldPruefungBelegdatum = false;
                    feldPruefungText = feldPruefungText + "Buchungen Sachkonten haben kein Feld => Belegdatum\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out int _value1))
                {
                    feldPruefungTransaktionsummer = false;
                    feldPruefungText = feldPruefungText + "\r\nBuchungen Sachkonten haben kein Feld => Transkationsnummer\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int _value2))
                {
                    feldPruefungHerkunftsart = false;
                    feldPruefungText = feldPruefungText + "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsart\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out int _value3))
                {
                    feldPruefungHerkunftsnummer = false;
                    feldPruefungText = feldPruefungText + "\r\nBuchungen Sachkonten haben kein Feld => Herkunftsnr\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out int _value4))
                {
                    feldPruefungHerkunftsnummer = false;
                    feldPruefungText = feldPruefungText + "\r\nBuchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out int _value5))
                {
                    feldPruefungHerkunftsnummer = false;
                    feldPruefungText = feldPruefungText + "\r\nBuchungen Sachkonten haben kein Feld => GlobalerDimensionscode1\r\n";
                }

                if (!feldPruefungBelegdatum || !feldPruefungTransaktionsummer || !feldPruefungHerkunftsart || !feldPruefungHerkunftsnummer)
                {
                    MessageBox.Show(feldPruefungText + "\r\n\r\nBitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben.\r\n\r\nDie Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }
                #endregion Anzeige Fehlendes Datenfeld

                _XmlDatei.Clear();
            }
            #endregion
        }
        #endregion

        #region Verdichtungen
        /// <summary>
        /// The first journal pass. It keeps only rows that meet all of these conditions:
        /// Herkunftsart is "debitor" or "kreditor" in any case; MwStProduktbuchungsgruppe and
        /// GlobalerDimensionscode1 are empty; Gegenkontoart is neither "debitor" nor "kreditor";
        /// Sachkontonr is set. Each kept row records the person account from Herkunftsnr as
        /// AltGegenkonto, the ledger account as AltKonto, Transaktionsnr as SortNumber, and Betrag.
        /// A missing column key drops the row without notice, and the collected list goes to
        /// Verdichtungen2.
        /// </summary>
        private void Verdichtungen1(string path, Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Amounts are read in de-DE whatever the machine's culture, so "1.234,56" becomes
            // 1234.56.
            CultureInfo provider = CultureInfo.CreateSpecificCulture("de-DE");

            List<Buchung> list = new List<Buchung>();
            StringReader tmpStringReader;

            int i = 0;

            using (StreamReader _sr = new StreamReader(path, encoding))
            {
                string _line = _sr.ReadLine();

                // The loop ends at the first empty line as well as at end of file, since ReadLine
                // returns "" for a blank line; rows after a blank line are never read. Every path
                // that continues reads the next line first, otherwise the loop would repeat the
                // same row.
                while (!string.IsNullOrEmpty(_line))
                {
                    i += 1;

                    Buchung curBu = new Buchung();
                    string[] fields;
                    string _OP_Konto = string.Empty;

                    try
                    {
                        // Each line is parsed on its own with TextFieldParser, honouring quotes.
                        // If that throws, for example on an unbalanced quote, the line is parsed
                        // again with quotes as ordinary characters and split only on ';'. An
                        // exception from the second attempt is not caught and ends the whole pass.
                        tmpStringReader = new StringReader(_line);
                        using (TextFieldParser FieldParser = new TextFieldParser(tmpStringReader))
                        {
                            FieldParser.Delimiters = new string[] { ";" };
                            FieldParser.TextFieldType = FieldType.Delimited;
                            FieldParser.HasFieldsEnclosedInQuotes = true;
                            fields = FieldParser.ReadFields();
                        }
                        tmpStringReader.Dispose();
                        tmpStringReader = null;
                    }
                    catch (Exception)
                    {
                        tmpStringReader = new StringReader(_line);
                        using (TextFieldParser FieldParser = new TextFieldParser(tmpStringReader))
                        {
                            FieldParser.Delimiters = new string[] { ";" };
                            FieldParser.TextFieldType = FieldType.Delimited;
                            FieldParser.HasFieldsEnclosedInQuotes = false;
                            fields = FieldParser.ReadFields();
                        }
                        tmpStringReader.Dispose();
                        tmpStringReader = null;
                    }


                    try
                    {
                        // Without a Herkunftsart column no row is collected, and both maps end up
                        // empty after Verdichtungen2.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int _value))
                        {
                            curBu.Herkunftskz = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                            // Herkunftskz is right-trimmed of whitespace (TrimEnd(null)) and
                            // compared case-insensitively. Rows of any other origin type are
                            // skipped by the else branch at the end of this block.
                            if (curBu.Herkunftskz.ToLower().Equals("debitor") ||
                                curBu.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out _value))
                                {
                                    // A ';' inside the value becomes '-'; only rows where this
                                    // value is empty go on.
                                    curBu.BU_FREIESFELD1 = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                                    if (string.IsNullOrEmpty(curBu.BU_FREIESFELD1))
                                    {
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out _value))
                                        {
                                            curBu.AltGegenkonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                                            // The prefix is put in front before a numeric person
                                            // number goes through double, using the current
                                            // culture. With Praefix_Debitor 1, Herkunftsnr "4711"
                                            // becomes "14711".
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (curBu.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    curBu.AltGegenkonto = faktoren.Praefix_Debitor + curBu.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    curBu.AltGegenkonto = faktoren.Praefix_Kreditor + curBu.AltGegenkonto;
                                                }
                                            }

                                            if (double.TryParse(curBu.AltGegenkonto, out double ergebnis))
                                            {
                                                curBu.AltGegenkonto = ergebnis.ToString();
                                            }

                                            curBu.GEGENKONTO = curBu.AltGegenkonto;

                                            // The redirection table is consulted only when a chart
                                            // change is active and it isn't the standard one;
                                            // otherwise GEGENKONTO equals AltGegenkonto.
                                            // Verdichtungen2 uses GEGENKONTO only to order rows.
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(curBu.GEGENKONTO, out string _tmp_GEGENKONTO))
                                                { curBu.GEGENKONTO = _tmp_GEGENKONTO; }
                                            }


                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out _value))
                                            {
                                                // Transaktionsnr becomes SortNumber, the key by
                                                // which Verdichtungen2 groups rows into
                                                // transactions.
                                                curBu.SortNumber = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                                                // Rows with a GlobalerDimensionscode1 value are left
                                                // out; only an empty value lets the row continue.
                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out _value))
                                                {
                                                    curBu.BU_FREIESFELD2 = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                                                    if (string.IsNullOrEmpty(curBu.BU_FREIESFELD2))
                                                    {
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out _value))
                                                        {
                                                            _OP_Konto = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                                                            // Rows whose counter-account type is a person
                                                            // account are left out, so only postings against a
                                                            // ledger account are collected.
                                                            if (_OP_Konto.ToLower() != "debitor" & _OP_Konto.ToLower() != "kreditor")
                                                            {
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out _value))
                                                                {
                                                                    curBu.AltKonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                                                                    // A row without a ledger account is skipped.
                                                                    if (string.IsNullOrEmpty(curBu.AltKonto))
                                                                    {
                                                                        _line = _sr.ReadLine();
                                                                        continue;
                                                                    }

                                                                    // Leading zeros of the ledger account are removed
                                                                    // the same way: "01234" becomes "1234".
                                                                    if (double.TryParse(curBu.AltKonto, out double ergebnisKonto))
                                                                    {
                                                                        curBu.AltKonto = ergebnisKonto.ToString();
                                                                    }

                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out _value))
                                                                    {
                                                                        // An amount that fails to parse throws, and the
                                                                        // catch below skips the row. A row is added only
                                                                        // when a Betrag column exists.
                                                                        curBu.BETRAG = Convert.ToDouble(fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null), provider);
                                                                        list.Add(curBu);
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
                            }
                            else
                            {
                                _line = _sr.ReadLine();
                                continue;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        // Any error in this block, such as a row with fewer fields than a mapped
                        // index, skips only that row.
                        _line = _sr.ReadLine();
                        continue;
                    }

                    _line = _sr.ReadLine();
                }
            }
            // Hands the collected rows over; Verdichtungen2 clears the list when it finishes
            // normally.
            Verdichtungen2(list, kontenrahmen_Alt);
        }

        // Feststellung der Verdichtungskonten pro Datensatz
        private void Verdichtungen2(List<Buchung> list, TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt)
        {
            // Both maps are rebuilt from scratch: Dict_Verdichtung, person account to ledger
            // account, and kontenrahmen_Alt.dictSkipkonten, whose keys are the ledger accounts
            // chosen here, each with value 0.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();

            // Rows with the same SortNumber form one transaction, and GroupBy keeps the order in
            // which the numbers first appear. One row per group decides what enters the maps.
            var result_0 = list.GroupBy(b => b.SortNumber);

            foreach (IGrouping<string, Buchung> _items in result_0)
            {
                Buchung _item;

                int _typ = _items.Count();

                switch (_typ)
                {
                    case 0:

                        break;

                    // A one-row transaction uses its row directly.
                    case 1:
                        _item = new Buchung();
                        _item = _items.First<Buchung>();

                        // Ledger accounts starting with 15, 177, 21 or 26 add nothing to either
                        // map. The test is on the text, so "1500" and "15000" are both excluded.
                        if (!(_item.AltKonto.StartsWith("15")
                            || _item.AltKonto.StartsWith("177")
                            || _item.AltKonto.StartsWith("21")
                            || _item.AltKonto.StartsWith("26")))
                        {
                            // The first transaction met for a person account fixes its ledger
                            // account. Later transactions for the same person account are ignored,
                            // even when they name another ledger account.
                            if (!Dict_Verdichtung.ContainsKey(_item.AltGegenkonto))
                            { Dict_Verdichtung.Add(_item.AltGegenkonto, _item.AltKonto); }
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(_item.AltKonto))
                            { kontenrahmen_Alt.dictSkipkonten.Add(_item.AltKonto, 0); }
                        }

                        break;

                    // With several rows, they are ordered by GEGENKONTO numerically descending,
                    // then by absolute amount descending, and the first row decides. Example: rows
                    // 10001/-500, 10001/200 and 70002/300 yield 70002/300. Among the two 10001
                    // rows alone, the -500 row would win.
                    default:
                        List<Buchung> _entryList = new List<Buchung>();

                        foreach (var entry in _items)
                        {
                            _entryList.Add(entry);
                        }
                        try
                        {
                            _entryList = _entryList.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO)).ThenByDescending(b => Math.Abs(b.BETRAG)).ToList<Buchung>();
                        }
                        catch (Exception ex)
                        {
                            // A GEGENKONTO that isn't a whole number makes the sort throw. OK
                            // skips this transaction and goes on with the next group. Cancel
                            // returns at once, leaving both maps partly filled and the list not
                            // cleared.
                            switch (MessageBox.Show(ex.Message + "\r\n\r\nEs sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?" +
                                "\r\n\r\nOK = Nächster Datensatz" +
                                "\r\n\r\nAbbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Error))
                            {
                                case DialogResult.OK:
                                    continue;

                                case DialogResult.Cancel:
                                    return;
                            }
                        }
                        _item = new Buchung();
                        _item = _entryList.First<Buchung>();

                        if (!(_item.AltKonto.StartsWith("15")
                            || _item.AltKonto.StartsWith("177")
                            || _item.AltKonto.StartsWith("21")
                            || _item.AltKonto.StartsWith("26")))
                        {
                            if (!Dict_Verdichtung.ContainsKey(_item.AltGegenkonto))
                            { Dict_Verdichtung.Add(_item.AltGegenkonto, _item.AltKonto); }
                            // Unlike the one-row case, a ledger account starting with 4 still
                            // enters Dict_Verdichtung but is not added to dictSkipkonten.
                            if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(_item.AltKonto) && !_item.AltKonto.StartsWith("4"))
                            { kontenrahmen_Alt.dictSkipkonten.Add(_item.AltKonto, 0); }
                        }

                        break;
                }
            }


            // This is the caller's list object, so the caller's list is emptied too.
            list.Clear();
        }
        #endregion

        #region Debitorenstamm
        /// <summary>
        /// Reads customer.txt into field arrays with Faktoren.PrepareData and turns each row into a
        /// Personenkonto, plus a Saldo when the layout has "BewegungMW". The number goes through
        /// prefix, numeric normalisation, chart conversion, an optional multiplier and a range
        /// check against Neu_Skr_Von_Debitoren and Neu_Skr_Bis_Debitoren. Rows that fail these go
        /// to the notice list instead of ListeStammDebitoren. Without a "Nr" column every row is
        /// skipped.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> parsedData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int i = 0;

            foreach (string[] fields in parsedData)
            {
                Personenkonto Debitor_Detail = new Personenkonto();
                Saldo Debitor_Saldo_Detail = new Saldo();

                i += 1;

                try
                {
                    // Every account carries the fiscal year start as booking date and the new
                    // client number.
                    Debitor_Detail.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Debitor_Detail.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out int _value))
                    {
                        // An empty char array makes TrimEnd remove trailing whitespace, the same
                        // as TrimEnd(null).
                        Debitor_Detail.AltKonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                        // Here the prefix is put in front before the numeric pass: with
                        // Praefix_Debitor 1, "4711" becomes "14711" and stays 14711.
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            Debitor_Detail.AltKonto = faktoren.Praefix_Debitor + Debitor_Detail.AltKonto;
                        }

                        if (double.TryParse(Debitor_Detail.AltKonto, out double ergebnis))
                        {
                            Debitor_Detail.AltKonto = ergebnis.ToString();
                        }

                        Debitor_Detail.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Debitor_Detail.AltKonto, faktoren.KrWechselAktiv);

                        // The conversion result must be numeric. Otherwise the customer is
                        // dropped, and only without an active chart change is it marked Abgelehnt
                        // and listed for the user.
                        if (!double.TryParse(Debitor_Detail.KONTO, out double _erg))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                Debitor_Detail.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor_Detail);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // A multiplier above 1 scales the number, e.g. 14711 × 10 gives 147110,
                        // and the range check then applies to the scaled value.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Debitor_Detail.KONTO = Convert.ToString(Convert.ToInt64(Debitor_Detail.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // An out-of-range number prompts through Error_Multiplizieren. OK lists
                        // the customer in the notice list and moves on; any other answer ends the
                        // reader at once, skipping the sorting at the end.
                        if (Convert.ToInt64(Debitor_Detail.KONTO) < faktoren.Neu_Skr_Von_Debitoren
                            || Convert.ToInt64(Debitor_Detail.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (Debitor_Detail.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Debitor_Detail);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else
                        continue;

                    // An empty name is replaced by "automatische Anlage", and BEZEICHNUNG follows
                    // KURZBEZ.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out _value))
                    {
                        Debitor_Detail.KURZBEZ = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        Debitor_Detail.BEZEICHNUNG = Debitor_Detail.KURZBEZ;

                        if (string.IsNullOrEmpty(Debitor_Detail.KURZBEZ))
                        {
                            Debitor_Detail.KURZBEZ = "automatische Anlage";
                            Debitor_Detail.BEZEICHNUNG = Debitor_Detail.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out _value))
                        Debitor_Detail.BEZEICHNUNG2 = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out _value))
                        Debitor_Detail.STRASSE = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out _value))
                        Debitor_Detail.PLZ = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out _value))
                        Debitor_Detail.ORT = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    // Both spellings of the country column are tried, and the second wins when
                    // both exist. Every "DE" in the value becomes "D". A value of exactly two
                    // characters is also kept unchanged as LandIsoCode: "DE" gives LAND "D" and
                    // LandIsoCode "DE", while "AT" gives "AT" for both.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out _value))
                    {
                        Debitor_Detail.LAND = fields[_value].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                        {
                            Debitor_Detail.LandIsoCode = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out _value))
                    {
                        Debitor_Detail.LAND = fields[_value].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                        {
                            Debitor_Detail.LandIsoCode = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out _value))
                        Debitor_Detail.TELEFON1 = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out _value))
                        Debitor_Detail.EMAIL = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out _value))
                        Debitor_Detail.USTID = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });


                    // VERDICHTKONTO comes from Dict_Verdichtung by AltKonto. When found, it is
                    // converted like a ledger account and passed as Int64, with faktoren, to
                    // VerdichtungskontoErweitern. A non-numeric converted value throws there and
                    // sends the row to the error prompt before the row is added.
                    string verdichtung = string.Empty;

                    if (Dict_Verdichtung.ContainsKey(Debitor_Detail.AltKonto))
                        verdichtung = Dict_Verdichtung[Debitor_Detail.AltKonto];

                    Debitor_Detail.VERDICHTKONTO = verdichtung;

                    if (!string.IsNullOrEmpty(Debitor_Detail.VERDICHTKONTO))
                    {
                        Debitor_Detail.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Debitor_Detail.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        Debitor_Detail.VerdichtungskontoErweitern(Convert.ToInt64(Debitor_Detail.VERDICHTKONTO), faktoren);
                    }


                    // The account is stored before its balance is read, so a failure in the
                    // balance part still leaves the master record in the list.
                    Debitor_Detail.TypKonto = "D";
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(Debitor_Detail);

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out _value))
                    {
                        Debitor_Saldo_Detail.AltKonto = Debitor_Detail.AltKonto;
                        Debitor_Saldo_Detail.KONTO = Debitor_Detail.KONTO;
                        Debitor_Saldo_Detail.BEZEICHNUNG = Debitor_Detail.KURZBEZ;

                        Debitor_Saldo_Detail.JahrBewegung =
                            Math.Round(Convert.ToDouble((fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }))), 2);

                        if (Debitor_Saldo_Detail.JahrBewegung < 0) { Debitor_Saldo_Detail.JvkZHaben = Debitor_Saldo_Detail.JahrBewegung * -1; }
                        else { Debitor_Saldo_Detail.JvkzSoll = Debitor_Saldo_Detail.JahrBewegung; }

                        // SaldoLetzterMonat receives both sides and faktoren before EndSaldo is
                        // set. EndSaldo is always JvkzSoll minus JvkZHaben.
                        Debitor_Saldo_Detail.SaldoLetzterMonat(Convert.ToDouble(Debitor_Saldo_Detail.JvkzSoll), Convert.ToDouble(Debitor_Saldo_Detail.JvkZHaben), faktoren);

                        Debitor_Saldo_Detail.EndSaldo = Debitor_Saldo_Detail.JvkzSoll - Debitor_Saldo_Detail.JvkZHaben;

                        // Dict_Abgleich_Saldenliste is shared by ledger accounts, customers and
                        // vendors and keyed by the converted KONTO. A new key adds the Saldo to
                        // the customer list. A repeated key adds its EndSaldo to the stored total
                        // and merges every amount into the earlier Saldo. If the key came from
                        // another list, for example a ledger account with the same number, Find
                        // returns null and only the dictionary total grows.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(Debitor_Saldo_Detail.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(Debitor_Saldo_Detail);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(Debitor_Saldo_Detail.KONTO, Debitor_Saldo_Detail.EndSaldo);
                        }
                        else
                        {
                            double sum = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[Debitor_Saldo_Detail.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[Debitor_Saldo_Detail.KONTO] = sum + Debitor_Saldo_Detail.EndSaldo;

                            // Find returns the first Saldo in the customer list with this KONTO.
                            // All amounts are added field by field, including the opening-balance
                            // fields and the fourteen monthly debit and credit fields.
                            Saldo _tmp_Detail = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == Debitor_Saldo_Detail.KONTO);
                            if (_tmp_Detail != null)
                            {
                                _tmp_Detail.EbSoll += Debitor_Saldo_Detail.EbSoll;
                                _tmp_Detail.EbHaben += Debitor_Saldo_Detail.EbHaben;
                                _tmp_Detail.EbSaldo += Debitor_Saldo_Detail.EbSaldo;
                                _tmp_Detail.JvkzSoll += Debitor_Saldo_Detail.JvkzSoll;
                                _tmp_Detail.JvkZHaben += Debitor_Saldo_Detail.JvkZHaben;
                                _tmp_Detail.EndSaldo += Debitor_Saldo_Detail.EndSaldo;
                                _tmp_Detail.Soll01 += Debitor_Saldo_Detail.Soll01;
                                _tmp_Detail.Soll02 += Debitor_Saldo_Detail.Soll02;
                                _tmp_Detail.Soll03 += Debitor_Saldo_Detail.Soll03;
                                _tmp_Detail.Soll04 += Debitor_Saldo_Detail.Soll04;
                                _tmp_Detail.Soll05 += Debitor_Saldo_Detail.Soll05;
                                _tmp_Detail.Soll06 += Debitor_Saldo_Detail.Soll06;
                                _tmp_Detail.Soll07 += Debitor_Saldo_Detail.Soll07;
                                _tmp_Detail.Soll08 += Debitor_Saldo_Detail.Soll08;
                                _tmp_Detail.Soll09 += Debitor_Saldo_Detail.Soll09;
                                _tmp_Detail.Soll10 += Debitor_Saldo_Detail.Soll10;
                                _tmp_Detail.Soll11 += Debitor_Saldo_Detail.Soll11;
                                _tmp_Detail.Soll12 += Debitor_Saldo_Detail.Soll12;
                                _tmp_Detail.Soll13 += Debitor_Saldo_Detail.Soll13;
                                _tmp_Detail.Soll14 += Debitor_Saldo_Detail.Soll14;
                                _tmp_Detail.Haben01 += Debitor_Saldo_Detail.Haben01;
                                _tmp_Detail.Haben02 += Debitor_Saldo_Detail.Haben02;
                                _tmp_Detail.Haben03 += Debitor_Saldo_Detail.Haben03;
                                _tmp_Detail.Haben04 += Debitor_Saldo_Detail.Haben04;
                                _tmp_Detail.Haben05 += Debitor_Saldo_Detail.Haben05;
                                _tmp_Detail.Haben06 += Debitor_Saldo_Detail.Haben06;
                                _tmp_Detail.Haben07 += Debitor_Saldo_Detail.Haben07;
                                _tmp_Detail.Haben08 += Debitor_Saldo_Detail.Haben08;
                                _tmp_Detail.Haben09 += Debitor_Saldo_Detail.Haben09;
                                _tmp_Detail.Haben10 += Debitor_Saldo_Detail.Haben10;
                                _tmp_Detail.Haben11 += Debitor_Saldo_Detail.Haben11;
                                _tmp_Detail.Haben12 += Debitor_Saldo_Detail.Haben12;
                                _tmp_Detail.Haben13 += Debitor_Saldo_Detail.Haben13;
                                _tmp_Detail.Haben14 += Debitor_Saldo_Detail.Haben14;
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    // OK skips the failing row; any other answer ends the reader without sorting.
                    if (Debitor_Detail.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            parsedData.Clear();

            // Both lists are ordered numerically by KONTO. The balance sort has no guard, so a
            // KONTO that Convert.ToInt64 rejects throws to the caller; the master sort swallows
            // that error and leaves the list in file order.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();

            try
            {
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
            }
            catch (Exception)
            { }

        }
        #endregion

        #region Kreditorenstamm
        /// <summary>
        /// Follows the same flow as Debitorenstamm, with the vendor prefix, the
        /// Neu_Skr_Von_Kreditoren/Neu_Skr_Bis_Kreditoren range and TypKonto "K". The one change in
        /// values is the sign of "BewegungMW": the amount is negated before it is split, so 300 in
        /// the file becomes JvkZHaben 300 and EndSaldo -300.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> parsedData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int i = 0;

            foreach (string[] fields in parsedData)
            {
                Personenkonto Kreditor_Detail = new Personenkonto();
                Saldo Kreditor_Saldo_Detail = new Saldo();

                i += 1;

                try
                {
                    Kreditor_Detail.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    Kreditor_Detail.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out int _value))
                    {
                        Kreditor_Detail.AltKonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The vendor prefix is put in front before the numeric pass, e.g.
                            // Praefix_Kreditor 7 and "815" give 7815.
                            Kreditor_Detail.AltKonto = faktoren.Praefix_Kreditor + Kreditor_Detail.AltKonto;
                        }

                        if (double.TryParse(Kreditor_Detail.AltKonto, out double ergebnis))
                        {
                            Kreditor_Detail.AltKonto = ergebnis.ToString();
                        }

                        Kreditor_Detail.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(Kreditor_Detail.AltKonto, faktoren.KrWechselAktiv);


                        // As for customers, a non-numeric conversion result drops the vendor, and
                        // it is listed only without an active chart change.
                        if (!double.TryParse(Kreditor_Detail.KONTO, out double _erg))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                Kreditor_Detail.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor_Detail);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            Kreditor_Detail.KONTO = Convert.ToString(Convert.ToInt64(Kreditor_Detail.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // OK on the prompt lists the vendor and continues; any other answer ends
                        // the reader without sorting.
                        if (Convert.ToInt64(Kreditor_Detail.KONTO) < faktoren.Neu_Skr_Von_Kreditoren
                            || Convert.ToInt64(Kreditor_Detail.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (Kreditor_Detail.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(Kreditor_Detail);
                                continue;
                            }
                            else
                                return;
                        }
                    }
                    else
                        continue;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out _value))
                    {
                        Kreditor_Detail.KURZBEZ = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        Kreditor_Detail.BEZEICHNUNG = Kreditor_Detail.KURZBEZ;

                        if (string.IsNullOrEmpty(Kreditor_Detail.KURZBEZ))
                        {
                            Kreditor_Detail.KURZBEZ = "automatische Anlage";
                            Kreditor_Detail.BEZEICHNUNG = Kreditor_Detail.KURZBEZ;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out _value))
                        Kreditor_Detail.BEZEICHNUNG2 = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out _value))
                        Kreditor_Detail.STRASSE = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out _value))
                        Kreditor_Detail.PLZ = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out _value))
                        Kreditor_Detail.ORT = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out _value))
                    {
                        Kreditor_Detail.LAND = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                        {
                            Kreditor_Detail.LandIsoCode = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }
                    }

                    // The same country handling as for customers, with the second spelling winning
                    // when both exist.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out _value))
                    {
                        Kreditor_Detail.LAND = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        if (fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }).Length == 2)
                        {
                            Kreditor_Detail.LandIsoCode = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out _value))
                        Kreditor_Detail.TELEFON1 = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out _value))
                        Kreditor_Detail.EMAIL = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out _value))
                        Kreditor_Detail.USTID = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });


                    string verdichtung = string.Empty;

                    // Looked up by the vendor's AltKonto in the same map the customers use.
                    if (Dict_Verdichtung.ContainsKey(Kreditor_Detail.AltKonto))
                        verdichtung = Dict_Verdichtung[Kreditor_Detail.AltKonto];

                    Kreditor_Detail.VERDICHTKONTO = verdichtung;

                    if (!string.IsNullOrEmpty(Kreditor_Detail.VERDICHTKONTO))
                    {
                        Kreditor_Detail.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(Kreditor_Detail.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        Kreditor_Detail.VerdichtungskontoErweitern(Convert.ToInt64(Kreditor_Detail.VERDICHTKONTO), faktoren);
                    }


                    Kreditor_Detail.TypKonto = "K";
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(Kreditor_Detail);

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out _value))
                    {
                        Kreditor_Saldo_Detail.AltKonto = Kreditor_Detail.AltKonto;
                        Kreditor_Saldo_Detail.KONTO = Kreditor_Detail.KONTO;
                        Kreditor_Saldo_Detail.BEZEICHNUNG = Kreditor_Detail.KURZBEZ;

                        // Multiplying by -1 flips the sign before the split: a file value of -120
                        // becomes JvkzSoll 120 and EndSaldo 120.
                        Kreditor_Saldo_Detail.JahrBewegung =
                            Math.Round(Convert.ToDouble(fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { })) * -1, 2);

                        if (Kreditor_Saldo_Detail.JahrBewegung < 0) { Kreditor_Saldo_Detail.JvkZHaben = Kreditor_Saldo_Detail.JahrBewegung * -1; }
                        else { Kreditor_Saldo_Detail.JvkzSoll = Kreditor_Saldo_Detail.JahrBewegung; }

                        Kreditor_Saldo_Detail.SaldoLetzterMonat(Convert.ToDouble(Kreditor_Saldo_Detail.JvkzSoll), Convert.ToDouble(Kreditor_Saldo_Detail.JvkZHaben), faktoren);

                        Kreditor_Saldo_Detail.EndSaldo = Kreditor_Saldo_Detail.JvkzSoll - Kreditor_Saldo_Detail.JvkZHaben;

                        // Merging into Dict_Abgleich_Saldenliste and the vendor balance list
                        // follows the same rule as for customers.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(Kreditor_Saldo_Detail.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(Kreditor_Saldo_Detail);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(Kreditor_Saldo_Detail.KONTO, Kreditor_Saldo_Detail.EndSaldo);
                        }
                        else
                        {
                            double sum = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[Kreditor_Saldo_Detail.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[Kreditor_Saldo_Detail.KONTO] = sum + Kreditor_Saldo_Detail.EndSaldo;

                            Saldo _tmp_Detail = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == Kreditor_Saldo_Detail.KONTO);
                            if (_tmp_Detail != null)
                            {
                                _tmp_Detail.EbSoll += Kreditor_Saldo_Detail.EbSoll;
                                _tmp_Detail.EbHaben += Kreditor_Saldo_Detail.EbHaben;
                                _tmp_Detail.EbSaldo += Kreditor_Saldo_Detail.EbSaldo;
                                _tmp_Detail.JvkzSoll += Kreditor_Saldo_Detail.JvkzSoll;
                                _tmp_Detail.JvkZHaben += Kreditor_Saldo_Detail.JvkZHaben;
                                _tmp_Detail.EndSaldo += Kreditor_Saldo_Detail.EndSaldo;
                                _tmp_Detail.Soll01 += Kreditor_Saldo_Detail.Soll01;
                                _tmp_Detail.Soll02 += Kreditor_Saldo_Detail.Soll02;
                                _tmp_Detail.Soll03 += Kreditor_Saldo_Detail.Soll03;
                                _tmp_Detail.Soll04 += Kreditor_Saldo_Detail.Soll04;
                                _tmp_Detail.Soll05 += Kreditor_Saldo_Detail.Soll05;
                                _tmp_Detail.Soll06 += Kreditor_Saldo_Detail.Soll06;
                                _tmp_Detail.Soll07 += Kreditor_Saldo_Detail.Soll07;
                                _tmp_Detail.Soll08 += Kreditor_Saldo_Detail.Soll08;
                                _tmp_Detail.Soll09 += Kreditor_Saldo_Detail.Soll09;
                                _tmp_Detail.Soll10 += Kreditor_Saldo_Detail.Soll10;
                                _tmp_Detail.Soll11 += Kreditor_Saldo_Detail.Soll11;
                                _tmp_Detail.Soll12 += Kreditor_Saldo_Detail.Soll12;
                                _tmp_Detail.Soll13 += Kreditor_Saldo_Detail.Soll13;
                                _tmp_Detail.Soll14 += Kreditor_Saldo_Detail.Soll14;
                                _tmp_Detail.Haben01 += Kreditor_Saldo_Detail.Haben01;
                                _tmp_Detail.Haben02 += Kreditor_Saldo_Detail.Haben02;
                                _tmp_Detail.Haben03 += Kreditor_Saldo_Detail.Haben03;
                                _tmp_Detail.Haben04 += Kreditor_Saldo_Detail.Haben04;
                                _tmp_Detail.Haben05 += Kreditor_Saldo_Detail.Haben05;
                                _tmp_Detail.Haben06 += Kreditor_Saldo_Detail.Haben06;
                                _tmp_Detail.Haben07 += Kreditor_Saldo_Detail.Haben07;
                                _tmp_Detail.Haben08 += Kreditor_Saldo_Detail.Haben08;
                                _tmp_Detail.Haben09 += Kreditor_Saldo_Detail.Haben09;
                                _tmp_Detail.Haben10 += Kreditor_Saldo_Detail.Haben10;
                                _tmp_Detail.Haben11 += Kreditor_Saldo_Detail.Haben11;
                                _tmp_Detail.Haben12 += Kreditor_Saldo_Detail.Haben12;
                                _tmp_Detail.Haben13 += Kreditor_Saldo_Detail.Haben13;
                                _tmp_Detail.Haben14 += Kreditor_Saldo_Detail.Haben14;
                            }
                        }
                    }

                }
                catch (Exception ex)
                {
                    // OK skips the row; anything else returns without sorting.
                    if (Kreditor_Detail.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }



            }
            parsedData.Clear();

            // The same sorting as for customers: the balance sort may throw to the caller, and a
            // master sort failure is swallowed.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();

            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Personenkonto>();
            }
            catch (Exception)
            { }
        }
        #endregion

        #region Sachkontenstamm
        /// <summary>
        /// Reads gl_account.txt, skipping total and heading rows, and converts each account number;
        /// a converted number containing '.' is split into main account and Unterkonto. Balances
        /// come from the "Bewegung" column unless SkipKonto_Check blocks the account. Master rows
        /// are collected first and deduplicated by KONTO at the end, keeping the first. Balances
        /// merge through Dict_Abgleich_Saldenliste like those of person accounts.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Sachkonto> thread_sachkonto = new List<Sachkonto>();
            List<string[]> parsedData = Faktoren.PrepareData(path, new string[] { ";" }, encoding);

            int i = 0;

            foreach (string[] fields in parsedData)
            {
                i += 1;

                Sachkonto sachkonto_Detail = new Sachkonto();
                Unterkonto unterkonto_Detail = new Unterkonto();
                Saldo saldo_Detail = new Saldo();

                try
                {
                    // A row with a single field throws here and goes to the error prompt. Column 1
                    // containing "summe", or column 2 containing "summe", "ueberschrift",
                    // "bis-summe" or "von-summe", marks a row to skip.
                    if (fields[1].Replace("\"", "").ToLower().Contains("summe"))
                        continue;

                    if (fields.Length > 2)
                    {
                        if (fields[2].Replace("\"", "").ToLower().Contains("summe"))
                        {
                            continue;
                        }
                        else
                        {
                            if (fields[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                            {
                                continue;
                            }
                            else
                            {
                                if (fields[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                                {
                                    continue;
                                }
                                else
                                {
                                    if (fields[2].Replace("\"", "").ToLower().Contains("von-summe"))
                                    {
                                        continue;
                                    }
                                }
                            }
                        }
                    }

                    // Column 3 is tested for "überschrift" spelled with the umlaut.
                    if (fields.Length > 3)
                    {
                        if (fields[3].Replace("\"", "").ToLower().Contains("überschrift"))
                        {
                            continue;
                        }
                    }

                    sachkonto_Detail.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto_Detail.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // The column "Nr" is used, or "Nr." when no "Nr" exists; without either every
                    // row is skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int _value) || thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out _value))
                    {
                        sachkonto_Detail.AltKonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                        // Numeric text goes through double, dropping leading zeros: "0480" becomes
                        // "480".
                        if (double.TryParse(sachkonto_Detail.AltKonto, out double ergebnis))
                        {
                            sachkonto_Detail.AltKonto = ergebnis.ToString();
                        }

                        sachkonto_Detail.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto_Detail.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric conversion result is marked Abgelehnt and listed only
                        // without an active chart change; with one active the row is simply
                        // dropped.
                        if (!double.TryParse(sachkonto_Detail.KONTO, out double _erg))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto_Detail.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto_Detail);
                                continue;
                            }
                            else
                            {
                                if (faktoren.KrWechselAktiv)
                                    continue;
                            }
                        }

                        // A conversion result of "0" drops the row without notice.
                        if (sachkonto_Detail.KONTO == "0")
                            continue;
                    }
                    else
                        continue;

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out _value))
                    {
                        sachkonto_Detail.KURZBEZ = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        sachkonto_Detail.BEZEICHNUNG = fields[Convert.ToInt32(_value)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                    }
                    // A converted number with a '.' means main account plus sub-account. "1200.01"
                    // keeps "1200" as KONTO and passes "01", the client number, the fiscal year
                    // start, the name and the main account to UnterkontoSachkontoErmitteln; the
                    // main record then loses its names. Convert.ToInt64 of a non-numeric client
                    // number throws into the prompt.
                    string[] _unterkonto = sachkonto_Detail.KONTO.Split('.');

                    if (_unterkonto.Length > 1)
                    {
                        sachkonto_Detail.KONTO = _unterkonto[0];

                        unterkonto_Detail.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _unterkonto[1], sachkonto_Detail.BEZEICHNUNG, _unterkonto[0]);

                        sachkonto_Detail.KURZBEZ = "";
                        sachkonto_Detail.BEZEICHNUNG = "";
                    }

                    // Sachkonto_Nummern_Erweitern runs only for a numeric KONTO. A non-numeric one
                    // is listed as rejected only without a chart change, and is skipped either
                    // way.
                    if (double.TryParse(sachkonto_Detail.KONTO, out double _result))
                    {
                        sachkonto_Detail.Sachkonto_Nummern_Erweitern(sachkonto_Detail, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto_Detail.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto_Detail);
                        }
                        continue;
                    }


                    // KONTO is compared after Sachkonto_Nummern_Erweitern has run; the value
                    // "9007" alone gets KONTENART "0" and SATZART "KA".
                    if (sachkonto_Detail.KONTO == "9007")
                    {
                        sachkonto_Detail.KONTENART = "0";
                        sachkonto_Detail.SATZART = "KA";
                    }

                    // Added before the balance part, so a blocked account or a failing balance
                    // still keeps the master record.
                    thread_sachkonto.Add(sachkonto_Detail);

                    // The Unterkonto goes to ListeStammUnterkonten only when its SATZARTUKTO is
                    // "UK"; UnterkontoSachkontoErmitteln is called only for numbers containing
                    // '.'.
                    if (unterkonto_Detail.SATZARTUKTO == "UK")
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto_Detail);

                    #region Bereitstellung der Liste Salden
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out _value))
                    {
                        saldo_Detail.AltKonto = sachkonto_Detail.AltKonto;


                        // SkipKonto_Check receives the original number, passed through Int64 when
                        // numeric. A blocked account keeps the master record collected above but
                        // adds no balance.
                        bool blockit = false;


                        if (double.TryParse(saldo_Detail.AltKonto, out double erg))
                        {
                            blockit = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo_Detail.AltKonto).ToString());
                        }
                        else
                        {
                            blockit = kontenrahmen_Alt.SkipKonto_Check(saldo_Detail.AltKonto);
                        }

                        if (blockit)
                        {
                            continue;
                        }

                        saldo_Detail.KONTO = sachkonto_Detail.KONTO;
                        saldo_Detail.BEZEICHNUNG = sachkonto_Detail.KURZBEZ;
                        // Bewegung is read in the current culture, rounded to two places and split
                        // by sign: 1234.567 gives JvkzSoll 1234.57, and -80 gives JvkZHaben 80.
                        saldo_Detail.JahrBewegung = Math.Round(Convert.ToDouble((fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }))), 2);
                        if (saldo_Detail.JahrBewegung < 0) { saldo_Detail.JvkZHaben = saldo_Detail.JahrBewegung * -1; }
                        else { saldo_Detail.JvkzSoll = saldo_Detail.JahrBewegung; }

                        saldo_Detail.SaldoLetzterMonat(Convert.ToDouble(saldo_Detail.JvkzSoll), Convert.ToDouble(saldo_Detail.JvkZHaben), faktoren);
                        saldo_Detail.EndSaldo = saldo_Detail.JvkzSoll - saldo_Detail.JvkZHaben;

                        // The same merge rule as for person accounts. A sub-account row carries
                        // its main account's KONTO, so its balance is added to the main account's
                        // entry.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo_Detail.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo_Detail);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo_Detail.KONTO, saldo_Detail.EndSaldo);
                        }
                        else
                        {
                            double sum = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo_Detail.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo_Detail.KONTO] = sum + saldo_Detail.EndSaldo;

                            Saldo _tmp_Detail = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo_Detail.KONTO);
                            if (_tmp_Detail != null)
                            {
                                _tmp_Detail.EbSoll += saldo_Detail.EbSoll;
                                _tmp_Detail.EbHaben += saldo_Detail.EbHaben;
                                _tmp_Detail.EbSaldo += saldo_Detail.EbSaldo;
                                _tmp_Detail.JvkzSoll += saldo_Detail.JvkzSoll;
                                _tmp_Detail.JvkZHaben += saldo_Detail.JvkZHaben;
                                _tmp_Detail.EndSaldo += saldo_Detail.EndSaldo;
                                _tmp_Detail.Soll01 += saldo_Detail.Soll01;
                                _tmp_Detail.Soll02 += saldo_Detail.Soll02;
                                _tmp_Detail.Soll03 += saldo_Detail.Soll03;
                                _tmp_Detail.Soll04 += saldo_Detail.Soll04;
                                _tmp_Detail.Soll05 += saldo_Detail.Soll05;
                                _tmp_Detail.Soll06 += saldo_Detail.Soll06;
                                _tmp_Detail.Soll07 += saldo_Detail.Soll07;
                                _tmp_Detail.Soll08 += saldo_Detail.Soll08;
                                _tmp_Detail.Soll09 += saldo_Detail.Soll09;
                                _tmp_Detail.Soll10 += saldo_Detail.Soll10;
                                _tmp_Detail.Soll11 += saldo_Detail.Soll11;
                                _tmp_Detail.Soll12 += saldo_Detail.Soll12;
                                _tmp_Detail.Soll13 += saldo_Detail.Soll13;
                                _tmp_Detail.Soll14 += saldo_Detail.Soll14;
                                _tmp_Detail.Haben01 += saldo_Detail.Haben01;
                                _tmp_Detail.Haben02 += saldo_Detail.Haben02;
                                _tmp_Detail.Haben03 += saldo_Detail.Haben03;
                                _tmp_Detail.Haben04 += saldo_Detail.Haben04;
                                _tmp_Detail.Haben05 += saldo_Detail.Haben05;
                                _tmp_Detail.Haben06 += saldo_Detail.Haben06;
                                _tmp_Detail.Haben07 += saldo_Detail.Haben07;
                                _tmp_Detail.Haben08 += saldo_Detail.Haben08;
                                _tmp_Detail.Haben09 += saldo_Detail.Haben09;
                                _tmp_Detail.Haben10 += saldo_Detail.Haben10;
                                _tmp_Detail.Haben11 += saldo_Detail.Haben11;
                                _tmp_Detail.Haben12 += saldo_Detail.Haben12;
                                _tmp_Detail.Haben13 += saldo_Detail.Haben13;
                                _tmp_Detail.Haben14 += saldo_Detail.Haben14;
                            }
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    // OK skips the row. Any other answer returns before deduplication, so no
                    // ledger account of this file reaches ListeStammSachkonten.
                    if (sachkonto_Detail.ErrorResult(ex, i).ToString() == "OK")
                        continue;
                    else
                        return;
                }
            }

            // GroupBy keeps first-appearance order and First takes the earliest row, so when two
            // rows convert to the same KONTO, the one earlier in the file is kept.
            foreach (var item in (from k in thread_sachkonto
                                  group k by k.KONTO into g
                                  select g))
            {
                thirdPartyProvidersImport.ListeStammSachkonten.Add(item.First<Sachkonto>());
            }

            thread_sachkonto.Clear();
            parsedData.Clear();

            // These sorts have no guard: a KONTO or UKTO_KONTONR that Convert.ToInt64 rejects
            // throws to DatenEinlesen's caller. Sub-accounts are ordered by main account, then by
            // sub-account number.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Sachkonto>();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList<Unterkonto>();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList<Saldo>();
        }
        #endregion

        #region Buchungen aus gl_entry.txt BSL4
        /// <summary>
        /// The second journal pass, which produces the single bookings. For each row it drops
        /// postings whose Gegenkontoart is "anlage", normalises booking and document dates,
        /// resolves KONTO and GEGENKONTO through Ermitteln_Konto and Ermitteln_Gegenkonto, reads
        /// amounts in de-DE and sets BUCHUNGSSL. A blocked ledger account is replaced by the person
        /// account from Herkunftsnr when the row has one. The collected list goes to
        /// Buchungen_Einzeln_BSL4 only when the whole file is read without a cancel.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren,
            TelroVo.Toolbox.Common.Parameter.Kontenrahmen kontenrahmen_Alt,
            ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<Buchung> list = new List<Buchung>();
            CultureInfo provider = CultureInfo.CreateSpecificCulture("de-DE");
            StringReader tmpStringReader;

            int i = 0;

            using (StreamReader _sr = new StreamReader(path, encoding))
            {
                string _line = _sr.ReadLine();

                // As in the pre-pass, the first blank line ends reading, and each skip path reads
                // the next line before continuing.
                while (!string.IsNullOrEmpty(_line))
                {
                    i += 1;

                    Buchung curBu = new Buchung();
                    Unterkonto curUk = new Unterkonto();
                    string[] fields;
                    string _OP_Konto = string.Empty;

                    #region Text_mit_oder_ohne_Chuncacters_einlesen_und_Datenrecord_übernehmen
                    // The same two-attempt parsing as in Verdichtungen1; a failure of the second
                    // attempt is not caught and ends the pass.
                    try
                    {
                        tmpStringReader = new StringReader(_line);
                        using (TextFieldParser FieldParser = new TextFieldParser(tmpStringReader))
                        {
                            FieldParser.Delimiters = new string[] { ";" };
                            FieldParser.TextFieldType = FieldType.Delimited;
                            FieldParser.HasFieldsEnclosedInQuotes = true;
                            fields = FieldParser.ReadFields();
                        }
                        tmpStringReader.Dispose();
                        tmpStringReader = null;
                    }
                    catch (Exception)
                    {
                        tmpStringReader = new StringReader(_line);
                        using (TextFieldParser FieldParser = new TextFieldParser(tmpStringReader))
                        {
                            FieldParser.Delimiters = new string[] { ";" };
                            FieldParser.TextFieldType = FieldType.Delimited;
                            FieldParser.HasFieldsEnclosedInQuotes = false;
                            fields = FieldParser.ReadFields();
                        }
                        tmpStringReader.Dispose();
                        tmpStringReader = null;
                    }

                    #endregion
                    try
                    {
                        curBu.MANDANT = faktoren.Mandant_Nummer_Neu;

                        // BU_FREIESFELD13 keeps the counter-account type. Besides filtering out
                        // "anlage" rows here, it later decides which prefix the counter account
                        // gets.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out int _value))
                        {
                            curBu.BU_FREIESFELD13 = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                            if (curBu.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                _line = _sr.ReadLine();
                                continue;
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out _value))
                        {
                            curBu.BUCHUNGSDATUMTAG = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                            // BuchungsDatumTag_Pruefung sees the raw text before reformatting. A
                            // date that parses in the current culture is rebuilt in the form
                            // d.MM.yyyy, and WjMonat, calendar month and calendar year are derived
                            // from that text. An unparsable date skips the row; without a
                            // Buchungsdatum column the row continues with no date.
                            curBu.BuchungsDatumTag_Pruefung(curBu.BUCHUNGSDATUMTAG, faktoren);

                            if (DateTime.TryParse(curBu.BUCHUNGSDATUMTAG, out DateTime _wert))
                            {
                                string tag = Convert.ToDateTime(curBu.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                string monat = Convert.ToDateTime(curBu.BUCHUNGSDATUMTAG).Month.ToString() + ".";

                                if (monat.Length == 2)
                                { monat = "0" + monat; }

                                string jahr = Convert.ToDateTime(curBu.BUCHUNGSDATUMTAG).Year.ToString();

                                curBu.BUCHUNGSDATUMTAG = tag + monat + jahr;
                                curBu.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, curBu.BUCHUNGSDATUMTAG);
                                curBu.KaldenderJahrMonat = DateTime.Parse(curBu.BUCHUNGSDATUMTAG).Month.ToString();
                                curBu.KaldenderJahrJahr = DateTime.Parse(curBu.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                _line = _sr.ReadLine();
                                continue;
                            }
                        }

                        // Herkunftskz holds the origin type. Only for "debitor" or "kreditor" does
                        // Herkunftsnr become _OP_Konto, prefixed like the person accounts but kept
                        // as text without numeric normalisation.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out _value))
                        {
                            curBu.Herkunftskz = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }


                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out _value))
                        {
                            if (curBu.Herkunftskz.ToLower().Equals("debitor") ||
                                curBu.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                _OP_Konto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (curBu.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        _OP_Konto = faktoren.Praefix_Debitor + _OP_Konto;
                                    }
                                    else
                                    {
                                        _OP_Konto = faktoren.Praefix_Kreditor + _OP_Konto;
                                    }
                                }
                            }
                        }

                        // The transaction number is extended with the booking date just before the
                        // row is stored.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out _value))
                        { curBu.SortNumber = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }); }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out _value))
                        { curBu.BU_FREIESFELD12 = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { }); }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out _value))
                        {
                            // An empty ledger account skips the row.
                            curBu.AltKonto = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                            if (string.IsNullOrEmpty(curBu.AltKonto))
                            {
                                _line = _sr.ReadLine();
                                continue;
                            }

                            if (double.TryParse(curBu.AltKonto, out double ergebnis))
                            {
                                curBu.AltKonto = ergebnis.ToString();
                            }

                            // A ledger account blocked by SkipKonto_Check is replaced by the
                            // person account from Herkunftsnr; without one the row is dropped.
                            // Example: a blocked ledger account on a row with Herkunftsart
                            // "Debitor", Herkunftsnr "4711" and prefix 1 is booked on AltKonto
                            // "14711".
                            bool blockit = false;


                            if (double.TryParse(curBu.AltKonto, out double erg))
                            {
                                blockit = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(curBu.AltKonto).ToString());
                            }
                            else
                            {
                                blockit = kontenrahmen_Alt.SkipKonto_Check(curBu.AltKonto);
                            }

                            if (blockit)
                            {
                                if (string.IsNullOrEmpty(_OP_Konto))
                                {
                                    _line = _sr.ReadLine();
                                    continue;
                                }
                                curBu.AltKonto = _OP_Konto;
                            }

                            // Ermitteln_Konto derives KONTO from AltKonto using faktoren, the old
                            // chart and curUk. A rejected account sends the row to the booking
                            // notice list and skips it.
                            curBu.KONTO = curBu.Ermitteln_Konto(faktoren, kontenrahmen_Alt, curUk).ToString();

                            if (curBu.Abgelehnt)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(curBu);
                                _line = _sr.ReadLine();
                                continue;
                            }
                        }
                        else
                        {
                            // Without a Sachkontonr column every row is skipped.
                            _line = _sr.ReadLine();
                            continue;
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out _value))
                        {


                            // The document date is parsed in the current culture and rewritten as
                            // dd.MM.yyyy, with both day and month padded, then checked by
                            // BelegdatumsPruefung_ohne_BuchungsdatumTag. An unparsable value drops
                            // the row.
                            curBu.BELEGDATUM = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                            if (DateTime.TryParse(curBu.BELEGDATUM, out DateTime _wert))
                            {
                                string tag = Convert.ToDateTime(curBu.BELEGDATUM).Day.ToString() + ".";
                                if (tag.Length == 2)
                                {
                                    tag = "0" + tag;
                                }

                                string monat = Convert.ToDateTime(curBu.BELEGDATUM).Month.ToString() + ".";
                                if (monat.Length == 2)
                                {
                                    monat = "0" + monat;
                                }

                                string jahr = Convert.ToDateTime(curBu.BELEGDATUM).Year.ToString();

                                curBu.BELEGDATUM = tag + monat + jahr;
                                curBu.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(curBu.BELEGDATUM), faktoren);
                            }
                            else
                            {
                                _line = _sr.ReadLine();
                                continue;
                            }

                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out _value))
                        {
                            // A ';' inside the document number becomes '-', as in the other text
                            // fields.
                            curBu.BELEGNR = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(new char[] { });
                        }


                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out _value))
                        {
                            curBu.BELEGNR2 = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                        }
                        curBu.BELEGNR2 = curBu.SortNumber;

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out _value))
                        {
                            curBu.BUCHUNGSTEXT = fields[_value].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out _value))
                        {
                            // "DIVERSE" is replaced by "0" wherever it occurs, and an empty value
                            // also becomes "0". The prefix depends on the counter-account type
                            // kept in BU_FREIESFELD13, not on the origin type, and is put in front
                            // before the numeric pass: "Kreditor" with "815" and prefix 7 gives
                            // "7815".
                            curBu.AltGegenkonto = fields[_value].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);

                            if (string.IsNullOrEmpty(curBu.AltGegenkonto))
                            {
                                curBu.AltGegenkonto = "0";
                            }

                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (curBu.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    curBu.AltGegenkonto = faktoren.Praefix_Debitor + curBu.AltGegenkonto;
                                }
                                else if (curBu.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    curBu.AltGegenkonto = faktoren.Praefix_Kreditor + curBu.AltGegenkonto;
                                }
                            }

                            if (double.TryParse(curBu.AltGegenkonto, out double ergebnis))
                            {
                                curBu.AltGegenkonto = ergebnis.ToString();
                            }

                            // A rejected counter account is copied into AltKonto and KONTO before
                            // the row goes to the notice list, so the list shows the counter
                            // account that failed.
                            curBu.GEGENKONTO = curBu.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, curUk).ToString();

                            if (curBu.Abgelehnt)
                            {
                                curBu.AltKonto = curBu.AltGegenkonto;
                                curBu.KONTO = curBu.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(curBu);
                                _line = _sr.ReadLine();
                                continue;
                            }
                        }

                        // A counter account resolved to "1" is replaced by "1500".
                        if (curBu.GEGENKONTO.Equals("1"))
                        {
                            curBu.GEGENKONTO = "1500";
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out _value))
                        {
                            curBu.BU_FREIESFELD11 = fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null);
                        }

                        // Debit and credit amounts are read in de-DE ("1.234,56" is 1234.56).
                        // BETRAG comes from a Betrag column when there is one. Otherwise it is
                        // debit minus credit, rounded to two places: debit 100 and credit 0 give
                        // 100, while debit 0 and credit 250,5 give -250.5.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out _value))
                        {
                            curBu.BetragSoll = Convert.ToDouble(fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null), provider);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out _value))
                        {
                            curBu.BetragHaben = Convert.ToDouble(fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null), provider);
                        }

                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out _value))
                        {
                            curBu.BETRAG = Convert.ToDouble(fields[_value].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(null), provider);
                        }
                        else
                        {
                            curBu.BETRAG = Math.Round(curBu.BetragSoll - curBu.BetragHaben, 2);
                        }

                        // A booking that touches Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb or
                        // Neu_Skr_Sv_Kred on either side gets BUCHUNGSSL "7" and copies BETRAG
                        // into BetragSaldovortrag; every other booking gets "4". A non-numeric
                        // KONTO or GEGENKONTO throws here and goes to the prompt.
                        if (Convert.ToInt64(curBu.KONTO) == faktoren.Neu_Skr_Sv_Sach
                            || Convert.ToInt64(curBu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            curBu.BUCHUNGSSL = "7";
                            curBu.BetragSaldovortrag = curBu.BETRAG;
                        }
                        else if (Convert.ToInt64(curBu.KONTO) == faktoren.Neu_Skr_Sv_Deb
                            || Convert.ToInt64(curBu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            curBu.BUCHUNGSSL = "7";
                            curBu.BetragSaldovortrag = curBu.BETRAG;
                        }
                        else if (Convert.ToInt64(curBu.KONTO) == faktoren.Neu_Skr_Sv_Kred
                            || Convert.ToInt64(curBu.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            curBu.BUCHUNGSSL = "7";
                            curBu.BetragSaldovortrag = curBu.BETRAG;
                        }
                        else
                        {
                            curBu.BUCHUNGSSL = "4";
                        }

                        // The stored key joins the transaction number and the formatted booking
                        // date with '_', so rows that share a transaction number but differ in
                        // booking date get different keys.
                        curBu.SortNumber = curBu.SortNumber + "_" + curBu.BUCHUNGSDATUMTAG;
                        list.Add(curBu);

                    }
                    catch (Exception ex)
                    {
                        // OK skips the row. Any other answer returns at once, and
                        // Buchungen_Einzeln_BSL4 is never called, so none of the rows collected so
                        // far are handed on.
                        if (curBu.ErrorResult(ex, i).ToString() == "OK")
                        {
                            _line = _sr.ReadLine();
                            continue;
                        }
                        else
                            return;
                    }

                    _line = _sr.ReadLine();
                }
            }
            // Hands over all collected rows together with faktoren.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(list, faktoren);
        }
        #endregion
    }
    #endregion
}
