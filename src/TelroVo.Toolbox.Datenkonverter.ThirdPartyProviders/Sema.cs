/*
 * Reads an accounting export made of konten.csv, kontierungen.csv, susa.csv and an index.xml that
 * describes their columns, and turns it into client data, account master data, bookings and
 * balance lists for the converter. CanConvert checks that the four file names are present.
 * MandantenstammAusWirtschaftsjahr reads the client name, place and fiscal year from index.xml and
 * key account numbers from konten.csv. DatenEinlesen first maps column names to positions from
 * index.xml, then runs Kontenplan, Verrechnungskonto and Saldenliste in that order, all writing
 * into the passed ThirdPartyProvidersImport. Kontenplan fills the instance dictionary
 * Dict_Beschriftungen with labels that Saldenliste reads later, so balances only get labels when
 * the chart of accounts was imported first on the same instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using System.Globalization;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Most properties below are constant answers that the converter reads to decide which options
    /// and checkboxes to offer for this source. Only encoding, Automatically,
    /// cbx_Aufbereitung_Enabled and Buchungskreisverwaltung have setters. An instance keeps
    /// Dict_Beschriftungen between calls.
    /// </summary>
    public class Sema : IThirdPartyProvider
    {
        /// <summary>
        /// Code page 1252 by default. It is used to read konten.csv in
        /// MandantenstammAusWirtschaftsjahr and is passed to Faktoren.PrepareData for all three CSV
        /// imports, so changing it changes how every text field is decoded.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// Maps a converted account number (KONTO) to its short label. Kontenplan adds entries and
        /// keeps the first label seen for a number. Saldenliste reads them to fill BEZEICHNUNG.
        /// Entries stay in the field across calls on the same instance.
        /// </summary>
        Dictionary<string, string> Dict_Beschriftungen = new Dictionary<string, string>();

        #region Properties

        /// <summary>
        /// This is a fixed processing mode. It matches Verrechnungskonto, which books each normal
        /// entry against faktoren.Neu_Skr_VerrechnungsKonto as GEGENKONTO.
        /// </summary>
        public string Aufbereitungsart { get { return "Verrechnungskonto"; } }
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }
        /// <summary>
        /// Fixed capability flags: controlling handling is on and tax key handling is off.
        /// </summary>
        public bool Controlling_Verwaltung { get { return true; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        /// <summary>
        /// Each checkbox is described by an Enabled/Checked pair. Asset accounting is off and
        /// locked, while bookings, debtors, financial accounting, creditors, general ledger
        /// accounts and balance lists start checked and can be changed.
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
        /// <summary>
        /// Client data is checked and locked, so it can't be unselected. Open item lists are
        /// unchecked and locked.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        public bool chk_SaldenListen_Enabled { get { return true; } }
        public bool chk_SaldenListen_Checked { get { return true; } }
        /// <summary>
        /// Document processing is off, while free fields and skipping of standard accounts are on.
        /// </summary>
        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }
        public bool skipKonten_Standard { get { return true; } }
        /// <summary>
        /// The prefix feature is switched off, so its checkboxes are unchecked and locked and both
        /// prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Without an override, ToString yields the full type name, and callers take the part after
        /// the last dot. Example: "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.Sema" gives
        /// "Sema".
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        #endregion

        /// <summary>
        /// Überprüft die Fibu-Daten ob alle benötigten Dateien im Ordner vorhanden sind, nachdem alle unnötige Dateien von der Fibu selbst entfernt wurden.
        /// </summary>
        /// <param name="FremdanbieterInfos">Liste mit den vollständigen Pfaden aller Dateien, die in datenkonvert.exe reingezogen wurden.</param>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // File names are compared in lower case against these exact names. For example,
            // "Konten.CSV" in any folder counts, while "konten_alt.csv" does not.
            string Kontierungen = "kontierungen.csv";
            string Konten = "konten.csv";
            string Susa = "susa.csv";
            string index_XML = "index.xml";

            // An empty list leaves every flag false, so the method returns false. A file listed
            // twice just sets its flag again.
            bool Kontierungen_vorhanden = false;
            bool Konten_vorhanden = false;
            bool Susa_vorhanden = false;
            bool index_XML_vorhanden = false;

            foreach (string file_name in FremdanbieterInfos)
            {
                // FileInfo.Name takes the last path segment: "C:\Export\Susa.csv" gives
                // "Susa.csv", which becomes "susa.csv" after ToLower.
                FileInfo fi = new FileInfo(file_name);

                if (fi.Name.ToLower().Equals(Kontierungen))
                    Kontierungen_vorhanden = true;

                if (fi.Name.ToLower().Equals(Konten))
                    Konten_vorhanden = true;

                if (fi.Name.ToLower().Equals(Susa))
                    Susa_vorhanden = true;

                if (fi.Name.ToLower().Equals(index_XML))
                    index_XML_vorhanden = true;
            }

            // All four files must be present. Their folders are not compared, so they may come
            // from different folders.
            if (Kontierungen_vorhanden && Susa_vorhanden && Konten_vorhanden && index_XML_vorhanden)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns a new one-entry list on each call, and SetControls compares against it.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> lst = new List<string>() { "Sema" };

            return lst;
        }

        public bool SetControls(string ProviderName)
        {
            bool bProviderFound = false;

            // The comparison is exact and case-sensitive: "Sema" matches and "sema" does not.
            foreach (string provider in EmbeddedProvider())
            {
                if (provider == ProviderName)
                {
                    bProviderFound = true;
                    break;
                }
            }
            return bProviderFound;
        }

        /// <summary>
        /// liest Mandantenstammdaten aus der Fremdfibu
        /// </summary>
        /// <param name="ProviderName">Provider</param>
        /// <param name="PathZeitraum">Pfad des Fibuordners</param>
        /// <param name="ErkennungArt">Welche Faktoren sind voreingestellt. Automatisch/Manuell</param>
        /// <returns>Liste mit den Mandantenstämme</returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Builds a single Mandantenstamm and returns it inside a list, and every return path
            // adds exactly that one object. In manual mode FremdanbieterCheckManuell decides
            // Result; in any other mode Result starts as true.
            Analyse myAnalyse = new Analyse();
            List<Mandantenstamm> lstMandantenstamm = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm myMandantenstamm = new Mandantenstamm();

            if (ErkennungArt == "manuell")
            {
                myAnalyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, myMandantenstamm);
            }
            else
            {
                myMandantenstamm.Result = true;
            }

            // A failed manual check returns an entry with an empty Mandantennummer only when
            // ErrorResult answers "OK". Any other answer skips all the reading below and goes
            // straight to the saved client data lookup at the end.
            if (myMandantenstamm.Result == false)
            {
                if (myAnalyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    myMandantenstamm.Mandantennummer = string.Empty;
                    lstMandantenstamm.Add(myMandantenstamm);
                    return lstMandantenstamm;
                }
            }
            else if (myMandantenstamm.Result == true)
            {
                List<string> lstQuelle = new List<string>();

                // Searches all subfolders, and the folder of the single kontierungen.csv becomes
                // the base for index.xml. Two or more hits end the method with Result false, after
                // the count is passed to Error_AnzahlJahre_Result. No hit makes lstQuelle[0]
                // throw, which the catch below reports, and _Pathzeitraum then stays empty.
                lstQuelle = Directory
                .EnumerateFiles(PathZeitraum, "kontierungen.csv".ToLower(), SearchOption.AllDirectories).ToList();

                if (lstQuelle.Count > 1)
                {
                    myMandantenstamm.Error_AnzahlJahre_Result(lstQuelle.Count, NameDerKlasse.Split('.').Last()).ToString();
                    lstQuelle.Clear();
                    myMandantenstamm.Mandantennummer = string.Empty;
                    myMandantenstamm.Result = false;
                    lstMandantenstamm.Add(myMandantenstamm);
                    return lstMandantenstamm;
                }

                string _Pathzeitraum = string.Empty;
                try
                {
                    // Calling DirectoryInfo on the file path and then taking Parent gives the
                    // containing folder: "D:\Export\kontierungen.csv" yields "D:\Export". Only
                    // that folder is searched for index.xml, not its subfolders.
                    DirectoryInfo subfolder = new DirectoryInfo(lstQuelle[0].ToString());

                    subfolder = subfolder.Parent;

                    if (subfolder.Exists)
                    {
                        _Pathzeitraum = subfolder.FullName;
                    }

                    foreach (var file in Directory.EnumerateFiles(_Pathzeitraum, "index.xml", SearchOption.TopDirectoryOnly))
                    {
                        fi = new FileInfo(file);

                        List<string> lst_WertErmitteln = new List<string>();

                        // Setting XmlResolver to null stops external DTDs and entities from being
                        // fetched while the file loads.
                        XmlDocument xmlDocument = new XmlDocument { XmlResolver = null };
                        xmlDocument.Load(fi.FullName);

                        // Every "/" is removed from each DataSupplier's InnerXml, which turns
                        // closing tags such as "</Name>" into "<Name>". Slashes inside the values
                        // are removed as well.
                        XmlNodeList xmlnode_List = xmlDocument.DocumentElement.GetElementsByTagName("DataSupplier");

                        for (int i = 0; i < xmlnode_List.Count; i++)
                        {
                            lst_WertErmitteln.Add(xmlnode_List[i].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i < lst_WertErmitteln.Count; i++)
                        {

                            string[] delimiterValues = { "<Name>", "<Location>", "<Comment>" };
                            // Splitting on the tag texts puts the values at odd indexes. For
                            // example,
                            // "<Name>Muster<Name><Location>Bonn<Location><Comment>x<Comment>"
                            // splits into "", "Muster", "", "Bonn", "", "x", "". This needs Name,
                            // Location and Comment in that order; otherwise an index is missing
                            // and the outer catch shows the exception.
                            string[] result = lst_WertErmitteln[i].Split(delimiterValues, StringSplitOptions.None);

                            // InnerXml keeps "&" escaped as "&amp;", which is written as "und".
                            // Line breaks inside the name become spaces.
                            string DataSupplierName = result[1].Replace("&amp;", "und").Replace("\r", " ").Replace("\n", " ");
                            string DataSupplierLocation = result[3].ToString();
                            string DataSupplierComment = result[5].ToString();

                            // With several DataSupplier elements, each one overwrites these
                            // fields, so the last one wins.
                            myMandantenstamm.Name1 = DataSupplierName;
                            myMandantenstamm.Kurzbezeichnung = DataSupplierName;
                            myMandantenstamm.Ort = DataSupplierLocation;
                            myMandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            myMandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }


                // If the earlier lookup failed, _Pathzeitraum is empty and this is just
                // "index.xml", resolved against the current directory.
                string Path_XML_Index = Path.Combine(_Pathzeitraum, "index.xml").ToLower();

                if (File.Exists(Path_XML_Index))
                {
                    try
                    {
                        // Collects the URL texts of all tables, sorted with the default string
                        // comparer. This order decides which table's validity becomes the fiscal
                        // year. A load error here is swallowed and leaves the list empty, so no
                        // period is found.
                        List<string> lstURL = new List<string>();
                        fi = new FileInfo(Path_XML_Index);

                        myMandantenstamm.PathOriginalFibu = fi.DirectoryName;

                        XmlDocument datei = new XmlDocument { XmlResolver = null };

                        try
                        {
                            datei.Load(fi.FullName);

                            XmlNodeList getNodeValue = datei.DocumentElement.GetElementsByTagName("URL");

                            for (int A = 0; A <= getNodeValue.Count - 1; A++)
                            {
                                lstURL.Add(getNodeValue[A].InnerXml);
                            }

                            lstURL = lstURL.OrderBy(q => q).ToList();
                        }
                        catch (Exception ex)
                        {

                        }

                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> lstzeitraum = new List<Zeitraum>();

                        // The file is loaded again. A failure here is not caught locally, so it
                        // ends in the outer message box and leaves the fiscal year fields unset.
                        XmlDocument datei_konten = new XmlDocument { XmlResolver = null };
                        datei_konten.Load(fi.FullName);

                        // "//Media//Table" selects Table elements at any depth below any Media
                        // element.
                        XmlNodeList getNodeValue_konten = datei_konten.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            // For each URL in sorted order, every table with exactly that URL text
                            // is checked. The first child of its Validity element that has both
                            // From and To gives one Zeitraum; continue skips children missing
                            // either one, and break stops after the first hit. A table without a
                            // URL element throws, and the catch below ends the whole search.
                            for (int A = 0; A < lstURL.Count; A++)
                            {
                                foreach (XmlNode node in getNodeValue_konten)
                                {
                                    if (((node.SelectSingleNode("URL").InnerText) ?? "") == ((lstURL[A]) ?? ""))
                                    {
                                        XmlNode xn_Validity = node.SelectSingleNode("Validity");

                                        if (xn_Validity != null)
                                        {
                                            try
                                            {
                                                foreach (XmlNode validity_node in xn_Validity.ChildNodes)
                                                {
                                                    zeitraum = new Zeitraum();

                                                    zeitraum.Datei = lstURL[A];

                                                    try
                                                    {
                                                        zeitraum.Anfang = validity_node.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = validity_node.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        continue;
                                                    }

                                                    lstzeitraum.Add(zeitraum);
                                                    break;
                                                }
                                            }
                                            catch (Exception ex)
                                            {

                                            }

                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {

                        }

                        List<string> lststr_import = new List<string>();

                        // Only the first collected period is used, which comes from the table
                        // whose URL sorts first. For example, "konten.csv" sorts before
                        // "kontierungen.csv", which sorts before "susa.csv".
                        if (lstzeitraum.Count > 0)
                        {
                            foreach (Zeitraum zr in lstzeitraum)
                            {
                                lststr_import.Add(zr.Anfang + ";" + zr.Ende);
                                break;
                            }

                            string[] dateTimeParts = lststr_import[0].Split(';');
                            // With the de-DE culture, the "/" in these formats stands for the date
                            // separator ".", so "01.01.2023" matches "dd/MM/yyyy". Only the start
                            // date is tested, and the end date is assumed to have the same layout.
                            string[] formats = {
                "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss",
                "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt",
                "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm"
            };
                            if (DateTime.TryParseExact(dateTimeParts[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out DateTime ioResult))
                            {
                                // The fixed positions expect "dd.MM.yyyy": "01.07.2023" gives day
                                // "01", month "07" and year "2023", and Jahr takes the start year.
                                myMandantenstamm.WjBeginn = dateTimeParts[0].ToString();
                                myMandantenstamm.WjBeginnTag = dateTimeParts[0].ToString().Substring(0, 2);
                                myMandantenstamm.WjBeginnMonat = dateTimeParts[0].ToString().Substring(3, 2);
                                myMandantenstamm.WjBeginnJahr = dateTimeParts[0].ToString().Substring(6, 4);
                                myMandantenstamm.Jahr = myMandantenstamm.WjBeginnJahr;

                                myMandantenstamm.WjEnde = dateTimeParts[1].ToString();
                                myMandantenstamm.WjEndeTag = dateTimeParts[1].ToString().Substring(0, 2);
                                myMandantenstamm.WjEndeMonat = dateTimeParts[1].ToString().Substring(3, 2);
                                myMandantenstamm.WjEndeJahr = dateTimeParts[1].ToString().Substring(6, 4);
                            }
                            else
                            {
                                // Any other text is read as a compact "yyyyMMdd" date: "20230701"
                                // gives day "01", month "07", year "2023" and WjBeginn
                                // "01.07.2023". A string shorter than eight characters throws and
                                // lands in the catch below.
                                myMandantenstamm.WjBeginnTag = dateTimeParts[0].Substring(6, 2);
                                myMandantenstamm.WjBeginnMonat = dateTimeParts[0].Substring(4, 2);
                                myMandantenstamm.WjBeginnJahr = dateTimeParts[0].Substring(0, 4);
                                myMandantenstamm.Jahr = myMandantenstamm.WjBeginnJahr;
                                myMandantenstamm.WjBeginn = myMandantenstamm.WjBeginnTag + "." + myMandantenstamm.WjBeginnMonat + "." + myMandantenstamm.WjBeginnJahr;

                                myMandantenstamm.WjEndeTag = dateTimeParts[1].Substring(6, 2);
                                myMandantenstamm.WjEndeMonat = dateTimeParts[1].Substring(4, 2);
                                myMandantenstamm.WjEndeJahr = dateTimeParts[1].Substring(0, 4);
                                myMandantenstamm.WjEnde = myMandantenstamm.WjEndeTag + "." + myMandantenstamm.WjEndeMonat + "." + myMandantenstamm.WjEndeJahr;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }

                try
                {
                    // Uses the first konten.csv found anywhere under PathZeitraum. Without one,
                    // SkrParameter is not called, but the Result check below still runs.
                    List<string> lstKonten = Directory
                    .EnumerateFiles(PathZeitraum, "konten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    List<string> lstZeilen = new List<string>();

                    if (lstKonten.Count > 0)
                    {
                        // These columns are fixed here rather than taken from index.xml: the
                        // number is in field 0 and the label in field 2.
                        int Spalte_Bezeichnung = 2;
                        int Spalte_Kontonummer = 0;

                        // Liefert die Kontonummer des ersten Kontos, dessen Bezeichnung mit dem angegebenen Text beginnt
                        string KontoErmitteln(string Bezeichnung_Beginn)
                        {
                            // The local function captures lstZeilen, so it sees the lines assigned
                            // further down before its first call. It compares each label without
                            // quotes and in lower case, and the first matching line wins.
                            foreach (string zeile in lstZeilen)
                            {
                                string[] felder = zeile.Split(';');

                                if (felder.ElementAt(Spalte_Bezeichnung).Replace("\"", string.Empty).ToLower().StartsWith(Bezeichnung_Beginn))
                                {
                                    // Convert.ToInt64 drops leading zeros: "\"0001200\"" becomes
                                    // "1200". A non-numeric number or a row with fewer than three
                                    // fields throws here. The catch below then reports the error
                                    // and skips SkrParameter and the rest of this block.
                                    return Convert.ToString(Convert.ToInt64(felder.ElementAt(Spalte_Kontonummer).Replace("\"", string.Empty)));
                                }
                            }
                            // No matching label gives an empty string, which SkrParameter receives
                            // as it is.
                            return string.Empty;
                        }

                        lstZeilen = File.ReadAllLines(lstKonten[0], encoding).ToList();

                        // The prefixes are lower case to match the lowered labels. For example,
                        // "forderungen aus" matches "Forderungen aus Lieferungen", and the first
                        // such account in the file is taken.
                        string Bank = KontoErmitteln("bank");
                        string Forderungen = KontoErmitteln("forderungen aus");
                        string Geldtransit = KontoErmitteln("geldtransit");
                        string Kasse = KontoErmitteln("kasse");
                        string EDV = KontoErmitteln("edv");
                        string Saldovortrag = KontoErmitteln("saldovorträge sachkonten");
                        string Verbindlichkeiten = KontoErmitteln("verbindlichkeiten aus");

                        myMandantenstamm.SkrParameter(myMandantenstamm, Bank, Forderungen, Geldtransit, Kasse, EDV, Saldovortrag, Verbindlichkeiten);
                    }

                    // If Result is false at this point, the entry is returned with an empty
                    // Mandantennummer and the saved client data lookup is skipped.
                    if (myMandantenstamm.Result == false)
                    {
                        myMandantenstamm.Mandantennummer = string.Empty;
                        lstMandantenstamm.Add(myMandantenstamm);
                        return lstMandantenstamm;
                    }

                    // A non-empty length for person accounts marks that length as "ermittelt".
                    if (!string.IsNullOrEmpty(myMandantenstamm.LaengePersonenkonten))
                    {
                        myMandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
                    }

                    lstKonten.Clear();
                    lstZeilen.Clear();
                }
                catch (Exception ex)
                {
                    // Errors while reading konten.csv, including those from KontoErmitteln, are
                    // only shown in a message box, and the entry is still returned below.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Konten", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }

            // A dtb_mandant2.csv anywhere below PathZeitraum is passed to
            // MandantenstammGespeichert. This also runs after a failed manual check whose
            // ErrorResult was not "OK".
            List<string> lstMandantGespeichert = Directory
            .EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

            if (lstMandantGespeichert.Count > 0)
            {
                myMandantenstamm.MandantenstammGespeichert(myMandantenstamm, lstMandantGespeichert);
            }

            lstMandantenstamm.Add(myMandantenstamm);
            return lstMandantenstamm;
        }

        /// <summary>
        /// Import entry point. The three steps add to the lists in thirdPartyProvidersImport, and
        /// this method does not clear those lists first.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // Replaced with an empty dictionary at the start of each import.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();

            FileInfo fi;
            string Path_Konten = string.Empty;
            string Path_Kontierungen = string.Empty;
            string Path_Susa = string.Empty;

            // Scans all CSV files below Path_Import; when a name occurs in several folders, the
            // last one enumerated wins. A file is only taken when its checkbox in faktoren is on,
            // so an unchecked type leaves its path empty and its step is skipped.
            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                string Dateiname = fi.Name.ToLower();

                if (Dateiname.Equals("konten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                        Path_Konten = fi.FullName;
                }
                else if (Dateiname.Equals("kontierungen.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                        Path_Kontierungen = fi.FullName;
                }
                else if (Dateiname.Equals("susa.csv") && faktoren.Chk_Saldenlisten)
                {
                    Path_Susa = fi.FullName;
                }
            }

            // Column positions must be read before the three imports, because they look up every
            // field by name. Kontenplan runs before Saldenliste because Saldenliste takes labels
            // from Dict_Beschriftungen, which Kontenplan fills.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(Path_Konten))
            {
                Kontenplan(Path_Konten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(Path_Kontierungen))
            {
                Verrechnungskonto(Path_Kontierungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }

            if (!string.IsNullOrEmpty(Path_Susa))
            {
                Saldenliste(Path_Susa, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Ermittelt die Spaltenpositionen der Datenfelder aus der index.xml
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // New dictionaries on each call replace the earlier mappings. If no kontierungen.csv
            // is found they stay empty, and then every row in the three imports is skipped because
            // "Kontonummer" has no position.
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Saldenliste = new Dictionary<string, int>();

            string index_XML = "index.xml";

            List<string> lstQuelle = new List<string>();

            lstQuelle = Directory
            .EnumerateFiles(faktoren.Path_Import, "kontierungen.csv".ToLower(), SearchOption.AllDirectories).ToList();

            if (lstQuelle.Count > 0)
            {
                // index.xml is expected next to the first kontierungen.csv found below
                // Path_Import.
                DirectoryInfo subfolder = new DirectoryInfo(lstQuelle.First());
                subfolder = subfolder.Parent;

                // Assigns positions in the order of the VariableLength children: Kontonummer,
                // Kontobezeichnung and Kontotyp give 0, 1 and 2. A child without Name is skipped
                // without using up a position. A missing VariableLength or a repeated name throws,
                // and the caller's catch keeps the dictionary filled up to that point.
                void DatenfelderLesen(XmlNode table, Dictionary<string, int> dict)
                {
                    XmlNode variableLength = table.SelectSingleNode("VariableLength");
                    int Position = 0;

                    foreach (XmlNode feld_node in variableLength.ChildNodes)
                    {
                        Datenfeld datenfeld = new Datenfeld();

                        try
                        {
                            datenfeld.Feld = feld_node.SelectSingleNode("Name").InnerText;
                        }
                        catch (Exception)
                        {
                            continue;
                        }

                        dict.Add(datenfeld.Feld, Position);
                        Position++;
                    }
                }

                if (File.Exists(Path.Combine(subfolder.FullName, index_XML)))
                {
                    XmlDocument datei = new XmlDocument { XmlResolver = null };

                    try
                    {
                        datei.Load(Path.Combine(subfolder.FullName, index_XML));

                        foreach (XmlNode node in datei.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            // The URL is matched in lower case by substring, so "Konten.csv" and a
                            // path ending in "konten.csv" both count. "kontierungen.csv" does not
                            // contain "konten.csv", so those two tables don't mix. A table without
                            // a URL throws, and the outer catch stops reading the remaining
                            // tables.
                            string URL = (node.SelectSingleNode("URL").InnerText ?? "").ToLower();

                            if (URL.Contains("konten.csv"))
                            {
                                try
                                {
                                    DatenfelderLesen(node, thirdPartyProvidersImport.Dict_Kontenplan);
                                }
                                catch (Exception)
                                {
                                    // continue only moves on to the next table, and the positions
                                    // read before the error stay.
                                    continue;
                                }
                            }

                            if (URL.Contains("kontierungen.csv"))
                            {
                                try
                                {
                                    DatenfelderLesen(node, thirdPartyProvidersImport.Dict_Buchungen);
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }

                            if (URL.Contains("susa.csv"))
                            {
                                try
                                {
                                    DatenfelderLesen(node, thirdPartyProvidersImport.Dict_Saldenliste);
                                }
                                catch (Exception)
                                {

                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // A load or parse error is only shown in a message box. The method then
                        // returns normally with whatever mappings exist.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    // Without index.xml the dictionaries stay empty, so the imports that follow
                    // add nothing.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                lstQuelle.Clear();
            }
        }

        private void Kontenplan(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Faktoren.PrepareData splits each line on ";". Unlike Verrechnungskonto, no first row
            // is skipped here. Zeile counts rows from 1 and is passed to ErrorResult.
            List<string[]> lstZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int Zeile = 0;

            foreach (string[] felder in lstZeilen)
            {
                Zeile++;

                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();
                string Kontotyp = string.Empty;

                try
                {
                    // Master records are dated to the start of the fiscal year.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out index))
                    {
                        // Removes quotes, and numeric text goes through double, which drops
                        // leading zeros: "\"0001200\"" becomes "1200".
                        sachkonto.AltKonto = felder[index].Replace("\"", "");

                        if (double.TryParse(sachkonto.AltKonto, out double dAltKonto))
                        {
                            sachkonto.AltKonto = dAltKonto.ToString();
                        }

                        // A converted number that is not numeric drops the row. It is recorded as
                        // rejected only when no chart of accounts change is active.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(sachkonto.KONTO, out double dKonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                            }
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontotyp", out index))
                    {
                        Kontotyp = felder[index].Replace("\"", "");
                    }

                    // A Kontotyp of "s" in any case marks a general ledger account. Any other
                    // value, including an empty one, is a person account.
                    if (Kontotyp.ToLower().Equals("s"))
                    {
                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontobezeichnung", out index))
                        {
                            sachkonto.KURZBEZ = felder[index].Replace("\"", "");
                            sachkonto.BEZEICHNUNG = felder[index].Replace("\"", "");

                            // A converted number containing a dot splits into a main account and a
                            // sub-account. For example, "1200.5" keeps KONTO "1200" and creates
                            // sub-account "5", which takes the label, while the main account's
                            // labels are cleared.
                            string[] kontoteile = sachkonto.KONTO.Split('.');

                            if (kontoteile.Length > 1)
                            {
                                sachkonto.KONTO = kontoteile[0];
                                unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, kontoteile[1], sachkonto.BEZEICHNUNG, kontoteile[0]);
                                sachkonto.KURZBEZ = "";
                                sachkonto.BEZEICHNUNG = "";
                            }
                        }

                        // Only numeric numbers are extended by Sachkonto_Nummern_Erweitern.
                        if (double.TryParse(sachkonto.KONTO, out _))
                        {
                            sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                        }

                        thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);

                        // The sub-account is only added when its record is marked "UK".
                        if (unterkonto.SATZARTUKTO == "UK")
                        {
                            thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        }

                        // The first label seen for a number is kept, and later duplicates don't
                        // replace it.
                        if (!Dict_Beschriftungen.ContainsKey(sachkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(sachkonto.KONTO, sachkonto.KURZBEZ);
                        }
                    }
                    else
                    {
                        // "l" = Debitor, alle übrigen Kontotypen = Kreditor
                        bool bDebitor = Kontotyp.ToLower().Equals("l");

                        // Without a Kontonummer column, person accounts are skipped.
                        if (!thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontonummer", out index))
                        {
                            continue;
                        }

                        personenkonto.AltKonto = felder[index].Replace("\"", "");

                        if (double.TryParse(personenkonto.AltKonto, out double dAltPersonenkonto))
                        {
                            personenkonto.AltKonto = dAltPersonenkonto.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        if (!double.TryParse(personenkonto.KONTO, out double dPersonenkonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                            }
                            continue;
                        }

                        // A multiplier above 1 scales the number before the range check: 10001 ×
                        // 10 gives 100010.
                        if (faktoren.Multiplikator_Personenkonten > 1L)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        long Kontonummer = Convert.ToInt64(personenkonto.KONTO);
                        // Debtors are checked against the debtor range of the new chart, and all
                        // other person accounts against the creditor range.
                        bool bAusserhalbBereich = bDebitor
                            ? Kontonummer < faktoren.Neu_Skr_Von_Debitoren || Kontonummer > faktoren.Neu_Skr_Bis_Debitoren
                            : Kontonummer < faktoren.Neu_Skr_Von_Kreditoren || Kontonummer > faktoren.Neu_Skr_Bis_Kreditoren;

                        // On OK, the account goes to the notice list and the row is skipped. Any
                        // other answer ends Kontenplan at once, so the sorting at the end does not
                        // happen.
                        if (bAusserhalbBereich)
                        {
                            if (personenkonto.Error_Multiplizieren(bDebitor ? "Debitoren" : "Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            return;
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Ort", out index))
                        {
                            personenkonto.ORT = felder[index].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Land_Kennzeichen", out index))
                        {
                            // "DEU" becomes "D" in LAND, while LandIsoCode keeps the original text
                            // when it has at least two characters. So "DEU" gives LAND "D" and
                            // LandIsoCode "DEU".
                            personenkonto.LAND = felder[index].Replace("\"", "").Replace("DEU", "D");

                            if (felder[index].Replace("\"", "").Length >= 2)
                            {
                                personenkonto.LandIsoCode = felder[index].Replace("\"", "");
                            }
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Kontobezeichnung", out index))
                        {
                            personenkonto.KURZBEZ = felder[index].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Name", out index))
                        {
                            personenkonto.BEZEICHNUNG = felder[index].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("Strasse", out index))
                        {
                            personenkonto.STRASSE = felder[index].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("PLZ", out index))
                        {
                            personenkonto.PLZ = felder[index].Replace("\"", "");
                        }

                        if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("UStID", out index))
                        {
                            personenkonto.USTID = felder[index].Replace("\"", "");
                        }

                        if (bDebitor)
                        {
                            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                        }
                        else
                        {
                            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                        }

                        // Person account labels come from KURZBEZ, which is read from
                        // Kontobezeichnung rather than the Name column.
                        if (!Dict_Beschriftungen.ContainsKey(personenkonto.KONTO))
                        {
                            Dict_Beschriftungen.Add(personenkonto.KONTO, personenkonto.KURZBEZ);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // ErrorResult decides: "OK" skips the row, and any other answer stops the
                    // whole step without sorting.
                    if (sachkonto.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            lstZeilen.Clear();

            // Sorts by numeric value, so "900" comes before "1200", which plain string order would
            // reverse.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        private void Verrechnungskonto(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Skip(1) drops the first line as a header, so Zeile counts data rows from 1. The
            // "kontonr" check below also drops any further header rows.
            List<string[]> lstZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int Zeile = 0;

            foreach (string[] felder in lstZeilen.Skip(1))
            {
                Zeile++;

                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                bool bGegenkontoAlsKonto = false;

                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkontonummer", out index))
                    {
                        // Removes quotes and every lower-case "x": "\"x8400\"" becomes "8400". The
                        // cleaned raw value goes to BU_FREIESFELD1 before an empty one is replaced
                        // by the clearing account, and the converted number goes to
                        // BU_FREIESFELD2.
                        buchung.AltGegenkonto = felder[index].Replace("\"", "").Replace("x", string.Empty);
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;

                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }

                        if (double.TryParse(buchung.AltGegenkonto, out double dAltGegenkonto))
                        {
                            buchung.AltGegenkonto = dAltGegenkonto.ToString();
                        }

                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    if (!thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonummer", out index))
                    {
                        continue;
                    }

                    buchung.AltKonto = felder[index].Replace("\"", "");

                    if (buchung.AltKonto.ToLower().Equals("kontonr"))
                    {
                        continue;
                    }

                    if (double.TryParse(buchung.AltKonto, out double dAltKonto))
                    {
                        buchung.AltKonto = dAltKonto.ToString();
                    }

                    bool bSkipKonto = false;

                    // For the skip check, a numeric number is turned into a whole-number string,
                    // so "1200" stays "1200". A non-numeric number is checked as it is.
                    if (double.TryParse(buchung.AltKonto, out _))
                    {
                        bSkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());
                    }
                    else
                    {
                        bSkipKonto = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                    }

                    if (bSkipKonto)
                    {
                        // Übersprungenes Konto: Gegenkonto wird als Konto übernommen, sofern es kein Sachkonto ist
                        if (long.TryParse(buchung.BU_FREIESFELD2, out long Gegenkonto))
                        {
                            // Only a contra account above Neu_Skr_Bis_Sachkonten is used. With a
                            // limit of 9999, contra account 10001 becomes KONTO 10001 and its
                            // amount is negated further down, while contra account 8400 drops the
                            // row. A non-numeric contra account also drops it.
                            if (Gegenkonto <= faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                continue;
                            }

                            buchung.KONTO = Gegenkonto.ToString();
                            bGegenkontoAlsKonto = true;
                        }
                        else
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // Ermitteln_Konto resolves the account and may use unterkonto. Rejected
                        // rows are dropped, and so are rows whose account equals Neu_Skr_Sv_Sach,
                        // Neu_Skr_Sv_Deb or Neu_Skr_Sv_Kred.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();

                        if (buchung.Abgelehnt)
                        {
                            continue;
                        }

                        if (buchung.KONTO.Equals(faktoren.Neu_Skr_Sv_Sach.ToString())
                            || buchung.KONTO.Equals(faktoren.Neu_Skr_Sv_Deb.ToString())
                            || buchung.KONTO.Equals(faktoren.Neu_Skr_Sv_Kred.ToString()))
                        {
                            continue;
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll-Haben-Knz", out index))
                    {
                        // The debit/credit mark is stored unchanged in BetragVorzeichen.
                        buchung.BetragVorzeichen = felder[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Betrag", out index))
                    {
                        if (!string.IsNullOrEmpty(felder[index].Replace("\"", "")))
                        {
                            buchung.BETRAG = Convert.ToDouble(felder[index].Replace("\"", ""));
                        }

                        if (bGegenkontoAlsKonto)
                        {
                            buchung.BETRAG *= -1d;
                        }
                    }

                    // Rows whose amount ends up as zero are not imported.
                    if (buchung.BETRAG == 0d)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnummer", out index))
                    {
                        buchung.BELEGNR = felder[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Geschäftsjahrperiode", out index))
                    {
                        // Splits the period text on "/", and its second part is the fiscal month:
                        // "2023/05" gives 5, and month 0 counts as month 1. Without this column
                        // the row is dropped; with an unreadable value the row is kept without a
                        // booking date.
                        string[] periode = felder[index].Replace("\"", "").Split('/');

                        if (periode.Length > 1 && int.TryParse(periode[1], out int Monat))
                        {
                            buchung.WjMonat = Monat;

                            if (buchung.WjMonat == 0)
                            {
                                buchung.WjMonat = 1;
                            }

                            // BuchungsMonat maps the fiscal month to a date. The short date string
                            // is then parsed back for the calendar year and month, so both steps
                            // follow the current culture.
                            buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                            buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        }
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegdatum", out index))
                    {
                        buchung.BELEGDATUM = felder[index].Replace("\"", "");
                        // Convert.ToDateTime throws on an unreadable date, which sends this row to
                        // ErrorResult.
                        buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Buchungstext", out index))
                    {
                        buchung.BUCHUNGSTEXT = felder[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Anfangsbestand", out index))
                    {
                        buchung.KennungEB = felder[index].Replace("\"", "");
                    }

                    // An Anfangsbestand of "true" in any case makes the row an opening entry with
                    // key "7", sets BetragSaldovortrag and uses Neu_Skr_Sv_Sach as the contra
                    // account. All other rows get key "4" and the clearing account.
                    if (buchung.KennungEB.ToLower() == "true")
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // As in Kontenplan, "OK" skips the row and any other answer ends the import of
                    // bookings. Rows already added stay in ListeBuchung.
                    if (buchung.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            lstZeilen.Clear();
        }

        private void Saldenliste(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Processes all lines with no header skip. Zeile counts from 1 for ErrorResult.
            List<string[]> lstZeilen = Faktoren.PrepareData(path, new string[] { ";" }, encoding);
            int Zeile = 0;

            foreach (string[] felder in lstZeilen)
            {
                Saldo saldo = new Saldo();
                string Kontotyp = string.Empty;
                Zeile++;

                // Liefert den Wert des Feldes, falls die Spalte vorhanden ist, sonst den bisherigen Wert
                double SaldoWert(string Feld, double Bisher)
                {
                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue(Feld, out int Spalte))
                    {
                        return Convert.ToDouble(felder[Spalte].Replace("\"", ""));
                    }
                    return Bisher;
                }

                try
                {
                    // Balances are dated to the fiscal year end and booked against the clearing
                    // account.
                    saldo.BUCHUNGSDATUMTAG = faktoren.Wj_Ende;
                    saldo.MANDANT = faktoren.Mandant_Nummer_Neu;
                    saldo.Gegenkonto = faktoren.Neu_Skr_VerrechnungsKonto;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontonummer", out index))
                    {
                        saldo.AltKonto = felder[index].Replace("\"", "");

                        if (double.TryParse(saldo.AltKonto, out double dAltKonto))
                        {
                            saldo.AltKonto = dAltKonto.ToString();
                        }

                        // Drops any part after a dot, so "1200.5" becomes "1200" before
                        // NEU_KontoNummernErweiternKonto gets the number as a long. Rows without a
                        // Kontonummer column are skipped.
                        saldo.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(saldo.AltKonto, faktoren.KrWechselAktiv);

                        string[] kontoteile = saldo.KONTO.Split('.');

                        if (kontoteile.Length > 1)
                        {
                            saldo.KONTO = kontoteile[0];
                        }

                        saldo.NEU_KontoNummernErweiternKonto(Convert.ToInt64(saldo.KONTO), saldo.AltKonto, faktoren);
                    }
                    else
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("Kontotyp", out index))
                    {
                        Kontotyp = felder[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_S_H", out index))
                    {
                        saldo.VorzeichenEB = felder[index].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Saldenliste.TryGetValue("EB_Wert", out index))
                    {
                        saldo.EbSaldo = Convert.ToDouble(felder[index].Replace("\"", ""));
                    }

                    // Only "soll", in any case, counts as debit. Every other mark, such as
                    // "Haben", puts the value on the credit side and makes EbSaldo negative:
                    // EB_Wert 500 with "Haben" gives EbHaben 500 and EbSaldo -500.
                    if (saldo.VorzeichenEB.ToLower().Equals("soll"))
                    {
                        saldo.EbSoll = saldo.EbSaldo;
                    }
                    else
                    {
                        saldo.EbHaben = saldo.EbSaldo;
                        saldo.EbSaldo *= -1d;
                    }

                    saldo.Soll01 = SaldoWert("Soll_01", saldo.Soll01);
                    saldo.Soll02 = SaldoWert("Soll_02", saldo.Soll02);
                    saldo.Soll03 = SaldoWert("Soll_03", saldo.Soll03);
                    saldo.Soll04 = SaldoWert("Soll_04", saldo.Soll04);
                    saldo.Soll05 = SaldoWert("Soll_05", saldo.Soll05);
                    saldo.Soll06 = SaldoWert("Soll_06", saldo.Soll06);
                    saldo.Soll07 = SaldoWert("Soll_07", saldo.Soll07);
                    saldo.Soll08 = SaldoWert("Soll_08", saldo.Soll08);
                    saldo.Soll09 = SaldoWert("Soll_09", saldo.Soll09);
                    saldo.Soll10 = SaldoWert("Soll_10", saldo.Soll10);
                    saldo.Soll11 = SaldoWert("Soll_11", saldo.Soll11);
                    saldo.Soll12 = SaldoWert("Soll_12", saldo.Soll12);

                    saldo.Haben01 = SaldoWert("Haben_01", saldo.Haben01);
                    saldo.Haben02 = SaldoWert("Haben_02", saldo.Haben02);
                    saldo.Haben03 = SaldoWert("Haben_03", saldo.Haben03);
                    saldo.Haben04 = SaldoWert("Haben_04", saldo.Haben04);
                    saldo.Haben05 = SaldoWert("Haben_05", saldo.Haben05);
                    saldo.Haben06 = SaldoWert("Haben_06", saldo.Haben06);
                    saldo.Haben07 = SaldoWert("Haben_07", saldo.Haben07);
                    saldo.Haben08 = SaldoWert("Haben_08", saldo.Haben08);
                    saldo.Haben09 = SaldoWert("Haben_09", saldo.Haben09);
                    saldo.Haben10 = SaldoWert("Haben_10", saldo.Haben10);
                    saldo.Haben11 = SaldoWert("Haben_11", saldo.Haben11);
                    saldo.Haben12 = SaldoWert("Haben_12", saldo.Haben12);

                    // Yearly totals are rounded to two places. For example, debit months of 100
                    // and 200 with credits of 100 give JvkzSoll 300, JvkZHaben 100 and
                    // JahrBewegung 200, and with an EbSaldo of -500 the EndSaldo is -300.
                    saldo.JvkzSoll = Math.Round(saldo.Soll01 + saldo.Soll02 + saldo.Soll03 + saldo.Soll04 + saldo.Soll05 + saldo.Soll06 + saldo.Soll07 + saldo.Soll08 + saldo.Soll09 + saldo.Soll10 + saldo.Soll11 + saldo.Soll12, 2);
                    saldo.JvkZHaben = Math.Round(saldo.Haben01 + saldo.Haben02 + saldo.Haben03 + saldo.Haben04 + saldo.Haben05 + saldo.Haben06 + saldo.Haben07 + saldo.Haben08 + saldo.Haben09 + saldo.Haben10 + saldo.Haben11 + saldo.Haben12, 2);
                    saldo.JahrBewegung = Math.Round(saldo.JvkzSoll - saldo.JvkZHaben, 2);
                    saldo.EndSaldo = Math.Round(saldo.EbSaldo + saldo.JahrBewegung, 2);

                    // Labels exist only for numbers that Kontenplan stored earlier on this
                    // instance; otherwise BEZEICHNUNG is not set here.
                    if (Dict_Beschriftungen.ContainsKey(saldo.KONTO))
                    {
                        saldo.BEZEICHNUNG = Dict_Beschriftungen[saldo.KONTO];
                    }

                    // Unlike Kontenplan, this step splits person accounts by number, not by type.
                    // With Neu_Skr_Von_Kreditoren at 70000, account 10001 goes to debtors and
                    // 70001 goes to creditors.
                    if (Kontotyp.ToLower().Equals("s"))
                    {
                        thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                    }
                    else if (Convert.ToInt64(saldo.KONTO) < faktoren.Neu_Skr_Von_Kreditoren)
                    {
                        thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                    }
                    else
                    {
                        thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                    }
                }
                catch (Exception ex)
                {
                    // "OK" skips the row; any other answer ends the step, and the lists stay
                    // unsorted.
                    if (saldo.ErrorResult(ex, Zeile).ToString() == "OK")
                    {
                        continue;
                    }
                    return;
                }
            }

            lstZeilen.Clear();

            // Sorts numerically as in Kontenplan, so "900" comes before "1200".
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
    }
}
