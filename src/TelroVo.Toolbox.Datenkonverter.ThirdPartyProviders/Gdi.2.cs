/*
 * Reads an accounting export made of an index.xml description and semicolon-separated CSV files
 * (buchung.csv, sachkonten.csv, kunden.csv, lieferanten.csv) and turns it into client master data
 * plus ledger, debtor, creditor and posting records for the converter. CanConvert recognizes such
 * an export by its file names, and MandantenstammAusWirtschaftsjahr derives client name, location,
 * a carry-forward account and account lengths from index.xml and the CSVs. DatenEinlesen locates
 * the selected CSV files and then calls DatenfelderErmitteln, which rebuilds the
 * field-name-to-column dictionaries on the shared ThirdPartyProvidersImport object and sets
 * faktoren.GdpduVersion. Sachkonten, Debitoren, Kreditoren and Verrechnungskonto look up every
 * column through those dictionaries, so they must run after it. All files are read with the
 * encoding property, which defaults to code page 1252, and the fixed flag properties report which
 * import options this provider offers and presets.
 */
namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;
    using System.Xml;
    using TelroVo.Toolbox.Common.Parameter;

    /// <summary>
    /// Gdi
    /// </summary>
    internal class Gdi : IThirdPartyProvider
    {
        /// <summary>
        /// Ausbereitungsart
        /// </summary>
        public string Aufbereitungsart => "Verrechnungskonto";

        /// <summary>
        /// Automatically
        /// </summary>
        public bool Automatically { get; set; }

        /// <summary>
        /// cbx_Aufbereitung_Enabled
        /// </summary>
        public bool cbx_Aufbereitung_Enabled { get; set; }

        /// <summary>
        /// Buchungskreisverwaltung
        /// </summary>
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// Controlling_Verwaltung
        /// </summary>
        public bool Controlling_Verwaltung => false;

        /// <summary>
        /// Steuerschluessel_Verwaltung
        /// </summary>
        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Anlagenbuchhaltung Enabled
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;

        /// <summary>
        /// Anlagenbuchhaltung Checked
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Checked => false;

        /// <summary>
        /// Buchungen Enabled
        /// </summary>
        public bool chk_Buchungen_Enabled => true;

        /// <summary>
        /// Buchungen Checked
        /// </summary>
        public bool chk_Buchungen_Checked => true;

        /// <summary>
        /// chk_Debitoren_Enabled
        /// </summary>
        public bool chk_Debitoren_Enabled => true;

        /// <summary>
        /// chk_Debitoren_Checked
        /// </summary>
        public bool chk_Debitoren_Checked => true;

        /// <summary>
        /// chk_Finanzbuchhaltung_Enabled
        /// </summary>
        public bool chk_Finanzbuchhaltung_Enabled => true;

        /// <summary>
        /// chk_Finanzbuchhaltung_Checked
        /// </summary>
        public bool chk_Finanzbuchhaltung_Checked => true;

        /// <summary>
        /// chk_Kreditoren_Enabled
        /// </summary>
        public bool chk_Kreditoren_Enabled => true;

        /// <summary>
        /// chk_Kreditoren_Checked
        /// </summary>
        public bool chk_Kreditoren_Checked => true;

        /// <summary>
        /// chk_Mandant_Enabled
        /// </summary>
        public bool chk_Mandant_Enabled => false;

        /// <summary>
        /// chk_Mandant_Checked
        /// </summary>
        public bool chk_Mandant_Checked => true;

        /// <summary>
        /// chk_OpListen_Enabled
        /// </summary>
        public bool chk_OpListen_Enabled => false;

        /// <summary>
        /// chk_OpListen_Checked
        /// </summary>
        public bool chk_OpListen_Checked => false;

        /// <summary>
        /// chk_Sachkonten_Enabled
        /// </summary>
        public bool chk_Sachkonten_Enabled => true;

        /// <summary>
        /// chk_Sachkonten_Checked
        /// </summary>
        public bool chk_Sachkonten_Checked => true;

        /// <summary>
        /// chk_SaldenListen_Enabled
        /// </summary>
        public bool chk_SaldenListen_Enabled => false;

        /// <summary>
        /// chk_SaldenListen_Checked
        /// </summary>
        public bool chk_SaldenListen_Checked => false;

        /// <summary>
        /// Dokumente_Aufbereiten
        /// </summary>
        public bool Dokumente_Aufbereiten => false;

        /// <summary>
        /// FreieFelder
        /// </summary>
        public bool FreieFelder => true;

        /// <summary>
        /// Skip Konten
        /// </summary>
        public bool skipKonten_Standard => true;

        /// <summary>
        /// Praefix Freischalten
        /// </summary>
        public bool Praefix_Freischalten => false;

        /// <summary>
        /// Ersetzen Checked
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Checked => false;

        /// <summary>
        /// Voranstellen Checked
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Checked => false;

        /// <summary>
        /// Ersetzen_Enabled
        /// </summary>
        public bool Praefix_Chk_Ersetzen_Enabled => false;

        /// <summary>
        /// Voranstellen_Enabled
        /// </summary>
        public bool Praefix_Chk_Voranstellen_Enabled => false;

        /// <summary>
        /// Debitoren_Value
        /// </summary>
        public int Praefix_Txt_Debitoren_Value => 0;

        /// <summary>
        /// Kreditoren_Value
        /// </summary>
        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// NameDerKlasse
        /// </summary>
        public string NameDerKlasse => ToString();

        /// <summary>
        /// Encoding
        /// </summary>
        /// <value></value>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);

        /// <summary>
        /// CanConvert
        /// </summary>
        /// <param name="FremdanbieterInfos"></param>
        /// <returns></returns>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // The export is recognized only when all three of buchung.csv, sachkonten.csv and
            // index.xml appear among the given paths. Any other paths are ignored.
            string strBuchung_Csv = "buchung.csv";
            string strSachkonten_Csv = "sachkonten.csv";
            string strIndex_Csv = "index.xml";
            bool blnEnthalten_Buchung_Csv = false;
            bool blnEnthalten_Sachkonten_Csv = false;
            bool blnEnthalten_Index_Csv = false;

            foreach (string file_Path in FremdanbieterInfos)
            {

                // Only the file name part is compared, after lowercasing, so the folder a file
                // sits in does not matter and "Buchung.CSV" also matches. A name that occurs twice
                // just sets the same flag again.
                FileInfo fi = new FileInfo(file_Path);

                if (fi.Name.ToLower().Equals(strBuchung_Csv))
                {
                    blnEnthalten_Buchung_Csv = true;
                }

                if (fi.Name.ToLower().Equals(strSachkonten_Csv))
                {
                    blnEnthalten_Sachkonten_Csv = true;
                }

                if (fi.Name.ToLower().Equals(strIndex_Csv))
                {
                    blnEnthalten_Index_Csv = true;
                }
            }

            // The non-short-circuiting & gives the same result as && here. For example, if only
            // buchung.csv and index.xml were found, the result is false.
            return blnEnthalten_Buchung_Csv & blnEnthalten_Sachkonten_Csv & blnEnthalten_Index_Csv;
        }

        /// <summary>
        /// EmbeddedProvider
        /// </summary>
        /// <returns></returns>
        public List<string> EmbeddedProvider()
        {
            // This is the single name this provider answers to. SetControls compares the requested
            // provider name against this list.
            return new List<string> { "Gdi" };
        }

        /// <summary>
        /// SetControls
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <returns></returns>
        public bool SetControls(string ProviderName)
        {
            // Returns true only on an exact, case-sensitive match with an entry of
            // EmbeddedProvider. For example, "Gdi" matches but "gdi" or "GDI" does not.
            bool blnIdentified = false;
            foreach (string pr in EmbeddedProvider())
            {
                if (pr == ProviderName)
                {
                    blnIdentified = true;
                    break;
                }
            }

            return blnIdentified;
        }

        /// <summary>
        /// MandantenstammAusWirtschaftsjahr
        /// </summary>
        /// <param name="ProviderName"></param>
        /// <param name="PathZeitraum"></param>
        /// <param name="ErkennungArt"></param>
        /// <param name="faktoren"></param>
        /// <returns></returns>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // One Mandantenstamm object is filled step by step. On success and on each early exit
            // it is returned as the only element of the list.
            Analyse analyse = new Analyse();
            List<Mandantenstamm> mandantenstamms = new List<Mandantenstamm>();
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            #region FremdanbieterCheck
            // Only the literal "manuell" runs the manual provider check, which decides
            // mandantenstamm.Result. Any other recognition mode counts the check as passed.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            #endregion

            #region fehlende Ordner
            // When the manual check failed and ErrorResult answers "OK", an entry with an empty
            // Mandantennummer is returned at once. Any other answer skips the reading branch below
            // and continues with the length markers and the dtb_mandant2.csv lookup after it.
            if (!mandantenstamm.Result)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty; ;
                    mandantenstamms.Add(mandantenstamm);
                    return mandantenstamms;
                }
            }
            #endregion

            else
            {
                #region Anzahl Wirtschaftsjahr überprüfen
                // Each index.xml below PathZeitraum stands for one export. With two or more,
                // Error_AnzahlJahre_Result reports the count and the method returns an entry with
                // Result false and an empty Mandantennummer. With none, the parsing loop below
                // simply does nothing.
                List<string> list = new List<string>();
                list = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();

                if (list.Count > 1)
                {
                    // The provider name passed on is the part of NameDerKlasse after its last dot,
                    // which is the same value later stored in mandantenstamm.Provider.
                    string strError = mandantenstamm.Error_AnzahlJahre_Result(list.Count, NameDerKlasse.Split('.').Last()).ToString();
                    list.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstamms.Add(mandantenstamm);

                    return mandantenstamms;
                }
                #endregion

                #region Name1, PLZ Ort, Datum, FIBU
                try
                {
                    // At this point at most one index.xml exists, so this loop reads it once. Its
                    // folder is stored as PathOriginalFibu.
                    foreach (string datei in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        FileInfo fileInfo = new FileInfo(datei);
                        string strPathFinanzbuchhaltung = fileInfo.Directory.Name;

                        List<string> doc_infos = new List<string>();

                        //index.xml laden
                        XmlDocument xmldoc = new XmlDocument();
                        xmldoc.Load(fileInfo.FullName);
                        // Each DataSupplier element contributes its inner XML with every slash
                        // removed, so closing tags become copies of the opening tags and both act
                        // as split markers. For example, "<Name>A &amp; B</Name><Location>12345
                        // Town</Location>" becomes "<Name>A &amp; B<Name><Location>12345
                        // Town<Location>".
                        XmlNodeList xmlnode = xmldoc.DocumentElement.GetElementsByTagName("DataSupplier");

                        //index.xml parsen
                        for (int i = 0; i < xmlnode.Count; i++)
                        {
                            doc_infos.Add(xmlnode[i].InnerXml.Replace("/", ""));
                        }

                        //Name1, PLZ Ort, Datum, FIBU
                        for (int i = 0; i < doc_infos.Count; i++)
                        {
                            string[] splitter_firma = { "<Name>", "<Location>", "<Comment>" };
                            // Splitting the slash-free text on the three tag markers leaves empty
                            // strings around each value. For the example above the parts are "",
                            // "A &amp; B", "", "12345 Town", …, so index 1 is the name and index 3
                            // is the location.
                            string[] xml_firma = doc_infos[i].Split(splitter_firma, StringSplitOptions.None);
                            // The escaped ampersand that InnerXml keeps is written out as "und",
                            // giving "A und B". The same text is used as the short name.
                            mandantenstamm.Name1 = xml_firma[1].Replace("&amp;", "und");
                            mandantenstamm.Kurzbezeichnung = mandantenstamm.Name1;

                            // The location is split at single spaces: the first part becomes Plz
                            // and the second becomes Ort. "12345 Town" gives "12345" and "Town". A
                            // location without a space throws, and the catch below handles it. If
                            // there are several DataSupplier elements, the last one overwrites the
                            // earlier values.
                            string[] plz = xml_firma[3].Split(' ');
                            mandantenstamm.Plz = plz[0];
                            mandantenstamm.Ort = plz[1];

                            mandantenstamm.PathOriginalFibu = fileInfo.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while loading or parsing index.xml is only shown in a message
                    // box. The method then continues with whatever fields were already set.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                #endregion

                #region SKR
                try
                {
                    // The method reads sachkonten.csv and looks for the first row whose second
                    // column, with quotes removed and lowercased, starts with "saldenvorträge
                    // sachkonten". The first column of that row becomes the old carry-forward
                    // account. Any exception, such as a row with fewer than two columns, is
                    // swallowed by the empty catch.
                    List<string> pathSachkontenCsv = new List<string>();
                    List<string> lstSachkontenCsv = new List<string>();

                    string strKonto = string.Empty;
                    string strGegenkonto = string.Empty;
                    string strBuchungssl = string.Empty;
                    string strBuchungstext = string.Empty;
                    string strSaldovortrag = string.Empty;
                    string strBetrag = string.Empty;
                    string strSaldoVortragAlt = string.Empty;
                    string strSoll = string.Empty;
                    string strHaben = string.Empty;

                    // Only the first sachkonten.csv found below PathZeitraum is read.
                    pathSachkontenCsv = Directory.EnumerateFiles(PathZeitraum, "sachkonten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (pathSachkontenCsv.Count > 0)
                    {
                        lstSachkontenCsv = File.ReadAllLines(pathSachkontenCsv[0], encoding).ToList();

                        for (int i = 0; i < lstSachkontenCsv.Count; i++)
                        {
                            if (lstSachkontenCsv[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge sachkonten"))
                            {
                                // Quotes and every uppercase S are removed, and the rest is passed
                                // through Int64 to drop leading zeros. For example, "S09000"
                                // becomes "09000" and then "9000". A value that is still not
                                // numeric throws and ends this section.
                                strSaldoVortragAlt = lstSachkontenCsv[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("S", string.Empty);
                                strSaldoVortragAlt = Convert.ToString(Convert.ToInt64(strSaldoVortragAlt));
                                break;
                            }
                        }

                        // All other arguments are passed as empty strings. Only the carry-forward
                        // account found above is passed, or an empty string if no row matched.
                        mandantenstamm.SkrParameter(mandantenstamm, strKonto, strGegenkonto, strBuchungssl, strBuchungstext, strSaldovortrag, strSaldoVortragAlt, strBetrag);

                    }

                    pathSachkontenCsv.Clear();
                    lstSachkontenCsv.Clear();
                }
                catch (Exception)
                {
                    //Klasse wird nicht verwendet wenn keine Sachkonten im Stamm vorhanden sind
                }
                #endregion

                #region Kontolängen
                try
                {
                    // This section collects the lengths of customer numbers from kunden.csv and
                    // supplier numbers from lieferanten.csv, skipping each file's header row.
                    // Personen_Laengen turns these lengths into the account-length settings and
                    // can set Result false.
                    List<string> pathDebitoren = new List<string>();
                    List<string> lstDebitoren = new List<string>();
                    List<string> pathKreditoren = new List<string>();
                    List<string> lstKreditoren = new List<string>();

                    List<int> Liste_Person_Laenge = new List<int>();
                    List<int> Liste_Person_Konto = new List<int>();
                    List<int> Liste_Person_Laenge_Gesamt = new List<int>();

                    pathDebitoren = Directory.EnumerateFiles(PathZeitraum, "kunden.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (pathDebitoren.Count > 0)
                    {
                        lstDebitoren = File.ReadAllLines(pathDebitoren[0], encoding).ToList();

                        foreach (string item in lstDebitoren.Skip(1))
                        {
                            // Numeric values are re-formatted through double, so leading zeros do
                            // not count. For example, "0010001" becomes "10001", length 5.
                            // Non-numeric values keep their raw length.
                            string str_data = item.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double value_numeric = 0;
                            if (double.TryParse(str_data, out value_numeric))
                            {
                                str_data = value_numeric.ToString();
                            }

                            // Customer lengths go into Liste_Person_Konto, supplier lengths into
                            // Liste_Person_Laenge, and both into Liste_Person_Laenge_Gesamt.
                            Liste_Person_Konto.Add(str_data.Length);
                            Liste_Person_Laenge_Gesamt.Add(str_data.Length);
                        }
                    }

                    pathDebitoren.Clear();
                    lstDebitoren.Clear();

                    // As with kunden.csv, only the first lieferanten.csv found below PathZeitraum
                    // is used.
                    pathKreditoren = Directory.EnumerateFiles(PathZeitraum, "lieferanten.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (pathKreditoren.Count > 0)
                    {
                        lstKreditoren = File.ReadAllLines(pathKreditoren[0], encoding).ToList();

                        foreach (string item in lstKreditoren.Skip(1))
                        {
                            string str_data = item.Split(';').ElementAt(0).Replace("\"", string.Empty);
                            double value_numeric = 0;
                            if (double.TryParse(str_data, out value_numeric))
                            {
                                str_data = value_numeric.ToString();
                            }

                            Liste_Person_Laenge.Add(str_data.Length);
                            Liste_Person_Laenge_Gesamt.Add(str_data.Length);
                        }
                    }

                    // This call also happens when neither file exists, and then receives three
                    // empty lists.
                    mandantenstamm.Personen_Laengen(mandantenstamm, Liste_Person_Konto, Liste_Person_Laenge, Liste_Person_Laenge_Gesamt);


                    // A false Result after the length check ends the method with an empty
                    // Mandantennummer. In that case the "ermittelt" markers and the
                    // dtb_mandant2.csv merge below are skipped.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        mandantenstamms.Add(mandantenstamm);
                        return mandantenstamms;
                    }

                    Liste_Person_Konto.Clear();
                    Liste_Person_Laenge.Clear();
                    Liste_Person_Laenge_Gesamt.Clear();
                    pathKreditoren.Clear();
                    lstKreditoren.Clear();

                }
                catch (Exception)
                {
                    //Klasse wird nicht verwendet wenn keine Personenkonten im Stamm vorhanden sind
                }
                #endregion
            }

            // Non-empty account lengths are marked as "ermittelt". This also runs on the path
            // where the failed manual check was not answered with "OK".
            if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
            {
                mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
            }

            if (!string.IsNullOrEmpty(mandantenstamm.LaengePersonenkonten))
            {
                mandantenstamm.Art_Laenge_Personenkonten = "ermittelt";
            }

            // If a dtb_mandant2.csv exists below PathZeitraum, MandantenstammGespeichert is
            // applied last, on top of the values gathered above.
            List<string> pathGes = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (pathGes.Count > 0)
            {
                mandantenstamm.MandantenstammGespeichert(mandantenstamm, pathGes);
            }

            mandantenstamms.Add(mandantenstamm);

            return mandantenstamms;
        }

        /// <summary>
        /// DatenEinlesen
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="kontenrahmen_Neu"></param>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // An empty path means the file is not read. A path is set only when its file was found
            // and the matching Chk_ option is on.
            string path_Sachkonten = string.Empty;
            string path_Debitoren = string.Empty;
            string path_Kreditoren = string.Empty;
            string path_Buchungen = string.Empty;

            #region csv Dateien finden
            // All CSV files below Path_Import are scanned. If a name occurs in several folders,
            // the last one enumerated wins. The continue statements only skip the remaining name
            // checks once a name has matched.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                FileInfo fi = new FileInfo(item);

                string file_Name = fi.Name.ToLower();
                if (file_Name.Equals("sachkonten.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Sachkonten = fi.FullName;
                    }
                    continue;
                }

                if (file_Name.Equals("kunden.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Debitoren = fi.FullName;
                    }
                    continue;
                };

                if (file_Name.Equals("lieferanten.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Kreditoren = fi.FullName;
                    }
                    continue;
                }

                if (file_Name.Equals("buchung.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_Buchungen = fi.FullName;
                    }
                    continue;
                }

            }
            #endregion

            // DatenfelderErmitteln must run before the readers. It replaces the four column
            // dictionaries from index.xml and sets GdpduVersion, and every reader finds its
            // columns only through these dictionaries.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            // The files are read in this order: ledger accounts, debtors, creditors, then
            // postings. Each reader appends to lists on thirdPartyProvidersImport.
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
        /// Datenfelder Ermitteln
        /// </summary>
        /// <param name="thirdPartyProvidersImport"></param>
        /// <param name="faktoren"></param>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // The dictionaries are replaced on every call, so positions from an earlier import do
            // not carry over. Each maps a field name from index.xml to its zero-based column
            // position in the CSV.
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            string index_File = "index.xml";

            List<string> list = new List<string>();
            // Only the first buchung.csv found decides which index.xml is used. It must sit in the
            // same folder as that file, since Parent of a DirectoryInfo built from the file path
            // is the file's folder. Without any buchung.csv nothing is read and all dictionaries
            // stay empty.
            list = Directory.EnumerateFiles(faktoren.Path_Import, "buchung.csv".ToLower(), SearchOption.AllDirectories).ToList();
            if (list.Count > 0)
            {
                DirectoryInfo di = new DirectoryInfo(list.First());
                di = di.Parent;
                if (File.Exists(Path.Combine(di.FullName, index_File)))
                {
                    XmlDocument xml = new XmlDocument();

                    try
                    {
                        xml.Load(Path.Combine(di.FullName, index_File));

                        #region <URL>buchung.csv</URL>
                        // Each Table under Media describes one CSV file. Its URL decides which
                        // dictionary receives the names of the VariableLength children.
                        foreach (XmlNode table in xml.DocumentElement.SelectNodes("//Media//Table"))
                        {
                            #region buchung.csv
                            // The URL is matched with Contains after lowercasing, so a URL can
                            // match more than one section and fill several dictionaries. A Table
                            // without a URL element throws here; the outer catch handles that,
                            // stops scanning further tables and shows the message.
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchung.csv"))
                            {
                                XmlNode variables = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    // zaehler advances once for each child that has a Name
                                    // element. For example, children named Datensatz, Belegart,
                                    // Kontonr are stored as 0, 1 and 2.
                                    int zaehler = 0;
                                    foreach (XmlNode variable in variables.ChildNodes)
                                    {
                                        Datenfeld F_Value = new Datenfeld();
                                        try
                                        {
                                            // A child with no Name element, such as an XML
                                            // comment, throws here. It is skipped before zaehler
                                            // advances, so it takes no column position.
                                            F_Value.Feld = variable.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        // For a duplicate name the first position is kept, but
                                        // zaehler still advances. For example, A, B, A, C gives
                                        // A=0, B=1, C=3.
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(F_Value.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(F_Value.Feld, zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A Table without VariableLength throws on ChildNodes. The
                                    // continue statement moves to the next Table and skips the
                                    // remaining URL checks for this one.
                                    continue;
                                }
                            }
                            #endregion

                            #region kunden.csv
                            // The kunden.csv, lieferanten.csv and sachkonten.csv sections follow
                            // the same counting and duplicate rules as buchung.csv. They fill
                            // Dict_Debitoren, Dict_Kreditoren and Dict_Sachkonten.
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kunden.csv"))
                            {
                                XmlNode variables = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode variable in variables.ChildNodes)
                                    {
                                        Datenfeld F_Value = new Datenfeld();
                                        try
                                        {
                                            F_Value.Feld = variable.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(F_Value.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(F_Value.Feld, zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion

                            #region lieferanten.csv
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("lieferanten.csv"))
                            {
                                XmlNode variables = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode variable in variables.ChildNodes)
                                    {
                                        Datenfeld F_Value = new Datenfeld();
                                        try
                                        {
                                            F_Value.Feld = variable.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(F_Value.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(F_Value.Feld, zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion

                            #region SachKonten.csv
                            if ((table.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("sachkonten.csv"))
                            {
                                XmlNode variables = table.SelectSingleNode("VariableLength");
                                try
                                {
                                    int zaehler = 0;
                                    foreach (XmlNode variable in variables.ChildNodes)
                                    {
                                        Datenfeld F_Value = new Datenfeld();
                                        try
                                        {
                                            F_Value.Feld = variable.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(F_Value.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(F_Value.Feld, zaehler);
                                        }

                                        zaehler++;
                                    }
                                }
                                catch (Exception)
                                {
                                    continue;
                                }
                            }
                            #endregion
                        }
                        #endregion
                    }
                    catch (Exception ex)
                    {
                        // After the message the method continues normally. The dictionaries keep
                        // whatever entries were added before the error, and GdpduVersion is still
                        // set below.
                        MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // This is shown when buchung.csv exists but its folder has no index.xml. All
                    // four dictionaries then stay empty, so the readers skip every row.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                list.Clear();
            }

            // The version flag depends only on the posting columns. A LeistDatum field gives
            // "neu"; its absence gives "alt", which is also the result when nothing could be read.
            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey("LeistDatum"))
            {
                faktoren.GdpduVersion = "alt";
            }
            else
            {
                faktoren.GdpduVersion = "neu";
            }
        }

        /// <summary>
        /// Debitoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="ThirdPartyProvidersImport"></param>
        private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // 1 Konto
            // 2 Name1
            // 3 Name2
            // 4 Straße
            // 5 Land
            // 6 Postleitzahl
            // 7 Ort
            // 8 UstIdent

            //Datei einlesen
            List<string[]> data = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
            // iZeile numbers the processed data rows from 1, starting after the header. It is
            // passed to ErrorResult so a failing row can be identified.
            int iZeile = 0;

            // The first row is treated as the header and skipped.
            foreach (string[] sp in data.Skip(1))
            {
                iZeile += 1;
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    // Every debtor gets the start of the fiscal year as its booking day and the
                    // new client number.
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Values
                    // Rows are imported only if a Kundennr column is known. Without it, every row
                    // is skipped.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Kundennr", out int value_Int))
                    {
                        personenkonto.AltKonto = sp[value_Int].Replace("\"", "");
                        double fliesskomma;
                        // Numeric account numbers lose leading zeros through double. For example,
                        // "010005" becomes "10005".
                        if (double.TryParse(personenkonto.AltKonto, out fliesskomma))
                        {
                            personenkonto.AltKonto = fliesskomma.ToString();
                        }

                        // The old number is converted to the new chart of accounts. A result that
                        // is not numeric is not imported.
                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // Without a chart change, a non-numeric result is flagged Abgelehnt and
                        // added to the shared notice list. With a chart change, the row is dropped
                        // without a notice.
                        if (!double.TryParse(personenkonto.KONTO, out double konto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }

                        }

                        // A multiplier above 1 scales the number. For example, 10005 with a
                        // multiplier of 10 gives 100050. A multiplier of 1 or less leaves it
                        // unchanged.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The number must lie inside the debtor range of the new chart. If it does
                        // not, Error_Multiplizieren asks the user. OK puts the account on the
                        // notice list and skips the row. Any other answer ends the whole debtor
                        // import at once, without the final sort.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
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

                    // Name1 becomes both the short and the full designation. An empty Name1 is
                    // replaced by "automatische Anlage".
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name1", out value_Int))
                    {
                        personenkonto.KURZBEZ = sp[value_Int].Replace("\"", "");
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                        }
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out value_Int))
                    {
                        personenkonto.BEZEICHNUNG2 = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Strasse", out value_Int))
                    {
                        personenkonto.STRASSE = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Land", out value_Int))
                    {
                        // Every "DE" in the value is shortened to "D" for LAND. LandIsoCode takes
                        // the unchanged value only when it has exactly two characters. For
                        // example, "DE" gives LAND "D" and LandIsoCode "DE", while "Deutschland"
                        // sets only LAND.
                        personenkonto.LAND = sp[value_Int].Replace("\"", "").Replace("DE", "D");
                        if (sp[value_Int].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = sp[value_Int].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Plz", out value_Int))
                    {
                        personenkonto.PLZ = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out value_Int))
                    {
                        personenkonto.ORT = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UstIdNr", out value_Int))
                    {
                        personenkonto.USTID = sp[value_Int].Replace("\"", "");
                    }
                    #endregion

                    thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    // An error in a row, such as a column index beyond the row's length, goes to
                    // ErrorResult. "OK" skips the row; any other answer ends the import without
                    // sorting.
                    if (personenkonto.ErrorResult(ex, iZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            data.Clear();
            // The list is sorted numerically by KONTO. Every entry added here passed
            // Convert.ToInt64 in the range check above.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Kreditoren
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="ThirdPartyProvidersImport"></param>
        private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // 0 Konto
            // 1 Name1
            // 2 Name2
            // 3 Straße
            // 4 Land
            // 5 Postleitzahl
            // 6 Ort
            // 7 UstIdent

            //Datei einlesen
            List<string[]> data = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
            // This follows the same flow as Debitoren. It differs only in the Liefernr key column,
            // the creditor range check and the target list ListeStammKreditoren.
            int iZeile = 0;

            foreach (string[] sp in data.Skip(1))
            {
                iZeile += 1;
                Personenkonto personenkonto = new Personenkonto();

                try
                {
                    personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Values
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Liefernr", out int value_Int))
                    {
                        personenkonto.AltKonto = sp[value_Int].Replace("\"", "");

                        double fliesskomma;
                        if (double.TryParse(personenkonto.AltKonto, out fliesskomma))
                        {
                            personenkonto.AltKonto = fliesskomma.ToString();
                        }

                        personenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        // As with debtors, a non-numeric converted account goes onto the notice
                        // list only when no chart change is active.
                        if (!double.TryParse(personenkonto.KONTO, out double konto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                personenkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }

                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // Out-of-range creditor accounts are handled as for debtors. Any answer
                        // other than OK ends the creditor import without the final sort.
                        if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            if (personenkonto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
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

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name1", out value_Int))
                    {
                        personenkonto.KURZBEZ = sp[value_Int].Replace("\"", "");
                        if (string.IsNullOrEmpty(personenkonto.KURZBEZ))
                        {
                            personenkonto.KURZBEZ = "automatische Anlage";
                        }
                        personenkonto.BEZEICHNUNG = personenkonto.KURZBEZ;
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out value_Int))
                    {
                        personenkonto.BEZEICHNUNG2 = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Strasse", out value_Int))
                    {
                        personenkonto.STRASSE = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Land", out value_Int))
                    {
                        personenkonto.LAND = sp[value_Int].Replace("\"", "").Replace("DE", "D");
                        if (sp[value_Int].Replace("\"", "").Length == 2)
                        {
                            personenkonto.LandIsoCode = sp[value_Int].Replace("\"", "");
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Plz", out value_Int))
                    {
                        personenkonto.PLZ = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out value_Int))
                    {
                        personenkonto.ORT = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UstIdNr", out value_Int))
                    {
                        personenkonto.USTID = sp[value_Int].Replace("\"", "");
                    }
                    #endregion

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
                }
                catch (Exception ex)
                {
                    if (personenkonto.ErrorResult(ex, iZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            data.Clear();
            // The creditor list is sorted numerically by KONTO, as with debtors.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Sachkonten
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="ThirdPartyProvidersImport"></param>
        private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //Datei einlesen
            List<string[]> data = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
            int iZeile = 0;

            // No row is skipped up front, so a header line goes through the same checks as the
            // data rows.
            foreach (string[] sp in data)
            {
                iZeile += 1;
                Sachkonto sachkonto = new Sachkonto();
                // A fresh Unterkonto is created for each row. It is stored only when its
                // SATZARTUKTO equals "UK" after the row is processed.
                Unterkonto unterkonto = new Unterkonto();
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Values
                    // Rows are imported only if a Kontonr column is known.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Kontonr", out int value_Int))
                    {
                        sachkonto.AltKonto = sp[value_Int].Replace("\"", "");

                        double fliesskomma;
                        if (double.TryParse(sachkonto.AltKonto, out fliesskomma))
                        {
                            sachkonto.AltKonto = fliesskomma.ToString();
                        }

                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);

                        // A non-numeric converted account drops the row in both branches.
                        // Abgelehnt is set only on the local object, which is not stored anywhere.
                        if (!double.TryParse(sachkonto.KONTO, out double konto))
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

                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bezeichnung", out value_Int))
                    {
                        sachkonto.KURZBEZ = sp[value_Int].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = sachkonto.KURZBEZ;

                        #region Unterkonten

                        // A converted number containing '.' or ',' is read as an account plus a
                        // sub-account. For example, "1200.5" gives account "1200" and sub-account
                        // "5". The designation is handed to the sub-account and cleared on the
                        // main account. This split only happens when a Bezeichnung column exists.
                        string[] unterkonten;
                        if (sachkonto.KONTO.Contains("."))
                        {
                            unterkonten = sachkonto.KONTO.Split('.');
                        }
                        else if (sachkonto.KONTO.Contains(","))
                        {
                            unterkonten = sachkonto.KONTO.Split(',');
                        }
                        else
                        {
                            unterkonten = new string[] { };
                        }

                        if (unterkonten.Length > 1)
                        {
                            sachkonto.KONTO = unterkonten[0];
                            unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, unterkonten[1], sachkonto.BEZEICHNUNG, unterkonten[0]);

                            sachkonto.KURZBEZ = string.Empty;
                            sachkonto.BEZEICHNUNG = string.Empty;
                        }

                        #endregion
                    }

                    // Sachkonto_Nummern_Erweitern runs only when KONTO is numeric, which is the
                    // case after the split above.
                    if (double.TryParse(sachkonto.KONTO, out double fliesskommanumber))
                    {
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    #endregion

                    // Each surviving ledger account is stored. The sub-account is added next to it
                    // only if it was actually set up.
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    // Errors are handled as in the person readers. "OK" skips the row; any other
                    // answer ends the import without sorting.
                    if (sachkonto.ErrorResult(ex, iZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            data.Clear();
            // Both lists are sorted numerically by KONTO.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Verrechnungskonto
        /// </summary>
        /// <param name="path"></param>
        /// <param name="faktoren"></param>
        /// <param name="kontenrahmen_Alt"></param>
        /// <param name="ThirdPartyProvidersImport"></param>
        private void Verrechnungskonto(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            //0;12;4347523;3005;477.5;#;#;300120;;;;;
            //Soll;#;#;222;13;7575;200120;;;;;
            //Datei einlesen
            List<string[]> data = Faktoren.PrepareData(path, new string[1] { ";" }, encoding);
            int iZeile = 0;

            // Every row is processed, the header included. The header is recognized by the Kontonr
            // value "kontonr" and skipped there.
            foreach (string[] sp in data)
            {
                iZeile += 1;
                Buchung buchung = new Buchung();
                Unterkonto _Unterkonto = new Unterkonto();
                // str_Belegart stays empty when there is no Belegart column. In that case the
                // same-account check below never drops the row.
                string str_Belegart = string.Empty;
                int value_Int = 0;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    #region Values
                    // Missing optional columns leave their fields unset. Only Kontonr is required.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datensatz", out value_Int))
                    {
                        buchung.Buchungssatznummer = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegart", out value_Int))
                    {
                        //2008 04 037
                        str_Belegart = sp[value_Int].Replace("\"", "");
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Kontonr", out value_Int))
                    {
                        buchung.AltKonto = sp[value_Int].Replace("\"", "");
                        // The comparison is case-insensitive, so "Kontonr" or "KONTONR" in the
                        // account column marks the header row.
                        if (buchung.AltKonto.ToLower().Equals("kontonr"))
                        {
                            continue;
                        }

                        double fliesskomma2;
                        // Numeric account numbers are normalized through double. SkipKonto_Check
                        // then receives their whole-number form. For example, "01234" becomes
                        // "1234".
                        if (double.TryParse(buchung.AltKonto, out fliesskomma2))
                        {
                            buchung.AltKonto = fliesskomma2.ToString();
                        }

                        bool isSkipped = false;
                        if (double.TryParse(buchung.AltKonto, out double fliesskomma1))
                        {
                            isSkipped = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());
                        }
                        else
                        {
                            isSkipped = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }

                        // Accounts that the old chart marks for skipping drop the whole posting.
                        if (isSkipped)
                        {
                            continue;
                        }

                        // Ermitteln_Konto computes the new account from the old one, receiving the
                        // row's Unterkonto. A result flagged Abgelehnt drops the posting.
                        buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _Unterkonto).ToString();
                        if (buchung.Abgelehnt)
                        {
                            continue;
                        }
                    }
                    else
                    {
                        // Without a Kontonr column, no posting can be imported.
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Gegenkonto", out value_Int))
                    {
                        // Every lowercase "x" is removed from the counter-account. The raw value
                        // is kept in BU_FREIESFELD1. An empty value falls back to the clearing
                        // account Neu_Skr_VerrechnungsKonto before conversion.
                        buchung.AltGegenkonto = sp[value_Int].Replace("\"", "").Replace("x", string.Empty);
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        if (string.IsNullOrEmpty(buchung.AltGegenkonto))
                        {
                            buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }

                        double fliesskomma;
                        if (double.TryParse(buchung.AltGegenkonto, out fliesskomma))
                        {
                            buchung.AltGegenkonto = fliesskomma.ToString();
                        }

                        // The counter-account, converted to the new chart, is kept in
                        // BU_FREIESFELD2. It is used below for the same-account check and the
                        // carry-forward match.
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv);
                    }

                    // When the account equals the converted counter-account, a row with Belegart
                    // "o" (any case) is dropped. Otherwise the account is replaced by the clearing
                    // account. Without a Gegenkonto column this check never matches.
                    if (buchung.KONTO.Equals(buchung.BU_FREIESFELD2)) //Bugfix - betrifft nur kleinen Teil
                    {
                        if (str_Belegart.ToLower().Equals("o"))
                        {
                            continue;
                        }
                        buchung.KONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    // Empty Soll or Haben cells are skipped, so the amount stays 0 and no
                    // conversion is attempted.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Soll", out value_Int))
                    {
                        if (!string.IsNullOrEmpty(sp[value_Int].Replace("\"", "")))
                        {
                            buchung.BetragSoll = Convert.ToDouble(sp[value_Int].Replace("\"", ""));
                        }
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Haben", out value_Int))
                    {
                        if (!string.IsNullOrEmpty(sp[value_Int].Replace("\"", "")))
                        {
                            buchung.BetragHaben = Convert.ToDouble(sp[value_Int].Replace("\"", ""));
                        }
                    }

                    // Soll is used when it is non-zero; otherwise Haben is used with its sign
                    // flipped. For example, an empty Soll and a Haben of 477.5 give BETRAG -477.5.
                    // A row with neither amount ends at 0 and is dropped below.
                    if (buchung.BetragSoll != 0)
                    {
                        buchung.BETRAG = buchung.BetragSoll;
                    }
                    else if (buchung.BetragHaben != 0)
                    {
                        buchung.BETRAG = (buchung.BetragHaben * -1);
                    }

                    //Nullsalden ausfiltern
                    if (buchung.BETRAG == 0)
                    {
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Belegnr", out value_Int))
                    {
                        buchung.BELEGNR = sp[value_Int].Replace("\"", "");
                    }

                    // The date is parsed with Convert.ToDateTime. A value it cannot read throws,
                    // and ErrorResult then decides about the row.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Datum", out value_Int))
                    {
                        //24122008
                        buchung.BELEGDATUM = sp[value_Int].Replace("\"", "");
                        //Buchungen außerhalb des eigentlichen Wirtschaftsjahres werden um ein Wirtschaftsjahr zurückdatiert
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);

                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Text", out value_Int))
                    {
                        buchung.BUCHUNGSTEXT = sp[value_Int].Replace("\"", "").Replace(";", "");
                    }

                    // Mit dem Monatswert die korrekte Jahres und Monatszuordnung des Wirtschaftsjahres herstellen.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("Saldenperiode", out value_Int))
                    {
                        // 1-12 oder 13(Jahresabschlussbuchungen), 13-24(Jahresanfangsbuchungen)
                        buchung.WjMonat = Convert.ToInt32(sp[value_Int].Replace("\"", ""));
                        // Saldenperiode 0 is treated as period 1. BuchungsMonat returns the
                        // posting day for the period, and year and month are parsed back from its
                        // short date string.
                        if (buchung.WjMonat == 0)
                        {
                            buchung.WjMonat = 1;
                        }

                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();

                    }

                    // The VAT ID of the posting is taken over unchanged, apart from removing
                    // quotes.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("UstIdNr", out value_Int))
                    {
                        buchung.BUCH_USTID = sp[value_Int].Replace("\"", "");
                    }

                    // - SALDOVORTRAG
                    // o passiv
                    // o aktiv
                    // o tbl_konto_Saldoart
                    double helper_SV_Konto = Convert.ToInt64(Convert.ToDouble(buchung.KONTO));
                    // The whole-number account, or the converted counter-account, is compared with
                    // Neu_Skr_Sv_Sach, Neu_Skr_Sv_Deb and Neu_Skr_Sv_Kred, in that order. The
                    // first match sets BUCHUNGSSL "7", copies BETRAG into BetragSaldovortrag and
                    // uses the matched account as GEGENKONTO. All other postings get "4" and the
                    // clearing account.
                    if (helper_SV_Konto == faktoren.Neu_Skr_Sv_Sach || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Sach.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString();
                    }
                    else if (helper_SV_Konto == faktoren.Neu_Skr_Sv_Deb || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Deb.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString();
                    }
                    else if (helper_SV_Konto == faktoren.Neu_Skr_Sv_Kred || buchung.BU_FREIESFELD2 == faktoren.Neu_Skr_Sv_Kred.ToString())
                    {
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                        buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString();
                    }
                    else
                    {
                        buchung.BUCHUNGSSL = "4";
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                    }

                    #endregion

                    // A posting whose account equals its final GEGENKONTO is dropped. One example
                    // is a posting on the clearing account that was given the clearing account as
                    // its counter-account.
                    if (buchung.KONTO.Equals(buchung.GEGENKONTO))
                    {
                        continue;
                    }

                    //Ergebnis
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // Errors are handled as in the other readers. "OK" skips the row, and any
                    // other answer ends the posting import, keeping the postings added so far.
                    if (buchung.ErrorResult(ex, iZeile).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }

            // The postings stay in file order and are not sorted, unlike the master-data lists.
            data.Clear();
        }
    }
}
