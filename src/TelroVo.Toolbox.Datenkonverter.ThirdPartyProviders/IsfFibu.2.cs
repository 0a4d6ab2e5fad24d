/*
 * Converts an ISF bookkeeping export, made of an index.xml and a semicolon-separated "mdr" CSV,
 * into client master data, account master lists and bookings on the shared import object.
 * MandantenstammAusWirtschaftsjahr reads the client name, place and fiscal-year dates from the
 * single index file. DatenEinlesen builds the column map from the index, fills general ledger,
 * sub, debtor and creditor accounts in Konten, and then creates bookings in
 * Verrechnungskonto_Buchungen. Both passes read one cached row list through GetBuchungen, and the
 * booking pass empties that list at its end. Column lookups depend on Dict_Buchungen, so
 * DatenfelderErmitteln must run before either pass.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Instances keep state between calls: the cached CSV rows and the encoding. The cached rows
    /// belong to whichever path was loaded first on this instance.
    /// </summary>
    class IsfFibu : IThirdPartyProvider
    {
        /// <summary>
        /// Fixed preparation mode. Verrechnungskonto_Buchungen books every ordinary kept row
        /// against faktoren.Neu_Skr_VerrechnungsKonto.
        /// </summary>
        public string Aufbereitungsart
        {
            get { return "Verrechnungskonto"; }
        }

        public bool Automatically { get; set; }

        public bool cbx_Aufbereitung_Enabled { get; set; }
        public bool Buchungskreisverwaltung { get; set; }

        /// <summary>
        /// The capability flags below are constants. Bookings, debtors, financial accounting,
        /// creditors and general ledger accounts are enabled and checked. The client option is
        /// checked but not enabled. Asset accounting, open-item lists, balance lists, documents,
        /// standard skipping and the prefix options are all off.
        /// </summary>
        public bool Controlling_Verwaltung { get { return false; } }
        public bool Steuerschluessel_Verwaltung { get { return false; } }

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

        public bool chk_SaldenListen_Enabled { get { return false; } }
        public bool chk_SaldenListen_Checked { get { return false; } }

        public bool Dokumente_Aufbereiten { get { return false; } }
        public bool FreieFelder { get { return true; } }

        public bool skipKonten_Standard { get { return false; } }

        public bool Praefix_Freischalten { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }
        public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }
        public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }
        public int Praefix_Txt_Debitoren_Value { get { return 0; } }
        public int Praefix_Txt_Kreditoren_Value { get { return 0; } }
        /// <summary>
        /// Unless ToString is overridden, this is the full type name. The code below takes the part
        /// after the last dot with Split('.').Last(), so
        /// TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.IsfFibu becomes IsfFibu.
        /// </summary>
        public string NameDerKlasse { get { return this.ToString(); } }

        /// <summary>
        /// Recognizes the export from file names alone, compared in lower case. It needs at least
        /// one name starting with "mdr" and at least one name containing "index". For example,
        /// MDR006.csv together with INDEX.XML gives true, MDR006.csv alone gives false, and an
        /// empty sequence gives false.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // MDR006.csv => Buchungen
            // index.xml  => Datenfelddefinitionen der CSVs
            string pattern_01 = "mdr";
            string pattern_02 = "index";
            Boolean hit_01 = false;
            Boolean hit_02 = false;
            foreach (string FremdanbieterInfo in FremdanbieterInfos)
            {
                // Only the file name is tested, so a folder name such as "mdrdaten" in the path
                // does not count as a hit.
                FileInfo fi = new FileInfo(FremdanbieterInfo);
                if (fi.Name.ToLower().StartsWith(pattern_01)) hit_01 = true;
                if (fi.Name.ToLower().Contains(pattern_02)) hit_02 = true;
            }
            return hit_01 && hit_02;
        }

        /// <summary>
        /// The single provider name that SetControls matches against.
        /// </summary>
        public List<String> EmbeddedProvider()
        {
            return new List<String>() { "ISF-Finanzbuchhaltung" };
        }


        /// <summary>
        /// Returns true only when ProviderName equals "ISF-Finanzbuchhaltung" exactly, using a
        /// case-sensitive ordinal comparison. Null or any other spelling gives false.
        /// </summary>
        public Boolean SetControls(String ProviderName)
        {
            Boolean found = false;
            EmbeddedProvider();
            foreach (String item in EmbeddedProvider())
            {
                if (item == ProviderName) { found = true; break; }
            }
            return found;
        }


        /// <summary>
        /// Row cache shared by Konten and Verrechnungskonto_Buchungen, so the CSV is parsed only
        /// once per import. It is null until first use.
        /// </summary>
        private List<String[]> listeBuchungen;

        /// <summary>
        /// Loads lazily. The first call parses the file at path with ";" as separator and the
        /// encoding property. Later calls return the same list and ignore path, even when a
        /// different file is passed.
        /// </summary>
        private List<String[]> GetBuchungen(string path)
        {
            if (listeBuchungen == null)
            {
                listeBuchungen = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);
            }
            return listeBuchungen;
        }

        /// <summary>
        /// Returns a list with at most one Mandantenstamm. With ErkennungArt "manuell", the manual
        /// check receives mandantenstamm and its Result decides the outcome; any other value
        /// accepts the directory. For an accepted directory, index*.xml is searched recursively. No
        /// index file gives an empty list. More than one gives an entry with Result false and an
        /// empty client number. Exactly one is parsed for name, place and fiscal year.
        /// </summary>
        public List<TelroVo.Toolbox.Common.Parameter.Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, TelroVo.Toolbox.Common.Parameter.Faktoren faktoren)
        {
            Analyse fremdanbieterCheck = new Analyse();
            List<Mandantenstamm> mandantenstammliste = new List<Mandantenstamm>();
            FileInfo fi;
            Mandantenstamm mandantenstamm = new Mandantenstamm();

            switch (ErkennungArt)
            {
                case "manuell":
                    fremdanbieterCheck.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
                    break;
                default:
                    mandantenstamm.Result = true;
                    break;
            }

            if (!mandantenstamm.Result)
            {
                // When the dialog answer is not OK, control falls through to the final return with
                // an empty list.
                if (fremdanbieterCheck.ErrorResult(ProviderName).ToString() == DialogResult.OK.ToString())
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstammliste.Add(mandantenstamm);
                    return mandantenstammliste;
                }
            }
            else
            {
                List<string> ListIndexDateien = new List<string>();
                ListIndexDateien = Directory.EnumerateFiles(PathZeitraum, "index*.xml".ToLower(), SearchOption.AllDirectories).ToList();

                #region: [SPEZIAL > GDPDU  > Zeitraumdateien]

                // More than one index file is rejected after Error_AnzahlJahre_Result receives the
                // count and the short provider name. The caller then gets an entry with an empty
                // client number and Result false.
                if (ListIndexDateien.Count > 1)
                {
                    string ergebnis = mandantenstamm.Error_AnzahlJahre_Result(ListIndexDateien.Count, NameDerKlasse.Split('.').Last()).ToString();
                    ListIndexDateien.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    mandantenstammliste.Add(mandantenstamm);
                    return mandantenstammliste;
                }

                if (ListIndexDateien.Count == 1)
                {
                    string IndexDateiPath = ListIndexDateien.FirstOrDefault();
                    List<String> IndexDatei_dataSupplier = new List<String>();

                    if (File.Exists(IndexDateiPath))
                    {
                        fi = new FileInfo(IndexDateiPath);

                        XmlDocument xml1 = new XmlDocument();
                        xml1.XmlResolver = null;
                        xml1.Load(fi.FullName);
                        // Each DataSupplier element's inner markup is stored with every "/"
                        // removed. This turns closing tags into copies of the opening tags, so
                        // they can serve as split markers below. Slashes inside the values are
                        // removed too, for example from a Location path.
                        XmlNodeList dataSupplier = xml1.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int i = 0; i < dataSupplier.Count; i++)
                        {
                            IndexDatei_dataSupplier.Add(dataSupplier[i].InnerXml.Replace(@"/", ""));

                        }
                        // <Location>../../data</Location>
                        // <Comment>GDPdU-Datenexport der Daten im TORDEREL-Format</Comment

                        for (int x = 0; x < IndexDatei_dataSupplier.Count; x++)
                        {
                            // This relies on the element order Name, Location, Comment. For
                            // example,
                            // "<Name>A<Name><Location>....data<Location><Comment>C<Comment>"
                            // splits into "", "A", "", "....data", "", "C", "", so index 1 holds
                            // the name and index 3 the location. Fewer parts throw, and this block
                            // has no try.
                            string[] split = { "<Name>", "<Location>", "<Comment>" };
                            string[] split_IndexDatei_dataSupplier = IndexDatei_dataSupplier[x].Split(split, StringSplitOptions.None);
                            // "&amp;" is the escaped ampersand as it appears in InnerXml; it is
                            // replaced by the word "und" rather than unescaped.
                            string strMandantenname = split_IndexDatei_dataSupplier[1].Replace("&amp;", "und");
                            string strMandantenort = split_IndexDatei_dataSupplier[3];

                            // With several DataSupplier elements, each iteration overwrites these
                            // fields, so the last supplier wins.
                            mandantenstamm.Name1 = strMandantenname;
                            mandantenstamm.Kurzbezeichnung = strMandantenname;
                            mandantenstamm.Ort = strMandantenort;
                            mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                            mandantenstamm.Result = true;
                        }
                    } // If File.Exits(IndexDateiPath)

                    #region Zeitraumdaten ermitteln über index.xml

                    // Second read of the same file, this time for the fiscal year. Unlike the
                    // first read, it runs inside a try, and failures are reported in a message box
                    // instead of being thrown.
                    if (File.Exists(IndexDateiPath))
                    {
                        try
                        {
                            List<String> lst_Url = new List<String>();

                            fi = new FileInfo(IndexDateiPath);
                            mandantenstamm.PathOriginalFibu = fi.DirectoryName;
                            XmlDocument xml = new XmlDocument();
                            xml.XmlResolver = null;

                            #region only for sorting
                            // Collects the text of every URL element and sorts the list ascending.
                            // If loading fails, the list stays empty and no period is found below.
                            try
                            {
                                xml.Load(fi.FullName);
                                XmlNodeList lstURLDatei = xml.DocumentElement.GetElementsByTagName("URL");
                                for (int i = 0; i <= lstURLDatei.Count - 1; i++)
                                {
                                    lst_Url.Add(lstURLDatei[i].InnerXml);
                                }
                                lst_Url = lst_Url.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {

                            }

                            #endregion only for sorting

                            Zeitraum zeitraum = new Zeitraum();
                            List<Zeitraum> lst_Zeitraum = new List<Zeitraum>();

                            XmlDocument xmlDb = new XmlDocument();
                            xmlDb.XmlResolver = null;
                            xmlDb.Load(fi.FullName);

                            // Selects Table elements below Media at any depth. Each table is
                            // matched back to the sorted URLs, so periods are gathered in URL
                            // order.
                            XmlNodeList lstTables = xmlDb.DocumentElement.SelectNodes("//Media//Table");
                            try
                            {
                                for (int i = 0; i < lst_Url.Count; i++)
                                {
                                    foreach (XmlNode liste in lstTables)
                                    {
                                        // A Table without a URL child makes SelectSingleNode
                                        // return null and throw. The outer catch swallows that,
                                        // which ends the whole search.
                                        if ((liste.SelectSingleNode("URL").InnerText ?? "") == (lst_Url[i] ?? ""))
                                        {
                                            XmlNode Validity1 = liste.SelectSingleNode("Validity");

                                            if (Validity1 != null)
                                            {
                                                try
                                                {
                                                    // Within Validity, the first child that has both
                                                    // From and To supplies the period. Children missing
                                                    // either one throw on InnerText and are skipped by
                                                    // continue, and break stops after the first success.
                                                    foreach (XmlNode validity in Validity1.ChildNodes)
                                                    {
                                                        zeitraum = new Zeitraum();
                                                        zeitraum.Datei = lst_Url[i];
                                                        try
                                                        {
                                                            zeitraum.Anfang = validity.SelectSingleNode("From").InnerText;
                                                            zeitraum.Ende = validity.SelectSingleNode("To").InnerText;
                                                        }
                                                        catch (Exception)
                                                        {

                                                            continue;
                                                        }
                                                        lst_Zeitraum.Add(zeitraum);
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
                            }
                            catch (Exception)
                            {


                            }
                                                                                 

                            // Only the first collected period is used: the one from the
                            // alphabetically first URL that has a usable Validity. When there is
                            // none, the fiscal-year fields are left unset.
                            List<String> dates = new List<String>();

                            if (lst_Zeitraum.Count > 0)
                            {
                                foreach (Zeitraum item in lst_Zeitraum)
                                {
                                    dates.Add(item.Anfang + ";" + item.Ende);
                                    break;
                                }

                                string[] wjdaten = dates[0].Split(';');
                                // With de-DE, the "/" in these patterns stands for the culture's
                                // date separator ".", so "01.01.2022" matches "dd/MM/yyyy".
                                string[] formateingaben = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                                DateTime dateValue;
                                if (DateTime.TryParseExact(wjdaten[0], formateingaben, new CultureInfo("de-DE"), DateTimeStyles.None, out dateValue))
                                {
                                    // A parsed start date is cut by position as dd.MM.yyyy:
                                    // "01.01.2022" gives day "01", month "01" and year "2022". The
                                    // end date is cut the same way without being parsed.
                                    mandantenstamm.WjBeginn = wjdaten[0];
                                    mandantenstamm.WjBeginnTag = wjdaten[0].Substring(0, 2);
                                    mandantenstamm.WjBeginnMonat = wjdaten[0].Substring(3, 2);
                                    mandantenstamm.WjBeginnJahr = wjdaten[0].Substring(6, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjEnde = wjdaten[1];
                                    mandantenstamm.WjEndeTag = wjdaten[1].Substring(0, 2);
                                    mandantenstamm.WjEndeMonat = wjdaten[1].Substring(3, 2);
                                    mandantenstamm.WjEndeJahr = wjdaten[1].Substring(6, 4);
                                }
                                else
                                {
                                    // Otherwise the value is read as yyyyMMdd: "20220101" gives
                                    // year "2022", month "01", day "01" and WjBeginn "01.01.2022".
                                    // Strings shorter than eight characters throw and end in the
                                    // message box below.
                                    mandantenstamm.WjBeginnTag = wjdaten[0].Substring(6, 2);
                                    mandantenstamm.WjBeginnMonat = wjdaten[0].Substring(4, 2);
                                    mandantenstamm.WjBeginnJahr = wjdaten[0].Substring(0, 4);
                                    mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                    mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;

                                    mandantenstamm.WjEndeTag = wjdaten[1].Substring(6, 2);
                                    mandantenstamm.WjEndeMonat = wjdaten[1].Substring(4, 2);
                                    mandantenstamm.WjEndeJahr = wjdaten[1].Substring(0, 4);
                                    mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                                }
                            }
                        }
                        catch (Exception ex)
                        {

                            // A failure anywhere in the fiscal-year block is only shown to the
                            // user. The entry is still added below with whatever fields were
                            // already set.
                            MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                    } //IndexDateiPath

                    #endregion Zeitraumdaten ermitteln über index.xml

                    List<string> ListMandantDateien = new List<string>();
                    // An optional dtb_mandant2.csv found anywhere under the path is passed with
                    // the entry to MandantenstammGespeichert.
                    ListMandantDateien = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();

                    if (ListMandantDateien.Count > 0)
                    {
                        mandantenstamm.MandantenstammGespeichert(mandantenstamm, ListMandantDateien);
                    }

                    mandantenstammliste.Add(mandantenstamm);
                } //IF ListIndexDateien.Count == 1

                #endregion: [SPEZIAL > GDPDU  > Zeitraumdateien]
            }
            return mandantenstammliste;
        }

        /// <summary>
        /// Picks the booking file, but only when faktoren.Chk_Buchungen is set; if several CSV
        /// names contain "mdr", the one enumerated last wins. Without a booking file both passes
        /// are skipped, though the column map is still rebuilt. Konten must run before
        /// Verrechnungskonto_Buchungen, because the booking pass empties the shared row cache at
        /// its end.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo fi;
            string CSVDatei_Buchungen = string.Empty;

            foreach (string file in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                fi = new FileInfo(file);
                if (fi.Name.ToLower().Contains("mdr")) { if (faktoren.Chk_Buchungen) { CSVDatei_Buchungen = fi.FullName; } }
            }

            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);

            if (!string.IsNullOrEmpty(CSVDatei_Buchungen))
            {
                Konten(CSVDatei_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                Verrechnungskonto_Buchungen(CSVDatei_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }

        /// <summary>
        /// Rebuilds Dict_Buchungen, which maps field names to column positions in the mdr CSV rows.
        /// The index file name comes from the first index*.xml found anywhere, but the file is
        /// opened from the folder holding the first mdr*.csv. Without any mdr CSV, the map stays
        /// empty and no message appears.
        /// </summary>
        private void DatenfelderErmitteln(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();

            string strIdxFileName = "index.xml";

            List<string> lstCSVMDR = new List<string>();
            lstCSVMDR = Directory.EnumerateFiles(faktoren.Path_Import, "mdr*.csv".ToLower(), SearchOption.AllDirectories).ToList();

            //Index.xml
            if (lstCSVMDR.Count > 0)
            {
                List<string> lstIndexXML = new List<string>();
                lstIndexXML = Directory.EnumerateFiles(faktoren.Path_Import, "index*.xml".ToLower(), SearchOption.AllDirectories).ToList();

                if (lstIndexXML.Count > 0)
                {
                    strIdxFileName = new FileInfo(lstIndexXML.FirstOrDefault()).Name;
                    // The DirectoryInfo is built on the file path, so its Parent is the folder
                    // containing that CSV.
                    DirectoryInfo dirData = new DirectoryInfo(lstCSVMDR.First());
                    dirData = dirData.Parent;

                    #region Einlesen der Felderdefinitionen -  die Reihenfolge entspricht der Reihenfolge in den Datensätzen

                    if (File.Exists(Path.Combine(dirData.FullName, strIdxFileName)))
                    {
                        XmlDocument xmlDb = new XmlDocument();
                        xmlDb.XmlResolver = null;
                        //Felder in dict_Index speichern
                        try
                        {
                            //Der Index beinhaltet nicht nur die Info für eine Datei sondern für alle csv im Datenbereich

                            xmlDb.Load(Path.Combine(dirData.FullName, strIdxFileName));
                            XmlNodeList lstTables = xmlDb.DocumentElement.SelectNodes("//Media//Table");
                            //Durchsuche den Index nach Felddefinitionen für die Buchungen
                            foreach (XmlNode liste in lstTables)
                            {
                                // Every Table whose URL contains "mdr" contributes fields. Each
                                // such table numbers its fields from 0, and a name already in the
                                // map keeps its first position.
                                if ((liste.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("mdr"))
                                {
                                    XmlNode VariableLength1 = liste.SelectSingleNode("VariableLength");
                                    try
                                    {
                                        int iZaehler = 0;
                                        // Only children that have a Name are counted, because a
                                        // child without one is skipped before iZaehler increments.
                                        // For example, named children R100KTO, R100GGKTO and
                                        // R100WIMO get positions 0, 1 and 2. A table without
                                        // VariableLength throws on ChildNodes and is skipped
                                        // silently.
                                        foreach (XmlNode para in VariableLength1.ChildNodes)
                                        {
                                            Datenfeld datenfeld = new Datenfeld();

                                            try { datenfeld.Feld = para.SelectSingleNode("Name").InnerText; }
                                            catch (Exception) { continue; }

                                            if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(datenfeld.Feld)) { thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld, iZaehler); }
                                            iZaehler++;
                                        } // Felder innerhalb einer Datei (Table)
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }//If Mdr
                            } // Tables
                        }
                        catch (Exception ex)
                        {
                            // Load or XPath failures show this message, and the method then
                            // returns with the map as filled so far.
                            MessageBox.Show(ex.Message + Environment.NewLine + Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + Environment.NewLine + Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank."
                                                                , "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        }
                    } //If File.Exist
                    else
                    {
                        MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                    lstIndexXML.Clear();
                    #endregion Einlesen der Felderdefinitionen -  die Reihenfolge entspricht der Reihenfolge in den Datensätzen
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }

                lstCSVMDR.Clear();
            }
        }
        /// <summary>
        /// Builds the account master lists from the booking rows. Each row's R100KTO value is
        /// converted by kontenrahmen_Alt.Konverter_Konto_Kontenplan. Accounts up to
        /// Neu_Skr_Laenge_Sachkonten characters become general ledger accounts; longer ones become
        /// personal accounts, split into debtors and creditors at Neu_Skr_Bis_Debitoren.
        /// dictBooking makes sure each account, and each main-and-sub account pair, is added only
        /// once. When the loop completes, the four lists are sorted numerically by KONTO.
        /// </summary>
        private void Konten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            List<String[]> Data = GetBuchungen(path);
            Dictionary<string, int> dictBooking = new Dictionary<string, int>();
            int Zeile = 0;
            foreach (string[] Row in Data)
            {
                Sachkonto sachkonto = new Sachkonto();
                Unterkonto unterkonto = new Unterkonto();
                Personenkonto personenkonto = new Personenkonto();

                Zeile++;
                try
                {
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int iIndex;
                    // Without an R100KTO column, every row is skipped and the lists get no new
                    // entries.
                    if (!thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100KTO", out iIndex)) { continue; }

                    // Quotes are stripped, and numeric values are normalized through double, so
                    // "0004400" becomes "4400". Non-numeric text is kept as it is.
                    sachkonto.AltKonto = Row[iIndex].Replace("\"", "");
                    double dAltKonto;
                    if (double.TryParse(sachkonto.AltKonto, out dAltKonto))
                    {
                        sachkonto.AltKonto = dAltKonto.ToString();
                    }
                    sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Kontenplan(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    double dKonto;
                    // A converted account that is not numeric is dropped. It is listed as rejected
                    // only when faktoren.KrWechselAktiv is false.
                    if (!double.TryParse(sachkonto.KONTO, out dKonto))
                    {
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Kontenplan.Add(sachkonto);
                        }
                        continue;
                    }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R030NAME", out iIndex))
                    {
                        sachkonto.KURZBEZ = Row[iIndex].Replace("\"", "");
                        sachkonto.BEZEICHNUNG = Row[iIndex].Replace("\"", "");
                    }

                    // A dotted account such as "4400.01" is a main account with a sub account.
                    // KONTO becomes "4400", and sub account "01" is determined with the row's
                    // name. The name is then cleared on the main account. Parts after the second
                    // one are ignored.
                    var arr_Unterkonto = sachkonto.KONTO.Split('.');

                    #region: [SPEZIAL > ISF  > Unterkonten]
                    if (arr_Unterkonto.Length > 1)
                    {
                        sachkonto.KONTO = arr_Unterkonto[0];

                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),
                             faktoren.Wj_Beginn, arr_Unterkonto[1], sachkonto.BEZEICHNUNG, arr_Unterkonto[0]);

                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                    #endregion: [SPEZIAL > ISF  > Unterkonten]

                    // First time this main account is seen in the file.
                    if (!dictBooking.ContainsKey(sachkonto.KONTO))
                    {
                        // Length decides the kind of account. With Neu_Skr_Laenge_Sachkonten 4,
                        // "4400" becomes a general ledger account and "10001" a personal account.
                        if (sachkonto.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten)
                        {
                            double dSachAltKonto;
                            if (double.TryParse(sachkonto.KONTO, out dSachAltKonto)) { sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren); }

                            thirdPartyProvidersImport.ListeStammSachkonten.Add(sachkonto);
                            // A sub account is added only when its determination set the record
                            // type to "UK", and each sub account is added once.
                            if (unterkonto.SATZARTUKTO == "UK") { thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto); dictBooking[arr_Unterkonto[0] + "." + arr_Unterkonto[1]] = 0; }
                        }
                        else
                        {
                            #region: [SPEZIAL > ISF  > PERSONENKONTEN ]

                            personenkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                            personenkonto.MANDANT = faktoren.Mandant_Nummer_Neu;
                            personenkonto.AltKonto = sachkonto.AltKonto;
                            personenkonto.KONTO = sachkonto.KONTO;
                            personenkonto.KURZBEZ = sachkonto.KURZBEZ;
                            personenkonto.BEZEICHNUNG = sachkonto.BEZEICHNUNG;

                            double dPersAltKonto;
                            if (double.TryParse(personenkonto.KONTO, out dPersAltKonto))
                            {
                                // For example, with multiplier 10, "1234" becomes "12340". The
                                // result must lie between Neu_Skr_Von_Debitoren and
                                // Neu_Skr_Bis_Kreditoren. Out of range, an OK answer files the
                                // account as a hint and skips the row without recording it, so
                                // later rows with that account are checked again. Any other answer
                                // ends the method before sorting.
                                if (faktoren.Multiplikator_Personenkonten > 1) { personenkonto.KONTO = Convert.ToString(Convert.ToInt64(personenkonto.KONTO) * faktoren.Multiplikator_Personenkonten); }
                                if (Convert.ToInt64(personenkonto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                                {
                                    if (personenkonto.Error_Multiplizieren_Vor_Deb_Kred("Personenkonten") == DialogResult.OK)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                        continue;
                                    }
                                    return;
                                }
                            }
                            #endregion: [SPEZIAL > ISF  > PERSONENKONTEN ]

                            // Non-numeric personal account numbers throw here and go to the row
                            // error handling. Numbers up to Neu_Skr_Bis_Debitoren become debtors;
                            // all others become creditors.
                            if (Convert.ToInt64(personenkonto.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren) { thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto); }
                            else { thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto); }
                        }
                        if (!dictBooking.ContainsKey(sachkonto.KONTO)) { dictBooking.Add(sachkonto.KONTO, 0); }
                    }
                    else if (unterkonto.SATZARTUKTO == "UK" && sachkonto.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten && !dictBooking.ContainsKey(arr_Unterkonto[0] + "." + arr_Unterkonto[1]))
                    {
                        // The main account is already known but a new sub account pair appears, so
                        // only the sub account is added and its pair key recorded.
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                        dictBooking.Add(arr_Unterkonto[0] + "." + arr_Unterkonto[1], 0);
                    }
                }
                catch (Exception ex)
                {
                    // An OK answer continues with the next row. Any other answer returns before
                    // sorting, leaving the lists in insertion order.
                    if (sachkonto.ErrorResult(ex, Zeile).ToString() == DialogResult.OK.ToString()) { continue; }
                    return;
                }
            }

            // Sorting converts each KONTO to Int64. A non-numeric account number throws here,
            // outside the per-row try.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();

            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }
        /// <summary>
        /// Creates one booking per kept row, with KONTO taken from Ermitteln_Konto. Ordinary rows
        /// get the clearing account as GEGENKONTO and BUCHUNGSSL "4". Carried-forward balance rows
        /// get the matching Saldovortrag account and BUCHUNGSSL "7". The rows come from the cache
        /// shared with Konten.
        /// </summary>
        private void Verrechnungskonto_Buchungen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // de-DE is used for amounts: "," is the decimal separator and "." the group separator.
            CultureInfo provider = CultureInfo.CreateSpecificCulture("de-DE");

            List<String[]> Data = TelroVo.Toolbox.Common.Parameter.Faktoren.PrepareData(path, new[] { ";" }, encoding);

            int Zeile = 0;

            foreach (string[] Row in GetBuchungen(path))
            {
                Buchung buchung = new Buchung();
                Unterkonto unterkonto = new Unterkonto();
                string BUTXS = string.Empty;

                Zeile++;
                try
                {
                    buchung.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int iIndex;

                    #region: [Kontenzuordnungstabelle]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100KTO", out iIndex))
                    {
                        buchung.AltKonto = Row[iIndex].Replace("\"", "");
                        double dAltKonto;
                        if (double.TryParse(buchung.AltKonto, out dAltKonto)) { buchung.AltKonto = dAltKonto.ToString(); }

                        // Rows are skipped when their old account equals the new carried-forward
                        // general ledger account, when it is literally "90010", or when
                        // SkipKonto_Check reports it. Numeric accounts are checked in their Int64
                        // form.
                        if (buchung.AltKonto.Equals(faktoren.Neu_Skr_Sv_Sach.ToString())) { continue; }
                        if (buchung.AltKonto.Equals("90010")) { continue; }

                        Boolean skip = false;
                        double dGegenKonto;
                        if (double.TryParse(buchung.AltKonto, out dGegenKonto)) { skip = kontenrahmen_Alt.SkipKonto_Check((Convert.ToInt64(buchung.AltKonto).ToString())); }
                        else
                        {
                            skip = kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);
                        }
                        if (skip) { continue; }

                        // The unterkonto is handed to Ermitteln_Konto. A booking it marks as
                        // rejected is filed as a hint and not booked.
                        buchung.KONTO = (buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto)).ToString();
                        if (buchung.Abgelehnt) { ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung); continue; }
                    }
                    else { continue; }
                    #endregion: [Kontenzuordnungstabelle]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100GGKTO", out iIndex))
                    {
                        // The original counter account goes into free field 1 and its converted
                        // form into free field 2. GEGENKONTO itself is set further down.
                        buchung.AltGegenkonto = Row[iIndex].Replace("\"", "");
                        buchung.BU_FREIESFELD1 = buchung.AltGegenkonto;
                        buchung.BU_FREIESFELD2 = kontenrahmen_Alt.Konverter_Konto_Buchungen(buchung.AltGegenkonto, faktoren.KrWechselAktiv); ;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100WIMO", out iIndex))
                    {
                        // R100WIMO holds a fiscal-year month number, which faktoren.BuchungsMonat
                        // turns into a date. Its short date string is parsed back to get the
                        // calendar month and year, so both directions use the current culture's
                        // format.
                        buchung.WjMonat = Convert.ToInt32(Row[iIndex].Replace("\"", string.Empty));
                        buchung.BUCHUNGSDATUMTAG = faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();

                        buchung.KaldenderJahrMonat = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        buchung.KaldenderJahrJahr = DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                    }
                    #region: [Belegdatum]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BELD", out iIndex))
                    {
                        string BelegdatumTAG = string.Empty;
                        string BelegdatumMONAT = string.Empty;
                        string BelegdatumJAHR = string.Empty;

                        string BELEGDATUM = Row[iIndex].Replace("\"", "");

                        //Fehler 27.10.2022 :
                        //Strings.Len("20220701") = 8
                        //Strings.Len("2022                   7") = 23  
                        //notwendig wäre aber gewesen, immer  8 Ziffern

                        if (BELEGDATUM.Count() == 8)
                        {
                            // Eight characters are read as yyyyMMdd: "20220701" gives
                            // "01.07.2022".
                            BelegdatumJAHR = BELEGDATUM.Substring(0, 4);
                            BelegdatumMONAT = BELEGDATUM.Substring(4, 2);
                            BelegdatumTAG = BELEGDATUM.Substring(6, 2);
                        }
                        else if (BELEGDATUM.Count() == 7)
                        {
                            // Seven characters are read with a one-digit month: "2022701" gives
                            // year "2022", month "7" and day "01", so "01.7.2022".
                            BelegdatumJAHR = BELEGDATUM.Substring(0, 4);
                            BelegdatumMONAT = BELEGDATUM.Substring(4, 1);
                            BelegdatumTAG = BELEGDATUM.Substring(5, 2);
                        }
                        else { MessageBox.Show("ungültiges Belegdatum in Zeile " + Zeile.ToString(), "Buchungsaetze_GDPdU.csv"); }
                        // For any other length the parts stay empty. The resulting ".." fails in
                        // Convert.ToDateTime, and the row goes to the error handling.
                        buchung.BELEGDATUM = BelegdatumTAG + "." + BelegdatumMONAT + "." + BelegdatumJAHR;
                        buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                    }
                    #endregion: [Belegdatum]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BELNR", out iIndex))
                    { buchung.BELEGNR = Row[iIndex].Replace("\"", ""); }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUTX", out iIndex))
                    { buchung.BUCHUNGSTEXT = Row[iIndex].Replace("\"", "").Replace(";", ""); }

                    #region: [Buchungsbetrag]
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUBET", out iIndex))
                    {
                        Boolean negativ = false;
                        // Amounts come in cents with an optional leading minus. "-12345" becomes
                        // 12345 / 100 = 123.45 and then -123.45. Replace removes every minus sign
                        // in the value, not only the leading one.
                        string strBetrag = Row[iIndex].Replace("\"", "");
                        if (strBetrag.StartsWith("-"))
                        {
                            strBetrag = strBetrag.Replace("-", string.Empty);
                            negativ = true;
                        }
                        buchung.BETRAG = Convert.ToDouble(strBetrag, provider) / 100;
                        if (negativ) { buchung.BETRAG *= -1; }
                    }
                    #endregion: [Buchungsbetrag]

                    // Rows with a zero amount are dropped.
                    if (buchung.BETRAG == 0) { continue; }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("R100BUTXS", out iIndex))
                    { BUTXS = Row[iIndex].Replace("\"", "").Replace(";", ""); }
                    // Text key "99" with the text "Sammelbuchung", in any case, drops the row.
                    // Text key "99" with a text containing "saldovortrag" marks a carried-forward
                    // balance.
                    if (BUTXS.Equals("99") & buchung.BUCHUNGSTEXT.ToLower().Equals("sammelbuchung")) { continue; }
                    if (BUTXS.Equals("99") & buchung.BUCHUNGSTEXT.ToLower().Contains("saldovortrag"))
                    {
                        // The carried-forward counter account depends on KONTO. Up to
                        // Neu_Skr_Laenge_Sachkonten characters gives Neu_Skr_Sv_Sach. Longer
                        // numbers up to Neu_Skr_Bis_Debitoren give Neu_Skr_Sv_Deb, and all others
                        // give Neu_Skr_Sv_Kred.
                        if (buchung.KONTO.Length <= faktoren.Neu_Skr_Laenge_Sachkonten) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Sach.ToString(); }
                        else
                        {
                            if (Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Debitoren) { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Deb.ToString(); }
                            else { buchung.GEGENKONTO = faktoren.Neu_Skr_Sv_Kred.ToString(); }
                        }
                        buchung.BUCHUNGSSL = "7";
                        buchung.BetragSaldovortrag = buchung.BETRAG;
                    }
                    else
                    {
                        buchung.GEGENKONTO = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        buchung.BUCHUNGSSL = "4";
                    }
                    thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                }
                catch (Exception ex)
                {
                    // An OK answer continues with the next row. Any other answer returns at once,
                    // skipping the cache clearing below.
                    if (buchung.ErrorResult(ex, Zeile).ToString() == DialogResult.OK.ToString()) { continue; }
                    return;
                }
            }
            // Empties the row cache shared with Konten after the pass. The field is not reset to
            // null.
            this.listeBuchungen.Clear();
        }

        public IsfFibu()
        {
        }

        /// <summary>
        /// Code page 1252 (Windows-1252) is the default text encoding for PrepareData. The
        /// initializer runs at construction, so the encoding is set before any file is read.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.GetEncoding(1252);
    }
}
