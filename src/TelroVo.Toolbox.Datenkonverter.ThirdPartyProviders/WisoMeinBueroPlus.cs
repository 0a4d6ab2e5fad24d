/*
 * Detects one kind of audit export and turns it into client, account and posting data for the
 * import object. CanConvert and SetControls decide whether this provider applies.
 * MandantenstammAusWirtschaftsjahr builds the client record from the client CSV, the fiscal-year
 * period in index.xml and key rows of the chart of accounts. DatenEinlesen then selects the chart
 * and postings CSVs and must run DatenfelderErmitteln first, because Konten and Buchungen find
 * every named column through the two name-to-position dictionaries it stores on
 * thirdPartyProvidersImport. All CSV reads use the settable encoding property.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
     /// <summary>
     /// Besides the encoding and three settable flags, every result is written into objects the
     /// caller passes in: the client list that is returned, or the lists and dictionaries on
     /// thirdPartyProvidersImport.
     /// </summary>
     class WisoMeinBueroPlus : IThirdPartyProvider
     {
        /// <summary>
        /// Code page 1252 is the default for every ReadAllLines and PrepareData call in this class;
        /// GetEncoding(1252) needs no extra provider registration on .NET Framework, and a caller
        /// can swap the encoding before reading if an export uses another one.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
       
        #region Aufbereitungsart
        /// <summary>
        /// Fixed label for this provider; it is a constant and is not derived from the export
        /// files.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "BSL 4"; }
        }
        #endregion
        #region Automatically
        /// <summary>
        /// This flag, cbx_Aufbereitung_Enabled and Buchungskreisverwaltung can be set by the
        /// caller, unlike the properties below, which always return the same constant.
        /// </summary>
        public bool Automatically { get; set; }
        #endregion
        #region Aufbereitung aufgerufen
        public bool cbx_Aufbereitung_Enabled { get; set; }
        #endregion
        #region DatenVerwaltung
        #region Buchungskreisverwaltung
        public bool Buchungskreisverwaltung { get; set; }
        #endregion
        #region Controlling_Verwaltung
        /// <summary>
        /// Constant false, independent of what the export contains; Steuerschluessel_Verwaltung
        /// below behaves the same way.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        #endregion
        #region Steuerschluessel_Verwaltung
        public bool Steuerschluessel_Verwaltung { get { return false; } }
        #endregion
        #endregion
        #region Buttons (CheckBox)
        #region Anlagenbuchhaltung
        /// <summary>
        /// Options come as constant _Enabled/_Checked pairs for the caller's controls; asset
        /// accounting returns false for both.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }
        public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }
        #endregion
        #region Buchungen
        /// <summary>
        /// Postings, debtors, ledger accounts and creditors return true for both; in DatenEinlesen
        /// the matching faktoren flags then decide which CSV files are actually loaded.
        /// </summary>
        public bool chk_Buchungen_Enabled { get { return true; } }
        public bool chk_Buchungen_Checked { get { return true; } }
        #endregion
        #region Debitoren
        public bool chk_Debitoren_Enabled { get { return true; } }
        public bool chk_Debitoren_Checked { get { return true; } }
        #endregion
        #region Finanzbuchhaltung
        public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }
        public bool chk_Finanzbuchhaltung_Checked { get { return true; } }
        #endregion
        #region Kreditoren
        public bool chk_Kreditoren_Enabled { get { return true; } }
        public bool chk_Kreditoren_Checked { get { return true; } }
        #endregion
        #region Mandant
        /// <summary>
        /// Client data is the one option that reports checked true while enabled is false.
        /// </summary>
        public bool chk_Mandant_Enabled { get { return false; } }
        public bool chk_Mandant_Checked { get { return true; } }
        #endregion
        #region OpListen
        /// <summary>
        /// Open-item lists and balance lists are off in both states; this class reads no files for
        /// them.
        /// </summary>
        public bool chk_OpListen_Enabled { get { return false; } }
        public bool chk_OpListen_Checked { get { return false; } }
        #endregion
        #region Sachkonten
        public bool chk_Sachkonten_Enabled { get { return true; } }
        public bool chk_Sachkonten_Checked { get { return true; } }
        #endregion
        #region SaldenListen
        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }
        #endregion
        #region Dokumente_Aufbereiten
        public bool Dokumente_Aufbereiten { get { return false; } }
        #endregion
        #region FreieFelder
        public bool FreieFelder { get { return false; } }
        #endregion
        #region skipKonten
        /// <summary>
        /// The only true flag outside the checkbox pairs; Buchungen separately asks
        /// kontenrahmen_Alt.SkipKonto_Check for every account and contra account.
        /// </summary>
        public bool skipKonten_Standard { get { return true; } }
        #endregion
        #region Praefix
        #region Freischalten
        /// <summary>
        /// Prefix handling is switched off: both prefix modes return false for checked and enabled,
        /// and the debtor and creditor prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten { get { return false; } }
        #endregion
        #region Checked
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        #endregion
        #region Enabled
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        #endregion
        #region Value
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        #endregion
        #endregion
        #endregion
        #region NameDerKlasse
        /// <summary>
        /// ToString is not overridden here, so this yields the full type name, e.g.
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.WisoMeinBueroPlus; callers use
        /// Split('.').Last() on it to get the bare class name for Mandant.Provider and error texts.
        /// </summary>
        public string NameDerKlasse
        {
            get { return ToString(); }
        }
        #endregion
        #region CanConvert
        /// <summary>
        /// Returns true only when the given paths include a file whose lower-cased name contains
        /// 'gobdbuchungssaetze' and one whose name contains 'gobdkontenplan'; e.g.
        /// GoBDBuchungssaetze.csv plus GoBDKontenplan.csv gives true, either one alone gives false.
        /// Only the file name is tested, not the folder or whether the file exists.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            string gobd_buchungssaetze = "gobdbuchungssaetze";
            string gobd_kontenplan = "gobdkontenplan";
            bool result_gobd_buchungssaetze = false;
            bool result_gobd_kontenplan = false;
            // Both flags only ever change from false to true, so order and duplicates in the list
            // do not matter, and a single name containing both substrings satisfies both checks.
            foreach (var f in FremdanbieterInfos)
            {
                FileInfo infoFile = new FileInfo(f);
                if (infoFile.Name.ToLower().Contains(gobd_buchungssaetze))
                {
                    result_gobd_buchungssaetze = true;
                }
                if(infoFile.Name.ToLower().Contains(gobd_kontenplan))
                {
                    result_gobd_kontenplan = true;
                }
            }
            if (result_gobd_buchungssaetze && result_gobd_kontenplan)
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        #endregion
        #region EmbeddedPorvider
        /// <summary>
        /// Returns the two provider display names this class handles; a new list is built on every
        /// call, so a caller may change the result without affecting later calls.
        /// </summary>
        public List<string> EmbeddedProvider()
        {
            List<string> Providerlist = new List<string>
            {
                "Wiso Mein Büro-Plus",
                "Orgamax"
            };
            return Providerlist;
        }
        #endregion
        #region SetControls
        /// <summary>
        /// True when ProviderName equals one of the EmbeddedProvider names exactly; string ==
        /// compares ordinally and case-sensitively, so a name that differs only in case or has
        /// trailing spaces gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool result = false;
            foreach (var p in EmbeddedProvider())
            {
                if (p == ProviderName)
                {
                    result = true;
                    break;
                }
            }
            return result;
        }
        #endregion
        #region MandantenstammAusWirtschaftsjahr
        /// <summary>
        /// Builds one client record for the export below PathZeitraum and returns it as a
        /// one-element list. The stages run in a fixed order: optional manual detection, rejection
        /// of several client files, the client CSV fields, the fiscal-year period from index.xml,
        /// account parameters from the chart of accounts, and finally values saved in
        /// dtb_mandant2.csv. Each stage catches its own exceptions, so a failure in one stage does
        /// not stop the later ones.
        /// </summary>
        public List<Common.Parameter.Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Common.Parameter.Faktoren faktoren)
        {
            Common.Parameter.Analyse analyse = new Common.Parameter.Analyse();
            List<Common.Parameter.Mandantenstamm> list_StammM = new List<Common.Parameter.Mandantenstamm>();
            FileInfo infoFile;
            string f;
            List<string> list = new List<string>();
            // This single Mandantenstamm object is filled by every stage below and is the only
            // element ever added to the result list.
            Common.Parameter.Mandantenstamm Mandant = new Common.Parameter.Mandantenstamm();
            
            // Only the literal 'manuell' triggers the manual check, which receives Mandant and
            // whose outcome is read from Mandant.Result afterwards; any other value, including
            // null, marks the record usable straight away.
            if (ErkennungArt == "manuell")
            {
                analyse.FremdanbieterCheckManuell(ProviderName, PathZeitraum, Mandant);
            }
            else { Mandant.Result = true; }
            
            // With Result false and ErrorResult returning 'OK', the method returns early with an
            // empty client number. With any other ErrorResult value it falls through: the reading
            // block is skipped, but the dtb_mandant2.csv step still runs.
            if (Mandant.Result == false)
            {
                if (analyse.ErrorResult(ProviderName).ToString() == "OK")
                {
                    Mandant.Mandantennummer = string.Empty;
                    list_StammM.Add(Mandant);
                    return list_StammM;
                }
            }

            if (Mandant.Result)
            {
                #region Year Check
                List<string> list_gobd_mandant = new List<string>();
                // Client files in every subfolder count; two or more mean the folder holds several
                // exports, and this method rejects that case.
                list_gobd_mandant = Directory.EnumerateFiles(PathZeitraum, "*gobdmandant.csv".ToLower(), SearchOption.AllDirectories).ToList();
                if (list_gobd_mandant.Count > 1)
                {
                    // The file count and the bare class name go to the error call; the record is
                    // then returned with Result false and an empty client number, so the caller
                    // gets no usable client.
                    Mandant.Error_AnzahlJahre_Result(list_gobd_mandant.Count, NameDerKlasse.Split('.').Last()).ToString();
                    list_gobd_mandant.Clear();
                    Mandant.Mandantennummer = string.Empty;
                    Mandant.Result = false;
                    list_StammM.Add(Mandant);
                    return list_StammM;
                }
                #endregion
                try
                {
                    // After the check above at most one client file is left, so this loop normally
                    // runs once.
                    foreach (var file_Mandant in Directory.EnumerateFiles(PathZeitraum, "*gobdmandant.csv", SearchOption.AllDirectories))
                    {
                        infoFile = new FileInfo(file_Mandant);
                        string ss = infoFile.Name.ToLower();
                        f = infoFile.FullName;
                        #region Mandantenstamm
                        try
                        {
                            list = File.ReadAllLines(f, encoding).ToList();
                            // Row 0 is the header. Every further row overwrites the same fields,
                            // so with several data rows the last one wins. Columns 0 to 9, 11 and
                            // 12 are mapped, column 10 is not read, and all double quotes are
                            // removed. A row with fewer than 13 fields throws, and the catch below
                            // reports it while keeping the fields set before the failure.
                            for (int i = 1; i < list.Count; i++)
                            {
                                string[] data = list[i].Split(';');
                                Mandant.Name1 = data[0].Replace("\"", "");
                                Mandant.Name2 = data[1].Replace("\"", "");
                                // The short name is always a copy of Name1.
                                Mandant.Kurzbezeichnung = Mandant.Name1;
                                Mandant.Gegenstand = data[2].Replace("\"", "");
                                Mandant.Strasse = data[3].Replace("\"", "");
                                Mandant.EuLand = data[4].Replace("\"", "");
                                Mandant.Plz = data[5].Replace("\"", "");
                                Mandant.Ort = data[6].Replace("\"", "");
                                Mandant.Telefon1 = data[7].Replace("\"", "");
                                Mandant.Fax = data[8].Replace("\"", "");
                                Mandant.Email = data[9].Replace("\"", "");
                                Mandant.UstID = data[11].Replace("\"", "");
                                Mandant.SteuerNummer = data[12].Replace("\"", "");                                
                                Mandant.PathOriginalFibu = infoFile.DirectoryName;
                                // Provider receives the bare class name from NameDerKlasse, e.g.
                                // WisoMeinBueroPlus.
                                Mandant.Provider = NameDerKlasse.Split('.').Last();
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure on one client file is shown to the user, and reading
                            // continues with the next file and the later stages.
                            System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                        }                       
                        #endregion
                    }
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }
                #region index.xml
                try
                {
                    // Each index.xml found sets PathOriginalFibu to its own folder, overwriting
                    // the client-file folder, and recomputes the fiscal-year fields, so with
                    // several index files the last one processed decides.
                    foreach (var file_Index in Directory.EnumerateFiles(PathZeitraum, "index.xml", SearchOption.AllDirectories))
                    {
                        List<string> URL_List = new List<string>();
                        infoFile = new FileInfo(file_Index);
                        Mandant.PathOriginalFibu = infoFile.DirectoryName;
                        // This first load only collects the text of every URL element into a list;
                        // a load or parse failure here is swallowed and leaves the list empty.
                        System.Xml.XmlDocument x = new System.Xml.XmlDocument();
                        try
                        {
                            x.Load(infoFile.FullName);
                            System.Xml.XmlNodeList l = x.DocumentElement.GetElementsByTagName("URL");
                            for (int i = 0; i < l.Count; i++)
                            {
                                URL_List.Add(l[i].InnerXml);
                            }
                            // Sorting fixes the order in which tables are tried below, so the
                            // period comes from the first URL in sorted order whose table has a
                            // usable From/To pair.
                            URL_List = URL_List.OrderBy(q => q).ToList();
                        }
                        catch (Exception)
                        {

                        }
                        
                        Zeitraum zeitraum = new Zeitraum();
                        List<Zeitraum> ListZeitraum = new List<Zeitraum>();

                        System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                        // Loaded a second time without an inner catch: a broken index.xml throws
                        // here, and the outer handler reports it.
                        xmlDoc.Load(infoFile.FullName);
                        // Selects every Table element below any Media element, at any depth.
                        System.Xml.XmlNodeList nodes = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            for (int i = 0; i < URL_List.Count; i++)
                            {
                                foreach (System.Xml.XmlNode node in nodes)
                                {
                                    // Pairs each sorted URL with the Table carrying the same URL
                                    // text; if a Table has no URL child, the exception is caught
                                    // by the handler around the whole URL loop, which ends the
                                    // search.
                                    if ((node.SelectSingleNode("URL").InnerText ?? "") == (URL_List[i] ?? ""))
                                    {
                                        System.Xml.XmlNode Validity = node.SelectSingleNode("Validity");
                                        try
                                        {
                                            // Walks the children of Validity and keeps the first
                                            // one that has both a From and a To value. A child
                                            // missing either throws inside the inner try and is
                                            // skipped by continue, and break stops after one
                                            // period per table. A table with no Validity element
                                            // throws on ChildNodes, which the catch below ignores.
                                            foreach (System.Xml.XmlNode node_Validity in Validity.ChildNodes)
                                            {
                                                zeitraum = new Zeitraum();
                                                zeitraum.Datei = URL_List[i];
                                                try
                                                {
                                                    zeitraum.Anfang = node_Validity.SelectSingleNode("From").InnerText;
                                                    zeitraum.Ende = node_Validity.SelectSingleNode("To").InnerText;
                                                }
                                                catch (Exception)
                                                {
                                                    continue;
                                                }
                                                ListZeitraum.Add(zeitraum);
                                                break;
                                            }
                                        }
                                        catch (Exception)
                                        {

                                        }

                                    }
                                }
                            }
                        }
                        catch (Exception)
                        {

                        }
                        
                        // Only the first collected period is used, joined as 'From;To'. If no
                        // table produced a period, dates[0] throws ArgumentOutOfRangeException,
                        // the outer handler shows the message, and all fiscal-year fields stay
                        // unset.
                        List<string> dates = new List<string>();
                        foreach (var p in ListZeitraum)
                        {
                            dates.Add(p.Anfang + ";" + p.Ende);
                            break;
                        }
                        string[] Zeitraum_Parts = dates[0].Split(';');
                        // In custom formats '/' stands for the culture's date separator, which is
                        // '.' for de-DE, so 'dd/MM/yyyy' accepts a value like '01.01.2023'; the
                        // other patterns allow a time part after the date.
                        string[] formats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss",
                                     "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt",
                                     "M/d/yyyy h:mm", "M/d/yyyy h:mm",
                                     "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                        DateTime MyDateTimeStart;
                        // Only the start value decides the layout; the end value is always cut at
                        // the same positions as the start.
                        if (DateTime.TryParseExact(Zeitraum_Parts[0], formats, new System.Globalization.CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out MyDateTimeStart))
                        {
                            // Dotted layout: day, month and year are cut at positions 0, 3 and 6,
                            // so '01.01.2023' gives day '01', month '01' and year '2023'. WjBeginn
                            // and WjEnde keep the original text, including any time part.
                            Mandant.WjBeginn = Zeitraum_Parts[0];
                            Mandant.WjBeginnTag = Zeitraum_Parts[0].Substring(0, 2);
                            Mandant.WjBeginnMonat = Zeitraum_Parts[0].Substring(3, 2);
                            Mandant.WjBeginnJahr = Zeitraum_Parts[0].Substring(6, 4);
                            // Jahr is the year in which the period starts, so a period from
                            // 01.07.2023 to 30.06.2024 gives '2023'.
                            Mandant.Jahr = Mandant.WjBeginnJahr;
                            Mandant.WjEnde = Zeitraum_Parts[1];
                            Mandant.WjEndeTag = Zeitraum_Parts[1].Substring(0, 2);
                            Mandant.WjEndeMonat = Zeitraum_Parts[1].Substring(3, 2);
                            Mandant.WjEndeJahr = Zeitraum_Parts[1].Substring(6, 4);
                        }
                        else
                        {
                            // Otherwise the value is read as compact year-month-day digits:
                            // '20230101' gives year '2023', month '01', day '01' and WjBeginn
                            // '01.01.2023'. A value shorter than eight characters throws here and
                            // is reported by the outer handler.
                            Mandant.WjBeginnTag = Zeitraum_Parts[0].Substring(6, 2);
                            Mandant.WjBeginnMonat = Zeitraum_Parts[0].Substring(4, 2);
                            Mandant.WjBeginnJahr = Zeitraum_Parts[0].Substring(0, 4);
                            Mandant.Jahr = Mandant.WjBeginnJahr;
                            Mandant.WjBeginn = Mandant.WjBeginnTag + "." + Mandant.WjBeginnMonat + "." + Mandant.WjBeginnJahr;
                            Mandant.WjEndeTag = Zeitraum_Parts[1].Substring(6, 2);
                            Mandant.WjEndeMonat = Zeitraum_Parts[1].Substring(4, 2);
                            Mandant.WjEndeJahr = Zeitraum_Parts[1].Substring(0, 4);
                            Mandant.WjEnde = Mandant.WjEndeTag + "." + Mandant.WjEndeMonat + "." + Mandant.WjEndeJahr;
                        }
                    }
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }
                #endregion
                #region SkrParameter
                try
                {
                    List<string> list_gobdkontenplan = new List<string>();
                    List<string> lines_gobdkontenplan = new List<string>();
                    // Only the first chart-of-accounts file found is read. Its rows are scanned
                    // seven times, once per account kind, and each scan stops at the first row
                    // whose description column starts with the given lower-case prefix.
                    list_gobdkontenplan = Directory.EnumerateFiles(PathZeitraum, "gobdkontenplan.csv".ToLower(), SearchOption.AllDirectories).ToList();
                    if (list_gobdkontenplan.Count > 0)
                    {
                        // DatensatzArt is the column that holds the account description;
                        // ArrayElement is the column that holds the account number.
                        int DatensatzArt = 3;
                        int ArrayElement = 0;
                        string[] strDatensatzart;
                        string Bank = string.Empty;
                        string Deb_Sammel = string.Empty;
                        string Durchlauf = string.Empty;
                        string Kasse = string.Empty;
                        string SVortrag_SV_Sachkonten = string.Empty;
                        string Erloese = string.Empty;
                        string SVortrag_SV_Kreditoren = string.Empty;
                        lines_gobdkontenplan = File.ReadAllLines(list_gobdkontenplan[0].ToString(), encoding).ToList();
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            // Only the header row is inspected: if its column 3 starts with
                            // 'beschreibung', the description is column 3, otherwise column 4. The
                            // loop walks all rows but acts only on row 0.
                            if (j == 0)
                            {
                                strDatensatzart = lines_gobdkontenplan[j].Split(';');
                                if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("beschreibung"))
                                { DatensatzArt = 3; }
                                else
                                { DatensatzArt = 4; }
                            }
                        }

                        //Bank
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            // The header row is scanned too, but it matches only if its own text
                            // starts with the prefix. A row with too few columns throws, and the
                            // catch at the end then reports it and skips SkrParameter and the
                            // length settings entirely.
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("bank"))
                            {
                                Bank = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                // The round trip through Int64 removes leading zeros, e.g.
                                // '001800' becomes '1800'; a non-numeric number column throws and
                                // ends the whole parameter step.
                                Bank = Convert.ToString(Convert.ToInt64(Bank));
                                break;
                            }
                        }
                        //Debitoren-Sammelkonto
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            // Same scan for Deb_Sammel, using the first description that starts
                            // with 'forderungen aus'.
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("forderungen aus"))
                            {
                                Deb_Sammel = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                Deb_Sammel = Convert.ToString(Convert.ToInt64(Deb_Sammel));
                                break;
                            }
                        }
                        //Durch
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            // Same scan for Durchlauf, using the first description that starts
                            // with 'geldtransit'.
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("geldtransit"))
                            {
                                Durchlauf = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                Durchlauf = Convert.ToString(Convert.ToInt64(Durchlauf));
                                break;
                            }
                        }
                        //Kasse
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            // Same scan for Kasse, using the first description that starts with
                            // 'kasse'.
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("kasse"))
                            {
                                Kasse = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                Kasse = Convert.ToString(Convert.ToInt64(Kasse));
                                break;
                            }
                        }
                        //Erloese
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            // Erloese holds the number of the first row whose description starts
                            // with 'edv'.
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("edv"))
                            {
                                Erloese = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                Erloese = Convert.ToString(Convert.ToInt64(Erloese));
                                break;
                            }
                        }
                        //Saldenvortrag Sachkonten
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            // The prefix contains 'ä', so it matches only when the file is decoded
                            // with the right encoding; with a wrong code page the value stays
                            // empty.
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("saldenvorträge, sachkonten"))
                            {
                                SVortrag_SV_Sachkonten = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                SVortrag_SV_Sachkonten = Convert.ToString(Convert.ToInt64(SVortrag_SV_Sachkonten));
                                break;
                            }
                        }
                        //Kreditoren
                        for (int j = 0; j < lines_gobdkontenplan.Count; j++)
                        {
                            // Same scan for the creditor value, using the first description that
                            // starts with 'verbindlichkeiten aus'.
                            strDatensatzart = lines_gobdkontenplan[j].Split(';');
                            if (strDatensatzart.ElementAt(DatensatzArt).Replace("\"", string.Empty).ToLower().StartsWith("verbindlichkeiten aus"))
                            {
                                SVortrag_SV_Kreditoren = lines_gobdkontenplan[j].Split(';').ElementAt(ArrayElement).Replace("\"", string.Empty);
                                SVortrag_SV_Kreditoren = Convert.ToString(Convert.ToInt64(SVortrag_SV_Kreditoren));
                                break;
                            }
                        }                       
                        // A value whose prefix matched no row is passed as an empty string;
                        // SkrParameter receives Mandant itself together with the seven numbers.
                        Mandant.SkrParameter(Mandant, Bank, Deb_Sammel, Durchlauf, Kasse, Erloese, SVortrag_SV_Sachkonten, SVortrag_SV_Kreditoren);
                        // Person accounts get one digit more than ledger accounts, e.g. a ledger
                        // length of '4' gives '5', and the two Art_ texts record how each length
                        // was obtained. A non-numeric length throws and is reported by the
                        // catch.
                        if (!string.IsNullOrEmpty(Mandant.LaengeSachkonten))
                        {
                            Mandant.LaengePersonenkonten = Convert.ToString((Convert.ToInt32(Mandant.LaengeSachkonten) + 1));
                            Mandant.Art_Laenge_Sachkonten = "ermittelt";
                            Mandant.Art_Laenge_Personenkonten = "Sachkonten +1";
                        }                    
                    }                    
                    list_gobdkontenplan.Clear();
                    lines_gobdkontenplan.Clear();                  
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Hinweis Mandantenstamm", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                }
                #endregion
            }

            List<string> mandant2_dtd = new List<string>();
            // Runs whether or not the earlier stages succeeded. When dtb_mandant2.csv exists
            // anywhere below PathZeitraum, its path list goes to MandantenstammGespeichert
            // together with the record, as the last step before returning.
            mandant2_dtd = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (mandant2_dtd.Count > 0)
            {
                Mandant.MandantenstammGespeichert(Mandant, mandant2_dtd);

            }
            list_StammM.Add(Mandant);
            return list_StammM;
        }

        #endregion
        #region DatenEinlesen
        /// <summary>
        /// Finds the chart-of-accounts and postings CSVs below faktoren.Path_Import, reads the
        /// column layout from index.xml, then converts accounts before postings. A file is chosen
        /// only when the matching faktoren option is on; with several matching files, the last one
        /// enumerated is used. All results are added to the lists on thirdPartyProvidersImport.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, Common.Parameter.Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fileInfo;
            string kontenplan_path = string.Empty;
            string buchungssaetze_path = string.Empty;
            foreach (var exportFile in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv".ToLower(), SearchOption.AllDirectories))
            {
                fileInfo = new FileInfo(exportFile);
                string Name = fileInfo.Name.ToLower();

                // Because of the else, a name containing 'kontenplan' is never taken as a postings
                // file; the lower-cased name is compared, so case does not matter.
                if (Name.Contains("kontenplan"))
                {
                    if (faktoren.Chk_Debitoren || faktoren.Chk_Kreditoren || faktoren.Chk_Sachkonten)
                    {
                        kontenplan_path = fileInfo.FullName;
                    }
                }
                else if (Name.Contains("buchungssaetze"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        buchungssaetze_path = fileInfo.FullName;
                    }
                }
            }
            // Must run before Konten and Buchungen because it replaces both column dictionaries
            // they use for every field lookup; without an index.xml the dictionaries stay empty,
            // every KONTO lookup fails, and all rows are skipped.
            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
            if (!string.IsNullOrEmpty(kontenplan_path))
            {
                // Accounts are converted first, so the ledger and sub-account lists are complete
                // before any posting is read.
                Konten(kontenplan_path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(buchungssaetze_path))
            {
                Buchungen(buchungssaetze_path, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        #endregion
        #region DatenfelderErmitteln
        /// <summary>
        /// Rebuilds Dict_Buchungen and Dict_Kontenplan from the first index.xml below
        /// faktoren.Path_Import, mapping each column name of the postings and chart tables to its
        /// position. Positions count only the children of VariableLength that have a Name, in
        /// document order, e.g. KONTO, GEGENKONTO, BETRAG give 0, 1 and 2. A repeated name keeps
        /// its first position while the counter still advances.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Common.Parameter.Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kontenplan = new Dictionary<string, int>();

            string file_IndexXml = "index.xml";
            List<string> index_file = new List<string>();
            index_file = Directory.EnumerateFiles(faktoren.Path_Import, file_IndexXml.ToLower(), SearchOption.AllDirectories).ToList();
            // Without any index.xml nothing is reported and both dictionaries stay empty.
            if (index_file.Count > 0)
            {
                // DirectoryInfo is used only to get the full path of the found file; File.Exists
                // then confirms that the path is a file.
                DirectoryInfo value = new DirectoryInfo(index_file.First());

                if (File.Exists(Path.Combine(value.FullName)))
                {
                    System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                    try
                    {
                        xmlDoc.Load(Path.Combine(value.FullName));
                        System.Xml.XmlNode node;
                        System.Xml.XmlNodeList nodes = xmlDoc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (System.Xml.XmlNode tableNode in nodes)
                        {
                            // A table whose URL contains 'buchungssaetze' feeds the postings map;
                            // if its URL also contains 'kontenplan', the same table feeds the
                            // chart map below as well.
                            if ((tableNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buchungssaetze"))
                            {
                                node = tableNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (System.Xml.XmlNode item in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();                                        
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            // A child without a Name element is skipped without
                                            // advancing the index, so positions follow named
                                            // columns only.
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, index);
                                        }
                                        index++;
                                    }
                                }
                                catch (Exception)
                                {
                                    // A table without VariableLength throws on ChildNodes;
                                    // continue then also skips the chart check for that table and
                                    // moves on to the next one.
                                    continue;
                                }
                            }
                            if ((tableNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kontenplan"))
                            {
                                node = tableNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int index = 0;
                                    foreach (System.Xml.XmlNode item in node.ChildNodes)
                                    {
                                        Datenfeld datenfeld = new Datenfeld();
                                        try
                                        {
                                            datenfeld.Feld = item.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception)
                                        {
                                            continue;
                                        }
                                        if (!thirdPartyProvidersImport.Dict_Kontenplan.ContainsKey(datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kontenplan.Add(datenfeld.Feld, index);
                                        }
                                        index++;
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
                        // Any load or parse error ends the mapping and leaves the dictionaries
                        // with whatever was added so far.
                        System.Windows.Forms.MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                    }
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }
                index_file.Clear();
            }
        }
        #endregion
        #region Konten
        /// <summary>
        /// Turns each chart-of-accounts row after the header into a ledger account, or into a
        /// ledger account plus a sub-account when the converted number contains a dot. Rows are
        /// skipped when the number is missing, the description is empty or the number lies above
        /// faktoren.Neu_Skr_Bis_Sachkonten; unusable numbers are recorded as rejected unless a
        /// chart-of-accounts change is active. Both result lists are sorted numerically at the end.
        /// </summary>
        private void Konten(string path, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits the file on ';' using this class's encoding; the header in row 0
            // is skipped by the loop.
            List<string[]> list_Row_Kontenplan = Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int index_Datensatz = 0;
            foreach (var row_Kontenplan in list_Row_Kontenplan.Skip(1))
            {
                index_Datensatz++;
                Common.Parameter.Sachkonto stammSachkonto = new Common.Parameter.Sachkonto();
                Common.Parameter.Unterkonto stammUnterkonto = new Common.Parameter.Unterkonto();
                try
                {
                    #region Umrechung Algorithmus neu
                    //Neuer Ermittlungsalgorithmus Kontonehmer/Altkonto Kontenplan
                    stammSachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    // Master records take the fiscal-year start from faktoren as their
                    // BUCHUNGSDATUMTAG and the new client number.
                    stammSachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int index;

                    if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("KONTO", out index))
                    {
                        // A numeric value is normalised through double, so '"0001200"' loses its
                        // quotes and becomes '1200'; non-numeric text is passed on unchanged.
                        stammSachkonto.AltKonto = row_Kontenplan[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(stammSachkonto.AltKonto, out result))
                        {
                            stammSachkonto.AltKonto = result.ToString();
                        }                       
                        // The old number is mapped through the old chart of accounts; a
                        // non-numeric result sends the row to the rejection branch below.
                        stammSachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(stammSachkonto.AltKonto, faktoren.KrWechselAktiv);
                        double sachkonto;
                        if (double.TryParse(stammSachkonto.KONTO, out sachkonto))
                        {
                            if (thirdPartyProvidersImport.Dict_Kontenplan.TryGetValue("BESCHREIBUNG", out index))
                            {
                                // When the description column holds '0', the field three columns
                                // to its left is used instead; an empty description drops the row
                                // without recording it.
                                stammSachkonto.KURZBEZ = row_Kontenplan[index].Replace("\"", "");
                                if (stammSachkonto.KURZBEZ == "0")
                                {
                                    stammSachkonto.KURZBEZ = row_Kontenplan[index - 3].Replace("\"", "");
                                }
                                if (stammSachkonto.KURZBEZ == "")
                                {
                                    continue;
                                }
                                stammSachkonto.BEZEICHNUNG = stammSachkonto.KURZBEZ;
                            }
                            #region Unterkonto
                            // A converted number like '1200.1' is split: 1200 stays the ledger
                            // account, and '1' becomes a sub-account under it that takes the
                            // description, while the ledger account's names are cleared.
                            string[] value = stammSachkonto.KONTO.Split('.');
                            if (value.Length > 1)
                            {
                                stammSachkonto.KONTO = value[0];
                                stammUnterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, value[1], stammSachkonto.BEZEICHNUNG, value[0]);
                                stammSachkonto.KURZBEZ = "";
                                stammSachkonto.BEZEICHNUNG = "";
                            }
                            #endregion
                        }
                        else
                        {
                            // With a chart change active, unconvertible accounts are dropped
                            // silently; otherwise they are marked Abgelehnt and listed for the
                            // user.
                            if (!faktoren.KrWechselAktiv)
                            {
                                stammSachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(stammSachkonto);
                            }
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    
                    // Sachkonto_Nummern_Erweitern runs before the range check, so the check sees
                    // whatever number it leaves in KONTO.
                    if (double.TryParse(stammSachkonto.KONTO, out double result_sachkonto))
                    {
                        stammSachkonto.Sachkonto_Nummern_Erweitern(stammSachkonto, faktoren);
                    }
                    else
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            stammSachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(stammSachkonto);
                        }
                        continue;
                    }

                    // Numbers above the ledger range end are not added, and neither is a
                    // sub-account built for them.
                    if (Convert.ToInt64(stammSachkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                    {
                        continue;
                    }

                    stammSachkonto.TypKonto = "S";
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(stammSachkonto);
                    // Only a sub-account whose SATZARTUKTO is 'UK' is kept; rows without a dot
                    // never call UnterkontoSachkontoErmitteln.
                    if (stammUnterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(stammUnterkonto);
                    }

                    #endregion
                }
                catch (Exception ex)
                {
                    // ErrorResult decides for each failed row: 'OK' moves on to the next row,
                    // anything else ends the method at once, which also skips the sorting below.
                    if (stammSachkonto.ErrorResult(ex, index_Datensatz).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            list_Row_Kontenplan.Clear();

            // Sorted by numeric value rather than text, so '900' comes before '1200'.
            IOrderedEnumerable<Common.Parameter.Sachkonto> orderedEnum = from StammSachkonten in thirdPartyProvidersImport.ListeStammSachkonten
                                                                                orderby Convert.ToInt64(StammSachkonten.KONTO)
                                                                                select StammSachkonten;
            thirdPartyProvidersImport.ListeStammSachkonten = orderedEnum.ToList();

            IOrderedEnumerable<Common.Parameter.Unterkonto> orderedEnumU = from StammUnterkonto in thirdPartyProvidersImport.ListeStammUnterkonten
                                                                                  orderby Convert.ToInt64(StammUnterkonto.KONTO)
                                                                                  select StammUnterkonto;
            thirdPartyProvidersImport.ListeStammUnterkonten = orderedEnumU.ToList();
        }
        #endregion
        #region Buchungen
        /// <summary>
        /// Converts every postings row after the header into a posting and, along the way, collects
        /// the person account in column 14 as a debtor or creditor. For each row the account and
        /// contra account are converted and checked against the skip list, an amount is chosen,
        /// document numbers, dates and text are copied, and a posting key is set. At the end the
        /// debtor and creditor lists are sorted and reduced to one entry per account number.
        /// </summary>
        private void Buchungen(string path, Common.Parameter.Faktoren faktoren, Common.Parameter.Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<string[]> list_Row_Buchungen = Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int index_Datensatz = 0;
            foreach (var row_Buchungen in list_Row_Buchungen.Skip(1))
            {
                index_Datensatz++;
                Common.Parameter.Buchung stammBuchung = new Common.Parameter.Buchung();
                Common.Parameter.Unterkonto stammUnterkonto = new Common.Parameter.Unterkonto();
                Common.Parameter.Personenkonto stammPersonenkonto = new Common.Parameter.Personenkonto();
                // Both sums start at 0 for each row, so a missing column counts as zero.
                double nettoSumme = 0;
                double bruttoSumme = 0;
                try
                {
                    stammBuchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    int index;
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out index))
                    {
                        stammBuchung.AltKonto = row_Buchungen[index].Replace("\"", "");
                        double result;
                        if (double.TryParse(stammBuchung.AltKonto, out result))
                        {
                            stammBuchung.AltKonto = result.ToString();
                        }
                        // Columns 14 (person account) and 12 (its name) are fixed positions that
                        // are not looked up in Dict_Buchungen, so they depend on the export's
                        // column order.
                        stammPersonenkonto.AltKonto = row_Buchungen[14].Replace("\"", "");
                        if (double.TryParse(stammPersonenkonto.AltKonto, out result))
                        {
                            stammPersonenkonto.AltKonto = result.ToString();
                        }
                        // An empty or zero person account creates no debtor or creditor; the
                        // posting itself is still processed.
                        if (!string.IsNullOrEmpty(stammPersonenkonto.AltKonto) && Convert.ToInt64(stammPersonenkonto.AltKonto) > 0)
                        {
                            stammPersonenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            stammPersonenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            stammPersonenkonto.KURZBEZ = row_Buchungen[12].Replace("\"", "");
                            if (string.IsNullOrEmpty(stammPersonenkonto.KURZBEZ))
                            {
                                // A missing name is replaced by the fixed text 'automatische
                                // Anlage'.
                                stammPersonenkonto.KURZBEZ = "automatische Anlage";
                            }
                            stammPersonenkonto.BEZEICHNUNG = stammPersonenkonto.KURZBEZ;
                            stammPersonenkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(stammPersonenkonto.AltKonto, faktoren.KrWechselAktiv);
                            //***Loesung für Multiplier Personenkonten
                            if (faktoren.Multiplikator_Personenkonten > 1)
                            {
                                // A multiplier above 1 scales the converted number, e.g. 10001
                                // with multiplier 10 becomes 100010; a non-numeric conversion
                                // result throws and goes to ErrorResult.
                                stammPersonenkonto.KONTO = Convert.ToString(Convert.ToInt64(stammPersonenkonto.KONTO) * faktoren.Multiplikator_Personenkonten);
                            }
                            // A number below the debtor range start or above the creditor range
                            // end asks the user: OK records the person account for review and
                            // drops the whole posting, while any other answer ends the method
                            // without the final sorting.
                            if (Convert.ToInt64(stammPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(stammPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                            {
                                if (stammPersonenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == System.Windows.Forms.DialogResult.OK)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(stammPersonenkonto);
                                    continue;
                                }
                                else
                                {
                                    return;
                                }
                            }
                            //***Loesung für Multiplier Personenkonten Ende
                            if (Convert.ToInt64(stammPersonenkonto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren && Convert.ToInt64(stammPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten)
                            {
                                // Debtors are numbers strictly between the ledger range end and
                                // the creditor range start; numbers above the debtor range end
                                // become creditors, and a number at or below the ledger range end
                                // lands in neither list. The same account is added once per
                                // posting, and the duplicates are removed at the end.
                                thirdPartyProvidersImport.ListeStammDebitoren.Add(stammPersonenkonto);
                            }
                            else if (Convert.ToInt64(stammPersonenkonto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                            {
                                thirdPartyProvidersImport.ListeStammKreditoren.Add(stammPersonenkonto);
                            }
                        }
                        // When the posting's account is 10000 and a person account exists, the
                        // person account replaces it before conversion; the contra account gets
                        // the same treatment below.
                        if (stammBuchung.AltKonto == "10000" && !string.IsNullOrEmpty(stammPersonenkonto.AltKonto) && Convert.ToInt64(stammPersonenkonto.AltKonto) > 0)
                        {
                            stammBuchung.AltKonto = stammPersonenkonto.AltKonto;
                        }

                        bool SkipKonto = false;
                        double result_konto;
                        // Numeric accounts are checked against the skip list in their Int64 form
                        // without leading zeros, other accounts as raw text; a skipped account
                        // drops the posting without any record.
                        if (double.TryParse(stammBuchung.AltKonto, out result_konto))
                        {
                           SkipKonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stammBuchung.AltKonto).ToString());
                        }
                        else
                        {
                            SkipKonto = kontenrahmen_Alt.SkipKonto_Check(stammBuchung.AltKonto);
                        }
                        if (SkipKonto)
                        {
                            continue;
                        }
                        // Ermitteln_Konto also receives stammUnterkonto and sets Abgelehnt when it
                        // fails; a rejected posting is listed for the user and not added.
                        stammBuchung.KONTO = stammBuchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, stammUnterkonto).ToString();
                        if (stammBuchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stammBuchung);
                            continue;
                        }
                    }
                    else
                    {
                        continue;
                    }
                    // Unlike KONTO, a missing GEGENKONTO column does not drop the row.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGENKONTO", out index))
                    {
                        stammBuchung.AltGegenkonto = row_Buchungen[index].Replace("\"", "");
                        double result_Gegenkonto;
                        if (double.TryParse(stammBuchung.AltGegenkonto, out result_Gegenkonto))
                        {
                            stammBuchung.AltGegenkonto = result_Gegenkonto.ToString();
                        }
                        if (stammBuchung.AltGegenkonto == "10000" && !string.IsNullOrEmpty(stammPersonenkonto.AltKonto) && Convert.ToInt64(stammPersonenkonto.AltKonto) > 0)
                        {
                            stammBuchung.AltGegenkonto = stammPersonenkonto.AltKonto;
                        }

                        bool SkipGegenkonto = false;
                        double result_Gkonto;
                        if (double.TryParse(stammBuchung.AltGegenkonto, out result_Gkonto))
                        {
                            SkipGegenkonto = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(stammBuchung.AltGegenkonto).ToString());
                        }
                        else
                        {
                            SkipGegenkonto = kontenrahmen_Alt.SkipKonto_Check(stammBuchung.AltGegenkonto);
                        }
                        if (SkipGegenkonto)
                        {
                            continue;
                        }
                        // The same Abgelehnt flag is checked again, so a rejection from either
                        // conversion stops the posting here.
                        stammBuchung.GEGENKONTO = stammBuchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, stammUnterkonto).ToString();
                        if (stammBuchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(stammBuchung);
                            continue;
                        }
                    }

                    #region Betrag
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NETTOSUMME", out index))
                    {
                        nettoSumme = Convert.ToDouble(row_Buchungen[index].Replace("\"", ""));
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BRUTTOSUMME", out index))
                    {
                        bruttoSumme = Convert.ToDouble(row_Buchungen[index].Replace("\"", ""));
                    }
                    // The net amount wins when non-zero, otherwise the gross amount is used: net
                    // 100 with gross 119 gives 100, net 0 with gross 119 gives 119. If both are
                    // zero, BETRAG stays 0 and the row is dropped below. The sign is kept, so
                    // negative amounts pass.
                    if (nettoSumme > 0 || nettoSumme < 0)
                    {
                        stammBuchung.BETRAG = nettoSumme;
                    }
                    else
                    {
                        stammBuchung.BETRAG = bruttoSumme;
                    }
                    #endregion

                    if (stammBuchung.BETRAG == 0)
                    {
                        continue;
                    }

                    #region Beleg
                    // REFEREZNR fills BELEGNR and RECHNUNGSNR fills BELEGNR2; a name missing from
                    // the index leaves the field unset.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("REFEREZNR", out index))
                    {
                        stammBuchung.BELEGNR = row_Buchungen[index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("RECHNUNGSNR", out index))
                    {
                        stammBuchung.BELEGNR2 = row_Buchungen[index].Replace("\"", "");
                    }
                    #endregion

                    #region Buchungsdatum
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSDATUM", out index))
                    {
                        // The posting date serves as both document date and posting date and is
                        // first checked by BelegdatumsPruefung_mit_BuchungsdatumTag. Month and
                        // calendar year come from the same text. Convert.ToDateTime and
                        // DateTime.Parse use the current culture, so a date that culture cannot
                        // read throws and goes to ErrorResult.
                        stammBuchung.BELEGDATUM = row_Buchungen[index].Replace("\"", "");
                        stammBuchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(stammBuchung.BELEGDATUM), faktoren);
                        stammBuchung.BUCHUNGSDATUMTAG = row_Buchungen[index].Replace("\"", "");
                        stammBuchung.WjMonat = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Month;
                        stammBuchung.KaldenderJahrJahr = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                        stammBuchung.KaldenderJahrMonat = DateTime.Parse(stammBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                    }
                    #endregion
                    #region Buchungstext
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHUNGSTEXT", out index))
                    {
                        // Quotes are removed, and semicolons become '-' so the text holds no ';',
                        // the separator these files are split on.
                        stammBuchung.BUCHUNGSTEXT = row_Buchungen[index].Replace("\"", "").Replace(";", "-");
                    }
                    #endregion

                    // A posting that touches any of the three Neu_Skr_Sv_ accounts in either
                    // position gets key '7' and copies its amount to BetragSaldovortrag; all other
                    // postings get '4'. The checks run in ledger, debtor, creditor order, and the
                    // first match decides.
                    if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else if (Convert.ToInt64(stammBuchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(stammBuchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        stammBuchung.BUCHUNGSSL = "7";
                        stammBuchung.BetragSaldovortrag = stammBuchung.BETRAG;
                    }
                    else
                    {
                        stammBuchung.BUCHUNGSSL = "4";
                    }
                    thirdPartyProvidersImport.ListeBuchung.Add(stammBuchung);
                }
                catch (Exception ex)
                {
                    // As in Konten, 'OK' skips the row and anything else stops the method, which
                    // also skips the sorting and de-duplication below.
                    if (stammBuchung.ErrorResult(ex, index_Datensatz).ToString() == "OK")
                    {
                        continue;
                    }
                    else
                    {
                        return;
                    }
                }
            }
            list_Row_Buchungen.Clear();
            // Sorting comes first, so the de-duplicated lists below stay in numeric order.
            IOrderedEnumerable<Common.Parameter.Personenkonto> orderedEnum = from StammDebitoren in thirdPartyProvidersImport.ListeStammDebitoren
                                                                                   orderby Convert.ToInt64(StammDebitoren.KONTO)
                                                                                   select StammDebitoren;
            thirdPartyProvidersImport.ListeStammDebitoren = orderedEnum.ToList();
            IOrderedEnumerable<Common.Parameter.Personenkonto> orderedEnum2 = from StammKreditoren in thirdPartyProvidersImport.ListeStammKreditoren
                                                                                    orderby Convert.ToInt64(StammKreditoren.KONTO)
                                                                                    select StammKreditoren;
            thirdPartyProvidersImport.ListeStammKreditoren = orderedEnum2.ToList();

            // GroupBy keeps groups in order of first appearance, and OrderBy is stable, so
            // y.First() is the earliest posting's entry for that number; e.g. three postings to
            // 10001 leave one debtor 10001 carrying the name from the first of them.
            IEnumerable<Common.Parameter.Personenkonto> result2 = thirdPartyProvidersImport.ListeStammDebitoren.GroupBy(x => x.KONTO).Select(y => y.First());
            thirdPartyProvidersImport.ListeStammDebitoren = result2.ToList();
            IEnumerable<Common.Parameter.Personenkonto> result3 = thirdPartyProvidersImport.ListeStammKreditoren.GroupBy(x => x.KONTO).Select(y => y.First());
            thirdPartyProvidersImport.ListeStammKreditoren = result3.ToList();
        }
        #endregion

     }
}
