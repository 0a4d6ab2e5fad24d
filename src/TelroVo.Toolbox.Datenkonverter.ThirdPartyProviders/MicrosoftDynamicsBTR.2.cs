/*
 * Recognises an export made of semicolon-separated text files described by an index.xml, and
 * converts it into client data, account masters, balances and bookings. The read-only flags tell
 * the caller which import options to show and preselect, while CanConvert and SetControls decide
 * whether this provider applies at all. MandantenstammAusWirtschaftsjahr builds the client record
 * from index.xml and the account files before any import. DatenEinlesen then runs the import in a
 * fixed order: DatenfelderErmitteln maps column names to positions, Verdichtungen1 and
 * Verdichtungen2 fill Dict_Verdichtung and the skip list, and the master readers and
 * Buchungen_Sachkonten_Only_Bsl4 use those maps. Results are written into the passed
 * ThirdPartyProvidersImport object and into the static notice lists of ThirdPartyProvidersImport.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
    /// <summary>
    /// One instance carries Dict_Verdichtung and the encoding between calls, so the customer and
    /// vendor readers depend on what the last Verdichtungen2 run left in that field.
    /// </summary>
    internal class MicrosoftDynamicsBTR : IThirdPartyProvider
    {

        /// <summary>
        /// Every text file in the export is read with this encoding: the SKR search, the
        /// person-length scan, PrepareData for the masters and both StreamReader passes over the
        /// ledger. A caller that sets a different encoding must do so before
        /// MandantenstammAusWirtschaftsjahr or DatenEinlesen runs.
        /// </summary>
        public Encoding encoding { get; set; } = Encoding.UTF8;

        public string Aufbereitungsart
        {
            // The label is fixed. The booking pass of this provider always ends in
            // Buchungen_Einzeln_BSL4, whatever the caller chooses.
            get { return "BSL 4"; }
        }

        public bool Automatically
        {
            get;
            set;
        }

        public bool cbx_Aufbereitung_Enabled
        {
            get;
            set;
        }

        public bool Buchungskreisverwaltung
        {
            get;
            set;
        }

        /// <summary>
        /// Controlling and tax-key management always report false, so the caller gets no such
        /// option from this provider.
        /// </summary>
        public bool Controlling_Verwaltung
        {
            get
            {
                return false;
            }
        }

        public bool Steuerschluessel_Verwaltung
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The fixed-asset option is reported as neither enabled nor checked. The booking pass also
        /// drops every posting whose contra-account type is "anlage".
        /// </summary>
        public bool chk_Anlagenbuchhaltung_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Anlagenbuchhaltung_Checked
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Postings, customers, finance, vendors, general-ledger accounts and balance lists are
        /// each reported as both enabled and checked.
        /// </summary>
        public bool chk_Buchungen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Buchungen_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Debitoren_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Finanzbuchhaltung_Checked
        {
            get
            {
                return true;
            }
        }
        public bool chk_Kreditoren_Enabled
        {
            get
            {
                return true;
            }
        }
        public bool chk_Kreditoren_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The client option is reported as checked while not enabled, unlike the other options,
        /// where both values agree.
        /// </summary>
        public bool chk_Mandant_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_Mandant_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Open-item lists are reported as neither enabled nor checked.
        /// </summary>
        public bool chk_OpListen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool chk_OpListen_Checked
        {
            get
            {
                return false;
            }
        }
        public bool chk_Sachkonten_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_Sachkonten_Checked
        {
            get
            {
                return true;
            }
        }

        public bool chk_SaldenListen_Enabled
        {
            get
            {
                return true;
            }
        }

        public bool chk_SaldenListen_Checked
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Documents, free fields and skipping standard accounts all report false.
        /// </summary>
        public bool Dokumente_Aufbereiten
        {
            get
            {
                return false;
            }
        }

        public bool FreieFelder
        {
            get
            {
                return false;
            }
        }

        public bool skipKonten_Standard
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// The prefix feature is reported as available. Of its two choices, only prepending is
        /// enabled, and neither starts out checked.
        /// </summary>
        public bool Praefix_Freischalten
        {
            get
            {
                return true;
            }
        }

        public bool Praefix_Chk_Ersetzen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Voranstellen_Checked
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Ersetzen_Enabled
        {
            get
            {
                return false;
            }
        }

        public bool Praefix_Chk_Voranstellen_Enabled
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Default prefix value reported to the caller. The reading methods use
        /// faktoren.Praefix_Debitor and faktoren.Praefix_Kreditor, not these properties, when
        /// Praefix_Personen_Voranstellen is set.
        /// </summary>
        public int Praefix_Txt_Debitoren_Value
        {
            get
            {
                return 1;
            }
        }

        public int Praefix_Txt_Kreditoren_Value
        {
            get
            {
                return 7;
            }
        }

        public string NameDerKlasse
        {
            get
            {
                // The class does not override ToString, so this returns the full type name, for
                // example
                // "TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders.MicrosoftDynamicsBTR".
                // Callers split on '.' and take the last part, "MicrosoftDynamicsBTR", as the
                // provider name.
                return ToString();
            }
        }

        /// <summary>
        /// Maps a person account number, with prefix applied and leading zeros removed, to the
        /// general-ledger account it was posted against. Verdichtungen2 clears and fills it, and
        /// Debitorenstamm and Kreditorenstamm read it, so those two readers only see mappings after
        /// the ledger pass has run.
        /// </summary>
        Dictionary<string, string> Dict_Verdichtung = new Dictionary<string, string>();

        /// <summary>
        /// The export is recognised only when one file is named exactly 03_sachposten.txt and some
        /// file name contains "index"; the name check ignores case.
        /// </summary>
        public bool CanConvert(IEnumerable<string> FremdanbieterInfos)
        {
            bool ergebnis = false;
            string buchungssatz = "03_sachposten.txt";
            string indexFile = "index";
            bool erkennungBuchung = false;
            bool erkennungIndex = false;
            // Both flags are set independently, so the two files may appear in any order in the
            // list. An empty list leaves both flags false and gives false.
            foreach (string item in FremdanbieterInfos)
            {
                // FileInfo.Name drops the directory part, so only the bare file name counts, for
                // example "03_Sachposten.txt" from any folder.
                FileInfo fileInfo = new FileInfo(item);
                if (fileInfo.Name.ToLower().Equals(buchungssatz))
                {
                    erkennungBuchung = true;
                }
                // This is a substring test, so "index.xml", "Index_alt.xml" or a folder-free name
                // such as "myindex.dat" all set the flag.
                if (fileInfo.Name.ToLower().Contains(indexFile))
                {
                    erkennungIndex = true;
                }
            }
            // Both operands are plain bools, so the non-short-circuit & gives the same result as
            // &&.
            if (erkennungBuchung & erkennungIndex)
            {
                ergebnis = true;
            }
            return ergebnis;
        }

        public List<string> EmbeddedProvider()
        {
            // A single fixed name. SetControls compares against this list, so it must match the
            // provider name the caller passes exactly.
            return new List<string>() { "MicrosoftDynamicsBTR" };
        }

        /// <summary>
        /// True only when ProviderName matches one of the names returned by EmbeddedProvider.
        /// </summary>
        public bool SetControls(string ProviderName)
        {
            bool ergebnis = false;
            EmbeddedProvider();
            // The comparison uses string ==, which is ordinal and case-sensitive, so
            // "microsoftdynamicsbtr" would not match.
            foreach (var l in EmbeddedProvider())
            {
                if (l == ProviderName)
                {
                    ergebnis = true;
                    break;
                }
            }
            return ergebnis;
        }

        /// <summary>
        /// Builds the client record from index.xml: company and place from DataSupplier, fiscal
        /// year from the first dated table, SKR parameters from the account file and the
        /// person-account lengths from the customer and vendor files.
        /// </summary>
        public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
        {
            // Each path that returns adds exactly one record to this list, so callers receive a
            // one-element list whether recognition succeeded or not.
            List<Mandantenstamm> Mandanten = new List<Mandantenstamm>();
            FileInfo f;
            Analyse ways = new Analyse();
            Mandantenstamm mandantenstamm = new Mandantenstamm();
            // Only the exact text "manuell" triggers the manual check, which decides
            // mandantenstamm.Result. Any other value treats the export as already recognised.
            if (ErkennungArt == "manuell")
            {
                ways.FremdanbieterCheckManuell(ProviderName, PathZeitraum, mandantenstamm);
            }
            else
            {
                mandantenstamm.Result = true;
            }
            // When the manual check fails and ErrorResult answers "OK", the record goes back with
            // an empty client number. Any other answer skips all reading and falls through to the
            // final Add with the record as the check left it.
            if (!mandantenstamm.Result)
            {
                if (ways.ErrorResult(ProviderName).ToString() == "OK")
                {
                    mandantenstamm.Mandantennummer = string.Empty;
                    Mandanten.Add(mandantenstamm);
                    return Mandanten;
                }
            }
            else
            {
                List<string> lstIndex = new List<string>();
                // Searches every subfolder, so a year exported into nested folders is still found.
                // With no index.xml the list is empty and Jahr below becomes null.
                lstIndex = Directory.EnumerateFiles(PathZeitraum, "index.xml".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                // More than one index.xml under the path means more than one year was exported;
                // the record is returned with Result false and an empty client number.
                if (lstIndex.Count > 1)
                {
                    // The helper receives the number of index files found and the short provider
                    // name, for example 2 and "MicrosoftDynamicsBTR".
                    mandantenstamm.Error_AnzahlJahre_Result(lstIndex.Count, NameDerKlasse.Split('.').Last()).ToString();
                    lstIndex.Clear();
                    mandantenstamm.Mandantennummer = string.Empty;
                    mandantenstamm.Result = false;
                    Mandanten.Add(mandantenstamm);
                    return Mandanten;
                }
                // The caller's faktoren is replaced by a fresh object so that DatenfelderErmitteln
                // searches only below PathZeitraum.
                faktoren = new Faktoren();
                // This local import object is never returned. It only carries the column maps that
                // the SKR search below reads from Dict_Sachkonten.
                ThirdPartyProvidersImport thirdPartyProvidersImport = new ThirdPartyProvidersImport();
                faktoren.Path_Import = PathZeitraum;
                // Fills the column maps before the SKR block runs. Without this call,
                // Dict_Sachkonten would be empty and the SKR search would fall back to columns 0
                // and 1.
                DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
                const string Personen_debitor = "04_debitor.txt";
                const string Personen_kreditor = "06_kreditor.txt";
                const string Sachkonto = "02_sachkonto.txt";
                // Jahr holds the path of the single index.xml, or null when none was found.
                // File.Exists returns false for null, so both index blocks below are then skipped.
                string Jahr = lstIndex.FirstOrDefault();
                if (File.Exists(Jahr))
                {
                    f = new FileInfo(Jahr);
                    string manuellerName = f.Directory.Name;

                    XmlDocument xd = new XmlDocument();

                    List<string> SupplierList = new List<string>();

                    xd.Load(f.FullName);

                    // GetElementsByTagName finds DataSupplier elements at any depth below the
                    // root.
                    XmlNodeList nodesSupplier = xd.DocumentElement.GetElementsByTagName("DataSupplier");
                    for (int i = 0; i < nodesSupplier.Count; i++)
                    {
                        // Slashes are removed so that closing tags turn into the same text as
                        // opening tags; splitting on "<Name>" then yields the name at index 1 and
                        // the location at index 3.
                        SupplierList.Add(nodesSupplier[i].InnerXml.Replace("/", ""));
                    }
                    for (int index = 0; index < SupplierList.Count; index++)
                    {
                        string[] splitstrings = new string[] { "<Name>", "<Location>", "<Comment>" };
                        // For an InnerXml of "<Name>Alpha &amp;
                        // Beta<Name><Location>Bonn<Location>", after slash removal, the split
                        // gives "", "Alpha &amp; Beta", "", "Bonn", "". Slashes inside values are
                        // lost as well, so a name "A/B" arrives as "AB".
                        string[] spliticon = SupplierList[index].Split(splitstrings, StringSplitOptions.None);

                        // An escaped ampersand in the company name becomes the word "und".
                        string Company = spliticon[1].Replace("&amp;", "und");
                        string Place = spliticon[3];

                        // With several DataSupplier elements, each pass overwrites these fields,
                        // so the last supplier in document order decides the name and place.
                        mandantenstamm.Name1 = Company;
                        mandantenstamm.Kurzbezeichnung = Company;
                        mandantenstamm.Ort = Place;
                        // PathOriginalFibu is the folder of index.xml. The later block sets the
                        // same value again.
                        mandantenstamm.PathOriginalFibu = f.DirectoryName;
                        mandantenstamm.Provider = NameDerKlasse.Split('.').Last();
                        mandantenstamm.Result = true;
                    }

                }

                if (File.Exists(Jahr))
                {
                    try
                    {
                        // Collects the URL text of every table, for example "02_sachkonto.txt" and
                        // "03_sachposten.txt", as candidates for a validity period.
                        List<string> nodes = new List<string>();
                        f = new FileInfo(Jahr);
                        mandantenstamm.PathOriginalFibu = f.DirectoryName;
                        #region Zeitraum index.xml
                        XmlDocument xdIndex = new XmlDocument();
                        try
                        {
                            xdIndex.Load(f.FullName);
                            // A failure while loading or collecting is swallowed. nodes then stays
                            // empty, so no period is found and the fiscal-year fields stay unset.
                            XmlNodeList MediaFileURLNodes = xdIndex.DocumentElement.GetElementsByTagName("URL");

                            for (int i = 0, loopTo = (MediaFileURLNodes.Count - 1); i <= loopTo; i++)
                                nodes.Add(MediaFileURLNodes[i].InnerXml);
                            // URLs are sorted so the period is taken from the alphabetically first
                            // table that has a Validity entry.
                            nodes = nodes.OrderBy(q => q).ToList();
                        }
                        catch (Exception ex)
                        {
                        }

                        Zeitraum Jahrgang = new Zeitraum();
                        List<Zeitraum> lstzeitraum = new List<Zeitraum>();

                        XmlDocument xd = new XmlDocument();
                        XmlNodeList lstNodes;

                        xd.Load(f.FullName);
                        // The same file is loaded a second time here, and "//Media//Table" selects
                        // every Table below any Media element.
                        lstNodes = xd.DocumentElement.SelectNodes("//Media//Table");
                        try
                        {
                            // The outer loop walks the sorted URLs and the inner loop searches
                            // every table for a matching URL. Two tables with the same URL can
                            // therefore each add a period.
                            for (int index = 0; index < nodes.Count; index++)
                            {
                                foreach (XmlNode xnode in lstNodes)
                                {
                                    // A Table without a URL element makes SelectSingleNode return
                                    // null and throws. The surrounding catch ends the whole
                                    // search, keeping only the periods found so far.
                                    if ((xnode.SelectSingleNode("URL").InnerText ?? "") == (nodes[index] ?? ""))
                                    {
                                        XmlNode ValidityNode = xnode.SelectSingleNode("Validity");

                                        // Tables without a Validity element add nothing, and the
                                        // next table is tried.
                                        if (ValidityNode is object)
                                        {
                                            try
                                            {
                                                foreach (XmlNode x in ValidityNode.ChildNodes)
                                                {
                                                    // A fresh Zeitraum per child keeps each added period
                                                    // separate from the next attempt.
                                                    Jahrgang = new Zeitraum();
                                                    Jahrgang.Datei = nodes[index];

                                                    try
                                                    {
                                                        Jahrgang.Anfang = x.SelectSingleNode("From").InnerText;
                                                        Jahrgang.Ende = x.SelectSingleNode("To").InnerText;
                                                    }
                                                    catch (Exception ex)
                                                    {
                                                        // A validity child without From or To is passed over
                                                        // and the next child is tried.
                                                        continue;
                                                    }

                                                    lstzeitraum.Add(Jahrgang);
                                                    // Only the first complete From/To pair of a table is
                                                    // used.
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

                        // index.xml
                        var temp = new List<string>();
                        // With no period found, none of the WjBeginn or WjEnde fields is set, and
                        // the record keeps whatever defaults it had.
                        if (lstzeitraum.Count > 0)
                        {
                            foreach (Zeitraum z in lstzeitraum)
                            {
                                temp.Add(z.Anfang + ";" + z.Ende);
                                // Only the first period found is used for the fiscal year.
                                break;
                            }
                            // The stored pair is split back into start at index 0 and end at index
                            // 1. Only the start is tested against the formats, and the end is
                            // assumed to have the same layout.
                            string[] check = temp[0].Split(';');
                            // The formats are tried with German culture. A match only chooses
                            // which branch cuts the text; the parsed dateValue itself is not used
                            // further.
                            string[] formats = { "dd/MM/yyyy", "M/d/yyyy h:mm tt", "MM/dd/yyyy hh:mm:ss", "M/d/yyyy h:mm:ss", "M/d/yyyy hh:mm tt", "M/d/yyyy hh tt", "M/d/yyyy h:mm", "M/d/yyyy h:mm", "MM/dd/yyyy hh:mm", "M/dd/yyyy hh:mm" };
                            DateTime dateValue;
                            // Dates that match a slash format are taken as dd/MM/yyyy by position,
                            // e.g. "01/01/2023" gives day 01, month 01, year 2023.
                            if (DateTime.TryParseExact(check[0], formats, new CultureInfo("de-DE"), DateTimeStyles.None, out dateValue))
                            {
                                // WjBeginn keeps the source text unchanged, while day, month and
                                // year are cut by position 0-1, 3-4 and 6-9.
                                mandantenstamm.WjBeginn = check[0];
                                mandantenstamm.WjBeginnTag = check[0].Substring(0, 2);
                                mandantenstamm.WjBeginnMonat = check[0].Substring(3, 2);
                                mandantenstamm.WjBeginnJahr = check[0].Substring(6, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEnde = check[1];
                                mandantenstamm.WjEndeTag = check[1].Substring(0, 2);
                                mandantenstamm.WjEndeMonat = check[1].Substring(3, 2);
                                mandantenstamm.WjEndeJahr = check[1].Substring(6, 4);
                            }
                            else
                            {
                                // Otherwise the value is read as yyyyMMdd, e.g. "20230101" becomes
                                // "01.01.2023".
                                mandantenstamm.WjBeginnTag = check[0].Substring(6, 2);
                                // A value shorter than eight characters makes Substring throw
                                // here. The catch below shows the message, and the SKR block still
                                // runs afterwards.
                                mandantenstamm.WjBeginnMonat = check[0].Substring(4, 2);
                                mandantenstamm.WjBeginnJahr = check[0].Substring(0, 4);
                                mandantenstamm.Jahr = mandantenstamm.WjBeginnJahr;
                                // The display form is rebuilt as dd.MM.yyyy from the cut parts, so
                                // the stored text no longer depends on the source layout.
                                mandantenstamm.WjBeginn = mandantenstamm.WjBeginnTag + "." + mandantenstamm.WjBeginnMonat + "." + mandantenstamm.WjBeginnJahr;
                                mandantenstamm.WjEndeTag = check[1].Substring(6, 2);
                                mandantenstamm.WjEndeMonat = check[1].Substring(4, 2);
                                mandantenstamm.WjEndeJahr = check[1].Substring(0, 4);
                                mandantenstamm.WjEnde = mandantenstamm.WjEndeTag + "." + mandantenstamm.WjEndeMonat + "." + mandantenstamm.WjEndeJahr;
                            }
                        }

                        #endregion Zeitraum index.xml
                    }
                    catch (Exception ex)
                    {
                        // Only the message is shown. The method carries on with the SKR parameters
                        // and the person-account lengths.
                        MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
                #region SKR Parameter
                try
                {
                    // One try covers the SKR search and the length scan, so an exception in either
                    // skips everything after it up to the saved-client step.
                    List<string> lstSKR = new List<string>();
                    List<string> lstSKRValues = new List<string>();

                    // If the normal file name is missing, a name with a space before ".txt" is
                    // tried as well.
                    lstSKR = Directory.EnumerateFiles(PathZeitraum, Sachkonto.Replace(" ", string.Empty).ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (lstSKR.Count == 0)
                    {
                        lstSKR = Directory.EnumerateFiles(PathZeitraum, "sachkonto .txt".ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    }
                    // With no general-ledger file, SkrParameter is not called at all and the SKR
                    // fields of the record stay as they were.
                    if (lstSKR.Count > 0)
                    {
                        // Default column positions, used when the index gives none.
                        int Position_Name = 1;
                        int Position_Konten = 0;
                        int Value_tmp;
                        // Default column positions are number at 0 and name at 1; index.xml
                        // entries "Nr" or "Nr." override the number column, with "Nr." winning if
                        // both exist.
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out Value_tmp))
                            Position_Name = Value_tmp;

                        int Value_tmp2;
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out Value_tmp2))
                            Position_Konten = Value_tmp2;

                        int Value_tmp3;
                        if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out Value_tmp3))
                            Position_Konten = Value_tmp3;

                        // Each parameter starts empty and stays empty when no row matches.
                        // SkrParameter then receives an empty string for it.
                        string bank = string.Empty;
                        string beteiligung = string.Empty;
                        string geldtransit = string.Empty;
                        string kasse = string.Empty;
                        string eroeffnung = string.Empty;
                        string forderung_lul = string.Empty;
                        string lulsonst = string.Empty;

                        // Only the first file found is read, using the instance encoding.
                        lstSKRValues = File.ReadAllLines(lstSKR[0], encoding).ToList();
                        // This loop and each search below walk the file from the top
                        // independently, so the order of the searches does not affect which row
                        // each one finds.
                        for (int i = 0, loopTo = (lstSKRValues.Count - 1); i <= loopTo; i++)
                        {
                            // Every search skips total and heading rows the same way: column 1
                            // containing "summe", or column 2 containing summe, ueberschrift,
                            // bis-summe or von-summe.
                            if (!lstSKRValues[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                // A line with fewer than three fields skips this test. A line with
                                // fewer than two fields throws on ElementAt(1) and ends the SKR
                                // block through the outer catch.
                                if (lstSKRValues[i].Split(';').Count() > 2 && (lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // The name must start with the text, so "Bank 2" and
                                // "Bankgebühren" both match. Straight and curly quotes are removed
                                // before the lower-case test.
                                if (lstSKRValues[i].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bank"))
                                {
                                    // The number is taken from Position_Konten, after the same
                                    // quote removal, for example "\"01200\"" becomes "01200".
                                    bank = lstSKRValues[i].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    // Converting through Int64 removes leading zeros, e.g. "01200"
                                    // becomes "1200"; a non-numeric number throws and ends the
                                    // whole SKR block.
                                    bank = Convert.ToString(Convert.ToInt64(bank));
                                    // Only the first matching row is used for each parameter.
                                    break;
                                }
                            }
                        }
                        for (int i = 0, loopTo1 = (lstSKRValues.Count - 1); i <= loopTo1; i++)
                        {
                            if (!lstSKRValues[i].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i].Split(';').Count() > 2 && (lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // Rows whose name starts with "ford lul" supply the value passed
                                // to SkrParameter in the beteiligung position.
                                if (lstSKRValues[i].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("ford lul"))
                                {
                                    beteiligung = lstSKRValues[i].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    beteiligung = Convert.ToString(Convert.ToInt64(beteiligung));
                                    break;
                                }
                            }
                        }
                        for (int i1 = 0, loopTo2 = (lstSKRValues.Count - 1); i1 <= loopTo2; i1++)
                        {
                            if (!lstSKRValues[i1].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i1].Split(';').Count() > 2 && (lstSKRValues[i1].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i1].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i1].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i1].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // Same row filter. The first row whose name starts with
                                // "geldtransit" supplies the transit account.
                                if (lstSKRValues[i1].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("geldtransit"))
                                {
                                    geldtransit = lstSKRValues[i1].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    geldtransit = Convert.ToString(Convert.ToInt64(geldtransit));
                                    break;
                                }
                            }
                        }
                        for (int i2 = 0, loopTo3 = (lstSKRValues.Count - 1); i2 <= loopTo3; i2++)
                        {
                            if (!lstSKRValues[i2].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i2].Split(';').Count() > 2 && (lstSKRValues[i2].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i2].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i2].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i2].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // Here lower-casing happens before the curly quotes are removed.
                                // That gives the same text, because those quote characters have no
                                // case.
                                if (lstSKRValues[i2].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).ToLower().Replace("„", string.Empty).Replace("“", string.Empty).StartsWith("kasse"))
                                {
                                    kasse = lstSKRValues[i2].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    kasse = Convert.ToString(Convert.ToInt64(kasse));
                                    break;
                                }
                            }
                        }
                        for (int i3 = 0, loopTo4 = (lstSKRValues.Count - 1); i3 <= loopTo4; i3++)
                        {
                            if (!lstSKRValues[i3].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i3].Split(';').Count() > 2 && (lstSKRValues[i3].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i3].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i3].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i3].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // The first row whose name starts with "entgelt erworb konz" fills
                                // forderung_lul, unless the edv-software search below finds a row.
                                if (lstSKRValues[i3].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("entgelt erworb konz"))
                                {
                                    forderung_lul = lstSKRValues[i3].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    forderung_lul = Convert.ToString(Convert.ToInt64(forderung_lul));
                                    break;
                                }
                            }
                        }
                        for (int i4 = 0, loopTo5 = (lstSKRValues.Count - 1); i4 <= loopTo5; i4++)
                        {
                            if (!lstSKRValues[i4].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i4].Split(';').Count() > 2 && (lstSKRValues[i4].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i4].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i4].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i4].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                if (lstSKRValues[i4].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("edv-software"))
                                {
                                    // This result overwrites the value found by the previous
                                    // search, so forderung_lul holds the edv-software account
                                    // whenever such a row exists.
                                    forderung_lul = lstSKRValues[i4].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    forderung_lul = Convert.ToString(Convert.ToInt64(forderung_lul));
                                    break;
                                }
                            }
                        }
                        for (int i5 = 0, loopTo6 = (lstSKRValues.Count - 1); i5 <= loopTo6; i5++)
                        {
                            if (!lstSKRValues[i5].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i5].Split(';').Count() > 2 && (lstSKRValues[i5].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i5].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i5].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i5].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // The opening-balance account comes from the first name starting
                                // with "bilanzeroeffnungskonto", and is normalised like the
                                // others, for example "09000" becomes "9000".
                                if (lstSKRValues[i5].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("bilanzeroeffnungskonto"))
                                {
                                    eroeffnung = lstSKRValues[i5].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    eroeffnung = Convert.ToString(Convert.ToInt64(eroeffnung));
                                    break;
                                }
                            }
                        }
                        for (int i6 = 0, loopTo7 = (lstSKRValues.Count - 1); i6 <= loopTo7; i6++)
                        {
                            if (!lstSKRValues[i6].Split(';').ElementAt(1).Replace("\"", string.Empty).ToLower().Contains("summe"))
                            {
                                if (lstSKRValues[i6].Split(';').Count() > 2 && (lstSKRValues[i6].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("summe") || lstSKRValues[i6].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("ueberschrift") || lstSKRValues[i6].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("bis-summe") || lstSKRValues[i6].Split(';').ElementAt(2).Replace("\"", string.Empty).ToLower().Contains("von-summe")))
                                    continue;
                                // The first name starting with "verbdlk lul" supplies the last SKR
                                // value, lulsonst.
                                if (lstSKRValues[i6].Split(';').ElementAt(Position_Name).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty).ToLower().StartsWith("verbdlk lul"))
                                {
                                    lulsonst = lstSKRValues[i6].Split(';').ElementAt(Position_Konten).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                                    lulsonst = Convert.ToString(Convert.ToInt64(lulsonst));
                                    break;
                                }
                            }
                        }
                        // The record itself is passed in as the first argument, and the seven
                        // values follow in the order bank, beteiligung, geldtransit, kasse,
                        // forderung_lul, eroeffnung, lulsonst.
                        mandantenstamm.SkrParameter(mandantenstamm, bank, beteiligung, geldtransit, kasse, forderung_lul, eroeffnung, lulsonst);
                        // When SkrParameter has set a general-ledger account length, that length
                        // is marked as found rather than entered by hand.
                        if (!string.IsNullOrEmpty(mandantenstamm.LaengeSachkonten))
                        {
                            mandantenstamm.Art_Laenge_Sachkonten = "ermittelt";
                        }
                    }
                    // The person-length scan runs whether or not a general-ledger file was found.
                    List<string> lstFile4digits = new List<string>();
                    List<string> lstValues = new List<string>();
                    List<int> Length4digits = new List<int>();
                    List<int> Length5digits_creditors = new List<int>();
                    List<int> Length5digits_debitors = new List<int>();
                    // Only the first customer file found below PathZeitraum is measured.
                    lstFile4digits = Directory.EnumerateFiles(PathZeitraum, Personen_debitor.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (lstFile4digits.Count > 0)
                    {
                        lstValues = File.ReadAllLines(lstFile4digits[0], encoding).ToList();
                        // Every line is measured, including any non-numeric first line, which is
                        // measured as its raw text.
                        for (int i7 = 0, loopTo8 = (lstValues.Count - 1); i7 <= loopTo8; i7++)
                        {
                            // The account number is taken from column 0 by position here, not from
                            // the index map, after straight and curly quotes are removed.
                            string number = lstValues[i7].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (double.TryParse(number, out _))
                            {
                                // Numeric account numbers are normalised through double before
                                // measuring, so "00123" counts as 3 digits.
                                number = Convert.ToDouble(number).ToString();
                            }
                            // Length4digits collects customer and vendor lengths together; the
                            // other two lists keep them apart.
                            Length4digits.Add(number.Length);
                            Length5digits_debitors.Add(number.Length);
                        }
                    }
                    // The file and line lists are reused for the vendor file. The length lists are
                    // kept so that both sets reach Personen_Laengen.
                    lstFile4digits.Clear();
                    lstValues.Clear();

                    lstFile4digits = Directory.EnumerateFiles(PathZeitraum, Personen_kreditor.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
                    if (lstFile4digits.Count > 0)
                    {
                        lstValues = File.ReadAllLines(lstFile4digits[0], encoding).ToList();
                        for (int i8 = 0, loopTo9 = (lstValues.Count - 1); i8 <= loopTo9; i8++)
                        {
                            string number = lstValues[i8].Split(';').ElementAt(0).Replace("\"", string.Empty).Replace("„", string.Empty).Replace("“", string.Empty);
                            if (double.TryParse(number, out _))
                            {
                                // As with customers, "000701" is measured as "701", length 3,
                                // while a value such as "K701" keeps its full length 4.
                                number = Convert.ToDouble(number).ToString();
                            }
                            Length4digits.Add(number.Length);
                            Length5digits_creditors.Add(number.Length);
                        }
                    }
                    // Personen_Laengen receives the customer lengths, the vendor lengths and the
                    // combined list. It sets LaengePersonenkonten and may clear Result, which the
                    // next check reads.
                    mandantenstamm.Personen_Laengen(mandantenstamm, Length5digits_debitors, Length5digits_creditors, Length4digits);

                    // A negative result from Personen_Laengen ends the method with an empty client
                    // number, and the saved-client file is not applied.
                    if (!mandantenstamm.Result)
                    {
                        mandantenstamm.Mandantennummer = string.Empty;
                        Mandanten.Add(mandantenstamm);
                        return Mandanten;
                    }

                    // Person accounts shorter than 5 digits cannot be redirected by a prefix; only
                    // on Yes does the import continue, otherwise an empty client record is
                    // returned.
                    if (Convert.ToInt32(mandantenstamm.LaengePersonenkonten) < 5)
                    {
                        // The Yes/No prompt is shown only for lengths below 5, for example 4. A
                        // length of 5 or more continues without asking.
                        if (MessageBox.Show("Die Personenkonten haben eine Länge kleiner 5-stellig." + "\r\n\r\n" + "Bitte fertigen Sie eine Umleitungstabelle an." + "\r\n\r\n" + "Diese können nicht mit dem Schalter Präfix voranstellen umgeleitet werden." + "\r\n\r\n" + "Wollen Sie die Daten dennoch einlesen?", "Microsoft Dynamics + Navision - Länge Personenkonten", MessageBoxButtons.YesNo, MessageBoxIcon.Information) == DialogResult.Yes)
                        {
                            // Yes only releases the temporary lists. Reading then continues to the
                            // saved-client step.
                            lstFile4digits.Clear();
                            Length4digits.Clear();
                            Length5digits_debitors.Clear();
                            Length5digits_creditors.Clear();
                            lstSKR.Clear();
                            lstSKRValues.Clear();
                            lstValues.Clear();
                        }
                        else
                        {
                            lstFile4digits.Clear();
                            Length4digits.Clear();
                            Length5digits_debitors.Clear();
                            Length5digits_creditors.Clear();
                            lstSKR.Clear();
                            lstSKRValues.Clear();
                            lstValues.Clear();
                            // No replaces the collected record with a new, empty Mandantenstamm,
                            // so the caller gets nothing from this export.
                            mandantenstamm = new Mandantenstamm();
                            Mandanten.Add(mandantenstamm);
                            return Mandanten;
                        }
                    }
                    // Normal end of the SKR region: the temporary lists are released before the
                    // saved-client lookup.
                    lstFile4digits.Clear();
                    lstValues.Clear();
                    Length4digits.Clear();
                    lstSKR.Clear();
                    lstSKRValues.Clear();
                }
                catch (Exception ex)
                {
                    // The error is only shown. The saved-client step and the final Add still run
                    // with whatever was gathered.
                    MessageBox.Show(ex.Message, "Hinweis Mandantenstamm Wirtschatfsjahr", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                #endregion SKR Parameter
                // MandantenstammGespeichert
                var lstI6smnr = Directory.EnumerateFiles(PathZeitraum, "dtb_mandant2.csv", System.IO.SearchOption.AllDirectories).ToList();
                // If a saved client file exists, MandantenstammGespeichert is given it to apply to
                // the record.
                if (lstI6smnr.Count > 0)
                    mandantenstamm.MandantenstammGespeichert(mandantenstamm, lstI6smnr);
            }

            // Reached after successful reading and also when a failed manual check was not
            // confirmed with "OK".
            Mandanten.Add(mandantenstamm);
            return Mandanten;
        }

        /// <summary>
        /// Order matters: the field map must exist before any file is read, and the
        /// collective-account pass must run before the customer and vendor masters, which look up
        /// Dict_Verdichtung.
        /// </summary>
        public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
        {
            // The balance check dictionary is shared by all three masters, so an account number
            // used by more than one of them is merged into one balance.
            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste = new Dictionary<string, double>();
            // f is reused for each file found in the loop below.
            FileInfo f;
            const string Personen_debitor = "04_debitor.txt";
            const string Personen_kreditor = "06_kreditor.txt";
            const string Sachkonto = "02_sachkonto.txt";
            const string sachposten = "03_sachposten.txt";
            string path_Personen_debitor = string.Empty;
            string path_Personen_kreditor = string.Empty;
            string path_Sachkonto = string.Empty;
            string path_sachposten = string.Empty;
            List<string> lstPaths = new List<string>();
            // All .txt files under the import path are listed once, and each target is picked from
            // this list by name.
            lstPaths = new List<string>(Directory.EnumerateFiles(faktoren.Path_Import, "*.txt".ToLower(), System.IO.SearchOption.AllDirectories)).ToList();
            // When two files share a name in different folders, the later one in enumeration order
            // wins, because each match overwrites the path.
            foreach (string file in lstPaths)
            {
                f = new FileInfo(file);
                // File names are compared lower-case with spaces removed, so "02_Sachkonto .txt"
                // also matches.
                string dateiname = f.Name.ToLower().Replace(" ", string.Empty);
                // A master whose checkbox is off keeps an empty path, and its reader below is
                // skipped.
                if (dateiname.Equals(Personen_debitor))
                {
                    if (faktoren.Chk_Debitoren)
                    {
                        path_Personen_debitor = f.FullName;
                    }
                }
                else if (dateiname.Equals(Personen_kreditor))
                {
                    if (faktoren.Chk_Kreditoren)
                    {
                        path_Personen_kreditor = f.FullName;
                    }
                }
                else if (dateiname.Equals(Sachkonto))
                {
                    if (faktoren.Chk_Sachkonten)
                    {
                        path_Sachkonto = f.FullName;
                    }
                }
                else if (dateiname.Equals(sachposten))
                {
                    // The ledger file is always read, whether or not the postings checkbox is set.
                    path_sachposten = f.FullName;
                }
            }
            // The column maps are rebuilt from index.xml on every import, so a changed export
            // layout is picked up each time.
            DatenfelderErmitteln("index.xml", thirdPartyProvidersImport, faktoren);
            if (!string.IsNullOrEmpty(path_sachposten))
            {
                // This pass also fills kontenrahmen_Alt.dictSkipkonten, which Sachkontenstamm and
                // the booking pass check, so it must run before both.
                Verdichtungen1(path_sachposten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Sachkonto))
            {
                // The general-ledger master runs before the persons. Its balances enter
                // Dict_Abgleich_Saldenliste first, and a person account with the same new number
                // is then only added to that sum.
                Sachkontenstamm(path_Sachkonto, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            // Customers are read before vendors. A vendor whose new number equals a customer's is
            // merged into the comparison sum rather than listed as its own balance.
            if (!string.IsNullOrEmpty(path_Personen_debitor))
            {
                Debitorenstamm(path_Personen_debitor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_Personen_kreditor))
            {
                Kreditorenstamm(path_Personen_kreditor, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
            }
            if (!string.IsNullOrEmpty(path_sachposten))
            {
                // The ledger is read a second time, now as bookings. Saldenabgleich_ListeBuchung
                // follows only when that happens, so its check runs after the bookings exist.
                Buchungen_Sachkonten_Only_Bsl4(path_sachposten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);
                thirdPartyProvidersImport.Saldenabgleich_ListeBuchung(faktoren);
            }
        }

        /// <summary>
        /// Maps each field name in index.xml to its column position per file; the position counts
        /// every child node, so skipped nodes still move later fields along.
        /// </summary>
        private void DatenfelderErmitteln(string Analysedatei, ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
        {
            // All four maps are replaced first. A missing or broken index.xml therefore leaves
            // them empty rather than holding columns from an earlier import.
            thirdPartyProvidersImport.Dict_Debitoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten = new Dictionary<string, int>();

            string indexFile = "index.xml";
            List<string> Result = new List<string>();
            // Searches all subfolders of faktoren.Path_Import. With no match, no message is shown
            // and the maps stay empty, so every later TryGetValue fails and the readers skip their
            // lines.
            Result = Directory.EnumerateFiles(faktoren.Path_Import, indexFile.ToLower(), System.IO.SearchOption.AllDirectories).ToList();
            if (Result.Count > 0)
            {
                // Only the first index.xml found is used; its folder is where the file is loaded
                // from.
                DirectoryInfo f = new DirectoryInfo(Result.First());
                // The DirectoryInfo is built over the file path, so Parent is the folder that
                // contains index.xml.
                f = f.Parent;
                string path_index = Path.Combine(f.FullName, indexFile);
                if (File.Exists(path_index))
                {
                    XmlDocument xd = new XmlDocument();

                    try
                    {
                        xd.Load(Path.Combine(f.FullName, indexFile));

                        XmlNodeList nodesMedia = xd.DocumentElement.SelectNodes("//Media//Table");
                        // Each Table is compared against all four file names in turn. URLs are
                        // compared lower-case and must match the whole name.
                        foreach (XmlNode xNode in nodesMedia)
                        {
                            // Debitoren
                            if ((xNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("04_debitor.txt"))
                            {
                                // A table without VariableLength gives null here. The foreach then
                                // throws, and the catch moves on to the next Table.
                                XmlNode lstnodes = xNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int number = 0;
                                    // Example: children Nr., Name, Ort give Nr at 0, Name at 1 and
                                    // Ort at 2.
                                    foreach (XmlNode node in lstnodes.ChildNodes)
                                    {
                                        Datenfeld datenfelder = new Datenfeld();
                                        try
                                        {
                                            // Dots are removed from names, so "Nr." becomes "Nr";
                                            // the general-ledger file keeps them, which is why the
                                            // SKR search also looks for "Nr.".
                                            datenfelder.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfelder.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            // A child without a Name element throws and continues
                                            // before number is increased, so the next named field
                                            // takes the position that child would have had.
                                            continue;
                                        }

                                        // For duplicate field names the first position is kept.
                                        if (!thirdPartyProvidersImport.Dict_Debitoren.ContainsKey(datenfelder.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Debitoren.Add(datenfelder.Description, number);
                                        }
                                        // A duplicate name still advances the counter. For Nr.,
                                        // Name, Nr., the second Nr is not added, and the next
                                        // field gets position 3.
                                        number += 1;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // continue here moves to the next Table. The checks for the
                                    // other three file names on this table are skipped, which is
                                    // harmless because its URL already matched the customer file.
                                    continue;
                                }
                            }
                            // Kreditoren
                            if ((xNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("06_kreditor.txt"))
                            {
                                XmlNode lstnodes = xNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int number = 0;
                                    foreach (XmlNode node in lstnodes.ChildNodes)
                                    {
                                        Datenfeld datenfelder = new Datenfeld();
                                        try
                                        {
                                            datenfelder.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfelder.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        // Vendors follow the same rules as customers: dots
                                        // removed, first position kept for duplicates.
                                        if (!thirdPartyProvidersImport.Dict_Kreditoren.ContainsKey(datenfelder.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfelder.Description, number);
                                        }
                                        number += 1;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Sachkonten
                            if ((xNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("02_sachkonto.txt"))
                            {
                                XmlNode lstnodes = xNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int number = 0;
                                    foreach (XmlNode node in lstnodes.ChildNodes)
                                    {
                                        Datenfeld datenfelder = new Datenfeld();
                                        try
                                        {
                                            // Names keep their dots here, so both "Nr" and "Nr."
                                            // can be separate keys. Sachkontenstamm and the SKR
                                            // search therefore try both.
                                            datenfelder.Feld = node.SelectSingleNode("Name").InnerText;
                                            datenfelder.Description = node.SelectSingleNode("Name").InnerText;
                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Sachkonten.ContainsKey(datenfelder.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfelder.Description, number);
                                        }
                                        number += 1;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    continue;
                                }
                            }
                            // Buchungen
                            if ((xNode.SelectSingleNode("URL").InnerText ?? "").ToLower().Equals("03_sachposten.txt"))
                            {
                                // The ledger map is the one that Verdichtungen1 and the booking
                                // pass depend on. A missing VariableLength leaves it empty and
                                // triggers the missing-field warning below.
                                XmlNode lstnodes = xNode.SelectSingleNode("VariableLength");
                                try
                                {
                                    int number = 0;
                                    foreach (XmlNode node in lstnodes.ChildNodes)
                                    {
                                        Datenfeld datenfelder = new Datenfeld();

                                        try
                                        {
                                            datenfelder.Feld = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            datenfelder.Description = node.SelectSingleNode("Name").InnerText.Replace(".", string.Empty);
                                            // These two names arrive cut off in the index and are
                                            // mapped to their full names, which the later lookups
                                            // use.
                                            if (datenfelder.Description.Equals("GlobalerDimensionsco"))
                                            {
                                                datenfelder.Feld = "GlobalerDimensionscode1";
                                                datenfelder.Description = "GlobalerDimensionscode1";
                                            }
                                            else if (datenfelder.Description.Equals("MwStProduktbuchungsg"))
                                            {
                                                datenfelder.Feld = "MwStProduktbuchungsgruppe";
                                                datenfelder.Description = "MwStProduktbuchungsgruppe";
                                            }

                                        }
                                        catch (Exception ex)
                                        {
                                            continue;
                                        }

                                        if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey(datenfelder.Description))
                                        {
                                            thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.Add(datenfelder.Description, number);
                                        }



                                        // Like the other maps, duplicates and renamed fields still
                                        // advance the counter.
                                        number += 1;
                                    }
                                }
                                catch (Exception ex)
                                {
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // After this message the method returns to the field checks below without
                        // throwing, so the caller carries on with whatever maps were built.
                        MessageBox.Show(ex.Message + "\r\n\r\n" + "Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen." + "\r\n\r\n" + "Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.", "Index.xml", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    }
                }
                else
                {
                    MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }

                // These flags gather which required ledger columns are missing, and ErrorResult
                // gathers one line of text per missing field.
                bool Belegdatum = true;
                bool Transkationsnummer = true;
                bool Herkunftskz = true;
                bool Herkunftsnr = true;
                string ErrorResult = string.Empty;

                // The checks run on the ledger map only. Missing customer, vendor or
                // general-ledger fields give no warning here.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Belegdatum"))
                {
                    Belegdatum = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => Belegdatum" + "\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Transaktionsnr"))
                {
                    Transkationsnummer = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => Transkationsnummer" + "\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsart"))
                {
                    Herkunftskz = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => Herkunftsart" + "\r\n";
                }
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("Herkunftsnr"))
                {
                    Herkunftsnr = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => Herkunftsnr" + "\r\n";
                }

                // A missing VAT group or dimension field is also collected into Herkunftsnr, so it
                // triggers the warning too.
                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("MwStProduktbuchungsgruppe"))
                {
                    Herkunftsnr = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => MwStProduktbuchungsgruppe" + "\r\n";
                }

                if (!thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.ContainsKey("GlobalerDimensionscode1"))
                {
                    Herkunftsnr = false;
                    ErrorResult += "Buchungen Sachkonten haben kein Feld => GlobalerDimensionscode1" + "\r\n";
                }


                // The warning does not stop the import; processing goes on with the fields that
                // exist.
                if (!Belegdatum || !Transkationsnummer || !Herkunftskz || !Herkunftsnr)
                {
                    // One message lists every missing field together, for example both Belegdatum
                    // and Herkunftsnr when both are absent.
                    MessageBox.Show(ErrorResult + "\r\n\r\n" + "Bitte lassen sie in den genannten Fällen die fehlenden Felder mit ausgeben." + "\r\n\r\n" + "Die Datenaufbereitung wird zu fehlerhaften Ergebnissen führen.", "Fehler bei der Bereitstellung der Daten", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                }
                // Only the local search list is cleared. The filled maps stay on the import
                // object.
                Result.Clear();
            }
        }

        /// <summary>
        /// First pass over the ledger file: collects single-sided postings whose origin is a
        /// customer or vendor and that carry no VAT product group and no dimension code, so that
        /// each person account can later be mapped to the general-ledger account it was posted
        /// against.
        /// </summary>
        private void Verdichtungen1(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // German culture is used for amounts, so commas are decimal marks and dots group
            // thousands.
            CultureInfo cUEN = CultureInfo.CreateSpecificCulture("de-DE");
            // Collects only the postings that pass every filter below. Verdichtungen2 later groups
            // them.
            List<Buchung> Liste_Buchung = new List<Buchung>();
            int count = 0;
            // The using block closes the file even when a line handler continues early.
            using (var sr = new StreamReader(path, encoding))
            {
                string line = sr.ReadLine();
                // Reading stops at the first empty line, so anything after a blank line in the
                // file is ignored.
                while (!string.IsNullOrEmpty(line))
                {
                    count += 1;
                    var b = new Buchung();
                    StringReader sr1;
                    string[] split;
                    string Dim1_Data = string.Empty;
                    // A line is first parsed with quoted fields; if that throws, it is parsed
                    // again treating quotes as plain text.
                    try
                    {
                        sr1 = new StringReader(line);
                        // With quote handling, "A;B";C gives the two fields A;B and C. In the
                        // fallback the same line gives three fields, with the quotes kept.
                        var Parser = new TextFieldParser(sr1);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        // The StringReader holds a single line, so a quote left open to the end
                        // makes ReadFields throw, which leads to the fallback parse.
                        split = Parser.ReadFields();
                        Parser.Dispose();
                        sr1.Dispose();
                        sr1 = null;
                    }
                    catch (Exception ex)
                    {
                        sr1 = new StringReader(line);
                        var Parser = new TextFieldParser(sr1);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = false;
                        split = Parser.ReadFields();
                        Parser.Dispose();
                        sr1.Dispose();
                        sr1 = null;
                    }
                    try
                    {
                        int int_Herkunftskz;
                        // Herkunftsart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int_Herkunftskz))
                        {
                            // TrimEnd with an empty array removes trailing whitespace only, so
                            // leading spaces in the value stay.
                            b.Herkunftskz = split[int_Herkunftskz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            // The origin type is compared case-insensitively, so "Debitor" and
                            // "KREDITOR" both qualify. If the Herkunftsart column is missing from
                            // the map, the line reaches the normal read at the end without being
                            // collected.
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                int int_MwStProduktbuchungsgruppeBU_FREIESFELD1;
                                // MwStProduktbuchungsgruppe
                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("MwStProduktbuchungsgruppe", out int_MwStProduktbuchungsgruppeBU_FREIESFELD1))
                                {
                                    // A non-empty VAT product group stops the chain. The line is
                                    // then not collected and the loop moves to the next line.
                                    b.BU_FREIESFELD1 = split[int_MwStProduktbuchungsgruppeBU_FREIESFELD1].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                    if (string.IsNullOrEmpty(b.BU_FREIESFELD1))
                                    {
                                        int int_Herkunftkontonr;
                                        // Herkunftkontonr
                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out int_Herkunftkontonr))
                                        {
                                            // The origin number becomes the person account.
                                            // Example: origin "0042" with customer prefix "1"
                                            // becomes "10042" and stays "10042". Without the
                                            // prefix it becomes "42". Debitorenstamm and
                                            // Kreditorenstamm build AltKonto the same way, which
                                            // keeps the Dict_Verdichtung keys matching.
                                            b.AltGegenkonto = split[int_Herkunftkontonr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                            if (faktoren.Praefix_Personen_Voranstellen)
                                            {
                                                if (b.Herkunftskz.ToLower().Equals("debitor"))
                                                {
                                                    b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                                }
                                                else
                                                {
                                                    b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                                }
                                            }
                                            if (double.TryParse(b.AltGegenkonto, out _))
                                            {
                                                b.AltGegenkonto = Convert.ToDouble(b.AltGegenkonto).ToString();
                                            }
                                            // GEGENKONTO starts as the prepared person account and
                                            // is only redirected through dictKrUmleitung when a
                                            // non-standard chart change is active.
                                            // Dict_Verdichtung is keyed by AltGegenkonto, while
                                            // the sort in Verdichtungen2 uses GEGENKONTO.
                                            b.GEGENKONTO = b.AltGegenkonto;
                                            string value;
                                            if (faktoren.KrWechselAktiv && !faktoren.KrWechselStandard)
                                            {
                                                if (kontenrahmen_Alt.dictKrUmleitung.TryGetValue(b.GEGENKONTO, out value))
                                                    b.GEGENKONTO = value;
                                            }
                                            int int_Belegnr;
                                            // Transaktionsnr
                                            if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out int_Belegnr))
                                            {
                                                // The raw transaction number, without the date that
                                                // the booking pass appends, is the grouping key in
                                                // Verdichtungen2.
                                                b.SortNumber = split[int_Belegnr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                                int int_GlobalerDimensionscode1;

                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("GlobalerDimensionscode1", out int_GlobalerDimensionscode1))
                                                {
                                                    // The dimension code must also be empty for the line
                                                    // to be collected.
                                                    b.BU_FREIESFELD2 = split[int_GlobalerDimensionscode1].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                                    if (string.IsNullOrEmpty(b.BU_FREIESFELD2))
                                                    {
                                                        int int_Gegenkontoart;
                                                        // Gegenkontoart
                                                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out int_Gegenkontoart))
                                                        {
                                                            // The contra-account type must be neither customer
                                                            // nor vendor. An empty value or "Sachkonto" passes,
                                                            // and "Debitor" stops the line.
                                                            Dim1_Data = split[int_Gegenkontoart].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                                            if (Dim1_Data.ToLower() != "debitor" & Dim1_Data.ToLower() != "kreditor")
                                                            {
                                                                int int_Belegkonto;
                                                                // Belegkonto
                                                                if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out int_Belegkonto))
                                                                {
                                                                    // The general-ledger account number becomes
                                                                    // AltKonto, the collective-account candidate. An
                                                                    // empty one is not collected.
                                                                    b.AltKonto = split[int_Belegkonto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                                                    if (string.IsNullOrEmpty(b.AltKonto))
                                                                    {
                                                                        // Each early exit must read the next line itself
                                                                        // before continue, otherwise the loop would process
                                                                        // the same line forever.
                                                                        line = sr.ReadLine();
                                                                        continue;
                                                                    }
                                                                    // Normalised like the person account, for example
                                                                    // "01400" becomes "1400", so it matches the
                                                                    // skip-list keys that the later passes test.
                                                                    if (double.TryParse(b.AltKonto, out _))
                                                                    {
                                                                        b.AltKonto = Convert.ToDouble(b.AltKonto).ToString();
                                                                    }
                                                                    int int_Betrag;
                                                                    if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out int_Betrag))
                                                                    {
                                                                        // Amounts are parsed with German culture, so
                                                                        // "1.234,56" gives 1234.56.
                                                                        b.BETRAG = Convert.ToDouble(split[int_Betrag].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()), cUEN);
                                                                        // The posting is collected only when a Betrag column
                                                                        // exists. A non-numeric amount throws, and the catch
                                                                        // below skips the line.
                                                                        Liste_Buchung.Add(b);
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
                                // Postings whose origin is neither customer nor vendor are passed
                                // over.
                                line = sr.ReadLine();
                                continue;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure on a line, such as a column index past the end of a short
                        // line, silently skips that line.
                        line = sr.ReadLine();
                        continue;
                    }
                    // Reached by lines that were collected and by lines that stopped at one of the
                    // nested conditions.
                    line = sr.ReadLine();
                }
            }
            // Runs after the whole file is read because grouping needs all lines of a transaction.
            Verdichtungen2(Liste_Buchung, kontenrahmen_Alt);
        }

        /// <summary>
        /// Groups the collected postings by transaction number and records, per person account, the
        /// first general-ledger account seen; that account also goes into the skip list so its own
        /// balance is not imported twice.
        /// </summary>
        private void Verdichtungen2(List<Buchung> list, Kontenrahmen kontenrahmen_Alt)
        {
            // Both collections are rebuilt on every run; Dict_Verdichtung is a field, so without
            // this a second import would keep mappings from the previous file.
            Dict_Verdichtung.Clear();
            kontenrahmen_Alt.dictSkipkonten.Clear();
            // Each group holds the collected postings of one transaction number.
            var BuchungenGroup1 = list.GroupBy(b => b.SortNumber);
            foreach (var grp1 in BuchungenGroup1)
            {
                int value = grp1.Count();
                if (value == 0)
                    continue;

                // A single posting in a transaction maps its person account straight to its
                // general-ledger account.
                if (value == 1)
                {
                    var firstRow = new Buchung();
                    firstRow = grp1.First();
                    // Accounts beginning with 15, 177, 21 or 26 are never taken as a collective
                    // account and never added to the skip list.
                    if (firstRow.AltKonto.StartsWith("15")
                        || firstRow.AltKonto.StartsWith("177")
                        || firstRow.AltKonto.StartsWith("21")
                        || firstRow.AltKonto.StartsWith("26"))
                        continue;

                    // Only the first mapping per person account is kept; later transactions for
                    // the same account cannot overwrite it.
                    if (!Dict_Verdichtung.ContainsKey(firstRow.AltGegenkonto))
                    {
                        // Example: a transaction with only person 10042 on account 1400 adds 10042
                        // -> 1400, and 1400 joins the skip list.
                        Dict_Verdichtung.Add(firstRow.AltGegenkonto, firstRow.AltKonto);
                    }

                    // The value 0 only marks presence. SkipKonto_Check and the readers use the
                    // key.
                    if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(firstRow.AltKonto))
                    {
                        kontenrahmen_Alt.dictSkipkonten.Add(firstRow.AltKonto, 0);
                    }
                    continue;
                }
                // The group is copied into a list so that it can be sorted and its first element
                // taken.
                var BuchungenTemp = new List<Buchung>();
                foreach (Buchung B1 in grp1)
                {
                    BuchungenTemp.Add(B1);
                }
                try
                {
                    // Sorting converts GEGENKONTO to Int64, so a non-numeric person account throws
                    // here and the user decides whether to skip the transaction or abort the whole
                    // pass.
                    BuchungenTemp = BuchungenTemp.OrderByDescending(a => Convert.ToInt64(a.GEGENKONTO))
                                                .ThenByDescending(b => Math.Abs(b.BETRAG))
                                                .ToList();
                }
                catch (Exception ex)
                {
                    switch (MessageBox.Show(ex.Message + "\r\n\r\n" + "Es sind alphanumerische Personenkonten handen. Wollen sie es dennoch weiter versuchen?" + "\r\n\r\n" + "OK = Nächster Datensatz" + "\r\n\r\n" + "Abbrechen = Aufbereitung abbrechen", "Ermitteln Verdichtungskonten", MessageBoxButtons.OKCancel, MessageBoxIcon.Stop))
                    {
                        case DialogResult.OK:
                            {
                                // OK skips only this transaction. The remaining groups are still
                                // processed.
                                continue;
                            }

                        case DialogResult.Cancel:
                            {
                                // Cancel leaves the method with the mappings gathered so far; the
                                // source list is then not cleared.
                                return;
                            }
                    }
                }
                // Example: postings 10042 at -200, 10042 at 50 and 70011 at 30 sort to 70011
                // first, because the highest person number wins before the largest absolute
                // amount. Its account becomes the mapping for 70011.
                var firstRow1 = new Buchung();
                firstRow1 = BuchungenTemp.First();
                if (firstRow1.AltKonto.StartsWith("15")
                    || firstRow1.AltKonto.StartsWith("177")
                    || firstRow1.AltKonto.StartsWith("21")
                    || firstRow1.AltKonto.StartsWith("26"))
                    continue;

                // The mapping key is AltGegenkonto, the unredirected person account, even though
                // the sort used the redirected GEGENKONTO.
                if (!Dict_Verdichtung.ContainsKey(firstRow1.AltGegenkonto))
                {
                    Dict_Verdichtung.Add(firstRow1.AltGegenkonto, firstRow1.AltKonto);
                }

                if (!kontenrahmen_Alt.dictSkipkonten.ContainsKey(firstRow1.AltKonto))
                {
                    // Accounts starting with 4 become a collective account but are not skipped
                    // when they come from a multi-line transaction, unlike the single-line case
                    // above.
                    if (!firstRow1.AltKonto.StartsWith("4"))
                        kontenrahmen_Alt.dictSkipkonten.Add(firstRow1.AltKonto, 0);
                }
            }
            // Clearing the list also empties the caller's Liste_Buchung, because the same list
            // object is passed in.
            list.Clear();
        }

        /// <summary>
        /// Reads the customer file into person masters and yearly balances. Column positions come
        /// from Dict_Debitoren, and collective accounts come from Dict_Verdichtung.
        /// </summary>
        private void Debitorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each line on ";" into one field array per record.
            var lstData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            // count is the 1-based record number shown in the error dialog.
            int count = 0;

            foreach (var sp in lstData)
            {
                var p = new Personenkonto();
                var saldo = new Saldo();
                count += 1;
                try
                {
                    // Each customer master is dated at the fiscal-year start and carries the new
                    // client number.
                    p.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    p.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // ERSTE PRÜFUNG ZWECKS PERSONENKONTEN UMLEITUNGEN

                    // Konto
                    int int_kontoNrD;
                    // Without a "Nr" column, every line is skipped and no customer is imported.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Nr", out int_kontoNrD))
                    {
                        p.AltKonto = sp[int_kontoNrD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The prefix is put in front before numeric normalisation, so with
                            // prefix 1 the number "00042" becomes "100042" and then stays
                            // "100042".
                            p.AltKonto = faktoren.Praefix_Debitor + p.AltKonto;
                        }
                        if (double.TryParse(p.AltKonto, out _))
                        {
                            p.AltKonto = Convert.ToDouble(p.AltKonto).ToString();
                        }
                        // Konverter_Konto_Personenkonten turns the old number into the new one and
                        // is told whether a chart change is active.
                        p.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(p.AltKonto, faktoren.KrWechselAktiv);
                        // A non-numeric account after conversion is listed as rejected only when
                        // no chart-of-accounts change is active; otherwise it is dropped silently.
                        if (!double.TryParse(p.KONTO, out _))
                        {
                            // This check also catches numbers that still contain letters after
                            // conversion, for example "D100".
                            if (!faktoren.KrWechselAktiv)
                            {
                                p.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            continue;
                        }
                        if (faktoren.Multiplikator_Personenkonten > 1L)
                        {
                            // Example: account 10042 with factor 10 becomes 100420.
                            p.KONTO = Convert.ToString(Convert.ToInt64(p.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }
                        // An account outside the allowed customer range asks the user; OK lists it
                        // and goes on, anything else ends the whole customer import.
                        if (Convert.ToInt64(p.KONTO) < faktoren.Neu_Skr_Von_Debitoren | Convert.ToInt64(p.KONTO) > faktoren.Neu_Skr_Bis_Debitoren)
                        {
                            var DialogResult = p.Error_Multiplizieren("Debitoren");
                            if (DialogResult == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            // Cancelling the range dialog returns at once. Customers read so far
                            // stay in the lists unsorted, and the sorting at the end is skipped.
                            return;
                        }
                    }
                    else
                    {
                        // A missing account-number column skips the line, as the whole master
                        // depends on it.
                        continue;
                    }

                    // Kontobezeichnung
                    int int_kontoBmD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name", out int_kontoBmD))
                    {
                        p.KURZBEZ = sp[int_kontoBmD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        p.BEZEICHNUNG = p.KURZBEZ;
                        if (string.IsNullOrEmpty(p.KURZBEZ))
                        {
                            // An empty name is replaced so that the master always carries a label.
                            p.KURZBEZ = "automatische Anlage";
                            p.BEZEICHNUNG = p.KURZBEZ;
                        }
                    }

                    int int_KontobeZm;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Name2", out int_KontobeZm))
                    {
                        p.BEZEICHNUNG2 = sp[int_KontobeZm].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }
                    int int_KontostZsD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Adresse", out int_KontostZsD))
                    {
                        p.STRASSE = sp[int_KontostZsD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }
                    // BLZ oder PLZ
                    int int_KontoBlZD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("PLZCode", out int_KontoBlZD))
                    {
                        p.PLZ = sp[int_KontoBlZD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    // Kennzeichen Ort
                    int int_KontoOrtD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Ort", out int_KontoOrtD))
                    {
                        p.ORT = sp[int_KontoOrtD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoLaNcD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LänderRegionscode", out int_KontoLaNcD))
                    {
                        // "DE" is shortened to "D" for the country; the two-letter original goes
                        // to LandIsoCode.
                        p.LAND = sp[int_KontoLaNcD].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        // The replacement of "DE" applies anywhere in the value, so "DEU" would
                        // become "DU". LandIsoCode is set only for two-letter values, for example
                        // "AT".
                        if (sp[int_KontoLaNcD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()).Length == 2)
                        {
                            p.LandIsoCode = sp[int_KontoLaNcD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }
                    }

                    int int_KontoLaNlD;
                    // Both spellings of the country field are tried; if both exist, the second one
                    // wins.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("LaenderRegionscode", out int_KontoLaNlD))
                    {
                        p.LAND = sp[int_KontoLaNlD].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        if (sp[int_KontoLaNlD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()).Length == 2)
                        {
                            p.LandIsoCode = sp[int_KontoLaNlD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }
                    }

                    int int_KontofOnD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("Telefonnr", out int_KontofOnD))
                    {
                        p.TELEFON1 = sp[int_KontofOnD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoEmAiLD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("EMail", out int_KontoEmAiLD))
                    {
                        p.EMAIL = sp[int_KontoEmAiLD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoUsTiD;
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("UStIdNr", out int_KontoUsTiD))
                    {
                        p.USTID = sp[int_KontoUsTiD].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }
                    // The lookup uses AltKonto with prefix and normalisation, the same form
                    // Verdichtungen1 used as the key.
                    string Value = string.Empty;
                    // The collective account comes from the first pass; a person with no
                    // single-sided posting gets none.
                    if (Dict_Verdichtung.ContainsKey(p.AltKonto))
                    {
                        Value = Dict_Verdichtung[p.AltKonto];
                    }

                    p.VERDICHTKONTO = Value;
                    if (!string.IsNullOrEmpty(p.VERDICHTKONTO))
                    {
                        // zweite Prüfung und Umleitung
                        p.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(p.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        p.VerdichtungskontoErweitern(Convert.ToInt64(p.VERDICHTKONTO), faktoren);
                    }
                    p.TypKonto = "D";
                    // The master is added before the balance is built, so a failure in the balance
                    // part still leaves the master in the list.
                    thirdPartyProvidersImport.ListeStammDebitoren.Add(p);


                    // Salden!
                    int int_Bewegung;
                    // Positive yearly movement is debit, negative is credit, e.g. -250.00 gives
                    // credit 250.00 and end balance -250.00.
                    if (thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("BewegungMW", out int_Bewegung))
                    {
                        saldo.AltKonto = p.AltKonto;
                        saldo.KONTO = p.KONTO;
                        saldo.BEZEICHNUNG = p.KURZBEZ;

                        // The movement is parsed with the current culture, not with the German
                        // culture the ledger passes use, and rounded to two places.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(sp[int_Bewegung].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>())), 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        // SaldoLetzterMonat receives the yearly debit and credit. EndSaldo below
                        // uses only those two values.
                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        // Example: debit 120.00 and credit 0 give an end balance of 120.00.
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;
                        // A second record with the same new account number is added into the first
                        // saldo instead of being listed twice.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenDebitoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            // The comparison sum grows even when the earlier entry came from the
                            // general-ledger master, which runs first.
                            double summeAltesaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = summeAltesaldo + saldo.EndSaldo;
                            // When the number was claimed by the general-ledger master, Find
                            // returns null here. The amount then reaches only the comparison sum,
                            // and no customer balance row is created.
                            var value = thirdPartyProvidersImport.ListeSaldenDebitoren.Find(y => y.KONTO == saldo.KONTO);
                            if (value is object)
                            {
                                // Every amount field is added onto the first row, so the merged
                                // row carries the total for the shared number.
                                value.EbSoll += saldo.EbSoll;
                                value.EbHaben += saldo.EbHaben;
                                value.EbSaldo += saldo.EbSaldo;
                                value.JvkzSoll += saldo.JvkzSoll;
                                value.JvkZHaben += saldo.JvkZHaben;
                                value.EndSaldo += saldo.EndSaldo;
                                value.Soll01 += saldo.Soll01;
                                value.Soll02 += saldo.Soll02;
                                value.Soll03 += saldo.Soll03;
                                value.Soll04 += saldo.Soll04;
                                value.Soll05 += saldo.Soll05;
                                value.Soll06 += saldo.Soll06;
                                value.Soll07 += saldo.Soll07;
                                value.Soll08 += saldo.Soll08;
                                value.Soll09 += saldo.Soll09;
                                value.Soll10 += saldo.Soll10;
                                value.Soll11 += saldo.Soll11;
                                value.Soll12 += saldo.Soll12;
                                value.Soll13 += saldo.Soll13;
                                value.Soll14 += saldo.Soll14;
                                value.Haben01 += saldo.Haben01;
                                value.Haben02 += saldo.Haben02;
                                value.Haben03 += saldo.Haben03;
                                value.Haben04 += saldo.Haben04;
                                value.Haben05 += saldo.Haben05;
                                value.Haben06 += saldo.Haben06;
                                value.Haben07 += saldo.Haben07;
                                value.Haben08 += saldo.Haben08;
                                value.Haben09 += saldo.Haben09;
                                value.Haben10 += saldo.Haben10;
                                value.Haben11 += saldo.Haben11;
                                value.Haben12 += saldo.Haben12;
                                value.Haben13 += saldo.Haben13;
                                value.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // OK on the error dialog skips just this record. Any other answer ends the
                    // customer import.
                    if (p.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }

                    // Cancelling the error dialog ends the import and skips the sorting below.
                    return;
                }
            }
            // The prepared rows are released before sorting.
            lstData.Clear();
            // Sorting balances is not guarded, so a non-numeric KONTO throws out of the method;
            // the master list sort is guarded.
            thirdPartyProvidersImport.ListeSaldenDebitoren = thirdPartyProvidersImport.ListeSaldenDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            try
            {
                // A non-numeric KONTO in the master list is caught here, and that list then keeps
                // its reading order.
                thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Mirrors Debitorenstamm for the vendor file, using Dict_Kreditoren, the vendor prefix,
        /// the vendor range and a sign-inverted movement.
        /// </summary>
        private void Kreditorenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // PrepareData splits each vendor line on ";", giving one field array per record, as
            // for customers.
            var lstData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count = 0;

            foreach (var sp in lstData)
            {
                var p = new Personenkonto();
                var saldo = new Saldo();

                count = count + 1;
                try
                {
                    p.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    p.MANDANT = faktoren.Mandant_Nummer_Neu;

                    // ERSTE PRÜFUNG ZWECKS PERSONENKONTEN UMLEITUNGEN

                    // Konto
                    int int_kontoNrK;
                    // Without a "Nr" column in the vendor map, every vendor line is skipped.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Nr", out int_kontoNrK))
                    {
                        p.AltKonto = sp[int_kontoNrK].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        if (faktoren.Praefix_Personen_Voranstellen)
                        {
                            // The vendor prefix is prepended before normalisation. With prefix 7,
                            // "0815" becomes "70815".
                            p.AltKonto = faktoren.Praefix_Kreditor + p.AltKonto;
                        }

                        if (double.TryParse(p.AltKonto, out _))
                        {
                            p.AltKonto = Convert.ToDouble(p.AltKonto).ToString();
                        }

                        // Vendors use the same person-account conversion as customers.
                        p.KONTO = kontenrahmen_Alt.Konverter_Konto_Personenkonten(p.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(p.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                p.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            continue;
                        }
                        if (faktoren.Multiplikator_Personenkonten > 1L)
                        {
                            p.KONTO = Convert.ToString(Convert.ToInt64(p.KONTO) * faktoren.Multiplikator_Personenkonten);
                        }

                        // The new number must lie between faktoren.Neu_Skr_Von_Kreditoren and
                        // Neu_Skr_Bis_Kreditoren inclusive. Otherwise the user decides between
                        // listing it and cancelling.
                        if (Convert.ToInt64(p.KONTO) < faktoren.Neu_Skr_Von_Kreditoren | Convert.ToInt64(p.KONTO) > faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                            var DialogResult = p.Error_Multiplizieren("Kreditoren");
                            if (DialogResult == DialogResult.OK)
                            {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(p);
                                continue;
                            }

                            // Cancelling returns before the vendor lists are sorted.
                            return;
                        }
                    }
                    else
                    {
                        continue;
                    }

                    // Kontobezeichnung
                    int int_kontoBmK;
                    // An empty vendor name gets the same placeholder as customers.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name", out int_kontoBmK))
                    {
                        p.KURZBEZ = sp[Convert.ToInt32(int_kontoBmK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        p.BEZEICHNUNG = p.KURZBEZ;
                        if (string.IsNullOrEmpty(p.KURZBEZ))
                        {
                            p.KURZBEZ = "automatische Anlage";
                            p.BEZEICHNUNG = p.KURZBEZ;
                        }
                    }

                    int int_KontobeZmK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Name2", out int_KontobeZmK))
                    {
                        p.BEZEICHNUNG2 = sp[Convert.ToInt32(int_KontobeZmK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontostZsK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Adresse", out int_KontostZsK))
                    {
                        p.STRASSE = sp[Convert.ToInt32(int_KontostZsK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    // BLZ oder PLZ
                    int int_KontoBlZK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("PLZCode", out int_KontoBlZK))
                    {
                        p.PLZ = sp[Convert.ToInt32(int_KontoBlZK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    // Kennzeichen Ort
                    int int_KontoOrtK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Ort", out int_KontoOrtK))
                    {
                        p.ORT = sp[Convert.ToInt32(int_KontoOrtK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoLaNcK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LänderRegionscode", out int_KontoLaNcK))
                    {
                        p.LAND = sp[Convert.ToInt32(int_KontoLaNcK)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        if (sp[Convert.ToInt32(int_KontoLaNcK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()).Length == 2)
                        {
                            p.LandIsoCode = sp[Convert.ToInt32(int_KontoLaNcK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }
                    }

                    int int_KontoLaNlK;
                    // As for customers, the second spelling of the country field overwrites the
                    // first when both columns exist.
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("LaenderRegionscode", out int_KontoLaNlK))
                    {
                        p.LAND = sp[Convert.ToInt32(int_KontoLaNlK)].Replace("\"", "").Replace("DE", "D").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        if (sp[Convert.ToInt32(int_KontoLaNlK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()).Length == 2)
                        {
                            p.LandIsoCode = sp[Convert.ToInt32(int_KontoLaNlK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }
                    }

                    int int_KontofOnK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("Telefonnr", out int_KontofOnK))
                    {
                        p.TELEFON1 = sp[Convert.ToInt32(int_KontofOnK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoEmAiLK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("EMail", out int_KontoEmAiLK))
                    {
                        p.EMAIL = sp[Convert.ToInt32(int_KontoEmAiLK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }

                    int int_KontoUsTiK;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("UStIdNr", out int_KontoUsTiK))
                    {
                        p.USTID = sp[Convert.ToInt32(int_KontoUsTiK)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }
                    string Value = string.Empty;
                    // The vendor key has the same form as the one Verdichtungen1 built from the
                    // origin number with the vendor prefix.
                    if (Dict_Verdichtung.ContainsKey(p.AltKonto))
                    {
                        Value = Dict_Verdichtung[p.AltKonto];
                    }

                    p.VERDICHTKONTO = Value;
                    if (!string.IsNullOrEmpty(p.VERDICHTKONTO))
                    {
                        // zweite Prüfung und Umleitung
                        p.VERDICHTKONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(p.VERDICHTKONTO, faktoren.KrWechselAktiv);
                        p.VerdichtungskontoErweitern(Convert.ToInt64(p.VERDICHTKONTO), faktoren);
                    }
                    // The type marker "K" sets vendor masters apart from customers ("D") in later
                    // processing of the person lists.
                    p.TypKonto = "K";

                    thirdPartyProvidersImport.ListeStammKreditoren.Add(p);

                    // Salden!
                    int int_Bewegung;
                    if (thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("BewegungMW", out int_Bewegung))
                    {
                        saldo.AltKonto = p.AltKonto;
                        saldo.KONTO = p.KONTO;
                        saldo.BEZEICHNUNG = p.KURZBEZ;
                        // Vendor movement is sign-inverted first, e.g. 300.00 in the file becomes
                        // credit 300.00.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(sp[int_Bewegung].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>())) * -1d, 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            // Example: -300.00 in the file is inverted to 300.00 and becomes debit
                            // 300.00, with an end balance of 300.00.
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;
                        // A number already used by a general-ledger account or a customer is
                        // merged into the comparison sum instead.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenKreditoren.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double summeAltesaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = summeAltesaldo + saldo.EndSaldo;
                            // Find searches only the vendor list, so a number first added by
                            // another master gets no vendor balance row.
                            var value = thirdPartyProvidersImport.ListeSaldenKreditoren.Find(y => y.KONTO == saldo.KONTO);
                            if (value is object)
                            {
                                value.EbSoll += saldo.EbSoll;
                                value.EbHaben += saldo.EbHaben;
                                value.EbSaldo += saldo.EbSaldo;
                                value.JvkzSoll += saldo.JvkzSoll;
                                value.JvkZHaben += saldo.JvkZHaben;
                                value.EndSaldo += saldo.EndSaldo;
                                value.Soll01 += saldo.Soll01;
                                value.Soll02 += saldo.Soll02;
                                value.Soll03 += saldo.Soll03;
                                value.Soll04 += saldo.Soll04;
                                value.Soll05 += saldo.Soll05;
                                value.Soll06 += saldo.Soll06;
                                value.Soll07 += saldo.Soll07;
                                value.Soll08 += saldo.Soll08;
                                value.Soll09 += saldo.Soll09;
                                value.Soll10 += saldo.Soll10;
                                value.Soll11 += saldo.Soll11;
                                value.Soll12 += saldo.Soll12;
                                value.Soll13 += saldo.Soll13;
                                value.Soll14 += saldo.Soll14;
                                value.Haben01 += saldo.Haben01;
                                value.Haben02 += saldo.Haben02;
                                value.Haben03 += saldo.Haben03;
                                value.Haben04 += saldo.Haben04;
                                value.Haben05 += saldo.Haben05;
                                value.Haben06 += saldo.Haben06;
                                value.Haben07 += saldo.Haben07;
                                value.Haben08 += saldo.Haben08;
                                value.Haben09 += saldo.Haben09;
                                value.Haben10 += saldo.Haben10;
                                value.Haben11 += saldo.Haben11;
                                value.Haben12 += saldo.Haben12;
                                value.Haben13 += saldo.Haben13;
                                value.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (p.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }

                    // Cancelling the error dialog ends the vendor import without sorting.
                    return;
                }
            }
            // This sort is not guarded, so a non-numeric KONTO in the vendor balances throws out
            // to DatenEinlesen.
            thirdPartyProvidersImport.ListeSaldenKreditoren = thirdPartyProvidersImport.ListeSaldenKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            lstData.Clear();
            try
            {
                thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Reads the general-ledger file into account masters, optional sub-accounts and balances.
        /// Accounts on the skip list keep their master but get no balance.
        /// </summary>
        private void Sachkontenstamm(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // The local list lets duplicate new numbers be reduced to one master after reading.
            var Liste_Sachkonto = new List<Sachkonto>();
            // Lines are split on ";" by PrepareData. Total and heading rows are recognised by
            // fixed positions below.
            var lstData = Faktoren.PrepareData(path, new[] { ";" }, encoding);
            int count = 0;
            foreach (var sp in lstData)
            {
                count += 1;
                var sachkonto = new Sachkonto();
                var unterkonto = new Unterkonto();
                var saldo = new Saldo();
                try
                {
                    // Column 1 and 2 are checked directly by position for total and heading rows,
                    // and column 3 for the German heading spelling.
                    if (sp[1].Replace("\"", "").ToLower().Contains("summe"))
                        continue;
                    // Shorter lines skip these tests. A line with a single field makes the sp[1]
                    // check above throw, and the error dialog follows.
                    if (sp.Length > 2)
                    {
                        if (sp[2].Replace("\"", "").ToLower().Contains("summe"))
                            continue;
                        if (sp[2].Replace("\"", "").ToLower().Contains("ueberschrift"))
                            continue;
                        if (sp[2].Replace("\"", "").ToLower().Contains("bis-summe"))
                            continue;
                        if (sp[2].Replace("\"", "").ToLower().Contains("von-summe"))
                            continue;
                    }
                    if (sp.Length > 3)
                    {
                        // Column 3 is checked for the spelling with "ü", while column 2 is checked
                        // for "ue".
                        if (sp[3].Replace("\"", "").ToLower().Contains("überschrift"))
                            continue;
                    }
                    // Each general-ledger master is dated at the fiscal-year start and carries the
                    // new client number.
                    sachkonto.BUCHUNGSDATUMTAG = faktoren.Wj_Beginn;
                    sachkonto.MANDANT = faktoren.Mandant_Nummer_Neu;

                    int int_KONTO;
                    // Short-circuit: when "Nr" exists, "Nr." is never looked up. When neither
                    // exists, the line is skipped.
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr", out int_KONTO) || thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Nr.", out int_KONTO))
                    {
                        string Konto = sp[int_KONTO].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()).ToString();
                        if (double.TryParse(Konto, out _))
                        {
                            Konto = Convert.ToDouble(Konto).ToString();
                        }
                        sachkonto.AltKonto = Konto.ToString();
                        // The old number is converted through the chart of accounts, which may
                        // redirect it when KrWechselAktiv is set.
                        sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(sachkonto.AltKonto, faktoren.KrWechselAktiv);
                        if (!double.TryParse(sachkonto.KONTO, out _))
                        {
                            if (!faktoren.KrWechselAktiv)
                            {
                                sachkonto.Abgelehnt = true;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                                continue;
                            }
                            else if (faktoren.KrWechselAktiv)
                            {
                                // With a chart change active, an unconvertible account is dropped
                                // without a notice entry.
                                continue;
                            }
                        }

                        // Account 0 is never imported.
                        if (sachkonto.KONTO == "0")
                            continue;
                    }
                    else
                        continue;
                    int int_Kurzbezeichnung;
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Name", out int_Kurzbezeichnung))
                    {
                        // Name feeds both the short and the long label from the same column.
                        sachkonto.KURZBEZ = sp[Convert.ToInt32(int_Kurzbezeichnung)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        sachkonto.BEZEICHNUNG = sp[Convert.ToInt32(int_Kurzbezeichnung)].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                    }


                    // KumulationsunterkontoID darf hier nicht bearbeit werden. Die Berücksichtung kommt in die Buchung. Hier wird nur ein Sammelkonto eröfnet, keine Salden vorhanden
                    // -----------------------------------------
                    var keyparts = sachkonto.KONTO.Split('.');
                    // An account like "1200.5" is split into main account 1200 and sub-account 5;
                    // the main account loses its names because it only collects the sub-accounts.
                    if (keyparts.Length > 1)
                    {
                        // The main account keeps only the part before the first dot, and the
                        // sub-account number is handed to the Unterkonto.
                        sachkonto.KONTO = keyparts[0];
                        // The arguments are the new client number as Int64, the fiscal-year start,
                        // the sub number, the account name and the main number. A non-numeric
                        // client number throws here.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu), faktoren.Wj_Beginn, keyparts[1], sachkonto.BEZEICHNUNG, keyparts[0]);
                        sachkonto.KURZBEZ = "";
                        sachkonto.BEZEICHNUNG = "";
                    }
                    // -----------------------------------------
                    if (double.TryParse(sachkonto.KONTO, out _))
                    {
                        // Only a numeric account number reaches Sachkonto_Nummern_Erweitern,
                        // together with the factors.
                        sachkonto.Sachkonto_Nummern_Erweitern(sachkonto, faktoren);
                    }
                    else
                    {
                        // A main part that is not numeric is listed as rejected when no chart
                        // change is active, and dropped either way.
                        if (!faktoren.KrWechselAktiv)
                        {
                            sachkonto.Abgelehnt = true;
                            ThirdPartyProvidersImport.Liste_Hinweis_Konten_Sachkonten.Add(sachkonto);
                        }
                        continue;
                    }
                    // Account 9007 is given account type 0 and record type "KA".
                    if (sachkonto.KONTO == "9007")
                    {
                        sachkonto.KONTENART = "0";
                        sachkonto.SATZART = "KA";
                    }

                    

                    // The master is kept before the balance step, so skipping the balance later
                    // does not remove it.
                    Liste_Sachkonto.Add(sachkonto);

                    // The sub-account is kept only when the call above set SATZARTUKTO to "UK".
                    // Accounts without a dot leave the fresh Unterkonto unmarked.
                    if (unterkonto.SATZARTUKTO == "UK")
                    {
                        thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
                    }


                    // Salden
                    int int_Bewegung;
                    // The general ledger uses the column "Bewegung", while customers and vendors
                    // use "BewegungMW".
                    if (thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("Bewegung", out int_Bewegung))
                    {
                        // The skip test uses the old number, normalised through Int64 when
                        // numeric, for example "01400" tested as "1400".
                        saldo.AltKonto = sachkonto.AltKonto;
                        bool abgelehnt = false;

                        double Ergebnis3;
                        if (double.TryParse(saldo.AltKonto, out Ergebnis3))
                        {
                            // Accounts on the skip list, including collective accounts found in
                            // the first pass, get master data but no balance.
                            abgelehnt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(saldo.AltKonto).ToString());
                        }
                        else
                        {
                            abgelehnt = kontenrahmen_Alt.SkipKonto_Check(saldo.AltKonto);
                        }
                        if (abgelehnt)
                            continue;

                        saldo.KONTO = sachkonto.KONTO;
                        saldo.BEZEICHNUNG = sachkonto.KURZBEZ;
                        // As for persons, parsed with the current culture and rounded to two
                        // places, without a sign change.
                        saldo.JahrBewegung = Math.Round(Convert.ToDouble(sp[int_Bewegung].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>())), 2);
                        if (saldo.JahrBewegung < 0)
                        {
                            saldo.JvkZHaben = saldo.JahrBewegung * -1;
                        }
                        else
                        {
                            saldo.JvkzSoll = saldo.JahrBewegung;
                        }

                        saldo.SaldoLetzterMonat(Convert.ToDouble(saldo.JvkzSoll), Convert.ToDouble(saldo.JvkZHaben), faktoren);

                        // Example: a movement of -75.50 gives credit 75.50 and an end balance of
                        // -75.50.
                        saldo.EndSaldo = saldo.JvkzSoll - saldo.JvkZHaben;
                        // The general-ledger master runs first in DatenEinlesen, so its numbers
                        // are claimed here before any person number.
                        if (!thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.ContainsKey(saldo.KONTO))
                        {
                            thirdPartyProvidersImport.ListeSaldenSachkonten.Add(saldo);
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste.Add(saldo.KONTO, saldo.EndSaldo);
                        }
                        else
                        {
                            double summeAltesaldo = thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO];
                            thirdPartyProvidersImport.Dict_Abgleich_Saldenliste[saldo.KONTO] = summeAltesaldo + saldo.EndSaldo;
                            var value = thirdPartyProvidersImport.ListeSaldenSachkonten.Find(y => y.KONTO == saldo.KONTO);
                            if (value is object)
                            {
                                value.EbSoll += saldo.EbSoll;
                                value.EbHaben += saldo.EbHaben;
                                value.EbSaldo += saldo.EbSaldo;
                                value.JvkzSoll += saldo.JvkzSoll;
                                value.JvkZHaben += saldo.JvkZHaben;
                                value.EndSaldo += saldo.EndSaldo;
                                value.Soll01 += saldo.Soll01;
                                value.Soll02 += saldo.Soll02;
                                value.Soll03 += saldo.Soll03;
                                value.Soll04 += saldo.Soll04;
                                value.Soll05 += saldo.Soll05;
                                value.Soll06 += saldo.Soll06;
                                value.Soll07 += saldo.Soll07;
                                value.Soll08 += saldo.Soll08;
                                value.Soll09 += saldo.Soll09;
                                value.Soll10 += saldo.Soll10;
                                value.Soll11 += saldo.Soll11;
                                value.Soll12 += saldo.Soll12;
                                value.Soll13 += saldo.Soll13;
                                value.Soll14 += saldo.Soll14;
                                value.Haben01 += saldo.Haben01;
                                value.Haben02 += saldo.Haben02;
                                value.Haben03 += saldo.Haben03;
                                value.Haben04 += saldo.Haben04;
                                value.Haben05 += saldo.Haben05;
                                value.Haben06 += saldo.Haben06;
                                value.Haben07 += saldo.Haben07;
                                value.Haben08 += saldo.Haben08;
                                value.Haben09 += saldo.Haben09;
                                value.Haben10 += saldo.Haben10;
                                value.Haben11 += saldo.Haben11;
                                value.Haben12 += saldo.Haben12;
                                value.Haben13 += saldo.Haben13;
                                value.Haben14 += saldo.Haben14;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // OK on the error dialog skips this line. Any other answer returns before the
                    // grouping below, so no general-ledger master reaches the import object.
                    if (sachkonto.ErrorResult(ex, count).ToString() == "OK")
                    {
                        continue;
                    }

                    return;
                }
            }
            // Duplicate accounts after conversion keep only their first master record.
            foreach (var grp in Liste_Sachkonto.GroupBy(k => k.KONTO))
                thirdPartyProvidersImport.ListeStammSachkonten.Add(grp.First());

            // Only the first master per new number was copied, so the local list can be released.
            Liste_Sachkonto.Clear();
            lstData.Clear();

            thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
            // Sub-accounts are ordered by main account and then by sub number. These sorts are
            // outside any try, so a non-numeric value throws out to the caller.
            thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ThenBy(u => Convert.ToInt64(u.UKTO_KONTONR)).ToList();
            thirdPartyProvidersImport.ListeSaldenSachkonten = thirdPartyProvidersImport.ListeSaldenSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        }

        /// <summary>
        /// Reads each posting into a booking with code 4, or 7 when either side is a balance
        /// carry-forward account, then hands the list to Buchungen_Einzeln_BSL4.
        /// </summary>
        private void Buchungen_Sachkonten_Only_Bsl4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
        {
            // Collects every accepted booking. The whole list is handed over once the file ends.
            var lstBuchungssaetze = new List<Buchung>();
            // Amounts in the booking pass are parsed with German culture, as in Verdichtungen1.
            CultureInfo cUEN = CultureInfo.CreateSpecificCulture("de-DE");
            int count = 0;
            // The file is read line by line until the first empty line, as in the first pass.
            using (var sr = new StreamReader(path, encoding))
            {
                string line = sr.ReadLine();

                while (!string.IsNullOrEmpty(line))
                {
                    // count is the record number reported by the error dialog.
                    count += 1;
                    var b = new Buchung();
                    // A fresh Unterkonto per line is passed to Ermitteln_Konto and
                    // Ermitteln_Gegenkonto.
                    var unterkonto = new Unterkonto();
                    StringReader sr1;
                    string[] split;
                    string Dim1_Data = string.Empty;
                    // Same two-step parse as in Verdichtungen1: quoted fields first, plain fields
                    // when that throws.
                    try
                    {
                        sr1 = new StringReader(line);
                        var Parser = new TextFieldParser(sr1);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = true;
                        split = Parser.ReadFields();
                        Parser.Dispose();
                        sr1.Dispose();
                        sr1 = null;
                    }
                    catch (Exception ex)
                    {
                        sr1 = new StringReader(line);
                        var Parser = new TextFieldParser(sr1);
                        Parser.Delimiters = new string[] { ";" };
                        Parser.TextFieldType = FieldType.Delimited;
                        Parser.HasFieldsEnclosedInQuotes = false;
                        split = Parser.ReadFields();
                        Parser.Dispose();
                        sr1.Dispose();
                        sr1 = null;
                    }

                    try
                    {
                        b.MANDANT = faktoren.Mandant_Nummer_Neu;

                        int int_Belegart;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontoart", out int_Belegart))
                        {
                            // The contra-account type is kept in BU_FREIESFELD13. It later decides
                            // which prefix the contra account gets.
                            b.BU_FREIESFELD13 = split[int_Belegart].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            // Postings against fixed assets are left out.
                            if (b.BU_FREIESFELD13.ToLower().Equals("anlage"))
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                        }

                        int int_Buchungsdatum;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Buchungsdatum", out int_Buchungsdatum))
                        {
                            b.BUCHUNGSDATUMTAG = split[int_Buchungsdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            // The raw date text is handed to BuchungsDatumTag_Pruefung with the
                            // factors before it is reformatted below.
                            b.BuchungsDatumTag_Pruefung(b.BUCHUNGSDATUMTAG, faktoren);
                            // DateTime.TryParse uses the current culture. A date it cannot read
                            // drops the line without a notice.
                            if (DateTime.TryParse(b.BUCHUNGSDATUMTAG, out _))
                            {
                                // Dates are rebuilt as dd.MM.yyyy with leading zeros, e.g. 5 March
                                // 2023 becomes "05.03.2023".
                                string BUCHUNGSDATUMTAG = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Day.ToString() + ".";
                                if (BUCHUNGSDATUMTAG.Length == 2)
                                    BUCHUNGSDATUMTAG = "0" + BUCHUNGSDATUMTAG;
                                string BuchungsmonatTag = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Month.ToString() + ".";
                                if (BuchungsmonatTag.Length == 2)
                                    BuchungsmonatTag = "0" + BuchungsmonatTag;
                                string BuchungsjahrTag = Convert.ToDateTime(b.BUCHUNGSDATUMTAG).Year.ToString();
                                b.BUCHUNGSDATUMTAG = BUCHUNGSDATUMTAG + BuchungsmonatTag + BuchungsjahrTag;
                                // The fiscal month is derived from the fiscal-year start and the
                                // rebuilt date.
                                b.WjMonat = faktoren.ErmittelnWirtschaftJahresMonat(faktoren.Wj_Beginn, b.BUCHUNGSDATUMTAG);
                                // Calendar month and year are stored without leading zeros, for
                                // example "3" and "2023".
                                b.KaldenderJahrMonat = DateTime.Parse(b.BUCHUNGSDATUMTAG).Month.ToString();
                                b.KaldenderJahrJahr = DateTime.Parse(b.BUCHUNGSDATUMTAG).Year.ToString();
                            }
                            else
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                        }


                        int int_Herkunftskz;
                        // Herkunftskz
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsart", out int_Herkunftskz))
                        {
                            // The origin type is needed below to decide whether the origin number
                            // can stand in for the account.
                            b.Herkunftskz = split[int_Herkunftskz].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_Herkunftsnr;
                        // Herkunftsnummer
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Herkunftsnr", out int_Herkunftsnr))
                        {
                            // For customer or vendor postings the origin number, with prefix, is
                            // kept as a fallback account.
                            if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                            {
                                // Dim1_Data keeps the origin number as text with the prefix but
                                // without the numeric normalisation applied in Verdichtungen1. It
                                // stays empty for origins other than customer or vendor.
                                Dim1_Data = split[int_Herkunftsnr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                                if (faktoren.Praefix_Personen_Voranstellen)
                                {
                                    if (b.Herkunftskz.ToLower().Equals("debitor"))
                                    {
                                        Dim1_Data = faktoren.Praefix_Debitor + Dim1_Data;
                                    }
                                    else
                                    {
                                        Dim1_Data = faktoren.Praefix_Kreditor + Dim1_Data;
                                    }
                                }
                            }
                        }

                        int int_Belegnr;
                        // Transaktionsnr
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Transaktionsnr", out int_Belegnr))
                        {
                            // The raw transaction number. The booking date is added to it just
                            // before the booking is stored.
                            b.SortNumber = split[int_Belegnr].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_BelegArt;
                        // Belegart
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegart", out int_BelegArt))
                        {
                            // The document type is kept in BU_FREIESFELD12 without any further
                            // check.
                            b.BU_FREIESFELD12 = split[int_BelegArt].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_Belegkonto;
                        // Belegkonto
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sachkontonr", out int_Belegkonto))
                        {
                            // An empty general-ledger account drops the line, and so does a
                            // missing Sachkontonr column, through the else branch below.
                            b.AltKonto = split[int_Belegkonto].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            if (string.IsNullOrEmpty(b.AltKonto))
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                            if (double.TryParse(b.AltKonto, out _))
                            {
                                b.AltKonto = Convert.ToDouble(b.AltKonto).ToString();
                            }

                            bool abgelehnt = false;

                            double Ergebnis3;
                            // As in Sachkontenstamm, numeric accounts are tested in Int64 form, so
                            // "01400" is looked up as "1400".
                            if (double.TryParse(b.AltKonto, out Ergebnis3))
                            {
                                abgelehnt = kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(b.AltKonto).ToString());
                            }
                            else
                            {
                                abgelehnt = kontenrahmen_Alt.SkipKonto_Check(b.AltKonto);
                            }

                            // If the ledger account is a skipped collective account, the posting
                            // is moved to the person account from the origin number; without one
                            // the line is dropped.
                            if (abgelehnt)
                            {
                                if (!string.IsNullOrEmpty(Dim1_Data))
                                {
                                    // Example: account 1400 is on the skip list and the origin is
                                    // customer "10042". The booking then posts to the account that
                                    // Ermitteln_Konto derives from "10042".
                                    b.AltKonto = Dim1_Data;
                                    // Ermitteln_Konto derives the new account and sets Abgelehnt
                                    // when it cannot. A rejected booking goes to the notice list
                                    // instead of the booking list.
                                    b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                    if (b.Abgelehnt)
                                    {
                                        ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                        line = sr.ReadLine();
                                        continue;
                                    }
                                }
                                else
                                {
                                    // A skipped account with no person origin leaves nowhere to
                                    // post, so the line is dropped without a notice.
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }
                            else
                            {
                                // Accounts not on the skip list are converted directly.
                                b.KONTO = b.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                                if (b.Abgelehnt)
                                {
                                    ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                    line = sr.ReadLine();
                                    continue;
                                }
                            }
                        }
                        else
                        {
                            line = sr.ReadLine();
                            continue;
                        }

                        int int_Belegdatum;
                        // Belegdatum
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegdatum", out int_Belegdatum))
                        {
                            // An unparsable document date drops the line. Example of the rebuild:
                            // "5.3.2023" becomes "05.03.2023".
                            b.BELEGDATUM = split[int_Belegdatum].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            if (!DateTime.TryParse(b.BELEGDATUM, out _))
                            {
                                line = sr.ReadLine();
                                continue;
                            }
                            string BELEGDATUM = Convert.ToDateTime(b.BELEGDATUM).Day.ToString() + ".";
                            if (BELEGDATUM.Length == 2)
                                BELEGDATUM = "0" + BELEGDATUM;
                            string Belegmonat = Convert.ToDateTime(b.BELEGDATUM).Month.ToString() + ".";
                            if (Belegmonat.Length == 2)
                                Belegmonat = "0" + Belegmonat;
                            string Belegjahr = Convert.ToDateTime(b.BELEGDATUM).Year.ToString();
                            b.BELEGDATUM = BELEGDATUM + Belegmonat + Belegjahr;
                            // The rebuilt document date is parsed again and passed with the
                            // factors to BelegdatumsPruefung_ohne_BuchungsdatumTag.
                            b.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(b.BELEGDATUM), faktoren);
                        }

                        int int_Bezeichnung;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Belegnr", out int_Bezeichnung))
                        {
                            // Semicolons inside the document number become hyphens, so they cannot
                            // split fields further on.
                            b.BELEGNR = split[int_Bezeichnung].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_Belegnr2;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("ExterneBelegnummer", out int_Belegnr2))
                        {
                            b.BELEGNR2 = split[int_Belegnr2].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }
                        // BELEGNR2 always ends up as the transaction number; the external document
                        // number read above is overwritten.
                        b.BELEGNR2 = b.SortNumber;

                        int int_Buchungstext;
                        // Semicolons in the posting text are replaced as well.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Beschreibung", out int_Buchungstext))
                        {
                            b.BUCHUNGSTEXT = split[int_Buchungstext].Replace("\"", "").Replace(";", "-").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_Gegenkonto;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Gegenkontonr", out int_Gegenkonto))
                        {
                            // "DIVERSE" and an empty contra account both become 0; for person
                            // postings an empty one is replaced by the origin account.
                            b.AltGegenkonto = split[int_Gegenkonto].Replace("\"", "").Replace("DIVERSE", "0").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                            if (string.IsNullOrEmpty(b.AltGegenkonto))
                            {
                                b.AltGegenkonto = "0";
                                if (b.AltGegenkonto == "0")
                                {
                                    // The origin number replaces an empty contra account only for
                                    // customer or vendor origins. Other postings keep "0".
                                    if (b.Herkunftskz.ToLower().Equals("debitor") || b.Herkunftskz.ToLower().Equals("kreditor"))
                                    {
                                        if (!string.IsNullOrEmpty(Dim1_Data))
                                        {
                                            b.AltGegenkonto = Dim1_Data;
                                        }
                                    }
                                }
                            }

                            // The prefix follows the contra-account type, not the origin type.
                            // Example: type "Debitor", contra "42" and prefix "1" give "142".
                            if (faktoren.Praefix_Personen_Voranstellen)
                            {
                                if (b.BU_FREIESFELD13.ToLower().Equals("debitor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Debitor + b.AltGegenkonto;
                                }
                                else if (b.BU_FREIESFELD13.ToLower().Equals("kreditor"))
                                {
                                    b.AltGegenkonto = faktoren.Praefix_Kreditor + b.AltGegenkonto;
                                }
                            }

                            // Leading zeros are removed from numeric contra accounts, for example
                            // "0042" becomes "42".
                            if (double.TryParse(b.AltGegenkonto, out _))
                            {
                                b.AltGegenkonto = Convert.ToDouble(b.AltGegenkonto).ToString();
                            }

                            // Ermitteln_Gegenkonto converts the contra account and may set
                            // Abgelehnt, which the next check reads.
                            b.GEGENKONTO = b.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            if (b.Abgelehnt)
                            {
                                // A rejected contra account is reported in the account fields so
                                // the notice list shows the failing number.
                                b.AltKonto = b.AltGegenkonto;
                                b.KONTO = b.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(b);
                                line = sr.ReadLine();
                                continue;
                            }
                        }

                        // Contra account "1" is replaced by 1500.
                        if (b.GEGENKONTO.Equals("1"))
                            b.GEGENKONTO = "1500";

                        int int_Sachsonderpostenschluesselvortrag;
                        // The system-posting flag is kept in BU_FREIESFELD11.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Systembuchung", out int_Sachsonderpostenschluesselvortrag))
                        {
                            b.BU_FREIESFELD11 = split[int_Sachsonderpostenschluesselvortrag].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>());
                        }

                        int int_Belegsoll;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Sollbetrag", out int_Belegsoll))
                        {
                            // Debit and credit are read separately, and they set BETRAG only when
                            // no Betrag column exists.
                            b.BetragSoll = Convert.ToDouble(split[int_Belegsoll].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()), cUEN);
                        }

                        int int_Belegbetrag;
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Habenbetrag", out int_Belegbetrag))
                        {
                            b.BetragHaben = Convert.ToDouble(split[int_Belegbetrag].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()), cUEN);
                        }

                        int int_Betrag;
                        // A Betrag column wins over the debit and credit columns. Its value is
                        // taken as it stands.
                        if (thirdPartyProvidersImport.Dict_Buchungen_Sachkonten.TryGetValue("Betrag", out int_Betrag))
                        {
                            b.BETRAG = Convert.ToDouble(split[int_Betrag].Replace("\"", "").Replace("„", string.Empty).Replace("“", string.Empty).TrimEnd(Array.Empty<char>()), cUEN);
                        }
                        else
                        {
                            // Without a Betrag column the amount is debit minus credit, e.g.
                            // 100.00 - 0 = 100.00.
                            b.BETRAG = Math.Round(b.BetragSoll - b.BetragHaben, 2);
                        }



                        // Both sides are converted to Int64 here, so a non-numeric account lands
                        // in the error handler.
                        if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Sach || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Sach)
                        {
                            // The first matching carry-forward account decides, checked in the
                            // order general ledger, customers, vendors. Each match sets code 7 and
                            // copies the amount into BetragSaldovortrag.
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Deb || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Deb)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else if (Convert.ToInt64(b.KONTO) == faktoren.Neu_Skr_Sv_Kred || Convert.ToInt64(b.GEGENKONTO) == faktoren.Neu_Skr_Sv_Kred)
                        {
                            b.BUCHUNGSSL = "7";
                            b.BetragSaldovortrag = b.BETRAG;
                        }
                        else

                        {
                            // Every other booking gets code 4.
                            b.BUCHUNGSSL = "4";
                        }

                        // The date is appended to the sort key, so the same transaction number on
                        // different days forms separate groups.
                        b.SortNumber = b.SortNumber + "_" + b.BUCHUNGSDATUMTAG;
                        // Only bookings that passed every check are stored here. Rejected ones
                        // went to the notice list or were dropped.
                        lstBuchungssaetze.Add(b);
                    }
                    catch (Exception ex)
                    {
                        // OK skips this line. Any other answer returns before
                        // Buchungen_Einzeln_BSL4, so no booking of this file is handed over.
                        if (b.ErrorResult(ex, count).ToString() == "OK")
                        {
                            line = sr.ReadLine();
                            continue;
                        }

                        return;
                    }
                    // Normal step to the next line after a booking was stored.
                    line = sr.ReadLine();
                }
            }
            // The complete list goes over in one call, even when it is empty.
            thirdPartyProvidersImport.Buchungen_Einzeln_BSL4(lstBuchungssaetze, faktoren);
        }
    }
}
