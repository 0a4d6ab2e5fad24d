/*
 * Reads a folder of semicolon-separated CSV exports described by an index.xml and turns them into
 * client, account and booking records for the import object. CanConvert and SetControls let the
 * host recognise such a folder and this provider's name. MandantenstammAusWirtschaftsjahr derives
 * the client's name, place, fiscal-year period and account lengths before any import.
 * DatenEinlesen locates the files, calls DatenfelderErmitteln to map column names to field
 * positions, and then runs the readers for ledger accounts, customers, suppliers, split lines and
 * journal rows in that order. The ebuch.csv column map and the split lines are kept on this
 * instance between calls, so the journal reader depends on an earlier split-line reader on the
 * same object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using TelroVo.Toolbox.Common.Parameter;
using System.Windows.Forms;
using System.Globalization;
using TelroVo.Toolbox.Common.Ausgabe;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// Import provider for the construction-industry tax-audit export. DatenEinlesen fills the
    /// import object from konto.csv, debi.csv, kredi.csv, ebuch.csv and buch.csv, using the column
    /// positions declared in index.xml.
    /// </summary>
    public class BauAv : IThirdPartyProvider
    {


        /// <summary>
        /// Column positions for ebuch.csv. They are kept on this instance rather than on the import
        /// object, so Buchungen_Ebuch only works after DatenfelderErmitteln has run on the same
        /// instance.
        /// </summary>
        private Dictionary<string, int> Dict_EBuchungen { get; set; }
        /// <summary>
        /// Split-booking lines read from ebuch.csv. Buchungen_Journal groups them by SortNumber, so
        /// Buchungen_Ebuch has to run first.
        /// </summary>
        private List<Buchung> listEbuchungen { get; set; }

        /// <summary>
        /// The interface members from here to NameDerKlasse describe this importer to its host.
        /// Those written as expression bodies return fixed values. Automatically,
        /// cbx_Aufbereitung_Enabled, encoding and Buchungskreisverwaltung are the only ones with
        /// setters, so they are the only ones a caller can change.
        /// </summary>
        public string Aufbereitungsart => "Automatikbuchung";
        public bool Automatically { get; set; }
        public bool cbx_Aufbereitung_Enabled { get; set; }
        /// <summary>
        /// Every PrepareData call in the five readers uses this, so changing it changes how all CSV
        /// files of an import are decoded. The client detection in MandantenstammAusWirtschaftsjahr
        /// does not use it, because it reads konto.csv, debi.csv and kredi.csv as UTF-8.
        /// Encoding.Default itself depends on the runtime and the system settings.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.Default;

        public bool Buchungskreisverwaltung { get; set; }
        public bool Controlling_Verwaltung => false;
        public bool Steuerschluessel_Verwaltung => false;

        /// <summary>
        /// Each data area has an Enabled and a Checked flag. The booking, customer,
        /// financial-accounting, supplier and ledger areas are enabled and checked, so the user may
        /// untick them. The asset-accounting, open-item and balance-list areas are disabled and
        /// unchecked, so they can never be selected.
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled => false;
        public bool chk_Anlagenbuchhaltung_Checked => false;
        public bool chk_Buchungen_Enabled => true;
        public bool chk_Buchungen_Checked => true;
        public bool chk_Debitoren_Enabled => true;
        public bool chk_Debitoren_Checked => true;
        public bool chk_Finanzbuchhaltung_Enabled => true;
        public bool chk_Finanzbuchhaltung_Checked => true;
        public bool chk_Kreditoren_Enabled => true;
        public bool chk_Kreditoren_Checked => true;
        /// <summary>
        /// The client area is checked but disabled, so it stays selected and cannot be unticked.
        /// </summary>
        public bool chk_Mandant_Enabled => false;
        public bool chk_Mandant_Checked => true;
        public bool chk_OpListen_Enabled => false;
        public bool chk_OpListen_Checked => false;
        public bool chk_Sachkonten_Enabled => true;
        public bool chk_Sachkonten_Checked => true;
        public bool chk_SaldenListen_Enabled => false;
        public bool chk_SaldenListen_Checked => false;

        public bool Dokumente_Aufbereiten => false;

        public bool FreieFelder => false;
        public bool skipKonten_Standard => true;

        /// <summary>
        /// Prefix handling is switched off: neither prefix option is enabled or checked, and both
        /// prefix values are 0.
        /// </summary>
        public bool Praefix_Freischalten => false;

        public bool Praefix_Chk_Ersetzen_Checked => false;

        public bool Praefix_Chk_Voranstellen_Checked => false;

        public bool Praefix_Chk_Ersetzen_Enabled => false;

        public bool Praefix_Chk_Voranstellen_Enabled => false;

        public int Praefix_Txt_Debitoren_Value => 0;

        public int Praefix_Txt_Kreditoren_Value => 0;

        /// <summary>
        /// BauAv does not override ToString, so this yields the full type name ending in ".BauAv".
        /// The callers below take the part after the last dot, "BauAv", as the provider name they
        /// write into the client record.
        /// </summary>
        public string NameDerKlasse => ToString();

        //should return true, if the third-party provider will be supported
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            // Detection looks only at file names, not at folders or contents. All four flags must
            // be raised by some entry, and the entries may come from different folders. An empty
            // list returns false.
            string konto = "konto.csv";
            string buch = "buch.csv";
            string umst = "umst.csv";
            string index = "index.xml";
            var flagKonto = false; var flagBuch = false; var flagUmst = false; var flagIndex = false;
            foreach (string item in FremdanbieterInfos)
            {
                // FileInfo is built only to get the name, so the file does not have to exist for
                // this check. Each comparison lower-cases the name first, so "KONTO.CSV" counts as
                // well.
                var _file = new FileInfo(item);
                // Contains, not Equals, so a name like "ebuch.csv" also sets flagBuch. Only
                // index.xml has to match exactly, ignoring case.
                if (_file.Name.ToLower().Contains(buch))
                {
                    flagBuch = true;
                }
                if (_file.Name.ToLower().Contains(konto))
                {
                    flagKonto = true;
                }
                if (_file.Name.ToLower().Contains(umst))
                {
                    flagUmst = true;
                }
                if (_file.Name.ToLower().Equals(index))
                {
                    flagIndex = true;
                }
            }
            // Example: buch.csv, konto.csv and index.xml with no name containing umst.csv give
            // false.
            return flagBuch && flagKonto && flagUmst && flagIndex;
        }

        //defines the name of the provider, that could be assembled
        public List<string> EmbeddedProvider()
        {
            // Each call builds a new list, so a caller that changes it does not affect later
            // calls. The single entry is the name that SetControls compares against.
            var NameOfEmbeddedProvider = new List<string>();
            NameOfEmbeddedProvider.Add("bauAV");            //provide the name of the embedded provider
            return NameOfEmbeddedProvider;
        }
        /// <summary>
        /// Returns true only when ProviderName equals "bauAV" exactly. String == is ordinal and
        /// case-sensitive, so "BauAV", or the class-derived "BauAv", gives false. A null name also
        /// gives false.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool enabledDetailControls = false;
            var embeddedproviders = EmbeddedProvider();
            foreach (string item in embeddedproviders)
            {
                if (item == ProviderName)
                {
                    enabledDetailControls = true;
                    break;
                }
            }
            return enabledDetailControls;
        }

        /// <summary>
        /// Builds the single client master record from index.xml, konto.csv, debi.csv and
        /// kredi.csv. It always returns a list with exactly one entry; on failure Result is false
        /// and Mandantennummer is empty.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            var mandantenStamm = new List<Mandantenstamm>();
            FileInfo file;
            // falls keine Fremdanbieterdateien vorhanden sind, Standard-Mandantenstamm setzen
            var analyseDatei = new Analyse();
            // _mandant is the one record every step below writes into. The steps fill it in place
            // rather than returning values.
            var _mandant = new Mandantenstamm();
            // Only the exact value "manuell" runs the manual file check. Any other value, null
            // included, sets Result to true and goes straight to the detection below.
            if (ErkennungArt == "manuell")
            {
                // The check reports back through _mandant.Result, which chooses the branch below.
                analyseDatei.FremdanbieterCheckManuell(ProviderName, PathZeitraum, _mandant);
            }
            else
            {
                _mandant.Result = true;
            }
            // The failed manual check only returns early when ErrorResult answers "OK". Otherwise
            // execution falls through to the dtb_mandant2.csv step below with the unfilled record.
            if (!_mandant.Result)
            {
                if (analyseDatei.ErrorResult(ProviderName).ToString() == "OK")
                {
                    _mandant.Mandantennummer = string.Empty;
                    mandantenStamm.Add(_mandant);
                    return mandantenStamm;
                }
            }
            else
            {
                //prüfung auf mandanten mehr als ein Jahr
                var indexDatei = new List<string>();
                // Exports covering several fiscal years contain several index.xml files. These are
                // refused here because only one fiscal year per client is read.
                indexDatei = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories).ToList();
                // The search includes all subfolders, so an index.xml anywhere below PathZeitraum
                // counts. With none, the single-year branch still runs, and the loops below simply
                // find no file.
                if (indexDatei.Count > 1)
                {
                    // Example: two index.xml files pass the count 2 and "BauAv" to the error
                    // routine. Its return value is not used, and the record is marked failed
                    // whatever the answer.
                    _mandant.Error_AnzahlJahre_Result(indexDatei.Count, NameDerKlasse.Split('.').Last()).ToString();
                    indexDatei.Clear();
                    _mandant.Mandantennummer = string.Empty;
                    _mandant.Result = false;
                    mandantenStamm.Add(_mandant);
                    return mandantenStamm;
                }
                else
                {
                    // This replaces only the local parameter, because the reference is passed by
                    // value. The caller's Faktoren is not changed; the new one only carries the
                    // import path for DatenfelderErmitteln.
                    faktoren = new Faktoren();
                    // This local import object only receives the column maps, and only its
                    // Dict_Sachkonten is read below. It is discarded when the method ends.
                    ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                    faktoren.Path_Import = PathZeitraum;
                    // Besides the maps on the local object, this call also replaces this
                    // instance's Dict_EBuchungen. If no buch.csv exists below PathZeitraum, the
                    // maps stay empty and the konto.csv scan falls back to columns 0 and 1.
                    DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
                    string name_zV_debitoren = "debi.csv";
                    string name_zV_kreditoren = "kredi.csv";
                    // When a DataSupplier entry is repeated, the last one processed wins for name,
                    // location and path.
                    foreach (string item in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                    {
                        // This loop has no try block. A malformed index.xml therefore throws out
                        // of the method to the caller instead of reaching the message box further
                        // down.
                        file = new FileInfo(item); string Verzeichnisname = file.Directory.Name;
                        var xmllistDateiname = new List<string>();
                        var DocPr = new XmlDocument();
                        DocPr.Load(file.FullName);
                        // GetElementsByTagName matches DataSupplier elements at any depth under
                        // the root.
                        XmlNodeList xDatList = DocPr.DocumentElement.GetElementsByTagName("DataSupplier");
                        for (int n = 0; n < xDatList.Count; n++)
                        {
                            // Removing "/" turns closing tags into copies of the opening tags, so
                            // the split below can use the opening tags alone. Any "/" inside the
                            // name or location text is removed as well.
                            xmllistDateiname.Add(xDatList[n].InnerXml.Replace("/", ""));
                        }
                        for (int i = 0; i < xmllistDateiname.Count; i++)
                        {
                            // Text after a Comment tag is ignored. A DataSupplier without a
                            // Location element splits into only three parts, for example
                            // "<Name>A<Name>" gives "", "A", "". Index 3 then throws and, with no
                            // catch here, leaves the method.
                            var separatingChars = new string[] { "<Name>", "<Location>", "<Comment>" };
                            // Example: "<Name>A<Name><Location>B<Location>" splits into "", "A",
                            // "", "B", "", so index 1 is the name and index 3 is the location.
                            var xmlMandantName = xmllistDateiname[i].Split(separatingChars, System.StringSplitOptions.None);
                            // The XML-escaped ampersand is replaced with the word "und" instead of
                            // being unescaped.
                            var mandantName = xmlMandantName[1].Replace("&amp;", "und");
                            var MandantOrt = xmlMandantName[3];
                            _mandant.Name1 = mandantName;
                            _mandant.Kurzbezeichnung = mandantName;
                            _mandant.Ort = MandantOrt;
                            // PathOriginalFibu is set here to the folder of the index.xml, and set
                            // again in the period loop below.
                            _mandant.PathOriginalFibu = file.DirectoryName;
                            _mandant.Provider = NameDerKlasse.Split('.').Last();
                        }

                    }
                    #region Zeitraum Start bis Ende setzen
                    // Any exception from the period detection is shown in one message box and then
                    // ignored. The account-length detection below runs regardless, with the period
                    // fields filled only as far as the failure allowed.
                    try
                    {
                        foreach (string item in Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), SearchOption.AllDirectories))
                        {
                            // xmllistLOG collects every URL text of this index.xml. It is rebuilt
                            // for each index.xml, and at this point there is at most one.
                            var xmllistLOG = new List<string>();
                            file = new FileInfo(item);
                            _mandant.PathOriginalFibu = file.DirectoryName;

                            var DocPr = new XmlDocument();
                            try
                            {
                                // If this first load fails, the inner catch leaves xmllistLOG
                                // empty. The second load of the same file below then throws into
                                // the outer catch.
                                DocPr.Load(file.FullName);
                                // URL elements are collected from the whole document, not only
                                // from Media tables. Only those that also appear as a Table URL
                                // can yield a period.
                                XmlNodeList xLOGList = DocPr.DocumentElement.GetElementsByTagName("URL");
                                for (int n = 0; n <= xLOGList.Count - 1; n++)
                                {
                                    xmllistLOG.Add(xLOGList[n].InnerXml);
                                }
                                // URLs are sorted so that the fiscal-year period is taken from the
                                // alphabetically first table that has a Validity entry.
                                xmllistLOG = xmllistLOG.OrderBy(q => q).ToList();
                            }
                            catch (Exception)
                            {

                            }
                            var zeitraum = new Zeitraum();
                            var listZeitraum = new List<Zeitraum>();
                            var docmetaIndex = new XmlDocument();
                            docmetaIndex.Load(file.FullName);
                            // The file is loaded a second time into its own document. The path
                            // query selects Table elements at any depth under any Media element.
                            var xmlListMediaTable = docmetaIndex.DocumentElement.SelectNodes("//Media//Table");

                            try
                            {
                                // Every Table is compared with each sorted URL, so a URL shared by
                                // two tables can add two periods to the list.
                                for (int i = 0; i < xmllistLOG.Count; i++)
                                {
                                    foreach (XmlNode media in xmlListMediaTable)
                                    {
                                        // A Table with no URL child makes SelectSingleNode return
                                        // null and throws here. The catch around both loops takes
                                        // the exception, which ends the search in this file but
                                        // keeps the periods already collected.
                                        if ((media.SelectSingleNode("URL").InnerText ?? "") == (xmllistLOG[i] ?? ""))
                                        {
                                            // Without a Validity child this is null, and the
                                            // foreach below throws. Its own catch then skips just
                                            // this table.
                                            var xmlNodeListValidity = media.SelectSingleNode("Validity");
                                            try
                                            {
                                                // Only the first Validity child that has both From
                                                // and To is used. Children missing either are
                                                // skipped by the continue.
                                                foreach (XmlNode valid in xmlNodeListValidity)
                                                {
                                                    // Each child gets a new Zeitraum, so a half-filled
                                                    // one from an earlier child never reaches the list.
                                                    zeitraum = new Zeitraum();
                                                    zeitraum.Datei = xmllistLOG[i];
                                                    try
                                                    {
                                                        zeitraum.Anfang = valid.SelectSingleNode("From").InnerText;
                                                        zeitraum.Ende = valid.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception) { continue; }
                                                    listZeitraum.Add(zeitraum);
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
                            var listZR = new List<string>();
                            // With no period found, this block sets none of the fiscal-year fields
                            // of the record.
                            if (listZeitraum.Count > 0)
                            {
                                // Only the first period found is used; any further tables are
                                // ignored.
                                foreach (var item1 in listZeitraum)
                                {
                                    listZR.Add(item1.Anfang + ";" + item1.Ende);
                                    break;
                                }
                                // Index 0 is the start and index 1 the end, taken from the From
                                // and To texts joined with ";" above.
                                var ZebeString = listZR[0].Split(';');
                                // With de-DE the "/" in "dd/MM/yyyy" stands for the culture's date
                                // separator ".", so "01.01.2023" matches. The substring positions
                                // below rely on that dd.MM.yyyy layout.
                                string[] parseFormats = new[] { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm", };
                                // The parsed value is not used; TryParseExact only decides which
                                // layout the substring positions assume. Example: "01.01.2023"
                                // matches, giving day "01", month "01" and year "2023". That year
                                // also becomes Jahr.
                                if (DateTime.TryParseExact(ZebeString[0], parseFormats, new CultureInfo("de-DE"), System.Globalization.DateTimeStyles.None, out DateTime result))
                                {
                                    _mandant.WjBeginn = ZebeString[0];
                                    _mandant.WjBeginnTag = ZebeString[0].Substring(0, 2);
                                    _mandant.WjBeginnMonat = ZebeString[0].Substring(3, 2);
                                    _mandant.WjBeginnJahr = ZebeString[0].Substring(6, 4);
                                    _mandant.Jahr = _mandant.WjBeginnJahr;
                                    // The end date is cut at the same positions as the start. Only
                                    // the start date was tested, so the end is assumed to have the
                                    // same layout.
                                    _mandant.WjEnde = ZebeString[1];
                                    _mandant.WjEndeTag = ZebeString[1].Substring(0, 2);
                                    _mandant.WjEndeMonat = ZebeString[1].Substring(3, 2);
                                    _mandant.WjEndeJahr = ZebeString[1].Substring(6, 4);
                                }
                                else
                                {
                                    // This runs for any start text that does not match the formats
                                    // above, and the positions assume a compact year-month-day
                                    // form. Example: "20230101" gives year "2023", month "01" and
                                    // day "01", and WjBeginn is rebuilt as "01.01.2023". A text
                                    // shorter than eight characters throws, and the outer catch
                                    // reports it in a message box.
                                    _mandant.WjBeginnTag = ZebeString[0].Substring(6, 2); _mandant.WjBeginnMonat = ZebeString[0].Substring(4, 2); _mandant.WjBeginnJahr = ZebeString[0].Substring(0, 4); _mandant.Jahr = _mandant.WjBeginnJahr;
                                    _mandant.WjBeginn = _mandant.WjBeginnTag + "." + _mandant.WjBeginnMonat + "." + _mandant.WjBeginnJahr;
                                    _mandant.WjEndeTag = ZebeString[1].Substring(6, 2); _mandant.WjEndeMonat = ZebeString[1].Substring(4, 2); _mandant.WjEndeJahr = ZebeString[1].Substring(0, 4);
                                    _mandant.WjEnde = _mandant.WjEndeTag + "." + _mandant.WjEndeMonat + "." + _mandant.WjEndeJahr;

                                }

                            }
                        }
                    }
                    catch (Exception ec)
                    {
                        // The message only informs; after OK the method continues with the account
                        // detection.
                        System.Windows.Forms.MessageBox.Show(ec.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    }

                    #endregion Zeitraum Start bis Ende setzen
                    ////Sachkonten
                    try
                    {
                        // From here the values come from the data itself: the special ledger
                        // accounts from konto.csv, and the digit counts of customer and supplier
                        // numbers from debi.csv and kredi.csv.
                        var listContoCSV = new List<string>();
                        var listeKonto = new List<string>();
                        // The first konto.csv found is used, whereas DatenEinlesen keeps the last
                        // one it enumerates. With one file per export both are the same.
                        listContoCSV = Directory.EnumerateFiles(PathZeitraum, "konto.csv".ToLower(), SearchOption.AllDirectories).ToList();
                        if (listContoCSV.Count > 0)
                        {
                            // Column 1 is the name column when index.xml does not declare
                            // BEZEICHNUNG; column 0 is the number column when NUMMER is missing.
                            int dictNameIndex = 1;          // Besonderheit: +1 für doppelten Umlaut im Sachkontenstamm!!
                            int dictNummerIndex = 0;
                            // Dict_Sachkonten was filled by the DatenfelderErmitteln call above.
                            // If index.xml uses other column names or is missing, the defaults
                            // stay in place.
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZEICHNUNG", out int _nameIndex))
                            {
                                dictNameIndex = _nameIndex;
                            }
                            if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NUMMER", out int _nummerIndex))
                            {
                                dictNummerIndex = _nummerIndex;
                            }
                            // Each of these holds the number of one special account. They stay
                            // empty when no row matches and are all handed to SkrParameter
                            // together.
                            string _bank = string.Empty;
                            string _FordLul = string.Empty;
                            string _Geldtransit = string.Empty;
                            string _kasse = string.Empty;
                            string entg_erwKonz = string.Empty;
                            string _bilanzeroeffnung = string.Empty;
                            string _verbdlkLul = string.Empty;

                            // The first line is the header, so the loops below start at index 1.
                            listeKonto = File.ReadAllLines(listContoCSV[0], Encoding.UTF8).ToList();
                            // Each of the following loops applies the same row filter and differs
                            // only in the name prefix it looks for. A row with fewer than three
                            // fields, such as an empty line, can throw at ElementAt. The empty
                            // catch at the end of this block then skips every remaining detection
                            // step, including debi.csv and kredi.csv.
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                // Total, heading and range-total rows are excluded by columns 1
                                // and 2. The first remaining row whose name starts with "bank"
                                // supplies the bank account number.
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank")))
                                {
                                    // Straight and typographic quotes are removed from the number,
                                    // as they are from the name, so a quoted "01200" reaches the
                                    // conversion below as 01200.
                                    _bank = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    // The Int64 round trip drops leading zeros, for example
                                    // "0001200" becomes "1200". A non-numeric number throws, and
                                    // the outer catch then ends all account-length detection that
                                    // follows.
                                    _bank = Convert.ToString(Convert.ToInt64(_bank));
                                    break;
                                }
                            }
                            // Each search starts again at row 1 and stops at its first match. A
                            // search whose prefix never occurs runs through the whole file.
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul")))
                                {
                                    _FordLul = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    _FordLul = Convert.ToString(Convert.ToInt64(_FordLul));
                                    break;
                                }
                            }
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit")))
                                {
                                    _Geldtransit = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    _Geldtransit = Convert.ToString(Convert.ToInt64(_Geldtransit));
                                    break;
                                }
                            }
                            // Like the other searches, this is a prefix test on the cleaned,
                            // lower-cased name: a quoted "Kasse 1" becomes "kasse 1" and matches.
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse")))
                                {
                                    _kasse = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    _kasse = Convert.ToString(Convert.ToInt64(_kasse));
                                    break;
                                }
                            }
                            for (int i = 1; i < listeKonto.Count; i++)
                            {   //Entgelte für den Erwerb von Konzessionen
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz")))
                                {
                                    entg_erwKonz = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    entg_erwKonz = Convert.ToString(Convert.ToInt64(entg_erwKonz));
                                    break;
                                }
                            }
                            for (int i = 1; i < listeKonto.Count; i++)
                            {   //EDV-Software
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                    && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                    && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software")))
                                {
                                    entg_erwKonz = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    entg_erwKonz = Convert.ToString(Convert.ToInt64(entg_erwKonz));
                                    break;
                                }
                            }
                            // The name must start with the spelled-out form using "oe". A name
                            // written with "ö" does not match this prefix.
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                   && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto")))
                                {
                                    _bilanzeroeffnung = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    _bilanzeroeffnung = Convert.ToString(Convert.ToInt64(_bilanzeroeffnung));
                                    break;
                                }
                            }
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                if ((!listeKonto[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe"))
                                   && (!listeKonto[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe"))
                                   && (listeKonto[i].Split(';').ElementAt(dictNameIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul")))
                                {
                                    _verbdlkLul = listeKonto[i].Split(';').ElementAt(dictNummerIndex).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    _verbdlkLul = Convert.ToString(Convert.ToInt64(_verbdlkLul));
                                    break;
                                }
                            }
                            // The special accounts found are passed on. Any search that had no
                            // match hands over an empty string.
                            _mandant.SkrParameter(_mandant, _bank, _FordLul, _Geldtransit, _kasse, entg_erwKonz, _bilanzeroeffnung, _verbdlkLul);
                            // A length marked as "ermittelt" counts as derived from the data
                            // rather than entered by the user.
                            if (!string.IsNullOrEmpty(_mandant.LaengeSachkonten))
                            {
                                _mandant.Art_Laenge_Sachkonten = "ermittelt";
                            }
                        }
                        // listDebi, listKredi and listDebiKredi hold one digit count per data row.
                        // listDebiKredi holds the customer counts first, then the supplier counts.
                        var listDebiCSV = new List<string>();
                        var listKrediCSV = new List<string>();
                        var listDebi = new List<int>();
                        var listKredi = new List<int>();
                        var listDebiKredi = new List<int>();
                        // As with konto.csv, the first debi.csv found is used. Only column 0 is
                        // read, whatever index.xml declares for the customer file.
                        listDebiCSV = Directory.EnumerateFiles(PathZeitraum, name_zV_debitoren.ToLower(), SearchOption.AllDirectories).ToList();
                        if (listDebiCSV.Count > 0)
                        {
                            listeKonto = File.ReadAllLines(listDebiCSV[0], Encoding.UTF8).ToList();
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                var _Nummer = listeKonto[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                // The double round trip drops leading zeros, so "007" counts as
                                // length 1. The lengths collected here decide the personal-account
                                // length.
                                if (double.TryParse(_Nummer, out double num))
                                {
                                    _Nummer = num.ToString();
                                }
                                // A value that does not parse, such as "K-100", keeps its raw
                                // length, 5 in this case.
                                listDebi.Add(_Nummer.Length);
                                // listDebiKredi collects both customer and supplier lengths so
                                // that Personen_Laengen can compare them together.
                                listDebiKredi.Add(_Nummer.Length);
                            }
                        }
                        listDebiCSV.Clear();
                        listKrediCSV.Clear();
                        // kredi.csv is scanned the same way. A missing file leaves listKredi
                        // empty, and Personen_Laengen receives whatever lists were filled.
                        listKrediCSV = Directory.EnumerateFiles(PathZeitraum, name_zV_kreditoren.ToLower(), SearchOption.AllDirectories).ToList();
                        if (listKrediCSV.Count > 0)
                        {
                            listeKonto = File.ReadAllLines(listKrediCSV[0], Encoding.UTF8).ToList();
                            for (int i = 1; i < listeKonto.Count; i++)
                            {
                                var _Nummer = listeKonto[i].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                if (double.TryParse(_Nummer, out double num))
                                {
                                    _Nummer = num.ToString();
                                }
                                listKredi.Add(_Nummer.Length);
                                listDebiKredi.Add(_Nummer.Length);
                            }
                        }
                        // The lengths are passed as collected. Personen_Laengen reports back
                        // through Result and LaengePersonenkonten, both of which are read just
                        // below.
                        _mandant.Personen_Laengen(_mandant, listDebi, listKredi, listDebiKredi);
                        // A conflicting personal-account length ends detection here, and the
                        // unfilled record is returned.
                        if (!_mandant.Result)
                        {
                            _mandant.Mandantennummer = string.Empty;
                            mandantenStamm.Add(_mandant);
                            return mandantenStamm;
                        }
                        if (!string.IsNullOrEmpty(_mandant.LaengePersonenkonten))
                        {
                            _mandant.Art_Laenge_Personenkonten = "ermittelt";
                        }
                        listKrediCSV.Clear();
                        listDebiKredi.Clear();
                        listContoCSV.Clear();
                        listeKonto.Clear();
                    }
                    catch (Exception) { }
                }
            }
            // This runs after the detection, after a failed manual check whose dialog was not
            // answered with OK, and after any exception the empty catch above swallowed. In each
            // case _mandant carries whatever was filled so far.
            var listDTB = new List<string>();
            // A previously saved client record found in the export folder is applied last, so it
            // overrides the values detected above.
            listDTB = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", SearchOption.AllDirectories).ToList();
            if (listDTB.Count > 0)
            {
                _mandant.MandantenstammGespeichert(_mandant, listDTB);
            }
            mandantenStamm.Add(_mandant);
            return mandantenStamm;
        }
        /// <summary>
        /// Builds the column-name to column-index maps for each CSV file from the VariableLength
        /// entries in index.xml. The maps are recreated empty first, so an index.xml that is
        /// missing or unreadable leaves every map empty.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // Recreating the maps also discards positions from an earlier import on the same
            // objects, so old columns cannot carry over.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
            Dict_EBuchungen = new Dictionary<string, int>();
            var DokumenteDaten = "index.xml";
            var listCSVDateien = new List<string>();
            // index.xml is looked up only in the folder of the first buch.csv found, not in the
            // import root.
            listCSVDateien = Directory.EnumerateFiles(faktoren.Path_Import, "buch.csv".ToLower(), SearchOption.AllDirectories).ToList();
            // Without any buch.csv below Path_Import the maps stay empty and no message is shown.
            // The customer, supplier and booking readers then skip all their rows, because each
            // needs its number or account column.
            if (listCSVDateien.Count > 0)
            {
                var directoryInfo = new DirectoryInfo(listCSVDateien.First());
                // DirectoryInfo was built from a file path, so its Parent is the folder that
                // contains buch.csv.
                directoryInfo = directoryInfo.Parent;
                // index.xml must sit directly beside buch.csv; one in a parent folder is not
                // found.
                if (File.Exists(Path.Combine(directoryInfo.FullName, DokumenteDaten)))
                {
                    var Doc = new XmlDocument();
                    try
                    {
                        Doc.Load(Path.Combine(directoryInfo.FullName, DokumenteDaten));
                        // Each Table is tested against every branch below in turn. One Table could
                        // therefore fill more than one map if its URL contained several of the
                        // file names.
                        XmlNodeList xTableList = Doc.DocumentElement.SelectNodes("//Media//Table");
                        foreach (XmlNode _tabItems in xTableList)
                        {
                            // Contains matching means any URL ending in "debi.csv" or "kredi.csv"
                            // is taken. Files are separated only by these name fragments.
                            if ((_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("debi.csv"))
                            {
                                // A Table without VariableLength gives null here. The foreach then
                                // throws, and the catch moves on to the next Table.
                                XmlNode _tableItem = _tabItems.SelectSingleNode("VariableLength");
                                try
                                {
                                    // Positions count only children that have a Name element; a
                                    // child without one skips both the entry and the increment.
                                    // Example: children named NUMMER, BEZEICHNUNG and ORT get 0, 1
                                    // and 2, which the readers use as field indices.
                                    var _index = 0;
                                    foreach (XmlNode _tablePart in _tableItem)
                                    {
                                        var _datenfeld = new Datenfeld();
                                        try
                                        {
                                            _datenfeld.Feld = _tablePart.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }
                                        // For a duplicate field name the first position is kept,
                                        // but _index still advances for it.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(_datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(_datenfeld.Feld, _index);
                                        }
                                        _index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }
                            if ((_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("kredi.csv"))
                            {
                                XmlNode _tableItem = _tabItems.SelectSingleNode("VariableLength");
                                try
                                {
                                    var _index = 0;
                                    foreach (XmlNode _tablePart in _tableItem)
                                    {
                                        var _datenfeld = new Datenfeld();
                                        try
                                        {
                                            _datenfeld.Feld = _tablePart.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(_datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(_datenfeld.Feld, _index);
                                        }
                                        _index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }
                            // MandantenstammAusWirtschaftsjahr reads this map for its name and
                            // number columns.
                            if ((_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("konto.csv"))
                            {
                                XmlNode _tableItem = _tabItems.SelectSingleNode("VariableLength");
                                try
                                {
                                    var _index = 0;
                                    foreach (XmlNode _tablePart in _tableItem)
                                    {
                                        var _datenfeld = new Datenfeld();
                                        try
                                        {
                                            _datenfeld.Feld = _tablePart.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(_datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(_datenfeld.Feld, _index);
                                        }
                                        _index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }
                            // "ebuch.csv" also contains "buch.csv", so it has to be excluded here
                            // and is handled by the next branch.
                            if ((_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("buch.csv")
                                && !(_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ebuch.csv"))
                            {
                                XmlNode _tableItem = _tabItems.SelectSingleNode("VariableLength");
                                try
                                {
                                    var _index = 0;
                                    foreach (XmlNode _tablePart in _tableItem)
                                    {
                                        var _datenfeld = new Datenfeld();
                                        try
                                        {
                                            _datenfeld.Feld = _tablePart.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }
                                        if (!thirdPartyProvidersImport.Dict_Buchungen.ContainsKey(_datenfeld.Feld))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen.Add(_datenfeld.Feld, _index);
                                        }
                                        _index++;
                                    }
                                }
                                catch (Exception) { continue; }
                            }
                            // Positions for ebuch.csv go into the instance map, not the import
                            // object. The empty catch leaves that map filled only as far as the
                            // failure allowed.
                            if ((_tabItems.SelectSingleNode("URL").InnerText ?? "").ToLower().Contains("ebuch.csv"))
                            {
                                XmlNode _tableItem = _tabItems.SelectSingleNode("VariableLength");
                                try
                                {
                                    var _index = 0;
                                    foreach (XmlNode _tablePart in _tableItem)
                                    {
                                        var _datenfeld = new Datenfeld();
                                        try
                                        {
                                            _datenfeld.Feld = _tablePart.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception) { continue; }
                                        if (!Dict_EBuchungen.ContainsKey(_datenfeld.Feld))
                                        {
                                            Dict_EBuchungen.Add(_datenfeld.Feld, _index);
                                        }
                                        _index++;
                                    }
                                }
                                catch (Exception) { }
                            }
                        }
                    }
                    catch (Exception xml)
                    {
                        // A Table without a URL child also lands here, because the null node
                        // throws outside the inner try blocks. After the message the method
                        // returns normally with the maps partly filled, and DatenEinlesen still
                        // runs its readers.
                        MessageBox.Show(xml.Message + System.Environment.NewLine + System.Environment.NewLine + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + System.Environment.NewLine + System.Environment.NewLine + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                else
                {
                    // This branch runs when buch.csv exists but its folder has no index.xml, and
                    // the maps stay empty.
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                listCSVDateien.Clear();
            }
        }
        /// <summary>
        /// Entry point of the import. Files are matched by exact lower-case name anywhere below the
        /// import path. If a name occurs more than once, the last file enumerated is used.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            FileInfo file;
            // An empty path means the file was not found or its area is unticked. The matching
            // reader is then not called.
            string path_zV_Debitoren = string.Empty;
            string path_zV_Kreditoren = string.Empty;
            string path_zV_Sachkonten = string.Empty;
            string path_zV_Buchungen = string.Empty;
            string path_zV_kBuchungsstapel = string.Empty;
            // Only .csv files are enumerated here. DatenfelderErmitteln finds index.xml
            // separately, next to buch.csv.
            foreach (string item in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv", SearchOption.AllDirectories))
            {
                file = new FileInfo(item);
                var _dateiname = file.Name.ToLower();
                // The comparison is on the whole lower-cased name, so unlike CanConvert, this
                // tells "ebuch.csv" and "buch.csv" apart.
                if (_dateiname.Equals("konto.csv"))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_zV_Sachkonten = file.FullName;
                    }
                }
                else if (_dateiname.Equals("debi.csv"))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_zV_Debitoren = file.FullName;
                    }
                }
                else if (_dateiname.Equals("kredi.csv"))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_zV_Kreditoren = file.FullName;
                    }
                }
                else if (_dateiname.Equals("buch.csv"))
                {
                    if (faktoren.Chk_Buchungen)
                    {
                        path_zV_Buchungen = file.FullName;
                    }
                }
                else if (_dateiname.Equals("ebuch.csv"))
                {
                    // ebuch.csv also belongs to the booking area, so unticking bookings drops both
                    // booking files.
                    if (faktoren.Chk_Buchungen)
                    {
                        path_zV_kBuchungsstapel = file.FullName;
                    }
                }
            }
            // The column maps have to be built before any file is read, because every reader looks
            // up its columns in them.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
            if (!string.IsNullOrEmpty(path_zV_Sachkonten))
            {
                // Each master-data reader converts old account numbers with kontenrahmen_Alt and
                // writes its records into its own list on the import object.
                Sachkontenstamm(path_zV_Sachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_zV_Debitoren))
            {
                Debitorenstamm(path_zV_Debitoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_zV_Kreditoren))
            {
                Kreditorenstamm(path_zV_Kreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // ebuch.csv has to be read before buch.csv, because the journal reader resolves split
            // bookings from listEbuchungen.
            if (!string.IsNullOrEmpty(path_zV_kBuchungsstapel))
            {
                Buchungen_Ebuch(path_zV_kBuchungsstapel, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // If ebuch.csv was not read in this run, the journal reader only sees what
            // listEbuchungen still holds. After a completed earlier journal run that is nothing,
            // so no booking is added.
            if (!string.IsNullOrEmpty(path_zV_Buchungen))
            {
                Buchungen_Journal(path_zV_Buchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
        }
        /// <summary>
        /// Reads customers from debi.csv. Rows that are rejected or out of range go to the notice
        /// list. A cancel in any error dialog stops the import and skips the final sorting.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listDatinhalt = new List<string[]>();
            // Each entry is one row already split at ";". Fields are addressed by the positions in
            // Dict_Debitoren, so a row shorter than a looked-up position throws and goes to the
            // row error handling.
            listDatinhalt = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int n = 0;
            // The header row is skipped. n counts data rows for error messages.
            foreach (string[] item in listDatinhalt.Skip(1))
            {
                n++;
                var _index = 0;
                var _konto = new Personenkonto();
                try
                {
                    // Master records carry the fiscal-year start as their date, along with the new
                    // client number.
                    _konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    _konto.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Without a NUMMER position, the else at the end skips every row without a
                    // message, leaving the customer list empty.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NUMMER", out _index))
                    {
                        _konto.AltKonto = item[_index].Replace("\"", "");
                        // Normalises numbers like "010001" to "10001" before the chart-of-accounts
                        // conversion.
                        if (double.TryParse(_konto.AltKonto, out double altkonto))
                        {
                            _konto.AltKonto = altkonto.ToString();
                        }
                        _konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(_konto.AltKonto, faktoren.KrWechselAktiv);
                        // Without a chart-of-accounts switch, an unconvertible account is listed
                        // as rejected. With a switch it is dropped without a notice.
                        if (!double.TryParse(_konto.KONTO, out double neukonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                _konto.Abgelehnt = true;
                                // The notice list is static and reached through the type name.
                                // Customers and suppliers share it, and nothing in this class
                                // clears it.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_konto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                        // Example: 10001 with multiplier 10 becomes 100010. The range check below
                        // applies to the multiplied number.
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            // Convert.ToInt64 needs a whole number. A KONTO that parsed as double
                            // but carries a fraction throws and ends in the row error handling.
                            _konto.KONTO = Convert.ToString(Convert.ToInt64(_konto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // Example: with a customer range of 10000 to 69999, the 100010 from the
                        // multiplier example lies above the upper bound and triggers the dialog.
                        if (Convert.ToInt64(_konto.KONTO) < faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(_konto.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            // Error_Multiplizieren answers with a DialogResult. OK records the row
                            // as a notice and goes on. Any other answer returns from this reader
                            // only, so DatenEinlesen still runs the readers after it.
                            if (_konto.Error_Multiplizieren("Debitoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_konto);
                                continue;
                            }
                            else { return; }
                        }
                    }
                    else { continue; }

                    // The name column fills both the short and the full description.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BEZEICHNUNG", out _index))
                    {
                        _konto.KURZBEZ = item[_index].Replace("\"", "");
                        _konto.BEZEICHNUNG = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BEZEICHNUNG2", out _index))
                    {
                        _konto.BEZEICHNUNG2 = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STRASSE", out _index))
                    {
                        _konto.STRASSE = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("POSTFACH", out _index))
                    {
                        _konto.POSTFACH = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("ORT", out _index))
                    {
                        _konto.ORT = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZ", out _index))
                    {
                        _konto.PLZ = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LANDZEICHEN", out _index))
                    {
                        // Every "DE" in the value becomes "D". LandIsoCode keeps the original
                        // value when it has at least two characters.
                        _konto.LAND = item[_index].Replace("\"", "").Replace("DE", "D");
                        // Example: "DE" gives LAND "D" and LandIsoCode "DE". A one-letter value
                        // such as "A" sets LAND only and leaves LandIsoCode unset.
                        if (item[_index].Replace("\"", "").Length >= 2)
                        {
                            _konto.LandIsoCode = item[_index].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("STEUERNR", out _index))
                    {
                        _konto.STEUERNUMMER = item[_index].Replace("\"", "");
                    }
                    // A row is added only after every lookup has succeeded; an exception in any of
                    // them keeps it out.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(_konto);
                }
                catch (Exception ex)
                {
                    // n counts data rows after the header, starting at 1. OK skips the row; any
                    // other answer returns from this reader only.
                    if (_konto.ErrorResult(ex, n).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }
            listDatinhalt.Clear();
            // Sorts numerically. An accepted account that is not an integer would throw here.
            thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        /// <summary>
        /// Same flow as Debitorenstamm, applied to kredi.csv and the supplier range.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Kreditorenstamm shares every rule of Debitorenstamm, including the static notice
            // list. Only the column map, the range bounds and the target list differ.
            var listDatinhalt = new List<string[]>();
            listDatinhalt = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int n = 0;
            foreach (string[] item in listDatinhalt.Skip(1))
            {
                n++;
                var _index = 0;
                var _konto = new Personenkonto();
                try
                {
                    _konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    _konto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NUMMER", out _index))
                    {
                        _konto.AltKonto = item[_index].Replace("\"", "");
                        if (double.TryParse(_konto.AltKonto, out double altkonto))
                        {
                            _konto.AltKonto = altkonto.ToString();
                        }
                        _konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(_konto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(_konto.KONTO, out double neukonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                _konto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_konto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                        if (faktoren.Multiplikator_Personenkonten > 1)
                        {
                            _konto.KONTO = Convert.ToString(Convert.ToInt64(_konto.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // The supplier range applies to the number after the multiplier, as it
                        // does for customers.
                        if (Convert.ToInt64(_konto.KONTO) < faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(_konto.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            // Cancelling here ends only the supplier reader; the later readers in
                            // DatenEinlesen still run.
                            if (_konto.Error_Multiplizieren("Kreditoren") == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(_konto);
                                continue;
                            }
                            else { return; }
                        }
                    }
                    else { continue; }

                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BEZEICHNUNG", out _index))
                    {
                        _konto.KURZBEZ = item[_index].Replace("\"", "");
                        _konto.BEZEICHNUNG = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BEZEICHNUNG2", out _index))
                    {
                        _konto.BEZEICHNUNG2 = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STRASSE", out _index))
                    {
                        _konto.STRASSE = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("POSTFACH", out _index))
                    {
                        _konto.POSTFACH = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("ORT", out _index))
                    {
                        _konto.ORT = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZ", out _index))
                    {
                        _konto.PLZ = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LANDZEICHEN", out _index))
                    {
                        _konto.LAND = item[_index].Replace("\"", "").Replace("DE", "D");
                        if (item[_index].Replace("\"", "").Length >= 2)
                        {
                            _konto.LandIsoCode = item[_index].Replace("\"", "");
                        }
                    }
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("STEUERNR", out _index))
                    {
                        _konto.STEUERNUMMER = item[_index].Replace("\"", "");
                    }
                    thirdPartyProvidersImport.ListeStammKreditoren.Add(_konto);
                }
                catch (Exception ex)
                {
                    if (_konto.ErrorResult(ex, n).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }
            listDatinhalt.Clear();
            // Sorting happens only when the loop finishes. After an early return the list keeps
            // file order.
            thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        /// <summary>
        /// Reads ledger accounts from konto.csv. Numbers of the form "main.sub" become a main
        /// account plus a sub-account record.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listDatinhalt = new List<string[]>();
            listDatinhalt = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int n = 0;
            foreach (string[] item in listDatinhalt.Skip(1))
            {
                n++;
                var _konto = new Sachkonto();
                // Each row gets a new Unterkonto, so a sub-account from one row is not added again
                // with the next.
                var _unterkonto = new Unterkonto();
                var _index = 0;
                try
                {
                    _konto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    _konto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // Unlike the personal-account readers, there is no else here. A row without a
                    // NUMMER position goes on with whatever KONTO the new Sachkonto starts with.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NUMMER", out _index))
                    {
                        _konto.AltKonto = item[_index].Replace("\"", "");
                        if (double.TryParse(_konto.AltKonto, out double altkonto))
                        {
                            _konto.AltKonto = altkonto.ToString();
                        }
                        // Rows use the ledger variant of the conversion. A non-numeric result is
                        // handled as in the personal readers: it is listed as rejected without a
                        // chart-of-accounts switch and dropped with one.
                        _konto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(_konto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(_konto.KONTO, out double neukonto))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                _konto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(_konto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                continue;
                            }
                        }
                    }
                    // The main/sub split sits inside this branch. Without a BEZEICHNUNG position,
                    // a dotted number is therefore not split into main account and sub-account.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("BEZEICHNUNG", out _index))
                    {
                        _konto.KURZBEZ = item[_index].Replace("\"", "");
                        _konto.BEZEICHNUNG = item[_index].Replace("\"", "");
                        // Example: "1200.5" gives main account 1200 and sub-account 5. The main
                        // account's names are cleared because the name belongs to the sub-account.
                        var _split = _konto.KONTO.Split('.');
                        if (_split.Length > 1)
                        {
                            _konto.KONTO = _split[0];
                            // The new client number must be numeric here. Otherwise
                            // Convert.ToInt64 throws and the row goes to the error handling.
                            _unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, _split[1], _konto.BEZEICHNUNG, _split[0]);
                            _konto.KURZBEZ = "";
                            _konto.BEZEICHNUNG = "";
                        }
                    }
                    // Only numeric account numbers are passed to Sachkonto_Nummern_Erweitern. A
                    // text that is not a number goes on and throws in Convert.ToInt64 at the range
                    // check below.
                    if (double.TryParse(_konto.KONTO, out double num))
                    {
                        _konto.Sachkonto_Nummern_Erweitern(_konto, faktoren);
                    }
                    // Accounts above the upper ledger range are dropped without a notice.
                    if (Convert.ToInt64(_konto.KONTO) > faktoren.Neu_Skr_Bis_Sachkonten) { continue; }
                    thirdPartyProvidersImport.ListeStammSachkonten.Add(_konto);
                    // Only sub-accounts actually detected, with record type "UK", are kept.
                    if (_unterkonto.SATZARTUKTO== "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(_unterkonto);
                    }
                }
                catch (Exception ex)
                {
                    if (_konto.ErrorResult(ex, n).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }
            listDatinhalt.Clear();
            // Both lists are sorted numerically by KONTO, but only when the loop finishes. An
            // early return from the error dialog leaves them in file order.
            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(konto => Convert.ToInt64(konto.KONTO)).ToList();
        }
        /// <summary>
        /// Reads split-booking lines from ebuch.csv into listEbuchungen. These lines are never
        /// added to ListeBuchung directly, only through Buchungen_Journal.
        /// </summary>
        private void Buchungen_Ebuch(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The field is replaced, not appended to, so split lines from an earlier call are
            // dropped before this file is read.
            listEbuchungen = new List<Buchung>();
            var listDatinhalt = new List<string[]>();
            listDatinhalt = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int n = 0;
            foreach (string[] item in listDatinhalt.Skip(1))
            {
                n++;
                var _index = 0;

                var _buchung = new Buchung();
                var _unterkonto = new Unterkonto();
                try
                {
                    _buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // Rows are skipped when the KONTO column is missing, when the account is
                    // listed in the skip list, or when it is rejected by the conversion.
                    if (Dict_EBuchungen.TryGetValue("KONTO", out _index))
                    {
                        _buchung.AltKonto = item[_index].Replace("\"", "");
                        // Example: "0001200" parses to 1200 and becomes "1200", so the skip check
                        // and the conversion see the number without leading zeros.
                        if (double.TryParse(_buchung.AltKonto, out double altkonto))
                        {
                            _buchung.AltKonto = altkonto.ToString();
                        }
                        var ausgeschlossen = false;
                        // Numeric numbers reach the skip check in Int64 form, and a numeric value
                        // with a fraction throws in Convert.ToInt64 and ends in the row error
                        // handling. Non-numeric numbers are checked as they are.
                        if (double.TryParse(_buchung.AltKonto, out double neukonto))
                        {
                            ausgeschlossen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_buchung.AltKonto).ToString());
                        }
                        else
                        {
                            ausgeschlossen = kontenrahmen_Alt.SkipKonto_Check(_buchung.AltKonto);
                        }
                        if (ausgeschlossen)
                        {
                            continue;
                        }
                        // If the conversion marks the booking as rejected through Abgelehnt, the
                        // row is put on the static booking notice list and skipped.
                        _buchung.KONTO = _buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();
                        if (_buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchung);
                            continue;
                        }
                    }
                    else { continue; }

                    // There is no else here: a file without a GEGENKONTO position keeps its rows,
                    // with the counter account left unset.
                    if (Dict_EBuchungen.TryGetValue("GEGENKONTO", out _index))
                    {
                        _buchung.AltGegenkonto = item[_index].Replace("\"", "");
                        // A counter-account of "-1" marks a split line. It is replaced by the
                        // clearing account before conversion.
                        if (_buchung.AltGegenkonto == "-1")
                        {
                            _buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        if (double.TryParse(_buchung.AltGegenkonto, out double altgegen))
                        {
                            _buchung.AltGegenkonto = altgegen.ToString();
                        }
                        // A rejected account has already ended the row above, so each rejected row
                        // reaches the notice list once.
                        _buchung.GEGENKONTO = _buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();
                        if (_buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchung);
                            continue;
                        }
                    }
                    if (Dict_EBuchungen.TryGetValue("NUMMER", out _index))
                    {
                        // NUMMER links these lines to the journal row with the same booking
                        // number.
                        _buchung.SortNumber = item[_index].Replace("\"", "");
                    }
                    if (Dict_EBuchungen.TryGetValue("DATUM", out _index))
                    {
                        // DATUM is used as both the posting date and the document date.
                        _buchung.BUCHUNGSDATUMTAG = item[_index].Replace("\"", "");
                        // DateTime.Parse and Convert.ToDateTime use the current culture. A date
                        // they cannot read throws and sends the row to the error handling before
                        // any amount is read.
                        _buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _buchung.BUCHUNGSDATUMTAG);
                        _buchung.KaldenderJahrMonat = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        _buchung.KaldenderJahrJahr = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        _buchung.BELEGDATUM = item[_index].Replace("\"", "");
                        _buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(_buchung.BELEGDATUM), faktoren);
                    }
                    // SOLL and HABEN are both optional. A missing position leaves that side at
                    // whatever the new Buchung holds.
                    if (Dict_EBuchungen.TryGetValue("SOLL", out _index))
                    {
                        if (!string.IsNullOrEmpty(item[_index].Replace("\"", "")))
                        {
                            _buchung.BetragSoll = Convert.ToDouble(item[_index].Replace("\"", ""));
                        }
                        else { _buchung.BetragSoll = 0; }
                    }
                    if (Dict_EBuchungen.TryGetValue("HABEN", out _index))
                    {
                        if (!string.IsNullOrEmpty(item[_index].Replace("\"", "")))
                        {
                            _buchung.BetragHaben = Convert.ToDouble(item[_index].Replace("\"", ""));
                        }
                        else
                        {
                            _buchung.BetragHaben = 0;
                        }
                    }
                    // Positive means debit. Example: debit 100 and credit 0 give 100; debit 0 and
                    // credit 250 give -250. Lines that net to zero are dropped.
                    _buchung.BETRAG = _buchung.BetragSoll - _buchung.BetragHaben;

                    if (_buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    // Split lines supply only account, counter account, number, dates, amounts and
                    // tax key. When the journal reader expands them, the text and document numbers
                    // come from the journal row.
                    if (Dict_EBuchungen.TryGetValue("TAXKEY", out _index))
                    {
                        _buchung.BUCHSTEUERSL = item[_index].Replace("\"", "");
                        // Tax key "0" means no tax key and is stored as empty.
                        if (_buchung.BUCHSTEUERSL == "0")
                        {
                            _buchung.BUCHSTEUERSL = string.Empty;
                        }
                    }
                    // Lines are added in file order. GroupBy keeps that order within each group,
                    // so expanded bookings appear in file order.
                    listEbuchungen.Add(_buchung);
                }
                catch (Exception ex)
                {
                    // As in the other readers, OK skips the row and any other answer ends this
                    // reader. The journal reader then works with the lines read so far.
                    if (_buchung.ErrorResult(ex, n).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }
            listDatinhalt.Clear();
        }
        /// <summary>
        /// Reads journal rows from buch.csv. A row is only added when ebuch.csv holds lines with
        /// the same booking number. With fewer than 3 such lines the row is kept as is; with 3 or
        /// more it is replaced by one booking per split line against the clearing account.
        /// </summary>
        private void Buchungen_Journal(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            var listDatinhalt = new List<string[]>();
            listDatinhalt = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int n = 0;
            // Grouped once up front so that each journal row only has to look up its split lines
            // by number.
            var groupEbuchungen = (listEbuchungen = listEbuchungen ?? new List<Buchung>()).GroupBy(b => b.SortNumber).ToList();
            // The field assignment above also stores an empty list when ebuch.csv was never read,
            // so the Clear at the end always has a list to work on.
            foreach (var item in listDatinhalt.Skip(1))
            {
                n++;
                var _index = 0;
                var _buchung = new Buchung();
                var _unterkonto = new Unterkonto();
                try
                {
                    _buchung.MANDANT = faktoren.Mandant_Nummer_Neu;
                    // The account handling up to the counter account matches Buchungen_Ebuch step
                    // for step. It uses the journal column map on the import object instead.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO", out _index))
                    {
                        _buchung.AltKonto = item[_index].Replace("\"", "");
                        if (double.TryParse(_buchung.AltKonto, out double altkonto))
                        {
                            _buchung.AltKonto = altkonto.ToString();
                        }
                        var ausgeschlossen = false;
                        if (double.TryParse(_buchung.AltKonto, out double neukonto))
                        {
                            ausgeschlossen = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(_buchung.AltKonto).ToString());
                        }
                        else
                        {
                           ausgeschlossen = kontenrahmen_Alt.SkipKonto_Check(_buchung.AltKonto);
                        }
                        if (ausgeschlossen)
                        {
                            continue;
                        }
                        _buchung.KONTO = _buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();
                        if (_buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchung);
                            continue;
                        }
                    }
                    else { continue; }

                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("GEGENKONTO", out _index))
                    {
                        _buchung.AltGegenkonto = item[_index].Replace("\"", "");
                        if (_buchung.AltGegenkonto == "-1")
                        {
                            _buchung.AltGegenkonto = faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                        }
                        if (double.TryParse(_buchung.AltGegenkonto, out double altgegen))
                        {
                            _buchung.AltGegenkonto = altgegen.ToString();
                        }
                        _buchung.GEGENKONTO = _buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, _unterkonto).ToString();
                        if (_buchung.Abgelehnt)
                        {
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(_buchung);
                            continue;
                        }
                    }
                    // NUMMER is the booking number that ties this row to its split lines through
                    // SortNumber below.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("NUMMER", out _index))
                    {
                        _buchung.Buchungssatznummer = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("DATUM", out _index))
                    {
                        _buchung.BUCHUNGSDATUMTAG = item[_index].Replace("\"", "");
                        _buchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, _buchung.BUCHUNGSDATUMTAG);
                        _buchung.KaldenderJahrMonat = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Month.ToString();
                        _buchung.KaldenderJahrJahr = DateTime.Parse(_buchung.BUCHUNGSDATUMTAG).Year.ToString();
                        _buchung.BELEGDATUM = item[_index].Replace("\"", "");
                        _buchung.BelegdatumsPruefung_mit_BuchungsdatumTag(Convert.ToDateTime(_buchung.BELEGDATUM), faktoren);
                    }
                    // BELEG1 and BELEG2 are read only here, and expanded split bookings copy them
                    // from this row.
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG1", out _index))
                    {
                        _buchung.BELEGNR = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG2", out _index))
                    {
                        _buchung.BELEGNR2 = item[_index].Replace("\"", "");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("SOLL", out _index))
                    {
                        if (!string.IsNullOrEmpty(item[_index].Replace("\"", "")))
                        {
                            _buchung.BetragSoll = Convert.ToDouble(item[_index].Replace("\"", ""));
                        }
                        else { _buchung.BetragSoll = 0; }
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("HABEN", out _index))
                    {
                        if (!string.IsNullOrEmpty(item[_index].Replace("\"", "")))
                        {
                            _buchung.BetragHaben = Convert.ToDouble(item[_index].Replace("\"", ""));
                        }
                        else
                        {
                            _buchung.BetragHaben = 0;
                        }
                    }
                    // Example: debit 0 and credit 250 give -250. A row netting to zero is dropped
                    // even if split lines exist for its number.
                    _buchung.BETRAG = _buchung.BetragSoll - _buchung.BetragHaben;
                    if (_buchung.BETRAG == 0)
                    {
                        continue;
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT", out _index))
                    {
                        // ";" would clash with the field separator further on, so it is replaced
                        // by "-".
                        _buchung.BUCHUNGSTEXT = item[_index].Replace("\"", "").Replace(";", "-");
                    }
                    if (thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("TAXKEY", out _index))
                    {
                        _buchung.BUCHSTEUERSL = item[_index].Replace("\"", "");
                        if (_buchung.BUCHSTEUERSL == "0")
                        {
                            _buchung.BUCHSTEUERSL = string.Empty;
                        }
                    }
                    // SortNumber is the key used for matching the split lines below. Null becomes
                    // empty, so it only matches split lines whose number is also empty.
                    _buchung.SortNumber = _buchung.Buchungssatznummer ?? string.Empty;
                    // Convert.ToInt64 requires numeric old account numbers here. A non-numeric one
                    // goes to the row error handling.
                    _buchung.KontoTypKontoEinzelbuchung(Convert.ToInt64(_buchung.AltKonto), faktoren);
                    // The counter account goes through the same conversion, and a non-numeric
                    // value throws here as well.
                    _buchung.KontoTypGegenkontoEinzelbuchung(Convert.ToInt64(_buchung.AltGegenkonto), faktoren);
                    // A booking that touches a balance-carryforward account gets booking key "7"
                    // and carries its amount as the carryforward amount. The ledger account is
                    // checked first, then the customer account, then the supplier account.
                    if (Convert.ToInt64(_buchung.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(_buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                    {
                        // Key "7" and the carryforward amount are set on the journal row only.
                        // When the row is expanded into split bookings below, these two fields are
                        // not copied.
                        _buchung.BUCHUNGSSL = "7";
                        _buchung.BetragSaldovortrag = _buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(_buchung.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(_buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                    {
                        _buchung.BUCHUNGSSL = "7";
                        _buchung.BetragSaldovortrag = _buchung.BETRAG;
                    }
                    else if (Convert.ToInt64(_buchung.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(_buchung.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                    {
                        _buchung.BUCHUNGSSL = "7";
                        _buchung.BetragSaldovortrag = _buchung.BETRAG;
                    }
                    // Groups are keyed by the split lines' SortNumber and compared with ordinary
                    // string equality, so "0042" and "42" do not match.
                    var found = groupEbuchungen.FirstOrDefault(y => y.Key == _buchung.SortNumber);
                    if (found != null)
                    {
                        // Fewer than 3 split lines means an ordinary booking and counter-booking,
                        // so the journal row is kept unchanged.
                        if (found.Count() < 3)
                        {
                            thirdPartyProvidersImport.ListeBuchung.Add(_buchung);
                        }
                        else
                        {
                            // Example: split lines of 100, -60 and -40 under one number give three
                            // bookings of those amounts against the clearing account. The journal
                            // row's own amount is not booked in this case.
                            foreach (var item1 in found)
                            {
                                // Each split line becomes its own booking against the clearing
                                // account. It takes the account and amount from the split line and
                                // the dates, document numbers and text from the journal row, so
                                // the split lines balance through the clearing account.
                                var zwischenBuchung = new Buchung();
                                zwischenBuchung.MANDANT = _buchung.MANDANT;
                                zwischenBuchung.AltKonto = item1.AltKonto;
                                zwischenBuchung.KONTO = item1.KONTO;
                                zwischenBuchung.AltGegenkonto = item1.AltGegenkonto;
                                // The clearing account is set directly as the new number. It does
                                // not go through the counter-account conversion used for journal
                                // rows.
                                zwischenBuchung.GEGENKONTO=faktoren.Neu_Skr_VerrechnungsKonto.ToString();
                                zwischenBuchung.BUCHUNGSDATUMTAG= _buchung.BUCHUNGSDATUMTAG;
                                // The date-derived fields are computed again from the journal
                                // row's date rather than copied from _buchung.
                                zwischenBuchung.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, zwischenBuchung.BUCHUNGSDATUMTAG);
                                zwischenBuchung.KaldenderJahrMonat = DateTime.Parse(zwischenBuchung.BUCHUNGSDATUMTAG).Month.ToString();
                                zwischenBuchung.KaldenderJahrJahr = DateTime.Parse(zwischenBuchung.BUCHUNGSDATUMTAG).Year.ToString();
                                zwischenBuchung.BELEGDATUM = _buchung.BELEGDATUM;
                                zwischenBuchung.BELEGNR = _buchung.BELEGNR;
                                zwischenBuchung.BELEGNR2 = _buchung.BELEGNR2;
                                // Only BETRAG is set. BetragSoll, BetragHaben, the tax key and the
                                // booking key are taken over from neither the split line nor the
                                // journal row.
                                zwischenBuchung.BETRAG = item1.BETRAG;
                                zwischenBuchung.BUCHUNGSTEXT= _buchung.BUCHUNGSTEXT;
                                thirdPartyProvidersImport.ListeBuchung.Add(zwischenBuchung);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // n excludes the header. OK skips the row; any other answer ends the reader
                    // before the split lines are cleared, so listEbuchungen keeps them.
                    if (_buchung.ErrorResult(ex, n).ToString() == "OK")
                    {
                        continue;
                    }
                    else { return; }
                }
            }
            listDatinhalt.Clear();
            // The split lines are cleared after use, so a second journal run without reading
            // ebuch.csv again finds no matches.
            listEbuchungen.Clear();
        }
    }
}
